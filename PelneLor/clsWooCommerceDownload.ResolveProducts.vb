Imports System.Data.SqlClient
Imports Valtatia.WooCommerce
Imports Valtatia.Logging

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase

#Region "Product resolution"

    ''' <summary>
    ''' Builds one local line per PLU from the WooCommerce order, then adds freight and deposit
    ''' lines. Every unmatched item is appended to failures, and the whole result is then Nothing
    ''' rather than a partial list.
    ''' </summary>
    Private Async Function GetOrderProductsAsync(
        ByVal supplier As WooCommerceSupplier,
        ByVal order As WooCommerceOrder,
        ByVal wooData As WooDataCache,
        ByVal failures As List(Of FailureEntry),
        ByVal smsConn As SqlConnection,
        ByVal smsTrans As SqlTransaction) As Task(Of List(Of OrderLineItem))

        ' Keyed by PLU so several WooCommerce lines for one product merge into one local line.
        Dim orderItems As New Dictionary(Of String, OrderLineItem)

        '' Look up SMS product - A warning was already issued at the supplier field mapping stage
        '' Convert to PLU for SMS lookup
        '' Available fields in SMS for product lookup are PLU and Name only so we'll use PLU
        Dim allProductsMatched As Boolean = True
        Using cmdLookupProduct As New SqlCommand("SELECT [ProductPLUCode], [ProductWeightBased], [ProductCost], [ProductTax], [ProductTypeOrder] " &
                           "FROM [Product] " &
                           "WHERE [ProductPLUCode] = @ProductPLUCode AND [ProductInactive] = 0", smsConn, smsTrans)

            ' One parameter serves every lookup in the loop. Only its value changes per line.
            cmdLookupProduct.Parameters.Add("@ProductPLUCode", SqlDbType.VarChar)

            For Each product As WooCommerceOrderLineItem In order.LineItems
                '' Lookup WooCommerce product to see if it's a bundle item
                Dim wooProduct As WooCommerceProduct = Await wooData.GetProductAsync(product.ProductID)
                ' A missing WooCommerce product fails the whole order, but the loop continues so
                ' every failure is collected.
                If wooProduct Is Nothing Then
                    '' Log a failure for the order
                    failures.Add(New FailureEntry(String.Format("WooCommerce product ID {0} not found", product.ProductID), Nothing, order, product, Nothing, Nothing))

                    allProductsMatched = False
                    Continue For
                ElseIf wooProduct.Type = "bundle" Then
                    '' Bundles items are child products
                    Continue For

                Else
                    ' A Nothing result fails the order, and no failure entry is added at this
                    ' point.
                    Dim wooResolvedProduct As ResolvedLineItem = Await ResolveOrderLine(supplier, product, order, wooData, failures)
                    If wooResolvedProduct Is Nothing Then
                        allProductsMatched = False
                        Continue For
                    End If

                    cmdLookupProduct.Parameters("@ProductPLUCode").Value = wooResolvedProduct.Plu
                    ' The reader is closed in Finally so the connection is free for the next
                    ' command on the same transaction.
                    Using rdr As SqlDataReader = Await cmdLookupProduct.ExecuteReaderAsync
                        Try
                            If Await rdr.ReadAsync Then
                                Dim bSupplierPriceIncludesTax As Boolean
                                Dim prodUnitPriceEx As Decimal = product.LineTotalEx
                                Dim prodUnitPriceInc As Decimal = product.LineTotalInc
                                '' Correct the unit price if required (price including tax was specified)
                                If prodUnitPriceEx <> Decimal.Zero Then
                                    ' A nonzero ex-tax total that differs from the inc-tax total
                                    ' marks the price as tax-inclusive. A zero ex-tax total gives
                                    ' no such signal, so the product's tax flag decides instead.
                                    bSupplierPriceIncludesTax = (prodUnitPriceEx <> prodUnitPriceInc)

                                Else
                                    '' Supplier price includes tax if product tax flag is set
                                    bSupplierPriceIncludesTax = rdr("ProductTax")
                                End If

                                '' If the supplier price includes variance, subtract it from the unit price so we just have the base price
                                If supplier.LinePriceIncludesVariance Then
                                    ' The display key is tried before the raw key. Either match
                                    ' supplies the variance.
                                    Dim metaData As Object = product.MetaData.Where(Function(m) _
                                            m.DisplayKey = "Weight Variance").Select(Function(m) m.DisplayValue).FirstOrDefault
                                    If metaData Is Nothing Then
                                        metaData = product.MetaData.Where(Function(m) _
                                            m.Key = "Weight Variance").Select(Function(m) m.Value).FirstOrDefault
                                    End If

                                    Dim strWeightVariance As String = metaData
                                    If strWeightVariance IsNot Nothing Then
                                        strWeightVariance = System.Web.HttpUtility.HtmlDecode(strWeightVariance)
                                        Dim weightVariance As Decimal
                                        ' HtmlDecode runs first so entity-encoded characters in
                                        ' the value become plain text. Currency style with no
                                        ' provider parses under the current culture. A value that
                                        ' fails to parse leaves the prices unchanged.
                                        If Decimal.TryParse(strWeightVariance, Globalization.NumberStyles.Currency, Nothing, weightVariance) Then
                                            ' TaxRate is used as a fraction, so with TaxRate 0.1
                                            ' and a tax-inclusive variance of 5.50 the ex-tax
                                            ' total drops by 5.00 and the inc-tax total by 5.50.
                                            ' This happens on line totals, before the division by
                                            ' quantity.
                                            prodUnitPriceEx -= If(bSupplierPriceIncludesTax, weightVariance / (1 + supplier.TaxRate), weightVariance)
                                            prodUnitPriceInc -= weightVariance
                                        End If

                                    End If
                                End If

                                '' Convert line price to unit price
                                prodUnitPriceEx = prodUnitPriceEx / product.Quantity
                                prodUnitPriceInc = prodUnitPriceInc / product.Quantity

                                Dim prodQuantity As Decimal = product.Quantity

                                Dim prodTypeOrder As String
                                ' A nonempty override replaces the product's type for every line,
                                ' including freight and deposit.
                                If Not String.IsNullOrEmpty(supplier.ItemTypeOverride) Then
                                    '' If an ItemTypeOverride has been specified, always use that
                                    prodTypeOrder = supplier.ItemTypeOverride
                                Else
                                    prodTypeOrder = rdr("ProductTypeOrder")
                                End If

                                '' If quantity is to be substituted with weight (fresh meat), assign the weight
                                If supplier.WooFreightWeightUseAsQuantity AndAlso rdr("ProductWeightBased") AndAlso
                                        wooResolvedProduct.Weight.HasValue Then

                                    '' If the combination variation isn't in kgs, convert it
                                    Select Case supplier.WooFreightWeightUnit
                                        Case WeightUnit.Gram
                                            ' Quantity becomes kilograms. Quantity 2 at 500 g
                                            ' gives 1.0. Any other unit leaves the quantity as the
                                            ' item count.
                                            prodQuantity *= wooResolvedProduct.Weight.Value / 1000
                                        Case WeightUnit.Kilo
                                            prodQuantity *= wooResolvedProduct.Weight.Value
                                    End Select

                                End If

                                Dim prodNotes As String
                                If Not String.IsNullOrEmpty(supplier.OrderLineItemMetaNotesField) Then
                                    ' A missing meta value gives empty notes rather than Nothing.
                                    prodNotes = If(product.MetaDataValue(supplier.OrderLineItemMetaNotesField), String.Empty)
                                Else
                                    prodNotes = String.Empty
                                End If

                                ' A later line with the same PLU only adds to the quantity. Unit
                                ' price, notes, type and tax flag stay as taken from the first
                                ' line.
                                If orderItems.ContainsKey(rdr("ProductPLUCode")) Then
                                    orderItems(rdr("ProductPLUCode")).Quantity += prodQuantity

                                Else
                                    orderItems.Add(rdr("ProductPLUCode"), New OrderLineItem(rdr("ProductPLUCode"), prodTypeOrder,
                                        bSupplierPriceIncludesTax, prodUnitPriceEx, prodUnitPriceInc, prodQuantity,
                                        rdr("ProductWeightBased"), rdr("ProductCost"), prodNotes,
                                        OrderLineItemTypeEnum.Product))

                                End If

                            Else
                                ' Records the PLU that failed together with the WooCommerce
                                ' product and variation for reporting.
                                failures.Add(New FailureEntry("Product PLU code not found in SMS", wooResolvedProduct.Plu, order, product, wooResolvedProduct.Product, wooResolvedProduct.Variation))

                                allProductsMatched = False
                            End If
                        Finally
                            rdr.Close()
                        End Try
                    End Using
                End If
            Next

        End Using

        '' Look up SMS freight product (freight not taxable)
        '' We don't validate that the freight line is positive
        '' 4.0 v may not always charge us for delivery if the required weight order has been met
        '' Check shipping amount. Negative amounts indicate credit and will not be processed.
        Dim bFreightLookedUp As Boolean = False
        ' Freight is added only for a positive shipping charge. A zero or negative charge adds no
        ' line and no failure.
        If order.ShippingInc > Decimal.Zero AndAlso supplier.SMSFreightProductID > 0 Then
            Using cmdLookupFreight As New SqlCommand("SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
                           "FROM [Product] " &
                           "WHERE [ProductID] = @ProductID AND [ProductInactive] = 0", smsConn, smsTrans)

                cmdLookupFreight.Parameters.Add("@ProductID", SqlDbType.Int).Value = supplier.SMSFreightProductID
                Using rdr As SqlDataReader = Await cmdLookupFreight.ExecuteReaderAsync
                    Try
                        If Await rdr.ReadAsync Then
                            Dim bSupplierPriceIncludesTax As Boolean
                            Dim prodUnitPriceEx As Decimal = order.ShippingEx
                            Dim prodUnitPriceInc As Decimal = order.ShippingInc
                            If prodUnitPriceEx <> Decimal.Zero Then
                                bSupplierPriceIncludesTax = (prodUnitPriceEx <> prodUnitPriceInc)

                            Else
                                '' Supplier price includes tax if product tax flag is set
                                bSupplierPriceIncludesTax = rdr("ProductTax")
                            End If

                            Dim prodTypeOrder As String
                            If Not String.IsNullOrEmpty(supplier.ItemTypeOverride) Then
                                '' If an ItemTypeOverride has been specified, always use that
                                prodTypeOrder = supplier.ItemTypeOverride
                            Else
                                prodTypeOrder = rdr("ProductTypeOrder")
                            End If

                            '' because there can be a freight fixed charge and a quantity charge( Freight product  are setup this way)
                            '' To keep things simple we will first see if the order already contains a line item for this product plu and if so, sum them else add a new line item
                            '' HACK! This list needs to be sorted by line item type, otherwise product quantity will be wrong
                            If Not orderItems.ContainsKey(CStr(rdr("ProductPLUCode"))) Then
                                orderItems.Add(rdr("ProductPLUCode"), New OrderLineItem(rdr("ProductPLUCode"), prodTypeOrder,
                                            bSupplierPriceIncludesTax, prodUnitPriceEx, prodUnitPriceInc, Decimal.One,
                                            False, Decimal.Zero, "Freight, do not pick", OrderLineItemTypeEnum.Freight))
                            Else
                                ' If a product line already holds this PLU, the shipping amount
                                ' is summed into it and its quantity stays.
                                Dim oliFreight = orderItems(rdr("ProductPLUCode"))
                                oliFreight.UnitPriceEx += prodUnitPriceEx / oliFreight.Quantity
                                oliFreight.UnitPriceInc += prodUnitPriceInc / oliFreight.Quantity
                            End If
                            ' Set only when the lookup by ID finds the product, which is what
                            ' suppresses the PLU fallback.
                            bFreightLookedUp = True
                        Else
                            ' The ID is included in the message because this failure carries no
                            ' PLU.
                            failures.Add(New FailureEntry(String.Format("Freight ProductID {0} not found in SMS", supplier.SMSFreightProductID), Nothing, order, Nothing, Nothing, Nothing))

                            allProductsMatched = False
                        End If
                    Finally
                        rdr.Close()
                    End Try
                End Using

            End Using
        End If


        '' Look up SMS freight product PLU (freight not taxable)
        '' We don't validate that the freight line is positive
        '' 4.0 v may not always charge us for delivery if the required weight order has been met
        '' Check shipping amount. Negative amounts indicate credit and will not be processed.
        If order.ShippingInc > Decimal.Zero AndAlso Not bFreightLookedUp AndAlso Not String.IsNullOrEmpty(supplier.SMSFreightProductPLU) Then
            ' This runs when no freight ProductID is set or it was not found. In the second case a
            ' failure is already recorded, so the order still returns Nothing even if this lookup
            ' succeeds.
            Using cmdLookupFreight As New SqlCommand("SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
                           "FROM [Product] " &
                           "WHERE [ProductPLUCode] = @ProductPLUCode AND [ProductInactive] = 0", smsConn, smsTrans)

                cmdLookupFreight.Parameters.Add("@ProductPLUCode", SqlDbType.VarChar).Value = supplier.SMSFreightProductPLU
                Using rdr As SqlDataReader = Await cmdLookupFreight.ExecuteReaderAsync()
                    Try
                        If Await rdr.ReadAsync Then
                            Dim bSupplierPriceIncludesTax As Boolean
                            Dim prodUnitPriceEx As Decimal = order.ShippingEx
                            Dim prodUnitPriceInc As Decimal = order.ShippingInc
                            If prodUnitPriceEx <> Decimal.Zero Then
                                bSupplierPriceIncludesTax = (prodUnitPriceEx <> prodUnitPriceInc)

                            Else
                                '' Supplier price includes tax if product tax flag is set
                                bSupplierPriceIncludesTax = rdr("ProductTax")
                            End If

                            Dim prodTypeOrder As String
                            If Not String.IsNullOrEmpty(supplier.ItemTypeOverride) Then
                                '' If an ItemTypeOverride has been specified, always use that
                                prodTypeOrder = supplier.ItemTypeOverride
                            Else
                                prodTypeOrder = rdr("ProductTypeOrder")
                            End If

                            '' HACK! This list needs to be sorted by line item type, otherwise product quantity will be wrong
                            If Not orderItems.ContainsKey(CStr(rdr("ProductPLUCode"))) Then
                                orderItems.Add(rdr("ProductPLUCode"), New OrderLineItem(rdr("ProductPLUCode"), prodTypeOrder,
                                            bSupplierPriceIncludesTax, prodUnitPriceEx, prodUnitPriceInc, Decimal.One,
                                            False, Decimal.Zero, "Freight, do not pick", OrderLineItemTypeEnum.Freight))
                            Else
                                Dim oliFreight = orderItems(rdr("ProductPLUCode"))
                                oliFreight.UnitPriceEx += prodUnitPriceEx / oliFreight.Quantity
                                oliFreight.UnitPriceInc += prodUnitPriceInc / oliFreight.Quantity
                            End If

                        Else
                            failures.Add(New FailureEntry("Freight product not found in SMS", supplier.SMSFreightProductPLU, order, Nothing, Nothing, Nothing))

                            allProductsMatched = False
                        End If
                    Finally
                        rdr.Close()
                    End Try
                End Using

            End Using
        End If

        '' Lookup and add deposit line item if using as a full product
        '' (Only possible for deposit only orders)
        If supplier.OrderMode = WooCommerceOrderMode.DepositOnly AndAlso order.TotalInc > Decimal.Zero AndAlso Not String.IsNullOrEmpty(supplier.SMSDepositProductPLU) Then

            Using cmdLookupDeposit As New SqlCommand("SELECT [ProductPLUCode], [ProductTax], [ProductTypeOrder] " &
                            "FROM [Product] " &
                            "WHERE [ProductPLUCode] = @ProductPLUCode AND [ProductInactive] = 0", smsConn, smsTrans)

                cmdLookupDeposit.Parameters.Add("@ProductPLUCode", SqlDbType.VarChar).Value = supplier.SMSDepositProductPLU
                Using rdr As SqlDataReader = Await cmdLookupDeposit.ExecuteReaderAsync()
                    Try
                        If Await rdr.ReadAsync Then
                            Dim prodUnitPriceEx, prodUnitPriceInc As Decimal
                            Dim decDepositAmount As Decimal
                            ' A parsable deposit-paid value sets the price. Otherwise the whole
                            ' order total is used. Ex and inc get the same amount, and the line is
                            ' flagged as not tax-inclusive.
                            If order.MetaDataValue(supplier.OrderMetaDepositPaid) IsNot Nothing AndAlso Decimal.TryParse(order.MetaDataValue(supplier.OrderMetaDepositPaid), decDepositAmount) Then
                                prodUnitPriceEx = decDepositAmount
                                prodUnitPriceInc = decDepositAmount

                            Else
                                prodUnitPriceEx = order.TotalInc
                                prodUnitPriceInc = order.TotalInc

                            End If

                            Dim prodTypeOrder As String
                            If Not String.IsNullOrEmpty(supplier.ItemTypeOverride) Then
                                '' If an ItemTypeOverride has been specified, always use that
                                prodTypeOrder = supplier.ItemTypeOverride
                            Else
                                prodTypeOrder = rdr("ProductTypeOrder")
                            End If

                            '' Because "minus one" needs to be assigned to the line, we need to manually increment/decrement so minus items are combined with minus items and positive items with positive
                            If orderItems.ContainsKey(CStr(rdr("ProductPLUCode"))) Then
                                ' This decrements whatever line holds the PLU, even a positive
                                ' product line. Its price stays as already set, so the deposit
                                ' amount is not applied.
                                orderItems(rdr("ProductPLUCode")).Quantity -= Decimal.One

                            Else
                                '' Add order line "minus one" product
                                orderItems.Add(rdr("ProductPLUCode"), New OrderLineItem(rdr("ProductPLUCode"), prodTypeOrder,
                                    False, prodUnitPriceEx, prodUnitPriceInc, Decimal.MinusOne,
                                    False, Decimal.Zero, "Deposit, do not pick", OrderLineItemTypeEnum.Deposit))

                            End If

                        Else
                            failures.Add(New FailureEntry("Deposit product not found in SMS", supplier.SMSDepositProductPLU, order, Nothing, Nothing, Nothing))

                            allProductsMatched = False
                        End If
                    Finally
                        rdr.Close()
                    End Try
                End Using

            End Using

        End If

        ' All-or-nothing result. Any recorded mismatch in products, freight or deposit discards
        ' every line built so far.
        If allProductsMatched Then
            Return orderItems.Values.ToList

        Else
            Return Nothing

        End If

    End Function

#End Region

End Class
