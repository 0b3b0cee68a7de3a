' Stands for the outside CaterCare exchange library (CaterCareInterface), which is not to be had
' here. So far it holds only the connection settings that CaterCareSupplier.SetApiOptions passes on.
Public Class clsCaterCare

    Public Enum SyncMethod
        None
        LocalFolder
        FTP
    End Enum

    Public Property CustomerSyncMethod As SyncMethod
    Public Property CustomerLocalFolder As String
    Public Property CustomerFTPHost As String
    Public Property CustomerFTPPort As Integer
    Public Property CustomerFTPUser As String
    Public Property CustomerFTPPass As String

    Public Property SupplierSyncMethod As SyncMethod
    Public Property SupplierLocalFolder As String
    Public Property SupplierFTPHost As String
    Public Property SupplierFTPPort As Integer
    Public Property SupplierFTPUser As String
    Public Property SupplierFTPPass As String
    Public Property SupplierNumber As Integer

End Class
