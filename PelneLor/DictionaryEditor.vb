' Supplies two design-time editors for the property grid. DescriptiveCollectionEditor is a
' CollectionEditor whose dialog opens centred on its parent and shows the description pane of
' every property grid it holds. DictionaryEditor opens a modal grid of key and value text. When
' the user presses OK, the text is converted back into a new typed dictionary. The original
' dictionary is never changed: EditValue returns either the rebuilt dictionary or the untouched
' input value.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Globalization
Imports System.Windows.Forms.Design

''' <summary>
''' Adjusts the standard collection dialog once it exists, without changing how the collection
''' itself is edited.
''' </summary>
Public Class DescriptiveCollectionEditor
    Inherits CollectionEditor
    Public Sub New(ByVal tType As Type)
        MyBase.New(tType)
    End Sub

    ''' <summary>
    ''' WithEvents is used so that the Shown handler below is attached to whichever form
    ''' CreateCollectionForm built most recently.
    ''' </summary>
    Private WithEvents m_cfForm As CollectionForm

    ''' <summary>
    ''' Keeping the base form in the field lets the Shown handler reach it; centring happens before
    ''' the form is displayed.
    ''' </summary>
    Protected Overrides Function CreateCollectionForm() As CollectionForm
        m_cfForm = MyBase.CreateCollectionForm
        m_cfForm.StartPosition = FormStartPosition.CenterParent
        Return m_cfForm
    End Function

    ''' <summary>
    ''' Runs on Shown, so the base class has already built the form's child controls and the tree
    ''' search can find its property grids.
    ''' </summary>
    Private Sub m_cfForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cfForm.Shown
        RecurseSetProperyGridHelpVisible(CType(sender, Control))
    End Sub

    ''' <summary>
    ''' Searches depth first through the control tree. It stops descending once it reaches a
    ''' PropertyGrid, so controls inside a grid are never visited.
    ''' </summary>
    Private Sub RecurseSetProperyGridHelpVisible(ByVal cControl As Control)
        If TypeOf (cControl) Is PropertyGrid Then
            CType(cControl, PropertyGrid).HelpVisible = True
        Else
            For Each cContainedControl As Control In cControl.Controls
                RecurseSetProperyGridHelpVisible(cContainedControl)
            Next
        End If
    End Sub
End Class

