''' <summary>
''' An error reported by the web-orders server (an unsuccessful reply or an HTTP error status).
''' </summary>
Public Class ApiException
    Inherits Exception

    Public ReadOnly Property ErrorType As String

    Public Sub New(strErrorType As String, strMessage As String)
        MyBase.New(strMessage)
        ErrorType = strErrorType
    End Sub
End Class

Public Class OperationProgressEventArgs
    Inherits EventArgs

    Public ReadOnly Property Operation As String
    Public ReadOnly Property Progress As Integer
    Public ReadOnly Property ProgressMax As Integer

    Public Sub New(strOperation As String, intProgress As Integer, intProgressMax As Integer)
        Operation = strOperation
        Progress = intProgress
        ProgressMax = intProgressMax
    End Sub
End Class

Public Enum OrderState
    Any = 0
End Enum

Public Enum OrderStatus
    Draft = 0
    Submitted = 1
End Enum

Public Enum PaymentMethodEnum
    Stripe = 0
    Pay_Sups = 1
    COD = 2
    Pay_Days = 3
End Enum

''' <summary>
''' The supplier as the client session reports it.
''' </summary>
Public Class SupplierDetails
    Inherits Client_Supplier
End Class

Public NotInheritable Class MimeType
    Public Shared Function GetMimeType(strPath As String) As String
        Return System.Web.MimeMapping.GetMimeMapping(strPath)
    End Function
End Class
