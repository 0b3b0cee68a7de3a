' Turns an XSLT template and an XML document into the parts of an HTML email. FromStream compiles
' the stylesheet once. Each Process call runs it with a message listener and an extension object,
' which fill Subject, Body and Images. AsMailMessage packages what the last Process left. The
' first time the template asks for an inline image, its bytes are fetched through the
' RequestingInlineImage event.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Xsl

''' <summary>
''' Renders an XSLT template over an XML document into an HTML body, a subject (the joined
''' xsl:message texts) and the inline images the template asked for.
''' </summary>
<DefaultEvent("RequestingInlineImage")>
Public Class TemplateProcessor

    Private m_xctTranslator As XslCompiledTransform

    Public Event RequestingInlineImage(ByVal sender As Object, ByVal e As RequestingInlineImageEventArgs)

    ''' <summary>
    ''' Keeps its previous value when a run emits no xsl:message, which is why it starts empty
    ''' rather than Nothing.
    ''' </summary>
    Public Property Subject As String = String.Empty

    Public Property Body As String = String.Empty

    ''' <summary>
    ''' Shared with the extension object during Process, which appends each newly fetched image;
    ''' AsMailMessage turns every entry into an attachment.
    ''' </summary>
    Public ReadOnly Property Images As New List(Of EmailImage)

    ''' <summary>
    ''' Compiles the stylesheet from the stream. The returned processor is bound to this one
    ''' template for its lifetime.
    ''' </summary>
    Public Shared Function FromStream(ByVal sStream As Stream) As TemplateProcessor

        Dim xctTranslator As New XslCompiledTransform()

        Using xmlData As New XmlTextReader(sStream) With {.XmlResolver = Nothing}
            ' Trusted settings enable document() and embedded script in the template, and the null
            ' stylesheet resolver leaves external resources unresolved.
            xctTranslator.Load(xmlData, XsltSettings.TrustedXslt, Nothing)
        End Using

        Return New TemplateProcessor With {.m_xctTranslator = xctTranslator}

    End Function

    ''' <summary>
    ''' Runs the template over xdData. Subject is replaced only when the template emitted at
    ''' least one message.
    ''' </summary>
    Public Sub Process(ByVal xdData As XDocument)

        Dim sbBody As New StringBuilder
        Dim xalArgs As New XsltArgumentList

        ' The listener subscribes to this argument list, so it must exist before the transform
        ' runs in order to see every xsl:message.
        Dim xlListener As New XsltMessageListener(xalArgs)

        ' Both the list and the extension object's name cache start fresh on each run, so images
        ' never carry over from an earlier Process.
        Images.Clear()

        xalArgs.AddExtensionObject("urn:XsltExtensions", New XsltExtensions(Me, Images))

        Using xmlData As New MemoryStream

            xdData.Save(xmlData)

            ' Save leaves the stream at its end, so it is rewound for the reader to start at the
            ' document's first byte.
            xmlData.Seek(0, SeekOrigin.Begin)

            Using xmlReader As New XmlTextReader(xmlData) With {.XmlResolver = Nothing}

                ' The writer takes the stylesheet's own xsl:output settings, so the template
                ' decides how the body is written.
                Using xmlWriter As XmlWriter = XmlWriter.Create(sbBody, m_xctTranslator.OutputSettings)

                    ' The transform must finish before attachments are built, because each
                    ' InlineImage call made here fills Images.
                    m_xctTranslator.Transform(xmlReader, xalArgs, xmlWriter)

                    xmlWriter.Flush()

                End Using

            End Using

        End Using

        ' Messages are joined with no separator, so "Order " and "42" give the subject "Order 42";
        ' with no messages, Subject stays as it was.
        If xlListener.MessageList.Count > 0 Then
            Subject = xlListener.Message
        End If

        Body = sbBody.ToString()

    End Sub

    ''' <summary>
    ''' Builds an HTML message from the last Process. The address lists are ';'-separated; CC
    ''' and BCC may be Nothing. Each inline image travels as an inline attachment under its
    ''' Content-ID.
    ''' </summary>
    Public Function AsMailMessage(ByVal strFrom As String, ByVal strTo As String, ByVal strCC As String, ByVal strBCC As String) As MailMessage

        Dim mmMessage As New MailMessage()
        Dim mlAttachment As Attachment

        mmMessage.From = New MailAddress(strFrom)

        For Each itmI As String In strTo.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            mmMessage.To.Add(New MailAddress(itmI))
        Next

        ' CC and BCC are skipped when Nothing or empty, and each part is passed as text for the
        ' collection to parse.
        If Not String.IsNullOrEmpty(strCC) Then
            For Each itmI As String In strCC.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
                mmMessage.CC.Add(itmI)
            Next
        End If

        If Not String.IsNullOrEmpty(strBCC) Then
            For Each itmI As String In strBCC.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
                mmMessage.Bcc.Add(itmI)
            Next
        End If

        mmMessage.Subject = Subject
        mmMessage.Body = Body
        mmMessage.IsBodyHtml = True

        For Each itmI As EmailImage In Images

            ' The stream belongs to the attachment and is closed when the message is disposed.
            mlAttachment = New Attachment(New MemoryStream(itmI.Contents), New System.Net.Mime.ContentType(itmI.MimeType))

            ' Matches the cid: reference that InlineImage wrote into the body's img tag.
            mlAttachment.ContentId = itmI.ContentID
            mlAttachment.ContentDisposition.Inline = True
            mlAttachment.ContentDisposition.DispositionType = "inline"

            mmMessage.Attachments.Add(mlAttachment)
        Next

        Return mmMessage

    End Function

    ''' <summary>
    ''' Returns Nothing when no handler is attached or no handler set Bytes.
    ''' </summary>
    Private Function GetAttachmentProxy(ByVal strFileName As String) As Byte()

        Dim req As New RequestingInlineImageEventArgs(strFileName)

        RaiseEvent RequestingInlineImage(Me, req)

        Return req.Bytes

    End Function

    Private Class XsltMessageListener

        Private WithEvents m_xalArgs As XsltArgumentList

        Public ReadOnly Property MessageList As New List(Of String)

        Public ReadOnly Property Message As String
            Get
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
    ''' Its public methods become functions the template can call through the namespace under which
    ''' Process registers it.
    ''' </summary>
    Private Class XsltExtensions

        ''' <summary>
        ''' Keyed by lower-cased file name, so Logo.png and logo.png share one image and one
        ''' attachment.
        ''' </summary>
        Private m_dicInlineImages As New Dictionary(Of String, EmailImage)
        Private m_tpProcessor As TemplateProcessor
        Private m_lstInlineImages As List(Of EmailImage)

        Public Sub New(ByVal tpProcessor As TemplateProcessor, ByVal lstInlineImages As List(Of EmailImage))
            m_tpProcessor = tpProcessor
            m_lstInlineImages = lstInlineImages
        End Sub

        Public Function FormatDateTime(ByVal dInput As DateTime, ByVal strFormat As String) As String
            Return dInput.ToString(strFormat)
        End Function

        Public Function FormatCurrency(ByVal decInput As Decimal) As String
            ' Formats as currency with two decimals, using the current culture's symbol and
            ' separators.
            Return decInput.ToString("C2")
        End Function

        ''' <summary>
        ''' These overloads let the template pass one, two or three arguments; a missing alt or
        ''' title becomes an empty attribute.
        ''' </summary>
        Public Function InlineImage(ByVal strFileName As String) As String
            Return Me.InlineImage(strFileName, Nothing, Nothing)
        End Function

        Public Function InlineImage(ByVal strFileName As String, ByVal strAltText As String) As String
            Return Me.InlineImage(strFileName, strAltText, Nothing)
        End Function

        Public Function InlineImage(ByVal strFileName As String, ByVal strAltText As String, ByVal strTitle As String) As String

            Dim iiImage As EmailImage = Nothing

            Try

                If m_dicInlineImages.ContainsKey(strFileName.ToLower()) Then
                    iiImage = m_dicInlineImages(strFileName.ToLower())
                Else
                    Dim abytData As Byte() = m_tpProcessor.GetAttachmentProxy(strFileName)
                    ' When the host returns Nothing, nothing is cached, so a later call for the
                    ' same file asks the host again.
                    If abytData IsNot Nothing Then
                        iiImage = New EmailImage(abytData)
                        m_dicInlineImages.Add(strFileName.ToLower(), iiImage)
                        m_lstInlineImages.Add(iiImage)
                    End If
                End If

                If iiImage IsNot Nothing Then
                    ' Width and height are the decoded image's pixel size, and alt and title are
                    ' attribute-encoded.
                    Return String.Format("<img src=""cid:{0}"" style=""width: {1}px; height: {2}px;"" alt=""{3}"" title=""{4}"" />",
                                         iiImage.ContentID, iiImage.Width, iiImage.Height,
                                         HttpUtility.HtmlAttributeEncode(If(strAltText, String.Empty)),
                                         HttpUtility.HtmlAttributeEncode(If(strTitle, String.Empty)))
                End If

                Return String.Empty

            Catch ex As Exception
                ' Any failure, such as bytes that are not a readable image, gives an empty string
                ' so the transform goes on without that image.
                Return String.Empty
            End Try

        End Function

    End Class

End Class
