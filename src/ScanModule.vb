Imports System.Runtime.InteropServices

Module ScanModule
    Friend Delegate Sub LogHandler([path] As String, description As String)

    Private Structure PartitionEntry
        Friend PartitionType As Byte
        Friend PartitionStart As Long
        Friend PartitionLength As Long
    End Structure

    ''' <summary>
    ''' Reads the first 1001 blocks of every source (indices 0 to 1000) and treats each block as
    ''' four 128-byte records, giving back the partition entries found. A cancellation returns
    ''' whatever was gathered so far. Records whose type is in the smaller HasKnownGuidPair set go
    ''' only to specialEntries. All other known types become GptPartition entries in the returned
    ''' list. Start and length are multiplied by BytesPerSector \ 512, so on a 4096-byte-sector
    ''' source a record starting at 6 yields a start of 48.
    ''' </summary>
    Friend Function ScanEntries(sources As List(Of DataStream.DataSource), specialEntries As List(Of DataStream.DataSource)) As List(Of DataStream.DataSource)
        Dim results As New List(Of DataStream.DataSource)()
        Dim block As DataStream.DataBlock = DataStream.EmptyBlock

        ' One record instance is reused; ReadStructure overwrites it for every slot, so nothing
        ' from a previous slot is kept.
        Dim record As New SectorRecord()
        For Each source In sources
            System.Diagnostics.Trace.Assert(source IsNot Nothing)
            Dim sectorMultiplier = CLng(source.BytesPerSector()) \ 512

            For n = 0 To 1000
                source.TryGetBlock(n, block)
                InteropUtilities.PumpMessagesThrottled()
                If ProgressOverlay.IsCancelRequested() Then Return results

                For index = 0 To 3
                    ' Slot offsets are 0, 128, 256 and 384, matching SectorRecord's 128-byte
                    ' layout (56 bytes of fixed fields plus 36 UTF-16 characters).
                    block.ReadStructure(index * 128, 128, record)

                    If record.HasKnownGuid() = False Then
                        Continue For
                    ElseIf record.HasKnownGuidPair() Then
                        specialEntries.Add(New LayoutParser.LeafSpan(record.Start * sectorMultiplier, record.GetSectorCount() * sectorMultiplier, source, String.Empty))
                        Continue For
                    End If

                    Dim p As New LayoutParser.LeafSpan(record.Start * sectorMultiplier, record.GetSectorCount() * sectorMultiplier, source, String.Empty)
                    p.SetKind(DataStream.EntryKind.GptPartition)
                    p.SetCaption(record.Label)
                    results.Add(p)
                Next index

            Next n
        Next source

        Return results
    End Function

    ''' <summary>
    ''' Walks one MBR-style table at blockIndex and recurses into extended (type 0x05 or 0x0F)
    ''' entries, adding data partitions to results. The first pass checks all four slots before
    ''' anything is added or followed, so one inconsistent slot discards the whole table. Empty
    ''' slots must have zero start and length; used slots need a nonzero start and at least 63
    ''' sectors.
    ''' </summary>
    Private Sub ScanPartitionTable(source As DataStream.DataSource, blockIndex As Long, extendedBase As Long, dynamicEntries As List(Of DataStream.DataSource), results As List(Of DataStream.DataSource), depth As Integer, includeInactive As Boolean)
        ''NOTE: the partition start in an extended MBR IS NOT an absolute value on disk. so we track it manually

        System.Diagnostics.Trace.Assert(source IsNot Nothing)
        If depth > 100 Then Return ''we go into an infinite loop when mounting partitions without this

        ' The header is logged before the signature check, so tables rejected later still appear
        ' in the log with their block, base and depth.
        ErrorReporter.LogMessage(String.Format(ResourceStrings.GetString(-6197565), blockIndex, extendedBase, depth))
        InteropUtilities.PumpMessagesThrottled()
        If ProgressOverlay.IsCancelRequested() Then Return

        Dim entries(3) As PartitionEntry
        Dim block As DataStream.DataBlock = DataStream.EmptyBlock
        source.TryGetBlock(blockIndex, block)                             ''fetch the MBR at block 'blockIndex'

        ' Both bytes 510 and 511 must match, otherwise the block is not treated as a table and
        ' nothing below it is scanned.
        If block.GetByte(510) <> &H55 Then Return
        If block.GetByte(511) <> &HAA Then Return

        ' Each slot is 16 bytes starting at 446: type at +4, start at +8, length at +12. The
        ' 32-bit values are read with BitConverter and rescaled as (value × BytesPerSector) \ 512.
        ' For example, a start of 2048 on a 4096-byte-sector source becomes 2048 × 4096 \ 512 =
        ' 16384.
        For partitionIndex = 0 To 3
            With entries(partitionIndex)
                .PartitionType = block.Data(446 + (partitionIndex * 16) + 4)
                .PartitionStart = System.BitConverter.ToUInt32(block.Data, 446 + (partitionIndex * 16) + 8) * source.BytesPerSector() \ 512    ''For some reason MBR thinks the disk is divided into 512-byte sectors.
                .PartitionLength = System.BitConverter.ToUInt32(block.Data, 446 + (partitionIndex * 16) + 12) * source.BytesPerSector() \ 512             ''For some reason MBR thinks the disk is divided into 512-byte sectors.
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6199023), partitionIndex, .PartitionType, .PartitionStart, .PartitionLength, Nothing, Nothing, Nothing, Nothing, Nothing)

                If .PartitionType = 0 Then         ''we're particular about unused fields on MBRs
                    If .PartitionStart > 0 Then Return
                    If .PartitionLength > 0 Then Return
                Else
                    If .PartitionStart = 0 Then Return  ''trivial, but just to be sure
                    If .PartitionLength < 63 Then Return  ''a track is 63 sectors long.
                End If
            End With
        Next
        ' Second pass, reached only when every slot passed validation.
        For partitionIndex = 0 To 3
            With entries(partitionIndex)
                If .PartitionType = 0 Then Continue For

                ' The child table is read at extendedBase + start. On the first extended hop the
                ' base is 0, so the base becomes that start and then stays fixed for deeper links.
                ' For example, an extended entry at 1000 leads to block 1000 with base 1000; a
                ' link of 500 found there leads to block 1500 with the base still 1000.
                If .PartitionType = &H5 Or .PartitionType = &HF Then
                    ''internal MBR; go check for more partitions that itself points to
                    ScanPartitionTable(source, extendedBase + .PartitionStart, If(extendedBase = 0, extendedBase + .PartitionStart, extendedBase), dynamicEntries, results, depth + 1, includeInactive)
                Else
                    ''some sort of partition; we add it
                    Dim label As String = String.Empty
                    ' Any type not listed falls to Case Else and gets a label formatted from the
                    ' type number, so label is never left empty for a used slot.
                    Select Case .PartitionType
                        Case &H4, &H6, &HE
                            label = ResourceStrings.GetString(-6198942)                 ''FAT16
                        Case &H7
                            label = ResourceStrings.GetString(-6198954)                 ''NTFS
                        Case &HB, &HC
                            label = ResourceStrings.GetString(-6198974)                 ''FAT32
                        Case &H3C
                            label = ResourceStrings.GetString(-6198858)
                        Case &H83                                       ''linux
                            label = ResourceStrings.GetString(-6195851)
                        Case &HA5
                            label = ResourceStrings.GetString(-6198880)            ''FreeBSD
                        Case &HAF
                            label = ResourceStrings.GetString(-6198894)
                        Case &HA8
                            label = ResourceStrings.GetString(-6198787)
                        Case &HFD
                            ' 0xFD entries are also collected into dynamicEntries, which is the
                            ' caller's specialEntries list, and are labelled by their type number.
                            dynamicEntries.Add(New LayoutParser.LeafSpan(blockIndex + .PartitionStart, .PartitionLength, source, String.Empty))
                            label = String.Format(ResourceStrings.GetString(-6199260), .PartitionType)
                        Case &H42                                       ''dynamic disk
                            label = ResourceStrings.GetString(-6198803)
                        Case &HEE
                            label = ResourceStrings.GetString(-6198844)
                        Case Else
                            label = String.Format(ResourceStrings.GetString(-6199260), .PartitionType)
                    End Select

                    System.Diagnostics.Trace.Assert(label <> String.Empty)
                    ' A label whose first character matches the marker string counts as inactive.
                    ' It is skipped unless includeInactive is set, and otherwise kept with the
                    ' marker removed.
                    If Left(label, 1) = ResourceStrings.GetString(-6206334) Then ''inactive partition
                        If Not includeInactive Then Continue For ''hides inactive partitions
                        label = label.Remove(0, 1)
                    End If

                    ' Data partitions are placed at blockIndex + start, that is, relative to the
                    ' table that lists them rather than to extendedBase.
                    Dim partition As New LayoutParser.LeafSpan(blockIndex + .PartitionStart, .PartitionLength, source, String.Empty)
                    partition.SetCaption(label)
                    partition.SetKind(DataStream.EntryKind.MbrPartition)
                    results.Add(partition)
                    ErrorReporter.LogMessage(String.Format(ResourceStrings.GetString(-6199172), blockIndex, partitionIndex, blockIndex + .PartitionStart, InteropUtilities.FormatFileSize(.PartitionLength * 512), label, .PartitionStart))  ''note that we're sacrificing a little speed for a lot of readable logs
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Every source is scanned from block 0 with base 0 and depth 0. Results from all sources go
    ''' into one list, while 0xFD entries go into the caller's specialEntries.
    ''' </summary>
    Friend Function ScanAllPartitions(sources As List(Of DataStream.DataSource), specialEntries As List(Of DataStream.DataSource), includeInactive As Boolean) As List(Of DataStream.DataSource)
        Dim results As New List(Of DataStream.DataSource)()
        For Each source In sources
            ErrorReporter.LogMessage(source.GetName())                              ''list the MBR at the beginning of the log.
            ScanPartitionTable(source, 0, 0, specialEntries, results, 0, includeInactive)              ''then everything else
        Next source
        Return results
    End Function

    ''' <summary>
    ''' Scans blocks 0 to 1000 of each source for two records per block, at byte offsets 0 and 256.
    ''' An entry is kept only if IsValid passes and offset plus length is strictly less than the
    ''' source's Capacity. The caption joins the title, a separator string and the name.
    ''' </summary>
    Friend Function ScanFileEntries(sources As List(Of DataStream.DataSource)) As List(Of DataStream.DataSource)
        Dim results As New List(Of DataStream.DataSource)()
        Dim block As DataStream.DataBlock = DataStream.EmptyBlock

        For Each source In sources
            For n = 0 To 1000
                InteropUtilities.PumpMessagesThrottled()
                If ProgressOverlay.IsCancelRequested() Then Return results

                source.TryGetBlock(n, block)

                Dim record As New EntryRecord

                For nn = 0 To 1 'looks like we can fit 2 structures in one block.
                    ' Reads Marshal.SizeOf(record) bytes, which is the 116-byte explicit layout of
                    ' EntryRecord, so each record fits within its 256-byte half.
                    block.ReadStructure(nn * 256, Marshal.SizeOf(record), record)

                    If Not record.IsValid() Then Continue For
                    If record.GetOffset() + record.GetLength() < source.Capacity() Then
                        Dim p As New LayoutParser.LeafSpan(record.GetOffset(), record.GetLength(), source, String.Empty)
                        p.SetCaption(record.GetTitle() & ResourceStrings.GetString(-6205714) & record.GetName())
                        p.SetKind(DataStream.EntryKind.ApplePartition)
                        results.Add(p)
                    End If
                Next nn
            Next n
        Next source

        Return results
    End Function

    ''' <summary>
    ''' Fixed layout of one entry. Multi-byte numeric fields are passed through SwapUInt32Endian
    ''' before use, while Signature is compared as read.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> Private NotInheritable Class EntryRecord
        <FieldOffset(0)> Dim Signature As UInteger
        <FieldOffset(4)> Dim MapBlockCount As UInteger
        <FieldOffset(8)> Dim StartBlock As UInteger
        <FieldOffset(12)> Dim BlockCount As UInteger
        <FieldOffset(16), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim TitleText As String
        <FieldOffset(48), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim NameText As String
        <FieldOffset(80)> Dim DataStart As UInteger
        <FieldOffset(84)> Dim DataCount As UInteger
        <FieldOffset(88)> Dim Status As UInteger
        <FieldOffset(92)> Dim BootStart As UInteger
        <FieldOffset(96)> Dim BootSize As UInteger
        <FieldOffset(100)> Dim BootAddress As UInteger
        <FieldOffset(104)> Dim BootAddress2 As UInteger
        <FieldOffset(108)> Dim BootEntry As UInteger
        <FieldOffset(112)> Dim BootEntry2 As UInteger

        Friend Function GetOffset() As Long
            Return InteropUtilities.SwapUInt32Endian(StartBlock)
        End Function

        Friend Function GetLength() As Long
            Return InteropUtilities.SwapUInt32Endian(BlockCount)
        End Function

        ''' <summary>
        ''' The name is trimmed and upper-cased. A 6-character prefix matching the resource string
        ''' is stripped, and five specific names map to empty, which IsValid then rejects.
        ''' </summary>
        Friend Function GetName() As String
            Dim s As String = Me.NameText.Trim.ToUpper
            If s.Length = 0 Then Return String.Empty
            If Left(s, 6) = ResourceStrings.GetString(-6197434) Then s = s.Remove(0, 6)
            Select Case s
                Case ResourceStrings.GetString(-6197319), ResourceStrings.GetString(-6197339), ResourceStrings.GetString(-6197352), ResourceStrings.GetString(-6197367), ResourceStrings.GetString(-6197250)
                    Return String.Empty                                 ''not yet handled
            End Select
            Return s
        End Function

        ''' <summary>
        ''' Checks run in order and stop at the first failure: the signature, then a nonzero map
        ''' count and start block, data count not above block count, and finally a nonempty name.
        ''' </summary>
        Friend Function IsValid() As Boolean
            If Me.Signature <> 19792 Then Return False ''not worth checking further
            If InteropUtilities.SwapUInt32Endian(Me.MapBlockCount) = 0 Then Return False
            If InteropUtilities.SwapUInt32Endian(Me.StartBlock) = 0 Then Return False
            If InteropUtilities.SwapUInt32Endian(Me.DataCount) > InteropUtilities.SwapUInt32Endian(Me.BlockCount) Then Return False
            If Me.GetName() = String.Empty Then Return False ''we exclude odd results from the list, though we could populate a new partition with them.
            Return True
        End Function

        Friend Function GetTitle() As String
            Return Me.TitleText.Trim
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1, CharSet:=CharSet.Unicode)> Private NotInheritable Class SectorRecord
        <FieldOffset(0), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim TypeGuid(16 - 1) As Byte
        <FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim UniqueGuid(16 - 1) As Byte
        <FieldOffset(32)> Friend Start As Long
        <FieldOffset(40)> Dim EndSector As Long
        <FieldOffset(48)> Dim Attributes As Long
        <FieldOffset(56), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=36)> Friend Label As String                       ''plaintext partition name, unicode

        ''' <summary>
        ''' Rejects records with a negative start, an end not after the start, or a span above
        ''' 2199023255552 sectors, before any type check. The lookup set of seven type strings is
        ''' rebuilt on every call. Any exception while turning the 16 type bytes into an upper-case
        ''' GUID string counts as unknown.
        ''' </summary>
        Friend Function HasKnownGuid() As Boolean
            If Start < 0 Then Return False
            If EndSector <= Start Then Return False
            If (EndSector - Start) > 2199023255552D Then Return False
            Dim o As New InteropUtilities.LookupSet(Of String)()
            o.Add(ResourceStrings.GetString(-6197264))
            o.Add(ResourceStrings.GetString(-6197307))
            o.Add(ResourceStrings.GetString(-6197734))
            o.Add(ResourceStrings.GetString(-6197649))
            o.Add(ResourceStrings.GetString(-6197692))
            o.Add(ResourceStrings.GetString(-6197607))
            o.Add(ResourceStrings.GetString(-6197522))

            Try
                Return o.Contains(New Guid(TypeGuid).ToString.ToUpper)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True only when HasKnownGuid passes (range checks included) and the type is one of three
        ''' of the seven known types. ScanEntries uses this to route records into specialEntries.
        ''' </summary>
        Friend Function HasKnownGuidPair() As Boolean
            Try
                Dim o As New InteropUtilities.LookupSet(Of String)
                o.Add(ResourceStrings.GetString(-6197734))
                o.Add(ResourceStrings.GetString(-6197607))
                o.Add(ResourceStrings.GetString(-6197522))
                If HasKnownGuid() AndAlso (o.Contains(New Guid(TypeGuid).ToString.ToUpper)) Then Return True
                Return False
            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' The end sector is inclusive, so a record from 34 to 2047 covers (2047 − 34) + 1 = 2014
        ''' sectors.
        ''' </summary>
        Friend Function GetSectorCount() As Long
            Return (EndSector - Start) + 1
        End Function
    End Class

End Module

Module ViewHelpers
    Friend Sub WriteLog(text As String, value As Object)
        ErrorReporter.LogFormat("{0} {1}", text, value)
    End Sub

    Friend Sub AttachItem(item As ListViewItem, view As ListView, key As String)
    End Sub

    Friend Sub ResetView(view As ListView)
    End Sub
End Module

Partial Module ClusterModule
    Friend NotInheritable Class ClusterGroup
        Friend Index As Integer
        Friend Owner As ClusterInfo
        Friend ClusterSizes As New Dictionary(Of Integer, List(Of Integer))
        Friend Offsets As New List(Of Integer)
        Private uniformSizes As Boolean = False
        Private uniformChecked As Boolean = False

        ''' <summary>
        ''' The result is computed once and cached, so keys added to ClusterSizes afterwards do not
        ''' change it. Sizes count as uniform when the highest key is within 5% of the number of
        ''' keys. Keys {1,2,3,4} give |4/4 − 1| = 0, which is true; keys {1,2,8} give |8/3 − 1| ≈
        ''' 1.67, which is false. An empty dictionary returns False without caching.
        ''' </summary>
        Friend Function HasUniformSizes() As Boolean
            If uniformChecked Then Return uniformSizes
            If ClusterSizes.Count = 0 Then Return False
            Dim keys(ClusterSizes.Keys.Count - 1) As Integer
            ClusterSizes.Keys.CopyTo(keys, 0)
            Array.Sort(keys)
            Dim highest As Double = keys(UBound(keys))
            Dim count As Double = keys.Length
            uniformSizes = Math.Abs(highest / count - 1) < 0.05
            uniformChecked = True
            Return uniformSizes
        End Function
    End Class

    Friend NotInheritable Class RankedEntry
        Implements IComparable(Of RankedEntry)

        Friend Id As Integer
        Friend Start As Long = -1
        Friend [End] As Long = -1
        Friend Size As Long = -1
        Friend IsPrimary As Boolean

        Public Sub New(id As Integer, start As Long, finish As Long, size As Long)
            Me.Id = id
            Me.Start = start
            Me.End = finish
            Me.Size = size
        End Sub

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Entries with a negative Start, including those built with the parameterless constructor,
        ''' rank 2. All others rank 1.
        ''' </summary>
        Friend Function GetRank() As Integer
            If Start < 0 Then Return 2
            Return 1
        End Function

        ''' <summary>
        ''' Sorting puts non-primary entries before primary ones. Within each group, rank 1 comes
        ''' before rank 2. Id, Start, End and Size are not compared.
        ''' </summary>
        Public Function CompareTo(other As RankedEntry) As Integer Implements IComparable(Of RankedEntry).CompareTo
            If other.IsPrimary And Not IsPrimary Then Return -1
            If Not other.IsPrimary And IsPrimary Then Return 1
            If other.GetRank() > GetRank() Then Return -1
            If other.GetRank() < GetRank() Then Return 1
            Return 0
        End Function
    End Class

    Friend NotInheritable Class ScoredEntry
        Implements IComparable(Of ScoredEntry)

        Friend Index As Integer
        Friend Offset As Long
        Friend Weight As Integer
        Friend Rank As Integer
        Friend Span As Integer
        Friend IsBootable As Boolean
        Friend IsActive As Boolean

        Public Sub New(index As Integer, offset As Long, weight As Integer, rank As Integer, span As Integer, isBootable As Boolean, isActive As Boolean)
            Me.Index = index
            Me.Offset = offset
            Me.Weight = weight
            Me.Rank = rank
            Me.Span = span
            Me.IsBootable = isBootable
            Me.IsActive = isActive
        End Sub

        ''' <summary>
        ''' Sort order is decided key by key: inactive before active, then bootable before
        ''' non-bootable, then lower Weight, then lower Span, and finally higher Rank first. Index
        ''' and Offset are not compared, so entries that differ only there compare equal.
        ''' </summary>
        Public Function CompareTo(other As ScoredEntry) As Integer Implements IComparable(Of ScoredEntry).CompareTo
            If other.IsActive And Not IsActive Then Return -1
            If Not other.IsActive And IsActive Then Return 1
            If Not other.IsBootable And IsBootable Then Return -1
            If other.IsBootable And Not IsBootable Then Return 1
            If other.Weight > Weight Then Return -1
            If other.Weight < Weight Then Return 1
            If other.Span > Span Then Return -1
            If other.Span < Span Then Return 1
            If other.Rank > Rank Then Return 1
            If other.Rank < Rank Then Return -1
            Return 0
        End Function
    End Class
