' An exception that carries a string Code and an integer StatusCode alongside the usual message
' and inner exception. Constructors without those arguments leave Code as Nothing and StatusCode
' as 0. Binary serialization round-trips both fields under the keys "Code" and "StatusCode".
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization

<Serializable>
Public Class WooCommerceException
    Inherits Exception

    Private _Code As String
    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property

    Private _StatusCode As Integer
    Public ReadOnly Property StatusCode As Integer
        Get
            Return _StatusCode
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(message As String, code As String, statusCode As Integer)
        MyBase.New(message)
        Me._Code = code
        Me._StatusCode = statusCode
    End Sub

    Public Sub New(message As String, innerException As Exception, code As String, statusCode As Integer)
        MyBase.New(message, innerException)
        Me._Code = code
        Me._StatusCode = statusCode
    End Sub

    ''' <summary>
    ''' The key names here must match those written in GetObjectData, or GetString and GetInt32
    ''' throw on a missing entry.
    ''' </summary>
    Protected Sub New(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
        Me._Code = serializationInfo.GetString("Code")
        Me._StatusCode = serializationInfo.GetInt32("StatusCode")
    End Sub

    ''' <summary>
    ''' The base data is added first, then both fields; a Nothing Code is stored and read back as
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Code", Me._Code)
        info.AddValue("StatusCode", Me._StatusCode)
    End Sub

End Class
