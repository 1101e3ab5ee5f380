' Stand-in for the MapWinGIS library (a Windows COM component that can't be had here): the grid,
' image and shapefile classes that HydroLiDAR calls, and nothing more.
Imports System.IO
Imports NetTopologySuite.Geometries

Namespace MapWinGIS

    Public Enum tkDrawReferenceList
        dlSpatiallyReferencedList
    End Enum

    Public Enum PredefinedColorScheme
        SummerMountains
    End Enum

    Public Class GridHeader
        Public NumberCols, NumberRows As Integer
        Public dX, dY, XllCenter, YllCenter As Double
    End Class

    ''' <summary>
    ''' A grid read from the stand-in's binary layout: Int32 NumberCols, Int32 NumberRows, Double dX,
    ''' dY, XllCenter, YllCenter (the centre of the lower left cell), then the Single values row by row
    ''' from the northern row, west to east.
    ''' </summary>
    Public Class Grid
        Public ReadOnly Header As New GridHeader
        Private Values As Single(,)

        Public Sub Open(ByVal FileName As String)
            Using BR As New BinaryReader(File.OpenRead(FileName))
                Header.NumberCols = BR.ReadInt32()
                Header.NumberRows = BR.ReadInt32()
                Header.dX = BR.ReadDouble()
                Header.dY = BR.ReadDouble()
                Header.XllCenter = BR.ReadDouble()
                Header.YllCenter = BR.ReadDouble()
                ReDim Values(Header.NumberCols - 1, Header.NumberRows - 1)
                For Row As Integer = 0 To Header.NumberRows - 1
                    For Column As Integer = 0 To Header.NumberCols - 1
                        Values(Column, Row) = BR.ReadSingle()
                    Next
                Next
            End Using
        End Sub

        Public ReadOnly Property Value(ByVal Column As Integer, ByVal Row As Integer) As Double
            Get
                Return Values(Column, Row)
            End Get
        End Property

        Public ReadOnly Property Minimum As Double
            Get
                Return Values.Cast(Of Single).Min()
            End Get
        End Property

        Public ReadOnly Property Maximum As Double
            Get
                Return Values.Cast(Of Single).Max()
            End Get
        End Property

        Public Sub ProjToCell(ByVal x As Double, ByVal y As Double, ByRef Column As Integer, ByRef Row As Integer)
            Column = CInt(Math.Floor((x - Header.XllCenter) / Header.dX + 0.5))
            Row = Header.NumberRows - 1 - CInt(Math.Floor((y - Header.YllCenter) / Header.dY + 0.5))
        End Sub
    End Class

    Public Class GridColorScheme
        Private Low, High As Double
        Private Colors As System.Drawing.Color()

        Public Sub UsePredefined(ByVal LowValue As Double, ByVal HighValue As Double, ByVal Preset As PredefinedColorScheme)
            Low = LowValue
            High = HighValue
            ' SummerMountains: green valleys, yellow and brown slopes, white peaks.
            Colors = {System.Drawing.Color.FromArgb(40, 130, 40), System.Drawing.Color.FromArgb(230, 220, 90),
                      System.Drawing.Color.FromArgb(140, 90, 40), System.Drawing.Color.White}
        End Sub

        ''' <summary>The ramp's colour at Value, Low giving the first colour and High the last.</summary>
        Public Function GetColor(ByVal Value As Double) As System.Drawing.Color
            Dim t As Double = If(High > Low, Math.Min(Math.Max((Value - Low) / (High - Low), 0), 1), 0) * (Colors.Length - 1)
            Dim i As Integer = Math.Min(CInt(Math.Floor(t)), Colors.Length - 2)
            Dim f As Double = t - i
            Dim a = Colors(i), b = Colors(i + 1)
            Return System.Drawing.Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * f), CInt(a.G + (CInt(b.G) - a.G) * f), CInt(a.B + (CInt(b.B) - a.B) * f))
        End Function
    End Class

    ''' <summary>A picture of a grid, one pixel a cell, with the grid's extent.</summary>
    Public Class Image
        Public Picture As System.Drawing.Bitmap
        Public Extent As Envelope
    End Class

    Public Class Utils
        Public Function GridToImage(ByVal Grid As Grid, ByVal ColorScheme As GridColorScheme) As Image
            Dim H = Grid.Header
            Dim Result As New Image With {.Picture = New System.Drawing.Bitmap(H.NumberCols, H.NumberRows),
                .Extent = New Envelope(H.XllCenter - H.dX / 2, H.XllCenter + (H.NumberCols - 0.5) * H.dX, H.YllCenter - H.dY / 2, H.YllCenter + (H.NumberRows - 0.5) * H.dY)}
            For Row As Integer = 0 To H.NumberRows - 1
                For Column As Integer = 0 To H.NumberCols - 1
                    Result.Picture.SetPixel(Column, Row, ColorScheme.GetColor(Grid.Value(Column, Row)))
                Next
            Next
            Return Result
        End Function
    End Class

    Public Class Point
        Public x, y As Double
    End Class

    Public Class Shape
        Public Geometry As Geometry

        Public ReadOnly Property Point(ByVal PointIndex As Integer) As Point
            Get
                Dim C = Geometry.Coordinates(PointIndex)
                Return New Point With {.x = C.X, .y = C.Y}
            End Get
        End Property
    End Class

    ''' <summary>Every shape of an Esri shapefile, read through NetTopologySuite.</summary>
    Public Class Shapefile
        Public Shapes As New List(Of Shape)

        Public Sub Open(ByVal FileName As String)
            Shapes = NetTopologySuite.IO.Esri.Shapefile.ReadAllGeometries(FileName).Select(Function(G) New Shape With {.Geometry = G}).ToList()
        End Sub

        Public ReadOnly Property NumShapes As Integer
            Get
                Return Shapes.Count
            End Get
        End Property

        Public ReadOnly Property Shape(ByVal ShapeIndex As Integer) As Shape
            Get
                Return Shapes(ShapeIndex)
            End Get
        End Property
    End Class
End Namespace
