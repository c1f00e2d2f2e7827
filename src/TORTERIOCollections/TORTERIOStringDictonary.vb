Imports System.Collections.ObjectModel

Namespace TORTERIOCollections
''' <summary>
''' String values by string key, in the order the keys were first added. Keys ignore case, so "Typ"
''' and "TYP" are one entry; the spelling of the first Add is kept. Add with an existing key
''' replaces the value. Keys is indexable by position.
''' </summary>
Public Class TORTERIOStringDictonary

    Private pValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private pKeys As New List(Of String)
    Private pKeysView As ReadOnlyCollection(Of String)

    Public Sub New()
        pKeysView = New ReadOnlyCollection(Of String)(pKeys)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return pKeys.Count
        End Get
    End Property

    ''' <summary>
    ''' The keys in the order they were first added.
    ''' </summary>
    Public ReadOnly Property Keys As ReadOnlyCollection(Of String)
        Get
            Return pKeysView
        End Get
    End Property

    ''' <summary>
    ''' The value of a key, Nothing when the key is missing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal key As String) As String
        Get
            Dim ReturnValue As String = Nothing
            If key Is Nothing Then key = ""
            pValues.TryGetValue(key, ReturnValue)
            Return ReturnValue
        End Get
    End Property

    Public Function ContainsKey(ByVal key As String) As Boolean
        If key Is Nothing Then key = ""
        Return pValues.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Adds a key, or replaces the value of an existing key. A Nothing key is stored as "".
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal value As String)
        If key Is Nothing Then key = ""
        If Not pValues.ContainsKey(key) Then pKeys.Add(key)
        pValues(key) = value
    End Sub

End Class
End Namespace
