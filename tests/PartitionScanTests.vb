Imports System.Text

Public Class PartitionScanTests

    ' Puts an MBR/EBR partition table (entries of type, start, length) with 55 AA at a block.
    Private Shared Sub Table(img As TestImages, name As String, block As Long, ParamArray entries()() As Long)
        ' MBR and EBR tables share one layout: four 16-byte entries from byte 446, with the type
        ' at +4, the 32-bit start at +8 and the length at +12. The 55 AA signature sits at byte
        ' 510.
        Dim at As Long = block * 512
        img.Poke(name, at + 510, {&H55, &HAA})
        For i As Integer = 0 To entries.Length - 1
            ' CByte and CUInt throw on values that don't fit, so types stay within 255 and starts
            ' and lengths below 2^32.
            img.Poke(name, at + 446 + i * 16 + 4, {CByte(entries(i)(0))})
            img.Poke(name, at + 446 + i * 16 + 8, BitConverter.GetBytes(CUInt(entries(i)(1))))
            img.Poke(name, at + 446 + i * 16 + 12, BitConverter.GetBytes(CUInt(entries(i)(2))))
        Next
    End Sub

    Private Shared Function Sources(path As String) As List(Of DataStream.DataSource)
        Return New List(Of DataStream.DataSource) From {New DataStream.ItemTag(path)}
    End Function

    Private Shared Function KindOf(s As DataStream.DataSource) As DataStream.EntryKind
        ' The entry kind lives in a private field of DataSource, so it is read by reflection. A
        ' renamed field would make GetField return Nothing.
        Return GetType(DataStream.DataSource).GetField("_kind", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s)
    End Function

    ' "start+length label kind" for each span, sorted by start.
    Private Shared Function Show(list As List(Of DataStream.DataSource)) As String()
        ' Sorting by start makes the expected arrays independent of the scan order.
        Return list.Cast(Of LayoutParser.LeafSpan)().OrderBy(Function(p) p.GetStart()).
            Select(Function(p) p.GetStart() & "+" & p.Capacity & " " & p.GetCaption() & " " & KindOf(p).ToString()).ToArray()
    End Function

    Private Shared Function Mbr(path As String, Optional special As List(Of DataStream.DataSource) = Nothing) As String()
        ' Passing an empty list when no special list is given keeps ScanAllPartitions from
        ' receiving Nothing.
        Return Show(ScanModule.ScanAllPartitions(Sources(path), If(special, New List(Of DataStream.DataSource)), False))
    End Function

    Private Shared Function BE(v As Long) As Byte()
        ' Apple partition map fields are big-endian, so the little-endian bytes from BitConverter
        ' are reversed.
        Return BitConverter.GetBytes(CUInt(v)).Reverse().ToArray()
    End Function

    ' One Apple partition map record at a byte offset.
    Private Shared Sub Apple(img As TestImages, name As String, offset As Long, title As String, entry As String, start As Long, count As Long,
                             Optional dataCount As Long = 1, Optional mapCount As Long = 3, Optional sig As String = "PM")
        ' Record layout: signature at 0, map entry count at 4, start block at 8, block count at
        ' 12, title at 16, entry text at 48 and data count at 84.
        img.Poke(name, offset, Encoding.ASCII.GetBytes(sig))
        img.Poke(name, offset + 4, BE(mapCount))
        img.Poke(name, offset + 8, BE(start))
        img.Poke(name, offset + 12, BE(count))
        img.Poke(name, offset + 16, Encoding.ASCII.GetBytes(title))
        img.Poke(name, offset + 48, Encoding.ASCII.GetBytes(entry))
        img.Poke(name, offset + 84, BE(dataCount))
    End Sub

    <Fact>
    Public Sub PrimaryEntriesBecomeLabelledMbrPartitions()
        Using img As New TestImages
            Dim disk As String = img.Write("disk0.img", 4096)
            ' Entries are written out of start order, and Show sorts them. The 0x99 type gets the
            ' generic label with its type byte formatted in.
            Table(img, "disk0.img", 0, {7, 2048, 1024}, {&H83, 100, 63}, {&H99, 3100, 500})
            Dim source As List(Of DataStream.DataSource) = Sources(disk)
            Dim special As New List(Of DataStream.DataSource)
            Dim found As List(Of DataStream.DataSource) = ScanModule.ScanAllPartitions(source, special, False)

            Assert.Equal({"100+63 " & ResourceStrings.GetString(-6195851) & " MbrPartition",
                          "2048+1024 " & ResourceStrings.GetString(-6198954) & " MbrPartition",
                          "3100+500 " & String.Format(ResourceStrings.GetString(-6199260), CByte(&H99)) & " MbrPartition"}, Show(found))
            ' Each found span reads through the very source object it was found on.
            Assert.All(found, Sub(p) Assert.Same(source(0), DirectCast(p, LayoutParser.LeafSpan)._inner))
            ' None of these types counts as special, so the special list stays empty.
            Assert.Empty(special)
        End Using
    End Sub

    <Fact>
    Public Sub ExtendedEntryIsFollowedThroughTheEbrChain()
        Using img As New TestImages
            Dim disk As String = img.Write("disk0.img", 8192)
            ' Logical starts are relative to their own table, links to the first extended table (1000).
            Table(img, "disk0.img", 0, {5, 1000, 7000}, {7, 63, 900})
            Table(img, "disk0.img", 1000, {&H83, 63, 500}, {5, 1000, 1000})
            Table(img, "disk0.img", 2000, {&H83, 63, 500}, {&HF, 3000, 1000})
            Table(img, "disk0.img", 4000, {&H83, 63, 500})
            Dim linux As String = " " & ResourceStrings.GetString(-6195851) & " MbrPartition"
            ' Starts add up as 1000 + 63 = 1063. Link 1000 is relative to the first table at 1000,
            ' reaching 2000 and 2063. Link 3000 reaches 4000 and 4063, so the 0xF link counts like
            ' type 5.
            Assert.Equal({"63+900 " & ResourceStrings.GetString(-6198954) & " MbrPartition",
                          "1063+500" & linux, "2063+500" & linux, "4063+500" & linux}, Mbr(disk))
        End Using
    End Sub

    <Fact>
    Public Sub DynamicEntriesAlsoGoToSpecialEntries()
        Using img As New TestImages
            Dim disk As String = img.Write("disk0.img", 4096)
            Table(img, "disk0.img", 0, {&HFD, 100, 200}, {5, 1000, 2000})
            Table(img, "disk0.img", 1000, {&HFD, 63, 300})
            Dim special As New List(Of DataStream.DataSource)
            Dim label As String = " " & String.Format(ResourceStrings.GetString(-6199260), CByte(&HFD)) & " MbrPartition"
            ' The primary and the logical 0xFD entry each show up once among the found partitions.
            Assert.Equal({"100+200" & label, "1063+300" & label}, Mbr(disk, special))
            ' Their copies in special have an empty caption, hence the double space, and kind
            ' None.
            Assert.Equal({"100+200  None", "1063+300  None"}, Show(special))
        End Using
    End Sub

    <Fact>
    Public Sub InconsistentOrUnsignedTableAddsNothing()
        Using img As New TestImages
            ' Each bad entry rejects the whole table, good entry included. The bad entries are:
            ' type 0 with a start or a length set, a span starting at block 0, and 3000 + 62
            ' overlapping 2048 + 1024.
            Dim bad()() As Long = {New Long() {0, 5, 0}, New Long() {0, 0, 5}, New Long() {7, 0, 100}, New Long() {7, 3000, 62}}
            For i As Integer = 0 To bad.Length - 1
                Dim disk As String = img.Write("bad" & i & ".img", 4096)
                Table(img, "bad" & i & ".img", 0, {7, 2048, 1024}, bad(i))
                Assert.Empty(Mbr(disk))
            Next
            For Each at As Integer In {510, 511}
                Dim disk As String = img.Write("sig" & at & ".img", 4096)
                Table(img, "sig" & at & ".img", 0, {7, 2048, 1024})
                ' Clearing either signature byte is enough for the table to be ignored.
                img.Poke("sig" & at & ".img", at, {0})
                Assert.Empty(Mbr(disk))
            Next
            ' A bad extended table drops only its own entries; one past the end of the disk adds nothing.
            Dim nested As String = img.Write("nested.img", 4096)
            ' The second extended entry at 9000 lies past the 4096-block image.
            Table(img, "nested.img", 0, {7, 63, 900}, {5, 1000, 2000}, {&HF, 9000, 2000})
            ' This table is rejected, so its first entry 1063+500 goes with it, while the primary
            ' 63+900 stays.
            Table(img, "nested.img", 1000, {7, 63, 500}, {7, 600, 62})
            Assert.Equal({"63+900 " & ResourceStrings.GetString(-6198954) & " MbrPartition"}, Mbr(nested))
        End Using
    End Sub

    <Fact>
    Public Sub SelfLinkedExtendedTableStopsAtDepthCap()
        Using img As New TestImages
            Dim disk As String = img.Write("disk0.img", 4096)
            Table(img, "disk0.img", 0, {5, 1000, 3000})
            Table(img, "disk0.img", 1000, {7, 63, 100}, {5, 500, 1000})
            Table(img, "disk0.img", 1500, {7, 63, 100}, {5, 500, 1000})
            ' The table at 1000 links to 1000 + 500 = 1500. The table at 1500 links to 1500 again,
            ' because links count from the first extended table, and each pass adds 1563+100.
            Dim found As String() = Mbr(disk)
            ' The chain ends at 100 partitions: one from 1000 and 99 repeats from 1500.
            Assert.Equal(100, found.Length)
            Assert.StartsWith("1063+100 ", found(0))
            Assert.All(found.Skip(1), Sub(s) Assert.StartsWith("1563+100 ", s))
        End Using
    End Sub

    <Fact>
    Public Sub ApplePartitionMapEntriesAreLabelledFromTitleAndName()
        Using img As New TestImages
            Dim disk As String = img.Write("mac.img", 2000)
            Apple(img, "mac.img", 512, " Mac HD ", "Data", 64, 1000, 1000)
            Apple(img, "mac.img", 768, "Spare", " extra", 1100, 100)
            Dim sep As String = ResourceStrings.GetString(-6205714)
            ' Title and entry text are trimmed and the entry text upper-cased, then joined with
            ' the resource separator.
            Assert.Equal({"64+1000 Mac HD" & sep & "DATA ApplePartition", "1100+100 Spare" & sep & "EXTRA ApplePartition"},
                         Show(ScanModule.ScanFileEntries(Sources(disk))))
        End Using
    End Sub

    <Fact>
    Public Sub ApplePartitionMapSkipsBadRecords()
        Using img As New TestImages
            Dim disk As String = img.Write("mac.img", 2000)
            Apple(img, "mac.img", 512, "T", "KEPT", 1000, 999)          ' ends one block before the capacity
            Apple(img, "mac.img", 768, "T", "FULL", 1000, 1000)         ' reaches the capacity
            Apple(img, "mac.img", 1024, "T", "   ", 10, 100)            ' empty name
            Apple(img, "mac.img", 1280, "T", "SIG", 10, 100, sig:="MP")
            Apple(img, "mac.img", 1536, "T", "MAP", 10, 100, mapCount:=0)
            Apple(img, "mac.img", 1792, "T", "ZERO", 0, 100)
            Apple(img, "mac.img", 2048, "T", "DATA", 10, 100, dataCount:=101)
            Dim found As List(Of DataStream.DataSource) = ScanModule.ScanFileEntries(Sources(disk))
            ' Only the first record survives. 1000 + 1000 reaches the 2000-block capacity, and a
            ' data count of 101 exceeds the block count of 100.
            Assert.Equal({"1000+999 T" & ResourceStrings.GetString(-6205714) & "KEPT ApplePartition"}, Show(found))
        End Using
    End Sub

    <Fact>
    Public Sub BootCodeThatIsNoTextStopsNeitherTheAppleNorTheDynamicDiskScan()
        Using img As New TestImages
            Dim disk As String = img.Write("boot.img", 4096)
            ' 440 bytes running 0 to 255 then 0 to 183, binary boot code ahead of the partition
            ' table.
            Dim code() As Byte = Enumerable.Range(0, 440).Select(Function(i) CByte(i And 255)).ToArray()
            img.Poke("boot.img", 0, code)
            Table(img, "boot.img", 0, {7, 2048, 1024})
            Apple(img, "boot.img", 1024, "T", "DATA", 64, 1000)
            ' A record after it in the same block whose title is no text is rejected whole.
            Apple(img, "boot.img", 1280, "T", "LEFT", 64, 100)
            ' 0xFF as the first title byte makes that record's title no text.
            img.Poke("boot.img", 1280 + 16, {&HFF})
            Assert.Equal({"64+1000 T" & ResourceStrings.GetString(-6205714) & "DATA ApplePartition"}, Show(ScanModule.ScanFileEntries(Sources(disk))))
            ' With no dynamic disk records present, the scan returns empty instead of stopping on
            ' the boot code.
            Assert.Empty(RecordParser.CollectRecords(Sources(disk), Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub GptEntriesWithUnknownTypesGiveNothing()
        ' The known type GUIDs are hidden texts, so every entry is rejected with the stand-in.
        Using img As New TestImages
            Dim disk As String = img.Write("gpt.img", 4096)
            ' A protective 0xEE entry covering the disk, then the EFI PART signature at block 1.
            Table(img, "gpt.img", 0, {&HEE, 1, 4095})
            img.Poke("gpt.img", 512, Encoding.ASCII.GetBytes("EFI PART"))
            ' One GPT entry at block 2: type GUID at 0, first block 2048 at +32, last block 4095
            ' at +40 and the UTF-16 name at +56.
            img.Poke("gpt.img", 1024, New Guid("EBD0A0A2-B9E5-4433-87C0-68B6B72699C7").ToByteArray())
            img.Poke("gpt.img", 1024 + 32, BitConverter.GetBytes(2048L))
            img.Poke("gpt.img", 1024 + 40, BitConverter.GetBytes(4095L))
            img.Poke("gpt.img", 1024 + 56, Encoding.Unicode.GetBytes("Data"))
            Dim special As New List(Of DataStream.DataSource)
            Assert.Empty(ScanModule.ScanEntries(Sources(disk), special))
            Assert.Empty(special)
        End Using
    End Sub

    <Fact>
    Public Sub TagPackingRoundTrips()
        Dim kind As Integer, value As Long
        ' The kind sits from bit 24 up and the value below it: 3 × 16777216 + 10 = 50331658.
        Assert.Equal(50331658, TagPacking.PackTag(3, 10))
        TagPacking.UnpackTag(50331658, kind, value)
        Assert.Equal({3L, 10L}, {CLng(kind), value})
        ' Kind 127 with value 16777215 fills all 31 low bits, giving Integer.MaxValue without
        ' touching the sign bit.
        Assert.Equal(Integer.MaxValue, TagPacking.PackTag(127, 16777215))
        TagPacking.UnpackTag(Integer.MaxValue, kind, value)
        Assert.Equal({127L, 16777215L}, {CLng(kind), value})
    End Sub

End Class
