' Uploads finished orders to CaterCare as invoices, once per configured supplier on a schedule.
' TaskProcAsync wraps DoTaskAsync, and on a scheduled run it emails and rethrows any error that
' escapes. DoTaskAsync loads the lookup data once over a single connection. It then handles each
' pending order in turn: it loads the line items, fills a dsInvoice dataset (line items, header,
' ship-to and supplier rows), uploads it, advances and saves the supplier's upload counter, and
' marks the order uploaded. Failures are counted and logged per order without stopping the loop,
' and every order's status entry goes into a report at the end.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Net.Mail
Imports Valtatia.SMSWebOrders.API
Imports CaterCareInterface
Imports Valtatia.Logging

Public Class clsCaterCareUploadInvoice : Inherits clsTaskBase

    Public Sub New()
        MyBase.New("CaterCare", "Upload Invoices", New clsSchedule(5))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        ' Cast(Of SupplierEntry) throws InvalidCastException if any configured entry is not a
        ' SupplierEntry. The results are copied into a new list.
        Return New List(Of SupplierEntry)(Settings.CaterCareSuppliers.Cast(Of SupplierEntry))
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        ' CType throws InvalidCastException if the entry is not a CaterCareSupplier, so only
        ' CaterCare entries may reach this task.
        Dim ccsSupplier As CaterCareSupplier = CType(seSupplier, CaterCareSupplier)

        Return ccsSupplier.CaterCareEnableInvoice
    End Function

    ''' <summary>
    ''' Text at or under the limit is returned unchanged. Longer text is cut at the limit, so "12
    ''' Long Street" with a limit of 10 gives "12 Long St". Passing Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Private Function LimitLength(strText As String, intLength As Integer) As String
        If strText.Length > intLength Then
            Return strText.Substring(0, intLength)
        Else
            Return strText
        End If
    End Function

    Private Function MapLocalCompanyCodeToCaterCare(strLocalCompanyCode As String, lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)) As String
        ' The first active map entry wins, and its code is returned lowercased. With no match, the
        ' local code is returned as it stands.
        Return If(lstCaterCareCompanyMap.Where(Function(scccm As DbSmsCaterCareCompanyMap) scccm.MappedCompanyCode.Equals(strLocalCompanyCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault?.CaterCareCompanyCode.ToLower(), strLocalCompanyCode)
    End Function

    ''' <summary>
    ''' Opens its own connection for each order. The result is assigned to the function name, so it
    ''' is returned after the Using block disposes the connection.
    ''' </summary>
    Private Function GetOrderItems(ccsSupplier As CaterCareSupplier, intOrderID As Integer) As List(Of DbSmsOrderDetail)
        Using cnnSms As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            cnnSms.Open()

            GetOrderItems = DbSmsOrderDetail.LoadAllByOrderID(intOrderID, cnnSms, Nothing)

            cnnSms.Close()
        End Using
    End Function

    ''' <summary>
    ''' Called only after UploadInvoice returns without throwing, so an order whose upload fails
    ''' keeps its OrderUploaded value unchanged.
    ''' </summary>
    Private Sub MarkOrderAsUploaded(ccsSupplier As CaterCareSupplier, intOrderID As Integer)
        Using cnnSms As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            cnnSms.Open()

            Dim strQuery As String = "UPDATE Orders SET OrderUploaded = 1 WHERE OrderID = @OrderID"
            Using cmdExec As New SqlCommand(strQuery, cnnSms)
                cmdExec.Parameters.AddWithValue("@OrderID", intOrderID)
                cmdExec.ExecuteNonQuery()
            End Using

            cnnSms.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Status entry for one order. It is added to the run's status list before the invoice is
    ''' built, so orders that fail still show up in the report. CompileReport writes the four
    ''' identifying fields as child elements of the report item.
    ''' </summary>
    Private Class InvoiceStatusEntry : Inherits clsTaskStatus
        Public CompanyName As String
        Public CompanyCode As String
        Public OrderID As Integer
        Public OrderAccountID As String
        Public Sub New(strCompanyName As String, strCompanyCode As String, intOrderID As Integer, strOrderAccountID As String)
            Me.CompanyName = strCompanyName
            Me.CompanyCode = strCompanyCode
            Me.OrderID = intOrderID
            Me.OrderAccountID = strOrderAccountID
        End Sub
        Protected Overrides Sub CompileReport(xeItem As Xml.Linq.XElement)
            xeItem.Add(New Xml.Linq.XElement("CompanyName", Me.CompanyName))
            xeItem.Add(New Xml.Linq.XElement("CompanyCode", Me.CompanyCode))
            xeItem.Add(New Xml.Linq.XElement("OrderID", Me.OrderID))
            xeItem.Add(New Xml.Linq.XElement("OrderAccountID", Me.OrderAccountID))
        End Sub
    End Class
    ''' <summary>
    ''' Only errors that escape DoTaskAsync reach the Catch here, such as a failure while loading
    ''' the lookup data. Errors raised while handling a single order are caught inside DoTaskAsync's
    ''' loop and never get here.
    ''' </summary>
    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Dim exError As Exception = Nothing

        Try
            Await DoTaskAsync(CType(seSupplier, CaterCareSupplier))

        Catch ex As Exception
            exError = ex
        End Try

        If exError IsNot Nothing Then
            ' Manual runs skip the email but still rethrow below, so the caller sees the error
            ' either way.
            If Not blnIsManualRun AndAlso CType(seSupplier, CaterCareSupplier).CaterCareEmailEnabledInvoicesException Then
                Dim sbReport As New StringBuilder
                Dim mmMessage As New MailMessage


                sbReport.AppendLine("There was an error uploading invoices to CaterCare.")
                sbReport.AppendLine()
                sbReport.AppendLine("Invoicing routines threw the following error:")
                sbReport.AppendLine($"{exError.GetType().Name}: {exError.Message}")
                sbReport.AppendLine()
                sbReport.AppendLine($"The error was thrown for supplier {If(seSupplier.Name, "<unnamed>")}")
                sbReport.AppendLine()
                sbReport.AppendLine("We will attempt to upload invoices again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                ' Every address parsed from the supplier's exception recipient setting is added to
                ' the To list.
                For Each maAddress As MailAddress In EmailProcessor.ParseEmailAddresses(CType(seSupplier, CaterCareSupplier).CaterCareEmailExceptionTo, Nothing)
                    mmMessage.To.Add(maAddress)
                Next

                mmMessage.From = New MailAddress(Settings.EmailSender)
                mmMessage.Subject = $"IXRORIO CaterCare Sync - Error uploading invoices to CaterCare - Supplier {If(seSupplier.Name, "<unnamed>")}, Supplier #{CType(seSupplier, CaterCareSupplier).CaterCareSupplierNumber}"
                mmMessage.IsBodyHtml = False
                mmMessage.Body = sbReport.ToString

                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
            End If

            Throw exError
        End If

    End Function

    ''' <summary>
    ''' Exposed publicly so it can run for a single supplier directly. Unlike TaskProcAsync, it has
    ''' no manual-run flag, and its per-order emails depend only on the supplier's exception-email
    ''' setting.
    ''' </summary>
    Public Async Function DoTaskAsync(ccsSupplier As CaterCareSupplier) As Task
        Dim lstInvoicesToUpload As List(Of DbSmsOrder)
        Dim lstCompanies As List(Of DbSmsCompany)
        Dim lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)
        Dim lstLineItems As List(Of DbSmsOrderDetail)
        Dim lstProducts As List(Of DbSmsProduct)

        Dim dctConfig As Dictionary(Of String, String)

        Dim lstStatus As New List(Of clsTaskStatus)
        Dim ccApi As New CaterCareInterface.clsCaterCare
        Dim intErrors As Integer
        Dim intSuccessfulExports As Integer

        Dim lstSuburbs As List(Of DbSmsSuburb)
        Dim lstStates As List(Of DbSmsState)

        ccsSupplier.SetApiOptions(ccApi)
        GetCaterCareGroupID(ccsSupplier)

        ' Companies, the company map, products, suburbs, states and config are each loaded once
        ' here and matched in memory for every order. The connection is closed before any upload
        ' begins.
        Using cnnSms As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            cnnSms.Open()

            dctConfig = DbSmsConfig.GetConfigDictionary(cnnSms, Nothing)

            lstCompanies = DbSmsCompany.LoadAll(cnnSms, Nothing)
            lstCaterCareCompanyMap = DbSmsCaterCareCompanyMap.LoadAllActive(cnnSms, Nothing)

            lstProducts = DbSmsProduct.LoadAll(cnnSms, Nothing)

            lstSuburbs = DbSmsSuburb.LoadAll(cnnSms, Nothing)

            lstStates = DbSmsState.LoadAll(cnnSms, Nothing)

            lstInvoicesToUpload = DbSmsOrder.LoadOrdersReadyForUpload(ccsSupplier.CaterCareSupplierNumber, cnnSms, Nothing)

            cnnSms.Close()
        End Using

        ' Each order runs in its own Try, so one failing order is counted and reported while the
        ' remaining orders still get processed.
        For Each osoOrder As DbSmsOrder In lstInvoicesToUpload
            Dim exError As Exception = Nothing

            Try
                lstLineItems = GetOrderItems(ccsSupplier, osoOrder.OrderID)
                Dim strNewPricesCode As String

                ' FirstOrDefault yields Nothing when the order's company is absent. The company
                ' fields read below then throw, and the Catch counts this as a failed order. A
                ' missing suburb or state throws the same way when the address lines are built.
                Dim scSupplier As DbSmsCompany = lstCompanies.Where(Function(sc As DbSmsCompany) sc.CompanyID = osoOrder.CompanyID).FirstOrDefault
                Dim ssSupplierSuburb As DbSmsSuburb = lstSuburbs.Where(Function(s As DbSmsSuburb) s.SuburbID = scSupplier.SuburbID).FirstOrDefault
                Dim ssState As DbSmsState = lstStates.Where(Function(s As DbSmsState) s.StateID = scSupplier.StateID).FirstOrDefault

                Dim isePrices As New InvoiceStatusEntry(scSupplier.CompanyName, scSupplier.CompanyCode, osoOrder.OrderID, osoOrder.OrderAccountID)
                Dim dsData As CaterCareInterface.dsInvoice

                ' Line numbers start at 1 and go up only when a row is added, so skipped products
                ' leave no gaps in the numbering.
                Dim intLineNo As Integer = 1

                Dim clsTax As Decimal = 0
                Dim clsTotal As Decimal = 0

                lstStatus.Add(isePrices)

                dsData = New CaterCareInterface.dsInvoice

                For Each orItem As DbSmsOrderDetail In lstLineItems
                    Dim pProduct As DbSmsProduct

                    pProduct = lstProducts.Where(Function(p As DbSmsProduct) p.ProductID = orItem.ProductID).FirstOrDefault
                    ' A missing product is recorded but the loop goes on, so every missing product
                    ' ID for the order appears in its status entry.
                    If pProduct Is Nothing Then
                        LogInfo($"Product ID {orItem.ProductID} not found for order {osoOrder.OrderID}")
                        isePrices.AddItemFailure($"Product ID {orItem.ProductID} not found.")
                    Else
                        Dim ccpiItem As CaterCareInterface.dsInvoice.LineItemsRow
                        ccpiItem = dsData.LineItems.NewLineItemsRow()

                        ccpiItem.InvoiceLineNo = intLineNo
                        ccpiItem.SupplierProdCode = pProduct.ProductPLUCode
                        ccpiItem.ProductDescription = pProduct.ProductDescription
                        ccpiItem.QuantityOrdered = CInt(orItem.ItemQuantity.GetValueOrDefault)
                        ' Weight-based products are invoiced by weight in KG; all others are
                        ' invoiced by item quantity in EA. A null value becomes 0.
                        ccpiItem.QuantityInvoiced = CType(IIf(pProduct.ProductWeightBased, orItem.OrderItemWeight.GetValueOrDefault, orItem.OrderItemQuantity.GetValueOrDefault), Decimal)
                        If pProduct.ProductWeightBased Then
                            ccpiItem.UOM = "KG"
                        Else
                            ccpiItem.UOM = "EA"
                        End If
                        ccpiItem.UnitPrice = RoundHalfEvenDecimals(orItem.ItemUnitPrice, 2)
                        ' GST is computed from the unrounded unit price only when the product is
                        ' taxed; otherwise it is 0. The tax setting is a percentage, hence the
                        ' division by 100. For example, a unit price of 4.50 at 10 percent gives
                        ' 0.45, and a quantity of 3 gives an ExtendedGST of 1.35 and an
                        ' ExtendedLineTotal of (4.50 + 0.45) * 3 = 14.85.
                        ccpiItem.LineItemGST = RoundHalfEvenDecimals(If(pProduct.ProductTax, (orItem.ItemUnitPrice * ccsSupplier.CaterCareTaxPercentage) / 100, 0D), 2)
                        ccpiItem.ExtendedGST = RoundHalfUpDecimals(ccpiItem.LineItemGST * ccpiItem.QuantityInvoiced, 2)
                        ccpiItem.ExtendedLineTotal = RoundHalfUpDecimals((ccpiItem.UnitPrice + ccpiItem.LineItemGST) * ccpiItem.QuantityInvoiced, 2)
                        ccpiItem.Currency = "AUD"

                        dsData.LineItems.AddLineItemsRow(ccpiItem)

                        ' The header totals are sums of the already-rounded line amounts, so they
                        ' always match the sum of the lines.
                        clsTax += ccpiItem.ExtendedGST
                        clsTotal += ccpiItem.ExtendedLineTotal

                        intLineNo += 1
                    End If
                Next

                ' An order with any item failure is skipped entirely: nothing is uploaded, the
                ' order is not marked and the upload counter does not move. It counts as an error,
                ' but no exception is raised, so no per-order email is sent for it.
                If isePrices.Failed Then
                    intErrors += 1
                    Continue For
                End If

                Dim ccihInvoice As CaterCareInterface.dsInvoice.HeaderRow

                ccihInvoice = dsData.Header.NewHeaderRow

                ccihInvoice.InvoiceType = "INVOICE"
                ' The order's account ID becomes the invoice number and the order number becomes
                ' the PO number. Freight is always sent as zero.
                ccihInvoice.InvoiceNo = osoOrder.OrderAccountID
                ccihInvoice.InvoiceDate = osoOrder.OrderCheckoutDate
                ccihInvoice.PoNo = osoOrder.OrderNo
                ccihInvoice.TaxAmount = clsTax
                ccihInvoice.InvoiceTotal = clsTotal
                ccihInvoice.Freight = 0
                ccihInvoice.FreightGST = 0
                ccihInvoice.FreightIncGST = 0

                dsData.Header.AddHeaderRow(ccihInvoice)

                Dim ccihInvoiceAddress As CaterCareInterface.dsInvoice.ShipToRow

                ccihInvoiceAddress = dsData.ShipTo.NewShipToRow

                ' Mapped through the active company map; when there is no match, the local company
                ' code is sent as it stands.
                ccihInvoiceAddress.CustomerAccount = MapLocalCompanyCodeToCaterCare(scSupplier.CompanyCode, lstCaterCareCompanyMap)
                ccihInvoiceAddress.Location = scSupplier.CompanyName
                ' Each address line is cut to the MaxLength of its dataset column. The suburb,
                ' state and postcode line is built identically for the customer and ship-to
                ' addresses.
                ccihInvoiceAddress.CustomerAddress1 = LimitLength(scSupplier.CompanyAddress, dsData.ShipTo.CustomerAddress1Column.MaxLength)
                ccihInvoiceAddress.CustomerAddress2 = LimitLength($"{ssSupplierSuburb.SuburbName}, {ssState.StateName}, {ssSupplierSuburb.SuburbPostcode}", dsData.ShipTo.CustomerAddress2Column.MaxLength)
                ccihInvoiceAddress.CustomerAddress3 = ""
                ccihInvoiceAddress.CustomerAddress4 = ""
                ccihInvoiceAddress.ShipAddress1 = LimitLength(scSupplier.CompanyAddress, dsData.ShipTo.ShipAddress1Column.MaxLength)
                ccihInvoiceAddress.ShipAddress2 = LimitLength($"{ssSupplierSuburb.SuburbName}, {ssState.StateName}, {ssSupplierSuburb.SuburbPostcode}", dsData.ShipTo.ShipAddress2Column.MaxLength)
                ccihInvoiceAddress.ShipAddress3 = ""
                ccihInvoiceAddress.ShipAddress4 = ""

                dsData.ShipTo.AddShipToRow(ccihInvoiceAddress)

                Dim ccihInvoiceSupplier As CaterCareInterface.dsInvoice.SupplierRow

                ccihInvoiceSupplier = dsData.Supplier.NewSupplierRow

                ' The Dictionary indexer throws KeyNotFoundException if either config key is
                ' absent, which fails this order through the Catch.
                ccihInvoiceSupplier.SupplierFull = dctConfig("LicensedCompany")
                ccihInvoiceSupplier.ABN = dctConfig("LicensedCompanyABN")

                dsData.Supplier.AddSupplierRow(ccihInvoiceSupplier)

                ' The supplier's current upload ID goes with the upload. It advances and is saved
                ' only after UploadInvoice returns, so a failed upload reuses the same number next
                ' time. If marking the order then fails, the counter has already been advanced and
                ' saved.
                strNewPricesCode = CStr(ccsSupplier.CaterCareCatalogueLastUploadID)

                ccApi.UploadInvoice(dsData, strNewPricesCode)

                ccsSupplier.CaterCareCatalogueLastUploadID += 1
                Settings.SaveSettings()

                MarkOrderAsUploaded(ccsSupplier, osoOrder.OrderID)

                intSuccessfulExports += 1

            Catch ex As Exception
                LogError(ex)
                intErrors += 1
                exError = ex
            End Try

            ' Sent only for orders that threw, not for orders skipped because of missing products.
            If exError IsNot Nothing AndAlso ccsSupplier.CaterCareEmailEnabledInvoicesException Then
                Dim sbReport As New StringBuilder
                Dim mmMessage As New MailMessage

                sbReport.AppendLine("There was an error uploading an invoice to CaterCare.")
                sbReport.AppendLine()
                sbReport.AppendLine("Invoicing routines threw the following error:")
                sbReport.AppendLine($"{exError.GetType().Name}: {exError.Message}")
                sbReport.AppendLine()
                sbReport.AppendLine($"This error occured when trying to export and upload invoice for order ID {osoOrder.OrderID}")
                sbReport.AppendLine()
                sbReport.AppendLine($"The error was thrown for supplier {If(ccsSupplier.Name, "<unnamed>")}")
                sbReport.AppendLine()
                sbReport.AppendLine("We will attempt to upload this invoice again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                For Each maAddress As MailAddress In EmailProcessor.ParseEmailAddresses(ccsSupplier.CaterCareEmailExceptionTo, Nothing)
                    mmMessage.To.Add(maAddress)
                Next

                mmMessage.From = New MailAddress(Settings.EmailSender)
                mmMessage.Subject = $"IXRORIO CaterCare Sync - Error uploading an invoice to CaterCare - Supplier {If(ccsSupplier.Name, "<unnamed>")}, Supplier #{ccsSupplier.CaterCareSupplierNumber}"
                mmMessage.IsBodyHtml = False
                mmMessage.Body = sbReport.ToString

                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)

            End If
        Next

        ' All status entries, successful and failed, go to the report. The supplier's two flags
        ' control whether the success and failure reports are emailed.
        Await New ReportGenerator("InvoiceSuccessReport.xslt", "InvoiceFailureReport.xslt",
                                  ccsSupplier.CaterCareEmailEnabledInvoicesSuccess, ccsSupplier.CaterCareEmailEnabledInvoicesFailure).SendReportCaterCareAsync(ccsSupplier, lstStatus)

        ' Nothing is logged when there were no orders. intErrors covers both skipped orders and
        ' orders that threw, while the logged total counts every order loaded.
        If lstInvoicesToUpload.Count > 0 Then
            If intErrors > 0 Then
                LogInfo($"Attempted to export {lstInvoicesToUpload.Count} invoice(s). {intErrors} failed to export/upload.")
            Else
                LogInfo($"Exported {lstInvoicesToUpload.Count} invoice(s).")
            End If
        End If
    End Function

End Class
