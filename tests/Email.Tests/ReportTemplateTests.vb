Imports System.Xml.Linq
Imports Valtatia.EmailTemplate
Imports Xunit

Public Class ReportTemplateTests

    <Fact>
    Public Sub FailureReportRendersSubjectAndRows()
        Dim report = New XElement("Report",
            New XElement("Item", New XElement("CompanyName", "Acme"), New XElement("CompanyCode", "AC1"), New XElement("OrderID", 17), New XElement("OrderAccountID", "A-17"),
                         New XElement("FailureReason", "Upload refused"), New XElement("FailureItem", "Line 2 has no price")),
            New XElement("Item", New XElement("CompanyName", "Bolt"), New XElement("CompanyCode", "BO2"), New XElement("OrderID", 18), New XElement("OrderAccountID", "B-18"),
                         New XElement("FailureReason", "Timeout")))
        Dim tp As TemplateProcessor
        Using s = GetType(ReportTemplateTests).Assembly.GetManifestResourceStream("PelneLor.InvoiceFailureReport.xslt")
            tp = TemplateProcessor.FromStream(s)
        End Using

        tp.Process(New XDocument(report))
        Dim body = Text.RegularExpressions.Regex.Replace(tp.Body, ">\s+<", "><")

        Assert.Equal("CaterCare invoices failed (2)", tp.Subject)
        Assert.Contains("<td>Acme</td><td>AC1</td><td>17</td><td>A-17</td><td><div>Upload refused</div><div>Line 2 has no price</div></td>", body)
        Assert.Contains("<td>Bolt</td><td>BO2</td><td>18</td><td>B-18</td><td><div>Timeout</div></td>", body)
    End Sub

End Class
