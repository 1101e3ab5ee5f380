' Stand-in for the MapWinGIS ActiveX map control (a Windows COM component that can't be had here):
' a plain control that paints its layers and drawings, with the members HydroLiDAR calls.
Imports System.Drawing
Imports System.Windows.Forms
Imports NetTopologySuite.Geometries

Namespace AxMapWinGIS

    Public Class _DMapEvents_MouseDownEvent
        Public x, y As Integer
    End Class

    Public Class AxMap
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Public Class Layer
            Public Data As Object
            Public Visible As Boolean
            Public PointSize As Single = 3
            Public PointColor As UInteger
            Public DrawFill As Boolean = True
        End Class

        ''' <summary>A point, circle or line drawn on the map; Size is the point size, radius or line width in pixels.</summary>
        Public Class Drawing
            Public Kind As String
            Public X1, Y1, X2, Y2, Size As Double
            Public Color As UInteger
            Public Fill As Boolean
        End Class

        Public ReadOnly Layers As New List(Of Layer)
        Public ReadOnly Drawings As New List(Of Drawing)
        Public OcxState As AxHost.State
        Public Event MouseDownEvent(ByVal sender As Object, ByVal e As _DMapEvents_MouseDownEvent)
        Private DrawingLayers As Integer
        ''' <summary>The extent of all layers added; null while there are none.</summary>
        Private ReadOnly FullExtent As New Envelope()

        Public Sub New()
            DoubleBuffered = True
            BackColor = System.Drawing.Color.White
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Function AddLayer(ByVal Data As Object, ByVal Visible As Boolean) As Integer
            Layers.Add(New Layer With {.Data = Data, .Visible = Visible})
            FullExtent.ExpandToInclude(If(TypeOf Data Is MapWinGIS.Image, CType(Data, MapWinGIS.Image).Extent,
                New GeometryCollection(CType(Data, MapWinGIS.Shapefile).Shapes.Select(Function(S) S.Geometry).ToArray()).EnvelopeInternal))
            Invalidate()
            Return Layers.Count - 1
        End Function

        Public Property ShapeLayerPointSize(ByVal Handle As Integer) As Single
            Get
                Return Layers(Handle).PointSize
            End Get
            Set(ByVal Value As Single)
                Layers(Handle).PointSize = Value
                Invalidate()
            End Set
        End Property

        Public Property ShapeLayerPointColor(ByVal Handle As Integer) As UInteger
            Get
                Return Layers(Handle).PointColor
            End Get
            Set(ByVal Value As UInteger)
                Layers(Handle).PointColor = Value
                Invalidate()
            End Set
        End Property

        Public Property ShapeLayerDrawFill(ByVal Handle As Integer) As Boolean
            Get
                Return Layers(Handle).DrawFill
            End Get
            Set(ByVal Value As Boolean)
                Layers(Handle).DrawFill = Value
                Invalidate()
            End Set
        End Property

        ''' <summary>Starts a new drawing layer and returns its handle; earlier drawings stay.</summary>
        Public Function NewDrawing(ByVal Projection As MapWinGIS.tkDrawReferenceList) As Integer
            ' Unlike MapWinGIS, where the handle names the drawing layer that later points,
            ' circles and lines go to, and dlScreenReferencedList makes their coordinates screen
            ' pixels, this stub ignores Projection, keeps every drawing in the one Drawings list
            ' and always places it in map units.
            DrawingLayers += 1
            Return DrawingLayers - 1
        End Function

        Private Sub Draw(ByVal Item As Drawing)
            Drawings.Add(Item)
            Invalidate()
        End Sub

        Public Sub DrawPoint(ByVal x As Double, ByVal y As Double, ByVal Size As Integer, ByVal Color As UInteger)
            Draw(New Drawing With {.Kind = "Point", .X1 = x, .Y1 = y, .Size = Size, .Color = Color, .Fill = True})
        End Sub

        Public Sub DrawCircle(ByVal x As Double, ByVal y As Double, ByVal Radius As Double, ByVal Color As UInteger, ByVal Fill As Boolean)
            Draw(New Drawing With {.Kind = "Circle", .X1 = x, .Y1 = y, .Size = Radius, .Color = Color, .Fill = Fill})
        End Sub

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal Width As Integer, ByVal Color As UInteger)
            Draw(New Drawing With {.Kind = "Line", .X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2, .Size = Width, .Color = Color})
        End Sub

        ''' <summary>Map units per pixel and the map point at the control's top left, fitting the extent to the control.</summary>
        Private Sub GetTransform(ByRef Scale As Double, ByRef Left As Double, ByRef Top As Double)
            ' The view always fits the extent of every layer added, or a unit square while there
            ' is none. Unlike the MapWinGIS map, whose extent follows zooming and panning, nothing
            ' here changes it, so a pixel maps to the same point until a layer is added or the
            ' control is resized.
            Dim E = If(FullExtent.IsNull, New Envelope(0, 1, 0, 1), FullExtent)
            Scale = Math.Max(Math.Max(E.Width / Math.Max(ClientSize.Width, 1), E.Height / Math.Max(ClientSize.Height, 1)), 0.000001)
            Left = E.Centre.X - ClientSize.Width * Scale / 2
            Top = E.Centre.Y + ClientSize.Height * Scale / 2
        End Sub

        Public Sub PixelToProj(ByVal PixelX As Double, ByVal PixelY As Double, ByRef ProjX As Double, ByRef ProjY As Double)
            Dim Scale, Left, Top As Double
            GetTransform(Scale, Left, Top)
            ProjX = Left + PixelX * Scale
            ProjY = Top - PixelY * Scale
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            RaiseEvent MouseDownEvent(Me, New _DMapEvents_MouseDownEvent With {.x = e.X, .y = e.Y})
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim Scale, Left, Top As Double
            GetTransform(Scale, Left, Top)
            Dim ToPixel = Function(x As Double, y As Double) New PointF(CSng((x - Left) / Scale), CSng((Top - y) / Scale))
            Dim Gr = e.Graphics
            For Each L In Layers.Where(Function(Item) Item.Visible)
                If TypeOf L.Data Is MapWinGIS.Image Then
                    Dim Img = CType(L.Data, MapWinGIS.Image)
                    Dim P1 = ToPixel(Img.Extent.MinX, Img.Extent.MaxY), P2 = ToPixel(Img.Extent.MaxX, Img.Extent.MinY)
                    Gr.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                    Gr.DrawImage(Img.Picture, New RectangleF(P1.X, P1.Y, P2.X - P1.X, P2.Y - P1.Y))
                    Continue For
                End If
                Dim Colour = ColorTranslator.FromOle(CInt(L.PointColor))
                For Each S In CType(L.Data, MapWinGIS.Shapefile).Shapes
                    For Each Part In NetTopologySuite.Geometries.Utilities.LinearComponentExtracter.GetLines(S.Geometry)
                        Dim Pts = Part.Coordinates.Select(Function(C) ToPixel(C.X, C.Y)).ToArray()
                        If L.DrawFill AndAlso TypeOf S.Geometry Is IPolygonal Then Gr.FillPolygon(New SolidBrush(System.Drawing.Color.FromArgb(90, Colour)), Pts)
                        Gr.DrawLines(New Pen(Colour), Pts)
                    Next
                    If TypeOf S.Geometry Is IPuntal Then
                        For Each C In S.Geometry.Coordinates
                            Dim P = ToPixel(C.X, C.Y)
                            Gr.FillEllipse(New SolidBrush(Colour), P.X - L.PointSize / 2, P.Y - L.PointSize / 2, L.PointSize, L.PointSize)
                        Next
                    End If
                Next
            Next
            For Each D In Drawings
                Dim Colour = ColorTranslator.FromOle(CInt(D.Color))
                Dim P = ToPixel(D.X1, D.Y1)
                Dim R = CSng(If(D.Kind = "Circle", D.Size, D.Size / 2))
                If D.Kind = "Line" Then
                    Gr.DrawLine(New Pen(Colour, CSng(D.Size)), P, ToPixel(D.X2, D.Y2))
                ElseIf D.Fill Then
                    Gr.FillEllipse(New SolidBrush(Colour), P.X - R, P.Y - R, 2 * R, 2 * R)
                Else
                    Gr.DrawEllipse(New Pen(Colour), P.X - R, P.Y - R, 2 * R, 2 * R)
                End If
            Next
        End Sub
    End Class
End Namespace
