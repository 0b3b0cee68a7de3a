Imports System.Data.SqlClient

Public Class DbSmsCXmlSourceAuthField
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
        ' Each new record receives a freshly generated key here, while m_gCXmlSourceID keeps its
        ' default until assigned.
        m_gCXmlSourceAuthFieldID = Guid.NewGuid
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Listeners receive the setter's literal property name, so that string has to track any
    ''' rename.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gCXmlSourceAuthFieldID As Guid
    Private m_gCXmlSourceID As Guid
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CXmlSourceAuthFieldID As Guid
        Get
            Return m_gCXmlSourceAuthFieldID
        End Get
        Set(value As Guid)
            ' Compares the two Guids by value; a real change raises the event without marking the
            ' record dirty, so key edits alone leave m_blnIsDirty False.
            If Not Object.Equals(m_gCXmlSourceAuthFieldID, value) Then
                m_gCXmlSourceAuthFieldID = value
                RaisePropertyChanged("CXmlSourceAuthFieldID")
            End If
        End Set
    End Property

    Public Property CXmlSourceID As Guid
        Get
            Return m_gCXmlSourceID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gCXmlSourceID, value) Then
                m_gCXmlSourceID = value
                ' Assigning a different source sets m_blnIsDirty; reassigning the same Guid
                ' changes nothing and raises no event.
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlSourceID")
            End If
        End Set
    End Property

End Class ' DbSmsCXmlSourceAuthField
