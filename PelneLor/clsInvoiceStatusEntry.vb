' Holds the result of one task for one order: its company name and code, order ID and account ID.
' It writes these as four child elements of the report item, and the base class then appends any
' failure details after them.
Imports System.Xml.Linq

Public Class clsInvoiceStatusEntry

Inherits clsTaskStatus

    Public CompanyName As String
    Public CompanyCode As String
    Public OrderID As Integer
    Public OrderAccountID As String

    Public Sub New(strCompanyName As String, strCompanyCode As String, intOrderID As Integer, strOrderAccountID As String)
        CompanyName = strCompanyName
        CompanyCode = strCompanyCode
        OrderID = intOrderID
        OrderAccountID = strOrderAccountID
    End Sub

    ''' <summary>
    ''' The four elements are added in a fixed order, ahead of the FailureReason and FailureItem
    ''' elements that ToReportElementItem adds afterwards.
    ''' </summary>
    Protected Overrides Sub CompileReport(xeItem As XElement)
        xeItem.Add(New XElement("CompanyName", CompanyName))
        xeItem.Add(New XElement("CompanyCode", CompanyCode))
        xeItem.Add(New XElement("OrderID", OrderID))
        xeItem.Add(New XElement("OrderAccountID", OrderAccountID))
    End Sub

End Class
