' Holds the settings for an order-import supplier entry: two connection strings edited in a
' property grid through a connection-string editor, two folder paths and an on/off flag.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design

<Serializable> Public Class SMSOrderImportSupplier
    Inherits SupplierEntry

    ''' <summary>
    ''' Sets each property to an empty string or False, so a new entry starts switched off.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.SMSConnectionString = ""
        Me.IXRORIOConnectionString = ""
        Me.MonitorFolder = ""
        Me.CompleteFolder = ""
        Me.Enable = False
    End Sub

    <EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SMSConnectionString As String
    <EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property IXRORIOConnectionString As String

    Public Property MonitorFolder As String
    Public Property CompleteFolder As String

    Public Property Enable As Boolean

End Class
