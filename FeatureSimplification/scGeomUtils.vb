Imports TalneTro.Spatial

Public Module scGeomUtils

    Public Enum eIntersectionType
        none = -1
        point = 0
        line = 1
    End Enum

    ''' <summary>
    ''' Returns the point at which the lines intersect or if there is no intersection then the return type will be none ... flag would be whether the lines touch 
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <param name="D"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function intersection(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As Tuple(Of geoPoint, eIntersectionType)
        ' A-B and C-D are treated as infinite lines, so the point may lie outside both segments.
        ' Comparisons are exact, so nearly parallel lines give a point far away.
        Dim intersectionPTnLINE As Tuple(Of geoPoint, eIntersectionType)
        If A.X = B.X Then 'the first line is vertical 
            If C.X = D.X Then 'bother lines are vertical 
                If A.X = C.X Then ' the two lines are the same 
                    ' For coincident lines, A is returned as a representative point.
                    intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(A, eIntersectionType.line)
                Else ' the lines are parallel but not touching
                    intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(Nothing, eIntersectionType.none)
                End If
            Else ' the first line is vertical the second is not 
                Dim m2 As Double = (D.Y - C.Y) / (D.X - C.X)
                Dim b2 As Double = C.Y - m2 * C.X
                Dim PT As geoPoint = New geoPoint(A.X, (b2 + m2 * A.X))
                intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(PT, eIntersectionType.point)
            End If

        ElseIf C.X = D.X Then ' the first line is not vertical but the secont is 
            Dim m1 As Double = (B.Y - A.Y) / (B.X - A.X)
            Dim b1 As Double = A.Y - m1 * A.X
            Dim PT As geoPoint = New geoPoint(C.X, b1 + (m1 * C.X))
            intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(PT, eIntersectionType.point)
        Else ' neither line is vertical 
            Dim m1 As Double = (B.Y - A.Y) / (B.X - A.X) 'slope of the first line 
            Dim m2 As Double = (D.Y - C.Y) / (D.X - C.X) ' slope of the second line 
            'now equations of the lines are y= A.y + m1(x-A.x) etc  just use A.y - m1*A.x to get the intercept 
            Dim b1 As Double = A.Y - m1 * A.X 'intercept of the first line 
            Dim b2 As Double = C.Y - m2 * C.X 'intercept of the second line 
            If m1 = m2 Then ' the lines are parallel 
                Dim u1 As Double = (C.X - A.X) / (B.X - A.X)
                Dim u2 As Double = (C.Y - A.Y) / (B.Y - A.Y)
                ' Two horizontal lines give u2 = 0 / 0 when they coincide, so C on A-B is tested directly.
                If u1 = u2 OrElse (B.Y = A.Y AndAlso C.Y = A.Y) Then
                    'in this case there exists a value of U that solves both equations and therefore D is on the line A-B 
                    intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(A, eIntersectionType.line)
                Else
                    ' the lines are parallel but not touching
                    intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(Nothing, eIntersectionType.none)
                End If
            Else ' solve for the one value of x we can get 
                'm1x+b1 = m2x+b2
                Dim x As Double = (-1.0 * (b1 - b2)) / (m1 - m2)
                Dim intPT As geoPoint = New geoPoint(x, b1 + (m1 * x))
                intersectionPTnLINE = New Tuple(Of geoPoint, eIntersectionType)(intPT, eIntersectionType.point)
            End If
        End If
        Return intersectionPTnLINE
    End Function

    Public Function polygonArea(pts As IEnumerable(Of geoPoint)) As Double
        Dim sum As Double = 0
        For i As Integer = 0 To pts.Count - 1
            Dim a = pts(i)
            Dim b As geoPoint
            If i = pts.Count - 1 Then
                b = pts(0)
            Else
                b = pts(i + 1)
            End If

            ' This is the trapezoid form of the shoelace sum, so clockwise rings (Y up) come out
            ' positive. Example: the square (0,0),(1,0),(1,1),(0,1) gives -1. The last point wraps
            ' to the first, so a repeated closing point adds nothing. Empty input gives 0.
            sum += ((b.X - a.X) * (a.Y + b.Y))
        Next
        Return sum / 2
    End Function

    Public Function distance(a As geoPoint, b As geoPoint) As Double
        Return Math.Sqrt(((b.X - a.X) ^ 2) + ((b.Y - a.Y) ^ 2))
    End Function

    Public Function pointToLineDistance(p As geoPoint, a As geoPoint, b As geoPoint) As Double
        Dim ARea As Double = Math.Abs(polygonArea({a, b, p}))
        Dim dist As Double = Distance(a, b)
        ' Twice the triangle area over its base is the height, i.e. the distance to the infinite
        ' line through a and b, not to the segment. Example: p(0,1), a(0,0), b(2,0) gives 1. If a
        ' equals b this is 0/0.
        Return (2 * ARea / dist)
    End Function

    'if the points A, B, then P  make a clockwise wind return is true else return false 
    Public Function isRight(A As geoPoint, B As geoPoint, P As geoPoint) As Boolean
        ' Collinear points (area 0) also count as right.
        If polygonArea({A, B, P}) >= 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Finds two points of a line that preserve area given an original line and a smoothed line. The AP line will span the area and also connect to similar angles with the original line as the smoothed line had 
    ''' areaPreservationLine  (A, B, C, D) 
    ''' Finds a line that runs from AB to CD and preserves the area
    ''' sets the lines as AB and CD. then finds E the intersection of the two lines 
    ''' areapreservationLine is the line y= mx + b where y = Ay*u + Ey*(1-u) and x=Ax*u + Ex*(1-u) then we move along the line a calculating b in a linear fashion while solving for u to pick an x or y 
    ''' u= (y-Ey)/(Ay-ey) and u= (x-ex)/(Ax-Ex) 
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <param name="D"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function areaPreservationLine(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint()
        Dim Apt As geoPoint, Ept As geoPoint
        Dim x As Double = D.Y - A.Y
        Dim y As Double = A.X - D.X
        ' The returned points lie on a line parallel to A-D, offset toward B and C by twice the
        ' signed area of A,B,C,D divided by the length of A-D. Example: A(0,0), B(0,1), C(1,1),
        ' D(1,0) gives cVal 2 and the line y = 2.
        Dim cVal As Double = -1.0 * A.X * B.Y + (A.Y - C.Y) * B.X + (B.Y - D.Y) * C.X + (C.Y * D.X)
        If x = 0 Then
            If y = 0 Then
                ' A and D coincide, so there is no direction for the line.
                Return Nothing
            Else
                Dim ay As Double = -1 * cVal / y
                Apt = New geoPoint(A.X, ay)
                Ept = New geoPoint(D.X, ay)
            End If
        ElseIf y = 0 Then
            Dim ax As Double = -1 * cVal / x
            Apt = New geoPoint(ax, A.Y)
            Ept = New geoPoint(ax, D.Y)
        Else
            ' Dividing by the larger of x and y keeps the division well conditioned. When A-D is
            ' steeper than 45 degrees, the Y values of A and D are kept and X is solved.
            If Math.Abs(x) > Math.Abs(y) Then ' we would step more efficiently using x 
                Apt = New geoPoint(((-1 * cVal) - (y * A.Y)) / x, A.Y)
                Ept = New geoPoint(((-1 * cVal) - (y * D.Y)) / x, D.Y)
            Else
                Apt = New geoPoint(A.X, ((-1 * cVal) - (x * A.X)) / y)
                Ept = New geoPoint(D.X, ((-1 * cVal) - (x * D.X)) / y)
            End If
        End If
        Return {Apt, Ept}
    End Function

    Public Function apSmoothExpand(A As geoPoint, E As geoPoint, D As geoPoint, Optional p As Double = 0.2) As Tuple(Of geoPoint, geoPoint)
        ' M is p of the way from E toward A, and N is p of the way from E toward D. The default
        ' 0.2 puts each a fifth along its arm.
        Dim M As geoPoint = BKGeom.addVectors(BKGeom.scaleVector(E, 1 - p), BKGeom.scaleVector(A, p))
        Dim N As geoPoint = BKGeom.addVectors(BKGeom.scaleVector(E, 1 - p), BKGeom.scaleVector(D, p))
        Dim ARea As Double = BKGeom.triangleArea(M, E, N)
        Dim AMdist As Double = Math.Abs(ARea / (distance(M, A) * Math.Sin(BKGeom.angle(A, D, E, False, False))))
        Dim NDdist As Double = Math.Abs(ARea / (distance(N, D) * Math.Sin(BKGeom.angle(D, A, E, False, False))))
        Dim MNdist As Double = distance(M, N)
        Dim u As Double = AMdist / MNdist
        Dim y As Double = NDdist / MNdist
        ' For collinear points, or A = D, a sine above is 0 and u or y is NaN or infinite; M and N,
        ' which then lie on A-E-D, are returned as they are.
        If Double.IsNaN(u + y) OrElse Double.IsInfinity(u + y) Then Return New Tuple(Of geoPoint, geoPoint)(M, N)
        ' z extends N-M past M by AMdist; w extends M-N past N by NDdist.
        Dim z As geoPoint = BKGeom.addVectors(BKGeom.scaleVector(M, 1 + u), BKGeom.scaleVector(N, -1 * u))
        Dim w As geoPoint = BKGeom.addVectors(BKGeom.scaleVector(N, 1 + y), BKGeom.scaleVector(M, -1 * y))
        Dim ARea1 As Double = polygonArea({A, E, D})
        Dim ARea2 As Double = polygonArea({A, z, w, D})
        Return New Tuple(Of geoPoint, geoPoint)(z, w)
    End Function

    ''' <summary>
    ''' Calculates a point based on the angle between AED and the ratio of lengths of EA to ED 
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="E"></param>
    ''' <param name="D"></param>
    ''' <param name="pwr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function angleWeightedTLPoint(A As geoPoint, E As geoPoint, D As geoPoint, Optional pwr As Double = 1) As geoPoint
        Dim tlpt As geoPoint = TuticLapainePoint(A, E, D)
        Dim ang As Double = BKGeom.angle(E, A, D, False, False) ' angle between angAED
        Dim distEA As Double = distance(A, E)
        Dim distED As Double = distance(D, E)
        ' R is 1 for equal arms, which makes the coefficient 0 whatever the angle.
        Dim R As Double = Math.Min(distEA, distED) / Math.Max(distEA, distED)
        Dim M As Double = 1 - R
        ' This is 0 for ang 0 and rises to 1 for ang pi. Example: EA 1, ED 2 and ang pi/2 give M
        ' 0.5, angularComp 0.0858, and a coefficient of 0.0429 at pwr 1 or 0.207 at pwr 2.
        Dim angularComp As Double = (1 - Math.Cos(Math.Abs(ang) / 2)) ^ 2
        Dim newDistanceCoeff As Double = (M * angularComp) ^ (1 / pwr)
        Dim FinalPT As geoPoint = BKGeom.moveAlongLine(E, tlpt, newDistanceCoeff)
        If Double.IsNaN(FinalPT.X) Then 'the weighted point can end up on the vertex. then use the midpoint of A and D
            FinalPT = BKGeom.moveAlongLine(A, D, 0.5)
        End If
        Return FinalPT
    End Function

    ''' <summary>
    ''' creates a smoothed line segment with one point in a line perpendicular via the midpoint of the TL line 
    ''' </summary>
    ''' <param name="A">Line segment start point</param>
    ''' <param name="E">Vertex point</param>
    ''' <param name="D">Line segment end point</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TuticLapainePoint(A As geoPoint, E As geoPoint, D As geoPoint) As geoPoint
        'smooth the line so that the area is preserved and the points trace the lines 
        ' first calculate and area preserving line for the smoothing 
        ' Coincident neighbours give no area preservation line, so the vertex stays where it is.
        If A = D Then Return E
        Dim preservationLine() As geoPoint = areaPreservationLine(A, E, E, D)
        'the area preservation line now runs perpendicular to the a - vertex - d line with the same area so now project straight onto it 
        Dim Cpt As geoPoint = BKGeom.projectPointToLine(A, preservationLine(0), preservationLine(1))
        Dim Dpt As geoPoint = BKGeom.projectPointToLine(D, preservationLine(0), preservationLine(1))
        Return BKGeom.midPoint(Cpt, Dpt) ' the linear approach to the area preservation lne is to make it go through the midpoint 
    End Function

    Public Function BKsmoothBC(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint()
        Dim bcDist As Double = distance(A, D)
        ' Coincident ends give no baseline, so B and C are returned unchanged.
        If bcDist = 0 Then Return {B, C}

        'smooth the line so that the area is preserved and the points trace the lines 
        ' first calculate and area preserving line for the smoothing 
        Dim preservationLine() As geoPoint = areaPreservationLine(A, B, C, D)
        'the area preservation line now runs through B projnt straight onto it 
        Dim Bpt As geoPoint = BKGeom.projectPointToLine(A, preservationLine(0), preservationLine(1))
        Dim Cpt As geoPoint = BKGeom.projectPointToLine(D, preservationLine(0), preservationLine(1))
        Dim DistRatio As Double = distance(Cpt, D) / bcDist

        Dim DistRatio1 As Double = 1 - (DistRatio / (DistRatio + 1))
        DistRatio1 = DistRatio / 3
        ' newB and newC sit symmetrically, DistRatio/3 in from each end of Bpt-Cpt.
        Dim newB As geoPoint = BKGeom.moveAlongLine(Bpt, Cpt, DistRatio1)
        Dim newC As geoPoint = BKGeom.moveAlongLine(Bpt, Cpt, 1 - DistRatio1)
        Return {newB, newC}
    End Function

    ''' <summary>
    ''' generates a smoothed point based on calculations outlined in the PhD thesis on area preservation in cartographic line simplification 
    ''' baselines are always drawn as A compares to D on a line with b and c as the variables to solve for 
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <param name="D"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function APsmoothBC(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint()
        Dim BmC As Double = distance(A, D)
        Dim ARea As Double = polygonArea({A, B, C, D, A})
        ' Below this length the baseline counts as zero.
        If BmC < 0.000000001 Then '0 distance lines should not happen but are often a result of TL smoothing 
            Return {B, C}
        ElseIf ARea = 0 Then ' the area is 0 then return the right distance 
            ' With no enclosed area, B and C go to roughly the thirds of A-D.
            Dim nnB As geoPoint = BKGeom.moveAlongLine(A, D, 0.333)
            Dim nnC As geoPoint = BKGeom.moveAlongLine(A, D, 0.667)
            Return {nnB, nnC}
        Else
            ' bc is the length of the new middle segment, a closed-form root in terms of the area
            ' and the base length. P is never negative because the square root is at least BmC
            ' squared.
            Dim P As Double = (432 * (ARea ^ 2) * ((Math.Sqrt(BmC ^ 4 + 16 * ARea ^ 2)) - (BmC ^ 2)))
            Dim Z As Double = (P ^ (1.0 / 3)) / 2 - 72 * ARea ^ 2 / (P ^ (1.0 / 3))
            Dim bc As Double = (-3 * BmC + Math.Sqrt(BmC ^ 2 + Z) + Math.Sqrt(2 * BmC ^ 2 - Z + 2 * BmC ^ 3 / Math.Sqrt(BmC ^ 2 + Z)) + BmC) / 3
            ' This is the trapezoid height, from area = (base + top) / 2 * height.
            Dim headDist As Double = (2 * ARea) / (BmC + bc)
            ' A zero P or a negative square root argument shows up here as NaN, and B and C are
            ' then returned unchanged.
            If Double.IsNaN(headDist) Then Return {B, C}
            Dim preservationLine() As geoPoint = areaPreservationLine(A, B, C, D)
            'the area preservation line now runs through B projnt straight onto it 
            Dim Bpt As geoPoint = BKGeom.vectorFromLineToPoint(preservationLine(0), preservationLine(1), A)
            Dim BptMag As Double = Math.Sqrt(Bpt.X ^ 2 + Bpt.Y ^ 2) ' the magnitude of bpt 
            ' The factor has magnitude |headDist| / |Bpt|, so the scaled vector has length
            ' headDist with its direction flipped.
            Dim ApreservationDist As Double = -1 * Math.Abs(headDist) / BptMag
            If Double.IsNaN(ApreservationDist) Then Return {B, C}
            Bpt = BKGeom.scaleVector(Bpt, ApreservationDist)
            Dim newpreservationPoint1 As geoPoint = BKGeom.addVectors(A, Bpt)
            Dim newPreservationPoint2 As geoPoint = BKGeom.addVectors(D, Bpt)
            ' This centres the new segment on the base. Example: BmC 3 and bc 1 give fractions 1/3
            ' and 2/3.
            Dim fracB As Double = (1 - (bc / BmC)) / 2
            Dim fracC As Double = 1 - fracB
            Dim newB As geoPoint = BKGeom.moveAlongLine(newpreservationPoint1, newPreservationPoint2, fracB)
            Dim newC As geoPoint = BKGeom.moveAlongLine(newpreservationPoint1, newPreservationPoint2, fracC)
            polygonArea({A, newB, newC, D})
            Return {newB, newC}
        End If
    End Function
End Module
