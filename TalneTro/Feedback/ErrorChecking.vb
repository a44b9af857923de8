Namespace Feedback
    Public Class ErrorChecking

        ''' <summary>
        ''' Guard for loops that must end: counts one more pass in loopCount and returns True once
        ''' the count has gone past maxLoops. The caller resets loopCount when a new walk starts.
        ''' </summary>
        Public Shared Function loopCheckExit(ByRef loopCount As Integer, maxLoops As Integer) As Boolean
            loopCount += 1
            Return loopCount > maxLoops
        End Function

    End Class
End Namespace
