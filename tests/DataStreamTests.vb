''' <summary>
''' Tests for DataStream's block sources: BlockDevice over images named "disk&lt;n&gt;.img", ItemTag
''' over a plain file, DiskDrive over a volume image named by its letter, and a LeafSpan reloaded
''' from layout XML. Each test first builds images with TestImages in its Folder and only then opens
''' sources, because a source keeps the size it saw when it was constructed. Blocks are 512 bytes,
''' so every Poke offset is written as block * 512 + byte. Tests that resolve a volume or look for
''' another name of a disk first register devices in EntryCatalog.Entries, which those lookups
''' search.
''' </summary>
Public Class DataStreamTests

    ' A disk of 200 blocks with one NTFS entry at block 100, 64 blocks long, whose first block
    ' holds mark; the volume file is cut out of it.
    Private Shared Sub WriteDiskWithVolume(ByVal images As TestImages, ByVal disk As String, ByVal mark As Byte, Optional ByVal volume As String = Nothing)
        images.WriteMbrDisk(disk, 200, {7, 100, 64})
        ' Offset 16 inside the partition's first block; disks built with marks 1 and 2 differ only
        ' here, which is what lets a volume be matched to a single disk.
        images.Poke(disk, 100 * 512 + 16, {mark, mark, mark})
        If volume Is Nothing Then Return
        ' The volume file is exactly the partition's bytes (blocks 100 to 163), so it matches its
        ' disk in both size and first block.
        Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(images.Folder, disk))
        File.WriteAllBytes(Path.Combine(images.Folder, volume), bytes.Skip(100 * 512).Take(64 * 512).ToArray())
    End Sub

    ''' <summary>
    ''' ASCII gives one byte per character, so "NTFS    " pokes exactly eight bytes.
    ''' </summary>
    Private Shared Function Bytes(ByVal text As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(text)
    End Function

    <Fact>
    Public Sub BlocksReadThroughDeviceAndImageHoldTheBytesAtThatBlock()
        Using images As New TestImages
            images.Write("disk0.img", 4)
            images.Poke("disk0.img", 2 * 512, {1, 2, 3})
            images.Poke("disk0.img", 3 * 512 + 511, {9})
            Dim image As String = images.Write("image.bin", 3)
            images.Poke("image.bin", 512 + 7, {42})

            Dim device As New DataStream.BlockDevice("0")
            Dim block As DataStream.DataBlock = Nothing
            Assert.Equal(4L, device.Capacity)
            Assert.True(device.TryGetBlock(2, block))
            Assert.Equal(New Byte() {1, 2, 3, 0}, block.Data.Take(4).ToArray())
            Assert.True(device.TryGetBlock(3, block))
            Assert.Equal(9, block.GetByte(511))
            Assert.Equal(0, block.GetByte(0))

            Dim item As New DataStream.ItemTag(image)
            Assert.True(item.TryGetBlock(1, block))
            Assert.Equal(42, block.GetByte(7))
            ' Exactly one non-zero byte shows that block 1 of the image starts at file offset 512
            ' and picks up nothing from its neighbours.
            Assert.Equal(1, block.Data.Count(Function(b) b <> 0))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsOutsideTheSourceFailAndLeaveTheEmptyBlock()
        Using images As New TestImages
            Dim image As String = images.Write("image.bin", 2, 7)
            Dim item As New DataStream.ItemTag(image)
            ' 2 is one past the end of a two-block image, 100 is far past it, and -1 is negative.
            For Each acc As Long In {2L, 100L, -1L}
                Dim block As New DataStream.DataBlock
                Assert.False(item.TryGetBlock(acc, block))
                ' The ByRef block is replaced by the shared EmptyBlock instance, not just left
                ' cleared.
                Assert.Same(DataStream.EmptyBlock, block)
            Next
            ' A partial block at the end is not a block, nor are blocks added after opening.
            images.Write("disk0.img", 1, 5)
            ' Three bytes at 512 give the file a partial second block, which does not count, so
            ' Capacity is 1.
            images.Poke("disk0.img", 512, {5, 5, 5})
            Dim device As New DataStream.BlockDevice("0")
            ' This poke makes the file exactly 1024 bytes, two full blocks, yet the device opened
            ' before it still reports one block.
            images.Poke("disk0.img", 1023, {5})
            Dim last As New DataStream.DataBlock
            Assert.Equal(1L, device.Capacity)
            Assert.False(device.TryGetBlock(1, last))
            Assert.Same(DataStream.EmptyBlock, last)
            Assert.True(device.TryGetBlock(0, last))
            ' The 5 comes from how the image was written; both later pokes lie past block 0.
            Assert.Equal(5, last.GetByte(511))
        End Using
    End Sub

    <Fact>
    Public Sub TryOpenFailsOnAnEmptyDeviceAndOnOneHeldExclusively()
        Using images As New TestImages
            images.Write("disk0.img", 0)
            images.Write("disk1.img", 4)
            Dim opened As List(Of IntPtr) = Nothing

            ' A zero-block device cannot be opened.
            Assert.False(New DataStream.BlockDevice("0").TryOpen(False, opened))

            Dim holder As New DataStream.BlockDevice("1")
            Dim other As New DataStream.BlockDevice("1")
            ' The other instance's shared handle bars it; its own earlier handle does not.
            Assert.False(holder.TryOpen(True, opened))
            ' opened is reset to Nothing before the other instance's call; afterwards it holds
            ' that one handle, and with that list passed, holder fails in both modes.
            opened = Nothing
            Assert.True(other.TryOpen(True, opened))
            Assert.Equal(1, opened.Count)
            Assert.False(holder.TryOpen(True, opened))
            Assert.False(holder.TryOpen(False, opened))

            ' No disk7.img exists, so construction itself throws.
            Assert.ThrowsAny(Of IOException)(Function() New DataStream.BlockDevice("7"))
        End Using
    End Sub

    <Fact>
    Public Sub VolumeFindsTheListedDiskThatHoldsIt()
        Using images As New TestImages
            WriteDiskWithVolume(images, "disk0.img", 1)
            WriteDiskWithVolume(images, "disk1.img", 2, "E.img")
            Dim other As New DataStream.BlockDevice("0")
            Dim holder As New DataStream.BlockDevice("1")
            EntryCatalog.Entries.AddRange({other, holder})

            Using volume As New DataStream.DiskDrive("E")
                Dim disk As DataStream.BlockDevice = volume.getDisk()
                Assert.Equal(holder.GetName, disk.GetName)
                Assert.True(holder.IsSameDisk(disk))
                Assert.False(other.IsSameDisk(disk))
                ' An ItemTag carrying the same name is not the same disk, so the kind of source
                ' counts and not only the name.
                Assert.False(holder.IsSameDisk(New DataStream.ItemTag(holder.GetName)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub VolumeOnNoListedDiskThrows()
        Using images As New TestImages
            WriteDiskWithVolume(images, "disk0.img", 1, "E.img")
            ' Same first block, one block shorter than the partition.
            Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(images.Folder, "E.img"))
            File.WriteAllBytes(Path.Combine(images.Folder, "F.img"), bytes.Take(63 * 512).ToArray())
            ' Right size, other first block.
            images.Write("G.img", 64, 3)

            Using volume As New DataStream.DiskDrive("E")
                Assert.Throws(Of IOException)(Function() volume.getDisk())
            End Using
            EntryCatalog.Entries.Add(New DataStream.BlockDevice("0"))
            For Each letter As String In {"F", "G"}
                Using volume As New DataStream.DiskDrive(letter)
                    Assert.Throws(Of IOException)(Function() volume.getDisk())
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub VolumeSchemeIsTheNameInTheBootSector()
        Using images As New TestImages
            ' Each row gives a letter, a byte offset, the name poked there and the expected
            ' scheme; 3 is the OEM name field, 54 the FAT16 type label and 82 the FAT32 type label
            ' of a boot sector. W puts FAT32 at the FAT16 offset and U writes a lowercase name,
            ' and both give RAW.
            Dim cases As String()() = {
                New String() {"N", "3", "NTFS    ", "NTFS"},
                New String() {"X", "3", "EXFAT   ", "exFAT"},
                New String() {"T", "82", "FAT32   ", "FAT32"},
                New String() {"S", "54", "FAT16   ", "FAT16"},
                New String() {"W", "54", "FAT32   ", "RAW"},
                New String() {"U", "3", "ntfs    ", "RAW"}}
            For Each c As String() In cases
                images.Write(c(0) & ".img", 2)
                images.Poke(c(0) & ".img", CLng(c(1)), Bytes(c(2)))
            Next
            ' An empty volume has no boot sector, so it reads as RAW.
            images.Write("Z.img", 0)
            For Each c As String() In cases.Concat({New String() {"Z", "", "", "RAW"}})
                Using volume As New DataStream.DiskDrive(c(0))
                    Assert.Equal(c(3), volume.VolumeScheme)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AnotherNameOfTheSameDiskNamesDisksWithItsSignature()
        Using images As New TestImages
            For Each name As String In {"disk0.img", "disk1.img", "disk2.img", "disk3.img", "disk4.img"}
                images.WriteMbrDisk(name, 4)
            Next
            images.Poke("disk2.img", 440, BitConverter.GetBytes(&H11111111UI))
            images.Poke("disk3.img", 440, BitConverter.GetBytes(0UI))
            images.Poke("disk4.img", 440, BitConverter.GetBytes(0UI))
            Dim disks As DataStream.BlockDevice() = Enumerable.Range(0, 5).Select(Function(n) New DataStream.BlockDevice(n.ToString())).ToArray()
            EntryCatalog.Entries.AddRange(disks)

            Assert.Equal(disks(1).Name(), disks(0).AnotherNameOfTheSameDisk())
            Assert.Equal(disks(0).Name(), disks(1).AnotherNameOfTheSameDisk())
            Assert.Equal("", disks(2).AnotherNameOfTheSameDisk())
            Assert.Equal("", disks(3).AnotherNameOfTheSameDisk())

            images.WriteMbrDisk("disk5.img", 4)
            EntryCatalog.Entries.Add(New DataStream.BlockDevice("5"))
            ' With disk5 added, disk0 lists every other match in catalog order, joined by ", ".
            Assert.Equal(disks(1).Name() & ", " & Path.Combine(images.Folder, "disk5.img"), disks(0).AnotherNameOfTheSameDisk())
        End Using
    End Sub

    <Fact>
    Public Sub AnotherNameOfTheSystemDiskIsTheSystemVolumeOnThatDisk()
        ' SystemDrive is process-wide, so the Finally restores it for other tests.
        Dim saved As String = Environment.GetEnvironmentVariable("SystemDrive")
        Try
            Using images As New TestImages
                ' C.img is cut from disk0's partition, so only sysDisk holds the volume that
                ' SystemDrive names.
                WriteDiskWithVolume(images, "disk0.img", 1, "C.img")
                WriteDiskWithVolume(images, "disk1.img", 2)
                Dim sysDisk As New DataStream.BlockDevice("0")
                Dim other As New DataStream.BlockDevice("1")
                EntryCatalog.Entries.AddRange({sysDisk, other})

                Environment.SetEnvironmentVariable("SystemDrive", "C:")
                Assert.Equal("C:", sysDisk.AnotherNameOfTheSystemDisk())
                Assert.Equal("", other.AnotherNameOfTheSystemDisk())
                ' A system volume that cannot be opened names nothing.
                Environment.SetEnvironmentVariable("SystemDrive", "Q:")
                Assert.Equal("", sysDisk.AnotherNameOfTheSystemDisk())
            End Using
        Finally
            Environment.SetEnvironmentVariable("SystemDrive", saved)
        End Try
    End Sub

    <Fact>
    Public Sub ImageSourceWrittenToLayoutXmlReopensTheSameBlocks()
        Using images As New TestImages
            Dim image As String = images.Write("image.bin", 4)
            images.Poke("image.bin", 512 + 3, {11})
            images.Poke("image.bin", 2 * 512 + 3, {22})
            Dim layout As String = Path.Combine(images.Folder, "layout.xml")
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(layout)
                ' A span starting at block 1, two blocks long: its blocks 0 and 1 read image
                ' blocks 1 and 2, holding 11 and 22 at byte 3.
                Dim span As New LayoutParser.LeafSpan(1, 2, New DataStream.ItemTag(image))
                span.WriteXml(writer)
            End Using
            ' Emptied so the reads after loading cannot be served from blocks cached before the
            ' XML was written.
            MemoryCache.Clear()

            Dim loaded As LayoutParser.LeafSpan = Assert.IsType(Of LayoutParser.LeafSpan)(LayoutParser.LoadTree(layout))
            Assert.IsType(Of DataStream.ItemTag)(loaded._inner)
            Assert.Equal(image, loaded._inner.GetName)
            Assert.Equal(2L, loaded.Capacity)
            Dim block As DataStream.DataBlock = Nothing
            Assert.True(loaded.TryGetBlock(0, block))
            Assert.Equal(11, block.GetByte(3))
            Assert.True(loaded.TryGetBlock(1, block))
            Assert.Equal(22, block.GetByte(3))
            Assert.False(loaded.TryGetBlock(2, block))
        End Using
    End Sub

End Class
