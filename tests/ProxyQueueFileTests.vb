''' <summary>
''' Round-trips queue bytes built by Save through Load, and checks per-record checksum validation,
''' header and length errors, and how CountRecords handles a partial tail.
''' </summary>
Public Class ProxyQueueFileTests
    Inherits TempFolderTest

    Private Shared ReadOnly TwoRecords As Byte() = QueueBytes(Words(&H6AUI, 1, 2, 3, 4, 5), Words(&H6BUI, 6, 7, 8, 9, 10))

    <Fact>
    Public Sub SavedFileLoadsBackAndSavesByteForByte()
        Dim loaded = ProxyQueueFile.Load(New MemoryStream(TwoRecords))
        Assert.Equal(Words(&H6BUI, 6, 7, 8, 9, 10), loaded.Records(1).Words)
        Assert.True(loaded.AllChecksumsValid)
        Dim saved As New MemoryStream()
        loaded.Save(saved)
        Assert.Equal(TwoRecords, saved.ToArray())
    End Sub

    <Fact>
    Public Sub AlteredStoredChecksumLoadsAsInvalid()
        ' Cloned because TwoRecords is shared by every test and is changed in place.
        Dim bytes = CType(TwoRecords.Clone(), Byte())
        ' The first record's checksum word follows its 160 bytes of words.
        Dim at = ProxyQueueFile.HeaderSize + ProxyQueueFile.Rc572ElementSize
        ' Flipping one bit of record 0's stored checksum leaves record 1 valid, so each record is
        ' checked on its own.
        bytes(at) = bytes(at) Xor CByte(1)
        Dim loaded = ProxyQueueFile.Load(New MemoryStream(bytes))
        Assert.False(loaded.Records(0).ChecksumValid)
        Assert.True(loaded.Records(1).ChecksumValid)
        Assert.False(loaded.AllChecksumsValid)
    End Sub

    <Theory>
    <InlineData("short header")>
    <InlineData("wrong magic")>
    <InlineData("element size not a multiple of 4")>
    <InlineData("truncated record")>
    Public Sub HeaderAndLengthErrorsThrow(fault As String)
        Dim bytes = CType(TwoRecords.Clone(), Byte())
        Select Case fault
            ' Upper bound 4 leaves 5 bytes, short of the 8-byte header; the truncated case below
            ' drops just the last byte.
            Case "short header" : ReDim Preserve bytes(4)
            Case "wrong magic" : bytes(0) = AscW("X"c)
            Case "element size not a multiple of 4" : bytes(7) = 34   ' 336 bytes of records would be 8 of 42 bytes
            Case "truncated record" : ReDim Preserve bytes(bytes.Length - 2)
        End Select
        Assert.Throws(Of InvalidDataException)(Function() ProxyQueueFile.Load(New MemoryStream(bytes)))
    End Sub

    <Fact>
    Public Sub CountRecordsDropsPartialTail()
        Dim path = TempFile("queue.q")
        ' Ten zero bytes are less than one record; CountRecords ignores them, whereas Load throws
        ' on a truncated record.
        File.WriteAllBytes(path, TwoRecords.Concat(New Byte(9) {}).ToArray())
        Assert.Equal(2, ProxyQueueFile.CountRecords(path))
    End Sub
End Class
