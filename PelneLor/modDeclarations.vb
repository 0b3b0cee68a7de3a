' Holds the Settings object shared across the program. It also has generic helpers that index a
' sequence by a named property through reflection, and lookups that return Nothing instead of
' throwing. The ToDictionary and ToDictionaryList helpers read each item's key with
' PropertyInfo.GetValue, so the name must match a public property of the element type.
Imports System.Data.SqlClient

Module modDeclarations
    ''' <summary>
    ''' Assigned by the service start and by the installer's after-install step before other code
    ''' reads it.
    ''' </summary>
    Public Settings As clsSettings

    <Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(Of Tkey, TValue)(ieSource As IEnumerable(Of TValue), strProperty As String) As Dictionary(Of Tkey, TValue)
        Dim dicReturn As New Dictionary(Of Tkey, TValue)
        Dim objProperty As Reflection.PropertyInfo = GetType(TValue).GetProperty(strProperty)

        For Each objItem In ieSource
            Dim objKey As Tkey = objProperty.GetValue(objItem)
            ' Duplicate keys keep the last item. For example, keys A, B, A give two entries, with
            ' A mapping to the third item.
            If dicReturn.ContainsKey(objKey) Then
                dicReturn(objKey) = objItem
            Else
                dicReturn.Add(objKey, objItem)
            End If
        Next

        Return dicReturn
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(Of TValue)(ieSource As IEnumerable(Of TValue), strProperty As String, Optional blnUpperCase As Boolean = False) As Dictionary(Of String, TValue)
        Dim dicReturn As New Dictionary(Of String, TValue)
        Dim objProperty As Reflection.PropertyInfo = GetType(TValue).GetProperty(strProperty)

        For Each objItem In ieSource
            ' The property value is converted to String. With upper-casing, keys that differ only
            ' in case merge, and the later item wins.
            Dim strKey As String = objProperty.GetValue(objItem)
            If blnUpperCase Then strKey = strKey.ToUpper
            If dicReturn.ContainsKey(strKey) Then
                dicReturn(strKey) = objItem
            Else
                dicReturn.Add(strKey, objItem)
            End If
        Next

        Return dicReturn
    End Function

    Public Function ToDictionaryList(Of TKey, TValue)(ieSource As IEnumerable(Of TValue), strProperty As String) As Dictionary(Of TKey, List(Of TValue))
        Dim dicReturn As New Dictionary(Of TKey, List(Of TValue))
        Dim objProperty As Reflection.PropertyInfo = GetType(TValue).GetProperty(strProperty)

        For Each objItem In ieSource
            Dim objKey As TKey = objProperty.GetValue(objItem)
            ' Groups items instead of overwriting them. For example, keys A, B, A give A a list of
            ' the first and third items, in source order.
            If dicReturn.ContainsKey(objKey) Then
                dicReturn(objKey).Add(objItem)
            Else
                dicReturn.Add(objKey, New List(Of TValue) From {objItem})
            End If
        Next

        Return dicReturn
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing key instead of throwing KeyNotFoundException. The Class
    ''' constraint makes Nothing a null reference.
    ''' </summary>
    Public Function Lookup(Of TKey As {Structure}, TValue As {Class})(dicSource As Dictionary(Of TKey, TValue), key As TKey) As TValue
        If dicSource.ContainsKey(key) Then
            Return dicSource(key)
        Else
            Return Nothing
        End If
    End Function

    Public Function Lookup(Of TKey As {Structure}, TValue As {Class})(dicSource As Dictionary(Of TKey, TValue), key As TKey?) As TValue
        ' A key without a value counts as missing.
        If key.HasValue AndAlso dicSource.ContainsKey(key.Value) Then
            Return dicSource(key.Value)
        Else
            Return Nothing
        End If
    End Function

    Public Function Lookup(Of TValue As {Class})(dicSource As Dictionary(Of String, TValue), key As String) As TValue
        ' The null check comes first because Dictionary.ContainsKey throws on a null key.
        If key IsNot Nothing AndAlso dicSource.ContainsKey(key) Then
            Return dicSource(key)
        Else
            Return Nothing
        End If
    End Function
End Module
