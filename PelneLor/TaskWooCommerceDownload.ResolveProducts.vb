' Turns a WooCommerce order's line items into SMS order lines keyed by PLU, checking each against
' the SMS Product table on the caller's connection and transaction. It first loads every distinct
' WooCommerce product used by the order. It then spreads each bundle's ex-tax total over its child
' lines. Next it resolves each non-bundle line to a PLU through ResolveOrderLine and reads the
' matching active product row to work out unit prices, quantity, item type and a templated note.
' Lines for the same PLU are merged, and then a freight line (by product ID, else by PLU) and, for
' deposit-only orders, a negative deposit line are added. Each problem is appended to the shared
' failures list and work continues, so all of an order's failures are gathered, but any failure
' makes the method return Nothing instead of a list.
Imports Valtatia.WooCommerce
Imports Valtatia.Logging
Imports Valtatia.Data
Imports PelneLor.clsTaskProgress
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Web
Imports Valtatia.EmailTemplate
Imports Valtatia.SMSWebOrders.API

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

#Region "Order processing"

    ''' <summary>
    ''' Returns the order's SMS lines, or Nothing when any failure was recorded, in which case the
    ''' caller must read failures for the reasons. All SQL runs through smsConn and smsTrans, which
    ''' the caller owns and must have open.
    ''' </summary>
    Private Async Function GetOrderProductsAsync(supplier As WooCommerceSupplier, order As WooCommerceOrder, wooData As WooDataCache, failures As List(Of FailureEntry), smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of List(Of OrderLineItem))

        Dim sql As String
        ' Keyed by SMS PLU code, so several WooCommerce lines that resolve to the same PLU
        ' collapse into one SMS line.
        Dim result As New Dictionary(Of String, OrderLineItem)
        ' Cleared by any recorded failure; processing carries on so later failures are also
        ' listed, and only the final check turns it into a Nothing result.
        Dim success As Boolean = True
        Dim wooProducts As New List(Of WooCommerceProduct)

        ' Fetch the WooCommerce product of every line

        Dim microProducts = New List(Of Integer)
        ' microProducts holds product IDs already fetched, so each distinct product is requested
        ' from wooData once; a product that was not found is not added, so a later line with that
        ' ID fetches again and records another failure.
        For Each wooLine In order.LineItems

            If microProducts.Contains(wooLine.ProductID) Then
                Continue For
            End If

            Dim prd As WooCommerceProduct = Await wooData.GetProductAsync(wooLine.ProductID)

            If prd Is Nothing Then
                failures.Add(New FailureEntry($"WooCommerce product ID {wooLine.ProductID} not found", Nothing, order, wooLine, Nothing, Nothing))
                success = False
            Else
                wooProducts.Add(prd)
                microProducts.Add(wooLine.ProductID)
            End If

        Next

        ' Stops before any SMS query when a product is missing, since the bundle and pricing steps
        ' below read prices and types from these products.
        If (success = False) Then
            Return Nothing
        End If

        ' Products by WooCommerce product ID and order lines by line ID; the dedupe above leaves
        ' one product per key, so FirstOrDefault picks the only entry.
        Dim wtProductsLookup = wooProducts.ToLookup(Function(x) x.ID)
        Dim orderLinesLookup = order.LineItems.ToLookup(Function(x) x.ID)

        ' Find bundle products and apportion the bundle's total across each item within it
        For Each wooLine In order.LineItems

            Dim prd As WooCommerceProduct = wtProductsLookup(wooLine.ProductID).FirstOrDefault

            ' Only lines whose product type is "bundle" act as parents; their
            ' BundledOrderLineItemIDs name child lines in this same order, and an ID that matches
            ' no line is skipped in both passes.
            If prd IsNot Nothing AndAlso prd.Type = "bundle" Then
                ' wtsum is the catalogue value of the bundle's contents, the sum of each child's
                ' quantity times its product's current price, and is the denominator of each
                ' child's share.
                Dim wtsum As Decimal = 0D

                For Each bdlId In wooLine.BundledOrderLineItemIDs
                    Dim ln = orderLinesLookup(bdlId).FirstOrDefault
                    If ln IsNot Nothing Then
                        Dim cprod = wtProductsLookup(ln.ProductID).FirstOrDefault
                        wtsum += ln.Quantity * cprod.Price
                    End If
                Next

                ' Counts down what is left of the bundle total so that the last child takes the
                ' remainder and the shares add up exactly to the bundle's LineTotalEx despite
                ' rounding.
                Dim re_linetotal = wooLine.LineTotalEx

                For Each bdlId In wooLine.BundledOrderLineItemIDs
                    Dim ln = orderLinesLookup(bdlId).FirstOrDefault
                    If ln IsNot Nothing Then
                        Dim cprod = wtProductsLookup(ln.ProductID).FirstOrDefault

                        ' The child's share of the bundle's ex-tax total, in proportion to its
                        ' catalogue value, rounded to cents. Example: total 30.00 with child A 2 ×
                        ' 5.00 and child B 1 × 20.00 gives wtsum 30, so A gets 30 × 10/30 = 10.00.
                        Dim li = Math.Round((wooLine.LineTotalEx * ((ln.Quantity * cprod.Price) / wtsum)), 2)

                        ' Example with rounding: total 10.00 over three children each 1 × 1.00
                        ' (wtsum 3). The first two get 3.33 each, leaving 3.34, which the last
                        ' child takes instead of its own rounded 3.33.
                        If bdlId = wooLine.BundledOrderLineItemIDs.Last Then li = re_linetotal

                        ' The share is added to the child's existing ex-tax total rather than
                        ' replacing it. The pricing loop below reads LineTotalEx, so this pass has
                        ' to run first; only the ex-tax total is changed here.
                        ln.LineTotalEx += li

                        re_linetotal -= li


                    End If
                Next
            End If
        Next


        Dim ordProductQuery As String = "SELECT [ProductPLUCode], [ProductWeightBased], [ProductCost], [ProductTax], [ProductTypeOrder] FROM [Product] " &
                                        "WHERE [ProductPLUCode] = @ProductPLUCode AND [ProductInactive] = 0"

        ' One command is prepared once and re-executed per line with a new parameter value.
        ' Because it is enlisted in the caller's transaction, its reads see that transaction's own
        ' uncommitted work.
        Using ordProductCmd As New SqlCommand(ordProductQuery, smsConn, smsTrans)

            ordProductCmd.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar)

            Dim wtProd As WooCommerceProduct

            For Each wooLine In order.LineItems

                wtProd = wtProductsLookup(wooLine.ProductID).FirstOrDefault

                If wtProd Is Nothing Then
                    failures.Add(New FailureEntry($"WooCommerce product ID {wooLine.ProductID} not found", Nothing, order, wooLine, Nothing, Nothing))
                    success = False
                    Continue For
                End If

                ' Bundles are not carried into SMS itself. Their already ex-tax amount has been
                ' apportioned across their constituent items above, so they don't need to be
                ' resolved to a PLU here.
                If wtProd.Type = "bundle" Then Continue For

                ' The resolved result supplies the PLU, an optional weight, and the product and
                ' variation used in failure entries; Nothing skips the line and clears success.
                Dim resolvedLine = Await (ResolveOrderLine(supplier, wooLine, order, wooData, failures))
                If resolvedLine Is Nothing Then
                    success = False
                    Continue For
                End If

                ordProductCmd.Parameters("@ProductPLUCode").Value = resolvedLine.Plu


                ' Execute query
                Using ordProductReader As SqlDataReader = Await ordProductCmd.ExecuteReaderAsync()

                    Try

                        ' No row means the PLU is unknown to SMS or belongs to an inactive
                        ' product, since the query filters on ProductInactive = 0.
                        If (Await ordProductReader.ReadAsync()) Then

                            ' Process the record
                            Dim unitPriceEx As Decimal = wooLine.LineTotalEx
                            Dim unitPriceInc As Decimal = wooLine.LineTotalInc
                            Dim pricedTax As Boolean

                            ' Tax status comes from the WooCommerce amounts when the line has a
                            ' price: the line is taxed if ex and inc differ. A zero-priced line
                            ' gives no evidence, so the SMS product's ProductTax flag decides.
                            If unitPriceEx <> 0 Then
                                pricedTax = (unitPriceEx <> unitPriceInc)
                            Else
                                pricedTax = ordProductReader("ProductTax")
                            End If

                            ' Extract the price from line metadata
                            ' This makes the assumption the variance price will all be either price inc or price ex!
                            If supplier.LinePriceIncludesVariance Then
                                ' Looks up the variance by display key first, then by raw key;
                                ' whichever is found is read as a string below.
                                Dim varItem As Object = (From m In wooLine.MetaData Where m.DisplayKey = "Weight Variance").Select(Function(m) m.DisplayValue).FirstOrDefault
                                If varItem Is Nothing Then
                                    varItem = (From m In wooLine.MetaData Where m.Key = "Weight Variance").Select(Function(m) m.Value).FirstOrDefault
                                End If

                                Dim varTotal As String = CType(varItem, String)

                                If Not varTotal Is Nothing Then
                                    ' The value may carry HTML entities, so it is decoded before
                                    ' parsing.
                                    varTotal = HttpUtility.HtmlDecode(varTotal)
                                    Dim val As Decimal
                                    ' NumberStyles.Currency accepts a currency symbol, group
                                    ' separators and parentheses, and a Nothing provider means the
                                    ' current culture's format. An unparseable value leaves both
                                    ' prices unchanged.
                                    If Decimal.TryParse(varTotal, NumberStyles.Currency, Nothing, val) Then
                                        ' On a taxed line the variance is treated as
                                        ' tax-inclusive, so only its ex-tax part comes off the ex
                                        ' price. Example: TaxRate 0.15 and variance 2.30 lower ex
                                        ' by 2.00 and inc by 2.30; on an untaxed line both drop by
                                        ' 2.30.
                                        unitPriceEx -= If(pricedTax, val / (1 + supplier.TaxRate), val)
                                        unitPriceInc -= val
                                    End If
                                End If
                            End If

                            ' Convert line total to unit price
                            unitPriceEx /= wooLine.Quantity
                            ' Both line totals become per-item prices by dividing by the
                            ' WooCommerce quantity before any weight conversion of qty, so they
                            ' stay prices per item, not per kilogram.
                            unitPriceInc /= wooLine.Quantity

                            Dim qty = wooLine.Quantity

                            ' Convert qty to number of weight units if required
                            Dim wtKg As Decimal?
                            ' Quantity is turned into kilograms only when the supplier uses weight
                            ' as quantity, the SMS product is weight-based and the resolved line
                            ' has a weight. Units other than Gram and Kilo match no Case and set
                            ' nothing here.
                            If supplier.WooFreightWeightUseAsQuantity AndAlso ordProductReader("ProductWeightBased") AndAlso resolvedLine.Weight.HasValue Then

                                Select Case supplier.WooFreightWeightUnit
                                    Case WeightUnit.Gram
                                        wtKg = (resolvedLine.Weight.Value / 1000)
                                    Case WeightUnit.Kilo
                                        wtKg = resolvedLine.Weight.Value
                                End Select

                            Else
                                wtKg = Nothing
                            End If

                            If wtKg.HasValue Then
                                ' Example: quantity 3 and a weight of 500 with the Gram unit give
                                ' wtKg 0.5 and qty 1.5.
                                qty *= wtKg.Value
                            End If

                            ' Item type
                            Dim itemType As String = If(Not String.IsNullOrEmpty(supplier.ItemTypeOverride), supplier.ItemTypeOverride, CStr(ordProductReader("ProductTypeOrder")))

                            ' Standard line item tags
                            Dim lineTags = CreateTaggedStringResolver(supplier, order)
                            ' These tags feed SmsOrderLineNoteTemplate only when a new SMS line is
                            ' created, so a merged PLU keeps the note built from its first
                            ' WooCommerce line.
                            If Not wooLine Is Nothing Then
                                lineTags("WooLine") = wooLine
                            End If
                            If Not resolvedLine.Product Is Nothing Then
                                lineTags("WooProduct") = resolvedLine.Product
                            End If

                            ' Meta notes
                            If Not String.IsNullOrEmpty(supplier.OrderLineItemMetaNotesField) Then
                                ' A missing meta value becomes an empty string so the tag still
                                ' resolves in the template.
                                lineTags("MetaNotes") = If(wooLine.MetaDataValue(supplier.OrderLineItemMetaNotesField), String.Empty)
                            End If

                            ' Weight
                            If wtKg.HasValue Then lineTags("WooLineWeightKg") = wtKg.Value

                            ' The per-item prices after variance removal and the final, possibly
                            ' weight-converted, quantity are exposed to the note template.
                            lineTags("WooLineUnitEx") = unitPriceEx
                            lineTags("WooLineUnitInc") = unitPriceInc
                            lineTags("WooLineQty") = qty

                            ' List item  
                            If result.ContainsKey(ordProductReader("ProductPLUCode")) Then
                                ' If the same product is already listed, add its quantity to the existing entry
                                ' This can occur when there are multiple line items for the same SKU in WooCommerce
                                result(ordProductReader("ProductPLUCode")).Quantity += qty
                            Else
                                ' Product not yet in list, so add it
                                result.Add(ordProductReader("ProductPLUCode"), New OrderLineItem(wooLine.ID,
                                                                                                 ordProductReader("ProductPLUCode"),
                                                                                                 itemType,
                                                                                                 pricedTax,
                                                                                                 unitPriceEx,
                                                                                                 unitPriceInc,
                                                                                                 qty,
                                                                                                 ordProductReader("ProductWeightBased"),
                                                                                                 ordProductReader("ProductCost"),
                                                                                                 lineTags.ResolveTags(supplier.SmsOrderLineNoteTemplate),
                                                                                                 OrderLineItemTypeEnum.Product))
                            End If

                            ' Merging above only adds quantity; unit prices, tax flag, item type
                            ' and note stay those of the PLU's first line. Each WooCommerce line
                            ' still adds its own pack detail: the kilogram text when weight was
                            ' used (formatted with the current culture), else empty, with the
                            ' line's original item count.
                            Dim PackDetails = If(wtKg.HasValue, String.Format("{0}KG", wtKg.Value), String.Empty)
                            result(ordProductReader("ProductPLUCode")).PackDetails.Add(New OrderLineItemPackDetails(PackDetails, wooLine.Quantity))

                        Else
                            ' Records the resolved PLU and the WooCommerce product and variation
                            ' so the failure can be traced back to its source line.
                            failures.Add(New FailureEntry("Product PLU code not found in SMS", resolvedLine.Plu, order, wooLine, resolvedLine.Product, resolvedLine.Variation))
                            success = False
                        End If

                    Finally
                        ' close reader
                        ordProductReader.Close()
                    End Try

                End Using

            Next

        End Using

        ' Stays False unless the freight-by-ID block finds its product, which lets the PLU-based
        ' freight block below act as a fallback.
        Dim freightProductSuccess As Boolean

        ' Add the freight line
        If order.ShippingInc > 0 AndAlso supplier.SMSFreightProductID > 0 Then
            ' Freight is added only for orders with shipping, first through the configured SMS
            ' product ID.
            sql = "SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
            "FROM [Product] WHERE [ProductID] = @ProductID " &
            "AND [ProductInactive] = 0"

            Using ordProductCmd As New SqlCommand(sql, smsConn, smsTrans)

                ordProductCmd.Parameters.Add("@ProductID", SqlDbType.Int).Value = supplier.SMSFreightProductID

                ' Execute query
                Using ordProductReader As SqlDataReader = Await ordProductCmd.ExecuteReaderAsync()

                    Try

                        If (Await ordProductReader.ReadAsync()) Then

                            ' Process the record
                            Dim unitPriceEx As Decimal = order.ShippingEx
                            Dim unitPriceInc As Decimal = order.ShippingInc
                            Dim pricedTax As Boolean

                            ' Same tax rule as for product lines, applied to the shipping amounts.
                            If unitPriceEx <> 0 Then
                                pricedTax = (unitPriceEx <> unitPriceInc)
                            Else
                                pricedTax = ordProductReader("ProductTax")
                            End If

                            ' Item type
                            Dim itemType As String = If(Not String.IsNullOrEmpty(supplier.ItemTypeOverride), supplier.ItemTypeOverride, CStr(ordProductReader("ProductTypeOrder")))

                            ' Freight is added as its own line when its PLU is not already a
                            ' line in this order. It carries line ID -1, quantity 1 and the whole
                            ' shipping amount as its unit price.
                            If Not result.ContainsKey(ordProductReader("ProductPLUCode")) Then
                                ' add the unique freight item
                                result.Add(ordProductReader("ProductPLUCode"), New OrderLineItem(-1,
                                                                                                 ordProductReader("ProductPLUCode"),
                                                                                                 itemType,
                                                                                                 pricedTax,
                                                                                                 unitPriceEx,
                                                                                                 unitPriceInc,
                                                                                                 1,
                                                                                                 False,
                                                                                                 0,
                                                                                                 "Freight, do not pick",
                                                                                                 OrderLineItemTypeEnum.Freight))
                            Else
                                ' The shipping amount is summed into the line that already holds
                                ' the freight PLU, whose quantity stays.
                                Dim freightLine = result(ordProductReader("ProductPLUCode"))
                                ' Dividing by the existing quantity makes the line's total grow by
                                ' exactly the shipping amount. Example: quantity 2 at 5.00 ex with
                                ' 10.00 ex shipping becomes 2 at 10.00, a total of 20.00.
                                freightLine.UnitPriceEx += unitPriceEx / freightLine.Quantity
                                freightLine.UnitPriceInc += unitPriceInc / freightLine.Quantity
                            End If

                            ' Set also when the PLU was already present and the shipping was
                            ' summed into it, which still skips the PLU lookup below.
                            freightProductSuccess = True
                        Else
                            ' Clearing success here makes the whole order fail; the PLU block
                            ' below still runs and can record its own failure.
                            failures.Add(New FailureEntry($"Freight ProductID {supplier.SMSFreightProductID} not found in SMS", Nothing, order, Nothing, Nothing, Nothing))
                            success = False
                        End If

                    Finally
                        ' close reader
                        ordProductReader.Close()
                    End Try

                End Using

            End Using
        End If

        ' Add the depot/freight line
        If order.ShippingInc > 0 AndAlso Not freightProductSuccess AndAlso Not String.IsNullOrEmpty(supplier.SMSFreightProductPLU) Then
            ' Fallback freight lookup by the configured PLU, used when no freight product ID is
            ' set or its lookup found no row; it follows the same rules as the ID-based block.
            sql = "SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
            "FROM [Product] WHERE [ProductPLUCode] = @ProductPLUCode " &
            "AND [ProductInactive] = 0"

            Using ordProductCmd As New SqlCommand(sql, smsConn, smsTrans)

                ordProductCmd.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar).Value = supplier.SMSFreightProductPLU

                ' Execute query
                Using ordProductReader As SqlDataReader = Await ordProductCmd.ExecuteReaderAsync()

                    Try

                        If (Await ordProductReader.ReadAsync()) Then

                            ' Process the record
                            Dim unitPriceEx As Decimal = order.ShippingEx
                            Dim unitPriceInc As Decimal = order.ShippingInc
                            Dim pricedTax As Boolean

                            If unitPriceEx <> 0 Then
                                pricedTax = (unitPriceEx <> unitPriceInc)
                            Else
                                pricedTax = ordProductReader("ProductTax")
                            End If

                            ' Item type
                            Dim itemType As String = If(Not String.IsNullOrEmpty(supplier.ItemTypeOverride), supplier.ItemTypeOverride, CStr(ordProductReader("ProductTypeOrder")))

                            If Not result.ContainsKey(ordProductReader("ProductPLUCode")) Then
                                ' add the unique freight item
                                result.Add(ordProductReader("ProductPLUCode"), New OrderLineItem(-1,
                                                                                                 ordProductReader("ProductPLUCode"),
                                                                                                 itemType,
                                                                                                 pricedTax,
                                                                                                 unitPriceEx,
                                                                                                 unitPriceInc,
                                                                                                 1,
                                                                                                 False,
                                                                                                 0,
                                                                                                 "Freight, do not pick",
                                                                                                 OrderLineItemTypeEnum.Freight))
                            Else
                                ' The shipping amount is summed into the line that already holds
                                ' the freight PLU, whose quantity stays.
                                Dim freightLine = result(ordProductReader("ProductPLUCode"))
                                ' Same per-quantity spread as the ID-based block, so the line
                                ' total rises by exactly the shipping amount.
                                freightLine.UnitPriceEx += unitPriceEx / freightLine.Quantity
                                freightLine.UnitPriceInc += unitPriceInc / freightLine.Quantity
                            End If

                        Else
                            failures.Add(New FailureEntry("Freight product not found in SMS", supplier.SMSFreightProductPLU, order, Nothing,
                                                            Nothing, Nothing))
                            success = False
                        End If

                    Finally
                        ' close reader
                        ordProductReader.Close()
                    End Try

                End Using

            End Using
        End If

        ' If this is a deposit-only order then add the deposit line
        If supplier.OrderMode = WooCommerceOrderMode.DepositOnly AndAlso order.TotalInc > 0 AndAlso Not String.IsNullOrEmpty(supplier.SMSDepositProductPLU) Then

            ' The deposit line is added only for deposit-only orders with a positive total and a
            ' configured deposit PLU.
            sql = "SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
            "FROM [Product] WHERE [ProductPLUCode] = @ProductPLUCode " &
            "AND [ProductInactive] = 0"

            Using ordProductCmd As New SqlCommand(sql, smsConn, smsTrans)

                ordProductCmd.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar).Value = supplier.SMSDepositProductPLU

                ' Execute query
                Using ordProductReader As SqlDataReader = Await ordProductCmd.ExecuteReaderAsync()

                    Try

                        ' A new deposit line gets quantity -1, so a 50.00 deposit yields a line
                        ' worth -1 × 50.00 = -50.00 in the SMS order.
                        If (Await ordProductReader.ReadAsync()) Then

                            ' Process the record
                            Dim unitPriceEx As Decimal
                            Dim unitPriceInc As Decimal

                            Dim dpDE As Decimal
                            ' The deposit amount comes from the order metadata field the supplier
                            ' names, parsed with the current culture and default number styles;
                            ' when the field is absent or unparseable, the whole tax-inclusive
                            ' order total is used.
                            If order.MetaDataValue(supplier.OrderMetaDepositPaid) IsNot Nothing AndAlso Decimal.TryParse(CType(order.MetaDataValue(supplier.OrderMetaDepositPaid), String), dpDE) Then
                                ' Ex and inc get the same amount and the line is created with
                                ' pricedTax False, so no tax is split out of the deposit.
                                unitPriceEx = dpDE
                                unitPriceInc = dpDE
                            Else
                                unitPriceEx = order.TotalInc
                                unitPriceInc = order.TotalInc
                            End If

                            ' Item type
                            Dim itemType As String = If(Not String.IsNullOrEmpty(supplier.ItemTypeOverride), supplier.ItemTypeOverride, CStr(ordProductReader("ProductTypeOrder")))

                            ' An existing entry for the deposit PLU loses one from its quantity
                            ' instead of getting a separate line; its unit price is left as it
                            ' was.
                            If result.ContainsKey(ordProductReader("ProductPLUCode")) Then
                                ' If the same product is already listed, remove the standard single deposit quantity from the order
                                ' This can occur when there are multiple line items for the same SKU in WooCommerce
                                result(ordProductReader("ProductPLUCode")).Quantity -= 1D
                            Else

                                ' add the unique deposit item
                                result.Add(ordProductReader("ProductPLUCode"), New OrderLineItem(-1,
                                                                                                 ordProductReader("ProductPLUCode"),
                                                                                                 itemType,
                                                                                                 False,
                                                                                                 unitPriceEx,
                                                                                                 unitPriceInc,
                                                                                                 -1,
                                                                                                 False,
                                                                                                 0,
                                                                                                 "Deposit, do not pick",
                                                                                                 OrderLineItemTypeEnum.Deposit))
                            End If

                        Else
                            failures.Add(New FailureEntry("Deposit product not found in SMS", supplier.SMSDepositProductPLU, order, Nothing,
                                                            Nothing, Nothing))
                            success = False
                        End If

                    Finally
                        ' close reader
                        ordProductReader.Close()
                    End Try

                End Using

            End Using

        End If

        ' Only a run with no recorded failures returns lines; the list holds one entry per
        ' distinct PLU, including any freight and deposit lines.
        If success = True Then
            Return result.Values.ToList

        Else
            ' A partial list is never returned; the caller gets Nothing and finds the reasons in
            ' failures.
            Return Nothing
        End If

    End Function

#End Region

End Class
