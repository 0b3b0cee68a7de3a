''' <summary>
''' Maps abbreviated unit-of-measure strings to their full forms, built from every
''' DbSmsxAbbreviatedType row into a dictionary keyed by the abbreviation. Load and LoadAsync build
''' the dictionary in the same way and differ only in whether the rows are awaited.
''' </summary>
<DebuggerDisplay("""{FromUom}"" => ""{ToUom}""")>
Public Class LocalUomTranslation

    ''' <summary>
    ''' From UOM (relates to AbbreviatedString)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FromUom As String
    ''' <summary>
    ''' To UOM (relates to FullString)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ToUom As String

    Private Sub New(satMeasure As DbSmsxAbbreviatedType)
        FromUom = satMeasure.AbbreviatedString
        ToUom = satMeasure.FullString
    End Sub

    Public Shared Function Load(scSmsConnection As SqlClient.SqlConnection) As Dictionary(Of String, LocalUomTranslation)
        Dim dicTranslations As New Dictionary(Of String, LocalUomTranslation)

        For Each satTranslation In DbSmsxAbbreviatedType.LoadAll(scSmsConnection, Nothing)
            ' A repeated abbreviation overwrites the earlier entry, so the last row wins. For
            ' example, ("ea", "Each") followed by ("ea", "Each Unit") leaves "ea" mapped to "Each
            ' Unit". Keys use the dictionary's default case-sensitive comparison, so "kg" and "KG"
            ' remain separate entries.
            If dicTranslations.ContainsKey(satTranslation.AbbreviatedString) Then
                dicTranslations(satTranslation.AbbreviatedString) = New LocalUomTranslation(satTranslation)
            Else
                dicTranslations.Add(satTranslation.AbbreviatedString, New LocalUomTranslation(satTranslation))
            End If
        Next

        Return dicTranslations
    End Function

    Public Shared Async Function LoadAsync(scSmsConnection As SqlClient.SqlConnection) As Task(Of Dictionary(Of String, LocalUomTranslation))
        Dim dicTranslations As New Dictionary(Of String, LocalUomTranslation)()

        For Each satTranslation In Await DbSmsxAbbreviatedType.LoadAllAsync(scSmsConnection, Nothing)
            If dicTranslations.ContainsKey(satTranslation.AbbreviatedString) Then
                dicTranslations(satTranslation.AbbreviatedString) = New LocalUomTranslation(satTranslation)
            Else
                dicTranslations.Add(satTranslation.AbbreviatedString, New LocalUomTranslation(satTranslation))
            End If
        Next

        Return dicTranslations
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("""{0}"" => ""{1}""", FromUom, ToUom)
    End Function

End Class
