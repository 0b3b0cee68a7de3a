' Builds an XML report of a WooCommerce order's import failures and emails it through a report
' generator with an XSLT template, but only when the supplier has both a sender address and
' failure recipients configured.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Web
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Valtatia.DatabaseUpgrade
Imports Valtatia.EmailTemplate
Imports Valtatia.Logging
Imports Valtatia.OAuth2.Smtp
Imports Valtatia.SMSOrders
Imports Valtatia.WooCommerce
Imports Newtonsoft.Json

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase

    Private Enum OrderLineItemTypeEnum
        Product
        Freight
        Deposit
    End Enum

#Region "Order Import Failure Email Report"

    ''' <summary>
    ''' Both local and UTC generation times go into the report, alongside the site name, the order
    ''' and the failure list, all under one Report root.
    ''' </summary>
    Private Async Function SendImportFailureEmailAsync(failures As List(Of FailureEntry), order As WooCommerceOrder,
                                                       site As DbSmsWebOrderSite, supplier As WooCommerceSupplier) As Task
        ' A null or empty sender or recipient list skips the email silently rather than raising an
        ' error.
        If String.IsNullOrEmpty(supplier.EmailReportFrom) OrElse String.IsNullOrEmpty(supplier.EmailAddressesOrderImportFailure) = True Then
            Exit Function
        End If

        ' Send email
        Dim failuresXElement As XElement = New XElement("Report",
                                                        New XElement("SiteName", site.WebOrderSiteName),
                                                        New XElement("GeneratedDateTime", Date.Now),
                                                        New XElement("GeneratedDateTimeUtc", Date.UtcNow),
                                                        WooCommerceOrderToXElement(order, "WooOrder"),
                                                        FailureEntriesToXElement(failures, "Failures"))
        ' The child element names built above are the input that this XSLT template transforms.
        Await ReportGenerator.SendReportAsync("WooCommerceOrderDownloadFailureEmail.xslt", failuresXElement, supplier.EmailReportFrom, supplier.EmailAddressesOrderImportFailure)
    End Function

#End Region
End Class
