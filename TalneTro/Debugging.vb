''' <summary>
''' Holds developer checks. showPrivateBytes forces a garbage collection and gets the current
''' process. testSortedQueue times sortedQueue on random integers and checks that successive Peek
''' values never decrease.
''' </summary>
Public Class Debugging

    Public Shared Sub showPrivateBytes(processName As String)
        GC.Collect()
        Dim p As Process = System.Diagnostics.Process.GetCurrentProcess()
    End Sub

    Public Shared Sub testSortedQueue()
        Dim A As New TalneTro.Data.sortedQueue(Of Integer)()

        Dim maxNum As Integer = 100000
        Dim minNum As Integer = 10000
        Dim numRepeats As Integer = 10

        Dim allOK As Boolean = True
        ' Sizes run from 10,000 to 100,000 in steps of 10,000. The printed time covers all ten
        ' repeats of a size.
        For numDraws = minNum To maxNum Step minNum
            Dim sw As Stopwatch = Stopwatch.StartNew()
            For reps As Integer = 1 To numRepeats
                For i As Integer = 0 To numDraws - 1
                    A.Add(CInt(Rnd() * numDraws))
                Next

                Dim lastNum As Integer = A.Peek
                Dim OK As Boolean = True
                ' Pops numDraws − 1 times, comparing each new Peek with the previous one.
                For i As Integer = 1 To numDraws - 1
                    A.Pop()
                    If A.Peek < lastNum Then
                        OK = False
                    End If
                    lastNum = A.Peek
                Next
                If OK = False Then
                    allOK = False
                End If
            Next
            sw.Stop()
            Console.WriteLine(Str(numDraws) & vbTab & Str(sw.ElapsedMilliseconds))
        Next

        If allOK = True Then
            Console.WriteLine("All tests good.")
        Else
            Console.WriteLine("Sort order was not always correct.")
        End If

    End Sub

End Class
