' Completes Shopify orders for sales already picked in IXRORIO. For each pick that is ready to
' upload, the task downloads the Shopify order and builds an OrderMatch that groups Shopify and
' IXRORIO lines by product code and totals the sale and freight values. It then runs the
' fulfillment, payment capture and close steps, each only if the supplier has it switched on. The
' pick is flagged uploaded only after all of those steps succeed. The Shopify access-token object
' is read from the supplier before the run and stored back on it afterwards.
Imports Valtatia.Shopify.ApiVersion2023_10
Imports System.Data.SqlClient

Public Class TaskShopifyPickingComplete
    Inherits clsTaskBase

#Region "Constructors"
    Public Sub New()
        MyBase.New("Shopify POS Picking", "Complete Orders", New clsSchedule(5))
    End Sub
#End Region

#Region "Overridden methods"
    Public Overrides Function GetSuppliers() As System.Collections.Generic.List(Of SupplierEntry)
        ' Cast(Of) converts the settings list entry by entry. IsFeatureEnabled and TaskProc later
        ' cast each entry to ShopifyPickingSupplier, so the list must hold only that type.
        Return New List(Of SupplierEntry)(Settings.ShopifyPickingSuppliers.Cast(Of SupplierEntry))
    End Function

    ''' <summary>
    ''' Only EnableOrderDownload gates the task here; the fulfillment, capture and close flags are
    ''' checked per pick inside DoTask.
    ''' </summary>
    Protected Overrides Function IsFeatureEnabled(ByVal seSupplier As SupplierEntry) As Boolean
        Dim sSupplier As ShopifyPickingSupplier = CType(seSupplier, ShopifyPickingSupplier)

        Return sSupplier.EnableOrderDownload
    End Function

    ''' <summary>
    ''' blnIsManualRun is not passed on, so manual and scheduled runs do the same work.
    ''' </summary>
    Protected Overrides Sub TaskProc(ByVal seSupplier As SupplierEntry, ByVal blnIsManualRun As Boolean)
        ' Delegate the actual supplier work...
        DoTask(CType(seSupplier, ShopifyPickingSupplier))
    End Sub
#End Region

#Region "General task methods"
    ''' <summary>
    ''' All picks share one open SQL connection. Each pick runs in its own Try, so a failure is
    ''' logged, that pick stays unflagged, and the loop moves on to the next pick.
    ''' </summary>
    Public Sub DoTask(ByVal supplier As ShopifyPickingSupplier)
        Dim saApi As New ShopifyApi(supplier.ApiUrl, supplier.ApiKey, supplier.ApiPassword, supplier.ApiAccessToken, supplier.ApiAuthMethod)
        Dim strShippingProduct As String

        ' Seeding the API with the stored token object pairs with the write-back after the Using
        ' block, so the supplier keeps whatever token object the API holds at the end of the run.
        saApi.ApiAccessTokenObject = supplier.ShopifyAuthData

        ' Load the list of orders for upload
        Using scIxrorio As New SqlConnection(supplier.IXRORIOConnectionString)
            scIxrorio.Open()

            ' Nothing is passed as the transaction argument, as in every database call in this
            ' method, so each save commits on its own.
            Dim lstOrderPicks As List(Of DbIxrorioPosShopifyOrderPick) = DbIxrorioPosShopifyOrderPick.LoadReadyToUpload(scIxrorio, Nothing)

            ' Read once per run and passed to every OrderMatch; it is String.Empty when the Config
            ' key is absent.
            strShippingProduct = GetShippingProductCode(scIxrorio)

            For Each opPick As DbIxrorioPosShopifyOrderPick In lstOrderPicks
                LogDebug("Processing SaleID " & opPick.SaleID & " (ShopifyOrderID " & opPick.OrderPickShopifyID & ")...")

                Try
                    ' Load IXRORIO and Shopify orders
                    Dim soOrder As ShopifyOrder = saApi.DownloadOrder(opPick.OrderPickShopifyID)

                    ' Raising here lets the Catch log the missing order and leave the pick
                    ' unflagged.
                    If soOrder Is Nothing Then Throw New ApplicationException("Shopify order " & opPick.OrderPickShopifyID & " not found.")

                    Dim omOrder As New OrderMatch(scIxrorio, opPick.SaleID, soOrder, strShippingProduct)

                    ' A sale without SaleGrandTotalEx is handled the same as a sale that does not
                    ' exist.
                    If omOrder.IxrorioSale Is Nothing OrElse Not omOrder.IxrorioSale.SaleGrandTotalEx.HasValue Then
                        Throw New ApplicationException("SaleID " & opPick.SaleID & " for Shopify order " & opPick.OrderPickShopifyID & " not found.")
                    End If

                    'fulfillment
                    If supplier.EnableOrderFulfillment _
                         AndAlso soOrder.FulfillmentStatus <> ShopifyOrderFulfillmentStatusEnum.fulfilled _
                         AndAlso soOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.cancelled _
                         AndAlso soOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.voided Then

                        ' Fulfillment is skipped for orders that are already fulfilled, cancelled
                        ' or voided. Otherwise each fulfillment order of the Shopify order is sent
                        ' as a separate fulfillment.
                        Dim lstFulfillmentOrders As List(Of ShopifyFulfillmentOrder) = saApi.DownloadFulfillmentOrdersForOrder(opPick.OrderPickShopifyID)

                        For Each foFulfillmentOrder As ShopifyFulfillmentOrder In lstFulfillmentOrders
                            For Each loLine As ShopifyFulfillmentOrderLineItem In foFulfillmentOrder.LineItems
                                ' Every line is zeroed first so that lines no IXRORIO match claims
                                ' are sent with quantity 0 instead of keeping the quantity
                                ' they arrived with.
                                loLine.Quantity = 0
                            Next

                            ' LineMatch.QuantityAssigned persists across this loop, so quantity
                            ' already given to one fulfillment order is not offered again to the
                            ' next one.
                            omOrder.PopulateFulfillmentOrderLineQuantities(foFulfillmentOrder.LineItems)

                            saApi.CreateFulfillmentForFulfillmentOrder(foFulfillmentOrder.ID, foFulfillmentOrder.LineItems, supplier.OrderFulfillmentNotifyCustomer)
                        Next
                    End If

                    'payment
                    If supplier.EnablePaymentCapture _
                         AndAlso soOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.paid _
                         AndAlso soOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.cancelled _
                         AndAlso soOrder.FinancialStatus <> ShopifyOrderFinancialStatusEnum.voided Then

                        ' Capture is skipped for orders that are already paid, cancelled or
                        ' voided.
                        Dim lstTransactions As List(Of ShopifyOrderTransaction) = saApi.DownloadOrderTransactions(opPick.OrderPickShopifyID)
                        Dim lstCapture As List(Of ShopifyOrderTransaction) = CreatePaymentCapture(omOrder, lstTransactions)

                        For Each stCapture As ShopifyOrderTransaction In lstCapture
                            ' Captures are posted one by one; if one throws, the rest are skipped,
                            ' captures already posted stand, and the pick remains unflagged.
                            saApi.CreateOrderTransaction(opPick.OrderPickShopifyID, stCapture)
                        Next
                    End If

                    'close
                    If supplier.EnableOrderClose Then
                        ' Closing depends only on its own flag, not on whether fulfillment or
                        ' capture ran.
                        saApi.CloseOrder(opPick.OrderPickShopifyID)
                    End If

                    ' Finally set the pick as complete
                    opPick.OrderPickUploaded = True
                    ' Because the save comes last, an exception in any earlier remote step
                    ' prevents the pick from being marked uploaded.
                    opPick.Save(scIxrorio, Nothing)

                    LogInfo("SaleID " & opPick.SaleID & " (ShopifyOrderID " & opPick.OrderPickShopifyID & ") has been completed.")
                Catch ex As Exception
                    LogError(ex, "SaleID " & opPick.SaleID & " (ShopifyOrderID " & opPick.OrderPickShopifyID & ")")
                End Try
            Next

            ' End Using also disposes the connection; the explicit Close releases it before the
            ' token write-back.
            scIxrorio.Close()
        End Using

        supplier.ShopifyAuthData = saApi.ApiAccessTokenObject
    End Sub

    ''' <summary>
    ''' Creates one capture for each authorisation that has no capture child, spending the IXRORIO
    ''' product-plus-freight balance in dictionary enumeration order. Example: a balance of 30 with
    ''' authorisations of 20 and 25 yields captures of 20 and then 10. An empty result means nothing
    ''' is posted.
    ''' </summary>
    Private Function CreatePaymentCapture(ByVal omOrder As OrderMatch, ByVal lstTransactions As List(Of ShopifyOrderTransaction)) As List(Of ShopifyOrderTransaction)
        Dim lstAuth As New List(Of ShopifyOrderTransaction)
        Dim dicAuth As New Dictionary(Of Long, ShopifyOrderTransaction)
        Dim stpCapture As ShopifyOrderTransaction
        ' The IXRORIO product total is rounded up to whole cents before freight is added, e.g.
        ' 12.341 becomes 12.35. Abs keeps the balance positive when the sale total is
        ' negative.
        Dim dblRemainingAmount As Decimal = Math.Abs(Math.Ceiling(omOrder.SaleTotalIncTax * 100) / 100)

        'Valtatia shopify add shipping(freight) to total inc tax, so need to add here also.
        dblRemainingAmount += Math.Abs(omOrder.ShippingIncTax)
        ' Get a list of authorised amounts which have not been captured and voided
        For Each stpTransaction As ShopifyOrderTransaction In lstTransactions
            If stpTransaction.Kind = ShopifyOrderTransactionKindEnum.authorization Then
                ' A duplicate authorisation ID makes Add throw, and ID.Value throws when the ID is
                ' unset; either way the whole pick fails in DoTask.
                dicAuth.Add(stpTransaction.ID.Value, stpTransaction)
            End If
        Next

        For Each stpTransaction As ShopifyOrderTransaction In lstTransactions
            ' Any capture pointing at an authorisation removes it whatever amount was captured, so
            ' a partly captured authorisation is never captured again here.
            If stpTransaction.Kind = ShopifyOrderTransactionKindEnum.capture AndAlso dicAuth.ContainsKey(stpTransaction.ParentID) Then
                dicAuth.Remove(stpTransaction.ParentID)
            End If
        Next

        ' Capture the auth amounts concerned
        For Each stpTransaction As ShopifyOrderTransaction In dicAuth.Values
            'if order balance total exists only then capture the amount
            If dblRemainingAmount > 0 Then
                stpCapture = New ShopifyOrderTransaction

                'if transaction amount is greater than remaining amount, then capture only remaining amount
                stpCapture.ParentID = stpTransaction.ID.Value
                stpCapture.Kind = ShopifyOrderTransactionKindEnum.capture
                stpCapture.Currency = stpTransaction.Currency
                stpCapture.Amount = Math.Min(dblRemainingAmount, stpTransaction.Amount)
                ' OrderID comes from the downloaded Shopify order rather than from the pick.
                stpCapture.OrderID = omOrder.ShopifyOrder.ID

                lstAuth.Add(stpCapture)

                ' The full authorisation amount is subtracted rather than the captured amount.
                ' Once one authorisation covers the remainder, the balance drops to zero or below
                ' and later authorisations are skipped.
                dblRemainingAmount -= stpTransaction.Amount
            End If
        Next

        Return lstAuth
    End Function

    ''' <summary>
    ''' Returns the first column of the first matching Config row, converted implicitly to String,
    ''' so a NULL value throws. String.Empty is returned when no row matches.
    ''' </summary>
    Private Function GetShippingProductCode(ByVal scConnection As SqlConnection) As String
        Dim strProduct As String = String.Empty
        Dim strQuery As String = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'POSShopifyShippingPLU'"

        Using comCommand As New SqlCommand(strQuery, scConnection)
            Using drReader As SqlDataReader = comCommand.ExecuteReader
                Try
                    If drReader.Read Then
                        strProduct = drReader(0)
                    End If
                Finally
                    drReader.Close()
                End Try
            End Using
        End Using

        Return strProduct
    End Function
#End Region

#Region "Private subclasses"
    ''' <summary>
    ''' Pairs one IXRORIO sale with its Shopify order. The constructor groups lines from both sides
    ''' into LineMatch objects and splits the IXRORIO line totals into freight (ShippingIncTax) and
    ''' everything else (SaleTotalIncTax), which CreatePaymentCapture then reads.
    ''' </summary>
    Private Class OrderMatch

        Public Property IxrorioSale As DbIxrorioSale
        Public Property ShopifyOrder As ShopifyOrder
        Public Property SaleTotalIncTax As Decimal
        Public Property ShippingIncTax As Decimal
        Public ReadOnly Property LineMatches As New List(Of LineMatch)

        ''' <summary>
        ''' Holds the Shopify and IXRORIO lines that share one code. QuantityAssigned carries
        ''' between calls so that several fulfillment orders draw on the same IXRORIO quantity.
        ''' </summary>
        Public Class LineMatch

            Public ReadOnly Property Code As String
            Public ReadOnly Property IxrorioLines As New List(Of DbIxrorioSaleProduct)
            Public ReadOnly Property ShopifyLines As New List(Of ShopifyOrderLineItem)
            Public Property QuantityAssigned As Integer
            ''' <summary>
            ''' This is 0 for a group that holds only IXRORIO lines.
            ''' </summary>
            Public ReadOnly Property QuantityOrdered As Integer
                Get
                    Return ShopifyLines.Sum(Function(l) l.Quantity)
                End Get
            End Property

            Public Sub New(ByVal strCode As String)
                Me.Code = strCode
            End Sub

            ''' <summary>
            ''' Writes quantities only onto fulfillment lines whose LineItemID belongs to this
            ''' group, filling them in list order. Example: 1.5 available and two matching lines
            ''' ordered 1 each gives min(1, 2) = 1, leaving 0.5, then min(1, 1) = 1, leaving -0.5.
            ''' </summary>
            Public Sub AssignFulfillmentAmounts(ByVal lstLineItems As List(Of ShopifyFulfillmentOrderLineItem))
                ' Available quantity is counted in IXRORIO units. A weight-based line counts
                ' quantity times weight, e.g. 2 x 0.75 = 1.5. Anything already assigned by an
                ' earlier fulfillment order of the same Shopify order is subtracted.
                Dim dblAvailableQuantity As Decimal = IxrorioLines.Sum(Function(l) Math.Abs(If(l.SaleProductWeightBased.GetValueOrDefault, l.SaleProductQuantity * l.SaleProductWeight, l.SaleProductQuantity))) - QuantityAssigned
                ' ToLookup tolerates repeated Shopify line IDs where a dictionary would throw;
                ' FirstOrDefault takes the first such line.
                Dim lkpShopifyLines = ShopifyLines.ToLookup(Function(sol) sol.ID)

                For Each ifFulfillmentLine As ShopifyFulfillmentOrderLineItem In lstLineItems
                    Dim solLine = lkpShopifyLines(ifFulfillmentLine.LineItemID).FirstOrDefault

                    If solLine IsNot Nothing Then
                        ' The IXRORIO quantity is rounded up to whole units and capped at the
                        ' ordered quantity, so 1.5 picked against 3 ordered ships 2.
                        Dim intAmount As Integer = Math.Min(solLine.Quantity, Math.Ceiling(dblAvailableQuantity))

                        ' Overwrites the zero that DoTask set, but only for lines this group owns.
                        ifFulfillmentLine.Quantity = intAmount
                        dblAvailableQuantity -= intAmount
                        QuantityAssigned += intAmount
                    End If
                Next
            End Sub
        End Class

        ''' <summary>
        ''' The sale may load as Nothing, which DoTask checks after construction. Lines are still
        ''' loaded by the same sale ID.
        ''' </summary>
        Public Sub New(ByVal scIxrorioConnection As SqlConnection, ByVal lngSaleID As Long, ByVal soOrder As ShopifyOrder, ByVal strShippingProduct As String)
            Dim spLines As List(Of DbIxrorioSaleProduct)
            Dim dicLineMatches As New Dictionary(Of String, LineMatch)
            Dim lmLineMatch As LineMatch

            ' Store references to the overall IXRORIO and Shopify orders
            IxrorioSale = DbIxrorioSale.LoadByID(lngSaleID, scIxrorioConnection, Nothing)
            ShopifyOrder = soOrder

            ' Get a list of all IXRORIO lines
            spLines = DbIxrorioSaleProduct.LoadBySaleID(lngSaleID, scIxrorioConnection, Nothing)

            ' Create line matches for Shopify lines
            For Each itmItem As ShopifyOrderLineItem In soOrder.LineItems
                ' Shopify lines are keyed by Code and IXRORIO lines by PLU in the same dictionary,
                ' so a match requires the code and the PLU to be equal. Lines found on only
                ' one side get their own LineMatch.
                If dicLineMatches.ContainsKey(itmItem.Code) Then
                    lmLineMatch = dicLineMatches.Item(itmItem.Code)
                Else
                    lmLineMatch = New LineMatch(itmItem.Code)
                    dicLineMatches.Add(itmItem.Code, lmLineMatch)
                End If

                lmLineMatch.ShopifyLines.Add(itmItem)
            Next

            ' Create line matches for IXRORIO lines, and total up the IXRORIO freight entries
            For Each spLine As DbIxrorioSaleProduct In spLines
                ' Freight lines are kept out of matching and out of SaleTotalIncTax, and are
                ' summed separately for the capture amount.
                If spLine.ProductPLU = strShippingProduct Then
                    ShippingIncTax += GetLineTotal(spLine)
                Else
                    If dicLineMatches.ContainsKey(spLine.ProductPLU) Then
                        lmLineMatch = dicLineMatches.Item(spLine.ProductPLU)
                    Else
                        lmLineMatch = New LineMatch(spLine.ProductPLU)
                        dicLineMatches.Add(spLine.ProductPLU, lmLineMatch)
                    End If

                    lmLineMatch.IxrorioLines.Add(spLine)

                    SaleTotalIncTax += GetLineTotal(spLine)
                End If
            Next

            ' Copy the line matches from the dictionary
            For Each klpMatch As KeyValuePair(Of String, LineMatch) In dicLineMatches
                ' Each Shopify line lands in exactly one group, so groups never write to the same
                ' fulfillment line.
                LineMatches.Add(klpMatch.Value)
            Next
        End Sub

        ''' <summary>
        ''' Since groups own disjoint lines, the order of LineMatches does not change the result.
        ''' Fulfillment lines matched by no group keep the zero set in DoTask.
        ''' </summary>
        Public Sub PopulateFulfillmentOrderLineQuantities(ByVal lstFulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem))
            For Each lmLineMatch As LineMatch In LineMatches
                lmLineMatch.AssignFulfillmentAmounts(lstFulfillmentOrderLineItems)
            Next
        End Sub

        ''' <summary>
        ''' A missing unit price counts as 0, and a WeightBased value of Nothing counts as not
        ''' weight-based. Weight-based lines compute price × |weight| × quantity, e.g. 4.00 × 0.5 ×
        ''' 3 = 6.00; other lines compute price × quantity. The sign of the quantity is kept, so a
        ''' negative quantity gives a negative total.
        ''' </summary>
        Private Function GetLineTotal(ByVal spLine As DbIxrorioSaleProduct) As Decimal
            Dim dblUnitPrice As Decimal = If(spLine.SaleProductPricePerUnit, 0)
            Dim dblLineTotal As Decimal

            If spLine.SaleProductWeightBased Then
                dblLineTotal = dblUnitPrice * Math.Abs(spLine.SaleProductWeight) * spLine.SaleProductQuantity
            Else
                dblLineTotal = dblUnitPrice * spLine.SaleProductQuantity
            End If

            Return dblLineTotal
        End Function

    End Class

#End Region

End Class
