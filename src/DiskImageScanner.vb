Imports System.Runtime.InteropServices

Module DiskImageScanner

    ''' <summary>
    ''' Holds the arrays found by the current scan, mapping an identity key to its members ordered
    ''' by member index. It is module-level and cleared by every scan, so two scans running together
    ''' would share it.
    ''' </summary>
    Private IOTypingDictionary As New Dictionary(Of String, SortedList(Of Integer, SectorEntry))

#Region "Structures"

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
        Friend _mediaType As Integer
        <FieldOffset(76)>
        Friend _format As UInteger
        <FieldOffset(80)>
        Friend _extentLength As Long
        <FieldOffset(88)>
        Friend _sectorCount As UInteger
        <FieldOffset(92)>
        Friend _sectorsPerBlock As UInteger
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
        <FieldOffset(256)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128, ArraySubType:=UnmanagedType.U2)>
        Friend _entryTable As UShort()

        Public Sub New()
            _entryTable = New UShort(127) {}
        End Sub

        Friend Function BuildVolumeKey() As String
            Dim fmt As String = ResourceStrings.GetString(-6193601)
            Return String.Format(fmt, _key0, _key1, _key2, _key3)
        End Function

        Friend Function IsValid() As Boolean
            If _signature <> 2838187772UI Then Return False
            If _version <> 1 Then Return False
            If _sectorsPerBlock = 0 Then Return False
            ' _sectorsPerBlock becomes the number of members the builders loop over, kept within 1
            ' to 255.
            If _sectorsPerBlock > 255 Then Return False
            ' Media types 0 and 5 build sets sized from _sectorCount, so a zero count is rejected
            ' for them.
            If (_mediaType = 0 Or _mediaType = 5) And _sectorCount = 0 Then Return False
            If _maxEntries = 0 Then Return False
            ' _entryIndex selects this disk's slot in the 128-entry table, so it must be 0 to 127.
            If _entryIndex > UBound(_entryTable) Then Return False
            Return True
        End Function

        Friend Function ToVersionString() As String
            Return String.Format(ResourceStrings.GetString(-6193635), _version, _revision)
        End Function
    End Class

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
        Friend _trackMode As Integer
        <FieldOffset(32)>
        Friend _blockSize As UInteger
        <FieldOffset(36)>
        Private _memberCount As UInteger
        <FieldOffset(40)>
        Friend _layerCount As UInteger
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
        Friend _dataFormat As UInteger
        <FieldOffset(260)>
        Friend _sizeBytes As UInteger
        <FieldOffset(264)>
        Private _reserved264 As UInteger
        <FieldOffset(268)>
        Private _reserved268 As UInteger
        <FieldOffset(3980)>
        Friend _entryIndex As UInteger

        Friend Function BuildTrackKey() As String
            Dim fmt As String = ResourceStrings.GetString(-6193601)
            Return String.Format(fmt, _key0, _key1, _key2, _key3)
        End Function

        Friend Function IsValid() As Boolean
            If _signature <> 2838187772UI Then Return False
            If Not (_version = 0) Or Not (_revision = 90) Then Return False
            If _key0 = 0 Then Return False
            If _memberCount = 0 Then Return False
            If _layerCount > 255 Then Return False
            ' _layerCount becomes the number of members the builders loop over and must be 1 to
            ' 255.
            If _layerCount = 0 Then Return False
            Return True
        End Function

        Friend Function ToVersionString() As String
            Return String.Format(ResourceStrings.GetString(-6193635), _version, _revision)
        End Function
    End Class

    ''' <summary>
    ''' Represents one member disk of an array, holding the fields copied from whichever header
    ''' described it.
    ''' </summary>
    Private NotInheritable Class SectorEntry
        Friend _source As DataStream.DataSource
        Friend _sectorCount As ULong
        Friend _blockCount As UInteger
        Friend _format As UInteger
        Friend _mediaType As Integer
        Friend _startOffset As Long
        Friend _sizeHint As Long
        Friend _baseOffset As Long

        Public Sub New(ByVal source As DataStream.DataSource)
            _source = source
        End Sub

        Public Sub New(ByVal source As DataStream.DataSource, ByVal header As VolumeHeader)
            _source = source
            _sectorCount = header._sectorCount
            _blockCount = header._sectorsPerBlock
            _format = header._format
            _mediaType = header._mediaType
            _sizeHint = header._sizeHint
            ' For volume headers _baseOffset holds the header's _extentLength. The header's own
            ' _baseOffset feeds only the start offset that the caller computes.
            _baseOffset = header._extentLength
        End Sub
    End Class

#End Region

#Region "Subs and Functions"

    Private Sub ProcessNTFSMeta(ByVal file As Byte(), ByVal position As Long, ByVal setDefinition As DataStream.DataSource)
        Dim msft = New VolumeHeader()
        ' The layout must stay exactly 512 bytes: the entry table starts at 256 and holds 128
        ' two-byte entries, so 256 + 128 * 2 = 512. Moving or resizing a field trips this assert.
        Trace.Assert(Marshal.SizeOf(msft) = 512)
        InteropUtilities.FillStructureFromBytes(file, 0UI, CUInt(Marshal.SizeOf(msft)), msft)

        If Not msft.IsValid() Then Return
        Dim str1 As String = ResourceStrings.GetString(-6193649)
        ErrorReporter.LogMessage(String.Format(str1, position, msft.ToVersionString(), msft.BuildVolumeKey(), msft._mediaType, msft._format, msft._sectorsPerBlock, msft._sectorCount))

        Dim entry As UShort = 65535
        If msft._entryIndex <= UBound(msft._entryTable) Then
            entry = msft._entryTable(CInt(msft._entryIndex))
        End If
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6193474), entry, msft._startOffset, msft.BuildVolumeKey(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only member indices 0 to 127 are stored. The 65535 default and any larger table value
        ' leave this disk out of every array.
        If entry < 128 Then
            If Not IOTypingDictionary.ContainsKey(msft.BuildVolumeKey()) Then
                IOTypingDictionary.Add(msft.BuildVolumeKey(), New SortedList(Of Integer, SectorEntry))
            End If
            ' A later header with the same key and member index replaces the earlier one. On one
            ' disk the tail region is scanned after the head.
            IOTypingDictionary(msft.BuildVolumeKey())(entry) = New SectorEntry(setDefinition, msft)
            ' The constructor does not copy the start offset, so it is set here relative to where
            ' the header was found. Example: a header at sector 8 with _baseOffset 8 and
            ' _startOffset 2048 gives 8 - 8 + 2048 = 2048.
            IOTypingDictionary(msft.BuildVolumeKey())(entry)._startOffset = position - msft._baseOffset + msft._startOffset
        End If
    End Sub

    Private Sub ProcessNTFSExtends(ByVal file As Byte(), ByVal position As Long, ByVal setDefinition As DataStream.DataSource)
        Dim msft = New TrackHeader()
        ' TrackHeader ends at byte 3984 because _entryIndex sits at offset 3980. It is therefore
        ' filled from the full 4096-byte buffer, since one 512-byte sector would not reach that
        ' field.
        InteropUtilities.FillStructureFromBytes(file, 0UI, CUInt(Marshal.SizeOf(msft)), msft)

        If Not msft.IsValid() Then Return
        Dim str1 As String = ResourceStrings.GetString(-6193506)
        ErrorReporter.LogMessage(String.Format(str1, position, msft.ToVersionString(), msft.BuildTrackKey(), msft._dataFormat, msft._layerCount, msft._sizeBytes, msft._trackMode, msft._entryIndex, msft._blockSize))

        Dim fr As SectorEntry = New SectorEntry(setDefinition)
        Dim index As Integer

        Try
            ' CInt throws OverflowException for an index above Integer.MaxValue, and the header is
            ' then dropped. Unlike volume headers, any index up to that bound is accepted.
            index = CInt(msft._entryIndex)
            ' Integer division by 512 drops any partial sector.
            fr._sectorCount = CULng(msft._sizeBytes \ 512)
            ' Data starts _blockSize * 2 sectors before the header. Example: _blockSize 4 with the
            ' header at sector 100 gives a start of 92, and _sizeHint and _baseOffset are both 8.
            fr._startOffset = position - msft._blockSize * 2L
            fr._sizeHint = msft._blockSize * 2L
            fr._baseOffset = msft._blockSize * 2L
            fr._format = msft._dataFormat
            fr._mediaType = msft._trackMode
            fr._blockCount = msft._layerCount
        Catch ex As OverflowException
            Return
        End Try
        If Not IOTypingDictionary.ContainsKey(msft.BuildTrackKey()) Then
            IOTypingDictionary.Add(msft.BuildTrackKey(), New SortedList(Of Integer, SectorEntry))
        End If
        IOTypingDictionary(msft.BuildTrackKey())(index) = fr
    End Sub

    Private Function MftSpecialFunc(ByVal sortedFiles As IList(Of SectorEntry), ByVal position As Long) As LayoutParser.TreeNode
        ' Only the lowest-indexed member is used; any other members with the same key are ignored.
        Return New LayoutParser.LeafSpan(sortedFiles(0)._startOffset, position, sortedFiles(0)._source, ResourceStrings.GetString(-6194894))
    End Function

    ''' <summary>
    ''' Builds a stride set over members 0 to _blockCount - 1 in index order.
    ''' </summary>
    Private Function UnnamedFunc(ByVal key As String, ByVal position As Long) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194916), Files.Values(0)._sectorCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim ior As LayoutParser.StrideSet = New LayoutParser.StrideSet(CLng(Files.Values(0)._sectorCount), String.Empty)
        Dim AllFound As Boolean = False

        For k As Integer = 0 To Files.Values(0)._blockCount - 1
            If Files.ContainsKey(k) Then
                ' A zero length means each member is taken whole, from offset 0 to its capacity.
                If Not (position = 0) Then
                    ior.AddChild(New LayoutParser.LeafSpan(IOTypingDictionary(key)(k)._startOffset, position, IOTypingDictionary(key)(k)._source, String.Format(ResourceStrings.GetString(-6194940), k)))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, position, IOTypingDictionary(key)(k)._startOffset, IOTypingDictionary(key)(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    ior.AddChild(New LayoutParser.LeafSpan(0, IOTypingDictionary(key)(k)._source.Capacity(), IOTypingDictionary(key)(k)._source, String.Format(ResourceStrings.GetString(-6194940), k)))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, IOTypingDictionary(key)(k)._source.Capacity(), 0, IOTypingDictionary(key)(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                ' A single missing member discards the whole array here, unlike the builders that
                ' fill gaps with placeholder spans.
                AllFound = True
                Exit For
            End If
        Next
        If AllFound Then
            Return Nothing
        End If
        Return ior
    End Function

    Private Function IndexFunc(ByVal key As String, ByVal position As Long) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        Dim ior As LayoutParser.FallbackSet = New LayoutParser.FallbackSet(String.Empty)
        For i As Integer = 0 To Files.Count - 1
            ' The label carries the position in the sorted list, not the member index, so the
            ' first label ends in 0 even when member 0 is missing.
            ior.AddChild(New LayoutParser.LeafSpan(Files.Values(i)._startOffset, position, Files.Values(i)._source, ResourceStrings.GetString(-6194805) & i))
        Next
        Return ior
    End Function

    Private Function ParityFunc(ByVal key As String, ByVal position As Long, ByRef ReservedAccessData As Integer) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        Dim ior As LayoutParser.MirroredSet = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), Files.Values(0)._blockCount - 1L, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)

        For k As Integer = 0 To Files.Values(0)._blockCount - 1
            If Files.ContainsKey(k) Then
                ior.AddChild(New LayoutParser.LeafSpan(IOTypingDictionary(key)(k)._startOffset, position, IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6194699) & k))
            Else
                ' The placeholder keeps child k at member index k. It is counted in
                ' ReservedAccessData, which the caller reports.
                ior.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6194722)))
                ReservedAccessData += 1
            End If
        Next
        Return ior
    End Function

    Private Function UnknownAttribFunc(ByVal key As String, ByVal position As Long, ByRef ReservedAccessData As Integer) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        Dim ior As LayoutParser.TreeNode = Nothing

        ' The format selects the set's parameters. An unknown format returns Nothing before any
        ' member is added, so the array is dropped.
        Select Case Files.Values(0)._format
            Case 5 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), Files.Values(0)._blockCount - 1L, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 4 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), 0, 0, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 0 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), Files.Values(0)._blockCount - 1L, Files.Values(0)._blockCount - 1L, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 2 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), Files.Values(0)._blockCount - 1L, Files.Values(0)._blockCount - 1L, LayoutParser.Timing.Sync, 1, 1, String.Empty)
            Case 1 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), 0, 1, LayoutParser.Timing.Async, 1, 1, String.Empty)
            Case 3 : ior = New LayoutParser.MirroredSet(CLng(Files.Values(0)._sectorCount), 0, 1, LayoutParser.Timing.Sync, 1, 1, String.Empty)
            Case Else : Return Nothing
        End Select

        For k As Integer = 0 To Files.Values(0)._blockCount - 1
            If Files.ContainsKey(k) Then
                ior.AddChild(New LayoutParser.LeafSpan(IOTypingDictionary(key)(k)._startOffset, position, IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6194750) & k))
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195158), k, position, IOTypingDictionary(key)(k)._startOffset, IOTypingDictionary(key)(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                ior.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6195073)))
                ReservedAccessData += 1
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195104), k, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next
        Return ior
    End Function

    Private Function ReparseFunc(ByVal key As String, ByVal position As Long, ByRef ReservedAccessData As Integer) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6195129), Files.Values(0)._sectorCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim ior As LayoutParser.SeriesNode = New LayoutParser.SeriesNode(String.Empty)
        Dim AllFound As Boolean = False
        For k As Integer = 0 To Files.Values(0)._blockCount - 1
            If Files.ContainsKey(k) Then
                Dim pp As Long = position
                If position = 0 Then pp = IOTypingDictionary(key)(k)._source.Capacity()
                If Files.Values(0)._sectorCount > 0 Then
                    ' The length is rounded down to a whole multiple of _sectorCount, and one more
                    ' multiple is dropped when it is already exact. Example: with 128, a length of
                    ' 1000 becomes 896, and 1024 also becomes 896.
                    Dim ss = pp \ Files.Values(0)._sectorCount
                    If pp Mod Files.Values(0)._sectorCount = 0 Then ss -= 1
                    pp = ss * Files.Values(0)._sectorCount
                End If

                If position <> 0 Then
                    ior.AddChild(New LayoutParser.LeafSpan(IOTypingDictionary(key)(k)._startOffset, pp, IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6195012) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, pp, IOTypingDictionary(key)(k)._startOffset, IOTypingDictionary(key)(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    ior.AddChild(New LayoutParser.LeafSpan(0, pp, IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6195012) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, pp, 0, IOTypingDictionary(key)(k)._source.DisplayText(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                AllFound = True
                Exit For
            End If
        Next
        If AllFound Then
            Return Nothing
        End If
        Return ior
    End Function

    Private Function DeviceAndReparseFunc(ByVal key As String, ByVal position As Long, ByRef ReservedAccessData As Integer) As LayoutParser.TreeNode
        Dim Files As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)
        ' The format word is split into its low 8 bits, the next 7 bits and everything from bit 15
        ' up. Example: 259 gives 3, 1 and 0, while 33027 gives 3, 1 and 1.
        Dim AttributeFlag As Integer = Files.Values(0)._format Mod 256
        Dim AttributeType As Integer = (Files.Values(0)._format \ 256) Mod 128
        Dim IsNonresident As Integer = Files.Values(0)._format \ 32768

        ErrorReporter.LogFormat(ResourceStrings.GetString(-6195035), Files.Values(0)._sectorCount, AttributeFlag, AttributeType, IsNonresident, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only a middle part of 1 with nothing at bit 15 or above is built; anything else is
        ' reported and dropped.
        If Not (AttributeType = 1) Or Not (IsNonresident = 0) Then
            ErrorReporter.LogMessage(ResourceStrings.GetString(-6194981))
            Return Nothing
        End If

        Dim ior As LayoutParser.GroupedSet = New LayoutParser.GroupedSet(CLng(Files.Values(0)._sectorCount), AttributeFlag, AttributeType, IsNonresident)
        For k As Integer = 0 To Files.Values(0)._blockCount - 1
            If Files.ContainsKey(k) Then
                If position <> 0 Then
                    ior.AddChild(New LayoutParser.LeafSpan(IOTypingDictionary(key)(k)._startOffset, position, IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6194369) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194839), k, position, IOTypingDictionary(key)(k)._startOffset, IOTypingDictionary(key)(k)._source.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    ior.AddChild(New LayoutParser.LeafSpan(0, IOTypingDictionary(key)(k)._source.Capacity(), IOTypingDictionary(key)(k)._source, ResourceStrings.GetString(-6194369) & k))
                    ErrorReporter.LogFormat(ResourceStrings.GetString(-6194758), k, IOTypingDictionary(key)(k)._source.Capacity(), 0, IOTypingDictionary(key)(k)._source.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                ior.AddChild(New LayoutParser.LeafSpan(0, position, DataStream.NullSource, ResourceStrings.GetString(-6194395)))
                ErrorReporter.LogFormat(ResourceStrings.GetString(-6195104), k, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ReservedAccessData += 1
            End If
        Next

        Return ior
    End Function

    Friend Function ScanDiscImage(ByVal log As List(Of DataStream.DataSource), ByVal extraSources As List(Of DataStream.DataSource), ByVal reporter As ScanModule.LogHandler) As List(Of DataStream.DataSource)
        Dim MapData As New List(Of DataStream.DataSource)
        Dim bytes As Byte() = New Byte(4095) {}
        Dim sec As DataStream.DataBlock = DataStream.EmptyBlock
        IOTypingDictionary.Clear()

        Dim q As New Queue(Of DataStream.DataSource)

        'Make shallow copy of incoming lists
        For Each e In log
            q.Enqueue(e)
        Next
        For Each e In extraSources
            q.Enqueue(e)
        Next

        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194428), q.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim t1 = Now()
        While q.Count > 0
            Dim d As DataStream.DataSource = q.Dequeue()
            If reporter IsNot Nothing Then reporter.Invoke(ResourceStrings.GetString(-6194330), d.RenderText())

            Dim files As New List(Of Long)
            ' Only the first and last 32768 sectors are searched. Each range is inclusive, so it
            ' covers 32769 positions.
            files.Add(0) : files.Add(d.Capacity() - 32768)
            For Each xPos In files
                For xno = xPos To xPos + 32768
                    InteropUtilities.PumpMessagesThrottled()
                    ' Arrays are built only after the scan finishes, so cancelling here returns an
                    ' empty list.
                    If ProgressOverlay.IsCancelRequested() Then Return MapData
                    If d.TryGetBlock(xno, sec) Then
                        ' Only the first sector's signature is checked; the next seven sectors are
                        ' copied without a check of their own.
                        Dim sig As UInteger = BitConverter.ToUInt32(sec.Data, 0)
                        If sig <> 2838187772UI Then
                            Continue For
                        End If

                        ' The buffer is cleared first so that a sector which cannot be read stays
                        ' zero instead of keeping bytes from the previous candidate.
                        Array.Clear(bytes, 0, bytes.Length)
                        For i As Long = 0 To 7
                            If Not d.TryGetBlock(xno + i, sec) Then
                                Continue For
                            End If
                            Array.Copy(sec.Data, 0L, bytes, i * 512L, 512L)
                        Next
                        ' Both parsers see every candidate buffer. They share the signature but
                        ' require different versions (1, or 0 with revision 90), so at most one of
                        ' them records the block.
                        ProcessNTFSMeta(bytes, xno, d)
                        ProcessNTFSExtends(bytes, xno, d)
                    End If
                Next
            Next
        End While
        ErrorReporter.LogFormat(ResourceStrings.GetString(-6194353), Now.Subtract(t1).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        If reporter IsNot Nothing Then reporter.Invoke(ResourceStrings.GetString(-6194263), String.Empty)
        For Each key In IOTypingDictionary.Keys
            Dim sd As SortedList(Of Integer, SectorEntry) = IOTypingDictionary(key)

            ErrorReporter.LogFormat(ResourceStrings.GetString(-6194290), key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim sectorAccessDetails As Boolean = True
            ' Every member must agree with member 0 on these four fields. A single mismatch skips
            ' the whole array.
            For i = 1 To sd.Count - 1
                sectorAccessDetails = sectorAccessDetails And sd.Values(i)._sectorCount = sd.Values(0)._sectorCount
                sectorAccessDetails = sectorAccessDetails And sd.Values(i)._blockCount = sd.Values(0)._blockCount
                sectorAccessDetails = sectorAccessDetails And sd.Values(i)._format = sd.Values(0)._format
                sectorAccessDetails = sectorAccessDetails And sd.Values(i)._mediaType = sd.Values(0)._mediaType
            Next

            If Not (sectorAccessDetails) Then
                ErrorReporter.LogMessage(ResourceStrings.GetString(-6194187))
                Continue For
            End If

            'Create datarun
            Dim dr As LayoutParser.TreeNode = Nothing
            ' This is the length passed to every member's span. Member 0 contributes the larger of
            ' its two values; every other member lowers it with any positive value. Example:
            ' member 0 with 0 and 16 and member 1 with 8 and 0 give 8.
            Dim sectorSampling As Long = Math.Max(sd.Values(0)._sizeHint, sd.Values(0)._baseOffset)
            For i = 1 To sd.Count - 1
                If sd.Values(i)._sizeHint > 0 Then sectorSampling = Math.Min(sectorSampling, sd.Values(i)._sizeHint)
                If sd.Values(i)._baseOffset > 0 Then sectorSampling = Math.Min(sectorSampling, sd.Values(i)._baseOffset)
            Next

            Dim DataRunDetails As String = String.Empty
            Dim counter As Integer = 0
            ' Media types not listed here leave dr as Nothing, and the array is skipped without a
            ' message.
            Select Case sd.Values(0)._mediaType
                Case -4
                    DataRunDetails = ResourceStrings.GetString(-6194224)
                    dr = MftSpecialFunc(sd.Values, sectorSampling)
                Case 0
                    DataRunDetails = ResourceStrings.GetString(-6194237)
                    dr = UnnamedFunc(key, sectorSampling)
                Case 1
                    DataRunDetails = ResourceStrings.GetString(-6194633)
                    dr = IndexFunc(key, sectorSampling)
                Case 4
                    DataRunDetails = ResourceStrings.GetString(-6194645)
                    dr = ParityFunc(key, sectorSampling, counter)
                Case 5
                    DataRunDetails = ResourceStrings.GetString(-6194657)
                    dr = UnknownAttribFunc(key, sectorSampling, counter)
                Case -1
                    DataRunDetails = ResourceStrings.GetString(-6194669)
                    dr = ReparseFunc(key, sectorSampling, counter)
                Case 10
                    DataRunDetails = ResourceStrings.GetString(-6194680)
                    dr = DeviceAndReparseFunc(key, sectorSampling, counter)
            End Select

            If (Not dr Is Nothing) Then
                If (Not DataRunDetails = String.Empty) Then
                    ' The child count includes the placeholder spans for missing members; counter
                    ' says how many of the children are placeholders.
                    DataRunDetails += ResourceStrings.GetString(-6205360) + dr._children.Count.ToString + ResourceStrings.GetString(-6194565)
                    If counter > 0 Then
                        DataRunDetails += ResourceStrings.GetString(-6205360) + counter.ToString + ResourceStrings.GetString(-6194578)
                    End If
                End If

                dr.SetCaption(DataRunDetails)
                dr.SetKind(DataStream.EntryKind.Composite)
                ' DirectCast throws InvalidCastException if the node does not derive from
                ' DataSource.
                MapData.Add(DirectCast(dr, DataStream.DataSource))
            End If
            sd = Nothing
        Next

        Return MapData
    End Function

#End Region

End Module
