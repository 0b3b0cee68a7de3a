' Stand-in for the remote web-orders API server that the web-orders client library (Valtatia.SMSWebOrders.API) talks to:
' the V1 RPC paths (supplier/... and client/...), the V2/V3 REST supplier paths and the v2 client
' auth. It keeps the data in memory in one store keyed by entity and ID.
' Usage: mono SmsWebOrders.exe [port=5080] [apiKey=demo-key] [apiPassword=demo-pass]
'        [clientUser=demo] [clientPassword=demo]; listens on http://127.0.0.1:port/ only.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    ' Entity name in the path -> single key, list key, ID field.
    Private ReadOnly Entities As New Dictionary(Of String, String()) From {
        {"uom", {"UnitOfMeasure", "UnitsOfMeasure", "UnitOfMeasureID"}},
        {"pricelist", {"PriceList", "PriceLists", "PriceListID"}},
        {"product", {"Product", "Products", "ProductID"}},
        {"company", {"Company", "Companies", "CompanyID"}},
        {"order", {"Order", "Orders", "OrderID"}},
        {"ordertemplate", {"OrderTemplate", "OrderTemplates", "OrderTemplateID"}},
        {"special", {"Special", "Specials", "SpecialID"}},
        {"companygroup", {"", "", "CompanyGroupID"}},
        {"companyproductnote", {"", "", "CompanyProductNoteID"}},
        {"links", {"", "", "CompanyID"}}}
    Private ReadOnly ClientEntities As String() = {"uom", "product", "order", "ordertemplate"}
    Private ReadOnly Store As New Dictionary(Of String, Dictionary(Of String, JObject))
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    Private ApiKey, ApiPassword, ClientUser, ClientPassword As String

    Private Class ApiError
        Inherits Exception
        Public ReadOnly Status As Integer, ErrorType As String
        Public Sub New(intStatus As Integer, strType As String, strMessage As String)
            MyBase.New(strMessage)
            Status = intStatus
            ErrorType = strType
        End Sub
    End Class

    Sub Main(args As String())
        Dim strPort = Arg(args, 0, "5080")
        ApiKey = Arg(args, 1, "demo-key")
        ApiPassword = Arg(args, 2, "demo-pass")
        ClientUser = Arg(args, 3, "demo")
        ClientPassword = Arg(args, 4, "demo")
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add("http://127.0.0.1:" & strPort & "/")
        hlListener.Start()
        Console.WriteLine("SmsWebOrders stand-in listening on http://127.0.0.1:" & strPort & "/")
        Do
            Dim ctx = hlListener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Reply(ctx, 500, JsonConvert.SerializeObject(ex.Message))
            End Try
        Loop
    End Sub

    Private Function Arg(args As String(), i As Integer, strDefault As String) As String
        Return If(args.Length > i, args(i), strDefault)
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim lstSegs = ctx.Request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant().Split("/"c).ToList()
        lstSegs = lstSegs.Skip(Math.Max(0, lstSegs.FindIndex(Function(s) {"v2", "v3", "supplier", "client"}.Contains(s)))).ToList()
        Dim strBody = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
        If lstSegs(0) = "v2" OrElse lstSegs(0) = "v3" Then
            Try
                Dim jtResult = Rest(ctx.Request, lstSegs.Skip(1).ToList(), strBody)
                Reply(ctx, 200, If(jtResult Is Nothing, "", jtResult.ToString(Formatting.None)))
            Catch ex As ApiError
                Reply(ctx, ex.Status, ex.Message)
            End Try
        Else
            Dim joRes As JObject
            Try
                joRes = Rpc(lstSegs, If(strBody = "", New JObject(), JObject.Parse(strBody)))
                joRes("Success") = True
            Catch ex As ApiError
                joRes = New JObject From {{"Success", False}, {"ErrorType", ex.ErrorType}, {"ErrorMessage", ex.Message}}
            End Try
            Reply(ctx, 200, joRes.ToString(Formatting.None))
        End If
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, intStatus As Integer, strBody As String)
        Dim abBody = Encoding.UTF8.GetBytes(strBody)
        ctx.Response.StatusCode = intStatus
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = abBody.Length
        ctx.Response.OutputStream.Write(abBody, 0, abBody.Length)
        ctx.Response.Close()
    End Sub

    ' ---- V1: POST <area>/<entity>/<verb>, session key in the body, reply {Success,...}.
    Private Function Rpc(lstSegs As List(Of String), req As JObject) As JObject
        If lstSegs.Count < 3 Then Throw New ApiError(404, "NotFound", "Unknown path")
        Dim strArea = lstSegs(0), strEnt = lstSegs(1), strVerb = lstSegs(2)
        Dim res As New JObject()
        If strEnt = "session" Then
            Select Case strVerb
                Case "open"
                    If strArea = "client" Then Return ClientLogIn(req)
                    SupplierLogIn(req)
                    res("SessionKey") = NewSession("supplier")
                Case "check"
                    RequireSession(CStr(req("SessionKey")), strArea)
                Case "close"
                    Sessions.Remove(If(CStr(req("SessionKey")), ""))
            End Select
            Return res
        End If
        RequireSession(CStr(req("SessionKey")), strArea)
        If Not Entities.ContainsKey(strEnt) OrElse (strArea = "client" AndAlso Not ClientEntities.Contains(strEnt)) Then Throw New ApiError(404, "NotFound", "Unknown entity " & strEnt)
        Dim astrKeys = Entities(strEnt)
        Select Case strVerb
            Case "get"
                res(astrKeys(0)) = Find(strEnt, req(astrKeys(2)))
            Case "getall", "getheaders"
                res(astrKeys(1)) = New JArray(Items(strEnt).Values.Where(Function(o) strArea = "supplier" OrElse ForCompany(o, req("CompanyID"))))
            Case "getallcount"
                res("Count") = Items(strEnt).Count
            Case "getalllimit"
                Dim jaPage = Page(strEnt, req.Value(Of Long)("LastID"), req.Value(Of Integer)("LimitCount"))
                res(astrKeys(1)) = jaPage
                res("LastID") = If(jaPage.Count > 0, jaPage.Last()(astrKeys(2)), New JValue(req.Value(Of Long)("LastID")))
            Case "put"
                Upsert(strEnt, req(astrKeys(0)))
            Case "putall"
                For Each o In req(astrKeys(1)) : Upsert(strEnt, o) : Next
            Case "remove"
                Items(strEnt).Remove(CStr(req(astrKeys(2))))
            Case "removelist"
                For Each id In req(astrKeys(2) & "s")
                    ' Removing orders from the supplier's list acknowledges them; the client keeps them.
                    If strEnt = "order" Then Find(strEnt, id)("Downloaded") = True Else Items(strEnt).Remove(CStr(id))
                Next
            Case "getnew"
                res("Orders") = New JArray(Items("order").Values.Where(Function(o) o.Value(Of Boolean)("Submitted") AndAlso Not o.Value(Of Boolean)("Downloaded")))
            Case "add"
                Dim joOrder = Upsert(strEnt, req("Order"))
                joOrder("CreateTimeStampUTC") = Date.UtcNow
                res = PriceOrder(joOrder)
                res("OrderID") = joOrder("OrderID")
            Case "update"
                Find(strEnt, req("Order")("OrderID"))
                res = PriceOrder(Upsert(strEnt, req("Order")))
            Case "submit"
                Dim joOrder = Find(strEnt, req("OrderID"))
                joOrder("Submitted") = True
                joOrder("Status") = 1
            Case Else
                Throw New ApiError(404, "NotFound", "Unknown verb " & strVerb)
        End Select
        Return res
    End Function

    ' A client sees the records of its company and those that belong to no company.
    Private Function ForCompany(o As JObject, jtCompanyID As JToken) As Boolean
        Return jtCompanyID Is Nothing OrElse o("CompanyID") Is Nothing OrElse o("CompanyID").Type = JTokenType.Null OrElse CInt(o("CompanyID")) = CInt(jtCompanyID)
    End Function

    ' Prices the items from the stored products and totals the order (no freight).
    Private Function PriceOrder(joOrder As JObject) As JObject
        Dim jaLines As New JArray()
        Dim adecTotal(2) As Decimal
        Dim astrFields = {"ExTax", "Tax", "IncTax"}
        For Each joItem As JObject In If(joOrder("OrderItems"), New JArray())
            Dim joProduct = Find("product", joItem("ProductID"))
            Dim joLine As New JObject()
            For i = 0 To 2
                Dim decPrice = joProduct.Value(Of Decimal)("Price" & astrFields(i))
                joLine("PriceItem" & astrFields(i)) = decPrice
                joLine("LineTotal" & astrFields(i)) = decPrice * joItem.Value(Of Decimal)("Quantity")
                adecTotal(i) += decPrice * joItem.Value(Of Decimal)("Quantity")
            Next
            joItem.Merge(joLine)
            jaLines.Add(joLine)
        Next
        Dim res As New JObject From {{"LineTotals", jaLines}}
        For i = 0 To 2
            joOrder("Total" & astrFields(i)) = adecTotal(i)
            joOrder("Freight" & astrFields(i)) = 0D
            res("Total" & astrFields(i)) = adecTotal(i)
            res("Freight" & astrFields(i)) = 0D
        Next
        Return res
    End Function

    ' ---- V2/V3: REST resources under <area>/<resource>, Bearer token, errors as HTTP status.
    Private Function Rest(rq As HttpListenerRequest, lstSegs As List(Of String), strBody As String) As JToken
        Dim strArea = lstSegs(0), strRes = lstSegs(1), strMethod = rq.HttpMethod
        Dim strToken = If(rq.Headers("Authorization"), "").Replace("Bearer ", "")
        If strRes = "auth" Then
            Select Case strMethod
                Case "POST"
                    If strArea = "client" Then Return ClientLogIn(JObject.Parse(strBody))
                    SupplierLogIn(JObject.Parse(strBody))
                    Return NewSession("supplier")
                Case "GET"
                    RequireSession(strToken, strArea)
                    Return True
                Case Else
                    Sessions.Remove(strToken)
                    Return Nothing
            End Select
        End If
        RequireSession(strToken, "supplier")
        Dim strEnt = If(strRes = "ordertemplates", "ordertemplate", strRes)
        If Not Entities.ContainsKey(strEnt) OrElse strArea <> "supplier" Then Throw New ApiError(404, "NotFound", "Unknown resource")
        Dim strSub = lstSegs.ElementAtOrDefault(2), strSub2 = lstSegs.ElementAtOrDefault(3)
        Dim jtBody = If(strBody = "", Nothing, JToken.Parse(strBody))
        Select Case strSub
            Case Nothing, "list", "companygroups", "companyproductnotes"
                If strMethod = "GET" Then Return Page(strEnt, CLng(Val(rq.QueryString("LastID"))), CInt(Val(rq.QueryString("Limit"))))
                For Each o In If(TypeOf jtBody Is JArray, jtBody, New JArray(jtBody)) : Upsert(strEnt, o) : Next
            Case "count"
                Return Items(strEnt).Count
            Case "deletelist"
                For Each id In jtBody : Items(strEnt).Remove(CStr(id)) : Next
            Case "links"
                If strMethod = "GET" Then Return New JArray(Items("links").Values)
                If rq.QueryString("FullSync") = "1" Then Items("links").Clear()
                For Each o In jtBody : Upsert("links", o) : Next
            Case "inventory"
                If strMethod = "PUT" Then
                    For Each o As JObject In jtBody : Find("product", o("ProductID")).Merge(o) : Next
                End If
                Return New JArray(Items("product").Values.Select(AddressOf Inventory))
            Case Else
                Select Case strSub2
                    Case "links"
                        If strMethod = "GET" Then Return If(Items("links").ContainsKey(strSub), Items("links")(strSub)("LinkedCompanyIDs"), New JArray())
                        If strMethod = "DELETE" Then Items("links").Remove(strSub) Else Upsert("links", New JObject From {{"CompanyID", CInt(strSub)}, {"LinkedCompanyIDs", jtBody}})
                    Case "inventory"
                        If strMethod = "PUT" Then Find("product", strSub).Merge(jtBody)
                        Return Inventory(Find("product", strSub))
                    Case Else
                        If strMethod = "GET" Then Return Find(strEnt, strSub)
                        If strMethod = "DELETE" Then
                            Items(strEnt).Remove(strSub)
                        Else
                            jtBody(Entities(strEnt)(2)) = JToken.FromObject(If(strEnt = "companyproductnote", CObj(strSub), CObj(CLng(strSub))))
                            Upsert(strEnt, jtBody)
                        End If
                End Select
        End Select
        Return Nothing
    End Function

    Private Function Inventory(joProduct As JObject) As JObject
        Return New JObject From {{"ProductID", joProduct("ProductID")}, {"IsInventory", If(joProduct("IsInventory"), New JValue(False))}, {"QuantityOnHand", If(joProduct("QuantityOnHand"), New JValue(0))}}
    End Function

    ' ---- Sessions.
    Private Sub SupplierLogIn(req As JObject)
        If CStr(req("ApiKey")) <> ApiKey OrElse CStr(req("ApiPassword")) <> ApiPassword Then Throw New ApiError(401, "InvalidLogin", "Unknown API key or password")
    End Sub

    Private Function ClientLogIn(req As JObject) As JObject
        If CStr(req("Username")) <> ClientUser OrElse CStr(req("Password")) <> ClientPassword Then Throw New ApiError(401, "InvalidLogin", "Unknown user name or password")
        Dim joSupplier As New JObject From {{"SupplierID", 1}, {"Name", "Web-orders supplier"}, {"BarColor", "#336699"}}
        If req("SupplierID") Is Nothing OrElse req("SupplierID").Type = JTokenType.Null Then Return New JObject From {{"AvailableSuppliers", New JArray(joSupplier)}}
        If CInt(req("SupplierID")) <> 1 Then Throw New ApiError(404, "NotFound", "Unknown supplier")
        Dim jaCompanies As New JArray(Items("company").Values.Select(Function(c) New JObject From {{"CompanyID", c("CompanyID")}, {"Name", c("Name")}, {"ExtraDeliveryDays", c("ExtraDeliveryDays")}}))
        Return New JObject From {{"SessionKey", NewSession("client")}, {"Supplier", joSupplier}, {"AvailableCompanies", jaCompanies}, {"Company", jaCompanies.FirstOrDefault()}}
    End Function

    Private Function NewSession(strRole As String) As String
        Dim strKey = Guid.NewGuid().ToString("N")
        Sessions(strKey) = strRole
        Return strKey
    End Function

    Private Sub RequireSession(strKey As String, strRole As String)
        If strKey Is Nothing OrElse Not Sessions.ContainsKey(strKey) OrElse Sessions(strKey) <> strRole Then Throw New ApiError(401, "InvalidSession", "Session is not open")
    End Sub

    ' ---- The store: entity -> ID -> record.
    Private Function Items(strEnt As String) As Dictionary(Of String, JObject)
        If Not Store.ContainsKey(strEnt) Then Store(strEnt) = New Dictionary(Of String, JObject)()
        Return Store(strEnt)
    End Function

    Private Function Find(strEnt As String, jtID As JToken) As JObject
        Dim strID = CStr(jtID)
        If strID Is Nothing OrElse Not Items(strEnt).ContainsKey(strID) Then Throw New ApiError(404, "NotFound", strEnt & " " & strID & " not found")
        Return Items(strEnt)(strID)
    End Function

    ' Adds or replaces a record; a missing, empty or non-positive ID gets a new one.
    Private Function Upsert(strEnt As String, jtRecord As JToken) As JObject
        Dim joRecord = CType(jtRecord, JObject)
        Dim strField = Entities(strEnt)(2)
        Dim strID = If(CStr(joRecord(strField)), "")
        Dim lngID As Long
        If strID = "" OrElse strID = Guid.Empty.ToString() OrElse (Long.TryParse(strID, lngID) AndAlso lngID <= 0) Then
            If strEnt = "companyproductnote" Then
                strID = Guid.NewGuid().ToString()
                joRecord(strField) = strID
            Else
                lngID = Items(strEnt).Keys.Select(Function(k) CLng(k)).DefaultIfEmpty(0).Max() + 1
                strID = lngID.ToString()
                joRecord(strField) = lngID
            End If
        End If
        Items(strEnt)(strID) = joRecord
        Return joRecord
    End Function

    ' Records after LastID in ID order, at most intLimit of them (all when 0).
    Private Function Page(strEnt As String, lngLastID As Long, intLimit As Integer) As JArray
        Dim lngID As Long
        Dim qRecords = Items(strEnt).Where(Function(kv) Not Long.TryParse(kv.Key, lngID) OrElse lngID > lngLastID) _
            .OrderBy(Function(kv) If(Long.TryParse(kv.Key, lngID), lngID, 0L)).ThenBy(Function(kv) kv.Key).Select(Function(kv) kv.Value)
        Return New JArray(If(intLimit > 0, qRecords.Take(intLimit), qRecords))
    End Function

End Module
