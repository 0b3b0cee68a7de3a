' Resolves an SMS site from a WooCommerce order's pickup-location metadata, records downloaded
' orders, and runs a single-order test download. The test path first looks up the supplier's web
' order site by name and type "Woo", then fetches the order through a WooDataCache and can adjust
' quantities for weight variants. It then builds the SMS order using note texts resolved from
' supplier templates. Helper steps add problems to one shared failures list, which is reported as
' a single exception at the end. The test path passes Nothing as the transaction.
Imports Valtatia.OrderDownload
Imports Valtatia.WooCommerce
Imports Valtatia.OAuth2.Smtp

Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports Newtonsoft.Json
Imports System.Data.Common
Imports Valtatia.POST
Imports System.Threading.Tasks
Imports System.Net.Http


Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase

    ''' <summary>
    ''' Returns Nothing if the supplier has no pickup meta field, if the order's value is missing or
    ''' not a string, or if no mapping has that Woo name. The first matching mapping wins.
    ''' </summary>
    Private Async Function GetSiteAsync(
        supplier As WooCommerceSupplier,
        order As WooCommerceOrder,
        smsConn As SqlClient.SqlConnection,
        smsTrans As SqlClient.SqlTransaction
    ) As Task(Of DbSmsSite)

        Dim pickupLocation As String = Nothing

        Dim smsSiteName As String = Nothing

        If (Not String.IsNullOrEmpty(supplier.PickupLocationMetaField)) Then
            pickupLocation = TryCast(order.MetaDataValue(supplier.PickupLocationMetaField), String)
            If (Not String.IsNullOrEmpty(pickupLocation)) Then

                smsSiteName = Nothing
                For Each siteMapping In supplier.PickupLocationSiteMapping
                    If (siteMapping.WooSiteName = pickupLocation) Then
                        smsSiteName = siteMapping.SMSSiteName
                        Exit For
                    End If
                Next

            End If
        End If

        If String.IsNullOrEmpty(smsSiteName) Then
            'no longer try to guess a site anymore!
            Return Nothing 'the calling function can handle this 
        End If

        Dim site As DbSmsSite = Nothing

        ' Scans every loaded site, matching the mapped name while ignoring case, so "Main Store"
        ' finds "MAIN STORE". Returns Nothing when none matches.
        For Each sCandidate In Await DbSmsSite.LoadAllAsync(smsConn, smsTrans)
            If (String.Equals(sCandidate.Name, smsSiteName, StringComparison.OrdinalIgnoreCase)) Then
                site = sCandidate
                Exit For
            End If
        Next

        Return site

    End Function

    ''' <summary>
    ''' Saves the row on the caller's connection and transaction, so it is written within whatever
    ''' transaction the caller supplies.
    ''' </summary>
    Private Async Function RecordOrderDownloadedAsync(
            site As DbSmsWebOrderSite,
            orderIdentifier As String,
            smsConn As SqlClient.SqlConnection,
            smsTrans As SqlClient.SqlTransaction
        ) As Task

        Dim downloadedOrder As New DbSmsWebOrderDownloaded
        downloadedOrder.WebOrderSiteID = site.WebOrderSiteID
        downloadedOrder.WebOrderDownloadedOrderIdentifier = orderIdentifier
        Await downloadedOrder.SaveAsync(smsConn, smsTrans)

    End Function

    ''' <summary>
    ''' The manual-run flag is not used. Both scheduled and manual runs take the same DoTaskAsync
    ''' path.
    ''' </summary>
    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Await DoTaskAsync(seSupplier)
    End Function

    Public Async Function TestOrderDownloadAsync(supplier As WooCommerceSupplier, orderId As Integer) As Task(Of Data.SMSOrder)

        Dim failures As New List(Of FailureEntry)

        Dim dbSite As DbSmsWebOrderSite
        ' This connection is closed before the order is fetched, so no SQL connection stays open
        ' during the remote calls.
        Using smsConn As New SqlClient.SqlConnection(supplier.SMSConnectionString)
            Await smsConn.OpenAsync

            '1. Load DbSmsWebOrderSite by Name='xyz' and Type matching new WooCommerce type
            dbSite = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", smsConn, Nothing)
            smsConn.Close()
        End Using

        ' Aborts before contacting the Woo site. In this path the site record is only used as an
        ' existence check.
        If dbSite Is Nothing Then
            Throw New ApplicationException(String.Format("WooCommerce site name '{0}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager. Order download aborted.", supplier.Name))
        End If

        '2. Load cache
        Dim dcCache As New WooDataCache(supplier)

        'Get order
        Dim orderObj As WooCommerceOrder = Await dcCache.GetOrderAsync(orderId)
        If orderObj Is Nothing Then
            Throw New ApplicationException("Order number not found on Woo site")
        End If

        ' Runs before the SMS order is built, so the order is created from the adjusted
        ' quantities. Any problems are added to the shared failures list.
        If supplier.ProductWeightVariantsEnable = True Then
            Await AdjustLineItemQuantitiesByVariationMultipliersAsync(supplier, dcCache, orderObj, failures)
        End If

        Dim smsOrder As Data.SMSOrder
        Using smsConn As New SqlClient.SqlConnection(supplier.SMSConnectionString)
            Await smsConn.OpenAsync

            ' The same resolver fills both templates from this order and supplier.
            Dim taggedStringResolver As TaggedString = CreateTaggedStringResolver(orderObj, supplier)
            Dim orderNoteText As String = taggedStringResolver.Resolve(supplier.SmsOrderNoteTemplate)
            Dim deliveryInstructionsText As String = taggedStringResolver.Resolve(supplier.SmsDeliveryInstructionsTemplate)

            'If the order has a note
            If Not String.IsNullOrEmpty(orderObj.Notes) Then
                'We append the order's own note after the order note
                orderNoteText = orderNoteText + " -- " + orderObj.Notes
            End If
            ' The order is built with no transaction.
            smsOrder = Await CreateSmsOrderAsync(supplier, orderNoteText, deliveryInstructionsText, orderObj, dcCache, failures, smsConn, Nothing)
            smsConn.Close()
        End Using

        ' Failures do not stop the build. Instead, they are all reported together afterward, for
        ' example a heading followed by two entries separated by blank lines, and the built order
        ' is not returned.
        If failures.Count > 0 Then
            Throw New ApplicationException(String.Format("The following failures were encountered:{0}{1}", vbCrLf, vbCrLf) & String.Join(vbCrLf & vbCrLf, failures.Select(Function(l) l.ToString)))
        End If

        Return smsOrder

    End Function

End Class
