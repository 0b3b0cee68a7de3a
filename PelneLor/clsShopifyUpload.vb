' Pushes the active products of a local SMS SQL database to a Shopify store, once for each
' configured Shopify supplier. DoTask downloads every Shopify product and reduces each one to a
' product code. It then loads the local product list and sorts the work into three lists: local
' codes missing from Shopify become inserts, Shopify products with no local match become deletes,
' and matched products that UpdateRemoteProduct changes become updates. The database connections
' are closed before any upload begins. The uploads run in the order deletes, updates, inserts, and
' the Shopify auth data is saved back to the supplier at the end.
Imports System.Text
Imports Valtatia.Shopify.ApiVersion2023_10
Imports Valtatia.SMSOrders

''' <summary>
''' Runs as a task for each supplier from GetSuppliers. IsFeatureEnabled and TaskProc both
''' DirectCast that entry to ShopifySupplier, so each entry must be one.
''' </summary>
Public Class clsShopifyUpload
   Inherits clsTaskBase

   ''' <summary>
   ''' Local product flattened from SMS rows. Code is the key matched against Shopify codes,
   ''' ignoring case. For weight-based products, Price is multiplied by each variant's WeightKg, so
   ''' it acts as a price per kilogram.
   ''' </summary>
   Private Class Product

      Public Property ID As Integer
      Public Property Code As String
      Public Property Name As String
      Public Property Category As String
      ''' <summary>
      ''' Price before tax. Tax is added only when Taxable is set, using the supplier's TaxRate.
      ''' </summary>
      Public Property Price As Decimal
      Public Property Taxable As Boolean
      Public Property WeightBased As Boolean
      ''' <summary>
      ''' Path of an image file on disk, or Nothing when GetProductImage found none.
      ''' </summary>
      Public Property ImageFile As String

   End Class


   Public Sub New()
      MyBase.New("Shopify", "Upload Data", New clsSchedule(60))

      Return
   End Sub

   Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
      ' Copies the configured stores into a new list. Cast throws if any store is not a
      ' SupplierEntry.
      Return New List(Of SupplierEntry)(Settings.ShopifyStores.Cast(Of SupplierEntry))
   End Function

   Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
      ' Only suppliers with EnableProductSync set are synced.
      Return DirectCast(seSupplier, ShopifySupplier).EnableProductSync
   End Function

   Protected Overrides Sub TaskProc(seSupplier As SupplierEntry, blnIsManualRun As Boolean)
      DoTask(DirectCast(seSupplier, ShopifySupplier))
      Return
   End Sub

   ''' <summary>
   ''' Builds the insert, update and delete lists first and only then calls the API. Any exception
   ''' along the way ends the run, including from GetProductCode, configuration or lookups.
   ''' Operations not yet sent stay undone, and the auth-data save at the end is skipped.
   ''' </summary>
   Public Sub DoTask(supplier As ShopifySupplier)
      '' Create the ShopifyApi object
      Dim shopify1 As New ShopifyApi(supplier.ApiUrl, supplier.ApiKey, supplier.ApiPassword, supplier.ApiAccessToken, supplier.ApiAuthMethod)
      Dim pldLookup As ProductLookupData
      Dim lstLocalProductsSMS As List(Of Product)
      Dim intDefaultOnlineCompanyID As Integer
      ' Deletes are tracked by Shopify ID, while updates and inserts carry whole ShopifyProduct
      ' objects.
      Dim lstShopifyProductIDsToDelete As New List(Of Long)
      Dim lstShopifyProductsToUpdate As New List(Of ShopifyProduct)
      Dim lstShopifyProductsToInsert As New List(Of ShopifyProduct)
      Dim blnSyncPropertyChanged As Boolean
      Dim lstShopifyProducts As List(Of ShopifyProduct)
      Dim lstShopifyProductCodes As New List(Of String)
      Dim strProductCode As String
      Dim intOperationCount As Integer

      '' Download products
      shopify1.ApiAccessTokenObject = supplier.ShopifyAuthData
      LogDebug("Downloading products...")
      OnOperationProgress("Downloading products", 0, 0)
      ' Auth data saved on an earlier run is applied to the API object before this first call, so
      ' the download and every later call use it.
      lstShopifyProducts = shopify1.DownloadProducts()

      '' Make a list of live Shopify product codes to ensure that we don't try to insert an item that already exists
      For Each spLoopProduct As ShopifyProduct In lstShopifyProducts
         ' Throws if a Shopify product has no variants or variant 0 has no code. That aborts the
         ' run before the database is touched.
         strProductCode = GetProductCode(spLoopProduct, supplier)
         ' The duplicate check here is case-sensitive, but the lookup below ignores case, so codes
         ' differing only in case both stay in the list.
         If Not lstShopifyProductCodes.Contains(strProductCode) Then
            lstShopifyProductCodes.Add(strProductCode)
         End If
      Next

      '' Iterate through the list of products
      LogDebug("Processing products...")
      OnOperationProgress("Processing products", 0, 0)
      ' Both connections are open only while local data is loaded and compared. No API call is
      ' made inside these blocks.
      Using smsConnection As New SqlClient.SqlConnection(supplier.SMSConnectionString)
         Using ixrorioConnection As New SqlClient.SqlConnection(supplier.IXRORIOConnectionString)

            '' Open the connection
            smsConnection.Open()
            ixrorioConnection.Open()

            '' Get the LookupData object
            pldLookup = ProductLookupData.Load(smsConnection, ixrorioConnection, Nothing, Nothing)

            '' Load the list of products to sync from the database
            intDefaultOnlineCompanyID = GetConfigInteger(smsConnection, "DefaultOnlineCompanyID")
            ' GetConfigInteger throws if the config row is missing or not an integer.
            ' GetLocalProductList throws if the company has no row.
            lstLocalProductsSMS = GetLocalProductList(smsConnection, supplier, pldLookup, intDefaultOnlineCompanyID)

            '' Step through the list of products
            For Each pLoopItem As Product In lstLocalProductsSMS
               '' Determine whether the product already exists on shopify
               If lstShopifyProductCodes.Contains(pLoopItem.Code, StringComparer.OrdinalIgnoreCase) Then
                  Continue For

               Else
                  ' CreateRemoteProduct has no declared return type, so its result is cast back to
                  ' ShopifyProduct.
                  lstShopifyProductsToInsert.Add(DirectCast(CreateRemoteProduct(pLoopItem, supplier), ShopifyProduct))
               End If
            Next

            '' Step through the shopify list of products
            For Each spLoopShopifyItem As ShopifyProduct In lstShopifyProducts
               ' Each Shopify product lands in exactly one place: the delete list, the update
               ' list, or neither. If two Shopify products share a code, both match the same local
               ' product and both are updated.
               Dim pLocalProduct As Product = GetMatchingLocalProduct(lstLocalProductsSMS, spLoopShopifyItem, supplier)
               If pLocalProduct Is Nothing Then
                  '' Delete
                  lstShopifyProductIDsToDelete.Add(spLoopShopifyItem.ID)
               Else
                  '' Update
                  blnSyncPropertyChanged = UpdateRemoteProduct(pLocalProduct, spLoopShopifyItem, supplier)
                  If blnSyncPropertyChanged Then
                     lstShopifyProductsToUpdate.Add(spLoopShopifyItem)
                  End If
               End If
            Next

            '' Finished processing products
            ixrorioConnection.Close()
            smsConnection.Close()
         End Using
      End Using

      '' Upload changes
      Dim intTotalOperationCount As Integer = lstShopifyProductsToInsert.Count + lstShopifyProductsToUpdate.Count + lstShopifyProductIDsToDelete.Count
      LogDebug($"Uploading products ({lstShopifyProductsToInsert.Count} new, {lstShopifyProductsToUpdate.Count} updated, {lstShopifyProductIDsToDelete.Count} deleted)...")
      ' Deletes go first, then updates, then inserts. Progress is reported before each phase and
      ' after each call.
      OnOperationProgress("Deleting products", intOperationCount, intTotalOperationCount)
      For Each lngLoopID As Long In lstShopifyProductIDsToDelete
         shopify1.DeleteProduct(lngLoopID)
         intOperationCount += 1
         OnOperationProgress("Deleting products", intOperationCount, intTotalOperationCount)
      Next
      OnOperationProgress("Updating products", intOperationCount, intTotalOperationCount)
      For Each spLoopProduct As ShopifyProduct In lstShopifyProductsToUpdate
         shopify1.UpdateProduct(spLoopProduct)
         intOperationCount += 1
         OnOperationProgress("Updating products", intOperationCount, intTotalOperationCount)
      Next
      OnOperationProgress("Inserting products", intOperationCount, intTotalOperationCount)
      For Each spLoopProduct As ShopifyProduct In lstShopifyProductsToInsert
         shopify1.CreateProduct(spLoopProduct)
         intOperationCount += 1
         OnOperationProgress("Inserting products", intOperationCount, intTotalOperationCount)
      Next

      '' Write results to the log
      If intTotalOperationCount > 0 Then LogInfo($"Synced products to Shopify: {lstShopifyProductsToInsert.Count} added, {lstShopifyProductsToUpdate.Count} updated, {lstShopifyProductIDsToDelete.Count} removed.")

      '' Save new authdata back to config
      supplier.ShopifyAuthData = shopify1.ApiAccessTokenObject
      Return
   End Sub

   ''' <summary>
   ''' Builds a new Shopify product from a local one. Weight-based products get one variant per
   ''' configured weight, and other products get a single variant.
   ''' </summary>
   Private Function CreateRemoteProduct(pLocalProduct As Product, supplier As ShopifySupplier)
      Dim spRemoteProduct As New ShopifyProduct
      Dim spVariant As ShopifyProductVariant

      spRemoteProduct.Title = pLocalProduct.Name
      spRemoteProduct.Vendor = supplier.Vendor
      spRemoteProduct.Category = pLocalProduct.Category
      ' An image is attached only if the file still exists. Its bytes are read now and held in the
      ' product until upload.
      If Not String.IsNullOrEmpty(pLocalProduct.ImageFile) AndAlso IO.File.Exists(pLocalProduct.ImageFile) Then spRemoteProduct.Images.Add(New ShopifyProductImage(IO.File.ReadAllBytes(pLocalProduct.ImageFile)))
      If pLocalProduct.WeightBased Then
         ' Uncaught, so one weight-based product with no weight variants configured stops the
         ' whole run.
         If supplier.WeightVariants.Count = 0 Then Throw New ApplicationException("Weight-based product encountered, but no weight breakdowns (product variants) are defined in the config")
         '' Set up the variant with weight-specific information
         For Each wvLoopWeightVariant As ShopifySupplierWeightVariant In supplier.WeightVariants
            spVariant = New ShopifyProductVariant
            ' Example: code "ABC", delimiter "-" and identifier "500G" give "ABC-500G".
            ' GetProductCode later cuts this back to "ABC" for matching.
            spVariant.Code = pLocalProduct.Code & supplier.VariantDelimiter & wvLoopWeightVariant.Identifier
            ' Example: Price 20.00, WeightKg 0.5, taxable at TaxRate 0.1 gives 20 × 0.5 × 1.1 =
            ' 11.00.
            spVariant.Price = RoundMoney(pLocalProduct.Price * wvLoopWeightVariant.WeightKg * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1)))
            spVariant.Title = wvLoopWeightVariant.Title
            ' For example, WeightKg 0.25 gives 250 grams.
            spVariant.WeightGrams = wvLoopWeightVariant.WeightKg * 1000
            spVariant.Weight = wvLoopWeightVariant.WeightKg
            spVariant.WeightUnt = "kg"
            spVariant.Taxable = pLocalProduct.Taxable
            spRemoteProduct.Variants.Add(spVariant)
         Next

      Else
         '' Set up the variant with no weight info
         spVariant = New ShopifyProductVariant
         ' Has no delimiter suffix, so GetProductCode returns it whole, unless the code itself
         ' contains the delimiter.
         spVariant.Code = pLocalProduct.Code
         ' For example, 9.99 taxable at a TaxRate of 0.1 gives 10.989, which becomes 10.99.
         spVariant.Price = RoundMoney(pLocalProduct.Price * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1)))
         spVariant.Title = "Default Title"
         spVariant.Taxable = pLocalProduct.Taxable
         spRemoteProduct.Variants.Add(spVariant)
      End If

      '' Finished
      Return spRemoteProduct
   End Function

   ''' <summary>
   ''' Brings an existing Shopify product into line with the local one, editing it in place. Returns
   ''' True if any field was changed. It computes the same values as CreateRemoteProduct, so a
   ''' product it built compares equal on the next run. An image is added only when the remote
   ''' product has none, and existing images are never compared or replaced.
   ''' </summary>
   Private Function UpdateRemoteProduct(pLocalProduct As Product, spRemoteProduct As ShopifyProduct, supplier As ShopifySupplier) As Boolean
      Dim spVariant As ShopifyProductVariant
      Dim blnSyncPropertyChanged As Boolean

      '' Check whether an image exists
      If spRemoteProduct.Images.Count = 0 Then
         If Not String.IsNullOrEmpty(pLocalProduct.ImageFile) AndAlso IO.File.Exists(pLocalProduct.ImageFile) Then
            spRemoteProduct.Images.Add(New ShopifyProductImage(IO.File.ReadAllBytes(pLocalProduct.ImageFile)))
            blnSyncPropertyChanged = True
         End If
      End If

      '' Step through local vs remote to make sure that they are in sync
      If spRemoteProduct.Title <> pLocalProduct.Name Then
         spRemoteProduct.Title = pLocalProduct.Name
         blnSyncPropertyChanged = True
      End If
      If spRemoteProduct.Vendor <> supplier.Vendor Then
         spRemoteProduct.Vendor = supplier.Vendor
         blnSyncPropertyChanged = True
      End If
      If spRemoteProduct.Category <> pLocalProduct.Category Then
         spRemoteProduct.Category = pLocalProduct.Category
         blnSyncPropertyChanged = True
      End If

      '' Check whether this product is weight-based
      If pLocalProduct.WeightBased Then
         '' Step through all the variants that we need
         If supplier.WeightVariants.Count = 0 Then Throw New ApplicationException("Weight-based product encountered, but no weight breakdowns (product variants) are defined in the config")
         ' Variants are paired with configured weights by position, not by code. If the weight
         ' list is reordered, every shifted variant is rewritten.
         For i As Integer = 0 To supplier.WeightVariants.Count - 1
            '' Locate or create the appropriate variant
            Dim wvLoopWeightVariant As ShopifySupplierWeightVariant = supplier.WeightVariants(i)
            ' Missing positions get a blank variant, and the checks below then fill in each of its
            ' fields.
            If i < spRemoteProduct.Variants.Count Then
               spVariant = spRemoteProduct.Variants(i)
            Else
               '' Need to insert a new variant
               spVariant = New ShopifyProductVariant
               spRemoteProduct.Variants.Add(spVariant)
               blnSyncPropertyChanged = True
            End If

            '' Set up the variant with weight-specific information
            If spVariant.Code <> pLocalProduct.Code & supplier.VariantDelimiter & wvLoopWeightVariant.Identifier Then
               spVariant.Code = pLocalProduct.Code & supplier.VariantDelimiter & wvLoopWeightVariant.Identifier
               blnSyncPropertyChanged = True
            End If
            ' Recomputes the price with RoundMoney, just as CreateRemoteProduct does, so unchanged
            ' data never counts as a change.
            If spVariant.Price <> RoundMoney(pLocalProduct.Price * wvLoopWeightVariant.WeightKg * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1))) Then
               spVariant.Price = RoundMoney(pLocalProduct.Price * wvLoopWeightVariant.WeightKg * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1)))
               blnSyncPropertyChanged = True
            End If
            If spVariant.Title <> wvLoopWeightVariant.Title Then
               spVariant.Title = wvLoopWeightVariant.Title
               blnSyncPropertyChanged = True
            End If
            If spVariant.WeightGrams <> wvLoopWeightVariant.WeightKg * 1000 Then
               spVariant.WeightGrams = wvLoopWeightVariant.WeightKg * 1000
               blnSyncPropertyChanged = True
            End If
            If spVariant.Weight <> wvLoopWeightVariant.WeightKg Then
               spVariant.Weight = wvLoopWeightVariant.WeightKg
               blnSyncPropertyChanged = True
            End If
            If spVariant.WeightUnt <> "kg" Then
               spVariant.WeightUnt = "kg"
               blnSyncPropertyChanged = True
            End If
            If spVariant.Taxable <> pLocalProduct.Taxable Then
               spVariant.Taxable = pLocalProduct.Taxable
               blnSyncPropertyChanged = True
            End If
         Next

         '' Delete extraneous variants
         If spRemoteProduct.Variants.Count > supplier.WeightVariants.Count Then
            Do Until spRemoteProduct.Variants.Count <= supplier.WeightVariants.Count
               spRemoteProduct.Variants.RemoveAt(supplier.WeightVariants.Count)
            Loop
            blnSyncPropertyChanged = True
         End If

      Else
         '' Make sure non-weight based products only have one variant
         If spRemoteProduct.Variants.Count = 0 Then
            spVariant = New ShopifyProductVariant
            spRemoteProduct.Variants.Add(spVariant)
            blnSyncPropertyChanged = True
         ElseIf spRemoteProduct.Variants.Count > 1 Then
            spVariant = spRemoteProduct.Variants(0)
            Do Until spRemoteProduct.Variants.Count = 1
               spRemoteProduct.Variants.RemoveAt(1)
            Loop
            blnSyncPropertyChanged = True
         Else
            spVariant = spRemoteProduct.Variants(0)
         End If
         If spVariant.Code <> pLocalProduct.Code Then
            spVariant.Code = pLocalProduct.Code
            blnSyncPropertyChanged = True
         End If
         If spVariant.Price <> RoundMoney(pLocalProduct.Price * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1))) Then
            spVariant.Price = RoundMoney(pLocalProduct.Price * (If(pLocalProduct.Taxable, 1 + supplier.TaxRate, 1)))
            blnSyncPropertyChanged = True
         End If
         If spVariant.Title <> "Default Title" Then
            spVariant.Title = "Default Title"
            blnSyncPropertyChanged = True
         End If
         If spVariant.Taxable <> pLocalProduct.Taxable Then
            spVariant.Taxable = pLocalProduct.Taxable
            blnSyncPropertyChanged = True
         End If
      End If

      '' Finished processing - return whether data was changed
      Return blnSyncPropertyChanged
   End Function

   ''' <summary>
   ''' Rounds up to whole cents, never down. For example, 10.981 becomes 1098.1 cents, the ceiling
   ''' gives 1099, and the result is 10.99. An exact 10.98 stays as it is.
   ''' </summary>
   Private Function RoundMoney(decAmount As Decimal) As Decimal
      Return Math.Ceiling(decAmount * 100) / 100
   End Function

   ''' <summary>
   ''' Linear search that ignores case. If local codes repeat, the first one in list order wins.
   ''' Nothing means the Shopify product gets deleted.
   ''' </summary>
   Private Function GetMatchingLocalProduct(lstLocalProducts As List(Of Product), spShopifyProduct As ShopifyProduct, supplier As ShopifySupplier) As Product
      Dim strProductCode As String
      strProductCode = GetProductCode(spShopifyProduct, supplier)
      For Each pLoopProduct As Product In lstLocalProducts
         If pLoopProduct.Code.Equals(strProductCode, StringComparison.OrdinalIgnoreCase) Then Return pLoopProduct
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Takes the product code from variant 0, cutting at the first VariantDelimiter. For example,
   ''' "ABC-500G" with delimiter "-" gives "ABC". It has no declared return type, but every path
   ''' returns a String or throws.
   ''' </summary>
   Private Function GetProductCode(spProduct As ShopifyProduct, supplier As ShopifySupplier)
      '' Check product variants
      If spProduct.Variants IsNot Nothing AndAlso spProduct.Variants.Count > 0 Then
         If spProduct.Variants(0).Code Is Nothing Then Throw New ApplicationException($"Variant code on variant 0 of Shopify product ""{spProduct.Title}"" is not set")
         If spProduct.Variants(0).Code.Contains(supplier.VariantDelimiter) Then
            Return spProduct.Variants(0).Code.Substring(0, spProduct.Variants(0).Code.IndexOf(supplier.VariantDelimiter))
         Else
            Return spProduct.Variants(0).Code
         End If
      Else
         Throw New ApplicationException($"Product variants for Shopify ProductID {spProduct.ID} are missing")
      End If
   End Function

   ''' <summary>
   ''' Loads the active products sold to intCompanyID and priced with that company's price level.
   ''' Products whose price comes out at zero or below are skipped, so they never reach Shopify and
   ''' any existing Shopify copy is deleted.
   ''' </summary>
   Private Function GetLocalProductList(scSmsConnection As SqlClient.SqlConnection, supplier As ShopifySupplier, pldLookup As ProductLookupData, intCompanyID As Integer) As List(Of Product)
      '' Load from the local product list
      Dim lstProducts As New List(Of Product)
      Dim dicSizes As New Dictionary(Of Integer, String)
      Dim lstCompanyProductLinks As New List(Of Integer)
      Dim intPriceLevel As Integer
      For Each dbtProductType As DbSmsProductType In DbSmsProductType.LoadAll(scSmsConnection, Nothing)
         ' Maps each product type ID to its name for use as the category. Add throws if a type ID
         ' appears twice.
         dicSizes.Add(dbtProductType.ProductTypeID, dbtProductType.ProductType)
      Next
      For Each dbcpLoopCompanyProduct As DbSmsCompanyProduct In DbSmsCompanyProduct.LoadAllActiveByCompanyID(intCompanyID, scSmsConnection, Nothing)
         lstCompanyProductLinks.Add(dbcpLoopCompanyProduct.ProductID)
      Next
      intPriceLevel = GetCompanyPriceLevel(scSmsConnection, intCompanyID)
      For Each dbpLoopProduct As DbSmsProduct In DbSmsProduct.LoadAllActive(scSmsConnection, Nothing)
         ' An empty link list is treated as "no restriction", so every active product is included.
         If lstCompanyProductLinks.Count = 0 OrElse lstCompanyProductLinks.Contains(dbpLoopProduct.ProductID) Then
            ' Uses the company's price level when the product defines one, and otherwise falls
            ' back to the base ProductPrice.
            Dim decApparentPrice As Decimal = If(dbpLoopProduct.PriceLevelExists(intPriceLevel), dbpLoopProduct(intPriceLevel), dbpLoopProduct.ProductPrice)
            If decApparentPrice > 0 Then
               Dim pItem As New Product
               pItem.ID = dbpLoopProduct.ProductID
               pItem.Code = dbpLoopProduct.ProductPLUCode
               pItem.Name = dbpLoopProduct.ProductDescription
               ' A product type missing from the dictionary gives an empty category rather than an
               ' error.
               pItem.Category = If(dicSizes.ContainsKey(dbpLoopProduct.ProductTypeID), dicSizes.Item(dbpLoopProduct.ProductTypeID), "")
               pItem.Price = decApparentPrice
               pItem.Taxable = dbpLoopProduct.ProductTax.Value
               pItem.WeightBased = dbpLoopProduct.ProductWeightBased
               pItem.ImageFile = GetProductImage(supplier, pldLookup, pItem)
               lstProducts.Add(pItem)
            End If
         End If
      Next

      '' Finished
      Return lstProducts
   End Function

   ''' <summary>
   ''' Reads the pricing level for the company. Throws when the company has no row, and CInt fails
   ''' if the value is NULL.
   ''' </summary>
   Private Function GetCompanyPriceLevel(scSmsConnection As SqlClient.SqlConnection, intCompanyID As Integer) As Integer
      Dim strSQL As String
      strSQL = "SELECT [CompanyPricingLevel] FROM [Company] WHERE [CompanyID] = @CompanyID"
      Using scCommand As New SqlClient.SqlCommand(strSQL, scSmsConnection)
         scCommand.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID
         Using drdReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
            If drdReader.Read Then
               Return CInt(drdReader(0))
            Else
               Throw New ApplicationException("CompanyID " & intCompanyID & " not found in SMS database")
            End If
         End Using
      End Using
   End Function

   ''' <summary>
   ''' Picks the image search order from the supplier's ImageSource. Names listed earlier are tried
   ''' first, so "default" is only a fallback. Unknown settings return Nothing, and the product then
   ''' gets no image.
   ''' </summary>
   Private Function GetProductImage(supplier As ShopifySupplier, pldLookup As ProductLookupData, pLocalProduct As Product) As String
      '' Check for any images that we can find
      Select Case supplier.ImageSource
         Case ShopifyImageSourceEnum.UseProductCode
            Return FindProductImage(supplier, pLocalProduct.Code)

         Case ShopifyImageSourceEnum.UseProductType
            Return FindProductImage(supplier, pLocalProduct.Category)

         Case ShopifyImageSourceEnum.UseProductCodeType
            Return FindProductImage(supplier, pLocalProduct.Code, pLocalProduct.Category)

         Case ShopifyImageSourceEnum.UseDefault
            Return FindProductImage(supplier, "default")

         Case ShopifyImageSourceEnum.UseProductCodeDefault
            Return FindProductImage(supplier, pLocalProduct.Code, "default")

         Case ShopifyImageSourceEnum.UseProductTypeDefault
            Return FindProductImage(supplier, pLocalProduct.Category, "default")

         Case ShopifyImageSourceEnum.UseProductCodeTypeDefault
            Return FindProductImage(supplier, pLocalProduct.Code, pLocalProduct.Category, "default")

         Case ShopifyImageSourceEnum.UseIxrorioProductImage
            ' Looks up by code in the lookup data loaded in DoTask instead of searching the image
            ' folder.
            Return If(pldLookup.ProductImageLookup.ContainsKey(pLocalProduct.Code), pldLookup.ProductImageLookup(pLocalProduct.Code), Nothing)

         Case Else
            Return Nothing

      End Select
   End Function

   ''' <summary>
   ''' Returns the first existing file. It tries each name in the order given, and each extension
   ''' for each name. For example, names ("ABC", "default") with extensions "jpg|png" check ABC.jpg,
   ''' ABC.png, default.jpg, then default.png in ImageSourceFolder.
   ''' </summary>
   Private Function FindProductImage(supplier As ShopifySupplier, ParamArray astrNamesWithoutExtension() As String) As String
      Dim strLoopFile As String
      For Each strLoopFilename As String In astrNamesWithoutExtension
         '' Remove invalid characters
         Dim sb As New StringBuilder
         ' Dropping invalid filename characters lets codes or categories that contain them still
         ' form a path. For example, "A/B" is looked up as "AB".
         Dim listInvalidChars As List(Of Char) = IO.Path.GetInvalidFileNameChars.ToList
         For Each chX As Char In strLoopFilename
            If Not listInvalidChars.Contains(chX) Then
               sb.Append(chX)
            End If
         Next
         strLoopFilename = sb.ToString

         '' Iterate by filename
         For Each strExtension As String In supplier.ImageSourceExtensionList.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            strLoopFile = IO.Path.Combine(supplier.ImageSourceFolder, strLoopFilename & "." & strExtension)
            If IO.File.Exists(strLoopFile) Then Return strLoopFile
         Next
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Reads one value from the Config table by key and parses it as an integer. A missing row or
   ''' non-integer text raises an ApplicationException.
   ''' </summary>
   Private Function GetConfigInteger(scConnection As SqlClient.SqlConnection, strConfigKey As String) As Integer
      Dim strSMSValue As String = Nothing
      Dim strSQL As String
      Dim intTemp As Integer
      strSQL = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = @ConfigKey"
      Using scmCommand As New SqlClient.SqlCommand(strSQL, scConnection)
         scmCommand.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = strConfigKey
         Using drdReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader
            ' Only the first matching row is read.
            If drdReader.Read Then strSMSValue = CStr(drdReader(0))
         End Using
      End Using
      If strSMSValue IsNot Nothing AndAlso Integer.TryParse(strSMSValue, intTemp) Then
         Return intTemp
      Else
         Throw New ApplicationException("SMS configuration value ""DefaultOnlineCompanyID"" is missing or invalid.")
      End If
   End Function
End Class
