''' <summary>
''' Drives the supplier and client web-order APIs against a StandIn server, which each test starts
''' on a free loopback port and disposes through Using. Every test opens a session first, through
''' Open, SessionOpen or LogIn. Data is then saved through the supplier side and read back through
''' the supplier or the client side. Product builds a product whose tax is a tenth of the ex-tax
''' price and whose inc-tax price is 1.1 times it; for example, price 2 gives tax 0.2 and 2.2
''' inc-tax. The tests cover v1 and v3 sessions, paged loading, server errors raised as
''' ApiException, and an order passing from client to supplier.
''' </summary>
Public Class WebOrdersTests

    Private Shared Function Product(intID As Integer, strName As String, decPrice As Decimal) As Supplier_Product
        Return New Supplier_Product With {.ProductID = intID, .Code = "P" & intID, .Name = strName, .PriceExTax = decPrice, .PriceTax = decPrice / 10, .PriceIncTax = decPrice * 1.1D}
    End Function

    <Fact>
    Public Sub V1SessionSavesAndLoadsProductsAndCompanies()
        Using si As New StandIn(), api As New SupplierApi(si.BaseUri, StandIn.ApiKey, StandIn.ApiPassword)
            api.Open()
            Dim sdsProducts As New SMSDataSource(Of Supplier_Product) From {Product(1, "Milk", 2D), Product(2, "Bread", 3D)}
            api.SaveProducts(sdsProducts)
            api.SaveCompanies(New SMSDataSource(Of Supplier_Company) From {New Supplier_Company With {.CompanyID = 7, .Name = "Cafe", .PaymentMethod = PaymentMethodEnum.COD}})
            ' After saving, the in-memory product is no longer flagged as new, so SaveProducts
            ' updates the objects it was given.
            Assert.False(sdsProducts(0).IsNew)

            Dim sdsLoaded = api.LoadProducts()
            Assert.Equal({"Milk", "Bread"}, sdsLoaded.Select(Function(p) p.Name))
            Dim scCompany = Assert.Single(api.LoadCompanies())
            Assert.Equal("Cafe", scCompany.Name)
            Assert.Equal(PaymentMethodEnum.COD, scCompany.PaymentMethod)

            ' Saving the loaded list with Milk removed leaves only Bread on the server, so the
            ' saved list replaces what was there.
            sdsLoaded.RemoveAt(0)
            api.SaveProducts(sdsLoaded)
            Assert.Equal("Bread", Assert.Single(api.LoadProducts()).Name)

            api.Close()
            ' Close clears the session key.
            Assert.Null(api.SessionKey)
        End Using
    End Sub

    <Fact>
    Public Sub V3LoadsProductsOverSeveralPages()
        Using si As New StandIn()
            ' With a batch size of 2, the five products must be gathered over several downloads
            ' (2, 2 and 1) and still come back as IDs 1 to 5 in order.
            Dim api As New SupplierApiV3(si.BaseUri) With {.BatchSizeProductDownload = 2}
            api.SessionOpen(StandIn.ApiKey, StandIn.ApiPassword)
            Dim sdsProducts As New SMSDataSource(Of Supplier_Product)
            For i = 1 To 5 : sdsProducts.Add(Product(i, "Item " & i, i)) : Next
            api.SaveProducts(sdsProducts)
            Assert.Equal(Enumerable.Range(1, 5), api.LoadProducts().Select(Function(p) p.ProductID))
            api.SessionClose()
        End Using
    End Sub

    <Fact>
    Public Sub ServerErrorsRaiseApiException()
        Using si As New StandIn()
            Dim apiV1 As New SupplierApi(si.BaseUri, StandIn.ApiKey, "wrong")
            Dim exV1 = Assert.Throws(Of ApiException)(Sub() apiV1.Open())
            ' The server's error type reaches ApiException.ErrorType both for the v1 login with a
            ' wrong password and for the v3 request for unknown product 99.
            Assert.Equal("InvalidLogin", exV1.ErrorType)
            Dim api As New SupplierApiV3(si.BaseUri)
            api.SessionOpen(StandIn.ApiKey, StandIn.ApiPassword)
            Dim exV3 = Assert.Throws(Of ApiException)(Function() api.ProductGet(99, False))
            Assert.Equal("NotFound", exV3.ErrorType)
        End Using
    End Sub

    <Fact>
    Public Sub ClientOrderReachesSupplierAsNew()
        Using si As New StandIn(), supplier As New SupplierApi(si.BaseUri, StandIn.ApiKey, StandIn.ApiPassword), client As New ClientApi(si.BaseUri, StandIn.User, StandIn.Password)
            supplier.Open()
            supplier.SaveProducts(New SMSDataSource(Of Supplier_Product) From {Product(1, "Milk", 2D)})
            supplier.SaveCompanies(New SMSDataSource(Of Supplier_Company) From {New Supplier_Company With {.CompanyID = 7, .Name = "Cafe"}})
            supplier.SaveUnitsOfMeasure(New SMSDataSource(Of Supplier_UnitOfMeasure) From {New Supplier_UnitOfMeasure With {.UnitOfMeasureID = 1, .Name = "Each"}})

            client.Open()
            client.LogIn(client.Suppliers(0))
            Assert.Equal("Each", Assert.Single(client.GetAllUnitsOfMeasure()).Name)
            Dim coOrder As New Client_Order With {.CompanyID = client.Company.CompanyID, .PONumber = "PO-1"}
            coOrder.OrderItems.Add(New Client_OrderItem With {.ProductID = 1, .Quantity = 3D})
            Dim intOrderID = client.SaveOrder(coOrder)
            ' SaveOrder fills in the total from the product price: 3 of product 1 at 2 ex-tax
            ' gives 6.
            Assert.Equal(6D, coOrder.TotalExTax)
            client.SubmitOrder(coOrder)

            Dim soOrder = Assert.Single(supplier.GetNewOrders())
            Assert.Equal(intOrderID, soOrder.OrderID)
            Assert.Equal(7, soOrder.CompanyID)
            Assert.Equal(3D, Assert.Single(soOrder.OrderItems).Quantity)
            ' RemoveListOrder takes the order off the new-orders list, so the next GetNewOrders
            ' returns nothing.
            supplier.RemoveListOrder(New List(Of Integer) From {intOrderID})
            Assert.Empty(supplier.GetNewOrders())
        End Using
    End Sub

    <Fact>
    Public Sub ClientV2DataCallsUseTheLoggedInSession()
        Using si As New StandIn(), supplier As New SupplierApi(si.BaseUri, StandIn.ApiKey, StandIn.ApiPassword)
            supplier.Open()
            supplier.SaveProducts(New SMSDataSource(Of Supplier_Product) From {Product(1, "Milk", 2D)})
            Dim client As New ClientApiV2(si.BaseUri, StandIn.User, StandIn.Password)
            client.Open()
            client.LogIn(client.Suppliers(0))
            ' After LogIn, a ClientApiV2 data call sees the product the supplier saved, so it runs
            ' under the logged-in session.
            Assert.Equal("Milk", Assert.Single(client.GetAllProducts()).Name)
        End Using
    End Sub

End Class
