' Downloads new WooCommerce orders for one supplier and imports each into the SMS database,
' committing or rolling back each order on its own. DoTaskAsync looks up the matching web order
' site, fetches orders above the stored LastOrderID (once per configured status if a filter is
' set), and drops orders already imported. It then runs ImportOrderAsync for each order inside a
' pair of transactions on the SMS and IXRORIO connections. A successful import advances a
' high-water mark and can send a report through SendImportSuccessEmailAsync, while a failed one
' logs each failure entry. Unless it is a dry run, the mark is saved in a Finally block, so
' progress is kept even when an exception ends the run.
Imports Valtatia.WooCommerce
Imports Valtatia.SMSOrders.Data

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase


    ''' <summary>
    ''' Runs one download-and-import pass for the supplier; any exception from a single order is
    ''' logged and rethrown, which stops the remaining orders.
    ''' </summary>
    Public Async Function DoTaskAsync(ByVal supplier As WooCommerceSupplier) As Task
        ' High-water mark of successfully imported order IDs; it only grows and is what the
        ' Finally block persists.
        Dim newLastOrderID As Long = supplier.LastOrderID

        Try
            Call LogDebug("Downloading orders...")

            Dim site As DbSmsWebOrderSite

            ' A short-lived connection used only for the site lookup, separate from the import
            ' connections opened later.
            Using connSms As New SqlClient.SqlConnection(supplier.SMSConnectionString)
                connSms.Open()
                site = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", connSms, Nothing)
                connSms.Close()
            End Using

            ' Site not found?
            If site Is Nothing Then
                Call LogWarning($"WooCommerce site name '{supplier.Name}' was not found in SMS database!" &
                                " Add it to the WebOrderSites table using IXRORIO Manager." &
                                " Order download aborted.")
                ' Returning here still runs Finally, which saves the unchanged LastOrderID when
                ' not in dry run.
                Return
            End If

            ' Parse the pipe-separated list of order-statuses to import.
            Dim orderStatuses As List(Of String)
            If Not String.IsNullOrEmpty(supplier.OrderStatusFilter) Then
                ' Statuses are lower-cased, e.g. "Processing|On-Hold" becomes "processing" and
                ' "on-hold".
                orderStatuses = supplier.OrderStatusFilter.
                                Split("|"c).
                                Select(Function(r) r.ToLower).
                                ToList
            Else
                orderStatuses = Nothing
            End If

            Dim cache As New WooDataCache(supplier)

            ' Load new and updated order summaries from the WooCommerce web store.
            Dim list As List(Of WooCommerceOrder)

            If orderStatuses IsNot Nothing Then
                list = New List(Of WooCommerceOrder)

                For Each orderStatus In orderStatuses
                    ' Results from each status query are concatenated, and the stored LastOrderID
                    ' (not the running mark) is the lower bound for every query.
                    list.AddRange(Await cache.GetOrdersAsync(-1, supplier.LastOrderID,
                                                             Nothing, orderStatus))
                Next

            Else
                list = Await cache.GetOrdersAsync(-1, supplier.LastOrderID, Nothing, Nothing)
            End If

            ' Sort the orders by ID in ascending order.
            list = list.OrderBy(Function(o) o.ID).ToList

            Using connSms As New SqlClient.SqlConnection(supplier.SMSConnectionString)
                Await connSms.OpenAsync

                Using connIxrorio As New SqlClient.SqlConnection(supplier.IXRORIOConnectionString)
                    Await connIxrorio.OpenAsync

                    ' The duplicate check is skipped when nothing was downloaded.
                    If list.Count > 0 Then
                        ' Filter out the orders that have already been imported. (This can happen if
                        ' the LastOrderID setting in this application gets reset to a lower ID.
                        ' If this happens, we don't want to import the same order twice.)
                        list = Await FilterOutImportedOrdersAsync(site, list, connSms, Nothing)
                    End If

                    ' Checked again because filtering may have removed every order.
                    If list.Count > 0 Then

                        If supplier.DryRun Then Call LogDebug("Dry run specified. All changes will be discarded.")

                        Call LogDebug("Importing orders...")

                        For Each wcOrder In list
                            Try
                                Dim failureList As New List(Of FailureEntry)

                                Dim smsOrder As SMSOrder

                                ' Each order gets its own transaction pair, so a failed order
                                ' rolls back without undoing orders already committed.
                                Using sqlTransSms As SqlClient.SqlTransaction = connSms.BeginTransaction
                                    Using sqlTransIxrorio As SqlClient.SqlTransaction = connIxrorio.BeginTransaction

                                        ' Create an SMS order note based on the note template.
                                        Dim tr = CreateTaggedStringResolver(wcOrder, supplier)
                                        ' Both templates are resolved per order with the same
                                        ' resolver built from that order and supplier.
                                        Dim note As String = tr.Resolve(supplier.SmsOrderNoteTemplate)
                                        Dim delivInstruct As String = tr.Resolve(supplier.SmsDeliveryInstructionsTemplate)

                                        ' Add order notes to the SMS order note.
                                        If Not String.IsNullOrEmpty(wcOrder.Notes) Then
                                            ' e.g. a note "Web order 512" with customer notes
                                            ' "Leave at door" becomes "Web order 512 -- Leave at
                                            ' door".
                                            note &= $" -- {wcOrder.Notes}"
                                        End If

                                        ' Import the order into the SMS database.
                                        smsOrder = Await ImportOrderAsync(site, supplier, note, delivInstruct, wcOrder, cache,
                                                                          failureList,
                                                                          connSms, connIxrorio, sqlTransSms, sqlTransIxrorio)

                                        ' Nothing means the import failed; the reasons were
                                        ' collected in failureList by the call above.
                                        If smsOrder IsNot Nothing Then
                                            Call LogInfo($"Imported order. WebOrderSiteName='{site.WebOrderSiteName}', WooCommerceOrderID={wcOrder.ID}, SmsOrderID={smsOrder.OrderID}")

                                            ' In dry run both transactions are rolled back, yet
                                            ' the order is still logged as imported and the mark
                                            ' still advances; the mark is simply not saved.
                                            If supplier.DryRun Then
                                                sqlTransIxrorio.Rollback()
                                                sqlTransSms.Rollback()
                                            Else
                                                sqlTransIxrorio.Commit()
                                                sqlTransSms.Commit()
                                            End If

                                            ' Failed orders do not move the mark, but a later
                                            ' success does: if order 101 fails and 102 succeeds,
                                            ' the mark becomes 102 and 101 is not fetched again.
                                            If newLastOrderID < wcOrder.ID Then
                                                newLastOrderID = wcOrder.ID
                                            End If

                                            If Not supplier.DryRun Then
                                                ' Sent after commit, so an email error reaches the
                                                ' Catch below after the order is already stored and
                                                ' counted in the mark.
                                                Await SendImportSuccessEmailAsync(wcOrder, smsOrder, site, supplier)
                                            End If
                                        Else
                                            sqlTransIxrorio.Rollback()
                                            sqlTransSms.Rollback()

                                            ' Something went wrong deep within the call stack that resulted in the
                                            ' order not being imported.

                                            For Each entry In failureList
                                                ' The null-conditional fallbacks print "N/A" when a
                                                ' failure is not tied to a line item, product or
                                                ' variation.
                                                Call LogWarning($"Order import failed; order will be ignored. WebOrderSiteName='{site.WebOrderSiteName}', WooOrderID={wcOrder.ID}, WooLineItemID={If(entry.WooLineItem?.ID, "N/A")}, WooProductID={If(entry.WooProduct?.ID, "N/A")}, WooVariationID={If(entry.WooVariation?.ID, "N/A")}, Line=""{If(entry.WooLineItem?.Name, "N/A")}"", Reason=""{entry.Reason}""")
                                            Next

                                            If Not supplier.DryRun Then
                                                Await SendImportFailureEmailAsync(failureList,
                                                                                  wcOrder, site, supplier)
                                            End If
                                        End If

                                    End Using
                                End Using

                            Catch ex As Exception
                                ' Logs the site and order for context, then rethrows; Finally
                                ' still saves the mark reached so far.
                                Call LogError(ex, $"WebOrderSiteName='{site.WebOrderSiteName}', WooCommerceOrderID={wcOrder.ID}")
                                Throw
                            End Try
                        Next
                    End If

                    connIxrorio.Close()
                End Using

                connSms.Close()
            End Using

        Finally
            If Not supplier.DryRun Then
                ' Runs whether the pass finished, returned early or threw, so committed orders are
                ' not downloaded again on the next run.
                supplier.LastOrderID = CInt(newLastOrderID)
                Call modDeclarations.Settings.SaveSettings()
            End If
        End Try
    End Function

    Private Async Function SendImportSuccessEmailAsync(ByVal order As WooCommerceOrder,
                                                       ByVal smsOrder As SMSOrder,
                                                       ByVal site As DbSmsWebOrderSite,
                                                       ByVal supplier As WooCommerceSupplier) As Task
        ' Both a sender and success recipients must be configured; otherwise no report is built or
        ' sent.
        If Not String.IsNullOrEmpty(supplier.EmailReportFrom) AndAlso
          Not String.IsNullOrEmpty(supplier.EmailAddressesOrderImportSuccess) Then
            ' The report holds the site name, local and UTC generation times and both orders as
            ' XML, which the named XSLT turns into the email.
            Dim xml As New XElement("Report",
                New XElement("SiteName", site.WebOrderSiteName),
                New XElement("GeneratedDateTime", DateTime.Now),
                New XElement("GeneratedDateTimeUtc", DateTime.UtcNow),
                WooCommerceOrderToXElement(order, "WooOrder"),
                SmsOrderToXElement(smsOrder, "SmsOrder")
            )

            Await ReportGenerator.SendReportAsync("WooCommerceOrderDownloadSuccessEmail.xslt",
                                                  xml,
                                                  supplier.EmailReportFrom,
                                                  supplier.EmailAddressesOrderImportSuccess)
        End If
    End Function

End Class
