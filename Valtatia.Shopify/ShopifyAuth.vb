Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' Fetches an access token with the client-credentials grant. The token is posted for at
''' https://{shop}.myshopify.com/admin/oauth/access_token, or at the URL in the environment
''' variable SHOPIFY_TOKEN_URL when that is set (e.g. a local stand-in).
''' </summary>
Friend Class ShopifyAuth

    Friend Shared Function RequestAccessTokenClientCreds(strShopName As String, strClientId As String, strClientSecret As String) As ShopifyAuthData
        Return RequestAccessTokenClientCredsAsync(strShopName, strClientId, strClientSecret).GetAwaiter.GetResult
    End Function

    Friend Shared Async Function RequestAccessTokenClientCredsAsync(strShopName As String, strClientId As String, strClientSecret As String) As Task(Of ShopifyAuthData)
        Dim strTokenUrl = Environment.GetEnvironmentVariable("SHOPIFY_TOKEN_URL")
        If String.IsNullOrEmpty(strTokenUrl) Then strTokenUrl = "https://" & strShopName & ".myshopify.com/admin/oauth/access_token"

        Dim fucForm As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"grant_type", "client_credentials"}, {"client_id", strClientId}, {"client_secret", strClientSecret}})

        Using hcClient As New HttpClient
            Using hrmResponse = Await hcClient.PostAsync(strTokenUrl, fucForm).ConfigureAwait(False)
                Dim strResponse = Await hrmResponse.Content.ReadAsStringAsync.ConfigureAwait(False)
                If Not hrmResponse.IsSuccessStatusCode Then Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
                Return JsonConvert.DeserializeObject(Of ShopifyAuthData)(strResponse)
            End Using
        End Using
    End Function

End Class
