Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes comma-separated files (RFC 4180): fields holding a comma, a quote or a line
''' break are quoted, and a quote inside a quoted field is doubled.
''' </summary>
Public Module Csv

    ''' <summary>
    ''' Every column is text; a record shorter than the widest gets empty text in its missing fields.
    ''' With blnHeader the first record names the columns, otherwise they are Column1, Column2 and so on.
    ''' </summary>
    Public Function Load(strFile As String, blnHeader As Boolean) As DataTable
        Dim dtTable As New DataTable
        Dim lstRecords = Parse(File.ReadAllText(strFile))
        If lstRecords.Count = 0 Then Return dtTable
        Dim intFirst = If(blnHeader, 1, 0)
        For i = 0 To lstRecords.Max(Function(r) r.Count) - 1
            dtTable.Columns.Add(If(blnHeader AndAlso i < lstRecords(0).Count, lstRecords(0)(i), "Column" & (i + 1)), GetType(String))
        Next
        For i = intFirst To lstRecords.Count - 1
            dtTable.Rows.Add(lstRecords(i).Concat(Enumerable.Repeat("", dtTable.Columns.Count - lstRecords(i).Count)).Cast(Of Object).ToArray())
        Next
        Return dtTable
    End Function

    Public Sub Save(strFile As String, blnHeader As Boolean, dtTable As DataTable)
        Dim sbText As New StringBuilder
        If blnHeader Then
            sbText.Append(String.Join(",", dtTable.Columns.Cast(Of DataColumn).Select(Function(c) Quote(c.ColumnName)))).Append(vbCrLf)
        End If
        For Each drRow As DataRow In dtTable.Rows
            sbText.Append(String.Join(",", drRow.ItemArray.Select(Function(o) Quote(If(IsDBNull(o), "", CStr(o)))))).Append(vbCrLf)
        Next
        File.WriteAllText(strFile, sbText.ToString())
    End Sub

    Private Function Quote(strValue As String) As String
        If strValue.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return strValue
        Return """" & strValue.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Blank lines are skipped, so text appended after the records (as the order import does) only
    ''' adds records of its own.
    ''' </summary>
    Private Function Parse(strText As String) As List(Of List(Of String))
        Dim lstRecords As New List(Of List(Of String))
        Dim lstFields As New List(Of String)
        Dim sbField As New StringBuilder
        Dim blnQuoted = False, blnAny = False
        Dim i = 0
        While i < strText.Length
            Dim c = strText(i)
            If blnQuoted Then
                If c = """"c Then
                    If i + 1 < strText.Length AndAlso strText(i + 1) = """"c Then
                        sbField.Append(""""c)
                        i += 1
                    Else
                        blnQuoted = False
                    End If
                Else
                    sbField.Append(c)
                End If
            ElseIf c = """"c Then
                blnQuoted = True
                blnAny = True
            ElseIf c = ","c Then
                lstFields.Add(sbField.ToString())
                sbField.Clear()
                blnAny = True
            ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso i + 1 < strText.Length AndAlso strText(i + 1) = ControlChars.Lf Then i += 1
                If blnAny OrElse sbField.Length > 0 Then
                    lstFields.Add(sbField.ToString())
                    lstRecords.Add(lstFields)
                End If
                lstFields = New List(Of String)
                sbField.Clear()
                blnAny = False
            Else
                sbField.Append(c)
                blnAny = True
            End If
            i += 1
        End While
        If blnAny OrElse sbField.Length > 0 Then
            lstFields.Add(sbField.ToString())
            lstRecords.Add(lstFields)
        End If
        Return lstRecords
    End Function

End Module
