' Drives the segment-collapse simplification code by hand: a sorted queue is filled and emptied,
' the segment intersection helper is called on crossing, parallel and overlapping pairs, and a
' ten-point line is built into a simplification tree and then reduced. Results stay in locals and
' are not compared, so their values are seen by stepping through these subs.
Imports TalneTro.Data
Imports TalneTro.Spatial
Module SegmentCollapseUnitTests

    Public Sub testSortedSet()
        Dim s As New sortedQueue(Of collapseInfo)
        ' Several values repeat (1, 2, 3, 4 and 12), so equal keys reach the queue; CInt(Int(t))
        ' truncates each value to an integer for the first argument.
        Dim testcases() As Double = {3, 4, 1, 2, 4, 3, 1, 7, 2, 8, 9, 54, 2, 1, 66, 45, 14, 12, 3, 12}
        For Each t In testcases
            s.Add(New collapseInfo(CInt(Int(t)), 1, 2, 3, New geoPoint(1, 1), t))
        Next

        ' The bound s.Count is read once when the loop starts, so the loop runs 20 times even if
        ' each Pop shrinks the queue.
        For i As Integer = 1 To s.Count
            s.Pop()
        Next

    End Sub

    Private Sub getABCD(ByRef a As geoPoint, ByRef b As geoPoint, ByRef c As geoPoint, ByRef d As geoPoint, ByRef ax As Double, ByRef ay As Double, _
                        ByRef bx As Double, ByRef by As Double, ByRef cx As Double, ByRef cy As Double, ByRef dx As Double, ByRef dy As Double)
        a.X = ax : a.Y = ay
        b.X = bx : b.Y = by
        c.X = cx : c.Y = cy
        d.X = dx : d.Y = dy
    End Sub
    Private Sub testIntersection()

        Dim a As geoPoint, b As geoPoint, c As geoPoint, d As geoPoint
        Dim ax As Double = 0, ay As Double = 0 'A = (0,0)
        Dim bx As Double = 5, by As Double = 5 'B = (5,5)
        Dim cx As Double = 5, cy As Double = 0 'C = (5,0)
        Dim dx As Double = 0, dy As Double = 5 'D = (0,5)
        'Intersection Should be (2.5,2.5)
        getABCD(a, b, c, d, ax, ay, bx, by, cx, cy, dx, dy)
        Dim i = scGeomUtils.intersection(a, b, c, d)

        dy = 0 : dx = 0
        cy = 5 : cx = 0
        by = 0 : bx = 5
        ay = 5 : ax = 5
        ' The arguments are passed in swapped order, giving A=(0,0), B=(5,0), C=(0,5) and D=(5,5):
        ' two parallel horizontal segments.
        getABCD(a, b, c, d, dy, dx, cy, cx, by, bx, ay, ax)
        i = scGeomUtils.intersection(a, b, c, d)

        ax = 0 : ay = 0 'A = (0,0)
        bx = 0 : by = 5 'B = (0,5)
        cx = 5 : cy = 0 'C = (5,0)
        dx = 5 : dy = 5 'D = (5,5)
        'i should be nothing
        getABCD(a, b, c, d, ax, ay, bx, by, cx, cy, dx, dy)
        i = scGeomUtils.intersection(a, b, c, d)

        dy = 0 : dx = 0
        cy = 5 : cx = 0
        by = 2 : bx = 5
        ay = 2 : ax = -5
        ' The same swapped order gives A=(0,0), B=(5,0), C=(2,5) and D=(2,-5), so CD crosses AB at
        ' (2,0).
        getABCD(a, b, c, d, dy, dx, cy, cx, by, bx, ay, ax)
        i = scGeomUtils.intersection(a, b, c, d)

        ax = 0 : ay = 0 'A = (0,0)
        bx = 0 : by = 5 'B = (0,5)
        cx = 2 : cy = 5 'C = (2,5)
        dx = 2 : dy = 7 'D = (2,7)
        'i should be nothing
        getABCD(a, b, c, d, ax, ay, bx, by, cx, cy, dx, dy)
        ' AB and CD are both vertical and two units apart, so they never meet.
        i = scGeomUtils.intersection(a, b, c, d)

        dy = 1 : dx = 1
        cy = 5 : cx = 5
        by = 3 : bx = 3
        ay = 7 : ax = 7
        ' The swapped order gives A=(1,1), B=(5,5), C=(3,3) and D=(7,7): collinear segments that
        ' overlap from (3,3) to (5,5).
        getABCD(a, b, c, d, dy, dx, cy, cx, by, bx, ay, ax)
        i = scGeomUtils.intersection(a, b, c, d)

    End Sub
    Private Function tenPointLine() As List(Of geoPoint)
        Dim l As New List(Of geoPoint)
        l.Add(New geoPoint(0, 0))
        l.Add(New geoPoint(3, 1))
        l.Add(New geoPoint(2, 5))
        l.Add(New geoPoint(4, 6))
        l.Add(New geoPoint(5, 5))
        l.Add(New geoPoint(7, 4))
        l.Add(New geoPoint(7, 2))
        l.Add(New geoPoint(5, -1))
        l.Add(New geoPoint(6, -4))
        l.Add(New geoPoint(8, -1))
        Return l

    End Function
    Public Sub testSegmentCollapse()
        Dim t As List(Of simpleTreeNode) = SimplificationTree(tenPointLine, AddressOf placement_AP_EAmin, AddressOf semiDisplacement)

        SimplifiedLine(t, -1, 8)
    End Sub
End Module
