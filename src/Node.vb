''' <summary>
''' A LiDAR point for tracing flow: its position and elevation, and the lower neighbour it drains to.
''' </summary>
Public Class Node
    Public X, Y, Z As Double
    Public Visited As Boolean
    Public DownNode As Node

    ''' <summary>The slope down to DownNode, and 0 while there is none.</summary>
    Public ReadOnly Property Slope As Double
        Get
            Return If(DownNode Is Nothing, 0, GetSlope(DownNode))
        End Get
    End Property

    ''' <summary>The drop in Z from this node to Other over the horizontal distance between them.</summary>
    Public Function GetSlope(ByVal Other As Node) As Double
        Return (Z - Other.Z) / Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2)
    End Function
End Class
