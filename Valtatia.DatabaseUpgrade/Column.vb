Imports System.Xml

''' <summary>
''' One column of a table. FieldType is the SQL Server type name (int, nvarchar, decimal, ...).
''' FieldTypeParam1 holds the length (-1 for MAX), the precision of decimal/numeric or the
''' fractional second scale of datetime2/time/datetimeoffset; FieldTypeParam2 holds the scale of
''' decimal/numeric. DefaultValue is the default expression as written after DEFAULT, without the
''' outer parentheses SQL Server adds, and DefaultValueConstraintName the name of its constraint.
''' </summary>
Public Class Column

    Public FieldName As String
    Public FieldType As String
    Public FieldTypeParam1 As Integer?
    Public FieldTypeParam2 As Integer?
    Public IsNullable As Boolean
    Public IsIdentity As Boolean
    Public DefaultValue As String
    Public DefaultValueConstraintName As String

    ''' <summary>
    ''' Writes &lt;Column name type nullable [identity] [default] [defaultConstraint] /&gt; in that
    ''' order. The type holds its parameters: int, nvarchar(50), nvarchar(max), decimal(18,4).
    ''' identity is written only when true, default and defaultConstraint only when set.
    ''' </summary>
    Friend Function Save(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeColumn As XmlElement = xdDocument.CreateElement("Column")
        xeColumn.SetAttribute("name", Me.FieldName)
        xeColumn.SetAttribute("type", GetTypeText())
        xeColumn.SetAttribute("nullable", XmlConvert.ToString(Me.IsNullable))
        If Me.IsIdentity Then xeColumn.SetAttribute("identity", "true")
        If Me.DefaultValue IsNot Nothing Then xeColumn.SetAttribute("default", Me.DefaultValue)
        If Me.DefaultValueConstraintName IsNot Nothing Then xeColumn.SetAttribute("defaultConstraint", Me.DefaultValueConstraintName)
        Return xeColumn
    End Function

    ''' <summary>
    ''' Attribute names are matched without regard to case and unknown ones are ignored. A missing
    ''' nullable means nullable, a missing identity means no identity. "max" in the type (any case)
    ''' gives -1; spaces inside the parentheses are allowed.
    ''' </summary>
    Friend Shared Function Load(ByVal xeElement As XmlElement) As Column
        Dim cNew As New Column With {.IsNullable = True}
        For Each xaAttribute As XmlAttribute In xeElement.Attributes
            Select Case xaAttribute.Name.ToLower
                Case "name" : cNew.FieldName = xaAttribute.Value
                Case "type" : cNew.SetTypeText(xaAttribute.Value)
                Case "nullable" : cNew.IsNullable = XmlConvert.ToBoolean(xaAttribute.Value.ToLower)
                Case "identity" : cNew.IsIdentity = XmlConvert.ToBoolean(xaAttribute.Value.ToLower)
                Case "default" : cNew.DefaultValue = xaAttribute.Value
                Case "defaultconstraint" : cNew.DefaultValueConstraintName = xaAttribute.Value
            End Select
        Next
        Return cNew
    End Function

    Private Function GetTypeText() As String
        If Not Me.FieldTypeParam1.HasValue Then Return Me.FieldType
        Dim strParams As String = If(Me.FieldTypeParam1.Value = -1, "max", CStr(Me.FieldTypeParam1.Value))
        If Me.FieldTypeParam2.HasValue Then strParams &= "," & Me.FieldTypeParam2.Value
        Return Me.FieldType & "(" & strParams & ")"
    End Function

    Private Sub SetTypeText(ByVal strText As String)
        Dim intOpen As Integer = strText.IndexOf("("c)
        If intOpen < 0 Then
            Me.FieldType = strText.Trim
            Return
        End If
        Me.FieldType = strText.Substring(0, intOpen).Trim
        Dim astrParams() As String = strText.Substring(intOpen + 1).TrimEnd(" "c, ")"c).Split(","c)
        Me.FieldTypeParam1 = If(astrParams(0).Trim.ToLower = "max", -1, CInt(astrParams(0)))
        If astrParams.Length > 1 Then Me.FieldTypeParam2 = CInt(astrParams(1))
    End Sub

    Public Function Clone() As Column
        Return DirectCast(Me.MemberwiseClone, Column)
    End Function

    ''' <summary>
    ''' Every field takes part, compared exactly; Table.Equals compares columns this way.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim cThat As Column = TryCast(obj, Column)
        Return cThat IsNot Nothing AndAlso Me.FieldName = cThat.FieldName AndAlso Me.FieldType = cThat.FieldType AndAlso
            Object.Equals(Me.FieldTypeParam1, cThat.FieldTypeParam1) AndAlso Object.Equals(Me.FieldTypeParam2, cThat.FieldTypeParam2) AndAlso
            Me.IsNullable = cThat.IsNullable AndAlso Me.IsIdentity = cThat.IsIdentity AndAlso
            Me.DefaultValue = cThat.DefaultValue AndAlso Me.DefaultValueConstraintName = cThat.DefaultValueConstraintName
    End Function

End Class
