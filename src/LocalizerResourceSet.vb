' Wraps a ResourceSet so string resources can be replaced by translations held in a Localizer.
' Each lookup builds a key from the base name, a dot and the resource name. If the localizer has
' that key, its value wins; otherwise the base string is registered with AddKey and returned.
' Non-string values bypass the localizer in GetObject and during enumeration. The nested
' enumerator applies the same rule entry by entry, so code that enumerates the set sees the same
' translated values as direct lookups.
Imports System.Resources
Imports System.Collections

Public Class LocalizerResourceSet
    Inherits ResourceSet

    Private _localizer As Localizer
    Private _baseNameField As String
    Private _baseResourceSet As ResourceSet

    ''' <summary>
    ''' Both resource managers pass the same name they load translations with, so keys built here
    ''' line up with the loaded ones.
    ''' </summary>
    Public Sub New(ByVal localizer As Localizer, ByVal baseNameField As String, ByVal baseResourceSet As ResourceSet)
        _localizer = localizer
        _baseNameField = baseNameField
        _baseResourceSet = baseResourceSet
    End Sub

    Public Overrides Function GetEnumerator() As System.Collections.IDictionaryEnumerator
        Return New LocalizerResourceSetEnumerator(_localizer, _baseNameField, _baseResourceSet.GetEnumerator)
    End Function

    Public Overrides Function GetObject(ByVal name As String) As Object
        Dim value As Object = _baseResourceSet.GetObject(name)
        ' Non-string values such as images return untouched. A string or a missing resource goes
        ' on to the localizer, and a missing one is never registered.
        If value IsNot Nothing AndAlso value.GetType IsNot GetType(String) Then
            Return value
        End If
        ' Example: base name "ZENTATOR.App.Form1" and name "label1.Text" give the key
        ' "ZENTATOR.App.Form1.label1.Text".
        Dim nameWithKey As String = _baseNameField & "." & name
        If _localizer.ContainsKey(nameWithKey) Then Return _localizer(nameWithKey)
        If value IsNot Nothing Then
            _localizer.AddKey(nameWithKey, value)
        End If
        Return value
    End Function

    Public Overrides Function GetObject(ByVal name As String, ByVal ignoreCase As Boolean) As Object
        ' Same rule as the overload above, with a case-insensitive lookup in the base set; the
        ' localizer key still uses the name exactly as passed.
        Dim value As Object = _baseResourceSet.GetObject(name, ignoreCase)
        If value IsNot Nothing AndAlso value.GetType IsNot GetType(String) Then
            Return value
        End If
        Dim nameWithKey As String = _baseNameField & "." & name
        If _localizer.ContainsKey(nameWithKey) Then Return _localizer(nameWithKey)
        If value IsNot Nothing Then
            _localizer.AddKey(nameWithKey, value)
        End If
        Return value
    End Function

    Public Overrides Function GetString(ByVal name As String) As String
        ' Unlike GetObject, there is no type check here. The base string, or Nothing, only decides
        ' whether a new key gets registered.
        Dim s As String = _baseResourceSet.GetString(name)
        Dim nameWithKey As String = _baseNameField & "." & name
        If _localizer.ContainsKey(nameWithKey) Then Return _localizer(nameWithKey)
        If s IsNot Nothing Then
            _localizer.AddKey(nameWithKey, s)
        End If
        Return s
    End Function

    Public Overrides Function GetString(ByVal name As String, ByVal ignoreCase As Boolean) As String
        Dim s As String = _baseResourceSet.GetString(name, ignoreCase)
        Dim nameWithKey As String = _baseNameField & "." & name
        If _localizer.ContainsKey(nameWithKey) Then Return _localizer(nameWithKey)
        If s IsNot Nothing Then
            _localizer.AddKey(nameWithKey, s)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Current, Entry and Value translate. Key returns the base enumerator's key unchanged.
    ''' </summary>
    Private Class LocalizerResourceSetEnumerator
        Implements IDictionaryEnumerator

        Private _localizer As Localizer
        Private _baseEnumerator As IDictionaryEnumerator
        Private _baseNameField As String

        Public Sub New(ByVal localizer As Localizer, ByVal baseNameField As String, ByVal baseEnumerator As IDictionaryEnumerator)
            _localizer = localizer
            _baseNameField = baseNameField
            _baseEnumerator = baseEnumerator
        End Sub

        Public ReadOnly Property Entry() As System.Collections.DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
            Get
                ' Goes through Current, so the entry's value is already translated.
                Return DirectCast(Current, DictionaryEntry)
            End Get
        End Property

        Public ReadOnly Property Key() As Object Implements System.Collections.IDictionaryEnumerator.Key
            Get
                Return _baseEnumerator.Key
            End Get
        End Property

        Public ReadOnly Property Value() As Object Implements System.Collections.IDictionaryEnumerator.Value
            Get
                Return Entry.Value
            End Get
        End Property

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Dim cur As DictionaryEntry = _baseEnumerator.Current
                ' Keys starting with ">" and non-string values pass through untouched, matching
                ' GetObject's bypass.
                If cur.Key.ToString.StartsWith(">") OrElse (cur.Value IsNot Nothing AndAlso cur.Value.GetType IsNot GetType(String)) Then
                    Return cur
                End If
                Dim nameWithKey As String = _baseNameField & "." & cur.Key.ToString
                If _localizer.ContainsKey(nameWithKey) Then
                    ' DictionaryEntry is a structure, so assigning Value changes only this local
                    ' copy, not the base set. The translation is redone on every read of Current.
                    cur.Value = _localizer(nameWithKey)
                ElseIf cur.Value IsNot Nothing Then
                    _localizer.AddKey(nameWithKey, cur.Value)
                End If
                Return cur
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' MoveNext and Reset delegate directly, so position and validity always follow the
            ' base enumerator.
            Return _baseEnumerator.MoveNext
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _baseEnumerator.Reset()
        End Sub

    End Class

End Class
