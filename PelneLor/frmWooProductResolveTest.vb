''' <summary>
''' Shows a list of WooProductResolveError records in a grid and lets the user export them to a CSV
''' file. Assigning ResolveErrors binds the grid and enables saving. Save As builds a DataTable of
''' string columns from the same list and passes it to Csv.Save.
''' </summary>
Public Class frmWooProductResolveTest
    Private _resolveErrors As List(Of WooProductResolveError)

    ''' <summary>
    ''' The setter rebinds the grid directly to the list and enables Save As only when the list is
    ''' not Nothing.
    ''' </summary>
    Public Property ResolveErrors As List(Of WooProductResolveError)
        Get
            Return _resolveErrors
        End Get
        Set
            _resolveErrors = Value
            dgvErrors.DataSource = _resolveErrors
            butSaveAs.Enabled = _resolveErrors IsNot Nothing
        End Set
    End Property

    ''' <summary>
    ''' Guarded as well as disabled, so a null list never reaches SaveErrors.
    ''' </summary>
    Private Sub butSaveAs_Click(sender As Object, e As EventArgs) Handles butSaveAs.Click
        If _resolveErrors Is Nothing Then
            Return
        End If
        Using sfd As SaveFileDialog = New SaveFileDialog()
            sfd.Title = "Save Errors"
            sfd.Filter = "CSV Files|*.csv|All Files (*.*)|*.*"
            If (sfd.ShowDialog(Me) = DialogResult.OK) Then
                SaveErrors(sfd.FileName)
            End If
        End Using
    End Sub

    Private Sub butClose_Click(sender As Object, e As EventArgs) Handles butClose.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Each record becomes one row of ten text columns, in the order of the column definitions,
    ''' which the numeric indexes below must follow.
    ''' </summary>
    Private Sub SaveErrors(fileName As String)
        Using dt As DataTable = New DataTable()
            dt.Columns.Add("Message", GetType(String))
            dt.Columns.Add("WooPLU", GetType(String))
            dt.Columns.Add("WooProdID", GetType(String))
            dt.Columns.Add("WooProdName", GetType(String))
            dt.Columns.Add("WooVarID", GetType(String))
            dt.Columns.Add("WooVarName", GetType(String))
            dt.Columns.Add("IxrorioProdCode", GetType(String))
            dt.Columns.Add("IxrorioProdName", GetType(String))
            dt.Columns.Add("SmsProdID", GetType(String))
            dt.Columns.Add("SmsProdName", GetType(String))
            For Each re As WooProductResolveError In _resolveErrors
                Dim newRow As DataRow = dt.NewRow()
                ' Missing text is written as the literal "(null)" so empty and missing fields stay
                ' distinguishable in the file.
                newRow(0) = If(re.Message, "(null)")
                newRow(1) = If(re.WooPLU, "(null)")
                ' Unlike its neighbours, WooProdID is converted without a null fallback.
                newRow(2) = re.WooProdID.ToString()
                newRow(3) = If(re.WooProdName, "(null)")
                ' The ?. yields Nothing when WooVarID has no value, which then falls back to
                ' "(null)".
                newRow(4) = If(re.WooVarID?.ToString(), "(null)")
                newRow(5) = If(re.WooVarName, "(null)")
                newRow(6) = If(re.IxrorioProdCode, "(null)")
                newRow(7) = If(re.IxrorioProdName, "(null)")
                newRow(8) = If(re.SmsProdID?.ToString(), "(null)")
                newRow(9) = If(re.SmsProdName, "(null)")
                dt.Rows.Add(newRow)
            Next
            Csv.Save(fileName, True, dt)
        End Using
    End Sub
End Class
