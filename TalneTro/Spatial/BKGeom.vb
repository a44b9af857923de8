Imports System.Drawing
Imports DotSpatial.Topology

Namespace Spatial

    ''' <summary>
    ''' How a path A-B meets a link C-D (see BKGeom.intersection). NodeIntersection means the path
    ''' passes through an end of the link, and that end is the point returned.
    ''' </summary>
    Public Enum eIntersectionType
        NoIntersection = -1
        Successful = 0
        NodeIntersection = 1
    End Enum

    ''' <summary>
    ''' Plane geometry on geoPoints, PointFs, Coordinates and x/y pairs, with Y pointing up. Signed
    ''' areas are positive for clockwise rings, as scGeomUtils.polygonArea and FS.ringIsClockwise
    ''' have them. Signed angles are positive counter-clockwise; bearings are measured from north
    ''' (+Y) clockwise toward east (+X).
    ''' </summary>
    Public Module BKGeom

#Region "points and distances"

        Public Function geo(C As Coordinate) As geoPoint
            Return New geoPoint(C.X, C.Y)
        End Function
        Public Function geo(P As PointF) As geoPoint
            Return New geoPoint(P.X, P.Y)
        End Function
        Public Function geo(x As Double, y As Double) As geoPoint
            Return New geoPoint(x, y)
        End Function

        Public Function distance(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
            Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        End Function
        Public Function distance(a As geoPoint, b As geoPoint) As Double
            Return distance(a.X, a.Y, b.X, b.Y)
        End Function
        Public Function distance(a As PointF, b As PointF) As Double
            Return distance(a.X, a.Y, b.X, b.Y)
        End Function
        ''' <summary>
        ''' Length of the line through the points in order; a ring counts its closing side only
        ''' when its first point is repeated at the end.
        ''' </summary>
        Public Function distance(pts As IEnumerable(Of geoPoint)) As Double
            Return distance(pts.Select(Function(p) p.X).ToArray, pts.Select(Function(p) p.Y).ToArray, False)
        End Function
        ''' <summary>
        ''' Length of the line through the x/y pairs; closeRing adds the side from the last pair back
        ''' to the first.
        ''' </summary>
        Public Function distance(x() As Double, y() As Double, closeRing As Boolean) As Double
            Dim sum As Double = 0
            For i As Integer = 1 To x.Length - 1
                sum += distance(x(i - 1), y(i - 1), x(i), y(i))
            Next
            If closeRing AndAlso x.Length > 1 Then sum += distance(x(x.Length - 1), y(y.Length - 1), x(0), y(0))
            Return sum
        End Function

        Public Function samePt(C1 As Coordinate, C2 As Coordinate, tolerance As Double) As Boolean
            Return distance(C1.X, C1.Y, C2.X, C2.Y) <= tolerance
        End Function

        Public Function midPoint(A As geoPoint, B As geoPoint) As geoPoint
            Return moveAlongLine(A, B, 0.5)
        End Function

        ''' <summary>
        ''' A + fraction * (B - A): 0 gives A, 1 gives B, values outside 0..1 extend the line.
        ''' </summary>
        Public Function moveAlongLine(A As geoPoint, B As geoPoint, fraction As Double) As geoPoint
            Return New geoPoint(A.X + fraction * (B.X - A.X), A.Y + fraction * (B.Y - A.Y))
        End Function

        ''' <summary>
        ''' Item 0 is (minX, minY) and item 1 is (maxX, maxY) of the points.
        ''' </summary>
        Public Function extentCorners(pts As IEnumerable(Of geoPoint)) As List(Of geoPoint)
            Return New List(Of geoPoint) From {New geoPoint(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y)),
                                               New geoPoint(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y))}
        End Function

#End Region

