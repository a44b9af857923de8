Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports System.Drawing
Imports TalneTro.Spatial

Namespace dsUtils
    Public Class FS
        Public Shared Function featureSetToGeoJSON(ByVal FS As FeatureSet) As String
            Dim tabs As New List(Of String)
            ' tabs(i) holds i spaces for i = 0 to 16, so tabs(12) is twelve spaces of indent.
            For i As Int32 = 0 To 16
                Dim t As String = ""
                For k As Int32 = 1 To i
                    t &= " "
                Next
                tabs.Add(t)
            Next

            Dim geoJSON As String = ""
            Dim lastCol As DataColumn = FS.DataTable.Columns(FS.DataTable.Columns.Count - 1)
            ' There must be at least one feature and one column, because the last of each is
            ' looked up here. Trailing commas are left off by comparing against them.
            Dim lastFid As Int32 = FS.GetFeature(FS.NumRows - 1).Fid
            geoJSON &= "{" & vbCrLf
            geoJSON &= tabs(2) & """type"":""FeatureCollection""," & vbCrLf
            geoJSON &= tabs(2) & """name"":""" & FS.Name & """," & vbCrLf
            geoJSON &= tabs(2) & """features"":" & vbCrLf
            geoJSON &= tabs(4) & "[" & vbCrLf
            For Each feat As IFeature In FS.Features
                geoJSON &= tabs(6) & "{" & vbCrLf
                geoJSON &= tabs(8) & """type"":""Feature""," & vbCrLf
                geoJSON &= tabs(8) & """properties"":" & vbCrLf
                geoJSON &= tabs(10) & "{" & vbCrLf
                For Each col As DataColumn In FS.DataTable.Columns
                    geoJSON &= tabs(12) & """" & col.ColumnName & """: "
                    ' String columns are quoted and other values are written as text without
                    ' quotes.
                    If TalneTro.Data.Table.columnIsStringInJSON(col) Then
                        'add quotes for a String, escaping what JSON does not take as it is
                        geoJSON &= """" & (feat.DataRow(col) & "").Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t") & """"
                    Else
                        ' Str spells True, False and Null as VB does; JSON takes them in lower case.
                        Dim s As String = Str(feat.DataRow(col)).Trim.ToLower
                        If IsNumeric(feat.DataRow(col)) And s.TrimStart("-"c).StartsWith(".") Then s = s.Insert(s.IndexOf("."), "0")
                        geoJSON &= s
                    End If
                    If col IsNot lastCol Then geoJSON &= ","
                    geoJSON &= vbCrLf
                Next
                geoJSON &= tabs(10) & "}," & vbCrLf

                '''''''''
                ' geometry
                geoJSON &= tabs(8) & """geometry"":" & vbCrLf
                geoJSON &= tabs(10) & "{" & vbCrLf
                geoJSON &= """type"": """
                ' Brackets around each geometry: 2 for a polygon (around it and around each ring),
                ' 1 for a line, none for a point.
                Dim brackets As Int32 = 0
                Select Case feat.FeatureType

                    ' Every feature is written as a multi-part type because every geometry of the
                    ' feature goes into one coordinates array.
                    Case DotSpatial.Topology.FeatureType.Polygon
                        geoJSON &= "MultiPolygon"
                        brackets = 2

                    Case DotSpatial.Topology.FeatureType.Point
                        geoJSON &= "MultiPoint"

                    Case DotSpatial.Topology.FeatureType.MultiPoint
                        geoJSON &= "MultiPoint"

                    Case DotSpatial.Topology.FeatureType.Line
                        geoJSON &= "MultiLineString"
                        brackets = 1
                End Select
                geoJSON &= """," & vbCrLf

                ''''''''
                ' coordinates (array of coordinate arrays)

                ' outline
                geoJSON &= tabs(12) & """coordinates"":" & vbCrLf
                geoJSON &= tabs(14) & "[ " & vbCrLf

                ' each geometry
                For n = 0 To feat.NumGeometries - 1
                    ' A polygon is bracketed around its rings and each ring or line around its
                    ' positions, giving the nesting of MultiPolygon and MultiLineString; a point
                    ' is a position of the MultiPoint itself.
                    If brackets = 2 Then geoJSON &= tabs(16) & "[ "

                    Dim g As IBasicGeometry = feat.GetBasicGeometryN(n)
                    ' The shell and each hole of a polygon are rings of their own.
                    Dim rings As IBasicGeometry() = {g}
                    If TypeOf g Is IPolygon Then rings = {CType(g, IPolygon).Shell}.Concat(CType(g, IPolygon).Holes).ToArray

                    ' each ring
                    For r = 0 To rings.Length - 1
                        If brackets > 0 Then geoJSON &= tabs(16) & "[ "
                        ' each coordinate, written with a leading zero whatever the culture
                        Dim numC As Int32 = rings(r).Coordinates.Count
                        For c = 0 To numC - 1
                            Dim crd As Coordinate = rings(r).Coordinates(c)
                            geoJSON &= tabs(16) & "[ " & crd.X.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & crd.Y.ToString(Globalization.CultureInfo.InvariantCulture) & " ]"
                            If c <> numC - 1 Then geoJSON &= ","
                            geoJSON &= vbCrLf
                        Next
                        If brackets > 0 Then geoJSON &= tabs(16) & " ]"
                        If r <> rings.Length - 1 Then geoJSON &= "," & vbCrLf
                    Next

                    If brackets = 2 Then geoJSON &= " ]"
                    If n <> feat.NumGeometries - 1 Then geoJSON &= ","
                    geoJSON &= vbCrLf
                Next

                geoJSON &= tabs(14) & "]" & vbCrLf
                geoJSON &= tabs(10) & "}" & vbCrLf
                geoJSON &= tabs(6) & "}"
                ' A comma separates features, so the last feature's Fid must not be shared by an
                ' earlier one.
                If feat.Fid <> lastFid Then geoJSON &= ","
                geoJSON &= vbCrLf

            Next
            ' This closes the features array and then the root object.
            geoJSON &= tabs(4) & "  ]" & vbCrLf
            geoJSON &= "}"
            Return geoJSON
        End Function

        ''' <summary>
        ''' Add a field to the DataTable of a FeatureSet
        ''' </summary>
        ''' <param name="Tab"></param>
        ''' <param name="fieldName"></param>
        ''' <param name="typeVar"></param>
        ''' <returns>index of the new column</returns>
        ''' <remarks></remarks>
        Public Shared Function addField(ByVal Tab As DataTable, ByVal fieldName As String, ByVal typeVar As Object)
            ' A missing sample value or an empty name returns -1 and adds nothing.
            If typeVar Is Nothing Then Return -1
            If fieldName = "" Then Return -1
            ' The column type comes from the runtime type of the sample value, so passing 0.0
            ' gives a Double column.
            Dim dc As New DataColumn(fieldName, typeVar.GetType)
            ' A name already in the table makes DataColumnCollection.Add throw
            ' DuplicateNameException.
            Tab.Columns.Add(dc)
            Return Tab.Columns.Count - 1
        End Function

        ''' <summary>
        ''' Add a field to the DataTable of a FeatureSet
        ''' </summary>
        ''' <param name="FS"></param>
        ''' <param name="fieldName"></param>
        ''' <param name="typeVar"></param>
        ''' <returns>index of the new column</returns>
        ''' <remarks></remarks>
        Public Shared Function addField(ByVal FS As FeatureSet, ByVal fieldName As String, ByVal typeVar As Object) As Int32
            Return addField(FS.DataTable, fieldName, typeVar)
        End Function

        Public Shared Function nextVertex(ByVal feat As Feature, ByVal vertexID As Int32) As Int32
            Dim partEndIDs As New List(Of Int32)

            For Each part As PartRange In feat.ShapeIndex.Parts
                partEndIDs.Add(part.EndIndex)
            Next

            ' A vertex ID that ends a part needs special handling, and any other ID just steps to
            ' ID + 1.
            If partEndIDs.Contains(vertexID) Then
                If feat.FeatureType = DotSpatial.Topology.FeatureType.Polygon Then
                    Dim i As Int32 = partEndIDs.IndexOf(vertexID)
                    ' For a polygon, the end of a part wraps to the start of the same part. With
                    ' parts ending at 4 and 9, vertex 9 gives 5 and vertex 4 gives 0.
                    If i = 0 Then Return 0
                    Return partEndIDs(i - 1) + 1
                Else
                    ' Non-polygon parts are open, so there is no next vertex past a part end.
                    Return -1
                End If
            End If
            Return vertexID + 1
        End Function

        ''' <summary>
        ''' Import a shapefile so that its FeatureType is in alignment with its ShapeType.  This is how it SHOULD be, but the underlying DotSpatial
        ''' functions either make an error on shapefile import, or it makes a big mess when writing a multipolygon with holes.
        ''' </summary>
        ''' <param name="shapeFileName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function loadInFeatureMode(ByVal shapeFileName As String) As FeatureSet
            Dim FS As FeatureSet = FeatureSet.OpenFile(shapeFileName)
            Dim outFS As New FeatureSet(FS.FeatureType)

            'coppy DataTable schema
            Dim dt = FS.DataTable
            For c = 0 To (dt.Columns.Count - 1)
                Dim columnName As String = dt.Columns(c).ColumnName
                Dim type As System.Type = dt.Columns(c).DataType
                outFS.DataTable.Columns.Add(New DataColumn(columnName, type))
            Next
            dt = Nothing

            ' The new set keeps the source FeatureType. InitializeVertices then builds its vertex
            ' arrays and shape indices from the assigned features.
            outFS.Features = FS.Features
            outFS.DataTable = FS.DataTable
            outFS.InitializeVertices()

            outFS.Projection = FS.Projection
            outFS.Name = FS.Name

            Return outFS

        End Function

        ''' <summary>
        ''' Move the coordinate of a vertex
        ''' </summary>
        ''' <param name="FS">FeatureSet</param>
        ''' <param name="FID">Feature ID</param>
        ''' <param name="CID">Coordinate ID</param>
        ''' <param name="newC">New Coordinate</param>
        ''' <remarks></remarks>
        Public Shared Sub editMoveCoordinate(ByVal FS As FeatureSet, ByVal FID As Int32, ByVal CID As Int32, ByVal newC As Coordinate)
            ' FID is the row index for GetFeature. CID indexes the whole coordinate list across
            ' all parts, and Z is left unchanged. Events are suspended for the edit, so the
            ' resume after it leaves a caller's own suspension in place.
            FS.Features.SuspendEvents()
            FS.GetFeature(FID).Coordinates(CID).X = newC.X
            FS.GetFeature(FID).Coordinates(CID).Y = newC.Y
            FS.Features.ResumeEvents()
        End Sub

        Public Shared Function ringIsClockwise(ByVal Ring As ILinearRing) As Boolean
            Dim X(), Y() As Double
            conversion.ringToXYarrays(Ring, X, Y)
            ' A positive signed area counts as clockwise, so a zero-area ring returns False.
            If Spatial.BKGeom.polygonArea(X, Y, False) > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Rebuild a shapefile where the feature type is consistent with the shape type.  This is needed when the FeatureType is Polygon, but there
        ''' are MultiPolygon shapes and lines, and upon export, the lines are gone, and the multipolygos are destroyed
        ''' </summary>
        ''' <param name="FS">FeatureSet</param>
        ''' <remarks></remarks>
        Public Shared Sub rebuildFeatureSet(ByRef FS As FeatureSet)
            ' FS is ByRef, so the caller's variable is replaced by the rebuilt set.
            Dim newFS As New FeatureSet(FS.FeatureType)
            newFS.Features.SuspendEvents()
            newFS.Features = FS.Features
            newFS.DataTable = FS.DataTable
            newFS.InitializeVertices()
            newFS.Name = FS.Name
            newFS.Projection = FS.Projection
            newFS.Features.ResumeEvents()
            FS = newFS
        End Sub

        ''' <summary>
        ''' Data to describe the insertion of a coordinate at the nextVertex index
        ''' </summary>
        ''' <remarks>MAY BE UNNECESSARY  July 14, 2015</remarks>
        Public Structure sVertexInsertion
            ''' <summary>
            ''' This is used as an insertion index into the feature's flat coordinate list.
            ''' </summary>
            Dim priorVertexID As Int32
            Dim newCoord As PointF
        End Structure

        Public Shared Function insertVerticesIntoFS(ByVal FS As FeatureSet, ByVal insertionLists As List(Of List(Of sVertexInsertion)))
            FS.Features.SuspendEvents()

            Dim outFS As New FeatureSet(FS.FeatureType)
            ' Suspends events on the FeatureSet.  If you are changing geometry, you should
            ' suspend and resume events and use try/Finally to ensure events fire again.
            outFS.Features.SuspendEvents()

            ' Copies the table schema without copying records.
            outFS.CopyTableSchema(FS)
            For r = 0 To FS.NumRows - 1
                Dim feat As Feature = FS.GetFeature(r)
                ' There must be one list per row, indexed by row, even if that list is empty.
                Dim vertexInsertions As List(Of sVertexInsertion) = insertionLists(r)

                'convert the feature's coordinates to a list that can be altered
                Dim tcoords As Collections.Generic.List(Of DotSpatial.Topology.Coordinate) =
                    feat.Coordinates.ToList
                ' The vertex count of each part (each ring of a polygon), grown below by the
                ' insertions that fall in it.
                Dim parts As List(Of PartRange) = feat.ShapeIndex.Parts
                Dim partSizes() As Int32 = parts.Select(Function(p) p.NumVertices).ToArray

                'add the new coordinates
                For i = (vertexInsertions.Count - 1) To 0 Step -1
                    Dim vi As sVertexInsertion = vertexInsertions(i)
                    Dim nvid As Int32 = vi.priorVertexID
                    Dim pt As PointF = vi.newCoord
                    ' Insert places the new coordinate before the one now at priorVertexID, so it
                    ' lands after vertex priorVertexID - 1.
                    tcoords.Insert(nvid, New Coordinate(pt.X, pt.Y))
                    ' The new coordinate joins the part of the vertex it is placed before.
                    partSizes(parts.FindLastIndex(Function(p) p.StartIndex <= nvid)) += 1
                Next

                ' Each part is rebuilt from its own run of tcoords, so a multi-part feature keeps
                ' its parts and a polygon its holes.
                Dim rings As New List(Of List(Of Coordinate))
                For Each size In partSizes
                    rings.Add(tcoords.GetRange(rings.Sum(Function(ring) ring.Count), size))
                Next
                Dim newfeat As Feature
                Select Case feat.FeatureType
                    Case DotSpatial.Topology.FeatureType.Polygon
                        Dim polys As New List(Of Polygon)
                        For n = 0 To feat.NumGeometries - 1
                            Dim numHoles As Int32 = CType(feat.GetBasicGeometryN(n), IPolygon).NumHoles
                            polys.Add(New Polygon(New LinearRing(rings(0)), rings.Skip(1).Take(numHoles).Select(Function(h) CType(New LinearRing(h), ILinearRing)).ToArray))
                            rings.RemoveRange(0, numHoles + 1)
                        Next
                        newfeat = New Feature(New MultiPolygon(polys.ToArray))
                    Case DotSpatial.Topology.FeatureType.Line
                        newfeat = New Feature(New MultiLineString(rings.Select(Function(ring) New LineString(ring)).ToList))
                    Case Else
                        newfeat = New Feature(feat.FeatureType, tcoords)
                End Select
                outFS.AddFeature(newfeat)
                ' AddFeature appends a row, so the last row receives the source feature's
                ' attributes.
                outFS.DataTable.Rows(outFS.NumRows - 1).ItemArray =
                    feat.DataRow.ItemArray

            Next
            outFS.InitializeVertices()

            outFS.Name = FS.Name
            outFS.Projection = FS.Projection
            FS.Features.ResumeEvents()
            outFS.Features.ResumeEvents()
            Return outFS
        End Function

        Public Structure sMultiPoly
            Dim polys() As sPoly
        End Structure

        Public Structure sPoly
            Dim shell() As geoPoint
            Dim holes()() As geoPoint
        End Structure

        ' Not currently used, may be uncessary for the application
        Public Shared Function multiPolyToFeature(ByVal mp As sMultiPoly) As Feature
            Dim polys As New List(Of Polygon)
            For s = 0 To mp.polys.Count - 1
                Dim poly As sPoly = mp.polys(s)
                Dim coords As New List(Of Coordinate)
                For Each p As geoPoint In poly.shell
                    coords.Add(New Coordinate(p.X, p.Y))
                Next
                Dim shell As New LinearRing(coords)

                Dim holes As New List(Of LinearRing)
                ' holes must be an array, even an empty one, because For Each over Nothing throws.
                For Each oneHole As geoPoint() In poly.holes
                    Dim holeCoords As New List(Of Coordinate)
                    For Each p As geoPoint In oneHole
                        holeCoords.Add(New Coordinate(p.X, p.Y))
                    Next
                    Dim thisHole As New LinearRing(holeCoords)
                    holes.Add(thisHole)
                Next
                Dim thisPoly As New Polygon(shell, holes.ToArray)
                polys.Add(thisPoly)
            Next
            Dim outPolys() As Polygon = polys.ToArray
            Dim outMP As New MultiPolygon(outPolys)
            Return New Feature(outMP)
        End Function

        ''' <summary>
        ''' Get the underlying data for a multipolygon
        ''' </summary>
        ''' <param name="feat"></param>
        ''' <returns>an sMultiPoly containing the coordinates of each polygon in the multipolygon</returns>
        ''' <remarks></remarks>
        Public Shared Function featureToMultiPoly(ByVal feat As Feature) As sMultiPoly
            ' For a structure, Nothing yields the default value, so polys is Nothing and not an
            ' empty array.
            If feat.FeatureType <> DotSpatial.Topology.FeatureType.Polygon Then Return Nothing

            Dim mp2 As sMultiPoly
            ReDim mp2.polys(feat.NumGeometries - 1)
            For n = 0 To feat.NumGeometries - 1

                Dim geo As IPolygon = feat.GetBasicGeometryN(n)
                Dim p As sPoly

                Dim shellCoords As IList(Of Coordinate) =
                    geo.Shell.Coordinates
                ReDim p.shell(shellCoords.Count - 1)
                For c = 0 To shellCoords.Count - 1
                    Dim thisC As Coordinate = shellCoords(c)
                    p.shell(c) = New TalneTro.Spatial.geoPoint(thisC.X, thisC.Y)
                Next

                ' With no holes this is ReDim (-1), which gives an empty array and not Nothing.
                ReDim p.holes(geo.NumHoles - 1)
                For h = 0 To geo.NumHoles - 1
                    Dim holeCoords As IList(Of Coordinate) = geo.Holes(h).Coordinates
                    ReDim p.holes(h)(holeCoords.Count - 1)
                    For c = 0 To holeCoords.Count - 1
                        Dim thisC As Coordinate = holeCoords(c)
                        p.holes(h)(c) = New TalneTro.Spatial.geoPoint(thisC.X, thisC.Y)
                    Next
                Next

                mp2.polys(n) = p
            Next
            Return mp2

        End Function


        ''' <summary>
        ''' Make a duplicate feature
        ''' </summary>
        ''' <param name="feat"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function duplicatePolyFeature(ByVal feat As Feature) As Feature
            ' Non-polygon features return Nothing.
            If feat.FeatureType <> DotSpatial.Topology.FeatureType.Polygon Then Return Nothing

            Dim ps As New List(Of Polygon)
            For n = 0 To feat.NumGeometries - 1
                Dim g As IPolygon = feat.GetBasicGeometryN(n)

                ' shell
                Dim shellCs As System.Collections.Generic.IList(Of Coordinate) = g.Shell.Coordinates
                Dim shellCs2 As New List(Of Coordinate)
                For Each sc As Coordinate In shellCs
                    ' New Coordinate objects keep later edits of the copy from touching the
                    ' original.
                    shellCs2.Add(New Coordinate(sc.X, sc.Y))
                Next
                Dim shell As New DotSpatial.Topology.LinearRing(shellCs2)

                Dim p As Polygon
                If g.NumHoles = 0 Then
                    p = New DotSpatial.Topology.Polygon(shell)
                Else
                    ' holes
                    Dim holes As New List(Of ILinearRing)
                    For h = 0 To g.NumHoles - 1
                        Dim holeCs As System.Collections.Generic.IList(Of Coordinate) = g.Holes(h).Coordinates
                        Dim holeCs2 As New List(Of Coordinate)
                        For Each hc As Coordinate In holeCs
                            holeCs2.Add(New Coordinate(hc.X, hc.Y))
                        Next
                        holes.Add(New DotSpatial.Topology.LinearRing(holeCs2))
                    Next
                    p = New DotSpatial.Topology.Polygon(shell, holes.ToArray)
                End If
                ps.Add(p)
            Next
            ' The result is always a MultiPolygon, even when the input has a single part.
            Dim outMP As New DotSpatial.Topology.MultiPolygon(ps.ToArray)

            Return New Feature(outMP)
        End Function

        ''' <summary>
        ''' remove quotation marks from a FeatureSet's projection name
        ''' </summary>
        ''' <param name="FS">FeatureSet</param>
        ''' <remarks></remarks>
        Public Shared Sub fixDotSpatialProjection(ByRef FS As FeatureSet)
            Dim name As String = FS.Projection.Name
            If name IsNot Nothing Then
                ' Every double quote is removed, not just the outer pair, and a Nothing name is
                ' left as is.
                FS.Projection.Name = name.Replace("""", "")
            End If
        End Sub

        ''' <summary>
        ''' Duplicates a FeatureSet
        ''' </summary>
        ''' <param name="FS"></param>
        ''' <param name="includeAttributes"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function DuplicateFeatureSet(ByVal FS As FeatureSet, Optional ByVal includeAttributes As Boolean = True) As FeatureSet
            Dim outFS As New FeatureSet(FS.FeatureType)

            'create schema
            For Each col As DataColumn In FS.DataTable.Columns
                Dim dc As New DataColumn(col.ColumnName, col.DataType)
                If includeAttributes Then outFS.DataTable.Columns.Add(dc)
            Next

            For Each Feat As IFeature In FS.Features
                'create geometry
                If Feat.FeatureType = DotSpatial.Topology.FeatureType.Polygon Then
                    'fix the closure of multipolygon data
                    Dim prevId = 0
                    For Each part As PartRange In Feat.ShapeIndex.Parts
                        ' Feat.Coordinates lists all rings (shells and holes) end to end. With rings
                        ' of 5 and 4 coordinates, index 4 is set to index 0, then index 8 to index 5.
                        Dim nextId As Int32 = prevId + part.NumVertices - 1
                        Dim c1 As Coordinate = Feat.Coordinates(prevId)
                        ' This writes into the source feature, so the input set is changed as well
                        ' as copied.
                        Feat.Coordinates(nextId).X = c1.X
                        Feat.Coordinates(nextId).Y = c1.Y
                        prevId = nextId + 1
                    Next
                End If

                ' Shapes are rebuilt from the closed coordinates before being added to the new
                ' set.
                Dim newShp As Shape = Feat.ToShape
                Dim newF As New Feature(newShp)
                outFS.AddFeature(newF)
            Next
            'copy attributes
            For i = 0 To FS.Features.Count - 1
                ' Rows are matched by index, so row i of the copy takes the attributes of source
                ' feature i.
                If includeAttributes Then outFS.DataTable.Rows(i).ItemArray = FS.DataTable.Rows(i).ItemArray
            Next

            'add projection and name
            outFS.Name = FS.Name
            outFS.Projection = FS.Projection

            Return outFS
        End Function

        ''' <summary>
        ''' Duplicates a FeatureSet, fixing the closure of all faeatures
        ''' </summary>
        ''' <param name="FS"></param>
        ''' <param name="includeAttributes"></param>
        ''' <returns></returns>
        ''' <remarks>AS OF July 6, 2015, THIS FUNCTION STILL GENERATES A MULTIPOLYGON WHEN THE INPUT IS SINGLE PART POLYGON</remarks>
        Public Shared Function DuplicateFeatureSet_BROKEN(ByVal FS As FeatureSet, Optional ByVal includeAttributes As Boolean = True) As FeatureSet
            ' Suspends events on the FeatureSet.  If you are changing geometry, you should
            ' suspend and resume events and use try/Finally to ensure events fire again.
            FS.Features.SuspendEvents()

            Dim outFS As New FeatureSet(FS.FeatureType)
            outFS.Features.SuspendEvents()

            If includeAttributes = True Then outFS.CopyTableSchema(FS)

            'copy geometries and attributes
            For rowI = 0 To FS.NumRows - 1
                Dim feat As Feature = FS.GetFeature(rowI)

                ' YOU CAN'T CHANGE THE NUMBER OR ORDER OF COORDINATES OF A SHAPE WHEN GEOGRAPHY EVENTS ARE SUSPENDED!
                If FS.FeatureType = DotSpatial.Topology.FeatureType.Polygon Then
                    ' Multi-part polygons are closed one part at a time, and a single-part polygon
                    ' compares its last coordinate with its first.
                    If feat.ShapeIndex.NumParts > 1 Then
                        Dim cc As Integer = 0
                        For p = 0 To feat.ShapeIndex.NumParts - 1
                            ' With NumVertices 5 and cc = 0, nc is 4 and the next part starts at
                            ' 5.
                            Dim nc As Integer = cc + feat.ShapeIndex.Parts(p).NumVertices - 1
                            If feat.Coordinates(cc) <> feat.Coordinates(nc) Then
                                ' Only X and Y are moved, so the coordinate count stays fixed
                                ' while events are suspended.
                                editMoveCoordinate(FS, rowI, nc, New Coordinate(feat.Coordinates(cc).X, feat.Coordinates(cc).Y))
                            End If
                            cc = nc + 1
                        Next
                    Else
                        If (feat.Coordinates.Last <> feat.Coordinates.First) Then
                            editMoveCoordinate(FS, rowI, feat.Coordinates.Count - 1, New Coordinate(feat.Coordinates.First.X, feat.Coordinates.First.Y))
                        End If
                    End If
                End If

                Dim f As Feature
                ' The copy is taken after closure, and its envelope is refreshed before it is
                ' added.
                f = feat.Copy
                f.UpdateEnvelope()
                outFS.AddFeature(f)
                ' Schema and row values are both copied only when includeAttributes is True.
                If includeAttributes Then outFS.DataTable.Rows(outFS.NumRows - 1).ItemArray = feat.DataRow.ItemArray
            Next

            ' The vertex arrays and extent of the new set must be rebuilt after all features are
            ' added.
            outFS.InitializeVertices()
            outFS.UpdateExtent()

            outFS.Name = FS.Name

            outFS.Projection = FS.Projection
            FS.Features.ResumeEvents()
            outFS.Features.ResumeEvents()
            Return outFS

        End Function

        ''' <summary>
        ''' retrieve the geographic coordinates of each vertex in a feature
        ''' </summary>
        ''' <param name="FS">FeatureSet</param>
        ''' <param name="featID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function featureVertices(ByVal FS As FeatureSet, ByVal featID As Int32) As DotSpatial.Data.Vertex()
            ' This reads the shape index, which must be current through InitializeVertices.
            ' Vertices come out part by part in order.
            Dim rng As ShapeRange = FS.ShapeIndices(featID)
            ' A shape with no points gives an empty array.
            Dim v(rng.NumPoints - 1) As DotSpatial.Data.Vertex
            Dim c As Int32 = 0
            For Each part As PartRange In rng.Parts
                For Each crd As DotSpatial.Data.Vertex In part
                    v(c) = crd
                    c += 1
                Next
            Next
            Return v
        End Function

        ''' <summary>
        ''' retrieve the geographic coordinates of each vertex in a feature, in the form of Coordinates
        ''' </summary>
        ''' <param name="feat"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function featureVertices(ByVal feat As Feature) As Vertex()
            Dim Coordinates As List(Of DotSpatial.Topology.Coordinate) = feat.Coordinates
            Dim v(Coordinates.Count - 1) As DotSpatial.Data.Vertex
            For i = 0 To Coordinates.Count - 1
                Dim thisC As DotSpatial.Topology.Coordinate = Coordinates(i)
                ' Only X and Y are filled in for each vertex.
                v(i).X = thisC.X
                v(i).Y = thisC.Y
            Next
            Return v
        End Function

        ''' <summary>
        ''' Take two lists of points and create a feature set from them.  Note that the number of points in in the FROM points must much the number of TO points.
        ''' </summary>
        ''' <param name="fromPt">Drawing.Point vector in pixels</param>
        ''' <param name="toPt">Drawing.Point vector in pixels</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function moveVecFS(ByVal fromPt As IEnumerable(Of PointF), ByVal toPt As IEnumerable(Of PointF)) As FeatureSet
            ' No projection is set, so coordinates stay in the units they were passed in.
            Dim outFS As New FeatureSet(FeatureType.Line)

            ' Only the shorter of the two lists is used, and each pair becomes a two-vertex line.
            Dim numPts As Int32 = fromPt.Count
            If toPt.Count < numPts Then numPts = toPt.Count

            For i = 0 To numPts - 1
                Dim Coordinates As New List(Of DotSpatial.Topology.Coordinate)
                Coordinates.Add(New DotSpatial.Topology.Coordinate(fromPt(i).X, fromPt(i).Y))
                Coordinates.Add(New DotSpatial.Topology.Coordinate(toPt(i).X, toPt(i).Y))
                Dim f As New Feature(FeatureType.Line, Coordinates)
                outFS.AddFeature(f)
            Next

            Return outFS
        End Function

        ''' <summary>
        ''' Take a list of points and create a feature set from them
        ''' </summary>
        ''' <param name="pts">Drawing.Point vector in pixels</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function pointFS(ByVal pts As IEnumerable(Of PointF)) As FeatureSet
            Dim outFS As New FeatureSet(FeatureType.Point)

            ' This makes one point feature per input, in input order, with no attribute columns.
            For Each pt In pts
                Dim f As New Feature(New DotSpatial.Topology.Coordinate(pt.X, pt.Y))
                outFS.AddFeature(f)
            Next

            Return outFS
        End Function
    End Class
End Namespace
