Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports Valtatia.EmailTemplate
Imports Xunit

Public Class TemplateProcessorTests

    Private Const Xslt As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" xmlns:ext=""urn:XsltExtensions"">" &
        "<xsl:output method=""html""/>" &
        "<xsl:template match=""/Order""><xsl:message>Order <xsl:value-of select=""@id""/></xsl:message>" &
        "<html><body><p><xsl:value-of select=""Name""/></p><xsl:value-of disable-output-escaping=""yes"" select=""ext:InlineImage('logo.png', 'Logo')""/></body></html>" &
        "</xsl:template></xsl:stylesheet>"

    <Fact>
    Public Sub RendersSubjectBodyAndInlineImage()
        Dim tp = TemplateProcessor.FromStream(New MemoryStream(Encoding.UTF8.GetBytes(Xslt)))
        Dim requested As String = Nothing
        AddHandler tp.RequestingInlineImage,
            Sub(s, e)
                requested = e.FileName
                Using bmp As New Bitmap(3, 2), ms As New MemoryStream
                    bmp.Save(ms, Imaging.ImageFormat.Bmp)
                    e.Bytes = ms.ToArray()
                End Using
            End Sub

        tp.Process(XDocument.Parse("<Order id=""42""><Name>Widgets</Name></Order>"))
        Dim msg = tp.AsMailMessage("from@example.test", "a@example.test;b@example.test", Nothing, Nothing)

        Assert.Equal("logo.png", requested)
        Assert.Equal("Order 42", msg.Subject)
        Assert.Equal(2, msg.To.Count)
        Assert.Contains("<p>Widgets</p>", msg.Body)
        Dim att = Assert.Single(msg.Attachments)
        Assert.Equal("image/png", att.ContentType.MediaType)
        Assert.Contains($"<img src=""cid:{att.ContentId}"" style=""width: 3px; height: 2px;"" alt=""Logo""", msg.Body)
    End Sub

End Class
