' Fills {tag} placeholders in a template with values registered under case-insensitive keys.
' SetData and the Item setter store each value either as finished text or, for reference objects
' other than strings, as an object. Resolve splits the template into literal and tag segments,
' then looks each tag up. A dotted tag such as {a.b.c} matches the longest registered prefix and
' reaches the remaining parts through public properties or fields by reflection. Stored data
' persists across calls until ClearData, so one instance can resolve many templates.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Reflection
Public Class TaggedString

#Region " Inner Classes "

    ''' <summary>
    ''' Stored entry kinds: DataSourceValue holds finished text, which a dotted tag cannot go past,
    ''' while DataSourceObject holds an object whose members the remaining tag parts can walk into.
    ''' </summary>
    Private MustInherit Class DataSource

    End Class

    <DebuggerDisplay("Value:{Value}")> _
    Private Class DataSourceValue
        Inherits DataSource
        ''' <summary>
        ''' Initializes a new instance of the <see cref="DataSourceValue" /> class.
        ''' </summary>
        ''' <param name="valueValue">The value.</param>
        Public Sub New(valueValue As String)
            _Value = valueValue
        End Sub

        Private _Value As String

        Public ReadOnly Property Value() As String
            Get
                Return _Value
            End Get
        End Property
    End Class

    <DebuggerDisplay("Object:{Value}")> _
    Private Class DataSourceObject
        Inherits DataSource
        ''' <summary>
        ''' Initializes a new instance of the <see cref="DataSourceObject" /> class.
        ''' </summary>
        ''' <param name="valueValue">The value.</param>
        Public Sub New(valueValue As Object)
            _Value = valueValue
        End Sub

        Private _Value As Object

        Public ReadOnly Property Value() As Object
            Get
                Return _Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Parsed template pieces: Resolve copies StringSegment text unchanged and looks up TagSegment
    ''' names.
    ''' </summary>
    Private MustInherit Class Segment

    End Class

    <DebuggerDisplay("Text:{Content}")> _
    Private Class StringSegment
        Inherits Segment
        Public Sub New(strString As String)
            Content = strString
        End Sub

        Private _Content As String

        Public Property Content() As String
            Get
                Return _Content
            End Get
            Set
                _Content = Value
            End Set
        End Property
    End Class

    <DebuggerDisplay("Tag:{TagName}")> _
    Private Class TagSegment
        Inherits Segment
        Public Sub New(strTagName As String)
            TagName = strTagName
        End Sub

        Private _TagName As String

        Public Property TagName() As String
            Get
                Return _TagName
            End Get
            Set
                _TagName = Value
            End Set
        End Property
    End Class

#End Region

#Region " Static Fields "
    ''' <summary>
    ''' Tag names are letters, digits, underscores and dots between braces. Braces around anything
    ''' else, such as {a b}, do not match and stay in the output as literal text.
    ''' </summary>
    Private Shared ReadOnly __tagExtract As Regex = New Regex("{([a-zA-Z0-9_\.]+)}")
#End Region

