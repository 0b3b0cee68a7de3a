' Holds one extra fee on an order and converts it into the reduced FeeLineUpdate form that the
' order's update payload collects.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: xxx")>
Public Class WooCommerceOrderExtraFeeLine

    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("amount")>
    Public Property Amount As Decimal

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("tax_class")>
    Public Property TaxClass As String

    <JsonProperty("tax_status")>
    Public Property TaxStatus As String

    <JsonProperty("total")>
    Public Property Total As Decimal

    <JsonProperty("total_tax")>
    Public Property TotalTax As Decimal

    ''' <summary>
    ''' Copies only the ID and the three amounts. Name, TaxClass and TaxStatus are left out of the
    ''' update.
    ''' </summary>
    Friend Function ToFeeLineUpdate() As FeeLineUpdate
        Return New FeeLineUpdate() With {
        .ID = Me.ID,
        .Amount = Me.Amount,
        .Total = Me.Total,
        .TotalTax = Me.TotalTax
    }
    End Function

    ''' <summary>
    ''' Each amount goes through StringDecimalConverter, so a Total of 2.5 is sent as the JSON
    ''' string "2.5" rather than as a number.
    ''' </summary>
    Friend Class FeeLineUpdate

        <JsonProperty("id")>
        Public Property ID As Integer

        <JsonProperty("amount")>
        <JsonConverter(GetType(StringDecimalConverter))>
        Public Property Amount As Decimal

        <JsonProperty("total")>
        <JsonConverter(GetType(StringDecimalConverter))>
        Public Property Total As Decimal

        <JsonProperty("total_tax")>
        <JsonConverter(GetType(StringDecimalConverter))>
        Public Property TotalTax As Decimal

    End Class
End Class
