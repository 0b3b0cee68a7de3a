Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

''' <summary>
''' Modal editor for a connection string: a text box with OK and Cancel.
''' </summary>
Public Class ConnectionStringEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' Modal style makes the property grid show a "..." button that calls EditValue.
    ''' </summary>
    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        ' Without the editor service, for example when provider is Nothing, the value comes back
        ' unchanged and no form opens.
        Dim edSvc = TryCast(provider?.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If edSvc Is Nothing Then Return value

        Using frm As New Form With {.Text = "Connection String", .Size = New Size(560, 200), .FormBorderStyle = FormBorderStyle.SizableToolWindow,
                                    .StartPosition = FormStartPosition.CenterParent, .ShowInTaskbar = False}
            ' A Nothing value shows an empty box.
            Dim txt As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Text = CStr(value)}
            Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim butCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim butOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            ' With right-to-left flow, the first control added sits at the right edge. Cancel ends
            ' up rightmost with OK to its left.
            pnl.Controls.AddRange({butCancel, butOk})
            frm.Controls.AddRange({txt, pnl})
            ' The text box keeps its default AcceptsReturn of False, so Enter triggers OK even
            ' though it is multiline. Escape triggers Cancel.
            frm.AcceptButton = butOk
            frm.CancelButton = butCancel

            ' Only OK returns the edited text. Cancel or closing the form falls through and
            ' returns the original value.
            If edSvc.ShowDialog(frm) = DialogResult.OK Then Return txt.Text
        End Using
        Return value
    End Function
End Class

''' <summary>
''' Opens frmSslThumbprintEdtorForm on the thumbprint list; OK updates the list in place.
''' </summary>
Public Class SslThumbprintEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        Dim edSvc = TryCast(provider?.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        ' A Nothing list is returned at once, so the form is never opened without a list to edit.
        If edSvc Is Nothing OrElse value Is Nothing Then Return value

        Using frm As New frmSslThumbprintEdtorForm With {.ThumbprintList = value}
            ' The dialog result is not checked. The same list object is handed back whichever
            ' button closes the form.
            edSvc.ShowDialog(frm)
        End Using
        Return value
    End Function
End Class