#Region "vectors, bearings and arcs"

        Public Function addVectors(a As geoPoint, b As geoPoint) As geoPoint
            Return New geoPoint(a.X + b.X, a.Y + b.Y)
        End Function

        Public Function scaleVector(v As geoPoint, s As Double) As geoPoint
            Return New geoPoint(v.X * s, v.Y * s)
        End Function

        ''' <summary>
        ''' The translation from a to b, i.e. b - a.
        ''' </summary>
        Public Function vectorFromPtToPt(a As geoPoint, b As geoPoint) As geoPoint
            Return New geoPoint(b.X - a.X, b.Y - a.Y)
        End Function

        ''' <summary>
        ''' The perpendicular offset from the infinite line A-B to P: P minus its foot on the line.
        ''' </summary>
        Public Function vectorFromLineToPoint(A As geoPoint, B As geoPoint, P As geoPoint) As geoPoint
            Return vectorFromPtToPt(projectPointToLine(P, A, B), P)
        End Function

        ''' <summary>
        ''' Radians from north (+Y) clockwise toward east (+X), in 0..2π: due east is π/2.
        ''' </summary>
        Public Function bearing(fromPt As geoPoint, toPt As geoPoint) As Double
            Return wrap2Pi(Math.Atan2(toPt.X - fromPt.X, toPt.Y - fromPt.Y))
        End Function

        ''' <summary>
        ''' The point dist away from start along bearingAngle (radians, as bearing gives them).
        ''' </summary>
        Public Function followVector(start As geoPoint, bearingAngle As Double, dist As Double) As geoPoint
            Return New geoPoint(start.X + dist * Math.Sin(bearingAngle), start.Y + dist * Math.Cos(bearingAngle))
        End Function

        ''' <summary>
        ''' True when the ray origin→testEnd lies in the sweep that turns clockwise from the ray
        ''' origin→endA to the ray origin→endB.
        ''' </summary>
        Public Function vectorClockwiseBetween(origin As geoPoint, endA As geoPoint, testEnd As geoPoint, endB As geoPoint) As Boolean
            Dim bA As Double = bearing(origin, endA)
            Return wrap2Pi(bearing(origin, testEnd) - bA) < wrap2Pi(bearing(origin, endB) - bA)
        End Function

        ''' <summary>
        ''' The point a fraction of the way along the arc about center that turns in direction from
        ''' P1 to P2. The radius runs from P1's to P2's distance, so for P1 and P2 at one distance the
        ''' points lie on that circle. The two directions give the two arcs that make the circle.
        ''' </summary>
        Public Function moveAlongCircle(P1 As geoPoint, P2 As geoPoint, direction As eClockDir, fraction As Double, center As geoPoint) As geoPoint
            Dim turn As Integer = If(direction = eClockDir.clockwise, -1, 1)
            Dim a1 As Double = Math.Atan2(P1.Y - center.Y, P1.X - center.X)
            Dim sweep As Double = wrap2Pi(turn * (Math.Atan2(P2.Y - center.Y, P2.X - center.X) - a1))
            Dim a As Double = a1 + turn * fraction * sweep
            Dim r As Double = distance(center, P1) + fraction * (distance(center, P2) - distance(center, P1))
            Return New geoPoint(center.X + r * Math.Cos(a), center.Y + r * Math.Sin(a))
        End Function

        ''' <summary>
        ''' Sin(π * fraction): 0 at both ends of 0..1 and 1 halfway.
        ''' </summary>
        Public Function sineWave(fraction As Double) As Double
            Return Math.Sin(Math.PI * fraction)
        End Function

        ''' <summary>
        ''' Moves, turns and scales every point by the similarity that carries oldVector's ends onto
        ''' newVector's ends.
        ''' </summary>
        Public Function VectorToVectorTransform(pts As List(Of geoPoint), oldVector As Tuple(Of geoPoint, geoPoint), newVector As Tuple(Of geoPoint, geoPoint)) As List(Of geoPoint)
            Dim o As geoPoint = vectorFromPtToPt(oldVector.Item1, oldVector.Item2)
            Dim n As geoPoint = vectorFromPtToPt(newVector.Item1, newVector.Item2)
            Dim d As Double = o.X * o.X + o.Y * o.Y
            ' k = n / o as complex numbers: its real part scales, its imaginary part turns.
            Dim kr As Double = (n.X * o.X + n.Y * o.Y) / d
            Dim ki As Double = (n.Y * o.X - n.X * o.Y) / d
            Dim result As New List(Of geoPoint)
            For Each P As geoPoint In pts
                Dim v As geoPoint = vectorFromPtToPt(oldVector.Item1, P)
                result.Add(New geoPoint(newVector.Item1.X + kr * v.X - ki * v.Y, newVector.Item1.Y + kr * v.Y + ki * v.X))
            Next
            Return result
        End Function

        Private Function wrap2Pi(a As Double) As Double
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function

