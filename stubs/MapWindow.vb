' Stand-in for the MapWindow libraries that no registry here serves: the k-d tree, and the point
' feature set that HydroLiDAR saves as a shapefile, with the members HydroLiDAR calls.
Imports System.IO
Imports NetTopologySuite.IO.Esri

Namespace MapWindow.Analysis.Topology.KDTree

    ''' <summary>A k-d tree of keys with Dimensions coordinates, each holding a value.</summary>
    Public Class KDTree
        Private Class KDNode
            Public Key As Double()
            Public Value As Object
            Public Children(1) As KDNode
        End Class

        Private ReadOnly Dimensions As Integer
        Private Root As KDNode

        Public Sub New(ByVal Dimensions As Integer)
            Me.Dimensions = Dimensions
        End Sub

        ''' <summary>Adds Key with Value; a key equal to one already held is kept beside it.</summary>
        Public Sub Insert(ByVal Key As Double(), ByVal Value As Object)
            Dim NewNode As New KDNode With {.Key = Key, .Value = Value}
            If Root Is Nothing Then
                Root = NewNode
                Return
            End If
            Dim Parent As KDNode = Root
            Dim Depth As Integer = 0
            Do
                Dim Side As Integer = If(Key(Depth Mod Dimensions) < Parent.Key(Depth Mod Dimensions), 0, 1)
                If Parent.Children(Side) Is Nothing Then
                    Parent.Children(Side) = NewNode
                    Return
                End If
                Parent = Parent.Children(Side)
                Depth += 1
            Loop
        End Sub

        ''' <summary>The values of the n keys nearest to Key, nearest first; all of them when fewer are held.</summary>
        Public Function Nearest(ByVal Key As Double(), ByVal n As Integer) As Object()
            Dim Found As New List(Of KeyValuePair(Of Double, Object))
            Search(Root, 0, Key, n, Found)
            Return Found.Select(Function(F) F.Value).ToArray()
        End Function

        ''' <summary>Keeps in Found, sorted by squared distance, the n nearest keys under Node.</summary>
        Private Sub Search(ByVal Node As KDNode, ByVal Depth As Integer, ByVal Key As Double(), ByVal n As Integer, ByVal Found As List(Of KeyValuePair(Of Double, Object)))
            If Node Is Nothing Then Return
            Dim Distance As Double = Enumerable.Range(0, Dimensions).Sum(Function(d) (Key(d) - Node.Key(d)) ^ 2)
            If Found.Count < n OrElse Distance < Found(n - 1).Key Then
                Dim Place As Integer = Found.FindIndex(Function(F) F.Key > Distance)
                Found.Insert(If(Place < 0, Found.Count, Place), New KeyValuePair(Of Double, Object)(Distance, Node.Value))
                If Found.Count > n Then Found.RemoveAt(n)
            End If
            Dim Difference As Double = Key(Depth Mod Dimensions) - Node.Key(Depth Mod Dimensions)
            Dim NearSide As Integer = If(Difference < 0, 0, 1)
            Search(Node.Children(NearSide), Depth + 1, Key, n, Found)
            ' The far side can hold a nearer key only when the splitting plane is nearer than the n-th key found.
            If Found.Count < n OrElse Difference ^ 2 < Found(n - 1).Key Then
                Search(Node.Children(1 - NearSide), Depth + 1, Key, n, Found)
            End If
        End Sub
    End Class
End Namespace

Namespace MapWindow.Geometries
    Public Class Point
        Public X, Y, Z As Double
    End Class
End Namespace

Namespace MapWindow.Data

    Public Class Feature
        Public ReadOnly Point As MapWindow.Geometries.Point

        Public Sub New(ByVal Point As MapWindow.Geometries.Point)
            Me.Point = Point
        End Sub
    End Class

    Public Class FeatureSet
        Private ReadOnly Features As New List(Of Feature)

        Public Sub AddFeature(ByVal Feature As Feature)
            Features.Add(Feature)
        End Sub

        ''' <summary>Writes the features as an Esri PointZ shapefile (.shp, .shx, .dbf).</summary>
        Public Function SaveAs(ByVal FileName As String, ByVal Overwrite As Boolean) As Boolean
            If File.Exists(FileName) AndAlso Not Overwrite Then Return False
            Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.PointZM, New Dbf.Fields.DbfField() {})
            Options.AddNumericInt32Field("Id")
            Using Writer = Shapefile.OpenWrite(FileName, Options)
                For i As Integer = 0 To Features.Count - 1
                    Dim P = Features(i).Point
                    Writer.Geometry = New NetTopologySuite.Geometries.Point(P.X, P.Y, P.Z)
                    Writer.Fields("Id").Value = i
                    Writer.Write()
                Next
            End Using
            Return True
        End Function
    End Class
End Namespace
