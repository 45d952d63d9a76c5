Imports System.IO
Imports RENLAVO.Utilities.Shell
Imports Xunit

Public Class HiddenItemTests

    ''' <summary>
    ''' Writes the 8-byte header: BlockSize, Version and the signature 0xBEEF00nn.
    ''' </summary>
    Friend Shared Sub WriteHeader(writer As BinaryWriter, size As UInt16, version As UInt16, type As Byte)
        ' BinaryWriter writes little-endian: a 2-byte size, a 2-byte version, then a 4-byte
        ' signature whose low byte carries the type, so type &H1D is written as &HBEEF001D.
        writer.Write(size)
        writer.Write(version)
        writer.Write(&HBEEF0000UI Or type)
    End Sub

    <Fact>
    Public Sub HeaderOnlyBlockReadsHeaderAndFailsQuietlyWhenCutShort()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        ' Four filler bytes put the block at offset 4, so BlockOffset is checked against the
        ' position where reading began rather than zero.
        writer.Write(0I)
        WriteHeader(writer, 192, 7, &H1D)
        stream.Position = 4

        Dim good As New HiddenItemBlock1D()
        good.ReadFrom(New BinaryReader(stream))
        Assert.True(good.IsValid)
        Assert.Equal(4L, good.BlockOffset)
        Assert.Equal(192US, good.BlockSize)
        Assert.Equal(7US, good.Version)
        ' 12 is 4 plus the 8 header bytes, so a header-only block reads no further even though
        ' BlockSize says 192.
        Assert.Equal(12L, stream.Position)

        Dim cut As New HiddenItemBlock1D()
        ' Bytes 4 to 9 form a six-byte stream, shorter than the 8-byte header, so reading fails,
        ' IsValid ends false and no exception leaves ReadFrom.
        cut.ReadFrom(New BinaryReader(New MemoryStream(stream.ToArray(), 4, 6)))
        Assert.False(cut.IsValid)
    End Sub

    <Fact>
    Public Sub Block29ReadsTheTailAtTheBlockEnd()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        writer.Write(0I)
        WriteHeader(writer, 14, 0, &H29)
        ' The unknown dword fills offsets 12 to 15, and the 2-byte tail at 16 to 17 holds 18,
        ' which is the block start 4 plus its size 14.
        writer.Write(0I)
        writer.Write(18US)
        stream.Position = 4

        Dim block As New HiddenItemBlock29()
        block.ReadFrom(New BinaryReader(stream))
        Assert.True(block.IsValid)
        Assert.Equal(18US, block.OffsetCheck)
        Assert.Equal(18L, stream.Position)
    End Sub

    <Fact>
    Public Sub Block29BeforeItsStartOrPastTheStreamEndIsInvalid()
        ' With size 1 the tail position (start plus size minus 2) falls before the block start,
        ' and with size 40 it falls past the 8-byte stream end, so both must leave the block
        ' invalid.
        For Each size As UInt16 In {1US, 40US}
            Dim stream As New MemoryStream()
            WriteHeader(New BinaryWriter(stream), size, 0, &H29)
            stream.Position = 0

            Dim block As New HiddenItemBlock29()
            block.ReadFrom(New BinaryReader(stream))
            Assert.False(block.IsValid)
        Next
    End Sub

    <Fact>
    Public Sub HiddenItem29ReportsTheItemPresent()
        ' A freshly created item reports true without any reading.
        Assert.True(New HiddenItem29().TryRead())
    End Sub

End Class
