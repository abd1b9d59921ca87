' Shows the records of a .r72 buffer file in a list view, one row per record, and opens a detail
' box when a row is double-clicked. A file arrives by drag and drop, the Open menu or Refresh, and
' each route ends in LoadBufferFile. That method parses the file with DnetcBufferFile.Load, keeps
' the result in CurrentBufferFile and the path in CurrentFilePath, and rebuilds the rows. Row
' positions match record indices, so a double-click reads its record straight from
' CurrentBufferFile.
Imports System.IO
Imports System.Windows.Forms

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Holds the most recently parsed file and is replaced by UpdateFileInfo; the double-click
    ''' handler pairs rows with its records by index.
    ''' </summary>
    Private CurrentBufferFile As DnetcBufferFile

    Public Sub New()
        InitializeComponent()

        ' Initialize columns
        With LstRecords.Columns
            .Clear()
            .Add("#", 40, HorizontalAlignment.Center)
            .Add("Status", 70, HorizontalAlignment.Center)
            .Add("Progress", 70, HorizontalAlignment.Center)
            .Add("Start Address", 160, HorizontalAlignment.Center)
            .Add("Current Position", 160, HorizontalAlignment.Center)
            .Add("Done/Total", 70, HorizontalAlignment.Center)
            .Add("Subspace", 50, HorizontalAlignment.Center)
            .Add("Completion", 50, HorizontalAlignment.Center)
            .Add("Core", 50, HorizontalAlignment.Center)
            .Add("Email", 200, HorizontalAlignment.Center)
            .Add("", 50, HorizontalAlignment.Center)
        End With

        ' Add double-click handler
        AddHandler LstRecords.DoubleClick, AddressOf LstRecords_DoubleClick

        UpdateStatus("Ready - Drag and drop a buffer file to parse")
    End Sub


    ''' <summary>
    ''' Blanks the four detail labels so nothing from an earlier file sits beside a new message;
    ''' DoEvents repaints the labels before any long work that follows.
    ''' </summary>
    Private Sub UpdateStatus(ByVal message As String)
        StatusLabel.Text = message
        MagicLabel.Text = ""
        RecordCountLabel.Text = ""
        LockedLabel.Text = ""
        StatsUnitsLabel.Text = ""
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' With Nothing, only the file name is kept and the detail labels are cleared; either way
    ''' CurrentBufferFile is replaced.
    ''' </summary>
    Private Sub UpdateFileInfo(ByVal filePath As String, ByVal bufferFile As DnetcBufferFile)
        CurrentBufferFile = bufferFile
        If bufferFile IsNot Nothing Then
            StatusLabel.Text = "File: " & Path.GetFileName(filePath)
            MagicLabel.Text = "Magic: 0x" & bufferFile.Magic.ToString("X8")
            RecordCountLabel.Text = "Records: " & bufferFile.RecordCount
            LockedLabel.Text = "Locked: " & bufferFile.IsLocked
            StatsUnitsLabel.Text = "Total Stats Units: " & bufferFile.StatsUnitsCount
        Else
            StatusLabel.Text = "File: " & Path.GetFileName(filePath)
            MagicLabel.Text = ""
            RecordCountLabel.Text = ""
            LockedLabel.Text = ""
            StatsUnitsLabel.Text = ""
        End If
    End Sub

    Private Sub LoadBufferFile(ByVal filePath As String)
        Try
            UpdateStatus("Loading: " & Path.GetFileName(filePath))
            Application.DoEvents()

            ' If Load throws, control jumps to the Catch before UpdateFileInfo, so the previous
            ' file, path and rows stay in place and only the status changes.
            Dim bufferFile = DnetcBufferFile.Load(filePath)
            UpdateFileInfo(filePath, bufferFile)
            ' Set only after a successful parse, so Refresh reloads the last file that loaded.
            CurrentFilePath = filePath

            ' Clear and populate the list view
            LstRecords.Items.Clear()

            For i = 0 To bufferFile.Records.Count - 1
                Dim rec = bufferFile.Records(i)
                ' The first column holds the zero-based record index, the same index the
                ' double-click handler uses to find the record again.
                Dim item As New ListViewItem() With {.Text = i.ToString()}
                With item.SubItems
                    ' Done is checked first, so a record that reports both done and work shows
                    ' DONE.
                    .Add(If(rec.IsDone, "DONE", If(rec.IsWork, "NEW", "UNKNOWN")))
                    .Add(rec.PercentComplete.ToString("F2") & "%")
                    .Add(rec.KeyString)
                    .Add(rec.CurrentPosition)
                    .Add(rec.StatsUnitsDone & "/" & rec.StatsUnits)
                    .Add(rec.RandomSubspaceId.ToString())
                    .Add(rec.CompletionValue)
                    .Add(rec.CoreId.ToString())
                    .Add(rec.Email)
                    .Add(rec.Word10Value)
                End With

                ' Color code based on status
                If rec.IsDone Then
                    item.BackColor = Color.LightGreen
                ElseIf rec.IsWork Then
                    If rec.PercentComplete = 0 Then
                        item.BackColor = Color.LightYellow
                    Else
                        item.BackColor = Color.LightSalmon
                    End If
                End If

                LstRecords.Items.Add(item)
            Next

        Catch ex As Exception
            UpdateStatus("Error: " & ex.Message)
            MessageBox.Show("Error loading file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overrides Sub OnDragEnter(e As DragEventArgs)
        MyBase.OnDragEnter(e)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Protected Overrides Sub OnDragDrop(e As DragEventArgs)
        MyBase.OnDragDrop(e)
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If files IsNot Nothing AndAlso files.Length > 0 Then
            ' Only process the first dropped file, and only if it's an R72 file
            If files(0).ToLower().LastIndexOf(".r72") = files(0).Length - 4 Then
                LoadBufferFile(files(0))
            End If
        End If
    End Sub

    Private Sub LstRecords_DoubleClick(sender As Object, e As EventArgs)
        If LstRecords.SelectedItems.Count > 0 Then
            Dim index As Integer = LstRecords.SelectedItems(0).Index
            ' Guards against a stale selection or a list that doesn't match CurrentBufferFile,
            ' including the case where no file has loaded yet.
            If CurrentBufferFile IsNot Nothing AndAlso index >= 0 AndAlso index < CurrentBufferFile.Records.Count Then
                ShowRecordDetails(CurrentBufferFile.Records(index))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a report grouped by topic, printing the server values and checksums in hexadecimal,
    ''' with X8 padding the checksums and seed to eight digits.
    ''' </summary>
    Private Shared Sub ShowRecordDetails(ByVal rec As DnetcBufferRecord)
        Dim info As New System.Text.StringBuilder()
        info.AppendLine("=== Record Details ===")
        info.AppendLine()

        info.AppendLine("Status:")
        info.AppendLine("  TypeCode: " & rec.PacketType)
        info.AppendLine("  IsDone: " & rec.IsDone)
        info.AppendLine("  IsNew: " & rec.IsWork)
        info.AppendLine("  ChecksumValid: " & rec.ChecksumValid)
        info.AppendLine()

        info.AppendLine("Address:")
        info.AppendLine("  StartAddress: " & rec.KeyString)
        info.AppendLine("  CurrentPosition: " & rec.CurrentPosition)
        info.AppendLine()

        info.AppendLine("Progress:")
        info.AppendLine("  PercentComplete: " & rec.PercentComplete & "%")
        info.AppendLine("  CompletedRange: " & rec.CompletedRange & " keys")
        info.AppendLine("  TotalRange: " & rec.TotalRange & " keys")
        info.AppendLine()

        info.AppendLine("Stats:")
        info.AppendLine("  StatsUnitsDone: " & rec.StatsUnitsDone)
        info.AppendLine("  StatsUnitsInPacket: " & rec.StatsUnits)
        info.AppendLine()

        info.AppendLine("Server Data:")
        info.AppendLine("  RandomSubspaceId: 0x" & rec.RandomSubspaceId.ToString("X"))
        info.AppendLine("  CompletionValue: 0x" & rec.CompletionValue.ToString("X"))
        info.AppendLine("  Word10: 0x" & rec.Word10Value.ToString("X"))
        info.AppendLine()

        info.AppendLine("Identity:")
        info.AppendLine("  CoreId: " & rec.CoreId)
        info.AppendLine("  Email: '" & rec.Email & "'")
        info.AppendLine()

        info.AppendLine("Checksum:")
        info.AppendLine("  Stored: 0x" & rec.StoredChecksum.ToString("X8"))
        info.AppendLine("  Computed: 0x" & rec.ComputedChecksum.ToString("X8"))
        info.AppendLine("  ScrambleSeed: 0x" & rec.ScrambleSeed.ToString("X8"))

        MessageBox.Show(info.ToString(), "Record Details", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub OpenMenuItem_Click(sender As Object, e As EventArgs) Handles OpenItem.Click
        ' The filter offers only .r72 files, the same extension the drop handler requires.
        Dim openDialog As New OpenFileDialog() With {
            .Title = "Open Buffer File",
            .Filter = "Buffer Files|*.r72",
            .Multiselect = False
        }
        If openDialog.ShowDialog(Me) = DialogResult.OK Then
            LoadBufferFile(openDialog.FileName)
        End If
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As EventArgs) Handles ExitItem.Click
        Me.Close()
    End Sub

    Private CurrentFilePath As String
    ''' <summary>
    ''' Reloads the last successfully loaded path from disk; does nothing before any load or if that
    ''' file no longer exists.
    ''' </summary>
    Private Sub RefreshMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshItem.Click
        If CurrentFilePath IsNot Nothing AndAlso System.IO.File.Exists(CurrentFilePath) Then
            LoadBufferFile(CurrentFilePath)
        End If
    End Sub

End Class
