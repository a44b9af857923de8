Imports System.Windows.Forms

Namespace Data

''' <summary>
''' General utility functions for dealing with data.
''' </summary>
Public Class sfUtils

    ''' <summary>
    ''' Gets a shapefile from a OpenFileDialog or SaveFileDialog
    ''' </summary>
    ''' <param name="forOpening">Whether the dialog will be used for opening files.</param>
    ''' <param name="dialogTitle">The title of the dialog, or "" for the default.</param>
    ''' <returns>A string of the filename selected, or "" if canceled.</returns>
    Public Shared Function getShapefile(ByVal forOpening As Boolean,
                                        Optional ByVal dialogTitle As String = "") As String

        ' Saving and opening use separate dialog types; both show only .shp files, and an empty
        ' title leaves the system default caption.
        If Not forOpening Then
            Dim sfd As New SaveFileDialog
            ' The filter is "label|pattern": the user sees the label, and *.shp is what gets
            ' matched.
            sfd.Filter = "Shapefiles (*.shp)|*.shp"
            If dialogTitle <> "" Then sfd.Title = dialogTitle
            If (sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Dim retval As String = sfd.FileName
                sfd.Dispose()
                Return retval
            Else
                sfd.Dispose()
                Return ""
            End If
        Else
            Dim ofd As New OpenFileDialog
            ' Reset runs before any property is set, so it cannot clear the filter or title
            ' applied below.
            ofd.Reset()
            ofd.Filter = "Shapefiles (*.shp)|*.shp"
            If dialogTitle <> "" Then ofd.Title = dialogTitle
            If (ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                ' The file name is copied out before Dispose, so the return value does not depend
                ' on the disposed dialog.
                Dim retval As String = ofd.FileName
                ofd.Dispose()
                Return retval
            Else
                ofd.Dispose()
                ' Cancel or close returns "", so callers test for an empty string rather than
                ' Nothing.
                Return ""
            End If
        End If

    End Function

End Class

''' <summary>
''' An implementation of a heap-based priority queue.
''' The generic type in this implementation must be comparable;
''' that is, it must implement IComparable;
''' that is, the type T must have a method CompareTo(that as T) as Integer.
''' The queue is implemented to be a smallest-first queue, where the soonest to come out of the queue is at the
''' "top of the hill"; that is, the smallest item.
''' 
''' Accordingly, if you want to implement a "Highest-first" queue,
''' simply reverse the semantics of the CompareTo method in the underlying
''' type T.
''' </summary>
''' <typeparam name="T">The type of the generic data being stored; must implement Icomparable.</typeparam>
Public Class sortedQueue(Of T As IComparable)

    ''' <summary>
    ''' This is an array-backed binary heap. The item at index i is never larger than its children
    ''' at 2i+1 and 2i+2, so index 0 always holds the smallest item.
    ''' </summary>
    Private data As List(Of T)

    Sub New()
        data = New List(Of T)
    End Sub

    ''' <summary>
    ''' Adds the item to the queue and reorders the queue.
    ''' IE, if the incoming item is "Lower" than the top of the hill, it goes to the top.
    ''' Otherwise, it's compared with subsequent items until it settles down to the correct
    ''' place in the queue based on comparison to other items in the queue.
    ''' </summary>
    Public Sub Add(ByVal item As T)
        data.Add(item)
        ' The new item starts in the last slot and moves upward while it is strictly smaller than
        ' its parent.
        Dim loc As Integer = data.Count - 1 ' always indexed from 0...
        Do While loc > 0
            ' Integer division maps both children to one parent; for example, slots 5 and 6 both
            ' have parent 2.
            Dim parentNode As Integer = (loc - 1) \ 2
            ' Strict less-than stops at an equal parent, so equal items never swap past each other
            ' on insert.
            If (data(loc).CompareTo(data(parentNode))) < 0 Then
                Dim temp As T = data(loc)
                data(loc) = data(parentNode)
                data(parentNode) = temp
                loc = parentNode
            Else
                loc = -1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Pops the highest priority ("top") item off the heap and reorders the
    ''' heap so that the new "top" item is the highest priority left in the heap.
    ''' Note:  this means that the item returned may not be the one
    ''' that was "added first", nor will ties be broken by order added.
    ''' </summary>
    Public Function Pop() As T
        ' On an empty queue this returns the default of T: null for reference types and a
        ' zero-like value for value types. Check Count first when T is a value type.
        If (data.Count = 0) Then
            Return Nothing
        End If
        Dim last As Integer = data.Count - 1
        Dim ret As T = data(0)
        ' Moving the last item into the root keeps the list contiguous before sifting down. With
        ' one item, it overwrites itself and is removed, which leaves last at -1 and skips the
        ' loop.
        data(0) = data(last)
        data.RemoveAt(last)
        last = last - 1

        Dim loc As Integer = 0
        Dim keepGoing As Boolean = True

        Do While keepGoing
            Dim child As Integer = (loc * 2) + 1
            ' A left child past last means loc is a leaf, so the heap rule already holds there.
            If (child > last) Then
                keepGoing = False

            Else
                ' determine which of the children to use
                ' in the event of a tie, this uses the right one
                Dim rightChild As Integer = child + 1
                If rightChild <= last Then
                    ' Promoting the smaller child keeps it no larger than its sibling, which ends
                    ' up beneath it.
                    If (data(rightChild).CompareTo(data(child))) <= 0 Then
                        child = rightChild
                    End If
                End If

                ' Sifting stops once the moving item is no larger than the chosen child, so equal
                ' items are left in place.
                If (data(loc).CompareTo(data(child))) <= 0 Then
                    keepGoing = False
                Else
                    ' swap
                    Dim temp As T = data(loc)
                    data(loc) = data(child)
                    data(child) = temp

                    loc = child
                End If
            End If
        Loop
        Return ret
    End Function

    ''' <summary>
    ''' Returns but does not remove the current "top" (highest priority) item.
    ''' </summary>
    Public Function Peek() As T
        ' Same empty-queue rule as Pop: the default of T comes back.
        If data.Count = 0 Then
            Return Nothing
        Else
            Return data.Item(0)
        End If
    End Function

    Public Function Count() As Integer
        Return data.Count
    End Function

    ''' <summary>
    ''' For debugging and testing; a readout of the queue in storage order, not sorted order
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Str reserves a leading space for the sign, so a count of 3 prints as "count =  3 |".
        ToString = "count = " & Str(data.Count) & " |"
        For Each i As T In data
            ToString = ToString & " " & i.ToString
        Next
    End Function

    ''' <summary>
    ''' Returns the item at the index in the internal storage container.
    ''' Useful for debugging and testing.
    ''' </summary>
    Public Function itemAt(ByVal index As Integer) As T
        ' Index 0 is the smallest item; the other indexes follow heap layout, not sorted order. An
        ' index outside 0 to Count-1 throws.
        itemAt = data.Item(index)
    End Function

    ''' <summary>
    ''' Checks that consistency holds;
    ''' For debugging and testing;
    ''' this method is needed if you believe
    ''' that there is inconsistency in the queue.
    ''' That is, you could use this to figure out
    ''' if you're calling something unsafely or not
    ''' in the right order, for instance.
    ''' 
    ''' Given the large number of checks, nothing should be called on this for production code runs.
    ''' </summary>
    Public Function IsConsistent() As Boolean

        If (data.Count = 0) Then
            ' Seems an empty queue should be consistent
            Return True
        Else
            Dim last As Integer = data.Count - 1
            ' Every parent is checked against both children; a parent larger than either child
            ' breaks the rule that Add and Pop rely on.
            For loc As Integer = 0 To data.Count - 1

                ' Need to check if this has a child
                Dim child As Integer = (2 * loc) + 1
                Dim rightChild As Integer = (2 * loc) + 2
                If child <= last Then
                    If (data(loc).CompareTo(data(child)) > 0) Then
                        Return False
                    End If
                End If
                If rightChild <= last Then
                    If (data(loc).CompareTo(data(rightChild)) > 0) Then
                        Return False
                    End If
                End If
            Next

            ' If we made it this far, yes, consistent!
            Return True
        End If
    End Function

