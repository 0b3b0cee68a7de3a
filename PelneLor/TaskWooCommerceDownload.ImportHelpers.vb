' Supports importing WooCommerce orders into SMS. It builds XML reports that are sent through XSLT
' email templates, scales line item quantities by per-variation weights, and splits fetched orders
' into already-imported and new ones. The quantity adjustment appends FailureEntry items to a list
' the caller supplies. The failure email takes a list of that same type and embeds it in its
' report.
Imports System.Xml.Linq
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Valtatia.EmailTemplate
Imports Valtatia.Logging
Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports Valtatia.SMSWebOrders.API
Imports Valtatia.WooCommerce
Partial Public Class TaskWooCommerceDownload : Inherits clsTaskBase
    ''' <summary>
    ''' Does nothing when no success recipients are configured. Otherwise the report root holds the
    ''' site name, local and UTC generation times, and XML forms of both the WooCommerce order and
    ''' the created SMS order.
    ''' </summary>
    Private Async Function SendImportSuccessEmailAsync(order As WooCommerceOrder, smsOrder As SMSOrder, site As DbSmsWebOrderSite, supplier As WooCommerceSupplier) As Task
        If Not String.IsNullOrEmpty(supplier.EmailAddressesOrderImportSuccess) Then
            Dim rpt = New XElement("Report", New XElement("SiteName", site.WebOrderSiteName), New XElement("GeneratedDateTime", DateTime.Now), New XElement("GeneratedDateTimeUtc", DateTime.UtcNow), WooCommerceOrderToXElement(order, "WooOrder"), SmsOrderToXElement(smsOrder, "SmsOrder"))
            Await ReportGenerator.SendReportAsync("WooCommerceOrderDownloadSuccessEmail.xslt", rpt, supplier.EmailAddressesOrderImportSuccess)
        End If
    End Function
    ''' <summary>
    ''' Mirrors the success email, but uses the failure recipients and template and puts the
    ''' collected failures in place of the SMS order.
    ''' </summary>
    Private Async Function SendImportFailureEmailAsync(failures As List(Of FailureEntry), order As WooCommerceOrder, site As DbSmsWebOrderSite, supplier As WooCommerceSupplier) As Task
        If Not String.IsNullOrEmpty(supplier.EmailAddressesOrderImportFailure) Then
            Dim rpt = New XElement("Report", New XElement("SiteName", site.WebOrderSiteName), New XElement("GeneratedDateTime", DateTime.Now), New XElement("GeneratedDateTimeUtc", DateTime.UtcNow), WooCommerceOrderToXElement(order, "WooOrder"), FailureEntriesToXElement(failures, "Failures"))
            Await ReportGenerator.SendReportAsync("WooCommerceOrderDownloadFailureEmail.xslt", rpt, supplier.EmailAddressesOrderImportFailure)
        End If
    End Function
    ''' <summary>
    ''' Returns False if any line item fails. Processing still continues past a failure so that
    ''' every problem is recorded. Line items handled before or after a failure keep their
    ''' multiplied quantities even when the result is False.
    ''' </summary>
    Private Async Function AdjustLineItemQuantitiesByVariationMultipliersAsync(supplier As WooCommerceSupplier, wooData As WooDataCache, order As WooCommerceOrder, failures As List(Of FailureEntry)) As Task(Of Boolean)
        ' Adjust line item quantities by variation multipliers
        Dim wooVariantWeights = New Dictionary(Of String, Decimal)
        ' Keys are lowercased so the description fallback matches regardless of case. If two texts
        ' differ only by case, the later weight overwrites the earlier one.
        For Each pwv In supplier.ProductWeightVariantsWeights
            wooVariantWeights(pwv.Text.ToLower()) = pwv.Weight
        Next
        Dim valid = True
        For Each woloi In order.LineItems
            Dim woPrd = Await wooData.GetProductAsync(woloi.ProductID)
            If woPrd Is Nothing Then
                failures.Add(New FailureEntry("WooCommerce product not found", Nothing, order, woloi, woPrd, Nothing))
                valid = False
                Continue For
            End If
            ' Line items of non-variable products keep their quantity unchanged.
            If woPrd.Type = "variable" Then
                Dim woVrn As WooCommerceProductVariation = Nothing
                ' With no VariationID, the item is accepted only if the product has exactly one
                ' variation. Zero variations also lands in the failure branch.
                If woloi.VariationID = 0 Then
                    Dim woVrns = Await wooData.GetProductVariationsAsync(woloi.ProductID)
                    If woVrns.Count = 1 Then
                        woVrn = woVrns.FirstOrDefault
                    Else
                        failures.Add(New FailureEntry("WooCommerce product is variable, but VariationID is 0 and product has more than one variation; order is likely corrupt", Nothing, order, woloi, woPrd, Nothing))
                        valid = False
                        Continue For
                    End If
                Else
                    woVrn = Await wooData.GetProductVariationAsync(woloi.ProductID, woloi.VariationID)
                    If woVrn Is Nothing Then
                        failures.Add(New FailureEntry("WooCommerce product is variable, but the ordered variation was not found; order is likely corrupt", Nothing, order, woloi, woPrd, woVrn))
                        valid = False
                        Continue For
                    End If
                End If
                ' check variance weights and if not present or invalid value, skip this line item
                Dim weight As Decimal
                ' The weight in the variation metadata takes priority. The description lookup is
                ' used only when that value is absent or does not parse as Decimal under the
                ' current culture.
                If woVrn.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY) Is Nothing OrElse Not Decimal.TryParse(woVrn.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY).ToString, weight) Then
                    Dim descriptionValue As String = woVrn.Description.Trim
                    If descriptionValue.StartsWith("<p>") AndAlso descriptionValue.EndsWith("</p>") Then
                        ' Strips a single surrounding paragraph tag. For example, "<p>1kg</p>" has
                        ' length 10, so Substring(3, 10 - 3 - 4 = 3) yields "1kg".
                        descriptionValue = descriptionValue.Substring(3, (descriptionValue.Length - 3) - 4)
                    End If
                    If wooVariantWeights.ContainsKey(descriptionValue.ToLower()) Then
                        weight = wooVariantWeights(descriptionValue.ToLower())
                    Else
                        failures.Add(New FailureEntry("WooCommerce variation metadata not set and not found by description", Nothing, order, woloi, woPrd, woVrn))
                        valid = False
                        Continue For
                    End If
                End If
                ' Multiply by variance weight
                woloi.Quantity *= weight
            End If
        Next
        ' The result is True only when no line item added a failure.
        Return valid
    End Function
    ''' <summary>
    ''' Matches each order by its ID as a string against the stored downloaded identifiers for this
    ''' site. The optional transaction lets the lookup see rows written earlier in the same
    ''' transaction.
    ''' </summary>
    Private Async Function FilterOutImportedOrdersAsync(site As DbSmsWebOrderSite, source As List(Of WooCommerceOrder), smsConn As SqlClient.SqlConnection, Optional smsTrans As SqlClient.SqlTransaction = Nothing) As Task(Of (skip As List(Of WooCommerceOrder), download As List(Of WooCommerceOrder)))
        '1) get SMS downloaded records
        Dim smsDonwloadds = (Await DbSmsWebOrderDownloaded.LoadAllByWebOrderSiteIDAsync(site.WebOrderSiteID, smsConn, smsTrans)).Select(Function(wod) wod.WebOrderDownloadedOrderIdentifier).ToList
        '2) skip those which are already in SMS
        Dim skip = source.FindAll(Function(wo) smsDonwloadds.Contains(wo.ID.ToString))
        ' Every source order lands in exactly one of the two lists, each keeping the source order.
        Dim download = source.FindAll(Function(wo) Not smsDonwloadds.Contains(wo.ID.ToString))
        Return (skip, download)
    End Function
End Class
