''' <summary>
''' A plain pair of auto-properties with no BaseDataClass base, so changes are neither announced nor
''' tracked.
''' </summary>
Public Class Supplier_Category

    Public Property Code As String
    Public Property CategoryName As String

End Class
