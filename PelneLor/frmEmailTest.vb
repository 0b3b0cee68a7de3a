Imports System.Net.Mail
Imports Valtatia.OAuth2.Core

''' <summary>
''' Sends one message with the settings on the email screen (not yet saved) to an address the
''' user types.
''' </summary>
Public Class frmEmailTest

    Public Property Config As EmailProcessor.ConfigContainerSmtp
    Public Property KeyStore As OAuth2KeyStore

    Private Async Sub butSend_Click(sender As Object, e As EventArgs) Handles butSend.Click
        Try
            butSend.Enabled = False
            lblStatus.Text = "Sending..."
            Using mmMessage As New MailMessage(Config.SMTPEmailFrom, txtTo.Text.Trim(), "Test message", $"This is a test message sent at {DateTime.Now} to check the email settings.")
                Await EmailProcessor.SendAsync(mmMessage, Config, KeyStore)
            End Using
            lblStatus.Text = "The message was sent."
        Catch exception As Exception
            lblStatus.Text = $"Sending failed: {exception.GetType.Name}: {exception.Message}"
        Finally
            butSend.Enabled = True
        End Try
    End Sub

End Class
