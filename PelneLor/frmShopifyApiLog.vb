' Shows a live list of Shopify API requests captured by a RequestLogger, which is created when the
' form loads and disposed when it closes. Each processed request is added to the list box and
' selected, and the selection fills the detail fields.
Imports Valtatia.Shopify
Public Class frmShopifyApiLog
    Private WithEvents m_rlLogger As RequestLogger

    Private Sub frmApiLog_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_rlLogger = New RequestLogger()
    End Sub

    Private Sub frmApiLog_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Clearing the field after Dispose means a repeated Closing skips a second disposal.
        If m_rlLogger IsNot Nothing Then
            m_rlLogger.Dispose()
            m_rlLogger = Nothing
        End If
    End Sub

    Private Sub m_rlLogger_RequestProcessed(sender As Object, e As RequestProcessedEventArgs) Handles m_rlLogger.RequestProcessed
        ' The event may be raised off the UI thread, and BeginInvoke queues the add there without
        ' blocking the logger. Items.Add returns the new index, so the newest request becomes
        ' selected and its details are shown.
        If InvokeRequired Then
            BeginInvoke(Sub() lbRequests.SelectedIndex = lbRequests.Items.Add(e.Data))
        Else : lbRequests.SelectedIndex = lbRequests.Items.Add(e.Data)
        End If
    End Sub

    Private Sub lbRequests_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbRequests.SelectedIndexChanged
        Dim prSelected As ProcessedRequest = TryCast(lbRequests.SelectedItem, ProcessedRequest)

        If prSelected IsNot Nothing Then
            lblRequestUri.Text = prSelected.RequestUri.ToString()
            lblRequestMethod.Text = prSelected.RequestMethod
            txtRequestBody.Text = prSelected.RequestBody

            ' Shows the numeric value and then the enum name, so code 404 named NotFound reads
            ' "404 NotFound".
            lblResponseStatusCode.Text = CInt(prSelected.ResponseCode) & " " & prSelected.ResponseCode.ToString()
            txtResponseBody.Text = prSelected.ResponseBody
        Else
            ' Clears all fields when nothing is selected or the item is not a ProcessedRequest.
            lblRequestUri.Text = String.Empty
            lblRequestMethod.Text = String.Empty
            txtRequestBody.Text = String.Empty

            lblResponseStatusCode.Text = String.Empty
            txtResponseBody.Text = String.Empty
        End If
    End Sub
End Class
