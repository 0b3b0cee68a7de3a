' Completes Shopify orders from local SMS orders. For each configured store it reads qualifying
' local orders and, depending on the store's flags, fulfils the matching Shopify order with the
' quantities actually supplied, captures outstanding payment authorisations and closes it, then
' flags the local delivery completed. DoTask drives each run on one open SqlConnection. SMSOrder
' reads the local orders and lines, while SFOrder wraps the downloaded Shopify order and maps its
' codes to local product IDs through the lookup from GetProductCodes. Supplied quantities flow
' from SMS lines into SFOrder lines and are then spent against Shopify fulfillment orders. A
' failing order is logged and left uncompleted for a later run.
Imports Valtatia.Shopify.ApiVersion2023_10
Imports Valtatia.SMSWebOrders.API
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Class clsShopifyComplete
  Inherits clsTaskBase

#Region " Constructor "

  Public Sub New()
    MyBase.New("Shopify", "Complete Orders", New clsSchedule(5))
  End Sub

#End Region

  Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
    ' Cast converts each configured store entry to SupplierEntry and throws InvalidCastException
    ' if any entry is not one, so every store in the settings list is run by this task.
    Return New List(Of SupplierEntry)(ModDeclarations.Settings.ShopifyStores.Cast(Of SupplierEntry))
  End Function

  Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
    ' No per-store switch is checked here; which steps run for a store is decided inside DoTask by
    ' its EnableOrderFulfillment, EnablePaymentCapture and EnableOrderClose flags.
    Return True
  End Function

  Protected Overrides Sub TaskProc(seSupplier As SupplierEntry, blnIsManualRun As Boolean)
    ' DoTask takes a ShopifySupplier, so the entry is narrowed implicitly and must be a
    ' ShopifySupplier at run time or the conversion fails before any work is done.
    DoTask(seSupplier)
  End Sub

