Imports System.IO

''' <summary>
''' One point record of a LAS file, its coordinates scaled and offset as the header says.
''' </summary>
Public Class LidarPoint
    Public X, Y, Z As Double

    ''' <summary>Reads the record at the reader's position and leaves the reader at the next one.</summary>
    Public Sub ReadPoint(ByVal BR As BinaryReader, ByVal LH As LasHeader)
        Dim Record As Byte() = BR.ReadBytes(LH.PointRecordLength)
        X = BitConverter.ToInt32(Record, 0) * LH.XScale + LH.XOffset
        Y = BitConverter.ToInt32(Record, 4) * LH.YScale + LH.YOffset
        Z = BitConverter.ToInt32(Record, 8) * LH.ZScale + LH.ZOffset
    End Sub
End Class
