' Reads the shop's current WooCommerce state and prepares a parent product for variant grouping.
' LoadRemoteProductInformationAsync downloads categories, the optional unit-of-measure attribute,
' live and trashed products, variations of variable products and media images. It then uploads any
' local category not yet present and returns all the indexes as one tuple.
' CreateProductVariantAsync turns a given remote product into a "variable" parent whose single
' attribute lists every variant's name, then creates one variation per local variant.
Imports Valtatia.Data
Imports Valtatia.WooCommerce
Imports PelneLor.ValtatiaWooCommerceApi
Partial Public Class TaskWooCommerceProducts
	Inherits clsTaskBase

#Region "Methods"

	Private Async Function LoadRemoteProductInformationAsync(wcaApi As WooCommerceApi, dicRemoteWooProductImagesByMediaID As Dictionary(Of Integer, WPImage), lstLocalCategories As List(Of String), wcsSupplier As WooCommerceSupplier) As Task(Of (Dictionary(Of Integer, WooCommerceProductCategory), List(Of WooCommerceProductCategory), Dictionary(Of String, WooCommerceProductCategory), Dictionary(Of String, WooCommerceProductVariation), List(Of WooCommerceProduct), Dictionary(Of String, WooCommerceProduct), WooCommerceProductAttributeDefinition))
		Dim dicRemoteWooProductVariationsByCode As New Dictionary(Of String, WooCommerceProductVariation),
			lstRemoteWooProducts As List(Of WooCommerceProduct), dicRemoteWooProductCategoriesByID As Dictionary(Of Integer, WooCommerceProductCategory),
			lstRemoteWooProductCategories As List(Of WooCommerceProductCategory), dicRemoteWooProductCategoriesByName As Dictionary(Of String, WooCommerceProductCategory),
			dicRemoteWooProductsByCode As Dictionary(Of String, WooCommerceProduct), upadRemoteWooProductUomAttibute As WooCommerceProductAttributeDefinition

		'Get remote categories and index by ID and name
		LogDebug("Retrieving remote category information")
		lstRemoteWooProductCategories = Await wcaApi.DownloadCategoriesAsync(Nothing)
		' Keys come from ID.Value, so every downloaded category is expected to carry an ID.
		dicRemoteWooProductCategoriesByID = lstRemoteWooProductCategories.ToDictionary(Function(a) a.ID.Value)
		dicRemoteWooProductCategoriesByName = lstRemoteWooProductCategories.ToDictionary("Name", True)

		'Get remote product attributes
		LogDebug("Retrieving remote product attribute information")

		' An empty or missing attribute name and a name not found on the shop both leave the
		' returned attribute as Nothing, so callers only need one null check.
		If Not String.IsNullOrEmpty(wcsSupplier.WooProductUomAttribute) Then

			Dim lstRemoteWooProductAttributeDefinitions As List(Of WooCommerceProductAttributeDefinition)

			lstRemoteWooProductAttributeDefinitions = Await wcaApi.DownloadAttributeDefinitionsAsync(Nothing)
			upadRemoteWooProductUomAttibute = lstRemoteWooProductAttributeDefinitions.Where(Function(a) a.Name = wcsSupplier.WooProductUomAttribute).FirstOrDefault

			If upadRemoteWooProductUomAttibute Is Nothing Then LogWarning(String.Format("WooCommerce product attribute named ""{0}"" does not exist. Product UOM attribute uploading will be ignored.", wcsSupplier.WooProductUomAttribute))

		Else

			upadRemoteWooProductUomAttibute = Nothing

		End If

		'Get remote products, including trashed ones
		LogDebug("Retrieving remote product information")
		lstRemoteWooProducts = Await wcaApi.DownloadProductsAsync(Nothing)

		' Trashed products are appended to the live ones, so the code index below also matches
		' products that sit in the trash.
		lstRemoteWooProducts.AddRange(Await wcaApi.DownloadProductsAsync("trash", Nothing))
		dicRemoteWooProductsByCode = lstRemoteWooProducts.ToDictionary(Of String)("Code")

		' When grouping is off, the variation index stays the empty dictionary created above
		' rather than Nothing.
		If wcsSupplier.ProductVariantGroupingEnable Then

			Dim lstRemoteVariableWooProducts As IEnumerable(Of WooCommerceProduct)

			' Only products with at least one variation ID are queried. Each one costs a separate
			' request, awaited one after another.
			lstRemoteVariableWooProducts = lstRemoteWooProducts.Where(Function(p) p.VariationIDs.Count > 0)

			'Get the variations
			LogDebug("Retrieving remote product variations information")

			Dim lstRemoteWooProductVariations As New List(Of WooCommerceProductVariation)

			For Each wcpRemoteProduct In lstRemoteVariableWooProducts

				lstRemoteWooProductVariations.AddRange(Await wcaApi.DownloadProductVariationsAsync(wcpRemoteProduct.ID, Nothing))

			Next

			dicRemoteWooProductVariationsByCode = lstRemoteWooProductVariations.ToDictionary(Function(p) p.Code)

		End If

		'Get remote Media Library images and index by media ID
		LogDebug("Retrieving remote product image information")
		' The caller's dictionary is filled in place, as a ByVal parameter cannot be replaced for
		' it. As with ToDictionary, a repeated media ID keeps the last image.
		dicRemoteWooProductImagesByMediaID.Clear()
		For Each wpiImage In Await wcaApi.ListImagesAsync()
			dicRemoteWooProductImagesByMediaID(wpiImage.MediaID) = wpiImage
		Next

		'Execute remaining tasks
		LogDebug("Creating/updating categories")

		' Lookups use the upper-cased local name. If the local list holds "Shoes" twice, the first
		' pass uploads it and adds "SHOES" to the name index, so the second pass skips it.
		For Each strLocalCategory In lstLocalCategories

			If dicRemoteWooProductCategoriesByName.ContainsKey(strLocalCategory.ToUpper) Then Continue For

			Dim wcpcNewProductCategory As New WooCommerceProductCategory With {.Name = strLocalCategory}

			LogDebug("Uploading category ""{0}""", strLocalCategory)
			wcpcNewProductCategory = Await wcaApi.UploadNewCategoryAsync(wcpcNewProductCategory)

			' The new category goes into all three collections, so the returned tuple describes
			' the shop as it stands after the uploads.
			lstRemoteWooProductCategories.Add(wcpcNewProductCategory)
			dicRemoteWooProductCategoriesByID.Add(wcpcNewProductCategory.ID.Value, wcpcNewProductCategory)
			dicRemoteWooProductCategoriesByName.Add(strLocalCategory.ToUpper, wcpcNewProductCategory)

		Next

		' The order of the tuple items differs from the order of the local declarations and must
		' match the declared return type.
		Return (dicRemoteWooProductCategoriesByID, lstRemoteWooProductCategories, _
					  dicRemoteWooProductCategoriesByName, dicRemoteWooProductVariationsByCode, _
					  lstRemoteWooProducts, dicRemoteWooProductsByCode, _
					  upadRemoteWooProductUomAttibute)

	End Function

	''' <summary>
	''' Changes wcpRemoteProduct in place. Its code and name both become the grouping value, its
	''' type becomes "variable" and its descriptions are blanked. Each created variation is appended
	''' to lstRemoteProductVariations.
	''' </summary>
	Private Async Function CreateProductVariantAsync(wcpRemoteProduct As WooCommerceProduct, lstRemoteProductVariations As List(Of WooCommerceProductVariation), lpLocalProduct As LocalProduct, wcsSupplier As WooCommerceSupplier, lstProductVariantsForSync As List(Of LocalProduct), dicSmsWebOrderProducts As Dictionary(Of Integer, DbSmsWebOrderSiteProduct), wcaApi As Valtatia.WooCommerce.WooCommerceApi, xtBodyHtmlTranslator As XmlTranslator) As Task

		Dim strWooGrouping As String,
			wcpaProdctVariantFamily As WooCommerceProductAttribute

		'Create a "define product" attribute for the variant group
		strWooGrouping = lpLocalProduct.WooGrouping

		wcpRemoteProduct.Code = strWooGrouping
		wcpRemoteProduct.Name = strWooGrouping
		wcpRemoteProduct.Type = "variable"
		wcpRemoteProduct.Description = String.Empty
		wcpRemoteProduct.ShortDescription = String.Empty

		'The meta data must be put somewhere, otherwise WooCommerce will remove the defining attributes
		wcpRemoteProduct.MetaData.Add(New WooCommerceProductMetaData With {
															.Key = PRODUCT_VARIANT_PSEUDO_PRODUCT,
															.Value = strWooGrouping
														 })

		' The attribute is marked for variations and visible, and its options are the product
		' names of the variants, in list order.
		wcpaProdctVariantFamily = New WooCommerceProductAttribute

		With wcpaProdctVariantFamily
			.Variation = True
			.Visible = True
			.Name = strWooGrouping

			For Each lpVariant In lstProductVariantsForSync
				' This reassigns the lpLocalProduct parameter, which is not read again after the
				' grouping value has been taken from it.
				lpLocalProduct = lpVariant
				.Options.Add(lpLocalProduct.ProductName)
			Next

		End With

		wcpRemoteProduct.Attributes.Add(wcpaProdctVariantFamily)

		'Sync all the product variants
		For Each lpLocalProductVariant In lstProductVariantsForSync

			' This calls the six-argument overload. It receives the parent only after the variant
			' attribute has been attached, and variations are created one at a time in the order
			' of lstProductVariantsForSync.
			lstRemoteProductVariations.Add(Await CreateProductVariantAsync(lpLocalProductVariant, wcsSupplier, wcpRemoteProduct, dicSmsWebOrderProducts, wcaApi, xtBodyHtmlTranslator))

		Next

	End Function

#End Region

End Class
