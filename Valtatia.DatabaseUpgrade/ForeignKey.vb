Imports System.Xml

''' <summary>
''' Referential actions; the values are those of sys.foreign_keys.update/delete_referential_action.
''' </summary>
Public Enum CascadeAction
    NoAction = 0
    Cascade = 1
    SetNull = 2
    SetDefault = 3
End Enum

''' <summary>
''' One column pair of a foreign key: the column on the owning table and the column it points at.
''' </summary>
Public Class ForeignKeyReference
    Public ChildColumn As String
    Public ReferencedColumn As String
End Class

''' <summary>
''' A foreign key constraint of the owning table, pointing at ReferencedTableName.
''' </summary>
Public Class ForeignKey

    Public Name As String
    Public ReferencedTableName As String
    Public References As New List(Of ForeignKeyReference)
    Public UpdateAction As CascadeAction
    Public DeleteAction As CascadeAction

    ''' <summary>
    ''' Writes &lt;ForeignKey name referencedTable onUpdate onDelete&gt; (actions by their CascadeAction
    ''' names) with one &lt;Reference column referencedColumn /&gt; per column pair, in order.
    ''' </summary>
    Friend Function Save(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeKey As XmlElement = xdDocument.CreateElement("ForeignKey")
        xeKey.SetAttribute("name", Me.Name)
        xeKey.SetAttribute("referencedTable", Me.ReferencedTableName)
        xeKey.SetAttribute("onUpdate", Me.UpdateAction.ToString)
        xeKey.SetAttribute("onDelete", Me.DeleteAction.ToString)
        For Each fkrReference As ForeignKeyReference In Me.References
            Dim xeReference As XmlElement = xdDocument.CreateElement("Reference")
            xeReference.SetAttribute("column", fkrReference.ChildColumn)
            xeReference.SetAttribute("referencedColumn", fkrReference.ReferencedColumn)
            xeKey.AppendChild(xeReference)
        Next
        Return xeKey
    End Function

    ''' <summary>
    ''' Names and action values are matched without regard to case; a missing action is NoAction.
    ''' A key without a name is named FK_&lt;owning table&gt;_&lt;referenced table&gt;.
    ''' </summary>
    Friend Shared Function Load(ByVal xeElement As XmlElement, ByVal strTableName As String) As ForeignKey
        Dim fkNew As New ForeignKey
        For Each xaAttribute As XmlAttribute In xeElement.Attributes
            Select Case xaAttribute.Name.ToLower
                Case "name" : fkNew.Name = xaAttribute.Value
                Case "referencedtable" : fkNew.ReferencedTableName = xaAttribute.Value
                Case "onupdate" : fkNew.UpdateAction = CType([Enum].Parse(GetType(CascadeAction), xaAttribute.Value, True), CascadeAction)
                Case "ondelete" : fkNew.DeleteAction = CType([Enum].Parse(GetType(CascadeAction), xaAttribute.Value, True), CascadeAction)
            End Select
        Next
        For Each xnNode As XmlNode In xeElement.ChildNodes
            If TypeOf xnNode Is XmlElement AndAlso xnNode.Name.ToLower = "reference" Then
                Dim fkrReference As New ForeignKeyReference
                For Each xaAttribute As XmlAttribute In xnNode.Attributes
                    Select Case xaAttribute.Name.ToLower
                        Case "column" : fkrReference.ChildColumn = xaAttribute.Value
                        Case "referencedcolumn" : fkrReference.ReferencedColumn = xaAttribute.Value
                    End Select
                Next
                fkNew.References.Add(fkrReference)
            End If
        Next
        If fkNew.Name Is Nothing Then fkNew.Name = "FK_" & strTableName & "_" & fkNew.ReferencedTableName
        Return fkNew
    End Function

    Public Function Clone() As ForeignKey
        Dim fkClone As New ForeignKey
        fkClone.CopyFrom(Me)
        Return fkClone
    End Function

    ''' <summary>
    ''' Takes every value of fkSource; the reference pairs are copied.
    ''' </summary>
    Public Sub CopyFrom(ByVal fkSource As ForeignKey)
        Me.Name = fkSource.Name
        Me.ReferencedTableName = fkSource.ReferencedTableName
        Me.UpdateAction = fkSource.UpdateAction
        Me.DeleteAction = fkSource.DeleteAction
        Me.References = fkSource.References.Select(Function(r) New ForeignKeyReference With {.ChildColumn = r.ChildColumn, .ReferencedColumn = r.ReferencedColumn}).ToList
    End Sub

End Class
