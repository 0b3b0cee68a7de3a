' Completes WooCommerce orders once the matching local SQL Server orders are ready. TaskProc
' passes each store entry to DoTask, which opens one connection and loads the ready orders and
' their lines through the nested SMSOrder and LineItem classes. For each order it may reprice the
' store's copy and remove fee lines through the API, then sets the store status and marks the
' local delivery row completed. An order whose processing fails is logged and left open, so the
' load query selects it again on the next run.
Imports Valtatia.WooCommerce
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders

Public Class TaskWooCommerceComplete
    Inherits clsTaskBase

    Sub New()
        MyBase.New("WooCommerce", "Complete Orders", New clsSchedule(5))
    End Sub

    ''' <summary>
    ''' Returns a new list holding every configured WooCommerce store, typed as the base
    ''' SupplierEntry.
    ''' </summary>
    Public Overrides Function GetSuppliers() As System.Collections.Generic.List(Of SupplierEntry)
        Return New System.Collections.Generic.List(Of SupplierEntry)(
                From stp As SupplierEntry In Settings.WooCommerceStores
            )
    End Function

    ''' <summary>
    ''' The cast assumes the entry came from GetSuppliers; any other SupplierEntry type throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Overrides Function IsFeatureEnabled(ByVal seSupplier As SupplierEntry) As Boolean
        Return CType(seSupplier, WooCommerceSupplier).EnableOrderCompletion
    End Function

    ''' <summary>
    ''' blnIsManualRun is not passed on, so manual and scheduled runs take the same path.
    ''' </summary>
    Protected Overrides Sub TaskProc(ByVal seSupplier As SupplierEntry, ByVal blnIsManualRun As Boolean)
        DoTask(CType(seSupplier, WooCommerceSupplier))
    End Sub

#Region "Methods"
    ''' <summary>
    ''' The API client and the SQL connection are created once per call and shared by every order in
    ''' the loop, including the MarkCompleted updates.
    ''' </summary>
    Public Sub DoTask(ByVal wcsSupplier As WooCommerceSupplier)
        ' The rate limit setting is read as milliseconds; for example, 500 becomes a half-second
        ' TimeSpan.
        Dim owcApi As New WooCommerceApi(wcsSupplier.SiteUrl, wcsSupplier.ApiKey, wcsSupplier.ApiSecret, wcsSupplier.ApiAccessMethod, TimeSpan.FromMilliseconds(wcsSupplier.ApiRateLimit))
        Using scConnection As New SqlConnection(wcsSupplier.SMSConnectionString)
            Dim dicProductCodes As Dictionary(Of String, Integer), slOrderList As List(Of SMSOrder), wcoOrder As WooCommerceOrder

            scConnection.Open()

            dicProductCodes = GetProductCodes(scConnection)
            ' Order headers and their lines are all loaded before the first API call is made.
            slOrderList = SMSOrder.LoadOrdersReadyForCompletion(scConnection, wcsSupplier)
            For Each smsoOrder As SMSOrder In slOrderList
                LogDebug("Processing OrderID " & smsoOrder.OrderID & " (WooCommerceOrderID " & smsoOrder.WooCommerceOrderID & ")...")
                ' Each order has its own Try, so a failure on one order does not stop the rest of
                ' the list.
                Try
                    If wcsSupplier.EnableOrderReprice OrElse wcsSupplier.OrderCompleteFeeRemovalMethod <> WooCommerceFeeRemovalMethod.None Then
                        ' [PerformanceTweak] Do not download order unless either reprice and/or fee removal methods are enabled
                        wcoOrder = owcApi.DownloadOrder(CInt(smsoOrder.WooCommerceOrderID))

                        ' Repricing and fee removal only change the downloaded object in memory.
                        ' Both reach the store together through the single UpdateOrderLines call
                        ' below.
                        If wcsSupplier.EnableOrderReprice Then
                            RepriceWooOrder(wcsSupplier, wcoOrder, smsoOrder)
                        End If
                        Select Case wcsSupplier.OrderCompleteFeeRemovalMethod
                            Case WooCommerceFeeRemovalMethod.All
                                wcoOrder.FeeLines.Clear()
                            Case WooCommerceFeeRemovalMethod.OnlySpecified
                                ' Only fee lines whose Name appears in the configured list are
                                ' removed; every other fee line is sent back unchanged.
                                wcoOrder.FeeLines.RemoveAll(Function(x) wcsSupplier.OrderCompleteFeesToRemove.Contains(x.Name))
                        End Select
                        owcApi.UpdateOrderLines(wcoOrder)
                    End If

                    ' Any other OrderCompleteStatus value leaves the store status untouched, but
                    ' the local delivery is still marked completed below.
                    Select Case wcsSupplier.OrderCompleteStatus
                        Case WooCommerceOrderCompleteStatus.Completed
                            owcApi.SetOrderStatus(CInt(smsoOrder.WooCommerceOrderID), "completed")
                        Case WooCommerceOrderCompleteStatus.Processing
                            owcApi.SetOrderStatus(CInt(smsoOrder.WooCommerceOrderID), "processing")
                    End Select
                    ' Marking happens after the API calls. If any of those calls throws, this line
                    ' is skipped and the delivery stays open.
                    smsoOrder.MarkCompleted(scConnection)
                    LogInfo("OrderID " & smsoOrder.OrderID & " (WooCommerceOrderID " & smsoOrder.WooCommerceOrderID & ") has been completed.")
                Catch ex As WooCommerceException
                    LogError(ex, "OrderID " & smsoOrder.OrderID & " (WooCommerceOrderID " & smsoOrder.WooCommerceOrderID & ")")
                    ' A store error message starting with "Invalid ID" is treated as final, and
                    ' the delivery is marked so it is not selected again. Other store errors leave
                    ' it open for the next run.
                    If ex.Message.StartsWith("Invalid ID") Then smsoOrder.MarkCompleted(scConnection)
                Catch ex As Exception
                    LogError(ex, "OrderID " & smsoOrder.OrderID & " (WooCommerceOrderID " & smsoOrder.WooCommerceOrderID & ")")
                End Try
            Next

            scConnection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Lowers each store line to the local price when the local price is cheaper and zeroes store
    ''' lines that have no local match. It then rebuilds the order totals from the lines plus
    ''' shipping. Line prices are never raised, and fee lines are not counted in the rebuilt totals.
    ''' </summary>
    Private Sub RepriceWooOrder(ByVal wcsSupplier As WooCommerceSupplier, ByVal wcoOrder As WooCommerceOrder, ByVal smsoOrder As SMSOrder)
        Dim decTotalInc As Decimal, decTotalTax As Decimal, smsoliMatch As SMSOrder.LineItem

        For Each wcoliItem As WooCommerceOrderLineItem In wcoOrder.LineItems
            'find matched SMSOrder line entry
            smsoliMatch = Nothing
            ' The first local line whose PLU equals the store line's code, ignoring case, is used.
            ' Later local lines with the same PLU are ignored.
            For Each li As SMSOrder.LineItem In smsoOrder.LineItems
                If String.Equals(li.ProductPLU, wcoliItem.Code, StringComparison.OrdinalIgnoreCase) Then
                    smsoliMatch = li
                    Exit For
                End If
            Next

            If smsoliMatch IsNot Nothing Then
                ' Example: store ex 20.00 and local ex 15.00 with inc 16.50 set the line to ex
                ' 15.00 and tax 1.50, adding 16.50 and 1.50 to the totals. With a local ex of
                ' 25.00, the store values are kept and its own ex plus tax is counted instead.
                If smsoliMatch.LinePriceTotalExTax < wcoliItem.LineTotalEx Then
                    wcoliItem.LineTotalEx = smsoliMatch.LinePriceTotalExTax
                    wcoliItem.LineTotalExBeforeDiscounts = smsoliMatch.LinePriceTotalExTax
                    wcoliItem.LineTotalTax = smsoliMatch.LinePriceTotalIncTax - smsoliMatch.LinePriceTotalExTax
                    wcoliItem.LineTotalTaxBeforeDiscounts = smsoliMatch.LinePriceTotalIncTax - smsoliMatch.LinePriceTotalExTax
                    wcoliItem.PricePerUnitEx = smsoliMatch.PricePerUnit

                    decTotalInc += smsoliMatch.LinePriceTotalIncTax
                    decTotalTax += smsoliMatch.LinePriceTotalIncTax - smsoliMatch.LinePriceTotalExTax
                Else
                    decTotalInc += wcoliItem.LineTotalEx + wcoliItem.LineTotalTax
                    decTotalTax += wcoliItem.LineTotalTax
                End If

                ' The quantity is replaced only for matched lines, and for weight-based products
                ' it becomes the weight. Prices are not recalculated from the new quantity.
                If wcsSupplier.EnableOrderRepriceAdjustQuantity Then
                    wcoliItem.Quantity = smsoliMatch.SuppliedQuantity
                End If
            Else
                ' A store line with no local counterpart is zeroed throughout and adds nothing to
                ' the totals.
                wcoliItem.Quantity = 0D

                wcoliItem.LineTotalEx = 0D
                wcoliItem.LineTotalExBeforeDiscounts = 0D
                wcoliItem.LineTotalTax = 0D
                wcoliItem.LineTotalTaxBeforeDiscounts = 0D
                wcoliItem.PricePerUnitEx = 0D
            End If
        Next

        ' Shipping tax is derived as inc minus ex; for example, 11.00 inc and 10.00 ex adds 1.00
        ' to the tax total.
        decTotalInc += wcoOrder.ShippingInc
        decTotalTax += wcoOrder.ShippingInc - wcoOrder.ShippingEx

        ' These sums overwrite the downloaded totals outright.
        wcoOrder.TotalInc = decTotalInc
        wcoOrder.TotalTax = decTotalTax
    End Sub

    ''' <summary>
    ''' Builds a map from PLU code to product ID for every row in the Product table.
    ''' </summary>
    Private Function GetProductCodes(ByVal scConnection As SqlConnection) As Dictionary(Of String, Integer)
        Dim dicResult As New Dictionary(Of String, Integer), qstrQuery As String

        ' Rows are read in descending ProductInactive order and later rows overwrite earlier ones.
        ' For a PLU shared by several products, the one read last supplies the ID.
        qstrQuery = "SELECT [ProductPLUCode], [ProductID] FROM [Product] ORDER BY [ProductInactive] DESC"

        Using myCommand As New SqlCommand(qstrQuery, scConnection)
            Using drData As SqlDataReader = myCommand.ExecuteReader
                Try
                    While drData.Read
                        ' A repeated PLU overwrites the stored value, because Dictionary.Add would
                        ' throw ArgumentException on a duplicate key.
                        If dicResult.ContainsKey(CStr(drData(0))) Then
                            dicResult(CStr(drData(0))) = CInt(drData(1))
                        Else
                            dicResult.Add(CStr(drData(0)), CInt(drData(1)))
                        End If
                    End While
                Finally
                    drData.Close()
                End Try
            End Using
        End Using

        Return dicResult
    End Function

#End Region

#Region "Nested classes"
    ''' <summary>
    ''' A read-only snapshot of one local order delivery. It can only be built through
    ''' LoadOrdersReadyForCompletion.
    ''' </summary>
    Private Class SMSOrder
        Public Shared Function LoadOrdersReadyForCompletion(scConnection As SqlConnection, wcsSupplier As WooCommerceSupplier) As List(Of SMSOrder)
            Dim slResult As New List(Of SMSOrder), qstrQuery As String

            ' The source filter is only applied when the OrderCreatedSource column exists. Without
            ' it, ready orders from any source are selected.
            If ColumnExists(scConnection, "Orders", "OrderCreatedSource") Then
                ' The selection rules are: the delivery is not completed (NULL or 0),
                ' OrderInactive is 1, and the line total ex tax is at least 0. That total uses
                ' weight times price for weight-based items and quantity times price otherwise.
                ' The inner join drops orders that have no detail rows. The column order must
                ' match the indexes read by the constructor.
                qstrQuery = "SELECT odel.[OrderDeliveryID], o.[OrderID], odel.[OnlineOrderID], ISNULL(o.[OrderTotal], 0), ISNULL(o.[OrderTotalInc], 0)
FROM [Orders] o
INNER JOIN [OrdersDelivery] odel ON odel.[OrderID] = o.[OrderID]
INNER JOIN (SELECT [OrderID], SUM((CASE WHEN [OrderItemWeightBased] = 1 THEN [ItemUnitPrice] * [OrderItemWeight] ELSE [ItemUnitPrice] * [OrderItemQuantity] END)) AS [TotalEx] FROM [OrdersDetails] GROUP BY [OrderID]) od ON od.[OrderID] = o.[OrderID]
WHERE (odel.[OrderDeliveryCompleted] IS NULL OR odel.[OrderDeliveryCompleted] = 0)
AND o.[OrderInactive] = 1 AND od.[TotalEx] >= 0 AND o.[OrderCreatedSource] = 'WooCommerce'"
            Else
                qstrQuery = "SELECT odel.[OrderDeliveryID], o.[OrderID], odel.[OnlineOrderID], ISNULL(o.[OrderTotal], 0), ISNULL(o.[OrderTotalInc], 0)
FROM [Orders] o
INNER JOIN [OrdersDelivery] odel ON odel.[OrderID] = o.[OrderID]
INNER JOIN (SELECT [OrderID], SUM((CASE WHEN [OrderItemWeightBased] = 1 THEN [ItemUnitPrice] * [OrderItemWeight] ELSE [ItemUnitPrice] * [OrderItemQuantity] END)) AS [TotalEx] FROM [OrdersDetails] GROUP BY [OrderID]) od ON od.[OrderID] = o.[OrderID]
WHERE (odel.[OrderDeliveryCompleted] IS NULL OR odel.[OrderDeliveryCompleted] = 0)
AND o.[OrderInactive] = 1 AND od.[TotalEx] >= 0"
            End If

            Using myCommand As New SqlCommand(qstrQuery, scConnection)
                Using drData As SqlDataReader = myCommand.ExecuteReader
                    Try
                        While drData.Read
                            slResult.Add(New SMSOrder(drData))
                        End While
                    Finally
                        drData.Close()
                    End Try
                End Using
            End Using

            ' Lines are loaded in a second pass after the header reader is closed. A SqlConnection
            ' without multiple active result sets allows only one open reader at a time.
            For Each smsoData As SMSOrder In slResult
                smsoData.LoadLines(scConnection, wcsSupplier)
            Next

            Return slResult
        End Function

        ''' <summary>
        ''' Table and column names are compared in lower case on both sides. Any returned row counts
        ''' as a match, whatever schema the table is in.
        ''' </summary>
        Private Shared Function ColumnExists(scConnection As SqlConnection, strTable As String, strField As String) As Boolean
            Const QSTR_QUERY As String = _
                "SELECT 1 FROM [INFORMATION_SCHEMA].[COLUMNS] WHERE LOWER([table_name]) = LOWER(@Table) AND LOWER([column_name]) = LOWER(@Field)"

            Using scCommand As New SqlCommand(QSTR_QUERY, scConnection)
                scCommand.Parameters.Add("@Table", SqlDbType.NVarChar).Value = strTable
                scCommand.Parameters.Add("@Field", SqlDbType.NVarChar).Value = strField

                Using drReader As SqlDataReader = scCommand.ExecuteReader

                    Try
                        If drReader.Read Then
                            Return True
                        Else
                            Return False
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reads the columns by position in the query's order. ISNULL in the query keeps both
        ''' totals from being DBNull.
        ''' </summary>
        Private Sub New(ByVal drReader As SqlDataReader)
            _OrderDeliveryID = CType(drReader(0), Guid)
            _OrderID = CInt(drReader(1))
            _WooCommerceOrderID = CLng(drReader(2))
            _OrderTotalExTax = CDec(drReader(3))
            _OrderTotalIncTax = CDec(drReader(4))
        End Sub

        Private Sub LoadLines(scConnection As SqlConnection, wcsSupplier As WooCommerceSupplier)
            m_aliLineItems = LineItem.Load(scConnection, wcsSupplier, OrderID).ToArray
        End Sub

        ''' <summary>
        ''' Sets the completed flag on this delivery row only, which removes it from later
        ''' LoadOrdersReadyForCompletion results.
        ''' </summary>
        Public Sub MarkCompleted(scConnection As SqlConnection)
            Const QSTR_QUERY As String =
                "UPDATE [OrdersDelivery] SET [OrderDeliveryCompleted] = 1 WHERE [OrderDeliveryID] = @OrderDeliveryID"

            Using myCommand As New SqlCommand(QSTR_QUERY, scConnection)
                myCommand.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier).Value = OrderDeliveryID
                myCommand.ExecuteNonQuery()
            End Using
        End Sub

        Public ReadOnly Property OrderID As Integer

        Public ReadOnly Property OrderTotalExTax As Decimal

        Public ReadOnly Property OrderTotalIncTax As Decimal

        ''' <summary>
        ''' Stays Nothing until LoadLines runs; LoadOrdersReadyForCompletion fills it for each order
        ''' it returns.
        ''' </summary>
        Public ReadOnly Property LineItems As LineItem()
            Get
                Return m_aliLineItems
            End Get
        End Property
        Private m_aliLineItems As LineItem()

        Public ReadOnly Property WooCommerceOrderID As Long

        Public ReadOnly Property OrderDeliveryID As Guid

        Public Class LineItem
            ''' <summary>
            ''' Runs one query per order. The inner join to Product drops detail rows whose product
            ''' row no longer exists.
            ''' </summary>
            Public Shared Function Load(scConnection As SqlConnection, wcsSupplier As WooCommerceSupplier, intOrderID As Integer) As List(Of LineItem)
                Dim slResult As New List(Of LineItem), qstrQuery As String

                qstrQuery = "SELECT od.[ProductID], od.[OrderItemWeightBased], od.[OrderItemWeight], od.[OrderItemQuantity], od.[ItemUnitPrice], p.[ProductTax], p.[ProductPLUCode]
FROM [OrdersDetails] od
INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID]
WHERE od.[OrderID] = @OrderID"

                Using myCommand As New SqlCommand(qstrQuery, scConnection)
                    myCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID

                    Using drData As SqlDataReader = myCommand.ExecuteReader
                        Try
                            While drData.Read
                                slResult.Add(New LineItem(wcsSupplier, drData))
                            End While
                        Finally
                            drData.Close()
                        End Try
                    End Using
                End Using

                Return slResult
            End Function

            Private Sub New(ByVal wcsSupplier As WooCommerceSupplier, ByVal drReader As SqlDataReader)
                _ProductID = CInt(drReader(0))
                _WeightBased = CBool(drReader(1))
                ' Weight-based lines use the weight as their quantity, so SuppliedQuantity can be
                ' fractional.
                If WeightBased Then
                    _SuppliedQuantity = CDec(drReader(2))
                Else
                    _SuppliedQuantity = CDec(drReader(3))
                End If
                _PricePerUnit = CDec(drReader(4))
                _Taxable = CBool(drReader(5))
                _ProductPLU = CStr(drReader(6))

                ' Example: a unit price of 4.00 and a quantity of 2.5 give ex 10.00. If the
                ' product is taxable and TaxRate is 0.1, inc becomes 11.00. No rounding is applied
                ' to either value.
                _LinePriceTotalExTax = PricePerUnit * SuppliedQuantity
                If Taxable Then
                    _LinePriceTotalIncTax = LinePriceTotalExTax * (1D + wcsSupplier.TaxRate)
                Else
                    _LinePriceTotalIncTax = LinePriceTotalExTax
                End If
            End Sub

            Public ReadOnly Property WeightBased As Boolean

            Public ReadOnly Property ProductID As Integer

            Public ReadOnly Property ProductPLU As String

            Public ReadOnly Property SuppliedQuantity As Decimal

            Public ReadOnly Property PricePerUnit As Decimal

            Public ReadOnly Property Taxable As Boolean

            Public ReadOnly Property LinePriceTotalExTax As Decimal

            Public ReadOnly Property LinePriceTotalIncTax As Decimal
        End Class
    End Class
#End Region
End Class
