Imports LowLevelFormat.LayoutParser

Public Class RaidAndDynamicDiskTests

    ''' <summary>
    ''' Two disk GUIDs in text form. The dynamic disk records and PRIVHEAD refer to them by these
    ''' same 36 characters.
    ''' </summary>
    Private Const G0 As String = "11111111-2222-3333-4444-555555555555"
    Private Const G1 As String = "66666666-2222-3333-4444-555555555555"

    ' count blocks, the first four bytes of block b holding tag + b.
    Private Shared Function Blocks(count%, tag%) As Byte()
        ' 512 bytes per block, and only the first four bytes of each block are set.
        Dim buf(count * 512 - 1) As Byte
        For b = 0 To count - 1
            ' BitConverter writes the tag in the same byte order that Rd's ToInt32 reads it back
            ' in.
            Put(buf, b * 512, tag + b)
        Next
        Return buf
    End Function

    Private Shared Sub Put(buf As Byte(), offset%, value%)
        BitConverter.GetBytes(value).CopyTo(buf, offset)
    End Sub

    ' The tag of block acc, or -1 when the read fails.
    Private Shared Function Rd(src As DataStream.DataSource, acc As Long) As Integer
        Dim b As DataStream.DataBlock = DataStream.EmptyBlock
        ' A failed read gives -1, which no tag in these tests equals.
        Return If(src.TryGetBlock(acc, b), BitConverter.ToInt32(b.Data, 0), -1)
    End Function

    ' Type, child count, capacity, then pairs of (block, expected tag).
    Private Shared Sub Check(src As DataStream.DataSource, type As Type, children%, capacity%, ParamArray reads%())
        Assert.IsType(type, src)
        ' The child count needs a TreeNode, and the cast throws for any other source.
        Assert.Equal(children, DirectCast(src, TreeNode)._children.Count)
        Assert.Equal(CLng(capacity), src.Capacity)
        For i = 0 To reads.Length - 1 Step 2
            Assert.Equal(reads(i + 1), Rd(src, reads(i)))
        Next
    End Sub

    ' An md member named "a", "b", "c" (tags 1000, 2000, 3000). Version 1: superblock at block 8,
    ' data_offset 16, 32 data blocks, dev_number 7 - index whose role is index (or role).
    ' Version 0.90: 16 KiB of data from block 0, superblock at block 32.
    Private Shared Function Md(img As TestImages, name$, v1 As Boolean, level%, layout%, chunk%, disks%, index%, Optional role% = -1) As DataStream.DataSource
        ' Name "a" gives tag 1000 since AscW("a") is 97. Version 1 images have 48 blocks and
        ' version 0.90 images 40.
        Dim buf As Byte() = Blocks(If(v1, 48, 40), 1000 * (AscW(name) - 96))
        ' Superblock byte offset: block 8 for version 1, block 32 for 0.90.
        Dim h As Integer = If(v1, 8, 32) * 512
        ' Pairs of (offset, value) relative to the superblock. In version 1 the role table entry
        ' at 256 + 2 × dev_number gets the role, so a member's role can differ from its index.
        Dim fields As Integer() = If(v1,
            {4, 1, 72, level, 76, layout, 80, 32, 88, chunk, 92, disks, 128, 16, 136, 32, 144, 8, 160, 7 - index, 220, 128, 256 + 2 * (7 - index), If(role < 0, index, role)},
            {8, 90, 20, 1, 28, level, 32, 16, 36, disks, 40, disks, 256, layout, 260, chunk, 3980, index})
        ' Every superblock begins with the md magic number.
        Put(buf, h, &HA92B4EFC)
        For i = 0 To fields.Length - 1 Step 2
            Put(buf, h + fields(i), fields(i + 1))
        Next
        Dim file As String = Path.Combine(img.Folder, name & ".img")
        IO.File.WriteAllBytes(file, buf)
        Return New DataStream.ItemTag(file)
    End Function

    Private Shared Function Scan(ParamArray members() As DataStream.DataSource) As List(Of DataStream.DataSource)
        ' No extra sources are passed, and the third argument is Nothing.
        Return DiskImageScanner.ScanDiscImage(members.ToList(), New List(Of DataStream.DataSource), Nothing)
    End Function

    <Fact>
    Public Sub Raid0StripesItsMembersInRoleOrder()
        Using img As New TestImages
            Dim b = Md(img, "b", True, 0, 0, 4, 2, 1)
            Dim a = Md(img, "a", True, 0, 0, 4, 2, 0)
            ' b comes first, and a only among the extra sources.
            Dim found = DiskImageScanner.ScanDiscImage(New List(Of DataStream.DataSource) From {b}, New List(Of DataStream.DataSource) From {a}, Nothing)
            ' Chunk of 4 blocks, data offset 16. acc 0 is a's block 16, acc 5 is chunk 1 on b at
            ' 16 + 1, and acc 9 is chunk 2 back on a at 16 + 4 + 1. Capacity is 2 × 32.
            Check(Assert.Single(found), GetType(StrideSet), 2, 64, 0, 1016, 5, 2017, 9, 1021)
        End Using
    End Sub

    <Fact>
    Public Sub Raid1LeavesOutTheSpareAndReadsTheFirstMember()
        Using img As New TestImages
            ' c has role 0xFFFF and is left out. The set reads from a (index 0), so acc 3 is a's
            ' block 16 + 3.
            Dim found = Scan(Md(img, "c", True, 1, 0, 0, 2, 2, &HFFFF), Md(img, "b", True, 1, 0, 0, 2, 1), Md(img, "a", True, 1, 0, 0, 2, 0))
            Check(Assert.Single(found), GetType(FallbackSet), 2, 32, 3, 1019)
        End Using
    End Sub

    <Fact>
    Public Sub Raid5RebuildsTheMissingMemberFromTheOthers()
        Using img As New TestImages
            ' Version 0.90, left-symmetric, 2048-byte chunks, member 2 of 3 missing.
            Dim found = Scan(Md(img, "a", False, 5, 2, 2048, 3, 0), Md(img, "b", False, 5, 2, 2048, 3, 1))
            ' A 2048-byte chunk is 4 blocks, with data from block 0. acc 5 is chunk 1 on b, giving
            ' 2001. acc 9 is chunk 2 in row 1, whose data lies on the missing member, so it is a
            ' XOR b at block 5.
            Check(Assert.Single(found), GetType(MirroredSet), 3, 64, 0, 1000, 5, 2001, 9, 1005 Xor 2005)
            ' The missing member still gets a child span, reading through NullSource.
            Assert.Same(DataStream.NullSource, DirectCast(DirectCast(found(0), TreeNode)._children(2), LeafSpan)._inner)
        End Using
    End Sub

    <Fact>
    Public Sub LinearArrayPutsItsMembersEndToEnd()
        Using img As New TestImages
            ' Level -1 stacks members by index regardless of argument order. acc 31 is a's last
            ' block and acc 33 is b's block 1.
            Dim found = Scan(Md(img, "b", False, -1, 0, 0, 2, 1), Md(img, "a", False, -1, 0, 0, 2, 0))
            Check(Assert.Single(found), GetType(SeriesNode), 2, 64, 31, 1031, 33, 2001)
        End Using
    End Sub

    <Fact>
    Public Sub DisagreeingMembersOrAMissingStripeMemberGiveNoArray()
        Using img As New TestImages
            ' The two members disagree on the number of disks, 2 against 3.
            Assert.Empty(Scan(Md(img, "a", True, 0, 0, 4, 2, 0), Md(img, "b", True, 0, 0, 4, 3, 1)))
            ' A lone member of a two-disk RAID0 forms no array.
            Assert.Empty(Scan(Md(img, "c", True, 0, 0, 4, 2, 1)))
        End Using
    End Sub

    ' The VBLK records of one object (kind, id, name of nameLen bytes, then rest), split over as
    ' many 128-byte records as its payload needs; the group number is the id.
    Private Shared Function Vblk(kind%, id%, rest As IEnumerable(Of Integer), Optional seq% = 1, Optional nameLen% = 0) As Byte()
        ' The body holds the header fields, nameLen zero bytes for the name, then the
        ' record-specific rest. Each value is stored into a Byte array, so it must stay within 0
        ' to 255.
        Dim body = {0, 0, 0, kind, 0, 0, 0, 0, 1, id, nameLen}.Concat(Z(nameLen)).Concat(rest).ToArray()
        ' 112 payload bytes per 128-byte record, rounded up: a 147-byte body needs 2 records.
        Dim n = (body.Length + 111) \ 112
        Dim recs(n * 128 - 1) As Byte
        For r = 0 To n - 1
            Text.Encoding.ASCII.GetBytes("VBLK").CopyTo(recs, r * 128)
            ' Each record carries the sequence at byte 7, the id at 11, its own index at 13 and
            ' the record count at 15.
            recs(r * 128 + 7) = seq : recs(r * 128 + 11) = id : recs(r * 128 + 13) = r : recs(r * 128 + 15) = n
        Next
        For i = 0 To body.Length - 1
            ' Body byte i goes to record i \ 112 at payload offset 16 + i Mod 112.
            recs((i \ 112) * 128 + 16 + i Mod 112) = body(i)
        Next
        Return recs
    End Function

    Private Shared Function Z(n%) As Integer()
        Return New Integer(n - 1) {}
    End Function

    Private Shared Function Vol(id%) As Byte()
        Return Vblk(81, id, Z(0))
    End Function

    Private Shared Function Comp(id%, kind%, count%, vol%, Optional stripe% = 0) As Byte()
        ' In the test below, component kind 2 becomes a SeriesNode, 1 a StrideSet and 3 a
        ' MirroredSet. Stripe sets the stripe size.
        Return Vblk(50, id, {0, kind}.Concat(Z(4)).Concat({1, count}).Concat(Z(16)).Concat({1, vol, 0, 1, stripe, 1, count}))
    End Function

    ' A partition: disk start, volume offset, length, parent component, disk id, column.
    Private Shared Function Part(id%, comp%, disk%, start%, off%, len%, Optional rank% = 0, Optional seq% = 1, Optional nameLen% = 0) As Byte()
        ' start is split into a high and a low byte so both fit in a byte; the other values must
        ' stay below 256.
        Return Vblk(51, id, Z(18).Concat({start \ 256, start Mod 256}).Concat(Z(7)).Concat({off, 1, len, 1, comp, 1, disk, 1, rank}), seq, nameLen)
    End Function

    Private Shared Function Dsk(id%, guid$) As Byte()
        ' The GUID text is prefixed by its length, 36.
        Return Vblk(52, id, {36}.Concat(guid.Select(Function(c) AscW(c))))
    End Function

    ' A dynamic disk of tagged blocks with PRIVHEAD at block 6 and the records in its last 24 blocks.
    Private Shared Function DynDisk(img As TestImages, name$, size%, tag%, guid$, start%, ParamArray records()() As Byte) As DataStream.DataSource
        Dim buf = Blocks(size, tag)
        ' Block 6 (byte 3072) holds PRIVHEAD, the disk GUID at +48 and the data start as two
        ' big-endian bytes at +289.
        Text.Encoding.ASCII.GetBytes("PRIVHEAD").CopyTo(buf, 3072)
        Text.Encoding.ASCII.GetBytes(guid).CopyTo(buf, 3072 + 48)
        buf(3072 + 289) = start \ 256 : buf(3072 + 290) = start Mod 256
        ' All records go back to back into the last 24 blocks, so together they must fit in 24 ×
        ' 512 bytes.
        records.SelectMany(Function(r) r).ToArray().CopyTo(buf, (size - 24) * 512)
        Dim file As String = Path.Combine(img.Folder, name)
        IO.File.WriteAllBytes(file, buf)
        Return New DataStream.ItemTag(file)
    End Function

    <Fact>
    Public Sub DynamicVolumesOfEveryKindReadTheirPartitions()
        Using img As New TestImages
            ' Disk 2 starts its data at block 32, disk 1 at block 64.
            Dim disk2 = DynDisk(img, "d2.img", 256, 100000, G1, 32)
            Dim disk1 = DynDisk(img, "d1.img", 1024, 0, G0, 64, Dsk(1, G0), Dsk(2, G1),
                Vol(10), Comp(11, 2, 1, 10), Part(12, 11, 1, 0, 0, 16),
                Vol(20), Comp(21, 2, 2, 20), Part(22, 21, 2, 100, 8, 8), Part(23, 21, 1, 100, 0, 8),
                Vol(30), Comp(31, 1, 2, 30, 4), Part(32, 31, 1, 200, 0, 16, 1), Part(33, 31, 1, 300, 0, 16, 0),
                Vol(40), Comp(41, 3, 3, 40, 4), Part(42, 41, 1, 400, 0, 16, 0), Part(43, 41, 1, 440, 0, 16, 1), Part(44, 41, 1, 480, 0, 16, 2),
                Vol(50), Comp(51, 2, 1, 50), Comp(52, 2, 1, 50), Part(53, 51, 1, 600, 0, 16), Part(54, 52, 1, 700, 0, 16))
            Dim found = RecordParser.CollectRecords(New List(Of DataStream.DataSource) From {disk1, disk2}, Nothing)
            Assert.Equal(5, found.Count)
            ' Volumes are told apart by their first block's tag, which is the data start of 64
            ' plus the partition start.
            Dim byFirst = found.ToDictionary(Function(v) Rd(v, 0))
            ' 64 + 0 + 15 = 79.
            Check(byFirst(64), GetType(SeriesNode), 1, 16, 15, 79)                  ' simple
            ' 64 + 100 + 7 = 171 on disk1, then disk2's first partition block at 32 + 100 gives
            ' 100132.
            Check(byFirst(164), GetType(SeriesNode), 2, 16, 7, 171, 8, 100132)      ' spanned over both disks
            ' acc 0 is column 0 (partition 33 at 300) and acc 4 is column 1 at 200, giving 364 and
            ' 264. acc 9 is row 1 of column 0: 364 + 5.
            Check(byFirst(364), GetType(StrideSet), 2, 32, 4, 264, 9, 369)          ' striped, column order
            ' Three columns of 16 give 32. acc 4 is column 1 at 64 + 440, and acc 9 is column 2 at
            ' 64 + 480 + 5.
            Check(byFirst(464), GetType(MirroredSet), 3, 32, 4, 504, 9, 549)        ' RAID-5
            ' Both plexes are readable, so acc 3 comes from the first: 64 + 600 + 3.
            Check(byFirst(664), GetType(FallbackSet), 2, 16, 3, 667)                ' mirror of two plexes
        End Using
    End Sub

    <Fact>
    Public Sub NewestSplitRecordWinsAndIncompleteComponentsAreDropped()
        Using img As New TestImages
            ' Partition 12 again with a higher sequence and a long name, split over two records.
            Dim disk = DynDisk(img, "d1.img", 1024, 0, G0, 64, Dsk(1, G0),
                Vol(10), Comp(11, 2, 1, 10), Part(12, 11, 1, 50, 0, 16, 0, 2, 100), Part(12, 11, 1, 0, 0, 16),
                Vol(20), Comp(21, 2, 2, 20), Part(22, 21, 1, 100, 0, 8))
            Dim found = RecordParser.CollectRecords(New List(Of DataStream.DataSource) From {disk}, Nothing)
            ' The sequence-2 copy of partition 12, split over two records by its 100-byte name,
            ' wins: 64 + 50 = 114. Volume 20's component names two partitions but has one, so the
            ' volume is dropped.
            Check(Assert.Single(found), GetType(SeriesNode), 1, 16, 0, 114)
        End Using
    End Sub

End Class
