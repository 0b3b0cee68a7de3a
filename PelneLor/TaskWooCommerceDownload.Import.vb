Imports System.Data.SqlClient
Imports Valtatia.SMSOrders.Data
Imports Valtatia.WooCommerce

''' <summary>
''' The order import itself, and the members this class takes from clsWooCommerceDownload.TestOrder.vb
''' (GetSiteAsync, RecordOrderDownloadedAsync, TaskProcAsync, TestOrderDownloadAsync).
''' </summary>
Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    ''' <summary>
    ''' Every SMS order built here carries this value as OrderCreationSource, while OrderSource
    ''' carries the supplier's name.
    ''' </summary>
    Private Const ORDER_CREATION_SOURCE As String = "WooCommerce"

    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        ' CType throws an InvalidCastException when the entry is not a WooCommerceSupplier, so
        ' this task only runs with WooCommerce supplier entries.
        Await DoTaskAsync(CType(seSupplier, WooCommerceSupplier))
    End Function

    ''' <summary>
    ''' Builds the SMS order of one Woo order and imports it: into this SMS database within the
    ''' given transactions, or, for a pickup at a mapped site with an upload endpoint, to that site.
    ''' The order is then recorded as downloaded. Returns Nothing, with the reasons in failures,
    ''' when the order cannot be imported.
    ''' </summary>
    Private Async Function ImportOrderAsync(site As DbSmsWebOrderSite, supplier As WooCommerceSupplier, orderNote As String, deliveryInstructions As String,
                                            order As WooCommerceOrder, wooData As WooDataCache, failures As List(Of FailureEntry),
                                            smsConn As SqlConnection, ixrorioConn As SqlConnection, smsTrans As SqlTransaction, ixrorioTrans As SqlTransaction) As Task(Of SMSOrder)
        ' The weight-variant adjustment runs before the SMS order is built. A False result stops
        ' the import before anything is written to either database, and the caller then reads the
        ' reasons from failures.
        If supplier.ProductWeightVariantsEnable AndAlso Not Await AdjustLineItemQuantitiesByVariationMultipliersAsync(supplier, wooData, order, failures) Then
            Return Nothing
        End If

        Dim smsOrder = Await CreateSmsOrderAsync(supplier, orderNote, deliveryInstructions, order, wooData, failures, smsConn, smsTrans)
        ' Nothing from the builder means failures already hold the reasons, so no further entry is
        ' added here.
        If smsOrder Is Nothing Then Return Nothing

        ' Only SMSImportException becomes a failure entry. Any other exception reaches
        ' DoTaskAsync, which logs it and rethrows, so the whole run stops.
        Try
            ' Only pickup orders look up a site. A pickup whose location maps to a site with an
            ' upload endpoint goes to that site. A delivery order, an unmapped pickup, or any
            ' order in a dry run is imported locally through the caller's transactions, so a dry
            ' run never reaches a remote site.
            Dim pickupSite = If(smsOrder.IsPickup, Await GetSiteAsync(supplier, order, smsConn, smsTrans), Nothing)
            If pickupSite IsNot Nothing AndAlso Not String.IsNullOrEmpty(pickupSite.WebOrderUploadEndpoint) AndAlso Not supplier.DryRun Then
                ' The remote import takes neither transaction, so a rollback in DoTaskAsync cannot
                ' undo it. Its returned ID replaces the order's OrderID.
                smsOrder.OrderID = SMSImport.ImportRemote(pickupSite.WebOrderUploadEndpoint, pickupSite.WebOrderUploadPassword, smsOrder)
            Else
                ' The local import writes through both transactions, so the caller's commit or
                ' rollback decides whether it is kept.
                SMSImport.Import(smsConn, smsTrans, ixrorioConn, ixrorioTrans, smsOrder)
            End If
        Catch ex As SMSImportException
            failures.Add(New FailureEntry(ex.Message, Nothing, order, Nothing, Nothing, Nothing))
            Return Nothing
        End Try

        ' The download record goes into this SMS database under smsTrans even after a remote
        ' import, so it is kept only if the caller commits. The Woo order ID is stored as text.
        Await RecordOrderDownloadedAsync(site, order.ID.ToString(), smsConn, smsTrans)
        Return smsOrder
    End Function

    ''' <summary>
    ''' The SMS order of one Woo order, not saved: company by the settings (or, with none set, the
    ''' SMS company named as the billing company), lines by GetOrderProductsAsync, delivery details
    ''' from the shipping address (or the billing address when it has none).
    ''' </summary>
    Private Async Function CreateSmsOrderAsync(supplier As WooCommerceSupplier, orderNote As String, deliveryInstructions As String,
                                               order As WooCommerceOrder, wooData As WooDataCache, failures As List(Of FailureEntry),
                                               smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of SMSOrder)
        Dim isPickup = GetLocalPickup(order, supplier)
        Dim companyID = GetCompanyID(supplier, isPickup)
        ' A negative company ID means the settings give none. Active SMS companies are then
        ' searched for the billing company name, ignoring case, and the first match wins. With no
        ' match the negative value is still stored as CustomerID.
        If companyID < 0 AndAlso Not String.IsNullOrEmpty(order.BillingAddress?.Company) Then
            Dim company = (Await DbSmsCompany.LoadAllAsync(smsConn, smsTrans)).FirstOrDefault(Function(c) Not c.CompanyInactive AndAlso String.Equals(c.CompanyName, order.BillingAddress.Company, StringComparison.OrdinalIgnoreCase))
            If company IsNot Nothing Then companyID = company.CompanyID
        End If

        Dim lines = Await GetOrderProductsAsync(supplier, order, wooData, failures, smsConn, smsTrans)
        ' Nothing from GetOrderProductsAsync means failures already hold the reasons.
        If lines Is Nothing Then Return Nothing

        ' OrderLocationID is Nothing unless SMSLocationID is above zero. An order with no creation
        ' date (Date.MinValue) gets the current time, and any other creation date is converted
        ' from UTC to local time. OrderNumber is the prefix followed by the Woo number, so prefix
        ' "W" and number 1234 give "W1234".
        Dim smsOrder As New SMSOrder With {
            .EmployeeID = supplier.EmployeeID,
            .CustomerID = companyID,
            .OrderLocationID = If(supplier.SMSLocationID > 0, supplier.SMSLocationID, CType(Nothing, Integer?)),
            .OrderDate = If(order.CreatedUTC = Date.MinValue, Date.Now, order.CreatedUTC.ToLocalTime()),
            .OrderNumber = supplier.OrderNoPrefix & order.OrderNumber,
            .OrderNote = orderNote,
            .DeliveryInstructions = deliveryInstructions,
            .OrderSource = supplier.Name,
            .OrderCreationSource = ORDER_CREATION_SOURCE,
            .UseSpecifiedPrice = True,
            .Active = supplier.ActivateImportedOrders,
            .IsPickup = isPickup}

        ' DespatchDate is set only when the date source is order metadata. The meta field used
        ' depends on whether the order is a pickup.
        If supplier.DeliveryDateSource = WooCommerceDeliveryDateSource.OrderMetaData Then
            Dim dateField = If(isPickup, supplier.DeliveryDateMetaFieldPickup, supplier.DeliveryDateMetaFieldDelivery)
            Dim despatchDate As Date
            ' A value that is not a string, or does not parse, counts as missing. Only the date
            ' part of a parsed value is kept. A missing date either fails the order or falls back
            ' to the day after the order date.
            If Not String.IsNullOrEmpty(dateField) AndAlso Date.TryParse(TryCast(order.MetaDataValue(dateField), String), despatchDate) Then
                smsOrder.DespatchDate = despatchDate.Date
            ElseIf supplier.DeliveryDateNotSetIgnoreOrder Then
                failures.Add(New FailureEntry($"Delivery date not found in order metadata field '{dateField}'", Nothing, order, Nothing, Nothing, Nothing))
                Return Nothing
            Else
                smsOrder.DespatchDate = smsOrder.OrderDate.Date.AddDays(1)
            End If
        End If

        ' A missing billing address is replaced by an empty one, so the reads below need no null
        ' checks.
        Dim billing = If(order.BillingAddress, New WooCommerceOrderBillingAddress)
        Dim delivery As New SMSOrderDelivery With {
            .OnlineOrderID = order.ID,
            .Email = If(billing.Email, ""),
            .Phone = If(billing.Phone, ""),
            .Paid = supplier.OrderMode = WooCommerceOrderMode.PaidInFull,
            .PaymentAmount = order.TotalInc}
        ' The delivery columns of SMS take no nulls, so a missing part is stored as empty text.
        If order.ShippingAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(order.ShippingAddress.Address1) Then
            ' The shipping address is taken whole only when its Address1 is filled. Otherwise
            ' every part comes from billing, so the two addresses are never mixed.
            With order.ShippingAddress
                delivery.CompanyName = If(.Company, "") : delivery.FirstName = If(.FirstName, "") : delivery.LastName = If(.LastName, "")
                delivery.Address1 = .Address1 : delivery.Address2 = If(.Address2, "") : delivery.City = If(.City, "")
                delivery.State = If(.State, "") : delivery.Postcode = If(.Postcode, "") : delivery.Country = If(.Country, "")
            End With
        Else
            delivery.CompanyName = If(billing.Company, "") : delivery.FirstName = If(billing.FirstName, "") : delivery.LastName = If(billing.LastName, "")
            delivery.Address1 = If(billing.Address1, "") : delivery.Address2 = If(billing.Address2, "") : delivery.City = If(billing.City, "")
            delivery.State = If(billing.State, "") : delivery.Postcode = If(billing.Postcode, "") : delivery.Country = If(billing.Country, "")
        End If
        If supplier.AppendPhoneToCustomerName AndAlso Not String.IsNullOrEmpty(billing.Phone) Then
            ' Trim keeps an empty last name from leaving a leading space. With no last name and
            ' phone 0400, the last name becomes "0400".
            delivery.LastName = $"{delivery.LastName} {billing.Phone}".Trim()
        End If
        smsOrder.DeliveryDetails = delivery

        For Each line In lines
            Dim notes = line.Notes
            If supplier.SmsOrderLineNoteIncludeOriginalOrderAmounts Then
                ' Pack details with an empty PackSize are skipped. Counts show up to three
                ' decimals, so a count of 2.5 with size "500g" gives "2.5x500g". The amounts are
                ' joined with ", " and appended after the existing notes.
                Dim amounts = line.PackDetails.Where(Function(p) Not String.IsNullOrEmpty(p.PackSize)).Select(Function(p) $"{p.PackCount:0.###}x{p.PackSize}").ToList()
                If amounts.Count > 0 Then notes = $"{notes} {String.Join(", ", amounts)}".Trim()
            End If
            ' The description is the name of the Woo line whose ID matches WooLineID. It is
            ' Nothing when no line has that ID.
            smsOrder.OrderItems.Add(New SMSOrderItem With {
                .ProductCode = line.ProductCode,
                .ProductDescription = order.LineItems.FirstOrDefault(Function(l) l.ID = line.WooLineID)?.Name,
                .ItemType = line.UnitOfMeasure,
                .Qty = line.Quantity,
                .Price = line.UnitPriceEx,
                .ItemNotes = notes,
                .WeightBased = line.WeightBased,
                .Taxable = line.Taxable})
        Next
        Return smsOrder
    End Function

    ''' <summary>
    ''' The PLU of one order line by the supplier's WooProductPluSource, with the product, the
    ''' variation and the weight (of the variation, else the product). Nothing, with a failure
    ''' added, when no PLU is found.
    ''' </summary>
    Private Async Function ResolveOrderLine(supplier As WooCommerceSupplier, line As WooCommerceOrderLineItem, order As WooCommerceOrder,
                                            wooData As WooDataCache, failures As List(Of FailureEntry)) As Task(Of ResolvedLineItem)
        ' The product and variation may be Nothing, so every later read of them uses null checks.
        ' A variation is fetched only when the line names one.
        Dim product = Await wooData.GetProductAsync(line.ProductID)
        Dim variation As WooCommerceProductVariation = Nothing
        If line.VariationID <> 0 Then
            variation = Await wooData.GetProductVariationAsync(line.ProductID, line.VariationID)
        End If

        Dim plu As String
        Select Case supplier.WooProductPluSource
            Case WooCommerceProductPluSource.RegularPLU
                ' Precedence is the line's code, then the variation's code, then the product's
                ' code. For example, an empty line code with variation code "123" gives "123".
                plu = If(Not String.IsNullOrEmpty(line.Code), line.Code, If(Not String.IsNullOrEmpty(variation?.Code), variation.Code, product?.Code))
            Case WooCommerceProductPluSource.ProductMetadataField
                plu = If(product Is Nothing, Nothing, SearchMetaData(product, supplier.WooProductPluMetadataFields))
            Case WooCommerceProductPluSource.VariationProductMetadataField
                plu = If(variation Is Nothing, Nothing, SearchMetaData(variation, supplier.WooProductPluMetadataFields))
                ' An empty result from the variation's metadata falls back to the product's
                ' metadata.
                If String.IsNullOrEmpty(plu) AndAlso product IsNot Nothing Then plu = SearchMetaData(product, supplier.WooProductPluMetadataFields)
            Case WooCommerceProductPluSource.LineItemMetadataField
                plu = SearchMetaData(line, supplier.WooProductPluMetadataFields)
            Case Else
                ' An unknown setting throws rather than adding a failure, so it stops the whole
                ' download run instead of skipping one order.
                Throw New ApplicationException($"Invalid WooProductPluSource setting: {supplier.WooProductPluSource}")
        End Select

        ' An empty PLU counts the same as none found.
        If String.IsNullOrEmpty(plu) Then
            failures.Add(New FailureEntry($"PLU not found for WooCommerce product ID {line.ProductID} ({supplier.WooProductPluSource})", Nothing, order, line, product, variation))
            Return Nothing
        End If
        ' The weight is the variation's unless that is Nothing, in which case the product's weight
        ' is used.
        Return New ResolvedLineItem(plu, product, variation, If(variation?.Weight, product?.Weight))
    End Function

    ''' <summary>
    ''' Returns Nothing when no pickup meta field is configured, the order's value is empty or not a
    ''' string, no mapping matches, or no site has the mapped name.
    ''' </summary>
    Private Async Function GetSiteAsync(supplier As WooCommerceSupplier, order As WooCommerceOrder, smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of DbSmsSite)
        Dim smsSiteName As String = Nothing
        If Not String.IsNullOrEmpty(supplier.PickupLocationMetaField) Then
            Dim pickupLocation = TryCast(order.MetaDataValue(supplier.PickupLocationMetaField), String)
            If Not String.IsNullOrEmpty(pickupLocation) Then
                ' The first mapping whose Woo name equals the order's pickup location supplies the
                ' SMS site name.
                smsSiteName = supplier.PickupLocationSiteMapping.FirstOrDefault(Function(m) m.WooSiteName = pickupLocation)?.SMSSiteName
            End If
        End If
        If String.IsNullOrEmpty(smsSiteName) Then Return Nothing

        ' All sites are loaded on each call, and the first whose name matches, ignoring case, is
        ' returned.
        Return (Await DbSmsSite.LoadAllAsync(smsConn, smsTrans)).FirstOrDefault(Function(s) String.Equals(s.Name, smsSiteName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' site must not be Nothing.
    ''' </summary>
    Private Async Function RecordOrderDownloadedAsync(site As DbSmsWebOrderSite, orderIdentifier As String, smsConn As SqlConnection, smsTrans As SqlTransaction) As Task
        Dim downloadedOrder As New DbSmsWebOrderDownloaded With {
            .WebOrderSiteID = site.WebOrderSiteID,
            .WebOrderDownloadedOrderIdentifier = orderIdentifier}
        ' This saves under smsTrans, so a rollback by the caller removes the record together with
        ' the imported order.
        Await downloadedOrder.SaveAsync(smsConn, smsTrans)
    End Function

    ''' <summary>
    ''' The SMS order that the download would import for one Woo order, built and not saved nor
    ''' recorded, so it can be repeated. Throws with every failure found.
    ''' </summary>
    Public Async Function TestOrderDownloadAsync(supplier As WooCommerceSupplier, orderId As Integer) As Task(Of SMSOrder)
        ' Failures are collected instead of stopping at the first one, so the exception at the end
        ' can list them together.
        Dim failures As New List(Of FailureEntry)

        Dim dbSite As DbSmsWebOrderSite
        ' This connection closes once the site is loaded. The order is built on a second
        ' connection with no transaction.
        Using smsConn As New SqlConnection(supplier.SMSConnectionString)
            Await smsConn.OpenAsync()
            dbSite = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", smsConn, Nothing)
        End Using
        If dbSite Is Nothing Then
            Throw New ApplicationException($"WooCommerce site name '{supplier.Name}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager. Order download aborted.")
        End If

        Dim wooCache As New WooDataCache(supplier)
        Dim wooOrder = Await wooCache.GetOrderAsync(orderId)
        If wooOrder Is Nothing Then
            Throw New ApplicationException("Order number not found on Woo site")
        End If

        If supplier.ProductWeightVariantsEnable Then
            ' The adjustment's result is ignored, so the order is still built and any later
            ' failures are added to the same list.
            Await AdjustLineItemQuantitiesByVariationMultipliersAsync(supplier, wooCache, wooOrder, failures)
        End If

        Dim smsOrder As SMSOrder
        Using smsConn As New SqlConnection(supplier.SMSConnectionString)
            Await smsConn.OpenAsync()
            Dim taggedStringResolver = CreateTaggedStringResolver(supplier, wooOrder)
            smsOrder = Await CreateSmsOrderAsync(supplier, taggedStringResolver.ResolveTags(supplier.SmsOrderNoteTemplate),
                                                 taggedStringResolver.ResolveTags(supplier.SmsDeliveryInstructionsTemplate),
                                                 wooOrder, wooCache, failures, smsConn, Nothing)
        End Using

        ' Any failure makes this throw even when an order was built, and the reasons are separated
        ' by blank lines.
        If failures.Count > 0 Then
            Throw New ApplicationException("The following failures were encountered:" & vbCrLf & vbCrLf & String.Join(vbCrLf & vbCrLf, failures.Select(Function(f) f.Reason)))
        End If
        Return smsOrder
    End Function

End Class
