''' <summary>
''' Drives MainForm through a subclass that raises file drops and reads back its list rows and
''' status texts, each joined by "|". Test files come from WriteR72 with records built by Record, so
''' every row shares completion value 7, core 3 and the email word, and rows differ only in type,
''' key, progress and subspace.
''' </summary>
Public Class MainFormTests
    Inherits TempFolderTest

    ''' <summary>Drops files on the form as a file-drop DataObject, as a drag from a file manager does.</summary>
    Private Class DropForm
        Inherits MainForm

        ''' <summary>
        ''' OnDragDrop is protected, so the subclass calls it directly with a copy drop at 0,0 and
        ''' no modifier keys.
        ''' </summary>
        Public Sub Drop(path As String)
            OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {path}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        End Sub

        ''' <summary>
        ''' Single throws unless the form has exactly one ListView; each row joins the text of every
        ''' subitem.
        ''' </summary>
        Public Function Rows() As String()
            Return Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().
                Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
        End Function

        Public Function Status() As String
            Return String.Join("|", Controls.OfType(Of StatusStrip)().Single().Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
        End Function
    End Class

    Private Shared Function Record(type As UInt32, hi As UInt32, mid As UInt32, lo As UInt32, done As ULong, subspace As UInt32) As UInt32()
        Dim w = Words(type, hi, mid, lo, 1, done)
        w(32) = subspace : w(33) = 7 : w(34) = 3 : w(10) = &H61406200UI   ' Email "a@b"
        Return w
    End Function

    <Fact>
    Public Sub StartsWithElevenColumnsAndReadyStatus()
        Using form As New DropForm()
            form.Show()
            Assert.Equal(11, form.Controls.OfType(Of ListView)().Single().Columns.Count)
            ' Five status items, of which only the first has text before any file is loaded.
            Assert.Equal("Ready - Drag and drop a buffer file to parse||||", form.Status())
        End Using
    End Sub

    <Fact>
    Public Sub DroppedBufferFileListsItsRecords()
        Dim path = TempFile("two.r72")
        WriteR72(path, &HBADF00DUI, 1, Record(&H6AUI, &H12, 1, &HFFFFFF00UI, &H80000000UL, &HAB), Record(&H6BUI, &H34, &HFFFFFFFFUI, &H10, &H100000000UL, &HCD))
        Using form As New DropForm()
            form.Drop(path)
            ' 0x80000000 done plus lo 0xFFFFFF00 carries into mid, giving lo 7FFFFF00 and mid 2;
            ' 2^32 done carries mid 0xFFFFFFFF into hi 0x35. Half a unit done shows 0.5/1 and
            ' 50.00%, and subspaces 0xAB and 0xCD show as 171 and 205.
            Assert.Equal({"0|NEW|50.00%|12:00000001:FFFFFF00|12:00000002:7FFFFF00|0.5/1|171|7|3|a@b|1631609344",
                          "1|DONE|100.00%|34:FFFFFFFF:00000010|35:00000000:00000010|1/1|205|7|3|a@b|1631609344"}, form.Rows())
            ' Total Stats Units sums each record's StatsUnits rather than units done, so the
            ' half-done record still counts 1.
            Assert.Equal("File: two.r72|Magic: 0x0BADF00D|Records: 2|Locked: True|Total Stats Units: 2", form.Status())

            ' Only a name ending in .r72 is loaded.
            Dim other = TempFile("one.txt")
            WriteR72(other, 0, 0, Record(&H6AUI, 0, 0, 0, 0, 0))
            form.Drop(other)
            Assert.Equal(2, form.Rows().Length)
            Assert.StartsWith("File: two.r72|", form.Status())
        End Using
    End Sub

    <Fact>
    Public Sub RefreshShowsFileChangedOnDisk()
        Dim path = TempFile("buffer.r72")
        WriteR72(path, 1, 1, Record(&H6AUI, 0, 0, 0, 0, 0), Record(&H6AUI, 0, 0, 0, 0, 0))
        Using form As New DropForm()
            form.Drop(path)
            ' Rewrites the same path after loading, so the Refresh assertions only pass if the
            ' file is read again from disk.
            WriteR72(path, 2, 0, Record(&H6BUI, 0, 0, 0, &H100000000UL, 9))
            Dim view = CType(form.MainMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "View"), ToolStripMenuItem)
            view.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Refresh").PerformClick()
            Assert.Equal({"0|DONE|100.00%|00:00000000:00000000|00:00000001:00000000|1/1|9|7|3|a@b|1631609344"}, form.Rows())
            Assert.Equal("File: buffer.r72|Magic: 0x00000002|Records: 1|Locked: False|Total Stats Units: 1", form.Status())
        End Using
    End Sub
End Class
