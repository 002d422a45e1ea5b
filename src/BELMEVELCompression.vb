' Packs text or bytes into a self-describing block and unpacks it again. Each block is one flag
' byte (255 for gzip, 0 for raw), then a four-byte original length from
' BELMEVELCompressionBitWriter, then the payload. The compress methods choose gzip by input size
' and fall back to a raw block when gzip output is larger. The uncompress methods read the flag
' and length in that same order and hand the payload to ReadPayload.
Imports System.Text
Imports System.IO
Imports System.IO.Compression

Public Class BELMEVELCompression

#Region "Private Objects"
    ''' <summary>
    ''' Set by the constructor but overwritten by every compress call, so only the input size
    ''' decides the mode.
    ''' </summary>
    Private Property UseCompression As Boolean
    ''' <summary>
    ''' Values for the first byte of each block; any other first byte makes the uncompress methods
    ''' throw.
    ''' </summary>
    Private Const CompressionFlag As Byte = 255
    Private Const NoCompressionFlag As Byte = 0
#End Region

    Public Sub New(ByVal UseCompression As Boolean)
        Me.UseCompression = UseCompression
    End Sub

    ''' <summary>
    ''' Null or empty input returns one zero byte, which UncompressString reads as flag 0 with
    ''' length zero, because the missing length bytes leave its buffer zeroed.
    ''' </summary>
    Public Function CompressString(ByVal InputString As String) As Byte()
        Try

            If String.IsNullOrEmpty(InputString) Then
                Return New Byte(0) {}
            Else
                ' The threshold counts characters, not encoded bytes: 199 characters always go
                ' raw, while 200 or more try gzip first.
                If InputString.Length < 200 Then
                    UseCompression = False
                Else
                    UseCompression = True
                End If

                Dim MSO As MemoryStream = New MemoryStream()
                ' Encoding.Default is the system ANSI code page, and UncompressString uses the
                ' same, so both ends need matching code pages.
                Dim textAsBytes As Byte() = Encoding.Default.GetBytes(InputString)

                If UseCompression Then

                    MSO.WriteByte(CompressionFlag)

                    BELMEVELCompressionBitWriter.WriteInt32(textAsBytes.Length, MSO)

                    ' Closing the GZipStream flushes its last block and also closes MSO;
                    ' MemoryStream.ToArray still works after Close, which the size check and the
                    ' return rely on.
                    Dim GZS As GZipStream = New GZipStream(MSO, CompressionMode.Compress)
                    GZS.Write(textAsBytes, 0, textAsBytes.Length)
                    GZS.Close()

                    ' Compares the whole block, including flag and length, with the character
                    ' count. For example, 300 characters encoding to 300 bytes that gzip to 310
                    ' give 1 + 4 + 310 = 315 > 300, so the block is rebuilt raw as 305 bytes.
                    If MSO.ToArray.Length > InputString.Length Then

                        MSO.Close()
                        MSO.Dispose()
                        ' A new stream is needed because the GZipStream closed the old one; the
                        ' length prefix is written again so readers see the same layout.
                        MSO = New MemoryStream()
                        MSO.WriteByte(NoCompressionFlag)

                        BELMEVELCompressionBitWriter.WriteInt32(textAsBytes.Length, MSO)

                        MSO.Write(textAsBytes, 0, textAsBytes.Length)
                        MSO.Close()

                    End If

                Else

                    MSO.WriteByte(NoCompressionFlag)

                    BELMEVELCompressionBitWriter.WriteInt32(textAsBytes.Length, MSO)

                    MSO.Write(textAsBytes, 0, textAsBytes.Length)
                    MSO.Close()
                End If

                Return MSO.ToArray()
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same layout and decisions as CompressString, but measured in bytes; an empty array gives a
    ''' five-byte raw block with length zero.
    ''' </summary>
    Public Function CompressBytes(ByVal InputBytes As Byte()) As Byte()

        Try

            If InputBytes.Length < 200 Then
                UseCompression = False
            Else
                UseCompression = True
            End If

            Dim MSO As New MemoryStream()

            If UseCompression Then

                MSO.WriteByte(CompressionFlag)

                BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, MSO)

                Dim GZS As New GZipStream(MSO, CompressionMode.Compress)
                GZS.Write(InputBytes, 0, InputBytes.Length)
                GZS.Close()

                If MSO.ToArray.Length > InputBytes.Length Then

                    MSO.Close()
                    MSO.Dispose()
                    MSO = New MemoryStream()
                    MSO.WriteByte(NoCompressionFlag)

                    BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, MSO)

                    MSO.Write(InputBytes, 0, InputBytes.Length)
                    MSO.Close()

                End If

            Else

                MSO.WriteByte(NoCompressionFlag)

                BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, MSO)

                MSO.Write(InputBytes, 0, InputBytes.Length)
                MSO.Close()

            End If

            Return MSO.ToArray()

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Copies up to DeclaredLength bytes in chunks of at most 4096 and never asks for more than
    ''' remains. A read of zero ends the loop, so a truncated source gives a shorter array instead
    ''' of an error.
    ''' </summary>
    Private Shared Function ReadPayload(ByVal Source As Stream, ByVal DeclaredLength As Integer) As Byte()
        Dim Output As New MemoryStream()
        Dim Buffer(4095) As Byte
        Dim Remaining As Integer = DeclaredLength
        While Remaining > 0
            Dim BytesRead As Integer = Source.Read(Buffer, 0, Math.Min(Buffer.Length, Remaining))
            If BytesRead <= 0 Then Exit While
            Output.Write(Buffer, 0, BytesRead)
            Remaining -= BytesRead
        End While
        Return Output.ToArray()
    End Function

    Public Function UncompressString(ByVal CompressedBytes As Byte()) As String
        Try

            If CompressedBytes Is Nothing Then
                Return String.Empty
            Else

                Dim ByteArray As Byte()
                Dim bFlag As Byte
                Dim MSO As New MemoryStream(CompressedBytes)
                MSO.Seek(0, SeekOrigin.Begin)

                ' On an empty array ReadByte returns -1, which cannot convert to Byte, so the call
                ' throws.
                bFlag = MSO.ReadByte
                ' A stored zero becomes -1 and leads to the empty result; the +1 below restores
                ' the byte count for ReadPayload.
                Dim TotalBytes As Integer = BELMEVELCompressionBitWriter.ReadInt32(MSO) - 1

                If TotalBytes >= 0 Then

                    ByteArray = Nothing

                    If bFlag = CompressionFlag Then

                        Dim GZS As New GZipStream(MSO, CompressionMode.Decompress)
                        ByteArray = ReadPayload(GZS, TotalBytes + 1)
                        GZS.Close()

                    ElseIf bFlag = NoCompressionFlag Then

                        ByteArray = ReadPayload(MSO, TotalBytes + 1)
                        MSO.Close()

                    Else
                        Throw New Exception("The data block passed to the service is corrupt.")
                    End If

                    Return Encoding.Default.GetString(ByteArray)

                Else
                    Return String.Empty
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mirrors UncompressString for bytes. A null array is not special-cased and goes straight to
    ''' the MemoryStream constructor, which throws.
    ''' </summary>
    Public Function UncompressBytes(ByVal CompressedBytes As Byte()) As Byte()

        Try

            Dim ByteArray As Byte()
            Dim bFlag As Byte
            Dim MSO As New MemoryStream(CompressedBytes)
            MSO.Seek(0, SeekOrigin.Begin)

            bFlag = MSO.ReadByte
            Dim TotalBytes As Integer = BELMEVELCompressionBitWriter.ReadInt32(MSO) - 1

            If TotalBytes >= 0 Then

                ByteArray = Nothing

                If bFlag = CompressionFlag Then

                    Dim GZS As New GZipStream(MSO, CompressionMode.Decompress)
                    ByteArray = ReadPayload(GZS, TotalBytes + 1)
                    GZS.Close()

                ElseIf bFlag = NoCompressionFlag Then

                    ByteArray = ReadPayload(MSO, TotalBytes + 1)
                    MSO.Close()

                Else
                    Throw New Exception("The data block passed to the service is corrupt.")
                End If

                Return ByteArray

            Else
                Return New Byte() {}
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
