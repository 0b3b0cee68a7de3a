''' <summary>
''' Pairs an installation code with a shop name. Only code inside this assembly can create one, and
''' both values stay fixed after construction.
''' </summary>
Public Class InstallationRequest

    Private _Code As String
    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property

    Private _Shop As String
    Public ReadOnly Property Shop As String
        Get
            Return _Shop
        End Get
    End Property

#Region "Constructors"

    Friend Sub New(codeValue As String, shopValue As String)
        _Code = codeValue
        _Shop = shopValue
    End Sub

#End Region

End Class
