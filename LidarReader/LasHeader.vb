Imports System.IO

''' <summary>
''' The public header block of an ASPRS LAS file (versions 1.0 to 1.3): where the point records
''' start, how many there are, how long each is, and how their integer coordinates are scaled.
''' </summary>
Public Class LasHeader
    Public PointDataOffset As Long
    Public Count As Long
    Public PointRecordLength As Integer
    Public XScale, YScale, ZScale, XOffset, YOffset, ZOffset As Double

    Public Sub Read(ByVal BR As BinaryReader)
        ' Offset to point data, number of variable length records, point data format, record length, count.
        BR.BaseStream.Seek(96, SeekOrigin.Begin)
        PointDataOffset = BR.ReadUInt32()
        BR.ReadUInt32()
        BR.ReadByte()
        PointRecordLength = BR.ReadUInt16()
        Count = BR.ReadUInt32()
        ' The scale factors follow the five counts of points by return.
        BR.BaseStream.Seek(131, SeekOrigin.Begin)
        XScale = BR.ReadDouble()
        YScale = BR.ReadDouble()
        ZScale = BR.ReadDouble()
        XOffset = BR.ReadDouble()
        YOffset = BR.ReadDouble()
        ZOffset = BR.ReadDouble()
    End Sub
End Class
