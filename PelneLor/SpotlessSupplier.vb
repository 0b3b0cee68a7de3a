' Holds one supplier's settings as serializable properties added to SupplierEntry: invoicing stays
' off until EnableInvoice is set, while success, failure and exception emails each default on with
' their own recipient, alongside upload endpoint credentials and supplier identity defaults.
Imports System.Drawing.Design
Imports System.ComponentModel

<Serializable()>
Public Class SpotlessSupplier
    Inherits SupplierEntry

    Public Property EnableInvoice As Boolean = False
    Public Property EmailEnabledInvoicesSuccess As Boolean = True
    Public Property EmailEnabledInvoicesFailure As Boolean = True
    Public Property EmailEnabledInvoicesException As Boolean = True
    Public Property EmailSuccessTo As String = ""
    Public Property EmailFailureTo As String = ""
    Public Property EmailExceptionTo As String = ""
    Public Property InvoiceUploadUri As String = ""
    Public Property InvoiceUploadBasicAuthUsername As String = ""
    Public Property InvoiceUploadBasicAuthPassword As String = ""


    ''' <summary>
    ''' The Editor attribute makes property grids edit this value through ConnectionStringEditor
    ''' instead of a plain text box.
    ''' </summary>
    <Editor(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SMSConnectionString As String = ""
    Public Property SupplierID As String = "0002009913"
    Public Property SupplierName As String = "Sample Foods"
    Public Property SupplierABN As String = "123 456 789 123"
    Public Property SupplierEmail As String = "sales@samplefoods.example"
    Public Property SupplierAxisID As String = "100000040952001"
    ''' <summary>
    ''' Defaults to "test", and no set of allowed values is enforced here.
    ''' </summary>
    Public Property DeploymentMode As String = "test"
    Public Property ClientCertificateFile As String = ""
End Class
