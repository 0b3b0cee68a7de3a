' Carries an order's shipping address, mapped from JSON field by field, and joins the parts that
' are not empty into one line for display.
Imports Newtonsoft.Json

<DebuggerDisplay("{FirstName} {LastName}")>
Public Class WooCommerceOrderShippingAddress

  <JsonProperty("first_name")>
  Public Property FirstName As String

  <JsonProperty("last_name")>
  Public Property LastName As String

  <JsonProperty("company")>
  Public Property Company As String

  <JsonProperty("address_1")>
  Public Property Address1 As String

  <JsonProperty("address_2")>
  Public Property Address2 As String

  <JsonProperty("city")>
  Public Property City As String

  <JsonProperty("state")>
  Public Property State As String

  <JsonProperty("postcode")>
  Public Property Postcode As String

  <JsonProperty("country")>
  Public Property Country As String

  ' NO Email
  ' NO Phone

  Public Overrides Function ToString() As String
    ' Null or empty parts are skipped, so no doubled spaces appear; for example, first name "Ann",
    ' no last name and city "Oslo" give "Ann Oslo".
    Dim tokens As New List(Of String)
    If Not String.IsNullOrEmpty(Me.FirstName) Then tokens.Add(Me.FirstName)
    If Not String.IsNullOrEmpty(Me.LastName) Then tokens.Add(Me.LastName)
    If Not String.IsNullOrEmpty(Me.Company) Then tokens.Add(Me.Company)
    If Not String.IsNullOrEmpty(Me.Address1) Then tokens.Add(Me.Address1)
    If Not String.IsNullOrEmpty(Me.Address2) Then tokens.Add(Me.Address2)
    If Not String.IsNullOrEmpty(Me.City) Then tokens.Add(Me.City)
    If Not String.IsNullOrEmpty(Me.State) Then tokens.Add(Me.State)
    If Not String.IsNullOrEmpty(Me.Postcode) Then tokens.Add(Me.Postcode)
    If Not String.IsNullOrEmpty(Me.Country) Then tokens.Add(Me.Country)
    ' Parts appear in a fixed order: name, company, address lines, city, state, postcode, country.
    ' An address with every part empty yields an empty string.
    Return String.Join(" ", tokens)
  End Function

End Class
