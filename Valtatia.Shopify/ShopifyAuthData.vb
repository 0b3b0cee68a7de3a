' Holds an OAuth token response and turns its relative lifetimes into absolute UTC expiry times.
' Both expiry properties add their seconds to GeneratedUTC, and each returns null when its
' lifetime is absent.
Imports Newtonsoft.Json

Public Class ShopifyAuthData

    <JsonProperty("access_token")>
    Public Property AccessToken As String
    <JsonProperty("refresh_token")>
    Public Property RefreshToken As String
    <JsonProperty("scope")>
    Public Property Scope As String
    <JsonProperty("expires_in")>
    Public Property ExpiresIn As Integer?
    <JsonProperty("refresh_token_expires_in")>
    Public Property RefreshTokenExpiresIn As Integer?
    <JsonProperty("associated_user_scope")>
    Public Property AssociatedUserScope As String
    <JsonProperty("associated_user")>
    Public Property AssociatedUser As ShopifyAuthDataUser
    <JsonIgnore>
    Public ReadOnly Property ExpiresAtUTC As DateTime?
        Get
            If ExpiresIn.HasValue Then
                Return GeneratedUTC.AddSeconds(ExpiresIn.Value)
            Else
                Return Nothing
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property RefreshTokenExpiresAtUTC As DateTime?
        Get
            If RefreshTokenExpiresIn.HasValue Then
                Return GeneratedUTC.AddSeconds(RefreshTokenExpiresIn.Value)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Set when the object is built, which during deserialization means parse time. It has no
    ''' JsonIgnore, so it is also written out and read back, and restored data keeps its original
    ''' expiry: 10:00:00 plus an expires_in of 3600 gives 11:00:00.
    ''' </summary>
    Public Property GeneratedUTC As DateTime = Date.UtcNow

End Class
