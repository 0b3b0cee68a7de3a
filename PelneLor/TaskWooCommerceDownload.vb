' Runs as a daily scheduled task over the configured WooCommerce stores, and takes part only for
' stores whose order-download switch is on. The Data helpers turn WooCommerce orders, products,
' variations, failure records and SMS orders into XElement trees. Each helper hands its nested
' parts to the matching helper and returns Nothing for a null input, so the parent element simply
' leaves that child out. CreateTaggedStringResolver exposes the supplier and order values under
' tag names. GetCompanyID picks a company ID by fulfilment type, and the SearchMetaData overloads
' find the first usable string across a list of metadata keys.
Imports Valtatia.Logging
Imports Valtatia.WooCommerce
Imports Newtonsoft.Json
Imports Valtatia.Data.Strings
Imports Valtatia.EmailTemplate
Imports Valtatia.Shopify
Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports Valtatia.SMSOrders.API
Imports PelneLor.clsTaskBase

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    Private Const PRODUCT_VARIATION_METADATA_WEIGHT_KEY As String = "_valtatia_var_weight"
    Private Const ORDER_DOWNLOAD_STATE_QUERY_PARAM As String = "sms_downloaded"
    Private Const ORDER_DOWNLOAD_STATE_METADATA_KEY As String = "_sms_downloaded"
    Private Const ORDER_DOWNLOAD_ERROR_METADATA_KEY As String = "_sms_error"

    Public Sub New()
        ' Passes two labels and a daily clsSchedule to the base task.
        MyBase.New("WooCommerce", "Download Orders", New clsSchedule(clsSchedule.enuIntervals.Daily))
    End Sub

	Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
		' Every entry in the WooCommerceStores setting is cast to SupplierEntry, and Cast throws
		' InvalidCastException if any entry is not one. The List constructor copies the items into
		' a new list, so adding to or removing from the returned list leaves the settings
		' collection unchanged.
		Return New List(Of SupplierEntry)(modDeclarations.Settings.WooCommerceStores.Cast(Of SupplierEntry)())
	End Function

	Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
		' CType throws InvalidCastException for any supplier that is not a WooCommerceSupplier.
		' The entries produced by GetSuppliers come from WooCommerceStores, so those entries
		' satisfy the cast.
		Dim wooCommerceSupplier As WooCommerceSupplier = CType(seSupplier, WooCommerceSupplier)
		Return wooCommerceSupplier.EnableOrderDownload
	End Function

