' Table and View hold a snapshot of database schema: a table's columns, primary keys, indexes and
' foreign keys, and a view's name and SQL body. Each class can turn itself into an XML element and
' read one back, make a copy, and compare itself with another instance. Save builds a detached
' element that the caller must append, and Load reads names without regard to case, handing nested
' items to Column, Index and ForeignKey. View.LoadAllForDatabase reads the database's dbo views
' through a connection and transaction supplied by the caller, strips each view's CREATE VIEW
' header, and groups the results by lowercase name.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System
Imports System.CodeDom
Imports System.Collections.Generic
Imports System.Text


#Region " Table Class "

''' <summary>
''' Every list field starts as an empty list when the object is created, so Load and Clone only ever
''' add to them.
''' </summary>
Public Class Table

    Public TableName As String
    ''' <summary>
    ''' List order matters: Equals compares these lists position by position.
    ''' </summary>
    Public Columns As New List(Of Column)
    Public PrimaryKeys As New List(Of String)
    ''' <summary>
    ''' Clone copies this value and Equals compares it.
    ''' </summary>
    Public PrimaryKeyConstraint As String
    Public Indexes As New List(Of Index)
    Public ForeignKeys As New List(Of ForeignKey)

#Region " Save "

    ''' <summary>
    ''' Returns a Table element with a name attribute that is not yet attached to anything. The
    ''' Columns element is always written, even when there are no columns. PrimaryKeys, Indexes and
    ''' ForeignKeys are written only when they hold items. For example, a table with two columns and
    ''' no keys gives a Table element with only a Columns element holding two Column elements.
    ''' </summary>
    Friend Function Save(ByVal xdDocument As System.Xml.XmlDocument) As System.Xml.XmlElement
        Dim xeTable As System.Xml.XmlElement
        Dim xaName As System.Xml.XmlAttribute
        Dim xeColumns As System.Xml.XmlElement
        Dim xePrimaryKeys As System.Xml.XmlElement
        Dim xeKey As System.Xml.XmlElement
        Dim xeIndexes As System.Xml.XmlElement
        Dim xeForeignKeys As System.Xml.XmlElement

        xeTable = xdDocument.CreateElement("Table")
        xaName = xdDocument.CreateAttribute("name")
        xaName.Value = Me.TableName
        xeTable.Attributes.Append(xaName)

        ' Save columns.
        xeColumns = xdDocument.CreateElement("Columns")
        For Each cColumn As Column In Me.Columns
            xeColumns.AppendChild(cColumn.Save(xdDocument))
        Next cColumn
        xeTable.AppendChild(xeColumns)

        ' Save primary keys.
        If Me.PrimaryKeys IsNot Nothing AndAlso Me.PrimaryKeys.Count > 0 Then
            ' Each key column becomes a Key element whose text is the column name, kept in list
            ' order so Load rebuilds the same sequence.
            xePrimaryKeys = xdDocument.CreateElement("PrimaryKeys")
            For Each strColumn As String In Me.PrimaryKeys
                xeKey = xdDocument.CreateElement("Key")
                xeKey.AppendChild(xdDocument.CreateTextNode(strColumn))
                xePrimaryKeys.AppendChild(xeKey)
            Next strColumn
            xeTable.AppendChild(xePrimaryKeys)
        End If

        ' Save indexes.
        If Me.Indexes IsNot Nothing AndAlso Me.Indexes.Count > 0 Then
            xeIndexes = xdDocument.CreateElement("Indexes")
            For Each cIndex As Index In Me.Indexes
                xeIndexes.AppendChild(cIndex.Save(xdDocument))
            Next
            xeTable.AppendChild(xeIndexes)
        End If

        ' Save foreign keys.
        If Me.ForeignKeys IsNot Nothing AndAlso Me.ForeignKeys.Count > 0 Then
            xeForeignKeys = xdDocument.CreateElement("ForeignKeys")
            For Each cKey As ForeignKey In Me.ForeignKeys
                xeForeignKeys.AppendChild(cKey.Save(xdDocument))
            Next cKey
            xeTable.AppendChild(xeForeignKeys)
        End If

        Return xeTable
    End Function

    ''' <summary>
    ''' Element and attribute names are lowercased before comparison, so "PrimaryKeys" and
    ''' "primarykeys" both match. Text, comment and unknown child nodes are skipped. A missing
    ''' section leaves its list empty, which mirrors how Save leaves out empty sections. A missing
    ''' name attribute leaves TableName as Nothing.
    ''' </summary>
    Friend Shared Function Load(ByVal xeElement As System.Xml.XmlElement) As Table
        Dim cNewTable As New Table
        Dim xaAttribute As System.Xml.XmlAttribute
        Dim cNewForeignKey As ForeignKey

        ' Load table.
        For Each xaAttribute In xeElement.Attributes
            If xaAttribute.Name.ToLower = "name" Then
                cNewTable.TableName = xaAttribute.Value
            End If
        Next xaAttribute

        ' Load columns, keys and indexes.
        For Each xnNode As System.Xml.XmlNode In xeElement.ChildNodes
            If TypeOf (xnNode) Is System.Xml.XmlElement Then
                If xnNode.Name.ToLower = "columns" Then
                    For Each cChild As System.Xml.XmlNode In xnNode.ChildNodes
                        If TypeOf (cChild) Is System.Xml.XmlElement AndAlso cChild.Name.ToLower = "column" Then
                            cNewTable.Columns.Add(Column.Load(CType(cChild, System.Xml.XmlElement)))
                        End If
                    Next cChild
                ElseIf xnNode.Name.ToLower = "primarykeys" Then
                    For Each xnPrimaryKeyChildNode As System.Xml.XmlNode In xnNode.ChildNodes
                        If TypeOf (xnPrimaryKeyChildNode) Is System.Xml.XmlElement AndAlso xnPrimaryKeyChildNode.Name.ToLower = "key" Then
                            cNewTable.PrimaryKeys.Add(xnPrimaryKeyChildNode.InnerText)
                        End If
                    Next xnPrimaryKeyChildNode
                ElseIf xnNode.Name.ToLower = "indexes" Then
                    For Each xnIndex As System.Xml.XmlNode In xnNode.ChildNodes
                        If TypeOf (xnIndex) Is System.Xml.XmlElement AndAlso xnIndex.Name.ToLower = "index" Then
                            cNewTable.Indexes.Add(Index.Load(CType(xnIndex, System.Xml.XmlElement)))
                        End If
                    Next xnIndex
                ElseIf xnNode.Name.ToLower = "foreignkeys" Then
                    For Each xnKeyNode As System.Xml.XmlNode In xnNode.ChildNodes
                        If TypeOf (xnKeyNode) Is System.Xml.XmlElement AndAlso xnKeyNode.Name.ToLower = "foreignkey" Then
                            ' The owning table's name is passed along. It is already set here
                            ' because the attributes are read before any child element.
                            cNewForeignKey = ForeignKey.Load(CType(xnKeyNode, System.Xml.XmlElement), cNewTable.TableName)
                            cNewTable.ForeignKeys.Add(cNewForeignKey)
                        End If
                    Next xnKeyNode
                End If
            End If
        Next xnNode

        Return cNewTable
    End Function

