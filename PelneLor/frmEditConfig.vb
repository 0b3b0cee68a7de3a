''' <summary>
''' The settings screen: a property grid on the loaded Settings. OK saves them, Cancel leaves the
''' file as it was.
''' </summary>
Public Class frmEditConfig
    Inherits Form

    ''' <summary>
    ''' WithEvents lets the Handles clauses below wire the click handlers to these buttons created
    ''' in code.
    ''' </summary>
    Private WithEvents butOk As New Button With {.Text = "OK", .Name = "butOk"}
    Private WithEvents butCancel As New Button With {.Text = "Cancel", .Name = "butCancel"}
    Private WithEvents butEmail As New Button With {.Text = "Email...", .Name = "butEmail"}
    Friend ReadOnly pgSettings As New PropertyGrid With {.Dock = DockStyle.Fill, .Name = "pgSettings"}

    Public Sub New()
        Text = "Settings"
        Size = New Size(720, 640)
        StartPosition = FormStartPosition.CenterScreen

        ' RightToLeft puts the first added button rightmost: Cancel, then OK, then Email.
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        pnlButtons.Controls.AddRange({butCancel, butOk, butEmail})
        ' The bottom panel is later in the collection, so it docks first and the grid fills the
        ' rest.
        Controls.AddRange({pgSettings, pnlButtons})
        AcceptButton = butOk
        CancelButton = butCancel

        ' The grid edits the shared Settings object itself, so edits apply in memory at once, and
        ' only OK writes them to file.
        pgSettings.SelectedObject = Settings
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        ' Saving comes before closing, so if SaveSettings throws the dialog stays open.
        Settings.SaveSettings()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub butEmail_Click(sender As Object, e As EventArgs) Handles butEmail.Click
        Using frmEmail As New frmConfigEmail
            frmEmail.ShowDialog(Me)
        End Using
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
