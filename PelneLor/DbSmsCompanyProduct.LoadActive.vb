Imports System.Data.SqlClient

Partial Public Class DbSmsCompanyProduct
    ''' <summary>
    ''' Only rows with CompanyProductActive = 1 are returned. No sort is given, so the row order is
    ''' not fixed.
    ''' </summary>
    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyProduct)
        ' The filter is a fixed literal, so no parameter list is needed and Nothing is passed for
        ' it.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyProductActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            ' Return inside the Using block still disposes the command, but only after the list
            ' has been built from it.
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    Public Shared Function LoadAllActiveByCompanyID(lngCompanyID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyProduct)
        ' The company ID is sent as a BigInt parameter that matches the Long argument, rather than
        ' as text in the SQL.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyProductActive] = 1", "[CompanyID] = @CompanyID"}, {New SqlParameter("@CompanyID", SqlDbType.BigInt) With {.Value = lngCompanyID}}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyProduct))
        Using scCommand As SqlCommand = CreateSelect({"[CompanyProductActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            ' Awaiting inside the Using block keeps the command alive until the async load
            ' finishes; returning the task unawaited would dispose the command too early.
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function
End Class
