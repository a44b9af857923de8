' Stands in for Wintellect.PowerCollections, which no registry serves: only the members that
' cCartogram (Set) and cMedialAxis (MultiDictionary) call, on top of the framework's collections.
Namespace Wintellect.PowerCollections

    ''' <summary>
    ''' A set of distinct items.
    ''' </summary>
    Public Class [Set](Of T)
        Inherits HashSet(Of T)
    End Class

    ''' <summary>
    ''' A dictionary that holds a collection of values under each key; a missing key reads as an
    ''' empty collection.
    ''' </summary>
    Public Class MultiDictionary(Of TKey, TValue)
        Private ReadOnly pValues As New Dictionary(Of TKey, List(Of TValue))

        ''' <summary>
        ''' Its one caller allows duplicate values, so Add always appends; the flag is not read.
        ''' </summary>
        Public Sub New(allowDuplicateValues As Boolean)
        End Sub

        Public Sub Add(key As TKey, value As TValue)
            Dim values As List(Of TValue) = Nothing
            If Not pValues.TryGetValue(key, values) Then
                values = New List(Of TValue)
                pValues.Add(key, values)
            End If
            values.Add(value)
        End Sub

        Default Public ReadOnly Property Item(key As TKey) As ICollection(Of TValue)
            Get
                Dim values As List(Of TValue) = Nothing
                If pValues.TryGetValue(key, values) Then Return values.AsReadOnly
                Return New List(Of TValue)
            End Get
        End Property
    End Class

End Namespace
