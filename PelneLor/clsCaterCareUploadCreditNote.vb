' Uploads credit notes for CaterCare suppliers. The task reads credit notes that are ready for
' upload from the supplier's SMS database, builds a dsCreditNote data set for each one, and sends
' it through clsCaterCare. After a successful upload it advances the supplier's upload ID, saves
' settings and flags the order as uploaded. DoTaskAsync loads all lookup tables on one connection
' before the loop, and each note keeps a NoteStatusEntry that feeds the final report. Failures of
' single notes are caught and emailed inside the loop; failures outside it reach TaskProcAsync,
' which may email them and then rethrows.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading.Tasks
Imports System.Web.HttpUtility
Imports CaterCareInterface
Imports Valtatia
Imports Valtatia.OAuth2.Core
Imports PelneLor.modCaterCare
Imports PelneLor.modRounding

Public Class clsCaterCareUploadCreditNote : Inherits clsTaskBase

    ''' <summary>
    ''' Report entry for one credit note; item failures are recorded through the base
    ''' AddItemFailure, and the base Failed flag is read once all lines are built.
    ''' </summary>
    Private Class NoteStatusEntry : Inherits clsTaskStatus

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

        ''' <summary>
        ''' Adds the company and order identifiers as child elements of the report item that the
        ''' base class passes in.
        ''' </summary>
        Protected Overrides Sub CompileReport(xeItem As XElement)
            xeItem.Add(New XElement("CompanyName", CompanyName))
            xeItem.Add(New XElement("CompanyCode", CompanyCode))
            xeItem.Add(New XElement("OrderID", OrderID))
            xeItem.Add(New XElement("OrderAccountID", OrderAccountID))
        End Sub

    End Class

    Public Sub New()
        MyBase.New("CaterCare", "Upload Credit Notes", New clsSchedule(5))
    End Sub

    ''' <summary>
    ''' Casts each configured CaterCare supplier to the base entry type; IsFeatureEnabled and
    ''' TaskProcAsync cast back, so every entry must really be a CaterCareSupplier or CType throws.
    ''' </summary>
    Public Overrides Function GetSuppliers() As System.Collections.Generic.List(Of SupplierEntry)
        Return New List(Of SupplierEntry)(Settings.CaterCareSuppliers.Cast(Of SupplierEntry))
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        Dim ccsSupplier As CaterCareSupplier = CType(seSupplier, CaterCareSupplier)
        Return ccsSupplier.CaterCareEnableCreditNote
    End Function

    ''' <summary>
    ''' Matches the local code case-insensitively, and the first active map entry wins. A mapped
    ''' code comes back lowercased, for example "ABC01" mapped to "XYZ" gives "xyz". An unmapped
    ''' code comes back unchanged, so "ABC01" stays "ABC01".
    ''' </summary>
    Private Function MapLocalCompanyCodeToCaterCare(strLocalCompanyCode As String, lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)) As String
        Dim dsccmMap = lstCaterCareCompanyMap.Where(Function(scccm) scccm.MappedCompanyCode.Equals(strLocalCompanyCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

        If dsccmMap IsNot Nothing Then Return dsccmMap.CaterCareCompanyCode.ToLower
        Return strLocalCompanyCode
    End Function

    ''' <summary>
    ''' Opens its own connection for each call, because DoTaskAsync has already closed the shared
    ''' lookup connection before the per-note loop starts.
    ''' </summary>
    Private Function GetOrderItems(ccsSupplier As CaterCareSupplier, intOrderID As Integer) As List(Of DbSmsOrderDetail)
        Dim lstOrderDetails As List(Of DbSmsOrderDetail)

        Using SQLConnection As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            SQLConnection.Open()
            lstOrderDetails = DbSmsOrderDetail.LoadAllByOrderID(intOrderID, SQLConnection, Nothing)
            SQLConnection.Close()
        End Using

        Return lstOrderDetails
    End Function

    ''' <summary>
    ''' Sets OrderUploaded for the order. The loop calls this only after UploadCreditNote returns,
    ''' so a failed upload leaves the flag unset.
    ''' </summary>
    Private Sub MarkCreditNoteAsUploaded(ccsSupplier As CaterCareSupplier, intOrderID As Integer)
        Dim strSQL As String

        Dim SQLConnection = New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)

        Try
            SQLConnection.Open()
            strSQL = "UPDATE Orders SET OrderUploaded = 1 WHERE OrderID = @OrderID"
            Using cmdUpdate As New SqlCommand(strSQL, SQLConnection)
                cmdUpdate.Parameters.AddWithValue("@OrderID", intOrderID)
                cmdUpdate.ExecuteNonQuery()
            End Using
            SQLConnection.Close()
        Finally
            If SQLConnection IsNot Nothing Then SQLConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are captured into ex and handled after the Try block, because VB does not allow
    ''' Await inside a Catch block and the email is sent with Await.
    ''' </summary>
    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Dim ex As Exception = Nothing

        Try
            Await DoTaskAsync(CType(seSupplier, CaterCareSupplier))
        Catch ex0 As Exception
            ex = ex0
        End Try

        ' The summary email goes out only for scheduled runs whose supplier has exception emails
        ' enabled. The exception is rethrown in every case so the caller still sees the failure.
        If ex IsNot Nothing Then
            If Not blnIsManualRun AndAlso CType(seSupplier, CaterCareSupplier).CaterCareEmailEnabledCreditNotesException Then
                Dim strMessage As New StringBuilder()
                Dim mmMessage As New Net.Mail.MailMessage()

                strMessage.AppendLine("There was an error uploading credit notes to CaterCare.")
                strMessage.AppendLine()

                strMessage.AppendLine("Credit note routines threw the following error:")
                strMessage.AppendLine($"{ex.GetType().Name}: {ex.Message}")
                strMessage.AppendLine()

                strMessage.AppendLine($"The error was thrown for supplier {If(seSupplier.Name, "<unnamed>")}")
                strMessage.AppendLine()

                strMessage.AppendLine("We will attempt to upload credit notes, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                ' Recipients come from the supplier's exception address setting, parsed into
                ' separate addresses.
                For Each mmAddress In EmailProcessor.ParseEmailAddresses(CType(seSupplier, CaterCareSupplier).CaterCareEmailExceptionTo, Nothing)
                    mmMessage.To.Add(mmAddress)
                Next

                mmMessage.From = New Net.Mail.MailAddress(Settings.EmailSender)
                mmMessage.Subject = String.Format("IXRORIO CaterCare Sync - Error uploading credit notes to CaterCare - Supplier {0}, Supplier #{1}", If(seSupplier.Name, "<unnamed>"), CType(seSupplier, CaterCareSupplier).CaterCareSupplierNumber)
                mmMessage.IsBodyHtml = False
                mmMessage.Body = strMessage.ToString()

                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
            End If

            Throw ex
        End If
    End Function

    ''' <summary>
    ''' Each credit note is handled in its own Try block, so an exception on one note is logged and
    ''' emailed while the rest are still processed.
    ''' </summary>
    Private Async Function DoTaskAsync(ccsSupplier As CaterCareSupplier) As Task
        Dim objCaterCareGroupID As Integer
        Dim lstCompanies As List(Of DbSmsCompany)
        Dim lstSuburbs As List(Of DbSmsSuburb)
        Dim lstStates As List(Of DbSmsState)
        Dim lstUploadData As List(Of clsTaskStatus)
        Dim dicConfig As Dictionary(Of String, String)

        Dim lstCreditNotes As List(Of DbSmsOrder)
        Dim lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)
        Dim lstProducts As List(Of DbSmsProduct)

        Dim intErrors As Integer
        Dim intUploaded As Integer

        Dim ccCaterCareConnection As New clsCaterCare()
        Dim decNoteTaxTotal As Decimal
        Dim decNoteTotal As Decimal

        lstUploadData = New List(Of clsTaskStatus)

        ' Applies the supplier's API options to the connection before any upload is made through
        ' it.
        ccsSupplier.SetApiOptions(ccCaterCareConnection)

        objCaterCareGroupID = GetCaterCareGroupID(ccsSupplier)

        ' Loads every lookup table and the list of ready notes once, then closes the connection;
        ' the loop below works only from these in-memory lists.
        Using conFM As New SqlClient.SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            conFM.Open()

            dicConfig = DbSmsConfig.GetConfigDictionary(conFM, Nothing)
            lstCompanies = DbSmsCompany.LoadAllByGroupID(objCaterCareGroupID, conFM, Nothing)
            lstCaterCareCompanyMap = DbSmsCaterCareCompanyMap.LoadAllActive(conFM, Nothing)
            lstProducts = DbSmsProduct.LoadAll(conFM, Nothing)
            lstSuburbs = DbSmsSuburb.LoadAll(conFM, Nothing)
            lstStates = DbSmsState.LoadAll(conFM, Nothing)

            lstCreditNotes = DbSmsOrder.LoadCreditNotesReadyForUpload(ccsSupplier.CaterCareSupplierNumber, conFM, Nothing)

            conFM.Close()
        End Using

        For Each dsoCreditNote In lstCreditNotes
            Dim excError As Exception = Nothing

            Try
                ' The totals are declared outside the loop, so they must be reset for each note or
                ' the previous note's sums would carry over.
                decNoteTaxTotal = 0
                decNoteTotal = 0

                Dim lstCreditNoteItems As List(Of DbSmsOrderDetail)
                lstCreditNoteItems = GetOrderItems(ccsSupplier, dsoCreditNote.OrderID)

                ' If no company, suburb or state matches, the first use of the missing value below
                ' throws. The Catch then logs and emails that note as an error.
                Dim dsccCompany = lstCompanies.Where(Function(sc) sc.CompanyID = dsoCreditNote.CompanyID).FirstOrDefault()
                Dim dsSuburb = lstSuburbs.Where(Function(s) s.SuburbID = dsccCompany.SuburbID).FirstOrDefault()
                Dim dsState = lstStates.Where(Function(s) s.StateID = dsccCompany.StateID).FirstOrDefault()

                Dim nsNoteStatus As New NoteStatusEntry(dsccCompany.CompanyName, dsccCompany.CompanyCode, dsoCreditNote.OrderID, dsoCreditNote.OrderAccountID)
                ' The status is added before the lines are built, so notes that later fail or
                ' throw still appear in the final report.
                lstUploadData.Add(nsNoteStatus)

                Dim ccDataSet As New dsCreditNote()
                Dim crrCreditNoteRow As dsCreditNote.HeaderRow
                Dim snrShipToRow As dsCreditNote.ShipToRow
                Dim srSupplierRow As dsCreditNote.SupplierRow
                Dim liLineItemRow As dsCreditNote.LineItemsRow

                Dim intCreditLineNo = 1

                For Each dsodCreditNoteItem In lstCreditNoteItems
                    Dim dspProduct = lstProducts.Where(Function(p) p.ProductID = dsodCreditNoteItem.ProductID).FirstOrDefault()

                    ' A line with an unknown product is left out and recorded as a failure. Failed
                    ' is then set, and the whole note is skipped after the loop.
                    If dspProduct Is Nothing Then
                        LogInfo($"Product ID {dsodCreditNoteItem.ProductID} not found in order {dsoCreditNote.OrderID}")
                        nsNoteStatus.AddItemFailure($"Product ID {dsodCreditNoteItem.ProductID} not found in order {dsoCreditNote.OrderID}")
                        Continue For
                    End If

                    liLineItemRow = ccDataSet.LineItems.NewLineItemsRow()
                    liLineItemRow.CreditLineNo = intCreditLineNo
                    liLineItemRow.SupplierProdCode = dspProduct.ProductPLUCode
                    liLineItemRow.ProductDescription = dspProduct.ProductDescription
                    ' The quantity is the weight for weight-based products and the count
                    ' otherwise. Null becomes 0, and Math.Abs makes the value positive whatever
                    ' its stored sign.
                    liLineItemRow.Quantity = Math.Abs(IIf(dspProduct.ProductWeightBased, dsodCreditNoteItem.OrderItemWeight.GetValueOrDefault(), dsodCreditNoteItem.OrderItemQuantity.GetValueOrDefault()))
                    liLineItemRow.UOM = If(dspProduct.ProductWeightBased, "KG", "EA")
                    ' The unit price is negated, so a stored price of -12.5 becomes 12.5. With a
                    ' tax percentage of 10, LineItemGST for a taxed product is then 1.25.
                    liLineItemRow.UnitPrice = RoundHalfEvenDecimals(-dsodCreditNoteItem.ItemUnitPrice, 4)
                    liLineItemRow.LineItemGST = RoundHalfEvenDecimals(If(dspProduct.ProductTax, -dsodCreditNoteItem.ItemUnitPrice * ccsSupplier.CaterCareTaxPercentage / 100, 0), 4)
                    ' Continuing the example with quantity 3: ExtendedGST is 1.25 × 3 = 3.75, and
                    ' ExtendedLineTotal is (12.5 + 1.25) × 3 = 41.25. Both are rounded to 2
                    ' places.
                    liLineItemRow.ExtendedGST = RoundHalfDownDecimals(liLineItemRow.LineItemGST * liLineItemRow.Quantity, 2)
                    liLineItemRow.ExtendedLineTotal = RoundHalfEvenDecimals((liLineItemRow.UnitPrice + liLineItemRow.LineItemGST) * liLineItemRow.Quantity, 2)
                    liLineItemRow.Currency = "AUD"
                    ccDataSet.LineItems.AddLineItemsRow(liLineItemRow)

                    ' The header totals are sums of the rounded line values, so they always match
                    ' the lines that were sent.
                    decNoteTaxTotal += liLineItemRow.ExtendedGST
                    decNoteTotal += liLineItemRow.ExtendedLineTotal

                    ' The line number advances only for lines that were added.
                    intCreditLineNo += 1
                Next

                ' intErrors counts notes skipped for missing products; exceptions raised later in
                ' this block are handled by the Catch instead.
                If nsNoteStatus.Failed Then
                    intErrors += 1
                    Continue For
                End If

                crrCreditNoteRow = ccDataSet.Header.NewHeaderRow()
                crrCreditNoteRow.InvoiceType = "CRNOTE"
                crrCreditNoteRow.CreditNoteNo = dsoCreditNote.OrderAccountID
                crrCreditNoteRow.CreditNoteDate = dsoCreditNote.OrderCheckoutDate
                crrCreditNoteRow.InvoiceNo = dsoCreditNote.CreditInvoiceNum
                ' The PO number falls back to "NA" when the order has no order number (null or
                ' empty).
                crrCreditNoteRow.PoNo = If(String.IsNullOrEmpty(dsoCreditNote.OrderNo), "NA", dsoCreditNote.OrderNo)
                crrCreditNoteRow.CreditTotal = decNoteTotal
                crrCreditNoteRow.Freight = 0
                crrCreditNoteRow.TaxType = "GST"
                crrCreditNoteRow.TaxAmount = decNoteTaxTotal
                ccDataSet.Header.AddHeaderRow(crrCreditNoteRow)

                snrShipToRow = ccDataSet.ShipTo.NewShipToRow()
                snrShipToRow.CustomerAccount = MapLocalCompanyCodeToCaterCare(dsccCompany.CompanyCode, lstCaterCareCompanyMap)
                snrShipToRow.Location = dsccCompany.CompanyName
                snrShipToRow.ShipAddress1 = dsccCompany.CompanyAddress
                snrShipToRow.ShipAddress2 = $"{dsSuburb.SuburbName}, {dsState.StateName}, {dsSuburb.SuburbPostcode}"
                snrShipToRow.ShipAddress3 = ""
                snrShipToRow.ShipAddress4 = ""
                ccDataSet.ShipTo.AddShipToRow(snrShipToRow)

                srSupplierRow = ccDataSet.Supplier.NewSupplierRow()
                ' The dictionary indexer throws if the "LicensedCompany" config key is absent;
                ' that exception fails only this note.
                srSupplierRow.SupplierFull = dicConfig("LicensedCompany")
                ccDataSet.Supplier.AddSupplierRow(srSupplierRow)

                Dim strUploadGroup As String
                ' The current upload ID is used as the group for this upload. It is increased and
                ' saved only after UploadCreditNote returns, so a failed upload reuses the same ID
                ' next time.
                strUploadGroup = CStr(ccsSupplier.CaterCareCatalogueLastUploadID)

                ccCaterCareConnection.UploadCreditNote(ccDataSet, strUploadGroup)

                ccsSupplier.CaterCareCatalogueLastUploadID += 1
                Settings.SaveSettings()

                ' Marking runs after settings are saved, so if marking throws, the upload ID has
                ' already advanced even though the order is not flagged.
                MarkCreditNoteAsUploaded(ccsSupplier, dsoCreditNote.OrderID)

                intUploaded += 1
            Catch ExpError As Exception
                LogError(ExpError)
                excError = ExpError
            End Try

            ' Per-note emails do not check for a manual run, unlike the summary email in
            ' TaskProcAsync. They include the stack trace and the order ID.
            If excError IsNot Nothing AndAlso CType(ccsSupplier, CaterCareSupplier).CaterCareEmailEnabledCreditNotesException Then
                Dim strMessage As New StringBuilder()
                Dim mmMessage As New Net.Mail.MailMessage()

                strMessage.AppendLine("There was an error uploading a credit note to CaterCare.")
                strMessage.AppendLine()

                strMessage.AppendLine($"Credit note routines threw the following error:")
                strMessage.AppendLine($"{excError.GetType().Name}: {excError.Message}")
                strMessage.AppendLine("Stack trace:")
                strMessage.AppendLine(excError.StackTrace)
                strMessage.AppendLine()

                strMessage.AppendLine($"This error occured when trying to export and upload credit note in order ID {dsoCreditNote.OrderID}")
                strMessage.AppendLine()

                strMessage.AppendLine($"The error was thrown for supplier {If(ccsSupplier.Name, "<unnamed>")}")
                strMessage.AppendLine()
                strMessage.AppendLine("We will attempt to upload this credit note again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

                For Each mmAddress In EmailProcessor.ParseEmailAddresses(ccsSupplier.CaterCareEmailExceptionTo, Nothing)
                    mmMessage.To.Add(mmAddress)
                Next

                mmMessage.From = New Net.Mail.MailAddress(Settings.EmailSender)
                mmMessage.Subject = String.Format("IXRORIO CaterCare Sync - Error uploading a credit note to CaterCare - Supplier {0}, Supplier #{1}", If(ccsSupplier.Name, "<unnamed>"), ccsSupplier.CaterCareSupplierNumber)
                mmMessage.IsBodyHtml = False
                mmMessage.Body = strMessage.ToString()

                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
            End If
        Next

        ' Builds the report from every status entry collected in the loop. The supplier's success
        ' and failure email flags are passed in with the two report templates.
        Await New ReportGenerator("CreditNoteSuccessReport.xslt", "CreditNoteFailureReport.xslt", ccsSupplier.CaterCareEmailEnabledCreditNotesSuccess, ccsSupplier.CaterCareEmailEnabledCreditNotesFailure).SendReportCaterCareAsync(ccsSupplier, lstUploadData)

        ' Logs a summary only when at least one credit note was loaded; the failure count is
        ' intErrors from above.
        If lstCreditNotes.Count > 0 Then
            If intErrors > 0 Then
                LogInfo($"Attempted to export {lstCreditNotes.Count} credit note(s). {intErrors} failed to export/upload.")
            Else
                LogInfo($"Exported {lstCreditNotes.Count} credit note(s).")
            End If
        End If
    End Function

End Class
