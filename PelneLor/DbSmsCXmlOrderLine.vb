Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders.Data

Public Class DbSmsCXmlOrderLine
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Gives each new record its own fresh key at construction, so no separate key assignment is
    ''' needed before use; m_gCXmlOrderID stays at its default until set.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
        m_gCXmlOrderLineID = Guid.NewGuid
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Sends the literal name from each setter, which must match the property name for bindings to
    ''' refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gCXmlOrderLineID As Guid
    Private m_gCXmlOrderID As Guid
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CXmlOrderLineID As Guid
        Get
            Return m_gCXmlOrderLineID
        End Get
        Set(value As Guid)
            ' Guids compare by value; changing the key raises the event but, unlike CXmlOrderID,
            ' leaves m_blnIsDirty False.
            If Not Object.Equals(m_gCXmlOrderLineID, value) Then
                m_gCXmlOrderLineID = value
                RaisePropertyChanged("CXmlOrderLineID")
            End If
        End Set
    End Property

    Public Property CXmlOrderID As Guid
        Get
            Return m_gCXmlOrderID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gCXmlOrderID, value) Then
                m_gCXmlOrderID = value
                ' Only this setter marks the record dirty, and only when the order reference
                ' actually changes.
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlOrderID")
            End If
        End Set
    End Property

End Class ' DbSmsCXmlOrderLine

End Namespace
