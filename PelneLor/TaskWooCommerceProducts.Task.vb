Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json
Imports Valtatia.WooCommerce

Partial Public Class TaskWooCommerceProducts
    Inherits clsTaskBase

    ''' <summary>
    ''' Product meta key that marks a variable product standing for a group of local products; its
    ''' value is the grouping value.
    ''' </summary>
    Private Const PRODUCT_VARIANT_PSEUDO_PRODUCT As String = "_valtatia_variant_group"
    ''' <summary>
    ''' Meta key on each weight variation that holds its weight as an invariant-culture string
    ''' written by FormatQuantity, for example "0.5"; SyncProductVariants compares the stored value
    ''' as a string before rewriting it.
    ''' </summary>
    Private Const PRODUCT_VARIATION_METADATA_WEIGHT_KEY As String = "_valtatia_var_weight"
    ''' <summary>
    ''' Attribute name for weight variations; SyncProductSizeAttribute and SyncProductVariants match
    ''' it case-sensitively, so an attribute named "size" on the shop is not recognised and a second
    ''' one is added.
    ''' </summary>
    Private Const PRODUCT_SIZE_ATTRIBUTE As String = "Size"

    Public Sub New()
        MyBase.New("WooCommerce", "Upload Products", New clsSchedule(60))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        ' Every configured WooCommerce store counts as a supplier entry for this task; Cast throws
        ' if a store is not a SupplierEntry.
        Return Settings.WooCommerceStores.Cast(Of SupplierEntry).ToList()
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        Dim wcsSupplier = DirectCast(seSupplier, WooCommerceSupplier)
        ' Any one of the three product flags enables the task; image flags alone do not.
        Return wcsSupplier.EnableProductCreate OrElse wcsSupplier.EnableProductUpdate OrElse wcsSupplier.EnableProductDelete
    End Function

    Protected Overrides Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        ' The manual-run flag is not passed on, so manual and scheduled runs follow the same path
        ' here.
        Return DoTaskAsync(DirectCast(seSupplier, WooCommerceSupplier))
    End Function

    ''' <summary>
    ''' Keeps the products listed for the site (WebOrderSiteProducts) that pass the supplier's
    ''' product filters.
    ''' </summary>
    Private Function FilterProducts(wcsSupplier As WooCommerceSupplier, dbSite As DbSmsWebOrderSite, lstProducts As List(Of ProductPair), lstSiteProducts As List(Of DbSmsWebOrderSiteProduct)) As List(Of ProductPair)
        ' A HashSet keeps the membership test constant-time per product instead of scanning the
        ' site list for each one.
        Dim hsSiteProductIDs As New HashSet(Of Integer)(lstSiteProducts.Select(Function(p) p.ProductID))
        ' A product must be listed for the site and also pass the supplier's filters; failing
        ' either drops it.
        Return lstProducts.Where(Function(p) hsSiteProductIDs.Contains(p.SmsProduct.ProductID) AndAlso ProductFilter.FilterProducts(wcsSupplier.ProductFilters, p)).ToList()
    End Function

    ''' <summary>
    ''' True when the product's group already stands on the site as a variable product, so the
    ''' product is added to it as a variation by the update.
    ''' </summary>
    Private Function IsAddVariantToExistingProduct(lpLocalProduct As LocalProduct, dicLocalVariantsByGrouping As Dictionary(Of String, List(Of LocalProduct)), dicRemoteProductsByCode As Dictionary(Of String, WooCommerceProduct)) As Boolean
        ' Both lookups use the grouping value, so the shop's variable product must carry the
        ' grouping value as its code for this to be True.
        Return dicLocalVariantsByGrouping.ContainsKey(lpLocalProduct.WooGrouping) AndAlso dicRemoteProductsByCode.ContainsKey(lpLocalProduct.WooGrouping)
    End Function

    ''' <summary>
    ''' Brings the shop's product (or, for a group, its variable product and variations) in line
    ''' with the local product. Returns True when anything was sent.
    ''' </summary>
    Private Async Function UpdateProductAsync(wcsSupplier As WooCommerceSupplier, wcaApi As WooCommerceApi, scSmsConnection As SqlConnection, lpLocalProduct As LocalProduct, wcpRemoteProduct As WooCommerceProduct,
                                              dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct), dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage),
                                              dicRemoteWooProductImagesByMediaID As Dictionary(Of Integer, WPImage), dicRemoteWooCategoriesByName As Dictionary(Of String, WooCommerceProductCategory),
                                              xtBodyHtmlTranslator As XmlTranslator, lstLocalProductVariants As List(Of LocalProduct), wcpadAttribDefinition As WooCommerceProductAttributeDefinition) As Task(Of Boolean)
        ' With no remote product there is nothing to compare against, so nothing is sent and False
        ' is returned.
        If wcpRemoteProduct Is Nothing Then Return False

        ' Grouped products take the group path and return early, skipping the tax, category, meta,
        ' tag, description, price and image steps below.
        If Not String.IsNullOrEmpty(lpLocalProduct.WooGrouping) Then
            ' Only the first product of a group receives the group's list; it updates the whole group.
            If lstLocalProductVariants.Count = 0 Then Return False
            Return Await UpdateProductGroupAsync(wcsSupplier, wcaApi, lpLocalProduct, wcpRemoteProduct, dicSmsWebOrderProducts, xtBodyHtmlTranslator, lstLocalProductVariants)
        End If

        Dim strBefore = JsonConvert.SerializeObject(wcpRemoteProduct)
        Dim lstRemoteProductVariations As New List(Of WooCommerceProductVariation)
        ' Variations are fetched only when weight variants are enabled and the product already has
        ' some; otherwise the list starts empty and SyncProductVariants builds every weight
        ' variation from scratch.
        If wcsSupplier.ProductWeightVariantsEnable AndAlso wcpRemoteProduct.VariationIDs.Count > 0 Then lstRemoteProductVariations.AddRange(Await wcaApi.DownloadProductVariationsAsync(wcpRemoteProduct.ID, Nothing))
        ' Separate snapshot of the variations, since they are not part of the product's own JSON.
        Dim strVariationsBefore = JsonConvert.SerializeObject(lstRemoteProductVariations)

        If wcpRemoteProduct.Name <> lpLocalProduct.ProductName Then wcpRemoteProduct.Name = lpLocalProduct.ProductName
        wcpRemoteProduct.TaxStatus = If(lpLocalProduct.ProductTax, "taxable", "none")

        ' The lookup uses the upper-cased category name; a product without a website category
        ' leaves the shop's categories untouched.
        Dim strCategory = lpLocalProduct.WebsiteCategory?.ToUpper
        If strCategory IsNot Nothing AndAlso dicRemoteWooCategoriesByName.ContainsKey(strCategory) Then
            Dim intCategoryID = dicRemoteWooCategoriesByName(strCategory).ID.Value
            ' Categories are replaced only when the product is not already in exactly this one
            ' category, so a product in categories 5 and 9 whose local category is 9 is reset to 9
            ' alone.
            If Not (wcpRemoteProduct.Categories.Count = 1 AndAlso wcpRemoteProduct.Categories(0).ID = intCategoryID) Then
                wcpRemoteProduct.Categories.Clear()
                wcpRemoteProduct.Categories.Add(New WooCommerceProductCategory With {.ID = intCategoryID})
            End If
        End If

        If wcsSupplier.ProductMetaUomEnable Then
            ' The unit meta value is the supplier's kilo text for weight-based products and its
            ' each text otherwise.
            SetMetaData(wcpRemoteProduct, wcsSupplier.ProductMetaUomField, If(lpLocalProduct.ProductWeightBased, wcsSupplier.ProductMetaUomValueKilo, wcsSupplier.ProductMetaUomValueEach))
        End If
        ' Written whatever the supplier settings, as "1" for weight-based and "0" for others.
        SetMetaData(wcpRemoteProduct, "_woo_sell_by_weight", If(lpLocalProduct.ProductWeightBased, "1", "0"))
        If wcsSupplier.WpcProductQuantityEnable Then SyncWpcPQMetaData(wcpRemoteProduct, lpLocalProduct, dicSmsWebOrderProducts, wcsSupplier)

        If Not String.IsNullOrEmpty(wcsSupplier.ProductTagWeightBased) Then wcpRemoteProduct.HasTag(wcsSupplier.ProductTagWeightBased) = lpLocalProduct.ProductWeightBased
        If Not String.IsNullOrEmpty(wcsSupplier.ProductTagCountBased) Then wcpRemoteProduct.HasTag(wcsSupplier.ProductTagCountBased) = Not lpLocalProduct.ProductWeightBased

        ' The description is rewritten only when HTML updates are enabled and the product's
        ' description-sync meta is missing or "1".
        If wcsSupplier.EnableProductUpdateHtml AndAlso MetaDataAllowsSync(wcpRemoteProduct, wcsSupplier.ProductMetaSyncDescription) Then
            ' Nothing when there is no stylesheet translator, and then the description is left as
            ' it is.
            Dim strHtml As String = GenerateProductHtml(lpLocalProduct, wcsSupplier, xtBodyHtmlTranslator)?.Trim
            If strHtml IsNot Nothing AndAlso strHtml <> wcpRemoteProduct.Description Then wcpRemoteProduct.Description = strHtml
        End If

        If wcsSupplier.ProductWeightVariantsEnable Then
            ' The Size attribute must be in place before the variations that reference its options
            ' are built.
            SyncProductSizeAttribute(wcpRemoteProduct, lpLocalProduct, wcsSupplier)
            SyncProductVariants(wcpRemoteProduct, lstRemoteProductVariations, lpLocalProduct, wcsSupplier)
        End If
        ' The unit attribute is synced only when the caller supplied an attribute definition.
        If wcpadAttribDefinition IsNot Nothing Then SyncProductUomAttribute(wcpRemoteProduct, lpLocalProduct, wcsSupplier, wcpadAttribDefinition)

        ' Tax-inclusive price: 10.00 ex tax with a TaxRate of 0.2 gives 12.00; untaxed products
        ' keep the ex-tax price.
        Dim decPrice = If(lpLocalProduct.ProductTax, lpLocalProduct.ProductPriceExTax * (1 + wcsSupplier.TaxRate), lpLocalProduct.ProductPriceExTax)
        If wcsSupplier.ProductWeightVariantsEnable AndAlso lpLocalProduct.ProductWeightBased Then
            ' A weight-based product with weight variants becomes variable and gets no regular
            ' price of its own; its prices live on the variations built by SyncProductVariants.
            wcpRemoteProduct.Type = "variable"
        Else
            wcpRemoteProduct.Type = "simple"
            ' When RegularPrice is Nothing the nullable comparison yields Nothing, which the If
            ' treats as false, so the HasValue test is what sets a missing price.
            If wcpRemoteProduct.RegularPrice <> decPrice OrElse Not wcpRemoteProduct.RegularPrice.HasValue Then wcpRemoteProduct.RegularPrice = decPrice
        End If

        ' Any difference in either the product or its variations JSON counts as a change,
        ' including attribute options cleared and refilled with different values.
        Dim blnChanged = strBefore <> JsonConvert.SerializeObject(wcpRemoteProduct) OrElse strVariationsBefore <> JsonConvert.SerializeObject(lstRemoteProductVariations)
        ' Image state is not in the product JSON, so it is checked on its own; the product is sent
        ' when either the data or the image is out of step.
        If Not (blnChanged OrElse IsImageOutOfSync(wcsSupplier, lpLocalProduct, wcpRemoteProduct, dicLocalWooProductImagesByPLU)) Then Return False

        LogDebug("Updating product " & lpLocalProduct.ProductPLUCode)
        ' Passes the rebuilt variation list, which SyncProductVariants has replaced in place.
        Await UpdateProductWithImageAsync(wcsSupplier, wcaApi, scSmsConnection, lpLocalProduct, wcpRemoteProduct, lstRemoteProductVariations, dicLocalWooProductImagesByPLU, dicRemoteWooProductImagesByMediaID)
        Return True
    End Function

    ''' <summary>
    ''' A group's variable product: its attribute lists every variant's name, each variant is a
    ''' variation priced like the product, and variations of products no longer in the group go.
    ''' </summary>
    Private Async Function UpdateProductGroupAsync(wcsSupplier As WooCommerceSupplier, wcaApi As WooCommerceApi, lpLocalProduct As LocalProduct, wcpRemoteProduct As WooCommerceProduct,
                                                   dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct), xtBodyHtmlTranslator As XmlTranslator, lstLocalProductVariants As List(Of LocalProduct)) As Task(Of Boolean)
        ' Variations are always downloaded for a group, because every variant must be matched by
        ' code against them.
        Dim lstRemoteVariations = Await wcaApi.DownloadProductVariationsAsync(wcpRemoteProduct.ID, Nothing)
        Dim strBefore = JsonConvert.SerializeObject(wcpRemoteProduct) & JsonConvert.SerializeObject(lstRemoteVariations)

        ' The group attribute is found by name ignoring case, but a new one keeps the local
        ' spelling of the grouping name.
        Dim wcpaGroup = wcpRemoteProduct.Attributes.FirstOrDefault(Function(a) String.Equals(a.Name, lpLocalProduct.WooGroupingName, StringComparison.OrdinalIgnoreCase))
        If wcpaGroup Is Nothing Then
            wcpaGroup = New WooCommerceProductAttribute With {.Name = lpLocalProduct.WooGroupingName, .Variation = True, .Visible = True}
            wcpRemoteProduct.Attributes.Add(wcpaGroup)
        End If
        ' Options follow the order of the variant list, and SequenceEqual is order-sensitive, so a
        ' reordered group counts as a change.
        Dim lstOptions = lstLocalProductVariants.Select(Function(p) p.ProductName).ToList()
        If Not wcpaGroup.Options.SequenceEqual(lstOptions) Then
            wcpaGroup.Options.Clear()
            wcpaGroup.Options.AddRange(lstOptions)
        End If

        Dim lstVariations As New List(Of WooCommerceProductVariation)
        For Each lpVariant In lstLocalProductVariants
            ' Variations are matched to local variants by PLU code, not by attribute option.
            Dim wcpvVariation = lstRemoteVariations.FirstOrDefault(Function(v) v.Code = lpVariant.ProductPLUCode)
            If wcpvVariation Is Nothing Then
                ' A variant with no matching variation gets one from CreateProductVariantAsync,
                ' which then goes through the attribute check below like any other.
                wcpvVariation = Await CreateProductVariantAsync(lpVariant, wcsSupplier, wcpRemoteProduct, dicSmsWebOrderProducts, wcaApi, xtBodyHtmlTranslator)
            Else
                ' Same tax-inclusive price rule as for single products.
                Dim decPrice = If(lpVariant.ProductTax, lpVariant.ProductPriceExTax * (1 + wcsSupplier.TaxRate), lpVariant.ProductPriceExTax)
                If wcpvVariation.RegularPrice <> decPrice Then wcpvVariation.RegularPrice = decPrice
            End If
            ' The option is checked with a case-sensitive name, but stale group attributes are
            ' removed ignoring case, so only one group attribute remains on the variation.
            If Not wcpvVariation.Attributes.Any(Function(a) a.Name = wcpaGroup.Name AndAlso a.AttribOption = lpVariant.ProductName) Then
                wcpvVariation.Attributes.RemoveAll(Function(a) String.Equals(a.Name, wcpaGroup.Name, StringComparison.OrdinalIgnoreCase))
                ' The variation's attribute takes its ID from the group attribute, which is
                ' Nothing while that attribute is new.
                wcpvVariation.Attributes.Add(New WooCommerceProductVariationAttribute With {.ID = wcpaGroup.ID, .Name = wcpaGroup.Name, .AttribOption = lpVariant.ProductName})
            End If
            ' Only variations matched to a current variant go into the list; a remote variation
            ' whose code matches no variant is left out, and its absence alone makes the snapshot
            ' differ.
            lstVariations.Add(wcpvVariation)
        Next

        ' Nothing is sent when neither the product nor the rebuilt variations differ from what was
        ' downloaded.
        If strBefore = JsonConvert.SerializeObject(wcpRemoteProduct) & JsonConvert.SerializeObject(lstVariations) Then Return False

        LogDebug("Updating product group " & lpLocalProduct.WooGrouping)
        ' The shop's response replaces the local product object, and that returned product is what
        ' the variations are uploaded against.
        wcpRemoteProduct = Await wcaApi.UpdateExistingProductAsync(wcpRemoteProduct)
        Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstVariations)
        Return True
    End Function

    ''' <summary>
    ''' True when the image step of UpdateProductWithImageAsync has work to do.
    ''' </summary>
    Private Function IsImageOutOfSync(wcsSupplier As WooCommerceSupplier, lpLocalProduct As LocalProduct, wcpRemoteProduct As WooCommerceProduct, dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage)) As Boolean
        ' An empty or missing image path counts as no local image.
        Dim blnHasImage = Not String.IsNullOrEmpty(lpLocalProduct.ProductImagePath)
        ' Creation case: a local image exists and the shop product has none.
        If wcsSupplier.EnableProductImageCreate AndAlso blnHasImage AndAlso wcpRemoteProduct.Images.Count = 0 Then Return True
        ' Deletion case: no local image, but the shop product still shows one.
        If wcsSupplier.EnableProductImageDelete AndAlso Not blnHasImage AndAlso wcpRemoteProduct.Images.Count > 0 Then Return True
        ' Past this point only a product whose image may be uploaded can still be out of sync;
        ' with image creation off, a changed image is not reported.
        If Not (wcsSupplier.EnableProductImageCreate AndAlso blnHasImage) Then Return False
        Dim wpiRecord As DbSmsWooProductImage = Nothing
        ' Out of sync when no image record exists for the PLU, the record has no MD5, or the MD5
        ' differs from the local image's.
        Return Not dicLocalWooProductImagesByPLU.TryGetValue(lpLocalProduct.ProductPLUCode, wpiRecord) OrElse wpiRecord.WooProductImageMD5 Is Nothing OrElse
               Not CompareByteArrays(wpiRecord.WooProductImageMD5, lpLocalProduct.ProductImageMD5)
    End Function

    ''' <summary>
    ''' Deletes the product (with its variations) from the shop, then its recorded image from the
    ''' media library and from WooProductImage.
    ''' </summary>
    Private Async Function DeleteProductAsync(wcaApi As WooCommerceApi, scSmsConnection As SqlConnection, wcpProduct As WooCommerceProduct, dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage)) As Task
        LogDebug("Deleting product " & wcpProduct.Code)
        ' The product is deleted first; the image clean-up below runs only if that call does not
        ' throw.
        Await wcaApi.DeleteProductAsync(wcpProduct.ID)

        Dim wpiRecord As DbSmsWooProductImage = Nothing
        ' The Code check comes first because Dictionary.TryGetValue throws on a null key.
        If wcpProduct.Code IsNot Nothing AndAlso dicLocalWooProductImagesByPLU.TryGetValue(wcpProduct.Code, wpiRecord) Then
            Await wcaApi.DeleteImageAsync(wpiRecord.WooProductImageMediaID)
            ' The row is removed from the database and from the dictionary, so later lookups in
            ' the same run no longer find a record for the deleted product.
            wpiRecord.Delete(scSmsConnection)
            dicLocalWooProductImagesByPLU.Remove(wcpProduct.Code)
        End If
    End Function

    ''' <summary>
    ''' The product description from the supplier's stylesheet, applied to the product's IXRORIO and
    ''' SMS records with their lookup rows; Nothing without a stylesheet.
    ''' </summary>
    Private Function GenerateProductHtml(lpLocalProduct As LocalProduct, wcsSupplier As WooCommerceSupplier, xtBodyHtmlTranslator As XmlTranslator) As String
        If xtBodyHtmlTranslator Is Nothing Then Return Nothing

        ' Each lookup row is nested under its parent record as a child element with a _Data name;
        ' lookups that are Nothing are left out by AddLookupXml.
        Dim xeIxrorio = DataToXml(lpLocalProduct.IxrorioProduct, "IxrorioProduct")
        AddLookupXml(xeIxrorio, lpLocalProduct.IxrorioProductType, "ProductTypeID_Data")
        AddLookupXml(xeIxrorio, lpLocalProduct.IxrorioSpecies, "SpecieCode_Data")
        AddLookupXml(xeIxrorio, lpLocalProduct.IxrorioPackage, "ProductPackage_Data")
        AddLookupXml(xeIxrorio, lpLocalProduct.IxrorioProductLocation, "ProductLocationID_Data")
        AddLookupXml(xeIxrorio, lpLocalProduct.IxrorioProductCategory, "ProductCategoryID_Data")

        Dim xeSms = DataToXml(lpLocalProduct.SmsProduct, "SmsProduct")
        AddLookupXml(xeSms, lpLocalProduct.SmsProductType, "ProductTypeID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsProductPackaging, "ProductPackagingID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsCompanyType, "CompanyTypeID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsProductLocation, "ProductLocationID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsSpecies, "SpecieCode_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsProductArea, "ProductAreaID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsProductGroup, "ProductGroupID_Data")
        AddLookupXml(xeSms, lpLocalProduct.SmsPackSize, "PackSizeID_Data")

        ' The stylesheet sees one Product root holding IxrorioProduct and SmsProduct, in that
        ' order.
        xtBodyHtmlTranslator.Translate(New XDocument(New XElement("Product", xeIxrorio, xeSms)))
        ' Body is read straight after Translate; the translator is shared between calls, so it
        ' holds only the latest product's output.
        Return xtBodyHtmlTranslator.Body
    End Function

    Private Sub AddLookupXml(xeParent As XElement, objLookup As Object, strName As String)
        If objLookup IsNot Nothing Then xeParent.Add(DataToXml(objLookup, strName))
    End Sub

    ''' <summary>
    ''' Minimum, maximum, step and default quantity for the WPC Product Quantity plugin: weights from
    ''' IXRORIO for weight-based products, whole units otherwise, each replaced by the site product's
    ''' override where set. A product whose ProductMetaSyncMinMaxStep meta is set and not "1" is left
    ''' alone.
    ''' </summary>
    Private Sub SyncWpcPQMetaData(wcpRemoteProduct As WooCommerceProduct, lpLocalProduct As LocalProduct, dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct), wcsSupplier As WooCommerceSupplier)
        ' Stops when the product's min-max-step control meta is set to anything other than "1".
        If Not MetaDataAllowsSync(wcpRemoteProduct, wcsSupplier.ProductMetaSyncMinMaxStep) Then Return

        Dim decStep, decMin As Decimal, decMax As Decimal? = Nothing
        If lpLocalProduct.ProductWeightBased Then
            ' Example: with fix-weight stepping on and a fix weight of 0.5 the step is 0.5; a fix
            ' weight of 0 falls back to the supplier's weight step.
            decStep = If(wcsSupplier.WpcProductQuantityUseFixWeightAsStep AndAlso lpLocalProduct.ProductFixWeight > 0, lpLocalProduct.ProductFixWeight, wcsSupplier.WpcProductQuantityWeightStep)
            ' A minimum weight of 0 or less falls back to the step, so a 0.5 step with no minimum
            ' gives a minimum of 0.5.
            decMin = If(lpLocalProduct.ProductMinWeight > 0, lpLocalProduct.ProductMinWeight, decStep)
            If lpLocalProduct.ProductMaxWeight > 0 Then decMax = lpLocalProduct.ProductMaxWeight
        Else
            ' Count-based products order whole units starting at one.
            decStep = 1D
            decMin = 1D
        End If

        Dim wsopSite As DbSmsWebOrderSiteProduct = Nothing
        ' Site overrides win over the values worked out above, each one only when it is set.
        If dicSmsWebOrderProducts.TryGetValue(lpLocalProduct.ProductID, wsopSite) Then
            If wsopSite.WebOrderSiteProductOrderQtyMinOverride.HasValue Then decMin = wsopSite.WebOrderSiteProductOrderQtyMinOverride.Value
            If wsopSite.WebOrderSiteProductOrderQtyMaxOverride.HasValue Then decMax = wsopSite.WebOrderSiteProductOrderQtyMaxOverride.Value
            If wsopSite.WebOrderSiteProductOrderQtyStepOverride.HasValue Then decStep = wsopSite.WebOrderSiteProductOrderQtyStepOverride.Value
        End If

        SetMetaDataKeys(wcpRemoteProduct, wcsSupplier.WpcProductQuantityMetaDataMinKey, FormatQuantity(decMin))
        ' Nothing makes SetMetaData clear any existing maximum.
        SetMetaDataKeys(wcpRemoteProduct, wcsSupplier.WpcProductQuantityMetaDataMaxKey, If(decMax.HasValue, FormatQuantity(decMax.Value), Nothing))
        SetMetaDataKeys(wcpRemoteProduct, wcsSupplier.WpcProductQuantityMetaDataStepKey, FormatQuantity(decStep))
        ' The default quantity is the minimum, after any override.
        SetMetaDataKeys(wcpRemoteProduct, wcsSupplier.WpcProductQuantityMetaDataValueKey, FormatQuantity(decMin))
    End Sub

    ''' <summary>
    ''' Weight-based products carry a variation attribute listing the configured weights; other
    ''' products lose it.
    ''' </summary>
    Private Sub SyncProductSizeAttribute(wcpRemoteProduct As WooCommerceProduct, lpLocalProduct As LocalProduct, wcsSupplier As WooCommerceSupplier)
        Dim wcpaSize = wcpRemoteProduct.Attributes.FirstOrDefault(Function(a) a.Name = PRODUCT_SIZE_ATTRIBUTE)
        If Not lpLocalProduct.ProductWeightBased Then
            ' A product that is no longer weight-based loses the Size attribute, and
            ' SyncProductVariants empties its variations.
            If wcpaSize IsNot Nothing Then wcpRemoteProduct.Attributes.Remove(wcpaSize)
            Return
        End If
        If wcpaSize Is Nothing Then
            ' Variation is True so the shop can build variations from the weight options.
            wcpaSize = New WooCommerceProductAttribute With {.Name = PRODUCT_SIZE_ATTRIBUTE, .Visible = True, .Variation = True}
            wcpRemoteProduct.Attributes.Add(wcpaSize)
        End If
        ' Options follow the configured weight order, and SequenceEqual treats a reordering as a
        ' change.
        Dim lstOptions = wcsSupplier.ProductWeightVariantsWeights.Select(Function(w) w.Text).ToList()
        If Not wcpaSize.Options.SequenceEqual(lstOptions) Then
            wcpaSize.Options.Clear()
            wcpaSize.Options.AddRange(lstOptions)
        End If
    End Sub

    ''' <summary>
    ''' One variation per configured weight for a weight-based product, priced at the price per kilo
    ''' times the weight and carrying the weight in its meta data; the list loses every other
    ''' variation (a product that is not weight-based keeps none).
    ''' </summary>
    Private Sub SyncProductVariants(wcpRemoteProduct As WooCommerceProduct, lstRemoteProductVariations As List(Of WooCommerceProductVariation), lpLocalProduct As LocalProduct, wcsSupplier As WooCommerceSupplier)
        Dim lstVariations As New List(Of WooCommerceProductVariation)
        If lpLocalProduct.ProductWeightBased Then
            Dim decPricePerKilo = If(lpLocalProduct.ProductTax, lpLocalProduct.ProductPriceExTax * (1 + wcsSupplier.TaxRate), lpLocalProduct.ProductPriceExTax)
            For Each wpvwWeight In wcsSupplier.ProductWeightVariantsWeights
                ' Existing variations are matched by their Size option, not by code, so an old
                ' variation keeps its shop ID and gets its code rewritten below.
                Dim wcpvVariation = lstRemoteProductVariations.FirstOrDefault(Function(v) v.Attributes.Any(Function(a) a.Name = PRODUCT_SIZE_ATTRIBUTE AndAlso a.AttribOption = wpvwWeight.Text))
                If wcpvVariation Is Nothing Then
                    wcpvVariation = New WooCommerceProductVariation With {.Status = PRODUCT_STATUS_ACTIVE, .Purchasable = True}
                    wcpvVariation.Attributes.Add(New WooCommerceProductVariationAttribute With {.Name = PRODUCT_SIZE_ATTRIBUTE, .AttribOption = wpvwWeight.Text})
                End If
                ' Example: PLU 1234 with weight text 500g gives the code 1234-500g.
                Dim strCode = $"{lpLocalProduct.ProductPLUCode}-{wpvwWeight.Text}"
                If wcpvVariation.Code <> strCode Then wcpvVariation.Code = strCode
                ' Example: 12.99 per kilo times 0.333 is 4.32567, rounded to 4.33; Math.Round
                ' sends exact midpoints to the even digit, so 2.345 becomes 2.34.
                Dim decPrice = Math.Round(decPricePerKilo * wpvwWeight.Weight, 2)
                If wcpvVariation.RegularPrice <> decPrice Then wcpvVariation.RegularPrice = decPrice
                Dim strWeight = FormatQuantity(wpvwWeight.Weight)
                ' The stored weight is compared as an invariant string, so a value the shop
                ' returns as a number still matches its text form.
                If Convert.ToString(wcpvVariation.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY), CultureInfo.InvariantCulture) <> strWeight Then wcpvVariation.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY) = strWeight
                lstVariations.Add(wcpvVariation)
            Next
        End If
        ' The caller's list is refilled in place, so UpdateProductAsync sees the rebuilt
        ' variations; any variation for a weight no longer configured drops out, and a
        ' non-weight-based product ends with none.
        lstRemoteProductVariations.Clear()
        lstRemoteProductVariations.AddRange(lstVariations)
    End Sub

    ''' <summary>
    ''' The supplier's unit-of-measure attribute, showing the product's unit (kilo or each).
    ''' </summary>
    Private Sub SyncProductUomAttribute(wcpRemoteProduct As WooCommerceProduct, lpLocalProduct As LocalProduct, wcsSupplier As WooCommerceSupplier, wcpadAttribDefinition As WooCommerceProductAttributeDefinition)
        ' The attribute is matched by definition ID when it has one, otherwise by name.
        Dim wcpaUom = wcpRemoteProduct.Attributes.FirstOrDefault(Function(a) (a.ID.HasValue AndAlso a.ID = wcpadAttribDefinition.ID) OrElse a.Name = wcpadAttribDefinition.Name)
        If wcpaUom Is Nothing Then
            ' Variation is False because the unit is shown on the product, not used to build
            ' variations.
            wcpaUom = New WooCommerceProductAttribute With {.ID = wcpadAttribDefinition.ID, .Name = wcpadAttribDefinition.Name, .Visible = True, .Variation = False}
            wcpRemoteProduct.Attributes.Add(wcpaUom)
        End If
        Dim strUom = If(lpLocalProduct.ProductWeightBased, wcsSupplier.ProductMetaUomValueKilo, wcsSupplier.ProductMetaUomValueEach)
        ' The attribute must hold exactly the one unit value; any other content is replaced.
        If Not (wcpaUom.Options.Count = 1 AndAlso wcpaUom.Options(0) = strUom) Then
            wcpaUom.Options.Clear()
            wcpaUom.Options.Add(strUom)
        End If
    End Sub

    Private Overloads Sub LogDebug(strFormat As String, ParamArray aobjArgs() As Object)
        ' Formats the message with String.Format and passes the text on to the single-string
        ' LogDebug.
        LogDebug(String.Format(strFormat, aobjArgs))
    End Sub

    Private Overloads Sub LogInfo(strFormat As String, ParamArray aobjArgs() As Object)
        ' Formats the message with String.Format and passes the text on to the single-string
        ' LogInfo.
        LogInfo(String.Format(strFormat, aobjArgs))
    End Sub

    ''' <summary>
    ''' A missing value or "1" under the key allows the sync; any other value stops it.
    ''' </summary>
    Private Shared Function MetaDataAllowsSync(wcpRemoteProduct As WooCommerceProduct, strKey As String) As Boolean
        ' With no control key configured, syncing is always allowed.
        If String.IsNullOrEmpty(strKey) Then Return True
        Dim objValue = wcpRemoteProduct.MetaDataValue(strKey)
        ' Example: "0" or "no" stops the sync; a numeric 1 stored by the shop converts to "1" and
        ' allows it.
        Return objValue Is Nothing OrElse Convert.ToString(objValue, CultureInfo.InvariantCulture) = "1"
    End Function

    ''' <summary>
    ''' Writes the value only where it differs, so an unchanged product serializes as before.
    ''' </summary>
    Private Shared Sub SetMetaData(wcpRemoteProduct As WooCommerceProduct, strKey As String, strValue As String)
        Dim objCurrent = wcpRemoteProduct.MetaDataValue(strKey)
        ' A Nothing value clears the key, but only when it currently holds something.
        If strValue Is Nothing Then
            If objCurrent IsNot Nothing Then wcpRemoteProduct.MetaDataValue(strKey) = Nothing
        ElseIf Convert.ToString(objCurrent, CultureInfo.InvariantCulture) <> strValue Then
            wcpRemoteProduct.MetaDataValue(strKey) = strValue
        End If
    End Sub

    ''' <summary>
    ''' strKeys may name several keys separated by "|".
    ''' </summary>
    Private Shared Sub SetMetaDataKeys(wcpRemoteProduct As WooCommerceProduct, strKeys As String, strValue As String)
        If String.IsNullOrEmpty(strKeys) Then Return
        ' Example: "min_qty | _min" sets both min_qty and _min; blank entries between separators
        ' are skipped.
        For Each strKey In strKeys.Split("|"c).Select(Function(k) k.Trim()).Where(Function(k) k.Length > 0)
            SetMetaData(wcpRemoteProduct, strKey, strValue)
        Next
    End Sub

    Private Shared Function FormatQuantity(decValue As Decimal) As String
        ' Dividing by one with 28 decimal places drops trailing zeros from the decimal's scale, so
        ' 1.250 becomes "1.25" and 2.0 becomes "2".
        Return (decValue / 1.0000000000000000000000000000D).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
