' Loads a mail template from a file or stream into a TemplateProcessor, then merges an XML
' DataSource into it and sends the result over SMTP. Instances come only from the shared loaders.
' Callers set the addresses, Subject, DataSource and Attachments before calling Send. Send runs
' the processor, asks it for a MailMessage, adds each attachment from an in-memory stream, sends
' it, and disposes the message, the client and the streams. The processor's RequestingInlineImage
' event is re-raised from this class, so callers subscribe here and not to the private processor.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Xsl

''' <summary>
''' Makes RequestingInlineImage the event a designer picks by default for this component.
''' </summary>
<DefaultEvent("RequestingInlineImage")>
Public Class Email

    '---------------------------------------------------------------------------------------------------
    ' Private members
    '---------------------------------------------------------------------------------------------------
    Private WithEvents m_tpProcessor As TemplateProcessor

    '---------------------------------------------------------------------------------------------------
    ' Events
    '---------------------------------------------------------------------------------------------------
    Public Event RequestingInlineImage(ByVal sender As Object, ByVal e As RequestingInlineImageEventArgs)

    '---------------------------------------------------------------------------------------------------
    ' Public Properties
    '---------------------------------------------------------------------------------------------------

    ' -------------------------------------------------------------------------------------
    '   Property ToAddress
    ' -------------------------------------------------------------------------------------
    Public Property ToAddress As String

    ' -------------------------------------------------------------------------------------
    '   Property CCAddress
    ' -------------------------------------------------------------------------------------
    Public Property CCAddress As String

    ' -------------------------------------------------------------------------------------
    '   Property BCCAddress
    ' -------------------------------------------------------------------------------------
    Public Property BCCAddress As String

    ' -------------------------------------------------------------------------------------
    '   Property Subject
    ' -------------------------------------------------------------------------------------
    Public Property Subject As String = String.Empty

    ' -------------------------------------------------------------------------------------
    '   Property DataSource    
    ' -------------------------------------------------------------------------------------
    Public Property DataSource As XDocument

    ' -------------------------------------------------------------------------------------
    '   Property Attachments
    ' -------------------------------------------------------------------------------------
    Public ReadOnly Property Attachments As New List(Of EmailAttachment)

    '---------------------------------------------------------------------------------------------------
    ' Load generators
    '---------------------------------------------------------------------------------------------------

    Public Shared Function FromFile(ByVal strFileName As String) As Email

        ' The Using block closes the file as soon as FromStream returns, so whatever FromStream
        ' builds must not read the stream afterwards.
        Using fsFile As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return FromStream(fsFile)
        End Using

    End Function

    ''' <summary>
    ''' The caller keeps ownership of the stream, and it is not disposed here.
    ''' </summary>
    Public Shared Function FromStream(ByVal sStream As Stream) As Email

        Return New Email(TemplateProcessor.FromStream(sStream))

    End Function

    ''' <summary>
    ''' Being private, the constructor forces creation through FromFile or FromStream. Assigning the
    ''' WithEvents field also wires up the Handles routine below.
    ''' </summary>
    Private Sub New(ByVal tpProcessor As TemplateProcessor)
        m_tpProcessor = tpProcessor
    End Sub

    '---------------------------------------------------------------------------------------------------
    ' Public Methods
    '---------------------------------------------------------------------------------------------------
    Public Sub Send(ByVal strHost As String, ByVal intPort As Int32, ByVal blnUseSsl As Boolean,
                    ByVal strUser As String, ByVal strPass As String, ByVal strFrom As String)

        Dim stpClient As SmtpClient
        Dim mmMessage As MailMessage

        Dim msMemoryStream As MemoryStream
        ' Collects each attachment's backing stream so all of them can be disposed after sending,
        ' whether or not the send succeeds.
        Dim lstMemStreams As New List(Of MemoryStream)
        Dim mlAttachment As Attachment

        ' The subject is replaced only when the template emitted at least one message. The new
        ' value stays on this instance for later sends.
        m_tpProcessor.Subject = Subject
        m_tpProcessor.Process(DataSource)
        ' Reads the subject back so the property matches whatever the processor now holds.
        Subject = m_tpProcessor.Subject

        ' A new client is built for each send. UseDefaultCredentials must be set to False before
        ' Credentials, because setting it to False clears any credentials assigned earlier.
        stpClient = New SmtpClient(strHost, intPort) With {
            .EnableSsl = blnUseSsl,
            .DeliveryMethod = SmtpDeliveryMethod.Network,
            .UseDefaultCredentials = False,
            .Credentials = New NetworkCredential(strUser, strPass)
        }

        ' Built after Process, so the message carries the merged template output.
        mmMessage = m_tpProcessor.AsMailMessage(strFrom, ToAddress, CCAddress, BCCAddress)

        For Each itmI As EmailAttachment In Attachments

            ' The stream wraps the attachment's byte array without copying it. The array must
            ' therefore stay unchanged until the send completes.
            msMemoryStream = New MemoryStream(itmI.Contents)
            lstMemStreams.Add(msMemoryStream)

            ' ContentType throws if MimeType is Nothing or is not a valid media type string.
            mlAttachment = New Attachment(msMemoryStream, New System.Net.Mime.ContentType(itmI.MimeType))

            mlAttachment.Name = itmI.FileName
            ' Marks the part as a downloadable file rather than content shown in the body.
            mlAttachment.ContentDisposition.Inline = False
            mlAttachment.ContentDisposition.DispositionType = "attachment"

            mmMessage.Attachments.Add(mlAttachment)
        Next

        ' Cleanup runs whether Send succeeds or throws, and any exception still reaches the
        ' caller.
        Try
            stpClient.Send(mmMessage)
        Finally
            mmMessage.Dispose()
            stpClient.Dispose()
            For Each itmI In lstMemStreams
                itmI.Dispose()
            Next
        End Try

    End Sub


    '---------------------------------------------------------------------------------------------------
    ' Private Methods
    '---------------------------------------------------------------------------------------------------
    Private Sub m_tpProcessor_RequestingInlineImage(ByVal sender As Object, ByVal e As RequestingInlineImageEventArgs) Handles m_tpProcessor.RequestingInlineImage

        ' Passes the processor's e object on unchanged, with this Email as sender.
        RaiseEvent RequestingInlineImage(Me, e)

    End Sub

End Class
