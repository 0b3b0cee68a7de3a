' Downloads new orders from Shopify for each configured picking supplier and writes them as pick
' orders, with their line items, into the supplier's SQL Server database. DoTask fetches orders,
' skips ones already in the database or lacking an enabled shipping code, and hands each remaining
' one to ImportOrder. ImportOrder maps line items to known active products and saves the order in
' one transaction. Progress is tracked in one of two ways: in tag mode, imported orders get a tag
' written back to Shopify; otherwise the supplier's LastOrderID is advanced. Either way the
' supplier settings are saved when the run ends.
Imports System.Data.SqlClient
Imports Valtatia.Shopify.ApiVersion2023_10

Public Class TaskShopifyPickingDownload
    Inherits clsTaskBase

    Sub New()
        ' Registers the task under its display group and name, with the schedule it runs on.
        MyBase.New("Shopify POS Picking", "Download Orders", New clsSchedule(5))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        ' Each configured picking supplier is cast to the base entry type so the task base can
        ' iterate them generically.
        Return New List(Of SupplierEntry)(Settings.ShopifyPickingSuppliers.Cast(Of SupplierEntry))
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        ' The entry is converted back to the picking supplier type; an entry of any other type
        ' throws here.
        Dim supplier As ShopifyPickingSupplier = seSupplier

        Return supplier.EnableOrderDownload
    End Function

    Protected Overrides Sub TaskProc(seSupplier As SupplierEntry, blnIsManualRun As Boolean)
        Dim supplier As ShopifyPickingSupplier = seSupplier

        DoTask(supplier)
    End Sub

    Public Sub DoTask(ByVal supplier As ShopifyPickingSupplier)
        Dim shopifyApi As New ShopifyApi(
            supplier.ApiUrl,
            supplier.ApiKey,
            supplier.ApiPassword)
        Dim shopifyOrders As List(Of ShopifyOrder)
        Dim nextOrderID As Long
        Dim blnOrderFailed As Boolean
        ' Product lookup keyed by product code, filled once per run and shared by every
        ' ImportOrder call.
        Dim dicIxrorioProduct As New Dictionary(Of String, DbIxrorioProduct)
        Dim tags As New List(Of String)

        shopifyApi = New ShopifyApi(
            supplier.ApiUrl,
            supplier.ApiKey,
            supplier.ApiPassword,
            supplier.ApiAccessToken,
            supplier.ApiAuthMethod)
        shopifyApi.ApiAccessTokenObject = supplier.ShopifyAuthData
        ' Starts at the stored high-water mark; only ID mode writes it back in the Finally block.
        nextOrderID = supplier.LastOrderID

        Try
            LogDebug("Downloading shopify picking orders...")
            ' In tag mode, orders already carrying the tag are excluded by Shopify. In ID mode,
            ' only orders after the stored mark are returned.
            If supplier.DownloadedOrderTagEnable Then
                shopifyOrders = shopifyApi.DownloadOrdersWithoutTag(supplier.DownloadedOrderTag, supplier.LastOrderID)
            Else
                shopifyOrders = shopifyApi.DownloadNewOrders(supplier.LastOrderID)
            End If
            ' Ascending ID order lets the high-water mark advance step by step and stop at the
            ' first failure.
            shopifyOrders.Sort(Function(left, right) left.ID.CompareTo(right.ID))

            If shopifyOrders.Count > 0 Then
                ' The connection is opened only when there is at least one order, so an empty
                ' download touches no database.
                Using ixrorioConnection = New SqlConnection(supplier.IXRORIOConnectionString)
                    Dim alreadyImportedIDs As List(Of Long)
                    Dim enabledShipping As Boolean

                    ixrorioConnection.Open()

                    ' Get importedIDs list
                    alreadyImportedIDs = (From a In DbIxrorioPosShopifyOrderPick.LoadAll(ixrorioConnection)
                                          Select a.OrderPickShopifyID).ToList()

                    LogDebug("Loading products...")
                    For Each dbProduct In DbIxrorioProduct.LoadAll(ixrorioConnection)
                        ' Add throws on a duplicate product code, which aborts the whole run
                        ' before any order is imported.
                        dicIxrorioProduct.Add(dbProduct.ProductCode, dbProduct)
                    Next dbProduct

                    LogDebug("Importing shopify picking orders...")
                    For Each shopifyOrder In From s In shopifyOrders
                                             Order By s.ID
                                             Select s
                        ' Guards against importing the same Shopify order twice, for example after
                        ' a tag write or settings save failed on an earlier run.
                        If alreadyImportedIDs.Contains(shopifyOrder.ID) Then
                            LogInfo("Shopify order already downloaded. ShopifyOrderID=" & shopifyOrder.ID)

                        Else
                            Try
                                If Not supplier.DownloadedOrderTagEnable AndAlso Not blnOrderFailed Then
                                    ' The high-water mark moves before the shipping check and the
                                    ' import. An order skipped for its shipping method is not
                                    ' fetched again in this mode. After a failed order the mark
                                    ' stays below it, so the next run fetches it again.
                                    If nextOrderID < shopifyOrder.ID Then
                                        nextOrderID = shopifyOrder.ID
                                    End If
                                End If
                                ' An empty list of enabled codes accepts every order. Otherwise at
                                ' least one shipping line must match.
                                If supplier.EnabledShippingCodes.Count > 0 Then
                                    enabledShipping = False
                                    For Each shopifyLine In shopifyOrder.ShippingLines
                                        If supplier.EnabledShippingCodes.Contains(shopifyLine.Code) Then
                                            enabledShipping = True
                                        End If
                                    Next
                                    If Not enabledShipping Then
                                        ' Skips the order without importing or tagging it. In tag
                                        ' mode it stays untagged and is fetched again on later
                                        ' runs.
                                        Continue For
                                    End If
                                End If
                                ' Any exception here, such as an unknown or inactive product,
                                ' lands in the Catch below and the order is not marked as done.
                                ImportOrder(ixrorioConnection, shopifyOrder, dicIxrorioProduct)
                                If supplier.DownloadedOrderTagEnable Then
                                    tags.Clear()
                                    ' Tags are split on the exact ", " separator Shopify uses, so
                                    ' "a, b" gives two tags before the download tag is appended.
                                    tags.AddRange(shopifyOrder.Tags.Split(New String() {", "}, StringSplitOptions.RemoveEmptyEntries))
                                    If Not tags.Contains(supplier.DownloadedOrderTag) Then
                                        tags.Add(supplier.DownloadedOrderTag)
                                        ' Writing the tag back is what keeps this order out of the
                                        ' next tag-mode download.
                                        shopifyApi.SetOrderTags(shopifyOrder.ID, String.Join(", ", tags.ToArray()))
                                    End If
                                End If

                                LogInfo("Imported shopify picking order. ShopifyOrderID=" & shopifyOrder.ID)

                            Catch exError As Exception
                                LogError(exError, "Shopify order failed to download. ShopifyOrderID=" & shopifyOrder.ID)
                                ' Only the first failure sets the mark, to one below that order.
                                ' Later successes cannot move it past that point because
                                ' blnOrderFailed now blocks advancing.
                                If Not blnOrderFailed Then nextOrderID = shopifyOrder.ID - 1
                                blnOrderFailed = True
                            End Try
                        End If
                    Next shopifyOrder

                    ixrorioConnection.Close()
                End Using
            End If
        Finally
            ' Runs even when the download throws, so a refreshed access token and the mark reached
            ' so far are still persisted.
            supplier.ShopifyAuthData = shopifyApi.ApiAccessTokenObject
            If Not supplier.DownloadedOrderTagEnable Then
                ' Only ID mode stores the mark; tag mode relies on the tags written to Shopify
                ' instead.
                supplier.LastOrderID = nextOrderID
            End If
            Settings.SaveSettings()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the pick header and items in memory first, so a bad line item throws before anything
    ''' is written.
    ''' </summary>
    Private Function ImportOrder(ByVal scIxrorioConnection As SqlConnection, ByVal soOrder As ShopifyOrder, ByVal dicProductsByCode As Dictionary(Of String, DbIxrorioProduct)) As DbIxrorioPosShopifyOrderPick
        Dim products As New List(Of DbIxrorioPosShopifyOrderPickItem)
        Dim dbOrderPick As New DbIxrorioPosShopifyOrderPick
        dbOrderPick.OrderPickCreated = soOrder.CreatedAt
        dbOrderPick.OrderPickDownloaded = DateTime.Now
        dbOrderPick.OrderPickShopifyID = soOrder.ID
        dbOrderPick.OrderPickShopifyOrderNo = soOrder.OrderNumber
        ' A missing billing address or missing field is stored as an empty string rather than
        ' null.
        dbOrderPick.OrderPickShopifyFirstName = If(soOrder.BillingAddress Is Nothing, String.Empty, If(soOrder.BillingAddress.FirstName, String.Empty))
        dbOrderPick.OrderPickShopifyLastName = If(soOrder.BillingAddress Is Nothing, String.Empty, If(soOrder.BillingAddress.LastName, String.Empty))
        dbOrderPick.OrderPickShopifyCompany = If(soOrder.BillingAddress Is Nothing, String.Empty, If(soOrder.BillingAddress.Company, String.Empty))
        dbOrderPick.OrderPickShopifyPhone = If(soOrder.BillingAddress Is Nothing, String.Empty, If(soOrder.BillingAddress.Phone, String.Empty))
        dbOrderPick.OrderPickShopifyEmail = If(soOrder.Email, String.Empty)
        dbOrderPick.OrderPickNotes = If(soOrder.Notes, String.Empty)
        dbOrderPick.OrderPickTotalIncTax = soOrder.TotalPriceInc
        dbOrderPick.OrderPickTotalTax = soOrder.TotalTax
        dbOrderPick.OrderPickShippingTotalIncTax = soOrder.ShippingTotalInc
        dbOrderPick.OrderPickShippingTotalTax = soOrder.ShippingTotalTax

        For Each soLineItem In soOrder.LineItems
            ' Determine product code, many stores don't use the field correctly.
            Dim ixrorioProductCode As String = If(String.IsNullOrEmpty(soLineItem.Code), ResolveProductPLU(soLineItem), soLineItem.Code)
            Dim ixrorioProduct As DbIxrorioProduct

            ' An unknown or inactive product rejects the whole order, not just the line, because
            ' the exception leaves ImportOrder.
            If Not dicProductsByCode.ContainsKey(ixrorioProductCode) Then
                Throw New ApplicationException(
                    String.Format("Product code ""{0}"" not found in database.", ixrorioProductCode))

            ElseIf Not dicProductsByCode(ixrorioProductCode).ProductActive Then
                Throw New ApplicationException(
                    String.Format("Product code ""{0}"" is not active.", ixrorioProductCode))

            Else
                ixrorioProduct = dicProductsByCode(ixrorioProductCode)
                Dim dbOrderPickItem As New DbIxrorioPosShopifyOrderPickItem

                dbOrderPickItem.OrderPickID = dbOrderPick.OrderPickID
                dbOrderPickItem.OrderPickItemShopifyID = soLineItem.ID
                dbOrderPickItem.ProductCode = ixrorioProduct.ProductCode
                dbOrderPickItem.OrderPickItemWeightBased = ixrorioProduct.ProductWeightBase
                ' Weight-based items store quantity 1 and put the amount in weight. With a fixed
                ' weight of 0.25 and Shopify quantity 4, weight is 1.0. Without a fixed weight
                ' above 0.005, quantity 3 gives weight 3.
                If ixrorioProduct.ProductWeightBase Then
                    dbOrderPickItem.OrderPickItemQuantity = 1
                    dbOrderPickItem.OrderPickItemWeight = CDec(If(ixrorioProduct.ProductFixWeight.HasValue AndAlso ixrorioProduct.ProductFixWeight.Value > 0.005, ixrorioProduct.ProductFixWeight.Value, 1)) * soLineItem.Quantity
                Else
                    ' Count-based items keep the Shopify quantity. Their weight is the product's
                    ' fixed weight when above 0.005, or 0.
                    dbOrderPickItem.OrderPickItemQuantity = soLineItem.Quantity
                    dbOrderPickItem.OrderPickItemWeight = If(ixrorioProduct.ProductFixWeight.HasValue AndAlso ixrorioProduct.ProductFixWeight.Value > 0.005, ixrorioProduct.ProductFixWeight.Value, 0@)
                End If
                dbOrderPickItem.OrderPickItemNotes = soLineItem.ProductName
                dbOrderPickItem.OrderPickItemTaxable = soLineItem.Taxable
                dbOrderPickItem.OrderPickItemUnitPriceIncTax = soLineItem.UnitPriceInc
                dbOrderPickItem.OrderPickItemUnitPriceTax = soLineItem.UnitPriceTax

                products.Add(dbOrderPickItem)
            End If
        Next soLineItem

        ' The header and all items commit together or are rolled back together, so a partial order
        ' is never left in the database.
        Using scIxrorioTransaction = scIxrorioConnection.BeginTransaction
            Try
                dbOrderPick.Save(scIxrorioConnection, scIxrorioTransaction)
                DbIxrorioPosShopifyOrderPickItem.Save(products, scIxrorioConnection, scIxrorioTransaction)

                scIxrorioTransaction.Commit()

            Catch
                scIxrorioTransaction.Rollback()
                ' Rethrowing lets DoTask log the failure and hold the high-water mark below this
                ' order.
                Throw
            End Try
        End Using

        Return dbOrderPick
    End Function

    Private Function ResolveProductPLU(soliItem As ShopifyOrderLineItem) As String
        Return String.Empty
    End Function

End Class