#Region " Task Methods "

  ''' <summary>
  ''' Runs one pass for a single store. All database work shares one connection. The API client is
  ''' seeded with the stored auth data, which is written back to the supplier at the end so that a
  ''' token obtained or refreshed during the run is kept.
  ''' </summary>
  Public Sub DoTask(supplier As ShopifySupplier)
    Dim saApi As New ShopifyApi(supplier.ApiUrl, supplier.ApiKey, supplier.ApiPassword, supplier.ApiAccessToken, supplier.ApiAuthMethod)
    saApi.ApiAccessTokenObject = supplier.ShopifyAuthData

    Using cnConnection As New SqlConnection(supplier.SMSConnectionString)
      cnConnection.Open()

      ' Load lookup dictionary
      Dim dicProductCodes As Dictionary(Of String, Integer) = GetProductCodes(cnConnection)

      ' Cycle through orders
      Dim lstOrders As List(Of SMSOrder) = SMSOrder.LoadOrdersReadyForUpload(cnConnection, supplier)
      ' Orders are processed one at a time. The Try inside the loop means an error skips only that
      ' order, which stays uncompleted and is selected again on the next run.
      For Each soOrder As SMSOrder In lstOrders
        LogDebug("Processing OrderID " & soOrder.OrderID & " (ShopifyOrderID " & soOrder.ShopifyOrderID & ")...")

        Try
          ' Load corresponding Shopify order
          If supplier.EnableOrderFulfillment OrElse supplier.EnablePaymentCapture OrElse supplier.EnableOrderClose Then
            ' The Shopify order and its transactions are downloaded only when at least one Shopify
            ' step is enabled; with all three off, the local order is simply marked completed. A
            ' missing order is turned into an exception so that it is logged rather than marked
            ' completed.
            Dim objShopifyFullOrder As ShopifyOrder = saApi.DownloadOrder(soOrder.ShopifyOrderID)
            If objShopifyFullOrder Is Nothing Then
              Throw New ApplicationException("Shopify order " & soOrder.ShopifyOrderID & " not found.")
            End If
            Dim lstTransactions As List(Of ShopifyOrderTransaction) = saApi.DownloadOrderTransactions(soOrder.ShopifyOrderID)

            ' Building SFOrder resolves every coded Shopify line to a local ProductID and may call
            ' the API for variant codes. An unknown product or weight variant throws here and
            ' aborts this order before anything is sent to Shopify.
            Dim sfoOrder As New SFOrder(saApi, supplier, objShopifyFullOrder, lstTransactions, dicProductCodes)

            ' Fulfill the order
            If supplier.EnableOrderFulfillment AndAlso objShopifyFullOrder.FulfillmentStatus <> ShopifyOrderFulfillmentStatusEnum.Fulfilled AndAlso
              objShopifyFullOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.Cancelled AndAlso
              objShopifyFullOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.Refunded Then
              ' Fulfilment is skipped for orders already fulfilled, cancelled or refunded.
              ' Supplied quantities are copied from the local lines first because
              ' PopulateFulfillmentOrderLineQuantities spends them per fulfillment order.
              FillSuppliedQuantities(sfoOrder, soOrder)

              Dim lstFulfillmentOrders As List(Of ShopifyFulfillmentOrder) = saApi.DownloadFulfillmentOrdersForOrder(soOrder.ShopifyOrderID)
              For Each soFulfillmentOrder As ShopifyFulfillmentOrder In lstFulfillmentOrders
                ' Filling this fulfillment and then re-saving it will actually shift the supplied items to the already existing fulfillment
                ' See https://shopify.dev/docs/api/admin-rest/2023-10/resources/fulfillment#create-fulfillment-for-fulfillment-order

                ' Populate the fulfillment order line quantities for the fulfillment
                sfoOrder.PopulateFulfillmentOrderLineQuantities(soFulfillmentOrder)
                ' Each fulfillment order line's Quantity has just been overwritten with what can
                ' actually be shipped, so lines with nothing supplied are sent with zero.
                saApi.CreateFulfillmentForFulfillmentOrder(soFulfillmentOrder.ID, soFulfillmentOrder.LineItems, supplier.FulfillmentNotifyCustomer)
              Next
            End If

            ' Capture the payment
            If supplier.EnablePaymentCapture AndAlso objShopifyFullOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.Paid Then
              ' The amount to capture comes from the local order's tax-inclusive total, not from
              ' Shopify's, and only authorisations without an existing capture are used. This step
              ' is skipped when Shopify already reports the order as paid.
              Dim lstPaymentCaptureTransactions As List(Of ShopifyOrderTransaction) = CreatePaymentCapture(soOrder.OrderTotalIncTax, lstTransactions)
              For Each stTransaction As ShopifyOrderTransaction In lstPaymentCaptureTransactions
                ' Captures are posted one by one. If one fails, those already posted stay posted,
                ' the rest are not sent, and the order is left uncompleted.
                saApi.CreateOrderTransaction(sfoOrder.ID, stTransaction)
              Next
            End If

            ' Close the order
            If supplier.EnableOrderClose Then
              ' Closing runs whenever it is enabled, whether or not fulfilment or capture ran for
              ' this order.
              saApi.CloseOrder(sfoOrder.ID)
            End If
          End If

          ' Mark as completed
          soOrder.MarkCompleted(cnConnection)
          LogInfo("OrderID " & soOrder.OrderID & " (ShopifyOrderID " & soOrder.ShopifyOrderID & ") has been completed.")
        Catch ex As Exception
          ' The error is logged with both IDs and swallowed so the loop moves on; MarkCompleted
          ' was not reached for this order.
          LogError(ex, "OrderID " & soOrder.OrderID & " (ShopifyOrderID " & soOrder.ShopifyOrderID & ")")
        End Try
      Next soOrder

      cnConnection.Close()
    End Using

    ' The possibly refreshed token object is copied back to the supplier. This is reached only if
    ' no exception escaped the connection block, such as a failed Open or order query.
    supplier.ShopifyAuthData = saApi.ApiAccessTokenObject
  End Sub

  ''' <summary>
  ''' Builds a map from product PLU code to ProductID for resolving Shopify product codes. Codes are
  ''' matched case-sensitively by the dictionary's default string comparer.
  ''' </summary>
  Private Function GetProductCodes(scConnection As SqlConnection) As Dictionary(Of String, Integer)
    Dim dicOut As New Dictionary(Of String, Integer)

    ' Rows are ordered by ProductInactive descending, and later rows overwrite earlier ones. When
    ' several products share a code, the ID kept comes from a row with the lowest ProductInactive
    ' value.
    Const strSql = "SELECT [ProductPLUCode], [ProductID] FROM [Product] ORDER BY [ProductInactive] DESC"
    Using cmCommand As New SqlCommand(strSql, scConnection)
      Using drReader As SqlDataReader = cmCommand.ExecuteReader()
        Try
          While drReader.Read()
            If dicOut.ContainsKey(CStr(drReader(0))) Then
              dicOut(CStr(drReader(0))) = CInt(drReader(1))
            Else
              dicOut.Add(CStr(drReader(0)), CInt(drReader(1)))
            End If
          End While
        Finally
          drReader.Close()
        End Try
      End Using
    End Using

    Return dicOut
  End Function

  ''' <summary>
  ''' Spreads each local line's supplied quantity over the Shopify lines with the same ProductID, in
  ''' Shopify line order, never exceeding what is still unsupplied on a line. For example, 3
  ''' supplied against two lines ordering 2 each leaves the lines at 2 and 1. Any quantity beyond
  ''' what the lines ordered is dropped.
  ''' </summary>
  Private Sub FillSuppliedQuantities(sfoOrder As SFOrder, smsoOrder As SMSOrder)
    For Each liItem As SMSOrder.LineItem In smsoOrder.LineItems
      Dim decRemainingQuantityToFind As Decimal = liItem.SuppliedQuantity

      For Each liFulfillmentOrderItem In sfoOrder.LineItems
        If liFulfillmentOrderItem.ProductID = liItem.ProductID Then
          ' Find out how many of this product we can fetch
          Dim decAllocateToThisLine As Decimal = Math.Min(decRemainingQuantityToFind, liFulfillmentOrderItem.OrderedQuantity - liFulfillmentOrderItem.SuppliedQuantity)
          If decAllocateToThisLine > 0 Then
            ' The setter stores a whole count of Shopify units by rounding Value /
            ' QuantityMultiplier, so the stored amount can differ from the allocation. With a
            ' multiplier of 0.5, adding 1.2 stores 2 units, and SuppliedQuantity reads back 1.0.
            liFulfillmentOrderItem.SuppliedQuantity += decAllocateToThisLine
            decRemainingQuantityToFind -= decAllocateToThisLine
          End If

          If decRemainingQuantityToFind <= 0 Then Exit For
        End If
      Next liFulfillmentOrderItem
    Next liItem
  End Sub

  ''' <summary>
  ''' Builds, but does not send, capture transactions that draw the balance from authorisations not
  ''' yet captured. The balance is first rounded up to whole cents, so 12.341 becomes 12.35.
  ''' </summary>
  Private Function CreatePaymentCapture(decAmount As Decimal, lstTransactions As List(Of ShopifyOrderTransaction)) As List(Of ShopifyOrderTransaction)
    Dim lstCaptureTransactions As New List(Of ShopifyOrderTransaction)
    Dim dicPaymentTransactions As New Dictionary(Of Long, ShopifyOrderTransaction)

    ' Round up balance due
    decAmount = Math.Ceiling(decAmount * 100) / 100

    ' Every authorisation is collected by its ID. A repeated ID makes Add throw, which fails the
    ' order in DoTask.
    For Each otTransaction As ShopifyOrderTransaction In lstTransactions
      If otTransaction.Kind = ShopifyOrderTransactionKindEnum.Authorization Then
        dicPaymentTransactions.Add(otTransaction.ID, otTransaction)
      End If
    Next otTransaction

    For Each otCapture As ShopifyOrderTransaction In lstTransactions
      ' An authorisation whose ID appears as the ParentID of any capture is treated as already
      ' captured and dropped, whatever that capture's amount.
      If otCapture.Kind = ShopifyOrderTransactionKindEnum.Capture AndAlso dicPaymentTransactions.ContainsKey(otCapture.ParentID) Then
        dicPaymentTransactions.Remove(otCapture.ParentID)
      End If
    Next otCapture

    ' The loop stops once the balance reaches zero, so surplus authorisations are left untouched.
    ' If the authorisations total less than the balance, the shortfall is not captured.
    For Each otAuthorization As ShopifyOrderTransaction In dicPaymentTransactions.Values
      If decAmount <= 0 Then Exit For
      ' Each uncaptured authorisation is captured up to what is still owed, and the captured
      ' amount is then deducted from the balance. For example, a balance of 30.00
      ' with authorisations of 20.00 and 15.00 gives captures of 20.00 and 10.00.
      Dim otCapture As New ShopifyOrderTransaction With {
          .ParentID = otAuthorization.ID,
          .Kind = ShopifyOrderTransactionKindEnum.Capture,
          .Currency = otAuthorization.Currency,
          .Amount = Math.Min(decAmount, otAuthorization.Amount)
        }
      decAmount -= otCapture.Amount

      lstCaptureTransactions.Add(otCapture)
    Next

    Return lstCaptureTransactions
  End Function

#End Region

#Region " Local Classes "

  ''' <summary>
  ''' A local order delivery awaiting completion, read from the Orders, OrdersDelivery and
  ''' OrdersDetails tables, with its lines loaded after the order rows.
  ''' </summary>
  Private Class SMSOrder
    Private m_aliLineItems As LineItem()

    Public ReadOnly Property OrderDeliveryID As Guid
    Public ReadOnly Property OrderID As Integer
    Public ReadOnly Property OrderTotalExTax As Decimal
    Public ReadOnly Property OrderTotalIncTax As Decimal
    Public ReadOnly Property LineItems As LineItem()
      Get
        Return m_aliLineItems
      End Get
    End Property
    Public ReadOnly Property ShopifyOrderID As Long

    ''' <summary>
    ''' Column ordinals follow the SELECT list in LoadOrdersReadyForUpload; OnlineOrderID is taken
    ''' as the Shopify order ID.
    ''' </summary>
    Private Sub New(drReader As SqlDataReader)
      _OrderDeliveryID = drReader(0)
      _OrderID = CInt(drReader(1))
      _ShopifyOrderID = CLng(drReader(2))
      _OrderTotalExTax = drReader(3)
      _OrderTotalIncTax = drReader(4)
    End Sub

    ''' <summary>
    ''' Selects deliveries not yet completed whose order is flagged inactive and is exported or
    ''' printed, and whose summed line totals (price times weight or quantity) are not negative. The
    ''' inner join means orders without detail lines are never returned.
    ''' </summary>
    Public Shared Function LoadOrdersReadyForUpload(scConnection As SqlConnection, supplier As ShopifySupplier) As List(Of SMSOrder)
      Dim lstOrders As New List(Of SMSOrder)

      Dim strSql As String
      ' Where the Orders table has an OrderCreatedSource column, the query also restricts to
      ' orders created from Shopify. Databases without that column get every qualifying order.
      If ColumnExists(scConnection, "Orders", "OrderCreatedSource") Then
        strSql = "SELECT odel.[OrderDeliveryID], o.[OrderID], odel.[OnlineOrderID], ISNULL(o.[OrderTotal], 0), ISNULL(o.[OrderTotalInc], 0)
