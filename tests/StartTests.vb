<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub MainWindowListsEveryDiskAndMarksTheEmptyOne()
        Using images As New TestImages
            ' 4096 blocks with a single primary entry of type 7 starting at block 2048, 2048
            ' blocks long.
            images.WriteMbrDisk("disk0.img", 4096, {7, 2048, 2048})
            ' A zero-block image is listed but flagged as not ready.
            Dim empty As String = images.Write("disk1.img", 0)
            EntryCatalog.Entries.Clear()

            Using window As New MainWnd
                window.Show()
                Dim listed As String() = window.ComboDisks.Items.Cast(Of String)().ToArray()
                ' The list starts with a blank item, so nothing is selected and Start stays
                ' disabled.
                Assert.Equal({"", Path.Combine(images.Folder, "disk0.img"), empty & " (not ready or not a disk)"}, listed)
                Assert.False(window.BtnStart.Enabled)
                window.ComboDisks.SelectedIndex = 1
                Assert.True(window.BtnStart.Enabled)
                Assert.Equal("Please click on button to start formatting", window.LabelStatus.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SecondCopyDoesNotStartWhileTheFirstHoldsTheLock()
        ' Another holder of the named mutex is enough to make the guard refuse, even though this
        ' handle was created without owning it.
        Using first As New Threading.Mutex(False, "LowLevelFormat")
            InteropUtilities.Initialized = False
            Assert.False(SingleInstanceGuard.AcquireInstanceLock())
            ' A refused lock returns before initialization, so Initialized stays False.
            Assert.False(InteropUtilities.Initialized)
        End Using
    End Sub

End Class
