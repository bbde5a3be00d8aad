Imports LowLevelFormat.SettingsStore

Public Class SmallPartsTests

    ''' <summary>
    ''' A source whose every block holds one Apple partition entry (blocks 16 to 47); reading block
    ''' CancelAt clicks the overlay's Cancel button.
    ''' </summary>
    Friend NotInheritable Class CancellingSource
        Inherits DataStream.DataSource
        ''' <summary>
        ''' Stays at -1 so that no read cancels until a test sets a block number.
        ''' </summary>
        Friend CancelAt As Long = -1
        ''' <summary>
        ''' Counts every TryGetBlock call, so a test can show how many blocks the scan read before
        ''' it stopped.
        ''' </summary>
        Friend Reads As Integer
        ''' <summary>
        ''' One shared block object is handed back for every address, so every block scans as an
        ''' identical entry.
        ''' </summary>
        Private ReadOnly entry As New DataStream.DataBlock

        Sub New()
            ' Copies a 16-byte header into offsets 0 to 15 of the block, then puts an ASCII type
            ' name at offset 16 and an ASCII name at offset 48, so every read returns the same
            ' parsed entry.
            Array.Copy({&H50, &H4D, 0, 0, 0, 0, 0, 1, 0, 0, 0, 16, 0, 0, 0, 32}.Select(Function(v) CByte(v)).ToArray(), entry.Data, 16)
            Text.Encoding.ASCII.GetBytes("Apple_HFS").CopyTo(entry.Data, 16)
            Text.Encoding.ASCII.GetBytes("DISK").CopyTo(entry.Data, 48)
        End Sub

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                Return 100
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef block As DataStream.DataBlock) As Boolean
            Reads += 1
            ' The click happens during the read of block CancelAt, and that read still returns an
            ' entry, so the scan keeps that block and stops before the next read.
            If acc = CancelAt Then OverlayButtons().Single().PerformClick()
            block = entry
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The overlay is the most recently opened form whose exact type is Form; subclasses such as
    ''' frmChooseMgmtField or MainWnd never match.
    ''' </summary>
    Private Shared Function Overlay() As Form
        Return Application.OpenForms.Cast(Of Form)().Last(Function(f) f.GetType() Is GetType(Form))
    End Function

    Private Shared Function OverlayButtons() As IEnumerable(Of Button)
        ' Only buttons placed directly on the overlay count; with a Cancel button this yields
        ' exactly one, which Single() depends on.
        Return Overlay().Controls.OfType(Of Button)()
    End Function

    ''' <summary>
    ''' Seeds the shared user choices so a test can tell whether the dialog overwrote, cleared or
    ''' kept them.
    ''' </summary>
    Private Shared Sub SetChoice(ByVal isSpecial As Boolean, ByVal field As String, ByVal approved As Boolean)
        With LowLevelFormat.Globals.sharedVars.userChoices
            .isSpecialMgmtField = isSpecial
            .specialMgmtField = field
            .isSpecialMgmtFieldApproved = approved
        End With
    End Sub

    Private Shared Sub AssertChoice(ByVal isSpecial As Boolean, ByVal field As String, ByVal approved As Boolean)
        With LowLevelFormat.Globals.sharedVars.userChoices
            Assert.Equal(isSpecial, .isSpecialMgmtField)
            Assert.Equal(field, .specialMgmtField)
            Assert.Equal(approved, .isSpecialMgmtFieldApproved)
        End With
    End Sub

    <Fact>
    Public Sub ChooseMgmtFieldListsTheFieldsAndSaveStoresTheSelectedOne()
        LowLevelFormat.Globals.sharedVars.mgmtEvidenceFields = New List(Of String) From {"Serial", "Owner"}
        ' Approval starts True so the test can show that saving a new field drops the approval
        ' back to False.
        SetChoice(False, "", True)
        Using dialog As New frmChooseMgmtField
            dialog.Show()
            Assert.Equal({"Serial", "Owner"}, dialog.lstFields.Items.Cast(Of String)())
            dialog.lstFields.SelectedIndex = 1
            dialog.btnSave.PerformClick()
            ' Save stores the chosen name with an "attribute_" prefix, marks the field as special
            ' and leaves it unapproved.
            AssertChoice(True, "attribute_Owner", False)
            ' Save hides the dialog rather than disposing it, which is why the same instance can
            ' be shown again below.
            Assert.False(dialog.Visible)

            ' Shown again, the list follows the current fields and the selection is dropped.
            LowLevelFormat.Globals.sharedVars.mgmtEvidenceFields = New List(Of String) From {"Tag"}
            dialog.Show()
            Assert.Equal({"Tag"}, dialog.lstFields.Items.Cast(Of String)())
            Assert.Equal(-1, dialog.lstFields.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseMgmtFieldSaveWithNothingSelectedClearsTheChoiceAndStaysOpen()
        LowLevelFormat.Globals.sharedVars.mgmtEvidenceFields = New List(Of String) From {"Serial", "Owner"}
        ' A non-empty choice is seeded so that the clearing done by Save is visible.
        SetChoice(True, "attribute_Serial", True)
        Using dialog As New frmChooseMgmtField
            dialog.Show()
            dialog.btnSave.PerformClick()
            AssertChoice(False, "", False)
            Assert.True(dialog.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseMgmtFieldCancelAndTheCloseBoxKeepTheChoice()
        LowLevelFormat.Globals.sharedVars.mgmtEvidenceFields = New List(Of String) From {"Serial", "Owner"}
        SetChoice(True, "attribute_Serial", True)
        Using dialog As New frmChooseMgmtField
            dialog.Show()
            dialog.lstFields.SelectedIndex = 1
            ' Cancel ignores the pending selection of "Owner" and only hides the dialog.
            dialog.btnCancel.PerformClick()
            AssertChoice(True, "attribute_Serial", True)
            Assert.False(dialog.Visible)

            dialog.Show()
            dialog.lstFields.SelectedIndex = 1
            ' The close box behaves like Cancel: the form is hidden, not disposed, so the Using
            ' block still owns its disposal.
            dialog.Close()
            AssertChoice(True, "attribute_Serial", True)
            Assert.False(dialog.IsDisposed)
            Assert.False(dialog.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OverlayCancelStopsAScanWithWhatItFoundSoFar()
        Try
            ProgressOverlay.ShowOverlay("Scanning", False, False)
            ' Without the cancel flag the overlay has no buttons at all.
            Assert.Empty(OverlayButtons())

            ProgressOverlay.ShowOverlay("Scanning", True, False)
            Assert.False(ProgressOverlay.IsCancelRequested())
            OverlayButtons().Single().PerformClick()
            Assert.True(ProgressOverlay.IsCancelRequested())
            Dim source As New CancellingSource
            ' Cancel is checked before the first read, so a scan started after the click returns
            ' no entries and reads nothing.
            Assert.Empty(ScanModule.ScanFileEntries(New List(Of DataStream.DataSource) From {source}))
            Assert.Equal(0, source.Reads)

            ' The next overlay starts uncancelled; Cancel while block 2 is read ends the scan
            ' with the entries of blocks 0 to 2.
            ProgressOverlay.ShowOverlay("Scanning", True, False)
            Assert.False(ProgressOverlay.IsCancelRequested())
            source.CancelAt = 2
            ' Reads of blocks 0, 1 and 2 each return an entry, and the click during block 2 stops
            ' the scan before block 3, giving three entries and three reads.
            Assert.Equal(3, ScanModule.ScanFileEntries(New List(Of DataStream.DataSource) From {source}).Count)
            Assert.Equal(3, source.Reads)
        Finally
            ' A new overlay clears the cancel request, so later scans in this process run again.
            ProgressOverlay.ShowOverlay(String.Empty, False, False)
            ' The list is copied first because disposing a form removes it from
            ' Application.OpenForms while the loop would still be enumerating it.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.GetType() Is GetType(Form)).ToList()
                f.Dispose()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub RemoveListItemsCataloguesTheImageItemsAndEmptiesTheList()
        Using images As New TestImages
            Dim first As New DataStream.ItemTag(images.Write("a.img", 4))
            Dim second As New DataStream.ItemTag(images.Write("b.img", 4))
            ' The catalog already holds a MissingNode, but after the call it holds only the two
            ' image tags, in list order.
            EntryCatalog.Entries.Add(New DataStream.MissingNode)
            Dim view As New ListView
            view.Items.Add(New ListViewItem("a") With {.Tag = first})
            ' Items tagged with a MissingNode and items with no tag are removed from the view but
            ' not catalogued.
            view.Items.Add(New ListViewItem("missing") With {.Tag = New DataStream.MissingNode})
            view.Items.Add(New ListViewItem("plain"))
            view.Items.Add(New ListViewItem("b") With {.Tag = second})

            EntryCatalog.RemoveListItems(view)

            Assert.Equal(New DataStream.DataSource() {first, second}, EntryCatalog.Entries)
            Assert.Equal(0, view.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSurviveSaveAllAndAFreshInitializePerScope()
        ' One file lies under the per-user folder and one under the machine-wide folder, sharing
        ' the same resource-given name; both are deleted afterwards so that no run sees another
        ' run's files.
        Dim files As String() = {
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + ResourceStrings.GetString(-6207598),
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + ResourceStrings.GetString(-6207598)}
        Try
            SettingsStore.Initialize()
            SetValue("Mode", StoreScope.User, "fast")
            ' Keys ignore case, and the two scopes keep separate values under the same key.
            SetValue("MODE", StoreScope.Machine, 7)
            Assert.Equal("fast", GetValue("mode", StoreScope.User))
            Assert.Equal(7, GetValue("Mode", StoreScope.Machine))
            SaveAll()
            ' This change is never saved, so the Initialize below must drop it by reloading from
            ' the files.
            SetValue("mode", StoreScope.User, "unsaved")

            SettingsStore.Initialize()
            Assert.Equal("fast", GetValue("Mode", StoreScope.User))
            Assert.Equal(7, GetValue("Mode", StoreScope.Machine))
            Assert.Null(GetValue("other", StoreScope.User))

            ' A file holding a type other than the list and its plain values is not read at all.
            SetValue("Mode", StoreScope.Machine, New Version(1, 2))
            SaveAll()
            SettingsStore.Initialize()
            ' The machine file is rejected as a whole while the user file still loads.
            Assert.Null(GetValue("Mode", StoreScope.Machine))
            Assert.Equal("fast", GetValue("Mode", StoreScope.User))
        Finally
            For Each file As String In files
                IO.File.Delete(file)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Sequential layout with Pack 1 makes Pair exactly two little-endian Int32 fields in eight
    ''' bytes, read into the existing object.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Private NotInheritable Class Pair
        Friend First As Integer
        Friend Second As Integer
    End Class

    <Fact>
    Public Sub ReadStructureFromStreamSaysWhetherTheWholeStructureWasRead()
        Dim target As New Pair
        ' Ten bytes: the first read takes eight (First = 1, Second = 2), leaving only two, which
        ' is too few for a second Pair.
        Using stream As New MemoryStream(New Byte() {1, 0, 0, 0, 2, 0, 0, 0, 3, 0})
            Assert.True(InteropUtilities.ReadStructureFromStream(stream, target))
            Assert.Equal(2, target.Second)
            Assert.False(InteropUtilities.ReadStructureFromStream(stream, target))
        End Using
    End Sub

    <Fact>
    Public Sub SortedCollectionSetItemReplacesTheItemInOrder()
        Dim items As New InteropUtilities.SortedCollection(Of Integer)
        For Each item As Integer In {30, 10, 20}
            items.Add(item)
        Next
        ' Index 0 holds the smallest item, 10; replacing it with 25 re-sorts the collection from
        ' 10, 20, 30 to 20, 25, 30.
        items.SetItem(0, 25)
        Dim copy(items.Count() - 1) As Integer
        items.CopyTo(copy, 0)
        Assert.Equal({20, 25, 30}, copy)
    End Sub

    <Fact>
    Public Sub CacheKeepsOwnersApartAndKeepsTheFirstBlockOfAPage()
        ' Two distinct nodes serve as cache owners, so the same page number can be cached
        ' separately for each.
        Dim a As New DataStream.MissingNode, b As New DataStream.MissingNode
        Dim first As New DataStream.DataBlock, second As New DataStream.DataBlock, got As DataStream.DataBlock = Nothing
        ' The cache is shared process-wide, so each test clears it before and after use.
        MemoryCache.Clear()
        Try
            MemoryCache.Add(a, 5, first)
            ' A second add for an existing owner and page is ignored; the first block stays.
            MemoryCache.Add(a, 5, second)
            Assert.True(MemoryCache.TryGet(a, 5, got))
            Assert.Same(first, got)
            Assert.True(MemoryCache.Contains(a, 5))
            Assert.False(MemoryCache.Contains(a, 6))
            Assert.False(MemoryCache.TryGet(a, 6, got))
            ' A miss hands back the shared empty block rather than Nothing.
            Assert.Same(DataStream.EmptyBlock, got)
            Assert.False(MemoryCache.Contains(b, 5))
            Assert.False(MemoryCache.TryGet(b, 5, got))
            Assert.Same(DataStream.EmptyBlock, got)

            MemoryCache.Add(b, 5, second)
            Assert.True(MemoryCache.TryGet(b, 5, got))
            Assert.Same(second, got)
            Assert.True(MemoryCache.TryGet(a, 5, got))
            Assert.Same(first, got)
        Finally
            MemoryCache.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub CacheOverItsEntryLimitDropsTheOldest41OnTheNextAdd()
        Dim a As New DataStream.MissingNode, b As New DataStream.MissingNode
        Dim block As New DataStream.DataBlock
        MemoryCache.Clear()
        Try
            ' 1 + 131072 entries: one more than the limit, and nothing purged yet.
            MemoryCache.Add(b, 0, block)
            For page As Long = 0 To 131071
                MemoryCache.Add(a, page, block)
            Next
            Assert.True(MemoryCache.Contains(b, 0))
            Assert.True(MemoryCache.Contains(a, 0))

            ' The 131,074th add purges 41 entries: b's page 0 plus a's pages 0 to 39, so page 40
            ' is the oldest one left.
            MemoryCache.Add(a, 131072, block)
            Assert.False(MemoryCache.Contains(b, 0))
            Assert.False(MemoryCache.Contains(a, 39))
            Assert.True(MemoryCache.Contains(a, 40))
            Assert.True(MemoryCache.Contains(a, 131072))

            ' Back under the limit: no further purge, and the emptied owner caches again.
            MemoryCache.Add(b, 0, block)
            Assert.True(MemoryCache.Contains(a, 40))
            Assert.True(MemoryCache.Contains(b, 0))
        Finally
            MemoryCache.Clear()
        End Try
    End Sub

End Class
