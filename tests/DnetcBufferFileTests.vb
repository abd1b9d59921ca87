''' <summary>
''' Checks DnetcBufferRecord's carrying CurrentPosition and its zero-size PercentComplete guard, and
''' that Load rejects a short header or a cut record.
''' </summary>
Public Class DnetcBufferFileTests
    Inherits TempFolderTest

    <Fact>
    Public Sub CurrentPositionCarriesFromLoIntoMidAndHi()
        ' Lo 0xFFFFFFF0 plus 0x10 done carries 1 into mid 0xFFFFFFFF, which carries again, so hi
        ' 0x12 becomes 0x13.
        Dim rec As New DnetcBufferRecord() With {.Words = Words(&H6AUI, &H12, &HFFFFFFFFUI, &HFFFFFFF0UI, 1, &H10)}
        Assert.Equal("13:00000000:00000000", rec.CurrentPosition)
    End Sub

    <Fact>
    Public Sub EmptyBlockShowsNoProgress()
        Dim rec As New DnetcBufferRecord() With {.Words = Words(&H6AUI, 0, 0, 0, 0, 5)}
        Assert.Equal(0.0, rec.PercentComplete)
    End Sub

    ''' <summary>
    ''' 7 bytes fall short of the 8-byte header; 276 bytes end 100 bytes into the second 168-byte
    ''' record.
    ''' </summary>
    <Theory>
    <InlineData(7)>
    <InlineData(8 + 168 + 100)>
    Public Sub ShortHeaderAndTruncatedRecordThrow(length As Integer)
        Dim path = TempFile("bad.r72")
        WriteR72(path, 1, 0, Words(&H6AUI, 0, 0, 0, 1, 0), Words(&H6AUI, 0, 0, 0, 1, 0))
        File.WriteAllBytes(path, File.ReadAllBytes(path).Take(length).ToArray())
        Assert.Throws(Of InvalidDataException)(Function() DnetcBufferFile.Load(path))
    End Sub
End Class
