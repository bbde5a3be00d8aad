' Scans data sources for member headers of multi-disk arrays and rebuilds each array it finds as
' one composite layout node. ScanDiscImage reads two windows of block positions in every source.
' Each 4096-byte buffer whose first word matches the signature goes to both header parsers, and a
' parser that accepts it records a SectorEntry in arraysByKey under the array key, at the member's
' slot. After all sources are scanned, each key's members are checked for agreement and passed by
' level to a Build function, which turns them into LeafSpan children of a set node. arraysByKey is
' module state that each scan clears and refills, and the builders only read what the scan stored,
' so scans must not overlap.
Imports System.Runtime.InteropServices

Module DiskImageScanner

    ''' <summary>
    ''' Maps an array key to its members, sorted by slot. Because a SortedList keeps Values in slot
    ''' order, Values(0) is the lowest slot present. Every builder and the agreement check take
    ''' chunk size, member count, layout and level from that member.
    ''' </summary>
    Private arraysByKey As New Dictionary(Of String, SortedList(Of Integer, SectorEntry))

#Region "Structures"

    ''' <summary>
    ''' The explicit offsets place each field at a fixed byte of a 512-byte header taken from the
    ''' start of the scan buffer, and the gaps between offsets are bytes that are never read. The
    ''' Friend fields are what ProcessVolumeHeader logs and copies into SectorEntry.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Private NotInheritable Class VolumeHeader
        <FieldOffset(0)>
        Private _signature As UInteger
        <FieldOffset(4)>
        Private _version As UInteger
        <FieldOffset(8)>
        Private _revision As UInteger
        <FieldOffset(16)>
        Private _key0 As UInteger
        <FieldOffset(20)>
        Private _key1 As UInteger
        <FieldOffset(24)>
        Private _key2 As UInteger
        <FieldOffset(28)>
        Private _key3 As UInteger
        <FieldOffset(72)>
        Friend _level As Integer
        <FieldOffset(76)>
        Friend _layout As UInteger
        <FieldOffset(80)>
        Friend _extentLength As Long
        <FieldOffset(88)>
        Friend _chunkSize As UInteger
        <FieldOffset(92)>
        Friend _memberCount As UInteger
        <FieldOffset(96)>
        Private _reserved96 As Integer
        <FieldOffset(128)>
        Friend _startOffset As Long
        <FieldOffset(136)>
        Friend _sizeHint As Long
        <FieldOffset(144)>
        Friend _baseOffset As Long
        <FieldOffset(152)>
        Private _reserved152 As Long
        <FieldOffset(160)>
        Friend _entryIndex As UInteger
        <FieldOffset(164)>
        Private _reserved164 As UInteger
        <FieldOffset(220)>
        Private _maxEntries As UInteger
        ''' <summary>
        ''' 128 two-byte entries starting at byte 256 end at byte 512, which is the size that
        ''' ProcessVolumeHeader asserts with Trace.Assert.
        ''' </summary>
        <FieldOffset(256)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128, ArraySubType:=UnmanagedType.U2)>
        Friend _entryTable As UShort()

        Public Sub New()
            ' Allocating 128 elements gives UBound 127, which both IsValid and the slot lookup in
            ' ProcessVolumeHeader rely on.
            _entryTable = New UShort(127) {}
        End Sub

        ''' <summary>
        ''' TrackHeader builds its key with the same format string from its own four key words. A
        ''' volume header and a track header with equal key words therefore feed the same array.
        ''' </summary>
        Friend Function BuildVolumeKey() As String
            Dim fmt As String = ResourceStrings.GetString(-6193601)
            Return String.Format(fmt, _key0, _key1, _key2, _key3)
        End Function

        Friend Function IsValid() As Boolean
            If _signature <> 2838187772UI Then Return False
            ' TrackHeader requires version 0 at the same offset, so a buffer can pass at most one
            ' of the two IsValid checks.
            If _version <> 1 Then Return False
            If _memberCount = 0 Then Return False
            ' _memberCount becomes the number of members the builders loop over, kept within 1
            ' to 255.
            If _memberCount > 255 Then Return False
            ' Levels 0 and 5 build sets sized from _chunkSize, so a zero count is rejected
            ' for them.
            If (_level = 0 Or _level = 5) And _chunkSize = 0 Then Return False
            If _maxEntries = 0 Then Return False
            ' _entryIndex must fall between 0 and 127, because it indexes _entryTable.
            If _entryIndex > UBound(_entryTable) Then Return False
            Return True
        End Function

        Friend Function ToVersionString() As String
            Return String.Format(ResourceStrings.GetString(-6193635), _version, _revision)
        End Function
    End Class

    ''' <summary>
    ''' Shares the signature, version and revision offsets with VolumeHeader but spans far more
    ''' bytes. _entryIndex at 3980 makes the marshaled size at least 3984 bytes, which still fits
    ''' the 4096-byte buffer assembled by ScanDiscImage.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Private NotInheritable Class TrackHeader
        <FieldOffset(0)>
        Private _signature As UInteger
        <FieldOffset(4)>
        Private _version As UInteger
        <FieldOffset(8)>
        Private _revision As UInteger
        <FieldOffset(12)>
        Private _reserved12 As UInteger
        <FieldOffset(16)>
        Private _reserved16 As UInteger
        <FieldOffset(20)>
        Private _key0 As UInteger
        <FieldOffset(24)>
        Private _reserved24 As UInteger
        <FieldOffset(28)>
        Friend _level As Integer
        ''' <summary>
        ''' ProcessTrackHeader multiplies this by 2 to turn KiB into 512-byte sectors.
        ''' </summary>
        <FieldOffset(32)>
        Friend _sizeKiB As UInteger
        <FieldOffset(36)>
        Private _diskCount As UInteger
        <FieldOffset(40)>
        Friend _memberCount As UInteger
        <FieldOffset(44)>
        Private _reserved44 As UInteger
        <FieldOffset(48)>
        Private _reserved48 As UInteger
        <FieldOffset(52)>
        Private _key1 As UInteger
        <FieldOffset(56)>
        Private _key2 As UInteger
        <FieldOffset(60)>
        Private _key3 As UInteger
        <FieldOffset(64)>
        Private _reserved64 As UInteger
        <FieldOffset(68)>
        Private _reserved68 As UInteger
        <FieldOffset(72)>
        Private _reserved72 As UInteger
        <FieldOffset(76)>
        Private _reserved76 As UInteger
        <FieldOffset(80)>
        Private _reserved80 As UInteger
        <FieldOffset(84)>
        Private _reserved84 As UInteger
        <FieldOffset(88)>
        Private _reserved88 As UInteger
        <FieldOffset(92)>
        Private _reserved92 As UInteger
        <FieldOffset(96)>
        Private _reserved96 As UInteger
        <FieldOffset(100)>
        Private _reserved100 As UInteger
        <FieldOffset(104)>
        Private _reserved104 As UInteger
        <FieldOffset(108)>
        Private _reserved108 As UInteger
        <FieldOffset(256)>
        Friend _layout As UInteger
        ''' <summary>
        ''' Given in bytes; ProcessTrackHeader divides by 512 to get the chunk size in sectors.
        ''' </summary>
        <FieldOffset(260)>
        Friend _chunkBytes As UInteger
        <FieldOffset(264)>
        Private _reserved264 As UInteger
        <FieldOffset(268)>
        Private _reserved268 As UInteger
        <FieldOffset(3980)>
        Friend _entryIndex As UInteger

        ''' <summary>
        ''' Uses the same format as BuildVolumeKey, but here the key words sit at offsets 20, 52, 56
        ''' and 60 rather than 16 to 28.
        ''' </summary>
        Friend Function BuildTrackKey() As String
            Dim fmt As String = ResourceStrings.GetString(-6193601)
            Return String.Format(fmt, _key0, _key1, _key2, _key3)
        End Function

        Friend Function IsValid() As Boolean
            If _signature <> 2838187772UI Then Return False
            ' Only version 0 with revision 90 is accepted.
            If Not (_version = 0) Or Not (_revision = 90) Then Return False
            ' A zero _key0 or a zero _diskCount rejects the header.
            If _key0 = 0 Then Return False
            If _diskCount = 0 Then Return False
            If _memberCount > 255 Then Return False
            ' _memberCount becomes the number of members the builders loop over and must be 1 to
            ' 255.
            If _memberCount = 0 Then Return False
            Return True
        End Function

        Friend Function ToVersionString() As String
            Return String.Format(ResourceStrings.GetString(-6193635), _version, _revision)
        End Function
    End Class

    ''' <summary>
    ''' One recorded array member. Offsets and lengths are counted in the source's block positions,
    ''' the same units that TryGetBlock uses.
    ''' </summary>
    Private NotInheritable Class SectorEntry
        Friend _source As DataStream.DataSource
        Friend _chunkSize As ULong
        Friend _memberCount As UInteger
        Friend _layout As UInteger
        Friend _level As Integer
        Friend _startOffset As Long
        Friend _sizeHint As Long
        Friend _baseOffset As Long

        ''' <summary>
        ''' Used by ProcessTrackHeader, which then sets every other field itself.
        ''' </summary>
        Public Sub New(ByVal source As DataStream.DataSource)
            _source = source
        End Sub

        ''' <summary>
        ''' _startOffset is left for the caller to set. _baseOffset is filled from the header's
        ''' _extentLength, and the header's own _baseOffset is used only in ProcessVolumeHeader's
        ''' start calculation.
        ''' </summary>
        Public Sub New(ByVal source As DataStream.DataSource, ByVal header As VolumeHeader)
            _source = source
            _chunkSize = header._chunkSize
            _memberCount = header._memberCount
            _layout = header._layout
            _level = header._level
            _sizeHint = header._sizeHint
            _baseOffset = header._extentLength
        End Sub
    End Class

#End Region

#Region "Subs and Functions"

    ''' <summary>
    ''' Marshals the first 512 bytes of the buffer. An invalid header returns before anything is
    ''' logged or stored. A valid one is logged, and the member is stored only if its table entry is
    ''' below 128.
    ''' </summary>
    Private Sub ProcessVolumeHeader(ByVal file As Byte(), ByVal position As Long, ByVal setDefinition As DataStream.DataSource)
        Dim header = New VolumeHeader()
        Trace.Assert(Marshal.SizeOf(header) = 512)
        InteropUtilities.FillStructureFromBytes(file, 0UI, CUInt(Marshal.SizeOf(header)), header)

        If Not header.IsValid() Then Return
        Dim fmt As String = ResourceStrings.GetString(-6193649)
        ErrorReporter.LogMessage(String.Format(fmt, position, header.ToVersionString(), header.BuildVolumeKey(), header._level, header._layout, header._memberCount, header._chunkSize))

        ' 65535 stands for no entry. It fails the below-128 test, so nothing is stored.
        Dim entry As UShort = 65535
        If header._entryIndex <= UBound(header._entryTable) Then
            entry = header._entryTable(CInt(header._entryIndex))
        End If
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6193474), entry, header._startOffset, header.BuildVolumeKey(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If entry < 128 Then
            If Not arraysByKey.ContainsKey(header.BuildVolumeKey()) Then
                arraysByKey.Add(header.BuildVolumeKey(), New SortedList(Of Integer, SectorEntry))
            End If
            ' The indexer overwrites, so the last header seen for a slot wins. Sources are taken
            ' in queue order and positions in ascending order.
            arraysByKey(header.BuildVolumeKey())(entry) = New SectorEntry(setDefinition, header)
            ' Turns the header-relative start into a position in the source. Example: a header at
            ' position 2000 with _baseOffset 8 and _startOffset 2048 gives 4040.
            arraysByKey(header.BuildVolumeKey())(entry)._startOffset = position - header._baseOffset + header._startOffset
        End If
    End Sub

    ''' <summary>
    ''' Parses the same buffer as a track header. The slot is _entryIndex itself, with no upper
    ''' bound other than fitting in an Integer.
    ''' </summary>
    Private Sub ProcessTrackHeader(ByVal file As Byte(), ByVal position As Long, ByVal setDefinition As DataStream.DataSource)
        Dim header = New TrackHeader()
        InteropUtilities.FillStructureFromBytes(file, 0UI, CUInt(Marshal.SizeOf(header)), header)

        If Not header.IsValid() Then Return
        Dim fmt As String = ResourceStrings.GetString(-6193506)
        ErrorReporter.LogMessage(String.Format(fmt, position, header.ToVersionString(), header.BuildTrackKey(), header._layout, header._memberCount, header._chunkBytes, header._level, header._entryIndex, header._sizeKiB))

        Dim member As SectorEntry = New SectorEntry(setDefinition)
        Dim index As Integer

        Try
            ' An _entryIndex above Integer.MaxValue makes CInt throw OverflowException, and the
            ' Catch then drops the header before anything is stored.
            index = CInt(header._entryIndex)
            member._chunkSize = CULng(header._chunkBytes \ 512)
            ' Data starts _sizeKiB * 2 sectors before the header. Example: _sizeKiB 4 with the
            ' header at sector 100 gives a start of 92, and _sizeHint and _baseOffset are both 8.
            member._startOffset = position - header._sizeKiB * 2L
            member._sizeHint = header._sizeKiB * 2L
            member._baseOffset = header._sizeKiB * 2L
            member._layout = header._layout
            member._level = header._level
            member._memberCount = header._memberCount
        Catch ex As OverflowException
            Return
        End Try
        If Not arraysByKey.ContainsKey(header.BuildTrackKey()) Then
            arraysByKey.Add(header.BuildTrackKey(), New SortedList(Of Integer, SectorEntry))
        End If
        ' As with volume headers, a later header for the same slot replaces the earlier one.
        arraysByKey(header.BuildTrackKey())(index) = member
    End Sub

    ''' <summary>
    ''' Receives members.Values, so members(0) is the lowest slot. Only that member becomes the
    ''' span, running from its start offset for position blocks, and all other members are ignored.
    ''' </summary>
    Private Function BuildMultipath(ByVal members As IList(Of SectorEntry), ByVal position As Long) As LayoutParser.TreeNode
        Return New LayoutParser.LeafSpan(members(0)._startOffset, position, members(0)._source, ResourceStrings.GetString(-6194894))
    End Function

    ''' <summary>
    ''' Builds a stride set over members 0 to _memberCount - 1 in index order.
    ''' </summary>
    Private Function BuildRaid0(ByVal key As String, ByVal position As Long) As LayoutParser.TreeNode
        ' A missing slot ends the loop and makes the whole set Nothing, so this builder takes no
        ' missingCount. When position is 0, no length is known, and each member is used whole from
        ' offset 0 up to its Capacity instead of from its start offset.
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194916), members.Values(0)._chunkSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim node As LayoutParser.StrideSet = New LayoutParser.StrideSet(CLng(members.Values(0)._chunkSize), String.Empty)
        Dim memberMissing As Boolean = False

        ' The loop runs over slots 0 to _memberCount - 1. IsValid limits _memberCount to 1 to 255,
        ' so at least one slot is visited.
        For k As Integer = 0 To members.Values(0)._memberCount - 1
            If members.ContainsKey(k) Then
                If Not (position = 0) Then
                    node.AddChild(New LayoutParser.LeafSpan(members(k)._startOffset, position, members(k)._source, String.Format(ResourceStrings.GetString(-6194940), k)))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, position, members(k)._startOffset, members(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    node.AddChild(New LayoutParser.LeafSpan(0, members(k)._source.Capacity(), members(k)._source, String.Format(ResourceStrings.GetString(-6194940), k)))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, members(k)._source.Capacity(), 0, members(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                memberMissing = True
                Exit For
            End If
        Next
        If memberMissing Then
            Return Nothing
        End If
        Return node
    End Function

    ''' <summary>
    ''' Adds every recorded member in slot order, with no regard to _memberCount or to gaps, and
    ''' labels each one by its list position rather than its slot. Example: slots 0 and 2 become
    ''' children labelled 0 and 1. Nothing is ever counted as missing.
    ''' </summary>
    Private Function BuildRaid1(ByVal key As String, ByVal position As Long) As LayoutParser.TreeNode
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        Dim node As LayoutParser.FallbackSet = New LayoutParser.FallbackSet(String.Empty)
        For i As Integer = 0 To members.Count - 1
            node.AddChild(New LayoutParser.LeafSpan(members.Values(i)._startOffset, position, members.Values(i)._source, ResourceStrings.GetString(-6194805) & i))
        Next
        Return node
    End Function

    Private Function BuildRaid4(ByVal key As String, ByVal position As Long, ByRef missingCount As Integer) As LayoutParser.TreeNode
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        ' The second argument is one less than the member count, so a 4-member set passes 3.
        ' Missing slots still get children, so the child count always equals _memberCount.
        Dim node As LayoutParser.MirroredSet = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), members.Values(0)._memberCount - 1L, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)

        For k As Integer = 0 To members.Values(0)._memberCount - 1
            If members.ContainsKey(k) Then
                node.AddChild(New LayoutParser.LeafSpan(members(k)._startOffset, position, members(k)._source, ResourceStrings.GetString(-6194699) & k))
            Else
                ' The placeholder keeps child k at member index k. It is counted in
                ' missingCount, which the caller reports.
                node.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6194722)))
                missingCount += 1
            End If
        Next
        Return node
    End Function

    Private Function BuildRaid5(ByVal key As String, ByVal position As Long, ByRef missingCount As Integer) As LayoutParser.TreeNode
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        Dim node As LayoutParser.TreeNode = Nothing

        ' The layout selects the set's parameters. An unknown layout returns Nothing before any
        ' member is added, so the array is dropped.
        Select Case members.Values(0)._layout
            ' Layouts 0 and 2 build the same set and differ only in Async versus Sync timing, and
            ' layouts 1 and 3 differ in the same way.
            Case 5 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), members.Values(0)._memberCount - 1L, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 4 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), 0, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 0 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), members.Values(0)._memberCount - 1L, members.Values(0)._memberCount - 1L, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 2 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), members.Values(0)._memberCount - 1L, members.Values(0)._memberCount - 1L, LayoutParser.Timing.Sync, 1, 1, String.Empty)
            Case 1 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), 0, 1, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 3 : node = New LayoutParser.MirroredSet(CLng(members.Values(0)._chunkSize), 0, 1, LayoutParser.Timing.Sync, 1, 1, String.Empty)
            Case Else : Return Nothing
        End Select

        ' Each slot gets either its member's span or a NullSource placeholder, so the set always
        ' has _memberCount children, and each placeholder is logged.
        For k As Integer = 0 To members.Values(0)._memberCount - 1
            If members.ContainsKey(k) Then
                node.AddChild(New LayoutParser.LeafSpan(members(k)._startOffset, position, members(k)._source, ResourceStrings.GetString(-6194750) & k))
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195158), k, position, members(k)._startOffset, members(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                node.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6195073)))
                missingCount += 1
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195104), k, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next
        Return node
    End Function

    ''' <summary>
    ''' Joins the members end to end in slot order. As in BuildRaid0, a missing slot makes the
    ''' result Nothing, and missingCount is never changed.
    ''' </summary>
    Private Function BuildLinear(ByVal key As String, ByVal position As Long, ByRef missingCount As Integer) As LayoutParser.TreeNode
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6195129), members.Values(0)._chunkSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim node As LayoutParser.SeriesNode = New LayoutParser.SeriesNode(String.Empty)
        Dim memberMissing As Boolean = False
        For k As Integer = 0 To members.Values(0)._memberCount - 1
            If members.ContainsKey(k) Then
                Dim length As Long = position
                If position = 0 Then length = members(k)._source.Capacity()
                ' The trim uses the first member's _chunkSize for every member, and a zero chunk
                ' size leaves the length untouched.
                If members.Values(0)._chunkSize > 0 Then
                    ' The length is rounded down to a whole multiple of _chunkSize, and one more
                    ' multiple is dropped when it is already exact. Example: with 128, a length of
                    ' 1000 becomes 896, and 1024 also becomes 896.
                    Dim chunks = length \ members.Values(0)._chunkSize
                    ' A length at or below one chunk becomes 0. Example: with 128, lengths of 100
                    ' and 128 both give 0.
                    If length Mod members.Values(0)._chunkSize = 0 Then chunks -= 1
                    length = chunks * members.Values(0)._chunkSize
                End If

                If position <> 0 Then
                    node.AddChild(New LayoutParser.LeafSpan(members(k)._startOffset, length, members(k)._source, ResourceStrings.GetString(-6195012) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, length, members(k)._startOffset, members(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    node.AddChild(New LayoutParser.LeafSpan(0, length, members(k)._source, ResourceStrings.GetString(-6195012) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, length, 0, members(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                memberMissing = True
                Exit For
            End If
        Next
        If memberMissing Then
            Return Nothing
        End If
        Return node
    End Function

    ''' <summary>
    ''' Missing slots become NullSource placeholders counted in missingCount, as in BuildRaid4.
    ''' Present members use their full capacity from offset 0 when position is 0.
    ''' </summary>
    Private Function BuildRaid10(ByVal key As String, ByVal position As Long, ByRef missingCount As Integer) As LayoutParser.TreeNode
        Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)
        ' The layout word is split into its low 8 bits, the next 7 bits and everything from bit 15
        ' up. Example: 259 gives 3, 1 and 0, while 33027 gives 3, 1 and 1.
        Dim nearCopies As Integer = members.Values(0)._layout Mod 256
        Dim farCopies As Integer = (members.Values(0)._layout \ 256) Mod 128
        Dim offsetFlag As Integer = members.Values(0)._layout \ 32768

        ErrorReporter.LogFormat(ResourceStrings.GetString(-6195035), members.Values(0)._chunkSize, nearCopies, farCopies, offsetFlag, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only far copies of 1 with the offset flag clear go on. Example: layout 259 goes on,
        ' while 33027 is logged and yields Nothing.
        If Not (farCopies = 1) Or Not (offsetFlag = 0) Then
            ErrorReporter.LogMessage(ResourceStrings.GetString(-6194981))
            Return Nothing
        End If

        ' The three fields decoded from the layout word are passed to the set along with the chunk
        ' size.
        Dim node As LayoutParser.GroupedSet = New LayoutParser.GroupedSet(CLng(members.Values(0)._chunkSize), nearCopies, farCopies, offsetFlag)
        For k As Integer = 0 To members.Values(0)._memberCount - 1
            If members.ContainsKey(k) Then
                If position <> 0 Then
                    node.AddChild(New LayoutParser.LeafSpan(members(k)._startOffset, position, members(k)._source, ResourceStrings.GetString(-6194369) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, position, members(k)._startOffset, members(k)._source.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    node.AddChild(New LayoutParser.LeafSpan(0, members(k)._source.Capacity(), members(k)._source, ResourceStrings.GetString(-6194369) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, members(k)._source.Capacity(), 0, members(k)._source.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                node.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6194395)))
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195104), k, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                missingCount += 1
            End If
        Next

        Return node
    End Function

    ''' <summary>
    ''' Returns one composite node for each array that could be built. A cancel during the scan
    ''' returns MapData while it is still empty, because nodes are only added after every source has
    ''' been read.
    ''' </summary>
    Friend Function ScanDiscImage(ByVal sources As List(Of DataStream.DataSource), ByVal extraSources As List(Of DataStream.DataSource), ByVal reporter As ScanModule.LogHandler) As List(Of DataStream.DataSource)
        Dim MapData As New List(Of DataStream.DataSource)
        ' Eight 512-byte blocks fill this 4096-byte buffer, which holds the largest header read
        ' here.
        Dim bytes As Byte() = New Byte(4095) {}
        Dim block As DataStream.DataBlock = DataStream.EmptyBlock
        ' Clearing here drops every member recorded by an earlier call.
        arraysByKey.Clear()

        Dim pending As New Queue(Of DataStream.DataSource)

        'Make shallow copy of incoming lists
        For Each e In sources
            pending.Enqueue(e)
        Next
        For Each e In extraSources
            pending.Enqueue(e)
        Next

        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194428), pending.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim started = Now()
        While pending.Count > 0
            Dim source As DataStream.DataSource = pending.Dequeue()
            If reporter IsNot Nothing Then reporter.Invoke(ResourceStrings.GetString(-6194330), source.RenderText())

            Dim regionStarts As New List(Of Long)
            ' Two windows are scanned: one from position 0 and one ending at Capacity. Each loop
            ' includes both ends, so it covers 32769 positions. Example: a capacity of 100000
            ' gives 0 to 32768 and 67232 to 100000.
            regionStarts.Add(0) : regionStarts.Add(source.Capacity() - 32768)
            For Each regionStart In regionStarts
                For position = regionStart To regionStart + 32768
                    ' Called at every position so that messages keep being processed and a cancel
                    ' request is seen within one block.
                    InteropUtilities.PumpMessagesThrottled()
                    If ProgressOverlay.IsCancelRequested() Then Return MapData
                    If source.TryGetBlock(position, block) Then
                        ' Only the first four bytes of the block decide whether a header parse is
                        ' tried.
                        Dim sig As UInteger = BitConverter.ToUInt32(block.Data, 0)
                        If sig <> 2838187772UI Then
                            Continue For
                        End If

                        ' Clearing first means that any block that cannot be read stays
                        ' zero-filled in the buffer.
                        Array.Clear(bytes, 0, bytes.Length)
                        For i As Long = 0 To 7
                            ' This Continue For moves on to the next i, skipping only the copy for
                            ' the unreadable block.
                            If Not source.TryGetBlock(position + i, block) Then
                                Continue For
                            End If
                            Array.Copy(block.Data, 0L, bytes, i * 512L, 512L)
                        Next
                        ' Both parsers see every match, and the version rules decide which one, if
                        ' any, keeps it.
                        ProcessVolumeHeader(bytes, position, source)
                        ProcessTrackHeader(bytes, position, source)
                    End If
                Next
            Next
        End While
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194353), Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        If reporter IsNot Nothing Then reporter.Invoke(ResourceStrings.GetString(-6194263), String.Empty)
        For Each key In arraysByKey.Keys
            Dim members As SortedList(Of Integer, SectorEntry) = arraysByKey(key)

            ErrorReporter.LogFormat(ResourceStrings.GetString(-6194290), key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim membersAgree As Boolean = True
            ' Each member is compared with the lowest slot on chunk size, member count, layout and
            ' level. Start offsets and sizes may differ between members.
            For i = 1 To members.Count - 1
                membersAgree = membersAgree And members.Values(i)._chunkSize = members.Values(0)._chunkSize
                membersAgree = membersAgree And members.Values(i)._memberCount = members.Values(0)._memberCount
                membersAgree = membersAgree And members.Values(i)._layout = members.Values(0)._layout
                membersAgree = membersAgree And members.Values(i)._level = members.Values(0)._level
            Next

            If Not (membersAgree) Then
                ErrorReporter.LogMessage(ResourceStrings.GetString(-6194187))
                Continue For
            End If

            'Build the array
            Dim node As LayoutParser.TreeNode = Nothing
            ' The starting length is the larger of the first member's two sizes, lowered by any
            ' positive size of the other members. Example: first member with 0 and 2000, second
            ' with 1500 and 1500 gives 1500. The result is 0 only when both of the first member's
            ' sizes are 0.
            Dim memberLength As Long = Math.Max(members.Values(0)._sizeHint, members.Values(0)._baseOffset)
            For i = 1 To members.Count - 1
                If members.Values(i)._sizeHint > 0 Then memberLength = Math.Min(memberLength, members.Values(i)._sizeHint)
                If members.Values(i)._baseOffset > 0 Then memberLength = Math.Min(memberLength, members.Values(i)._baseOffset)
            Next

            Dim caption As String = String.Empty
            Dim missingCount As Integer = 0
            ' Levels not listed here leave node as Nothing, and the array is skipped without a
            ' message.
            Select Case members.Values(0)._level
                Case -4
                    caption = ResourceStrings.GetString(-6194224)
                    ' This builder receives the sorted values, while all the others look the array
                    ' up again by key.
                    node = BuildMultipath(members.Values, memberLength)
                Case 0
                    caption = ResourceStrings.GetString(-6194237)
                    node = BuildRaid0(key, memberLength)
                Case 1
                    caption = ResourceStrings.GetString(-6194633)
                    node = BuildRaid1(key, memberLength)
                Case 4
                    caption = ResourceStrings.GetString(-6194645)
                    node = BuildRaid4(key, memberLength, missingCount)
                Case 5
                    caption = ResourceStrings.GetString(-6194657)
                    node = BuildRaid5(key, memberLength, missingCount)
                Case -1
                    caption = ResourceStrings.GetString(-6194669)
                    node = BuildLinear(key, memberLength, missingCount)
                Case 10
                    caption = ResourceStrings.GetString(-6194680)
                    node = BuildRaid10(key, memberLength, missingCount)
            End Select

            If (Not node Is Nothing) Then
                If (Not caption = String.Empty) Then
                    ' The child count includes the placeholder spans for missing members; missingCount
                    ' says how many of the children are placeholders.
                    caption += ResourceStrings.GetString(-6205360) + node._children.Count.ToString + ResourceStrings.GetString(-6194565)
                    If missingCount > 0 Then
                        caption += ResourceStrings.GetString(-6205360) + missingCount.ToString + ResourceStrings.GetString(-6194578)
                    End If
                End If

                ' The caption is set even when it is empty, which happens for no level that
                ' reaches this point.
                node.SetCaption(caption)
                node.SetKind(DataStream.EntryKind.Composite)
                MapData.Add(node)
            End If
            members = Nothing
        Next

        Return MapData
    End Function

#End Region

End Module
