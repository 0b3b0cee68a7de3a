' Holds the billing block of an order and renders it as a single line of text for display.
Imports Newtonsoft.Json
<DebuggerDisplay("{FirstName} {LastName}")>
Public Class WooCommerceOrderBillingAddress

    <JsonProperty("first_name")> Public Property FirstName As String
    <JsonProperty("last_name")> Public Property LastName As String

    <JsonProperty("company")> Public Property Company As String

    <JsonProperty("address_1")> Public Property Address1 As String
    <JsonProperty("address_2")> Public Property Address2 As String

    <JsonProperty("city")> Public Property City As String

    <JsonProperty("state")> Public Property State As String

    <JsonProperty("postcode")> Public Property Postcode As String
    <JsonProperty("country")> Public Property Country As String

    <JsonProperty("email")> Public Property Email As String

    <JsonProperty("phone")> Public Property Phone As String

    ''' <summary>
    ''' Adds each non-empty field in a fixed order (name, company, street lines, city, state,
    ''' postcode, country) and joins them with single spaces. Email and Phone are never included.
    ''' With only FirstName, City and Country set, the result is those three values separated by one
    ''' space each. With nothing set, it is an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim addressParts As New List(Of String)
        If Not String.IsNullOrEmpty(Me.FirstName) Then addressParts.Add(Me.FirstName)
        If Not String.IsNullOrEmpty(Me.LastName) Then addressParts.Add(Me.LastName)
        If Not String.IsNullOrEmpty(Me.Company) Then addressParts.Add(Me.Company)
        If Not String.IsNullOrEmpty(Me.Address1) Then addressParts.Add(Me.Address1)
        If Not String.IsNullOrEmpty(Me.Address2) Then addressParts.Add(Me.Address2)
        If Not String.IsNullOrEmpty(Me.City) Then addressParts.Add(Me.City)
        If Not String.IsNullOrEmpty(Me.State) Then addressParts.Add(Me.State)
        If Not String.IsNullOrEmpty(Me.Postcode) Then addressParts.Add(Me.Postcode)
        If Not String.IsNullOrEmpty(Me.Country) Then addressParts.Add(Me.Country)

        Return String.Join(" ", addressParts)
    End Function

End Class
