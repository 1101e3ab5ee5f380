' Builds a set of elevation nodes, links each node to a lower neighbour, and draws the results on
' the map control. Nodes come either from the outlet points plus random points that take their
' elevation from the loaded grid, or from the points in a LAS file. Each node's X/Y is indexed in
' a 2-D KD-tree for neighbour searches. The buttons share Nodes, nNodes, _tree, g and Outlets, so
' the grid and the outlets must be loaded before points are created, and linking or drawing links
' needs Nodes to be filled.
Imports System.IO
Imports LidarReader

''' <summary>
''' Main form
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Overwritten by point creation and by LAS reading, and used as the loop bound when drawing
    ''' links, so it must match the length of Nodes.
    ''' </summary>
    Dim nNodes As Integer = 5000
    Dim nRandomNodes As Integer = 5000
    ''' <summary>
    ''' At 0, AddNoise returns the grid value unchanged.
    ''' </summary>
    Dim NoiseFactor As Integer = 0
    ''' <summary>
    ''' Number of neighbours requested from the tree. Linking reads exactly this many results.
    ''' </summary>
    Dim K As Integer = 20
    Dim g As New MapWinGIS.Grid
    Dim Outlets As New MapWinGIS.Shapefile
    Dim Nodes As Node()
    Dim cRed As UInteger = RGB(255, 0, 0)
    Dim cBlue As UInteger = RGB(0, 0, 255)
    Dim cGreen As UInteger = RGB(0, 255, 0)
    Dim BasePath As String = My.Settings.BasePath
    ''' <summary>
    ''' Keys are {X, Y} and values are Node objects. The tree is rebuilt whenever Nodes is rebuilt,
    ''' so searches never return nodes from an earlier set.
    ''' </summary>
    Dim _tree As New MapWindow.Analysis.Topology.KDTree.KDTree(2) 'By definition a 2-D point for a Kd Tree

    Private Sub btnLoadDEM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadDEM.Click
        Dim UT As New MapWinGIS.Utils
        Dim GCS As New MapWinGIS.GridColorScheme
        Dim gI As MapWinGIS.Image

        g.Open(BasePath & "\Data\iron.bgd")
        GCS.UsePredefined(g.Minimum, g.Maximum, MapWinGIS.PredefinedColorScheme.SummerMountains)
        gI = UT.GridToImage(g, GCS)
        AxMap1.AddLayer(gI, True)
    End Sub


    Private Sub btnLoadOutlets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadOutlets.Click
        Dim OutletLayer As Integer
        Dim Basin As New MapWinGIS.Shapefile
        Dim BasinLayer As Integer

        Outlets.Open(BasePath & "\Data\outlets.shp")
        OutletLayer = AxMap1.AddLayer(Outlets, True)
        AxMap1.ShapeLayerPointSize(OutletLayer) = 10
        AxMap1.ShapeLayerPointColor(OutletLayer) = cGreen

        Basin.Open(BasePath & "\Data\ironw.shp")
        BasinLayer = AxMap1.AddLayer(Basin, Me.Visible)
        AxMap1.ShapeLayerDrawFill(BasinLayer) = False

    End Sub

    Private Sub btnCreatePoints_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreatePoints.Click
        Dim r As Integer, c As Integer
        Dim gMax As Double = g.Maximum
        Dim gMin As Double = g.Minimum

        'Add the number of outlet points to the total number of random points
        nNodes = nRandomNodes + Outlets.NumShapes

        AxMap1.NewDrawing(MapWinGIS.tkDrawReferenceList.dlSpatiallyReferencedList)

        ' Indices 0 to Outlets.NumShapes-1 hold the outlets and the rest hold random points.
        ReDim Nodes(nNodes - 1)
        _tree = New MapWindow.Analysis.Topology.KDTree.KDTree(2)

        Dim i As Integer
        For i = 0 To nNodes - 1

            'Make outlet points the first nodes
            Nodes(i) = New Node

            ' Outlets go first, so btnTry starts from outlets whenever at least five are loaded.
            ' Only the first vertex of each outlet shape is used.
            If i < Outlets.NumShapes Then
                Nodes(i).X = Outlets.Shape(i).Point(0).x
                Nodes(i).Y = Outlets.Shape(i).Point(0).y
            Else
                ' The range spans the whole grid, from the outer edge of the lower left cell. Example: XllCenter
                ' 1000, 200 columns, dX 10 gives X from 995 up to, but not including, 2995.
                Nodes(i).X = RandBetween(g.Header.XllCenter - g.Header.dX / 2, g.Header.XllCenter + (g.Header.NumberCols - 0.5) * g.Header.dX)
                Nodes(i).Y = RandBetween(g.Header.YllCenter - g.Header.dY / 2, g.Header.YllCenter + (g.Header.NumberRows - 0.5) * g.Header.dY)
            End If

            Dim kdPoint = New Double() {Nodes(i).X, Nodes(i).Y}
            _tree.Insert(kdPoint, Nodes(i))

            ' ProjToCell fills c and r by reference, giving the column and row of the cell under
            ' the node.
            g.ProjToCell(Nodes(i).X, Nodes(i).Y, c, r)

            ' The noise range is scaled by the grid's full elevation span.
            Nodes(i).Z = AddNoise(g.Value(c, r), gMax - gMin)
            AxMap1.DrawPoint(Nodes(i).X, Nodes(i).Y, 3, cRed)
        Next
    End Sub

    Private Function RandBetween(ByVal Low As Double, ByVal High As Double) As Double
        ' Rnd() is in [0, 1), so the result is in [Low, High). Example: Low 995, High 2995 and Rnd
        ' 0.5 give 1995.
        Return ((High - Low) * Rnd()) + Low
    End Function

    Private Function AddNoise(ByVal Value As Double, ByVal Range As Double) As Double
        Dim Noise As Double
        Noise = Rnd() * Range / 100 * NoiseFactor
        ' Noise - Noise/2 halves the value, so noise runs from 0 to Range*NoiseFactor/200 and is
        ' never negative. Example: Range 200, NoiseFactor 10 and Rnd 0.5 give 10, which becomes 5.
        Noise = Noise - (Noise / 2)
        Return Value + Noise
    End Function

    Private Sub btnTry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTry.Click
        Dim n As Integer
        If Nodes Is Nothing Then Exit Sub
        ' Starts from the first five nodes, so at least five nodes must exist.
        For n = 0 To 4

            ProcessNode(Nodes(n))

        Next
    End Sub

    ''' <summary>
    ''' Runs the same neighbour test as ProcessNode, but only one level deep and without marking the
    ''' node Visited.
    ''' </summary>
    Private Sub GetDownNode(ByVal CurrentNode As Node)
        Dim kdPoint = New Double() {CurrentNode.X, CurrentNode.Y}

        'Grab the K closest points to this one
        Dim lVals() As Object = _tree.Nearest(kdPoint, K)
        Dim Node As Node
        Dim i As Integer
        For i = 0 To K - 1
            Node = lVals(i)
            ' Only higher neighbours can point to the current node, so every link runs downhill.
            If Node.Z > CurrentNode.Z Then
                Dim CSlope As Double = Node.Slope
                Dim NewSlope As Double = Node.GetSlope(CurrentNode)
                ' A neighbour is relinked only when the slope to this node is steeper than its
                ' stored Slope.
                If NewSlope > CSlope Then
                    Node.DownNode = CurrentNode
                End If
            End If
        Next
        AxMap1.DrawCircle(CurrentNode.X, CurrentNode.Y, 4, cRed, False)
    End Sub

    Private Sub ProcessNode(ByVal CurrentNode As Node)
        Dim kdPoint = New Double() {CurrentNode.X, CurrentNode.Y}

        'Grab the K closest points to this one
        Dim lVals() As Object = _tree.Nearest(kdPoint, K)
        Dim Node As Node
        Dim NewSlope As Double
        Dim i As Integer
        ' Assumes the tree returned at least K nodes.
        For i = 0 To K - 1
            Node = lVals(i)
            If Node.Z > CurrentNode.Z Then
                Dim CSlope As Double = Node.Slope
                NewSlope = Node.GetSlope(CurrentNode)
                If NewSlope > CSlope Then
                    Node.DownNode = CurrentNode
                End If
                ' Recursion always moves to a strictly higher node, so a chain cannot loop back on
                ' itself. Nodes that are already finished are skipped.
                If Node.Visited = False Then
                    ProcessNode(Node)
                End If
            End If
        Next
        ' The flag is set only after all neighbours are handled, so a node reached again while
        ' still in progress can be entered a second time.
        CurrentNode.Visited = True
        AxMap1.DrawCircle(CurrentNode.X, CurrentNode.Y, 4, cRed, False)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim i As Integer
        If Nodes Is Nothing Then Exit Sub
        ' Draws one blue line from each linked node to its DownNode.
        For i = 0 To nNodes - 1
            If Not Nodes(i).DownNode Is Nothing Then
                AxMap1.DrawLine(Nodes(i).X, Nodes(i).Y, Nodes(i).DownNode.X, Nodes(i).DownNode.Y, 1, cBlue)
            End If
        Next
    End Sub

    Private Sub AxMap1_MouseDownEvent(ByVal sender As System.Object, ByVal e As AxMapWinGIS._DMapEvents_MouseDownEvent) Handles AxMap1.MouseDownEvent
        Dim ProjX As Double, ProjY As Double

        'Convert to Map projection coordinates
        AxMap1.PixelToProj(e.x, e.y, ProjX, ProjY)

        Dim kdPoint = New Double() {ProjX, ProjY}

        'Grab the 10 closest points to this one
        Dim lVals() As Object = _tree.Nearest(kdPoint, 10)

        'Mark all the found points
        Dim Node As Node
        Dim i As Integer
        ' Uses the array bound rather than 10, so fewer results are handled when the tree holds
        ' fewer points.
        For i = 0 To lVals.GetUpperBound(0)
            Node = lVals(i)
            AxMap1.DrawCircle(Node.X, Node.Y, 5, cBlue, True)
        Next

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Spatially referenced drawings stay tied to map coordinates when the view moves.
        AxMap1.NewDrawing(MapWinGIS.tkDrawReferenceList.dlSpatiallyReferencedList)
    End Sub

    Private Sub ReadLAS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadLAS.Click
        Dim FN As String = BasePath & "\Data\1.las"
        Dim FS As New FileStream(FN, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim BR As BinaryReader = New BinaryReader(FS)

        Dim LH As New LasHeader
        LH.Read(BR)
        ' Skips the header and any following records so reading starts at the first point record.
        BR.BaseStream.Seek(LH.PointDataOffset, SeekOrigin.Begin)

        Dim fSet As New MapWindow.Data.FeatureSet

        ' The node count comes from the LAS header. The outlets and the grid are not used on this
        ' path.
        Me.nNodes = LH.Count

        ReDim Nodes(nNodes - 1)
        _tree = New MapWindow.Analysis.Topology.KDTree.KDTree(2)

        Dim i As Integer
        For i = 0 To LH.Count - 1

            Dim Pt As New LidarPoint
            Pt.ReadPoint(BR, LH)

            Dim geop As New MapWindow.Geometries.Point

            geop.X = Pt.X
            geop.Y = Pt.Y
            geop.Z = Pt.Z


            'Add the feature to the layer
            Dim f As New MapWindow.Data.Feature(geop)
            fSet.AddFeature(f)

            Nodes(i) = New Node
            Nodes(i).X = geop.X
            Nodes(i).Y = geop.Y
            Nodes(i).Z = geop.Z

            'Create a KD-Tree with these points
            Dim kdPoint = New Double() {Nodes(i).X, Nodes(i).Y}
            _tree.Insert(kdPoint, Nodes(i))

        Next
        ' Closing the reader also closes the FileStream under it.
        BR.Close()
        ' The features are written to a shapefile and then reopened through MapWinGIS so the map
        ' control can display them.
        fSet.SaveAs(BasePath & "\Data\TestLidar.shp", True)

        Dim s As New MapWinGIS.Shapefile
        s.Open(BasePath & "\Data\TestLidar.shp")
        AxMap1.AddLayer(s, Me.Visible)

    End Sub
End Class
