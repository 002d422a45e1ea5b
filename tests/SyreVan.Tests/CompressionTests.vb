' The frame BELMEVELCompression writes and reads.
Public Class CompressionTests
    ''' <summary>
    ''' Each test reads frames written by this one instance, so its setting holds for every frame
    ''' asserted below.
    ''' </summary>
    Private ReadOnly Compression As New BELMEVELCompression(True)

    <Fact>
    Public Sub ShortStringIsFramedRawAndRoundTrips()
        Dim Frame As Byte() = Compression.CompressString("abc")
        ' A frame is a flag byte (0 for stored as is), then the length as four little-endian bytes
        ' (3, 0, 0, 0), then the bytes of "abc" (97, 98, 99).
        Assert.Equal(New Byte() {0, 3, 0, 0, 0, 97, 98, 99}, Frame)
        Assert.Equal("abc", Compression.UncompressString(Frame))
    End Sub

    <Fact>
    Public Sub LongInputIsGzippedOnlyWhereThatIsShorter()
        Dim Text As String = New String("a"c, 1000)
        Dim Frame As Byte() = Compression.CompressString(Text)
        ' Flag 255 marks a compressed body, and a thousand repeats of one letter compress well
        ' below 1000 bytes.
        Assert.Equal(255, Frame(0))
        Assert.True(Frame.Length < Text.Length)
        Assert.Equal(Text, Compression.UncompressString(Frame))

        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Text)
        Assert.Equal(255, Compression.CompressBytes(Bytes)(0))
        Assert.Equal(Bytes, Compression.UncompressBytes(Compression.CompressBytes(Bytes)))

        ' Seeded random bytes do not shrink, so the frame keeps them raw: flag 0, four length
        ' bytes and the 1000 bytes, 1005 in all.
        Dim Noise(999) As Byte
        Dim Random As New Random(1)
        Random.NextBytes(Noise)
        Dim RawFrame As Byte() = Compression.CompressBytes(Noise)
        Assert.Equal(0, RawFrame(0))
        Assert.Equal(Noise.Length + 5, RawFrame.Length)
        Assert.Equal(Noise, Compression.UncompressBytes(RawFrame))
    End Sub

    <Fact>
    Public Sub EmptyAndNothingInput()
        ' Nothing and an empty string give the single byte 0 with no length, while empty bytes
        ' still carry a zero length, five bytes in all.
        Assert.Equal(New Byte() {0}, Compression.CompressString(Nothing))
        Assert.Equal(New Byte() {0}, Compression.CompressString(String.Empty))
        Assert.Equal(String.Empty, Compression.UncompressString(New Byte() {0}))
        Assert.Equal(String.Empty, Compression.UncompressString(Nothing))
        Assert.Equal(New Byte() {0, 0, 0, 0, 0}, Compression.CompressBytes(New Byte() {}))
        Assert.Empty(Compression.UncompressBytes(New Byte() {0, 0, 0, 0, 0}))
    End Sub

    <Fact>
    Public Sub WrongFlagByteThrows()
        Dim Corrupt As Byte() = {7, 3, 0, 0, 0, 97, 98, 99}
        ' Assert.Throws wants the exact type, so an unknown flag such as 7 must raise a plain
        ' Exception from both readers.
        Assert.Throws(Of Exception)(Function() Compression.UncompressString(Corrupt))
        Assert.Throws(Of Exception)(Function() Compression.UncompressBytes(Corrupt))
    End Sub
End Class
