Imports System.Xml

' The schema file format, as Load reads it and Save writes it (Save writes attributes and
' elements in the order shown, so a file in this form loads and saves back unchanged):
'
'   <?xml version="1.0" encoding="utf-8"?>
'   <Database>
'     <Tables>
'       <Table name="Orders">
'         <Columns>
'           <Column name="OrderID" type="int" nullable="false" identity="true" />
'           <Column name="CompanyID" type="uniqueidentifier" nullable="false" />
'           <Column name="Notes" type="nvarchar(max)" nullable="true" />
'           <Column name="Total" type="decimal(18,4)" nullable="false" default="(0)" defaultConstraint="DF_Orders_Total" />
'         </Columns>
'         <PrimaryKeys>
'           <Key>OrderID</Key>
'         </PrimaryKeys>
'         <Indexes>
'           <Index name="IX_Orders_CompanyID" unique="false">
'             <Column>CompanyID</Column>
'           </Index>
'         </Indexes>
'         <ForeignKeys>
'           <ForeignKey name="FK_Orders_Company" referencedTable="Company" onUpdate="NoAction" onDelete="Cascade">
'             <Reference column="CompanyID" referencedColumn="CompanyID" />
'           </ForeignKey>
'         </ForeignKeys>
'       </Table>
'     </Tables>
'     <Views>
'       <View name="OrderTotals">
'         <Sql>SELECT [OrderID], [Total] FROM [Orders]</Sql>
'       </View>
'     </Views>
'   </Database>
'
' - The XML declaration is kept as read (none if the file has none); a Database built in code
'   gets version 1.0, utf-8. The root element may have any name; Save names it Database.
' - Element and attribute names are read without regard to case; unknown ones are ignored.
'   Comments, whitespace between elements and CDATA wrappers are not kept.
' - Tables, Views and each table's Columns are always written; PrimaryKeys, Indexes and
'   ForeignKeys only when they hold items.
' - Column type: the SQL Server type name, with (length), (max), (precision,scale) or (scale)
'   as SQL Server writes it. nullable defaults to true; identity (false) and default
'   (none) are written only when set. default is the expression without the outer pair of
'   parentheses SQL Server adds to it: "(0)", "N'abc'", "getdate()".
' - Index: unique is true/false; key columns in order. Index names must be unique per table.
' - ForeignKey: onUpdate/onDelete are NoAction, Cascade, SetNull or SetDefault; one Reference
'   per column pair, in order. A key without a name is named FK_<table>_<referencedTable>.
' - View: Sql is the view body after "CREATE VIEW [dbo].[name] AS".

''' <summary>
''' A database schema: its tables and views.
''' </summary>
Public Class Database

    Public Tables As New List(Of Table)
    Public Views As New List(Of View)

    Private m_astrDeclaration() As String = {"1.0", "utf-8", Nothing}

    Public Shared Function Load(ByVal xdDocument As XmlDocument) As Database
        Dim dNew As New Database
        Dim xdDeclaration As XmlDeclaration = xdDocument.ChildNodes.OfType(Of XmlDeclaration).FirstOrDefault
        dNew.m_astrDeclaration = If(xdDeclaration Is Nothing, Nothing, {xdDeclaration.Version, xdDeclaration.Encoding, xdDeclaration.Standalone})

        For Each xnGroup As XmlNode In xdDocument.DocumentElement.ChildNodes
            If TypeOf xnGroup Is XmlElement Then
                For Each xnItem As XmlNode In xnGroup.ChildNodes
                    If Not TypeOf xnItem Is XmlElement Then Continue For
                    If xnGroup.Name.ToLower = "tables" AndAlso xnItem.Name.ToLower = "table" Then
                        dNew.Tables.Add(Table.Load(DirectCast(xnItem, XmlElement)))
                    ElseIf xnGroup.Name.ToLower = "views" AndAlso xnItem.Name.ToLower = "view" Then
                        dNew.Views.Add(View.Load(DirectCast(xnItem, XmlElement)))
                    End If
                Next
            End If
        Next
        Return dNew
    End Function

    Public Function Save() As XmlDocument
        Dim xdDocument As New XmlDocument
        If m_astrDeclaration IsNot Nothing Then
            xdDocument.AppendChild(xdDocument.CreateXmlDeclaration(m_astrDeclaration(0), If(m_astrDeclaration(1) = "", Nothing, m_astrDeclaration(1)), If(m_astrDeclaration(2) = "", Nothing, m_astrDeclaration(2))))
        End If
        Dim xeDatabase As XmlElement = DirectCast(xdDocument.AppendChild(xdDocument.CreateElement("Database")), XmlElement)
        Dim xeTables As XmlNode = xeDatabase.AppendChild(xdDocument.CreateElement("Tables"))
        For Each tTable As Table In Me.Tables
            xeTables.AppendChild(tTable.Save(xdDocument))
        Next
        Dim xeViews As XmlNode = xeDatabase.AppendChild(xdDocument.CreateElement("Views"))
        For Each vView As View In Me.Views
            xeViews.AppendChild(vView.Save(xdDocument))
        Next
        Return xdDocument
    End Function

End Class
