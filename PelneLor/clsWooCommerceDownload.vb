' Defines a scheduled task, registered under "WooCommerce" / "Download Orders", that works on the
' WooCommerce stores listed in Settings and runs only for stores whose EnableOrderDownload flag is
' set. Most of the code turns WooCommerce orders, products, variations, failure records and SMS
' orders into nested XElement trees. Each converter returns Nothing for a Nothing input, and a
' parent converter passes that result straight into its XElement constructor, which ignores
' Nothing content, so a missing sub-object simply leaves out its element. The remaining helpers
' build a TaggedString from an order and its supplier, pick a company ID depending on local
' pickup, search line-item, product or variation metadata across several keys, and detect local
' pickup from an order's shipping lines.
Option Strict Off
Option Explicit On
Imports Valtatia.WooCommerce
Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports Valtatia.Logging
Imports Valtatia.Shopify
Imports Valtatia.OAuth2

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase

    Private Const PRODUCT_VARIATION_METADATA_WEIGHT_KEY As String = "_valtatia_var_weight"

    ''' <summary>
    ''' Hands the task's category, name and schedule to clsTaskBase; the argument 5 is passed
    ''' through to clsSchedule unchanged.
    ''' </summary>
    Public Sub New()
        MyBase.New("WooCommerce", "Download Orders", New clsSchedule(5))
    End Sub

    ''' <summary>
    ''' Copies Settings.WooCommerceStores into a new list, so a caller that adds or removes entries
    ''' in the result leaves the settings collection unchanged; the entries themselves are the same
    ''' objects, not copies.
    ''' </summary>
    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        Return New List(Of SupplierEntry)(From supp As SupplierEntry In Settings.WooCommerceStores)
    End Function

    ''' <summary>
    ''' Option Strict Off lets the SupplierEntry be assigned to a WooCommerceSupplier without an
    ''' explicit cast; if the entry is not a WooCommerceSupplier the assignment throws
    ''' InvalidCastException at run time, and a Nothing entry leads to NullReferenceException on the
    ''' property read.
    ''' </summary>
    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        Dim wcSupplier As WooCommerceSupplier = seSupplier

        Return wcSupplier.EnableOrderDownload
    End Function

    ''' <summary>
    ''' A Nothing list gives Nothing, so the parent element leaves this child out, while an empty
    ''' list gives an empty element. Each failure becomes a "Failure" child, and a Nothing entry in
    ''' the list adds nothing because XContainer.Add ignores Nothing.
    ''' </summary>
    Private Function FailureEntriesToXElement(failures As List(Of FailureEntry), elementName As String) As XElement
        If failures IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each failure In failures
                x.Add(FailureEntryToXElement(failure, "Failure"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Records the reason and WooPLU together with snapshots of the WooCommerce line item, product
    ''' and variation involved. Any of those three that is Nothing is left out rather than written
    ''' as an empty element, so a failure for a line with no variation has no WooVariation element.
    ''' </summary>
    Private Function FailureEntryToXElement(failure As FailureEntry, elementName As String) As XElement
        If failure IsNot Nothing Then
            Return New XElement(elementName, New XElement("Reason", failure.Reason), _
                                            New XElement("WooPLU", failure.WooPLU), _
                                            WooCommerceOrderLineItemToXElement(failure.WooLineItem, "WooLineItem"), _
                                            WooCommerceProductToXElement(failure.WooProduct, "WooProduct"), _
                                            WooCommerceProductVariationToXElement(failure.WooVariation, "WooVariation"))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the order header values (IDs, status, timestamps, discount, shipping and total
    ''' amounts in ex, inc and tax forms, notes) in a fixed order, then delegates each address and
    ''' line collection to its own converter. A Nothing collection or address is left out entirely.
    ''' </summary>
    Private Function WooCommerceOrderToXElement(order As Valtatia.WooCommerce.WooCommerceOrder, elementName As String) As XElement
        If order IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", order.ID), _
                                             New XElement("OrderNumber", order.OrderNumber), _
                                             New XElement("OrderStatus", order.OrderStatus), _
                                             New XElement("CreatedUTC", order.CreatedUTC), _
                                             New XElement("ModifiedUTC", order.ModifiedUTC), _
                                             New XElement("DiscountEx", order.DiscountEx), _
                                             New XElement("DiscountInc", order.DiscountInc), _
                                             New XElement("DiscountTax", order.DiscountTax), _
                                             New XElement("ShippingEx", order.ShippingEx), _
                                             New XElement("ShippingInc", order.ShippingInc), _
                                             New XElement("ShippingTax", order.ShippingTax), _
                                             New XElement("TotalEx", order.TotalEx), _
                                             New XElement("TotalInc", order.TotalInc), _
                                             New XElement("TotalTax", order.TotalTax), _
                                             New XElement("Notes", order.Notes), _
                                             WooCommerceOrderBillingAddressToXElement(order.BillingAddress, "BillingAddress"), _
                                             WooCommerceOrderShippingAddressToXElement(order.ShippingAddress, "ShippingAddress"), _
                                             WooCommerceOrderLinesToXElement(order.LineItems, "OrderLines"), _
                                             WooCommerceOrderShippingLinesToXElement(order.ShippingLines, "ShippingLines"), _
                                             WooCommerceOrderCouponLinesToXElement(order.CouponLines, "CouponLines"), _
                                             WooCommerceOrderExtraFeeLinesToXElement(order.FeeLines, "FeeLines"), _
                                             WooCommerceOrderMetaDataEntriesToXElement(order.MetaData, "MetaData"))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Billing addresses carry Email and Phone, which the shipping-address converter below does not
    ''' write; the other nine fields use the same element names in both.
    ''' </summary>
    Private Function WooCommerceOrderBillingAddressToXElement(billingAddress As WooCommerceOrderBillingAddress, elementName As String) As XElement
        If billingAddress IsNot Nothing Then
            Return New XElement(elementName, New XElement("FirstName", billingAddress.FirstName), _
                                             New XElement("LastName", billingAddress.LastName), _
                                             New XElement("Company", billingAddress.Company), _
                                             New XElement("Address1", billingAddress.Address1), _
                                             New XElement("Address2", billingAddress.Address2), _
                                             New XElement("City", billingAddress.City), _
                                             New XElement("State", billingAddress.State), _
                                             New XElement("Postcode", billingAddress.Postcode), _
                                             New XElement("Country", billingAddress.Country), _
                                             New XElement("Email", billingAddress.Email), _
                                             New XElement("Phone", billingAddress.Phone))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same element names as the billing address minus Email and Phone, so both addresses can be
    ''' read with one set of names.
    ''' </summary>
    Private Function WooCommerceOrderShippingAddressToXElement(shippingAddress As WooCommerceOrderShippingAddress, elementName As String) As XElement
        If shippingAddress IsNot Nothing Then
            Return New XElement(elementName, New XElement("FirstName", shippingAddress.FirstName), _
                                             New XElement("LastName", shippingAddress.LastName), _
                                             New XElement("Company", shippingAddress.Company), _
                                             New XElement("Address1", shippingAddress.Address1), _
                                             New XElement("Address2", shippingAddress.Address2), _
                                             New XElement("City", shippingAddress.City), _
                                             New XElement("State", shippingAddress.State), _
                                             New XElement("Postcode", shippingAddress.Postcode), _
                                             New XElement("Country", shippingAddress.Country))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each line item becomes an "OrderLine" child in list order; Nothing items are skipped by Add.
    ''' </summary>
    Private Function WooCommerceOrderLinesToXElement(orderLines As List(Of Valtatia.WooCommerce.WooCommerceOrderLineItem), elementName As String) As XElement
        If orderLines IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each ol In orderLines
                x.Add(WooCommerceOrderLineItemToXElement(ol, "OrderLine"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes quantity, unit price and both before-discount and after-discount line totals, so the
    ''' discount applied to a line can be recovered from the XML by subtraction.
    ''' </summary>
    Private Function WooCommerceOrderLineItemToXElement(lineItem As Valtatia.WooCommerce.WooCommerceOrderLineItem, elementName As String) As XElement
        If lineItem IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", lineItem.ID), _
                                             New XElement("Name", lineItem.Name), _
                                             New XElement("ProductID", lineItem.ProductID), _
                                             New XElement("Code", lineItem.Code), _
                                             New XElement("VariationID", lineItem.VariationID), _
                                             New XElement("Quantity", lineItem.Quantity), _
                                             New XElement("LineTotalIncBeforeDiscounts", lineItem.LineTotalIncBeforeDiscounts), _
                                             New XElement("PricePerUnitEx", lineItem.PricePerUnitEx), _
                                             New XElement("LineTotalExBeforeDiscounts", lineItem.LineTotalExBeforeDiscounts), _
                                             New XElement("LineTotalTaxBeforeDiscounts", lineItem.LineTotalTaxBeforeDiscounts), _
                                             New XElement("LineTotalInc", lineItem.LineTotalInc), _
                                             New XElement("LineTotalEx", lineItem.LineTotalEx), _
                                             New XElement("LineTotalTax", lineItem.LineTotalTax))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Declared without an As clause, so with Option Strict Off it returns Object; the XElement
    ''' constructor in the order converter accepts that as content either way.
    ''' </summary>
    Private Function WooCommerceOrderShippingLinesToXElement(shippingLines As List(Of Valtatia.WooCommerce.WooCommerceOrderShippingLine), elementName As String)
        If shippingLines IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each sl In shippingLines
                x.Add(WooCommerceOrderShippingLineToXElement(sl, "ShippingLine"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Also returns Object because it has no As clause; it writes the shipping method ID and title
    ''' with its inc, ex and tax totals.
    ''' </summary>
    Private Function WooCommerceOrderShippingLineToXElement(shippingLine As Valtatia.WooCommerce.WooCommerceOrderShippingLine, elementName As String)
        If shippingLine IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", shippingLine.ID), _
                                             New XElement("MethodID", shippingLine.MethodID), _
                                             New XElement("MethodTitle", shippingLine.MethodTitle), _
                                             New XElement("TotalInc", shippingLine.TotalInc), _
                                             New XElement("TotalEx", shippingLine.TotalEx), _
                                             New XElement("TotalTax", shippingLine.TotalTax))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing list gives Nothing and an empty list gives an empty "CouponLines" element; each
    ''' coupon becomes a "CouponLine" child.
    ''' </summary>
    Private Function WooCommerceOrderCouponLinesToXElement(couponLines As List(Of Valtatia.WooCommerce.WooCommerceOrderCouponLine), elementName As String) As XElement
        If couponLines IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each cl In couponLines
                x.Add(WooCommerceOrderCouponLineToXElement(cl, "CouponLine"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the coupon code and the discount it gave in inc, ex and tax forms.
    ''' </summary>
    Private Function WooCommerceOrderCouponLineToXElement(couponLine As Valtatia.WooCommerce.WooCommerceOrderCouponLine, elementName As String) As XElement
        If couponLine IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", couponLine.ID), _
                                             New XElement("CouponCode", couponLine.CouponCode), _
                                             New XElement("DiscountInc", couponLine.DiscountInc), _
                                             New XElement("DiscountEx", couponLine.DiscountEx), _
                                             New XElement("DiscountTax", couponLine.DiscountTax))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each fee line becomes a "FeeLine" child in list order.
    ''' </summary>
    Private Function WooCommerceOrderExtraFeeLinesToXElement(feeLines As List(Of Valtatia.WooCommerce.WooCommerceOrderExtraFeeLine), elementName As String) As XElement
        If feeLines IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each fl In feeLines
                x.Add(WooCommerceOrderExtraFeeLineToXElement(fl, "FeeLine"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other line converters, fee lines carry tax class and tax status along with
    ''' amount, total and total tax.
    ''' </summary>
    Private Function WooCommerceOrderExtraFeeLineToXElement(feeLine As Valtatia.WooCommerce.WooCommerceOrderExtraFeeLine, elementName As String) As XElement
        If feeLine IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", feeLine.ID), _
                                             New XElement("Amount", feeLine.Amount), _
                                             New XElement("Name", feeLine.Name), _
                                             New XElement("TaxClass", feeLine.TaxClass), _
                                             New XElement("TaxStatus", feeLine.TaxStatus), _
                                             New XElement("Total", feeLine.Total), _
                                             New XElement("TotalTax", feeLine.TotalTax))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only entries whose Value is not Nothing and is a primitive, String, Decimal, DateTime
    ''' or TimeSpan, so the ToString in the entry converter gives a plain value. For example, a
    ''' value of 12 (Integer) is written as "12", while a value that is a list or nested object is
    ''' dropped without any trace in the XML.
    ''' </summary>
    Private Function WooCommerceOrderMetaDataEntriesToXElement(metaDataEntries As List(Of WooCommerceOrderMetaDataEntry), elementName As String) As XElement
        If metaDataEntries IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each metaDataEntry In metaDataEntries
                ' The Value check runs before the entry converter is called, which is what keeps
                ' Value.ToString there from seeing Nothing.
                If metaDataEntry.Value IsNot Nothing AndAlso _
                   (metaDataEntry.Value.GetType.IsPrimitive OrElse _
                    TypeOf (metaDataEntry.Value) Is String OrElse _
                    TypeOf (metaDataEntry.Value) Is Decimal OrElse _
                    TypeOf (metaDataEntry.Value) Is DateTime OrElse _
                    TypeOf (metaDataEntry.Value) Is TimeSpan) Then

                    x.Add(WooCommerceOrderMetaDataEntryToXElement(metaDataEntry, "MetaDataEntry"))
                End If
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The key goes in an attribute rather than a child element, so entries can be picked out by
    ''' key. Value.ToString formats Decimal, floating-point and DateTime values with the current
    ''' culture.
    ''' </summary>
    Private Function WooCommerceOrderMetaDataEntryToXElement(metaDataEntry As WooCommerceOrderMetaDataEntry, elementName As String) As XElement
        If metaDataEntry IsNot Nothing Then
            Return New XElement(elementName, New XAttribute("Key", metaDataEntry.Key), _
                                             New XElement("ID", metaDataEntry.ID), _
                                             New XElement("Value", metaDataEntry.Value.ToString))
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The product's Code is written under the element name "PLU", the same name the variation and
    ''' SMS item converters use for their codes.
    ''' </summary>
    Private Function WooCommerceProductToXElement(product As Valtatia.WooCommerce.WooCommerceProduct, elementName As String) As XElement
        If product IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", product.ID), _
                                             New XElement("PLU", product.Code), _
                                             New XElement("Name", product.Name), _
                                             New XElement("RegularPrice", product.RegularPrice), _
                                             New XElement("Weight", product.Weight), _
                                             WooCommerceProductMetaDataEntriesToXElement(product.MetaData, "MetaData"))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same type filter as the order metadata converter, applied to product metadata; variations
    ''' reuse this method for their metadata as well.
    ''' </summary>
    Private Function WooCommerceProductMetaDataEntriesToXElement(metaDataEntries As List(Of WooCommerceProductMetaData), elementName As String) As XElement
        If metaDataEntries IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each metaDataEntry In metaDataEntries
                If metaDataEntry.Value IsNot Nothing AndAlso _
                   (metaDataEntry.Value.GetType.IsPrimitive OrElse _
                    TypeOf (metaDataEntry.Value) Is String OrElse _
                    TypeOf (metaDataEntry.Value) Is Decimal OrElse _
                    TypeOf (metaDataEntry.Value) Is DateTime OrElse _
                    TypeOf (metaDataEntry.Value) Is TimeSpan) Then

                    x.Add(WooCommerceProductMetaDataEntryToXElement(metaDataEntry, "MetaDataEntry"))
                End If
            Next
            Return x
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Key goes in an attribute, ID and the value's ToString text in child elements, matching the
    ''' layout of order metadata entries.
    ''' </summary>
    Private Function WooCommerceProductMetaDataEntryToXElement(metaDataEntry As WooCommerceProductMetaData, elementName As String) As XElement
        If metaDataEntry IsNot Nothing Then
            Return New XElement(elementName, New XAttribute("Key", metaDataEntry.Key), _
                                             New XElement("ID", metaDataEntry.ID), _
                                             New XElement("Value", metaDataEntry.Value.ToString))
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Uses the same element names as the product converter, with Description written under "Name",
    ''' so product and variation snapshots in a failure record have the same shape.
    ''' </summary>
    Private Function WooCommerceProductVariationToXElement(variation As Valtatia.WooCommerce.WooCommerceProductVariation, elementName As String) As XElement
        If variation IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", variation.ID), _
                                             New XElement("PLU", variation.Code), _
                                             New XElement("Name", variation.Description), _
                                             New XElement("RegularPrice", variation.RegularPrice), _
                                             New XElement("Weight", variation.Weight), _
                                             WooCommerceProductMetaDataEntriesToXElement(variation.MetaData, "MetaData"))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The SMS order's OrderID is written under "ID", and its items and delivery details are nested
    ''' through their own converters, which leave them out when Nothing.
    ''' </summary>
    Private Function SmsOrderToXElement(order As Valtatia.SMSOrders.Data.SMSOrder, elementName As String) As XElement
        If order IsNot Nothing Then
            Return New XElement(elementName, New XElement("ID", order.OrderID), _
                                             New XElement("EmployeeID", order.EmployeeID), _
                                             New XElement("CustomerID", order.CustomerID), _
                                             New XElement("SalesRepID", order.SalesRepID), _
                                             New XElement("OrderDate", order.OrderDate), _
                                             New XElement("OrderNumber", order.OrderNumber), _
                                             New XElement("OrderNote", order.OrderNote), _
                                             New XElement("DespatchDate", order.DespatchDate), _
                                             New XElement("DeliveryInstructions", order.DeliveryInstructions), _
                                             SMSOrderItemsToXElement(order.OrderItems, "OrderItems"), _
                                             SMSOrderDeliveryToXElement(order.DeliveryDetails, "DeliveryDetails"))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each SMS order item becomes an "OrderItem" child; a Nothing list leaves the element out.
    ''' </summary>
    Private Function SMSOrderItemsToXElement(orderItems As List(Of SMSOrderItem), elementName As String) As XElement
        If orderItems IsNot Nothing Then
            Dim x As New XElement(elementName)
            For Each orderItem In orderItems
                x.Add(SMSOrderItemToXElement(orderItem, "OrderItem"))
            Next
            Return x
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' ProductCode is written as "PLU", ProductDescription as "Name" and PriceExTax as "PriceEx",
    ''' so these names differ from the property names.
    ''' </summary>
    Private Function SMSOrderItemToXElement(orderItem As SMSOrderItem, elementName As String) As XElement
        If orderItem IsNot Nothing Then
            Return New XElement(elementName, New XElement("ProductID", orderItem.ProductID), _
                                             New XElement("PLU", orderItem.ProductCode), _
                                             New XElement("Name", orderItem.ProductDescription), _
                                             New XElement("Type", orderItem.ItemType), _
                                             New XElement("Quantity", orderItem.Qty), _
                                             New XElement("Notes", orderItem.ItemNotes), _
                                             New XElement("PriceEx", orderItem.PriceExTax), _
                                             New XElement("WeightBased", orderItem.WeightBased), _
                                             New XElement("Taxable", orderItem.Taxable))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The delivery details carry Email, CompanyName and Phone alongside the address fields.
    ''' </summary>
    Private Function SMSOrderDeliveryToXElement(delivery As SMSOrderDelivery, elementName As String) As XElement
        If delivery IsNot Nothing Then
            Return New XElement(elementName, New XElement("Email", delivery.Email), _
                                             New XElement("CompanyName", delivery.CompanyName), _
                                             New XElement("FirstName", delivery.FirstName), _
                                             New XElement("LastName", delivery.LastName), _
                                             New XElement("Address1", delivery.Address1), _
                                             New XElement("Address2", delivery.Address2), _
                                             New XElement("City", delivery.City), _
                                             New XElement("State", delivery.State), _
                                             New XElement("Postcode", delivery.Postcode), _
                                             New XElement("Country", delivery.Country), _
                                             New XElement("Phone", delivery.Phone))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers the whole order as "WooOrder", each order metadata entry as "WooOrder.Meta."
    ''' followed by its key, the first shipping line only as "WooOrder.ShippingLines", and the
    ''' supplier as "Supplier". For example, a metadata entry with key "gift_note" is reachable as
    ''' "WooOrder.Meta.gift_note". order.MetaData is looped over directly, so it must not be
    ''' Nothing.
    ''' </summary>
    Private Function CreateTaggedStringResolver(order As WooCommerceOrder, supplier As WooCommerceSupplier) As TaggedString
        Dim ts As New TaggedString

        ts.SetData("WooOrder", order)
        For Each metaData In order.MetaData
            ts.SetData(String.Format("WooOrder.Meta.{0}", metaData.Key), metaData.Value)
        Next
        ' Only the first shipping line is exposed, and only when the list exists and is not empty;
        ' otherwise the key is never set.
        If order.ShippingLines IsNot Nothing AndAlso order.ShippingLines.Count > 0 Then
            ts.SetData("WooOrder.ShippingLines", order.ShippingLines(0))
        End If
        ts.SetData("Supplier", supplier)

        Return tS
    End Function

    ''' <summary>
    ''' A negative override ID means no override, so the supplier's default CompanyID is used. For
    ''' example, with pickup true and CompanyIDLocalPickup = -1 the result is CompanyID, while with
    ''' pickup false and CompanyIDDelivery = 7 the result is 7. Zero counts as a valid override.
    ''' </summary>
    Private Function GetCompanyID(supplier As WooCommerceSupplier, isLocalPickup As Boolean) As Integer
        If isLocalPickup AndAlso supplier.CompanyIDLocalPickup >= 0 Then
            Return supplier.CompanyIDLocalPickup
        ElseIf Not isLocalPickup AndAlso supplier.CompanyIDDelivery >= 0 Then
            Return supplier.CompanyIDDelivery
        End If
        Return supplier.CompanyID
    End Function

    ''' <summary>
    ''' Tries the keys in list order and stops at the first value that is a non-empty String; a
    ''' non-string value counts as missing because of TryCast. If nothing matches, the result is
    ''' whatever the last key gave, so with keys {"a", "b"} where "a" has no value and "b" holds ""
    ''' the result is "". An empty key list gives Nothing. Callers should test the result with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Private Function SearchMetaData(lineItem As WooCommerceOrderLineItem, keys As List(Of String)) As String
        Dim pickupLocation As String = Nothing
        For Each key In keys
            pickupLocation = TryCast(lineItem.MetaDataValue(key), String)
            If Not String.IsNullOrEmpty(pickupLocation) Then
                Exit For
            End If
        Next

        Return pickupLocation
    End Function

    ''' <summary>
    ''' Same first-non-empty-string search as the line-item overload, applied to product metadata.
    ''' </summary>
    Private Function SearchMetaData(product As WooCommerceProduct, keys As List(Of String)) As String
        Dim pickupLocation As String = Nothing
        For Each key In keys
            pickupLocation = TryCast(product.MetaDataValue(key), String)
            If Not String.IsNullOrEmpty(pickupLocation) Then
                Exit For
            End If
        Next

        Return pickupLocation
    End Function

    ''' <summary>
    ''' Same first-non-empty-string search again, applied to variation metadata.
    ''' </summary>
    Private Function SearchMetaData(variation As WooCommerceProductVariation, keys As List(Of String)) As String
        Dim pickupLocation As String = Nothing
        For Each key In keys
            pickupLocation = TryCast(variation.MetaDataValue(key), String)
            If Not String.IsNullOrEmpty(pickupLocation) Then
                Exit For
            End If
        Next

        Return pickupLocation
    End Function

    ''' <summary>
    ''' Returns True as soon as any shipping line's MethodID appears in the supplier's
    ''' ApiLocalPickupMethodIDs, and False when none match or there are no shipping lines.
    ''' order.ShippingLines must not be Nothing, because Count is read without a check.
    ''' </summary>
    Private Function GetLocalPickup(order As WooCommerceOrder, supplier As WooCommerceSupplier) As Boolean
        If order.ShippingLines.Count > 0 Then
            For Each sl In order.ShippingLines
                If supplier.ApiLocalPickupMethodIDs.Contains(sl.MethodID) Then
                    ' We need to change company if local pickup matches
                    Return True
                End If
            Next
        End If
        Return False
    End Function
End Class
