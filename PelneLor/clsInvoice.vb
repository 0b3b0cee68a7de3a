' Builds an invoice as a cXML document from supplier settings, order details and a table of line
' items, then posts it over HTTP and returns the reply text. CompileInvoiceDocument assembles the
' header and request parts from the private Compile* functions, which read the supplier
' properties, so those properties must be set before compiling. CompileRequest sums the item rows
' once for the summary, while CompileInvoiceDetailItemArray walks the same rows again to emit one
' element per row. UploadInvoice serializes the document to bytes, adds optional
' client-certificate and basic authentication, sends it, and reads the reply through
' ReadFromStream.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Xml.Linq
Imports Valtatia.Logging

Public Class clsInvoice
#Region "Properties"
    ''' <summary>
    ''' Size of each read buffer in ReadFromStream; it also caps how many bytes a single Read call
    ''' is asked for.
    ''' </summary>
    Private Const STREAM_CHUNK_SIZE As Integer = 1024

    Private _SupplierID As String
    Public Property SupplierID() As String
        Get
            Return _SupplierID
        End Get
        Set(value As String)
            _SupplierID = value
        End Set
    End Property

    Private _SupplierName As String
    Public Property SupplierName() As String
        Get
            Return _SupplierName
        End Get
        Set(value As String)
            _SupplierName = value
        End Set
    End Property

    Private _SupplierABN As String
    Public Property SupplierABN() As String
        Get
            Return _SupplierABN
        End Get
        Set(value As String)
            _SupplierABN = value
        End Set
    End Property

    Private _SupplierEmail As String
    Public Property SupplierEmail() As String
        Get
            Return _SupplierEmail
        End Get
        Set(value As String)
            _SupplierEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Used twice: as the MincomAxis credential in From and as the Identity in the Sender header.
    ''' </summary>
    Private _SupplierAxisID As String
    Public Property SupplierAxisID() As String
        Get
            Return _SupplierAxisID
        End Get
        Set(value As String)
            _SupplierAxisID = value
        End Set
    End Property

    ''' <summary>
    ''' Copied verbatim into the deploymentMode attribute of the Request element.
    ''' </summary>
    Private _DeploymentMode As String
    Public Property DeploymentMode() As String
        Get
            Return _DeploymentMode
        End Get
        Set(value As String)
            _DeploymentMode = value
        End Set
    End Property
#End Region


