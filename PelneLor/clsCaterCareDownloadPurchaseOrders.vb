' Imports CaterCare purchase-order files for one supplier into the SMS order system, then uploads
' pending order responses and sends a report. TaskProcAsync wraps DoTaskAsync. DoTaskAsync lists
' the supplier's remote files and uses FilterFiles to keep only purchase-order files not yet
' recorded as processed. It downloads each one, resolves the customer with GetCompany and matches
' lines to products, then imports the order. Companies, the company map, products and
' processed-file records are loaded once per run before the loop. Only a successful import writes
' a processed-file record, so a failed file is picked up again on the next run.
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports Valtatia.SMSOrders.Data
Imports Valtatia.SMSOrders
Imports System.Xml.Linq
Imports System.Net.Mail
Imports CaterCareInterface
Imports CaterCareInterface.clsCaterCare
Imports CaterCareInterface.dsPurchaseOrder

''' <summary>
''' Scheduled task for one purchase-order download pass per enabled CaterCare supplier; the base
''' class drives GetSuppliers, IsFeatureEnabled and TaskProcAsync.
''' </summary>
Public Class clsCaterCareDownloadPurchaseOrders
   Inherits clsTaskBase
   ''' <summary>
   ''' Status for one downloaded purchase order, gathered in DoTaskAsync and handed to the report
   ''' generator; success or failure is tracked by the clsTaskStatus base.
   ''' </summary>
   Private Class OrderStatusEntry
      Inherits clsTaskStatus
      Public CompanyName As String
      Public CompanyCode As String
      Public PurchaseOrderNumber As String
      Public Filename As String
      ''' <summary>
      ''' Filled from the first ShipTo and Header rows, so an order without a company match still
      ''' shows its location, account and PO number in the report.
      ''' </summary>
      Public Sub New(strCompanyName As String, strCompanyCode As String, strPurchaseOrderNumber As String, strFilename As String)
         CompanyName = strCompanyName
         CompanyCode = strCompanyCode
         PurchaseOrderNumber = strPurchaseOrderNumber
         Filename = strFilename
      End Sub
      ''' <summary>
      ''' Adds the four identifying values as child elements of the report item element for this
      ''' order.
      ''' </summary>
      Protected Overrides Sub CompileReport(xeItem As XElement)
         xeItem.Add(New XElement("CompanyName", CompanyName))
         xeItem.Add(New XElement("CompanyCode", CompanyCode))
         xeItem.Add(New XElement("PurchaseOrderNumber", PurchaseOrderNumber))
         xeItem.Add(New XElement("Filename", Filename))
      End Sub
   End Class
   ''' <summary>
   ''' Passes the group name, task name and a schedule to the base class.
   ''' </summary>
   Public Sub New()
      MyBase.New("CaterCare", "Download Purchase Orders", New clsSchedule(5))
   End Sub

   ''' <summary>
   ''' Cast(Of SupplierEntry) throws InvalidCastException when enumerated if a configured entry is
   ''' not a SupplierEntry.
   ''' </summary>
   Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
      Return New List(Of SupplierEntry)(Settings.CaterCareSuppliers.Cast(Of SupplierEntry))
   End Function
   ''' <summary>
   ''' The assignment converts at run time, so a supplier entry that is not a CaterCareSupplier
   ''' raises a cast exception instead of returning False.
   ''' </summary>
   Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
      Dim cssSupplier As CaterCareSupplier = seSupplier
      Return cssSupplier.CaterCareEnablePurchaseOrder
   End Function
   ''' <summary>
   ''' Returns the CompanyID for the first ShipTo row's customer account, or -1 when no company
   ''' matches. Codes are compared without regard to case, and an active map entry may redirect the
   ''' account to another company code.
   ''' </summary>
   Private Function GetCompany(dsPurchaseOrder As dsPurchaseOrder, lstCompanies As List(Of DbSmsCompany), lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)) As Integer
      ' Uses only the first ShipTo row, and indexing row 0 throws if the order has none. The
      ' account is lowercased so it can be compared with the lowercased map codes.
      Dim strCustomerAccount As String = dsPurchaseOrder.ShipTo(0).CustomerAccount.ToLower
      Dim intCompanyID As Integer = -1
      ' If several active map entries share the same code, the first one in list order wins.
      Dim ccCompanyMap As DbSmsCaterCareCompanyMap = lstCaterCareCompanyMap.Where(Function(scccm) scccm.CaterCareCompanyCode.ToLower = strCustomerAccount).FirstOrDefault

      If ccCompanyMap IsNot Nothing Then
         ' A null MappedCompanyCode keeps the original account. For example, account "ABC01"
         ' mapped to "XYZ" is then looked up as "XYZ", while an unmapped account is looked up as
         ' "abc01".
         strCustomerAccount = If(ccCompanyMap.MappedCompanyCode, strCustomerAccount)
      End If

      ' The ignore-case comparison lets the lowercased account still match company codes stored in
      ' any case.
      Dim comCompany As DbSmsCompany = lstCompanies.Where(Function(sc) sc.CompanyCode.Equals(strCustomerAccount, StringComparison.OrdinalIgnoreCase)).FirstOrDefault

      ' With no match, intCompanyID keeps its initial -1, which DoTaskAsync treats as the
      ' not-found signal.
      If comCompany Is Nothing Then
      Else
         intCompanyID = comCompany.CompanyID
      End If
      Return intCompanyID
   End Function
   ''' <summary>
   ''' Returns the files of the given type for the given supplier number that have no processed-file
   ''' record with the same type, supplier and identifier. Every processed-file row is loaded on
   ''' each call and scanned linearly for each candidate file.
   ''' </summary>
   Private Function FilterFiles(scConnection As SqlConnection, intSupplierNumber As Integer, ftType As FileType, lstEntries As List(Of FileSystemEntry)) As List(Of FileSystemFile)
      Dim lstResults As New List(Of FileSystemFile)
      Dim lstProcessedFiles As List(Of DbSmsCaterCareProcessedFile) = DbSmsCaterCareProcessedFile.LoadAll(scConnection, Nothing)

      For Each feFileEntry As FileSystemEntry In lstEntries
         ' Entries that are not files are skipped.
         If TypeOf feFileEntry Is FileSystemFile Then
            Dim ffFile As FileSystemFile = feFileEntry

            If ffFile.FileType = ftType AndAlso ffFile.Company = intSupplierNumber Then
               Dim blnProcessed As Boolean = False

               For Each scccpfFile As DbSmsCaterCareProcessedFile In lstProcessedFiles
                  ' All three keys must match. A file with the same identifier but a different
                  ' type or supplier still counts as unprocessed.
                  If ffFile.FileType = scccpfFile.FileType AndAlso
                     ffFile.Company = scccpfFile.Supplier AndAlso
                     ffFile.Identifier = scccpfFile.Identifier Then
                     blnProcessed = True
                     Exit For
                  End If
               Next

               If Not blnProcessed Then
                  lstResults.Add(ffFile)
               End If
            End If
         End If
      Next

      Return lstResults
   End Function

   ''' <summary>
   ''' Wraps DoTaskAsync so that an unexpected failure can be emailed before it is passed on to the
   ''' caller.
   ''' </summary>
   Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
      Dim ex As Exception = Nothing

      ' The exception is captured and handled after the Try block because Visual Basic does not
      ' allow Await inside a Catch block, and the email send must be awaited.
      Try
         Await DoTaskAsync(seSupplier)
      Catch ex2 As Exception
         ex = ex2
      End Try

      If ex IsNot Nothing Then
         Dim cssSupplier As CaterCareSupplier = seSupplier

         ' Manual runs never send this email, but they still rethrow below. Scheduled runs send it
         ' only when the supplier's exception email flag is set.
         If Not blnIsManualRun AndAlso cssSupplier.CaterCareEmailEnabledPurchaseOrdersException Then
            Dim sbException As New Text.StringBuilder
            Dim mmlException As New MailMessage

            sbException.AppendLine("There was an error trying to check for new purchase orders from CaterCare.")
            sbException.AppendLine()
            sbException.AppendLine("Purchase order routines threw the following error:")
            sbException.AppendLine(ex.GetType.Name & ": " & ex.Message)
            sbException.AppendLine()
            sbException.AppendLine("The error was thrown for supplier " & If(seSupplier.Name, "<unnamed>"))
            sbException.AppendLine()
            sbException.AppendLine("We will attempt to check for new purchase orders again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

            ' Recipients come from the supplier's exception address setting; whatever
            ' ParseEmailAddresses yields is added to the To list.
            For Each jspeaAddress As MailAddress In EmailProcessor.ParseEmailAddresses(cssSupplier.CaterCareEmailExceptionTo, Nothing)
               mmlException.To.Add(jspeaAddress)
            Next

            mmlException.From = New MailAddress(Settings.EmailSender)
            mmlException.Subject = String.Format("IXRORIO CaterCare Sync - Error checking for new purchase orders - Supplier {0}, Supplier #{1}",
                                                  If(cssSupplier.Name, "<unnamed>"), cssSupplier.CaterCareSupplierNumber)
            mmlException.IsBodyHtml = False

            mmlException.Body = sbException.ToString
            Await EmailProcessor.SendAsync(mmlException, Nothing, Nothing)
         End If

         ' Rethrows after any email has been sent, so the base task still sees the failure.
         Throw ex
      End If
   End Function

   ''' <summary>
   ''' Runs one full pass: list and filter files, import each order, upload pending responses, send
   ''' the report and log totals. A failure before the per-file loop, such as during listing or
   ''' lookup loading, propagates to TaskProcAsync.
   ''' </summary>
   Private Async Function DoTaskAsync(ccsSupplier As CaterCareSupplier) As Task
      Dim clsSupplier As New clsCaterCare
      Dim lstFilesToImport As New List(Of FileSystemFile)
      Dim lstOrderStatuses As New List(Of clsTaskStatus)
      Dim lstCompanies As List(Of DbSmsCompany) = Nothing
      Dim lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap) = Nothing
      Dim lstProducts As List(Of DbSmsProduct) = Nothing
      Dim intFilesImported As Integer
      Dim intFilesFailed As Integer

      ' Applies the supplier's API options to the client before any file listing, download or
      ' upload call.
      ccsSupplier.SetApiOptions(clsSupplier)

      Dim lstEntries As List(Of FileSystemEntry) = clsSupplier.FileSystemListSupplierFiles(ccsSupplier.CaterCareSupplierFTPPath)

      ' This connection serves only the up-front lookups and is closed before any download. Each
      ' order opens its own connections further down.
      Using scConnection As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
         scConnection.Open()
         lstFilesToImport = FilterFiles(scConnection, ccsSupplier.CaterCareSupplierNumber, FileType.PurchaseOrderToValtatia, lstEntries)
         lstCompanies = DbSmsCompany.LoadAll(scConnection, Nothing)
         lstCaterCareCompanyMap = DbSmsCaterCareCompanyMap.LoadAllActive(scConnection, Nothing)
         lstProducts = DbSmsProduct.LoadAll(scConnection, Nothing)
         scConnection.Close()
      End Using

      ' Each file has its own Try block, so one failing order does not stop the rest. Failures are
      ' counted in intFilesFailed.
      For Each ffFile As FileSystemFile In lstFilesToImport
         Dim ex As Exception = Nothing

         Try
            Dim dsPurchaseOrder As dsPurchaseOrder = clsSupplier.DownloadPurchaseOrder(ffFile.Identifier, ffFile.Length)
            ' The status is created and added before the company lookup, so orders that fail later
            ' are still reported.
            Dim osesOrder As New OrderStatusEntry(dsPurchaseOrder.ShipTo(0).Location,
                                                  dsPurchaseOrder.ShipTo(0).CustomerAccount,
                                                  dsPurchaseOrder.Header(0).PoNo,
                                                  ffFile.ToString)
            Dim intCompany As Integer

            lstOrderStatuses.Add(osesOrder)
            intCompany = GetCompany(dsPurchaseOrder, lstCompanies, lstCaterCareCompanyMap)

            ' An unmatched company fails the order without opening any order connections. The file
            ' stays unrecorded and will be retried on the next run.
            If intCompany = -1 Then
               LogInfo("Company code '" & dsPurchaseOrder.ShipTo(0).CustomerAccount & "' not found importing purchase order " & dsPurchaseOrder.Header(0).PoNo)
               osesOrder.SetFailure("Company code not found.")
               intFilesFailed += 1
            Else
               Dim dsPurchaseOrderRowHeader As HeaderRow = dsPurchaseOrder.Header(0)
               Dim dsPurchaseOrderRowShipTo As ShipToRow = dsPurchaseOrder.ShipTo(0)
               Dim dsPurchaseOrderRowSupplier As SupplierRow = dsPurchaseOrder.Supplier(0)

               ' Both connections are opened for each order because SMSImport.Import takes both.
               Using smsConnection As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString),
                  ixrorioConnection As New SqlConnection(ccsSupplier.CaterCareIXRORIOConnectionString)

                  smsConnection.Open()
                  ixrorioConnection.Open()

                  Dim smsoOrder As New SMSOrder

                  smsoOrder.EmployeeID = ccsSupplier.CaterCarePurchaseOrderEmployeeID
                  smsoOrder.CustomerID = intCompany
                  smsoOrder.OrderNumber = dsPurchaseOrderRowHeader.PoNo
                  smsoOrder.DeliveryInstructions = dsPurchaseOrderRowHeader.Comments
                  smsoOrder.OrderDate = dsPurchaseOrderRowHeader.OrderDate
                  smsoOrder.DespatchDate = dsPurchaseOrderRowHeader.DeliveryDate
                  ' The order uses the supplier's line unit prices, which are copied into
                  ' PriceExTax below.
                  smsoOrder.UseSpecifiedPrice = True

                  ' The supplier's ApproveImportedOrders setting picks between the two OrderSource
                  ' values. OrderCreationSource is always "CaterCare".
                  If ccsSupplier.ApproveImportedOrders Then
                     smsoOrder.OrderSource = "CaterCare_Approve"
                  Else
                     smsoOrder.OrderSource = "CaterCare"
                  End If

                  smsoOrder.OrderCreationSource = "CaterCare"

                  For Each dsPurchasedOrderRowLineItem As LineItemsRow In dsPurchaseOrder.LineItems
                     ' Products are matched on PLU code against the supplier product code, and the
                     ' first match is taken.
                     Dim sopProduct As DbSmsProduct = lstProducts.Where(Function(p) p.ProductPLUCode = dsPurchasedOrderRowLineItem.SupplierProdCode).FirstOrDefault

                     ' An unmatched line is left out of the order and recorded as an item failure
                     ' on the status.
                     If sopProduct Is Nothing Then
                        LogInfo("Product code '" & dsPurchasedOrderRowLineItem.SupplierProdCode & "' not found importing purchase order " & dsPurchaseOrderRowHeader.PoNo)
                        osesOrder.AddItemFailure("Product code '" & dsPurchasedOrderRowLineItem.SupplierProdCode & "' not found.")
                     Else
                        Dim strItemType As String

                        ' The product's weight-based flag picks which of the supplier's two
                        ' configured item types the line gets.
                        If sopProduct.ProductWeightBased Then
                           strItemType = ccsSupplier.CaterCareWeightBasedItemType
                        Else
                           strItemType = ccsSupplier.CaterCareQuantityBasedItemType
                        End If

                        Dim soItem As New SMSOrderItem

                        soItem.ProductID = sopProduct.ProductID
                        soItem.ItemType = strItemType
                        soItem.Qty = dsPurchasedOrderRowLineItem.Quantity
                        soItem.PriceExTax = dsPurchasedOrderRowLineItem.UnitPrice

                        smsoOrder.OrderItems.Add(soItem)
                     End If
                  Next

                  Dim intOrderID As Integer

                  ' Import is skipped when the status is already failed, so a partially matched
                  ' order is not imported.
                  If Not osesOrder.Failed Then
                     ' Known import exceptions become status failures here, so they are not caught
                     ' by the outer handler and do not trigger the exception email.
                     Try
                        intOrderID = SMSImport.Import(smsConnection, ixrorioConnection, smsoOrder, True)
                     Catch ex2 As SMSImportCustomerNotFoundException
                        LogInfo("CompanyID " & ex2.Order.CustomerID & " not found importing purchase order " & ex2.Order.OrderNumber)
                        osesOrder.SetFailure("Company code not found.")
                     Catch ex2 As SMSImportProductsNotFoundException
                        Dim lstReasons As New List(Of String)

                        LogInfo("One or more order lines failed to import due to product not found.")

                        For Each soifiItem As SMSOrderFailedItem In ex2.FailedItems
                           ' Identifies the product by code, or by ID when the code is empty. For
                           ' example, ID 42 with reason "Inactive" gives "Product ID 42:
                           ' Inactive", and code "X1" gives "Product Code "X1": Inactive".
                           Dim strReason As String = "Product " & If(String.IsNullOrEmpty(soifiItem.OrderLine.ProductCode),
                            "ID " & soifiItem.OrderLine.ProductID,
                            "Code """ & soifiItem.OrderLine.ProductCode & """") & ": " & soifiItem.FailureReason

                           lstReasons.Add(strReason)
                           LogInfo(strReason)
                        Next

                        ' All line reasons are joined with ". " into one failure message.
                        osesOrder.SetFailure(String.Join(". ", lstReasons.ToArray))
                     Catch ex2 As Exception
                        LogInfo("Failed to import order: " & ex2.Message)
                        osesOrder.SetFailure(ex2.Message)
                     End Try
                  End If

                  ' Only a successful import records the processed file, which makes FilterFiles
                  ' skip this file on later runs, and queues an Accepted response for upload.
                  If Not osesOrder.Failed Then
                     Dim ccpfProcessedFile As DbSmsCaterCareProcessedFile

                     ccpfProcessedFile = New DbSmsCaterCareProcessedFile
                     ccpfProcessedFile.FileType = ffFile.FileType
                     ccpfProcessedFile.Supplier = ffFile.Company
                     ccpfProcessedFile.Identifier = ffFile.Identifier
                     ccpfProcessedFile.Disposition = "Success"
                     ccpfProcessedFile.OrderID = intOrderID
                     ccpfProcessedFile.IsCredit = False
                     ccpfProcessedFile.Save(smsConnection, Nothing)

                     Dim ccpprPurchaseOrderResponse As New DbSmsCaterCarePurchaseOrderResponse
                     ccpprPurchaseOrderResponse.OrderID = intOrderID
                     ' Integer.Parse needs a numeric PoNo. A non-numeric one throws into the outer
                     ' handler after the processed-file row has already been saved.
                     ccpprPurchaseOrderResponse.PurchaseOrderResponseNumber = Integer.Parse(dsPurchaseOrderRowHeader.PoNo)
                     ccpprPurchaseOrderResponse.PurchaseOrderResponseIdentifier = ffFile.Identifier
                     ccpprPurchaseOrderResponse.PurchaseOrderResponseStatus = DbSmsCaterCarePurchaseOrderResponse.eResponseStatus.Accepted
                     ccpprPurchaseOrderResponse.PurchaseOrderResponseCreated = Date.Now
                     ccpprPurchaseOrderResponse.Save(smsConnection, Nothing)
                     ' The file is counted as imported only after both records have been saved.
                     intFilesImported += 1
                  Else
                     intFilesFailed += 1
                  End If

                  smsConnection.Close()
               End Using
            End If
         Catch ex2 As Exception
            LogError(ex2)
            ex = ex2
            intFilesFailed += 1
         End Try

         ' Sent outside the Catch block for the same Await reason as in TaskProcAsync. Unlike that
         ' email, this one is sent on manual runs too.
         If ex IsNot Nothing AndAlso ccsSupplier.CaterCareEmailEnabledPurchaseOrdersException Then
            Dim sbException As New Text.StringBuilder
            Dim mmlException As New MailMessage

            sbException.AppendLine("There was an error trying to download and import a purchase order from CaterCare.")
            sbException.AppendLine()
            sbException.AppendLine("Download and import routines threw the following error:")
            sbException.AppendLine(ex.GetType.Name & ": " & ex.Message)
            sbException.AppendLine()
            sbException.AppendLine("This error occured when trying to download and import purchase order " & ffFile.ToString)
            sbException.AppendLine()
            sbException.AppendLine("We will attempt to download this purchase order again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")

            For Each jspeaAddress As MailAddress In EmailProcessor.ParseEmailAddresses(ccsSupplier.CaterCareEmailExceptionTo, Nothing)
               mmlException.To.Add(jspeaAddress)
            Next

            mmlException.From = New MailAddress(Settings.EmailSender)
            mmlException.Subject = String.Format("IXRORIO CaterCare Sync - Error downloading purchase order - Supplier {0}, Supplier #{1}",
                                                  If(ccsSupplier.Name, "<unnamed>"), ccsSupplier.CaterCareSupplierNumber)
            mmlException.IsBodyHtml = False

            mmlException.Body = sbException.ToString
            Await EmailProcessor.SendAsync(mmlException, Nothing, Nothing)
         End If
      Next

      ' Uploads every response that LoadUploadable returns for the supplier's try setting, so
      ' responses left over from earlier runs are sent here as well.
      Using scConnection As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
         Dim lstPurchaseOrderResponses As List(Of DbSmsCaterCarePurchaseOrderResponse)

         scConnection.Open()
         lstPurchaseOrderResponses = DbSmsCaterCarePurchaseOrderResponse.LoadUploadable(ccsSupplier.CaterCarePurchaseOrderResponseTries, scConnection, Nothing)

         For Each ccpprResponseToUpload As DbSmsCaterCarePurchaseOrderResponse In lstPurchaseOrderResponses
            Try
               LogDebug("Sending purchase order response for OrderID " & ccpprResponseToUpload.OrderID)

               Dim dsPurchaseOrderResponse As New dsPurchaseOrderResponse

               ' The stored response number is parsed back to an integer for the response row.
               dsPurchaseOrderResponse.Response.AddResponseRow(Integer.Parse(ccpprResponseToUpload.PurchaseOrderResponseNumber), 4)
               clsSupplier.UploadPurchaseOrderResponse(dsPurchaseOrderResponse, ccpprResponseToUpload.PurchaseOrderResponseIdentifier)
               ' The upload time is set only after the upload call returns without throwing.
               ccpprResponseToUpload.PurchaseOrderResponseUploaded = Date.Now
               ccpprResponseToUpload.Save(scConnection, Nothing)
            Catch ex As Exception
               LogError(ex, "Failed to upload purchase order response for OrderID " & ccpprResponseToUpload.OrderID)
               ccpprResponseToUpload.PurchaseOrderResponseFailCount += 1
               ccpprResponseToUpload.PurchaseOrderResponseFailReason = ex.Message
               ccpprResponseToUpload.Save(scConnection, Nothing)
            End Try
         Next
         scConnection.Close()
      End Using

      ' The flags decide whether the success report, the failure report, both or neither are
      ' emailed.
      Dim rgReportGenerator As New ReportGenerator("PurchaseOrderSuccessReport.xslt",
                                                   "PurchaseOrderFailureReport.xslt",
                                                   ccsSupplier.CaterCareEmailEnabledPurchaseOrdersSuccess,
                                                   ccsSupplier.CaterCareEmailEnabledPurchaseOrdersFailure)

      ' Receives every status collected in the loop, whether it succeeded or failed.
      Await rgReportGenerator.SendReportCaterCareAsync(ccsSupplier, lstOrderStatuses)

      ' Logs only when files were found. For example, 3 files with 1 failure logs "Attempted to
      ' import 3 purchase order(s). 1 failed to download/import."
      If lstFilesToImport.Count > 0 Then
         If intFilesFailed > 0 Then
            LogInfo("Attempted to import " & lstFilesToImport.Count & " purchase order(s). " & intFilesFailed & " failed to download/import.")
         Else
            LogInfo("Imported " & lstFilesToImport.Count & " purchase order(s).")
         End If
      End If
   End Function
End Class