FROM [Orders] o
INNER JOIN [OrdersDelivery] odel ON odel.[OrderID] = o.[OrderID]
INNER JOIN (SELECT [OrderID], SUM((CASE WHEN [OrderItemWeightBased] = 1 THEN [ItemUnitPrice] * [OrderItemWeight] ELSE [ItemUnitPrice] * [OrderItemQuantity] END)) AS [TotalEx] FROM [OrdersDetails] GROUP BY [OrderID]) od ON od.[OrderID] = o.[OrderID]
WHERE (odel.[OrderDeliveryCompleted] IS NULL OR odel.[OrderDeliveryCompleted] = 0)
AND o.[OrderInactive] = 1 AND (o.[OrderExported] = 1 OR o.[OrderPrinted] = 1) AND od.[TotalEx] >= 0 AND o.[OrderCreatedSource] = 'Shopify'"
      Else
        strSql = "SELECT odel.[OrderDeliveryID], o.[OrderID], odel.[OnlineOrderID], ISNULL(o.[OrderTotal], 0), ISNULL(o.[OrderTotalInc], 0)
FROM [Orders] o
INNER JOIN [OrdersDelivery] odel ON odel.[OrderID] = o.[OrderID]
INNER JOIN (SELECT [OrderID], SUM((CASE WHEN [OrderItemWeightBased] = 1 THEN [ItemUnitPrice] * [OrderItemWeight] ELSE [ItemUnitPrice] * [OrderItemQuantity] END)) AS [TotalEx] FROM [OrdersDetails] GROUP BY [OrderID]) od ON od.[OrderID] = o.[OrderID]
WHERE (odel.[OrderDeliveryCompleted] IS NULL OR odel.[OrderDeliveryCompleted] = 0)
AND o.[OrderInactive] = 1 AND (o.[OrderExported] = 1 OR o.[OrderPrinted] = 1) AND od.[TotalEx] >= 0"
      End If

      Using cmCommand As New SqlCommand(strSql, scConnection)
        Using drReader As SqlDataReader = cmCommand.ExecuteReader()
          Try
            While drReader.Read()
              lstOrders.Add(New SMSOrder(drReader))
            End While
          Finally
            drReader.Close()
          End Try
        End Using
      End Using

      ' Lines are read only after the order reader is closed, because SqlClient allows one open
      ' reader per connection unless multiple active result sets are enabled.
      For Each soOrder In lstOrders
        soOrder.LoadLines(scConnection, supplier)
      Next

      Return lstOrders
    End Function

    ''' <summary>
    ''' Looks the column up case-insensitively in INFORMATION_SCHEMA.COLUMNS. The table name is
    ''' matched in any schema, so a same-named table elsewhere also counts.
    ''' </summary>
    Private Shared Function ColumnExists(scConnection As SqlConnection, strTable As String, strField As String) As Boolean
      Const INFORMATION_SCHEMA_QUERY As String = "SELECT 1 FROM [INFORMATION_SCHEMA].[COLUMNS] WHERE LOWER([table_name]) = LOWER(@Table) AND LOWER([column_name]) = LOWER(@Field)"
      Using cmCommand As New SqlCommand(INFORMATION_SCHEMA_QUERY, scConnection)
        cmCommand.Parameters.Add("@Table", SqlDbType.NVarChar).Value = strTable
        cmCommand.Parameters.Add("@Field", SqlDbType.NVarChar).Value = strField
        Using drReader As SqlDataReader = cmCommand.ExecuteReader()
          Try
            If drReader.Read Then
              Return True
            End If
            Return False
          Finally
            drReader.Close()
          End Try
        End Using
      End Using
    End Function

    Private Sub LoadLines(scConnection As SqlConnection, supplier As ShopifySupplier)
      m_aliLineItems = LineItem.Load(scConnection, supplier, OrderID).ToArray()
    End Sub

    ''' <summary>
    ''' Once the flag is set, the delivery no longer matches the load query, so it is not processed
    ''' again.
    ''' </summary>
    Public Sub MarkCompleted(scConnection As SqlConnection)
      Const UPDATE_QUERY As String = "UPDATE [OrdersDelivery] SET [OrderDeliveryCompleted] = 1 WHERE [OrderDeliveryID] = @OrderDeliveryID"
      Using cmCommand As New SqlCommand(UPDATE_QUERY, scConnection)
        cmCommand.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier).Value = OrderDeliveryID
        cmCommand.ExecuteNonQuery()
      End Using
    End Sub

