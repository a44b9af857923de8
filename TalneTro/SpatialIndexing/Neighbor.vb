Namespace Global.SpatialIndexing

    ''' <summary>
    ''' A point found near another: its ID and how far it lies (map units from twoDTree, or edge
    ''' steps from DoublyConnectedEdgeList.nodeExtendedNeighbors).
    ''' </summary>
    Public Class Neighbor
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property distance As Double

        Public Sub New(id As Integer, dist As Double)
            Me.ID = id
            distance = dist
        End Sub
    End Class

End Namespace
