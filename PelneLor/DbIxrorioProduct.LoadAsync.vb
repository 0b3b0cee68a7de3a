' Reads product rows asynchronously. The public loader builds a SELECT command for active products
' through CreateSelect and hands it to the list helper. The helpers execute the command and build
' one object from each row of the open reader.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged

#Region "Async DB helpers"

    ''' <summary>
    ''' Returns Nothing when the command yields no rows; only the first row is read and any later
    ''' rows are ignored.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbIxrorioProduct)
        Dim ixrorioReturn As DbIxrorioProduct = Nothing

        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    ixrorioReturn = New DbIxrorioProduct(drReader)
                End If
            Finally
                ' Runs even when building an object from the row throws.
                drReader.Close()
            End Try
        End Using

        Return ixrorioReturn
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when no rows match; objects are added in reader order.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbIxrorioProduct))
        Dim colReturn As New List(Of DbIxrorioProduct)

        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    colReturn.Add(New DbIxrorioProduct(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return colReturn
    End Function

#End Region

#Region "Async public functions"

    Public Shared Async Function LoadAllActiveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbIxrorioProduct))
        ' Because Return Await runs inside the Using block, the command is disposed only after
        ' every row has been read.
        Using scCommand = CreateSelect({"[fldProductActive] = 1"}, CType(Nothing, SqlParameter()), CType(Nothing, String()), scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

End Class