#Region " Local Classes "

    ''' <summary>
    ''' A local order line. Its supplied quantity is the weight for weight-based lines and the item
    ''' count otherwise.
    ''' </summary>
    Public Class LineItem
      Public ReadOnly Property WeightBased As Boolean
      Public ReadOnly Property ProductID As Integer
      Public ReadOnly Property SuppliedQuantity As Decimal
      Public ReadOnly Property PricePerUnit As Decimal
      Public ReadOnly Property Taxable As Boolean
      Public ReadOnly Property LinePriceTotalExTax As Decimal
      Public ReadOnly Property LinePriceTotalIncTax As Decimal

      Private Sub New(supplier As ShopifySupplier, drReader As SqlDataReader)
        _ProductID = drReader(0)
        _WeightBased = CBool(drReader(1))
        If WeightBased Then
          _SuppliedQuantity = drReader(2)
        Else
          _SuppliedQuantity = drReader(3)
        End If
        _PricePerUnit = drReader(4)
        _Taxable = CBool(drReader(5))

        ' Example: 2.5 at 4.00 gives 10.00 ex tax. With a taxable product and a TaxRate of 0.1,
        ' the inc-tax total is 11.00.
        _LinePriceTotalExTax = PricePerUnit * SuppliedQuantity
        If Taxable Then
          ' SMS operates as if it is applying a tax rate, the maths is different when stores have been set up with "prices include tax" option.
          _LinePriceTotalIncTax = LinePriceTotalExTax * (1 + supplier.TaxRate)
        Else
          _LinePriceTotalIncTax = LinePriceTotalExTax
        End If
      End Sub

      ''' <summary>
      ''' Reads every detail row for one order. The inner join to Product drops lines whose product
      ''' row is missing.
      ''' </summary>
      Public Shared Function Load(scConnection As SqlConnection, supplier As ShopifySupplier, intOrderID As Integer) As List(Of LineItem)
        Dim lstLineItems As New List(Of LineItem)

        Const INFORMATION_SCHEMA_QUERY As String = "SELECT od.[ProductID], od.[OrderItemWeightBased], od.[OrderItemWeight], od.[OrderItemQuantity], od.[ItemUnitPrice], p.[ProductTax]
