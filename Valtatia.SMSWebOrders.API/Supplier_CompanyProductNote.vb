''' <summary>
''' Attaches a free-text note to one product for one company, identified by a Guid. All four setters
''' share one pattern: compare through Object.Equals, and only on a difference store the value,
''' raise OnPropertyChanged and set IsDirty.
''' </summary>
Public Class Supplier_CompanyProductNote

    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    ''' <summary>
    ''' The Guid is not generated here; the caller assigns it through CompanyProductNoteID.
    ''' </summary>
    Private m_gudCompanyProductNoteID As Guid
    Private m_intCompanyID As Integer
    Private m_intProductID As Integer
    ''' <summary>
    ''' Note has no initializer, and its setter does not coalesce. It reads as Nothing until set and
    ''' can be set back to Nothing, unlike the strings that other classes here map to empty.
    ''' </summary>
    Private m_strNote As String

#End Region

#Region " Public Properties "

    Public Property CompanyProductNoteID As Guid
        Get
            Return m_gudCompanyProductNoteID
        End Get
        Set(ByVal value As Guid)
            If Not Object.Equals(m_gudCompanyProductNoteID, value) Then
                m_gudCompanyProductNoteID = value
                OnPropertyChanged("CompanyProductNoteID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                OnPropertyChanged("CompanyID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                OnPropertyChanged("ProductID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Note As String
        Get
            Return m_strNote
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strNote, value) Then
                m_strNote = value
                OnPropertyChanged("Note")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
