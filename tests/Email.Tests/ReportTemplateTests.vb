Imports System.Xml.Linq
Imports PelneLor
Imports Valtatia.EmailTemplate
Imports Xunit

Public Class ReportTemplateTests

    <Fact>
    Public Sub FailureReportRendersSubjectAndRows()
        Dim acme As New clsInvoiceStatusEntry("Acme", "AC1", 17, "A-17")
        acme.SetFailure("Upload refused")
        acme.AddItemFailure("Line 2 has no price")
        Dim bolt As New clsInvoiceStatusEntry("Bolt", "BO2", 18, "B-18")
        bolt.SetFailure("Timeout")
        Dim tp As TemplateProcessor
        Using s = GetType(ReportGenerator).Assembly.GetManifestResourceStream("PelneLor.InvoiceFailureReport.xslt")
            tp = TemplateProcessor.FromStream(s)
        End Using

        tp.Process(New XDocument(New XElement("Report", acme.ToReportElementItem(), bolt.ToReportElementItem())))
        Dim body = Text.RegularExpressions.Regex.Replace(tp.Body, ">\s+<", "><")

        Assert.Equal("CaterCare invoices failed (2)", tp.Subject)
        Assert.Contains("<td>Acme</td><td>AC1</td><td>17</td><td>A-17</td><td><div>Upload refused</div><div>Line 2 has no price</div></td>", body)
        Assert.Contains("<td>Bolt</td><td>BO2</td><td>18</td><td>B-18</td><td><div>Timeout</div></td>", body)
    End Sub

End Class
