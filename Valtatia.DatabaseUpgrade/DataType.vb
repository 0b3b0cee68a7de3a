''' <summary>
''' Rules for changing a column from one SQL Server type to another.
''' </summary>
Public MustInherit Class DataType

    Private Sub New()
    End Sub

    ' Types in one row hold every value of the types before them in that row.
    Private Shared ReadOnly s_aastrWidening()() As String = {
        New String() {"tinyint", "smallint", "int", "bigint"},
        New String() {"smallmoney", "money"},
        New String() {"real", "float"},
        New String() {"smalldatetime", "datetime", "datetime2"}}

    Private Shared ReadOnly s_astrCharacter() As String = {"char", "varchar", "nchar", "nvarchar"}

    ' Types that CAST converts among without loss of meaning.
    Private Shared ReadOnly s_aastrFamilies()() As String = {
        New String() {"bit", "tinyint", "smallint", "int", "bigint", "decimal", "numeric", "smallmoney", "money", "real", "float"},
        New String() {"char", "varchar", "nchar", "nvarchar", "text", "ntext"},
        New String() {"date", "time", "smalldatetime", "datetime", "datetime2", "datetimeoffset"},
        New String() {"binary", "varbinary", "image"}}

    ''' <summary>
    ''' Gives cRequired with the type the column is to have, never narrower than cLocal's:
    ''' - the same type keeps the larger length (MAX wins) or scale; decimal/numeric keep the larger
    '''   number of integer digits and the larger scale (precision at most 38);
    ''' - a type widened in one row above (int to bigint, money to ...) keeps the wider of the two;
    ''' - char/varchar/nchar/nvarchar take the required type with the larger length, and stay
    '''   Unicode when the local column is;
    ''' - any other change takes the required type as it is.
    ''' </summary>
    Public Shared Function UpgradeFieldDataType(ByVal cLocal As Column, ByVal cRequired As Column) As Column
        Dim cResult As Column = cRequired.Clone
        Dim strLocal As String = cLocal.FieldType.ToLower
        Dim strRequired As String = cRequired.FieldType.ToLower

        If strLocal = strRequired Then
            If (strLocal = "decimal" OrElse strLocal = "numeric") AndAlso cLocal.FieldTypeParam1.HasValue AndAlso cLocal.FieldTypeParam2.HasValue AndAlso
                cRequired.FieldTypeParam1.HasValue AndAlso cRequired.FieldTypeParam2.HasValue Then
                Dim intScale As Integer = Math.Max(cLocal.FieldTypeParam2.Value, cRequired.FieldTypeParam2.Value)
                Dim intDigits As Integer = Math.Max(cLocal.FieldTypeParam1.Value - cLocal.FieldTypeParam2.Value, cRequired.FieldTypeParam1.Value - cRequired.FieldTypeParam2.Value)
                cResult.FieldTypeParam1 = Math.Min(38, intDigits + intScale)
                cResult.FieldTypeParam2 = intScale
            Else
                cResult.FieldTypeParam1 = Larger(cLocal.FieldTypeParam1, cRequired.FieldTypeParam1)
            End If
        ElseIf s_astrCharacter.Contains(strLocal) AndAlso s_astrCharacter.Contains(strRequired) Then
            If strLocal.StartsWith("n") AndAlso Not strRequired.StartsWith("n") Then cResult.FieldType = "n" & cRequired.FieldType
            cResult.FieldTypeParam1 = Larger(cLocal.FieldTypeParam1, cRequired.FieldTypeParam1)
        Else
            For Each astrRow As String() In s_aastrWidening
                If Array.IndexOf(astrRow, strLocal) > Array.IndexOf(astrRow, strRequired) AndAlso Array.IndexOf(astrRow, strRequired) >= 0 Then
                    cResult.FieldType = cLocal.FieldType
                    cResult.FieldTypeParam1 = cLocal.FieldTypeParam1
                    cResult.FieldTypeParam2 = cLocal.FieldTypeParam2
                End If
            Next
        End If
        Return cResult
    End Function

    ''' <summary>
    ''' True when the data of cSource can be copied into cDest with CAST: both types are the same
    ''' or in one family (numbers, text, dates and times, binary), or cDest is a character type,
    ''' which takes any value.
    ''' </summary>
    Public Shared Function AreColumnsCompatible(ByVal cSource As Column, ByVal cDest As Column) As Boolean
        Dim strSource As String = cSource.FieldType.ToLower
        Dim strDest As String = cDest.FieldType.ToLower
        If strSource = strDest OrElse s_astrCharacter.Contains(strDest) Then Return True
        Return s_aastrFamilies.Any(Function(row) row.Contains(strSource) AndAlso row.Contains(strDest))
    End Function

    ''' <summary>
    ''' The larger of two lengths or scales, -1 (MAX) being the largest; one not given takes the other.
    ''' </summary>
    Private Shared Function Larger(ByVal intA As Integer?, ByVal intB As Integer?) As Integer?
        If Not intA.HasValue Then Return intB
        If Not intB.HasValue Then Return intA
        If intA.Value = -1 OrElse intB.Value = -1 Then Return -1
        Return Math.Max(intA.Value, intB.Value)
    End Function

End Class
