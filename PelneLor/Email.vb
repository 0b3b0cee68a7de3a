' Builds and sends one notification email with a sender, semicolon-separated recipients, subject,
' body text, inline images and file attachments. The factory methods take the addresses from a
' supplier object, and callers then fill Body, Images and Attachments. SendAsync turns all of this
' into a MailMessage and hands it to EmailProcessor.SendMailAsync. Send failures are logged rather
' than raised.
Imports System.Net.Mail

Imports Valtatia.Logging
Imports PelneLor.Data

Friend Class Email

#Region " Variables "

    Private m_strFrom As String
    Private m_strTo As String
    Private m_strSubject As String

    Private m_sbBodyText As New Text.StringBuilder
    Private m_blnIsBodyHtml As Boolean = False
    Private m_lstImages As New List(Of EmailImage)
    Private m_lstAttachments As New List(Of EmailAttachment)

#End Region

#Region " Constructors/ Factories "

    Public Shared Function CreateCaterCareExceptionEmail(ccsSupplier As CaterCareSupplier, strSubject As String) As Email
        Return New Email(ccsSupplier.CaterCareEmailFrom, ccsSupplier.CaterCareEmailExceptionTo, strSubject)
    End Function

    Public Shared Function CreateSpotlessExceptionEmail(ssSupplier As SpotlessSupplier, strSubject As String) As Email
        Return New Email(ssSupplier.EmailFrom, ssSupplier.EmailExceptionTo, strSubject)
    End Function

    Public Sub New(strFrom As String, strTo As String, strSubject As String)
        Me.m_strFrom = strFrom
        Me.m_strTo = strTo
        Me.m_strSubject = strSubject
    End Sub

#End Region

#Region " Properties "

    Public Property EmailFrom As String
        Get
            Return Me.m_strFrom
        End Get
        Set(value As String)
            Me.m_strFrom = value
        End Set
    End Property

    Public Property EmailTo As String
        Get
            Return Me.m_strTo
        End Get
        Set(value As String)
            Me.m_strTo = value
        End Set
    End Property

    ''' <summary>
    ''' Returned as the live builder so callers append to it directly; its text is read only when
    ''' SendAsync runs.
    ''' </summary>
    Public ReadOnly Property Body As System.Text.StringBuilder
        Get
            Return Me.m_sbBodyText
        End Get
    End Property

    Public Property IsBodyHtml As Boolean
        Get
            Return Me.m_blnIsBodyHtml
        End Get
        Set(value As Boolean)
            Me.m_blnIsBodyHtml = value
        End Set
    End Property

    ''' <summary>
    ''' Both lists are the instances SendAsync reads, so items must be added before sending.
    ''' </summary>
    Public ReadOnly Property Images As List(Of EmailImage)
        Get
            Return Me.m_lstImages
        End Get
    End Property

    Public ReadOnly Property Attachments As List(Of EmailAttachment)
        Get
            Return Me.m_lstAttachments
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Async Function SendAsync() As Task
        Try
            Dim mmMessage As New MailMessage
            Dim scSmtp As New SmtpClient(Settings.EmailServer, Settings.EmailPort)
            Dim lstImageStreams As New List(Of IO.MemoryStream)

            mmMessage.From = New MailAddress(Me.m_strFrom)
            For Each strTo In Me.m_strTo.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                mmMessage.To.Add(New MailAddress(strTo))
            Next
            mmMessage.Subject = Me.m_strSubject
            mmMessage.Body = Me.m_sbBodyText.ToString
            mmMessage.IsBodyHtml = Me.m_blnIsBodyHtml

            For Each eiImage In Me.m_lstImages
                ' Each stream is kept in lstImageStreams because the attachment reads from it
                ' during sending; it is disposed only after the send completes.
                Dim msImageStream As New IO.MemoryStream(eiImage.Contents)
                Dim aAttachment As Attachment

                lstImageStreams.Add(msImageStream)
                aAttachment = New Attachment(msImageStream, New Net.Mime.ContentType(eiImage.MimeType))
                ' The ContentId lets an HTML body show the image through a cid: reference instead
                ' of as a separate file.
                aAttachment.ContentId = eiImage.ContentID
                aAttachment.ContentDisposition.Inline = True
                aAttachment.ContentDisposition.DispositionType = "inline"
                mmMessage.Attachments.Add(aAttachment)
            Next
            For Each eaAttachment In Me.m_lstAttachments
                Dim msAttStream As New IO.MemoryStream(eaAttachment.Contents)
                Dim aAttachment As Attachment

                lstImageStreams.Add(msAttStream)
                aAttachment = New Attachment(msAttStream, New Net.Mime.ContentType(eaAttachment.MimeType))
                aAttachment.ContentDisposition.Inline = False
                aAttachment.ContentDisposition.DispositionType = "attachment"
                mmMessage.Attachments.Add(aAttachment)
            Next

            ' Awaited before the streams are disposed, since disposing them earlier would leave
            ' the attachments with nothing to read.
            Await EmailProcessor.SendMailAsync(mmMessage)

            For Each msImage In lstImageStreams
                msImage.Dispose()
            Next

        Catch ex As Exception
            ' Any exception while building or sending is logged under "Email" and swallowed, so
            ' the returned Task still completes normally and callers cannot tell the mail failed.
            Log.LogError("Email", ex)
        End Try
    End Function

#End Region

End Class
