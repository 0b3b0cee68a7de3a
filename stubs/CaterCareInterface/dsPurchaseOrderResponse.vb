' Stands for the typed DataSet dsPurchaseOrderResponse of the outside CaterCare exchange library, not to be had here.
' The supplier's answer to a purchase order (FileType.PurchaseOrderResponse). Only the tables, columns and members the program calls.
Public Class dsPurchaseOrderResponse
    Inherits DataSet

    Public ReadOnly Property Response As New ResponseDataTable

    Public Sub New()
        DataSetName = "dsPurchaseOrderResponse"
        Tables.AddRange({Response})
    End Sub

    Public Class ResponseDataTable
        Inherits CaterCareTable(Of ResponseRow)

        Public Sub New()
            MyBase.New("Response", Function(rbBuilder) New ResponseRow(rbBuilder))
            Columns.Add("PoNo", GetType(Integer))
            Columns.Add("Status", GetType(Integer))
        End Sub

        Public Function AddResponseRow(PoNo As Integer, Status As Integer) As ResponseRow
            Dim rowNew As ResponseRow = NewRow()
            rowNew.ItemArray = {PoNo, Status}
            Rows.Add(rowNew)
            Return rowNew
        End Function
    End Class

    Public Class ResponseRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub
    End Class
End Class
