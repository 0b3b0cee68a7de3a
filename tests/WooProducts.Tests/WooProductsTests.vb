Imports Newtonsoft.Json.Linq
Imports Valtatia.WooCommerce
Imports WooCommerceStub
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the registered "WooCommerce / Upload Products" task against the WooCommerce store stand-in
''' (stubs/WooCommerce, in process) and the SQL Server stand-in on 127.0.0.1:SQLSERVER_STANDIN_PORT
''' (default 1433), with fresh SMS and IXRORIO databases (tests/Shared/TestDatabase) for each test.
''' SMS holds products A100 "Beef Mince" and A101 "Pork Mince" (group "Mince", type "Meat") and B200
''' "Lamb Chops" (type "Meat"), each 10.00 ex tax, taxable, all listed for the site "Shop".
''' </summary>
Public Class WooProductsTests
    Implements IDisposable

    ''' <summary>
    ''' The in-process store stub. Assertions read what the sync wrote through its Items
    ''' collections, keyed by resource name.
    ''' </summary>
    Private ReadOnly m_wsStore As WooStore
    Private ReadOnly m_oisDatabases As SMSOrderImportSupplier = TestDatabase.Create()
    Private ReadOnly m_scSms As SqlConnection = TestDb.Open(m_oisDatabases.SMSConnectionString)
    Private ReadOnly m_scIxrorio As SqlConnection = TestDb.Open(m_oisDatabases.IXRORIOConnectionString)
    Private ReadOnly m_wcsSupplier As WooCommerceSupplier
    ''' <summary>
    ''' A unique temp path for each test. It is also the prefix of the XSLT file, so the wildcard
    ''' delete in Dispose removes both.
    ''' </summary>
    Private ReadOnly m_strImage As String = IO.Path.Combine(IO.Path.GetTempPath(), "wooproducts-" & Guid.NewGuid().ToString("N") & ".png")

    Public Sub New()
        ' FreePort gives each store its own port. The key, secret, user and password must match
        ' the ones set on the supplier below.
        m_wsStore = New WooStore(Servers.FreePort(), "ck_1", "cs_1", "wpuser", "wppass")
        m_wsStore.Start()

        ' Create, update, delete, image upload and variant grouping are all on by default.
        ' Individual tests change other options before their first sync.
        m_wcsSupplier = New WooCommerceSupplier With {.Name = "Shop", .SiteUrl = m_wsStore.Prefix, .ApiKey = "ck_1", .ApiSecret = "cs_1", .ApiWpUser = "wpuser", .ApiWpPass = "wppass",
            .SMSConnectionString = m_oisDatabases.SMSConnectionString, .IXRORIOConnectionString = m_oisDatabases.IXRORIOConnectionString,
            .EnableProductCreate = True, .EnableProductUpdate = True, .EnableProductDelete = True, .EnableProductImageCreate = True, .ProductVariantGroupingEnable = True}
        ' Settings is a shared module-level object, and it is replaced for every test so that
        ' stores from earlier tests do not carry over. Tests are run one at a time by the
        ' assembly-level CollectionBehavior attribute.
        modDeclarations.Settings = New clsSettings()
        modDeclarations.Settings.WooCommerceStores.Add(m_wcsSupplier)

        Dim gSite = Guid.NewGuid()
        ' The site is named "Shop", the same as the supplier's Name.
        TestDb.Exec(m_scSms, "INSERT INTO [WebOrderSites] ([WebOrderSiteID], [WebOrderSiteName], [WebOrderSiteType]) VALUES ('" & gSite.ToString() & "', 'Shop', 'Woo')")
        TestDb.Exec(m_scSms, "INSERT INTO [ProductType] ([ProductTypeID], [ProductType]) VALUES (1, 'Meat')")
        TestDb.Exec(m_scSms, "INSERT INTO [ProductGroup] ([ProductGroupID], [ProductGroupDescription]) VALUES (5, 'Mince')")
        ' Each array holds code, description, group ID (or NULL) and product ID. A100 and A101
        ' share group 5, while B200 has no group.
        For Each aobjProduct In {({"A100", "Beef Mince", "5", "1"}), ({"A101", "Pork Mince", "5", "2"}), ({"B200", "Lamb Chops", "NULL", "3"})}
            TestDb.Exec(m_scSms, "INSERT INTO [Product] ([ProductID], [ProductPLUCode], [ProductDescription], [ProductInactive], [ProductPrice], [ProductTax], [ProductWeightBased], [ProductTypeID], [ProductGroupID]) VALUES (" &
                        aobjProduct(3) & ", '" & aobjProduct(0) & "', '" & aobjProduct(1) & "', 0, 10, 1, 0, 1, " & aobjProduct(2) & ")")
        Next
        TestDb.Exec(m_scIxrorio, IxrorioProducts("A100", "A101", "B200"))
        ' Lists every seeded product on the site in one statement.
        TestDb.Exec(m_scSms, "INSERT INTO [WebOrderSiteProducts] ([WebOrderSiteProductID], [WebOrderSiteID], [ProductID]) SELECT NEWID(), '" & gSite.ToString() & "', [ProductID] FROM [Product]")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_wsStore.Dispose()
        m_scSms.Dispose()
        m_scIxrorio.Dispose()
        For Each strFile In IO.Directory.GetFiles(IO.Path.GetDirectoryName(m_strImage), IO.Path.GetFileName(m_strImage) & "*")
            IO.File.Delete(strFile)
        Next
    End Sub

    Private Shared Async Function SyncAsync() As Task
        ' Runs the task through the task registry instead of calling the upload code directly.
        ' Exactly one task must match the group and name, or Single throws.
        Await clsTaskBase.CreateTasks().Single(Function(t) t.Group = "WooCommerce" AndAlso t.Name = "Upload Products").RunAsync(True)
    End Function

    Private Function Product(strCode As String) As JObject
        ' Looks a product up by sku and returns Nothing when none exists. The tests use this to
        ' check both deletion and absence.
        Return m_wsStore.Items("products").SingleOrDefault(Function(p) CStr(p("sku")) = strCode)
    End Function

    <Fact>
    Public Async Function NewProductsAreCreatedWithCategoryAndVariations() As Task
        Await SyncAsync()

        Dim intMeat = CInt(m_wsStore.Items("categories").Single(Function(c) CStr(c("name")) = "Meat")("id"))
        Dim joChops = Product("B200")
        ' regular_price is inc tax: 10.00 ex tax × 1.1 = 11 for a taxable product.
        Assert.Equal({"simple", "Lamb Chops", "11"}, {CStr(joChops("type")), CStr(joChops("name")), CDec(joChops("regular_price")).ToString("0.##")})
        Assert.Equal({intMeat}, joChops("categories").Select(Function(c) CInt(c("id"))))

        ' Grouped products become one variable product whose sku is the group description,
        ' "Mince".
        Dim joMince = Product("Mince")
        Assert.Equal("variable", CStr(joMince("type")))
        Assert.Equal({intMeat}, joMince("categories").Select(Function(c) CInt(c("id"))))
        Dim lstVariations = m_wsStore.Items("variations").Where(Function(v) CInt(v("parent_id")) = CInt(joMince("id"))).ToList()
        Assert.Equal({"A100", "A101"}, lstVariations.Select(Function(v) CStr(v("sku"))).OrderBy(Function(s) s))
        Assert.All(lstVariations, Sub(v) Assert.Equal(11D, CDec(v("regular_price"))))
        ' A100 exists only as a variation of "Mince", not as a product of its own.
        Assert.Null(Product("A100"))
    End Function

    <Fact>
    Public Async Function ChangedPriceIsUpdated() As Task
        Await SyncAsync()
        ' Changes one standalone product and one variation, so both update paths are exercised.
        TestDb.Exec(m_scSms, "UPDATE [Product] SET [ProductPrice] = 20 WHERE [ProductPLUCode] IN ('B200', 'A101')")
        Await SyncAsync()

        Assert.Equal(22D, CDec(Product("B200")("regular_price")))
        Dim dicPrices = m_wsStore.Items("variations").ToDictionary(Function(v) CStr(v("sku")), Function(v) CDec(v("regular_price")))
        Assert.Equal(11D, dicPrices("A100"))
        ' A101 is now 20 × 1.1 = 22, while the untouched A100 stays at 11.
        Assert.Equal(22D, dicPrices("A101"))
    End Function

    <Fact>
    Public Async Function InactiveOrFilteredOutProductsAreDeleted() As Task
        Await SyncAsync()
        TestDb.Exec(m_scSms, "UPDATE [Product] SET [ProductInactive] = 1 WHERE [ProductPLUCode] = 'B200'")
        ' With InvertMatch, the value A101 keeps every product except A101.
        Dim pfFilter As New ProductFilter With {.Field = ProductFilterFieldEnum.IxrorioProductCode, .InvertMatch = True}
        pfFilter.Values.Add("A101")
        m_wcsSupplier.ProductFilters.Add(pfFilter)
        Await SyncAsync()

        Assert.Null(Product("B200"))
        ' B200 went because it is inactive, and A101 was removed by the filter. That leaves A100
        ' as the only variation.
        Assert.Equal({"A100"}, m_wsStore.Items("variations").Select(Function(v) CStr(v("sku"))))

        TestDb.Exec(m_scSms, "UPDATE [Product] SET [ProductInactive] = 1")
        Await SyncAsync()
        ' Once everything is inactive, the grouped parent product goes as well.
        Assert.Empty(m_wsStore.Items("products"))
    End Function

    <Fact>
    Public Async Function WeightBasedProductGetsOneVariationPerWeight() As Task
        ' Grouping is turned off so that A100 stays a simple product and only B200 gets weight
        ' variations.
        m_wcsSupplier.ProductVariantGroupingEnable = False
        m_wcsSupplier.ProductWeightVariantsEnable = True
        m_wcsSupplier.ProductWeightVariantsWeights.Add(New WooProductVariantWeight With {.Text = "500g", .Weight = 0.5D})
        m_wcsSupplier.ProductWeightVariantsWeights.Add(New WooProductVariantWeight With {.Text = "1kg", .Weight = 1D})
        TestDb.Exec(m_scSms, "UPDATE [Product] SET [ProductWeightBased] = 1 WHERE [ProductPLUCode] = 'B200'")
        Await SyncAsync()
        ' The second run checks that syncing again adds no duplicate variations.
        Await SyncAsync()

        Dim joChops = Product("B200")
        Assert.Equal("variable", CStr(joChops("type")))
        Assert.Equal({"500g", "1kg"}, joChops("attributes").Single(Function(a) CStr(a("name")) = "Size")("options").Select(Function(o) CStr(o)))
        Dim lstVariations = m_wsStore.Items("variations").Where(Function(v) CInt(v("parent_id")) = CInt(joChops("id"))).OrderBy(Function(v) CDec(v("regular_price"))).ToList()
        ' Each variation costs the inc-tax price times its weight: 11 × 0.5 = 5.5 and 11 × 1 = 11.
        Assert.Equal({5.5D, 11D}, lstVariations.Select(Function(v) CDec(v("regular_price"))))
        ' Each variation also stores its weight in the _valtatia_var_weight meta entry.
        Assert.Equal({"0.5", "1"}, lstVariations.Select(Function(v) CStr(v("meta_data").Single(Function(m) CStr(m("key")) = "_valtatia_var_weight")("value"))))
        Assert.Equal("simple", CStr(Product("A100")("type")))
    End Function

    <Fact>
    Public Async Function DescriptionIsTheStylesheetsHtmlBody() As Task
        Dim strXslt = m_strImage & ".xslt"
        ' The template matches a /Product root and reads the SMS description and the product type
        ' name through the SmsProduct element.
        IO.File.WriteAllText(strXslt, "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/Product"">" &
                             "<html><body><p><xsl:value-of select=""SmsProduct/ProductDescription""/></p><p><xsl:value-of select=""SmsProduct/ProductTypeID_Data/ProductType""/></p></body></html>" &
                             "</xsl:template></xsl:stylesheet>")
        m_wcsSupplier.ProductHtmlBodyXsltPath = strXslt
        m_wcsSupplier.EnableProductCreateHtml = True
        m_wcsSupplier.EnableProductUpdateHtml = True
        Await SyncAsync()
        ' Only the contents of the body element become the description, without the html and body
        ' wrappers.
        Assert.Equal("<p>Lamb Chops</p><p>Meat</p>", CStr(Product("B200")("description")))

        TestDb.Exec(m_scSms, "UPDATE [Product] SET [ProductDescription] = 'Lamb Loin Chops' WHERE [ProductPLUCode] = 'B200'")
        ' With EnableProductUpdateHtml on, a changed SMS description rewrites the stored HTML on
        ' the next sync.
        Await SyncAsync()
        Assert.Equal("<p>Lamb Loin Chops</p><p>Meat</p>", CStr(Product("B200")("description")))
    End Function

    <Fact>
    Public Async Function ImageIsUploadedOnceUntilItChanges() As Task
        IO.File.WriteAllBytes(m_strImage, {1, 2, 3})
        ' The picture is linked to B200 in IXRORIO by file path.
        TestDb.Exec(m_scIxrorio, "INSERT INTO [ProductPicture] ([fldProductCode], [fldProductPicture]) VALUES ('B200', '" & m_strImage & "')")

        Await SyncAsync()
        Await SyncAsync()
        ' Two syncs ran but the stub holds a single media item, so the unchanged file was not
        ' uploaded again.
        Dim joMedia = m_wsStore.Items("media").Single()
        Assert.Equal(CInt(joMedia("id")), CInt(Product("B200")("images")(0)("id")))
        ' The uploaded media ID is also recorded in the SMS WooProductImage row for B200.
        Using scCommand As New SqlCommand("SELECT [WooProductImageMediaID] FROM [WooProductImage] WHERE [ProductPLUCode] = 'B200'", m_scSms)
            Assert.Equal(CInt(joMedia("id")), CInt(scCommand.ExecuteScalar()))
        End Using

        IO.File.WriteAllBytes(m_strImage, {4, 5, 6, 7})
        ' Both the content and the modification time of the file change before the next sync.
        IO.File.SetLastWriteTimeUtc(m_strImage, Date.UtcNow.AddMinutes(1))
        Await SyncAsync()
        ' The changed file is uploaded as a new media item, so the stub now holds two and the
        ' product points at the new one.
        Assert.Equal(2, m_wsStore.Items("media").Count)
        Assert.NotEqual(CInt(joMedia("id")), CInt(Product("B200")("images")(0)("id")))
    End Function

End Class
