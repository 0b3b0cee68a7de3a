' Holds the application's persisted configuration and reads and writes it as XML. The class covers
' email transport, per-store task lists, logging, reporting schedules and certificate overrides.
' LoadSettings first migrates a settings.xml found beside the executable into the shared data
' folder, then deserializes whichever copy exists. SaveSettings serializes into a uniquely named
' sibling file and then moves it over the target, retrying until a deadline.
' ShopifyPickingSupplier is one entry type held in the ShopifyPickingSuppliers list; its runtime
' auth data is kept out of the XML.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Security.Policy
Imports System.Xml.Serialization
Imports Valtatia
Imports Valtatia.Logging
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp

''' <summary>
''' The root XML element is named Settings. Browsable(False) hides a property from the property
''' grid, and Category groups the visible ones. Both affect only the editing UI, not what gets
''' serialized.
''' </summary>
<Serializable()>
<XmlType("Settings")>
Public Class clsSettings
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor. Every default comes from the
    ''' property initializers, so any element missing from the file keeps its initializer value
    ''' after loading.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The email settings are hidden from the grid. The defaults are port 587 with STARTTLS and
    ''' plaintext SMTP auth.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property EmailAuthMethod As SmtpAuthMethod = SmtpAuthMethod.Plaintext
    <System.ComponentModel.Browsable(False)>
    Public Property EmailServer As String = String.Empty
    <System.ComponentModel.Browsable(False)>
    Public Property EmailPort As Integer = 587
    <System.ComponentModel.Browsable(False)>
    Public Property EmailEncryption As EncryptionMethod = EncryptionMethod.STARTTLS
    <System.ComponentModel.Browsable(False)>
    Public Property EmailUsername As String = String.Empty
    <System.ComponentModel.Browsable(False)>
    Public Property EmailPassword As String = String.Empty
    <System.ComponentModel.Browsable(False)>
    Public Property EmailSender As String = String.Empty
    <System.ComponentModel.Browsable(False)>
    Public Property EmailBypassSslErrors As Boolean = False

    ''' <summary>
    ''' These collections are read-only properties created empty, so they are never Nothing.
    ''' XmlSerializer fills a get-only collection by adding items to the existing instance, and the
    ''' wrapper and item element names set here must match the saved file.
    ''' </summary>
    <XmlArray("CaterCareSuppliers")>
    <XmlArrayItem("CaterCareSupplier")>
    <System.ComponentModel.Category("Tasks")>
    Public ReadOnly Property CaterCareSuppliers As New List(Of CaterCareSupplier)

    <XmlArray("SpotlessSuppliers")>
    <XmlArrayItem("SpotlessSupplier")>
    <System.ComponentModel.Category("Tasks")>
    Public ReadOnly Property SpotlessSuppliers As New List(Of SpotlessSupplier)

    <XmlArray("SMSWebSuppliers")>
    <XmlArrayItem("SMSWebSupplier")>
    <System.ComponentModel.Category("Tasks")>
    <Editor(GetType(DescriptiveCollectionEditor), GetType(UITypeEditor))>
    Public ReadOnly Property SMSWebSuppliers As New List(Of SMSWebSupplier)

    <XmlArray("SMSOrderImports")>
    <XmlArrayItem("SMSOrderImport")>
    <System.ComponentModel.Category("Tasks")>
    Public ReadOnly Property SMSOrderImports As New List(Of SMSOrderImportSupplier)

    <XmlArray("ShopifyStores")>
    <XmlArrayItem("ShopifyStore")>
    <System.ComponentModel.Category("Tasks")>
    <Editor(GetType(DescriptiveCollectionEditor), GetType(UITypeEditor))>
    Public ReadOnly Property ShopifyStores As New List(Of ShopifySupplier)

    <XmlArray("ShopifyPickingSuppliers")>
    <XmlArrayItem("ShopifyPickingSupplier")>
    <System.ComponentModel.Category("Tasks")>
    Public ReadOnly Property ShopifyPickingSuppliers As New List(Of ShopifyPickingSupplier)


    <XmlArray("WooCommerceStores")>
    <XmlArrayItem("WooCommerceStore")>
    <System.ComponentModel.Category("Tasks")>
    <Editor(GetType(DescriptiveCollectionEditor), GetType(UITypeEditor))>
    Public ReadOnly Property WooCommerceStores As New List(Of WooCommerceSupplier)


    ''' <summary>
    ''' By default only exceptions are logged: LogExceptions is True and LogLevel is Exception,
    ''' while the trace and info flags start False.
    ''' </summary>
    <System.ComponentModel.Category("Logging")> Public Property LogTrace As Boolean = False
    <System.ComponentModel.Category("Logging")> Public Property LogInfo As Boolean = False
    <System.ComponentModel.Category("Logging")> Public Property LogExceptions As Boolean = True
    <System.ComponentModel.Category("Logging")> Public Property LogLevel As LogLevel = LogLevel.Exception

    <System.ComponentModel.Category("Logging")> Public Property EnableAppInsightsLogging As Boolean = False
    <System.ComponentModel.Category("Logging")> Public Property AppInsightsConnectionStringDev As String = "InstrumentationKey=YOUR_DEV_INSTRUMENTATION_KEY;IngestionEndpoint=https://southeastasia-1.in.applicationinsights.azure.com/;LiveEndpoint=https://southeastasia.livediagnostics.monitor.azure.com/"
    <System.ComponentModel.Category("Logging")> Public Property AppInsightsConnectionStringProd As String = "InstrumentationKey=YOUR_PROD_INSTRUMENTATION_KEY;IngestionEndpoint=https://southeastasia-1.in.applicationinsights.azure.com/;LiveEndpoint=https://southeastasia.livediagnostics.monitor.azure.com/"

    <System.ComponentModel.Category("Spotless Reporting")> Public Property SpotlessOrdersReportEnable As Boolean = False
    ''' <summary>
    ''' Times are stored as plain strings, each one in its own Time element. Nothing in this class
    ''' parses or validates their format.
    ''' </summary>
    <XmlArrayItem("Time")>
    <System.ComponentModel.Category("Spotless Reporting")> Public ReadOnly Property SpotlessOrdersReportTimes As New List(Of String)
    <System.ComponentModel.Category("Spotless Reporting")> Public Property SpotlessOrdersReportEmailTo As String = ""
    <Editor(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    <System.ComponentModel.Category("Spotless Reporting")> Public Property SpotlessOrdersReportConnectionString As String = ""

    <XmlArrayItem("Time")>
    <Editor(GetType(StringListEditor), GetType(UITypeEditor))>
    <System.ComponentModel.Category("Import")> Public ReadOnly Property ImportTimes As New List(Of String)

    ''' <summary>
    ''' This list is written as an SSLCertificates element holding Thumbprint items, and it is
    ''' edited through SslThumbprintEditor.
    ''' </summary>
    <XmlArray("SSLCertificates")>
    <XmlArrayItem("Thumbprint")>
    <Editor(GetType(SslThumbprintEditor), GetType(UITypeEditor))>
    <System.ComponentModel.Category("Security")> Public ReadOnly Property SSLCertificateAcceptOverrides As New List(Of SslThumbprint)

    ''' <summary>
    ''' This property exists only to read older files that have an EmailUseSsl element. On load,
    ''' True maps to STARTTLS and False maps to None, overwriting EmailEncryption. Because of that,
    ''' the order of elements in the file decides which value wins if both are present.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <XmlElement("EmailUseSsl")>
    <System.ComponentModel.Browsable(False)>
    Public Property Proxy_EmailUseSsl As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            EmailEncryption = If(value, EncryptionMethod.STARTTLS, EncryptionMethod.None)
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer checks a ShouldSerialize method named after the property. Returning False here
    ''' means EmailUseSsl is never written back, so saved files carry only EmailEncryption.
    ''' </summary>
    Public Function ShouldSerializeProxy_EmailUseSsl() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' This overload saves to the shared settings file under common application data.
    ''' </summary>
    Public Sub SaveSettings()
        SaveSettings(SettingsFile)
    End Sub

    ''' <summary>
    ''' The temporary file is the full target path with a GUID appended, for example settings.xml
    ''' followed by the GUID text. That places it in the same directory, so the final move is a
    ''' rename rather than a copy between volumes.
    ''' </summary>
    Public Sub SaveSettings(strPath As String)
        ' This random generator only supplies jitter for the retry delay below.
        Dim Rand As New Random
        Dim strRandomFile As String = Guid.NewGuid.ToString
        Dim strTempFile As String = strPath & strRandomFile

        Dim FileToSave As New System.IO.FileInfo(strTempFile)

        If Not FileToSave.Directory.Exists Then
            FileToSave.Directory.Create()
        End If

        ' FileMode.Create truncates an existing file. The GUID name makes a collision unlikely in
        ' any case.
        Using FS As New IO.FileStream(FileToSave.FullName, IO.FileMode.Create)
            Dim Ser As New XmlSerializer(GetType(clsSettings))
            Ser.Serialize(FS, Me)
            FS.Flush()
            FS.Close()
        End Using

        ' The replace is retried until two minutes from now, absorbing transient failures such as
        ' the target being held open by a reader.
        Dim tsTimeout As Date = Date.Now.AddMinutes(2)

        Do
            Try
                ' The True argument overwrites an existing settings file. Exit Do runs only after
                ' a successful move.
                FileIO.FileSystem.MoveFile(strTempFile, strPath,
            True)

                Exit Do

            Catch ex As Exception
                ' Once the deadline passes, the last failure is rethrown wrapped in a new
                ' exception.
                If Date.Now > tsTimeout Then
                    Throw New Exception("Exceeded file write timeout", ex)
                Else
                    ' Random.Next excludes its upper bound, so each wait is 200 to 999 ms. The
                    ' randomness spreads out retries from concurrent savers.
                    Threading.Thread.Sleep(Rand.Next(200, 1000))
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The old location is the executable's folder and the new one is under common application
    ''' data. If both hold a file, the old one is deleted; if only the old one exists, it is moved
    ''' to the new location.
    ''' </summary>
    Public Shared Function LoadSettings() As clsSettings
        Dim strPath As String = SettingsFileOld
        Dim strNewPath As String = SettingsFile

        ' Migration failures are swallowed, so a file that could not be moved is still found by
        ' the fallback below.
        Try
            If System.IO.File.Exists(strPath) Then
                If System.IO.File.Exists(strNewPath) Then
                    'settings.xml is in both directories, delete the old settings.xml
                    System.IO.File.Delete(strPath)
                Else
                    'settings.xml is not in the new directory, move it over
                    System.IO.File.Move(strPath, strNewPath)
                End If
            End If
        Catch ex As Exception

        End Try


        ' The new path is preferred, then the old path. If neither exists, FileNotFoundException
        ' is thrown.
        If System.IO.File.Exists(strNewPath) Then
            Return LoadSettings(strNewPath)
        ElseIf System.IO.File.Exists(strPath) Then
            Return LoadSettings(strPath)
        Else
            Throw New IO.FileNotFoundException("Settings file not found.")
        End If
    End Function

    ''' <summary>
    ''' This creates the containing directory even though it only reads. A missing file raises
    ''' FileNotFoundException rather than returning defaults.
    ''' </summary>
    Public Shared Function LoadSettings(strPath As String) As clsSettings
        Dim settingsFileInfo As New System.IO.FileInfo(strPath)

        If Not settingsFileInfo.Directory.Exists Then
            settingsFileInfo.Directory.Create()
        End If

        If settingsFileInfo.Exists Then
            ' The file is opened read-only, and other processes may only open it for reading while
            ' it is held.
            Using settingsStream As New IO.FileStream(settingsFileInfo.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim ser As New XmlSerializer(GetType(clsSettings))
                Dim settings As clsSettings = CType(ser.Deserialize(settingsStream), clsSettings)
                settingsStream.Close()
                Return settings
            End Using
        Else
            Throw New IO.FileNotFoundException("Settings file not found.")
        End If
    End Function

    Public Shared ReadOnly Property SettingsPath As String
        Get
            ' The settings folder is two levels below the machine-wide CommonApplicationData
            ' folder, so it is shared by all users.
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia Pty Ltd", "PelneLor")
        End Get
    End Property


    Public Shared ReadOnly Property SettingsPathOld As String
        Get
            ' The old settings folder is the directory containing the executing assembly.
            Return System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        End Get
    End Property

    Public Shared ReadOnly Property LoggingPath As String
        Get
            ' Logs go in a Logs subfolder of the same tree that SettingsPath uses.
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia Pty Ltd", "PelneLor", "Logs")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(SettingsPath, "settings.xml")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFileOld As String
        Get
            Return IO.Path.Combine(SettingsPathOld, "settings.xml")
        End Get
    End Property

End Class

''' <summary>
''' One Shopify picking configuration, stored as a ShopifyPickingSupplier item in clsSettings. Its
''' base SupplierEntry members are serialized along with these.
''' </summary>
<Serializable> Public Class ShopifyPickingSupplier
    Inherits SupplierEntry

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The Shopify credentials and their auth method are stored in plain text in settings.xml, just
    ''' like the email password.
    ''' </summary>
    <System.ComponentModel.Category("Shopify API")>
    <Description("The Shopify API URL to use")>
    Public Property ApiUrl As String = String.Empty
    <System.ComponentModel.Category("Shopify API")>
    <Description("The Shopify API key to use")>
    Public Property ApiKey As String = String.Empty
    <System.ComponentModel.Category("Shopify API")>
    <Description("The Shopify API password to use")>
    Public Property ApiPassword As String = String.Empty
    <System.ComponentModel.Category("Shopify API")>
    <Description("The Shopify API access token to use")>
    Public Property ApiAccessToken As String = String.Empty
    <System.ComponentModel.Category("Shopify API")>
    <Description("The Shopify API authorization method to use")>
    Public Property ApiAuthMethod As Shopify.AuthorizationMethod = Shopify.AuthorizationMethod.API
    <System.ComponentModel.Category("Database")>
    <Editor(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property IXRORIOConnectionString As String = String.Empty

    ''' <summary>
    ''' Each feature starts disabled, so a newly added entry does nothing until it is switched on.
    ''' </summary>
    <System.ComponentModel.Category("Features")> Public Property EnableOrderDownload As Boolean = False
    <System.ComponentModel.Category("Features")> Public Property EnableOrderFulfillment As Boolean = False
    <System.ComponentModel.Category("Features")>
    <Description("When True, authorized payments made on the order will be collected. The amount collected will be wither ")>
    Public Property EnablePaymentCapture As Boolean = False
    <System.ComponentModel.Category("Features")>
    <Description("When True, order will be closed on Shopify when picking is complete.")>
    Public Property EnableOrderClose As Boolean = False
    <System.ComponentModel.Category("Features")>
    <Description("When True, Shopify will e-mail the customer to notify them their order has been fulfilled.")>
    Public Property OrderFulfillmentNotifyCustomer As Boolean = False

    ''' <summary>
    ''' Unlike the lists in clsSettings, this property is settable. It starts as an empty list.
    ''' </summary>
    <System.ComponentModel.Category("Shopify Settings")> Public Property EnabledShippingCodes As New List(Of String)

    ''' <summary>
    ''' LastOrderID starts at 0 and, being in the Internal category, is persisted with every save.
    ''' </summary>
    <System.ComponentModel.Category("Internal")> Public Property LastOrderID As Long = 0

    <System.ComponentModel.Category("Logic")>
    <Description("When True, orders will be checked for a pre-existing tag. If the tag is found, the order is not downloaded. When an order is imported, the order will have the tag added to it. LastOrderID will NOT be updated when this is enabled.")>
    Public Property DownloadedOrderTagEnable As Boolean = False
    <System.ComponentModel.Category("Logic")>
    <Description("The tag to add to orders to indicate they have been downloaded.")>
    Public Property DownloadedOrderTag As String = "Order Picking Downloaded"

    ''' <summary>
    ''' XmlIgnore keeps this out of the file, so it is Nothing after every load and has to be
    ''' assigned at runtime.
    ''' </summary>
    <XmlIgnore>
    Public Property ShopifyAuthData As Shopify.ShopifyAuthData

End Class
