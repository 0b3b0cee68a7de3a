Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq

Namespace Core

    Public Module OAuth2Storage

        ''' <summary>
        ''' Folder of the key store files, one file per sign-in.
        ''' </summary>
        Public Property OAuth2Folder As String = GetApplicationDataFolderName()

        Public Function GetApplicationDataFolderName() As String
            Dim asmEntry = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia Pty Ltd", asmEntry.GetName().Name, "OAuth2")
        End Function

    End Module

    ''' <summary>
    ''' The endpoints and client of one sign-in. They are kept in the key store file, so a site
    ''' can point them elsewhere; the factories give the providers' real ones.
    ''' </summary>
    Public Class OAuth2Provider
        Public Property AuthorizeEndpoint As String
        Public Property TokenEndpoint As String
        Public Property ClientId As String = String.Empty
        Public Property ClientSecret As String = String.Empty
        Public Property Scope As String
        ''' <summary>Where the token is used: the send URL of an API, or smtp://host:port.</summary>
        Public Property ApiEndpoint As String

        Public Shared Function Microsoft(strScope As String, strApiEndpoint As String) As OAuth2Provider
            Return New OAuth2Provider With {
                .AuthorizeEndpoint = "https://login.microsoftonline.com/common/oauth2/v2.0/authorize",
                .TokenEndpoint = "https://login.microsoftonline.com/common/oauth2/v2.0/token",
                .Scope = strScope, .ApiEndpoint = strApiEndpoint}
        End Function

        Public Shared Function Google(strScope As String, strApiEndpoint As String) As OAuth2Provider
            Return New OAuth2Provider With {
                .AuthorizeEndpoint = "https://accounts.google.com/o/oauth2/v2/auth",
                .TokenEndpoint = "https://oauth2.googleapis.com/token",
                .Scope = strScope, .ApiEndpoint = strApiEndpoint}
        End Function
    End Class

    Public Class OAuth2Token
        Public Property AccessToken As String
        Public Property RefreshToken As String
        Public Property IdToken As String
        Public Property ExpiresUtc As DateTime
    End Class

    ''' <summary>
    ''' A provider and the token it gave, saved as XML in OAuth2Folder.
    ''' </summary>
    Public Class OAuth2KeyStore

        Private Shared ReadOnly s_httpClient As New HttpClient

        Public Property Provider As OAuth2Provider
        Public Property Token As OAuth2Token

        <XmlIgnore>
        Public Property FileName As String

        ''' <summary>
        ''' Reads the store named strName, or starts one with the given provider.
        ''' </summary>
        Public Shared Function Load(strName As String, opDefault As OAuth2Provider) As OAuth2KeyStore
            Dim strFile = Path.Combine(OAuth2Folder, strName & ".xml")
            Dim ksStore As OAuth2KeyStore
            If File.Exists(strFile) Then
                Using fsFile = File.OpenRead(strFile)
                    ksStore = DirectCast(New XmlSerializer(GetType(OAuth2KeyStore)).Deserialize(fsFile), OAuth2KeyStore)
                End Using
            Else
                ksStore = New OAuth2KeyStore With {.Provider = opDefault}
            End If
            ksStore.FileName = strFile
            Return ksStore
        End Function

        Public Sub Save()
            Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            Using fsFile = File.Create(FileName)
                Call New XmlSerializer(GetType(OAuth2KeyStore)).Serialize(fsFile, Me)
            End Using
        End Sub

        ''' <summary>
        ''' The access token, refreshed first when it expires within a minute.
        ''' </summary>
        Public Async Function GetAccessTokenAsync() As Task(Of String)
            If Token Is Nothing Then Throw New InvalidOperationException("No OAuth2 token; authorize first.")
            If Token.ExpiresUtc < DateTime.UtcNow.AddMinutes(1) Then Await RefreshAsync()
            Return Token.AccessToken
        End Function

        Public Async Function RefreshAsync() As Task
            If Token?.RefreshToken Is Nothing Then Throw New InvalidOperationException("The OAuth2 token cannot be refreshed; authorize again.")
            Await RequestTokenAsync(New Dictionary(Of String, String) From {
                {"grant_type", "refresh_token"}, {"refresh_token", Token.RefreshToken}, {"scope", Provider.Scope}})
        End Function

        ''' <summary>
        ''' Posts a grant to the token endpoint, keeps the answer (a refresh or ID token it leaves
        ''' out stays as it was) and saves the store.
        ''' </summary>
        Public Async Function RequestTokenAsync(dicGrant As Dictionary(Of String, String)) As Task
            dicGrant("client_id") = Provider.ClientId
            If Not String.IsNullOrEmpty(Provider.ClientSecret) Then dicGrant("client_secret") = Provider.ClientSecret

            Using hrmResponse = Await s_httpClient.PostAsync(Provider.TokenEndpoint, New FormUrlEncodedContent(dicGrant))
                Dim joAnswer = JObject.Parse(Await hrmResponse.Content.ReadAsStringAsync())
                If Not hrmResponse.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Token request failed: {joAnswer.Value(Of String)("error")} {joAnswer.Value(Of String)("error_description")}")
                End If
                Dim tkOld = Token
                Token = New OAuth2Token With {
                    .AccessToken = joAnswer.Value(Of String)("access_token"),
                    .RefreshToken = If(joAnswer.Value(Of String)("refresh_token"), tkOld?.RefreshToken),
                    .IdToken = If(joAnswer.Value(Of String)("id_token"), tkOld?.IdToken),
                    .ExpiresUtc = DateTime.UtcNow.AddSeconds(If(joAnswer.Value(Of Integer?)("expires_in"), 3600))}
            End Using
            Save()
        End Function

    End Class

End Namespace
