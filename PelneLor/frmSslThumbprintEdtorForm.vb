Imports System.ComponentModel
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Public Class frmSslThumbprintEdtorForm

    Public Property ThumbprintList As List(Of SslThumbprint)
        Get
            Return m_lstThumbprintList
        End Get
        Set(value As List(Of SslThumbprint))
            m_lstThumbprintList = value
            ' The caller's list stays untouched until OK copies the edits back through UpdateList.
            m_blThumbprints = Thumbprint.LoadValues(value)
        End Set
    End Property
    Dim m_lstThumbprintList As List(Of SslThumbprint)
    Dim m_blThumbprints As BindingList(Of Thumbprint)

    ''' <summary>
    ''' Raises PropertyChanged only when a value really changes, so the BindingList can refresh the
    ''' list box text after a rename.
    ''' </summary>
    Private Class Thumbprint
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' BindingList.AddNew needs this parameterless constructor; new entries start as "New
        ''' thumbprint" with an empty hash.
        ''' </summary>
        Sub New()
        End Sub

        Private Sub New(strHost As String, strThumbprint As String)
            m_strName = strHost
            m_strThumbprint = strThumbprint
        End Sub
        ''' <summary>
        ''' Syncs by position and reuses the existing SslThumbprint objects, assigning a field only
        ''' when it differs. Example: with 3 source items and 1 destination item, index 0 is updated
        ''' and indexes 1 and 2 are appended. With 2 source items and 3 destination items, indexes 0
        ''' and 1 are updated and the trailing item is removed below.
        ''' </summary>
        Public Shared Sub UpdateList(blSource As BindingList(Of Thumbprint), lstDestination As List(Of SslThumbprint))

            For intI As Integer = 0 To blSource.Count - 1
                If intI >= lstDestination.Count Then
                    lstDestination.Add(New SslThumbprint() With {.Name = blSource(intI).Name, .Thumbprint = blSource(intI).Thumbprint})
                Else
                    If Not Equals(blSource(intI).Name, lstDestination(intI).Name) Then
                        lstDestination(intI).Name = blSource(intI).Name
                    End If
                    If Not Equals(blSource(intI).Thumbprint, lstDestination(intI).Thumbprint) Then
                        lstDestination(intI).Thumbprint = blSource(intI).Thumbprint
                    End If
                End If
            Next
            ' Removes extra items from the end, so the destination finishes with exactly
            ' blSource.Count entries in source order.
            While lstDestination.Count > blSource.Count
                lstDestination.RemoveAt(lstDestination.Count - 1)
            End While
        End Sub

        Public Shared Function LoadValues(lstThumbprints As List(Of SslThumbprint)) As BindingList(Of Thumbprint)
            Dim blList As New BindingList(Of Thumbprint)
            For Each tThumbprint As SslThumbprint In lstThumbprints
                blList.Add(New Thumbprint(tThumbprint.Name, tThumbprint.Thumbprint))
            Next
            Return blList
        End Function

        ''' <summary>
        ''' Limits the property grid to Name and Thumbprint, leaving out Editor and the event. Edits
        ''' go straight through to the wrapped Thumbprint, so they raise its change notifications.
        ''' </summary>
        Public Class Proxy
            Dim m_tThumb As Thumbprint

            Public Property Name As String
                Get
                    Return m_tThumb.Name
                End Get
                Set(value As String)
                    m_tThumb.Name = value
                End Set
            End Property

            Public Property Thumbprint As String
                Get
                    Return m_tThumb.Thumbprint
                End Get
                Set(value As String)
                    m_tThumb.Thumbprint = value
                End Set
            End Property

            Public Sub New(tThumbprint As Thumbprint)
                m_tThumb = tThumbprint
            End Sub
        End Class

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Dim m_strName As String = "New thumbprint"
        Public Property Name As String
            Get
                Return m_strName
            End Get
            Set(value As String)
                ' The shared Object.Equals also handles a Nothing value on either side.
                If Not Equals(m_strName, value) Then
                    m_strName = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If
            End Set
        End Property

        Dim m_strThumbprint As String = String.Empty
        Public Property Thumbprint As String
            Get
                Return m_strThumbprint
            End Get
            Set(value As String)
                If Not Equals(m_strThumbprint, value) Then
                    m_strThumbprint = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Thumbprint"))
                End If
            End Set
        End Property


        ''' <summary>
        ''' One proxy is made per entry when the entry is constructed, and it keeps returning that
        ''' same wrapper.
        ''' </summary>
        Public ReadOnly Property Editor As Proxy = New Proxy(Me)

    End Class

    Private Sub frmSslThumbprintEdtorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The grid and the list box share the same data source, so the binding's "Editor" member
        ' follows the list box selection and the grid always shows the current entry.
        pgProperties.DataBindings.Add(New Binding("SelectedObject", m_blThumbprints, "Editor"))
        lbThumbprints.DataSource = m_blThumbprints
        lbThumbprints.DisplayMember = "Name"
    End Sub

    Private Sub lbThumbprints_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbThumbprints.SelectedIndexChanged
        If lbThumbprints.SelectedIndex >= 0 Then
            butRemove.Enabled = True
            pgProperties.Enabled = True
            txtHost.Enabled = True
            butGet.Enabled = True
        Else
            butRemove.Enabled = False
            pgProperties.Enabled = False
            txtHost.Enabled = False
            butGet.Enabled = False
        End If
    End Sub

    Private Sub butAdd_Click(sender As Object, e As EventArgs) Handles butAdd.Click
        ' Uses the parameterless constructor, then selects the new last item so it can be edited
        ' at once.
        m_blThumbprints.AddNew()
        lbThumbprints.SelectedIndex = m_blThumbprints.Count - 1
        butRemove.Enabled = True
        pgProperties.Enabled = True
        txtHost.Enabled = True
        butGet.Enabled = True
    End Sub

    Private Sub butRemove_Click(sender As Object, e As EventArgs) Handles butRemove.Click
        m_blThumbprints.Remove(DirectCast(lbThumbprints.SelectedItem, Thumbprint))
    End Sub

    Private Sub butGet_Click(sender As Object, e As EventArgs) Handles butGet.Click
        ' The request below runs synchronously, so every control is disabled to stop the selection
        ' or the dialog from changing before the hash is written.
        Try
            butAdd.Enabled = False
            butRemove.Enabled = False
            pgProperties.Enabled = False
            txtHost.Enabled = False
            butGet.Enabled = False
            butOk.Enabled = False
            butCancel.Enabled = False

            ' The response content is discarded; only the TLS handshake matters, because it fills
            ' ServicePoint.Certificate.
            Dim wrWebRequest = DirectCast(WebRequest.Create("https://" & txtHost.Text), HttpWebRequest)
            Dim exRequest As Exception = Nothing
            ' A failure after the handshake, such as an HTTP error status, still leaves a
            ' certificate, so the exception is kept rather than reported straight away.
            Try
                Using response As HttpWebResponse = DirectCast(wrWebRequest.GetResponse(), HttpWebResponse)
                    response.Close()
                End Using
            Catch ex As WebException
                exRequest = ex
                ' Closes the error response so its connection is released.
                If ex.Response IsNot Nothing Then ex.Response.Close()
            Catch ex As Exception
                exRequest = ex
            End Try

            Dim _servicePoint = wrWebRequest.ServicePoint

            ' This is Nothing if no handshake took place. The request's failure is then rethrown,
            ' and the outer handler reports the error.
            Dim cCert As X509Certificate = _servicePoint.Certificate
            If cCert Is Nothing AndAlso exRequest IsNot Nothing Then Throw exRequest

            ' Sets the hash through the property setter, so PropertyChanged refreshes the grid.
            ' GetCertHashString gives the certificate hash as a hex string.
            m_blThumbprints(lbThumbprints.SelectedIndex).Thumbprint = cCert.GetCertHashString()

        Catch ex As Exception
            MessageBox.Show(Me, "Error getting SSL certificate." & vbCrLf & vbCrLf & ex.GetType().Name + ": " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            butAdd.Enabled = True
            ' Restores each control from the current selection instead of the state it had before
            ' the request.
            butRemove.Enabled = lbThumbprints.SelectedIndex >= 0
            pgProperties.Enabled = lbThumbprints.SelectedIndex >= 0
            txtHost.Enabled = lbThumbprints.SelectedIndex >= 0
            butGet.Enabled = lbThumbprints.SelectedIndex >= 0
            butOk.Enabled = True
            butCancel.Enabled = True
        End Try
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        ' Commits the edits only on OK.
        Thumbprint.UpdateList(m_blThumbprints, m_lstThumbprintList)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        ' Closes without copying back, so every edit is dropped.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub


End Class
