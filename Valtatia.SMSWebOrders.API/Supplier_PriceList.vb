' Holds a named price list together with its product prices. PriceListID and Name follow the
' compare, store, notify and mark-dirty steps directly, and Name turns Nothing into an empty
' string before comparing. The product collection is created with the list as its owner. Its
' AddingNew and ListChanged events mark the price list dirty, so changes to entries count as
' changes to the list.
Imports Newtonsoft.Json

Public Class Supplier_PriceList
    Inherits BaseDataClass

#Region " Private Fields "

    Private WithEvents m_sdsPriceListProducts As New SMSDataSource( _
        Of Supplier_PriceListProduct)(Me)
    ''' <summary>
    ''' Starts at -1 until an ID is assigned. Assigning -1 again raises nothing because the values
    ''' compare equal.
    ''' </summary>
    Dim m_intPriceListID As Integer = -1
    Dim m_strName As String = String.Empty

#End Region

#Region " Public Properties "

    Public Property PriceListID() As Integer
        Get
            Return m_intPriceListID
        End Get
        Set(ByVal value As Integer)
            If Not [Object].Equals(m_intPriceListID, value) Then
                m_intPriceListID = value
                OnPropertyChanged("PriceListID")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then value = String.Empty

            If Not [Object].Equals(m_strName, value) Then
                m_strName = value
                OnPropertyChanged("Name")
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property Products() As SMSDataSource(Of Supplier_PriceListProduct)
        Get
            Return m_sdsPriceListProducts
        End Get
    End Property

#End Region

#Region " SMSDataSource<Supplier_PriceListProduct> Events "

    Private Sub m_sdsPriceListProducts_AddingNew( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.AddingNewEventArgs) _
        Handles m_sdsPriceListProducts.AddingNew

        IsDirty = True
    End Sub

    Private Sub m_sdsPriceListProducts_ListChanged( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.ListChangedEventArgs) _
        Handles m_sdsPriceListProducts.ListChanged

        IsDirty = True

    End Sub

#End Region


End Class