End Module

Module TagPacking
    ''' <summary>
    ''' Kind occupies bits 24 and up and value the low 24 bits. Keeping kind below 128 holds the
    ''' result under 2^31, so the tag stays non-negative. For example, kind 3 with value 5 packs to
    ''' 3 × 16777216 + 5 = 50331653.
    ''' </summary>
    Friend Function PackTag(kind As Integer, value As Long) As Integer
        System.Diagnostics.Trace.Assert(kind >= 0)
        System.Diagnostics.Trace.Assert(kind < 128)
        System.Diagnostics.Trace.Assert(value >= 0)
        System.Diagnostics.Trace.Assert(value < 2 ^ 24)
        Return CInt(value Or CLng(kind * 2 ^ 24))
    End Function

    ''' <summary>
    ''' Inverse of PackTag. For 50331653, integer division by 16777216 gives kind 3, and masking
    ''' with 16777215 gives value 5.
    ''' </summary>
    Friend Sub UnpackTag(tag As Integer, ByRef kind As Integer, ByRef value As Long)
        System.Diagnostics.Trace.Assert(tag >= 0)
        kind = CInt(tag \ 16777216L)
        value = tag And 16777215L
    End Sub
End Module

Module RandomSource
    Private generator As New Random()

    ''' <summary>
    ''' Floor of limit × [0,1) yields 0 to limit − 1 for a positive limit, and 0 for a limit of 0.
    ''' The lock serializes access to the single shared generator.
    ''' </summary>
    Friend Function NextBounded(limit As Long) As Long
        SyncLock generator
            Return CLng(Math.Floor(limit * generator.NextDouble()))
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a value from low up to high − 1; high itself is never produced.
    ''' </summary>
    Friend Function NextRange(low As Long, high As Long) As Long
        Return NextBounded(high - low) + low
    End Function
