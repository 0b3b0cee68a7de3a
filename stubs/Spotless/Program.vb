' Stand-in for the Spotless cXML invoice receiver that clsSpotlessUploadInvoice posts to
' (SpotlessSupplier.InvoiceUploadUri): it takes the POSTed cXML InvoiceDetailRequest, checks the
' HTTP Basic auth, writes every authorised document it receives to a folder and answers with a
' cXML Response whose Status says 200 OK, 400 Bad Request (well formed, but no complete invoice)
' or 406 Not Acceptable (not a cXML document); a wrong login gets 401. The HTTP status carries the
' same code, since the caller treats only a non-success HTTP status as a failed upload.
' Plain http only, so the caller's client certificate (https only) is not used.
' Usage: mono Spotless.exe [port=5090] [user=spotless] [password=spotless] [folder=received]
'        listens on http://127.0.0.1:port/ (any path).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module Program

    Private User, Password, Folder As String
    Private Received As Integer

    Sub Main(args As String())
        Dim strPort = Arg(args, 0, "5090")
        User = Arg(args, 1, "spotless")
        Password = Arg(args, 2, "spotless")
        Folder = Path.GetFullPath(Arg(args, 3, "received"))
        Directory.CreateDirectory(Folder)
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add("http://127.0.0.1:" & strPort & "/")
        hlListener.Start()
        Console.WriteLine("Spotless stand-in listening on http://127.0.0.1:" & strPort & "/, keeping documents in " & Folder)
        Do
            Dim ctx = hlListener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Reply(ctx, 500, "Internal Server Error", ex.Message)
            End Try
        Loop
    End Sub

    Private Function Arg(args As String(), intIndex As Integer, strDefault As String) As String
        Return If(args.Length > intIndex, args(intIndex), strDefault)
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        If ctx.Request.HttpMethod <> "POST" Then
            Reply(ctx, 405, "Method Not Allowed", "Only POST is accepted.")
            Return
        End If
        Dim strExpected = "Basic " & Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(User & ":" & Password))
        If ctx.Request.Headers("Authorization") <> strExpected Then
            ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""Spotless""")
            Reply(ctx, 401, "Unauthorized", "Basic authentication failed.")
            Return
        End If

        Dim abBody As Byte()
        Using msBody As New MemoryStream()
            ctx.Request.InputStream.CopyTo(msBody)
            abBody = msBody.ToArray()
        End Using
        Dim intCode As Integer, strText As String, strMessage As String = ""
        Try
            Dim xdDoc As New XmlDocument()
            Using xrReader = XmlReader.Create(New MemoryStream(abBody), New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing})
                xdDoc.Load(xrReader)
            End Using
            If xdDoc.DocumentElement.Name <> "cXML" Then Throw New XmlException("The root element is " & xdDoc.DocumentElement.Name & ", not cXML.")
            strMessage = CheckInvoice(xdDoc.DocumentElement)
            If strMessage Is Nothing Then
                intCode = 200 : strText = "OK"
            Else
                intCode = 400 : strText = "Bad Request"
            End If
        Catch ex As XmlException
            intCode = 406 : strText = "Not Acceptable" : strMessage = ex.Message
        End Try

        Received += 1
        Dim strFile = Path.Combine(Folder, $"{Date.UtcNow:yyyyMMdd-HHmmss}-{Received}-{intCode}.xml")
        File.WriteAllBytes(strFile, abBody)
        Console.WriteLine($"{ctx.Request.Url.AbsolutePath}: {intCode} {strText} {strMessage} -> {strFile}")
        Reply(ctx, intCode, strText, strMessage)
    End Sub

    ' Nothing when the document holds a complete invoice request, else what is missing.
    Private Function CheckInvoice(xeRoot As XmlElement) As String
        For Each strPath In {"Header/From/Credential", "Header/To/Credential", "Header/Sender/Credential",
                             "Request/InvoiceDetailRequest/InvoiceDetailRequestHeader[@invoiceID!='']",
                             "Request/InvoiceDetailRequest/InvoiceDetailSummary"}
            If xeRoot.SelectSingleNode(strPath) Is Nothing Then Return "Missing " & strPath & "."
        Next
        Return Nothing
    End Function

    Private Sub Reply(ctx As HttpListenerContext, intCode As Integer, strText As String, strMessage As String)
        Dim strPayloadID = $"{Date.UtcNow:yyyyMMddHHmmss}.{Received}@127.0.0.1"
        Dim xdReply = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
                                    New XElement("cXML", New XAttribute("payloadID", strPayloadID),
                                                 New XAttribute("timestamp", DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")),
                                                 New XElement("Response", New XElement("Status", New XAttribute("code", intCode), New XAttribute("text", strText), strMessage))))
        Dim abReply = Encoding.UTF8.GetBytes(xdReply.Declaration.ToString() & vbCrLf & xdReply.ToString())
        ctx.Response.StatusCode = intCode
        ctx.Response.ContentType = "text/xml; charset=UTF-8"
        ctx.Response.ContentLength64 = abReply.Length
        ctx.Response.OutputStream.Write(abReply, 0, abReply.Length)
        ctx.Response.Close()
    End Sub

End Module
