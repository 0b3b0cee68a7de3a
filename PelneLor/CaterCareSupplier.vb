' Holds one supplier's settings for exchanging data with a CaterCare service: email recipients and
' per-document email switches, customer-side and supplier-side file sync options, database
' connection strings, catalogue and purchase-order values, and switches for which document kinds
' are enabled. Every setting is a private field with a default, exposed through a property whose
' getter and setter just read and write that field. SetApiOptions is the one method with logic. It
' pushes the customer and supplier sync values onto a clsCaterCare instance, so those values must
' be set before it is called.
Imports CaterCareInterface.clsCaterCare
Imports System.ServiceProcess
Imports System.ComponentModel

''' <summary>
''' The Serializable attribute makes formatters that honour it store the private fields, not the
''' properties, together with the fields inherited from SupplierEntry. Renaming or retyping a field
''' therefore changes the stored form of saved settings.
''' </summary>
<Serializable()> _
Public Class CaterCareSupplier
    Inherits SupplierEntry
    ''' <summary>
    ''' The three recipient strings start empty, and nothing in this class checks their format. They
    ''' are grouped by outcome (success, failure, exception), while the Boolean flags below switch
    ''' each outcome on or off per document kind.
    ''' </summary>
    Private _CaterCareEmailSuccessTo As String = ""
    Private _CaterCareEmailFailureTo As String = ""
    Private _CaterCareEmailExceptionTo As String = ""
    ''' <summary>
    ''' All email switches default to True. A new instance therefore has every outcome for every
    ''' document kind switched on until a caller turns some off.
    ''' </summary>
    Private _CaterCareEmailEnabledPurchaseOrdersSuccess As Boolean = True
    Private _CaterCareEmailEnabledPurchaseOrdersFailure As Boolean = True
    Private _CaterCareEmailEnabledPurchaseOrdersException As Boolean = True

    ''' <summary>
    ''' Credit requests use the same three outcomes as purchase orders.
    ''' </summary>
    Private _CaterCareEmailEnabledCreditRequestsSuccess As Boolean = True
    Private _CaterCareEmailEnabledCreditRequestsFailure As Boolean = True
    Private _CaterCareEmailEnabledCreditRequestsException As Boolean = True

    ''' <summary>
    ''' The catalogue has only two switches, success and exception. Unlike the other document kinds,
    ''' it has no failure switch here.
    ''' </summary>
    Private _CaterCareEmailEnabledCatalogueSuccess As Boolean = True
    Private _CaterCareEmailEnabledCatalogueException As Boolean = True

    ''' <summary>
    ''' Credit notes and invoices each repeat the full success, failure and exception trio.
    ''' </summary>
    Private _CaterCareEmailEnabledCreditNotesSuccess As Boolean = True
    Private _CaterCareEmailEnabledCreditNotesFailure As Boolean = True
    Private _CaterCareEmailEnabledCreditNotesException As Boolean = True

    Private _CaterCareEmailEnabledInvoicesSuccess As Boolean = True
    Private _CaterCareEmailEnabledInvoicesFailure As Boolean = True
    Private _CaterCareEmailEnabledInvoicesException As Boolean = True

    ''' <summary>
    ''' Customer-side sync defaults to SyncMethod.None. The folder and FTP fields that follow hold
    ''' values for the customer side, and SetApiOptions copies each of them onto the API object
    ''' whatever sync method is chosen.
    ''' </summary>
    Private _CaterCareCustomerSyncMethod As SyncMethod = SyncMethod.None

    Private _CaterCareCustomerLocalFolder As String = String.Empty
    Private _CaterCareCustomerFTPHost As String = String.Empty
    ''' <summary>
    ''' Port 21 is the standard FTP control port. Any other integer, including zero or a negative
    ''' number, is stored unchanged by the property setter.
    ''' </summary>
    Private _CaterCareCustomerFTPPort As Integer = 21
    Private _CaterCareCustomerFTPUser As String = String.Empty
    Private _CaterCareCustomerFTPPass As String = String.Empty

    ''' <summary>
    ''' The supplier side mirrors the customer side field for field. It adds an FTP path and a
    ''' supplier number, and also starts at SyncMethod.None.
    ''' </summary>
    Private _CaterCareSupplierSyncMethod As SyncMethod = SyncMethod.None

    Private _CaterCareSupplierLocalFolder As String = String.Empty
    Private _CaterCareSupplierFTPHost As String = String.Empty
    Private _CaterCareSupplierFTPPort As Integer = 21
    Private _CaterCareSupplierFTPUser As String = String.Empty
    Private _CaterCareSupplierFTPPass As String = String.Empty
    ''' <summary>
    ''' The supplier FTP path has no customer-side counterpart. It is also not among the values that
    ''' SetApiOptions copies.
    ''' </summary>
    Private _CaterCareSupplierFTPPath As String = String.Empty
    ''' <summary>
    ''' SetApiOptions hands this number to the API object as SupplierNumber. It defaults to 0.
    ''' </summary>
    Private _CaterCareSupplierNumber As Integer = 0

    ''' <summary>
    ''' Both connection strings start empty. Their properties carry an Editor attribute so that a
    ''' designer or property grid can edit them.
    ''' </summary>
    Private _CaterCareIXRORIOConnectionString As String = ""
    Private _CaterCareSMSConnectionString As String = ""
    ''' <summary>
    ''' The tax rate is held as a whole-number percent, so the default of 10 means ten percent. A
    ''' rate such as 12.5 cannot be stored in this field.
    ''' </summary>
    Private _CaterCareTaxPercentage As Integer = 10
    ''' <summary>
    ''' Defaults to 3. The setter accepts any integer, including zero or negative values.
    ''' </summary>
    Private _CaterCarePurchaseOrderResponseTries As Integer = 3
    ''' <summary>
    ''' Starts at 0 and, like every field here, changes only through its property setter.
    ''' </summary>
    Private _CaterCareCatalogueLastUploadID As Integer = 0
    ''' <summary>
    ''' Defaults to 19. The setter stores any integer given.
    ''' </summary>
    Private _CaterCareCataloguePriceLevel As Integer = 19
    Private _CaterCareCatalogueBrand As String = String.Empty
    ''' <summary>
    ''' Unlike the other numeric fields, this one starts below zero, at -1.
    ''' </summary>
    Private _CaterCarePurchaseOrderLastFileNum As Integer = -1
    ''' <summary>
    ''' Defaults to 1.
    ''' </summary>
    Private _CaterCarePurchaseOrderEmployeeID As Integer = 1
    Private _CaterCareWeightBasedItemType As String = "" 'ItemType to bo used as for weight based products in IXRORIO
    Private _CaterCareQuantityBasedItemType As String = "" 'ItemType to bo used as for quantity based products in IXRORIO
    ''' <summary>
    ''' Unlike the other strings, this one starts with a value rather than empty.
    ''' </summary>
    Private _CaterCareCompanyGroupName As String = "CATERCARE"

    ''' <summary>
    ''' Of the five document kinds, only purchase orders and credit notes are enabled by default.
    ''' Catalogue, invoice and credit request start disabled.
    ''' </summary>
    Private _CaterCareEnableCatalogue As Boolean = False
    Private _CaterCareEnablePurchaseOrder As Boolean = True
    Private _CaterCareEnableInvoice As Boolean = False
    Private _CaterCareEnableCreditRequest As Boolean = False
    Private _CaterCareEnableCreditNote As Boolean = True

    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private _ApproveImportedOrders As Boolean = False

    ''' <summary>
    ''' This property and all that follow are plain pass-throughs. The getter returns the backing
    ''' field and the setter stores the value without checking or converting it, so setting a
    ''' property and reading the field always give the same value.
    ''' </summary>
    Public Property CaterCareEmailSuccessTo() As String
        Get
            Return _CaterCareEmailSuccessTo
        End Get
        Set(ByVal value As String)
            _CaterCareEmailSuccessTo = value
        End Set
    End Property

    Public Property CaterCareEmailFailureTo() As String
        Get
            Return _CaterCareEmailFailureTo
        End Get
        Set(ByVal value As String)
            _CaterCareEmailFailureTo = value
        End Set
    End Property

    Public Property CaterCareEmailExceptionTo() As String
        Get
            Return _CaterCareEmailExceptionTo
        End Get
        Set(ByVal value As String)
            _CaterCareEmailExceptionTo = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledPurchaseOrdersSuccess() As Boolean
        Get
            Return _CaterCareEmailEnabledPurchaseOrdersSuccess
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledPurchaseOrdersSuccess = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledPurchaseOrdersFailure() As Boolean
        Get
            Return _CaterCareEmailEnabledPurchaseOrdersFailure
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledPurchaseOrdersFailure = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledPurchaseOrdersException() As Boolean
        Get
            Return _CaterCareEmailEnabledPurchaseOrdersException
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledPurchaseOrdersException = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditRequestsSuccess() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditRequestsSuccess
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditRequestsSuccess = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditRequestsFailure() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditRequestsFailure
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditRequestsFailure = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditRequestsException() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditRequestsException
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditRequestsException = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCatalogueSuccess() As Boolean
        Get
            Return _CaterCareEmailEnabledCatalogueSuccess
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCatalogueSuccess = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCatalogueException() As Boolean
        Get
            Return _CaterCareEmailEnabledCatalogueException
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCatalogueException = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditNotesSuccess() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditNotesSuccess
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditNotesSuccess = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditNotesFailure() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditNotesFailure
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditNotesFailure = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledCreditNotesException() As Boolean
        Get
            Return _CaterCareEmailEnabledCreditNotesException
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledCreditNotesException = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledInvoicesSuccess() As Boolean
        Get
            Return _CaterCareEmailEnabledInvoicesSuccess
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledInvoicesSuccess = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledInvoicesFailure() As Boolean
        Get
            Return _CaterCareEmailEnabledInvoicesFailure
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledInvoicesFailure = value
        End Set
    End Property

    Public Property CaterCareEmailEnabledInvoicesException() As Boolean
        Get
            Return _CaterCareEmailEnabledInvoicesException
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEmailEnabledInvoicesException = value
        End Set
    End Property

    ''' <summary>
    ''' The type is the SyncMethod enumeration. This is the same type that SetApiOptions assigns to
    ''' the API object's CustomerSyncMethod.
    ''' </summary>
    Public Property CaterCareCustomerSyncMethod() As SyncMethod
        Get
            Return _CaterCareCustomerSyncMethod
        End Get
        Set(ByVal value As SyncMethod)
            _CaterCareCustomerSyncMethod = value
        End Set
    End Property

    Public Property CaterCareCustomerLocalFolder() As String
        Get
            Return _CaterCareCustomerLocalFolder
        End Get
        Set(ByVal value As String)
            _CaterCareCustomerLocalFolder = value
        End Set
    End Property

    Public Property CaterCareCustomerFTPHost() As String
        Get
            Return _CaterCareCustomerFTPHost
        End Get
        Set(ByVal value As String)
            _CaterCareCustomerFTPHost = value
        End Set
    End Property

    Public Property CaterCareCustomerFTPPort() As Integer
        Get
            Return _CaterCareCustomerFTPPort
        End Get
        Set(ByVal value As Integer)
            _CaterCareCustomerFTPPort = value
        End Set
    End Property

    Public Property CaterCareCustomerFTPUser() As String
        Get
            Return _CaterCareCustomerFTPUser
        End Get
        Set(ByVal value As String)
            _CaterCareCustomerFTPUser = value
        End Set
    End Property

    ''' <summary>
    ''' The FTP password is held and returned as an ordinary string, like every other text setting
    ''' in this class.
    ''' </summary>
    Public Property CaterCareCustomerFTPPass() As String
        Get
            Return _CaterCareCustomerFTPPass
        End Get
        Set(ByVal value As String)
            _CaterCareCustomerFTPPass = value
        End Set
    End Property

    Public Property CaterCareSupplierSyncMethod() As SyncMethod
        Get
            Return _CaterCareSupplierSyncMethod
        End Get
        Set(ByVal value As SyncMethod)
            _CaterCareSupplierSyncMethod = value
        End Set
    End Property

    Public Property CaterCareSupplierLocalFolder() As String
        Get
            Return _CaterCareSupplierLocalFolder
        End Get
        Set(ByVal value As String)
            _CaterCareSupplierLocalFolder = value
        End Set
    End Property

    Public Property CaterCareSupplierFTPHost() As String
        Get
            Return _CaterCareSupplierFTPHost
        End Get
        Set(ByVal value As String)
            _CaterCareSupplierFTPHost = value
        End Set
    End Property

    Public Property CaterCareSupplierFTPPort() As Integer
        Get
            Return _CaterCareSupplierFTPPort
        End Get
        Set(ByVal value As Integer)
            _CaterCareSupplierFTPPort = value
        End Set
    End Property

    Public Property CaterCareSupplierFTPUser() As String
        Get
            Return _CaterCareSupplierFTPUser
        End Get
        Set(ByVal value As String)
            _CaterCareSupplierFTPUser = value
        End Set
    End Property

    ''' <summary>
    ''' SetApiOptions passes the supplier-side password on to the API object exactly as stored here.
    ''' </summary>
    Public Property CaterCareSupplierFTPPass() As String
        Get
            Return _CaterCareSupplierFTPPass
        End Get
        Set(ByVal value As String)
            _CaterCareSupplierFTPPass = value
        End Set
    End Property

    Public Property CaterCareSupplierFTPPath() As String
        Get
            Return _CaterCareSupplierFTPPath
        End Get
        Set(ByVal value As String)
            _CaterCareSupplierFTPPath = value
        End Set
    End Property

    Public Property CaterCareSupplierNumber() As Integer
        Get
            Return _CaterCareSupplierNumber
        End Get
        Set(ByVal value As Integer)
            _CaterCareSupplierNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The EditorAttribute from System.ComponentModel tells a designer or property grid to edit
    ''' this value with ConnectionStringEditor, a UITypeEditor, instead of a plain text box. The
    ''' attribute has no effect when code sets the property directly.
    ''' </summary>
    <Editor(GetType(ConnectionStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property CaterCareIXRORIOConnectionString() As String
        Get
            Return _CaterCareIXRORIOConnectionString
        End Get
        Set(ByVal value As String)
            _CaterCareIXRORIOConnectionString = value
        End Set
    End Property

    <Editor(GetType(ConnectionStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property CaterCareSMSConnectionString() As String
        Get
            Return _CaterCareSMSConnectionString
        End Get
        Set(ByVal value As String)
            _CaterCareSMSConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' The value is returned as an Integer percent. With the default, a caller reads 10, not 0.1.
    ''' </summary>
    Public Property CaterCareTaxPercentage() As Integer
        Get
            Return _CaterCareTaxPercentage
        End Get
        Set(ByVal value As Integer)
            _CaterCareTaxPercentage = value
        End Set
    End Property

    Public Property CaterCarePurchaseOrderResponseTries() As Integer
        Get
            Return _CaterCarePurchaseOrderResponseTries
        End Get
        Set(ByVal value As Integer)
            _CaterCarePurchaseOrderResponseTries = value
        End Set
    End Property

    Public Property CaterCareCatalogueLastUploadID() As Integer
        Get
            Return _CaterCareCatalogueLastUploadID
        End Get
        Set(ByVal value As Integer)
            _CaterCareCatalogueLastUploadID = value
        End Set
    End Property

    Public Property CaterCareCataloguePriceLevel() As Integer
        Get
            Return _CaterCareCataloguePriceLevel
        End Get
        Set(ByVal value As Integer)
            _CaterCareCataloguePriceLevel = value
        End Set
    End Property

    Public Property CaterCareCatalogueBrand() As String
        Get
            Return _CaterCareCatalogueBrand
        End Get
        Set(ByVal value As String)
            _CaterCareCatalogueBrand = value
        End Set
    End Property

    ''' <summary>
    ''' With the default, this returns -1 until a caller sets another value.
    ''' </summary>
    Public Property CaterCarePurchaseOrderLastFileNum() As Integer
        Get
            Return _CaterCarePurchaseOrderLastFileNum
        End Get
        Set(ByVal value As Integer)
            _CaterCarePurchaseOrderLastFileNum = value
        End Set
    End Property

    Public Property CaterCarePurchaseOrderEmployeeID() As Integer
        Get
            Return _CaterCarePurchaseOrderEmployeeID
        End Get
        Set(ByVal value As Integer)
            _CaterCarePurchaseOrderEmployeeID = value
        End Set
    End Property

    Public Property CaterCareWeightBasedItemType() As String
        Get
            Return _CaterCareWeightBasedItemType
        End Get
        Set(ByVal value As String)
            _CaterCareWeightBasedItemType = value
        End Set
    End Property

    Public Property CaterCareQuantityBasedItemType() As String
        Get
            Return _CaterCareQuantityBasedItemType
        End Get
        Set(ByVal value As String)
            _CaterCareQuantityBasedItemType = value
        End Set
    End Property

    Public Property CaterCareCompanyGroupName() As String
        Get
            Return _CaterCareCompanyGroupName
        End Get
        Set(ByVal value As String)
            _CaterCareCompanyGroupName = value
        End Set
    End Property

    Public Property CaterCareEnableCatalogue() As Boolean
        Get
            Return _CaterCareEnableCatalogue
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEnableCatalogue = value
        End Set
    End Property

    Public Property CaterCareEnablePurchaseOrder() As Boolean
        Get
            Return _CaterCareEnablePurchaseOrder
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEnablePurchaseOrder = value
        End Set
    End Property

    Public Property CaterCareEnableInvoice() As Boolean
        Get
            Return _CaterCareEnableInvoice
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEnableInvoice = value
        End Set
    End Property

    Public Property CaterCareEnableCreditRequest() As Boolean
        Get
            Return _CaterCareEnableCreditRequest
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEnableCreditRequest = value
        End Set
    End Property

    Public Property CaterCareEnableCreditNote() As Boolean
        Get
            Return _CaterCareEnableCreditNote
        End Get
        Set(ByVal value As Boolean)
            _CaterCareEnableCreditNote = value
        End Set
    End Property

    Public Property ApproveImportedOrders() As Boolean
        Get
            Return _ApproveImportedOrders
        End Get
        Set(ByVal value As Boolean)
            _ApproveImportedOrders = value
        End Set
    End Property

    ''' <summary>
    ''' Copies thirteen settings onto the given clsCaterCare instance: six for the customer side and
    ''' seven for the supplier side. Each value is read through its property, which returns the
    ''' backing field unchanged. The email settings, document switches, connection strings,
    ''' catalogue values and supplier FTP path are not set by this method. Being Friend, it can be
    ''' called only from within this assembly. Any setting changed on this object after the call
    ''' reaches the API object only if this method runs again.
    ''' </summary>
    Friend Sub SetApiOptions(ByVal ccAPI As clsCaterCare)
        ' The customer-side block copies the sync method, local folder and FTP host, port, user
        ' and password, in that order.
        ccAPI.CustomerSyncMethod = CaterCareCustomerSyncMethod
        ccAPI.CustomerLocalFolder = CaterCareCustomerLocalFolder
        ccAPI.CustomerFTPHost = CaterCareCustomerFTPHost
        ccAPI.CustomerFTPPort = CaterCareCustomerFTPPort
        ccAPI.CustomerFTPUser = CaterCareCustomerFTPUser
        ccAPI.CustomerFTPPass = CaterCareCustomerFTPPass

        ' The supplier-side block copies the same six kinds of values as the customer side.
        ccAPI.SupplierSyncMethod = CaterCareSupplierSyncMethod
        ccAPI.SupplierLocalFolder = CaterCareSupplierLocalFolder
        ccAPI.SupplierFTPHost = CaterCareSupplierFTPHost
        ccAPI.SupplierFTPPort = CaterCareSupplierFTPPort
        ccAPI.SupplierFTPUser = CaterCareSupplierFTPUser
        ccAPI.SupplierFTPPass = CaterCareSupplierFTPPass
        ' The supplier number is the only value copied that has no customer-side counterpart.
        ccAPI.SupplierNumber = CaterCareSupplierNumber
    End Sub

End Class
