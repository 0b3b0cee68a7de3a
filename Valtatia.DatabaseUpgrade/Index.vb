Imports System.Xml

''' <summary>
''' A nonclustered index of a table: its name, whether it is unique, and its key columns in order.
''' </summary>
Public Class Index

    Public IndexName As String
    Public IsUnique As Boolean
    Public Columns As New List(Of String)

    ''' <summary>
    ''' Writes &lt;Index name unique&gt; with one &lt;Column&gt; element per key column, holding the
    ''' column name as text.
    ''' </summary>
    Friend Function Save(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeIndex As XmlElement = xdDocument.CreateElement("Index")
        xeIndex.SetAttribute("name", Me.IndexName)
        xeIndex.SetAttribute("unique", XmlConvert.ToString(Me.IsUnique))
        For Each strColumn As String In Me.Columns
            xeIndex.AppendChild(xdDocument.CreateElement("Column")).AppendChild(xdDocument.CreateTextNode(strColumn))
        Next
        Return xeIndex
    End Function

    ''' <summary>
    ''' Names are matched without regard to case; a missing unique means not unique.
    ''' </summary>
    Friend Shared Function Load(ByVal xeElement As XmlElement) As Index
        Dim iNew As New Index
        For Each xaAttribute As XmlAttribute In xeElement.Attributes
            Select Case xaAttribute.Name.ToLower
                Case "name" : iNew.IndexName = xaAttribute.Value
                Case "unique" : iNew.IsUnique = XmlConvert.ToBoolean(xaAttribute.Value.ToLower)
            End Select
        Next
        For Each xnNode As XmlNode In xeElement.ChildNodes
            If TypeOf xnNode Is XmlElement AndAlso xnNode.Name.ToLower = "column" Then iNew.Columns.Add(xnNode.InnerText)
        Next
        Return iNew
    End Function

    Public Function Clone() As Index
        Dim iClone As New Index With {.IndexName = Me.IndexName, .IsUnique = Me.IsUnique}
        iClone.Columns.AddRange(Me.Columns)
        Return iClone
    End Function

    ''' <summary>
    ''' True when the index has the column, ignoring case.
    ''' </summary>
    Public Function HasColumn(ByVal strColumn As String) As Boolean
        Return Me.Columns.Any(Function(c) c.Equals(strColumn, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Name, uniqueness and columns in order, compared exactly; Table.Equals compares indexes this way.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim iThat As Index = TryCast(obj, Index)
        Return iThat IsNot Nothing AndAlso Me.IndexName = iThat.IndexName AndAlso Me.IsUnique = iThat.IsUnique AndAlso Me.Columns.SequenceEqual(iThat.Columns)
    End Function

End Class
