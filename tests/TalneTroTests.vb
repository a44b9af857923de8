Imports System.Drawing
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports SpatialIndexing
Imports TalneTro.Cartography
Imports TalneTro.Data
Imports TalneTro.dsUtils
Imports TalneTro.Spatial
Imports Xunit
Imports conversion = TalneTro.dsUtils.conversion
Imports DsFS = TalneTro.dsUtils.FS
Imports geometry = TalneTro.dsUtils.geometry

' The program runs on one thread (its forms and the shapefile writer behind the stand-in), and so
' do the tests: run in parallel, shapefiles saved by one class now and then read back short.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test per TalneTro job, through TalneTro's own code, on data the tests make.
''' </summary>
Partial Public Class TalneTroTests

    ''' <summary>
    ''' Checks the boundary test on a 2 by 2 square, the coordinate match with a digits argument,
    ''' and extent scaling about the centre.
    ''' </summary>
    <Fact>
    Public Sub GeometryChecksAndExtentResize()
        ' A closed, clockwise 2 by 2 square from (0,0) to (2,2); its edges lie on x = 0, x = 2, y
        ' = 0 and y = 2.
        Dim square As New Feature(FeatureType.Polygon, {New Coordinate(0, 0), New Coordinate(0, 2), New Coordinate(2, 2), New Coordinate(2, 0), New Coordinate(0, 0)})
        ' (1,2) lies on the top edge, so it counts with the default tolerance.
        Assert.True(geometry.pointOnFeatureBoundary(1, 2, square))
        ' (2,0.5) lies on the right edge x = 2, well inside the 0.001 tolerance.
        Assert.True(geometry.pointOnFeatureBoundary(2, 0.5, square, 0.001))
        ' The centre (1,1) is inside the square but on no edge, so the interior does not count as
        ' boundary.
        Assert.False(geometry.pointOnFeatureBoundary(1, 1, square))
        ' (3,2) is one unit right of the corner (2,2), which is more than the 0.5 tolerance.
        Assert.False(geometry.pointOnFeatureBoundary(3, 2, square, 0.5))
        ' A point feature has no boundary, so even its own coordinate gives False.
        Assert.False(geometry.pointOnFeatureBoundary(0, 0, New Feature(New Coordinate(0, 0))))

        ' The two X values differ only in the fourth decimal, and with 3 as the last argument they
        ' count as the same.
        Assert.True(geometry.sameCoordinate(New Coordinate(1.0004, 2), New Coordinate(1.0001, 2), 3))
        ' The same pair with -1 as the last argument is not a match, and a pair of Nothing
        ' coordinates never matches.
        Assert.False(geometry.sameCoordinate(New Coordinate(1.0004, 2), New Coordinate(1.0001, 2), -1))
        Assert.False(geometry.sameCoordinate(Nothing, Nothing, 3))

        ' The 10 by 4 extent is centred on (5,2); factor 2 makes it 20 by 8 about that centre, so
        ' -5..15 by -2..6.
        Dim big = ExtentUtils.resizeByFactor(New Extent(0, 0, 10, 4), 2)
        Assert.Equal({-5.0, -2.0, 15.0, 6.0}, {big.MinX, big.MinY, big.MaxX, big.MaxY})
    End Sub

    ''' <summary>
    ''' Checks the sort index and its inverse rank, sequences, shuffles that keep their contents,
    ''' and the value-to-position list.
    ''' </summary>
    <Fact>
    Public Sub SortingRanksAndShuffles()
        ' A duplicate 2.0, a negative value and a zero give ties and signs to sort.
        Dim x = {3.5, -1.0, 2.0, 2.0, 10.0, 0.0}
        ' SortIndex lists positions of x from the smallest value up. The loop checks only that
        ' values never fall, because the two tied 2.0 entries may come in either order.
        Dim idx = Sorting.SortIndex(x)
        For k = 1 To idx.Length - 1
            Assert.True(x(idx(k - 1)) <= x(idx(k)))
        Next
        ' Sorting by index leaves the input array in its original order.
        Assert.Equal({3.5, -1.0, 2.0, 2.0, 10.0, 0.0}, x)
        ' Rank inverts the permutation: for every position j, idx(r(j)) = j.
        Dim r = Sorting.Rank(idx)
        For j = 0 To x.Length - 1
            Assert.Equal(j, idx(r(j)))
        Next
        ' For idx {2,0,1}: position 2 comes first, so r(2) = 0; position 0 comes second, so r(0) =
        ' 1; position 1 comes third, so r(1) = 2. That gives {1,2,0}.
        Assert.Equal({1, 2, 0}, Sorting.Rank({2, 0, 1}))
        ' An empty input yields an empty index, not Nothing or an exception.
        Assert.Empty(Sorting.SortIndex(New Double() {}))

        Assert.Equal({0, 1, 2, 3}, Sorting.sequenceVector(4))
        ' randomOrder(50) is a permutation of 0..49, checked by sorting it back to
        ' sequenceVector(50).
        Assert.Equal(Sorting.sequenceVector(50), Sorting.randomOrder(50).OrderBy(Function(i) i))
        Dim arr = {5, 6, 7, 8, 9}
        ' getShuffledInteger returns a new array and leaves arr as it was. shuffleInteger then
        ' reorders that array in place. Both checks are on contents only, since the order is
        ' random.
        Dim shuffled = Sorting.getShuffledInteger(arr)
        Assert.Equal({5, 6, 7, 8, 9}, arr)
        Assert.Equal(arr, shuffled.OrderBy(Function(i) i))
        Sorting.shuffleInteger(shuffled)
        Assert.Equal(arr, shuffled.OrderBy(Function(i) i))

        ' Keys are the values in ascending order and Values are their positions in the input: 10
        ' was at 1, 20 at 2 and 30 at 0.
        Dim il = Sorting.indexList({30, 10, 20})
        Assert.Equal({10, 20, 30}, il.Keys)
        Assert.Equal({1, 2, 0}, il.Values)
        ' A value given twice raises ArgumentException instead of being merged.
        Assert.Throws(Of ArgumentException)(Function() Sorting.indexList({1, 1}))
    End Sub

    ''' <summary>
    ''' Checks number helpers, array helpers, the DataTable column helpers and the type tests.
    ''' </summary>
    <Fact>
    Public Sub NumbersArraysTablesAndTypes()
        ' maxVal takes two, three or four numbers, or an Object array that mixes Integer and
        ' Double, and returns a Double.
        Assert.Equal(3.0, Numbers.maxVal(1, 3))
        Assert.Equal(5.0, Numbers.maxVal(1, 5, 2))
        Assert.Equal(8.0, Numbers.maxVal(1, 5, 8, 2))
        Assert.Equal(7.5, Numbers.maxVal(New Object() {2, 7.5, 3}))
        ' nextInt steps up by one until it reaches the second argument, then wraps: 2 gives 3, and
        ' 3 with a limit of 3 gives 0.
        Assert.Equal(3, Numbers.nextInt(2, 3))
        Assert.Equal(0, Numbers.nextInt(3, 3))
        ' The digit count acts as significant digits. 123.4 with 5 gives 123.40, 0.05 with 2 gives
        ' 0.050, and zero gives three decimals. The integer digits of 12345 are never cut, and NaN
        ' prints as NaN.
        Assert.Equal("123.40", Numbers.numToText(123.4, 5))
        Assert.Equal("0.050", Numbers.numToText(0.05, 2))
        Assert.Equal("0.000", Numbers.numToText(0, 3))
        Assert.Equal("12345", Numbers.numToText(12345, 2))
        Assert.Equal("NaN", Numbers.numToText(Double.NaN, 2))
        ' Over 200 draws from 1..3, each of 1, 2 and 3 appears and nothing else does, so both
        ' bounds are inclusive. The chance that a draw-dependent miss makes this fail is about
        ' 2·(2/3)^200.
        Dim draws = Enumerable.Range(0, 200).Select(Function(i) Numbers.GenRandomInt(1, 3)).ToList()
        Assert.Equal({1, 2, 3}, draws.Distinct().OrderBy(Function(i) i))

        ' Each entry is divided by the sum, 4. Any negative entry makes the result Nothing.
        Assert.Equal({0.25, 0.75}, arrays.proportions({1.0, 3.0}))
        Assert.Null(arrays.proportions({1.0, -1.0}))
        Assert.Equal({2.5, 2.5, 2.5}, arrays.arrayOfConstant(2.5, 3))

        ' Three rows, each with v = 0.0 and s = "x", for the column setters and getters below.
        Dim dt As New DataTable
        dt.Columns.Add("v", GetType(Double))
        dt.Columns.Add("s", GetType(String))
        For i = 1 To 3
            dt.Rows.Add(0.0, "x")
        Next
        ' Four values go into three rows: only the first three are written, and the extra value is
        ' ignored without an error.
        Table.setDblColVals(dt, "v", {1.0, 2.0, 3.0, 4.0})
        Assert.Equal({1.0, 2.0, 3.0}, Table.getDblColVals(dt, "v"))
        ' Writing doubles into the String column s leaves its cells unchanged.
        Table.setDblColVals(dt, "s", {1.0})
        Assert.Equal("x", dt.Rows(0)("s"))
        ' Asking for a column that does not exist returns Nothing.
        Assert.Null(Table.getDblColVals(dt, "none"))
        ' String columns are quoted in JSON and Double columns are not. Byte is not counted as
        ' numeric.
        Assert.True(Table.columnIsStringInJSON(dt.Columns("s")))
        Assert.False(Table.columnIsStringInJSON(dt.Columns("v")))
        Assert.True(Table.columnIsNumeric(dt.Columns("v")))
        Assert.False(Table.columnIsNumeric(New DataColumn("b", GetType(Byte))))
        Assert.True(Table.columnIsBoolean(New DataColumn("f", GetType(Boolean))))
        Assert.False(Table.columnIsBoolean(dt.Columns("v")))

        ' Integer and String columns can serve as IDs, Double cannot; Decimal counts as numeric.
        Assert.True(Types.dataTypePlausibleID(GetType(Integer)))
        Assert.True(Types.dataTypePlausibleID(GetType(String)))
        Assert.False(Types.dataTypePlausibleID(GetType(Double)))
        Assert.True(Types.dataTypeNumeric(GetType(Decimal)))
        Assert.False(Types.dataTypeNumeric(GetType(String)))
    End Sub

    ''' <summary>
    ''' Checks the min-first queue and the dictionary kept in order by both key and value.
    ''' </summary>
    <Fact>
    Public Sub PriorityStructuresComeOutInOrder()
        ' The queue keeps duplicates: two entries of 1 give a count of 6 and come out twice.
        Dim q As New sortedQueue(Of Integer)
        For Each v In {5, 1, 4, 1, 9, 2}
            q.Add(v)
        Next
        ' IsConsistent checks the queue's internal ordering after the adds.
        Assert.True(q.IsConsistent)
        Assert.Equal(1, q.Peek)
        Assert.Equal(6, q.Count)
        ' Six pops return every value in ascending order, which empties the queue.
        Assert.Equal({1, 1, 2, 4, 5, 9}, Enumerable.Range(0, 6).Select(Function(i) q.Pop()))
        Assert.Equal(0, q.Count)
        ' Popping an empty queue returns 0, the Integer default, and does not throw.
        Assert.Equal(0, q.Pop())

        Dim d As New BiSortedDictionary
        ' add returns True for a new key. Adding key 1 again returns False and keeps the old value
        ' 2.5, as the later highest check shows.
        Assert.True(d.add(1, 2.5))
        Assert.True(d.add(4, 2.5))
        Assert.True(d.add(3, 1.0))
        Assert.False(d.add(1, 9.0))
        ' keys(True) orders by value: 3 (1.0), then 1 and 4 tied at 2.5 in key order. keys(False)
        ' orders by key, and values(...) follows the same two orders.
        Assert.Equal({3, 1, 4}, d.keys(True))
        Assert.Equal({1, 3, 4}, d.keys(False))
        Assert.Equal({1.0, 2.5, 2.5}, d.values(True))
        Assert.Equal({2.5, 1.0, 2.5}, d.values(False))
        ' Although keys 1 and 4 tie at 2.5 and key 4 comes last in value order, highest returns
        ' key 1.
        Assert.Equal(New KeyValuePair(Of Integer, Double)(3, 1.0), d.lowest)
        Assert.Equal(New KeyValuePair(Of Integer, Double)(1, 2.5), d.highest)
        ' Raising key 3 to 5.0 makes it the highest entry. Changing key 7, which is absent,
        ' returns False.
        Assert.True(d.changeValue(3, 5.0))
        Assert.False(d.changeValue(7, 1.0))
        ' After that change, key 1 (2.5) is lowest and key 3 (5.0) is highest. Popping both leaves
        ' only key 4.
        Assert.Equal(New KeyValuePair(Of Integer, Double)(1, 2.5), d.popLowest)
        Assert.Equal(New KeyValuePair(Of Integer, Double)(3, 5.0), d.popHighest)
        Assert.Equal(1, d.count)
        Assert.True(d.containsKey(4))
        ' Key 4 still holds 2.5. Once key 4 is removed, no entry has that value, and a second
        ' remove returns False.
        Assert.True(d.containsValue(2.5))
        Assert.True(d.isValid)
        Assert.True(d.remove(4))
        Assert.False(d.remove(4))
        Assert.False(d.containsValue(2.5))
        ' Popping from an empty dictionary returns the default pair (0, 0.0).
        Assert.Equal(New KeyValuePair(Of Integer, Double)(0, 0.0), d.popLowest)
    End Sub

    ''' <summary>
    ''' Checks colour blending, including alpha, the RGB to Luv round trip, and the range of the
    ''' random colour.
    ''' </summary>
    <Fact>
    Public Sub ColorsBlendThroughLuv()
        ' The two alphas differ (100 and 200), so alpha blending is checked as well as colour.
        Dim c1 = Color.FromArgb(100, 200, 30, 90)
        Dim c2 = Color.FromArgb(200, 20, 120, 250)
        ' A weight of 0 returns the first colour exactly and a weight of 1 returns the second,
        ' alpha included.
        Assert.Equal(c1.ToArgb, Colors.blendColors(c1, c2, 0).ToArgb)
        Assert.Equal(c2.ToArgb, Colors.blendColors(c1, c2, 1).ToArgb)
        ' Alpha is blended linearly: 100 + 0.5·(200 − 100) = 150.
        Assert.Equal(150, Colors.blendColors(c1, c2, 0.5).A)
        ' Black has X + 15Y + 3Z = 0 in the Luv formulas, yet blending at 0 must still return
        ' exact black.
        Assert.Equal(Color.Black.ToArgb, Colors.blendColors(Color.Black, Color.Red, 0).ToArgb)
        ' RGB to Luv and back gives the same channels after rounding to whole numbers.
        Dim back = Colors.LUVtoRGB(Colors.RGBtoLUV({200.0, 30.0, 90.0}))
        Assert.Equal({200.0, 30.0, 90.0}, back.Select(Function(v) Math.Round(v)))
        ' White has lightness L* = 100 in Luv, checked to three decimals.
        Dim white = Colors.RGBtoLUV({255.0, 255.0, 255.0})
        Assert.Equal(100.0, white(0), 3)
        ' The random colour is an unsigned value within 24 bits, 0 to &HFFFFFF.
        Assert.InRange(Colors.randomMWColor, 0UI, &HFFFFFFUI)
    End Sub

    <Fact>
    Public Sub DeleteFolderWithItsContents()
        ' A unique folder under the temp path holds a text file and a .shp file; the delete must
        ' remove the folder itself, not just the files.
        Dim dir = Path.Combine(Path.GetTempPath(), "bkfiles_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "a.txt"), "a")
        File.WriteAllText(Path.Combine(dir, "b.shp"), "b")
        TalneTro.bkFiles.deleteFolderAndContents(dir)
        Assert.False(Directory.Exists(dir))
    End Sub

    ''' <summary>
    ''' The tracker updates its label only when the completed count is a multiple of displayInterval
    ''' or equals the total.
    ''' </summary>
    <Fact>
    Public Sub ProgressShowsEveryDisplayInterval()
        ' With no label, the calls must run without throwing.
        Dim none As New TalneTro.Feedback.ProgressTracker(Nothing, Nothing)
        none.initializeTask("no label")
        none.setCompleted(1)

        Dim lbl As New Windows.Forms.Label
        Dim pt As New TalneTro.Feedback.ProgressTracker(lbl, Nothing)
        pt.initializeTask("work")
        pt.setTotal(10)
        pt.displayInterval = 4
        pt.changeSubText("item ")
        ' 3 is below the interval of 4, so the label still shows only the task text.
        pt.setCompleted(3)
        Assert.Equal("work", lbl.Text)
        ' At 4, the label adds the sub-text and the count: "work item 4 of 10".
        pt.setCompleted(4)
        Assert.Equal("work item 4 of 10", lbl.Text)
        ' 7 is not a multiple of 4, so the label keeps the text from 4.
        pt.setCompleted(7)
        Assert.Equal("work item 4 of 10", lbl.Text)
        ' 10 is not a multiple of 4 but equals the total, so it is shown.
        pt.setCompleted(10)
        Assert.Equal("work item 10 of 10", lbl.Text)
        ' finishTask replaces the whole label text with its argument.
        pt.finishTask("done")
        Assert.Equal("done", lbl.Text)
    End Sub

End Class

''' <summary>
''' TalneTro's feature-set jobs (dsUtils.FS and dsUtils.conversion), on shapefiles written through
''' FeatureSet.
''' </summary>
Partial Public Class TalneTroTests

    ''' <summary>
    ''' Five coordinates with the first repeated last, so square(1,1,2) spans 1..3 on both axes and
    ''' has 5 vertices.
    ''' </summary>
    Private Shared Function square(x As Double, y As Double, side As Double) As List(Of Coordinate)
        ' Clockwise (Y up) and closed, as a shapefile shell.
        Return New List(Of Coordinate) From {New Coordinate(x, y), New Coordinate(x, y + side), New Coordinate(x + side, y + side),
                                             New Coordinate(x + side, y), New Coordinate(x, y)}
    End Function

    ''' <summary>
    ''' Feature 0: a square; feature 1: two squares (multipart). Columns name, id, share, flag.
    ''' </summary>
    Private Shared Function squaresFS() As FeatureSet
        ' Each default value sets its column's type (String, Integer, Double, Boolean), and the
        ' load test checks that these types survive a save.
        Dim polys As New FeatureSet(FeatureType.Polygon)
        DsFS.addField(polys, "name", "")
        DsFS.addField(polys, "id", 0)
        DsFS.addField(polys, "share", 0.0)
        DsFS.addField(polys, "flag", False)
        polys.AddFeature(New Feature(FeatureType.Polygon, square(1, 1, 2)))
        ' Parts run 10..12 and 20..23 on X, giving 10 coordinates: the first part is at 0..4 and
        ' the second at 5..9. So coordinate 5 is (20,1) and coordinate 6 is (20,4).
        polys.AddFeature(New MultiPolygon({New Polygon(New LinearRing(square(10, 1, 2))), New Polygon(New LinearRing(square(20, 1, 3)))}))
        ' The rows already exist from AddFeature, so each ItemArray fills name, id, share and flag
        ' in column order.
        polys.DataTable.Rows(0).ItemArray = {"a", 7, 0.25, True}
        polys.DataTable.Rows(1).ItemArray = {"b", 8, 1.5, False}
        polys.Name = "squares"
        ' A named projection, so the load test can check that it comes back from the .prj.
        polys.Projection = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Return polys
    End Function

    ''' <summary>
    ''' A square with a square hole (counter-clockwise) as one feature.
    ''' </summary>
    Private Shared Function holedSquare() As Feature
        ' The hole spans 2..3 inside the 0..5 shell. Reversing it gives
        ' (2,2),(3,2),(3,3),(2,3),(2,2), which is counter-clockwise.
        Dim hole = square(2, 2, 1)
        hole.Reverse()
        Return New Feature(New Polygon(New LinearRing(square(0, 0, 5)), {New LinearRing(hole)}))
    End Function

    ''' <summary>
    ''' A fresh GUID-named folder for each call, so saved shapefiles from different tests never
    ''' collide. Callers delete it.
    ''' </summary>
    Private Shared Function tempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "talnetro_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Saves three polygons, including a multipart one and a holed one, plus points and lines, then
    ''' checks what loadInFeatureMode reads back.
    ''' </summary>
    <Fact>
    Public Sub LoadInFeatureModeReadsWhatWasSaved()
        Dim dir = tempDir()
        Try
            Dim file = Path.Combine(dir, "squares.shp")
            Dim polys = squaresFS()
            ' The holed square becomes feature 2, whose attribute row stays unset.
            polys.AddFeature(holedSquare())
            ' True overwrites any existing file.
            polys.SaveAs(file, True)
            Dim back = DsFS.loadInFeatureMode(file)
            Assert.Equal(FeatureType.Polygon, back.FeatureType)
            Assert.Equal("squares", back.Name)
            Assert.Equal("NAD_1983_UTM_Zone_10N", back.Projection.Name)
            Assert.Equal(3, back.NumRows)
            ' The column types come back as written, not widened or turned into strings.
            Assert.Equal({GetType(String), GetType(Integer), GetType(Double), GetType(Boolean)},
                         back.DataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
            Assert.Equal(New Object() {"b", 8, 1.5, False}, back.GetFeature(1).DataRow.ItemArray)
            Assert.Equal(2, back.GetFeature(1).NumGeometries)
            ' Feature 2 still has its shell and its one hole.
            Assert.Equal(1, CType(back.GetFeature(2).GetBasicGeometryN(0), IPolygon).NumHoles)
            ' Feature IDs run 0..2 in save order, and every X,Y matches the saved feature.
            For i = 0 To 2
                Assert.Equal(i, back.GetFeature(i).Fid)
                Assert.Equal(polys.GetFeature(i).Coordinates.Select(Function(c) (c.X, c.Y)),
                             back.GetFeature(i).Coordinates.Select(Function(c) (c.X, c.Y)))
            Next
            ' MaxX is 23, the right side of the second part of feature 1 (20 + 3).
            Assert.Equal(23.0, back.Extent.MaxX)

            ' Points and lines, without a projection.
            Dim pts = DsFS.pointFS({New PointF(1, 2), New PointF(3, 4)})
            ' This set has no projection, so the loaded Projection is Nothing.
            pts.SaveAs(Path.Combine(dir, "pts.shp"), True)
            Dim ptsBack = DsFS.loadInFeatureMode(Path.Combine(dir, "pts.shp"))
            Assert.Equal(FeatureType.Point, ptsBack.FeatureType)
            Assert.Null(ptsBack.Projection)
            Assert.Equal(3.0, ptsBack.GetFeature(1).Coordinates(0).X)
            ' Each start point is joined to the matching end point, so feature 1 runs (5,5) to
            ' (6,7) and its second coordinate has Y = 7.
            Dim lines = DsFS.moveVecFS({New PointF(0, 0), New PointF(5, 5)}, {New PointF(1, 1), New PointF(6, 7)})
            lines.SaveAs(Path.Combine(dir, "lines.shp"), True)
            Dim linesBack = DsFS.loadInFeatureMode(Path.Combine(dir, "lines.shp"))
            Assert.Equal(FeatureType.Line, linesBack.FeatureType)
            Assert.Equal(7.0, linesBack.GetFeature(1).Coordinates(1).Y)
        Finally
            ' Runs even when an assertion fails, so the temp folder never outlives the test.
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks duplicates: they share the projection object but copy the geometry. Also covers the
    ''' single-feature copy and the ByRef rebuild.
    ''' </summary>
    <Fact>
    Public Sub CopiesOfFeatureSetsAndFeatures()
        Dim polys = squaresFS()
        ' The copy has the same rows, attributes and parts, and refers to the same projection
        ' object.
        Dim copy = DsFS.DuplicateFeatureSet(polys)
        Assert.Equal(2, copy.NumRows)
        Assert.Equal(polys.DataTable.Rows(1).ItemArray, copy.DataTable.Rows(1).ItemArray)
        Assert.Equal(2, copy.GetFeature(1).NumGeometries)
        Assert.Same(polys.Projection, copy.Projection)
        ' Coordinate 6 of feature 1 is (20,4). Setting X to 99 in the copy leaves the original at
        ' 20, so the coordinates are not shared.
        copy.GetFeature(1).Coordinates(6).X = 99
        Assert.Equal(20.0, polys.GetFeature(1).Coordinates(6).X)

        Dim lines = DsFS.moveVecFS({New PointF(0, 0)}, {New PointF(1, 1)})
        Assert.Equal(1, DsFS.DuplicateFeatureSet(lines).NumRows)
        Dim holed As New FeatureSet(FeatureType.Polygon)
        holed.AddFeature(holedSquare())
        ' Duplicating a holed polygon keeps every shell and hole coordinate, and leaves the source
        ' feature unchanged.
        Assert.Equal(holedSquare().Coordinates.Select(Function(c) (c.X, c.Y)), DsFS.DuplicateFeatureSet(holed).GetFeature(0).Coordinates.Select(Function(c) (c.X, c.Y)))
        Assert.Equal(holedSquare().Coordinates.Select(Function(c) (c.X, c.Y)), holed.GetFeature(0).Coordinates.Select(Function(c) (c.X, c.Y)))

        ' The copy keeps the hole in its counter-clockwise order: its first three Y values are 2,
        ' 2, 3.
        Dim dup = DsFS.duplicatePolyFeature(holedSquare())
        Dim g As IPolygon = dup.GetBasicGeometryN(0)
        Assert.Equal(1, g.NumHoles)
        Assert.Equal({2.0, 2.0, 3.0}, g.Holes(0).Coordinates.Take(3).Select(Function(c) c.Y))
        ' A non-polygon feature, such as the line here, gives Nothing.
        Assert.Null(DsFS.duplicatePolyFeature(lines.GetFeature(0)))

        ' rebuilt starts as the same object as polys. rebuildFeatureSet replaces the variable with
        ' a new set that keeps the type and attributes.
        Dim rebuilt = polys
        DsFS.rebuildFeatureSet(rebuilt)
        Assert.NotSame(polys, rebuilt)
        Assert.Equal("b", rebuilt.GetFeature(1).DataRow("name"))
        Assert.Equal(FeatureType.Polygon, rebuilt.FeatureType)
    End Sub

    ''' <summary>
    ''' Checks adding fields, moving one vertex, inserting vertices per feature, and building line
    ''' and point sets.
    ''' </summary>
    <Fact>
    Public Sub EditsOfFeatureSets()
        Dim polys = squaresFS()
        ' The new column comes after name, id, share and flag, so its index is 4, and the Long
        ' default makes it a Long column.
        Assert.Equal(4, DsFS.addField(polys, "extra", 1L))
        Assert.Equal(GetType(Long), polys.DataTable.Columns(4).DataType)
        ' A default of Nothing or an empty name gives -1 and adds nothing. An existing name raises
        ' DuplicateNameException.
        Assert.Equal(-1, DsFS.addField(polys, "none", Nothing))
        Assert.Equal(-1, DsFS.addField(polys, "", 1))
        Assert.Throws(Of DuplicateNameException)(Function() DsFS.addField(polys, "id", 1))

        ' Vertex 5 of feature 1 is the start of its second part, (20,1), which moves to (11,0).
        ' Its closing vertex 9 is left as it was.
        DsFS.editMoveCoordinate(polys, 1, 5, New Coordinate(11, 0))
        Assert.Equal((11.0, 0.0), (polys.GetFeature(1).Coordinates(5).X, polys.GetFeature(1).Coordinates(5).Y))
        ' The set's flat vertex array is refreshed from the edited coordinates. Feature 0 has
        ' vertices 0..4, so this vertex is number 10 overall and its X is at 2 × 10 = 20.
        polys.InvalidateVertices()
        Assert.Equal(11.0, polys.Vertex(2 * 10))

        ' One list per feature. Each new point lands just before the original vertex whose index
        ' is priorVertexID: (1,2) goes between (1,1) and (1,3), and (21.5,4) goes between vertices
        ' 6 and 7 of feature 1.
        Dim ins = New List(Of List(Of DsFS.sVertexInsertion)) From {
            New List(Of DsFS.sVertexInsertion) From {New DsFS.sVertexInsertion With {.priorVertexID = 1, .newCoord = New PointF(1, 2)},
                                                      New DsFS.sVertexInsertion With {.priorVertexID = 3, .newCoord = New PointF(3, 2)}},
            New List(Of DsFS.sVertexInsertion) From {New DsFS.sVertexInsertion With {.priorVertexID = 7, .newCoord = New PointF(21.5, 4)}}}
        ' The result is a new set; polys keeps its original vertices.
        Dim more As FeatureSet = DsFS.insertVerticesIntoFS(polys, ins)
        Assert.Equal({1.0, 2.0, 3.0, 3.0, 2.0, 1.0, 1.0}, more.GetFeature(0).Coordinates.Select(Function(c) c.Y))
        ' The insertion into feature 1 grows only its second part, from 5 to 6 vertices.
        Assert.Equal({5, 6}, more.GetFeature(1).ShapeIndex.Parts.Select(Function(p) p.NumVertices))
        Assert.Equal(polys.DataTable.Rows(0).ItemArray, more.DataTable.Rows(0).ItemArray)

        ' There are three starts but only two ends, so only two lines are built and the unmatched
        ' start is dropped.
        Dim vecs = DsFS.moveVecFS({New PointF(0, 0), New PointF(5, 5), New PointF(9, 9)}, {New PointF(1, 1), New PointF(6, 7)})
        Assert.Equal(2, vecs.NumRows)
        Assert.Equal(FeatureType.Line, vecs.GetFeature(0).FeatureType)
        ' One point feature is made for each PointF, in order.
        Dim pts = DsFS.pointFS({New PointF(1, 2), New PointF(3, 4)})
        Assert.Equal({3.0, 4.0}, {pts.GetFeature(1).Coordinates(0).X, pts.GetFeature(1).Coordinates(0).Y})
    End Sub

    ''' <summary>
    ''' Checks the feature to multipolygon round trip, ring orientation, per-feature vertices and
    ''' stepping to the next vertex within a part.
    ''' </summary>
    <Fact>
    Public Sub PartsRingsAndVertices()
        Dim holed = holedSquare()
        ' The shell keeps its closing vertex (5 points), and the hole keeps its reversed order, so
        ' its second point is (3,2).
        Dim mp = DsFS.featureToMultiPoly(holed)
        Assert.Equal(5, mp.polys(0).shell.Length)
        Assert.Equal(New geoPoint(3, 2), mp.polys(0).holes(0)(1))
        Dim again = DsFS.multiPolyToFeature(mp)
        Assert.Equal(holed.Coordinates.Select(Function(c) (c.X, c.Y)), again.Coordinates.Select(Function(c) (c.X, c.Y)))
        ' A line feature gives a structure whose polys is Nothing.
        Assert.Null(DsFS.featureToMultiPoly(New Feature(FeatureType.Line, square(0, 0, 1))).polys)

        Dim shell As IPolygon = holed.GetBasicGeometryN(0)
        ' The shell from square() is clockwise and the reversed hole is not.
        Assert.True(DsFS.ringIsClockwise(shell.Shell))
        Assert.False(DsFS.ringIsClockwise(shell.Holes(0)))

        Dim polys = squaresFS()
        ' featureVertices on the set reads the set's vertex array, which is built here first. It
        ' must match the feature-based form, with 10 vertices, and vertex 5 is (20,1).
        polys.InitializeVertices()
        Dim fromSet = DsFS.featureVertices(polys, 1)
        Dim fromFeature = DsFS.featureVertices(CType(polys.GetFeature(1), Feature))
        Assert.Equal(10, fromSet.Length)
        Assert.Equal(fromFeature, fromSet)
        Assert.Equal(20.0, fromSet(5).X)

        ' Parts end at 4 and 9: a polygon wraps within its part, a line stops.
        Dim two As Feature = polys.GetFeature(1)
        ' Vertex 9 closes the second part, so the next vertex wraps to 5. Vertex 4 wraps to 0, and
        ' a middle vertex such as 2 simply steps to 3.
        Assert.Equal(5, DsFS.nextVertex(two, 9))
        Assert.Equal(0, DsFS.nextVertex(two, 4))
        Assert.Equal(3, DsFS.nextVertex(two, 2))
        ' Vertex 4 is the last point of an open line, so there is no next vertex and the result is
        ' -1.
        Assert.Equal(-1, DsFS.nextVertex(New Feature(FeatureType.Line, square(0, 0, 1)), 4))
    End Sub

    ''' <summary>
    ''' Checks that the GeoJSON text parses back with escaped strings, signed decimals, null cells
    ''' and multi-geometry types.
    ''' </summary>
    <Fact>
    Public Sub GeoJSONOfAFeatureSet()
        Dim polys = squaresFS()
        polys.AddFeature(holedSquare())
        ' Quotes, a backslash and CR LF must survive escaping exactly.
        polys.DataTable.Rows(0)("name") = "a ""b"" \ c" & vbCrLf & "d"
        polys.DataTable.Rows(1)("share") = -0.5
        Dim json = DsFS.featureSetToGeoJSON(polys)
        ' JavaScriptSerializer returns objects as Dictionary and arrays as Object(). Whole numbers
        ' come back as Integer and fractions as Decimal, hence the D literals.
        Dim doc = CType(New JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
        Assert.Equal("FeatureCollection", doc("type"))
        Assert.Equal("squares", doc("name"))
        Dim feats = CType(doc("features"), Object())
        Assert.Equal(3, feats.Length)
        ' Property values come in column order: name, id, share, flag.
        Assert.Equal(New Object() {"a ""b"" \ c" & vbCrLf & "d", 7, 0.25D, True}, feats(0)("properties").Values)
        Assert.Equal(New Object() {"b", 8, -0.5D, False}, feats(1)("properties").Values)
        ' The holed feature's row was never filled, so name is "" and the other three are null.
        Assert.Equal(New Object() {"", Nothing, Nothing, Nothing}, feats(2)("properties").Values)
        Dim geom = CType(CType(feats(1), Dictionary(Of String, Object))("geometry"), Dictionary(Of String, Object))
        Assert.Equal("MultiPolygon", geom("type"))
        Dim parts = CType(geom("coordinates"), Object())
        Assert.Equal(2, parts.Length)
        ' The first coordinate of the second polygon is [20,1], both parsed as Integer.
        Assert.Equal(New Object() {20, 1}, CType(CType(CType(parts(1), Object())(0), Object())(0), Object()))
        ' One polygon, whose shell and hole are rings of their own.
        Assert.Equal({5, 5}, CType(feats(2)("geometry")("coordinates")(0), Object()).Select(Function(ring) CType(ring, Object()).Length))

        ' A line and a point, with coordinates between -1 and 1.
        Dim lines = DsFS.moveVecFS({New PointF(0, 0)}, {New PointF(0.5, -0.5)})
        ' Both sets get an id field, so their features carry a property.
        Dim pts = DsFS.pointFS({New PointF(0.5, 2)})
        DsFS.addField(lines, "id", 0)
        DsFS.addField(pts, "id", 0)
        ' Even a single line is written as MultiLineString. Its second vertex comes back as [0.5,
        ' -0.5], sign and fraction intact.
        Dim line = New JavaScriptSerializer().DeserializeObject(DsFS.featureSetToGeoJSON(lines))("features")(0)("geometry")
        Assert.Equal("MultiLineString", line("type"))
        Assert.Equal(New Object() {0.5D, -0.5D}, line("coordinates")(0)(1))
        Dim point = New JavaScriptSerializer().DeserializeObject(DsFS.featureSetToGeoJSON(pts))("features")(0)("geometry")
        ' A single point is written as MultiPoint; the 2 parses as Integer and the 0.5 as Decimal.
        Assert.Equal("MultiPoint", point("type"))
        Assert.Equal(New Object() {0.5D, 2}, point("coordinates")(0))
    End Sub

    ''' <summary>
    ''' Checks the round trips between extents, features, coordinate arrays, PointF, geoPoint and
    ''' Coordinate, the point-index layer, and in-place coordinate replacement.
    ''' </summary>
    <Fact>
    Public Sub ConversionsBetweenGeometryForms()
        ' The 4 by 2 box starts at (0,0), runs clockwise through (0,2), and is closed, so it has
        ' area 8 and five vertices.
        Dim box = conversion.extentToPoly(New Extent(0, 0, 4, 2))
        Assert.Equal(FeatureType.Polygon, box.FeatureType)
        Assert.Equal(8.0, box.Area())
        Dim x(), y() As Double
        ' Fills the x and y arrays passed by reference with the closed ring.
        conversion.featureToXYArrays(box, x, y)
        Assert.Equal({0.0, 0.0, 4.0, 4.0, 0.0}, x)
        Assert.Equal({0.0, 2.0, 2.0, 0.0, 0.0}, y)
        ' Reading the shell ring alone gives the same 5 points, and xArray and yArray of the
        ' coordinates agree with it.
        conversion.ringToXYarrays(CType(box.GetBasicGeometryN(0), IPolygon).Shell, x, y)
        Assert.Equal(5, y.Length)
        Assert.Equal(x, conversion.xArray(box.Coordinates.ToArray))
        Assert.Equal(y, conversion.yArray(box.Coordinates.ToArray))

        Dim coords = {New Coordinate(1.5, 2.5), New Coordinate(3, 4)}
        Assert.Equal(New PointF(1.5, 2.5), conversion.getPointF(coords(0)))
        ' pointFArray builds the same PointF list from coordinates or from separate x and y
        ' arrays. A Nothing coordinate array gives Nothing.
        Dim pf = conversion.pointFArray(coords)
        Assert.Equal(pf, conversion.pointFArray({1.5, 3.0}, {2.5, 4.0}))
        Assert.Null(conversion.pointFArray(CType(Nothing, Coordinate())))
        ' geoList gives equal lists from Coordinates and from PointF, and coordList turns either
        ' form back into Coordinates.
        Dim geos = conversion.geoList(coords)
        Assert.Equal(geos, conversion.geoList(pf))
        Assert.Equal(New geoPoint(3, 4), geos(1))
        Assert.Equal(coords.Select(Function(c) (c.X, c.Y)), conversion.coordList(geos).Select(Function(c) (c.X, c.Y)))
        Assert.Equal(coords.Select(Function(c) (c.X, c.Y)), conversion.coordList(pf).Select(Function(c) (c.X, c.Y)))

        ' One point feature per index entry. In its row, ShpID 3 is second and PartNum 1 is third,
        ' X and Y are last, and the three zero fields take the other places.
        Dim pts = conversion.ptIndexToPointFS({New conversion.FSptInfo With {.X = 1, .Y = 2, .PtID = 0, .ShpID = 3, .PartNum = 1, .nextID = 0, .prevID = 0}})
        Assert.Equal(FeatureType.Point, pts.FeatureType)
        Assert.Equal(New Object() {0, 3, 1, 0, 0, 1.0, 2.0}, pts.DataTable.Rows(0).ItemArray)

        Dim polys = squaresFS()
        ' Feature 0 becomes square(5,5,1). Its first vertex X is now 5, and the set's extent
        ' reaches MaxY 6.
        conversion.replaceFeatureCoords(polys, 0, square(5, 5, 1))
        Assert.Equal(5.0, polys.Vertex(0))
        Assert.Equal(6.0, polys.Extent.MaxY)
    End Sub

    <Fact>
    Public Sub PointIndexOfPolygonRings()
        ' Feature 0: an anticlockwise square with its closing vertex repeated twice; feature 1: a
        ' clockwise square with an anticlockwise hole.
        Dim ccw = square(0, 0, 2)
        ' Reversed, then the first point is repeated once more, giving 6 coordinates.
        ccw.Reverse()
        ccw.Add(New Coordinate(0, 0))
        Dim polys As New FeatureSet(FeatureType.Polygon)
        polys.AddFeature(New Feature(FeatureType.Polygon, ccw))
        polys.AddFeature(holedSquare())

        ' There are 3 rings of 4 distinct vertices, so 12 entries: closing and repeated vertices
        ' are dropped.
        Dim idx = conversion.FStoPtIndex(polys, Nothing, 6)
        Assert.Equal(12, idx.Length)
        ' Groups entries by feature and part. Part 0 is each shell and part 1 the hole of feature
        ' 1.
        Dim rings = idx.GroupBy(Function(p) (p.ShpID, p.PartNum)).ToList
        Assert.Equal({(0, 0), (1, 0), (1, 1)}, rings.Select(Function(g) g.Key))
        For Each ring In rings
            ' Each ring is a closed loop of four distinct vertices, shells clockwise and holes not.
            Dim ids = ring.Select(Function(p) p.PtID).ToList
            Assert.Equal(4, ids.Count)
            For Each p In ring
                ' PtID indexes idx itself. Each entry's next points back through prevID, and next
                ' never leaves its own ring.
                Assert.Equal(p.PtID, idx(p.nextID).prevID)
                Assert.Contains(p.nextID, ids)
            Next
            ' polygonArea is positive for clockwise rings, so the anticlockwise shell of feature 0
            ' must have been turned round, while the hole stays negative.
            Dim area = polygonArea(ring.Select(Function(p) New geoPoint(p.X, p.Y)))
            Assert.Equal(If(ring.Key.PartNum = 0, 1, -1), Math.Sign(area))
        Next
    End Sub

End Class

''' <summary>
''' TalneTro's map jobs (dsUtils.Drawing, conversion.createFeatureLayer, Cartography.DS) on a map
''' that shows 0..100 in both directions on 100 x 100 pixels.
''' </summary>
Partial Public Class TalneTroTests

    ''' <summary>
    ''' 100 pixels over 0..100 on both axes is one unit per pixel, with Y flipped: (20,70) maps to
    ''' pixel (20,30).
    ''' </summary>
    Private Shared Function squareMap() As Map
        Dim map As New Map With {.Size = New Size(100, 100), .BackColor = Color.White}
        map.ViewExtents = New Extent(0, 0, 100, 100)
        Return map
    End Function

    <Fact>
    Public Sub DrawPointAndLineLandAtTheirPixels()
        Dim map = squareMap()
        Using bmp As New Bitmap(100, 100), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Dim pt As New Coordinate(20, 70)
            ' Draws a 5-pixel red point at (20,70).
            Drawing.drawPoint(map, g, pt, 5, Color.Transparent, Color.Red)
            Dim a As New Coordinate(10, 10), b As New Coordinate(90, 30)
            ' A 3-pixel blue line from (10,10) to (90,30); its midpoint is (50,20).
            Drawing.drawLine(map, g, a, b, 3, Color.Blue)

            Dim px = map.ProjToPixel(pt)
            Assert.Equal(New Point(20, 30), px)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(px.X, px.Y).ToArgb())
            Dim mid = map.ProjToPixel(New Coordinate(50, 20))
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(mid.X, mid.Y).ToArgb())
            ' Ten pixels above the line's midpoint stay white, so the line is not drawn wider than
            ' it should be.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(mid.X, mid.Y - 10).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FeatureLayerForEachFeatureType()
        ' The layer class expected for each feature type.
        Dim kinds As New Dictionary(Of FeatureType, Type) From {
            {FeatureType.Point, GetType(MapPointLayer)}, {FeatureType.Line, GetType(MapLineLayer)}, {FeatureType.Polygon, GetType(MapPolygonLayer)}}
        For Each kind In kinds
            Dim fs As New FeatureSet(kind.Key)
            Dim layer = conversion.createFeatureLayer(fs)
            Assert.IsType(kind.Value, layer)
            ' The layer wraps the very same feature set, not a copy.
            Assert.Same(fs, CType(layer, DotSpatial.Symbology.FeatureLayer).DataSet)
        Next
        ' MultiPoint has no layer class here, so the result is Nothing.
        Assert.Null(conversion.createFeatureLayer(New FeatureSet(FeatureType.MultiPoint)))
    End Sub

    ''' <summary>
    ''' Five squares side by side with values below, inside and above 0..1 and one with none, drawn
    ''' with a three-band scheme from blue to red.
    ''' </summary>
    <Fact>
    Public Sub GradedSchemeColoursEachValueBand()
        Dim polys As New FeatureSet(FeatureType.Polygon)
        ' FS here is dsUtils.FS, reached through the dsUtils import.
        FS.addField(polys, "warp", 0.0)
        ' DBNull is the value the no-data category must catch.
        Dim values() As Object = {-0.5, 0.2, 0.5, 1.5, DBNull.Value}
        For i = 0 To values.Length - 1
            ' Square i spans x from 20i to 20i + 20 and y from 0 to 20, so the five squares fill
            ' the map's width.
            polys.AddFeature(New Feature(FeatureType.Polygon, {New Coordinate(i * 20, 0), New Coordinate(i * 20, 20), New Coordinate(i * 20 + 20, 20),
                                                              New Coordinate(i * 20 + 20, 0), New Coordinate(i * 20, 0)}))
            polys.DataTable.Rows(i)("warp") = values(i)
        Next

        ' Blue to red in 3 bands. Lime is the colour the no-data square shows, as the pixel check
        ' below confirms.
        Dim scheme = DS.unitGradientScheme(polys, "warp", Color.Blue, Color.Red, 3, Color.Transparent, 0, Color.Lime, 2)
        ' A No Data category comes first, then three bands of width one third over 0..1.
        Assert.Equal(4, scheme.Categories.Count)
        Assert.Equal("No Data", scheme.Categories(0).LegendText)
        Assert.Equal({"0.00 - 0.33", "0.33 - 0.67", "0.67 - 1.0"}, scheme.Categories.Skip(1).Select(Function(c) c.LegendText))
        ' Runs a category's FilterExpression against the table and returns the indices of the
        ' matching rows.
        Dim rowsOf = Function(k As Integer) polys.DataTable.Select(scheme.Categories(k).FilterExpression).Select(Function(r) polys.DataTable.Rows.IndexOf(r))
        ' -0.5, below the range, falls into the first band with 0.2. 0.5 lies in the middle band,
        ' and 1.5, above the range, falls into the last band.
        Assert.Equal({0, 1}, rowsOf(1))
        Assert.Equal({2}, rowsOf(2))
        Assert.Equal({3}, rowsOf(3))

        Dim map = squareMap()
        Dim layer As DotSpatial.Symbology.FeatureLayer = map.Layers.Add(polys)
        ' Set again after the layer is added, so the one-unit-per-pixel mapping holds when
        ' drawing.
        map.ViewExtents = New Extent(0, 0, 100, 100)
        layer.Symbology = scheme
        Using bmp As New Bitmap(100, 100)
            map.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 100))
            ' Samples the centre of square i, at (20i + 10, 10).
            Dim colourAt = Function(i As Integer)
                               Dim p = map.ProjToPixel(New Coordinate(i * 20 + 10, 10))
                               Return bmp.GetPixel(p.X, p.Y).ToArgb()
                           End Function
            ' The middle band is drawn in the half-way blend of blue and red, and the null row in
            ' lime.
            Assert.Equal({Color.Blue.ToArgb(), Color.Blue.ToArgb(), Colors.blendColors(Color.Blue, Color.Red, 0.5).ToArgb(), Color.Red.ToArgb(), Color.Lime.ToArgb()},
                         Enumerable.Range(0, 5).Select(colourAt))
        End Using
    End Sub

End Class

''' <summary>
''' TalneTro's geometry, point index and collapsible group, through the members the other parts
''' call.
''' </summary>
Public Class TalneTroGeomTests

    ''' <summary>
    ''' Short form for building a geoPoint in the tests below.
    ''' </summary>
    Private Shared Function P(x As Double, y As Double) As geoPoint
        Return New geoPoint(x, y)
    End Function

    <Fact>
    Public Sub distanceAngleAndAreaKeepTheClockwiseSign()
        ' A 3-4-5 triangle: 5 from corner to corner, and 3 + 4 + 5 = 12 around it. With closeRing,
        ' the open arrays add the closing leg.
        Assert.Equal(5.0, BKGeom.distance(P(0, 0), P(3, 4)), 9)
        ' Polyline length: three sides of a closed 3-4-5 ring, or two plus closeRing.
        Assert.Equal(12.0, BKGeom.distance({P(0, 0), P(3, 0), P(3, 4), P(0, 0)}), 9)
        Assert.Equal(12.0, BKGeom.distance({0.0, 3, 3}, {0.0, 0, 4}, True), 9)

        ' Clockwise rings (Y up) are positive, as FS.ringIsClockwise and the DCEL shells read them.
        Dim cw = {P(0, 0), P(0, 1), P(1, 1), P(1, 0)}
        ' The unit square traced clockwise has area +1 and reversed has -1. The array form with a
        ' closing vertex gives +1 as well.
        Assert.Equal(1.0, BKGeom.polygonArea(cw), 9)
        Assert.Equal(-1.0, BKGeom.polygonArea(cw.Reverse()), 9)
        Assert.Equal(1.0, BKGeom.polygonArea({0.0, 1, 1, 0, 0}, {0.0, 0, 1, 1, 0}, True), 9)
        ' The clockwise triangle (0,0),(0,1),(1,0) has area 0.5.
        Assert.Equal(0.5, BKGeom.triangleArea(P(0, 0), P(0, 1), P(1, 0)), 9)

        ' Signed angles turn counter-clockwise from the first ray, so the corners of a clockwise
        ' triangle, taken as (corner, previous, next), are positive and add up to pi.
        Assert.Equal(90.0, BKGeom.angle(P(0, 0), P(1, 0), P(0, 1), True, False), 9)
        ' Measured from the ray to (0,1) round to the ray to (1,0) is -90 degrees. With the last
        ' argument True, the same corner gives +90.
        Assert.Equal(-90.0, BKGeom.angle(P(0, 0), P(0, 1), P(1, 0), True, False), 9)
        Assert.Equal(90.0, BKGeom.angle(P(0, 0), P(0, 1), P(1, 0), True, True), 9)
        ' With False as the fourth argument the angles are in radians, so the three corners of the
        ' clockwise triangle (0,0),(0,1),(1,1) add up to pi.
        Dim sum As Double = 0
        For k = 0 To 2
            ' For corner k, the previous vertex is (k+2) Mod 3 and the next is (k+1) Mod 3.
            sum += BKGeom.angle(cw(k), cw((k + 2) Mod 3), cw((k + 1) Mod 3), False, False)
        Next
        Assert.Equal(Math.PI, sum, 9)

        ' Bearings run clockwise from north, and followVector walks them back.
        Assert.Equal(Math.PI / 2, BKGeom.bearing(P(0, 0), P(5, 0)), 9)
        ' From (1,1), 5 units along the bearing towards (4,5) lands on (4,5), since 3² + 4² = 5².
        Dim back As geoPoint = BKGeom.followVector(P(1, 1), BKGeom.bearing(P(1, 1), P(4, 5)), 5)
        Assert.Equal(4.0, back.X, 9)
        Assert.Equal(5.0, back.Y, 9)
    End Sub

    ''' <summary>
    ''' intersection returns a Tuple of the meeting point and its kind; lineSegmentsIntersect
    ''' returns a Boolean and the point through a ByRef argument.
    ''' </summary>
    <Fact>
    Public Sub segmentIntersectionTellsCrossingTouchingAndParallel()
        ' The diagonals of the 2 by 2 square cross at (1,1).
        Dim crossing = BKGeom.intersection(P(0, 0), P(2, 2), P(0, 2), P(2, 0))
        Assert.Equal(eIntersectionType.Successful, crossing.Item2)
        Assert.Equal(P(1, 1), crossing.Item1)
        ' The path passing through an end of the link is a node intersection at that end.
        Dim throughNode = BKGeom.intersection(P(0, 0), P(4, 0), P(1, 1), P(2, 0))
        Assert.Equal(eIntersectionType.NodeIntersection, throughNode.Item2)
        Assert.Equal(P(2, 0), throughNode.Item1)
        ' A link that starts on the path at (2,0) is also a node intersection at that point.
        Assert.Equal(Tuple.Create(P(2, 0), eIntersectionType.NodeIntersection), BKGeom.intersection(P(0, 0), P(4, 0), P(2, 0), P(3, 1)))
        ' A link lying along the path, from (1,0) to (3,0), is reported as a node intersection.
        Assert.Equal(eIntersectionType.NodeIntersection, BKGeom.intersection(P(0, 0), P(4, 0), P(1, 0), P(3, 0)).Item2)
        ' The parallel segments are one unit apart.
        Assert.Equal(eIntersectionType.NoIntersection, BKGeom.intersection(P(0, 0), P(4, 0), P(0, 1), P(4, 1)).Item2)
        ' The lines y = x and x + y = 3 meet at (1.5,1.5), which is beyond the first segment's end
        ' at (1,1).
        Assert.Equal(eIntersectionType.NoIntersection, BKGeom.intersection(P(0, 0), P(1, 1), P(3, 0), P(0, 3)).Item2)

        Dim hit As geoPoint
        ' The hit point comes back through the ByRef argument; 0.0000001 is the tolerance.
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(2, 2), P(0, 2), P(2, 0), False, hit, 0.0000001))
        Assert.Equal(P(1, 1), hit)
        ' A touching end counts unless touching is excluded; parallel segments apart never meet.
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(1, 1), P(2, 0), False, Nothing, 0.0000001))
        Assert.False(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(1, 1), P(2, 0), True, Nothing, 0.0000001))
        Assert.False(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(0, 1), P(4, 1), False, Nothing, 0.0000001))
        ' Collinear segments that overlap from x = 3 to 4 count as intersecting.
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(3, 0), P(6, 0), False, Nothing, 0.0000001))

        ' Parallel infinite lines give NaN. y = 0 and x = 3 meet at (3,0) even though the second
        ' segment only spans y 1..2.
        Assert.True(Double.IsNaN(BKGeom.lineIntersection_infinite(P(0, 0), P(1, 0), P(0, 1), P(1, 1)).X))
        Assert.Equal(P(3, 0), BKGeom.lineIntersection_infinite(P(0, 0), P(1, 0), P(3, 1), P(3, 2)))
    End Sub

    <Fact>
    Public Sub pointInPolygonFollowsTheRing()
        ' An L-shaped ring, closed or not: the notch is outside.
        Dim L = {P(0, 0), P(0, 2), P(1, 2), P(1, 1), P(2, 1), P(2, 0)}
        ' (0.5,1.5) is in the upper arm of the L and (1.5,0.5) in its right arm. Adding the
        ' closing vertex gives the same answer.
        Assert.True(BKGeom.pointInPolygon(P(0.5, 1.5), L))
        Assert.True(BKGeom.pointInPolygon(P(1.5, 0.5), L.Concat({L(0)})))
        ' (1.5,1.5) lies in the notch between the arms, and (3,0.5) is past the right side.
        Assert.False(BKGeom.pointInPolygon(P(1.5, 1.5), L))
        Assert.False(BKGeom.pointInPolygon(P(3, 0.5), L))
        ' The x, y array form tests the square 0..2.
        Assert.True(BKGeom.pointInPolygon(0.5, 0.5, {0.0, 0, 2, 2}, {0.0, 2, 2, 0}))
        ' A point 0.00000001 off the segment (0,1)-(2,1) is within 0.000001. (3,1) is on the
        ' infinite line but beyond the segment's end.
        Assert.True(BKGeom.pointOnLine(1, 1.00000001, 0, 1, 2, 1, 0.000001))
        Assert.False(BKGeom.pointOnLine(3, 1, 0, 1, 2, 1, 0.000001))
    End Sub

    <Fact>
    Public Sub barycentricWeightsRoundTrip()
        Dim tri = {New PointF(0, 0), New PointF(10, 0), New PointF(0, 10)}
        ' The example of cCartogram.EuclideanToBarycentric, same corner order.
        Dim w = BKGeom.EuclideanToBarycentric(New PointF(3, 5), tri)
        ' 0.2·(0,0) + 0.3·(10,0) + 0.5·(0,10) = (3,5), so the weights are 0.2, 0.3 and 0.5.
        Assert.Equal({0.2, 0.3, 0.5}, w.Select(Function(v) Math.Round(v, 6)))
        Dim target = {New PointF(100, 100), New PointF(120, 100), New PointF(100, 140)}
        ' The same weights on the target triangle give (20 + 36 + 50, 20 + 30 + 70) = (106,120).
        Dim moved As PointF = BKGeom.BarycentricToEuclidean(w, target.ToList)
        Assert.Equal(106.0F, moved.X, 3)
        Assert.Equal(120.0F, moved.Y, 3)
        ' Weights taken in the target triangle map back to (3,5) in the first one.
        Dim back As PointF = BKGeom.BarycentricToEuclidean(BKGeom.EuclideanToBarycentric(moved, target), tri)
        Assert.Equal(3.0F, back.X, 3)
        Assert.Equal(5.0F, back.Y, 3)
    End Sub

    ''' <summary>
    ''' Checks the tree against brute force for nearest points and box queries, then coincident
    ''' points, lookup by location, and copy versus clear.
    ''' </summary>
    <Fact>
    Public Sub twoDTreeFindsNearestBoxedAndCoincidentPoints()
        Dim T As New twoDTree
        ' The fixed seed makes the points and queries the same on every run.
        Dim rnd As New Random(7)
        Dim xs As New List(Of Double), ys As New List(Of Double)
        For i = 0 To 199
            ' Rounding to 0.1 keeps the values exact when the tests compare them.
            xs.Add(Math.Round(rnd.NextDouble() * 100, 1))
            ys.Add(Math.Round(rnd.NextDouble() * 100, 1))
            ' User indices differ from tree positions, as after a random insertion order.
            Assert.Equal(i, T.addPoint(xs(i), ys(i), 1000 + i, -1, i, True, True))
        Next
        ' Two more points on top of point 5.
        T.addPoint(xs(5), ys(5), 2000, 9, 0, True, True)
        ' These two become tree positions 200 and 201, with user indices 2000 and 2001.
        T.addPoint(xs(5), ys(5), 2001, 9, 1, True)

        ' For 20 random queries, the nearest tree node must be exactly as close as the brute-force
        ' minimum over the 200 points. The extra points share point 5's location, so they do not
        ' change that minimum.
        For q = 0 To 19
            Dim x = rnd.NextDouble() * 100, y = rnd.NextDouble() * 100
            Dim ds = xs.Select(Function(v, i) Math.Sqrt((v - x) ^ 2 + (ys(i) - y) ^ 2)).ToList
            ' False returns the tree position; True returns the same node's user index.
            Dim pos As Integer = T.nearestNodeID(x, y, False)
            Assert.Equal(ds.Min, Math.Sqrt((T.nodeInformation(pos).X - x) ^ 2 + (T.nodeInformation(pos).Y - y) ^ 2), 9)
            Assert.Equal(T.nodeInformation(pos).UserIndex, T.nearestNodeID(x, y, True))
            ' The two nearest results come nearest first.
            Dim two = T.nearestNodeIDs(x, y, 2, False)
            Assert.True(two(0).distance <= two(1).distance)
        Next

        Dim bx As twoDTree.Box
        ' The box edges count as inside: 20..60 on X and 30..70 on Y.
        bx.Left = 20 : bx.Right = 60 : bx.Bottom = 30 : bx.Top = 70
        Dim inBox = Enumerable.Range(0, 200).Where(Function(i) xs(i) >= 20 AndAlso xs(i) <= 60 AndAlso ys(i) >= 30 AndAlso ys(i) <= 70)
        ' Positions are listed in ascending order. The filters drop the coincident extras, which
        ' would match only if point 5 lies in the box.
        Assert.Equal(inBox, T.nodesInBox(bx, False).Where(Function(i) i < 200))
        Assert.Equal(inBox.Select(Function(i) 1000 + i), T.nodesInBox(bx, True).Where(Function(u) u < 2000))

        ' The coincident points of point 5 are the two added on top of it, as tree positions.
        Assert.Equal({200, 201}, T.coincidentPoints(5, False, 0))
        ' With True, the queried node itself is included, so 200 gives 5, 200 and 201.
        ' numCoincident for 201 counts the other two at its location.
        Assert.Equal({5, 200, 201}, T.coincidentPoints(200, True, 0))
        Assert.Equal(2, T.numCoincident(201, False, 0))
        Assert.Equal(2001, T.nodeInformation(201).UserIndex)
        ' At point 5's location the lookup returns position 5, the first one added there. An empty
        ' location gives -1.
        Assert.Equal(5, T.nodeIDatLocation(xs(5), ys(5)))
        Assert.Equal(-1, T.nodeIDatLocation(-1, -1))

        ' The copy keeps all 202 points after the source is cleared. A cleared tree returns -1 for
        ' a nearest query.
        Dim C As twoDTree = T.Copy
        T.clear()
        Assert.Equal(0, T.numPoints)
        Assert.Equal(-1, T.nearestNodeID(1, 1, False))
        Assert.Equal(202, C.numPoints)
    End Sub

    <Fact>
    Public Sub collapsableGroupHidesAndShowsItsControls()
        Using F As New Form
            ' Expanded height 120; the button is placed at y = 33.
            Dim cg As New TalneTro.CollapsableGroup With {.headerText = "Data", .Size = New Size(200, 120)}
            Dim btn As New Button With {.Location = New Point(5, 33)}
            cg.Controls.Add(btn)
            F.Controls.Add(cg)
            ' The form is shown because WinForms reports Visible as False for any control whose
            ' parent is not shown. Without this, the expanded check would fail.
            F.Show()
            Dim raised As Integer = 0
            ' Counts toggled events; there should be one per toggle call.
            AddHandler cg.toggled, Sub() raised += 1

            cg.toggle()
            Assert.False(cg.expanded)
            Assert.False(btn.Visible)
            ' Collapsed, the group hides its child and shrinks above the button's top at y = 33.
            Assert.True(cg.Height < 33)
            cg.toggle()
            Assert.True(cg.expanded)
            Assert.True(btn.Visible)
            ' Expanding restores the full 120 height and shows the button again.
            Assert.Equal(120, cg.Height)
            Assert.Equal(2, raised)
        End Using
    End Sub

End Class
