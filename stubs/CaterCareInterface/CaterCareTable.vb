' Part of the stand-in for the outside CaterCare exchange library: the shared base of the typed
' DataTables in the ds* DataSets (row by index, typed rows from NewRow, For Each over the rows).
Public MustInherit Class CaterCareTable(Of TRow As DataRow)
    Inherits DataTable
    Implements IEnumerable

    Private ReadOnly m_fnNewRow As Func(Of DataRowBuilder, TRow)

    Protected Sub New(strName As String, fnNewRow As Func(Of DataRowBuilder, TRow))
        MyBase.New(strName)
        m_fnNewRow = fnNewRow
    End Sub

    Default Public ReadOnly Property Item(intIndex As Integer) As TRow
        Get
            Return DirectCast(Rows(intIndex), TRow)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Rows.GetEnumerator()
    End Function

    Protected Overrides Function GetRowType() As Type
        Return GetType(TRow)
    End Function

    Protected Overrides Function NewRowFromBuilder(rbBuilder As DataRowBuilder) As DataRow
        Return m_fnNewRow(rbBuilder)
    End Function
End Class
