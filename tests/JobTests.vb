Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports HydroLiDAR
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports Xunit

''' <summary>
''' The jobs of frmMain, each run as the program runs it, on small input files written under a
''' temporary BasePath: a 100 x 50 grid of 2 m cells whose lower left cell is centred on (100, 200) and
''' whose value rises 2 a column eastwards and 3 a row northwards, five outlets and a basin.
''' </summary>
Public Class JobTests
    Private ReadOnly Form As frmMain
    Private ReadOnly DataPath As String

    Public Sub New()
        ' Each test instance gets its own random folder under the temp path, so a file one test
        ' writes, such as TestLidar.shp, is never seen by another.
        Dim Base = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        DataPath = Path.Combine(Base, "Data")
        Directory.CreateDirectory(DataPath)
        Using BW As New BinaryWriter(File.Create(Path.Combine(DataPath, "iron.bgd")))
            BW.Write(100) : BW.Write(50) : BW.Write(2.0) : BW.Write(2.0) : BW.Write(100.0) : BW.Write(200.0)
            ' Rows are written from Row 49 down because the grid reader fills its first row from
            ' the north. So the south-west cell holds 0 and the north-east cell holds 99 * 2 + 49
            ' * 3 = 345.
            For Row = 49 To 0 Step -1
                For Column = 0 To 99
                    BW.Write(CSng(Column * 2 + Row * 3))
                Next
            Next
        End Using
        ' Outlets lie at x = 105, 145, 185, 225 and 265, all at y = 205, so the second is at x
        ' 145.
        WriteShapefile("outlets.shp", Enumerable.Range(0, 5).Select(Function(i) New Point(105 + i * 40, 205)))
        WriteShapefile("ironw.shp", {New Polygon(New LinearRing({New Coordinate(100, 200), New Coordinate(100, 300), New Coordinate(300, 300), New Coordinate(100, 200)}))})
        HydroLiDAR.My.Settings("BasePath") = Base
        Form = New frmMain()
        Form.Show()
    End Sub

    Private Sub WriteShapefile(ByVal Name As String, ByVal Shapes As IEnumerable(Of Geometry))
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(Shapes.Select(Function(S) New Feature(S, New AttributesTable From {{"Id", 1}})), Path.Combine(DataPath, Name))
    End Sub

    Private Function Nodes() As Node()
        ' Reads frmMain's private instance field Nodes by reflection. If that field is renamed or
        ' made Shared, GetField gives Nothing and the call throws NullReferenceException.
        Return CType(GetType(frmMain).GetField("Nodes", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), Node())
    End Function

    Private Function Drawn(ByVal Kind As String) As List(Of AxMapWinGIS.AxMap.Drawing)
        Return Form.AxMap1.Drawings.Where(Function(D) D.Kind = Kind).ToList()
    End Function

    Private Sub ClickMap(ByVal X As Integer, ByVal Y As Integer)
        ' OnMouseDown is protected, so it is invoked by reflection. The call dispatches to AxMap's
        ' override, which raises MouseDownEvent with these pixel coordinates.
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.AxMap1, {New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)})
    End Sub

    Private Sub CreatePoints()
        Form.btnLoadDEM.PerformClick()
        Form.btnLoadOutlets.PerformClick()
        Form.btnCreatePoints.PerformClick()
    End Sub

    <Fact>
    Public Sub LoadDEM_ShowsTheGridInTheRampColours()
        Form.btnLoadDEM.PerformClick()
        Dim Img = CType(Form.AxMap1.Layers.Single().Data, MapWinGIS.Image)
        Assert.Equal(New Drawing.Size(100, 50), Img.Picture.Size)
        ' The extent reaches half a cell beyond the outer centres: from 99 to 100 + 99.5 * 2 = 299
        ' in X, and from 199 to 200 + 49.5 * 2 = 299 in Y.
        Assert.Equal(New Envelope(99, 299, 199, 299), Img.Extent)
        ' The highest cell lies in the north-east, the top of the ramp; the lowest in the south-west.
        Assert.Equal(Drawing.Color.White.ToArgb(), Img.Picture.GetPixel(99, 0).ToArgb())
        Assert.Equal(Drawing.Color.FromArgb(40, 130, 40).ToArgb(), Img.Picture.GetPixel(0, 49).ToArgb())
    End Sub

    <Fact>
    Public Sub LoadOutlets_ShowsGreenOutletsAndAnUnfilledBasin()
        Form.btnLoadOutlets.PerformClick()
        Dim Outlets = Form.AxMap1.Layers(0), Basin = Form.AxMap1.Layers(1)
        Assert.Equal(5, CType(Outlets.Data, MapWinGIS.Shapefile).NumShapes)
        Assert.Equal(145.0, CType(Outlets.Data, MapWinGIS.Shapefile).Shape(1).Point(0).x)
        Assert.Equal(10.0F, Outlets.PointSize)
        ' VB's RGB packs red + green * 256 + blue * 65536, so this green is 65280.
        Assert.Equal(CUInt(RGB(0, 255, 0)), Outlets.PointColor)
        Assert.False(Basin.DrawFill)
    End Sub

    <Fact>
    Public Sub CreatePoints_PutsOutletsFirstAndTakesZFromTheGrid()
        CreatePoints()
        Dim All = Nodes()
        ' 5005 is the 5 outlets plus 5000 more, as many as the 100 x 50 grid has cells.
        Assert.Equal(5005, All.Length)
        Assert.Equal(5005, Drawn("Point").Count)
        Assert.Equal({105.0, 205.0}, {All(0).X, All(0).Y})
        For Each N In All
            Assert.True(N.X >= 99 AndAlso N.X < 299 AndAlso N.Y >= 199 AndAlso N.Y < 299)
            ' Floor((X - 99) / 2) is the column of the 2 m cell holding X, and rows count the same
            ' way from 199. The outlet at (105, 205) falls in column 3, row 3, so its Z must be 3
            ' * 2 + 3 * 3 = 15.
            Assert.Equal(Math.Floor((N.X - 99) / 2) * 2 + Math.Floor((N.Y - 199) / 2) * 3, N.Z)
        Next
    End Sub

    <Fact>
    Public Sub Try_LinksEveryOfferedHigherNeighbourToItsSteepestDescent()
        CreatePoints()
        Form.btnTry.PerformClick()
        Dim All = Nodes()
        Dim Visited = All.Where(Function(N) N.Visited).ToList()
        Assert.NotEmpty(Visited)

        Assert.Equal(Visited.Count, Drawn("Circle").Select(Function(C) (C.X1, C.Y1)).Distinct().Count())
        ' Each processed node is offered to its 20 nearest nodes; those that are higher drain at least as steeply.
        For Each V In Visited
            For Each U In All.OrderBy(Function(N) (N.X - V.X) ^ 2 + (N.Y - V.Y) ^ 2).Take(20).Where(Function(N) N.Z > V.Z)
                Assert.True(U.Visited)
                ' GetSlope(V) is positive because U is higher, so U's DownNode must be lower than
                ' U and at least as steep as V would be.
                Assert.True(U.DownNode.Z < U.Z AndAlso U.Slope >= U.GetSlope(V))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Button1_DrawsABlueLineFromEachNodeToItsDownNode()
        CreatePoints()
        Form.btnTry.PerformClick()
        Form.Button1.PerformClick()
        Dim Linked = Nodes().Where(Function(N) N.DownNode IsNot Nothing).Select(Function(N) (N.X, N.Y, N.DownNode.X, N.DownNode.Y)).ToList()
        Dim Lines = Drawn("Line")
        ' RGB(0, 0, 255) is 16711680, which ColorTranslator.FromOle reads as pure blue.
        Assert.True(Lines.All(Function(L) L.Color = CUInt(RGB(0, 0, 255))))
        ' Assert.Equal compares the sequences in order, so it expects one line per linked node, in
        ' the order of the Nodes array.
        Assert.Equal(Linked, Lines.Select(Function(L) (L.X1, L.Y1, L.X2, L.Y2)))
    End Sub

    <Fact>
    Public Sub MapClick_MarksTheTenNearestNodes()
        CreatePoints()
        Dim X, Y As Double
        ' The map point under pixel (300, 200) comes from the map's own transform at its current
        ' size, the same pixel the click below uses.
        Form.AxMap1.PixelToProj(300, 200, X, Y)
        ClickMap(300, 200)
        Dim Expected = Nodes().OrderBy(Function(N) (N.X - X) ^ 2 + (N.Y - Y) ^ 2).Take(10).Select(Function(N) (N.X, N.Y))
        ' Only filled circles count, and their order matters, so the ten must be drawn nearest
        ' first.
        Assert.Equal(Expected, Drawn("Circle").Where(Function(C) C.Fill).Select(Function(C) (C.X1, C.Y1)))
    End Sub

    ''' <summary>
    ''' A LAS 1.2 file of three format 1 records (28 bytes each), the first two at the same X and Y,
    ''' with 40 bytes of variable length records between its header and its points, read after
    ''' synthetic points were made: a map click then finds the LAS nodes alone.
    ''' </summary>
    <Fact>
    Public Sub ReadLAS_MakesANodeOfEachRecordAndWritesTheShapefile()
        Dim Points = {(1, 2, 3), (1, 2, -7), (50000, -4, 120)}
        Using BW As New BinaryWriter(File.Create(Path.Combine(DataPath, "1.las")))
            BW.Write("LASF".ToCharArray()) : BW.Write(New Byte(89) {})
            ' From byte 94 come: header size 227, point data offset 267 (227 plus the 40 bytes of
            ' variable length records), a zero the reader skips, format 1, record length 28 and a
            ' count of 3.
            BW.Write(227US) : BW.Write(267UI) : BW.Write(0UI) : BW.Write(CByte(1)) : BW.Write(28US) : BW.Write(3UI)
            ' Twenty bytes of return counts bring the stream to byte 131, where LasHeader.Read
            ' seeks for the scales.
            BW.Write(New Byte(19) {})
            For Each Factor In {0.01, 0.01, 0.5, 1000.0, 2000.0, 10.0}
                BW.Write(Factor)
            Next
            BW.Write(New Byte(87) {})
            For Each P In Points
                BW.Write(P.Item1) : BW.Write(P.Item2) : BW.Write(P.Item3) : BW.Write(New Byte(15) {})
            Next
        End Using
        CreatePoints()
        Form.ReadLAS.PerformClick()
        ' With scales 0.01, 0.01 and 0.5 and offsets 1000, 2000 and 10, the first record gives 1 *
        ' 0.01 + 1000 = 1000.01 and 3 * 0.5 + 10 = 11.5. The third gives 50000 * 0.01 + 1000 =
        ' 1500 and -4 * 0.01 + 2000 = 1999.96.
        Dim Expected = {(1000.01, 2000.02, 11.5), (1000.01, 2000.02, 6.5), (1500.0, 1999.96, 70.0)}
        ' X and Y are rounded to 6 places because sums such as 0.01 + 1000 are not exact in
        ' Double, while Z, built from halves, is.
        Assert.Equal(Expected, Nodes().Select(Function(N) (Math.Round(N.X, 6), Math.Round(N.Y, 6), N.Z)))
        Dim Saved = NetTopologySuite.IO.Esri.Shapefile.ReadAllGeometries(Path.Combine(DataPath, "TestLidar.shp")).Cast(Of Point)()
        Assert.Equal(Expected, Saved.Select(Function(P) (Math.Round(P.X, 6), Math.Round(P.Y, 6), P.Z)))
        Assert.Equal(3, CType(Form.AxMap1.Layers.Last().Data, MapWinGIS.Shapefile).NumShapes)
        ClickMap(300, 200)
        ' Both sides are sorted because the first two records share X and Y, so their position
        ' alone does not fix their order. With only three nodes, every node is expected to be
        ' circled.
        Assert.Equal(Nodes().Select(Function(N) (N.X, N.Y)).OrderBy(Function(P) P), Drawn("Circle").Select(Function(C) (C.X1, C.Y1)).OrderBy(Function(P) P))
    End Sub

    <Fact>
    Public Sub Node_SlopeFollowsDownNode()
        Dim High As New Node With {.X = 0, .Y = 0, .Z = 20}
        Dim Low As New Node With {.X = 3, .Y = 4, .Z = 10}
        Assert.Equal(0.0, High.Slope)
        ' (20 - 10) / Sqrt(3 ^ 2 + 4 ^ 2) = 10 / 5 = 2.
        Assert.Equal(2.0, High.GetSlope(Low))
        High.DownNode = Low
        Assert.Equal(2.0, High.Slope)
    End Sub
End Class
