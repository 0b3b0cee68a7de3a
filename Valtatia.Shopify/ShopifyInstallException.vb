''' <summary>
''' Installation related errors
''' </summary>
Public Class ShopifyInstallException
    Inherits Exception

    ''' <summary>
    ''' This constructor is Friend, so only this assembly can raise the error.
    ''' </summary>
    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
