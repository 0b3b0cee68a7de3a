''' <summary>
''' Imports credit requests for each enabled supplier. It lists the supplier's remote files through
''' clsCaterCare and keeps the credit-request files for that supplier number that have no
''' DbSmsCaterCareProcessedFile row yet. It downloads each of these and writes a DbSmsCredit with
''' its lines inside one SQL transaction per file. Companies, company-code mappings and products are
''' loaded once per run and shared by every file. A file counts as done only when its processed-file
''' row commits together with the credit, so a file that fails or is skipped is offered again on the
''' next run. Each file gets a CreditStatusEntry, and these feed the success and failure reports
''' sent at the end.
''' </summary>
Public Class clsCaterCareDownloadCreditRequest

  Inherits clsTaskBase

  Public Sub New()
    MyBase.New("CaterCare", "Download Credit Requests", New clsSchedule(5))
  End Sub

  ''' <summary>
  ''' Returns a new list copied from Settings.CaterCareSuppliers, so callers can change the list
  ''' without touching the settings collection.
  ''' </summary>
  Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
    Return New List(Of SupplierEntry)(From s As SupplierEntry In Settings.CaterCareSuppliers)
  End Function

  ''' <summary>
  ''' Every supplier passed here must be a CaterCareSupplier; any other type makes DirectCast throw
  ''' InvalidCastException.
  ''' </summary>
  Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
    Return DirectCast(seSupplier, CaterCareSupplier).CaterCareEnableCreditRequest
  End Function

  ''' <summary>
  ''' Status record for one file; its three fields identify the credit request in the success and
  ''' failure reports.
  ''' </summary>
  Private Class CreditStatusEntry

    Inherits clsTaskStatus

    Public CompanyCode As String
    Public InvoiceNumber As String
    Public Filename As String

    Public Sub New(strCompanyCode As String, strInvoiceNumber As String, strFilename As String)
      MyBase.New()
      CompanyCode = strCompanyCode
      InvoiceNumber = strInvoiceNumber
      Filename = strFilename
    End Sub

    ''' <summary>
    ''' Adds the identifying fields as child elements of the report item passed in.
    ''' </summary>
    Protected Overrides Sub CompileReport(xeItem As XElement)
      xeItem.Add(New XElement("CompanyCode", CompanyCode))
      xeItem.Add(New XElement("InvoiceNumber", InvoiceNumber))
      xeItem.Add(New XElement("Filename", Filename))
    End Sub

  End Class

  ''' <summary>
  ''' Resolves the request's customer account to a company ID, or returns -1 when no company
  ''' matches. The account from the first ShipTo row is first replaced by the MappedCompanyCode of
  ''' an active mapping that matches it case-insensitively. If no mapping matches, or the matching
  ''' mapping has no mapped code, the account is used as it is. Example: account "abc" with a
  ''' mapping "ABC" -&gt; "X1" searches for company code "X1", ignoring case; if there is no such
  ''' company, the result is -1. An empty ShipTo table makes the row index throw.
  ''' </summary>
  Private Function GetCompany(dsCreditRequest As CaterCareInterface.dsCreditRequest, lstCompanies As List(Of DbSmsCompany), lstCaterCareCompanyMap As List(Of DbSmsCaterCareCompanyMap)) As Integer
    Dim strCompanyCode As String = dsCreditRequest.ShipTo(0).CustomerAccount
    'do we need to use a CaterCare company code mapping?
    strCompanyCode = If(lstCaterCareCompanyMap.Where(
      Function(scccm)
        Return scccm.CaterCareCompanyCode.Equals(strCompanyCode, StringComparison.OrdinalIgnoreCase)
      End Function
    ).FirstOrDefault?.MappedCompanyCode, strCompanyCode)
    Return If(lstCompanies.Where(
      Function(sc)
        Return sc.CompanyCode.Equals(strCompanyCode, StringComparison.OrdinalIgnoreCase)
      End Function
    ).FirstOrDefault?.CompanyID, -1)
  End Function

  ''' <summary>
  ''' Returns the entries that are files (folders are skipped), have type ftType and belong to
  ''' intSupplierNumber. Any file with a processed-file row of the same file type, supplier and
  ''' identifier is left out. All processed-file rows are loaded once and scanned for every
  ''' candidate file.
  ''' </summary>
  Private Function FilterFiles(scConnection As SqlClient.SqlConnection, intSupplierNumber As Integer, ftType As CaterCareInterface.clsCaterCare.FileType, lstEntries As List(Of CaterCareInterface.clsCaterCare.FileSystemEntry)) As List(Of CaterCareInterface.clsCaterCare.FileSystemFile)
    Dim lstResult As New List(Of CaterCareInterface.clsCaterCare.FileSystemFile)
    Dim lstProcessedFiles As List(Of DbSmsCaterCareProcessedFile) = DbSmsCaterCareProcessedFile.LoadAll(scConnection, Nothing)
    For Each fseItem As CaterCareInterface.clsCaterCare.FileSystemEntry In lstEntries
      If TypeOf fseItem Is CaterCareInterface.clsCaterCare.FileSystemFile Then
        Dim csfFile As CaterCareInterface.clsCaterCare.FileSystemFile = DirectCast(fseItem, CaterCareInterface.clsCaterCare.FileSystemFile)
        If (csfFile.FileType = ftType) AndAlso (csfFile.Company = intSupplierNumber) Then
          Dim blnHasAlreadyBeenProcessed As Boolean = False
          For Each ppfItem As DbSmsCaterCareProcessedFile In lstProcessedFiles
            ' The enum is compared through its integer value against the stored FileType.
            If ((CInt(csfFile.FileType) = ppfItem.FileType) AndAlso (csfFile.Company = ppfItem.Supplier) AndAlso (csfFile.Identifier = ppfItem.Identifier)) Then
              blnHasAlreadyBeenProcessed = True
              Exit For
            End If
          Next
          If Not blnHasAlreadyBeenProcessed Then lstResult.Add(csfFile)
        End If
      End If
    Next
    Return lstResult
  End Function

  ''' <summary>
  ''' Runs the import, and if it throws, rethrows the error so the caller still sees the failure.
  ''' Before rethrowing, it emails the configured exception recipients, but only on scheduled runs
  ''' where the supplier enables exception emails; manual runs only rethrow.
  ''' </summary>
  Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
    Dim excError As Exception = Nothing
    ' Only errors from outside the per-file loop reach this point, such as listing the remote
    ' files, loading the lookup data or sending the reports. Errors for a single file are caught
    ' inside DoTaskASync.
    Try
      Await DoTaskASync(DirectCast(seSupplier, CaterCareSupplier))
    Catch ex As Exception
      excError = ex
    End Try
    If excError IsNot Nothing Then
      If (Not blnIsManualRun) AndAlso DirectCast(seSupplier, CaterCareSupplier).CaterCareEmailEnabledCreditRequestsException Then
        'Send email about error
        Dim strEmailBody As Text.StringBuilder = New Text.StringBuilder
        Dim newMailMessage As New Net.Mail.MailMessage
        strEmailBody.AppendLine("There was an error trying to check for new credit requests from CaterCare.")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine("Credit request routines threw the following error:")
        strEmailBody.AppendLine($"{excError.GetType.Name}: {excError.Message}")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine($"The error was thrown for supplier {If(seSupplier.Name, "<unnamed>")}")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine("We will attempt to check for new credit requests again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")
        'ToAddresses
        'Populate TO addresses with configured email addresses
        For Each toAddress As Net.Mail.MailAddress In EmailProcessor.ParseEmailAddresses(DirectCast(seSupplier, CaterCareSupplier).CaterCareEmailExceptionTo, Nothing)
          newMailMessage.To.Add(toAddress)
        Next
        newMailMessage.From = New Net.Mail.MailAddress(Settings.EmailSender)

        newMailMessage.Subject = $"IXRORIO CaterCare Sync - Error checking for new credit requests - Supplier {If(seSupplier.Name, "<unnamed>")}, Supplier #{DirectCast(seSupplier, CaterCareSupplier).CaterCareSupplierNumber}"
        newMailMessage.IsBodyHtml = False
        newMailMessage.Body = strEmailBody.ToString

        Await EmailProcessor.SendAsync(newMailMessage, Nothing, Nothing)
      End If
      Throw excError
    End If
  End Function

  ''' <summary>
  ''' Lists the files and loads the lookup data on one short-lived connection. It then processes
  ''' each new file on its own connection and transaction, so one bad file cannot undo the others.
  ''' After the loop, the status entries go to ReportGenerator and a summary line is logged.
  ''' </summary>
  Private Async Function DoTaskASync(ccsSupplier As CaterCareSupplier) As Task
    Dim ccCaterCare As New CaterCareInterface.clsCaterCare
    Dim lstFilesToProcess As New List(Of CaterCareInterface.clsCaterCare.FileSystemFile)
    Dim lstCompanies As List(Of DbSmsCompany)
    Dim lstCaterCareCompanyCodeMap As List(Of DbSmsCaterCareCompanyMap)
    Dim lstProducts As List(Of DbSmsProduct)
    Dim lstStatus As New List(Of clsTaskStatus)

    ' Runs before any call on ccCaterCare, so the listing and the downloads use this supplier's
    ' API options.
    ccsSupplier.SetApiOptions(ccCaterCare)

    'Get all files
    Dim lstFilesAndFolders As List(Of CaterCareInterface.clsCaterCare.FileSystemEntry) = ccCaterCare.FileSystemListSupplierFiles(ccsSupplier.CaterCareSupplierFTPPath)
    ' This connection only reads; it is closed before any file is downloaded, and the loaded lists
    ' stay in memory for the whole loop.
    Using scConn As New SqlClient.SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
      scConn.Open()

      'Filter to only include "new" files
      lstFilesToProcess = FilterFiles(scConn, ccsSupplier.CaterCareSupplierNumber, CaterCareInterface.clsCaterCare.FileType.CreditRequest, lstFilesAndFolders)
      'Get Companies
      lstCompanies = DbSmsCompany.LoadAll(scConn, Nothing)
      lstCaterCareCompanyCodeMap = DbSmsCaterCareCompanyMap.LoadAllActive(scConn, Nothing)
      'Get Products
      lstProducts = DbSmsProduct.LoadAll(scConn, Nothing)
      scConn.Close()
    End Using
    '********************************************************************************************************
    Dim intCreditsImported As Integer = 0
    ' Grows only where a file's transaction is rolled back after item failures; files that fail
    ' the company or invoice lookup, or that throw, are not counted here.
    Dim intCreditsFailed As Integer = 0
    For Each csfFile As CaterCareInterface.clsCaterCare.FileSystemFile In lstFilesToProcess
      '********************************************************************************************************
      Dim excError As Exception = Nothing
      Try

        Dim dsCreditRequest As CaterCareInterface.dsCreditRequest = ccCaterCare.DownloadCreditRequest(csfFile.Identifier, csfFile.Length)

        Dim intCompanyID As Integer = GetCompany(dsCreditRequest, lstCompanies, lstCaterCareCompanyCodeMap)

        ' The status is added to the report list before any lookup, so company and invoice
        ' failures appear in the failure report. An exception during the download itself leaves no
        ' entry for that file.
        Dim ceStatus As New CreditStatusEntry(dsCreditRequest.ShipTo(0).CustomerAccount, dsCreditRequest.Header(0).idInvoice, csfFile.ToString)
        lstStatus.Add(ceStatus)

        ' No transaction is opened and no processed-file row is written, so a file with an unknown
        ' company is retried on every run.
        If intCompanyID = -1 Then
          LogInfo($"Company code '{dsCreditRequest.ShipTo(0).CustomerAccount}' not found importing credit request for invoice {dsCreditRequest.Header(0).idInvoice}")
          ceStatus.SetFailure("Company code not found.")

        Else
          Dim ccrHeader As CaterCareInterface.dsCreditRequest.HeaderRow = dsCreditRequest.Header(0)
          Dim ccrShipTo As CaterCareInterface.dsCreditRequest.ShipToRow = dsCreditRequest.ShipTo(0)

          Using scConn As New SqlClient.SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            scConn.Open()

            Using scTn As SqlClient.SqlTransaction = scConn.BeginTransaction
              'get order
              Dim ssOriginalorder As DbSmsOrder = DbSmsOrder.LoadByOrderAccountID(ccrHeader.idInvoice, scConn, scTn)

              If ssOriginalorder Is Nothing Then
                LogInfo($"Invoice number '{ccrHeader.idInvoice}' not found importing credit request {ccrHeader.idCreditRequest}")
                ceStatus.SetFailure("Invoice number not found.")

              Else
                'prepare credit
                Dim scCredit As New DbSmsCredit
                scCredit.CompanyID = intCompanyID
                scCredit.RequestedDate = ccrHeader.DateCreated
                scCredit.CustomerReference = String.Empty
                scCredit.OrderID = ssOriginalorder.OrderID
                scCredit.CreditReasonID = Nothing
                scCredit.Comment = ccrHeader.Comment

                scCredit.CreditApproved = False
                scCredit.ApprovedByID = 0

                scCredit.Imported = False

                ' The credit is saved before its lines, each of which takes CreditID from it. Both
                ' are saved within the same transaction, so a rollback removes both.
                scCredit.Save(scConn, scTn)


                For Each ccrItem As CaterCareInterface.dsCreditRequest.LineItemsRow In dsCreditRequest.LineItems
                  'get product
                  Dim prodItem As DbSmsProduct = lstProducts.Where(Function(p) p.ProductPLUCode = ccrItem.ProductCode).FirstOrDefault
                  If prodItem Is Nothing Then
                    LogInfo($"Product code '{ccrItem.ProductCode}' not found importing credit request {ccrHeader.idCreditRequest}")
                    ceStatus.AddItemFailure($"Product code '{ccrItem.ProductCode}' not found.")

                  Else
                    'Calculate line values
                    Dim decProductPriceExVat As Decimal = ccrItem.Price_incTax
                    If prodItem.ProductTax Then
                      decProductPriceExVat = Convert.ToDouble(decProductPriceExVat) / (1 + (ccsSupplier.CaterCareTaxPercentage / 100))
                    End If

                    'create the credit line
                    Dim dcl As New DbSmsCreditLine
                    dcl.CreditID = scCredit.CreditID
                    dcl.ProductID = prodItem.ProductID
                    dcl.RequestedQuantity = ccrItem.QtyRequest
                    dcl.RequestedItemPrice = decProductPriceExVat
                    dcl.Notes = "CaterCare Credit"

                    dcl.Save(scConn, scTn)
                  End If
                Next

                ' Only a status not marked failed commits. The processed-file row is written in
                ' the same transaction as the credit, so the file is recorded as done exactly when
                ' its credit is kept. On rollback both disappear, and the file is downloaded again
                ' on the next run.
                If Not ceStatus.Failed Then
                  'Add log
                  Dim scFile As New DbSmsCaterCareProcessedFile
                  scFile.FileType = csfFile.FileType
                  scFile.Supplier = csfFile.Company
                  scFile.Identifier = csfFile.Identifier
                  scFile.Disposition = "Success"
                  ' OrderID holds the credit ID here; IsCredit tells the two kinds of record
                  ' apart.
                  scFile.OrderID = scCredit.CreditID
                  scFile.IsCredit = True

                  scFile.Save(scConn, scTn)
                  scTn.Commit()
                  intCreditsImported += 1
                Else
                  scTn.Rollback()
                  intCreditsFailed += 1
                End If

              End If
            End Using
            scConn.Close()
          End Using
        End If
        '********************************************************************************************************
      Catch exErr As Exception
        LogError(exErr)
        excError = exErr
      End Try
      ' Exception emails for a single file are sent on manual and scheduled runs alike, whenever
      ' the supplier enables them.
      If (excError IsNot Nothing) AndAlso ccsSupplier.CaterCareEmailEnabledCreditRequestsException Then
        'Send email about error
        Dim strEmailBody As Text.StringBuilder = New Text.StringBuilder
        Dim newMailMessage As New Net.Mail.MailMessage
        strEmailBody.AppendLine("There was an error trying to download and import a credit request from CaterCare.")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine("Download and import routines threw the following error:")
        strEmailBody.AppendLine($"{excError.GetType.Name}: {excError.Message}")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine($"This error occured when trying to download and import credit request {csfFile.ToString}")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine($"The error was thrown for supplier {If(ccsSupplier.Name, "<unnamed>")}")
        strEmailBody.AppendLine()
        strEmailBody.AppendLine("We will attempt to download this credit request again, at a later date. This may be a temporary issue. However, if the problem persists, contact your IT support.")
        'ToAddresses
        'Populate TO addresses with configured email addresses
        For Each toAddress As Net.Mail.MailAddress In EmailProcessor.ParseEmailAddresses(ccsSupplier.CaterCareEmailExceptionTo, Nothing)
          newMailMessage.To.Add(toAddress)
        Next
        newMailMessage.From = New Net.Mail.MailAddress(Settings.EmailSender)

        newMailMessage.Subject = $"IXRORIO CaterCare Sync - Error checking for new credit requests - Supplier {If(ccsSupplier.Name, "<unnamed>")}, Supplier #{ccsSupplier.CaterCareSupplierNumber}"
        newMailMessage.IsBodyHtml = False
        newMailMessage.Body = strEmailBody.ToString

        Await EmailProcessor.SendAsync(newMailMessage, Nothing, Nothing)
      End If
      '********************************************************************************************************
    Next
    'Send reports.
    Await New ReportGenerator("CreditRequestSuccessReport.xslt", "CreditRequestFailureReport.xslt", ccsSupplier.CaterCareEmailEnabledCreditRequestsSuccess, ccsSupplier.CaterCareEmailEnabledCreditRequestsFailure).SendReportCaterCareAsync(ccsSupplier, lstStatus)
    ' Both messages use the number of new files found, whatever happened to each one.
    If lstFilesToProcess.Count > 0 Then
      If intCreditsFailed > 0 Then
        LogInfo($"Attempted to import {lstFilesToProcess.Count} credit request(s). {intCreditsFailed} failed to download/import.")
      Else
        LogInfo($"Imported {lstFilesToProcess.Count} credit request(s).")
      End If
    End If
  End Function

End Class
