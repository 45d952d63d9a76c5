Imports System.IO
Imports RENLAVO.Utilities.Shell
Imports Xunit

Public Class TimestampBlockTests

    ''' <summary>
    ''' These fixed UTC times have whole seconds, so they convert to FILETIME and back without loss.
    ''' </summary>
    Private Shared ReadOnly Time1 As New Date(2021, 3, 4, 5, 6, 7, DateTimeKind.Utc)
    Private Shared ReadOnly Time2 As New Date(2022, 8, 9, 10, 11, 12, DateTimeKind.Utc)
    Private Shared ReadOnly Time3 As New Date(2023, 12, 31, 23, 59, 59, DateTimeKind.Utc)

    ''' <summary>
    ''' Writes a block with the header, the unknown dword, the given times and the tail, which
    ''' holds the block's end offset.
    ''' </summary>
    Private Shared Function WriteBlock(type As Byte, version As UInt16, ParamArray times As Date()) As MemoryStream
        ' The size is 8 header bytes plus 4 for the dword, 8 per time and 2 for the tail: 30 for
        ' two times and 38 for three. Because the block starts at 0, the size also equals the end
        ' offset written as the tail.
        Dim size = CUShort(8 + 4 + 8 * times.Length + 2)
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        HiddenItemTests.WriteHeader(writer, size, version, type)
        writer.Write(0I)
        For Each time In times
            ' Each time is stored as an 8-byte UTC FILETIME, the form that
            ' DateConverter.FromFiletime turns back into a Date.
            writer.Write(time.ToFileTimeUtc())
        Next
        writer.Write(size)
        ' Rewound so every reader starts at the block, which sits at offset 0.
        stream.Position = 0
        Return stream
    End Function

    <Fact>
    Public Sub Block25ReadsTheThirdTimeOnlyAtVersion1()
        Dim stream = WriteBlock(&H25, 0, Time1, Time2)
        Dim block As New HiddenItemBlock25()
        block.ReadFrom(New BinaryReader(stream))
        Assert.True(block.IsValid)
        Assert.Equal(Time1, block.UnknownTime1)
        Assert.Equal(Time2, block.UnknownTime2)
        ' At version 0 the third time is not read and keeps the Date default. The block is still
        ' valid, and its tail at bytes 28 to 29 gives 30.
        Assert.Equal(#1/1/0001#, block.UnknownTime3)
        Assert.Equal(30US, block.OffsetCheck)
        Assert.Equal(30L, stream.Position)

        stream = WriteBlock(&H25, 1, Time1, Time2, Time3)
        block = New HiddenItemBlock25()
        block.ReadFrom(New BinaryReader(stream))
        Assert.True(block.IsValid)
        Assert.Equal(Time1, block.UnknownTime1)
        Assert.Equal(Time2, block.UnknownTime2)
        Assert.Equal(Time3, block.UnknownTime3)
        Assert.Equal(38US, block.OffsetCheck)
        Assert.Equal(38L, stream.Position)
    End Sub

    <Fact>
    Public Sub Block26ReadsThreeUtcTimesAndTheTail()
        Dim block As New HiddenItemBlock26()
        block.ReadFrom(New BinaryReader(WriteBlock(&H26, 0, Time1, Time2, Time3)))
        Assert.True(block.IsValid)
        Assert.Equal(Time1, block.UnknownTime1)
        ' Kind is checked on its own because Date equality compares ticks only and ignores Kind.
        Assert.Equal(DateTimeKind.Utc, block.UnknownTime1.Kind)
        Assert.Equal(Time2, block.UnknownTime2)
        Assert.Equal(Time3, block.UnknownTime3)
        Assert.Equal(38US, block.OffsetCheck)
    End Sub

    <Fact>
    Public Sub Block26CutShortKeepsWhatItReadAndIsInvalid()
        Dim whole = WriteBlock(&H26, 0, Time1, Time2, Time3).ToArray()
        Dim block As New HiddenItemBlock26()
        ' Twenty bytes cover the header, the dword and exactly the first time (8 + 4 + 8). Reading
        ' stops at the second time, so Time1 is kept and the block is invalid.
        block.ReadFrom(New BinaryReader(New MemoryStream(whole, 0, 20)))
        Assert.False(block.IsValid)
        Assert.Equal(Time1, block.UnknownTime1)
    End Sub

End Class
