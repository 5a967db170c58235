''' <summary>
''' Describes one ordered product: ids, image links, a Decimal count, unit, option and combined
''' prices with matching totals, option categories, paired name and display text, and a note;
''' Restaurant carries only an id.
''' </summary>
Public Class Product
    Public Property id As String
    Public Property imageURL As String
    Public Property wideImageURL As String
    Public Property count As Decimal
    Public Property product As String
    Public Property chainProduct As String
    Public Property name As Name
    Public Property price As Decimal
    Public Property optionPrice As Decimal
    Public Property priceWithOption As Decimal
    Public Property totalPrice As Decimal
    Public Property totalOptionPrice As Decimal
    Public Property totalPriceWithOption As Decimal
    Public Property optionCategories As List(Of OptionCategory)
    Public Property displayInfo As DisplayInfo
    Public Property note As String
End Class
Public Class Restaurant
    Public Property id As String
End Class