''' <summary>
''' Edits an IDictionary(Of TKey, TValue) as rows of text, using each type's TypeConverter to parse
''' the text back.
''' </summary>
Public Class DictionaryEditor(Of TKey, TValue)
    Inherits UITypeEditor
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Use modal dialog
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        ' Without the Windows Forms editor service no dialog can be shown, so the value passes
        ' through unchanged.
        Dim editorService As IWindowsFormsEditorService = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If editorService Is Nothing Then
            Return value
        End If

        ' Source value
        Dim dictionaryValue As IDictionary(Of TKey, TValue) = TryCast(value, IDictionary(Of TKey, TValue))
        ' A null input, or one of another type, is edited as an empty dictionary, but Cancel still
        ' returns the original value, not this empty one.
        If dictionaryValue Is Nothing Then
            dictionaryValue = New Dictionary(Of TKey, TValue)()
        End If

        Using dlg As DictionaryEditorDialog(Of TKey, TValue) = New DictionaryEditorDialog(Of TKey, TValue)(dictionaryValue)
            ' Result is only assigned when validation in OkButton_Click succeeds; otherwise the
            ' dialog stays open, so an OK result always carries a built dictionary.
            If editorService.ShowDialog(dlg) = DialogResult.OK Then
                ' Accept: update result
                Return dlg.Result
            End If
        End Using

        ' Cancel: return original value
        Return value
    End Function

    Private Class DictionaryEditorDialog(Of TK, TV)
        Inherits Form
        ''' <summary>
        ''' Stays Nothing until OK validation passes, and is always a fresh Dictionary, whatever the
        ''' type of the source.
        ''' </summary>
        Public Property Result As Dictionary(Of TK, TV)

        Private ReadOnly _grid As DataGridView
        Private ReadOnly _okButton As Button
        Private ReadOnly _cancelButton As Button

        Public Sub New(ByVal source As IDictionary(Of TK, TV))
            Me.Text = $"Edit Dictionary(Of {GetType(TK).Name}, {GetType(TV).Name})"
            Me.StartPosition = FormStartPosition.CenterParent
            Me.Size = New Size(700, 450)
            Me.MinimumSize = New Size(520, 320)

            _grid = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            _grid.Columns.Add("KeyColumn", "Key")
            _grid.Columns.Add("ValueColumn", "Value")

            ' Each entry becomes a row of current-culture text; null keys or values show as empty
            ' cells.
            For Each kvp As KeyValuePair(Of TK, TV) In source
                _grid.Rows.Add(ToDisplay(kvp.Key), ToDisplay(kvp.Value))
            Next

            _okButton = New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            AddHandler _okButton.Click, AddressOf OkButton_Click

            _cancelButton = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

            ' With RightToLeft flow, Cancel is added first so it sits at the right edge and OK
            ' sits to its left.
            Dim buttonsPanel As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 42, .Padding = New Padding(8)}
            buttonsPanel.Controls.Add(_cancelButton)
            buttonsPanel.Controls.Add(_okButton)

            Me.Controls.Add(_grid)
            Me.Controls.Add(buttonsPanel)

            Me.AcceptButton = _okButton
            Me.CancelButton = _cancelButton
        End Sub

        ''' <summary>
        ''' Button.OnClick sets the form's DialogResult to OK before raising Click, so every failure
        ''' path sets it back to None to keep the dialog open.
        ''' </summary>
        Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim keyConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(TK))
                Dim valueConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(TV))

                Dim temp As Dictionary(Of TK, TV) = New Dictionary(Of TK, TV)()
                ' The placeholder row for adding new entries is skipped. Every other row must
                ' convert, or the whole save is abandoned.
                For Each row As DataGridViewRow In _grid.Rows
                    If row.IsNewRow Then
                        Continue For
                    End If

                    Dim keyText As String = Convert.ToString(row.Cells(0).Value, CultureInfo.CurrentCulture)
                    Dim valText As String = Convert.ToString(row.Cells(1).Value, CultureInfo.CurrentCulture)

                    ' A blank key stops the save before conversion is attempted.
                    If String.IsNullOrWhiteSpace(keyText) Then
                        MessageBox.Show("Key cannot be empty.", "Invalid key", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Me.DialogResult = DialogResult.None
                        Return
                    End If

                    ' Conversion failures throw and end in the catch below.
                    Dim keyObj As Object = keyConverter.ConvertFromString(Nothing, CultureInfo.CurrentCulture, keyText)
                    Dim valObj As Object = Nothing

                    If String.IsNullOrWhiteSpace(valText) Then
                        ' For reference types/nullable, allow empty as null, otherwise error
                        If GetType(TV).IsValueType AndAlso Nullable.GetUnderlyingType(GetType(TV)) Is Nothing Then
                            MessageBox.Show("Value cannot be empty for this value type.", "Invalid value", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Me.DialogResult = DialogResult.None
                            Return
                        End If
                    Else
                        valObj = valueConverter.ConvertFromString(Nothing, CultureInfo.CurrentCulture, valText)
                    End If

                    Dim typedKey As TK = CType(keyObj, TK)
                    Dim typedValue As TV = CType(valObj, TV)

                    ' Duplicates are checked on converted keys, so for Integer keys "07" and "7"
                    ' both become 7 and are reported as duplicates.
                    If temp.ContainsKey(typedKey) Then
                        MessageBox.Show($"Duplicate key: {keyText}", "Duplicate key", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Me.DialogResult = DialogResult.None
                        Return
                    End If

                    temp.Add(typedKey, typedValue)
                Next

                ' Only reached after every row has converted, so a partly parsed dictionary is
                ' never exposed.
                Me.Result = temp
            Catch ex As Exception
                ' Any converter or cast error keeps the dialog open with the message shown.
                MessageBox.Show("Failed to parse key/value. " & ex.Message, "Parse error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = DialogResult.None
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string for Nothing and current-culture text otherwise, matching the
        ''' culture used when parsing.
        ''' </summary>
        Private Shared Function ToDisplay(ByVal obj As Object) As String
            If obj Is Nothing Then
                Return String.Empty
            End If
            Return Convert.ToString(obj, CultureInfo.CurrentCulture)
        End Function
    End Class
End Class
