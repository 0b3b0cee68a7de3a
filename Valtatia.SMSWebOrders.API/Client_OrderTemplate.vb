''' <summary>
''' Holds a named order template with an optional company and a list of template items. Each setter
''' stores a value only when it differs, raises a change notice and marks the template dirty. Unlike
''' the order's ID, OrderTemplateID also sets IsDirty. Additions to or changes in the item list mark
''' the template dirty as well.
''' </summary>
Public Class Client_OrderTemplate
    Inherits BaseDataClass

#Region "Constructors"

    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' WithEvents wires this list's AddingNew and ListChanged to the handlers below. The owning
    ''' template is passed in as Me.
    ''' </summary>
    Private WithEvents m_sdsOrderTemplateItems As New SMSDataSource(Of Client_OrderTemplateItem)(Me)

    ''' <summary>
    ''' Starts at -1 until a real ID is set.
    ''' </summary>
    Private m_intOrderTemplateID As Integer = -1
    ''' <summary>
    ''' Nullable, so a template can have no company at all. Nothing is the starting value.
    ''' </summary>
    Private m_intCompanyID As Nullable(Of Integer) = Nothing
    Private m_strName As String = String.Empty

#End Region

#Region "Properties"

    Public Property OrderTemplateID() As Integer
        Get
            Return m_intOrderTemplateID
        End Get
        Set
            If Object.Equals(m_intOrderTemplateID, Value) = False Then
                m_intOrderTemplateID = Value
                OnPropertyChanged("OrderTemplateID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CompanyID() As Nullable(Of Integer)
        Get
            Return m_intCompanyID
        End Get
        Set
            ' Object.Equals compares the nullable values: Nothing to Nothing is no change, while
            ' Nothing to 5 or 5 to Nothing is a change.
            If Object.Equals(m_intCompanyID, Value) = False Then
                m_intCompanyID = Value
                OnPropertyChanged("CompanyID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set
            ' Nothing is stored as empty, so Name never returns Nothing.
            If Value Is Nothing Then Value = String.Empty

            If Object.Equals(m_strName, Value) = False Then
                m_strName = Value
                OnPropertyChanged("Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

#Region "Child Object Property Getters"

    Public ReadOnly Property OrderTemplateItems() As SMSDataSource(Of Client_OrderTemplateItem)
        Get
            Return m_sdsOrderTemplateItems
        End Get
    End Property

#End Region

#Region "Collection Updated Event Handlers"

    Private Sub m_sdsOrderTemplateItems_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles m_sdsOrderTemplateItems.AddingNew
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Any change in the item list, whatever its type, marks the template dirty.
    ''' </summary>
    Private Sub m_sdsOrderTemplateItems_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_sdsOrderTemplateItems.ListChanged
        Me.IsDirty = True
    End Sub

#End Region

End Class
