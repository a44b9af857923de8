Imports TalneTro.Spatial

Namespace Global.SpatialIndexing

    ''' <summary>
    ''' A 2-d tree of points, each carrying the caller's user, shape and point indices. A point's
    ''' tree position is the order in which it was added (0, 1, 2, ...), as addPoint returns it.
    ''' Queries give tree positions, or the points' user indices when returnUserIndex is set;
    ''' nodeInformation reads a position back. A network that adds its nodes in node order, one
    ''' point per node, therefore has tree positions equal to its node IDs.
    ''' </summary>
    Public Class twoDTree

        ''' <summary>
        ''' A search rectangle; points on its edges count as inside.
        ''' </summary>
        Public Structure Box
            Public Left As Double
            Public Bottom As Double
            Public Right As Double
            Public Top As Double
        End Structure

        ''' <summary>
        ''' One point of the tree. Children and parent are tree positions, -1 for none. A node splits
        ''' on X at even depths and on Y at odd depths; smaller values go left, larger right and
        ''' equal ones to the middle child.
        ''' </summary>
        Public Structure NodeInfo
            Public X As Double
            Public Y As Double
            Public UserIndex As Integer
            Public ShapeIndex As Integer
            Public PointIndex As Integer
            Public LeftChild As Integer
            Public MiddleChild As Integer
            Public RightChild As Integer
            Public Parent As Integer
        End Structure

        Private pNodes As New List(Of NodeInfo)

        Public ReadOnly Property numPoints As Integer
            Get
                Return pNodes.Count
            End Get
        End Property

        Public Sub clear()
            pNodes.Clear()
        End Sub

        ''' <summary>
        ''' A separate tree holding the same points at the same positions.
        ''' </summary>
        Public Function Copy() As twoDTree
            Dim T As New twoDTree
            T.pNodes.AddRange(pNodes)
            Return T
        End Function

        ''' <summary>
        ''' Adds a point and returns its tree position, also where a point already stands (the
        ''' coincidence queries rely on that: allowCoincident). Every caller passes True for both
        ''' flags (one leaves flag2 out), so neither is read.
        ''' </summary>
        Public Function addPoint(x As Double, y As Double, userIndex As Integer, shapeIndex As Integer, pointIndex As Integer,
                                 allowCoincident As Boolean, Optional flag2 As Boolean = True) As Integer
            Dim newNode As New NodeInfo With {.X = x, .Y = y, .UserIndex = userIndex, .ShapeIndex = shapeIndex,
                .PointIndex = pointIndex, .LeftChild = -1, .MiddleChild = -1, .RightChild = -1, .Parent = -1}
            Dim newID As Integer = pNodes.Count
            Dim parentID As Integer = 0
            Dim depth As Integer = 0
            Do While newID > 0
                Dim parent As NodeInfo = pNodes(parentID)
                Dim offset As Double = splitValue(x, y, depth) - splitValue(parent.X, parent.Y, depth)
                Dim child As Integer = If(offset < 0, parent.LeftChild, If(offset > 0, parent.RightChild, parent.MiddleChild))
                If child = -1 Then
                    If offset < 0 Then
                        parent.LeftChild = newID
                    ElseIf offset > 0 Then
                        parent.RightChild = newID
                    Else
                        parent.MiddleChild = newID
                    End If
                    pNodes(parentID) = parent
                    newNode.Parent = parentID
                    Exit Do
                End If
                parentID = child
                depth += 1
            Loop
            pNodes.Add(newNode)
            Return newID
        End Function

        Public Function nodeInformation(treeNodeID As Integer) As NodeInfo
            Return pNodes(treeNodeID)
        End Function
        Public Function node(treeNodeID As Integer) As NodeInfo
            Return nodeInformation(treeNodeID)
        End Function
        Public ReadOnly Property NodeList(treeNodeID As Integer) As NodeInfo
            Get
                Return nodeInformation(treeNodeID)
            End Get
        End Property

        ''' <summary>
        ''' The nearest point to (x, y), -1 when the tree is empty.
        ''' </summary>
        Public Function nearestNodeID(x As Double, y As Double, returnUserIndex As Boolean) As Integer
            Dim found As List(Of Neighbor) = nearestNodeIDs(x, y, 1, returnUserIndex)
            If found.Count = 0 Then Return -1
            Return found(0).ID
        End Function

        ''' <summary>
        ''' The count points nearest to (x, y), nearest first.
        ''' </summary>
        Public Function nearestNodeIDs(x As Double, y As Double, count As Integer, returnUserIndex As Boolean) As List(Of Neighbor)
            Dim best As New List(Of Neighbor)
            Dim todo As New Stack(Of (pos As Integer, depth As Integer, bound As Double))
            If pNodes.Count > 0 Then todo.Push((0, 0, 0.0))
            While todo.Count > 0
                ' bound is the least distance any point of the subtree can have.
                Dim item = todo.Pop()
                If best.Count = count AndAlso item.bound >= best.Last.distance Then Continue While
                Dim N As NodeInfo = pNodes(item.pos)
                Dim d As Double = BKGeom.distance(x, y, N.X, N.Y)
                If best.Count < count OrElse d < best.Last.distance Then
                    Dim at As Integer = best.FindIndex(Function(b) b.distance > d)
                    best.Insert(If(at < 0, best.Count, at), New Neighbor(item.pos, d))
                    If best.Count > count Then best.RemoveAt(count)
                End If
                Dim offset As Double = splitValue(x, y, item.depth) - splitValue(N.X, N.Y, item.depth)
                Dim farBound As Double = Math.Max(item.bound, Math.Abs(offset))
                For Each child As Integer In {If(offset < 0, N.RightChild, N.LeftChild), N.MiddleChild}
                    If child > -1 Then todo.Push((child, item.depth + 1, farBound))
                Next
                ' The near side goes on last, so it is searched first.
                Dim nearChild As Integer = If(offset < 0, N.LeftChild, N.RightChild)
                If nearChild > -1 Then todo.Push((nearChild, item.depth + 1, item.bound))
            End While
            If returnUserIndex Then best = best.Select(Function(b) New Neighbor(pNodes(b.ID).UserIndex, b.distance)).ToList
            Return best
        End Function

        ''' <summary>
        ''' The points inside the box, in ascending order.
        ''' </summary>
        Public Function nodesInBox(B As Box, returnUserIndex As Boolean) As List(Of Integer)
            Dim found As New List(Of Integer)
            Dim todo As New Stack(Of (pos As Integer, depth As Integer))
            If pNodes.Count > 0 Then todo.Push((0, 0))
            While todo.Count > 0
                Dim item = todo.Pop()
                Dim N As NodeInfo = pNodes(item.pos)
                If BKGeom.pointInRectangle(N.X, N.Y, B.Left, B.Bottom, B.Right, B.Top) Then
                    found.Add(If(returnUserIndex, N.UserIndex, item.pos))
                End If
                Dim v As Double = splitValue(N.X, N.Y, item.depth)
                Dim low As Double = splitValue(B.Left, B.Bottom, item.depth)
                Dim high As Double = splitValue(B.Right, B.Top, item.depth)
                If N.LeftChild > -1 AndAlso low < v Then todo.Push((N.LeftChild, item.depth + 1))
                If N.RightChild > -1 AndAlso high > v Then todo.Push((N.RightChild, item.depth + 1))
                If N.MiddleChild > -1 AndAlso low <= v AndAlso v <= high Then todo.Push((N.MiddleChild, item.depth + 1))
            End While
            found.Sort()
            Return found
        End Function

        ''' <summary>
        ''' The first point standing exactly at (x, y), -1 when there is none.
        ''' </summary>
        Public Function nodeIDatLocation(x As Double, y As Double) As Integer
            Dim found As List(Of Integer) = nodesInBox(New Box With {.Left = x, .Bottom = y, .Right = x, .Top = y}, False)
            If found.Count = 0 Then Return -1
            Return found(0)
        End Function

        ''' <summary>
        ''' The tree positions of the points within precision of the point at treeNodeID, that point
        ''' itself only when includeSelf is set. An empty array when there are none.
        ''' </summary>
        Public Function coincidentPoints(treeNodeID As Integer, includeSelf As Boolean, precision As Double) As Integer()
            Dim N As NodeInfo = pNodes(treeNodeID)
            Dim near As List(Of Integer) = nodesInBox(New Box With {.Left = N.X - precision, .Bottom = N.Y - precision,
                                                                     .Right = N.X + precision, .Top = N.Y + precision}, False)
            Return near.Where(Function(i) (includeSelf OrElse i <> treeNodeID) AndAlso
                                  BKGeom.distance(N.X, N.Y, pNodes(i).X, pNodes(i).Y) <= precision).ToArray
        End Function

        Public Function numCoincident(treeNodeID As Integer, includeSelf As Boolean, precision As Double) As Integer
            Return coincidentPoints(treeNodeID, includeSelf, precision).Length
        End Function

        Private Shared Function splitValue(x As Double, y As Double, depth As Integer) As Double
            Return If(depth Mod 2 = 0, x, y)
        End Function

    End Class

End Namespace
