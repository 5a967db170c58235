''' <summary>
''' Describes one order with its client, courier, products, restaurant, payment and cancellation
''' details, and its stage timestamps. Each public stage-date setter rebuilds the value from its
''' components, keeps the incoming Kind and stores it converted to local time, so reading a date
''' returns the normalized value, not the one assigned. GetAddres flattens the client's delivery
''' address into one labelled line. The small classes above hold paired tr/en text for the payment
''' method and the cancel messages.
''' </summary>
Public Class PaymentMethodText
    Public Property tr As String
    Public Property en As String
End Class
Public Class Messages
    Public Property tr As String
    Public Property en As String
End Class
Public Class CancelReason
    Public Property id As String
    Public Property messages As Messages
End Class
Public Class GetirOrderInfo
    Public Property id As String
    Public Property status As Integer
    Public Property isScheduled As Boolean
    Public Property confirmationId As String
    Public Property client As Client
    Public Property courier As Courier
    Public Property products As List(Of Product)
    Public Property clientNote As String
    Public Property totalPrice As Decimal
    Public Property totalDiscountedPrice As Decimal
    ''' <summary>
    ''' Public auto property, so a direct write skips the truncation and local conversion that
    ''' checkoutDate applies.
    ''' </summary>
    Public Property _checkoutDate As Date
    Public Property checkoutDate() As Date
        Get
            Return _checkoutDate
        End Get
        Set(ByVal value As Date)
            ' Rebuilding from year to second drops milliseconds and smaller ticks; ToLocalTime
            ' then converts Utc and Unspecified values and leaves Local ones unchanged, so
            ' 10:15:30.500 UTC becomes 13:15:30 on a UTC+3 machine.
            _checkoutDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
    End Property
    ''' <summary>
    ''' Same normalization as checkoutDate, but its store is the private _scheduledDate below, so it
    ''' cannot be written around the setter from outside.
    ''' </summary>
    Public Property scheduledDate() As Date
        Set(ByVal value As Date)
            _scheduledDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            ' If the setter never ran, this returns the Date default, 01/01/0001 00:00:00.
            Return _scheduledDate
        End Get
    End Property
    Private _scheduledDate As Date
    ''' <summary>
    ''' Like _checkoutDate, this public store lets callers bypass verifyDate's normalization.
    ''' </summary>
    Public Property _verifyDate As Date
    Public Property verifyDate() As Date
        Set(ByVal value As Date)
            _verifyDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _verifyDate
        End Get
    End Property
    Public Property _scheduleVerifiedDate As Date
    ''' <summary>
    ''' Same truncate-then-localize rule as checkoutDate, stored in _scheduleVerifiedDate.
    ''' </summary>
    Public Property scheduleVerifiedDate() As Date
        Set(ByVal value As Date)
            _scheduleVerifiedDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _scheduleVerifiedDate
        End Get
    End Property
    Public Property _prepareDate As Date
    ''' <summary>
    ''' Normalized like checkoutDate; an unset value reads back as the Date default.
    ''' </summary>
    Public Property prepareDate() As Date
        Set(ByVal value As Date)
            _prepareDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _prepareDate
        End Get
    End Property
    Public Property _handoverDate As Date
    ''' <summary>
    ''' Normalized like checkoutDate and kept in the public _handoverDate.
    ''' </summary>
    Public Property handoverDate() As Date
        Set(ByVal value As Date)
            _handoverDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _handoverDate
        End Get
    End Property
    Public Property _reachDate As Date
    ''' <summary>
    ''' Normalized like checkoutDate and kept in the public _reachDate.
    ''' </summary>
    Public Property reachDate() As Date
        Set(ByVal value As Date)
            _reachDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _reachDate
        End Get
    End Property
    Public Property _deliverDate As Date
    ''' <summary>
    ''' Normalized like checkoutDate; writing _deliverDate directly keeps sub-second ticks and the
    ''' original Kind.
    ''' </summary>
    Public Property deliverDate() As Date
        Set(ByVal value As Date)
            _deliverDate = New Date(value.Year, value.Month, value.Day,
                   value.Hour, value.Minute, value.Second,
                   value.Kind).ToLocalTime
        End Set
        Get
            Return _deliverDate
        End Get
    End Property
    Public Property deliveryType As Integer
    Public Property isEcoFriendly As Boolean
    Public Property doNotKnock As Boolean
    Public Property restaurant As Restaurant
    Public Property paymentMethod As Integer
    Public Property paymentMethodText As PaymentMethodText
    Public Property cancelNote As String
    Public Property cancelReason As CancelReason
    ''' <summary>
    ''' Builds one display line for the delivery address, or String.Empty when there is none.
    ''' </summary>
    Public Function GetAddres() As String

        ' client must be set, since it is dereferenced before this check; only a missing
        ' deliveryAddress gives the empty result.
        If Not IsNothing(Me.client.deliveryAddress) Then
            Dim addres As String = Me.client.deliveryAddress.address
            ' Parts follow in fixed order (No, Kat, Daire, Tarif), each with a leading space and
            ' only when NotEmpty() is true; with only aptNo "12" on address "Main St 5" the result
            ' is "Main St 5 No :12".
            If Me.client.deliveryAddress.aptNo.NotEmpty() Then
                addres += " No :" + Me.client.deliveryAddress.aptNo
            End If
            If Me.client.deliveryAddress.floor.NotEmpty() Then
                addres += " Kat :" + Me.client.deliveryAddress.floor
            End If
            If Me.client.deliveryAddress.doorNo.NotEmpty() Then
                addres += " Daire :" + Me.client.deliveryAddress.doorNo
            End If
            If Me.client.deliveryAddress.description.NotEmpty() Then
                addres += " Tarif :" + Me.client.deliveryAddress.description
            End If
            Return addres
        End If
        Return String.Empty
    End Function
End Class
