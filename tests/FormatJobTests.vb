''' <summary>
''' The Format, Stop and Help jobs through MainWnd's own buttons. A timer answers the modal
''' dialogs that the buttons open.
''' </summary>
Public Class FormatJobTests

    ''' <summary>
    ''' Titles of the modal boxes that Answer closed, in order.
    ''' </summary>
    Private captions As New List(Of String)
    ''' <summary>
    ''' Each entry is a volume's letter and the text of its third column, e.g. "C: FAT16".
    ''' </summary>
    Private volumes As New List(Of String)
    ''' <summary>
    ''' Chooses Ok or Cancel in the warning dialog.
    ''' </summary>
    Private confirm As Boolean

    ''' <summary>
    ''' Answers the warning dialog (Ok or Cancel) and closes every message box, keeping captions.
    ''' </summary>
    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        ' Copied to an array because closing a form changes OpenForms while it is being
        ' enumerated.
        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Not open.Visible Then Continue For
            Dim warning As WarningForm = TryCast(open, WarningForm)
            If warning IsNot Nothing Then
                volumes.AddRange(warning.GetListViewVolumes.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " " & i.SubItems(2).Text))
                If confirm Then warning.BtnOk.PerformClick() Else warning.BtnCancel.PerformClick()
            ElseIf open.Modal AndAlso Not TypeOf open Is MainWnd Then
                captions.Add(open.Text)
                open.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pumps messages so the timer can answer dialogs and the window can take in progress; gives up
    ''' after 60 seconds and returns the last check.
    ''' </summary>
    Private Function PumpUntil(ByVal done As Func(Of Boolean)) As Boolean
        Dim limit As DateTime = Now.AddSeconds(60)
        Do Until done() OrElse Now > limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return done()
    End Function

    ''' <summary>
    ''' The device keeps the disk locked after a format, so its files are closed first.
    ''' </summary>
    Private Function ReadImage(ByVal disk As String) As Byte()
        DataStream.Close()
        Return File.ReadAllBytes(disk)
    End Function

    Private Function MakeDisk(ByVal images As TestImages, ByVal blocks As Integer) As String
        ' A type 6 entry at block 64 of 128 blocks and a type 7 entry at block 192 of 256 blocks.
        ' FAT16 at offset 54 and NTFS at offset 3 make the warning list them as FAT16 and NTFS,
        ' and the byte at block 1000 shows whether the disk was written.
        images.WriteMbrDisk("disk0.img", blocks, {6, 64, 128}, {7, 192, 256})
        images.Poke("disk0.img", 64 * 512 + 54, Text.Encoding.ASCII.GetBytes("FAT16"))
        images.Poke("disk0.img", 192 * 512 + 3, Text.Encoding.ASCII.GetBytes("NTFS"))
        images.Poke("disk0.img", 1000 * 512, {1, 2, 3})
        Dim disk As String = Path.Combine(images.Folder, "disk0.img")
        Dim data() As Byte = File.ReadAllBytes(disk)
        File.WriteAllBytes(Path.Combine(images.Folder, "C.img"), data.Skip(64 * 512).Take(128 * 512).ToArray())
        File.WriteAllBytes(Path.Combine(images.Folder, "D.img"), data.Skip(192 * 512).Take(256 * 512).ToArray())
        ' E.img lies on no partition of disk0, so the warning does not list it.
        images.Write("E.img", 128, 7)
        Return disk
    End Function

    <Fact>
    Public Sub FormatAsksThenZeroesTheChosenDisk()
        Using images As New TestImages, timer As New Timer With {.Interval = 50}
            Dim disk As String = MakeDisk(images, 2048)
            AddHandler timer.Tick, AddressOf Answer
            timer.Start()
            Using window As New MainWnd
                window.Show()
                window.ComboDisks.SelectedIndex = 1

                ' Cancel in the warning dialog stops there.
                window.BtnStart.PerformClick()
                Assert.Equal({"C: FAT16", "D: NTFS"}, volumes)
                Assert.True(SurfaceScanner.IsScanFinished())
                ' The marker at block 1000 is untouched after Cancel.
                Assert.Equal(1, ReadImage(disk)(1000 * 512))

                confirm = True
                window.BtnStart.PerformClick()
                Assert.True(PumpUntil(Function() captions.Contains("Yeah !")))
                Assert.True(ReadImage(disk).All(Function(b) b = 0))
                ' A disk of fewer than 10000 blocks gets one cell a block.
                Assert.Equal(2048, SurfaceScanner._cells.Length)
                Assert.True(SurfaceScanner._cells.All(Function(c) c = SurfaceScanner.CellState.Verified))
                ' 2048 blocks * 512 = 1048576 bytes, shown as 1024 KiB.
                Assert.Equal("Done: 1024 KiB, 0 bad cells", window.LabelStatus.Text)
                Assert.True(window.BtnStart.Enabled)
                Assert.False(window.BtnStop.Enabled)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheFormat()
        Using images As New TestImages, timer As New Timer With {.Interval = 50}
            ' 40000 blocks give 10000 cells of 4 blocks, far too many to finish before Close.
            Dim disk As String = MakeDisk(images, 40000)
            images.Poke("disk0.img", 40000L * 512 - 1, {9})
            confirm = True
            AddHandler timer.Tick, AddressOf Answer
            timer.Start()
            Dim window As New MainWnd
            window.Show()
            window.ComboDisks.SelectedIndex = 1
            window.BtnStart.PerformClick()
            Assert.True(window.BtnStop.Enabled)
            window.Close()

            Assert.True(SurfaceScanner.IsScanFinished())
            Assert.Contains("Cancel", captions)
            Dim data() As Byte = ReadImage(disk)
            ' The first byte is zero and the last still 9: the pass ran and stopped before the end
            ' of the disk.
            Assert.Equal(0, data(0))
            Assert.Equal(9, data(data.Length - 1))
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensTheLinkOrSaysItFailed()
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, AddressOf Answer
            timer.Start()
            Using window As New MainWnd
                ' An unknown scheme cannot be opened, so the only box shown is the failure
                ' message.
                InteropUtilities.OpenLink(window, "no-such-viewer:" & Guid.NewGuid().ToString())
                Assert.Equal({ResourceStrings.GetString(-6208448)}, captions)
            End Using
        End Using
    End Sub

End Class
