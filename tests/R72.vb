''' <summary>
''' Builds queue and .r72 file bytes for the tests from records saved by ProxyQueueFile.
''' </summary>
Module R72
    ''' <summary>A 40-word record with a packet type, key hi:mid:lo, size word 27 and keys done.</summary>
    Function Words(type As UInt32, hi As UInt32, mid As UInt32, lo As UInt32, size27 As UInt32, done As ULong) As UInt32()
        Dim w(39) As UInt32
        w(0) = type : w(1) = hi : w(2) = lo : w(28) = mid : w(27) = size27
        w(30) = CUInt(done >> 32) : w(31) = CUInt(done And &HFFFFFFFFUL)
        Return w
    End Function

    Function QueueBytes(ParamArray records()() As UInt32) As Byte()
        Dim q As New ProxyQueueFile()
        For Each w In records
            q.Records.Add(New ProxyQueueRecord() With {.Words = w})
        Next
        Using ms As New MemoryStream()
            q.Save(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Writes a queue file whose 8-byte header is replaced by the magic and lock words.</summary>
    Sub WriteR72(path As String, magic As UInt32, lockWord As UInt32, ParamArray records()() As UInt32)
        Dim bytes = QueueBytes(records)
        For i = 0 To 3
            bytes(i) = CByte((magic >> (24 - 8 * i)) And &HFFUI)
            bytes(4 + i) = CByte((lockWord >> (24 - 8 * i)) And &HFFUI)
        Next
        File.WriteAllBytes(path, bytes)
    End Sub
End Module

''' <summary>Gives each test a folder of its own, deleted after the test.</summary>
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Protected Function TempFile(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