FROM [OrdersDetails] od
INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID]
WHERE od.[OrderID] = @OrderID"
        Using cmCommand As New SqlCommand(INFORMATION_SCHEMA_QUERY, scConnection)
          cmCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
          Using drReader As SqlDataReader = cmCommand.ExecuteReader()
            Try
              While drReader.Read
                lstLineItems.Add(New LineItem(supplier, drReader))
              End While
            Finally
              drReader.Close()
            End Try
          End Using
        End Using

        Return lstLineItems
      End Function
    End Class

#End Region
  End Class

  ''' <summary>
  ''' A Shopify-side view of an order, used to size fulfilments. Its lines carry mutable supplied
  ''' counts that FillSuppliedQuantities fills and PopulateFulfillmentOrderLineQuantities consumes.
  ''' </summary>
  Private Class SFOrder
    Public ReadOnly Property ID As Long
    Public ReadOnly Property LineItems As LineItem()
    Public ReadOnly Property OrderTotalExTax As Decimal
    Public ReadOnly Property OrderTotalIncTax As Decimal
    Public ReadOnly Property GiftCardPaymentTotal As Decimal

    Public Sub New(saApi As ShopifyApi, supplier As ShopifySupplier, soOrder As ShopifyOrder, lstTransactions As List(Of ShopifyOrderTransaction), dicProductCodes As Dictionary(Of String, Integer))
      _ID = soOrder.ID
      _LineItems = LineItem.Load(saApi, supplier, soOrder.LineItems, dicProductCodes).ToArray()
      ' Both totals add shop-currency shipping to the line totals. The gift card total sums every
      ' transaction amount whose gateway is gift_card, whatever its kind.
      _OrderTotalExTax = LineItems.Select(Function(liItem As LineItem) liItem.LineTotalExTax).Sum() + soOrder.TotalShippingPriceSet.ShopMoney.Amount
      _OrderTotalIncTax = LineItems.Select(Function(liItem As LineItem) liItem.LineTotalIncTax).Sum() + soOrder.TotalShippingPriceSet.ShopMoney.Amount
      _GiftCardPaymentTotal = lstTransactions.Where(Function(sotTransaction As ShopifyOrderTransaction) sotTransaction.Gateway = "gift_card").Select(Function(sotTransaction As ShopifyOrderTransaction) sotTransaction.Amount).Sum()
    End Sub

    ''' <summary>
    ''' Sets each fulfillment order line's Quantity to what can be shipped, capped by the supplied
    ''' count still unspent on the matching order line, and deducts it. This stops several
    ''' fulfillment orders for the same line from reusing the same supply. For example, 3 supplied
    ''' against fulfillment orders asking for 2 and 2 gives 2, then 1.
    ''' </summary>
    Public Sub PopulateFulfillmentOrderLineQuantities(sfoFulfillmentOrder As ShopifyFulfillmentOrder)
      ' The lookup is rebuilt on each call but holds the same LineItem objects, so deductions
      ' persist from one fulfillment order to the next.
      Dim liLines As ILookup(Of Long, LineItem) = LineItems.ToLookup(Function(li As LineItem) li.ID)
      For Each liLine As ShopifyFulfillmentOrderLineItem In sfoFulfillmentOrder.LineItems
        ' Lines without a code were never added to LineItems, so they find nothing here and are
        ' set to zero.
        Dim liCorrespondingItem As LineItem = liLines(liLine.LineItemID.Value).FirstOrDefault()
        If liCorrespondingItem Is Nothing Then
          ' Not able to fulfill this item
          liLine.Quantity = 0
        Else
          Dim intToFulfill As Integer = Math.Min(liLine.Quantity, liCorrespondingItem.SuppliedQuantityPremultiplied)
          liLine.Quantity = intToFulfill

          liCorrespondingItem.SuppliedQuantityPremultiplied -= intToFulfill
        End If
      Next
    End Sub

