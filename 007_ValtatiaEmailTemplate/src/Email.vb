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
''' Marks RequestingInlineImage as the default event for designers. The host must handle it, or
''' no inline image ever appears in the body.
''' </summary>
<DefaultEvent("RequestingInlineImage")>
Public Class Email

    '---------------------------------------------------------------------------------------------------
    ' Private members
    '---------------------------------------------------------------------------------------------------
    Private m_xctTranslator As New XslCompiledTransform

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

        ' FileShare.Read lets other readers open the template while it compiles. The file is
        ' closed once Load has read the whole stylesheet.
        Using fsFile As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return FromStream(fsFile)
        End Using

    End Function

    ''' <summary>
    ''' Compiles the stylesheet from the stream. The returned Email is bound to this one
    ''' template for its lifetime.
    ''' </summary>
    Public Shared Function FromStream(ByVal sStream As Stream) As Email

        Dim xctTranslator As New XslCompiledTransform()

        ' With XmlResolver set to Nothing, external entities referenced by the stylesheet are
        ' not fetched.
        Using xmlData As New XmlTextReader(sStream) With {.XmlResolver = Nothing}
            ' TrustedXslt allows script blocks and the document() function. The Nothing
            ' resolver leaves xsl:import and xsl:include unresolved.
            xctTranslator.Load(xmlData, XsltSettings.TrustedXslt, Nothing)
        End Using

        Return New Email(xctTranslator)

    End Function

    ''' <summary>
    ''' Private, so every instance carries a compiled stylesheet. Callers go through FromFile or
    ''' FromStream.
    ''' </summary>
    Private Sub New(ByVal xctTranslator As XslCompiledTransform)
        m_xctTranslator = xctTranslator
    End Sub

    '---------------------------------------------------------------------------------------------------
    ' Public Methods
    '---------------------------------------------------------------------------------------------------
    Public Sub Send(ByVal strHost As String, ByVal intPort As Int32, ByVal blnUseSsl As Boolean,
                    ByVal strUser As String, ByVal strPass As String, ByVal strFrom As String)

        ' Send runs the template over DataSource, then builds and sends the message.
        ' DataSource and ToAddress must be set; if either is Nothing, Send throws before
        ' anything is sent.
        Dim lstInlineImages As New List(Of InlineImage)
        Dim sbBody As New StringBuilder
        Dim xalArgs As New XsltArgumentList

        ' This must exist before Transform runs. It subscribes to XsltMessageEncountered on
        ' xalArgs and collects every xsl:message for the subject.
        Dim xlListener As New XsltMessageListener(xalArgs)
        Dim extraExtensions As New XsltExtensions(Me, lstInlineImages)
        Dim stpClient As SmtpClient
        Dim mmMessage As MailMessage

        Dim msMemoryStream As MemoryStream
        Dim lstMemStreams As New List(Of MemoryStream)
        Dim mlAttachment As Attachment

        ' A template reaches FormatDateTime, FormatCurrency and InlineImage by declaring this
        ' namespace URI.
        xalArgs.AddExtensionObject("urn:XsltExtensions", extraExtensions)

        sbBody.Clear()
        Using xmlData As New MemoryStream

            DataSource.Save(xmlData)

            ' Save leaves the position at the end. Without this rewind the reader would see an
            ' empty document.
            xmlData.Seek(0, SeekOrigin.Begin)

            Using xmlReader As New XmlTextReader(xmlData) With {.XmlResolver = Nothing}

                ' Uses the stylesheet's own xsl:output settings, so the output method and
                ' indentation come from the template.
                Using xmlWriter As XmlWriter = XmlWriter.Create(sbBody, m_xctTranslator.OutputSettings)

                    ' The transform must finish before attachments are built, because each
                    ' InlineImage call made here fills lstInlineImages.
                    m_xctTranslator.Transform(xmlReader, xalArgs, xmlWriter)

                    xmlWriter.Flush()

                End Using

            End Using

        End Using

        ' Subject is replaced only when the template emitted at least one message. The new
        ' value stays on this instance for later sends.
        If xlListener.MessageList.Count > 0 Then
            Subject = xlListener.Message
        End If

        ' Explicit credentials are always sent; the process identity is never used.
        stpClient = New SmtpClient(strHost, intPort) With {
            .EnableSsl = blnUseSsl,
            .DeliveryMethod = SmtpDeliveryMethod.Network,
            .UseDefaultCredentials = False,
            .Credentials = New NetworkCredential(strUser, strPass)
        }

        mmMessage = New MailMessage()

        mmMessage.From = New MailAddress(strFrom)

        For Each itmI As String In ToAddress.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            mmMessage.To.Add(New MailAddress(itmI))
        Next

        ' CC and BCC are optional and follow the same ';' rule as To.
        If Not String.IsNullOrEmpty(CCAddress) Then
            For Each itmI As String In CCAddress.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
                mmMessage.CC.Add(itmI)
            Next
        End If

        If Not String.IsNullOrEmpty(BCCAddress) Then
            For Each itmI As String In BCCAddress.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
                mmMessage.Bcc.Add(itmI)
            Next
        End If

        mmMessage.Subject = Subject
        mmMessage.Body = sbBody.ToString()
        mmMessage.IsBodyHtml = True

        For Each itmI As InlineImage In lstInlineImages

            msMemoryStream = New MemoryStream(itmI.Contents)
            ' Streams are kept alive until after Send, because each attachment reads its
            ' stream only when the message is written.
            lstMemStreams.Add(msMemoryStream)

            mlAttachment = New Attachment(msMemoryStream, New System.Net.Mime.ContentType(itmI.MimeType))

            ' Must match the cid: reference that InlineImage wrote into the body, or the image
            ' shows as a broken link.
            mlAttachment.ContentId = itmI.ContentID
            mlAttachment.ContentDisposition.Inline = True
            mlAttachment.ContentDisposition.DispositionType = "inline"

            mmMessage.Attachments.Add(mlAttachment)
        Next

        For Each itmI As EmailAttachment In Attachments

            msMemoryStream = New MemoryStream(itmI.Contents)
            lstMemStreams.Add(msMemoryStream)

            mlAttachment = New Attachment(msMemoryStream, New System.Net.Mime.ContentType(itmI.MimeType))

            ' This is the name recipients see for the attached file.
            mlAttachment.Name = itmI.FileName
            mlAttachment.ContentDisposition.Inline = False
            mlAttachment.ContentDisposition.DispositionType = "attachment"

            mmMessage.Attachments.Add(mlAttachment)
        Next

        stpClient.Send(mmMessage)
        For Each itmI In lstMemStreams
            itmI.Dispose()
        Next

    End Sub


    '---------------------------------------------------------------------------------------------------
    ' Private Methods
    '---------------------------------------------------------------------------------------------------
    Private Function GetAttachmentProxy(ByVal strFileName As String) As Byte()

        ' Handlers run synchronously inside the transform. Whatever they leave in Bytes is
        ' returned, and InlineImage treats Nothing as no image.
        Dim req As New RequestingInlineImageEventArgs(strFileName)

        RaiseEvent RequestingInlineImage(Me, req)

        Return req.Bytes

    End Function


    '---------------------------------------------------------------------------------------------------
    ' Private Classes
    '---------------------------------------------------------------------------------------------------
    Private Class XsltMessageListener

        Private WithEvents m_xalArgs As XsltArgumentList

        ' -------------------------------------------------------------------------------------
        '   Property MessageList
        ' -------------------------------------------------------------------------------------
        Public ReadOnly Property MessageList As New List(Of String)

        ' -------------------------------------------------------------------------------------
        '   Property Message
        ' -------------------------------------------------------------------------------------
        Public ReadOnly Property Message As String
            Get
                ' Messages are joined with no separator, so "Order " and "42" give the subject
                ' "Order 42".
                Return String.Join("", MessageList.ToArray())
            End Get
        End Property

        Public Sub New(ByVal xalArgs As XsltArgumentList)
            m_xalArgs = xalArgs
        End Sub

        Private Sub m_xalArgs_XsltMessageEncountered(ByVal sender As Object, ByVal e As XsltMessageEncounteredEventArgs) Handles m_xalArgs.XsltMessageEncountered
            MessageList.Add(e.Message)
        End Sub

    End Class

    ''' <summary>
    ''' Extension object handed to the stylesheet; XSLT calls its public functions by name.
    ''' </summary>
    Private Class XsltExtensions

        ''' <summary>
        ''' Keyed by the lower-cased file name, so "Logo.PNG" and "logo.png" are fetched once
        ''' and share one ContentID.
        ''' </summary>
        Private m_dicInlineImages As New Dictionary(Of String, Email.InlineImage)
        Private m_eEmail As Email
        Private m_lstInlineImages As List(Of Email.InlineImage)

        Public Sub New(ByVal eEmail As Email, ByVal lstInlineImages As List(Of Email.InlineImage))
            m_eEmail = eEmail
            m_lstInlineImages = lstInlineImages
        End Sub

        Public Function FormatDateTime(ByVal dInput As DateTime, ByVal strFormat As String) As String
            ' Formats with the current thread culture.
            Return dInput.ToString(strFormat)
        End Function

        Public Function FormatCurrency(ByVal decInput As Decimal) As String
            ' Uses the current culture's currency symbol with two decimals; for example,
            ' 1234.5 becomes "$1,234.50" under en-US.
            Return decInput.ToString("C2")
        End Function

        Public Function InlineImage(ByVal strFileName As String) As String
            Return Me.InlineImage(strFileName, Nothing, Nothing)
        End Function

        Public Function InlineImage(ByVal strFileName As String, ByVal strAltText As String) As String
            Return Me.InlineImage(strFileName, strAltText, Nothing)
        End Function

        ''' <summary>
        ''' Returns img markup as a string, which XSLT outputs as escaped text unless it is
        ''' written with disable-output-escaping.
        ''' </summary>
        Public Function InlineImage(ByVal strFileName As String, ByVal strAltText As String, ByVal strTitle As String) As String

            Dim iiImage As Email.InlineImage = Nothing

            ' Any failure yields an empty string, so the image is dropped without stopping the
            ' transform. Failures include a Nothing file name, a throwing handler, or bytes
            ' that don't decode to a bitmap.
            Try

                If m_dicInlineImages.ContainsKey(strFileName.ToLower()) Then
                    iiImage = m_dicInlineImages(strFileName.ToLower())
                Else
                    Dim abytData As Byte() = m_eEmail.GetAttachmentProxy(strFileName)
                    If abytData IsNot Nothing Then
                        iiImage = New Email.InlineImage(abytData)
                        m_dicInlineImages.Add(strFileName.ToLower(), iiImage)
                        m_lstInlineImages.Add(iiImage)
                    End If
                End If

                If iiImage IsNot Nothing Then
                    ' Width and height are the decoded pixel size. Alt and title are
                    ' attribute-encoded, and Nothing becomes empty.
                    Return String.Format("<img src=""cid:{0}"" style=""width: {1}px; height: {2}px;"" alt=""{3}"" title=""{4}"" />",
                                         iiImage.ContentID, iiImage.Width, iiImage.Height,
                                         HttpUtility.HtmlAttributeEncode(If(strAltText, String.Empty)),
                                         HttpUtility.HtmlAttributeEncode(If(strTitle, String.Empty)))
                End If

                Return String.Empty

            Catch ex As Exception
                Return String.Empty
            End Try

        End Function

        Friend Function GetImages() As List(Of Email.InlineImage)

            Dim lstResult As New List(Of Email.InlineImage)

            For Each kvpI As KeyValuePair(Of String, Email.InlineImage) In m_dicInlineImages
                lstResult.Add(kvpI.Value)
            Next

            Return lstResult

        End Function

    End Class

    ''' <summary>
    ''' One embedded image, always re-encoded as PNG and given its own Content-ID.
    ''' </summary>
    Private Class InlineImage

        ' -------------------------------------------------------------------------------------
        '   Property ContentID
        ' -------------------------------------------------------------------------------------
        Public Property ContentID As String

        ' -------------------------------------------------------------------------------------
        '   Property MimeType
        ' -------------------------------------------------------------------------------------
        Public Property MimeType As String

        ' -------------------------------------------------------------------------------------
        '   Property Width
        ' -------------------------------------------------------------------------------------
        Public Property Width As Int32

        ' -------------------------------------------------------------------------------------
        '   Property Height
        ' -------------------------------------------------------------------------------------
        Public Property Height As Int32

        ' -------------------------------------------------------------------------------------
        '   Property Contents
        ' -------------------------------------------------------------------------------------
        Public Property Contents As Byte()

        Public Sub New(ByVal abytData As Byte())

            ContentID = Guid.NewGuid().ToString()

            Using msInput As New MemoryStream(abytData)
                ' DirectCast fails for images that decode to a metafile; the Catch in
                ' InlineImage turns that into an omitted image.
                Using bmpImage As Bitmap = DirectCast(Image.FromStream(msInput), Bitmap)
                    Using msOutput As New MemoryStream

                        ' Re-encoded to PNG whatever the source format, which is why MimeType
                        ' is fixed to image/png.
                        bmpImage.Save(msOutput, ImageFormat.Png)

                        MimeType = "image/png"
                        Width = bmpImage.Width
                        Height = bmpImage.Height
                        Contents = msOutput.ToArray()

                    End Using
                End Using
            End Using

        End Sub

    End Class

End Class