#Region " Public 'Set' and 'Clear' methods "

    ''' <summary>
    ''' Keys are lowercased on write and on lookup, which makes tags case-insensitive. A later
    ''' SetData on the same key replaces the earlier entry.
    ''' </summary>
    Private ReadOnly _dataSource As Dictionary(Of String, DataSource) = New Dictionary(Of String, DataSource)()

    ''' <summary>
    ''' Sets the data.
    ''' </summary>
    ''' <param name="tag">The tag.</param>
    ''' <param name="value">The value.</param>
    Public Sub SetData(tag As String, value As String)
        ' A Nothing value is still stored here, and Resolve then emits nothing for that tag.
        _dataSource(tag.ToLower()) = New DataSourceValue(value)
    End Sub

    ''' <summary>
    ''' Sets the data.
    ''' </summary>
    ''' <param name="tag">The tag.</param>
    ''' <param name="source">The source.</param>
    Public Sub SetData(tag As String, source As Object)
        ' Nothing is ignored rather than stored, so any earlier entry under the tag stays in
        ' place.
        If source Is Nothing Then
            Return
        End If

        ' After conversion every value type is a string, with dates and time spans in fixed
        ' formats. Only non-string reference objects take the DataSourceObject branch.
        source = ConvertValue(source)

        If source Is Nothing Then
            Return
        End If

        If TypeOf source Is String Then
            _dataSource(tag.ToLower()) = New DataSourceValue(DirectCast(source, String))
        Else
            _dataSource(tag.ToLower()) = New DataSourceObject(source)
        End If
    End Sub

    ''' <summary>
    ''' Sets the data under a tag, as SetData does.
    ''' </summary>
    Default Public WriteOnly Property Item(tag As String) As Object
        Set(value As Object)
            ' This always reaches the Object overload, which treats a String like the String
            ' overload except that Nothing is skipped.
            SetData(tag, value)
        End Set
    End Property

    ''' <summary>
    ''' Resolves the specified tagged string; an empty or missing template gives empty text.
    ''' </summary>
    Public Function ResolveTags(taggedString As String) As String
        ' Resolve hands its input straight to Regex.Matches, which throws on Nothing, so this
        ' wrapper short-circuits that case.
        Return If(String.IsNullOrEmpty(taggedString), String.Empty, Resolve(taggedString))
    End Function

    ''' <summary>
    ''' Clears the data.
    ''' </summary>
    Public Sub ClearData()
        _dataSource.Clear()
    End Sub

    ''' <summary>
    ''' Resolves the specified tagged string.
    ''' </summary>
    ''' <param name="taggedString">The tagged string.</param>
    ''' <returns></returns>
    Public Function Resolve(taggedString As String) As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim segments As List(Of Segment) = ParseTaggedString(taggedString)
        For Each currentSegment As Segment In segments
            If TypeOf currentSegment Is TagSegment Then
                Dim tagParts As String() = SplitTagPath(DirectCast(currentSegment, TagSegment).TagName)
                Dim value As String = ResolveTag(tagParts)
                ' Tags that resolve to Nothing, including unknown ones, are dropped from the
                ' output, while the literal text around them is kept.
                If value IsNot Nothing Then
                    sb.Append(value)
                End If
            ElseIf TypeOf currentSegment Is StringSegment Then
                sb.Append(DirectCast(currentSegment, StringSegment).Content)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Resolves the tag.
    ''' </summary>
    ''' <param name="tagParts">The tag parts.</param>
    ''' <returns></returns>
    Private Function ResolveTag(tagParts As String()) As String
        ' Tries the whole dotted path as a key, then ever shorter prefixes, moving each dropped
        ' last part to the front of objectTagPath. For {order.customer.name} with only "order"
        ' set, it tries "order.customer.name", then "order.customer", then "order", leaving
        ' objectTagPath as customer, name.
        Dim tagPath As LinkedList(Of String) = New LinkedList(Of String)(tagParts)
        Dim objectTagPath As LinkedList(Of String) = New LinkedList(Of String)()
        While tagPath.Any()
            Dim currentTag As String = String.Join(".", tagPath)
            If _dataSource.ContainsKey(currentTag.ToLower()) Then
                Dim entry As DataSource = _dataSource(currentTag.ToLower())

                If TypeOf entry Is DataSourceValue Then
                    ' A text entry has no members, so a path that continues past it gives Nothing.
                    If objectTagPath.Any() Then
                        Return Nothing
                    Else
                        Return DirectCast(entry, DataSourceValue).Value
                    End If
                ElseIf TypeOf entry Is DataSourceObject Then
                    If objectTagPath.Any() Then
                        Return ResolveTagObject(objectTagPath, DirectCast(entry, DataSourceObject).Value)
                    Else
                        ' An exact match on an object entry yields that object's ToString() text.
                        Return DirectCast(entry, DataSourceObject).Value.ToString()
                    End If
                End If
            End If

            objectTagPath.AddFirst(tagPath.Last.Value)
            tagPath.RemoveLast()
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the tag object.
    ''' </summary>
    ''' <param name="tagPath">The tag path.</param>
    ''' <param name="source">The source.</param>
    ''' <returns></returns>
    Private Shared Function ResolveTagObject(tagPath As LinkedList(Of String), source As Object) As String
        While tagPath.Any()
            ' Each part is looked up case-insensitively among public instance properties first,
            ' then among public instance fields. If neither exists, the whole tag resolves to
            ' Nothing.
            Dim pi As PropertyInfo = source.[GetType]().GetProperty(tagPath.First.Value, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty)
            If pi IsNot Nothing Then
                Dim newSource As Object = pi.GetValue(source)
                newSource = ConvertValue(newSource)

                If newSource Is Nothing Then
                    Return Nothing
                End If

                ' ConvertValue turns every value type into a string, so a string or value-type
                ' member ends the walk here and any remaining parts are not applied. For example,
                ' {order.total.x} gives the text of total.
                If TypeOf newSource Is String Then
                    Return DirectCast(newSource, String)
                Else
                    source = newSource
                    tagPath.RemoveFirst()
                End If
            Else
                Dim fi As FieldInfo = source.[GetType]().GetField(tagPath.First.Value, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty)
                If fi IsNot Nothing Then
                    Dim newSource As Object = fi.GetValue(source)
                    newSource = ConvertValue(newSource)

                    If newSource Is Nothing Then
                        Return Nothing
                    End If

                    If TypeOf newSource Is String Then
                        Return DirectCast(newSource, String)
                    Else
                        source = newSource
                        tagPath.RemoveFirst()
                    End If
                Else
                    Return Nothing
                End If
            End If
        End While

        ' This is reached only when every part named a reference object, and that object's
        ' ToString() is the result.
        Return If(source Is Nothing, Nothing, source.ToString())
    End Function

#End Region

#Region " Private parsing stuff "

    ''' <summary>
    ''' Splits the tag path.
    ''' </summary>
    ''' <param name="tag">The tag.</param>
    ''' <returns></returns>
    Private Shared Function SplitTagPath(tag As String) As String()
        ' Empty parts, as in {a..b} or {.a}, stay in the array and take part in the key lookups.
        Return tag.Split("."c)
    End Function

    ''' <summary>
    ''' Parses the tagged string.
    ''' </summary>
    ''' <param name="input">The tagged string.</param>
    ''' <returns></returns>
    Private Shared Function ParseTaggedString(input As String) As List(Of Segment)
        Dim lastIndex As Integer = 0
        Dim result As List(Of Segment) = New List(Of Segment)()
        For Each tagToken As Match In __tagExtract.Matches(input)
            ' For "Hi {name}!", the match sits at index 3 with length 6. This adds the text "Hi ",
            ' then the tag "name", and sets lastIndex to 9, so the tail step adds "!". Adjacent
            ' tags add no empty text between them.
            If tagToken.Groups(0).Index > lastIndex Then
                result.Add(New StringSegment(input.Substring(lastIndex, tagToken.Index - lastIndex)))
                lastIndex = tagToken.Index
            End If

            result.Add(New TagSegment(tagToken.Groups(1).Value))
            lastIndex = tagToken.Index + tagToken.Length
        Next

        ' Adds the trailing text after the last tag, or the whole input when no tag matched.
        If lastIndex < input.Length Then
            result.Add(New StringSegment(input.Substring(lastIndex)))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Converts the value.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <returns></returns>
    Private Shared Function ConvertValue(source As Object) As Object
        If source Is Nothing Then
            Return Nothing
        End If
        ' Value types other than dates and time spans become their ToString() text here, which is
        ' formatted with the current culture.
        If source.[GetType]().IsValueType AndAlso Not TypeOf source Is DateTime AndAlso Not TypeOf source Is TimeSpan Then
            Return source.ToString()
        End If

        If TypeOf source Is String Then
            Return DirectCast(source, String)
        End If

        If TypeOf source Is DateTime Then
            ' The / and : in a custom format are replaced by the current culture's date and time
            ' separators, so this text can vary by culture.
            Return DirectCast(source, DateTime).ToString("yyyy/MM/dd HH:mm:ss")
        End If

        If TypeOf source Is TimeSpan Then
            ' The escaped separators are literal, so 1 day, 2 hours, 3 minutes and 4 seconds gives
            ' "1 02:03:04".
            Return DirectCast(source, TimeSpan).ToString("d\ hh\:mm\:ss")
        End If

        ' Other reference objects are returned unchanged so that tag paths can walk into their
        ' members.
        Return source
    End Function
#End Region

End Class
