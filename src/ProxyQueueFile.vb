' Loads, checks and rewrites queue files made of an 8-byte header followed by fixed-size scrambled
' records. Load validates the header, then ReadRecords hands each raw record to
' ProxyQueueRecord.Parse, which unscrambles the words with DescrambleInPlace and recomputes their
' checksum with ComputeChecksum. Save runs the other way: it recomputes each checksum from the
' plain words, scrambles them with the record's seed, and writes the checksum and seed after them.
' ProxyQueueRecord reads its fields from the plain words at fixed word indexes and treats missing
' words as zero.
Imports System.IO

''' <summary>
''' Reads, verifies and rewrites proxy per-client queue files.
'''
''' Layout:
'''   Header            : 8 bytes, big-endian. Magic "QUEU" + 32-bit element size in bytes.
'''   Records           : element size bytes of scrambled big-endian words, then the
'''                       record's checksum word and its scrambler seed word.
'''
''' Each word is stored as (Not (word Xor scrambler)) - NegQ. The scrambler starts at the
''' record's seed and drops by ScrambleStep for every word.
''' Record checksum: RC5_P, then 8 passes of chksum = (word Xor chksum) - NegQ over the
''' unscrambled words.
''' </summary>
Public Class ProxyQueueFile

    Public Const HeaderSize As Integer = 8
    ''' <summary>
    ''' Default element of 40 words, so each record on disk takes 168 bytes once the checksum and
    ''' seed are added.
    ''' </summary>
    Public Const Rc572ElementSize As Integer = 160

    ' Header magic: "QUEU" then 32-bit element/record size (big-endian).
    Private Shared ReadOnly MagicBytes As Byte() = System.Text.Encoding.ASCII.GetBytes("QUEU")

    ''' <summary>
    ''' These constants are shared by scrambling, descrambling and the checksum, so Load and Save
    ''' must agree on them or records read back would fail their checksum.
    ''' </summary>
    Friend Const RC5_P As UInt32 = &HB7E15163UI
    Friend Const NegQ As UInt32 = &H61C88647UI
    Friend Const ScrambleStep As UInt32 = &H481EAE9DUI

    ''' <summary>
    ''' Load sets this from the header, and Save writes it back and requires each record to hold
    ''' exactly ElementSize / 4 words.
    ''' </summary>
    Public Property ElementSize As Integer = Rc572ElementSize
    Public Property Records As New List(Of ProxyQueueRecord)
    Public ReadOnly Property RecordCount As Integer
        Get
            Return Records.Count
        End Get
    End Property

    ''' <summary>
    ''' Adds Size28 over all records before dividing by 16; e.g. Size28 values of 256 and 264 give
    ''' 520 / 16 = 32.5.
    ''' </summary>
    Public ReadOnly Property TotalStatsUnits As Double
        Get
            Dim total As ULong = 0UL
            For Each r In Records
                total += r.Size28
            Next
            Return total / 16.0
        End Get
    End Property

    Public ReadOnly Property DoneCount As Integer
        Get
            Dim count As Integer = 0
            For Each r In Records
                If r.IsDone Then
                    count += 1
                End If
            Next
            Return count
        End Get
    End Property

    ''' <summary>
    ''' True for an empty list; it compares checksums as they stood at the last Parse or Save, not
    ''' against the current Words.
    ''' </summary>
    Public ReadOnly Property AllChecksumsValid As Boolean
        Get
            For Each r In Records
                If Not r.ChecksumValid Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    ''' <summary>Parses a proxy queue file from disk.</summary>
    Public Shared Function Load(path As String) As ProxyQueueFile
        ' FileShare.ReadWrite lets the file be read while another process still has it open for
        ' writing.
        Using fs As New FileStream(ResolvePath(path), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return Load(fs)
        End Using
    End Function

    Public Shared Function Load(stream As Stream) As ProxyQueueFile
        Dim file As New ProxyQueueFile()

        Dim header(HeaderSize - 1) As Byte
        If ReadFully(stream, header, HeaderSize) <> HeaderSize Then
            Throw New InvalidDataException("File is smaller than the 8-byte QUEU header.")
        End If
        For i = 0 To 3
            If header(i) <> MagicBytes(i) Then
                Throw New InvalidDataException("Not a proxyper queue file (magic is not 'QUEU').")
            End If
        Next
        Dim elementSize As UInt32 = ReadBE32(header, 4)
        ' The size must be a non-zero multiple of 4 and at most 65536, so it splits evenly into
        ' 32-bit words and keeps the record buffer bounded.
        If elementSize = 0 OrElse elementSize > 65536 OrElse (elementSize Mod 4) <> 0 Then
            Throw New InvalidDataException($"Invalid element size {elementSize}.")
        End If
        file.ElementSize = CInt(elementSize)

        ' Data records, each followed by its checksum and scrambler seed.
        For Each rec In ReadRecords(stream, file.ElementSize + 8)
            file.Records.Add(ProxyQueueRecord.Parse(rec, file.ElementSize))
        Next

        Return file
    End Function

    ''' <summary>Counts the records of a file from its size without loading it.</summary>
    Public Shared Function CountRecords(path As String) As Integer
        Dim info As New FileInfo(ResolvePath(path))
        Using fs As New FileStream(info.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim header(HeaderSize - 1) As Byte
            ' A file shorter than the header counts as holding no records instead of raising an
            ' error.
            If ReadFully(fs, header, HeaderSize) <> HeaderSize Then Return 0
            Dim elementSize As Long = ReadBE32(header, 4)
            If elementSize <= 0 Then Return 0
            ' Integer division drops a trailing partial record; e.g. a 344-byte file with element
            ' size 160 gives (344 - 8) \ 168 = 2. Neither the magic nor the element size range is
            ' checked here.
            Return CInt((info.Length - HeaderSize) \ (elementSize + 8))
        End Using
    End Function

    ''' <summary>Re-scrambles the file contents and writes them to disk.</summary>
    Public Sub Save(path As String)
        Dim fullPath = ResolvePath(path)
        Dim dir = System.IO.Path.GetDirectoryName(fullPath)
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
        ' FileMode.Create truncates an existing file, so the whole file is written anew.
        Using fs As New FileStream(fullPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Save(fs)
        End Using
    End Sub

    Public Sub Save(stream As Stream)
        Dim rng As New Random()
        stream.Write(MagicBytes, 0, 4)
        WriteBE32(stream, CUInt(ElementSize))

        Dim wordCount As Integer = ElementSize \ 4
        For Each r In Records
            ' This check runs per record before that record is written, so a failure leaves the
            ' header and earlier records already in the stream.
            If r.Words Is Nothing OrElse r.Words.Length <> wordCount Then
                Throw New InvalidOperationException($"Record has {If(r.Words Is Nothing, 0, r.Words.Length)} words, expected {wordCount}.")
            End If
            ' A zero seed counts as unset; the random replacement is forced odd, so it is never
            ' zero, and later saves keep it.
            If r.ScrambleSeed = 0 Then
                Dim seedBytes(3) As Byte
                rng.NextBytes(seedBytes)
                r.ScrambleSeed = BitConverter.ToUInt32(seedBytes, 0) Or 1UI
            End If

            ' The checksum comes from the plain words, so edited words are saved with a matching
            ' checksum, and setting both fields makes ChecksumValid true afterwards.
            Dim checksum As UInt32 = ComputeChecksum(r.Words)
            r.StoredChecksum = checksum
            r.ComputedChecksum = checksum

            Dim scrambler As UInt32 = r.ScrambleSeed
            For i = 0 To wordCount - 1
                ' These steps mirror DescrambleInPlace in reverse order: XOR with the scrambler,
                ' complement, then subtract NegQ.
                Dim w As UInt32 = r.Words(i) Xor scrambler
                w = Not w
                w = ModSub(w, NegQ)
                WriteBE32(stream, w)
                ' The scrambler moves exactly as in DescrambleInPlace, so word i pairs with the
                ' seed minus i times ScrambleStep.
                scrambler = ModSub(scrambler, ScrambleStep)
            Next
            WriteBE32(stream, checksum)             ' The record's own checksum word.
            WriteBE32(stream, r.ScrambleSeed)       ' The scrambler seed.
        Next
    End Sub

    Friend Shared Function ResolvePath(path As String) As String
        If System.IO.Path.IsPathRooted(path) Then
            Return path
        End If
        ' A relative path resolves against the application's startup folder, not the current
        ' directory.
        Return System.IO.Path.Combine(Application.StartupPath, path)
    End Function

    ''' <summary>
    ''' Yields each record of recSize bytes (element words, checksum and seed) up to the end of
    ''' the stream.
    ''' </summary>
    Friend Shared Iterator Function ReadRecords(stream As Stream, recSize As Integer) As IEnumerable(Of Byte())
        ' The same buffer is reused for every record, so each yielded array is overwritten on the
        ' next step; Parse copies the words out before that happens.
        Dim rec(recSize - 1) As Byte
        Dim idx As Integer = 0
        Do
            Dim bytesRead As Integer = ReadFully(stream, rec, recSize)
            ' Zero bytes at a record boundary is the normal end of the stream.
            If bytesRead = 0 Then Exit Do
            If bytesRead < recSize Then
                Throw New InvalidDataException($"Truncated record #{idx} (got {bytesRead} of {recSize} bytes).")
            End If
            Yield rec
            idx += 1
        Loop
    End Function

    ''' <summary>
    ''' Loops because Stream.Read may return fewer bytes than asked for; the result is below count
    ''' only at the end of the stream.
    ''' </summary>
    Friend Shared Function ReadFully(stream As Stream, buffer() As Byte, count As Integer) As Integer
        Dim total As Integer = 0
        While total < count
            Dim n = stream.Read(buffer, total, count - total)
            If n = 0 Then Exit While
            total += n
        End While
        Return total
    End Function

    Friend Shared Function ReadBE32(b() As Byte, offset As Integer) As UInt32
        ' Big-endian: bytes 12 34 56 78 at offset give &H12345678.
        Return (CType(b(offset), UInt32) << 24) Or (CType(b(offset + 1), UInt32) << 16) Or
               (CType(b(offset + 2), UInt32) << 8) Or CType(b(offset + 3), UInt32)
    End Function

    Private Shared Sub WriteBE32(stream As Stream, v As UInt32)
        stream.WriteByte(CType((v >> 24) And &HFFUI, Byte))
        stream.WriteByte(CType((v >> 16) And &HFFUI, Byte))
        stream.WriteByte(CType((v >> 8) And &HFFUI, Byte))
        stream.WriteByte(CType(v And &HFFUI, Byte))
    End Sub

    ' 32-bit wrapping arithmetic, computed in 64 bits and masked back to 32 bits.
    Friend Shared Function ModAdd(a As UInt32, b As UInt32) As UInt32
        ' e.g. ModAdd(&HFFFFFFFF, 1) is &H100000000 in 64 bits and masks to 0, so wraparound never
        ' depends on integer overflow checking.
        Return CUInt((CULng(a) + CULng(b)) And &HFFFFFFFFUL)
    End Function

    Friend Shared Function ModSub(a As UInt32, b As UInt32) As UInt32
        ' e.g. ModSub(1, 2) is -1 as a Long, and the mask turns it into &HFFFFFFFF.
        Return CUInt((CLng(a) - CLng(b)) And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' This undoes the steps of Save's loop in reverse order and replaces the words in place, so
    ''' the caller's array ends up holding plain words.
    ''' </summary>
    Friend Shared Sub DescrambleInPlace(words() As UInt32, seed As UInt32)
        Dim scrambler As UInt32 = seed
        For i = 0 To words.Length - 1
            Dim w As UInt32 = ModAdd(words(i), NegQ)             ' Undo the subtraction
            w = Not w                                            ' Undo the complement
            words(i) = w Xor scrambler
            scrambler = ModSub(scrambler, ScrambleStep)
        Next
    End Sub

    Friend Shared Function ComputeChecksum(words() As UInt32) As UInt32
        ' With no words the result is RC5_P itself; each step feeds the running value into the
        ' next, so the word order changes the result.
        Dim chksum As UInt32 = RC5_P
        For iter = 1 To 8
            For i = 0 To words.Length - 1
                chksum = ModSub(words(i) Xor chksum, NegQ)
            Next
        Next
        Return chksum
    End Function
End Class

''' <summary>
''' Holds one record's unscrambled words and reads fields at fixed word indexes; the byte offsets in
''' GetWordMap are the index times 4.
''' </summary>
Public Class ProxyQueueRecord

    Public Const OpWork As UInt32 = &H6A
    Public Const OpDone As UInt32 = &H6B
    Public Const DefaultEmail As String = "rc5@distributed.net"

    ''' <summary>
    ''' Parse replaces this with a new array, and Save requires its length to equal the file's
    ''' ElementSize / 4.
    ''' </summary>
    Public Property Words As UInt32()   ' Unscrambled
    Public Property StoredChecksum As UInt32
    Public Property ComputedChecksum As UInt32
    Public Property ScrambleSeed As UInt32

    ''' <summary>
    ''' Only as current as the last Parse or Save, because changing Words does not update
    ''' ComputedChecksum.
    ''' </summary>
    Public ReadOnly Property ChecksumValid As Boolean
        Get
            Return StoredChecksum = ComputedChecksum
        End Get
    End Property

    ''' <summary>
    ''' slot must hold at least elementSize + 8 bytes. A given r is filled in place of a new
    ''' record, so a subclass such as DnetcBufferRecord parses the same way.
    ''' </summary>
    Friend Shared Function Parse(slot() As Byte, elementSize As Integer, Optional r As ProxyQueueRecord = Nothing) As ProxyQueueRecord
        ' The words come first in the slot, then the checksum at byte elementSize and the seed
        ' four bytes later, e.g. at 160 and 164 for the default size.
        Dim wordCount As Integer = elementSize \ 4
        If r Is Nothing Then r = New ProxyQueueRecord()
        Dim words(wordCount - 1) As UInt32
        For j = 0 To wordCount - 1
            words(j) = ProxyQueueFile.ReadBE32(slot, j * 4)
        Next
        r.StoredChecksum = ProxyQueueFile.ReadBE32(slot, elementSize)
        r.ScrambleSeed = ProxyQueueFile.ReadBE32(slot, elementSize + 4)
        ProxyQueueFile.DescrambleInPlace(words, r.ScrambleSeed)
        r.Words = words
        ' Computed over the descrambled words, so it matches what Save would write for the same
        ' words.
        r.ComputedChecksum = ProxyQueueFile.ComputeChecksum(words)
        Return r
    End Function

    ' Word by word accessor; returns 0 beyond the end of the record.
    Protected Function W(index As Integer) As UInt32
        ' Returning zero for short records keeps every property usable on element sizes smaller
        ' than the known layout.
        If Words Is Nothing OrElse index >= Words.Length Then
            Return 0
        Else
            Return Words(index)
        End If
    End Function

    Private Function BytesAt(offset As Integer, length As Integer) As Byte()
        Dim bytes(length - 1) As Byte
        For i = 0 To length - 1
            Dim globalOffset As Integer = offset + i
            Dim wordVal As UInt32 = W(globalOffset \ 4)
            ' Bytes are big-endian within each word: offset 41 reads word 10 with shift (3 - 1) *
            ' 8 = 16, its second-highest byte.
            Dim shift As Integer = ((3 - (globalOffset Mod 4)) * 8)
            bytes(i) = CType((wordVal >> shift) And &HFFUI, Byte)
        Next
        Return bytes
    End Function

    ' Packet type. Only the low six bits are compared.
    Public ReadOnly Property PacketType As UInt32
        Get
            Return W(0)
        End Get
    End Property

    Public ReadOnly Property IsDone As Boolean
        Get
            ' &H6B and &H6A differ only in the lowest bit, and bits above the sixth are ignored,
            ' so e.g. &HEB also counts as done.
            Return (PacketType And &H3FUI) = (OpDone And &H3FUI)
        End Get
    End Property

    Public ReadOnly Property IsWork As Boolean
        Get
            Return (PacketType And &H3FUI) = (OpWork And &H3FUI)
        End Get
    End Property

    Public ReadOnly Property KeyHi As UInt32
        Get
            Return W(1)
        End Get
    End Property

    Public ReadOnly Property KeyMid As UInt32
        Get
            Return W(28)
        End Get
    End Property

    Public ReadOnly Property KeyLo As UInt32
        Get
            Return W(2)
        End Get
    End Property

    Public ReadOnly Property KeyString As String
        Get
            ' KeyHi is padded to at least two hex digits, the other two parts to eight.
            Return KeyHi.ToString("X2") & ":" & KeyMid.ToString("X8") & ":" & KeyLo.ToString("X8")
        End Get
    End Property

    Public ReadOnly Property Word9 As UInt32
        Get
            Return W(9)
        End Get
    End Property

    Public ReadOnly Property Iterations As UInt32
        Get
            Return W(27)
        End Get
    End Property

    ''' <summary>
    ''' The block size in units of 2^28 keys: word 27 shifted left by 4, plus the top nibble of word 9.
    ''' </summary>
    Public ReadOnly Property Size28 As UInt64
        Get
            ' e.g. word 27 = &H10 and word 9 = &H80000000 give (&H10 << 4) Or 8 = &H108, which is
            ' 264.
            Return (CULng(W(27)) << 4) Or CULng(W(9) >> 28)
        End Get
    End Property

    ''' <summary>The block size in statistic units</summary>
    Public ReadOnly Property StatsUnits As Double
        Get
            ' e.g. a Size28 of 264 gives 16.5.
            Return Size28 / 16.0
        End Get
    End Property

    Public ReadOnly Property TotalRange As ULong
        Get
            ' Scales Size28 back to a key count; a Size28 of &H100 gives 2^36.
            Return (Size28 << 28)
        End Get
    End Property

    Public ReadOnly Property Email As String
        Get
            ' Words 10 to 25 are read as 64 ASCII bytes and cut at the first NUL; with no NUL all
            ' 64 characters are kept.
            Return System.Text.Encoding.ASCII.GetString(BytesAt(40, 64)).Split(ControlChars.NullChar)(0)
        End Get
    End Property

    Public ReadOnly Property IsDefaultEmail As Boolean
        Get
            Return Email = DefaultEmail
        End Get
    End Property

    Public ReadOnly Property ClientIp As String
        Get
            ' Word 26 is read big-endian, so its top byte becomes the first octet.
            Dim b() As Byte = BytesAt(104, 4)
            Return b(0).ToString() & "." & b(1).ToString() & "." & b(2).ToString() & "." & b(3).ToString()
        End Get
    End Property

    Public ReadOnly Property ClientVersion As UInt32
        Get
            Return W(36)
        End Get
    End Property

    Public ReadOnly Property ClientInfo94 As UInt32
        Get
            Return W(37)
        End Get
    End Property

    Public ReadOnly Property ClientInfo98 As UInt32
        Get
            ' High half of word 38, which is the u16 at byte &H98 in big-endian order;
            ' ClientInfo9A is the low half at &H9A.
            Return (W(38) >> 16) And &HFFFFUI
        End Get
    End Property

    Public ReadOnly Property ClientInfo9A As UInt32
        Get
            Return W(38) And &HFFFFUI
        End Get
    End Property

    ' Comma-separated keyblock log line.
    Public ReadOnly Property KeyblockLogLine As String
        Get
            ' The fields are IP, email, key, Size28, word 37, the low half of word 38, version,
            ' then the high half of word 38; this key joins KeyHi and KeyLo only.
            Dim trimmedEmail As String = Email
            If trimmedEmail.Length > 64 Then trimmedEmail = trimmedEmail.Substring(0, 64)
            Return $"{ClientIp},{trimmedEmail},{KeyHi:X8}{KeyLo:X8},{Size28},{ClientInfo94},{ClientInfo9A},{ClientVersion},{ClientInfo98}"
        End Get
    End Property

    Public ReadOnly Property IvHi As UInt32
        Get
            Return W(3)
        End Get
    End Property

    Public ReadOnly Property IvLo As UInt32
        Get
            Return W(4)
        End Get
    End Property

    Public ReadOnly Property PlainHi As UInt32
        Get
            Return W(5)
        End Get
    End Property

    Public ReadOnly Property PlainLo As UInt32
        Get
            Return W(6)
        End Get
    End Property

    Public ReadOnly Property CipherHi As UInt32
        Get
            Return W(7)
        End Get
    End Property

    Public ReadOnly Property CipherLo As UInt32
        Get
            Return W(8)
        End Get
    End Property

    ' Descriptions of the known words of a record.
    Public Shared Function GetWordMap() As Dictionary(Of Integer, String)
        ' Builds a new dictionary on each call; the keys are word indexes, and the hex prefix of
        ' each text is the index times 4.
        Return New Dictionary(Of Integer, String) From {
            {0, "+0x00 Packet type (0x6A = work/ready, 0x6B = done)"},
            {1, "+0x04 Key hi"},
            {2, "+0x08 Key lo"},
            {3, "+0x0C IV hi"},
            {4, "+0x10 IV lo"},
            {5, "+0x14 Plaintext hi ('unkn')"},
            {6, "+0x18 Plaintext lo ('The ')"},
            {7, "+0x1C Ciphertext hi"},
            {8, "+0x20 Ciphertext lo"},
            {9, "+0x24 Top 4 bits = block size low nibble (low 28 bits must be 0)"},
            {10, "+0x28 Email (64 bytes, words 10-25)"},
            {26, "+0x68 Client IP address"},
            {27, "+0x6C Block size >> 4 (whole stats units, 0x100 = full block)"},
            {28, "+0x70 Key mid"},
            {29, "+0x74 Unknown (0x05400000 in fresh blocks)"},
            {35, "+0x8C Copied back to client in ack (8 in fresh blocks)"},
            {36, "+0x90 Client version/build"},
            {37, "+0x94 Client info (keyblock log field 6)"},
            {38, "+0x98 client info u16 (log field 9) / +0x9A client info u16 (log field 7)"},
            {39, "+0x9C 3 (also set in proxy ack)"}
        }
    End Function

End Class