#Region " Local Classes "

    ''' <summary>
    ''' One coded Shopify order line. Quantities are held as whole Shopify counts (premultiplied)
    ''' and exposed in converted units by multiplying by QuantityMultiplier, so 3 units of a variant
    ''' with multiplier 0.5 give an ordered quantity of 1.5.
    ''' </summary>
    Public Class LineItem
      Public ReadOnly Property ID As Long
      Public ReadOnly Property ProductID As Integer
      Public ReadOnly Property Product As ProductData
      Public ReadOnly Property LineTotalExTax As Decimal
      Public ReadOnly Property LineTotalIncTax As Decimal
      Public ReadOnly Property Taxable As Boolean
      Public ReadOnly Property OrderedQuantityPremultiplied As Integer
      Public ReadOnly Property OrderedQuantity As Decimal
        Get
          Return OrderedQuantityPremultiplied * Product.QuantityMultiplier
        End Get
      End Property
      Public Property SuppliedQuantityPremultiplied As Integer
      Public Property SuppliedQuantity As Decimal
        Get
          Return SuppliedQuantityPremultiplied * Product.QuantityMultiplier
        End Get
        Set(Value As Decimal)
          SuppliedQuantityPremultiplied = Math.Round(Value / Product.QuantityMultiplier)
        End Set
      End Property

      Public Sub New(saApi As ShopifyApi, supplier As ShopifySupplier, soliLineItem As ShopifyOrderLineItem, dicProductCodes As Dictionary(Of String, Integer))
        _ID = soliLineItem.ID
        _Product = New ProductData(supplier, soliLineItem.Code)
        _OrderedQuantityPremultiplied = soliLineItem.Quantity
        ' Line totals use the Shopify count, not the converted quantity.
        _LineTotalExTax = soliLineItem.UnitPriceEx * OrderedQuantityPremultiplied
        _LineTotalIncTax = soliLineItem.UnitPriceInc * OrderedQuantityPremultiplied
        _Taxable = soliLineItem.Taxable

        Dim strProductCode As String = Product.Code
        ' The code parsed from the line is used unless it is empty, in which case the variant's
        ' code is fetched from the API. A code missing from the lookup throws and fails the whole
        ' order.
        If String.IsNullOrEmpty(strProductCode) Then
          Dim stpCorrespondingVariant As ShopifyProductVariant = saApi.DownloadProductVariant(soliLineItem.VariantID)
          strProductCode = stpCorrespondingVariant.Code
        End If

        If dicProductCodes.ContainsKey(strProductCode) Then
          _ProductID = dicProductCodes(strProductCode)
        Else
          Throw New ApplicationException("Product for product code """ & strProductCode & """ not found")
        End If
      End Sub

      Public Shared Function Load(saApi As ShopifyApi, supplier As ShopifySupplier, lstItems As List(Of ShopifyOrderLineItem), dicProductCodes As Dictionary(Of String, Integer)) As List(Of LineItem)
        Dim lstLineItems As New List(Of LineItem)
        For Each soliLineItem In lstItems
          ' Lines with no code are skipped, so they have no entry in SFOrder.LineItems and are
          ' fulfilled with zero.
          If Not String.IsNullOrEmpty(soliLineItem.Code) Then lstLineItems.Add(New LineItem(saApi, supplier, soliLineItem, dicProductCodes))
        Next
        Return lstLineItems
      End Function

#Region " Local Classes "

      Public Class ProductData
        Public ReadOnly Property Code As String
        Public ReadOnly Property VariantCode As String
        Public ReadOnly Property WeightBased As Boolean
        Public ReadOnly Property QuantityMultiplier As Decimal

        ''' <summary>
        ''' Splits a variant code at the first delimiter. Without a delimiter, the whole string is
        ''' the product code and the multiplier is 1. With a delimiter, the string must equal base
        ''' code, delimiter and the Identifier of a configured weight variant, whose WeightKg
        ''' becomes the multiplier. For example, with delimiter "/" and a variant with Identifier
        ''' 500G and WeightKg 0.5, "ABC/500G" gives code "ABC" and multiplier 0.5. A string that
        ''' matches no variant throws, and so does one with a second delimiter.
        ''' </summary>
        Public Sub New(supplier As ShopifySupplier, strVariantCode As String)
          _VariantCode = strVariantCode
          If strVariantCode.Contains(supplier.VariantDelimiter) Then
            ' Find out if it's a weight-based item
            _Code = strVariantCode.Substring(0, strVariantCode.IndexOf(supplier.VariantDelimiter))
            _WeightBased = True

            For Each swvWeightVariant As ShopifySupplierWeightVariant In supplier.WeightVariants
              If strVariantCode = Code & supplier.VariantDelimiter & swvWeightVariant.Identifier Then
                _QuantityMultiplier = swvWeightVariant.WeightKg
                Exit Sub
              End If
            Next swvWeightVariant
            Throw New ApplicationException("Variant not found: " & strVariantCode)
          Else
            _Code = strVariantCode
            _WeightBased = False
            _QuantityMultiplier = 1
          End If
        End Sub
      End Class

#End Region
    End Class

#End Region
  End Class

#End Region
End Class
