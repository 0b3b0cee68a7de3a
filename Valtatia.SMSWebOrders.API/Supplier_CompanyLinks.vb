''' <summary>
''' Lists the company IDs linked to one company; the list is created with the object, and its
''' reference cannot be replaced.
''' </summary>
Public Class Supplier_CompanyLinks

    Public Property CompanyID As Integer
    Public ReadOnly Property LinkedCompanyIDs As New List(Of Integer)

End Class
