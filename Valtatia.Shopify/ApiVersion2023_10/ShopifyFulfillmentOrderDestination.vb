' Carries the delivery address of a fulfillment order, filled by Newtonsoft.Json from the JSON
' object, with province mapped onto State and zip onto PostCode.
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyFulfillmentOrderDestination

        ''' <summary>
        ''' Nullable, so a missing or null id in the JSON leaves Nothing rather than zero.
        ''' </summary>
        <JsonProperty("id")>
        Public Property ID As Long?

        <JsonProperty("address1")>
        Public Property Address1 As String

        <JsonProperty("address2")>
        Public Property Address2 As String

        <JsonProperty("city")>
        Public Property City As String

        <JsonProperty("company")>
        Public Property Company As String

        <JsonProperty("country")>
        Public Property Country As String

        <JsonProperty("email")>
        Public Property Email As String

        <JsonProperty("first_name")>
        Public Property FirstName As String

        <JsonProperty("last_name")>
        Public Property LastName As String

        <JsonProperty("phone")>
        Public Property Phone As String

        <JsonProperty("province")>
        Public Property State As String

        <JsonProperty("zip")>
        Public Property PostCode As String

        ''' <summary>
        ''' Shows the recipient's full name, and with both names missing it yields a single space.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}", FirstName, LastName)
        End Function

    End Class
End Namespace