#End Region

#Region "angles and directions"

        ''' <summary>
        ''' Angle at the vertex (vx, vy) from the ray to (x1, y1) to the ray to (x2, y2). Signed, it
        ''' is positive counter-clockwise, in -π..π, so the corners of a clockwise triangle taken as
        ''' (corner, previous, next) are positive; unsigned, it is 0..π.
        ''' </summary>
        Public Function angle(vx As Double, vy As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, inDegrees As Boolean, unsigned As Boolean) As Double
            Dim ax As Double = x1 - vx, ay As Double = y1 - vy
            Dim bx As Double = x2 - vx, by As Double = y2 - vy
            Dim a As Double = Math.Atan2(ax * by - ay * bx, ax * bx + ay * by)
            If unsigned Then a = Math.Abs(a)
            If inDegrees Then a = a * 180 / Math.PI
            Return a
        End Function
        Public Function angle(vertex As geoPoint, P1 As geoPoint, P2 As geoPoint, inDegrees As Boolean, unsigned As Boolean) As Double
            Return angle(vertex.X, vertex.Y, P1.X, P1.Y, P2.X, P2.Y, inDegrees, unsigned)
        End Function

        ''' <summary>
        ''' The compass direction nearest to the vector (x1, y1)→(x2, y2); None for a zero vector.
        ''' </summary>
        Public Function closestCardinalDirection(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As eCardinalDirection
            Dim dx As Double = x2 - x1, dy As Double = y2 - y1
            If dx = 0 AndAlso dy = 0 Then Return eCardinalDirection.None
            If Math.Abs(dy) >= Math.Abs(dx) Then Return If(dy > 0, eCardinalDirection.North, eCardinalDirection.South)
            Return If(dx > 0, eCardinalDirection.East, eCardinalDirection.West)
        End Function

        ''' <summary>
        ''' Where target lies for one facing heading: heading North and target East give right.
        ''' </summary>
        Public Function relativeOrientation(heading As eCardinalDirection, target As eCardinalDirection) As eRelativeOrientation
            Return CType(((target - heading) Mod 4 + 4) Mod 4, eRelativeOrientation)
        End Function

        ''' <summary>
        ''' Which side of the directed line (x1, y1)→(x2, y2) the point (px, py) is on.
        ''' </summary>
        Public Function side(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As eSide
            Return CType(Math.Sign(triangleArea(x1, y1, x2, y2, px, py)), eSide)
        End Function

        ''' <summary>
        ''' True when P is right of the directed line A→B or on it: every caller sets onLineIsRight,
        ''' so it is not read.
        ''' </summary>
        Public Function pointRightOfLine(A As geoPoint, B As geoPoint, P As geoPoint, onLineIsRight As Boolean) As Boolean
            Return triangleArea(A, B, P) >= 0
        End Function
        ''' <summary>
        ''' True when (px, py) is strictly right of the directed line (x1, y1)→(x2, y2).
        ''' </summary>
        Public Function pointRightOfLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, px As Double, py As Double) As Boolean
            Return triangleArea(x1, y1, x2, y2, px, py) > 0
        End Function

#End Region

#Region "lines and segments"

        ''' <summary>
        ''' Where P falls along A→B, measured on the line: 0 at A, 1 at B, below 0 or above 1 beyond
        ''' the ends.
        ''' </summary>
        Public Function lineProportion(A As geoPoint, B As geoPoint, P As geoPoint) As Double
            Dim dx As Double = B.X - A.X, dy As Double = B.Y - A.Y
            Return ((P.X - A.X) * dx + (P.Y - A.Y) * dy) / (dx * dx + dy * dy)
        End Function

        ''' <summary>
        ''' The foot of the perpendicular from P on the infinite line through A and B.
        ''' </summary>
        Public Function projectPointToLine(P As geoPoint, A As geoPoint, B As geoPoint) As geoPoint
            Return moveAlongLine(A, B, lineProportion(A, B, P))
        End Function

        ''' <summary>
        ''' The point of segment A-B nearest to P: the foot of the perpendicular, or the nearer end
        ''' when the foot falls beyond it (A itself when A and B coincide).
        ''' </summary>
        Public Function nearPtOnLineSeg(P As geoPoint, A As geoPoint, B As geoPoint) As geoPoint
            Dim t As Double = lineProportion(A, B, P)
            If Double.IsNaN(t) OrElse t < 0 Then t = 0
            If t > 1 Then t = 1
            Return moveAlongLine(A, B, t)
        End Function

        Public Function distanceToSegment(P As geoPoint, A As geoPoint, B As geoPoint) As Double
            Return distance(P, nearPtOnLineSeg(P, A, B))
        End Function

        ''' <summary>
        ''' Distance from P to the infinite line through A and B.
        ''' </summary>
        Public Function distanceFromPointToLine(P As geoPoint, A As geoPoint, B As geoPoint) As Double
            Return 2 * Math.Abs(triangleArea(A, B, P)) / distance(A, B)
        End Function
        ''' <summary>
        ''' Distance from (x, y) to the line A * x + B * y + C = 0 (see lineStandardEquation).
        ''' </summary>
        Public Function distanceFromPointToLine(x As Double, y As Double, A As Double, B As Double, C As Double) As Double
            Return Math.Abs(A * x + B * y + C) / Math.Sqrt(A * A + B * B)
        End Function

        ''' <summary>
        ''' Sets A, B and C so that A * x + B * y + C = 0 on the line through (x1, y1) and (x2, y2).
        ''' </summary>
        Public Sub lineStandardEquation(x1 As Double, y1 As Double, x2 As Double, y2 As Double, ByRef A As Double, ByRef B As Double, ByRef C As Double)
            A = y2 - y1
            B = x1 - x2
            C = x2 * y1 - x1 * y2
        End Sub

        ''' <summary>
        ''' True when (px, py) lies within tolerance of the segment (x1, y1)-(x2, y2).
        ''' </summary>
        Public Function pointOnLineSegment(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, tolerance As Double) As Boolean
            Return distanceToSegment(New geoPoint(px, py), New geoPoint(x1, y1), New geoPoint(x2, y2)) <= tolerance
        End Function
        Public Function pointOnLineSegment(P As Coordinate, A As Coordinate, B As Coordinate, tolerance As Double) As Boolean
            Return pointOnLineSegment(P.X, P.Y, A.X, A.Y, B.X, B.Y, tolerance)
        End Function
        ''' <summary>
        ''' The name TalneTro's dsUtils.geometry calls pointOnLineSegment by.
        ''' </summary>
        Public Function pointOnLine(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, tolerance As Double) As Boolean
            Return pointOnLineSegment(px, py, x1, y1, x2, y2, tolerance)
        End Function

        ''' <summary>
        ''' The point dist from M on the perpendicular to A→M, to the right of A→M (a negative dist
        ''' goes left). Going round a ring with the outside on the right, such as the hull ring of
        ''' polygon -1, that is outward.
        ''' </summary>
        Public Function perpendicularPoint(A As geoPoint, M As geoPoint, dist As Double) As geoPoint
            Dim len As Double = distance(A, M)
            Return New geoPoint(M.X + dist * (M.Y - A.Y) / len, M.Y - dist * (M.X - A.X) / len)
        End Function

        ''' <summary>
        ''' Meeting point of the infinite lines through A, B and through C, D; (NaN, NaN) for
        ''' parallel lines.
        ''' </summary>
        Public Function lineIntersection_infinite(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint
            Dim t, u As Double
            If Not lineParameters(A, B, C, D, t, u) Then Return New geoPoint(Double.NaN, Double.NaN)
            Return moveAlongLine(A, B, t)
        End Function

        ''' <summary>
        ''' Where the path A-B meets the link C-D. Successful gives the crossing point;
        ''' NodeIntersection gives the end of C-D that the path passes through (also when the path
        ''' runs along the link); NoIntersection when the segments do not meet.
        ''' </summary>
        Public Function intersection(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As Tuple(Of geoPoint, eIntersectionType)
            Const eps As Double = 0.000000001
            Dim t, u As Double
            If Not lineParameters(A, B, C, D, t, u) Then
                If triangleArea(A, B, C) = 0 Then
                    For Each N As geoPoint In {D, C}
                        Dim p As Double = lineProportion(A, B, N)
                        If p >= 0 AndAlso p <= 1 Then Return Tuple.Create(N, eIntersectionType.NodeIntersection)
                    Next
                End If
            ElseIf t >= -eps AndAlso t <= 1 + eps AndAlso u >= -eps AndAlso u <= 1 + eps Then
                If u <= eps Then Return Tuple.Create(C, eIntersectionType.NodeIntersection)
                If u >= 1 - eps Then Return Tuple.Create(D, eIntersectionType.NodeIntersection)
                Return Tuple.Create(moveAlongLine(A, B, t), eIntersectionType.Successful)
            End If
            Return Tuple.Create(New geoPoint(Double.NaN, Double.NaN), eIntersectionType.NoIntersection)
        End Function

        ''' <summary>
        ''' True when segments A-B and C-D meet, counting an end that touches the other segment
        ''' within tolerance unless excludeTouching is set; the meeting point goes to intersectionPt.
        ''' </summary>
        Public Function lineSegmentsIntersect(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, excludeTouching As Boolean, ByRef intersectionPt As geoPoint, tolerance As Double) As Boolean
            Dim t, u As Double
            If Not lineParameters(A, B, C, D, t, u) Then
                ' Parallel segments only touch, where one runs onto the other.
                If excludeTouching Then Return False
                For Each ends As geoPoint() In New geoPoint()() {({C, A, B}), ({D, A, B}), ({A, C, D})}
                    If distanceToSegment(ends(0), ends(1), ends(2)) <= tolerance Then
                        intersectionPt = ends(0)
                        Return True
                    End If
                Next
                Return False
            End If
            ' The tolerance is a distance, so it is turned into a share of each segment's length.
            Dim tolT As Double = tolerance / distance(A, B), tolU As Double = tolerance / distance(C, D)
            Dim meet As Boolean
            If excludeTouching Then
                meet = t > tolT AndAlso t < 1 - tolT AndAlso u > tolU AndAlso u < 1 - tolU
            Else
                meet = t >= -tolT AndAlso t <= 1 + tolT AndAlso u >= -tolU AndAlso u <= 1 + tolU
            End If
            If meet Then intersectionPt = moveAlongLine(A, B, t)
            Return meet
        End Function

        ''' <summary>
        ''' Sets t (along A→B) and u (along C→D) where the two lines meet; False for parallel lines.
        ''' </summary>
        Private Function lineParameters(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, ByRef t As Double, ByRef u As Double) As Boolean
            Dim rx As Double = B.X - A.X, ry As Double = B.Y - A.Y
            Dim sx As Double = D.X - C.X, sy As Double = D.Y - C.Y
            Dim denom As Double = rx * sy - ry * sx
            If denom = 0 Then Return False
            Dim qx As Double = C.X - A.X, qy As Double = C.Y - A.Y
            t = (qx * sy - qy * sx) / denom
            u = (qx * ry - qy * rx) / denom
            Return True
        End Function

#End Region

#Region "polygons"

        ''' <summary>
        ''' Signed shoelace area, positive for a clockwise ring (Y up): (0,0),(0,1),(1,1),(1,0) gives
        ''' 1. The ring may or may not repeat its first point. absoluteValue drops the sign.
        ''' </summary>
        Public Function polygonArea(x() As Double, y() As Double, absoluteValue As Boolean) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To x.Length - 1
                Dim j As Integer = (i + 1) Mod x.Length
                sum += (x(j) - x(i)) * (y(i) + y(j))
            Next
            If absoluteValue Then Return Math.Abs(sum / 2)
            Return sum / 2
        End Function
        Public Function polygonArea(pts As IEnumerable(Of geoPoint)) As Double
            Return polygonArea(pts.Select(Function(p) p.X).ToArray, pts.Select(Function(p) p.Y).ToArray, False)
        End Function
        Public Function polygonArea(pts As PointF()) As Double
            Return polygonArea(pts.Select(Function(p) CDbl(p.X)).ToArray, pts.Select(Function(p) CDbl(p.Y)).ToArray, False)
        End Function

        ''' <summary>
        ''' Signed area of the triangle, positive when A, B, C run clockwise.
        ''' </summary>
        Public Function triangleArea(A As geoPoint, B As geoPoint, C As geoPoint) As Double
            Return triangleArea(A.X, A.Y, B.X, B.Y, C.X, C.Y)
        End Function
        Public Function triangleArea(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double) As Double
            Return ((x2 - x1) * (y3 - y1) - (x3 - x1) * (y2 - y1)) / -2
        End Function

        ''' <summary>
        ''' Area centroid of the ring (either orientation, closing point optional); NaN coordinates
        ''' when the area is zero.
        ''' </summary>
        Public Function polygonCentroid(pts As IEnumerable(Of geoPoint)) As geoPoint
            Dim P() As geoPoint = pts.ToArray
            Dim a, cx, cy As Double
            For i As Integer = 0 To P.Length - 1
                Dim j As Integer = (i + 1) Mod P.Length
                Dim cross As Double = P(i).X * P(j).Y - P(j).X * P(i).Y
                a += cross
                cx += (P(i).X + P(j).X) * cross
                cy += (P(i).Y + P(j).Y) * cross
            Next
            Return New geoPoint(cx / (3 * a), cy / (3 * a))
        End Function
        Public Function polygonCentroid(pts As PointF()) As PointF
            Dim c As geoPoint = polygonCentroid(pts.Select(Function(p) geo(p)))
            Return New PointF(CSng(c.X), CSng(c.Y))
        End Function

        ''' <summary>
        ''' Kernel of a clockwise ring (polygonArea >= 0): the convex region, right of every side,
        ''' from which the whole ring is seen. Returned as a clockwise ring; empty when there is no
        ''' kernel.
        ''' </summary>
        Public Function polygonKernel(pts As IEnumerable(Of geoPoint)) As List(Of geoPoint)
            Dim ring As List(Of geoPoint) = pts.ToList
            Dim box As List(Of geoPoint) = extentCorners(ring)
            ' Starts from the bounding box, clockwise, and cuts away the left of each side in turn.
            Dim kernel As New List(Of geoPoint) From {box(0), New geoPoint(box(0).X, box(1).Y), box(1), New geoPoint(box(1).X, box(0).Y)}
            For i As Integer = 0 To ring.Count - 1
                Dim A As geoPoint = ring(i)
                Dim B As geoPoint = ring((i + 1) Mod ring.Count)
                If A = B Then Continue For
                Dim cut As New List(Of geoPoint)
                For k As Integer = 0 To kernel.Count - 1
                    Dim P As geoPoint = kernel(k)
                    Dim Q As geoPoint = kernel((k + 1) Mod kernel.Count)
                    Dim pIn As Boolean = triangleArea(A, B, P) >= 0
                    If pIn Then cut.Add(P)
                    If pIn <> (triangleArea(A, B, Q) >= 0) Then cut.Add(lineIntersection_infinite(A, B, P, Q))
                Next
                kernel = cut
                If kernel.Count < 3 Then Return New List(Of geoPoint)
            Next
            Return kernel
        End Function

        ''' <summary>
        ''' Even-odd test; the ring may or may not repeat its first point.
        ''' </summary>
        Public Function pointInPolygon(x As Double, y As Double, ringX() As Double, ringY() As Double) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = ringX.Length - 1
            For i As Integer = 0 To ringX.Length - 1
                If (ringY(i) > y) <> (ringY(j) > y) AndAlso
                   x < ringX(i) + (y - ringY(i)) * (ringX(j) - ringX(i)) / (ringY(j) - ringY(i)) Then inside = Not inside
                j = i
            Next
            Return inside
        End Function
        Public Function pointInPolygon(P As geoPoint, ring As IEnumerable(Of geoPoint)) As Boolean
            Return pointInPolygon(P.X, P.Y, ring.Select(Function(p2) p2.X).ToArray, ring.Select(Function(p2) p2.Y).ToArray)
        End Function

        ''' <summary>
        ''' True when (x, y) lies in the box, edges included.
        ''' </summary>
        Public Function pointInRectangle(x As Double, y As Double, minX As Double, minY As Double, maxX As Double, maxY As Double) As Boolean
            Return x >= minX AndAlso x <= maxX AndAlso y >= minY AndAlso y <= maxY
        End Function

#End Region

#Region "barycentric coordinates"

        ''' <summary>
        ''' Weights of P for the corners A, B, C in that order, as cCartogram.EuclideanToBarycentric
        ''' gives them: they sum to 1 and go negative outside the triangle.
        ''' </summary>
        Public Function EuclideanToBarycentric(P As PointF, A As PointF, B As PointF, C As PointF) As Double()
            Dim x0 As Double = A.X, y0 As Double = A.Y, x1 As Double = B.X, y1 As Double = B.Y
            Dim x2 As Double = C.X, y2 As Double = C.Y
            Dim det As Double = (y1 - y2) * (x0 - x2) + (x2 - x1) * (y0 - y2)
            Dim w0 As Double = ((y1 - y2) * (P.X - x2) + (x2 - x1) * (P.Y - y2)) / det
            Dim w1 As Double = ((y2 - y0) * (P.X - x2) + (x0 - x2) * (P.Y - y2)) / det
            Return {w0, w1, 1 - w0 - w1}
        End Function
        Public Function EuclideanToBarycentric(P As PointF, tri As PointF()) As Double()
            Return EuclideanToBarycentric(P, tri(0), tri(1), tri(2))
        End Function

        ''' <summary>
        ''' The weighted sum of the corners, the inverse of EuclideanToBarycentric.
        ''' </summary>
        Public Function BarycentricToEuclidean(w As Double(), tri As IEnumerable(Of PointF)) As PointF
            Dim corners() As PointF = tri.ToArray
            Dim x, y As Double
            For i As Integer = 0 To w.Length - 1
                x += w(i) * corners(i).X
                y += w(i) * corners(i).Y
            Next
            Return New PointF(CSng(x), CSng(y))
        End Function

#End Region

    End Module

End Namespace
