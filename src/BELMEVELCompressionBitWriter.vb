' Reads and writes the four-byte length prefix of compression blocks with BitConverter, so the
' byte order is the machine's own.
Imports System.IO

Public Module BELMEVELCompressionBitWriter

    Public Function ReadInt32(ByRef stream As Stream) As Integer
        Dim intBuff(4) As Byte
        stream.Read(intBuff, 0, 4)
        Return BitConverter.ToInt32(intBuff, 0)
    End Function

    Public Sub WriteInt32(ByVal value As Integer, ByRef stream As Stream)
        stream.Write(BitConverter.GetBytes(value), 0, BitConverter.GetBytes(value).Length)
    End Sub

End Module