End Module

Module EntryCatalog
    Friend Entries As New List(Of DataStream.DataSource)

    ''' <summary>
    ''' Tries device names "0" through "255". A constructor that throws is swallowed, so absent
    ''' devices are simply skipped. Entries is appended to, not cleared, and the flag only controls
    ''' whether the overlay is shown.
    ''' </summary>
    Friend Sub PopulateDrives(impersonateRealDrives As Boolean)
        If impersonateRealDrives Then
            ProgressOverlay.ShowOverlay(ResourceStrings.GetString(-6195345), False, False)
        End If
        For n = 0 To 255
            Dim s As String = n.ToString
            Try
                InteropUtilities.PumpMessagesThrottled()
                Dim v As New DataStream.BlockDevice(s)
                If v Is Nothing Then Continue For
                Entries.Add(v)
                InteropUtilities.PumpMessagesThrottled()
            Catch
            End Try
        Next n

    End Sub

    ''' <summary>
    ''' Rebuilds Entries from the items whose Tag is an ItemTag, then removes every item from the
    ''' view. Items are queued first so the Items collection is not changed while it is being
    ''' enumerated.
    ''' </summary>
    Friend Sub RemoveListItems(lv As ListView)
        Entries.Clear()

        Dim DriveDB As New Queue(Of ListViewItem)
        Dim VirtualDrives As Integer = -100
        For Each lvi As ListViewItem In lv.Items
            If TypeOf lvi.Tag Is DataStream.ItemTag Then
                Entries.Add(DirectCast(lvi.Tag, DataStream.DataSource))
                VirtualDrives -= 1
            End If
            DriveDB.Enqueue(lvi)
        Next
        Do While DriveDB.Count > 0
            Dim lvi As ListViewItem = DriveDB.Dequeue()
            lv.Items.Remove(lvi)
        Loop
    End Sub

End Module
