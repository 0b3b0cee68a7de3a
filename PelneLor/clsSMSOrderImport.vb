' Polls a supplier's monitor folder for CSV order files and moves each one into the completed
' folder with a timestamp prefix. It then imports the file as one order through SMSImport, using
' two SQL connections opened once per run. The base task reaches DoTask through TaskProc.
' ImportOrderCsv builds the order from the CSV rows, appends an outcome note to the moved file,
' and rethrows any failure so that DoTask can log it and go on to the next file.
Imports System.IO
Imports Valtatia.SMSOrders

Public Class clsSMSOrderImport
    Inherits clsTaskBase

    Public Sub New()
        MyBase.New("SMS", "Order Import", New clsSchedule(5))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        ' Copies the configured SMS import entries into a new list; Cast throws during the copy if
        ' any entry is not a SupplierEntry.
        Return New List(Of SupplierEntry)(Settings.SMSOrderImports.Cast(Of SupplierEntry)())
    End Function

    Protected Overrides Function IsFeatureEnabled(ByVal seSupplier As SupplierEntry) As Boolean
        ' DirectCast throws InvalidCastException if the entry is any other supplier type.
        Return DirectCast(seSupplier, SMSOrderImportSupplier).Enable
    End Function

    Protected Overrides Sub TaskProc(ByVal seSupplier As SupplierEntry, ByVal blnIsManualRun As Boolean)
        DoTask(DirectCast(seSupplier, SMSOrderImportSupplier))
    End Sub

    Public Sub DoTask(soisSupplier As SMSOrderImportSupplier)
        Dim dirMonitor As New DirectoryInfo(soisSupplier.MonitorFolder)
        Dim dirCompleted As New DirectoryInfo(soisSupplier.CompleteFolder)

        Dim fiCSV() As FileInfo = dirMonitor.GetFiles("*.csv")
        ' Connections are opened only when at least one CSV is waiting, so an empty folder never
        ' touches either database.
        If fiCSV.Length > 0 Then
            Using scSMSConnection = New SqlClient.SqlConnection(soisSupplier.SMSConnectionString)
                Using scIXRORIOConnection = New SqlClient.SqlConnection(soisSupplier.IXRORIOConnectionString)
                    scSMSConnection.Open()
                    scIXRORIOConnection.Open()

                    For Each fiFile In fiCSV
                        ' The yyMMddHHmmss prefix adds 12 digits and an underscore before the
                        ' original name, so repeated uploads of the same file name do not collide
                        ' across runs.
                        Dim strCompletedFile As String = Path.Combine(dirCompleted.FullName, DateTime.Now.ToString("yyMMddHHmmss") & "_" & fiFile.Name)
                        Try
                            ' The file is moved before importing, so a failed file leaves the
                            ' monitor folder and is not retried on the next run. If the move
                            ' itself fails, the generic handler logs it and the file stays put.
                            fiFile.MoveTo(strCompletedFile)

                            Dim intOrderID As Integer = ImportOrderCsv(scSMSConnection, scIXRORIOConnection, strCompletedFile)
                            LogInfo("Imported OrderID " & intOrderID)
                        Catch exIEx As SMSImportException
                            ' Import failures also log the original file name; other exceptions
                            ' log only the error.
                            LogError(exIEx)
                            LogInfo("Failed CSV: " & fiFile.Name)
                        Catch ex As Exception
                            LogError(ex)
                        End Try
                    Next
                    scIXRORIOConnection.Close()
                    scSMSConnection.Close()
                End Using
            End Using
        End If
    End Sub

    Private Function ImportOrderCsv(scSmsConnection As SqlClient.SqlConnection, scIxrorioConnection As SqlClient.SqlConnection, strFile As String) As Integer
        ' Stays -1 only when the CSV has no data rows, and the success note is still appended in
        ' that case.
        Dim intOrderID As Integer = -1
        Try
            Dim dttCSV As DataTable = Csv.Load(strFile, True)
            If dttCSV.Rows.Count > 0 Then
                Dim odrOrderRecord As New Data.SMSOrder()
                ' Order header fields come only from the first row; these columns on later rows
                ' are ignored. Parse failures fall to the generic handler.
                odrOrderRecord.CustomerID = Integer.Parse(CStr(dttCSV.Rows(0)("CustomerID")))
                odrOrderRecord.OrderNumber = CStr(dttCSV.Rows(0)("OrderNumber"))
                odrOrderRecord.OrderNote = CStr(dttCSV.Rows(0)("OrderNote"))
                odrOrderRecord.DespatchDate = Date.Parse(CStr(dttCSV.Rows(0)("DespatchDate")))
                ' Checks the whole lower-cased path, so a "wholesale" folder name flags every file
                ' in it.
                odrOrderRecord.UseSpecifiedPrice = strFile.ToLower.Contains("wholesale")
                odrOrderRecord.OrderCreationSource = "ServiceCsv"

                ' Every row, including the first, becomes one order item.
                For Each drwCSV As DataRow In dttCSV.Rows
                    Dim oiItem As New Data.SMSOrderItem()
                    oiItem.ProductCode = CStr(drwCSV("ProductCode"))
                    oiItem.ItemType = CStr(drwCSV("ItemType"))
                    oiItem.Qty = Decimal.Parse(CStr(drwCSV("Qty")))
                    oiItem.ItemNotes = CStr(drwCSV("ItemNotes"))
                    odrOrderRecord.OrderItems.Add(oiItem)
                Next

                intOrderID = SMSImport.Import(scSmsConnection, scIxrorioConnection, odrOrderRecord)

            End If
            Using sw As StreamWriter = File.AppendText(strFile)
                sw.WriteLine("Order Proeccessed Successfully")
            End Using

        Catch exCex As SMSImportCustomerNotFoundException
            Using sw As StreamWriter = File.AppendText(strFile)
                sw.WriteLine("Customer not found:")
                If (exCex.Order IsNot Nothing) Then
                    sw.WriteLine(vbTab & "Customer ID: " & exCex.Order.CustomerID)
                    sw.WriteLine(vbTab & "Order Note: " & exCex.Order.OrderNote)
                    sw.WriteLine(vbTab & "Order Number: " & exCex.Order.OrderNumber)
                End If
            End Using
            ' Rethrowing keeps the original exception and lets DoTask log it.
            Throw
        Catch exPex As SMSImportProductsNotFoundException
            Using sw As StreamWriter = File.AppendText(strFile)
                sw.WriteLine("Product(s) not found:")
                If (exPex.Order IsNot Nothing) Then
                    sw.WriteLine(vbTab & "Customer ID: " & exPex.Order.CustomerID)
                    sw.WriteLine(vbTab & "Order Note: " & exPex.Order.OrderNote)
                    sw.WriteLine(vbTab & "Order Number: " & exPex.Order.OrderNumber)
                End If
                ' Prefers OrderItems and otherwise projects FailedItems to their order lines. The
                ' result is Nothing when both are missing.
                Dim lstItems = If(exPex.OrderItems, exPex.FailedItems?.ConvertAll(Function(fi) fi.OrderLine))
                If (lstItems IsNot Nothing AndAlso lstItems.Count > 0) Then
                    Dim lstProductCodes As New List(Of String)
                    For Each item As Data.SMSOrderItem In lstItems
                        If Not String.IsNullOrEmpty(item.ProductCode) Then
                            lstProductCodes.Add(item.ProductCode)
                        Else
                            ' Items without a code are listed by their ProductID instead.
                            lstProductCodes.Add("ID:" & item.ProductID)
                        End If
                    Next
                    sw.WriteLine(vbTab & "Product(s): " & String.Join(", ", lstProductCodes.ToArray()))
                End If
            End Using
            Throw
        Catch exIEx As SMSImportException
            Using sw As StreamWriter = File.AppendText(strFile)
                sw.WriteLine("Order error: " & exIEx.Message)
                If (exIEx.Order IsNot Nothing) Then
                    sw.WriteLine(vbTab & "Customer ID: " & exIEx.Order.CustomerID)
                    sw.WriteLine(vbTab & "Order Note: " & exIEx.Order.OrderNote)
                    sw.WriteLine(vbTab & "Order Number: " & exIEx.Order.OrderNumber)
                End If
            End Using
            Throw
        Catch ex As Exception
            ' Covers missing columns, parse errors and database failures. If appending to the file
            ' throws here, that exception replaces the original one.
            Using sw As StreamWriter = File.AppendText(strFile)
                sw.WriteLine("Order Proeccessed with Error : ")
                sw.WriteLine(vbTab & "Error: " & ex.Message)
            End Using
            Throw
        End Try
        Return intOrderID

    End Function

End Class
