Imports LowLevelFormat.LayoutParser
Imports CI = LowLevelFormat.ClusterModule.ClusterInfo

Public Class LayoutParserTests

    ' m.img: 64 blocks, byte 0 of block n is n. Member k of a set is the 8-block span at k * 8.
    Private Shared Function Image(ByVal images As TestImages) As String
        ' Offsets are 512 bytes per block, so the first byte of block n sits at n * 512. Only
        ' blocks 1 to 63 get a marker byte.
        Dim file As String = images.Write("m.img", 64)
        For n As Integer = 1 To 63
            images.Poke("m.img", n * 512L, {CByte(n)})
        Next
        Return file
    End Function

    ''' <summary>
    ''' Returns the first byte of the block at acc, or -1 when TryGetBlock fails. A byte is always 0
    ''' to 255, so -1 can only mean a failed read. The tests use it to assert out-of-range and
    ''' unrecoverable reads.
    ''' </summary>
    Private Shared Function Read(ByVal node As DataStream.DataSource, ByVal acc As Long) As Integer
        Dim b As DataStream.DataBlock = Nothing
        If Not node.TryGetBlock(acc, b) Then Return -1
        Return b.Data(0)
    End Function

    ''' <summary>
    ''' Builds one attribute as a leading space, the resource-named attribute and the quoted value.
    ''' CStr turns numbers into text, and the value is inserted as is.
    ''' </summary>
    Private Shared Function A(ByVal id As Integer, ByVal v As Object) As String
        Return " " & ResourceStrings.GetString(id) & "=""" & CStr(v) & """"
    End Function

    ''' <summary>
    ''' The opening and closing tags carry the same resource name. attrs follow the name directly,
    ''' and the child strings are joined in their given order.
    ''' </summary>
    Private Shared Function E(ByVal id As Integer, ByVal attrs As String, ByVal ParamArray kids() As String) As String
        Return "<" & ResourceStrings.GetString(id) & attrs & ">" & String.Join("", kids) & "</" & ResourceStrings.GetString(id) & ">"
    End Function

    ' A LeafSpan per start: -1 is a span over DataStream.NullSource (empty path), 60 runs past the file end.
    Private Shared Function Kids(ByVal file As String, ByVal ParamArray starts() As Integer) As String()
        ' Each span has length 8 and starts at its file block, so member block j reads back as
        ' start + j. For example, start 16 makes member block 5 read 21.
        Return starts.Select(Function(s) E(-6200912, A(-6200923, If(s < 0, "", file)) & _
            A(-6200934, Math.Max(s, 0)) & A(-6200947, 8))).ToArray()
    End Function

    Private Shared Function Load(ByVal images As TestImages, ByVal xml As String) As TreeNode
        ' Every call rewrites the same layout.xml in the test folder. A tree is parsed from it
        ' immediately, before the next Load replaces the text.
        Dim file As String = Path.Combine(images.Folder, "layout.xml")
        IO.File.WriteAllText(file, xml)
        Return LayoutParser.LoadTree(file)
    End Function

    ' Channel k maps member cylinder 0 (member offset 264192 on) onto the span at k * 8.
    Private Shared Function Stripe(ByVal kind As CI, ByVal channels As Integer, ByVal file As String, _
                                   ByVal ParamArray missing() As Integer) As StripeSet
        Dim s As New StripeSet(channels, kind)
        For k As Integer = 0 To channels - 1
            ' A missing channel still takes its column, so the remaining channels keep their
            ' indexes; it just reads through NullSource.
            Dim inner As DataStream.DataSource = If(missing.Contains(k), CType(DataStream.NullSource, DataStream.DataSource), New DataStream.ItemTag(file))
            ' Start k * 8 - 264192 with length 264200 leaves exactly 8 readable blocks past member
            ' offset 264192. Channel 2 starts at -264176, so member offset 264192 + 3 lands on
            ' file block 19.
            s.AddChild(New LeafSpan(k * 8 - 264192, 264200, inner))
            ' Row 0, column k is packed with channel k, so by default each column names its own
            ' channel. Tests overwrite a slot afterwards to reroute it or empty it.
            s.SetSlot(0, k, TagPacking.PackTag(k, 0))
        Next
        Return s
    End Function

    <Fact>
    Public Sub LoadTreeBuildsEachElementKindWithItsCapacity()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' The XML declaration and the comment ahead of the root must be skipped by the parser.
            ' Two 8-block spans give the series capacity 16.
            Dim series As TreeNode = Load(images, "<?xml version=""1.0""?><!-- layout -->" & E(-6200862, "", Kids(f, 0, 40)))
            Assert.IsType(Of SeriesNode)(series)
            Assert.Equal(16L, series.Capacity)
            ' Three 8-block stride members add up to 24.
            Assert.Equal(24L, Assert.IsType(Of StrideSet)(Load(images, E(-6200478, A(-6200146, 2), Kids(f, 0, 8, 16)))).Capacity)
            ' Four members but capacity 24: one member's worth per row holds parity, as the reads
            ' further down show.
            Assert.Equal(24L, Assert.IsType(Of MirroredSet)(Load(images, E(-6200432, A(-6200146, 2), Kids(f, 0, 8, 16, 24)))).Capacity)
            ' Five members also give 24, since two members per row are left out of the data.
            Assert.Equal(24L, Assert.IsType(Of ParityGroup)(Load(images, E(-6200444, A(-6200146, 2), Kids(f, 0, 8, 16, 24, 32)))).Capacity)
            ' Three members of 8 give 12, half the raw 24, because each sector has a second copy
            ' (see the near-set reads below).
            Assert.Equal(12L, Assert.IsType(Of NearPromiseSet)(Load(images, E(-6200710, A(-6200146, 2) & A(-6199483, ResourceStrings.GetString(-6199368)), Kids(f, 0, 8, 16)))).Capacity)
            ' A LeafSpan without length takes the image from its start on; the start shifts the reads.
            Dim leaf As TreeNode = Load(images, "<" & ResourceStrings.GetString(-6200912) & A(-6200923, f) & A(-6200934, 5) & "/>")
            ' 59 is the image's 64 blocks less the start of 5, and acc 2 therefore reads block 7.
            Assert.Equal(59L, Assert.IsType(Of LeafSpan)(leaf).Capacity)
            Assert.Equal(7, Read(leaf, 2))
            ' Every kind name of a StripeSet; without map rows it has no capacity.
            Dim names As New Dictionary(Of Integer, CI) From {{-6201091, CI.MIRROR}, {-6197097, CI.RAID0}, {-6201104, CI.RAID5}, {-6199623, CI.RAID6}}
            For Each kv In names
                ' The count attribute 6 is kept as given even though only two children are
                ' attached. The kind comes from the resource text matched against each name.
                Dim s As StripeSet = Assert.IsType(Of StripeSet)(Load(images, E(-6197964, A(-6201205, 6) & A(-6196367, ResourceStrings.GetString(kv.Key)), Kids(f, 0, 8))))
                Assert.Equal(kv.Value, s.GetKind())
                Assert.Equal(6, s.GetCount())
                Assert.Equal(0L, s.Capacity)
                Assert.Equal(2, s._children.Count)
            Next
            ' An unknown root element yields Nothing rather than an exception. An unknown child
            ' inside a series throws instead (see MalformedLayoutsThrow).
            Assert.Null(Load(images, "<unknown/>"))
        End Using
    End Sub

    <Fact>
    Public Sub SeriesAndStrideReadTheRightMemberBlock()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' The first span has no start attribute and reads from block 0. The second starts at
            ' 40 with 4 blocks, so the series covers 12 blocks.
            Dim series As TreeNode = Load(images, E(-6200862, "", E(-6200912, A(-6200923, f) & A(-6200947, 8)), E(-6200912, A(-6200923, f) & A(-6200934, 40) & A(-6200947, 4))))
            ' acc 9 is one past the first span's 8 blocks, so it reads the second span at 40 + 1 =
            ' 41. acc 12 equals the capacity and fails.
            Assert.Equal(41, Read(series, 9))
            Assert.Equal(-1, Read(series, 12))
            Dim stride As TreeNode = Load(images, E(-6200478, A(-6200146, 2), Kids(f, 0, 8, 16)))
            ' Block size 2 over 3 members: acc 5 is unit 2, offset 1, on member 2 row 0, which is
            ' file block 16 + 1 = 17. acc 7 is unit 3, member 0 row 1, block 2 + 1 = 3.
            Assert.Equal(17, Read(stride, 5))
            Assert.Equal(3, Read(stride, 7))
            ' acc 24 equals the 3 × 8 capacity, so the read fails.
            Assert.Equal(-1, Read(stride, 24))
        End Using
    End Sub

    <Fact>
    Public Sub MirroredSetSkipsTheParityMemberAndRebuildsAMissingOne()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' Block size 2, skew 1, 4 members: acc 17 is row 2, parity on member 2, data on member 3.
            Dim attrs As String = A(-6200146, 2) & A(-6199636, 1)
            ' Member 3 at offset 2 × 2 + 1 = 5 is file block 24 + 5 = 29.
            Assert.Equal(29, Read(Load(images, E(-6200432, attrs, Kids(f, 0, 8, 16, 24))), 17))
            ' The extra attribute moves row 2's data unit to member 1, giving 8 + 5 = 13.
            Assert.Equal(13, Read(Load(images, E(-6200432, attrs & A(-6199483, ResourceStrings.GetString(-6199728)), Kids(f, 0, 8, 16, 24))), 17))
            ' With member 3 missing, the block is rebuilt by XOR of offset 5 on members 0, 1 and
            ' 2.
            Assert.Equal(5 Xor 13 Xor 21, Read(Load(images, E(-6200432, attrs, Kids(f, 0, 8, 16, -1))), 17))
            ' Two missing members are more than the one parity member per row can cover, so the
            ' read fails.
            Assert.Equal(-1, Read(Load(images, E(-6200432, attrs, Kids(f, 0, -1, 16, -1))), 17))
        End Using
    End Sub

    <Fact>
    Public Sub ParityGroupSkipsBothParityMembersAndRebuildsAShortOne()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' Block size 2, skew 1, 5 members: acc 15 is row 2, parity 2, read drive 1, data on member 3.
            Dim attrs As String = A(-6200146, 2) & A(-6199636, 1)
            ' acc 15 is unit 7, offset 1. With 3 data members per row that is row 2 and member
            ' offset 5, so member 3 gives 24 + 5 = 29.
            Assert.Equal(29, Read(Load(images, E(-6200444, attrs, Kids(f, 0, 8, 16, 24, 32))), 15))
            ' With the extra attribute, row 2's data lands on member 4 instead: 32 + 5 = 37.
            Assert.Equal(37, Read(Load(images, E(-6200444, attrs & A(-6199483, ResourceStrings.GetString(-6199728)), Kids(f, 0, 8, 16, 24, 32))), 15))
            ' Member 3 starts at block 60, so member offset 5 is past the end of the file.
            Dim shortTop As TreeNode = Load(images, E(-6200444, attrs, Kids(f, 0, 8, 16, 60, 32)))
            ' Member 3's offset 5 would be file block 65, past the 64-block image. It is rebuilt
            ' from members 0, 2 and 4, leaving out member 1.
            Assert.Equal(5 Xor 21 Xor 37, Read(shortTop, 15))
            ' acc 5 is row 0, member offset 1, still inside the file at 60 + 1 = 61, so no rebuild
            ' happens.
            Assert.Equal(61, Read(shortTop, 5))
            Dim shortBottom As TreeNode = Load(images, E(-6200444, attrs & A(-6200343, "bottom"), Kids(f, 0, 8, 16, 60, 32)))
            ' With the bottom alignment, the rebuild XORs members 0, 1 and 4, leaving out member 2
            ' instead.
            Assert.Equal(5 Xor 13 Xor 37, Read(shortBottom, 15))
            ' Mirror-first maps acc 17 onto member 3 and never rebuilds.
            Dim mirrorFirst As TreeNode = Load(images, E(-6200444, attrs & A(-6200328, ResourceStrings.GetString(-6201015)), Kids(f, 0, 8, 16, 60, 32)))
            Assert.Equal(-1, Read(mirrorFirst, 17))
        End Using
    End Sub

    <Fact>
    Public Sub NearPromiseSetReadsTheSecondCopyWhenTheFirstIsMissing()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' Near, 3 members, span 2: sector 2 is member 1 row 1; sector 4 is member 2 row 2, then member 0 row 3.
            Dim near As TreeNode = Load(images, E(-6200710, A(-6200146, 2) & A(-6199483, ResourceStrings.GetString(-6199368)), Kids(f, 0, 8, -1)))
            ' acc 5 is sector 2, offset 1. Member 1 row 1 gives member offset 3, so block 8 + 3 =
            ' 11.
            Assert.Equal(11, Read(near, 5))
            ' acc 9 is sector 4, offset 1. Member 2 is NullSource, so the copy on member 0 row 3
            ' is read at offset 7.
            Assert.Equal(7, Read(near, 9))
            ' Promise, distance 1, 4 members: sector 6 is member 2 row 2, then member 3 row 3.
            Dim promise As TreeNode = Load(images, E(-6200710, A(-6200146, 2) & A(-6199483, ResourceStrings.GetString(-6200723)) & A(-6199329, 1), Kids(f, 0, 8, 60, 24)))
            ' acc 11 is sector 5, offset 1, read from member 1 at offset 5: 8 + 5 = 13.
            Assert.Equal(13, Read(promise, 11))
            ' acc 13 is sector 6. Member 2 starts at 60, so its offset 5 is past the file end, and
            ' the copy on member 3 at offset 7 gives 24 + 7 = 31.
            Assert.Equal(31, Read(promise, 13))
        End Using
    End Sub

    <Fact>
    Public Sub FallbackAndGroupedSetsReadTheOtherMember()
        Using images As New TestImages
            Dim f As String = Image(images)
            Dim fallback As New FallbackSet()
            fallback.AddChild(New LeafSpan(0, 8, DataStream.NullSource))
            fallback.AddChild(New LeafSpan(8, 8, New DataStream.ItemTag(f)))
            ' The first member is NullSource, so acc 3 comes from the second member, which starts
            ' at block 8.
            Assert.Equal(11, Read(fallback, 3))
            ' Unit 2, groups of 2 over 4 members: acc 7 is group 1 (members 2, 3) offset 3.
            Dim grouped As New GroupedSet(2, 2, 1, 0)
            For Each start As Integer In {0, 8, -1, 24}
                grouped.AddChild(New LeafSpan(Math.Max(start, 0), 8, If(start < 0, CType(DataStream.NullSource, DataStream.DataSource), New DataStream.ItemTag(f))))
            Next
            ' Four 8-block members give 16, not 32: only one member per group counts toward the
            ' capacity.
            Assert.Equal(16L, grouped.Capacity)
            ' Member 2 is NullSource, so the read goes to member 3 at 24 + 3.
            Assert.Equal(27, Read(grouped, 7))
            ' acc 5 is unit 2, which wraps back to group 0, row 1, offset 3 on member 0.
            Assert.Equal(3, Read(grouped, 5))
        End Using
    End Sub

    <Fact>
    Public Sub StripeSetReadsTheMemberItsSlotTagNames()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' MIRROR: piece 2 is column 2, whose tag names channel 1.
            Dim mirror As StripeSet = Stripe(CI.MIRROR, 4, f)
            mirror.SetSlot(0, 2, TagPacking.PackTag(1, 0))
            ' 1027 = 2 × 512 + 3 is piece 2 at offset 3. Channel 1's span starts at block 8,
            ' giving 11.
            Assert.Equal(11, Read(mirror, 1027))
            ' RAID0: piece 1 has slots 2 and 3; channel 2 is gone, so 3 answers and is tried first after.
            Dim raid0 As StripeSet = Stripe(CI.RAID0, 4, f, 2)
            ' 515 = 512 + 3 is piece 1. Channel 2 is NullSource, so channel 3 answers at 24 + 3.
            Assert.Equal(27, Read(raid0, 515))
            ' acc 3 is piece 0, slots 0 and 1. It returns channel 1's 8 + 3, so the second slot of
            ' the pair is now tried before the first.
            Assert.Equal(11, Read(raid0, 3))
            Dim raid5 As StripeSet = Stripe(CI.RAID5, 3, f, 0)
            ' With channel 0 NullSource, acc 3 still reads 11 straight from channel 1.
            Assert.Equal(11, Read(raid5, 3))
        End Using
    End Sub

    <Fact>
    Public Sub StripeSetRaid6RebuildsOneMissingChannel()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' Piece 2 of 4 channels: parity on channel 3, data on channel 2.
            Assert.Equal(19, Read(Stripe(CI.RAID6, 4, f), 1027))
            Dim s As StripeSet = Stripe(CI.RAID6, 4, f, 2)
            ' With channel 2 gone, offset 3 of channels 0, 1 and 3 are XORed.
            Assert.Equal(3 Xor 11 Xor 27, Read(s, 1027))
            ' Emptying slot 0 adds a second loss, which the rebuild cannot cover.
            s.SetSlot(0, 0, -1)
            Assert.Equal(-1, Read(s, 1027))
        End Using
    End Sub

    <Fact>
    Public Sub StripeSetHealthFollowsTheKind()
        Using images As New TestImages
            Dim f As String = Image(images)
            ' One loss fails a 2-channel MIRROR, while RAID6 of four survives one loss but not
            ' two. RAID0 survives losing channel 2 but not channels 2 and 3 together. RAID5 of
            ' three survives two losses but not all three.
            Dim cases As New List(Of Tuple(Of StripeSet, Health)) From {
                Tuple.Create(Stripe(CI.MIRROR, 2, f), Health.Normal),
                Tuple.Create(Stripe(CI.MIRROR, 2, f, 1), Health.Failed),
                Tuple.Create(Stripe(CI.RAID6, 4, f, 1), Health.Degraded),
                Tuple.Create(Stripe(CI.RAID6, 4, f, 1, 3), Health.Failed),
                Tuple.Create(Stripe(CI.RAID0, 4, f, 2), Health.Degraded),
                Tuple.Create(Stripe(CI.RAID0, 4, f, 2, 3), Health.Failed),
                Tuple.Create(Stripe(CI.RAID5, 3, f, 0, 2), Health.Degraded),
                Tuple.Create(Stripe(CI.RAID5, 3, f, 0, 1, 2), Health.Failed)}
            For Each c In cases
                Assert.Equal(c.Item2, c.Item1.GetHealth())
                Assert.False(String.IsNullOrEmpty(c.Item1.Describe()))
            Next
            ' An empty slot counts as a loss too.
            Dim raid6 As StripeSet = Stripe(CI.RAID6, 4, f, 1)
            ' One lost channel of four still leaves 3 × 524288 recoverable. After a second loss it
            ' drops to 0.
            Assert.Equal(3L * 524288, raid6.GetRecoverableSize())
            raid6.SetSlot(0, 0, -1)
            Assert.Equal(Health.Failed, raid6.GetHealth())
            Assert.Equal(0L, raid6.GetRecoverableSize())
        End Using
    End Sub

    <Fact>
    Public Sub WriteXmlOfEveryKindIsWellFormed()
        Using images As New TestImages
            Dim f As String = Image(images)
            Dim root As New SeriesNode()
            Dim nodes As TreeNode() = {New StrideSet(2), New MirroredSet(2, 0, 1, Timing.Sync), _
                New ParityGroup(2, 0, 1, Timing.Async, Alignment.Pbottom, 1, 1, True), _
                New NearPromiseSet(2, Delivery.Promise, 1), Stripe(CI.RAID6, 4, f, 3), _
                New GroupedSet(2, 2, 1, 0), New EmptyNode(), New FallbackSet()}
            For Each n As TreeNode In nodes
                ' A StripeSet already holds its four channel spans from Stripe. Every other node
                ' gets one readable span and one NullSource span.
                If Not TypeOf n Is StripeSet Then
                    n.AddChild(New LeafSpan(0, 8, New DataStream.ItemTag(f)))
                    n.AddChild(New LeafSpan(8, 8, DataStream.NullSource))
                End If
                root.AddChild(n)
            Next
            Dim text As New StringWriter()
            ' Disposing the XmlWriter flushes it, so text is complete only after the Using block
            ' ends.
            Using x As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(text)
                root.WriteXml(x)
            End Using
            Dim doc As New System.Xml.XmlDocument()
            ' LoadXml throws on malformed text, which is what makes this a well-formedness check.
            doc.LoadXml(text.ToString())
            Assert.Equal(ResourceStrings.GetString(-6200862), doc.DocumentElement.Name)
            ' FallbackSet writes no element of its own, only its two children.
            Dim written As String() = doc.DocumentElement.ChildNodes.Cast(Of System.Xml.XmlNode)().Select(Function(n) n.Name).ToArray()
            ' Seven node elements in insertion order, plus the two spans FallbackSet wrote in its
            ' own place, make nine names.
            Assert.Equal({-6194237, -6194657, -6199680, -6199546, -6201185, -6194680, -6200249, -6200912, -6200912}.Select(Function(id) ResourceStrings.GetString(id)).ToArray(), written)
        End Using
    End Sub

    <Fact>
    Public Sub SeriesOfLeafSpansKeepsItsKeyThroughWriteAndLoad()
        Using images As New TestImages
            Dim f As String = Image(images)
            Dim series As New SeriesNode()
            series.AddChild(New LeafSpan(0, 8, New DataStream.ItemTag(f)))
            series.AddChild(New LeafSpan(8, 4, DataStream.NullSource))
            series.AddChild(New LeafSpan(40, 16, New DataStream.ItemTag(f)))
            Dim file As String = Path.Combine(images.Folder, "written.xml")
            Using x As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(file)
                series.WriteXml(x)
            End Using
            Dim loaded As TreeNode = LayoutParser.LoadTree(file)
            ' The key of the reloaded tree must equal the key of the written one, including the
            ' NullSource span.
            Assert.Equal(series.BuildKey(), loaded.BuildKey())
            ' 8 + 4 + 16 = 28. acc 13 is past the first 12 blocks, offset 1 in the span at 40,
            ' which gives 41.
            Assert.Equal(28L, loaded.Capacity)
            Assert.Equal(41, Read(loaded, 13))
        End Using
    End Sub

    <Fact>
    Public Sub MalformedLayoutsThrow()
        Using images As New TestImages
            Dim f As String = Image(images)
            Dim near As String = A(-6200146, 2) & A(-6199483, ResourceStrings.GetString(-6200723))
            ' Each layout maps to the resource id of the message it must throw. The cases are: a
            ' stride without its block size, too few members for stride, mirrored and parity sets,
            ' out-of-range attribute values, two NearPromiseSet layouts, a zero-count StripeSet,
            ' and an unknown element nested in a series.
            Dim cases As New Dictionary(Of String, Integer) From {
                {E(-6200478, "", Kids(f, 0, 8)), -6200490},
                {E(-6200478, A(-6200146, 2), Kids(f, 0)), -6200397},
                {E(-6200432, A(-6200146, 2), Kids(f, 0, 8)), -6200363},
                {E(-6200444, A(-6200146, 2), Kids(f, 0, 8, 16)), -6200782},
                {E(-6200432, A(-6200146, 2) & A(-6199623, 3), Kids(f, 0, 8, 16)), -6200817},
                {E(-6200444, A(-6200146, 2) & A(-6199636, -1), Kids(f, 0, 8, 16, 24)), -6200817},
                {E(-6200710, near, Kids(f, 0, 8, 16)), -6200586},
                {E(-6200710, A(-6200146, 2), Kids(f, 0, 8, 16)), -6200681},
                {E(-6197964, A(-6201205, 0) & A(-6196367, ResourceStrings.GetString(-6197097)), Kids(f, 0)), -6197984},
                {E(-6200862, "", Kids(f, 0)(0), "<unknown/>"), -6197833}}
            For Each c In cases
                ' Assert.Throws(Of Exception) matches only the exact Exception type, not a
                ' subclass, and the message must equal the resource text.
                Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Load(images, c.Key))
                Assert.Equal(ResourceStrings.GetString(c.Value), ex.Message)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ComputeSlotMatchesTheDocumentedExamples()
        ' ComputeSlot sets rd and wd on each call, and they are checked right after it.
        Dim rd, wd As Long
        ' Spacing and period 2: Linear 5 gives rotation row 2.
        Assert.Equal(2L, ComputeSlot(5, 5, 0, 1, 2, 2, False, rd, wd))
        Assert.Equal({1L, 2L}, {rd, wd})
        ' Width 5, skew 4, row 3: slot 2, write drive 3, read drive 2.
        Assert.Equal(2L, ComputeSlot(5, 3, 0, 4, 1, 1, False, rd, wd))
        Assert.Equal({2L, 3L}, {rd, wd})
        ' Mirror, width 4, skew 1, Linear 3: 6 Mod 4 = 2, plus 1.
        Assert.Equal(3L, ComputeSlot(4, 3, 0, 1, 1, 1, True, rd, wd))
        Assert.Equal({2L, 3L}, {rd, wd})
        ' Mirror with skew Width - 1 steps back one: Linear 1 gives 6 Mod 4 = 2, minus 1.
        Assert.Equal(1L, ComputeSlot(4, 1, 0, 3, 1, 1, True, rd, wd))
        Assert.Equal({1L, 2L}, {rd, wd})
    End Sub

End Class