End Class

''' <summary>
''' A dictionary structure with two sorted dictionaries;
''' one from keys to values (base), one from values to keys (value).
''' Designed so that it is very fast to look up things using either
''' the values or the keys. Fast, sorted access by keys or by values.
''' </summary>
Public Class BiSortedDictionary

    ' this is the base dictionary, regular order!
    Private pBaseDict As SortedDictionary(Of Integer, Double)

    ' this is the inverse dictionary
    Private pValueDict As SortedDictionary(Of Double, List(Of Integer))

    Private n As Integer

    ''' <summary>
    ''' Rule kept by add, changeValue and remove: each key sits in exactly one list, the one under
    ''' the value pBaseDict maps it to, and no list in pValueDict is ever empty.
    ''' </summary>
    Sub New()
        pBaseDict = New SortedDictionary(Of Integer, Double)
        pValueDict = New SortedDictionary(Of Double, List(Of Integer))
    End Sub

    ''' <summary>
    ''' Adds an associated pair of data items.
    ''' The "key" is the first integer.
    ''' The "value" is the associated Double.
    ''' </summary>
    ''' <param name="key">The key to be added.</param>
    ''' <param name="value">The value associated with that key.</param>
    ''' <returns>True if the add was successful, false if the key was already in the list.</returns>
    Public Function add(ByVal key As Integer, ByVal value As Double) As Boolean

        ' Keys are unique, so a duplicate key is refused without touching either dictionary.
        ' Duplicate values are allowed and share one list.
        If (pBaseDict.ContainsKey(key)) Then
            ' need to first make sure it is not there already
            Return False
        Else
            ' the only place we add things is with a pair;
            ' the base dictionary is trivial
            pBaseDict.Add(key, value)

            ' now we need to add it to the inverse 
            ' but, we may not already have the value in the pValueDict
            ' note that we don't want to add two entries...
            If pValueDict.ContainsKey(value) Then
                ' if that's the case, we need to add the key to the value list to be consistent!!
                pValueDict.Item(value).Add(key)
            Else
                ' if the key is not already an entry, then we need
                ' to add it now so we can create the associated list in the value dictionary
                pValueDict.Add(value, New Integer() {key}.ToList)

            End If
            ' return true since the "add" was successful
            Return True
        End If


    End Function

    ''' <summary>
    ''' Return True if the provided "key" has an associated value.
    ''' </summary>
    ''' <param name="key">The key to check</param>
    ''' <returns>True is key is in the collection.</returns>
    Public Function containsKey(ByVal key As Integer) As Boolean
        Return pBaseDict.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Return true if value has a Key that is associated with it.
    ''' </summary>
    ''' <param name="value">The value to check.</param>
    ''' <returns>True if value is in the collection.</returns>
    Public Function containsValue(ByVal value As Double) As Boolean
        Return pValueDict.ContainsKey(value)
    End Function

    ''' <summary>
    ''' Change the value associated with an existing key
    ''' </summary>
    ''' <param name="key">Key of existing entry in the collection.</param>
    ''' <param name="newValue">New value to be associated with the <paramref name="key"/>.</param>
    ''' <returns>True if successful, False if the key is not already in the collection.</returns>
    Public Function changeValue(ByVal key As Integer, ByVal newValue As Double) As Boolean
        ' An unknown key returns False and changes nothing.
        If pBaseDict.ContainsKey(key) Then
            ' Notice this is similar to remove and add logic, but refactored.
            ' This approach gives us a more direct and explicit implementation of this
            ' operation. 

            ' Manage the base dictionary; just set the value directly
            ' The base dictionary is simply a regular dictionary; we just have
            ' the key and set it to the value.

            Dim oldValue As Double = pBaseDict.Item(key)
            ' The old value must be read before overwriting, because it locates the list that
            ' still holds this key.
            pBaseDict.Item(key) = newValue

            ' manage the value dictionary.
            ' remove the key from the old entry
            ' if it's the last key for that value, remove that value from the dictionary
            ' if not, just remove the key from the entry's list

            If pValueDict.Item(oldValue).Count = 1 Then
                ' When this key is the only member, the whole entry goes, so no empty list is left
                ' for lowest or highest to index.
                pValueDict.Remove(oldValue)
            Else
                ' Keys within a list are unique, so removing the first match removes exactly this
                ' key.
                pValueDict.Item(oldValue).Remove(key)
            End If

            ' Now, simply add the new value and key, just like the "ADD" code.
            ' but, we may not already have the value in the pValueDict
            ' note that we don't want to add two entries...
            If pValueDict.ContainsKey(newValue) Then
                ' if that's the case, we need to add the key to the value list to be consistent!!
                pValueDict.Item(newValue).Add(key)
            Else
                ' if the key is not already an entry, then we need
                ' to add it now so we can create the associated list in the value dictionary
                pValueDict.Add(newValue, New Integer() {key}.ToList)

            End If
            ' If newValue equals oldValue and other keys share it, this key moves to the end of
            ' that list, which changes which key lowest or highest returns for that value.
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Remove pair with associated data item in all data structures.
    ''' </summary>
    ''' <param name="key">The key of the pair to be removed.</param>
    ''' <returns>True if successful, false if the key was not found.</returns>
    Public Function remove(ByVal key As Integer) As Boolean

        If (pBaseDict.ContainsKey(key)) Then
            ' find the value, store it, and then remove the pair from the base dictionary (easy)
            Dim value As Double = pBaseDict.Item(key)
            pBaseDict.Remove(key)

            ' now we need to find the corresponding value in the pValueDict and remove that too...
            ' we need to remove the key from the list of keys for that value
            ' if the key is the last one for that value, remove the value from the pValueDict too!
            If pValueDict.Item(value).Count = 1 Then
                pValueDict.Remove(value)
            Else
                ' An emptied value entry is dropped, the same as in changeValue.
                pValueDict.Item(value).Remove(key)
            End If

            ' return true since the remove was successful
            Return True
        Else
            ' the Key is not in the list
            ' return false since the remove was not successful
            Return False
        End If
    End Function

    ''' <summary>
    ''' Let's get queue-ish! Look at the pairs in the dictionary;
    ''' returns the pair associated with the lowest value and does not change the collection.
    ''' </summary>
    Public Function lowest() As KeyValuePair(Of Integer, Double)
        ' pValueDict enumerates in ascending value order, so First gives the smallest value. Among
        ' keys sharing it, Value(0) is the earliest-added one still holding that value.
        If pValueDict.Count = 0 Then
            ' On empty this returns the default pair, key 0 and value 0.0, which looks the same as
            ' a stored pair (0, 0.0); test count first.
            Return Nothing
        Else
            ' this gives an entry for the lowest value
            Dim valueEntry As KeyValuePair(Of Double, List(Of Integer)) = pValueDict.First

            ' here we just need the first one (order not vetted!!)
            Return New KeyValuePair(Of Integer, Double)(valueEntry.Value(0), valueEntry.Key)
        End If
    End Function

    ''' <summary>
    ''' Look at the pairs in the dictionary;
    ''' returns the pair associated with the highest value and does not change the collection.
    ''' </summary>
    Public Function highest() As KeyValuePair(Of Integer, Double)
        ' Last gives the largest value; ties resolve the same way as in lowest.
        If pValueDict.Count = 0 Then
            Return Nothing
        Else
            ' this gives an entry for the highest value
            Dim valueEntry As KeyValuePair(Of Double, List(Of Integer)) = pValueDict.Last

            ' here we just need the first one (order not vetted!!)
            Return New KeyValuePair(Of Integer, Double)(valueEntry.Value(0), valueEntry.Key)
        End If
    End Function

    ''' <summary>
    ''' Look at the pairs in the dictionary;
    ''' returns the pair associated with the lowest value and removes it from the collection.
    ''' </summary>
    ''' <returns>A key-value pair with smallest value, if it exists.</returns>
    Public Function popLowest() As KeyValuePair(Of Integer, Double)
        If pValueDict.Count = 0 Then
            Return Nothing
        Else
            ' remove takes out only this key; other keys with the same value stay and come out on
            ' later pops.
            Dim lowestPair As KeyValuePair(Of Integer, Double) = lowest()
            Me.remove(lowestPair.Key)
            Return lowestPair
        End If
    End Function

    ''' <summary>
    ''' Look at the pairs in the dictionary;
    ''' returns the pair associated with the highest value and removes it from the collection.
    ''' </summary>
    ''' <returns>A key-value pair with largest value, if it exists.</returns>
    Public Function popHighest() As KeyValuePair(Of Integer, Double)
        If pValueDict.Count = 0 Then
            Return Nothing
        Else
            Dim highestPair As KeyValuePair(Of Integer, Double) = highest()
            Me.remove(highestPair.Key)
            Return highestPair
        End If
    End Function

    Public ReadOnly Property count
        Get
            Return pBaseDict.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of keys, sorted by the key value if sortedByValue is false,
    ''' or sorted by associated (mapped) value if true.
    ''' </summary>
    Default Public ReadOnly Property keys(ByVal sortedByValue As Boolean) As List(Of Integer)
        Get
            ' Values come out in ascending order, and keys sharing a value keep their list order.
            ' With 1→2.5, 4→2.5 and 3→1.0 added in that order, this gives {3, 1, 4}.
            If sortedByValue Then
                Dim list As New List(Of Integer)
                For Each entry As List(Of Integer) In pValueDict.Values
                    list.AddRange(entry)
                Next
                Return list
            Else
                ' Ascending key order: {1, 3, 4} for the pairs above.
                Return pBaseDict.Keys.ToList
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of values, sorted by the value if sortedByValue is true,
    ''' ordered by the associated key otherwise.
    ''' </summary>
    Public ReadOnly Property values(ByVal sortedByValue As Boolean) As List(Of Double)
        Get
            If sortedByValue Then
                Dim list As New List(Of Double)
                For Each entry As KeyValuePair(Of Double, List(Of Integer)) In pValueDict
                    ' Add as many of entry.Key as there are associated keys in the list
                    For k As Integer = 1 To entry.Value.Count
                        list.Add(entry.Key)
                    Next
                Next
                Return list
            Else
                ' Ordered by key: {2.5, 1.0, 2.5} for the pairs above.
                Return pBaseDict.Values.ToList
            End If
        End Get
    End Property

    ''' <summary>
    ''' Test the structures internally for validity;
    ''' Makes sure the keys are synced between both structures
    ''' and has the same number of entries in each as well.
    ''' 
    ''' Should be True unless there's a serious bug.
    ''' </summary>
    Public ReadOnly Property isValid As Boolean
        Get
            ' All checks run even after one fails. The count check catches a key listed twice or
            ' under two values, which the two membership checks would pass.
            Dim valid As Boolean = True

            ' simply shows that every value is in both the base dictionary and the value dictionary
            For Each v As Double In pBaseDict.Values
                If Not pValueDict.ContainsKey(v) Then
                    valid = False
                End If
            Next

            ' simply shows that every key in the value dictionary is in the base dictionary
            ' note that the keys in the pValueDict can be quite complicated
            ' notice that it needs to be shown both ways
            For Each valEntry As List(Of Integer) In pValueDict.Values
                For Each k As Integer In valEntry
                    If Not pBaseDict.ContainsKey(k) = True Then
                        valid = False
                    End If
                Next
            Next

            ' Sum the number of keys, make sure they are equal!
            Dim count As Integer = 0
            For Each valEntry As List(Of Integer) In pValueDict.Values
                count = count + valEntry.Count
            Next
            If count <> pBaseDict.Count Then
                valid = False
            End If

            Return valid
        End Get
    End Property
End Class

End Namespace
