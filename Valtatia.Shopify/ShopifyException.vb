Imports System.Runtime.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Exception returned to HTTP requests that fail
''' </summary>
<Serializable()>
Public Class ShopifyException
    Inherits Exception
    ''' <summary>
    ''' The HTTP return code from the request.
    ''' </summary>
    Dim m_intHttpCode As Integer

    ''' <summary>
    ''' The list of errors returned from the attempted HTTP
    ''' request.
    ''' </summary>
    Dim m_astrErrors As String()

    ''' <summary>
    ''' The HTTP return code from the request.
    ''' </summary>
    Public ReadOnly Property HttpCode As Integer
        Get
            Return m_intHttpCode
        End Get
    End Property

    ''' <summary>
    ''' An array of errors strings.
    ''' </summary>
    Public ReadOnly Property Errors As String()
        Get
            Return m_astrErrors
        End Get
    End Property

    Friend Sub New(intHttpCode As Integer, strErrorJson As String)
        ' GetMessage is Shared because the message must be built before the base constructor
        ' runs. For 422 and {"errors":["a","b"]}, the message is "422: a", a line break, then
        ' "b".
        MyBase.New(GetMessage(intHttpCode, strErrorJson))
        Me.SetErrors(intHttpCode, strErrorJson)
    End Sub

    ''' <summary>
    ''' This constructor is required so the serializable exception can be rebuilt from a
    ''' SerializationInfo.
    ''' </summary>
    Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
        m_intHttpCode = serializationInfo.GetInt32("HttpCode")
        m_astrErrors = DirectCast(serializationInfo.GetValue("Errors", GetType(String())), String())
    End Sub

    ''' <summary>
    ''' Writes the HTTP code and error list along with the base exception data.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("HttpCode", m_intHttpCode)
        info.AddValue("Errors", m_astrErrors, GetType(String()))
    End Sub

    ''' <summary>
    ''' Creates a consolidated exception message from all the errors returned back from
    ''' ShopifyWebAPI.
    ''' </summary>
    Private Shared Function GetMessage(intHttpCode As Integer, strErrorJson As String) As String
        Return intHttpCode & ": " & String.Join(vbCrLf, ExtractErrorList(strErrorJson))
    End Function

    ''' <summary>
    ''' Extracts out an array of string errors from the consolidated error string.
    ''' </summary>
    Private Sub SetErrors(intHttpCode As Integer, strErrorJson As String)
        m_intHttpCode = intHttpCode
        m_astrErrors = ExtractErrorList(strErrorJson).ToArray
    End Sub

    ''' <summary>
    ''' Attempts to deserialize the error JSON text into a list of string messages.
    ''' </summary>
    Private Shared Function ExtractErrorList(strErrorJson As String) As List(Of String)
        ' If "errors" is a single string, it becomes the only entry. An array or object there
        ' makes the conversion throw, and the next shape is tried.
        Try
            Dim objErrors As ErrorResponse = JsonConvert.DeserializeObject(Of ErrorResponse)(strErrorJson)
            If objErrors IsNot Nothing AndAlso Not String.IsNullOrEmpty(objErrors.ErrorMessage) Then
                Return New List(Of String) From {objErrors.ErrorMessage}
            End If
        Catch
        End Try

        Try
            Dim objErrors As ErrorResponseMulti = JsonConvert.DeserializeObject(Of ErrorResponseMulti)(strErrorJson)
            ' If "errors" is null, Count throws inside this Try and the code falls through.
            If objErrors IsNot Nothing AndAlso objErrors.ErrorMessages.Count > 0 Then
                Return objErrors.ErrorMessages
            End If
        Catch
        End Try

        ' Text that neither shape accepts, including non-JSON text, becomes the only entry
        ' unchanged.
        Return New List(Of String) From {strErrorJson}
    End Function

    ''' <summary>
    ''' Helper class to deserialize a JSON formated error message created by Shopify's
    ''' Web API. (Single error messge per object.)
    ''' </summary>
    Private Class ErrorResponse

        <JsonProperty("errors")>
        Public Property ErrorMessage As String

    End Class

    ''' <summary>
    ''' Helper class to deserialize a JSON formated error message created by Shopify's
    ''' Web API. (Multiple error messages per object.)
    ''' </summary>
    Private Class ErrorResponseMulti

        ''' <summary>
        ''' The list is initialised, so a reply without "errors" gives Count 0 rather than
        ''' Nothing.
        ''' </summary>
        <JsonProperty("errors")>
        Public Property ErrorMessages As New List(Of String)

    End Class

End Class
