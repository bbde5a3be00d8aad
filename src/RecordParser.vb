#Region "Imports"

Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' Reconstructs volumes from disk headers and database records.
''' </summary>
''' <remarks></remarks>
Friend Module RecordParser

#Region "Methods"

    ''' <summary>
    ''' Read a disk header at the given position.
    ''' </summary>
    ''' <param name="source">Source.</param>
    ''' <param name="position">Block position.</param>
    ''' <param name="roots">Sources found so far.</param>
    ''' <remarks></remarks>
    Private Sub ScanHeader(ByVal source As DataStream.DataSource, ByVal position As Long, ByVal roots As Dictionary(Of String, DataStream.DataSource))

        Dim block As DataStream.DataBlock = DataStream.EmptyBlock

        ' Both arguments are required here; the call sites in CollectRecords pass a loop source
        ' and the shared roots dictionary.
        Trace.Assert(Not source Is Nothing, ResourceStrings.GetString(-6197787))
        Trace.Assert(Not roots Is Nothing, ResourceStrings.GetString(-6197797))

        ' The position is a block position, not a byte offset. CollectRecords probes positions 0
        ' to 100 and then the last 10001 positions of the source, one call each.
        source.TryGetBlock(position, block)
        Trace.Assert(Not block Is Nothing, ResourceStrings.GetString(-6197806))

        ' Read the block into the native header structure.
        Dim header As New NativeHeader()
        ' Marshals the start of the block into the explicit layout of NativeHeader. The byte count
        ' comes from Marshal.SizeOf, so the block must be at least that long.
        block.ReadStructure(0, Marshal.SizeOf(header), header)

        ' Most probed positions end here. A header is kept only when its first eight bytes match
        ' the constant in IsValid and its disk-id text parses as a non-empty GUID.
        If Not header.IsValid() Then Exit Sub

        ' Source already known.
        If roots.ContainsKey(header.GetGuid().ToString()) Then Exit Sub

        ' The first valid header found for a disk GUID decides LogicalStart and LogicalSize,
        ' because later copies exit at the ContainsKey check. CollectRecords adds LogicalStart to
        ' every span start that it resolves to this source.
        source.LogicalStart = header.GetFirstOffset()
        source.LogicalSize = header.GetSecondOffset()

        ' The key is Guid.ToString output. Case 52 and case 68 in CollectRecords store their GUIDs
        ' in the same format, so the owner lookup by GuidKey can find this entry.
        roots.Add(header.GetGuid().ToString(), source)

    End Sub

    ''' <summary>
    ''' Read a packed long.
    ''' </summary>
    ''' <param name="data">Data array.</param>
    ''' <param name="index">Current index.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadPackedLong(ByVal data() As Byte, ByRef index As Integer) As Long

        ' The packed format is one count byte followed by that many big-endian bytes. For example,
        ' bytes 02 01 00 give 1*256 + 0 = 256 and move index forward by 3. A count of 0 gives 0
        ' and consumes only the count byte. An exception, such as running past the end or
        ' overflowing Long, returns 0; by then index may already have moved.
        Try
            Dim res As Long = 0
            Dim count As Byte = data(index)
            index += 1

            For i = 0 To count - 1
                res += data(index) * (256 ^ ((count - i) - 1))
                index += 1
            Next

            Return res
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Read a packed uint.
    ''' </summary>
    ''' <param name="data">Data array.</param>
    ''' <param name="index">Current index.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadPackedUInt(ByVal data() As Byte, ByRef index As Integer) As UInteger

        ' Same packed format as ReadPackedLong, but the result must fit in 32 bits. Bytes 01 05
        ' give 5. A value that does not fit makes the conversion fail, and the method returns 0.
        Try
            Dim res As UInteger = 0
            Dim count As Byte = data(index)
            index += 1

            For i = 0 To count - 1
                res += data(index) * (256 ^ ((count - i) - 1))
                index += 1
            Next

            Return res
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Read a packed string.
    ''' </summary>
    ''' <param name="data">Data array.</param>
    ''' <param name="index">Current index.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadPackedString(ByVal data() As Byte, ByRef index As Integer) As String

        ' Reads a count byte followed by that many bytes, converting each byte with Chr. If the
        ' data ends early, the characters read so far are returned instead of an error.
        Dim res As String = String.Empty

        Try
            Dim count As Byte = data(index)
            index += 1

            For i = 0 To count - 1
                res &= Chr(data(index))
                index += 1
            Next
        Catch

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Read a packed hex string.
    ''' </summary>
    ''' <param name="data">Data array.</param>
    ''' <param name="index">Current index.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadPackedHex(ByVal data() As Byte, ByRef index As Integer) As String

        ' Uses the same count-prefixed layout, formatting each byte with a resource format string
        ' and joining the results. Keys produced this way link entries to each other across the
        ' record database. A truncated field yields the partial text.
        Dim res As String = String.Empty

        Try
            Dim count As Byte = data(index)
            index += 1

            For i = 0 To count - 1
                res &= data(index).ToString(ResourceStrings.GetString(-6206393))
                index += 1
            Next

        Catch

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Collect the volumes described by the records of the given sources.
    ''' </summary>
    ''' <param name="sources">Original source list.</param>
    ''' <param name="progress">Progress handler.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CollectRecords(ByVal sources As List(Of DataStream.DataSource), ByVal progress As ScanModule.LogHandler) As List(Of DataStream.DataSource)

        ' Volumes from every root are collected here. If cancel is requested, the list built so
        ' far is returned.
        Dim result As New List(Of DataStream.DataSource)

        ' Sources with a valid header.
        Dim roots As New Dictionary(Of String, DataStream.DataSource)

        For Each source As DataStream.DataSource In sources

            ' The progress handler is optional; a null handler disables reporting.
            If Not progress Is Nothing Then progress.Invoke(ResourceStrings.GetString(-6197815), source.RenderText())

            Trace.Assert(Not source Is Nothing)

            Dim position As Long

            ' Scan the start of the source for a header.
            For position = 0 To 100
                ' Messages are pumped and the cancel flag is checked at every position, so a long
                ' scan stays responsive and can be stopped. The range 0 to 100 covers 101 block
                ' positions.
                InteropUtilities.PumpMessagesThrottled()
                If ProgressOverlay.IsCancelRequested() Then Return result

                ScanHeader(source, position, roots)
            Next

            ' Scan the end of the source for a header.
            For position = source.Capacity() - 1 - 10000 To source.Capacity() - 1
                ' Covers the last 10001 block positions. For example, with Capacity 50000 the
                ' positions run from 39999 to 49999.
                InteropUtilities.PumpMessagesThrottled()
                If ProgressOverlay.IsCancelRequested() Then Return result

                ScanHeader(source, position, roots)
            Next
        Next

        ' If no source held a valid header, there is nothing to join, so an empty list is
        ' returned.
        If roots.Count = 0 Then Return result

        For Each root As DataStream.DataSource In roots.Values
            ' Each distinct disk root is processed on its own, from reading records through to
            ' captions. Roots holding the same records produce their volumes once per root.
            If Not progress Is Nothing Then progress.Invoke(ResourceStrings.GetString(-6198226), root.RenderText())

            ErrorReporter.LogMessage(ResourceStrings.GetString(-6198253))

            ' Read all records.
            Dim records As New List(Of NativeRecord)
            ' Records are read from the same trailing 10001 positions that the header scan
            ' covered.
            For position As Long = root.Capacity() - 10000 - 1 To root.Capacity() - 1
                Dim block As DataStream.DataBlock = DataStream.EmptyBlock

                InteropUtilities.PumpMessagesThrottled()
                If ProgressOverlay.IsCancelRequested() Then Return result

                root.TryGetBlock(position, block)

                ' Each block is read as four 128-byte slots at byte offsets 0, 128, 256 and 384.
                ' Slots that fail IsWellFormed are skipped.
                For slot As Integer = 0 To 3
                    Dim record As New NativeRecord()

                    block.ReadStructure(slot * 128, 128, record)
                    If Not record.IsWellFormed() Then Continue For
                    records.Add(record)
                Next
            Next

            If Not progress Is Nothing Then progress.Invoke(ResourceStrings.GetString(-6198145), String.Empty)

            ' Join the records into entries.
            Dim entries As New SortedList(Of String, RawEntry)
            ' Only records with index 0 start an entry. For each later piece k, all records are
            ' searched for one with index k and the same hash, total and sequence. A total of 3
            ' therefore grows Data from 112 to 224 to 336 bytes.
            For i As Integer = 0 To records.Count - 1
                Try
                    If records(i).GetIndex() <> 0 Then Continue For

                    Dim entry As New RawEntry()

                    entry.Priority = records(i).GetSequence()
                    entry.Data = New Byte(111) {}

                    Array.Copy(records(i).Payload, entry.Data, 112)

                    If records(i).GetTotal() > 1 Then
                        For k As Integer = 1 To records(i).GetTotal() - 1
                            Dim linked As Boolean = False

                            For j As Integer = 0 To records.Count - 1
                                If records(j).GetIndex() = k AndAlso
                                   records(j).GetHash() = records(i).GetHash() AndAlso
                                   records(j).GetTotal() = records(i).GetTotal() AndAlso
                                   records(j).GetSequence() = records(i).GetSequence() Then

                                    ' Append the continuation record.
                                    linked = True
                                    ' UBound returns the last index, for example 111. ReDim to 223
                                    ' adds 112 bytes, and the copy fills positions 112 to 223.
                                    Dim upper As Integer = UBound(entry.Data)
                                    ReDim Preserve entry.Data(upper + 112)

                                    Array.Copy(records(j).Payload, 0, entry.Data, upper + 1, 112)
                                    Exit For
                                End If
                            Next

                            ' When a piece is missing, joining stops. The entry keeps the pieces
                            ' appended so far and is still parsed.
                            If Not linked Then Exit For
                        Next
                    End If

                    Try
                        ' An entry too short for ParseHeader throws; it is dropped without
                        ' logging.
                        entry.ParseHeader()
                    Catch
                        Continue For
                    End Try

                    ' When two entries share a key, the one with the higher sequence wins; on
                    ' equal sequences the first one stays.
                    If entries.ContainsKey(entry.Key) Then
                        If entry.Priority > entries(entry.Key).Priority Then entries(entry.Key) = entry
                    Else
                        entries.Add(entry.Key, entry)
                    End If
                Catch ex As Exception
                    ' Other failures are logged, and that record is skipped.
                    ErrorReporter.LogException(ex)
                End Try
            Next

            Dim volumeKeys As New List(Of String)
            Dim groups As New SortedList(Of String, GroupHeader)
            Dim infos As New SortedList(Of String, EntryInfo)
            Dim guids As New SortedList(Of String, String)

            For Each entry As RawEntry In entries.Values
                Try
                    ' Dispatches on the kind byte taken from byte 3 of the joined data. Kind 81
                    ' marks volume keys, 50 group headers, 51 span infos, and 52 and 68 GUIDs in
                    ' text or raw form. Other kinds are ignored. Constructor or parse failures are
                    ' swallowed, and the entry is left out of every map.
                    Select Case entry.Kind
                        Case 81
                            volumeKeys.Add(entry.Key)
                            Continue For

                        Case 50
                            groups.Add(entry.Key, New GroupHeader(entry))
                            Continue For

                        Case 51
                            infos.Add(entry.Key, New EntryInfo(entry))
                            Continue For

                        Case 52
                            Dim index As Integer = 0
                            Dim text As String = ReadPackedString(entry.Data, index)
                            ' The GUID is stored as a count-prefixed string and parsed by Guid's
                            ' text constructor. Normalising it through ToString makes it
                            ' comparable with the keys in roots.
                            Dim id As New Guid(text)
                            guids.Add(entry.Key, id.ToString())
                            Continue For

                        Case 68
                            Dim raw(15) As Byte
                            Array.Copy(entry.Data, raw, 16)
                            ' The first 16 bytes are taken in the byte order used by the
                            ' Guid(Byte()) constructor.
                            Dim id As New Guid(raw)
                            guids.Add(entry.Key, id.ToString())

                    End Select
                Catch

                End Try
            Next

            ' Build the spans of each group.
            Dim spans As New SortedList(Of String, SortedList(Of Long, LayoutParser.LeafSpan))

            ' Each span info is resolved to its owning disk in two steps: GuidKey leads to a GUID
            ' string, and that string leads to a root. If either lookup is missing, a
            ' KeyNotFoundException sends the span to NullSource.
            For n As Integer = 0 To infos.Count - 1
                Dim owner As DataStream.DataSource = Nothing
                Dim info As EntryInfo = infos.Values(n)
                Dim key As String = infos.Keys(n)

                Try
                    owner = roots.Item(guids(info.GuidKey))
                Catch
                    owner = DataStream.NullSource
                End Try

                Dim start As Long = info.Start
                Dim length As Long = info.Length
                ' Start is relative to the owner's data area, so the LogicalStart taken from that
                ' disk's header is added.
                start += owner.LogicalStart
                ' The order key places the span within its group. For example, Rank 0 and
                ' VolumeOffset 2048 give 2048. A second span with the same key replaces the first
                ' at the Item assignment below.
                Dim order As Long = Math.Max(info.Rank, info.VolumeOffset)
                Dim table As String = info.ComponentKey

                ' Spans are grouped by ComponentKey, which is matched against the group entry keys
                ' when layouts are built.
                If Not spans.ContainsKey(table) Then spans.Add(table, New SortedList(Of Long, LayoutParser.LeafSpan))

                spans.Item(table).Item(order) = New LayoutParser.LeafSpan(start, length, owner, ResourceStrings.GetString(-6198163) & key)
            Next

            ' Build the layouts of each group.
            Dim layouts As New SortedList(Of String, List(Of LayoutParser.TreeNode))

            For n As Integer = 0 To groups.Count - 1
                Dim header As GroupHeader = groups.Values(n)
                Dim key As String = groups.Keys(n)

                If Not spans.ContainsKey(key) Then Continue For
                Dim table As SortedList(Of Long, LayoutParser.LeafSpan) = spans.Item(key)

                ' The span count must match the group.
                If table.Count = header.EntryCount Then
                    Dim node As LayoutParser.TreeNode = Nothing

                    ' Kind 1 builds a StrideSet, kind 2 a SeriesNode and kind 3 a MirroredSet; any
                    ' other kind leaves node as Nothing. For three entries, MirroredSet receives 2
                    ' for both count arguments.
                    Select Case header.Kind
                        Case 1
                            node = New LayoutParser.StrideSet(header.StripeSize, ResourceStrings.GetString(-6198185) & key)

                        Case 2
                            node = New LayoutParser.SeriesNode(ResourceStrings.GetString(-6198086) & key)

                        Case 3
                            node = New LayoutParser.MirroredSet(header.StripeSize, header.EntryCount - 1, header.EntryCount - 1, LayoutParser.Timing.Sync, 1, 1, ResourceStrings.GetString(-6198113) & key)

                    End Select

                    If Not node Is Nothing Then
                        ' SortedList.Values is ordered by key, so children are added in ascending
                        ' order key.
                        For c As Integer = 0 To table.Count - 1
                            node.AddChild(table.Values(c))
                        Next

                        ' Groups are collected under their VolumeKey, which matches the keys of
                        ' kind-81 entries.
                        Dim label As String = groups.Values(n).VolumeKey
                        If Not layouts.ContainsKey(label) Then layouts.Add(label, New List(Of LayoutParser.TreeNode))

                        layouts.Item(label).Add(node)
                    End If
                End If
            Next

            Dim volumes As New List(Of LayoutParser.TreeNode)

            ' Only keys from kind-81 entries produce volumes. Layouts whose label has no such
            ' entry are never emitted.
            For Each key As String In volumeKeys
                If Not layouts.ContainsKey(key) Then Continue For
                Dim parts As List(Of LayoutParser.TreeNode) = layouts.Item(key)

                ' A single part becomes the volume itself. With several parts, those whose
                ' capacity equals the first part's capacity go under one FallbackSet; the others
                ' are emitted as separate volumes before it. For example, capacities 100, 100 and
                ' 80 give a fallback of the first two plus a standalone third.
                Select Case parts.Count
                    Case 0
                        Continue For

                    Case 1
                        volumes.Add(parts(0))

                    Case Else
                        Dim fallback As New LayoutParser.FallbackSet(String.Empty)
                        fallback.AddChild(parts.Item(0))

                        For p As Integer = 1 To parts.Count - 1
                            If parts(p).Capacity() = parts.Item(0).Capacity() Then
                                fallback.AddChild(parts.Item(p))
                            Else
                                volumes.Add(parts(p))
                            End If
                        Next

                        volumes.Add(fallback)
                End Select
            Next

            ' Assign captions.
            For v As Integer = 0 To volumes.Count - 1
                ' Each caption is built from resource strings, plus the child count for series,
                ' stride and mirrored nodes.
                Dim caption As String = String.Empty

                Dim count As Integer = volumes.Item(v)._children.Count
                If TypeOf volumes(v) Is LayoutParser.LeafSpan Then
                    caption = ResourceStrings.GetString(-6198141)
                ElseIf TypeOf volumes(v) Is LayoutParser.SeriesNode Then
                    ' A series with a single child gets the same caption as a single leaf; a
                    ' series with more children includes the count.
                    If count = 1 Then caption = ResourceStrings.GetString(-6198141)
                    If count > 1 Then caption = ResourceStrings.GetString(-6200873) & count & ResourceStrings.GetString(-6194565)
                ElseIf TypeOf volumes(v) Is LayoutParser.FallbackSet Then
                    caption = ResourceStrings.GetString(-6196342)
                ElseIf TypeOf volumes(v) Is LayoutParser.StrideSet Then
                    caption = ResourceStrings.GetString(-6198033) & count & ResourceStrings.GetString(-6194565)
                ElseIf TypeOf volumes(v) Is LayoutParser.MirroredSet Then
                    caption = ResourceStrings.GetString(-6198047) & count & ResourceStrings.GetString(-6194565)
                End If

                Trace.Assert(Not volumes.Item(v) Is Nothing)
                volumes.Item(v).SetCaption(caption)
                ' Every node returned is tagged as a volume, whatever its layout type.
                volumes.Item(v).SetKind(DataStream.EntryKind.Volume)
                result.Add(volumes.Item(v))
            Next
        Next

        Return result

    End Function

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Entry joined from one or more records.
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class RawEntry
        ''' <summary>
        ''' Kind is byte 3 of the joined data and Priority is the record sequence. ParseHeader
        ''' replaces Data with the bytes that follow the key and name.
        ''' </summary>
        Friend Kind As Byte
        Friend Data() As Byte
        Friend Priority As UInteger
        Friend Key As String

        ''' <summary>
        ''' Read the entry name.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ReadName() As String
            ' Skips a count-prefixed hex field at the start of Data and returns the count-prefixed
            ' string after it.
            Dim index As Integer = 0
            ReadPackedHex(Data, index)
            Return ReadPackedString(Data, index)
        End Function

        ''' <summary>
        ''' Read kind and key, and keep the remaining data.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub ParseHeader()
            ' Bytes 0 to 7 are read only for the kind at byte 3. For example, a 224-byte Data with
            ' a 4-byte key moves index from 8 to 13, and a 5-byte name then moves it to 19. The
            ' remaining 205 bytes become Data.
            Kind = Data(3)
            Dim index As Integer = 8
            Key = ReadPackedHex(Data, index)
            ReadPackedString(Data, index)
            Dim rest(Data.Length - index - 1) As Byte
            Array.Copy(Data, index, rest, 0, rest.Length)
            Data = rest
        End Sub
    End Class

    ''' <summary>
    ''' Span information.
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class EntryInfo
        Friend ComponentKey As String
        Friend Start As Long
        Friend VolumeOffset As Long
        Friend Length As Long
        Friend GuidKey As String
        Friend Rank As Long

        Public Sub New(ByVal entry As RawEntry)
            Dim index As Integer = 0
            index += 4
            index += 8
            ' After skipping 12 bytes, two 64-bit fields at offsets 12 and 20 are read in machine
            ' order and then swapped. A value above Long.MaxValue makes CLng throw, and the info
            ' is dropped by the handler in CollectRecords.
            Start = CLng(InteropUtilities.SwapUInt64Endian(BitConverter.ToUInt64(entry.Data, index)))
            index += 8
            VolumeOffset = CLng(InteropUtilities.SwapUInt64Endian(BitConverter.ToUInt64(entry.Data, index)))
            index += 8
            ' From offset 28 the fields are count-prefixed. Index advances through the length, the
            ' component key, the GUID key and the rank.
            Length = ReadPackedLong(entry.Data, index)
            ComponentKey = ReadPackedHex(entry.Data, index)
            GuidKey = ReadPackedHex(entry.Data, index)
            Rank = ReadPackedUInt(entry.Data, index)
        End Sub
    End Class

    ''' <summary>
    ''' Disk header.
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class NativeHeader

        ''' <summary>
        ''' Explicit layout with Pack 1. The three identity fields take 64 bytes each, at offsets
        ''' 48, 112 and 176. The two 8-byte fields at 283 and 291 are stored big-endian.
        ''' </summary>
        <FieldOffset(0)> Private _magic As ULong
        <FieldOffset(48)> <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Private _diskId As String
        <FieldOffset(112)> <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Private _hostId As String
        <FieldOffset(176)> <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Private _groupId As String
        <FieldOffset(283)> Private _firstOffset As ULong
        <FieldOffset(291)> Private _secondOffset As ULong

        ''' <summary>
        ''' Verify that the header is valid.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function IsValid() As Boolean

            ' The magic is compared in machine byte order without swapping. The disk id must then
            ' parse as a non-empty GUID.
            If _magic <> 4918288445052899920UL Then Return False

            Try
                Dim id As New Guid(_diskId)
                If id = Guid.Empty Then Return False
            Catch
                Return False
            End Try

            Return True

        End Function

        Friend Function GetFirstOffset() As Long
            Try
                ' CLng throws for values above Long.MaxValue, which makes this getter return 0.
                Return CLng(InteropUtilities.SwapUInt64Endian(_firstOffset))
            Catch
                Return 0
            End Try
        End Function

        Friend Function GetSecondOffset() As Long
            Try
                Return CLng(InteropUtilities.SwapUInt64Endian(_secondOffset))
            Catch
                Return 0
            End Try
        End Function

        Friend Function GetGuid() As Guid
            Try
                ' Returns Guid.Empty on a parse failure. ScanHeader calls this only after IsValid
                ' has accepted the same text.
                Return New Guid(_diskId)
            Catch
                Return Guid.Empty
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Database record.
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class NativeRecord

        ''' <summary>
        ''' A 16-byte header followed by a 112-byte payload fills the 128-byte slot that
        ''' IsWellFormed asserts. Multi-byte fields are big-endian and swapped by the getters.
        ''' </summary>
        <FieldOffset(0)> Private _magic As UInteger
        <FieldOffset(4)> Private _sequence As UInteger
        <FieldOffset(8)> Private _hash As UInteger
        <FieldOffset(12)> Private _index As UShort
        <FieldOffset(14)> Private _total As UShort
        <FieldOffset(16)> <MarshalAs(UnmanagedType.ByValArray, SizeConst:=112, ArraySubType:=UnmanagedType.U1)> Friend Payload() As Byte

        Friend Function GetSequence() As UInteger
            Return InteropUtilities.SwapUInt32Endian(_sequence)
        End Function

        Friend Function GetHash() As UInteger
            Return InteropUtilities.SwapUInt32Endian(_hash)
        End Function

        Friend Function GetIndex() As UShort
            Return InteropUtilities.SwapUInt16Endian(_index)
        End Function

        Friend Function GetTotal() As UShort
            Return InteropUtilities.SwapUInt16Endian(_total)
        End Function

        ''' <summary>
        ''' Verify that the record is well formed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function IsWellFormed() As Boolean

            Trace.Assert(Marshal.SizeOf(Me) = 128)

            ' The magic is compared without a byte swap.
            If _magic <> 1263288918UL Then Return False
            ' Requiring index below total rejects every record whose total is 0.
            If GetIndex() >= GetTotal() Then Return False
            ' A zero hash is rejected, since the join step matches continuation records by hash.
            If GetHash() = 0 Then Return False

            Return True

        End Function
    End Class

    ''' <summary>
    ''' Group information.
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class GroupHeader
        Friend VolumeKey As String
        Friend Kind As Byte
        Friend EntryCount As UInteger
        Friend StripeSize As Long
        Friend Flags As UInteger

        Public Sub New(ByVal entry As RawEntry)
            Dim index As Integer = 0
            ' Reads in order: a skipped name string, the kind byte, 4 skipped bytes, the packed
            ' entry count, 16 skipped bytes, the hex volume key, 1 skipped byte, the packed stripe
            ' size and the packed flags. The packed readers return 0 on truncation; the direct
            ' kind read throws instead, and that is swallowed in CollectRecords.
            ReadPackedString(entry.Data, index)
            Kind = entry.Data(index)
            index += 1
            index += 4
            EntryCount = ReadPackedUInt(entry.Data, index)
            index += 8
            index += 8
            VolumeKey = ReadPackedHex(entry.Data, index)
            index += 1
            StripeSize = ReadPackedUInt(entry.Data, index)
            Flags = ReadPackedUInt(entry.Data, index)
        End Sub
    End Class

#End Region

End Module