#Region "Compile invoice"
    ''' <summary>
    ''' The items table needs the columns SubtotalAmount, Tax, LineNumber, Quantity, UnitOfMeasure,
    ''' UnitPrice, SupplierPartID, Description and NetAmount; a DBNull in a column that is converted
    ''' with CDec or CStr makes the conversion throw, so no document is returned.
    ''' </summary>
    Public Function CompileInvoiceDocument(strCompanyName As String, strCompanyStreet As String, strCompanySuburb As String, strCompanyState As String, strCompanyPostcode As String, intOrderID As Integer, strInvoiceID As String, dtInvoiceDate As DateTime, strSpotlessCustomerID As String, strSpotlessBranchID As String, strToMincomAxis As String, strOrderID As String, dtOrderDate As DateTime, dtItems As DataTable) As XDocument
        Dim dtNow As DateTime = DateTime.Now

        ' Build payloadID
        Dim strPayloadID As String = FormatDate(dtNow) & ".invoice.delivery." & CStr(intOrderID) & "@supplier.example"

        ' Build xml document
        Return New XDocument(New XDeclaration("1.0", "ISO-8859-1", ""),
                             New XElement("cXML", New XAttribute("version", "1.2.014"),
                                                  New XAttribute(XNamespace.Xml + "lang", "en"),
                                                  New XAttribute("timestamp", FormatDate(dtNow)),
                                                  New XAttribute("payloadID", strPayloadID),
                                                  New XElement("Header",
                                                               CompileHeaderFrom(),
                                                               CompileHeaderTo(strSpotlessBranchID, strToMincomAxis),
                                                               CompileHeaderSender()),
                                                  CompileRequest(strCompanyName, strCompanyStreet, strCompanySuburb, strCompanyState, strCompanyPostcode, strInvoiceID, dtInvoiceDate, strSpotlessCustomerID, strOrderID, dtOrderDate, dtItems)
                                                  )
                             )
    End Function


    ''' <summary>
    ''' Emits five credentials in a fixed order; their values are read from the properties when this
    ''' runs, not when they were set.
    ''' </summary>
    Private Function CompileHeaderFrom() As XElement
        Return New XElement("From",
                            New XElement("Credential", New XAttribute("domain", "SpotlessSupplierID"),
                                         New XElement("Identity", New XText(SupplierID))
                                         ),
                            New XElement("Credential", New XAttribute("domain", "SupplierName"),
                                         New XElement("Identity", New XText(SupplierName))
                                         ),
                            New XElement("Credential", New XAttribute("domain", "ABN"),
                                         New XElement("Identity", New XText(SupplierABN))
                                         ),
                            New XElement("Credential", New XAttribute("domain", "SupplierEmail"),
                                         New XElement("Identity", New XText(SupplierEmail))
                                         ),
                            New XElement("Credential", New XAttribute("domain", "MincomAxis"),
                                         New XElement("Identity", New XText(SupplierAxisID))
                                         )
                            )
    End Function


    ''' <summary>
    ''' The destination identities come from the caller, not from class state.
    ''' </summary>
    Private Function CompileHeaderTo(strSpotlessBranchID As String, strToMincomAxis As String) As XElement
        Return New XElement("To",
                            New XElement("Credential", New XAttribute("domain", "SpotlessBranchID"),
                                         New XElement("Identity", New XText(strSpotlessBranchID))
                                         ),
                            New XElement("Credential", New XAttribute("domain", "MincomAxis"),
                                         New XElement("Identity", New XText(strToMincomAxis))
                                         )
                            )
    End Function


    ''' <summary>
    ''' The sender identity repeats SupplierAxisID; the user agent text is fixed.
    ''' </summary>
    Private Function CompileHeaderSender() As XElement
        Return New XElement("Sender",
                            New XElement("Credential", New XAttribute("domain", "MinicomAxisTPID"),
                                         New XElement("Identity", New XText(SupplierAxisID))
                                         ),
                            New XElement("UserAgent", New XText("Valtatia Spotless integration for the Sales Management System"))
                            )
    End Function


    ''' <summary>
    ''' Totals come from the raw row values before any rounding. For rows with subtotal 100.00 and
    ''' tax 10.00, and subtotal 50.00 and tax 0, this gives subtotal 150.00, tax 10.00 and a grand
    ''' total of 160.00. An empty table gives zero totals and an order with no items.
    ''' </summary>
    Private Function CompileRequest(strCompanyName As String, strCompanyStreet As String, strCompanySuburb As String, strCompanyState As String, strCompanyPostcode As String, strInvoiceID As String, dtInvoiceDate As DateTime, strSpotlessCustomerID As String, strOrderID As String, dtOrderDate As DateTime, dtItems As DataTable) As XElement
        Dim drItem As DataRow
        Dim decSubTotal, decTaxTotal As Decimal

        For Each drItem In dtItems.Rows
            decSubTotal += CDec(drItem("SubtotalAmount"))
            decTaxTotal += CDec(drItem("Tax"))
        Next

        ' The children are added in header, order, summary order, so that is the order in which
        ' they appear in the output.
        Return New XElement("Request", New XAttribute("deploymentMode", DeploymentMode),
                            New XElement("InvoiceDetailRequest",
                                         CompileInvoiceDetailRequestHeader(strCompanyName, strCompanyStreet, strCompanySuburb, strCompanyState, strCompanyPostcode, strInvoiceID, dtInvoiceDate, strSpotlessCustomerID),
                                         CompileInvoiceDetailOrder(strOrderID, dtOrderDate, dtItems),
                                         CompileInvoiceDetailSummary(decSubTotal, decTaxTotal, decSubTotal + decTaxTotal)
                                         )
                            )
    End Function


    ''' <summary>
    ''' Marked as a new invoice with tax carried per line, which matches each item emitting its own
    ''' Tax element; the remit-to address is always given the country code AU.
    ''' </summary>
    Private Function CompileInvoiceDetailRequestHeader(strCompanyName As String, strCompanyStreet As String, strCompanySuburb As String, strCompanyState As String, strCompanyPostcode As String, strInvoiceID As String, dtInvoiceDate As DateTime, strSpotlessCustomerID As String) As XElement
        Return New XElement("InvoiceDetailRequestHeader", New XAttribute("invoiceID", strInvoiceID),
                            New XAttribute("operation", "new"),
                            New XAttribute("invoiceDate", FormatDate(dtInvoiceDate)),
                            New XElement("InvoiceDetailHeaderIndicator"),
                            New XElement("InvoiceDetailLineIndicator", New XAttribute("isTaxInLine", "yes")),
                            New XElement("InvoicePartner",
                                         New XElement("Contact", New XAttribute("role", "remitTo"),
                                                      New XElement("Name", New XAttribute(XNamespace.Xml + "lang", "en"), New XText(strCompanyName)),
                                                      New XElement("PostalAddress",
                                                                   New XElement("Street", New XText(strCompanyStreet)),
                                                                   New XElement("City", New XText(strCompanySuburb)),
                                                                   New XElement("State", New XText(strCompanyState)),
                                                                   New XElement("PostalCode", New XText(strCompanyPostcode)),
                                                                   New XElement("Country", New XAttribute("isoCountryCode", "AU"), New XText("AU"))
                                                                   )
                                                      )
                                         ),
                            New XElement("IdReference", New XAttribute("identifier", strSpotlessCustomerID),
                                         New XAttribute("domain", "branchID")
                                         )
                            )
    End Function


    ''' <summary>
    ''' The item array returned below is spread into this element as one child per row.
    ''' </summary>
    Private Function CompileInvoiceDetailOrder(strOrderID As String, dtOrderDate As DateTime, dtItems As DataTable) As XElement
        Return New XElement("InvoiceDetailOrder",
                            CompileInvoiceDetailOrderInfo(strOrderID, dtOrderDate),
                            CompileInvoiceDetailItemArray(dtItems)
                            )
    End Function


    Private Function CompileInvoiceDetailOrderInfo(strOrderID As String, dtOrderDate As DateTime) As XElement
        Return New XElement("InvoiceDetailOrderInfo",
                            New XElement("OrderIDInfo", New XAttribute("orderID", strOrderID), New XAttribute("orderDate", FormatDate(dtOrderDate)))
                            )
    End Function


    ''' <summary>
    ''' Returns an array rather than a wrapper element so each item becomes a direct child of
    ''' InvoiceDetailOrder; row order in the table becomes line order in the document.
    ''' </summary>
    Private Function CompileInvoiceDetailItemArray(dtItems As DataTable) As XElement()
        Dim lstItems As New List(Of XElement)
        Dim intI As Integer

        ' Iterate the table
        For intI = 1 To dtItems.Rows.Count
            ' Create element
            lstItems.Add(CompileInvoiceDetailItem(dtItems.Rows(intI - 1)))
        Next

        Return lstItems.ToArray
    End Function


    ''' <summary>
    ''' The rate is not read from the data: any positive tax gives a 10 percent rate and zero or
    ''' negative tax gives 0. A row with tax 5.00 is labelled 10 and one with tax -5.00 is labelled
    ''' 0.
    ''' </summary>
    Private Function CompileInvoiceDetailItem(drItem As DataRow) As XElement
        Dim decGSTRate As Decimal

        If CDec(drItem("Tax")) > 0 Then
            decGSTRate = 10
        Else
            decGSTRate = 0
        End If

        ' Line amounts and quantity are fixed to two decimals with F2, while UnitPrice keeps the
        ' decimal's own digits, so 12.5 prints as "12.5" but a subtotal of 12.5 prints as "12.50".
        Return New XElement("InvoiceDetailItem", New XAttribute("invoiceLineNumber", CStr(drItem("LineNumber"))),
                            New XAttribute("quantity", CDec(drItem("Quantity")).ToString("F2")),
                            New XElement("UnitOfMeasure", New XText(CStr(drItem("UnitOfMeasure")))),
                            New XElement("UnitPrice", New XElement("Money", New XAttribute("currency", "AUD"), New XText(CDec(drItem("UnitPrice")).ToString))),
                            New XElement("InvoiceDetailItemReference", New XAttribute("lineNumber", CStr(drItem("LineNumber"))),
                                         New XElement("ItemID", New XElement("SupplierPartID", New XText(CStr(drItem("SupplierPartID"))))),
                                         New XElement("Description", New XAttribute(XNamespace.Xml + "lang", "en"), New XText(CStr(drItem("Description"))))
                                         ),
                            New XElement("SubtotalAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(CDec(drItem("SubtotalAmount")).ToString("F2")))),
                            New XElement("Tax",
                                         New XElement("Money", New XAttribute("currency", "AUD"), New XText(CDec(drItem("Tax")).ToString("F2"))),
                                         New XElement("Description", New XAttribute(XNamespace.Xml + "lang", "en"), New XText("GST")),
                                         New XElement("TaxDetail", New XAttribute("category", "GST"), New XAttribute("percentageRate", decGSTRate.ToString),
                                                      New XElement("TaxAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(CDec(drItem("Tax")).ToString("F2"))))
                                                      )
                                         ),
                            New XElement("NetAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(CDec(drItem("NetAmount")).ToString("F2"))))
                            )
    End Function


    ''' <summary>
    ''' Amounts here use the default decimal text, so their decimal places follow those kept by the
    ''' summed values; NetAmount and DueAmount both equal the subtotal plus tax.
    ''' </summary>
    Private Function CompileInvoiceDetailSummary(decSubTotal As Decimal, decTaxTotal As Decimal, decGrandTotal As Decimal) As XElement
        Return New XElement("InvoiceDetailSummary",
                            New XElement("SubtotalAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(decSubTotal.ToString))),
                            New XElement("Tax", New XElement("Money", New XAttribute("currency", "AUD"), New XText(decTaxTotal.ToString)),
                                         New XElement("Description", New XAttribute(XNamespace.Xml + "lang", "en"), New XText("GST")),
                                         New XElement("TaxDetail", New XAttribute("category", "GST"),
                                                      New XElement("TaxAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(decTaxTotal.ToString)))
                                                      )
                                         ),
                            New XElement("NetAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(decGrandTotal.ToString))),
                            New XElement("DueAmount", New XElement("Money", New XAttribute("currency", "AUD"), New XText(decGrandTotal.ToString)))
                            )
    End Function


    ''' <summary>
    ''' The offset is read from the local zone for each date passed in and appended to that date.
    ''' With an offset of 10 hours, 14:05:09 becomes "...T14:05:09+10"; a
    ''' half-hour zone gives a fractional number such as "+9.5".
    ''' </summary>
    Private Function FormatDate(dtDateTime As DateTime) As String
        ' Offset is taken for the date being formatted, so a date inside daylight saving gets that
        ' period's offset rather than today's.
        Dim strFormattedDate As String
        Dim tsOffset As TimeSpan = System.TimeZone.CurrentTimeZone.GetUtcOffset(dtDateTime)

        ' Format date so that it has the format YYYY-MM-DDTHH:MM:SS followed by the signed UTC offset in hours
        strFormattedDate = dtDateTime.ToString("yyyy-MM-dd") & "T"
        ' HH gives a 24-hour clock, so 2 pm is written as 14.
        strFormattedDate &= dtDateTime.ToString("HH:mm:ss")

        ' Add the timezone offset (a negative offset already has its sign)
        If tsOffset.TotalHours < 0 Then
            ' TotalHours is already negative here, so converting it yields the minus sign, e.g.
            ' "-5".
            strFormattedDate &= CStr(tsOffset.TotalHours)
        Else
            ' Zero offset also takes this branch and gives "+0".
            strFormattedDate &= "+" & CStr(tsOffset.TotalHours)
        End If

        Return strFormattedDate
    End Function
#End Region


#Region "Invoice upload"
    ''' <summary>Uploads the requested XML Invoice document to the specified website endpoint.</summary>
    ''' <param name="xdDocument">The Invoice document to send.</param>
    ''' <param name="uEndpoint">The website endpoint to send the Invoice to (URI).</param>
    ''' <param name="strBasicAuthUser">Optional user name to use for basic auth.</param>
    ''' <param name="strBasicAuthPass">Optional password to use for basic auth.</param>
    ''' <param name="strClientCertificateFile">Optional path to a client certificate that can be used as authentication.</param>
    ''' <returns>The reply from the endpoint.</returns>
    Public Function UploadInvoice(xdDocument As XDocument, uEndpoint As Uri, Optional strBasicAuthUser As String = Nothing, Optional strBasicAuthPass As String = Nothing, Optional strClientCertificateFile As String = Nothing) As String
        ' Holds the request body first and is then reused for the response body.
        Dim byOrder() As Byte
        Dim wrRequest As HttpWebRequest
        Dim strB64 As String


        ' Compile request contents
        Using msBuffer As New MemoryStream()
            ' The body is written as indented UTF-8 without a byte order mark, with newlines in
            ' text turned into character references.
            Dim xwsSettings As New XmlWriterSettings()
            xwsSettings.Indent = True
            xwsSettings.IndentChars = "    "
            xwsSettings.NewLineHandling = NewLineHandling.Entitize
            xwsSettings.Encoding = New UTF8Encoding(False)
            ' Disposing the writer flushes it, so the buffer is only complete after this block
            ' ends.
            Using xwWriter As XmlWriter = XmlWriter.Create(msBuffer, xwsSettings)
                xdDocument.Save(xwWriter)
            End Using
            ' ToArray copies the written bytes so they outlive the buffer.
            byOrder = msBuffer.ToArray
        End Using

        ' Create a request object
        Log.LogDebug("Uploading order...")
        ' The cast assumes an http or https URI; another scheme gives a request that is not an
        ' HttpWebRequest and the cast throws.
        wrRequest = DirectCast(WebRequest.Create(uEndpoint), HttpWebRequest)

        ' The certificate is attached only for https with a non-empty path; over plain http the
        ' path is ignored.
        If uEndpoint.Scheme.ToLower = "https" AndAlso Not String.IsNullOrEmpty(strClientCertificateFile) Then
            ' CreateFromCertFile loads the public certificate from the file.
            Dim cert = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(strClientCertificateFile)
            wrRequest.ClientCertificates.Add(cert)
            Log.LogDebug("  Using client certificate: " & strClientCertificateFile)
            Log.LogDebug("  Cert: Hash=" & cert.GetCertHashString)
            Log.LogDebug("  Cert: Serial=" & cert.GetSerialNumberString)
            Log.LogDebug("  Cert: Issuer=" & cert.Issuer)
            Log.LogDebug("  Cert: Subject=" & cert.Subject)
        End If

        ' Set request properties
        wrRequest.Method = "POST"
        ' Set from the byte count, and before GetRequestStream, so the declared length matches
        ' exactly what is written below.
        wrRequest.ContentLength = byOrder.Length
        wrRequest.ContentType = "application/xml"

        ' Add in authentication (if requested)
        If Not String.IsNullOrEmpty(strBasicAuthUser) AndAlso Not String.IsNullOrEmpty(strBasicAuthPass) Then
            ' Both the user and the password must be non-empty, or no authentication is added. The
            ' pair is joined with a colon, turned into ISO-8859-1 bytes and Base64-encoded, so
            ' user "u" and password "p" give "dTpw".
            strB64 = Convert.ToBase64String(Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(strBasicAuthUser & ":" & strBasicAuthPass))
            wrRequest.Headers.Add("Authorization", "Basic " & strB64)
            ' Besides the header written above, credentials are also attached with PreAuthenticate
            ' so later requests on this object can send them without waiting for a challenge.
            wrRequest.Credentials = New NetworkCredential(strBasicAuthUser, strBasicAuthPass)
            wrRequest.PreAuthenticate = True
            Log.LogDebug("  Using basic auth: " & strBasicAuthUser)
        End If

        ' Make the upload
        Log.LogDebug("  Performing upload")
        ' Writing the whole body here sends the request; the response is not read until
        ' GetResponse.
        Using sOutput As Stream = wrRequest.GetRequestStream
            sOutput.Write(byOrder, 0, byOrder.Length)
            sOutput.Close()
        End Using

        ' Read the response (and throw exception if it indicates an error)
        Try
            ' GetResponse throws a WebException for error status codes, which is handled in the
            ' Catch below.
            Using wrReply As WebResponse = wrRequest.GetResponse
                Using sInput As Stream = wrReply.GetResponseStream
                    ' ContentLength is -1 when the server gives no length, in which case the
                    ' stream is read until it ends.
                    byOrder = ReadFromStream(sInput, wrReply.ContentLength)

                    ' With a known length, a short body means the connection ended early;
                    ' ReadFromStream never returns more than the length asked for, so only a
                    ' shortfall gets here.
                    if wrReply.ContentLength >= 0 andalso byorder.length <> wrReply.contentlength then
                        throw new ApplicationException("Incomplete response body received.")
                    End If

                    sInput.Close()
                End Using
            End Using
        Catch wexEx As WebException
            ' Disposes the error response, which may be Nothing, so its connection is released
            ' before the exception is rethrown unchanged.
            Using wexEx.Response
            End Using
            Throw
        End Try

        ' The reply is decoded as UTF-8 whatever charset the server declares.
        Return Text.Encoding.UTF8.GetString(byOrder, 0, byOrder.Length)
    End Function
#End Region


#Region "Implementation"
    ''' <summary>Reads the contents of the requested stream.</summary>
    ''' <param name="sStream">The stream to read from.</param>
    ''' <param name="intLength">The length to read (if EOF is hit before the requested amount of data was read, returns the amount read instead).</param>
    ''' <returns>The data read.</returns>
    Private Function ReadFromStream(sStream As Stream, Optional intLength As Integer = -1) As Byte()
        ' Reused for every read; only the first intRead bytes of it are valid after each call.
        Dim byChunk(STREAM_CHUNK_SIZE - 1) As Byte
        Dim byDest() As Byte
        Dim intRemain, intRead, intTotal As Integer


        ' Begin reading
        If intLength >= 0 Then
            ' With a known length the result is allocated up front; a length of 0 gives an empty
            ' array and the loop exits at once.
            ReDim byDest(intLength - 1)
        Else
            ReDim byDest(-1)
        End If

        ' Read may return fewer bytes than asked, so the loop keeps going until the target is met
        ' or Read returns 0. For a length of 2500 the requests are 1024, 1024 and 452, after which
        ' intRemain is 0 and the loop stops.
        Do
            ' Determine how much to read
            If intLength >= 0 Then
                ' We have given a length, so limit reads to that
                intRemain = Math.Min(intLength - intTotal, STREAM_CHUNK_SIZE)
            Else
                ' Just go for it
                intRemain = STREAM_CHUNK_SIZE
            End If

            ' Leaves before calling Read when the requested length has already been reached.
            If intRemain = 0 Then Exit Do
            intRead = sStream.Read(byChunk, 0, intRemain)

            ' Grows the buffer only when the data read so far would not fit. A preallocated buffer
            ' is therefore never grown.
            If byDest.Length < intTotal + intRead Then
                ' Without a known length the buffer grows by exactly the bytes just read, so it
                ' always ends the loop at its final size.
                ReDim Preserve byDest(intTotal + intRead - 1)
            End If

            ' Copies only the bytes actually read, appending them after those already stored.
            Array.Copy(byChunk, 0, byDest, intTotal, intRead)
            intTotal += intRead

        Loop While intRemain <> 0 AndAlso intRead <> 0

        ' Trims a preallocated buffer when the stream ended early: asking for 2500 bytes from a
        ' stream holding 2000 returns 2000 bytes, and a stream holding none returns an empty
        ' array.
        If byDest.Length > intTotal Then
            ReDim Preserve byDest(intTotal - 1)
        End If

        Return byDest
    End Function
#End Region
End Class
