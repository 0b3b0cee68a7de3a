' Converts incoming SMS order data into the database order, order-detail and delivery records and
' writes them through one connection. The Create functions build new unsaved rows and fill any
' column the source does not supply with a fixed starting value. The Update methods overwrite only
' the source-driven columns of rows that already exist. SaveOrder must run last, because it takes
' the order's OrderID after the header is saved and stamps it onto the delivery and detail rows
' before saving them.
Imports SMSOrders.Data

Friend Class Database

    ''' <summary>
    ''' Returns an unsaved header. Packing, export, lock and printing flags start False, and counts
    ''' and totals start at zero. The employee and fallback location come from the caller rather
    ''' than from the order.
    ''' </summary>
    Friend Shared Function CreateOrder(ByVal soOrder As SMSOrder, ByVal intEmployeeID As Integer, ByVal intLocationID As Integer) As DbSmsOrder
        Dim dsoOrder As New DbSmsOrder
        dsoOrder.EmployeeID = intEmployeeID
        dsoOrder.OrderedDate = soOrder.OrderDate
        dsoOrder.OrderInstructions = soOrder.DeliveryInstructions
        dsoOrder.OrderPackaged = False
        dsoOrder.OrderPickup = soOrder.IsPickup
        dsoOrder.OrderCheckoutDate = soOrder.DespatchDate
        ' The stored flag is the inverse of Active, so an active order is saved with OrderInactive
        ' = False.
        dsoOrder.OrderInactive = Not soOrder.Active
        dsoOrder.OrderNo = soOrder.OrderNumber
        dsoOrder.OrderHalfPackaged = False
        dsoOrder.CompanyID = soOrder.CustomerID
        dsoOrder.OrderNote = soOrder.OrderNote
        dsoOrder.OrderDelivery = False
        dsoOrder.OrderAccountID = soOrder.InvoiceNumber
        dsoOrder.OrderReady = False
        dsoOrder.OrderExported = False
        dsoOrder.OrderHookCount = 0
        dsoOrder.OrderCartonCount = 0
        dsoOrder.OrderSlip = False
        ' The lock time is stamped with the creation moment even though OrderLocked is False.
        dsoOrder.OrderLockDateTime = Now
        dsoOrder.OrderLocked = False
        dsoOrder.OrderUploaded = False
        dsoOrder.OrderUpdatePackedDate = Nothing
        dsoOrder.OrderItemsOrdered = 0
        dsoOrder.OrderItemsPicked = 0
        dsoOrder.OrderTotal = 0
        dsoOrder.CreditInvoiceNum = ""
        dsoOrder.CreditNote = ""
        dsoOrder.CreditReasonID = Nothing
        dsoOrder.SalesRepID = soOrder.SalesRepID
        dsoOrder.FreightCompanyID = Nothing
        dsoOrder.OrderDiscount = 0
        ' The two-argument If keeps the order's own location when it has one, otherwise it uses
        ' the caller's. For example, OrderLocationID Nothing and intLocationID 3 gives 3, while
        ' OrderLocationID 5 gives 5.
        dsoOrder.OrdersLocationID = If(soOrder.OrderLocationID, intLocationID)
        dsoOrder.OrderPrinted = False
        dsoOrder.OrderExportedDate = Nothing
        dsoOrder.OrderSource = soOrder.OrderSource
        dsoOrder.OrderTotalInc = 0
        dsoOrder.OrderCreditID = Nothing
        dsoOrder.OrderFreshCarton = Nothing
        dsoOrder.OrderFrozenCarton = Nothing
        dsoOrder.OrderPalletCount = Nothing
        dsoOrder.OrderIsFromStore = False
        dsoOrder.OrderCreatedSource = soOrder.OrderCreationSource
        dsoOrder.OrderIsSync = Nothing

        Return dsoOrder
    End Function

    ''' <summary>
    ''' Copies only the customer- and source-driven columns. Employee, location, packing state,
    ''' counts, totals and lock fields keep whatever the existing row already holds.
    ''' </summary>
    Friend Shared Sub UpdateOrder(ByVal soOrder As SMSOrder, ByVal dsoOrder As DbSmsOrder)
        dsoOrder.CompanyID = soOrder.CustomerID
        dsoOrder.SalesRepID = soOrder.SalesRepID
        dsoOrder.OrderedDate = soOrder.OrderDate
        dsoOrder.OrderNo = soOrder.OrderNumber
        dsoOrder.OrderNote = soOrder.OrderNote
        dsoOrder.OrderCheckoutDate = soOrder.DespatchDate
        dsoOrder.OrderInstructions = soOrder.DeliveryInstructions
        dsoOrder.OrderSource = soOrder.OrderSource
        dsoOrder.OrderCreatedSource = soOrder.OrderCreationSource
        dsoOrder.OrderInactive = Not soOrder.Active
        dsoOrder.OrderAccountID = soOrder.InvoiceNumber
    End Sub

    ''' <summary>
    ''' Item type, weight-based flag and cost come from the caller, not from the incoming item.
    ''' </summary>
    Friend Shared Function CreateOrderItem(ByVal oiItem As SMSOrderItem, ByVal strItemType As String, ByVal blnWeightBased As Boolean, ByVal decProductCost As Decimal) As DbSmsOrderDetail
        Dim dsodDetail As New DbSmsOrderDetail

        dsodDetail.ProductID = oiItem.ProductID
        dsodDetail.OrderItemType = strItemType
        dsodDetail.ItemUnitPrice = oiItem.Price
        dsodDetail.ItemQuantity = oiItem.Qty
        ' A missing picked weight or count is stored as 0 rather than left null.
        dsodDetail.OrderItemWeight = oiItem.PickedWeight.GetValueOrDefault()
        dsodDetail.OrderItemQuantity = oiItem.PickedCount.GetValueOrDefault()
        dsodDetail.ProductPick = oiItem.HasBeenPicked
        dsodDetail.PriceChangeReason = ""
        dsodDetail.OrderItemWeightBased = blnWeightBased
        dsodDetail.InPickingList = False
        dsodDetail.OrderItemNote = oiItem.ItemNotes
        dsodDetail.OrderDetailsID = Nothing
        dsodDetail.OrderItemPickInfo = Nothing
        dsodDetail.OrderItemCost = decProductCost
        dsodDetail.OrderItemStatusCode = Nothing
        dsodDetail.OrderItemReady = Nothing
        dsodDetail.OrderItemIsProduced = Nothing
        dsodDetail.OrdersDetailMinBBD = Nothing
        dsodDetail.OrdersDetailMaxBBD = Nothing
        dsodDetail.OrdersDetailBatchNo = Nothing
        dsodDetail.OrdersDetailLock = Nothing
        dsodDetail.OrdersDetailLockDate = Nothing
        dsodDetail.OrdersDetailLockMachine = Nothing
        dsodDetail.OrdersDetailLevelUpdated = Nothing
        dsodDetail.OrdersDetailCartonCount = Nothing
        dsodDetail.OrdersDetailCartonPicked = Nothing
        dsodDetail.OrdersDetailOnlineLineID = Nothing
        dsodDetail.OrdersDetailLotNo = Nothing

        Return dsodDetail
    End Function

    ''' <summary>
    ''' Returns False when no existing detail matches, so the caller can create a new line instead.
    ''' Picked weight, count and cost on the matched row are left untouched.
    ''' </summary>
    Friend Shared Function UpdateOrderItem(oiItem As SMSOrderItem, lstOrderItems As List(Of DbSmsOrderDetail)) As Boolean
        ' Matching is by ProductID alone. If the list holds two lines for the same product, only
        ' the first is updated.
        Dim dsod As DbSmsOrderDetail = (From d As DbSmsOrderDetail In lstOrderItems Where (d.ProductID = oiItem.ProductID)).Select(Function(dsod1) dsod1).FirstOrDefault()
        If dsod Is Nothing Then Return False
        ' Unlike CreateOrderItem, the type here comes from the item itself rather than from a
        ' caller-supplied value.
        dsod.OrderItemType = oiItem.ItemType
        dsod.ItemQuantity = oiItem.Qty
        dsod.OrderItemNote = oiItem.ItemNotes
        dsod.ItemUnitPrice = oiItem.Price

        Return True
    End Function

    ''' <summary>
    ''' Every save shares the given connection and optional transaction, so a caller that passes a
    ''' transaction can commit or roll back the header, delivery and details together.
    ''' </summary>
    Friend Shared Sub SaveOrder(ByVal dsoOrder As DbSmsOrder, lstOrderDetails As List(Of DbSmsOrderDetail), ByVal dsodDelivery As DbSmsOrderDelivery, ByVal strInvoiceNoPrefix As String, ByVal scSmsConnection As SqlClient.SqlConnection, Optional ByVal stSmsTransaction As SqlClient.SqlTransaction = Nothing)
        ' The header is saved first because the account number and every child row below read
        ' dsoOrder.OrderID after this save.
        dsoOrder.Save(scSmsConnection, stSmsTransaction)

        ' Only Nothing triggers generation; an empty string is kept as is. For example, prefix
        ' "INV" with OrderID 1052 yields "INV1052", and the header is saved a second time to store
        ' it.
        If dsoOrder.OrderAccountID Is Nothing Then
            dsoOrder.OrderAccountID = strInvoiceNoPrefix & dsoOrder.OrderID
            dsoOrder.Save(scSmsConnection, stSmsTransaction)
        End If

        ' A delivery is optional; when one is given it is linked to this order before it is saved.
        If Not (dsodDelivery Is Nothing) Then
            dsodDelivery.OrderID = dsoOrder.OrderID
            dsodDelivery.Save(scSmsConnection, stSmsTransaction)
        End If

        ' Each detail is stamped with the saved order's ID before the batch save, so lines created
        ' before the header existed still attach to it.
        lstOrderDetails.ForEach(Sub(dsod)
                                    dsod.OrderID = dsoOrder.OrderID
                                End Sub)

        DbSmsOrderDetail.Save(lstOrderDetails, scSmsConnection, stSmsTransaction)
    End Sub

    ''' <summary>
    ''' Each call creates a fresh Guid key, so this suits only new deliveries. Existing ones go
    ''' through UpdateOrderDelivery, which keeps their ID and OrderID.
    ''' </summary>
    Friend Shared Function CreateOrderDelivery(ByVal odDelivery As SMSOrderDelivery) As DbSmsOrderDelivery
        Dim dsodDelivery As New DbSmsOrderDelivery

        dsodDelivery.OrderDeliveryID = Guid.NewGuid
        dsodDelivery.OnlineOrderID = odDelivery.OnlineOrderID
        dsodDelivery.OrderDeliveryEmail = odDelivery.Email
        dsodDelivery.OrderDeliveryCompanyName = odDelivery.CompanyName
        dsodDelivery.OrderDeliveryFirstName = odDelivery.FirstName
        dsodDelivery.OrderDeliveryLastName = odDelivery.LastName
        dsodDelivery.OrderDeliveryAddress1 = odDelivery.Address1
        dsodDelivery.OrderDeliveryAddress2 = odDelivery.Address2
        dsodDelivery.OrderDeliveryCity = odDelivery.City
        dsodDelivery.OrderDeliveryState = odDelivery.State
        dsodDelivery.OrderDeliveryCountry = odDelivery.Country
        dsodDelivery.OrderDeliveryPostcode = odDelivery.Postcode
        dsodDelivery.OrderDeliveryPhone = odDelivery.Phone
        dsodDelivery.OrderDeliveryAllowMarketing = odDelivery.AllowMarketing
        dsodDelivery.OrderDeliveryCompleted = odDelivery.Completed
        dsodDelivery.OrderDeliveryPaid = odDelivery.Paid
        dsodDelivery.OrderDeliveryPaymentReference = odDelivery.PaymentReference
        dsodDelivery.OrderDeliveryPaymentAmount = odDelivery.PaymentAmount

        Return dsodDelivery
    End Function

    ''' <summary>
    ''' The parameter order here is database row first and source second, the reverse of
    ''' UpdateOrder. The key and OrderID are not touched.
    ''' </summary>
    Friend Shared Sub UpdateOrderDelivery(ByVal dsodDelivery As DbSmsOrderDelivery, ByVal odDelivery As SMSOrderDelivery)
        dsodDelivery.OnlineOrderID = odDelivery.OnlineOrderID
        dsodDelivery.OrderDeliveryEmail = odDelivery.Email
        dsodDelivery.OrderDeliveryCompanyName = odDelivery.CompanyName
        dsodDelivery.OrderDeliveryFirstName = odDelivery.FirstName
        dsodDelivery.OrderDeliveryLastName = odDelivery.LastName
        dsodDelivery.OrderDeliveryAddress1 = odDelivery.Address1
        dsodDelivery.OrderDeliveryAddress2 = odDelivery.Address2
        dsodDelivery.OrderDeliveryCity = odDelivery.City
        dsodDelivery.OrderDeliveryState = odDelivery.State
        dsodDelivery.OrderDeliveryCountry = odDelivery.Country
        dsodDelivery.OrderDeliveryPostcode = odDelivery.Postcode
        dsodDelivery.OrderDeliveryPhone = odDelivery.Phone
        dsodDelivery.OrderDeliveryAllowMarketing = odDelivery.AllowMarketing
        dsodDelivery.OrderDeliveryCompleted = odDelivery.Completed
        dsodDelivery.OrderDeliveryPaid = odDelivery.Paid
        dsodDelivery.OrderDeliveryPaymentReference = odDelivery.PaymentReference
        dsodDelivery.OrderDeliveryPaymentAmount = odDelivery.PaymentAmount
    End Sub

End Class
