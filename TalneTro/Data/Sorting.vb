' Index sorting, permutation inversion and shuffling. SortIndex heapsorts an index array without
' moving X: heapify builds a max-heap, then the root is repeatedly swapped to the end and siftDown
' repairs the shrinking heap through the shared swap. Rank inverts the resulting order. The
' shuffles use VB Rnd after Randomize.
Namespace Data
Public Class Sorting
    ''' <summary>
    ''' Inverts a permutation of 0..n-1, so {2,0,1} gives {1,2,0}. This turns a SortIndex result
    ''' into each element's rank.
    ''' </summary>
    Public Shared Function Rank(IndexOfRank() As Integer) As Integer()
        Dim Result(UBound(IndexOfRank)) As Integer
        For i As Integer = 0 To UBound(Result)
            Result(IndexOfRank(i)) = i
        Next
        Rank = Result
    End Function

    'Find the index of largest element of X that is <= Target
    Private Function searchLow(ByVal Target As Double, ByVal X() As Double, ByVal xIndex() As Integer) As Integer
        'Note that the elements of X are indexed by the elements of xIndex
        Dim Low As Integer = 0
        Dim High As Integer = UBound(X)
        Dim mid As Integer = Int((Low + High) / 2)
        ' xIndex must order X ascending, as SortIndex output does. Low only rises from 0, so a
        ' Target below every element returns 0.
        While High - Low > 1
            If Target > X(xIndex(mid)) Then
                Low = mid
            Else : High = mid
            End If
            mid = Int((Low + High) / 2)
        End While
        Return Low
    End Function

    ''' <summary>
    ''' Comparisons read X(IndexOfRank(k)), so only the index array moves; for example, X = {3,1,2}
    ''' returns {1,2,0}.
    ''' </summary>
    Public Shared Function SortIndex(ByVal X() As Double) As Integer()
        ' Based on the Wikipedia heapsort
        Dim S As New Sorting
        ' performs an index sort of X so that X[i[k]] is in ascending order for increasing k.  Returns i.
        Dim IndexOfRank(UBound(X)) As Integer
        Dim count As Integer = UBound(X) + 1
        For i As Integer = 0 To count - 1
            IndexOfRank(i) = i
        Next
        S.heapify(X, IndexOfRank, count)

        Dim iEnd As Integer = count - 1
        Do Until iEnd <= 0
            ' The root holds the index of the largest remaining value. Moving it to iEnd fixes
            ' that slot, and then the new root sinks within the smaller heap.
            S.swap(IndexOfRank, iEnd, 0)
            iEnd -= 1
            S.siftDown(X, IndexOfRank, 0, iEnd)
        Loop
        SortIndex = IndexOfRank
    End Function

    Private Sub heapify(ByRef X() As Double, ByRef resultIndexOfRank() As Integer, count As Integer)

        ' The / yields a Double that the Int64 loop variable rounds, so count 4 starts at 2, a
        ' childless node that siftDown leaves at once. Working bottom-up means each subtree is
        ' already a heap before its root sinks.
        For start As Int64 = (count - 1) / 2 To 0 Step -1
            siftDown(X, resultIndexOfRank, start, count - 1)
        Next
    End Sub

    Private Sub siftDown(ByRef X() As Double, ByRef resultIndexOfRank() As Integer, start As Int64, ByRef finish As Integer)
        Dim root As Integer = start
        Dim child As Integer
        Do While root * 2 + 1 <= finish

            child = root * 2 + 1
            ' child < finish keeps the right child inside the heap, and ties pick the left child.
            If child < finish AndAlso X(resultIndexOfRank(child)) < X(resultIndexOfRank(child + 1)) Then
                child = child + 1
            End If

            ' Stops once the parent is at least as large as its larger child; otherwise the parent
            ' sinks one level and the check repeats.
            If X(resultIndexOfRank(root)) < X(resultIndexOfRank(child)) Then
                swap(resultIndexOfRank, root, child)
                root = child
            Else
                Exit Do
            End If
        Loop

    End Sub

    Private Sub swap(ByRef resultIndexOfRank() As Integer, p1 As Int64, p2 As Integer)
        Dim Temp = resultIndexOfRank(p1)
        resultIndexOfRank(p1) = resultIndexOfRank(p2)
        resultIndexOfRank(p2) = Temp
    End Sub

    Public Shared Sub shuffleInteger(ByRef intArray() As Integer)
        Dim n As Integer = intArray.Length
        Dim k As Integer
        Dim temp As Integer
        Randomize()
        For i As Int64 = 0 To n - 1
            ' Rnd is below 1, so k lies in i..n-1, which is the Fisher–Yates draw.
            k = i + Int(Rnd() * (n - i))
            temp = intArray(i)
            intArray(i) = intArray(k)
            intArray(k) = temp
        Next
    End Sub

    Public Shared Function getShuffledInteger(ByVal intArray() As Integer) As Integer()
        Dim newArray(UBound(intArray)) As Integer
        Dim order() As Integer
        ' The input stays untouched, and output slot i takes input element order(i).
        order = randomOrder(intArray.Length)
        For i As Integer = 0 To intArray.Length - 1
            newArray(i) = intArray(order(i))
        Next
        getShuffledInteger = newArray
    End Function
    Public Shared Function randomOrder(listLength As Integer) As Integer()
        'Creates a 1-dimensional array containing a random mix of the integers in [0,listLength-1]
        Dim result(listLength - 1) As Integer
        Randomize()
        For i As Int64 = 0 To listLength - 1
            result(i) = i
        Next
        Dim j As Int64
        Dim temp As Integer
        For i As Int64 = 0 To listLength - 1
            ' Uses the same draw as shuffleInteger. A listLength of 0 makes an empty array, and
            ' both loops skip.
            j = i + Int(Rnd() * (listLength - i))
            temp = result(i)
            result(i) = result(j)
            result(j) = temp
        Next
        Return result
    End Function

    Public Shared Function sequenceVector(ByVal numElements As Integer) As Integer()
        Dim v(numElements - 1) As Integer
        For i As Integer = 0 To numElements - 1
            v(i) = i
        Next
        Return v
    End Function

    Public Shared Function indexList(uniqueValues As IEnumerable(Of Integer)) As SortedList(Of Integer, Integer)
        'This routine creates a dictionary keyed by the System.Int32 values in the parameter list, and the corresponding 
        'value is the index of the key in ascending order.
        Dim result As New SortedList(Of Integer, Integer)
        Dim index As Integer = 0
        For Each i In uniqueValues
            ' Add throws on a repeated key. The index stored is the enumeration position, which is
            ' the ascending rank only when the input arrives sorted.
            result.Add(i, index)
            index += 1
        Next
        Return result
    End Function

End Class
End Namespace
