' Finds orders in a supplier's order database that are ready to invoice, builds a priced invoice
' document for each one, uploads it, and flags the order so it is not selected again. DoTaskAsync
' drives a run: GetOrdersReadyForUpload picks the candidates, then each order gets its own
' transaction. Inside it, UploadInvoice uses GetOrderItems for the line table and
' MarkOrderAsUploaded to set the flag. The transaction is committed only when the returned status
' is not failed, so a rolled-back order stays unflagged and is picked up on a later run. Per-order
' exceptions are logged and optionally emailed, while an exception that escapes the whole run is
' emailed by TaskProcAsync and rethrown.
Imports Valtatia.SMSOrders
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports Valtatia.Shopify
Imports Valtatia.WooCommerce
Imports System.Environment
Imports System.Text
Imports Markdig
Imports PelneLor.modDeclarations
Imports Valtatia.Data
Imports Valtatia.OAuth2.Smtp
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports Valtatia.Logging

Public Class clsSpotlessUploadInvoice
    Inherits clsTaskBase

    Public Sub New()
        MyBase.New("Spotless", "Upload Invoices", New clsSchedule(5))
    End Sub

    ''' <summary>
    ''' Builds a new list typed as the base entry, so changes the caller makes to the list do not
    ''' touch the settings collection.
    ''' </summary>
    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        Return New List(Of SupplierEntry)(Settings.SpotlessSuppliers.Cast(Of SupplierEntry))
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        Return CType(seSupplier, SpotlessSupplier).EnableInvoice
    End Function


    ''' <summary>
    ''' Returns Nothing only when the order record cannot be loaded. If any line fails in
    ''' GetOrderItems, it returns the status entry with the item failures recorded, and it neither
    ''' uploads nor flags the order.
    ''' </summary>
    Private Function UploadInvoice(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ssSupplier As SpotlessSupplier, poOrder As PendingOrder) As clsInvoiceStatusEntry
        Dim invDocument As New clsInvoice()
        Dim dtOrderDetails As DataTable
        Dim iseStatus As clsInvoiceStatusEntry = Nothing

        ' Supplier identity is copied onto the invoice before CompileInvoiceDocument runs, so the
        ' compiled document can carry it.
        invDocument.SupplierID = ssSupplier.SupplierID
        invDocument.SupplierName = ssSupplier.SupplierName
        invDocument.SupplierABN = ssSupplier.SupplierABN
        invDocument.SupplierEmail = ssSupplier.SupplierEmail
        invDocument.SupplierAxisID = ssSupplier.SupplierAxisID
        invDocument.DeploymentMode = ssSupplier.DeploymentMode

        ' Load the order
        Dim soOrder As DbSmsOrder
        ' Every load passes the caller's transaction so that its reads and the later flag update
        ' run on the same transaction.
        soOrder = DbSmsOrder.LoadByID(poOrder.OrderID, scConnection, stTransaction)
        If Not soOrder Is Nothing Then
            Dim soCompany As DbSmsCompany
            Dim xdInvoiceXML As XDocument
            Dim strInvoiceUploadStatus As String

            ' Load company information to access the deliver-to address.
            soCompany = DbSmsCompany.LoadByID(soOrder.CompanyID.Value, scConnection, stTransaction)
            ' Initialize the status entry
            iseStatus = New clsInvoiceStatusEntry(soCompany.CompanyName, soCompany.CompanyCode, soOrder.OrderID, soOrder.OrderAccountID)

            ' Extract all the order item details
            dtOrderDetails = GetOrderItems(scConnection, stTransaction, poOrder.OrderID, iseStatus)

            ' If there were items to export, construct the invoice document and upload it.
            If Not dtOrderDetails Is Nothing Then
                ' Get the delivery location suburb and state
                Dim sbSuburb As DbSmsSuburb = DbSmsSuburb.LoadByID(soCompany.SuburbID, scConnection, stTransaction)
                ' The deliver-to suburb, postcode and state come from the company record, not from
                ' the order.
                Dim sbState As DbSmsState = DbSmsState.LoadByID(soCompany.StateID, scConnection, stTransaction)
                xdInvoiceXML = invDocument.CompileInvoiceDocument(soCompany.CompanyName, soCompany.CompanyAddress, sbSuburb.SuburbName, sbState.StateName, sbSuburb.SuburbPostcode, soOrder.OrderID, soOrder.OrderAccountID, soOrder.OrderCheckoutDate, soCompany.CompanyCode,
                                                                  poOrder.SpotlessBranchID, poOrder.MincomAxis, poOrder.CustomerOrderID, soOrder.OrderedDate, dtOrderDetails)
                ' Attempt upload invoice.
                strInvoiceUploadStatus = invDocument.UploadInvoice(xdInvoiceXML, New Uri(ssSupplier.InvoiceUploadUri), ssSupplier.InvoiceUploadBasicAuthUsername, ssSupplier.InvoiceUploadBasicAuthPassword, ssSupplier.ClientCertificateFile)
                ' The returned string is only logged. An upload problem keeps the order unflagged
                ' only if it surfaces as an exception, which makes DoTaskAsync roll back the
                ' transaction.
                LogDebug("Invoice upload result: " & strInvoiceUploadStatus)

                ' Mark the invoice as uploaded so that it is not picked up and processed the next time the process runs.
                MarkOrderAsUploaded(scConnection, stTransaction, poOrder.OrderID)
            End If
        End If
        Return iseStatus
    End Function

    ''' <summary>
    ''' Returns the first intLength characters, for example "ABCDEF" with 3 gives "ABC". A Nothing
    ''' input throws NullReferenceException, and a negative length throws from Substring.
    ''' </summary>
    Private Function LimitLength(strText As String, intLength As Integer) As String
        If strText.Length > intLength Then
            Return strText.Substring(0, intLength)
        Else
            Return strText
        End If
    End Function

    ''' <summary>
    ''' One row of the pending-orders query. The three string fields are Nothing when their column
    ''' is NULL.
    ''' </summary>
    Private Structure PendingOrder
        Public Property OrderID As Integer
        Public Property CustomerOrderID As String
        Public Property SpotlessBranchID As String
        Public Property MincomAxis As String
    End Structure

    Private Function GetOrdersReadyForUpload(scConnection As SqlClient.SqlConnection) As List(Of PendingOrder)
        Dim orders As New List(Of PendingOrder)
        Dim strQuery As String

        strQuery = "SELECT o.OrderID, spo.BuyerOrderID, spo.SpotlessBranchID, spo.MincomAxis " &
                   "FROM [Orders] o " &
                   "INNER JOIN [SpotlessProcessedOrders] spo ON o.OrderID = spo.OrderID " &
                   "INNER JOIN (SELECT [OrderID], SUM((CASE WHEN [OrderItemWeightBased] = 1 THEN [ItemUnitPrice] * [OrderItemWeight] ELSE [ItemUnitPrice] * [OrderItemQuantity] END)) AS [TotalEx] FROM [OrdersDetails] GROUP BY [OrderID]) od ON od.[OrderID] = o.[OrderID] " &
                   "WHERE o.[OrderInactive] = 1 AND o.[OrderPrinted] = 1 AND (o.[OrderUploaded] = 0 OR o.[OrderUploaded] IS NULL) AND od.[TotalEx] >= 0;"
        ' Runs without a transaction because none has been started yet. The Using blocks close the
        ' reader before returning, which leaves the connection free for the per-order commands.
        Using cmdReadPendingOrders As New SqlClient.SqlCommand(strQuery, scConnection)
            Using drReader As SqlClient.SqlDataReader = cmdReadPendingOrders.ExecuteReader()
                While drReader.Read()
                    ' A NULL BuyerOrderID, branch or axis column is read as Nothing, so one
                    ' such order does not end the whole run.
                    orders.Add(New PendingOrder() With {
                                                    .OrderID = CInt(drReader(0)),
                                                    .CustomerOrderID = If(drReader.IsDBNull(1), Nothing, CStr(drReader(1))),
                                                    .SpotlessBranchID = If(drReader.IsDBNull(2), Nothing, CStr(drReader(2))),
                                                    .MincomAxis = If(drReader.IsDBNull(3), Nothing, CStr(drReader(3)))
                                                    })
                End While
            End Using
        End Using

        ' An empty list means the loop in DoTaskAsync does nothing and only the report is sent.
        Return orders
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction, so the flag persists only if that transaction commits.
    ''' </summary>
    Private Sub MarkOrderAsUploaded(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, intOrderID As Integer)
        Dim strQuery As String = "UPDATE Orders SET OrderUploaded = 1 WHERE OrderID = @OrderID"
        Using cmdMarkAsUploaded As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            cmdMarkAsUploaded.Parameters.AddWithValue("@OrderID", intOrderID)
            cmdMarkAsUploaded.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds one row per order line. Every line is checked, even after a failure, so each missing
    ''' product or processed item is recorded on the status. If any line failed, it returns Nothing.
    ''' An order with no detail lines returns an empty table, not Nothing.
    ''' </summary>
    Private Function GetOrderItems(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, intOrderID As Integer, iseStatus As clsInvoiceStatusEntry) As DataTable
        Dim lstProducts As List(Of DbSmsProduct)
        Dim lstSpotlessItems As List(Of DbSmsSpotlessProcessedOrdersItem)
        Dim lstOrderItems As List(Of DbSmsOrderDetail)
        Dim dtItems As DataTable
        Dim dr As DataRow
        Dim prdProduct As DbSmsProduct
        Dim spoItem As DbSmsSpotlessProcessedOrdersItem
        Dim dblQuantity As Decimal
        Dim dblUnitPrice As Decimal
        Dim dblItemTotal As Decimal
        Dim dblTaxAmount As Decimal
        Dim blnAbort As Boolean
        Dim dctUnitOfMeasures As New Dictionary(Of String, String)

        ' Create the data table
        dtItems = New DataTable()
        ' Every column rejects DBNull, so each value must be set before the row is added.
        dtItems.Columns.Add("LineNumber", GetType(String)).AllowDBNull = False
        dtItems.Columns.Add("Quantity", GetType(Decimal)).AllowDBNull = False
        dtItems.Columns.Add("UnitOfMeasure", GetType(String)).AllowDBNull = False
        dtItems.Columns.Add("UnitPrice", GetType(Decimal)).AllowDBNull = False
        dtItems.Columns.Add("SupplierPartID", GetType(String)).AllowDBNull = False
        dtItems.Columns.Add("Description", GetType(String)).AllowDBNull = False
        dtItems.Columns.Add("SubtotalAmount", GetType(Decimal)).AllowDBNull = False
        dtItems.Columns.Add("Tax", GetType(Decimal)).AllowDBNull = False
        dtItems.Columns.Add("NetAmount", GetType(Decimal)).AllowDBNull = False

        ' Get the UOM mapping SMS -> Spotless
        For Each um As DbSmsSpotlessUnitOfMeasure In DbSmsSpotlessUnitOfMeasure.LoadAll(scConnection, stTransaction)
            ' Keys and values are upper-cased so lookups ignore case. When two entries map the
            ' same key, the later one overwrites the earlier.
            dctUnitOfMeasures(um.SmsUom.ToUpper()) = um.SpotlessUom.ToUpper()
        Next

        ' Load all the products
        lstProducts = DbSmsProduct.LoadAll(scConnection, stTransaction)

        ' Load the spotless order items for this order (Spotless only)
        lstSpotlessItems = DbSmsSpotlessProcessedOrdersItem.LoadByOrderID(intOrderID, scConnection, stTransaction)

        ' Load the order items for this order
        lstOrderItems = DbSmsOrderDetail.LoadAllByOrderID(intOrderID, scConnection, stTransaction)

        ' For each line item, check that the required details exist and then add the line to the data table.
        For Each iodDetail As DbSmsOrderDetail In lstOrderItems
            ' Find the corresponding product in the SMS database.
            prdProduct = lstProducts.Where(Function(p) p.ProductID = iodDetail.ProductID).FirstOrDefault()

            ' Find the item code in the Spotless Export details
            spoItem = lstSpotlessItems.Where(Function(a) a.ProductID = iodDetail.ProductID).FirstOrDefault()

            ' Both lookups take the first match by ProductID. Two order lines for the same product
            ' therefore share one processed item and its LineNumber.
            If Not prdProduct Is Nothing Then
                If Not spoItem Is Nothing Then
                    ' Decimal Math.Round with two digits uses banker's rounding, so a price of
                    ' 3.455 becomes 3.46 and 2.345 becomes 2.34.
                    dblUnitPrice = System.Math.Round(iodDetail.ItemUnitPrice, 2)

                    If iodDetail.OrderItemWeightBased Then
                        ' A missing weight or quantity reads as 0, giving a zero-value line rather
                        ' than a failure.
                        dblQuantity = Math.Round(iodDetail.OrderItemWeight.GetValueOrDefault(), 2)

                    Else
                        dblQuantity = Math.Round(iodDetail.OrderItemQuantity.GetValueOrDefault(), 2)
                    End If

                    ' Worked example: price 3.46 and quantity 2.5 give a subtotal of 8.65. The 10%
                    ' tax of 0.865 rounds to even as 0.86, so the net amount is 9.51.
                    dblItemTotal = Math.Round(dblUnitPrice * dblQuantity, 2)
                    ' Product tax is only applied for individual items that are taxed
                    If prdProduct.ProductTax.GetValueOrDefault() Then
                        ' Tax is taken from the already-rounded subtotal, not from the raw price
                        ' times quantity.
                        dblTaxAmount = Math.Round(dblItemTotal * CType(0.1, Decimal), 2)
                    Else
                        dblTaxAmount = 0D
                    End If

                    dr = dtItems.NewRow()
                    dr("LineNumber") = spoItem.LineNumber
                    dr("Quantity") = dblQuantity
                    ' A NULL product type is treated as an empty string. A type with no mapping
                    ' entry passes through upper-cased, so "box" is written as "BOX".
                    If dctUnitOfMeasures.ContainsKey((If(prdProduct.ProductTypeOrder, String.Empty)).ToUpper()) Then
                        dr("UnitOfMeasure") = dctUnitOfMeasures((If(prdProduct.ProductTypeOrder, String.Empty)).ToUpper())
                    Else
                        dr("UnitOfMeasure") = (If(prdProduct.ProductTypeOrder, String.Empty)).ToUpper()
                    End If

                    dr("UnitPrice") = dblUnitPrice
                    ' A missing part ID becomes an empty string so the non-null column accepts it.
                    dr("SupplierPartID") = If(prdProduct.ProductCustomText1, String.Empty)
                    dr("Description") = prdProduct.ProductDescription
                    dr("SubtotalAmount") = dblItemTotal
                    dr("Tax") = dblTaxAmount
                    ' Net is the sum of the two rounded values, so subtotal plus tax always equals
                    ' net exactly.
                    dr("NetAmount") = dblItemTotal + dblTaxAmount
                    dtItems.Rows.Add(dr)
                Else
                    ' Sets the abort flag but keeps looping, so the remaining lines are still
                    ' checked and reported.
                    iseStatus.AddItemFailure($"Spotless order item for ProductID {iodDetail.ProductID} not found.")
                    blnAbort = True
                End If
            Else
                iseStatus.AddItemFailure($"ProductID {iodDetail.ProductID} not found.")
                blnAbort = True
            End If
        Next

        ' The partial table is discarded, so no invoice is ever built from an incomplete set of
        ' lines.
        If blnAbort Then
            dtItems.Dispose()
            dtItems = Nothing
        End If

        Return dtItems
    End Function


    ''' <summary>
    ''' Wraps a whole run for one supplier. Email goes out only on scheduled runs with exception
    ''' email enabled, and the exception is rethrown in every case.
    ''' </summary>
    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Dim excException As Exception = Nothing

        ' The exception is stored and handled after the Try because Visual Basic does not allow
        ' Await inside a Catch block, and the email send below is awaited.
        Try
            Await DoTaskAsync(CType(seSupplier, SpotlessSupplier))
        Catch ex As Exception
            excException = ex
        End Try

        If Not excException Is Nothing Then
            If Not blnIsManualRun AndAlso CType(seSupplier, SpotlessSupplier).EmailEnabledInvoicesException Then
                Dim sbBody As New StringBuilder()
                Dim mmMessage As New MailMessage()

                sbBody.AppendLine("There was an error uploading invoices to Spotless.")
                sbBody.AppendLine()
                sbBody.AppendLine("Invoicing routines threw the following error:")
                sbBody.AppendLine($"{excException.GetType().Name}: {excException.Message}")
                sbBody.AppendLine()
                sbBody.AppendLine($"The error was thrown for supplier {If(seSupplier.Name, "<unnamed>")}")
                sbBody.AppendLine()
                sbBody.AppendLine("We will attempt to upload invoices again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                ' Recipients come from the supplier's own exception address list; the sender comes
                ' from the global settings.
                For Each rieRecipient As MailAddress In EmailProcessor.ParseEmailAddresses(CType(seSupplier, SpotlessSupplier).EmailExceptionTo, Nothing)
                    mmMessage.To.Add(rieRecipient)
                Next
                mmMessage.From = New MailAddress(Settings.EmailSender)
                mmMessage.Subject = $"IXRORIO Spotless Sync - Error uploading invoices to Spotless - Supplier {If(seSupplier.Name, "<unnamed>")}"
                mmMessage.IsBodyHtml = False
                mmMessage.Body = sbBody.ToString()

                ' If sending throws, that exception propagates and the original one is not
                ' rethrown.
                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
            End If
            Throw excException
        End If
    End Function

    ''' <summary>
    ''' One connection serves the whole run, and each order gets its own transaction. A failed order
    ''' therefore rolls back only its own flag and leaves the orders already committed in place.
    ''' </summary>
    Private Async Function DoTaskAsync(ssSupplier As SpotlessSupplier) As Task
        Dim lstStatuses As New List(Of clsTaskStatus)
        Dim intSuccess As Integer
        Dim intFailure As Integer
        Dim lstOrders As List(Of PendingOrder)
        ' DB Connection for Valtatia Web Forms database
        Using cnn As New SqlClient.SqlConnection(ssSupplier.SMSConnectionString)
            Dim excException As Exception

            ' The connection must be open before the pending query and the first BeginTransaction.
            cnn.Open()

            ' Load all new orders
            lstOrders = GetOrdersReadyForUpload(cnn)

            ' For each order, upload the invoice and mark the order as uploaded in the Valtatia Web
            ' Forms database so that it is not picked up again on the next run.
            For Each poOrder As PendingOrder In lstOrders
                excException = Nothing

                ' Leaving the Using through Continue For disposes the transaction after its
                ' explicit rollback.
                Using trn = cnn.BeginTransaction()
                    Try
                        Dim invResult = UploadInvoice(cnn, trn, ssSupplier, poOrder)

                        ' Check if there was no invoice for this order (e.g. because there were no items to export), then this should not count as "success" or "failure".
                        ' In this case, the UploadInvoice function returns "Nothing". => Skip all the remainer and close the transaction!
                        If invResult Is Nothing Then
                            ' The order is skipped without being counted, reported or flagged, so
                            ' it is selected again next run.
                            trn.Rollback()
                            Continue For
                        Else
                            lstStatuses.Add(invResult)
                        End If

                        ' Commit only if this invoice was successfully uploaded
                        If invResult.Failed Then
                            ' Rollback undoes the uploaded flag so the order is retried later,
                            ' while its status stays in the list for the failure report.
                            intFailure += 1
                            trn.Rollback()
                            Continue For
                        Else
                            intSuccess += 1
                            trn.Commit()
                        End If
                    Catch ex As Exception
                        ' An exception counts as a failure but adds no status to the report. The
                        ' order is logged, stored for the email below and rolled back, and the
                        ' loop moves on to the next order.
                        intFailure += 1
                        trn.Rollback()
                        LogError(ex)
                        excException = ex
                    End Try

                    ' Compose the error email
                    If Not (excException Is Nothing) AndAlso ssSupplier.EmailEnabledInvoicesException Then
                        ' Sent outside the Catch so the send can be awaited. Each failing order
                        ' produces its own email when exception email is enabled.
                        Dim sbBody As New StringBuilder()
                        Dim mmMessage As New MailMessage()

                        sbBody.AppendLine("There was an error uploading an invoice to Spotless.")
                        sbBody.AppendLine()
                        sbBody.AppendLine("Invoicing routines threw the following error:")
                        sbBody.AppendLine($"{excException.GetType().Name}: {excException.Message}")
                        sbBody.AppendLine()
                        sbBody.AppendLine($"This error occured when trying to export and upload invoice for order ID {poOrder.OrderID}")
                        sbBody.AppendLine()
                        sbBody.AppendLine($"The error was thrown for supplier {If(ssSupplier.Name, "<unnamed>")}")
                        sbBody.AppendLine()
                        sbBody.AppendLine("We will attempt to upload this invoice again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                        For Each rieRecipient As MailAddress In EmailProcessor.ParseEmailAddresses(ssSupplier.EmailExceptionTo, Nothing)
                            mmMessage.To.Add(rieRecipient)
                        Next
                        mmMessage.From = New MailAddress(Settings.EmailSender)
                        mmMessage.Subject = $"IXRORIO Spotless Sync - Error uploading an invoice to Spotless - Supplier {If(ssSupplier.Name, "<unnamed>")}"
                        mmMessage.IsBodyHtml = False
                        mmMessage.Body = sbBody.ToString()

                        Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
                    End If

                End Using
            Next
        End Using
        ' Runs after the connection is closed. The report holds statuses for committed and
        ' rolled-back orders, but not for skipped orders or orders that threw.
        Await New ReportGenerator("SpotlessInvoiceSuccessReport.xslt", "SpotlessInvoiceFailureReport.xslt", ssSupplier.EmailEnabledInvoicesSuccess, ssSupplier.EmailEnabledInvoicesFailure).SendReportSpotlessAsync(ssSupplier, lstStatuses)

        ' The attempted count includes skipped orders, so it can exceed the number of reported
        ' statuses.
        If lstOrders.Count > 0 Then
            If intFailure > 0 Then
                LogInfo("Attempted to export " & lstOrders.Count & " invoice(s). " & intFailure & " failed to export/upload.")
            Else
                LogInfo("Exported " & lstOrders.Count & " invoice(s).")
            End If
            ' The status list is serialized to JSON so a run's per-order outcomes appear in one
            ' log entry.
            LogInfo($"Result: {Newtonsoft.Json.JsonConvert.SerializeObject(lstStatuses)}")
        End If
    End Function

End Class
