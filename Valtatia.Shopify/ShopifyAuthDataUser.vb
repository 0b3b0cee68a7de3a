' Describes the user attached to a token response, bound to Shopify's snake_case user keys. The
' Is-prefixed booleans default to False when their keys are absent.
Imports Newtonsoft.Json

Public Class ShopifyAuthDataUser

    <JsonProperty("id")>
    Public Property ID As Integer
    <JsonProperty("first_name")>
    Public Property FirstName As String
    <JsonProperty("last_name")>
    Public Property LastName As String
    <JsonProperty("email")>
    Public Property Email As String
    <JsonProperty("email_verified")>
    Public Property IsEmailVerified As Boolean
    <JsonProperty("account_owner")>
    Public Property IsAccountOwner As Boolean
    <JsonProperty("locale")>
    Public Property Locale As String
    <JsonProperty("collaborator")>
    Public Property IsCollaborator As Boolean

End Class
