' Holds a reusable order template: an ID, an optional company, a name, instructions, notes, a PO
' number and a collection of template items. Each setter goes through the inherited SetValue with
' its property name, and the string setters first replace Nothing with an empty string. The item
' collection is created with the template as its owner. Through WithEvents, any AddingNew or
' ListChanged event from that collection marks the template dirty.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class Supplier_OrderTemplate
    Inherits BaseDataClass

#Region " Private Fields "

    Private WithEvents m_sdsOrderTemplateItems As New SMSDataSource(Of Supplier_OrderTemplateItem)(Me)
    ''' <summary>
    ''' Starts at -1, so a template that has never been given an ID reports -1 rather than 0.
    ''' </summary>
    Dim m_intOrderTemplateID As Integer = -1
    ''' <summary>
    ''' Nullable so a template can have no company. It starts as Nothing, and Nothing is passed to
    ''' SetValue unchanged rather than being coalesced like the strings.
    ''' </summary>
    Dim m_intCompanyID As Integer? = Nothing
    Dim m_strName As String = String.Empty
    Dim m_strInstructions As String = String.Empty
    Dim m_strNotes As String = String.Empty
    Dim m_strPONumber As String = String.Empty

#End Region

#Region " Public Properties "

    Public Property OrderTemplateID() As Integer
        Get
            Return m_intOrderTemplateID
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(m_intOrderTemplateID, value, "OrderTemplateID")
        End Set
    End Property

    Public Property CompanyID() As Integer?
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer?)
            Me.SetValue(m_intCompanyID, value, "CompanyID")
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strName, If(value, String.Empty), "Name")
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Return m_strInstructions
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strInstructions, If(value, String.Empty), "Instructions")
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strNotes, If(value, String.Empty), "Notes")
        End Set
    End Property

    Public Property PONumber() As String
        Get
            Return m_strPONumber
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strPONumber, If(value, String.Empty), "PONumber")
        End Set
    End Property

    Public ReadOnly Property OrderTemplateItems() As SMSDataSource(Of Supplier_OrderTemplateItem)
        Get
            Return m_sdsOrderTemplateItems
        End Get
    End Property

#End Region

#Region " SMSDataSource<Supplier_OrderTemplateItem> Events "

    ''' <summary>
    ''' Both handlers ignore their arguments, so adding an item or any change to the item list marks
    ''' the template dirty, even though none of the template's own setters ran.
    ''' </summary>
    Private Sub m_sdsOrderTemplateItems_AddingNew( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.AddingNewEventArgs) _
        Handles m_sdsOrderTemplateItems.AddingNew

        IsDirty = True

    End Sub

    Private Sub m_sdsOrderTemplateItems_ListChanged( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.ListChangedEventArgs) _
        Handles m_sdsOrderTemplateItems.ListChanged

        IsDirty = True

    End Sub

#End Region

End Class
