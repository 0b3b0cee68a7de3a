Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Execute a COMMAND (asynchronously) and OBJECT return value.
    ''' </summary>
    ''' <param name="scCommand">The SqlCommand object to use.</param>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        ' First column of the first row; Nothing when there are no rows, DBNull.Value when that
        ' column is null.
        Return Await scCommand.ExecuteScalarAsync
    End Function

    ''' <summary>
    ''' Execute a SqlCommand (asynchronously) that returns a row.
    ''' </summary>
    ''' <param name="scCommand">The SqlCommand object to use.</param>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbIxrorioSaleProduct)
        Dim toReturn As DbIxrorioSaleProduct = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' Reads only the first row; extra rows are ignored, and Nothing is returned when
                ' there are none.
                If (Await drReader.ReadAsync) Then
                    toReturn = New DbIxrorioSaleProduct(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return toReturn
    End Function

    ''' <summary>
    ''' Execute a SqlCommand (asynchronously) that returns a list of rows.
    ''' </summary>
    ''' <param name="scCommand">The SQL command object to use.</param>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbIxrorioSaleProduct))
        ' With no rows this stays empty, so callers get an empty list, never Nothing.
        Dim toReturn As New List(Of DbIxrorioSaleProduct)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                Do While (Await drReader.ReadAsync)
                    toReturn.Add(New DbIxrorioSaleProduct(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return toReturn
    End Function

End Class
