' Holds a name-and-address record that Newtonsoft.Json fills from snake_case JSON keys. Every
' property is an unvalidated string, so a missing key leaves Nothing.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10

Public Class ShopifyOrderContact

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("first_name")>
    Public Property FirstName As String

    <JsonProperty("last_name")>
    Public Property LastName As String

    <JsonProperty("company")>
    Public Property Company As String

    <JsonProperty("address1")>
    Public Property Address1 As String


    <JsonProperty("address2")>
    Public Property Address2 As String

    <JsonProperty("city")>
    Public Property City As String

    ''' <summary>
    ''' The JSON key "province" is read into State.
    ''' </summary>
    <JsonProperty("province")>
    Public Property State As String


    <JsonProperty("zip")>
    Public Property PostCode As String

    <JsonProperty("country")>
    Public Property Country As String

    <JsonProperty("phone")>
    Public Property Phone As String


    ''' <summary>
    ''' Shows only Name, so a record whose JSON lacked "name" displays as empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class

End Namespace
