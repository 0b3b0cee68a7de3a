Imports System.IO
Imports Newtonsoft.Json.Linq
Imports PelneLor
Imports WooCommerceStub
Imports Xunit

''' <summary>
''' The WooCommerce order download and completion and the CSV order import, through the store stand-in
''' (stubs/WooCommerce, in process), the SQL Server stand-in on 127.0.0.1:SQLSERVER_STANDIN_PORT (default
''' 1433) and an SMTP server (python3-aiosmtpd). Every test starts from new SMS and IXRORIO databases made
''' by tests/Shared/TestDatabase. SMS holds company 10 "Shop Co", products 1 "A100" (taxed) and 2 "B200", and the web
''' order site "Shop"; the store holds products 100 (A100) and 101 (ZZZ, unknown to SMS).
''' </summary>
Public Class WooOrdersTests
    Implements IDisposable

    ''' <summary>
    ''' Shared, so every test instance uses the same GUID; each test inserts it again into its own
    ''' new SMS database.
    ''' </summary>
    Private Shared ReadOnly SiteID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Field initializers run before the constructor body, so the databases and both connection
    ''' objects exist before New opens the connections.
    ''' </summary>
    Private ReadOnly m_oisDatabases As SMSOrderImportSupplier = TestDatabase.Create()
    Private ReadOnly m_scSms As New SqlConnection(m_oisDatabases.SMSConnectionString)
    Private ReadOnly m_scIxrorio As New SqlConnection(m_oisDatabases.IXRORIOConnectionString)
    Private ReadOnly m_wsStore As WooStore
    ''' <summary>
    ''' Given to the SMTP process as its mail folder and read back through Servers.Mail.
    ''' </summary>
    Private ReadOnly m_strMaildir As String = Path.Combine(Servers.TempFolder(), "maildir")
    Private ReadOnly m_pSmtp As Process
    Private ReadOnly m_wcsSupplier As WooCommerceSupplier

    Public Sub New()
        m_scSms.Open()
        m_scIxrorio.Open()
        ' These rows match the supplier settings below: employee 3 and company 10 are the
        ' EmployeeID and CompanyID given to m_wcsSupplier, and site name 'Shop' matches its Name.
        Exec(m_scSms, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('InvoiceNoPrefix', 'INV')")
        Exec(m_scSms, "INSERT INTO [Employee] ([EmployeeID]) VALUES (3)")
        Exec(m_scSms, "INSERT INTO [ProductLocation] ([ProductLocationDescription], [ProductLocationActive]) VALUES ('Store', 1)")
        Exec(m_scSms, "INSERT INTO [Company] ([CompanyID], [CompanyName], [CompanyPricingLevel], [CompanyInactive]) VALUES (10, 'Shop Co', 0, 0)")
        Exec(m_scSms, $"INSERT INTO [WebOrderSites] ([WebOrderSiteID], [WebOrderSiteName], [WebOrderSiteType]) VALUES ('{SiteID}', 'Shop', 'Woo')")
        For Each strCode In {"A100", "B200"}
            ' Product 1 is A100 with ProductTax 1 and product 2 is B200 with ProductTax 0. Both
            ' have price 10 and cost 4.
            Exec(m_scSms, $"INSERT INTO [Product] ([ProductID], [ProductPLUCode], [ProductInactive], [ProductPrice], [ProductCost], [ProductTax], [ProductWeightBased], [ProductTypeOrder]) VALUES ({If(strCode = "A100", 1, 2)}, '{strCode}', 0, 10, 4, {If(strCode = "A100", 1, 0)}, 0, 'EA')")
        Next
        ' The IXRORIO database gets rows for the same two codes.
        Exec(m_scIxrorio, IxrorioProducts("A100", "B200"))

        m_wsStore = New WooStore(Servers.FreePort(), "ck_1", "cs_1", "wpuser", "wppass")
        m_wsStore.Start()
        ' The store holds A100 as product 100 and also ZZZ as 101, a code SMS lacks, for the
        ' unknown-PLU test.
        m_wsStore.Seed("{""products"":[{""id"":100,""type"":""simple"",""sku"":""A100"",""name"":""Apple"",""price"":""10.00""},{""id"":101,""type"":""simple"",""sku"":""ZZZ"",""name"":""Mystery"",""price"":""5.00""}]}")

        Dim intSmtpPort = Servers.FreePort()
        m_pSmtp = Servers.StartSmtp(intSmtpPort, m_strMaildir)
        ' Settings is replaced as a whole. Mail goes to the local SMTP process with no encryption
        ' and no authentication, and the supplier is added to its store list once it is built.
        Settings = New clsSettings With {.EmailServer = "127.0.0.1", .EmailPort = intSmtpPort, .EmailEncryption = Valtatia.OAuth2.Smtp.EncryptionMethod.None,
            .EmailAuthMethod = Valtatia.OAuth2.Smtp.SmtpAuthMethod.NoAuth, .EmailSender = "service@example.test"}
        ' SiteUrl is the store's prefix, and the key and secret match the WooStore, so the tasks
        ' reach the in-process store. Download and completion are both enabled, and success and
        ' failure mail go to the same address.
        m_wcsSupplier = New WooCommerceSupplier With {.Name = "Shop", .SiteUrl = m_wsStore.Prefix, .ApiKey = "ck_1", .ApiSecret = "cs_1",
            .SMSConnectionString = m_oisDatabases.SMSConnectionString, .IXRORIOConnectionString = m_oisDatabases.IXRORIOConnectionString, .CompanyID = 10, .EmployeeID = 3,
            .EnableOrderDownload = True, .EnableOrderCompletion = True, .EmailAddressesOrderImportSuccess = "ops@example.test", .EmailAddressesOrderImportFailure = "ops@example.test"}
        Settings.WooCommerceStores.Add(m_wcsSupplier)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_pSmtp.Kill()
        m_wsStore.Dispose()
        m_scSms.Dispose()
        m_scIxrorio.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the order as the store holds it, to check the status, lines and meta data the tasks
    ''' wrote back.
    ''' </summary>
    Private Function Held(intOrderID As Integer) As JObject
        Return m_wsStore.Items("orders").Single(Function(o) CInt(o("id")) = intOrderID)
    End Function

    ''' <summary>
    ''' Returns the value of the first meta_data entry with the key, as text. The null-conditional
    ''' chain returns Nothing when the order has no meta_data, no such key or no value.
    ''' </summary>
    Private Shared Function Meta(joOrder As JObject, strKey As String) As String
        Return joOrder("meta_data")?.FirstOrDefault(Function(m) CStr(m("key")) = strKey)?("value")?.ToString()
    End Function

    ''' <summary>
    ''' Seeds one on-hold order with fixed billing and shipping details and a total of 22.00. The
    ''' line-item JSON and the shipping total vary by test, with shipping defaulting to 0.00.
    ''' </summary>
    Private Sub SeedOrder(intID As Integer, strLineItems As String, Optional strShipping As String = "0.00")
        m_wsStore.Seed("{""orders"":[{""id"":" & intID & ",""number"":""" & intID & """,""status"":""on-hold"",""date_created_gmt"":""2026-01-02T03:04:05"",""total"":""22.00"",""shipping_total"":""" & strShipping & """,""shipping_tax"":""0.00""," &
                       """billing"":{""first_name"":""Ann"",""last_name"":""Lee"",""email"":""ann@example.test"",""phone"":""0400""}," &
                       """shipping"":{""first_name"":""Ann"",""last_name"":""Lee"",""address_1"":""1 Hay St"",""city"":""Perth"",""state"":""WA"",""postcode"":""6000"",""country"":""AU""}," &
                       """line_items"":[" & strLineItems & "]}]}")
    End Sub

    <Fact>
    Public Async Function DownloadImportsOrderWithLinesCompanyAndDelivery() As Task
        SeedOrder(501, "{""id"":1,""product_id"":100,""sku"":""A100"",""name"":""Apples 1kg bag"",""quantity"":2,""subtotal"":""20.00"",""total"":""20.00"",""total_tax"":""2.00""}")

        Await New TaskWooCommerceDownload().DoTaskAsync(m_wcsSupplier)

        Dim aoOrder = Rows(m_scSms, "SELECT [OrderID], [CompanyID], [OrderNo], [OrderCreatedSource], [OrderInstructions] FROM [Orders]").Single()
        ' Skip(1) drops the generated OrderID. The order number gets a leading #, and the
        ' instructions name the Woo order.
        Assert.Equal({10, "#501", "WooCommerce", "Woo Order #501"}, aoOrder.Skip(1))
        ' The quantity is cast to MONEY so that all three values convert to Decimal: product 1,
        ' quantity 2, unit price 10.
        Assert.Equal({1, 2D, 10D}, Rows(m_scSms, "SELECT [ProductID], CAST([ItemQuantity] AS MONEY), [ItemUnitPrice] FROM [OrdersDetails] WHERE [OrderID] = " & aoOrder(0)).Single().Select(Function(o) CDec(o)))
        ' OnlineOrderID comes back as a Long, hence 501L.
        Assert.Equal({501L, "Perth", "1 Hay St"}, Rows(m_scSms, "SELECT [OnlineOrderID], [OrderDeliveryCity], [OrderDeliveryAddress1] FROM [OrdersDelivery]").Single())
        Assert.Equal("501", Rows(m_scSms, "SELECT [WebOrderDownloadedOrderIdentifier] FROM [WebOrderDownloaded]").Single()(0))
        Assert.Equal("yes", Meta(Held(501), "_sms_downloaded"))
        ' LastOrderID moves up to the imported order's id.
        Assert.Equal(501, m_wcsSupplier.LastOrderID)
        Dim strMail = Servers.Mail(m_strMaildir)
        Assert.Contains("To: ops@example.test", strMail)
        Assert.Contains("WooCommerce order 501 imported from Shop", strMail)
        Assert.Contains("Apples 1kg bag", strMail)
    End Function

    <Fact>
    Public Async Function ShippingIsSummedIntoALineOfTheFreightProduct() As Task
        ' Shipping is 5.00, and the freight product is product 1, the same product as the line.
        ' The single detail row keeps quantity 2, and its unit price goes from 10 to 12.5: 20 + 5
        ' = 25, and 25 / 2 = 12.5.
        SeedOrder(504, "{""id"":1,""product_id"":100,""sku"":""A100"",""quantity"":2,""total"":""20.00"",""total_tax"":""2.00""}", "5.00")
        m_wcsSupplier.SMSFreightProductID = 1

        Await New TaskWooCommerceDownload().DoTaskAsync(m_wcsSupplier)

        Assert.Equal({2D, 12.5D}, Rows(m_scSms, "SELECT CAST([ItemQuantity] AS MONEY), [ItemUnitPrice] FROM [OrdersDetails]").Single().Select(Function(o) CDec(o)))
    End Function

    <Fact>
    Public Async Function UnknownPluIsReportedAndNotImported() As Task
        ' One known line and one unknown line: the whole order is refused, with nothing imported.
        SeedOrder(502, "{""id"":1,""product_id"":100,""sku"":""A100"",""quantity"":1,""total"":""10.00"",""total_tax"":""1.00""},{""id"":2,""product_id"":101,""sku"":""ZZZ"",""quantity"":1,""total"":""5.00"",""total_tax"":""0.00""}")

        Await New TaskWooCommerceDownload().DoTaskAsync(m_wcsSupplier)

        Assert.Empty(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))
        Assert.Empty(Rows(m_scSms, "SELECT [WebOrderDownloadedID] FROM [WebOrderDownloaded]"))
        ' The store order gets an _sms_error meta entry, LastOrderID stays 0, and the failure mail
        ' names the unknown code.
        Assert.Equal("Product PLU code not found in SMS.", Meta(Held(502), "_sms_error"))
        Assert.Equal(0, m_wcsSupplier.LastOrderID)
        Dim strMail = Servers.Mail(m_strMaildir)
        Assert.Contains("To: ops@example.test", strMail)
        Assert.Contains("ZZZ", strMail)
    End Function

    <Fact>
    Public Async Function OrderAlreadyDownloadedIsNotImportedTwice() As Task
        SeedOrder(503, "{""id"":1,""product_id"":100,""sku"":""A100"",""quantity"":1,""total"":""10.00"",""total_tax"":""1.00""}")
        ' Marking order 503 as already downloaded for the site makes the task skip the import but
        ' still tag the store order as downloaded.
        Exec(m_scSms, $"INSERT INTO [WebOrderDownloaded] ([WebOrderDownloadedID], [WebOrderSiteID], [WebOrderDownloadedOrderIdentifier]) VALUES ('{Guid.NewGuid()}', '{SiteID}', '503')")

        Await New TaskWooCommerceDownload().DoTaskAsync(m_wcsSupplier)

        Assert.Empty(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))
        Assert.Equal("yes", Meta(Held(503), "_sms_downloaded"))
    End Function

    <Fact>
    Public Sub CompletionRepricesLinesRemovesFeesAndSetsStatus()
        ' Imports an SMS order for online order 601: 2 of A100 at a specified price of 8.
        Dim soOrder As New SMSOrder With {.CustomerID = 10, .OrderNumber = "#601", .UseSpecifiedPrice = True, .Active = False, .OrderCreationSource = "WooCommerce",
            .DeliveryDetails = New SMSOrderDelivery With {.OnlineOrderID = 601, .Email = "", .CompanyName = "", .FirstName = "", .LastName = "", .Address1 = "", .Address2 = "", .City = "", .State = "", .Country = "", .Postcode = "", .Phone = ""}}
        soOrder.OrderItems.Add(New SMSOrderItem With {.ProductCode = "A100", .ItemType = "1", .Qty = 2, .Price = 8D})
        Dim intOrderID = SMSImport.Import(m_scSms, m_scIxrorio, soOrder)
        ' The stored quantity is then cut to 1, so both the quantity and the price differ from the
        ' store's line of 2 at a total of 20.00.
        Exec(m_scSms, "UPDATE [OrdersDetails] SET [OrderItemQuantity] = 1 WHERE [OrderID] = " & intOrderID)
        m_wsStore.Seed("{""orders"":[{""id"":601,""status"":""processing"",""total"":""23.50"",""line_items"":[{""id"":1,""product_id"":100,""sku"":""A100"",""quantity"":2,""subtotal"":""20.00"",""total"":""20.00"",""total_tax"":""2.00""}]," &
                       """fee_lines"":[{""id"":9,""name"":""Card fee"",""total"":""1.50""}]}]}")
        ' With repricing and quantity adjustment on, the store line becomes quantity 1 and total 8
        ' (1 × 8). The Card fee is removed, the status becomes completed and the SMS delivery row
        ' is flagged completed.
        m_wcsSupplier.EnableOrderReprice = True
        m_wcsSupplier.EnableOrderRepriceAdjustQuantity = True

        Call New TaskWooCommerceComplete().DoTask(m_wcsSupplier)

        Dim joOrder = Held(601)
        Assert.Equal("completed", CStr(joOrder("status")))
        Assert.Equal({1D, 8D}, {CDec(joOrder("line_items")(0)("quantity")), CDec(joOrder("line_items")(0)("total"))})
        Assert.Empty(joOrder("fee_lines"))
        Assert.Equal(True, Rows(m_scSms, "SELECT [OrderDeliveryCompleted] FROM [OrdersDelivery]").Single()(0))
    End Sub

    <Fact>
    Public Sub CsvFileIsImportedAsOneOrderAndMovedWithItsResult()
        Dim strMonitor = Servers.TempFolder(), strComplete = Servers.TempFolder()
        ' A header and two rows of one order, PO-7. The order note holds a comma inside quotes and
        ' the item note holds doubled quotes, so CSV quoting is exercised.
        File.WriteAllText(Path.Combine(strMonitor, "order.csv"), "CustomerID,OrderNumber,OrderNote,DespatchDate,ProductCode,ItemType,Qty,ItemNotes" & vbCrLf &
                          "10,PO-7,""Leave at door, rear"",2026-01-05,A100,EA,2,""Cut """"thin"""", please""" & vbCrLf &
                          "10,PO-7,,2026-01-05,B200,EA,3," & vbCrLf)

        Call New clsSMSOrderImport().DoTask(New SMSOrderImportSupplier With {.SMSConnectionString = m_oisDatabases.SMSConnectionString, .IXRORIOConnectionString = m_oisDatabases.IXRORIOConnectionString,
            .MonitorFolder = strMonitor, .CompleteFolder = strComplete, .Enable = True})

        Dim aoOrder = Rows(m_scSms, "SELECT [OrderID], [OrderNo], [OrderNote] FROM [Orders]").Single()
        Assert.Equal({"PO-7", "Leave at door, rear"}, aoOrder.Skip(1))
        ' Each detail row is formatted as ProductID|quantity|note. Product 1 gives 1|2 with the
        ' note unquoted as Cut "thin", please, and product 2 gives 2|3 with an empty note.
        Assert.Equal({"1|2|Cut ""thin"", please", "2|3|"}, Rows(m_scSms, "SELECT [ProductID], CAST([ItemQuantity] AS MONEY), [OrderItemNote] FROM [OrdersDetails] ORDER BY [ProductID]").Select(Function(r) $"{r(0)}|{CDec(r(1)):0.##}|{r(2)}"))
        ' After the run the monitor folder is empty. The file is in the complete folder under a
        ' name ending in _order.csv, with the result text appended at its end.
        Assert.Empty(Directory.GetFiles(strMonitor))
        Dim strMoved = Directory.GetFiles(strComplete).Single()
        Assert.EndsWith("_order.csv", strMoved)
        Assert.EndsWith("Order Proeccessed Successfully" & Environment.NewLine, File.ReadAllText(strMoved))
    End Sub

    <Fact>
    Public Sub CsvFileNamingUnknownProductIsMovedWithTheError()
        Dim strMonitor = Servers.TempFolder(), strComplete = Servers.TempFolder()
        ' A single row with the unknown code ZZZ: no order is written, and the moved file lists
        ' the code on a tab-indented line after the not-found heading.
        File.WriteAllText(Path.Combine(strMonitor, "bad.csv"), "CustomerID,OrderNumber,OrderNote,DespatchDate,ProductCode,ItemType,Qty,ItemNotes" & vbCrLf & "10,PO-8,,2026-01-05,ZZZ,EA,1," & vbCrLf)

        Call New clsSMSOrderImport().DoTask(New SMSOrderImportSupplier With {.SMSConnectionString = m_oisDatabases.SMSConnectionString, .IXRORIOConnectionString = m_oisDatabases.IXRORIOConnectionString,
            .MonitorFolder = strMonitor, .CompleteFolder = strComplete, .Enable = True})

        Assert.Empty(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))
        Dim strResult = File.ReadAllText(Directory.GetFiles(strComplete).Single())
        Assert.Contains("Product(s) not found:", strResult)
        Assert.Contains(vbTab & "Product(s): ZZZ", strResult)
    End Sub

End Class
