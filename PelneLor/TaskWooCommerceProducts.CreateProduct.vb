' Creates a new WooCommerce product from a local product record. The product can be simple, or
' variable with variations that come either from weight-based size variants or from a group of
' local products sharing a grouping. CreateProductAsync first builds the parent in memory: type,
' tax status, publish state, category, meta, price and description. It then uploads the parent,
' and only after that uploads the variations, because they need the IDs the server returns. When
' image creation is on, images are uploaded first, and their media IDs are written both to the
' in-memory image dictionary and to the database, keyed by PLU code.
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports Valtatia.Logging
Imports Valtatia.Shopify
Imports Valtatia.WooCommerce
Imports Valtatia.WooCommerce.wooBaseModel
Imports System.Net.Http
Imports CaterCareInterface

Partial Public Class TaskWooCommerceProducts
  Inherits clsTaskBase

#Region "Supporting Methods"

  ''' <summary>
  ''' Builds one variation for a grouped local product without uploading it; its price,
  ''' sell-by-weight flag, image and generated HTML follow the same rules CreateProductAsync applies
  ''' to a parent product.
  ''' </summary>
  Private Async Function CreateProductVariantAsync(lpLocalProductVariant As LocalProduct,
                                                   wcsSupplier As WooCommerceSupplier, wcpRemoteProduct As Valtatia.WooCommerce.WooCommerceProduct,
                                                   dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct),
                                                   wcaApi As WooCommerceApi, xtBodyHtmlTranslator As XmlTranslator) _
    As Task(Of WooCommerceProductVariation)

    Dim wcpvNewProductVariant = New WooCommerceProductVariation With {
        .Code = lpLocalProductVariant.ProductPLUCode,
        .Description = $"<p>{lpLocalProductVariant.ProductName}</p>",
        .Status = PRODUCT_STATUS_ACTIVE,
        .Purchasable = True
     }
    ' Taxed products store a tax-inclusive price: 10.00 ex tax with a TaxRate of 0.15 gives 11.50,
    ' while untaxed products keep the ex-tax price.
    wcpvNewProductVariant.RegularPrice =
        If(lpLocalProductVariant.ProductTax, lpLocalProductVariant.ProductPriceExTax * (1 + wcsSupplier.TaxRate),
           lpLocalProductVariant.ProductPriceExTax)

    ' The flag is written as 1 for weight-based products and 0 for all others.
    wcpvNewProductVariant.MetaDataValue("_woo_sell_by_weight") = If(lpLocalProductVariant.ProductWeightBased, 1, 0)

    If wcsSupplier.ProductMetaUomEnable Then
      wcpRemoteProduct.MetaDataValue(wcsSupplier.ProductMetaUomField) =
        If(lpLocalProductVariant.ProductWeightBased, wcsSupplier.ProductMetaUomValueKilo,
           wcsSupplier.ProductMetaUomValueEach)
    End If
    If wcsSupplier.WpcProductQuantityEnable Then SyncWpcPQMetaData(wcpRemoteProduct, lpLocalProductVariant, dicSmsWebOrderProducts, wcsSupplier)

    If wcsSupplier.EnableProductImageCreate AndAlso Not String.IsNullOrEmpty(lpLocalProductVariant.ProductImagePath) Then
      LogDebug("Creating product Variant " & lpLocalProductVariant.ProductPLUCode)
      ' The image is uploaded before the variation exists; Item1 of the returned pair is the media
      ' ID and Item2 is its URL.
      Dim wpifImage = Await UploadNewImageAsync(wcsSupplier, wcaApi, lpLocalProductVariant)
      wcpvNewProductVariant.Image = New WooCommerceProductVariationImage With {
          .ID = wpifImage.Item1, .URL = wpifImage.Item2, .Name = lpLocalProductVariant.ProductPLUCode,
          .AltText = lpLocalProductVariant.ProductName
        }
    End If

    If wcsSupplier.EnableProductCreateHtml Then
      ' If GenerateProductHtml returns Nothing, the plain paragraph description set above stays;
      ' ?.Trim avoids calling Trim on Nothing.
      Dim sProdHtml As String = GenerateProductHtml(lpLocalProductVariant, wcsSupplier, xtBodyHtmlTranslator)?.Trim
      If sProdHtml IsNot Nothing Then wcpvNewProductVariant.Description = sProdHtml
    End If

    Return wcpvNewProductVariant
  End Function

  ''' <summary>
  ''' Creates one remote product for lpLocalProduct, where lstLocalProductVariants holds the local
  ''' products in its grouping. dicLocalWooProductImagesByPLU is updated in place and also saved to
  ''' the database.
  ''' </summary>
  Private Async Function CreateProductAsync(wcsSupplier As WooCommerceSupplier,
                                            wcaApi As WooCommerceApi,
                                            scSmsConnection As SqlConnection,
                                            lpLocalProduct As LocalProduct,
                                            dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage),
                                            dicRemoteWooCategoriesByName As Dictionary(Of String, WooCommerceProductCategory),
                                            dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct),
                                            xtBodyHtmlTranslator As XmlTranslator, lstLocalProductVariants As List(Of LocalProduct),
                                            wcpadAttribDefinition As WooCommerceProductAttributeDefinition) As Task
    Dim wcpRemoteProduct As WooCommerceProduct

    Dim lstRemoteProductVariants As New List(Of WooCommerceProductVariation)
    ' Maps each grouped local product by PLU so a variation's Code can later find its product
    ' name; ToDictionary throws if two variants share a PLU code.
    Dim dicLocalProductsBySKU As Dictionary(Of String, LocalProduct) =
      lstLocalProductVariants.ToDictionary(Function(p) p.ProductPLUCode)

    ' A grouped product with no local variants is skipped entirely, so no empty variable product
    ' is created.
    If Not String.IsNullOrEmpty(lpLocalProduct.WooGrouping) AndAlso lstLocalProductVariants.Count.Equals(0) Then Return

    wcpRemoteProduct = New WooCommerceProduct With {
        .Code = lpLocalProduct.ProductPLUCode, .Name = lpLocalProduct.ProductName, .Type = "simple", .Description = String.Empty, .ShortDescription = String.Empty
     }
    wcpRemoteProduct.TaxStatus = If(lpLocalProduct.ProductTax, "taxable", "none")
    ' Products that are not published automatically are created as drafts.
    wcpRemoteProduct.Status = If(wcsSupplier.NewProductsAutomaticallyPublish, PRODUCT_STATUS_ACTIVE, "draft")

    ' The lookup uses the upper-cased website category, so the dictionary keys must be upper-case;
    ' an unmatched category leaves the product with no category.
    If dicRemoteWooCategoriesByName.ContainsKey(lpLocalProduct.WebsiteCategory.ToUpper) Then wcpRemoteProduct.Categories.Add(New WooCommerceProductCategory() With {.ID = dicRemoteWooCategoriesByName(lpLocalProduct.WebsiteCategory.ToUpper).ID.Value})

    ' Unit-of-measure, sell-by-weight and quantity meta are set on the parent here only for
    ' ungrouped products.
    If String.IsNullOrEmpty(lpLocalProduct.WooGrouping) Then
      If wcsSupplier.ProductMetaUomEnable Then
        wcpRemoteProduct.MetaDataValue(wcsSupplier.ProductMetaUomField) =
          If(lpLocalProduct.ProductWeightBased, wcsSupplier.ProductMetaUomValueKilo,
             wcsSupplier.ProductMetaUomValueEach)
      End If

      wcpRemoteProduct.MetaDataValue("_woo_sell_by_weight") = If(lpLocalProduct.ProductWeightBased, 1, 0)

      If wcsSupplier.WpcProductQuantityEnable Then SyncWpcPQMetaData(wcpRemoteProduct, lpLocalProduct, dicSmsWebOrderProducts, wcsSupplier)
    End If

    If wcsSupplier.ProductWeightVariantsEnable Then
      ' Weight variants make the product variable, and lstRemoteProductVariants is passed in here
      ' and uploaded only after the parent exists on the server.
      wcpRemoteProduct.Type = "variable"
      SyncProductSizeAttribute(wcpRemoteProduct, lpLocalProduct, wcsSupplier)
      SyncProductVariants(wcpRemoteProduct, lstRemoteProductVariants, lpLocalProduct, wcsSupplier)
    ElseIf wcsSupplier.ProductVariantGroupingEnable AndAlso
           Not String.IsNullOrEmpty(lpLocalProduct.WooGrouping) AndAlso lstLocalProductVariants.Count > 0 Then
      ' Grouped products pass lstRemoteProductVariants here too; it is uploaded once the parent
      ' has been created.
      Await CreateProductVariantAsync(wcpRemoteProduct, lstRemoteProductVariants, lpLocalProduct, wcsSupplier, lstLocalProductVariants, dicSmsWebOrderProducts, wcaApi, xtBodyHtmlTranslator)
    End If

    If wcpadAttribDefinition IsNot Nothing Then SyncProductUomAttribute(wcpRemoteProduct, lpLocalProduct, wcsSupplier, wcpadAttribDefinition)

    If String.IsNullOrEmpty(lpLocalProduct.WooGrouping) Then
      ' A weight-based product under weight variants stays variable and gets no parent price.
      ' Every other ungrouped product is reset to simple and priced, even if the weight-variant
      ' step above set it to variable.
      If wcsSupplier.ProductWeightVariantsEnable AndAlso lpLocalProduct.ProductWeightBased Then
        'Do nothing
      Else
        wcpRemoteProduct.Type = "simple"
        wcpRemoteProduct.RegularPrice =
            If(lpLocalProduct.ProductTax, lpLocalProduct.ProductPriceExTax * (1 + wcsSupplier.TaxRate),
               lpLocalProduct.ProductPriceExTax)
      End If

      If wcsSupplier.EnableProductCreateHtml Then
        Dim sProdHtml As String = GenerateProductHtml(lpLocalProduct, wcsSupplier, xtBodyHtmlTranslator)?.Trim
        If sProdHtml IsNot Nothing Then wcpRemoteProduct.Description = sProdHtml
      End If
    End If

    ' With images enabled, the image is uploaded first so the product is created already pointing
    ' at its media ID.
    If wcsSupplier.EnableProductImageCreate AndAlso Not String.IsNullOrEmpty(lpLocalProduct.ProductImagePath) Then
      LogDebug("Creating product " & lpLocalProduct.ProductPLUCode)
      Dim wpifImage = Await UploadNewImageAsync(wcsSupplier, wcaApi, lpLocalProduct)
      wcpRemoteProduct.Images.Add(New WooCommerceProductImage With {
          .ID = wpifImage.Item1, .URL = wpifImage.Item2, .Name = lpLocalProduct.ProductPLUCode,
          .AltText = lpLocalProduct.ProductName
        })
      ' The local object is replaced with the server's copy, which carries the product ID,
      ' attribute IDs and image IDs that the following steps read.
      wcpRemoteProduct = Await wcaApi.UploadNewProductAsync(wcpRemoteProduct)

      Dim wpimImage As DbSmsWooProductImage
      If wcsSupplier.ProductWeightVariantsEnable Then
        Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariants)
      ElseIf wcsSupplier.ProductVariantGroupingEnable AndAlso
             Not String.IsNullOrEmpty(lpLocalProduct.WooGrouping) AndAlso lstLocalProductVariants.Count > 0 Then
        ' Finds the grouping attribute on the created product by name, ignoring case. Its ID and
        ' name are copied onto every variation, and each option is the grouped local product's
        ' name, looked up by the variation's PLU code.
        Dim prodAttrib =
            wcpRemoteProduct.Attributes.FirstOrDefault(Function(a) a.Name.Equals(lpLocalProduct.WooGroupingName, StringComparison.OrdinalIgnoreCase))

        For Each pVar As WooCommerceProductVariation In lstRemoteProductVariants
          pVar.Attributes.Add(New WooCommerceProductVariationAttribute() With {
                              .ID = prodAttrib.ID, .Name = prodAttrib.Name, .AttribOption = dicLocalProductsBySKU(pVar.Code).ProductName
                              })
        Next

        Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariants)

        Dim dicRemoteProdVarsBySku As Dictionary(Of String, WooCommerceProductVariation)
        If wcsSupplier.EnableProductImageCreate Then
          ' Variations are downloaded again so their server-assigned image media IDs can be
          ' recorded; only those with an image are kept, keyed by PLU code.
          dicRemoteProdVarsBySku =
            wcaApi.DownloadProductVariations(wcpRemoteProduct.ID, Nothing).Where(Function(v) v.Image IsNot Nothing) _
            .ToDictionary(Function(v) v.Code)
          For Each lpVariantProduct As LocalProduct In lstLocalProductVariants.Where(Function(p) Not String.IsNullOrWhiteSpace(p.ProductImagePath))
            ' Reuses the existing image record for this PLU or adds a new one to the dictionary,
            ' so later lookups in the same run see it.
            If dicLocalWooProductImagesByPLU.ContainsKey(lpVariantProduct.ProductPLUCode) Then
              wpimImage = dicLocalWooProductImagesByPLU(lpVariantProduct.ProductPLUCode)
            Else
              wpimImage = New DbSmsWooProductImage
              dicLocalWooProductImagesByPLU.Add(lpVariantProduct.ProductPLUCode, wpimImage)
            End If
            wpimImage.ProductPLUCode = lpVariantProduct.ProductPLUCode
            ' Throws if a variant with an image path has no imaged variation on the server.
            wpimImage.WooProductImageMediaID = dicRemoteProdVarsBySku(lpVariantProduct.ProductPLUCode).Image.ID
            wpimImage.WooProductImageFileName = lpVariantProduct.ProductImagePath
            wpimImage.WooProductImageMD5 = lpVariantProduct.ProductImageMD5
            wpimImage.Save(scSmsConnection, Nothing)
          Next
        End If
      End If

      ' Records the parent's image the same way; its media ID comes from the first image of the
      ' uploaded product.
      If dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode) Then
        wpimImage = dicLocalWooProductImagesByPLU(lpLocalProduct.ProductPLUCode)
      Else
        wpimImage = New DbSmsWooProductImage
        dicLocalWooProductImagesByPLU.Add(lpLocalProduct.ProductPLUCode, wpimImage)
      End If
      wpimImage.ProductPLUCode = lpLocalProduct.ProductPLUCode
      wpimImage.WooProductImageMediaID = wcpRemoteProduct.Images(0).ID
      wpimImage.WooProductImageFileName = lpLocalProduct.ProductImagePath
      wpimImage.WooProductImageMD5 = lpLocalProduct.ProductImageMD5
      wpimImage.Save(scSmsConnection, Nothing)

    Else
      ' Without an image, the product and its variations are uploaded in the same order, but no
      ' image records are saved.
      LogDebug("Creating product " & lpLocalProduct.ProductPLUCode)
      wcpRemoteProduct = Await wcaApi.UploadNewProductAsync(wcpRemoteProduct)

      If wcsSupplier.ProductWeightVariantsEnable Then
        Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariants)
      ElseIf wcsSupplier.ProductVariantGroupingEnable AndAlso
             Not String.IsNullOrEmpty(lpLocalProduct.WooGrouping) AndAlso lstLocalProductVariants.Count > 0 Then
        Dim prodAttrib =
            wcpRemoteProduct.Attributes.FirstOrDefault(Function(a) a.Name.Equals(lpLocalProduct.WooGroupingName, StringComparison.OrdinalIgnoreCase))

        For Each pVar As WooCommerceProductVariation In lstRemoteProductVariants
          pVar.Attributes.Add(New WooCommerceProductVariationAttribute() With {
                              .ID = prodAttrib.ID, .Name = prodAttrib.Name, .AttribOption = dicLocalProductsBySKU(pVar.Code).ProductName
                              })
        Next

        Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariants)
      End If
    End If

  End Function

#End Region


End Class
