' Decides from supplier configuration whether an order is a local pickup, and defines the plain
' holders for order line values and their pack details.
Imports System.Data.OleDb
Imports Valtatia.WooCommerce
Imports Valtatia.Utilities

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    ''' <summary>
    ''' There are two configurable tests. The first returns True when any shipping line's method ID
    ''' is in the supplier's pickup list. The second returns True when a metadata field contains any
    ''' configured fragment, ignoring case. Any other source setting returns False.
    ''' </summary>
    Private Function GetLocalPickup(order As WooCommerceOrder, supplier As WooCommerceSupplier) As Boolean

        ' Check whether the customer has selected local pickup
        Select Case supplier.DeliveryOrPickupSource

            Case DeliveryOrPickupSource.ShippingLinesMethodID
                If order.ShippingLines.Count > 0 Then
                    For Each shippingLine In order.ShippingLines
                        If supplier.ApiLocalPickupMethodIDs.Contains(shippingLine.MethodID) Then
                            Return True
                        End If
                    Next
                End If

            Case DeliveryOrPickupSource.OrderMetaDataValue
                ' TryCast gives Nothing for a missing or non-string value, so such orders count as
                ' not being a pickup.
                Dim metaDataValue As String = TryCast(order.MetaDataValue(supplier.ApiLocalPickupMetaDataField), String)?.ToLower
                If metaDataValue IsNot Nothing Then
                    For Each singleValue In supplier.ApiLocalPickupMetaDataValuesPartial
                        ' Both sides are lowered before the substring test. For example, a value
                        ' of "Local Pickup - Store A" becomes "local pickup - store a", which
                        ' contains the fragment "Pickup" once that is lowered to "pickup", so the
                        ' result is True.
                        If metaDataValue.Contains(singleValue.ToLower) Then
                            Return True
                        End If
                    Next
                End If

            Case Else
                ' Something strange is going on. 

        End Select

        Return False

    End Function

    ''' <summary>
    ''' The constructor sets every value except PackDetails. That list starts empty, and callers
    ''' fill it through the read-only reference.
    ''' </summary>
    Private Class OrderLineItem

        Public Property WooLineID As Integer
        Public Property ProductCode As String
        Public Property UnitOfMeasure As String
        Public Property Taxable As Boolean
        Public Property UnitPriceEx As Decimal
        Public Property UnitPriceInc As Decimal
        Public Property Quantity As Decimal
        Public Property WeightBased As Boolean
        Public Property Cost As Decimal
        Public Property Notes As String
        Public ReadOnly Property PackDetails As New List(Of OrderLineItemPackDetails)
        Public Property ItemType As OrderLineItemTypeEnum

        Sub New(wooLineID As Integer, productCode As String, unitOfMeasure As String, taxable As Boolean, unitPriceEx As Decimal, unitPriceInc As Decimal, quantity As Decimal, weightBased As Boolean, cost As Decimal, notes As String, itemType As OrderLineItemTypeEnum)
            Me.WooLineID = wooLineID
            Me.ProductCode = productCode
            Me.UnitOfMeasure = unitOfMeasure
            Me.Taxable = taxable
            Me.UnitPriceEx = unitPriceEx
            Me.UnitPriceInc = unitPriceInc
            Me.Quantity = quantity
            Me.WeightBased = weightBased
            Me.Cost = cost
            Me.Notes = notes
            Me.ItemType = itemType
        End Sub

    End Class

    ''' <summary>
    ''' Both values are fixed at construction. PackCount may be Nothing when no count is known.
    ''' </summary>
    Private Class OrderLineItemPackDetails

        Public ReadOnly Property PackSize As String
        Public ReadOnly Property PackCount As Decimal?

        Sub New(packSize As String, packCount As Decimal?)
            Me.PackSize = packSize
            Me.PackCount = packCount
        End Sub

    End Class
End Class
