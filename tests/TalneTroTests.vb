Imports System.Drawing
Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports TalneTro.Cartography
Imports TalneTro.Data
Imports TalneTro.dsUtils
Imports Xunit
Imports geometry = TalneTro.dsUtils.geometry

' The program runs on one thread (its forms and the shapefile writer behind the stand-in), and so
' do the tests: run in parallel, shapefiles saved by one class now and then read back short.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test per TalneTro job, through TalneTro's own code, on data the tests make.
''' </summary>
Partial Public Class TalneTroTests

    <Fact>
    Public Sub GeometryChecksAndExtentResize()
        Dim square As New Feature(FeatureType.Polygon, {New Coordinate(0, 0), New Coordinate(0, 2), New Coordinate(2, 2), New Coordinate(2, 0), New Coordinate(0, 0)})
        Assert.True(geometry.pointOnFeatureBoundary(1, 2, square))
        Assert.True(geometry.pointOnFeatureBoundary(2, 0.5, square, 0.001))
        Assert.False(geometry.pointOnFeatureBoundary(1, 1, square))
        Assert.False(geometry.pointOnFeatureBoundary(3, 2, square, 0.5))
        Assert.False(geometry.pointOnFeatureBoundary(0, 0, New Feature(New Coordinate(0, 0))))

        Assert.True(geometry.sameCoordinate(New Coordinate(1.0004, 2), New Coordinate(1.0001, 2), 3))
        Assert.False(geometry.sameCoordinate(New Coordinate(1.0004, 2), New Coordinate(1.0001, 2), -1))
        Assert.False(geometry.sameCoordinate(Nothing, Nothing, 3))

        Dim big = ExtentUtils.resizeByFactor(New Extent(0, 0, 10, 4), 2)
        Assert.Equal({-5.0, -2.0, 15.0, 6.0}, {big.MinX, big.MinY, big.MaxX, big.MaxY})
    End Sub

    <Fact>
    Public Sub SortingRanksAndShuffles()
        Dim x = {3.5, -1.0, 2.0, 2.0, 10.0, 0.0}
        Dim idx = Sorting.SortIndex(x)
        For k = 1 To idx.Length - 1
            Assert.True(x(idx(k - 1)) <= x(idx(k)))
        Next
        Assert.Equal({3.5, -1.0, 2.0, 2.0, 10.0, 0.0}, x)
        Dim r = Sorting.Rank(idx)
        For j = 0 To x.Length - 1
            Assert.Equal(j, idx(r(j)))
        Next
        Assert.Equal({1, 2, 0}, Sorting.Rank({2, 0, 1}))
        Assert.Empty(Sorting.SortIndex(New Double() {}))

        Assert.Equal({0, 1, 2, 3}, Sorting.sequenceVector(4))
        Assert.Equal(Sorting.sequenceVector(50), Sorting.randomOrder(50).OrderBy(Function(i) i))
        Dim arr = {5, 6, 7, 8, 9}
        Dim shuffled = Sorting.getShuffledInteger(arr)
        Assert.Equal({5, 6, 7, 8, 9}, arr)
        Assert.Equal(arr, shuffled.OrderBy(Function(i) i))
        Sorting.shuffleInteger(shuffled)
        Assert.Equal(arr, shuffled.OrderBy(Function(i) i))

        Dim il = Sorting.indexList({30, 10, 20})
        Assert.Equal({10, 20, 30}, il.Keys)
        Assert.Equal({1, 2, 0}, il.Values)
        Assert.Throws(Of ArgumentException)(Function() Sorting.indexList({1, 1}))
    End Sub

    <Fact>
    Public Sub NumbersArraysTablesAndTypes()
        Assert.Equal(3.0, Numbers.maxVal(1, 3))
        Assert.Equal(5.0, Numbers.maxVal(1, 5, 2))
        Assert.Equal(8.0, Numbers.maxVal(1, 5, 8, 2))
        Assert.Equal(7.5, Numbers.maxVal(New Object() {2, 7.5, 3}))
        Assert.Equal(3, Numbers.nextInt(2, 3))
        Assert.Equal(0, Numbers.nextInt(3, 3))
        Assert.Equal("123.40", Numbers.numToText(123.4, 5))
        Assert.Equal("0.050", Numbers.numToText(0.05, 2))
        Assert.Equal("0.000", Numbers.numToText(0, 3))
        Assert.Equal("12345", Numbers.numToText(12345, 2))
        Assert.Equal("NaN", Numbers.numToText(Double.NaN, 2))
        Dim draws = Enumerable.Range(0, 200).Select(Function(i) Numbers.GenRandomInt(1, 3)).ToList()
        Assert.Equal({1, 2, 3}, draws.Distinct().OrderBy(Function(i) i))

        Assert.Equal({0.25, 0.75}, arrays.proportions({1.0, 3.0}))
        Assert.Null(arrays.proportions({1.0, -1.0}))
        Assert.Equal({2.5, 2.5, 2.5}, arrays.arrayOfConstant(2.5, 3))

        Dim dt As New DataTable
        dt.Columns.Add("v", GetType(Double))
        dt.Columns.Add("s", GetType(String))
        For i = 1 To 3
            dt.Rows.Add(0.0, "x")
        Next
        Table.setDblColVals(dt, "v", {1.0, 2.0, 3.0, 4.0})
        Assert.Equal({1.0, 2.0, 3.0}, Table.getDblColVals(dt, "v"))
        Table.setDblColVals(dt, "s", {1.0})
        Assert.Equal("x", dt.Rows(0)("s"))
        Assert.Null(Table.getDblColVals(dt, "none"))
        Assert.True(Table.columnIsStringInJSON(dt.Columns("s")))
        Assert.False(Table.columnIsStringInJSON(dt.Columns("v")))
        Assert.True(Table.columnIsNumeric(dt.Columns("v")))
        Assert.False(Table.columnIsNumeric(New DataColumn("b", GetType(Byte))))
        Assert.True(Table.columnIsBoolean(New DataColumn("f", GetType(Boolean))))
        Assert.False(Table.columnIsBoolean(dt.Columns("v")))

        Assert.True(Types.dataTypePlausibleID(GetType(Integer)))
        Assert.True(Types.dataTypePlausibleID(GetType(String)))
        Assert.False(Types.dataTypePlausibleID(GetType(Double)))
        Assert.True(Types.dataTypeNumeric(GetType(Decimal)))
        Assert.False(Types.dataTypeNumeric(GetType(String)))
    End Sub

    <Fact>
    Public Sub PriorityStructuresComeOutInOrder()
        Dim q As New sortedQueue(Of Integer)
        For Each v In {5, 1, 4, 1, 9, 2}
            q.Add(v)
        Next
        Assert.True(q.IsConsistent)
        Assert.Equal(1, q.Peek)
        Assert.Equal(6, q.Count)
        Assert.Equal({1, 1, 2, 4, 5, 9}, Enumerable.Range(0, 6).Select(Function(i) q.Pop()))
        Assert.Equal(0, q.Count)
        Assert.Equal(0, q.Pop())

        Dim d As New BiSortedDictionary
        Assert.True(d.add(1, 2.5))
        Assert.True(d.add(4, 2.5))
        Assert.True(d.add(3, 1.0))
        Assert.False(d.add(1, 9.0))
        Assert.Equal({3, 1, 4}, d.keys(True))
        Assert.Equal({1, 3, 4}, d.keys(False))
        Assert.Equal({1.0, 2.5, 2.5}, d.values(True))
        Assert.Equal({2.5, 1.0, 2.5}, d.values(False))
        Assert.Equal(New KeyValuePair(Of Integer, Double)(3, 1.0), d.lowest)
        Assert.Equal(New KeyValuePair(Of Integer, Double)(1, 2.5), d.highest)
        Assert.True(d.changeValue(3, 5.0))
        Assert.False(d.changeValue(7, 1.0))
        Assert.Equal(New KeyValuePair(Of Integer, Double)(1, 2.5), d.popLowest)
        Assert.Equal(New KeyValuePair(Of Integer, Double)(3, 5.0), d.popHighest)
        Assert.Equal(1, d.count)
        Assert.True(d.containsKey(4))
        Assert.True(d.containsValue(2.5))
        Assert.True(d.isValid)
        Assert.True(d.remove(4))
        Assert.False(d.remove(4))
        Assert.False(d.containsValue(2.5))
        Assert.Equal(New KeyValuePair(Of Integer, Double)(0, 0.0), d.popLowest)
    End Sub

    <Fact>
    Public Sub ColorsBlendThroughLuv()
        Dim c1 = Color.FromArgb(100, 200, 30, 90)
        Dim c2 = Color.FromArgb(200, 20, 120, 250)
        Assert.Equal(c1.ToArgb, Colors.blendColors(c1, c2, 0).ToArgb)
        Assert.Equal(c2.ToArgb, Colors.blendColors(c1, c2, 1).ToArgb)
        Assert.Equal(150, Colors.blendColors(c1, c2, 0.5).A)
        Dim back = Colors.LUVtoRGB(Colors.RGBtoLUV({200.0, 30.0, 90.0}))
        Assert.Equal({200.0, 30.0, 90.0}, back.Select(Function(v) Math.Round(v)))
        Dim white = Colors.RGBtoLUV({255.0, 255.0, 255.0})
        Assert.Equal(100.0, white(0), 3)
        Assert.InRange(Colors.randomMWColor, 0UI, &HFFFFFFUI)
    End Sub

    <Fact>
    Public Sub DeleteFolderWithItsContents()
        Dim dir = Path.Combine(Path.GetTempPath(), "bkfiles_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "a.txt"), "a")
        File.WriteAllText(Path.Combine(dir, "b.shp"), "b")
        TalneTro.bkFiles.deleteFolderAndContents(dir)
        Assert.False(Directory.Exists(dir))
    End Sub

    <Fact>
    Public Sub ProgressShowsEveryDisplayInterval()
        Dim none As New TalneTro.Feedback.ProgressTracker(Nothing, Nothing)
        none.initializeTask("no label")
        none.setCompleted(1)

        Dim lbl As New Windows.Forms.Label
        Dim pt As New TalneTro.Feedback.ProgressTracker(lbl, Nothing)
        pt.initializeTask("work")
        pt.setTotal(10)
        pt.displayInterval = 4
        pt.changeSubText("item ")
        pt.setCompleted(3)
        Assert.Equal("work", lbl.Text)
        pt.setCompleted(4)
        Assert.Equal("work item 4 of 10", lbl.Text)
        pt.setCompleted(7)
        Assert.Equal("work item 4 of 10", lbl.Text)
        pt.setCompleted(10)
        Assert.Equal("work item 10 of 10", lbl.Text)
        pt.finishTask("done")
        Assert.Equal("done", lbl.Text)
    End Sub

End Class