#End Region

#Region " Clone "

    ''' <summary>
    ''' The copy gets its own lists, so adding to or removing from them does not affect this table.
    ''' Columns, indexes and foreign keys are copied through their own Clone methods. Key names are
    ''' strings and are added as they are.
    ''' </summary>
    Public Function Clone() As Table
        Dim cClone As Table

        cClone = New Table
        cClone.TableName = Me.TableName
        cClone.PrimaryKeyConstraint = Me.PrimaryKeyConstraint
        cClone.PrimaryKeys.AddRange(Me.PrimaryKeys)
        For Each cColumn As Column In Me.Columns
            cClone.Columns.Add(cColumn.Clone)
        Next
        For Each cIndex As Index In Me.Indexes
            cClone.Indexes.Add(cIndex.Clone)
        Next
        For Each cForeignKey As ForeignKey In Me.ForeignKeys
            cClone.ForeignKeys.Add(cForeignKey.Clone)
        Next

        Return cClone
    End Function

#End Region

#Region " ToString "

    ''' <summary>
    ''' Returns a string describing the table.
    ''' </summary>
    ''' <returns>String describing the table.</returns>
    Public Overrides Function ToString() As String
        Return TableName
    End Function

#End Region

#Region " Equals "

    ''' <summary>
    ''' Compares the name, the primary key constraint, and the Columns, PrimaryKeys and Indexes
    ''' lists, each item by position. Lists with the same items in a different order, such as keys
    ''' A,B against B,A, count as unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim cThat As Table

        cThat = TryCast(obj, Table)
        If cThat Is Nothing Then
            Return False
        End If

        ' Easy checks.
        If Not Object.Equals(Me.TableName, cThat.TableName) OrElse
           Not Object.Equals(Me.PrimaryKeyConstraint, cThat.PrimaryKeyConstraint) Then
            Return False
        End If
        ' The list fields are public and can be set to Nothing. A Nothing list on either side
        ' gives False, even when both sides are Nothing.
        If Me.Columns Is Nothing OrElse cThat.Columns Is Nothing OrElse Me.Columns.Count <> cThat.Columns.Count Then
            Return False
        End If
        If Me.PrimaryKeys Is Nothing OrElse cThat.PrimaryKeys Is Nothing OrElse Me.PrimaryKeys.Count <> cThat.PrimaryKeys.Count Then
            Return False
        End If
        If Me.Indexes Is Nothing OrElse cThat.Indexes Is Nothing OrElse Me.Indexes.Count <> cThat.Indexes.Count Then
            Return False
        End If

        ' Check column definitions.
        For iIndex As Integer = 0 To Me.Columns.Count - 1
            ' The count checks above ensure that each index is valid for both lists.
            If Not Object.Equals(Me.Columns(iIndex), cThat.Columns(iIndex)) Then
                Return False
            End If
        Next
        For iIndex As Integer = 0 To Me.PrimaryKeys.Count - 1
            If Not Object.Equals(Me.PrimaryKeys(iIndex), cThat.PrimaryKeys(iIndex)) Then
                Return False
            End If
        Next
        For iIndex As Integer = 0 To Me.Indexes.Count - 1
            If Not Object.Equals(Me.Indexes(iIndex), cThat.Indexes(iIndex)) Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region

End Class

#End Region

''' <summary>
''' Holds a view's name and the SQL that follows its CREATE VIEW ... AS header, as produced by
''' LoadAllForDatabase.
''' </summary>
Public Class View

    ''' <summary>
    ''' Matches from CREATE VIEW up to the first following whole word "AS", in any case and across line
    ''' breaks. Singleline lets the dot match newlines, and the lazy quantifier stops at the
    ''' earliest AS.
    ''' </summary>
    Private Shared s_rHeaderRegex As New System.Text.RegularExpressions.Regex("CREATE\s+VIEW\s+.+?\bAS\b", System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Spaces, line breaks, tabs and semicolons are stripped from both ends of the view body, so a
    ''' trailing ";" or blank line does not make otherwise identical views differ.
    ''' </summary>
    Private Shared s_acViewTrimChars() As Char = {" "c, ControlChars.Cr, ControlChars.Lf, ";"c, ControlChars.Tab}

    Public ViewName As String
    Public ViewSql As String

#Region " Save "

    ''' <summary>
    ''' Writes a View element with a name attribute and an Sql child that holds the body as text.
    ''' XmlDocument escapes characters such as "&lt;" in the SQL.
    ''' </summary>
    Friend Function Save(ByVal xdDocument As System.Xml.XmlDocument) As System.Xml.XmlElement
        Dim xeView As System.Xml.XmlElement
        Dim xaName As System.Xml.XmlAttribute
        Dim xeSql As System.Xml.XmlElement

        xeView = xdDocument.CreateElement("View")
        xaName = xdDocument.CreateAttribute("name")
        xaName.Value = Me.ViewName
        xeView.Attributes.Append(xaName)

        ' Save the view.
        xeSql = xdDocument.CreateElement("Sql")
        xeSql.AppendChild(xdDocument.CreateTextNode(Me.ViewSql))
        xeView.AppendChild(xeSql)

        Return xeView
    End Function

    ''' <summary>
    ''' If there are several Sql elements, the last one wins. Without one, ViewSql stays Nothing.
    ''' </summary>
    Friend Shared Function Load(ByVal xeElement As System.Xml.XmlElement) As View
        Dim cNewView As New View
        Dim xaAttribute As System.Xml.XmlAttribute

        For Each xaAttribute In xeElement.Attributes
            If xaAttribute.Name.ToLower = "name" Then
                cNewView.ViewName = xaAttribute.Value
            End If
        Next xaAttribute

        ' Load children.
        For Each xnNode As System.Xml.XmlNode In xeElement.ChildNodes
            If TypeOf (xnNode) Is System.Xml.XmlElement AndAlso xnNode.Name.ToLower = "sql" Then
                cNewView.ViewSql = xnNode.InnerText
            End If
        Next xnNode

        Return cNewView
    End Function

#End Region

#Region " Clone "

    Public Function Clone() As View
        Dim cClone As New View

        cClone.ViewName = Me.ViewName
        cClone.ViewSql = Me.ViewSql

        Return cClone
    End Function

#End Region

#Region " ToString "

    ''' <summary>
    ''' Returns a string describing the view.
    ''' </summary>
    ''' <returns>String describing the view.</returns>
    Public Overrides Function ToString() As String
        Return ViewName
    End Function

#End Region

#Region " Equals "

    ''' <summary>
    ''' Object.Equals on strings is an ordinal, case-sensitive comparison, and two Nothing values
    ''' count as equal. Views that differ only in letter case or inner whitespace are therefore
    ''' unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim cThat As View

        ' Easy checks
        cThat = TryCast(obj, View)
        If cThat Is Nothing Then
            Return False
        ElseIf Not Object.Equals(Me.ViewName, cThat.ViewName) OrElse
           Not Object.Equals(Me.ViewSql, cThat.ViewSql) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region " LoadAllForDatabase "

    ''' <summary>
    ''' Loads all the views for the database.
    ''' </summary>
    ''' <param name="scConnection">Connection to use to load the views.</param>
    ''' <param name="stTransaction">Transaction to use for queries.</param>
    ''' <returns>
    ''' All views for the database.
    ''' </returns>
    Friend Shared Function LoadAllForDatabase(ByVal scConnection As System.Data.SqlClient.SqlConnection,
                                              ByVal stTransaction As System.Data.SqlClient.SqlTransaction) _
                                             As Lookup(Of String, View)
        Dim alViews As New List(Of View)
        Dim strSql As String

        ' Joins sys.views to sys.sql_modules for the definition text and to sys.schemas so that
        ' only dbo views are read. is_ms_shipped = 0 leaves out views that ship with the system.
        strSql = "SELECT v.[name], m.[definition]" & vbCrLf &
                 "FROM [sys].[views] v" & vbCrLf &
                 "INNER JOIN [sys].[sql_modules] m ON m.[object_id] = v.[object_id]" & vbCrLf &
                 "INNER JOIN [sys].[schemas] s ON s.[schema_id] = v.[schema_id]" & vbCrLf &
                 "WHERE v.[type] = 'V'" & vbCrLf &
                 "AND v.[is_ms_shipped] = 0" & vbCrLf &
                 "AND s.[name] = 'dbo'"
        Using cCommand As New System.Data.SqlClient.SqlCommand(strSql, scConnection, stTransaction)
            ' The timeout is in seconds.
            cCommand.CommandTimeout = 15
            Using cReader As System.Data.SqlClient.SqlDataReader = cCommand.ExecuteReader()
                While cReader.Read()
                    ' When the definition column is NULL, the view is stored with only its name
                    ' and ViewSql stays Nothing.
                    If cReader.IsDBNull(1) Then
                        alViews.Add(New View() With {.ViewName = cReader.GetString(0)})
                    Else
                        alViews.Add(BuildView(cReader.GetString(0), cReader.GetString(1)))
                    End If
                End While
            End Using
        End Using
        ' Lowercase keys let callers find a view under any letter case. A Lookup allows more than
        ' one view per key, so "Orders" and "ORDERS" would both sit under "orders". The cast works
        ' because Enumerable.ToLookup returns a Lookup instance.
        Return DirectCast(alViews.ToLookup(Function(x) x.ViewName.ToLower), Lookup(Of String, View))
    End Function

    ''' <summary>
    ''' Builds a view.
    ''' </summary>
    ''' <param name="strViewName">Name of the view.</param>
    ''' <param name="strViewSql">Sql used to create the view.</param>
    ''' <returns>
    ''' A view with the given name and SQL (after removing the 
    ''' beginning header and whitespace.
    ''' </returns>
    Private Shared Function BuildView(ByVal strViewName As String, ByVal strViewSql As String) As View
        ' The header is removed before storing, so ViewSql holds only the view's SELECT body.
        Return New View() With {.ViewName = strViewName, .ViewSql = RemoveViewHeader(strViewSql)}
    End Function

    ''' <summary>
    ''' Removes the 'CREATE VIEW' header from the SQL code for the view.
    ''' </summary>
    ''' <param name="strSql">SQL code used to create the view.</param>
    ''' <returns>SQL code after removing the create header.</returns>
    Private Shared Function RemoveViewHeader(ByVal strSql As String) As String
        ' Example: "CREATE VIEW dbo.V AS" followed by CRLF and "SELECT 1;" matches up to and
        ' including "AS". The remainder is CRLF plus "SELECT 1;", and trimming leaves "SELECT 1".
        Dim rMatch As System.Text.RegularExpressions.Match

        ' Find the header.
        rMatch = s_rHeaderRegex.Match(strSql)

        ' Remove the header.
        If rMatch.Success Then
            ' Only the text after the first match is kept. The lazy pattern stops at the first
            ' whole word AS, so a later AS inside the SELECT stays in the body.
            Return strSql.Substring(rMatch.Index + rMatch.Length).Trim(s_acViewTrimChars)
        Else
            ' With no header found, the whole text is kept and only trimmed at both ends.
            Return strSql.Trim(s_acViewTrimChars)
        End If
    End Function

#End Region

End Class
