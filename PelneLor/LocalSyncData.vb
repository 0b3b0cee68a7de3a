Imports System.Data.SqlClient
Imports Valtatia.SMSOrders
Imports Valtatia.SMSWebOrders.API

''' <summary>
''' Snapshot of one supplier's cleaned data. The constructor is private, so it is only built by
''' GetSyncData or GetSyncDataAsync.
''' </summary>
Public Class LocalSyncData
    Public ReadOnly Property LocalCompanies As Dictionary(Of Integer, LocalCompany)
    Public ReadOnly Property LocalMeasures As Dictionary(Of Integer, LocalUnitOfMeasure)
    Public ReadOnly Property LocalProducts As Dictionary(Of Integer, LocalProduct)
    Public ReadOnly Property LocalSpecials As Dictionary(Of Integer, LocalSpecial)
    Public ReadOnly Property LocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel)
    Public ReadOnly Property LocalOrderTemplates As Dictionary(Of Integer, LocalOrderTemplate)
    Public ReadOnly Property LocalCompanyGroups As Dictionary(Of Integer, LocalCompanyGroup)
    Public ReadOnly Property LocalBarcodesByCompositeKey As Dictionary(Of BarcodeCompositeKey, LocalBarcode)
    Public ReadOnly Property LocalCompanyProductNotes As Dictionary(Of Guid, LocalCompanyProductNote)

    Private Sub New(ByVal dicLocalMeasures As Dictionary(Of Integer, LocalUnitOfMeasure),
                    ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct),
                    ByVal dicLocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel),
                    ByVal dicLocalCompanies As Dictionary(Of Integer, LocalCompany),
                    ByVal dicLocalSpecials As Dictionary(Of Integer, LocalSpecial),
                    ByVal dicLocalOrderTemplates As Dictionary(Of Integer, LocalOrderTemplate),
                    ByVal dicLocalCompanyGroups As Dictionary(Of Integer, LocalCompanyGroup),
                    ByVal dicLocalBarcodesByComposite As Dictionary(Of BarcodeCompositeKey, LocalBarcode),
                    ByVal dicLocalCompanyProductNotes As Dictionary(Of Guid, LocalCompanyProductNote))
        _LocalMeasures = dicLocalMeasures
        _LocalProducts = dicLocalProducts
        _LocalPriceLists = dicLocalPriceLists
        _LocalCompanies = dicLocalCompanies
        _LocalSpecials = dicLocalSpecials
        _LocalOrderTemplates = dicLocalOrderTemplates
        _LocalCompanyGroups = dicLocalCompanyGroups
        _LocalBarcodesByCompositeKey = dicLocalBarcodesByComposite
        _LocalCompanyProductNotes = dicLocalCompanyProductNotes
    End Sub

    ''' <summary>
    ''' Loads everything for one supplier, then trims it. Only published products remain, plus
    ''' products a company or order template still uses, along with whatever still refers to them.
    ''' Throws ApplicationException when the each or kilo measure named in the settings is missing.
    ''' </summary>
    Public Shared Function GetSyncData(ByVal swsSupplier As SMSWebSupplier) As LocalSyncData
        Dim smsLookupData As ProductLookupData
        Dim swsProductPairs As List(Of ProductPair)
        Dim dicLocalProducts As Dictionary(Of Integer, LocalProduct)
        Dim dicCategoryProducts As New Dictionary(Of Guid, List(Of Integer))
        Dim lstTopLevelProductIDs As New List(Of Integer)
        Dim dicLocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel)
        Dim dicLocalCompanies As Dictionary(Of Integer, LocalCompany)
        Dim dicLocalSpecials As Dictionary(Of Integer, LocalSpecial)
        Dim dicLocalOrderTemplates As Dictionary(Of Integer, LocalOrderTemplate)
        Dim dicLocalMeasures As Dictionary(Of Integer, LocalUnitOfMeasure)
        Dim dicLocalUomTranslation As Dictionary(Of String, LocalUomTranslation)
        Dim lstCustomizedPackProductIDs As New List(Of Integer)
        Dim dbSite As DbSmsWebOrderSite
        Dim lstAllowedProductIDs As List(Of Integer) = Nothing
        Dim lstAffectedPriceExceptions As New List(Of LocalPriceException)
        Dim dicCompanyGroups As New Dictionary(Of Integer, LocalCompanyGroup)
        Dim dicLocalBarcodesByComposite As Dictionary(Of BarcodeCompositeKey, LocalBarcode)
        Dim dicLocalBarcodesByPLU As Dictionary(Of String, List(Of LocalBarcode))
        Dim dicLocalCompanyProductNotes As Dictionary(Of Guid, LocalCompanyProductNote)
        Dim eachMeasure, kiloMeasure As LocalUnitOfMeasure

        ' Both connections stay open for the whole load, because several loaders read from both
        ' databases. All filtering below works in memory only, after they are closed.
        Using smsConnection = New SqlConnection(swsSupplier.SMSConnectionString),
                ixrorioConnection = New SqlConnection(swsSupplier.IXRORIOConnectionString)
            ' Load data
            smsConnection.Open()
            ixrorioConnection.Open()
            smsLookupData = ProductLookupData.Load(smsConnection, ixrorioConnection, swsSupplier.ProductImagePathFind, swsSupplier.ProductImagePathReplace)
            swsProductPairs = ProductPair.Load(smsConnection, ixrorioConnection)
            ' Barcodes come from the IXRORIO database in one load that gives two views, one by
            ' composite key and one grouped by PLU code.
            Dim tupleBarcodes = LocalBarcode.LoadAsDictionary(ixrorioConnection, Nothing)
            dicLocalCompanyProductNotes = LocalCompanyProductNote.LoadByDictionary(smsConnection)
            dicLocalBarcodesByComposite = tupleBarcodes.Item1
            dicLocalBarcodesByPLU = tupleBarcodes.Item2
            dicLocalUomTranslation = LocalUomTranslation.Load(smsConnection)
            dicLocalMeasures = LocalUnitOfMeasure.Load(smsConnection)
            ' Get each measures
            eachMeasure = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, swsSupplier.ProductMeasureEach)
            kiloMeasure = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, swsSupplier.ProductMeasureKilo)

            ' Both measures must exist before products are loaded, since the product loader
            ' receives them and the fallback units after filtering use them.
            If eachMeasure Is Nothing Then Throw New ApplicationException("UOM for settings value ProductMeasureEach not found")
            If kiloMeasure Is Nothing Then Throw New ApplicationException("UOM for settings value ProductMeasureKilo not found")

            ' Dictionaries
            dicLocalProducts = LocalProduct.LoadForSmsWebOrders(smsConnection, swsProductPairs, dicLocalUomTranslation, dicLocalMeasures, smsLookupData, swsSupplier, eachMeasure, kiloMeasure)
            ' Categories are mapped from every loaded product, before any filtering, because
            ' LocalCompany.Load receives this map. Products that are dropped later are cut from
            ' the companies' assigned products further down.
            For Each pdPair In dicLocalProducts
                ' Setup product catagory
                If pdPair.Value.SmsProduct.ProductCategoryID.HasValue Then
                    If dicCategoryProducts.ContainsKey(pdPair.Value.SmsProduct.ProductCategoryID.Value) Then
                        dicCategoryProducts(pdPair.Value.SmsProduct.ProductCategoryID.Value).Add(pdPair.Key)
                    Else
                        dicCategoryProducts.Add(pdPair.Value.SmsProduct.ProductCategoryID.Value, New List(Of Integer) From {pdPair.Key})
                    End If
                End If
            Next
            ' The load order is fixed: price lists need the products, companies need the price
            ' lists, products and category map, and specials and order templates both need the
            ' companies.
            dicLocalPriceLists = LocalPriceListLevel.Load(smsConnection, dicLocalProducts, swsSupplier.TaxRate)
            dicLocalCompanies = LocalCompany.Load(smsConnection, swsSupplier.TaxRate, dicLocalPriceLists, dicLocalProducts, dicCategoryProducts)
            dicLocalSpecials = LocalSpecial.Load(smsConnection, dicLocalCompanies, dicLocalProducts, swsSupplier.TaxRate)
            dicLocalOrderTemplates = LocalOrderTemplate.Load(smsConnection, dicLocalUomTranslation, dicLocalCompanies, dicLocalProducts)
            ' Customized Pack - Filter select top-level products by SMS Web Orders (will be assigned to company products)
            dbSite = DbSmsWebOrderSite.LoadByNameType(swsSupplier.Name, "SMSWebOrders", smsConnection, Nothing)
            ' With no site row the allowed list stays Nothing, and every product passing the type
            ' and filter checks is published. With a site row but no site products the list is
            ' empty, and none are.
            If dbSite IsNot Nothing Then
                With DbSmsWebOrderSiteProduct.LoadAllByWebOrderSiteID(dbSite.WebOrderSiteID, smsConnection, Nothing)
                    lstAllowedProductIDs = .Select(Function(o) o.ProductID).ToList
                End With
            End If
            dicCompanyGroups = LocalCompanyGroup.Load(smsConnection)

            ixrorioConnection.Close()
            smsConnection.Close()
        End Using

        ' STOCK REFRESH only (online installation)
        ' STOCK FILTERS (for internet installation)
        For Each pPair In FilterProductTypes(swsSupplier, swsProductPairs)
            If dicLocalProducts.ContainsKey(pPair.SmsProduct.ProductID) Then
                If lstAllowedProductIDs Is Nothing OrElse lstAllowedProductIDs.Contains(pPair.SmsProduct.ProductID) Then
                    ' Publishing overrides any NonPublic value the product was loaded with.
                    dicLocalProducts(pPair.SmsProduct.ProductID).NonPublic = False
                    lstTopLevelProductIDs.Add(pPair.SmsProduct.ProductID)
                    lstCustomizedPackProductIDs.Add(pPair.SmsProduct.ProductID)
                End If
            End If
        Next
        lstAllowedProductIDs = Nothing

        ' Remove all non-public products that is not in any company assigned products
        For Each lcCompany In dicLocalCompanies
            ' A product assigned to a company but not passing the publish filter is still kept,
            ' flagged NonPublic. This pass must run after the publish pass above. The Contains
            ' check then skips published products, so they are never flipped back to NonPublic,
            ' and each ID enters the kept list only once.
            For Each lpProduct As LocalProduct In lcCompany.Value.AssignedProducts
                If Not lstCustomizedPackProductIDs.Contains(lpProduct.ProductID) AndAlso dicLocalProducts.ContainsKey(lpProduct.ProductID) Then
                    ' If more than one company is assigned any of non-public products, it will be set to non-public
                    dicLocalProducts(lpProduct.ProductID).NonPublic = True
                    lstCustomizedPackProductIDs.Add(lpProduct.ProductID)
                End If
            Next
        Next
        For Each lcOrderTemplates In dicLocalOrderTemplates
            For Each lOrderItem As LocalOrderTemplateItem In lcOrderTemplates.Value.OrderTemplateItems
                ' Order template items keep their products the same way. This must run before
                ' template items are pruned further down, while the templates still hold every
                ' loaded item.
                If Not lstCustomizedPackProductIDs.Contains(lOrderItem.Product.ProductID) AndAlso dicLocalProducts.ContainsKey(lOrderItem.Product.ProductID) Then
                    ' If more than one company is assigned any of non-public products, it will be set to non-public
                    dicLocalProducts(lOrderItem.Product.ProductID).NonPublic = True
                    lstCustomizedPackProductIDs.Add(lOrderItem.Product.ProductID)
                End If
            Next
        Next

        ' FILTER company product items
        For Each lcCompany In dicLocalCompanies
            ' The list is reused for each company, so it is cleared first. Exceptions are
            ' collected, then removed in a second loop, because removing from the collection while
            ' enumerating it would throw.
            lstAffectedPriceExceptions.Clear()
            ' Find price exceptions for products that are not in assigned products
            For Each plPriceException As LocalPriceException In lcCompany.Value.PriceExceptions
                If Not lstCustomizedPackProductIDs.Contains(plPriceException.Product.ProductID) Then
                    lstAffectedPriceExceptions.Add(plPriceException)
                End If
            Next
            ' Remove affected price exceptions
            For Each pePriceException In lstAffectedPriceExceptions
                lcCompany.Value.PriceExceptions.Remove(pePriceException)
            Next
        Next

        ' Remove all products from list not assigned in any company
        For Each iLocalProductID In dicLocalProducts.Keys.ToList
            ' From here on, the kept-ID list is the single rule for what survives. Price
            ' exceptions, price list entries, special products and company assigned products are
            ' all cut against it, so any product to keep must be added before this point.
            If Not lstCustomizedPackProductIDs.Contains(iLocalProductID) Then
                dicLocalProducts.Remove(iLocalProductID)
            End If
        Next

        ' Remove products from templates where product is not imported, if empty remove template
        For Each lOrderTemplate In dicLocalOrderTemplates
            ' Relies on the product dictionary already being pruned above. Run earlier, it would
            ' keep items for products that are about to be removed.
            lOrderTemplate.Value.OrderTemplateItems.RemoveAll(Function(oti) Not dicLocalProducts.ContainsKey(oti.Product.ProductID))
        Next
        ' The values are copied with ToList because removing from a dictionary while enumerating
        ' it throws on .NET Framework.
        For Each lOrderTemplate In dicLocalOrderTemplates.Values.ToList
            If lOrderTemplate.OrderTemplateItems.Count = 0 Then
                dicLocalOrderTemplates.Remove(lOrderTemplate.OrderTemplateID)
            End If
        Next

        ' Remove products from company where product is not allowed
        For Each pInstance In dicLocalCompanies
            ' If product is no longer assigned to SMS Web Order site, remove it from all companies
            pInstance.Value.AssignedProducts.RemoveAll(Function(lpProduct) Not lstCustomizedPackProductIDs.Contains(lpProduct.ProductID))
        Next

        ' If IgnoreProductUomAssignments then set each product to use the default uom.
        If swsSupplier.IgnoreProductUomAssignments Then
            ' Remove all product units of measure
            For Each prPair In dicLocalProducts
                ' Remove all, new will be entered after
                prPair.Value.ProductUnitsOfMeasure.Clear()
            Next
        End If

        ' Remove all product price exceptions where product is not published or is not in customized pack
        For Each pInstance In dicLocalPriceLists
            pInstance.Value.Products.RemoveAll(Function(lpllp) Not lstCustomizedPackProductIDs.Contains(lpllp.Product.ProductID))
        Next

        ' Remove price list that doesn't have any items
        For Each pInstance In dicLocalPriceLists.Values.ToList
            If pInstance.Products.Count = 0 Then
                ' Removal by PriceLevel assumes each price list is keyed by its own PriceLevel.
                ' The same holds for SpecialID and OrderTemplateID below.
                dicLocalPriceLists.Remove(pInstance.PriceLevel)
            End If
        Next

        ' Remove all specials that is not in allowed product list
        For Each sInstance In dicLocalSpecials
            ' Find all local special products that are not imported
            Dim lstProductsToRemove As New List(Of LocalSpecialProduct)
            ' Matches are collected first and removed with RemoveAll afterwards, so the list is
            ' not changed while it is being enumerated.
            For Each sC As LocalSpecialProduct In sInstance.Value.Products
                If Not lstCustomizedPackProductIDs.Contains(sC.Product.ProductID) Then
                    lstProductsToRemove.Add(sC)
                End If
            Next

            ' Remove all local products that was found by not imported
            sInstance.Value.Products.RemoveAll(Function(lsp) lstProductsToRemove.Contains(lsp))
        Next

        ' Assign published products
        For Each lsInstance In dicLocalSpecials
            ' A special with no companies from the start is left as it is. Only one whose
            ' companies were all dropped has its products cleared, so the empty-special pass below
            ' removes it.
            If lsInstance.Value.Companies.Count > 0 Then
                ' Find all local company products that are not imported
                Dim lstCompaniesToRemove As New List(Of LocalCompany)
                For Each sC As LocalCompany In lsInstance.Value.Companies
                    ' The company dictionary is never pruned in this method, so this only drops
                    ' companies that LocalCompany.Load did not return.
                    If Not dicLocalCompanies.ContainsKey(sC.CompanyID) Then
                        lstCompaniesToRemove.Add(sC)
                    End If
                Next

                ' Remove all local company products that was found by not imported
                lsInstance.Value.Companies.RemoveAll(Function(lsp) lstCompaniesToRemove.Contains(lsp))
                If lsInstance.Value.Companies.Count = 0 Then
                    ' Clearing the products leaves the special empty, which is what makes the pass
                    ' below remove it.
                    lsInstance.Value.Products.Clear()
                End If
            End If
        Next

        ' Remove specials that doesn't have any items
        For Each pInstance In dicLocalSpecials.Values.ToList
            If pInstance.Products.Count = 0 Then
                dicLocalSpecials.Remove(pInstance.SpecialID)
            End If
        Next

        ' Remove all order templates if company is removed
        For Each pInstance In dicLocalOrderTemplates.Values.ToList
            ' Templates with no company are kept. Only one whose company is missing from the
            ' dictionary is removed.
            If pInstance.Company IsNot Nothing AndAlso Not dicLocalCompanies.ContainsKey(pInstance.Company.CompanyID) Then
                dicLocalOrderTemplates.Remove(pInstance.OrderTemplateID)
            End If
        Next

        ' Products left without any unit of measure get one fallback unit with factor 1.
        ' Weight-based products get the kilo measure and all others the each measure. Both were
        ' checked to exist before loading, so neither is Nothing here.
        If Not swsSupplier.IgnoreProductUomAssignments Then
            ' Set all products that does not contain uom to pieces (may happen in case of recursive assembly)
            For Each prPair In dicLocalProducts
                If prPair.Value.ProductUnitsOfMeasure.Count = 0 Then
                    If prPair.Value.ProductWeightBased Then
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, kiloMeasure, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    Else
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, eachMeasure, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    End If
                End If
            Next
        Else
            ' Set all products that does not contain uom to default uom of product
            For Each prPair In dicLocalProducts
                ' When assignments are ignored, every kept product was cleared above, so each one
                ' reaches this point and gets its default unit with factor 1. If DefaultUom is not
                ' found among the measures, the product is left with no unit of measure at all.
                If prPair.Value.ProductUnitsOfMeasure.Count = 0 Then
                    Dim mDefault = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, prPair.Value.DefaultUom)
                    If mDefault IsNot Nothing Then
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, mDefault, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    End If
                End If
            Next
        End If

        ' Assign barcode lists for products
        For Each oPair In dicLocalProducts
            ' ProductPLUCode must not be Nothing here, as Dictionary.ContainsKey throws on a null
            ' key. Products sharing a PLU code are given the same list instance, not a copy. A
            ' product with no matching barcodes keeps whatever Barcodes it already held.
            If dicLocalBarcodesByPLU.ContainsKey(oPair.Value.ProductPLUCode) Then
                oPair.Value.Barcodes = dicLocalBarcodesByPLU(oPair.Value.ProductPLUCode)
            End If
        Next

        ' Measures, company groups, product notes and the composite-key barcodes are returned as
        ' loaded. None of them is cut down to the kept products.
        Return New LocalSyncData(dicLocalMeasures, dicLocalProducts, dicLocalPriceLists, dicLocalCompanies, dicLocalSpecials, dicLocalOrderTemplates, dicCompanyGroups, dicLocalBarcodesByComposite, dicLocalCompanyProductNotes)
    End Function

    ''' <summary>
    ''' Returns a new list of the pairs whose product type is enabled and which pass the supplier's
    ''' product filters; the input list is not changed. A Nothing or empty EnabledProductTypes
    ''' enables every type.
    ''' </summary>
    Private Shared Function FilterProductTypes(ByVal swsSupplier As SMSWebSupplier, ByVal lstProducts As List(Of ProductPair)) As List(Of ProductPair)
        Dim lstfiltered As New List(Of ProductPair)

        For Each prPair In lstProducts
            If swsSupplier.EnabledProductTypes Is Nothing OrElse swsSupplier.EnabledProductTypes.Count <= 0 OrElse swsSupplier.EnabledProductTypes.Contains(prPair.SmsProduct.ProductTypeID) Then
                If ProductFilter.FilterProducts(swsSupplier.ProductFilters, prPair) Then
                    lstfiltered.Add(prPair)
                End If
            End If
        Next

        Return lstfiltered
    End Function

    ''' <summary>
    ''' Does the same steps as GetSyncData and must be kept in step with it. Specials, order
    ''' templates, the site row and company groups are still loaded with synchronous calls here.
    ''' </summary>
    Public Shared Async Function GetSyncDataAsync(ByVal swsSupplier As SMSWebSupplier) As Task(Of LocalSyncData)
        Dim smsLookupData As ProductLookupData
        Dim swsProductPairs As List(Of ProductPair)
        Dim dicLocalProducts As Dictionary(Of Integer, LocalProduct)
        Dim dicCategoryProducts As New Dictionary(Of Guid, List(Of Integer))
        Dim lstTopLevelProductIDs As New List(Of Integer)
        Dim dicLocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel)
        Dim dicLocalCompanies As Dictionary(Of Integer, LocalCompany)
        Dim dicLocalSpecials As Dictionary(Of Integer, LocalSpecial)
        Dim dicLocalOrderTemplates As Dictionary(Of Integer, LocalOrderTemplate)
        Dim dicLocalMeasures As Dictionary(Of Integer, LocalUnitOfMeasure)
        Dim dicLocalUomTranslation As Dictionary(Of String, LocalUomTranslation)
        Dim lstCustomizedPackProductIDs As New List(Of Integer)
        Dim dbSite As DbSmsWebOrderSite
        Dim lstAllowedProductIDs As List(Of Integer) = Nothing
        Dim lstAffectedPriceExceptions As New List(Of LocalPriceException)
        Dim dicCompanyGroups As New Dictionary(Of Integer, LocalCompanyGroup)
        Dim dicLocalBarcodesByComposite As Dictionary(Of BarcodeCompositeKey, LocalBarcode)
        Dim dicLocalBarcodesByPLU As Dictionary(Of String, List(Of LocalBarcode))
        Dim dicLocalCompanyProductNotes As Dictionary(Of Guid, LocalCompanyProductNote)
        Dim eachMeasure, kiloMeasure As LocalUnitOfMeasure

        Using smsConnection = New SqlConnection(swsSupplier.SMSConnectionString), ixrorioConnection = New SqlConnection(swsSupplier.IXRORIOConnectionString)
            ' Load data
            smsConnection.Open()
            ixrorioConnection.Open()
            smsLookupData = Await ProductLookupData.LoadAsync(smsConnection, ixrorioConnection, swsSupplier.ProductImagePathFind, swsSupplier.ProductImagePathReplace)
            swsProductPairs = Await ProductPair.LoadAsync(smsConnection, ixrorioConnection)
            Dim tupleBarcodes = Await LocalBarcode.LoadAsDictionaryAsync(ixrorioConnection, Nothing)
            dicLocalCompanyProductNotes = Await LocalCompanyProductNote.LoadByDictionaryAsync(smsConnection)
            dicLocalBarcodesByComposite = tupleBarcodes.Item1
            dicLocalBarcodesByPLU = tupleBarcodes.Item2
            dicLocalUomTranslation = Await LocalUomTranslation.LoadAsync(smsConnection)
            dicLocalMeasures = Await LocalUnitOfMeasure.LoadAsync(smsConnection)
            ' Get each measures
            eachMeasure = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, swsSupplier.ProductMeasureEach)
            kiloMeasure = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, swsSupplier.ProductMeasureKilo)

            If eachMeasure Is Nothing Then Throw New ApplicationException("UOM for settings value ProductMeasureEach not found")
            If kiloMeasure Is Nothing Then Throw New ApplicationException("UOM for settings value ProductMeasureKilo not found")

            ' Dictionaries
            dicLocalProducts = Await LocalProduct.LoadForSmsWebOrdersAsync(smsConnection, swsProductPairs, dicLocalUomTranslation, dicLocalMeasures, smsLookupData, swsSupplier, eachMeasure, kiloMeasure)
            For Each pdPair In dicLocalProducts
                ' Setup product catagory
                If pdPair.Value.SmsProduct.ProductCategoryID.HasValue Then
                    If dicCategoryProducts.ContainsKey(pdPair.Value.SmsProduct.ProductCategoryID.Value) Then
                        dicCategoryProducts(pdPair.Value.SmsProduct.ProductCategoryID.Value).Add(pdPair.Key)
                    Else
                        dicCategoryProducts.Add(pdPair.Value.SmsProduct.ProductCategoryID.Value, New List(Of Integer) From {pdPair.Key})
                    End If
                End If
            Next

            ' Same fixed load order as in GetSyncData: price lists, then companies, then specials
            ' and order templates.
            dicLocalPriceLists = Await LocalPriceListLevel.LoadASync(smsConnection, dicLocalProducts, swsSupplier.TaxRate)
            dicLocalCompanies = Await LocalCompany.LoadAsync(smsConnection, swsSupplier.TaxRate, dicLocalPriceLists, dicLocalProducts, dicCategoryProducts)
            dicLocalSpecials = LocalSpecial.Load(smsConnection, dicLocalCompanies, dicLocalProducts, swsSupplier.TaxRate)
            dicLocalOrderTemplates = LocalOrderTemplate.Load(smsConnection, dicLocalUomTranslation, dicLocalCompanies, dicLocalProducts)
            ' Customized Pack - Filter select top-level products by SMS Web Orders (will be assigned to company products)
            dbSite = DbSmsWebOrderSite.LoadByNameType(swsSupplier.Name, "SMSWebOrders", smsConnection, Nothing)
            If dbSite IsNot Nothing Then
                With DbSmsWebOrderSiteProduct.LoadAllByWebOrderSiteID(dbSite.WebOrderSiteID, smsConnection, Nothing)
                    lstAllowedProductIDs = .Select(Function(o) o.ProductID).ToList
                End With
            End If
            dicCompanyGroups = LocalCompanyGroup.Load(smsConnection)

            ixrorioConnection.Close()
            smsConnection.Close()
        End Using

        ' STOCK REFRESH only (online installation)
        ' STOCK FILTERS (for internet installation)
        For Each pPair In FilterProductTypes(swsSupplier, swsProductPairs)
            If dicLocalProducts.ContainsKey(pPair.SmsProduct.ProductID) Then
                If lstAllowedProductIDs Is Nothing OrElse lstAllowedProductIDs.Contains(pPair.SmsProduct.ProductID) Then
                    dicLocalProducts(pPair.SmsProduct.ProductID).NonPublic = False
                    lstTopLevelProductIDs.Add(pPair.SmsProduct.ProductID)
                    lstCustomizedPackProductIDs.Add(pPair.SmsProduct.ProductID)
                End If
            End If
        Next
        lstAllowedProductIDs = Nothing

        ' Remove all non-public products that is not in any company assigned products
        For Each lcCompany In dicLocalCompanies
            For Each lpProduct As LocalProduct In lcCompany.Value.AssignedProducts
                If Not lstCustomizedPackProductIDs.Contains(lpProduct.ProductID) AndAlso dicLocalProducts.ContainsKey(lpProduct.ProductID) Then
                    ' If more than one company is assigned any of non-public products, it will be set to non-public
                    dicLocalProducts(lpProduct.ProductID).NonPublic = True
                    lstCustomizedPackProductIDs.Add(lpProduct.ProductID)
                End If
            Next
        Next
        For Each lcOrderTemplates In dicLocalOrderTemplates
            For Each lOrderItem As LocalOrderTemplateItem In lcOrderTemplates.Value.OrderTemplateItems
                If Not lstCustomizedPackProductIDs.Contains(lOrderItem.Product.ProductID) AndAlso dicLocalProducts.ContainsKey(lOrderItem.Product.ProductID) Then
                    ' If more than one company is assigned any of non-public products, it will be set to non-public
                    dicLocalProducts(lOrderItem.Product.ProductID).NonPublic = True
                    lstCustomizedPackProductIDs.Add(lOrderItem.Product.ProductID)
                End If
            Next
        Next

        ' FILTER company product items
        For Each lcCompany In dicLocalCompanies
            lstAffectedPriceExceptions.Clear()
            ' Find price exceptions for products that are not in assigned products
            For Each plPriceException As LocalPriceException In lcCompany.Value.PriceExceptions
                If Not lstCustomizedPackProductIDs.Contains(plPriceException.Product.ProductID) Then
                    lstAffectedPriceExceptions.Add(plPriceException)
                End If
            Next
            ' Remove affected price exceptions
            For Each pePriceException In lstAffectedPriceExceptions
                lcCompany.Value.PriceExceptions.Remove(pePriceException)
            Next
        Next

        ' Remove all products from list not assigned in any company
        For Each iLocalProductID In dicLocalProducts.Keys.ToList
            If Not lstCustomizedPackProductIDs.Contains(iLocalProductID) Then
                dicLocalProducts.Remove(iLocalProductID)
            End If
        Next

        ' Remove products from templates where product is not imported, if empty remove template
        For Each lOrderTemplate In dicLocalOrderTemplates
            lOrderTemplate.Value.OrderTemplateItems.RemoveAll(Function(oti) Not dicLocalProducts.ContainsKey(oti.Product.ProductID))
        Next
        For Each lOrderTemplate In dicLocalOrderTemplates.Values.ToList
            If lOrderTemplate.OrderTemplateItems.Count = 0 Then
                dicLocalOrderTemplates.Remove(lOrderTemplate.OrderTemplateID)
            End If
        Next

        ' Remove products from company where product is not allowed
        For Each pInstance In dicLocalCompanies
            ' If product is no longer assigned to SMS Web Order site, remove it from all companies
            pInstance.Value.AssignedProducts.RemoveAll(Function(lpProduct) Not lstCustomizedPackProductIDs.Contains(lpProduct.ProductID))
        Next

        ' If IgnoreProductUomAssignments then set each product to use the default uom.
        If swsSupplier.IgnoreProductUomAssignments Then
            ' Remove all product units of measure
            For Each prPair In dicLocalProducts
                ' Remove all, new will be entered after
                prPair.Value.ProductUnitsOfMeasure.Clear()
            Next
        End If

        ' Remove all product price exceptions where product is not published or is not in customized pack
        For Each pInstance In dicLocalPriceLists
            pInstance.Value.Products.RemoveAll(Function(lpllp) Not lstCustomizedPackProductIDs.Contains(lpllp.Product.ProductID))
        Next

        ' Remove price list that doesn't have any items
        For Each pInstance In dicLocalPriceLists.Values.ToList
            If pInstance.Products.Count = 0 Then
                dicLocalPriceLists.Remove(pInstance.PriceLevel)
            End If
        Next

        ' Remove all specials that is not in allowed product list
        For Each sInstance In dicLocalSpecials
            ' Find all local special products that are not imported
            Dim lstProductsToRemove As New List(Of LocalSpecialProduct)
            For Each sC As LocalSpecialProduct In sInstance.Value.Products
                If Not lstCustomizedPackProductIDs.Contains(sC.Product.ProductID) Then
                    lstProductsToRemove.Add(sC)
                End If
            Next

            ' Remove all local products that was found by not imported
            sInstance.Value.Products.RemoveAll(Function(lsp) lstProductsToRemove.Contains(lsp))
        Next

        ' Assign published products
        For Each lsInstance In dicLocalSpecials
            If lsInstance.Value.Companies.Count > 0 Then
                ' Find all local company products that are not imported
                Dim lstCompaniesToRemove As New List(Of LocalCompany)
                For Each sC As LocalCompany In lsInstance.Value.Companies
                    If Not dicLocalCompanies.ContainsKey(sC.CompanyID) Then
                        lstCompaniesToRemove.Add(sC)
                    End If
                Next

                ' Remove all local company products that was found by not imported
                lsInstance.Value.Companies.RemoveAll(Function(lsp) lstCompaniesToRemove.Contains(lsp))
                If lsInstance.Value.Companies.Count = 0 Then
                    lsInstance.Value.Products.Clear()
                End If
            End If
        Next

        ' Remove specials that doesn't have any items
        For Each pInstance In dicLocalSpecials.Values.ToList
            If pInstance.Products.Count = 0 Then
                dicLocalSpecials.Remove(pInstance.SpecialID)
            End If
        Next

        ' Remove all order templates if company is removed
        For Each pInstance In dicLocalOrderTemplates.Values.ToList
            If pInstance.Company IsNot Nothing AndAlso Not dicLocalCompanies.ContainsKey(pInstance.Company.CompanyID) Then
                dicLocalOrderTemplates.Remove(pInstance.OrderTemplateID)
            End If
        Next

        If Not swsSupplier.IgnoreProductUomAssignments Then
            ' Set all products that does not contain uom to pieces (may happen in case of recursive assembly)
            For Each prPair In dicLocalProducts
                If prPair.Value.ProductUnitsOfMeasure.Count = 0 Then
                    If prPair.Value.ProductWeightBased Then
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, kiloMeasure, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    Else
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, eachMeasure, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    End If
                End If
            Next
        Else
            ' Set all products that does not contain uom to default uom of product
            For Each prPair In dicLocalProducts
                If prPair.Value.ProductUnitsOfMeasure.Count = 0 Then
                    Dim mDefault = LocalUnitOfMeasure.FindUnitOfMeasure(dicLocalMeasures, prPair.Value.DefaultUom)
                    If mDefault IsNot Nothing Then
                        prPair.Value.ProductUnitsOfMeasure.Add(
                            New LocalProductUnitOfMeasure(
                                prPair.Key, mDefault, Decimal.One,
                                Nothing, Nothing, Nothing
                            )
                        )
                    End If
                End If
            Next
        End If

        ' Assign barcode lists for products
        For Each oPair In dicLocalProducts
            If dicLocalBarcodesByPLU.ContainsKey(oPair.Value.ProductPLUCode) Then
                oPair.Value.Barcodes = dicLocalBarcodesByPLU(oPair.Value.ProductPLUCode)
            End If
        Next

        Return New LocalSyncData(dicLocalMeasures, dicLocalProducts, dicLocalPriceLists, dicLocalCompanies, dicLocalSpecials, dicLocalOrderTemplates, dicCompanyGroups, dicLocalBarcodesByComposite, dicLocalCompanyProductNotes)
    End Function
End Class
