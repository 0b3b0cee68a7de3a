Imports Xunit

''' <summary>
''' LocalSyncData.GetSyncData on SMS and IXRORIO rows in fresh databases on the SQL Server stand-in
''' (tests/Shared/TestDatabase): companies 10 "Cafe One" (price level 2) and 20 "Deli Two",
''' products A100 (10.00, level 2 at 8.00) and B200 (5.00), units Each and Kilo.
''' </summary>
Public Class SmsWebSyncDataTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own fresh SMS and IXRORIO databases, and these two connections
    ''' are used only to seed rows before the sync data is read. They are closed in Dispose.
    ''' </summary>
    Private ReadOnly m_oisDatabases As SMSOrderImportSupplier = TestDatabase.Create()
    Private ReadOnly m_scSms As SqlConnection = TestDb.Open(m_oisDatabases.SMSConnectionString)
    Private ReadOnly m_scIxrorio As SqlConnection = TestDb.Open(m_oisDatabases.IXRORIOConnectionString)

    Public Sub New()
        TestDb.Exec(m_scSms, "INSERT INTO [UnitOfMeasure] ([UnitOfMeasureDescription], [UnitOfMeasureActive]) VALUES ('Each', 1), ('Kilo', 1)")
        TestDb.Exec(m_scSms, "INSERT INTO [Company] ([CompanyID], [CompanyName], [CompanyPricingLevel], [CompanyInactive]) VALUES (10, 'Cafe One', 2, 0), (20, 'Deli Two', 0, 0)")
        ' A100 is taxable and has a level-2 price of 8. B200 has no level-2 price and is weight
        ' based. The assertions below depend on both differences.
        TestDb.Exec(m_scSms, "INSERT INTO [Product] ([ProductID], [ProductPLUCode], [ProductDescription], [ProductInactive], [ProductPrice], [ProductTax], [ProductWeightBased], [PriceLvl2]) VALUES (1, 'A100', 'Beef Mince', 0, 10, 1, 0, 8), (2, 'B200', 'Lamb Chops', 0, 5, 0, 1, NULL)")
        ' IXRORIO gets rows for the same two codes as SMS, so both products exist on each side.
        TestDb.Exec(m_scIxrorio, IxrorioProducts("A100", "B200"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_scSms.Dispose()
        m_scIxrorio.Dispose()
    End Sub

    <Fact>
    Public Sub SyncDataHoldsCompaniesProductsAndPriceLists()
        Dim lsdData = LocalSyncData.GetSyncData(New SMSWebSupplier With {.Name = "Web", .SMSConnectionString = m_oisDatabases.SMSConnectionString,
                                                .IXRORIOConnectionString = m_oisDatabases.IXRORIOConnectionString, .ProductMeasureEach = "Each", .ProductMeasureKilo = "Kilo"})

        Assert.Equal({"Cafe One", "Deli Two"}, lsdData.LocalCompanies.Values.Select(Function(c) c.Name).OrderBy(Function(n) n))
        ' Company 10's level comes straight from its CompanyPricingLevel column. Company 20 was
        ' seeded with level 0.
        Assert.Equal(2, lsdData.LocalCompanies(10).PriceLevel)
        Assert.Equal({"A100", "B200"}, lsdData.LocalProducts.Values.Select(Function(p) p.ProductPLUCode).OrderBy(Function(c) c))
        ' B200 is weight based, so its only unit of measure is the one named by
        ' ProductMeasureKilo.
        Assert.Equal({"Kilo"}, lsdData.LocalProducts.Values.Single(Function(p) p.ProductPLUCode = "B200").ProductUnitsOfMeasure.Select(Function(u) u.UnitOfMeasure.Name))
        Dim lpllLevel2 = lsdData.LocalPriceLists(2)
        ' Only A100 has a PriceLvl2 value, so the level-2 list holds just that product. Its
        ' inc-tax price is 8.00 × 1.1 = 8.80, because A100 is taxable.
        Assert.Equal({("A100", 8D, 8.8D)}, lpllLevel2.Products.Select(Function(p) (p.Product.ProductPLUCode, p.PriceExTax, p.PriceIncTax)))
    End Sub

End Class