#Region "Data"

    ''' <summary>
    ''' A null list gives Nothing, so the caller's XElement drops the child entirely. An empty list
    ''' gives an empty element instead, so a missing list and an empty list look different in the
    ''' XML.
    ''' </summary>
    Private Function FailureEntriesToXElement(failures As List(Of FailureEntry), elementName As String) As XElement
        If failures IsNot Nothing Then
            Dim xeFailures As XElement = New XElement(elementName)
            ' Adding Nothing to an XElement is ignored, so a null failure in the list adds no
            ' "Failure" child rather than an empty one.
            For Each failure In failures
                xeFailures.Add(FailureEntryToXElement(failure, "Failure"))
            Next
            Return xeFailures
        Else
            Return Nothing
        End If
    End Function

    Private Function FailureEntryToXElement(failure As FailureEntry, elementName As String) As XElement
        If failure IsNot Nothing Then
            ' Any nested helper that gets a null line item, product or variation returns Nothing,
            ' and XElement ignores null content. A failure recorded without a variation therefore
            ' has no WooVariation element at all.
            Dim xeFailure As XElement = New XElement(elementName,
                New XElement("Reason", failure.Reason),
                New XElement("WooPLU", failure.WooPLU),
                WooCommerceOrderLineItemToXElement(failure.WooLineItem, "WooLineItem"),
                WooCommerceProductToXElement(failure.WooProduct, "WooProduct"),
                WooCommerceProductVariationToXElement(failure.WooVariation, "WooVariation"))
            Return xeFailure
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderToXElement(order As WooCommerceOrder, elementName As String) As XElement
        If order IsNot Nothing Then
            ' Scalar values become element text, while null strings such as an absent Notes give
            ' an empty element. The address, line, coupon, fee and metadata groups are built by
            ' their own helpers and are omitted when their source is null.
            Return New XElement(elementName,
                New XElement("ID", order.ID),
                New XElement("OrderNumber", order.OrderNumber),
                New XElement("OrderStatus", order.OrderStatus),
                New XElement("CreatedUTC", order.CreatedUTC),
                New XElement("ModifiedUTC", order.ModifiedUTC),
                New XElement("DiscountEx", order.DiscountEx),
                New XElement("DiscountInc", order.DiscountInc),
                New XElement("DiscountTax", order.DiscountTax),
                New XElement("ShippingEx", order.ShippingEx),
                New XElement("ShippingInc", order.ShippingInc),
                New XElement("ShippingTax", order.ShippingTax),
                New XElement("TotalEx", order.TotalEx),
                New XElement("TotalInc", order.TotalInc),
                New XElement("TotalTax", order.TotalTax),
                New XElement("Notes", order.Notes),
                WooCommerceOrderBillingAddressToXElement(order.BillingAddress, "BillingAddress"),
                WooCommerceOrderShippingAddressToXElement(order.ShippingAddress, "ShippingAddress"),
                WooCommerceOrderLinesToXElement(order.LineItems, "OrderLines"),
                WooCommerceOrderShippingLinesToXElement(order.ShippingLines, "ShippingLines"),
                WooCommerceOrderCouponLinesToXElement(order.CouponLines, "CouponLines"),
                WooCommerceOrderExtraFeeLinesToXElement(order.FeeLines, "FeeLines"),
                WooCommerceOrderMetaDataEntriesToXElement(order.MetaData, "MetaData"))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderBillingAddressToXElement(billingAddress As WooCommerceOrderBillingAddress, elementName As String) As XElement
        If billingAddress IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("FirstName", billingAddress.FirstName),
                New XElement("LastName", billingAddress.LastName),
                New XElement("Company", billingAddress.Company),
                New XElement("Address1", billingAddress.Address1),
                New XElement("Address2", billingAddress.Address2),
                New XElement("City", billingAddress.City),
                New XElement("State", billingAddress.State),
                New XElement("Postcode", billingAddress.Postcode),
                New XElement("Country", billingAddress.Country),
                New XElement("Email", billingAddress.Email),
                New XElement("Phone", billingAddress.Phone))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderShippingAddressToXElement(shippingAddress As WooCommerceOrderShippingAddress, elementName As String) As XElement
        If shippingAddress IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("FirstName", shippingAddress.FirstName),
                New XElement("LastName", shippingAddress.LastName),
                New XElement("Company", shippingAddress.Company),
                New XElement("Address1", shippingAddress.Address1),
                New XElement("Address2", shippingAddress.Address2),
                New XElement("City", shippingAddress.City),
                New XElement("State", shippingAddress.State),
                New XElement("Postcode", shippingAddress.Postcode),
                New XElement("Country", shippingAddress.Country))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Follows the same rule as the other list helpers: Nothing for a null list, an empty container
    ''' for an empty list, and one "OrderLine" child per non-null item in list order.
    ''' </summary>
    Private Function WooCommerceOrderLinesToXElement(orderLines As List(Of WooCommerceOrderLineItem), elementName As String) As XElement
        If orderLines IsNot Nothing Then
            Dim xeOrderLines As XElement = New XElement(elementName)
            For Each orderLine In orderLines
                xeOrderLines.Add(WooCommerceOrderLineItemToXElement(orderLine, "OrderLine"))
            Next
            Return xeOrderLines
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderLineItemToXElement(lineItem As WooCommerceOrderLineItem, elementName As String) As XElement
        If lineItem IsNot Nothing Then
            ' Both before-discount and after-discount totals are written, so the XML shows the
            ' discount per line as the difference between the LineTotal and
            ' LineTotal...BeforeDiscounts pairs.
            Return New XElement(elementName,
                New XElement("ID", lineItem.ID),
                New XElement("Name", lineItem.Name),
                New XElement("ProductID", lineItem.ProductID),
                New XElement("Code", lineItem.Code),
                New XElement("VariationID", lineItem.VariationID),
                New XElement("Quantity", lineItem.Quantity),
                New XElement("LineTotalIncBeforeDiscounts", lineItem.LineTotalIncBeforeDiscounts),
                New XElement("PricePerUnitEx", lineItem.PricePerUnitEx),
                New XElement("LineTotalExBeforeDiscounts", lineItem.LineTotalExBeforeDiscounts),
                New XElement("LineTotalTaxBeforeDiscounts", lineItem.LineTotalTaxBeforeDiscounts),
                New XElement("LineTotalInc", lineItem.LineTotalInc),
                New XElement("LineTotalEx", lineItem.LineTotalEx),
                New XElement("LineTotalTax", lineItem.LineTotalTax))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Produces one "ShippingLine" child per entry. The result is used the same way as the other
    ''' list helpers, as content that is ignored when it is Nothing.
    ''' </summary>
    Private Function WooCommerceOrderShippingLinesToXElement(shippingLines As List(Of WooCommerceOrderShippingLine), elementName As String)
        If shippingLines IsNot Nothing Then
            Dim xeShippingLines As XElement = New XElement(elementName)
            For Each shippingLine In shippingLines
                xeShippingLines.Add(WooCommerceOrderShippingLineToXElement(shippingLine, "ShippingLine"))
            Next
            Return xeShippingLines
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderShippingLineToXElement(shippingLine As WooCommerceOrderShippingLine, elementName As String)
        If shippingLine IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("ID", shippingLine.ID),
                New XElement("MethodID", shippingLine.MethodID),
                New XElement("MethodTitle", shippingLine.MethodTitle),
                New XElement("TotalInc", shippingLine.TotalInc),
                New XElement("TotalEx", shippingLine.TotalEx),
                New XElement("TotalTax", shippingLine.TotalTax))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for a null coupon list, and otherwise one "CouponLine" child per non-null
    ''' coupon.
    ''' </summary>
    Private Function WooCommerceOrderCouponLinesToXElement(couponLines As List(Of WooCommerceOrderCouponLine), elementName As String) As XElement
        If couponLines IsNot Nothing Then
            Dim xeCouponLines As XElement = New XElement(elementName)
            For Each couponLine In couponLines
                xeCouponLines.Add(WooCommerceOrderCouponLineToXElement(couponLine, "CouponLine"))
            Next
            Return xeCouponLines
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderCouponLineToXElement(couponLine As WooCommerceOrderCouponLine, elementName As String) As XElement
        If couponLine IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("ID", couponLine.ID),
                New XElement("CouponCode", couponLine.CouponCode),
                New XElement("DiscountInc", couponLine.DiscountInc),
                New XElement("DiscountEx", couponLine.DiscountEx),
                New XElement("DiscountTax", couponLine.DiscountTax))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for a null fee list, and otherwise one "FeeLine" child per non-null fee.
    ''' </summary>
    Private Function WooCommerceOrderExtraFeeLinesToXElement(feeLines As List(Of WooCommerceOrderExtraFeeLine), elementName As String) As XElement
        If feeLines IsNot Nothing Then
            Dim xeFeeLines As XElement = New XElement(elementName)
            For Each feeLine In feeLines
                xeFeeLines.Add(WooCommerceOrderExtraFeeLineToXElement(feeLine, "FeeLine"))
            Next
            Return xeFeeLines
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderExtraFeeLineToXElement(feeLine As WooCommerceOrderExtraFeeLine, elementName As String) As XElement
        If feeLine IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("ID", feeLine.ID),
                New XElement("Amount", feeLine.Amount),
                New XElement("Name", feeLine.Name),
                New XElement("TaxClass", feeLine.TaxClass),
                New XElement("TaxStatus", feeLine.TaxStatus),
                New XElement("Total", feeLine.Total),
                New XElement("TotalTax", feeLine.TotalTax))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceOrderMetaDataEntriesToXElement(metaDataEntries As List(Of WooCommerceOrderMetaDataEntry), elementName As String) As XElement
        If metaDataEntries IsNot Nothing Then
            Dim xeMetaDataEntries As XElement = New XElement(elementName)
            For Each metaDataEntry In metaDataEntries
                ' An entry whose Value is null is skipped, because the per-entry helper calls
                ' Value.ToString() and would otherwise throw.
                If metaDataEntry.Value IsNot Nothing Then
                    ' Only scalar values are kept. IsPrimitive covers types such as Integer,
                    ' Boolean and Double, but not String, Decimal, Date or TimeSpan, so those are
                    ' tested separately. Any other value type, such as a nested collection, is
                    ' silently left out of the XML.
                    If (metaDataEntry.Value.GetType().IsPrimitive) OrElse (TypeOf metaDataEntry.Value Is String) OrElse (TypeOf metaDataEntry.Value Is Decimal) OrElse (TypeOf metaDataEntry.Value Is Date) OrElse (TypeOf metaDataEntry.Value Is TimeSpan) Then
                        xeMetaDataEntries.Add(WooCommerceOrderMetaDataEntryToXElement(metaDataEntry, "MetaDataEntry"))
                    End If
                End If
            Next
            Return xeMetaDataEntries
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Expects a non-null Value, which the list helper guarantees. A direct call with a null Value
    ''' throws NullReferenceException.
    ''' </summary>
    Private Function WooCommerceOrderMetaDataEntryToXElement(metaDataEntry As WooCommerceOrderMetaDataEntry, elementName As String) As XElement
        If metaDataEntry IsNot Nothing Then
            Return New XElement(elementName,
                New XAttribute("Key", metaDataEntry.Key),
                New XElement("ID", metaDataEntry.ID),
                New XElement("Value", metaDataEntry.Value.ToString()))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceProductToXElement(product As WooCommerceProduct, elementName As String) As XElement
        If product IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("ID", product.ID),
                New XElement("PLU", product.Code),
                New XElement("Name", product.Name),
                New XElement("RegularPrice", product.RegularPrice),
                New XElement("Weight", product.Weight),
                WooCommerceProductMetaDataEntriesToXElement(product.MetaData, "MetaData"))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceProductMetaDataEntriesToXElement(metaDataEntries As List(Of WooCommerceProductMetaData), elementName As String) As XElement
        If metaDataEntries IsNot Nothing Then
            Dim xeMetaDataEntries As XElement = New XElement(elementName)
            For Each metaDataEntry In metaDataEntries
                If metaDataEntry.Value IsNot Nothing Then
                    ' Uses the same scalar-only filter as the order metadata. Product and
                    ' variation metadata with non-scalar or null values are therefore dropped the
                    ' same way.
                    If (metaDataEntry.Value.GetType().IsPrimitive) OrElse (TypeOf metaDataEntry.Value Is String) OrElse (TypeOf metaDataEntry.Value Is Decimal) OrElse (TypeOf metaDataEntry.Value Is Date) OrElse (TypeOf metaDataEntry.Value Is TimeSpan) Then
                        xeMetaDataEntries.Add(WooCommerceProductMetaDataEntryToXElement(metaDataEntry, "MetaDataEntry"))
                    End If
                End If
            Next
            Return xeMetaDataEntries
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Also calls Value.ToString() without a null check, and relies on the list helper having
    ''' removed null values.
    ''' </summary>
    Private Function WooCommerceProductMetaDataEntryToXElement(metaDataEntry As WooCommerceProductMetaData, elementName As String) As XElement
        If metaDataEntry IsNot Nothing Then
            Return New XElement(elementName,
                New XAttribute("Key", metaDataEntry.Key),
                New XElement("ID", metaDataEntry.ID),
                New XElement("Value", metaDataEntry.Value.ToString()))
        Else
            Return Nothing
        End If
    End Function

    Private Function WooCommerceProductVariationToXElement(variation As WooCommerceProductVariation, elementName As String) As XElement
        If variation IsNot Nothing Then
            ' The variation's Description is written under "Name", so product and variation
            ' elements share one shape: ID, PLU, Name, RegularPrice, Weight and MetaData.
            Return New XElement(elementName,
                New XElement("ID", variation.ID),
                New XElement("PLU", variation.Code),
                New XElement("Name", variation.Description),
                New XElement("RegularPrice", variation.RegularPrice),
                New XElement("Weight", variation.Weight),
                WooCommerceProductMetaDataEntriesToXElement(variation.MetaData, "MetaData"))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Serialises the converted SMS order. Its items and delivery details are nested through their
    ''' own helpers and omitted when null.
    ''' </summary>
    Private Function SmsOrderToXElement(order As Valtatia.SMSOrders.Data.SMSOrder, elementName As String) As XElement
        If order IsNot Nothing Then
            Return New XElement(elementName,
                                New XElement("ID", order.OrderID),
                                New XElement("EmployeeID", order.EmployeeID),
                                New XElement("CustomerID", order.CustomerID),
                                New XElement("SalesRepID", order.SalesRepID),
                                New XElement("OrderDate", order.OrderDate),
                                New XElement("OrderNumber", order.OrderNumber),
                                New XElement("OrderNote", order.OrderNote),
                                New XElement("DespatchDate", order.DespatchDate),
                                New XElement("DeliveryInstructions", order.DeliveryInstructions),
                                SMSOrderItemsToXElement(order.OrderItems, "OrderItems"),
                                SMSOrderDeliveryToXElement(order.DeliveryDetails, "DeliveryDetails"))
        Else
            Return Nothing
        End If
    End Function

    Private Function SMSOrderItemsToXElement(orderItems As List(Of SMSOrderItem), elementName As String) As XElement
        If orderItems IsNot Nothing Then
            Dim xeOrderItems As XElement = New XElement(elementName)
            For Each orderItem In orderItems
                xeOrderItems.Add(SMSOrderItemToXElement(orderItem, "OrderItem"))
            Next
            Return xeOrderItems
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keeps the WeightBased and Taxable flags beside price and quantity, so an item's pricing
    ''' basis can be read from the XML alone.
    ''' </summary>
    Private Function SMSOrderItemToXElement(orderItem As SMSOrderItem, elementName As String) As XElement
        If orderItem IsNot Nothing Then
            Return New XElement(elementName,
                New XElement("ProductID", orderItem.ProductID),
                New XElement("PLU", orderItem.ProductCode),
                New XElement("Name", orderItem.ProductDescription),
                New XElement("Type", orderItem.ItemType),
                New XElement("Quantity", orderItem.Qty),
                New XElement("Notes", orderItem.ItemNotes),
                New XElement("PriceEx", orderItem.PriceExTax),
                New XElement("WeightBased", orderItem.WeightBased),
                New XElement("Taxable", orderItem.Taxable))
        Else
            Return Nothing
        End If
    End Function

    Private Function SMSOrderDeliveryToXElement(delivery As SMSOrderDelivery, elementName As String) As XElement
        If delivery IsNot Nothing Then
            Return New XElement(elementName,
                                New XElement("Email", delivery.Email),
                                New XElement("CompanyName", delivery.CompanyName),
                                New XElement("FirstName", delivery.FirstName),
                                New XElement("LastName", delivery.LastName),
                                New XElement("Address1", delivery.Address1),
                                New XElement("Address2", delivery.Address2),
                                New XElement("City", delivery.City),
                                New XElement("State", delivery.State),
                                New XElement("Postcode", delivery.Postcode),
                                New XElement("Country", delivery.Country),
                                New XElement("Phone", delivery.Phone))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a TaggedString with the supplier under "Supplier" and the order under "WooOrder".
    ''' Each order metadata value is added under "WooOrder.Meta." plus its key, so a key "gift_note"
    ''' becomes the tag "WooOrder.Meta.gift_note". A null supplier or order simply adds none of its
    ''' tags.
    ''' </summary>
    Private Function CreateTaggedStringResolver(supplier As WooCommerceSupplier, order As WooCommerceOrder) As TaggedString
        Dim ttString As TaggedString = New TaggedString
        If supplier IsNot Nothing Then
            ttString("Supplier") = supplier
        End If
        If order IsNot Nothing Then
            ttString("WooOrder") = order
            ' Iterates order.MetaData directly, so the order is expected to carry a metadata list
            ' whenever it is non-null.
            For Each mde In order.MetaData
                ttString(String.Format("WooOrder.Meta.{0}", mde.Key)) = mde.Value
            Next
            ' Only the first shipping line is exposed under "WooOrder.ShippingLines". Any further
            ' lines cannot be reached through this tag, and an order with no shipping lines has no
            ' such tag.
            If order.ShippingLines IsNot Nothing AndAlso order.ShippingLines.Count > 0 Then
                ttString("WooOrder.ShippingLines") = order.ShippingLines(0)
            End If
        End If
        Return ttString
    End Function

    ''' <summary>
    ''' A negative pickup or delivery ID means "not set" and falls back to the supplier's general
    ''' CompanyID, while zero counts as a valid ID. For example, with isLocalPickup True,
    ''' CompanyIDLocalPickup -1 and CompanyID 5, the result is 5. With CompanyIDLocalPickup 0, the
    ''' result is 0.
    ''' </summary>
    Private Function GetCompanyID(supplier As WooCommerceSupplier, isLocalPickup As Boolean) As Integer
        If isLocalPickup AndAlso supplier.CompanyIDLocalPickup >= 0 Then
            Return supplier.CompanyIDLocalPickup
        ElseIf Not isLocalPickup AndAlso supplier.CompanyIDDelivery >= 0 Then
            Return supplier.CompanyIDDelivery
        Else
            Return supplier.CompanyID
        End If
    End Function

	''' <summary>
	''' Tries the keys in list order and stops at the first value that is a non-empty String. A
	''' non-string value becomes Nothing through TryCast, and the search moves on. For keys
	''' {"a","b"}, where "a" holds the integer 12 and "b" holds "XL", the result is "XL".
	''' </summary>
	Private Function SearchMetaData(lineItem As WooCommerceOrderLineItem, keys As List(Of String)) As String
		' If no key matches, the result is whatever the last key gave, which may be an empty
		' string rather than Nothing. An empty key list returns Nothing.
		Dim metaValue As String = Nothing
		For Each key In keys
			metaValue = TryCast(lineItem.MetaDataValue(key), String)
			If Not String.IsNullOrEmpty(metaValue) Then
				Exit For
			End If
		Next
		Return metaValue
	End Function

	''' <summary>
	''' Applies the same first-non-empty-string search to a product's metadata, with the same
	''' fall-through to the last key's value when nothing matches.
	''' </summary>
	Private Function SearchMetaData(product As WooCommerceProduct, keys As List(Of String)) As String
		Dim metaValue As String = Nothing
		For Each key In keys
			metaValue = TryCast(product.MetaDataValue(key), String)
			If Not String.IsNullOrEmpty(metaValue) Then
				Exit For
			End If
		Next
		Return metaValue
	End Function

	''' <summary>
	''' Applies the same search to a variation's metadata. The three overloads differ only in which
	''' object's MetaDataValue is queried.
	''' </summary>
	Private Function SearchMetaData(variation As WooCommerceProductVariation, keys As List(Of String)) As String
		Dim metaValue As String = Nothing
		For Each key In keys
			metaValue = TryCast(variation.MetaDataValue(key), String)
			If Not String.IsNullOrEmpty(metaValue) Then
				Exit For
			End If
		Next
		Return metaValue
	End Function

#End Region

End Class
