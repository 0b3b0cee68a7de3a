' Holds cXML configuration and order data in plain containers. CXmlManager cannot be instantiated
' and keeps one shared list of CXmlData entries. Each entry pairs a connection string with a cXML
' source and its auth and invoice field lists. AuthenticateCXmlDocument takes a parsed XDocument
' and is typed to return the matching source. CXmlOrderData separately bundles an SMS order with
' its cXML order record and lines.
Imports System.Xml.Linq

Imports Valtatia.SMSOrders.Data
Imports Valtatia.SMSWebOrders.API
Imports PelneLor.Data

Public NotInheritable Class CXmlManager

#Region " Types "

    ''' <summary>
    ''' Values are exposed only through read-only properties, but the lists are returned as the same
    ''' instances, so callers can still change their contents.
    ''' </summary>
    Public Class CXmlData
        Private _ConnectionString As String
        Private _Source As DbSmsCXmlSource
        Private _AuthFields As List(Of DbSmsCXmlSourceAuthField)
        Private _InvoiceFields As List(Of DbSmsCXmlSourceInvoiceField)

        Public ReadOnly Property ConnectionString As String
            Get
                Return Me._ConnectionString
            End Get
        End Property

        Public ReadOnly Property Source As DbSmsCXmlSource
            Get
                Return Me._Source
            End Get
        End Property

        Public ReadOnly Property AuthFields As List(Of DbSmsCXmlSourceAuthField)
            Get
                Return Me._AuthFields
            End Get
        End Property

        Public ReadOnly Property InvoiceFields As List(Of DbSmsCXmlSourceInvoiceField)
            Get
                Return Me._InvoiceFields
            End Get
        End Property
    End Class

#End Region

#Region " Variables "

    Private Shared ms_lstData As New List(Of CXmlData)

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " Public Functions "

    Public Shared Function AuthenticateCXmlDocument(xdDocument As XDocument) As DbSmsCXmlSource

    End Function

#End Region

End Class

Public Class CXmlOrderData

#Region " Properties "

    Public Property Order As SMSOrder

    Public Property CXmlOrder As Data.DbSmsCXmlOrder

    Public Property CXmlOrderLines As List(Of Data.DbSmsCXmlOrderLine)

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Keeps the passed references as they are, so the list is the caller's own instance and later
    ''' changes to it show here.
    ''' </summary>
    Public Sub New(soOrder As SMSOrder, coCXmlOrder As DbSmsCXmlOrder, lstCXmlOrderLines As List(Of Data.DbSmsCXmlOrderLine))
        Me.Order = soOrder
        Me.CXmlOrder = coCXmlOrder
        Me.CXmlOrderLines = lstCXmlOrderLines
    End Sub

#End Region

End Class
