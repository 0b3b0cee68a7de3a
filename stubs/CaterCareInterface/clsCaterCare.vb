' Stands for the outside CaterCare exchange library (CaterCareInterface), which is not to be had
' here. It serves the supplier side of the exchange through a local folder (SyncMethod.LocalFolder):
' each document is one file <FileType>_<Company>_<Identifier>.xml, Company being the supplier
' number, holding the typed DataSet as written by DataSet.WriteXml. FTP is not served here. The
' Customer* settings belong to the customer side of the exchange, which these calls do not use.
Public Class clsCaterCare

    Public Enum SyncMethod
        None
        LocalFolder
        FTP
    End Enum

    Public Enum FileType
        PurchaseOrderToValtatia = 1
        PurchaseOrderResponse = 2
        CreditRequest = 3
        ProductCatalogue = 4
        Invoice = 5
        CreditNote = 6
    End Enum

    ''' <summary>A folder or a file that is no exchange document.</summary>
    Public Class FileSystemEntry
        Public Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>An exchange document, its parts read back from the file name.</summary>
    Public Class FileSystemFile
        Inherits FileSystemEntry
        Public Property FileType As FileType
        Public Property Company As Integer
        Public Property Identifier As String
        Public Property Length As Long
    End Class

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

    ' The folder of the last listing, like an FTP working folder; until then the local folder itself.
    Private m_strFolder As String

    Private Function LocalFolder() As String
        If SupplierSyncMethod = SyncMethod.FTP Then Throw New NotSupportedException("CaterCare FTP exchange is not available here; use SyncMethod.LocalFolder.")
        If SupplierSyncMethod <> SyncMethod.LocalFolder Then Throw New InvalidOperationException("No CaterCare supplier sync method is set.")
        Return SupplierLocalFolder
    End Function

    Public Function FileSystemListSupplierFiles(strPath As String) As List(Of FileSystemEntry)
        m_strFolder = Path.Combine(LocalFolder(), If(strPath, "").TrimStart("/"c, "\"c))
        Dim lstEntries As New List(Of FileSystemEntry)

        For Each diFolder In New DirectoryInfo(m_strFolder).GetDirectories()
            lstEntries.Add(New FileSystemEntry With {.Name = diFolder.Name})
        Next
        For Each fiFile In New DirectoryInfo(m_strFolder).GetFiles()
            Dim astrParts = Path.GetFileNameWithoutExtension(fiFile.Name).Split({"_"c}, 3)
            Dim intCompany As Integer

            If fiFile.Extension = ".xml" AndAlso astrParts.Length = 3 AndAlso [Enum].IsDefined(GetType(FileType), astrParts(0)) AndAlso Integer.TryParse(astrParts(1), intCompany) Then
                lstEntries.Add(New FileSystemFile With {.Name = fiFile.Name, .FileType = [Enum].Parse(GetType(FileType), astrParts(0)),
                                                        .Company = intCompany, .Identifier = astrParts(2), .Length = fiFile.Length})
            Else
                lstEntries.Add(New FileSystemEntry With {.Name = fiFile.Name})
            End If
        Next
        Return lstEntries
    End Function

    Public Function DownloadPurchaseOrder(strIdentifier As String, lngLength As Long) As dsPurchaseOrder
        Return Download(New dsPurchaseOrder, FileType.PurchaseOrderToValtatia, strIdentifier, lngLength)
    End Function

    Public Function DownloadCreditRequest(strIdentifier As String, lngLength As Long) As dsCreditRequest
        Return Download(New dsCreditRequest, FileType.CreditRequest, strIdentifier, lngLength)
    End Function

    Public Sub UploadPurchaseOrderResponse(dsData As dsPurchaseOrderResponse, strIdentifier As String)
        Upload(dsData, FileType.PurchaseOrderResponse, strIdentifier)
    End Sub

    Public Sub UploadProductCatalogue(dsData As dsProductCatalogue, strIdentifier As String)
        Upload(dsData, FileType.ProductCatalogue, strIdentifier)
    End Sub

    Public Sub UploadInvoice(dsData As dsInvoice, strIdentifier As String)
        Upload(dsData, FileType.Invoice, strIdentifier)
    End Sub

    Public Sub UploadCreditNote(dsData As dsCreditNote, strIdentifier As String)
        Upload(dsData, FileType.CreditNote, strIdentifier)
    End Sub

    Private Function FilePath(ftType As FileType, strIdentifier As String) As String
        Return Path.Combine(If(m_strFolder, LocalFolder()), $"{ftType}_{SupplierNumber}_{strIdentifier}.xml")
    End Function

    ' The length listed must still be the file's, or the file changed since it was listed.
    Private Function Download(Of T As DataSet)(dsData As T, ftType As FileType, strIdentifier As String, lngLength As Long) As T
        Dim fiFile As New FileInfo(FilePath(ftType, strIdentifier))
        If fiFile.Length <> lngLength Then Throw New IOException($"{fiFile.Name} holds {fiFile.Length} bytes, not the {lngLength} listed.")
        dsData.ReadXml(fiFile.FullName, XmlReadMode.IgnoreSchema)
        Return dsData
    End Function

    Private Sub Upload(dsData As DataSet, ftType As FileType, strIdentifier As String)
        dsData.WriteXml(FilePath(ftType, strIdentifier), XmlWriteMode.IgnoreSchema)
    End Sub

End Class
