Imports System.IO

''' <summary>
''' Reads client buffer files (.r72) for the viewer.
'''
''' Layout:
'''   Header            : 8 bytes, big-endian. Magic word (shown as read, no value is checked),
'''                       then the lock word (non-zero while the file is locked).
'''   Records           : ProxyQueueFile.Rc572ElementSize bytes of scrambled big-endian words,
'''                       then the record's checksum word and its scrambler seed word.
'''
''' Records are scrambled and checksummed exactly as in a proxy queue file.
''' </summary>
Public Class DnetcBufferFile

    Public Property Magic As UInt32
    Public Property IsLocked As Boolean
    Public Property Records As New List(Of DnetcBufferRecord)
    Public ReadOnly Property RecordCount As Integer
        Get
            Return Records.Count
        End Get
    End Property

    ''' <summary>The sum of the records' stats units in packet.</summary>
    Public ReadOnly Property StatsUnitsCount As Double
        Get
            Dim total As Double = 0
            For Each r In Records
                total += r.StatsUnits
            Next
            Return total
        End Get
    End Property

    ''' <summary>Parses a buffer file from disk.</summary>
    Public Shared Function Load(path As String) As DnetcBufferFile
        Dim file As New DnetcBufferFile()
        ' FileShare.ReadWrite lets the file open while the client has it open for writing.
        Using fs As New FileStream(ProxyQueueFile.ResolvePath(path), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim header(ProxyQueueFile.HeaderSize - 1) As Byte
            If ProxyQueueFile.ReadFully(fs, header, ProxyQueueFile.HeaderSize) <> ProxyQueueFile.HeaderSize Then
                Throw New InvalidDataException("File is smaller than the 8-byte buffer header.")
            End If
            file.Magic = ProxyQueueFile.ReadBE32(header, 0)
            file.IsLocked = ProxyQueueFile.ReadBE32(header, 4) <> 0

            ' A file of just the header has no records; a partial tail throws.
            For Each rec In ProxyQueueFile.ReadRecords(fs, ProxyQueueFile.Rc572ElementSize + 8)
                file.Records.Add(ProxyQueueRecord.Parse(rec, ProxyQueueFile.Rc572ElementSize, New DnetcBufferRecord()))
            Next
        End Using
        Return file
    End Function
End Class

''' <summary>
''' A buffer file record: a queue record whose words 30 to 34, which GetWordMap leaves unnamed,
''' hold the client's progress on the block.
''' </summary>
Public Class DnetcBufferRecord
    Inherits ProxyQueueRecord

    ''' <summary>Keys done in the block: word 30 is the high half, word 31 the low half.</summary>
    Public ReadOnly Property CompletedRange As ULong
        Get
            Return (CULng(W(30)) << 32) Or W(31)
        End Get
    End Property

    Public ReadOnly Property PercentComplete As Double
        Get
            ' A block of size 0 shows 0 rather than dividing by zero.
            If TotalRange = 0 Then Return 0
            Return CompletedRange * 100.0 / TotalRange
        End Get
    End Property

    ''' <summary>One stats unit is 2^32 keys, as in StatsUnits.</summary>
    Public ReadOnly Property StatsUnitsDone As Double
        Get
            Return CompletedRange / 4294967296.0
        End Get
    End Property

    ''' <summary>The start key plus CompletedRange, in the same hi:mid:lo form as KeyString.</summary>
    Public ReadOnly Property CurrentPosition As String
        Get
            ' Each sum is kept in 64 bits, so whatever lies above bit 31 is the carry.
            Dim lo As ULong = CULng(KeyLo) + (CompletedRange And &HFFFFFFFFUL)
            Dim mid As ULong = CULng(KeyMid) + (CompletedRange >> 32) + (lo >> 32)
            Dim hi As UInt32 = ProxyQueueFile.ModAdd(KeyHi, CUInt(mid >> 32))
            Return hi.ToString("X2") & ":" & CUInt(mid And &HFFFFFFFFUL).ToString("X8") & ":" & CUInt(lo And &HFFFFFFFFUL).ToString("X8")
        End Get
    End Property

    Public ReadOnly Property RandomSubspaceId As UInt32
        Get
            Return W(32)
        End Get
    End Property

    Public ReadOnly Property CompletionValue As UInt32
        Get
            Return W(33)
        End Get
    End Property

    Public ReadOnly Property CoreId As UInt32
        Get
            Return W(34)
        End Get
    End Property

    Public ReadOnly Property Word10Value As UInt32
        Get
            Return W(10)
        End Get
    End Property

End Class
