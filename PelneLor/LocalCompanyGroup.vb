Imports System.Data.SqlClient

''' <summary>
''' A company group of SMS, as the web orders sync sends it.
''' </summary>
<DebuggerDisplay("{GroupID}: {GroupName}")>
Public Class LocalCompanyGroup
    Public Property GroupID As Integer
    Public Property GroupName As String
    Public Property GroupActive As Boolean

    ''' <summary>
    ''' A group is active unless its row says otherwise (databases without a GroupActive column).
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT * FROM [Groups]"

    Public Shared Function Load(scSmsConnection As SqlConnection) As Dictionary(Of Integer, LocalCompanyGroup)
        Using scmGroups As New SqlCommand(SQL_SELECT, scSmsConnection), drGroups = scmGroups.ExecuteReader()
            Return Read(drGroups)
        End Using
    End Function

    Public Shared Async Function LoadAsync(scSmsConnection As SqlConnection) As Task(Of Dictionary(Of Integer, LocalCompanyGroup))
        Using scmGroups As New SqlCommand(SQL_SELECT, scSmsConnection), drGroups = Await scmGroups.ExecuteReaderAsync()
            Return Read(drGroups)
        End Using
    End Function

    Private Shared Function Read(drGroups As SqlDataReader) As Dictionary(Of Integer, LocalCompanyGroup)
        Dim dicGroups As New Dictionary(Of Integer, LocalCompanyGroup)
        ' Column names are lower-cased so the lookups below ignore letter case. IndexOf returns -1
        ' for a column the Groups table lacks.
        Dim lstColumns = Enumerable.Range(0, drGroups.FieldCount).Select(Function(i) drGroups.GetName(i).ToLower()).ToList()
        Dim intActive = lstColumns.IndexOf("groupactive"), intName = lstColumns.IndexOf("groupname")
        While drGroups.Read()
            ' GroupID is read by name and is the one column the table must have.
            Dim intID = CInt(drGroups("GroupID"))
            ' Assigning through the indexer means a repeated GroupID replaces the earlier row, so
            ' the last row wins instead of an exception being thrown.
            dicGroups(intID) = New LocalCompanyGroup With {
                .GroupID = intID,
                .GroupName = If(intName < 0 OrElse drGroups.IsDBNull(intName), Nothing, CStr(drGroups(intName))),
                .GroupActive = intActive < 0 OrElse drGroups.IsDBNull(intActive) OrElse CBool(drGroups(intActive))}
        End While
        Return dicGroups
    End Function
End Class
