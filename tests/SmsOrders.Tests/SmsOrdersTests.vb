Imports Xunit

''' <summary>
''' Imports, updates, splits and uploads orders through the SQL Server stand-in (stubs/SqlServer), which must
''' listen on 127.0.0.1:SQLSERVER_STANDIN_PORT (default 1433). Every test starts from new SMS and
''' IXRORIO databases made by tests/Shared/TestDatabase.
''' SMS holds company 10 (price level 2) and 20, products 1 "A100" (level-2 price 8.00), 2 "B200" (exception
''' 7.50 for company 10) and 3 "C300" (IXRORIO special 6.25 for company 10), each 10.00 at base price.
''' </summary>
Public Class SmsOrdersTests
    Implements IDisposable

    Private ReadOnly m_oisDatabases As PelneLor.SMSOrderImportSupplier = TestDatabase.Create()
    Private ReadOnly m_scSms As SqlConnection = Open(m_oisDatabases.SMSConnectionString)
    Private ReadOnly m_scIxrorio As SqlConnection = Open(m_oisDatabases.IXRORIOConnectionString)

    Public Sub New()
        Exec(m_scSms, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('InvoiceNoPrefix', 'INV')")
        Exec(m_scSms, "INSERT INTO [Employee] ([EmployeeID]) VALUES (3)")
        Exec(m_scSms, "INSERT INTO [ProductLocation] ([ProductLocationDescription], [ProductLocationActive]) VALUES ('Store', 1)")
        Exec(m_scSms, "INSERT INTO [Company] ([CompanyID], [CompanyPricingLevel], [CompanyInactive]) VALUES (10, 2, 0), (20, 0, 0)")
        Exec(m_scSms, "INSERT INTO [Product] ([ProductID], [ProductPLUCode], [ProductInactive], [ProductPrice], [ProductCost], [ProductWeightBased], [PriceLvl2], [ProductGroupID]) VALUES " &
                      "(1, 'A100', 0, 10, 4, 0, 8, 5), (2, 'B200', 0, 10, 4, 0, NULL, NULL), (3, 'C300', 0, 10, 4, 0, NULL, NULL)")
        Exec(m_scIxrorio, IxrorioProducts("A100", "B200", "C300"))
        Exec(m_scSms, "INSERT INTO [ProductException] ([CompanyID], [ProductID], [ExceptionPrice], [ExceptionDateRequired], [ExceptionActive]) VALUES (10, 2, 7.5, 0, 1)")
        Exec(m_scIxrorio, "INSERT INTO [ProductRetailSpecial] ([fldProductRetailSpecialID], [fldProductCode], [fldProductRetailSpecialCompanyID], [fldProductRetailSpecialPrice], [fldProductRetailSpecialDateDependent], [fldProductRetailSpecialActive]) VALUES (1, 'C300', 10, 6.25, 0, 1)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_scSms.Dispose()
        m_scIxrorio.Dispose()
    End Sub

    Private Function Prices(intOrderID As Integer) As Dictionary(Of Integer, Decimal)
        Return Rows(m_scSms, "SELECT [ProductID], [ItemUnitPrice] FROM [OrdersDetails] WHERE [OrderID] = " & intOrderID).ToDictionary(Function(r) CInt(r(0)), Function(r) CDec(r(1)))
    End Function

    Private Shared Function NewOrder(intCustomerID As Integer, ParamArray astrCodes() As String) As SMSOrder
        Dim soOrder As New SMSOrder With {.CustomerID = intCustomerID, .OrderNumber = "PO-1", .DeliveryDetails = New SMSOrderDelivery With {
            .Email = "a@b.c", .CompanyName = "", .FirstName = "Ann", .LastName = "Lee", .Address1 = "1 Hay St", .Address2 = "", .City = "Perth", .State = "WA", .Country = "AU", .Postcode = "6000", .Phone = ""}}
        For Each strCode In astrCodes
            soOrder.OrderItems.Add(New SMSOrderItem With {.ProductCode = strCode, .ItemType = "EA", .Qty = 2})
        Next
        Return soOrder
    End Function

    <Fact>
    Public Sub ImportPricesEachLineAndNumbersTheInvoice()
        ' As on a database whose upgrade has added the nullable column again.
        Exec(m_scIxrorio, "UPDATE [Product] SET [PosAllowDiscount] = NULL")
        Dim soOrder = NewOrder(10, "A100", "B200", "C300")
        Dim intOrderID = SMSImport.Import(m_scSms, m_scIxrorio, soOrder)

        Assert.Equal(intOrderID, soOrder.OrderID)
        Assert.Equal(New Dictionary(Of Integer, Decimal) From {{1, 8D}, {2, 7.5D}, {3, 6.25D}}, Prices(intOrderID))
        Dim aoOrder = Rows(m_scSms, "SELECT [OrderAccountID], [EmployeeID], [CompanyID], [OrdersLocationID] FROM [Orders]").Single()
        Assert.Equal({"INV" & intOrderID, 3, 10, 1}, aoOrder)
        Assert.Equal("Perth", Rows(m_scSms, "SELECT [OrderDeliveryCity] FROM [OrdersDelivery] WHERE [OrderID] = " & intOrderID).Single()(0))
    End Sub

    <Fact>
    Public Sub SpecifiedPriceIsKept()
        Dim soOrder = NewOrder(10, "A100")
        soOrder.UseSpecifiedPrice = True
        soOrder.OrderItems(0).PriceExTax = 3.33D
        Assert.Equal(3.33D, Prices(SMSImport.Import(m_scSms, m_scIxrorio, soOrder))(1))
    End Sub

    <Fact>
    Public Sub MissingProductFailsTheImportUnlessIgnored()
        Dim ex = Assert.Throws(Of SMSImportProductsNotFoundException)(Function() SMSImport.Import(m_scSms, m_scIxrorio, NewOrder(10, "A100", "ZZZ")))
        Assert.Equal("ZZZ", ex.FailedItems.Single().OrderLine.ProductCode)
        Assert.Empty(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))

        Dim irResult = SMSImport.ImportIgnoreMissing(m_scSms, m_scIxrorio, NewOrder(10, "A100", "ZZZ"))
        Assert.Equal("ZZZ", irResult.FailedItems.Single().ProductCode)
        Assert.Equal({1}, Prices(irResult.OrderID).Keys)
    End Sub

    <Fact>
    Public Sub UnknownCustomerFailsTheImport()
        Assert.Throws(Of SMSImportCustomerNotFoundException)(Function() SMSImport.Import(m_scSms, m_scIxrorio, NewOrder(99, "A100")))
        Assert.Empty(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))
    End Sub

    <Fact>
    Public Sub SpotlessPayloadIsImportedOnce()
        Exec(m_scSms, "INSERT INTO [SpotlessUnitOfMeasure] ([SpotlessUom], [SmsUom]) VALUES ('EA', 'Each')")
        Dim intOrderID = SMSImport.ImportSpotless(m_scSms, m_scIxrorio, NewOrder(10, "A100"), "PAY-1", "BR", "AX")

        Assert.Equal("Each", Rows(m_scSms, "SELECT [OrderItemType] FROM [OrdersDetails]").Single()(0))
        Assert.Equal({"PAY-1", intOrderID, "PO-1"}, Rows(m_scSms, "SELECT [PayloadID], [OrderID], [BuyerOrderID] FROM [SpotlessProcessedOrders]").Single())
        Assert.Throws(Of SMSImportPayloadAlreadyProcessedException)(Function() SMSImport.ImportSpotless(m_scSms, m_scIxrorio, NewOrder(10, "B200"), "PAY-1", "BR", "AX"))
        Assert.Single(Rows(m_scSms, "SELECT [OrderID] FROM [Orders]"))
    End Sub

    <Fact>
    Public Sub UpdateChangesKeepsAddsAndDropsLines()
        Dim soOrder = NewOrder(10, "A100", "B200")
        Dim intOrderID = SMSImport.Import(m_scSms, m_scIxrorio, soOrder)
        soOrder.OrderItems.RemoveAt(1)
        soOrder.OrderItems(0).Qty = 5
        soOrder.OrderItems.Add(New SMSOrderItem With {.ProductCode = "C300", .ItemType = "EA", .Qty = 1})
        soOrder.DeliveryDetails.City = "Albany"
        soOrder.OrderNote = "changed"

        SMSImport.Update(m_scSms, m_scIxrorio, soOrder)

        Assert.Equal({New Object() {1, 5D}, New Object() {3, 1D}}, Rows(m_scSms, "SELECT [ProductID], [ItemQuantity] FROM [OrdersDetails] ORDER BY [ProductID]").Select(Function(r) New Object() {CInt(r(0)), CDec(r(1))}))
        Assert.Equal(6.25D, Prices(intOrderID)(3))
        Assert.Equal({"changed", "INV" & intOrderID}, Rows(m_scSms, "SELECT [OrderNote], [OrderAccountID] FROM [Orders]").Single())
        Assert.Equal("Albany", Rows(m_scSms, "SELECT [OrderDeliveryCity] FROM [OrdersDelivery]").Single()(0))
    End Sub

    <Fact>
    Public Sub SearchFindsOrdersWithTheirLines()
        Dim soWeb = NewOrder(10, "A100", "C300")
        soWeb.OrderSource = "Web"
        Dim intWebID = SMSImport.Import(m_scSms, m_scIxrorio, soWeb)
        SMSImport.Import(m_scSms, m_scIxrorio, NewOrder(10, "B200"))

        Dim soFound = SMSImport.SearchOrders(m_scSms, Nothing, Date.Today, intCustomerID:=10, strOrderSource:="Web").Single()
        Assert.Equal({intWebID, 10}, {soFound.OrderID, soFound.CustomerID})
        Assert.Equal({"1:8.0000", "3:6.2500"}, soFound.OrderItems.Select(Function(i) i.ProductID & ":" & i.Price.ToString("0.0000")).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub SplitterMovesFilteredLinesToTheGroupsCompany()
        Dim gGroup = Guid.NewGuid()
        Exec(m_scSms, "INSERT INTO [CompanyOrderGroups] ([CompanyOrderGroupID], [SourceCompanyID], [CompanyOrderGroupActive]) VALUES ('" & gGroup.ToString() & "', 10, 1)")
        Exec(m_scSms, "INSERT INTO [CompanyOrderGroupFilters] ([CompanyOrderGroupFilterID], [CompanyOrderGroupID], [CompanyOrderGroupPriority], [CompanyID], [ProductGroupID], [CompanyOrderGroupFilterActive]) VALUES ('" & Guid.NewGuid().ToString() & "', '" & gGroup.ToString() & "', 1, 20, 5, 1)")

        Dim scrResult = CompanyOrderSplitter.Create(m_scIxrorio, m_scSms).Process(NewOrder(10, "A100", "B200", "ZZZ"))
        Assert.Null(scrResult.Orders)

        Dim coSplitter = CompanyOrderSplitter.Create(m_scIxrorio, m_scSms)
        coSplitter.IgnoreFailedItems = True
        scrResult = coSplitter.Process(NewOrder(10, "A100", "B200", "ZZZ"))
        Assert.Equal("ZZZ", scrResult.FailedItems.Single().OrderLine.ProductCode)
        Assert.Equal({"20:A100", "10:B200"}, scrResult.Orders.Select(Function(o) o.CustomerID & ":" & String.Join(",", o.OrderItems.Select(Function(i) i.ProductCode))))
        Assert.All(scrResult.Orders, Sub(o) Assert.Equal("PO-1", o.OrderNumber))
    End Sub

    <Fact>
    Public Sub ImportRemoteUploadsThroughTheReceiver()
        Dim intPort = Servers.FreePort()
        Using New OrderReceiver.OrderReceiver(intPort, "secret", m_oisDatabases.SMSConnectionString, m_oisDatabases.IXRORIOConnectionString)
            Dim intOrderID = SMSImport.ImportRemote($"http://127.0.0.1:{intPort}/ReceiveSoap", "secret", NewOrder(10, "A100", "C300"))
            Assert.Equal(New Dictionary(Of Integer, Decimal) From {{1, 8D}, {3, 6.25D}}, Prices(intOrderID))

            Dim soMissing = NewOrder(10, "A100", "ZZZ")
            Dim ex = Assert.Throws(Of SMSImportProductsNotFoundException)(Function() SMSImport.ImportRemote($"http://127.0.0.1:{intPort}/ReceiveSoap", "secret", soMissing))
            Assert.Same(soMissing.OrderItems(1), ex.OrderItems.Single())
            Assert.Throws(Of SMSImportException)(Function() SMSImport.ImportRemote($"http://127.0.0.1:{intPort}/ReceiveSoap", "wrong", NewOrder(10, "A100")))

            Dim intSpotlessID = SMSImport.ImportSpotlessRemote($"http://127.0.0.1:{intPort}/ElriRex", "secret", NewOrder(10, "B200"), "PAY-9", "BR", "AX")
            Assert.Equal(intSpotlessID, Rows(m_scSms, "SELECT [OrderID] FROM [SpotlessProcessedOrders] WHERE [PayloadID] = 'PAY-9'").Single()(0))
            Assert.Throws(Of SMSImportException)(Function() SMSImport.ImportSpotlessRemote($"http://127.0.0.1:{intPort}/ElriRex", "secret", NewOrder(10, "B200"), "PAY-9", "BR", "AX"))
            Assert.Equal(2, Rows(m_scSms, "SELECT [OrderID] FROM [Orders]").Count)
        End Using
    End Sub

End Class
