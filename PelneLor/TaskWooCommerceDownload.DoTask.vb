' Downloads orders from a WooCommerce site and imports each one into the SMS and IXRORIO
' databases. The supplier's site record is looked up first, orders are fetched through a
' WooDataCache (one fetch per configured status), sorted by ID, and orders already present in SMS
' are dropped and flagged on the Woo site as downloaded. Each remaining order is imported inside
' its own pair of SMS and IXRORIO transactions, then committed, or rolled back on dry run or
' failure. The Woo site's download-state and error metadata is updated to match, and an email is
' sent on success or failure. The highest imported order ID is written back to the settings at the
' end, unless this is a dry run.
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders.Data
Imports Valtatia.WooCommerce

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    Public Async Function DoTaskAsync(ByVal supplier As WooCommerceSupplier) As Task

        ' Extra query parameters sent with every order fetch below; it gets a download-state
        ' filter only when the supplier's method uses metadata.
        Dim wooQueryParams As New Dictionary(Of String, String)

        Dim smsOrderNoteTemplate As String
        Dim smsDeliveryInstructionsTemplate As String

        ' Starts at the supplier's stored value and is only ever raised, by successful imports;
        ' the Finally block saves it even if the run is aborted or throws.
        Dim lastOrderID As Long = supplier.LastOrderID

        Try
            LogDebug("Downloading orders...")

            ' Determine the WooCommerce site
            Dim dbWebOrderSiteAbstract As DbSmsWebOrderSite
            ' This connection is used only for the site lookup and is closed before the import
            ' opens its own connections.
            Using dbSms As New SqlConnection(supplier.SMSConnectionString)
                dbSms.Open()
                dbWebOrderSiteAbstract = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", dbSms, Nothing)
                dbSms.Close()
            End Using
            ' Exit Try jumps straight to the Finally block, so nothing is fetched and LastOrderID
            ' is saved unchanged (unless dry run).
            If dbWebOrderSiteAbstract Is Nothing Then
                LogWarning($"WooCommerce site name '{supplier.Name}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager. Order download aborted.")
                Exit Try
            End If

            ' Filter out unwanted statuses.
            Dim statusFilter As List(Of String) = If(
                String.IsNullOrEmpty(supplier.OrderStatusFilter),
                Nothing,
                supplier.OrderStatusFilter.Split("|"c).Select(Function(r As String) r.ToLower()).ToList())

            ' Get the response
            Dim orders As List(Of WooCommerceOrder)

            Dim wooCache As New WooDataCache(supplier)
            Dim minID As Int32?

            ' Chooses how undownloaded orders are found: by a minimum order ID, by the
            ' download-state query parameter set to "no", or by both. Any other value leaves minID
            ' as Nothing and adds no parameter.
            Select Case supplier.UndownloadedOrderMethod
                Case WooCommerceUndownloadedOrderMethod.LastOrderID
                    minID = supplier.LastOrderID
                Case WooCommerceUndownloadedOrderMethod.MetaData
                    minID = Nothing
                    wooQueryParams(ORDER_DOWNLOAD_STATE_QUERY_PARAM) = "no"
                Case WooCommerceUndownloadedOrderMethod.LastOrderIDAndMetaData
                    minID = supplier.LastOrderID
                    wooQueryParams(ORDER_DOWNLOAD_STATE_QUERY_PARAM) = "no"
            End Select

            ' The filter is the supplier's pipe-separated list in lower case, e.g.
            ' "Processing|on-hold" gives "processing" and "on-hold", which means two fetches whose
            ' results are concatenated.
            If statusFilter IsNot Nothing Then
                orders = New List(Of WooCommerceOrder)
                For Each status In statusFilter
                    orders.AddRange(Await wooCache.GetOrdersAsync(-1,
                        minID,
                        Nothing,
                        status,
                        wooQueryParams))
                Next
            Else
                orders = Await wooCache.GetOrdersAsync(-1,
                    minID,
                    Nothing,
                    Nothing,
                    wooQueryParams)
            End If
            ' Concatenated per-status results are put into ascending ID order, so orders are
            ' imported oldest ID first.
            orders = orders.OrderBy(Function(o) o.ID).ToList()

            Dim importedOrder As SMSOrder

            Using dbSms As New SqlConnection(supplier.SMSConnectionString)
                Await dbSms.OpenAsync()

                Using dbIxrorio As New SqlConnection(supplier.IXRORIOConnectionString)
                    Await dbIxrorio.OpenAsync()

                    ' Filter out orders that were imported in an earlier run of this download job.
                    If orders.Count > 0 Then
                        ' Splits the fetched orders by whether SMS already holds them for this
                        ' site; runs on the open SMS connection with no transaction.
                        Dim filterResult As (AlreadyDownloaded As List(Of WooCommerceOrder), NotDownloaded As List(Of WooCommerceOrder)) = Await FilterOutImportedOrdersAsync(
                            dbWebOrderSiteAbstract,
                            orders,
                            dbSms,
                            Nothing)

                        ' Mark already downloaded orders as downloaded on Woo site.
                        If filterResult.AlreadyDownloaded.Count > 0 Then
                            LogDebug("Already downloaded orders found. Marking them as downloaded on Woo site.")
                            ' A failure to flag one order is only logged, so the remaining orders
                            ' are still flagged and the import goes on; the order is dropped from
                            ' the import either way.
                            For Each alreadyDownloadedOrder In filterResult.AlreadyDownloaded
                                Try
                                    Await wooCache.SetOrderMetadataAsync(
                                        alreadyDownloadedOrder.ID,
                                        New Dictionary(Of String, String) From {
                                            {ORDER_DOWNLOAD_STATE_METADATA_KEY, "yes"},
                                            {ORDER_DOWNLOAD_ERROR_METADATA_KEY, Nothing}})
                                    LogDebug($"Marked order as downloaded on Woo site. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={alreadyDownloadedOrder.ID}")
                                Catch ex As Exception
                                    LogWarning($"Failed to mark order as downloaded on Woo site. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={alreadyDownloadedOrder.ID}. Error: {ex.Message}")
                                End Try
                            Next
                        End If

                        ' From here on only orders not yet in SMS are imported.
                        orders = filterResult.NotDownloaded
                    End If
                    If orders.Count > 0 Then

                        If supplier.DryRun Then
                            LogDebug("Dry run specified. All changes will be discarded.")
                        End If

                        LogDebug("Importing orders...")

                        For Each wooOrder In orders

                            Try
                                Dim failures As New List(Of FailureEntry)

                                ' Each order gets its own pair of transactions, so a failed order
                                ' undoes only its own writes and earlier committed orders stay in
                                ' place.
                                Using dbSmsOrderTransaction As SqlClient.SqlTransaction = dbSms.BeginTransaction

                                    Using dbIxrorioTransaction As SqlClient.SqlTransaction = dbIxrorio.BeginTransaction

                                        ' Both templates are resolved again for every order, so
                                        ' their tags are filled from this order's data before they
                                        ' are passed to the import.
                                        Dim taggedStringResolver = CreateTaggedStringResolver(supplier, wooOrder)
                                        smsOrderNoteTemplate = taggedStringResolver.ResolveTags(supplier.SmsOrderNoteTemplate)
                                        smsDeliveryInstructionsTemplate = taggedStringResolver.ResolveTags(supplier.SmsDeliveryInstructionsTemplate)

                                        importedOrder = Await ImportOrderAsync(
                                            dbWebOrderSiteAbstract,
                                            supplier,
                                            smsOrderNoteTemplate,
                                            smsDeliveryInstructionsTemplate,
                                            wooOrder,
                                            wooCache,
                                            failures,
                                            dbSms,
                                            dbIxrorio,
                                            dbSmsOrderTransaction,
                                            dbIxrorioTransaction)

                                        ' ImportOrderAsync returns Nothing when the order could
                                        ' not be imported, with the reasons collected in failures.
                                        If importedOrder IsNot Nothing Then

                                            LogInfo($"Imported order. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={wooOrder.ID}, SmsOrderID={importedOrder.OrderID}")

                                            ' In a dry run both transactions are rolled back and
                                            ' the Woo site's metadata is left untouched, so the
                                            ' same order will be offered again next run.
                                            If supplier.DryRun Then
                                                ' Don't write to IXRORIO or woo site when debugging
                                                dbIxrorioTransaction.Rollback()
                                                dbSmsOrderTransaction.Rollback()
                                            Else
                                                ' The Woo metadata is set before either commit; if
                                                ' this call throws, the Using blocks dispose both
                                                ' uncommitted transactions, which rolls them back,
                                                ' and the exception reaches the outer Catch.
                                                Await wooCache.SetOrderMetadataAsync(
                                                    wooOrder.ID,
                                                    New Dictionary(Of String, String) From {
                                                        {ORDER_DOWNLOAD_STATE_METADATA_KEY, "yes"},
                                                        {ORDER_DOWNLOAD_ERROR_METADATA_KEY, Nothing}})

                                                ' IXRORIO commits first. The two transactions are
                                                ' independent, so a failure in the SMS commit does
                                                ' not undo the IXRORIO commit.
                                                dbIxrorioTransaction.Commit()
                                                dbSmsOrderTransaction.Commit()
                                            End If

                                            ' Raised in dry runs too, but the Finally block does
                                            ' not save it then.
                                            If lastOrderID < wooOrder.ID Then
                                                lastOrderID = wooOrder.ID
                                            End If

                                            ' The order is already committed here, so a mail
                                            ' failure is only logged and does not affect the
                                            ' import.
                                            Try
                                                If Not supplier.DryRun Then
                                                    Await SendImportSuccessEmailAsync(
                                                        wooOrder,
                                                        importedOrder,
                                                        dbWebOrderSiteAbstract, supplier)
                                                End If
                                            Catch ex As Exception
                                                LogWarning($"Failed to send import success email. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={wooOrder.ID}, SmsOrderID={importedOrder.OrderID}. Error: {ex.Message}")
                                            End Try
                                        Else
                                            dbIxrorioTransaction.Rollback()
                                            dbSmsOrderTransaction.Rollback()
                                            Try
                                                ' Stores all failure reasons on the Woo order as one
                                                ' string, each ending with a full stop; e.g. reasons
                                                ' "Out of stock" and "Unknown SKU" become "Out of
                                                ' stock. Unknown SKU.".
                                                Await wooCache.SetOrderMetadataAsync(
                                                    wooOrder.ID,
                                                    ORDER_DOWNLOAD_ERROR_METADATA_KEY,
                                                    String.Join(" ", failures.Select(Function(f As FailureEntry) f.Reason + ".")))
                                            Catch ex As Exception
                                                LogWarning($"Failed to set order error metadata on Woo site. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={wooOrder.ID}. Error: {ex.Message}")
                                            End Try
                                            ' One list is reused for every failure and cleared at
                                            ' the start of each pass, so each warning carries only
                                            ' that failure's details.
                                            Dim listOfInfoParts As New List(Of String)
                                            For Each failure In failures
                                                listOfInfoParts.Clear()
                                                listOfInfoParts.Add($"WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}'")
                                                listOfInfoParts.Add($"WooOrderID={wooOrder.ID}")
                                                ' Line item, product and variation IDs are added
                                                ' only when the failure has them, so a failure at
                                                ' order level logs just the site, order ID and
                                                ' reason.
                                                If failure.WooLineItem IsNot Nothing Then
                                                    listOfInfoParts.Add($"WooLineItemID={failure.WooLineItem.ID}")
                                                End If
                                                If failure.WooProduct IsNot Nothing Then
                                                    listOfInfoParts.Add($"WooProductID={failure.WooProduct.ID}")
                                                End If
                                                If failure.WooVariation IsNot Nothing Then
                                                    listOfInfoParts.Add($"WooVariationID={failure.WooVariation.ID}")
                                                End If
                                                If failure.WooLineItem IsNot Nothing Then
                                                    listOfInfoParts.Add($"Line=""{failure.WooLineItem.Name}""")
                                                End If
                                                listOfInfoParts.Add($"Reason=""{failure.Reason}""")
                                                LogWarning($"Order import failed; order will be ignored. {String.Join(", ", listOfInfoParts)}")
                                            Next
                                            Try
                                                ' No failure email is sent in a dry run; mail errors
                                                ' are only logged.
                                                If Not supplier.DryRun Then
                                                    Await SendImportFailureEmailAsync(
                                                        failures,
                                                        wooOrder,
                                                        dbWebOrderSiteAbstract, supplier)
                                                End If
                                            Catch ex As Exception
                                                LogWarning($"Failed to send import failure email. WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={wooOrder.ID}. Error: {ex.Message}")
                                            End Try
                                        End If

                                    End Using

                                End Using

                            Catch ex As Exception
                                ' Rethrowing stops the loop, so later orders are left for the next
                                ' run; this order's transactions have already been rolled back by
                                ' disposal, and the Finally block still saves the highest ID
                                ' reached so far.
                                LogError(ex, $"WebOrderSiteName='{dbWebOrderSiteAbstract.WebOrderSiteName}', WooCommerceOrderID={wooOrder.ID}")
                                Throw
                            End Try

                        Next

                    End If

                    ' Both connections are closed only after the whole batch, since every order's
                    ' transactions run on these two connections.
                    dbIxrorio.Close()
                End Using

                dbSms.Close()
            End Using

        Finally
            ' Update the LastOrder_ID
            If Not supplier.DryRun Then
                ' Saved only outside dry runs. With the LastOrderID method, the next run starts
                ' fetching from this ID.
                supplier.LastOrderID = CInt(lastOrderID)
                modDeclarations.Settings.SaveSettings()
            End If
        End Try

    End Function

End Class
