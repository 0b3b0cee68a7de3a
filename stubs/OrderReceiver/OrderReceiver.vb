' Stand-in for the remote order receiver web services that SMSImport.ImportRemote (ReceiveSoap) and
' SMSImport.ImportSpotlessRemote (ElriRex, any path ending in "ElriRex") upload to: SOAP 1.1 over HTTP on
' 127.0.0.1. GetChallenge hands out a one-time nonce with a random challenge; Receive accepts the order
' only when auth is the upper-hex SHA-256 of the UTF-8 challenge followed by the password, then imports
' it with SMSImport into the SMS/IXRORIO databases it is given and answers with the new order ID or the
' failure. Start: OrderReceiver.exe <port> <password> <SMS connection string> <IXRORIO connection string>
Imports System.Data.SqlClient
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports SMSOrders
Imports Valtatia.SMSOrders.Data

Public Class OrderReceiver
    Implements IDisposable

    Private Shared ReadOnly S As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly T As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly A As XNamespace = "http://schemas.microsoft.com/2003/10/Serialization/Arrays"

    Private ReadOnly m_hlListener As New HttpListener
    Private ReadOnly m_dicChallenges As New Dictionary(Of String, String)
    Private ReadOnly m_strPassword, m_strSms, m_strIxrorio As String

    Public Shared Sub Main(args As String())
        Using New OrderReceiver(Integer.Parse(args(0)), args(1), args(2), args(3))
            Console.WriteLine("Order receiver listening on http://127.0.0.1:" & args(0) & "/")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

    Public Sub New(intPort As Integer, strPassword As String, strSmsConnection As String, strIxrorioConnection As String)
        m_strPassword = strPassword
        m_strSms = strSmsConnection
        m_strIxrorio = strIxrorioConnection
        m_hlListener.Prefixes.Add("http://127.0.0.1:" & intPort & "/")
        m_hlListener.Start()
        Dim thListen As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        thListen.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_hlListener.Close()
    End Sub

    Private Sub Listen()
        While m_hlListener.IsListening
            Dim hcContext As HttpListenerContext
            Try
                hcContext = m_hlListener.GetContext()
            Catch
                Exit While
            End Try
            Try
                Dim xeCall As XElement = XDocument.Load(hcContext.Request.InputStream).Root.Element(S + "Body").Elements().First()
                Dim xeReply As XElement
                ' The operation is chosen by the local name of the first Body element alone, with
                ' its namespace and the SOAPAction header ignored, whereas a WCF service on
                ' basicHttpBinding picks the operation by SOAPAction.
                Select Case xeCall.Name.LocalName
                    Case "GetChallenge"
                        xeReply = New XElement(T + "GetChallengeResponse", New XElement(T + "GetChallengeResult", IssueChallenge()))
                    Case "Receive"
                        xeReply = New XElement(T + "ReceiveResponse", New XElement(T + "ReceiveResult", Receive(xeCall, hcContext.Request.Url.AbsolutePath.EndsWith("ElriRex", StringComparison.OrdinalIgnoreCase))))
                    Case Else
                        Throw New NotSupportedException("Unknown operation " & xeCall.Name.LocalName)
                End Select
                Reply(hcContext, 200, xeReply)
            Catch ex As Exception
                Reply(hcContext, 500, New XElement(S + "Fault", New XElement("faultcode", "s:Server"), New XElement("faultstring", ex.Message)))
            End Try
        End While
    End Sub

    Private Shared Sub Reply(hcContext As HttpListenerContext, intStatus As Integer, xeBody As XElement)
        Dim byBody As Byte() = Encoding.UTF8.GetBytes(New XElement(S + "Envelope", New XAttribute(XNamespace.Xmlns + "s", S), New XElement(S + "Body", xeBody)).ToString(SaveOptions.DisableFormatting))
        hcContext.Response.StatusCode = intStatus
        hcContext.Response.ContentType = "text/xml; charset=utf-8"
        hcContext.Response.ContentLength64 = byBody.Length
        hcContext.Response.OutputStream.Write(byBody, 0, byBody.Length)
        hcContext.Response.Close()
    End Sub

    Private Function IssueChallenge() As XElement()
        Dim byChallenge(31) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(byChallenge)
        End Using
        Dim strNonce As String = Guid.NewGuid().ToString("N")
        Dim strChallenge As String = Convert.ToBase64String(byChallenge)
        SyncLock m_dicChallenges
            m_dicChallenges(strNonce) = strChallenge
        End SyncLock
        Return {New XElement(T + "Challenge", strChallenge), New XElement(T + "Nonce", strNonce)}
    End Function

    Private Function Receive(xeCall As XElement, blnSpotless As Boolean) As XElement()
        Dim strChallenge As String = Nothing
        Dim strNonce As String = V(xeCall, "nonce")
        SyncLock m_dicChallenges
            If strNonce IsNot Nothing AndAlso m_dicChallenges.TryGetValue(strNonce, strChallenge) Then m_dicChallenges.Remove(strNonce)
        End SyncLock
        If strChallenge Is Nothing OrElse V(xeCall, "auth") <> Hash(strChallenge & m_strPassword) Then
            Return Result(False, "AuthenticationFailure", "Authentication failed.", Nothing, 0)
        End If
        Dim soOrder As SMSOrder = ToOrder(xeCall.Elements().First(Function(x) x.Name.LocalName = "order"))
        Try
            Using scSms As New SqlConnection(m_strSms), scIxrorio As New SqlConnection(m_strIxrorio)
                scSms.Open()
                scIxrorio.Open()
                Dim intOrderID As Integer
                If blnSpotless Then
                    intOrderID = SMSImport.ImportSpotless(scSms, scIxrorio, soOrder, V(xeCall, "payloadID"), V(xeCall, "branchID"), V(xeCall, "mincomAxis"))
                Else
                    intOrderID = SMSImport.Import(scSms, scIxrorio, soOrder)
                End If
                Return Result(True, "GeneralFailure", Nothing, Nothing, intOrderID)
            End Using
        Catch ex As SMSImportCustomerNotFoundException
            Return Result(False, "CustomerNotFound", ex.Message, Nothing, 0)
        Catch ex As SMSImportProductsNotFoundException
            Dim lstProducts As List(Of String) = ex.FailedItems.ConvertAll(Function(fi) If(String.IsNullOrEmpty(fi.OrderLine.ProductCode), "ID:" & fi.OrderLine.ProductID, fi.OrderLine.ProductCode))
            Return Result(False, "ProductNotFound", ex.Message, lstProducts, 0)
        Catch ex As SMSImportPayloadAlreadyProcessedException
            Return Result(False, "PayloadAlreadyProcessed", ex.Message, Nothing, 0)
        Catch ex As Exception
            Return Result(False, "GeneralFailure", ex.Message, Nothing, 0)
        End Try
    End Function

    Private Shared Function Hash(strText As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(strText)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    Private Shared Function Result(blnSuccessful As Boolean, strErrorType As String, strMessage As String, lstFailed As List(Of String), intOrderID As Integer) As XElement()
        Return {New XElement(T + "Successful", blnSuccessful),
                New XElement(T + "ErrorType", strErrorType),
                If(strMessage Is Nothing, Nothing, New XElement(T + "ErrorMessage", strMessage)),
                If(lstFailed Is Nothing, Nothing, New XElement(T + "FailedProducts", lstFailed.Select(Function(p) New XElement(A + "string", p)))),
                New XElement(T + "OrderID", intOrderID)}
    End Function

    ' The text of child strName, or Nothing when it is missing or nil.
    Private Shared Function V(xeParent As XElement, strName As String) As String
        Dim xeChild As XElement = xeParent?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = strName)
        If xeChild Is Nothing OrElse xeChild.Attributes().Any(Function(a) a.Name.LocalName = "nil" AndAlso a.Value = "true") Then Return Nothing
        Return xeChild.Value
    End Function

    Private Shared Function ToOrder(xeOrder As XElement) As SMSOrder
        Dim soOrder As New SMSOrder With {
            .EmployeeID = Integer.Parse(V(xeOrder, "EmployeeID")),
            .CustomerID = Integer.Parse(V(xeOrder, "CustomerID")),
            .OrderDate = XmlConvert.ToDateTime(V(xeOrder, "OrderDate"), XmlDateTimeSerializationMode.RoundtripKind),
            .DespatchDate = XmlConvert.ToDateTime(V(xeOrder, "DespatchDate"), XmlDateTimeSerializationMode.RoundtripKind),
            .OrderNumber = V(xeOrder, "OrderNumber"),
            .OrderNote = V(xeOrder, "OrderNote"),
            .DeliveryInstructions = V(xeOrder, "DeliveryInstructions"),
            .OrderSource = V(xeOrder, "OrderSource"),
            .OrderCreationSource = V(xeOrder, "OrderCreationSource"),
            .UseSpecifiedPrice = XmlConvert.ToBoolean(V(xeOrder, "UseSpecifiedPrice")),
            .Active = XmlConvert.ToBoolean(V(xeOrder, "Active")),
            .InvoiceNumber = V(xeOrder, "InvoiceNumber")}
        Dim xeItems As XElement = xeOrder.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "OrderItems")
        If xeItems IsNot Nothing Then
            For Each xeItem As XElement In xeItems.Elements()
                soOrder.OrderItems.Add(New SMSOrderItem With {
                    .ProductID = Integer.Parse(V(xeItem, "ProductID")),
                    .ProductCode = V(xeItem, "ProductCode"),
                    .ItemType = V(xeItem, "ItemType"),
                    .Qty = XmlConvert.ToDecimal(V(xeItem, "Qty")),
                    .Price = XmlConvert.ToDecimal(V(xeItem, "Price")),
                    .ItemNotes = V(xeItem, "ItemNotes"),
                    .SpotlessLineNum = If(V(xeItem, "SpotlessLineNum") Is Nothing, 0, Integer.Parse(V(xeItem, "SpotlessLineNum")))})
            Next
        End If
        Dim xeDelivery As XElement = xeOrder.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "DeliveryDetails")
        If xeDelivery IsNot Nothing Then
            soOrder.DeliveryDetails = New SMSOrderDelivery With {
                .OnlineOrderID = If(V(xeDelivery, "OnlineOrderID") Is Nothing, CType(Nothing, Long?), Long.Parse(V(xeDelivery, "OnlineOrderID"))),
                .Email = V(xeDelivery, "Email"),
                .CompanyName = V(xeDelivery, "CompanyName"),
                .FirstName = V(xeDelivery, "FirstName"),
                .LastName = V(xeDelivery, "LastName"),
                .Address1 = V(xeDelivery, "Address1"),
                .Address2 = V(xeDelivery, "Address2"),
                .City = V(xeDelivery, "City"),
                .State = V(xeDelivery, "State"),
                .Country = V(xeDelivery, "Country"),
                .Postcode = V(xeDelivery, "Postcode"),
                .Phone = V(xeDelivery, "Phone"),
                .AllowMarketing = XmlConvert.ToBoolean(V(xeDelivery, "AllowMarketing")),
                .Completed = If(V(xeDelivery, "Completed") Is Nothing, CType(Nothing, Boolean?), XmlConvert.ToBoolean(V(xeDelivery, "Completed"))),
                .Paid = If(V(xeDelivery, "Paid") Is Nothing, CType(Nothing, Boolean?), XmlConvert.ToBoolean(V(xeDelivery, "Paid"))),
                .PaymentReference = V(xeDelivery, "PaymentReference"),
                .PaymentAmount = If(V(xeDelivery, "PaymentAmount") Is Nothing, CType(Nothing, Decimal?), XmlConvert.ToDecimal(V(xeDelivery, "PaymentAmount")))}
        End If
        Return soOrder
    End Function

End Class
