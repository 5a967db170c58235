''' <summary>
''' An option can hold its own optionCategories, each with more options, so menu data can nest to
''' any depth.
''' </summary>
Public Class OptionX
    Public Property id As String
    Public Property name As Name
    Public Property type As Integer
    Public Property price As Decimal
    Public Property weight As Decimal
    Public Property status As Integer
    Public Property product As String
    Public Property optionCategories As List(Of OptionCategory)
End Class

Public Class OptionCategory
    Public Property id As String
    Public Property name As Name
    Public Property minCount As Decimal
    Public Property maxCount As Decimal
    Public Property weight As Decimal
    Public Property status As Integer
    Public Property options As List(Of OptionX)
End Class

Public Class Description
    Public Property tr As String
    Public Property en As String
End Class

Public Class ProductCategory
    Public Property id As String
    Public Property name As Name
    Public Property restaurant As String
    Public Property products As List(Of Product)
    Public Property isApproved As Boolean
    Public Property weight As Integer
    Public Property status As Integer
    Public Property chainProductCategory As String
End Class

''' <summary>
''' The top-level shape of the menu response. Newtonsoft matches JSON properties to these names,
''' case-insensitively by default, and leaves missing lists as Nothing.
''' </summary>
Public Class Root
    Public Property productCategories As List(Of ProductCategory)
End Class
