''' <summary>
''' Reads an XML layout description into a tree of nodes and resolves linear block addresses through
''' that tree to the data sources at its leaves. LoadTree loads the document and hands each
''' top-level node to ParseNode. ParseNode picks a TreeNode subclass from the element name, builds
''' it from validated attributes, and then recursively attaches the parsed child elements in
''' document order. At read time, each TryGetBlock here first checks the node's optional _cache. It
''' then converts the address into a child index plus a child-relative address, and may retry
''' another child or XOR several members when the first read fails. Capacity is computed bottom-up
''' from the children on every call, and WriteXml and BuildKey walk the same child list recursively.
''' </summary>
Module LayoutParser

	''' <summary>
	''' Maps each of the four ClusterInfo kinds to its display label. StripeSet.GetKindName relies
	''' on this, so a StripeSet built with any other kind makes that call throw.
	''' </summary>
	Friend Function GetKindLabel(ByVal kind As ClusterModule.ClusterInfo) As String
		Select Case kind
			Case ClusterModule.ClusterInfo.MIRROR
				Return ResourceStrings.GetString(-6194224)
			Case ClusterModule.ClusterInfo.RAID0
				Return ResourceStrings.GetString(-6196342)
			Case ClusterModule.ClusterInfo.RAID5
				Return ResourceStrings.GetString(-6200531)
			Case ClusterModule.ClusterInfo.RAID6
				Return ResourceStrings.GetString(-6200518)
			Case Else
				' Any value outside the four handled kinds is reported through Trace and then
				' raises an exception, so this function never returns a label for it.
				Trace.Assert(False)
				Throw New System.Exception( _
					ResourceStrings.GetString(-6200550))
		End Select
	End Function

	''' <summary>
	''' Returns the rotating slot for row Linear of a Width-member group and outputs two related
	''' member indices through ByRef. ParityGroup passes its spacing as StripeShift and its period
	''' as StripeWidth. Example with Width 4, Linear 5, ColumnStart 0, ColumnShift 1 and spacing and
	''' period both 1, non-mirror: RowStart is 5 and RowShift is 5 Mod 4 = 1. WrDrive stays 1, and
	''' ReDriveX becomes (1 + 3) Mod 4 = 0. The function returns 1.
	''' </summary>
	Friend Function ComputeSlot(ByVal Width As Long, _
		ByVal Linear As Long, _
		ByVal ColumnStart As Long, _
		ByVal ColumnShift As Long, _
		ByVal StripeShift As Long, _
		ByVal StripeWidth As Long, _
		ByVal Mirror As Boolean, _
		ByRef ReDriveX As Long, _
		ByRef WrDrive As Long) As Long

		Dim RefStripe, RowStart As Long

		Dim RowShift As Long

		' RefStripe is the modulus for every index computed below, so each result falls in 0 to
		' Width-1 whenever the intermediate values are non-negative.
		RefStripe = Width

		' With spacing and period equal to s, RowStart reduces to Linear \ s, so s consecutive
		' rows share one rotation step. For example, s = 4 and Linear = 9 gives RowStart 2.
		If Mirror = False Then
			RowStart = (Linear - StripeWidth + StripeShift) _
				\ StripeShift
			RowShift = ColumnStart + ColumnShift * RowStart

			RowShift = RowShift Mod RefStripe
		Else
			' The mirror variant rotates by twice the row number and then nudges the result one
			' member forward or back when the shift is 1 or Width-1. For example, Width 4, Linear
			' 5 and ColumnShift 1 give 10 Mod 4 = 2, and then 3.
			Dim DoubleRowStart As Long
			DoubleRowStart = Linear * 2
			RowShift = ColumnStart + ColumnShift * DoubleRowStart

			RowShift = RowShift Mod RefStripe

			If ColumnShift = 1 Then
				RowShift += 1
			End If
			If ColumnShift = RefStripe - 1 Then
				RowShift -= 1
			End If
		End If

		' Both outputs start at RowShift. When ColumnShift is neither 1 nor Width-1, neither
		' adjustment below applies, so both equal the return value.
		WrDrive = RowShift
		ReDriveX = RowShift
		If ColumnShift = RefStripe - 1 Then
			WrDrive += 1
		End If
		If ColumnShift = 1 Then
			ReDriveX += -1 + RefStripe
		End If

		' Adding 1 or Width-1 can reach Width, so the Mod brings the index back into range. For
		' example, 1 + 3 with Width 4 becomes 0.
		WrDrive = WrDrive Mod RefStripe
		ReDriveX = ReDriveX Mod RefStripe

		Return RowShift
	End Function

	''' <summary>
	''' Left returns the whole string when it is shorter than 17 characters, so short input simply
	''' fails the comparison. When there is no match, the function ends without a Return and yields
	''' the default False.
	''' </summary>
	Friend Function IsLongForm(ByVal mapstring As String) As Boolean
		If Left(mapstring, 17).ToLower() = ResourceStrings.GetString(-6200562) Then
			Return True
		End If
	End Function

	''' <summary>
	''' An empty reference returns DataStream.NullSource. The long form passes everything after its
	''' 17-character prefix to BlockDevice. The short form reads the character at index 4 and needs
	''' index 5, so a short string throws IndexOutOfRangeException.
	''' </summary>
	Friend Function ParseReference(ByVal mapstring As String) As DataStream.DataSource
		Dim t As DataStream.DataSource = Nothing
		If mapstring = String.Empty Then
			Return DataStream.NullSource
		ElseIf Left(mapstring, 4) = ResourceStrings.GetString(-6208997) Then
			If IsLongForm(mapstring) = True Then
				t = New DataStream.BlockDevice( _
					Right(mapstring, Len(mapstring) - 17))
			ElseIf mapstring(5) = ResourceStrings.GetString(-6209008) Then
				t = New DataStream.DiskDrive(mapstring(4))
			Else
				Throw New System.Exception( _
					ResourceStrings.GetString(-6200458))
			End If
		Else
			' Any non-empty reference without the device prefix is wrapped unchanged as an
			' ItemTag.
			t = New DataStream.ItemTag(mapstring)
		End If
		Return t
	End Function

	''' <summary>
	''' Builds one node from an element and then recurses into its children. An element name that
	''' matches no case gives Nothing. A caller inside ParseNode turns that into an exception, while
	''' LoadTree moves on to the next top-level node. Attribute names are compared after
	''' lowercasing, and a later duplicate attribute overwrites an earlier one.
	''' </summary>
	Private Function ParseNode(ByVal node As System.Xml.XmlNode) _
		As TreeNode
		Dim newitem As TreeNode = Nothing

		ErrorReporter.LogMessage(node.Name)

		Select Case node.Name.ToLower
			Case ResourceStrings.GetString(-6200862)
				newitem = New SeriesNode(String.Empty)
			Case ResourceStrings.GetString(-6200478)

				Dim Start As Long = 0
				Dim i As Integer

				' Value is a String assigned to a Long, so it is converted implicitly; a
				' non-numeric value throws InvalidCastException.
				For i = 0 To node.Attributes.Count - 1
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200146) Then
						Start = node.Attributes(i).Value
					End If
				Next

				' A missing stride attribute and an explicit 0 both leave Start at 0, and both are
				' rejected here before StrideSet could clamp it to 1.
				If Start = 0 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200490))
				End If

				' The count covers every child node of the element, which is checked before the
				' children are parsed.
				If node.ChildNodes.Count < 2 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200397))
				End If

				newitem = New StrideSet(Start, String.Empty)

			' Two element names share this attribute parsing. Once the attributes are read, the
			' name decides between a MirroredSet and a ParityGroup, and also sets the minimum
			' child count.
			Case ResourceStrings.GetString(-6200432), ResourceStrings.GetString(-6200444)

				Dim start As Long = 0
				Dim SystemDriveX As Long = 0
				Dim RedundantDriveX As Long = 0
				' stripeShift starts at -1 to mean "not given". When it stays negative, the code
				' below replaces it with stripeWidth.
				Dim stripeWidth As Long = 1
				Dim stripeShift As Long = -1
				Dim MirrorFirst As Boolean = False

				' With no mode attribute, or a value that matches neither expected string, the row
				' order stays Async.
				Dim RowMode As Timing = Timing.Async
				Dim FormatMode As Alignment = Alignment.Ptop

				Dim i As Integer

				For i = 0 To node.Attributes.Count - 1
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200146) Then
						start = node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199483) Then
						' The mode value is trimmed and lowercased before comparison, so
						' surrounding spaces and letter case do not matter.
						If node.Attributes(i).Value.ToLower.Trim = _
							ResourceStrings.GetString(-6199739) Then
							RowMode = Timing.Async
						End If
						If node.Attributes(i).Value.ToLower.Trim = _
							ResourceStrings.GetString(-6199728) Then
							RowMode = Timing.Sync
						End If
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199623) Then
						SystemDriveX = _
							node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199636) Then
						RedundantDriveX = _
							node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199651) Then
						stripeWidth = _
							node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199663) Then
						stripeShift = _
							node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200328) Then
						' Unlike the other attribute values, this one is compared exactly, without
						' lowercasing or trimming.
						MirrorFirst = _
							node.Attributes(i).Value = ResourceStrings.GetString(-6201015)
					End If

					' Any value other than the one expected string switches placement to Pbottom,
					' including an empty value.
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200343) Then
						If node.Attributes(i).Value.ToLower() <> _
							ResourceStrings.GetString(-6200352) Then
							FormatMode = Alignment.Pbottom
						End If
					End If
				Next

				If start = 0 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200490))
				End If

				' Both conditions are evaluated because And does not short-circuit. Only the
				' matching element name enforces its own minimum of 3 or 4 child nodes.
				If node.ChildNodes.Count < 3 And _
					node.Name.ToLower() = ResourceStrings.GetString(-6200432) Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200363))
				End If

				If node.ChildNodes.Count < 4 And _
					node.Name.ToLower() = ResourceStrings.GetString(-6200444) Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200782))
				End If

				' The offset and skew attributes become member indices, so each must be at least 0
				' and below the number of child nodes.
				If SystemDriveX < 0 Then _
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200817))
				If SystemDriveX >= node.ChildNodes.Count Then _
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200817))
				If RedundantDriveX < 0 Then _
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200817))
				If RedundantDriveX >= node.ChildNodes.Count Then _
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200817))

				' Passing the same value for spacing and period makes the row formula reduce to a
				' plain division by that value (see ComputeSlot).
				If stripeShift < 0 Then
					stripeShift = stripeWidth
				End If

				' The arguments are positional: start becomes the block size, SystemDriveX the
				' offset, RedundantDriveX the skew, stripeWidth the spacing and stripeShift the
				' period.
				If node.Name.ToLower() = ResourceStrings.GetString(-6200432) Then
					newitem = New MirroredSet(start, _
						SystemDriveX, RedundantDriveX, _
						RowMode, stripeWidth, stripeShift, String.Empty)
				ElseIf node.Name.ToLower() = ResourceStrings.GetString(-6200444) Then
					newitem = New ParityGroup(start, _
						SystemDriveX, RedundantDriveX, RowMode, _
						FormatMode, stripeWidth, stripeShift, _
						MirrorFirst)
				Else
					Trace.Assert(False)
				End If

			Case ResourceStrings.GetString(-6200710)

				Dim start As Long = 0
				Dim ExtType As Delivery = Delivery.Undefined

				Dim PromiseShift As Long = 0

				Dim i As Integer

				' Here start becomes the span of the NearPromiseSet, and the distance attribute is
				' the member shift used only by the Promise kind.
				For i = 0 To node.Attributes.Count - 1
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200146) Then
						start = node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199329) Then
						PromiseShift = node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6199483) Then
						' The type value is lowercased but not trimmed. A value that matches
						' neither string leaves ExtType Undefined, which the check below rejects.
						Select Case _
							node.Attributes(i).Value.ToLower()
							Case ResourceStrings.GetString(-6199368)
								ExtType = Delivery.Near
							Case ResourceStrings.GetString(-6200723)
								ExtType = Delivery.Promise
						End Select
					End If
				Next

				If start = 0 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200737))
				End If

				If node.ChildNodes.Count < 3 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200645))
				End If

				If ExtType = Delivery.Undefined Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200681))
				End If

				' The Promise kind places its copy at member (index + distance) Mod count, so a
				' distance of 0 would put the copy on the same member and is refused.
				If ExtType = Delivery.Promise And PromiseShift = 0 Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200586))
				End If

				newitem = New NearPromiseSet(start, ExtType, PromiseShift)

			Case ResourceStrings.GetString(-6200912)

				' The leaf element names a source reference plus an optional start and limit.
				' These are converted with CLng, so non-numeric text throws.
				Dim mapstring As String = String.Empty
				Dim start As Long = 0
				Dim limit As Long = 0

				Dim i As Integer

				For i = 0 To node.Attributes.Count - 1
					If node.Attributes(i).Name.ToLower() = ResourceStrings.GetString(-6200923) Then
						mapstring = node.Attributes(i).Value
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200934) Then
						start = CLng(node.Attributes(i).Value)
					End If

					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6200947) Then
						limit = CLng(node.Attributes(i).Value)
					End If
				Next

				' An absent reference attribute leaves mapstring empty, which ParseReference
				' resolves to DataStream.NullSource rather than failing.
				Dim m As DataStream.DataSource = ParseReference(mapstring)

				If m Is Nothing Then
					Throw New System.Exception( _
						ResourceStrings.GetString(-6200628) & _
						mapstring)
				End If

				' A limit that is 0 or absent takes the rest of the referenced source after start.
				If limit = 0 Then limit = m.Capacity - start

				newitem = New LeafSpan(start, limit, m, String.Empty)
			Case ResourceStrings.GetString(-6197964)
				' chan starts at -1 and cap at 0, so a missing channel count or an unrecognised
				' kind fails the check below.
				Dim chan As Integer = -1
				Dim cap As ClusterModule.ClusterInfo = 0

				Dim i As Integer
				Dim n As Integer

				For i = 0 To node.Attributes.Count - 1
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6201205) Then
						chan = CInt(node.Attributes(i).Value)
					End If
					If node.Attributes(i).Name.ToLower() = _
						ResourceStrings.GetString(-6196367) Then
						Select Case node.Attributes(i).Value.ToLower()
							Case ResourceStrings.GetString(-6201091)
								cap = ClusterModule.ClusterInfo.MIRROR
							Case ResourceStrings.GetString(-6197097)
								cap = ClusterModule.ClusterInfo.RAID0
							Case ResourceStrings.GetString(-6201104)
								cap = ClusterModule.ClusterInfo.RAID5
							Case ResourceStrings.GetString(-6199623)
								cap = ClusterModule.ClusterInfo.RAID6
						End Select
					End If
				Next

				If chan < 1 Or cap = 0 Then _
					Throw New System.Exception( _
						ResourceStrings.GetString(-6197984))

				' The StripeSet is created before its slot rows are read, because each row element
				' below writes into it through SetSlot.
				newitem = New StripeSet(chan, cap, ResourceStrings.GetString(-6209505))

				' Child elements with the row name fill the slot table here. Other children are
				' left for the recursion after the Select, which skips row elements.
				For n = 0 To node.ChildNodes.Count - 1
					Dim subChild As System.Xml.XmlNode = _
						node.ChildNodes(n)

					If subChild.Name.ToLower = ResourceStrings.GetString(-6201123) Then
						Dim lin, vol As String
						lin = String.Empty
						vol = String.Empty
						Dim a As Integer
						For a = 0 To subChild.Attributes.Count - 1

							If subChild.Attributes(a).Name.ToLower = _
								ResourceStrings.GetString(-6197892) Then _
								lin = subChild.Attributes(a).Value

							If subChild.Attributes(a).Name.ToLower = _
								ResourceStrings.GetString(-6197904) Then _
								vol = subChild.Attributes(a).Value
						Next

						' Each row must list exactly one entry per channel. For example, with chan
						' 4 the split must give 4 parts, or the row is rejected.
						Dim Lst() As String = Split(vol, ResourceStrings.GetString(-6201115))
						If Lst.Length <> chan Then _
							Throw New System.Exception( _
								ResourceStrings.GetString(-6197917))

						Dim k As Integer
						For k = 0 To chan - 1
							Dim OutVal As Integer = 0
							' A special token marks an empty slot as -1. Any other entry and the
							' row key are both converted after the same resource-string prefix is
							' prepended.
							If Lst(k).ToLower = ResourceStrings.GetString(-6197937) Then
								OutVal = -1
							Else
								OutVal = CInt(ResourceStrings.GetString(-6197952) & Lst(k))
							End If
							DirectCast(newitem, StripeSet). _
								SetSlot(CLng(ResourceStrings.GetString(-6197952) & lin), k, OutVal)
						Next

					End If
				Next

		End Select

		' Unrecognised elements return Nothing here without looking at their children.
		If newitem Is Nothing Then Return Nothing

		If node.ChildNodes Is Nothing Then Return newitem

		Dim c As Integer

		' Children are attached in document order. This order matters because layouts address
		' members by position, such as the offset, skew and StripeSet channel indices.
		For c = 0 To node.ChildNodes.Count - 1

			' Row elements were already consumed while building the StripeSet, so they are not
			' parsed as child nodes.
			If node.ChildNodes(c).Name.ToLower = _
				ResourceStrings.GetString(-6201123) Then Continue For

			Dim newitem2 As TreeNode = _
				ParseNode(node.ChildNodes(c))

			' A child that no case recognises aborts the whole parse instead of being skipped.
			If newitem2 Is Nothing Then
				Throw New System.Exception( _
					ResourceStrings.GetString(-6197833))
			Else
				newitem.AddChild(newitem2)
			End If

		Next

		Return newitem

	End Function

	''' <summary>
	''' Returns the first top-level node that ParseNode recognises, or Nothing when none is
	''' recognised. Exceptions thrown while parsing a recognised node propagate to the caller.
	''' </summary>
	Friend Function LoadTree(ByVal FileName As String) As TreeNode
		Dim tree As New System.Xml.XmlDocument
		' Setting XmlResolver to Nothing stops XmlDocument from fetching external DTDs or entities
		' while loading.
		tree.XmlResolver = Nothing

		tree.Load(FileName)

		ViewHelpers.WriteLog(ResourceStrings.GetString(-6197858), FileName)
		Dim i As Integer
		' The top level can also hold non-element nodes such as the XML declaration or comments.
		' These log their names and then return Nothing from ParseNode, so the loop moves on.
		For i = 0 To tree.ChildNodes.Count - 1
			Dim newnode As System.Xml.XmlNode = _
				tree.ChildNodes(i)

			ErrorReporter.LogFormat(ResourceStrings.GetString(-6197882), newnode.Name, _
				newnode.ChildNodes.Count)

			Dim at As Integer
			' Attributes is Nothing for non-element nodes, which is why it is checked before the
			' logging loop.
			If newnode.Attributes IsNot Nothing Then
				For at = 0 To newnode.Attributes.Count - 1

					ErrorReporter.LogFormat(ResourceStrings.GetString(-6197771), _
						newnode.Attributes(at).Name, _
						newnode.Attributes(at).Value)
				Next
			End If

			Dim RetVal As TreeNode = _
				ParseNode(newnode)

			If RetVal IsNot Nothing Then Return RetVal
		Next

		Return Nothing

	End Function

	''' <summary>
	''' A placeholder member with zero capacity. Reads return False unless the cache holds the
	''' address, and it serialises as an empty element.
	''' </summary>
	Friend NotInheritable Class EmptyNode
		Inherits TreeNode

		Public Sub New()
			MyBase.New()
			_label = ResourceStrings.GetString(-6200249)
		End Sub

		Friend Overrides Function RenderText() As String
			Return String.Empty
		End Function

		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Return 0
			End Get
		End Property

		''' <summary>
		''' After a cache miss, outbuf is set to EmptyBlock and the method returns False, since
		''' there is no data behind this node.
		''' </summary>
		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean

			If TryGetCached(acc, outbuf) Then Return True

			outbuf = DataStream.EmptyBlock

			Return False
		End Function

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6200249))
			x.WriteEndElement()
		End Sub

		Friend Overrides Function Describe() As String
			Return ResourceStrings.GetString(-6200249)
		End Function

	End Class

	''' <summary>
	''' Stripes data across all but one member per row. The excluded member rotates by offset and
	''' skew, and a block that fails to read is rebuilt by XORing the other members.
	''' </summary>
	Friend NotInheritable Class MirroredSet
		Inherits LayoutBase

		Public Sub New(ByVal limit As Long, _
			ByVal offset As Long, _
			ByVal skew As Long, _
			ByVal mode As Timing, _
			Optional ByVal spacing As Long = 1, _
			Optional ByVal period As Long = 1, _
			Optional ByVal t As String = "")

			_caption = t

			' A non-positive block size is clamped to 1 so that the divisions in TryGetBlock never
			' divide by zero.
			If limit <= 0 Then limit = 1

			_blockSize = limit
			_skew = skew
			_offset = offset
			_spacing = spacing
			_period = period
			Trace.Assert(_offset >= 0)
			Trace.Assert(_skew >= 0)
			_mode = mode

			' The label joins every layout parameter with a separator. TreeNode.BuildKey uses it,
			' so nodes with different parameters produce different keys.
			_label = ResourceStrings.GetString(-6194657)
			_label = _label & _
				_blockSize.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_skew.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_offset.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_spacing.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_period.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _mode.ToString
		End Sub

		''' <summary>
		''' The first loop finds the largest child capacity. The second lowers it to the smallest
		''' positive one, so zero-capacity children are ignored. For example, children of 100, 0 and
		''' 80 give 80 × 2 = 160, because one member per row holds no data.
		''' </summary>
		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim Max As Long = 0

				If _children.Count <= 1 Then Return 0

				Dim i As Integer
				For i = 0 To _children.Count - 1
					Max = Math.Max(Max, _children(i).Capacity)
				Next

				Dim i2 As Integer
				For i2 = 0 To _children.Count - 1
					If _children(i2).Capacity > 0 Then
						Max = Math.Min(Max, _children(i2).Capacity)
					End If
				Next

				Return Max * (_children.Count - 1)
			End Get
		End Property

		''' <summary>
		''' Tries the computed member first, then reconstructs from the others. Capacity is
		''' recomputed on each call, and the bounds checks make reads outside 0 to Capacity-1 return
		''' False.
		''' </summary>
		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock
			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			Dim pc As Long = _children.Count

			If pc <= 1 Then Return False

			Dim sector As Long = acc \ GetBlockSize()
			Dim sectorindex As Long = acc Mod GetBlockSize()

			' Each row holds pc-1 data blocks. For example, with pc 4, blockSize 8 and acc 43,
			' sector is 5, sectorindex 3 and rowstart 1.
			Dim rowstart As Long = sector \ (pc - 1)

			Dim mapindex As Long = 0

			' ColumnIndex uses the same spacing and period formula as ComputeSlot. RowIndex is the
			' member that holds no data in this row; with offset 0 and skew 1, row 1 gives
			' RowIndex 1 for pc 4.
			Dim ColumnIndex As Long = (rowstart - _period + _spacing) \ _spacing
			Dim RowIndex As Long = (_offset + _skew * ColumnIndex) Mod pc

			' Async fills the members in index order, skipping RowIndex. Sync starts just after
			' RowIndex and wraps around. In the example above, sector Mod 3 = 2 gives member 3 for
			' Async and (1 + 1 + 2) Mod 4 = 0 for Sync.
			Select Case _mode
				Case Timing.Async
					If sector Mod (pc - 1) < RowIndex Then
						mapindex = sector Mod (pc - 1)
					Else
						mapindex = (sector Mod (pc - 1) + 1)
					End If
				Case Timing.Sync
					mapindex = _
						(RowIndex + 1 + sector Mod (pc - 1)) Mod pc
				Case Else
					Throw New System.Exception( _
						ResourceStrings.GetString(-6199345))
			End Select

			Trace.Assert(mapindex >= 0)
			Trace.Assert(mapindex < pc)

			' Every member stores this row at the same relative address. In the example, 1 × 8 + 3
			' = 11.
			Dim adjacc As Long = _
				rowstart * GetBlockSize() + sectorindex

			If _children(CInt(mapindex)).TryGetBlock(adjacc, outbuf) Then Return True

			Dim i As Integer

			' Each entry starts as EmptyBlock, so the entry for the unread target member still
			' takes part in the XOR below.
			Dim memberBlocks(_children.Count - 1) As DataStream.DataBlock

			For i = LBound(memberBlocks) To UBound(memberBlocks)
				memberBlocks(i) = DataStream.EmptyBlock
			Next

			' Every member except the target must read successfully at adjacc. A single further
			' failure makes the whole read return False.
			For i = 0 To _children.Count - 1
				If i <> mapindex Then
					If Not _children(i). _
						TryGetBlock(adjacc, memberBlocks(i)) Then Return False
				End If
			Next

			outbuf = New DataStream.DataBlock

			' Only the first 512 bytes are combined, so DataBlock.Data must hold at least that
			' many.
			For i = 0 To _children.Count - 1
				Dim s As Integer
				For s = 0 To 511
					outbuf.Data(s) = _
						outbuf.Data(s) Xor memberBlocks(i).Data(s)
				Next
			Next

			Return True
		End Function

		Friend Overrides Function Describe() As String
			Dim t As String = ResourceStrings.GetString(-6199767)

			Return String.Format(t, _mode.ToString, _
				_children.Count, _blockSize, _
				_offset, _skew, _spacing, _period)

		End Function

		''' <summary>
		''' Writes the attribute names that ParseNode reads for this layout family, and stores the
		''' block size under the start attribute. Children follow inside the element.
		''' </summary>
		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6194657))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200146))
			x.WriteValue(_blockSize)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199483))
			Select Case _mode
				Case Timing.Sync
					x.WriteValue(ResourceStrings.GetString(-6199728))
				Case Timing.Async
					x.WriteValue(ResourceStrings.GetString(-6199739))
				Case Else
					Trace.Assert(False)
			End Select
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199623))
			x.WriteValue(_offset)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199636))
			x.WriteValue(_skew)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199651))
			x.WriteValue(_spacing)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199663))
			x.WriteValue(_period)
			x.WriteEndAttribute()

			MyBase.WriteXml(x)

			x.WriteEndElement()
		End Sub

	End Class

	''' <summary>
	''' Holds the striping parameters shared by MirroredSet and ParityGroup. Their defaults mean no
	''' skew, no offset, and spacing and period of 1 when a subclass leaves them unset.
	''' </summary>
	Friend MustInherit Class LayoutBase
		Inherits TreeNode

		Protected _blockSize As Long = 1
		Protected _spacing As Long = 1
		Protected _period As Long = 1
		Protected _skew As Long = 0
		Protected _offset As Long = 0
		Protected _mode As Timing = Timing.Async

		Protected Sub New()
			MyBase.New()
		End Sub

		Friend Function GetBlockSize() As Long
			Return _blockSize
		End Function

		Friend Function GetSkew() As Long
			Return _skew
		End Function

		Friend Function GetSpacing() As Long
			Return _spacing
		End Function

		Friend Function GetPeriod() As Long
			Return _period
		End Function

		Friend Function GetOffset() As Long
			Return _offset
		End Function

		Friend Function GetMode() As Timing
			Return _mode
		End Function

	End Class

	''' <summary>
	''' Keeps two copies of each block on different members. Near puts the copy on the next member,
	''' and Promise puts it distance members away on the following row.
	''' </summary>
	Friend NotInheritable Class NearPromiseSet
		Inherits TreeNode

		Private _span As Long = 1
		Private _kind As Delivery
		Private _distance As Long = 0

		Public Sub New(ByVal limit As Long, _
			ByVal ExtentType As Delivery, _
			ByVal PromiseRowShift As Long)

			' A span of 0 or less is clamped to 1 so that TryGetBlock never divides by zero.
			If limit <= 0 Then limit = 1
			_span = limit

			_kind = ExtentType
			_distance = PromiseRowShift

			_label = ResourceStrings.GetString(-6199546)
			_label = _label & _
				_span.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_distance.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _kind.ToString
		End Sub

		Friend Overrides Function Describe() As String
			Return String.Format( _
				ResourceStrings.GetString(-6199431), _
				GetKind(), GetDistance(), _children.Count)
		End Function

		Friend Function GetSpan() As Long
			Return _span
		End Function

		Friend Function GetKind() As Delivery
			Return _kind
		End Function

		Friend Function GetDistance() As Long
			Return _distance
		End Function

		''' <summary>
		''' Uses the smallest positive child capacity, halved across all members because each block
		''' is stored twice. For example, 4 children of 100 give 200, and fewer than two children
		''' give 0.
		''' </summary>
		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim Max As Long = 0

				If _children.Count <= 1 Then Return 0

				Dim i As Integer
				For i = 0 To _children.Count - 1
					Max = Math.Max(Max, _children(i).Capacity)
				Next

				Dim i2 As Integer
				For i2 = 0 To _children.Count - 1
					If _children(i2).Capacity > 0 Then
						Max = Math.Min(Max, _children(i2).Capacity)
					End If
				Next

				Return (Max * _children.Count) \ 2
			End Get
		End Property

		''' <summary>
		''' Reads the primary copy and, if that fails, reads the second copy. No XOR reconstruction
		''' is involved.
		''' </summary>
		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean

			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock

			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			Dim adjusted_count As Long = _children.Count

			If adjusted_count <= 1 Then Return False

			Dim sector As Long = acc \ GetSpan()
			Dim sectorindex As Long = acc Mod GetSpan()
			Dim mapindex As Long

			Dim RowStart As Long
			' Near: with 3 members, sector 1 maps to member 2 Mod 3 = 2 on row 0. Promise: with 4
			' members, sector 6 maps to member 2 on row (6 \ 4) × 2 = 2.
			Select Case GetKind()
				Case Delivery.Near
					mapindex = _
						(sector * 2) Mod adjusted_count
					RowStart = (sector * 2) \ adjusted_count
					Exit Select
				Case Delivery.Promise
					mapindex = _
						sector Mod adjusted_count
					RowStart = (sector \ adjusted_count) * 2
					Exit Select
				Case Else
					Trace.Assert(False)
			End Select


			Dim adjacc As Long = _
				RowStart * GetSpan() + sectorindex

			If _children(CInt(mapindex)).TryGetBlock(adjacc, outbuf) Then Return True

			' Near takes the next member and wraps to member 0 of the next row. In the example
			' above, member 2 becomes member 0 on row 1. Promise shifts by the distance and always
			' moves one row down, so distance 1 turns member 2 on row 2 into member 3 on row 3.
			Select Case GetKind()
				Case Delivery.Near
					mapindex += 1
					If mapindex >= adjusted_count Then
						mapindex = 0
						RowStart += 1
					End If
					Exit Select
				Case Delivery.Promise
					mapindex = _
						(mapindex + GetDistance()) Mod adjusted_count
					RowStart += 1
					Exit Select
				Case Else
					Trace.Assert(False)
			End Select


			adjacc = RowStart * GetSpan() + sectorindex
			If _children(CInt(mapindex)).TryGetBlock(adjacc, outbuf) Then Return True

			Return False
		End Function

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6199546))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200146))
			x.WriteValue(_span)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199483))
			Select Case _kind
				Case Delivery.Near
					x.WriteValue(ResourceStrings.GetString(-6199368))
					Exit Select
				Case Delivery.Promise
					x.WriteValue(ResourceStrings.GetString(-6199379))
					Exit Select
				Case Else
					Trace.Assert(False, ResourceStrings.GetString(-6199393))
			End Select
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199329))
			x.WriteValue(_distance)
			x.WriteEndAttribute()

			MyBase.WriteXml(x)

			x.WriteEndElement()
		End Sub

	End Class

	''' <summary>
	''' Concatenates its children end to end. Capacity is the sum of the child capacities.
	''' </summary>
	Friend NotInheritable Class SeriesNode
		Inherits TreeNode

		Public Sub New(Optional ByVal t As String = "")
			_label = ResourceStrings.GetString(-6200849)
			_caption = t
		End Sub

		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim ret As Long = 0
				Dim n As Integer
				For n = 0 To _children.Count - 1
					ret += _children(n).Capacity
				Next
				Return ret
			End Get
		End Property


		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then

				Return True
			End If

			outbuf = DataStream.EmptyBlock

			If acc < 0 Then Return False

			Dim i As Integer

			' Subtracts each child's capacity until the address fits. For example, capacities 10,
			' 0 and 5 with acc 12 read child 2 at address 2. Addresses at or past the total fall
			' out of the loop and return False.
			For i = 0 To _children.Count - 1

				If acc < _children(i).Capacity Then
					Return _children(i).TryGetBlock(acc, outbuf)
				End If

				acc -= _children(i).Capacity
			Next

			Return False
		End Function

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6200862))
			MyBase.WriteXml(x)
			x.WriteEndElement()
		End Sub

		''' <summary>
		''' The caption and a separator are prefixed only when a caption was set.
		''' </summary>
		Friend Overrides Function Describe() As String
			Return CStr(IIf(GetCaption() <> String.Empty, _
				GetCaption() & ResourceStrings.GetString(-6205714), _
				String.Empty)) & ResourceStrings.GetString(-6200873) & _
				_children.Count & ResourceStrings.GetString(-6200886)
		End Function

	End Class

	''' <summary>
	''' Treats its children as alternative sources for the same addresses. Capacity is the largest
	''' child capacity. With no WriteXml override, it serialises as its children's elements with no
	''' enclosing element.
	''' </summary>
	Friend NotInheritable Class FallbackSet
		Inherits TreeNode

		''' <summary>
		''' Index of the child that served the last successful read. It is shared by all addresses,
		''' so a success at one address changes which child is tried first for the next.
		''' </summary>
		Private CurrentChild As Integer = 0

		Public Sub New(Optional ByVal t As String = "")
			_label = ResourceStrings.GetString(-6200234)
			_caption = t
		End Sub

		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim ret As Long = 0
				Dim n As Integer
				For n = 0 To _children.Count - 1
					ret = Math.Max(ret, _children(n).Capacity)
				Next
				Return ret
			End Get
		End Property

		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean

			If TryGetCached(acc, outbuf) Then
				Return True
			End If
			outbuf = DataStream.EmptyBlock

			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			If _children.Count = 0 Then Return False

			' The bounds test protects against a remembered index that is no longer in the child
			' list.
			If CurrentChild < _children.Count Then
				If _children(CurrentChild).TryGetBlock(acc, outbuf) Then
					Return True
				End If
			End If

			Dim n As Integer

			' The remembered child has already failed, so it is skipped. The first other child
			' that succeeds becomes the new first choice.
			For n = 0 To _children.Count - 1
				If n <> CurrentChild Then

					If _children(n).TryGetBlock(acc, outbuf) Then

						CurrentChild = n
						Return True
					End If
				End If
			Next

			Return False
		End Function

		Friend Overrides Function Describe() As String
			Return ResourceStrings.GetString(-6196342)
		End Function

	End Class

	''' <summary>
	''' Stripes data across all but two members per row, using ComputeSlot to choose the excluded
	''' members. Unless mirrorFirst is set, a failed read is rebuilt by XOR.
	''' </summary>
	Friend NotInheritable Class ParityGroup
		Inherits LayoutBase

		Private _placement As Alignment = Alignment.Ptop
		Private _mirrorFirst As Boolean

		Public Sub New(ByVal limit As Long, _
			ByVal offset As Long, _
			ByVal skew As Long, _
			ByVal mode As Timing, _
			ByVal placement As Alignment, _
			ByVal spacing As Long, _
			ByVal period As Long, _
			ByVal mirrorFirst As Boolean)

			If limit <= 0 Then limit = 1

			_blockSize = limit
			_skew = skew
			_offset = offset
			_placement = placement
			_spacing = spacing
			_period = period
			Trace.Assert(_offset >= 0)
			Trace.Assert(_skew >= 0)
			_mode = mode
			_mirrorFirst = mirrorFirst

			' The mirror rotation in ComputeSlot uses the row number directly, so spacing and
			' period are expected to be 1 when mirrorFirst is set.
			If _mirrorFirst Then
				Trace.Assert(GetSpacing() = 1)
				Trace.Assert(GetPeriod() = 1)
			End If

			_label = ResourceStrings.GetString(-6199680)
			_label = _label & _
				_blockSize.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_skew.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_offset.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_spacing.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_period.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & _
				_mode.ToString & ResourceStrings.GetString(-6200225)
			_label = _label & GetPlacement().ToString
		End Sub

		Friend Overrides Function Describe() As String
			Dim t As String = ResourceStrings.GetString(-6199564)

			Return String.Format(t, _mode.ToString, _
				_children.Count, _blockSize, _
				_offset, _skew, _spacing, _period, _
				_placement.ToString, _mirrorFirst)
		End Function

		Friend Function GetPlacement() As Alignment
			Return _placement
		End Function

		''' <summary>
		''' Same smallest-positive-capacity scan as MirroredSet, but two members per row hold no
		''' data. With two children this gives 0, so TryGetBlock rejects every address before it
		''' would divide by pc-2.
		''' </summary>
		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim Max As Long = 0

				If _children.Count <= 1 Then Return 0

				Dim i As Integer
				For i = 0 To _children.Count - 1
					Max = Math.Max(Max, _children(i).Capacity)
				Next

				Dim i2 As Integer
				For i2 = 0 To _children.Count - 1
					If _children(i2).Capacity > 0 Then
						Max = Math.Min(Max, _children(i2).Capacity)
					End If
				Next

				Return Max * (_children.Count - 2)
			End Get
		End Property

		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock
			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			Dim pc As Long = _children.Count

			If pc <= 1 Then Return False

			Dim sector As Long = acc \ GetBlockSize()
			Dim sectorindex As Long = acc Mod GetBlockSize()

			' Each row holds pc-2 data blocks. For example, with pc 5, sector 7 falls in row 2 at
			' position 7 Mod 3 = 1.
			Dim rowstart As Long = sector \ (pc - 2)

			Dim mapindex As Long = 0
			Dim writeDrive As Long = 0
			Dim readDrive As Long = 0

			' For pc 5, row 2, offset 0 and skew 1, ComputeSlot returns parity 2, writeDrive 2 and
			' readDrive 1.
			Dim parity As Long = ComputeSlot(pc, rowstart, GetOffset(), _
				GetSkew(), GetSpacing(), GetPeriod(), _mirrorFirst, _
				readDrive, writeDrive)

			Dim counter As Long

			Select Case _mode
				' Walks the members from 0, skipping writeDrive and readDrive and counting the
				' rest until it reaches the position. In the example, member 0 is counted, 1 and 2
				' are skipped, and member 3 is chosen.
				Case Timing.Async
					mapindex = 0
					counter = 0
					Do
						If mapindex = writeDrive Or mapindex = readDrive Then
							mapindex += 1
						Else
							If counter = sector Mod (pc - 2) Then Exit Do
							mapindex += 1
							counter += 1
						End If
					Loop
				' Sync starts just after writeDrive and wraps around. In the example, (2 + 1 + 1)
				' Mod 5 = 4.
				Case Timing.Sync
					mapindex = _
						(writeDrive + 1 + sector Mod (pc - 2)) Mod pc
				Case Else
					Throw New System.Exception( _
						ResourceStrings.GetString(-6201081))
			End Select

			Trace.Assert(mapindex >= 0)
			Trace.Assert(mapindex < pc)

			Dim adjacc As Long = _
				rowstart * GetBlockSize() + sectorindex

			If _children(CInt(mapindex)).TryGetBlock(adjacc, outbuf) Then Return True

			' With mirrorFirst set, a failed direct read is final and no reconstruction is
			' attempted.
			If _mirrorFirst Then Return False

			Dim i As Integer

			Dim memberBlocks(_children.Count - 1) As DataStream.DataBlock

			For i = LBound(memberBlocks) To UBound(memberBlocks)
				memberBlocks(i) = DataStream.EmptyBlock
			Next

			' One further member is left out of the XOR. With parity 2, skew 1 and pc 5, Ptop
			' skips (2 - 1 + 5) Mod 5 = 1 and Pbottom skips 2. Adding pc keeps the value
			' non-negative before the Mod.
			Dim skipIndex As Long
			If _placement = Alignment.Ptop Then
				skipIndex = (parity - GetSkew() + pc) Mod pc
			Else
				skipIndex = parity
			End If

			' Every member other than the target and the skipped one must read, or the whole read
			' fails. The skipped member's entry remains EmptyBlock in the XOR.
			For i = 0 To _children.Count - 1
				If (i <> mapindex And i <> skipIndex) AndAlso _
					Not _children(i).TryGetBlock(adjacc, memberBlocks(i)) Then Return False
			Next

			outbuf = New DataStream.DataBlock

			For i = 0 To _children.Count - 1
				Dim s As Integer
				For s = 0 To 511
					outbuf.Data(s) = _
						outbuf.Data(s) Xor memberBlocks(i).Data(s)
				Next
			Next

			Return True
		End Function

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6199680))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200146))
			x.WriteValue(_blockSize)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199483))
			Select Case _mode
				Case Timing.Sync
					x.WriteValue(ResourceStrings.GetString(-6199728))
				Case Timing.Async
					x.WriteValue(ResourceStrings.GetString(-6199739))
				Case Else
					Trace.Assert(False)
			End Select
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199623))
			x.WriteValue(_offset)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199636))
			x.WriteValue(_skew)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199651))
			x.WriteValue(_spacing)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6199663))
			x.WriteValue(_period)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200991))
			x.WriteValue(GetPlacement().ToString)
			x.WriteEndAttribute()

			If _mirrorFirst Then
				x.WriteStartAttribute(ResourceStrings.GetString(-6201000))
				x.WriteValue(ResourceStrings.GetString(-6201015))
				x.WriteEndAttribute()
			End If

			MyBase.WriteXml(x)

			x.WriteEndElement()
		End Sub

	End Class

	''' <summary>
	''' Base class for every layout node. It holds the child list and the optional read cache, and
	''' supplies the recursive key, serialisation, availability and repair-state logic.
	''' </summary>
	Friend MustInherit Class TreeNode
		Inherits DataStream.DataSource

		''' <summary>
		''' Stays Nothing unless assigned from elsewhere. When set, TryGetCached answers matching
		''' addresses before any layout arithmetic runs.
		''' </summary>
		Friend _cache As Dictionary(Of Long, DataStream.DataBlock) = Nothing
		''' <summary>
		''' AddChild only accepts TreeNode, and CollectLeaves, BuildKey and WriteXml cast each entry
		''' to TreeNode.
		''' </summary>
		Friend _children As New List(Of DataStream.DataSource)
		Protected _label As String = String.Empty

		Friend MustOverride Function Describe() As String

		Protected Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Joins each child's DisplayText with single spaces and trims the trailing space. No
		''' children give an empty string.
		''' </summary>
		Friend Overrides Function RenderText() As String
			Dim sb As New System.Text.StringBuilder()
			For Each child As DataStream.DataSource In _children
				sb.Append(child.DisplayText())
				sb.Append(" "c)
			Next
			Return sb.ToString().Trim()
		End Function

		''' <summary>
		''' Logs each cache hit with its data in hex before returning the cached block.
		''' </summary>
		Protected Function TryGetCached(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If _cache Is Nothing Then Return False
			If Not _cache.ContainsKey(acc) Then Return False

			ErrorReporter.LogFormat(ResourceStrings.GetString(-6200313), acc, _
				ErrorReporter.ToHexText(_cache(acc).Data))
			outbuf = _cache(acc)
			Return True
		End Function

		Friend Sub AddChild(ByVal node As TreeNode)
			_children.Add(node)
		End Sub

		Protected Overrides Sub CollectLeaves(ByVal list As List(Of LeafSpan))
			Dim i As Integer
			For i = 0 To _children.Count - 1
				DirectCast(_children(i), TreeNode).CollectLeaves(list)
			Next
		End Sub

		''' <summary>
		''' The key is the node's label followed by each child's key, in child order. Swapping two
		''' children therefore changes the key.
		''' </summary>
		Friend Overrides Function BuildKey() As String
			Trace.Assert(_label <> String.Empty)
			Dim key As String = _label & ResourceStrings.GetString(-6200214)
			For Each child As DataStream.DataSource In _children
				key = key & ResourceStrings.GetString(-6200225) & DirectCast(child, TreeNode).BuildKey()
			Next
			Return key
		End Function

		''' <summary>
		''' The base writes only the children. Subclasses wrap this call in their own element and
		''' attributes.
		''' </summary>
		Friend Overridable Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			Dim i As Integer
			For i = 0 To _children.Count - 1
				DirectCast(_children(i), TreeNode).WriteXml(x)
			Next
		End Sub

		Friend Overrides ReadOnly Property GetName As String
			Get
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Any Unavailable child makes the node Unavailable at once. Otherwise any Degraded child
		''' makes it Degraded. A node with no children reports Available.
		''' </summary>
		Friend Overrides ReadOnly Property GetAvailability As DataStream.Availability
			Get
				Dim state As DataStream.Availability = DataStream.Availability.Available
				For Each child As DataStream.DataSource In _children
					If child.GetAvailability = DataStream.Availability.Unavailable Then
						Return DataStream.Availability.Unavailable
					End If
					If child.GetAvailability = DataStream.Availability.Degraded Then
						state = DataStream.Availability.Degraded
					End If
				Next
				Return state
			End Get
		End Property

		''' <summary>
		''' The first child reporting Pending or Failed decides the result, so child order matters
		''' when both states are present.
		''' </summary>
		Friend Overrides ReadOnly Property GetRepairState As DataStream.RepairState
			Get
				For Each child As DataStream.DataSource In _children
					Select Case child.GetRepairState
						Case DataStream.RepairState.Pending
							Return DataStream.RepairState.Pending
						Case DataStream.RepairState.Failed
							Return DataStream.RepairState.Failed
					End Select
				Next
				Return DataStream.RepairState.None
			End Get
		End Property

	End Class

	''' <summary>
	''' Exposes a window of _length addresses starting at _start inside another data source. It is
	''' the leaf type collected by CollectLeaves.
	''' </summary>
	Friend NotInheritable Class LeafSpan
		Inherits TreeNode

		Private _start As Long
		Private _length As Long
		Friend _inner As DataStream.DataSource = Nothing

		Public Sub New(ByVal start As Long, _
			ByVal length As Long, _
			ByVal inner As DataStream.DataSource, _
			Optional ByVal t As String = "")
			_start = start
			_length = length
			_inner = inner
			_caption = t
		End Sub

		Friend Overrides Function RenderText() As String
			Return _inner.DisplayText()
		End Function

		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Return _length
			End Get
		End Property

		''' <summary>
		''' Shifts the address by _start. For example, with start 2048 and length 100, acc 5 reads
		''' inner address 2053 and acc 100 returns False.
		''' </summary>
		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock
			If acc < 0 Then Return False
			If acc >= Capacity Then Return False
			If _inner Is Nothing Then Return False
			Return _inner.TryGetBlock(acc + _start, outbuf)
		End Function

		Friend Function GetStart() As Long
			Return _start
		End Function

		''' <summary>
		''' A missing inner source still yields a key built from start and length. An inner source
		''' with an empty key makes this key empty as well.
		''' </summary>
		Friend Overrides Function BuildKey() As String
			If _inner Is Nothing Then
				Return ResourceStrings.GetString(-6201023) & _start.ToString & _
					ResourceStrings.GetString(-6209008) & _length.ToString
			End If
			If _inner.BuildKey() = String.Empty Then Return String.Empty
			Return _inner.BuildKey() & ResourceStrings.GetString(-6209008) & _
				_start.ToString & ResourceStrings.GetString(-6209008) & _length.ToString
		End Function

		Protected Overrides Sub CollectLeaves(ByVal list As List(Of LeafSpan))
			list.Add(Me)
		End Sub

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6200912))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200923))
			x.WriteValue(_inner.GetName)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200934))
			x.WriteValue(_start)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200947))
			x.WriteValue(_length)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200836))
			x.WriteValue(_inner.GetSummary)
			x.WriteEndAttribute()

			x.WriteEndElement()
		End Sub

		Friend Overrides Function Describe() As String
			Return ResourceStrings.GetString(-6194224)
		End Function

		Friend Overrides ReadOnly Property GetAvailability As DataStream.Availability
			Get
				If _inner Is Nothing Then Return DataStream.Availability.Unavailable
				Return _inner.GetAvailability
			End Get
		End Property

		Friend Overrides ReadOnly Property GetRepairState As DataStream.RepairState
			Get
				If _inner Is Nothing Then Return DataStream.RepairState.None
				Return _inner.GetRepairState
			End Get
		End Property

	End Class

	''' <summary>
	''' Maps addresses through a per-row slot table whose entries are packed tags naming a child
	''' channel and a cylinder. How slots are grouped and reconstructed depends on the ClusterInfo
	''' kind.
	''' </summary>
	Friend NotInheritable Class StripeSet
		Inherits TreeNode

		''' <summary>
		''' Keys are row numbers. Each list holds one entry per channel, with -1 marking an empty
		''' slot.
		''' </summary>
		Friend _slots As New Dictionary(Of Integer, List(Of Integer))

		Private _channels As Long
		Private _kind As ClusterModule.ClusterInfo = ClusterModule.ClusterInfo.MIRROR
		Private _limit As Long = 0

		''' <summary>
		''' Starting member within the current pair or triple for RAID0 and RAID5 reads. It persists
		''' across calls and is advanced on every miss or failed read.
		''' </summary>
		Private _turn As Integer = 0
		''' <summary>
		''' Cached result of BuildKey. SetSlot clears it, and an empty value means the key must be
		''' rebuilt.
		''' </summary>
		Private _keyCache As String = String.Empty

		Public Sub New(ByVal ArrayChildren As Integer, _
			ByVal RaidType As ClusterModule.ClusterInfo, _
			Optional ByVal t As String = "Unknown")
			_channels = ArrayChildren
			_kind = RaidType
			_caption = t
		End Sub

		Friend Function GetCount() As Integer
			Return CInt(_channels)
		End Function

		Friend Function GetKind() As ClusterModule.ClusterInfo
			Return _kind
		End Function

		Friend Function GetKindName() As String
			Return GetKindLabel(_kind)
		End Function

		''' <summary>
		''' Data bytes per row for the kind. For example, RAID5 with 6 channels gives 2 × 524288 =
		''' 1048576.
		''' </summary>
		Friend Function GetUnitSize() As Long
			Dim ActiveRAIDArrayCount As Long

			Select Case _kind
				Case ClusterModule.ClusterInfo.MIRROR
					ActiveRAIDArrayCount = GetCount()
				Case ClusterModule.ClusterInfo.RAID0
					ActiveRAIDArrayCount = GetCount() \ 2
				Case ClusterModule.ClusterInfo.RAID5
					ActiveRAIDArrayCount = GetCount() \ 3
				Case ClusterModule.ClusterInfo.RAID6
					ActiveRAIDArrayCount = GetCount() - 1
				Case Else
					Trace.Assert(False)
			End Select

			Return 1024 * 512 * ActiveRAIDArrayCount
		End Function

		Friend Function ScaleByUnit(ByVal x As Long) As Long
			Return x * GetUnitSize()
		End Function

		''' <summary>
		''' Stores one slot and grows Capacity to cover the row. A channel outside 0 to _channels-1
		''' throws from the List indexer.
		''' </summary>
		Public Sub SetSlot(ByVal cylinder As Long, _
			ByVal channel As Integer, _
			ByVal value As Integer)
			_keyCache = String.Empty

			' The first write to a row creates all its channels as -1, so unwritten channels read
			' as empty.
			If Not (_slots.ContainsKey(CInt(cylinder))) Then
				_slots.Add(CInt(cylinder), _
					New List(Of Integer))

				Dim i As Integer
				For i = 0 To CInt(_channels - 1)
					_slots(CInt(cylinder)).Add(-1)
				Next
			End If

			_slots(CInt(cylinder))(channel) = value
			Dim minlimit As Long = 0

			' The multiplications happen before the integer division. For example, MIRROR with 4
			' channels at row 2 gives 3 × 4 × 524288 = 6291456, and RAID0 gives half of that.
			Select Case _kind
				Case ClusterModule.ClusterInfo.MIRROR
					minlimit = (cylinder + 1) _
						* _channels * 1024 * 512
				Case ClusterModule.ClusterInfo.RAID0
					minlimit = (cylinder + 1) _
						* _channels * 1024 * 512 \ 2
				Case ClusterModule.ClusterInfo.RAID5
					minlimit = (cylinder + 1) _
						* _channels * 1024 * 512 \ 3
				Case ClusterModule.ClusterInfo.RAID6
					minlimit = (cylinder + 1) _
						* (_channels - 1) * 1024 * 512
				Case Else
					Trace.Assert(False)
			End Select

			' The limit only grows, so adding rows out of order still leaves it covering the
			' highest row.
			_limit = Math.Max(_limit, minlimit)

		End Sub

		''' <summary>
		''' Both sizes are multiplied by 512 before formatting. The health wording comes from
		''' GetHealth.
		''' </summary>
		Friend Overrides Function Describe() As String
			Dim aa As String = _
				ResourceStrings.GetString(-6201285)

			Select Case GetHealth()
				Case Health.Normal
					aa = ResourceStrings.GetString(-6201295)
				Case Health.Failed
					aa = ResourceStrings.GetString(-6201306)
				Case Health.Degraded
					aa = ResourceStrings.GetString(-6201326)
			End Select

			Dim t As String = ResourceStrings.GetString(-6201341)

			Return String.Format( _
				t, GetKindName(), _
				GetCount(), _children.Count, _
				aa, _
				InteropUtilities.FormatFileSize(GetRecoverableSize() * 512), _
				InteropUtilities.FormatFileSize(Capacity * 512))
		End Function

		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Return _limit
			End Get
		End Property

		''' <summary>
		''' A slot counts as missing when it is empty or when its tag names a channel whose leaf
		''' wraps a MissingNode.
		''' </summary>
		Private Function IsSlotMissing(ByVal slot As Integer) As Boolean
			If slot < 0 Then Return True

			Dim channel, cylinder As Integer
			TagPacking.UnpackTag(slot, channel, cylinder)
			Return IsChannelMissing(channel)
		End Function

		''' <summary>
		''' Counts the rows that can still be read and multiplies by the row size. MIRROR needs
		''' every slot present, and RAID6 tolerates one missing slot.
		''' </summary>
		Friend Function GetRecoverableSize() As Long
			Dim count As Long = 0
			Dim width As Long

			For Each key As Integer In _slots.Keys
				Dim intact As Boolean = True

				Select Case GetKind()
					Case ClusterModule.ClusterInfo.MIRROR
						Dim i As Integer
						For i = 0 To GetCount() - 1
							If IsSlotMissing(_slots(key)(i)) Then intact = False
						Next
					Case ClusterModule.ClusterInfo.RAID6
						Dim missing As Integer = 0
						Dim i As Integer
						For i = 0 To GetCount() - 1
							If IsSlotMissing(_slots(key)(i)) Then missing += 1
						Next
						If missing > 1 Then intact = False
					' RAID0 and RAID5 split the channels into consecutive groups of 2 or 3. A row
					' survives when every group has at least one slot present.
					Case ClusterModule.ClusterInfo.RAID0, ClusterModule.ClusterInfo.RAID5
						Select Case GetKind()
							Case ClusterModule.ClusterInfo.RAID0
								width = 2
							Case ClusterModule.ClusterInfo.RAID5
								width = 3
						End Select

						Dim groups As Long = _channels \ width
						Dim g As Integer
						For g = 0 To CInt(groups - 1)
							Dim found As Boolean = False
							Dim m As Integer
							For m = 0 To CInt(width - 1)
								If Not IsSlotMissing(_slots(key)(CInt(g * width + m))) Then found = True
							Next
							If Not found Then intact = False
						Next
					Case Else
						Trace.Assert(False)
				End Select

				If intact Then count += 1
			Next

			Return count * GetUnitSize()
		End Function

		Friend Overrides ReadOnly Property GetSummary As String
			Get
				Return String.Format( _
					ResourceStrings.GetString(-6201278), _
					InteropUtilities.FormatFileSize(GetRecoverableSize() * 512), _
					InteropUtilities.FormatFileSize(SizeInBytes()))
			End Get
		End Property


		''' <summary>
		''' Splits the address into a 512-byte unit and an offset within it, then into a slot row, a
		''' position within the row and a column. A row absent from _slots returns False.
		''' </summary>
		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean

			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock

			If acc < 0 Then Return False
			If acc >= _limit Then Return False

			Dim rawacc As Long

			Dim t As Integer

			Select Case _kind
				' For example, with 4 channels and acc 2567, the unit is 5 and the offset 7, in
				' slot row 0 at in-row position 1 and column 1.
				Case ClusterModule.ClusterInfo.MIRROR

					Dim realacc As Long = acc \ 512
					Dim physical_shift As Long = acc Mod 512

					Dim udf_sectorindex As Long = _
						realacc \ (_channels * 1024)

					Dim udf_rowindex As Long = _
						(realacc Mod (_channels * 1024)) \ _channels

					Dim udf_columnindex As Long = _
						realacc Mod _channels

					If Not _slots. _
						ContainsKey(CInt(udf_sectorindex)) Then Return False
					Dim mapindex As Integer = _
						_slots(CInt(udf_sectorindex))(CInt(udf_columnindex))
					If mapindex < 0 Then Return False

					Dim cylinder As Long
					Dim channel As Integer
					TagPacking.UnpackTag(mapindex, channel, cylinder)

					' The child address combines the cylinder from the tag, a fixed base, the
					' in-row position times 512 and the byte offset.
					rawacc = cylinder * 1024 * 512 + _
						264192 + 512 * udf_rowindex + physical_shift

					Return _children(channel) _
							.TryGetBlock(rawacc, outbuf)

				' Columns come in pairs: array_index picks a pair, and the loop tries the _turn
				' member first and then the other one.
				Case ClusterModule.ClusterInfo.RAID0
					Trace.Assert(_channels Mod 2 = 0)

					Dim acc_in_sectors As Long = acc \ 512
					Dim physical_shift As Long = acc Mod 512
					Dim row_width As Long = _channels \ 2
					Dim row_index As Long = acc_in_sectors _
						\ (row_width * 1024)
					Dim column_index As Long = _
						(acc_in_sectors Mod (row_width * 1024)) \ _
						row_width
					Dim array_index As Long = acc_in_sectors _
						Mod row_width

					If Not _slots.ContainsKey(CInt(row_index)) Then _
						Return False

					Dim cylinder As Long
					Dim channel As Integer
					Dim mapindex As Integer

					For t = 0 To 1
						mapindex = CInt(array_index * 2 + _turn)

						Dim t2 As Integer
						t2 = _slots(CInt(row_index))(mapindex)

						If t2 < 0 Then
							_turn = (_turn + 1) Mod 2
							Continue For
						End If

						TagPacking.UnpackTag(t2, channel, cylinder)

						rawacc = cylinder * 1024 * 512 + _
							264192 + 512 * column_index + physical_shift

						If _children(channel) _
							.TryGetBlock(rawacc, outbuf) Then Return True

						_turn = (_turn + 1) Mod 2

					Next

					Return False

				' Same as RAID0 but with triples, so up to three members are tried starting from
				' the _turn member.
				Case ClusterModule.ClusterInfo.RAID5
					Trace.Assert(_channels Mod 3 = 0)
					Dim sectorsInacc As Long = acc \ 512
					Dim physical_shift As Long = acc Mod 512

					Dim ranklength As Long = _channels \ 3
					Dim y As Long = sectorsInacc \ (ranklength * 1024)

					Dim x As Long = (sectorsInacc Mod (ranklength * 1024)) _
						\ ranklength

					Dim ownrow As Long = sectorsInacc Mod ranklength

					If Not _slots.ContainsKey(CInt(y)) Then _
						Return False

					Dim cylinder As Long
					Dim channel As Integer

					Dim mapindex As Integer

					For t = 0 To 2
						mapindex = CInt(ownrow * 3 + _turn)

						Dim t2 As Integer
						t2 = _slots(CInt(y))(mapindex)

						If t2 < 0 Then
							_turn = (_turn + 1) Mod 3
							Continue For
						End If

						TagPacking.UnpackTag(t2, channel, cylinder)

						rawacc = cylinder * 1024 * 512 + _
							264192 + 512 * x + physical_shift

						If _children(channel) _
							.TryGetBlock(rawacc, outbuf) Then Return True

						_turn = (_turn + 1) Mod 3
					Next

					Return False

				' Reads the one slot the rotation selects and, if that fails, rebuilds the block
				' from all other slots in the row.
				Case ClusterModule.ClusterInfo.RAID6
					Dim sectorsInacc As Long = acc \ 512
					Dim physical_shift As Long = acc Mod 512
					Dim y As Long = sectorsInacc \ ((_channels - 1) * 1024)
					Dim x As Long = (sectorsInacc Mod ((_channels - 1) * 1024)) _
						\ (_channels - 1)

					' For example, with 4 channels and unit 5: x is 1, ParityChannel is (3 + 3)
					' Mod 4 = 2 and x_row is (2 + 1 + 2) Mod 4 = 1.
					Dim ParityChannel As Long = _
						((_channels - 1) + (_channels - 1) * x) Mod _channels
					Dim x_row As Long = _
						(ParityChannel + 1 + sectorsInacc Mod _
						(_channels - 1)) Mod _channels

					Dim rawacc2 As Long

					If Not _slots.ContainsKey(CInt(y)) Then _
						Return False

					If _slots(CInt(y))(CInt(x_row)) >= 0 Then
						Dim t2 As Integer = _slots(CInt(y))(CInt(x_row))
						Dim channel As Integer
						Dim cylinder As Long
						TagPacking.UnpackTag(t2, channel, cylinder)

						rawacc2 = cylinder * 1024 * 512 + _
							264192 + 512 * x + physical_shift

						If _children(channel) _
							.TryGetBlock(rawacc2, outbuf) Then _
							Return True
					End If

					' Every other slot in the row must be non-empty and readable, including the
					' one at ParityChannel. Their XOR becomes the result.
					Dim rebuilt As New DataStream.DataBlock
					Dim memberBlock As DataStream.DataBlock = DataStream.EmptyBlock
					For t = 0 To CInt(_channels - 1)
						If t <> x_row Then
							Dim t2 As Integer = _slots(CInt(y))(t)
							If t2 < 0 Then Return False

							Dim channel As Integer
							Dim cylinder As Long

							TagPacking.UnpackTag(t2, channel, cylinder)

							Dim memberAcc As Long = _
								cylinder * 1024 * 512 + _
								264192 + 512 * x + physical_shift

							If Not _children(channel) _
								.TryGetBlock(memberAcc, memberBlock) Then Return False

							Dim s As Integer
							For s = 0 To 511
								rebuilt.Data(s) = _
									rebuilt.Data(s) Xor memberBlock.Data(s)
							Next
						End If
					Next

					outbuf = rebuilt
					Return True


				Case Else
					Trace.Assert(False)
			End Select

			Return False

		End Function

		''' <summary>
		''' Returns the cached key when it is present. Otherwise the key encodes the kind value,
		''' every row in sorted order with its slots, and each child key.
		''' </summary>
		Friend Overrides Function BuildKey() As String
			If _keyCache <> String.Empty Then Return _keyCache

			Dim sb As New System.Text.StringBuilder( _
				CInt(1000 + (_slots.Count * (_channels + 1) * 20)))

			Dim Key As Integer()
			ReDim Key(_slots.Keys.Count - 1)
			_slots.Keys.CopyTo(Key, 0)
			Array.Sort(Key)

			sb.Append(CType(_kind, Byte).ToString)
			sb.Append(ResourceStrings.GetString(-6200225))

			Dim t As Integer
			For t = 0 To Key.Length - 1
				Dim cylinder As Integer = Key(t)
				sb.Append(cylinder.ToString(ResourceStrings.GetString(-6208931)))
				sb.Append(ResourceStrings.GetString(-6200225))

				Dim channel As Integer
				For channel = 0 To CInt(_channels - 1)
					sb.Append(_slots(cylinder)(channel).ToString(ResourceStrings.GetString(-6208931)))
					If channel <> _channels - 1 Then sb.Append(";"c)
				Next
				sb.Append(ResourceStrings.GetString(-6200225))
			Next

			For Each t2 As DataStream.DataSource In _children
				sb.Append(ResourceStrings.GetString(-6201175) & t2.BuildKey())
			Next

			_keyCache = sb.ToString
			Return _keyCache
		End Function

		''' <summary>
		''' Children are written first and the sorted row elements after them. ParseNode skips row
		''' elements during recursion, so their position among the children does not matter there.
		''' </summary>
		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6201185))

			x.WriteStartAttribute(ResourceStrings.GetString(-6201205))
			x.WriteValue(_channels)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6196367))

			Select Case _kind
				Case ClusterModule.ClusterInfo.MIRROR
					x.WriteValue(ResourceStrings.GetString(-6201091))
				Case ClusterModule.ClusterInfo.RAID0
					x.WriteValue(ResourceStrings.GetString(-6197097))
				Case ClusterModule.ClusterInfo.RAID5
					x.WriteValue(ResourceStrings.GetString(-6201104))
				Case ClusterModule.ClusterInfo.RAID6
					x.WriteValue(ResourceStrings.GetString(-6199623))
				Case Else
					Trace.Assert(False)
			End Select
			x.WriteEndAttribute()

			MyBase.WriteXml(x)

			Dim Key As Integer()
			ReDim Key(_slots.Keys.Count - 1)
			_slots.Keys.CopyTo(Key, 0)
			Array.Sort(Key)

			Dim t As Integer
			For t = 0 To Key.Length - 1
				Dim c As Integer = Key(t)
				Dim ch As Integer
				Dim fi As String = String.Empty
				For ch = 0 To CInt(_channels - 1)
					fi = fi & _slots(c)(ch).ToString(ResourceStrings.GetString(-6208931))
					If ch <> _channels - 1 Then _
						fi = fi & ResourceStrings.GetString(-6201115)
				Next
				x.WriteStartElement(ResourceStrings.GetString(-6201123))
				x.WriteStartAttribute(ResourceStrings.GetString(-6201133))
				x.WriteValue(c.ToString(ResourceStrings.GetString(-6208931)))
				x.WriteEndAttribute()
				x.WriteStartAttribute(ResourceStrings.GetString(-6201145))
				x.WriteValue(fi)
				x.WriteEndAttribute()
				x.WriteEndElement()
			Next


			x.WriteEndElement()
		End Sub

		''' <summary>
		''' Requires the child at this index to be a LeafSpan, so any other node type there makes
		''' DirectCast throw InvalidCastException.
		''' </summary>
		Private Function IsChannelMissing(ByVal channel As Integer) As Boolean
			Return TypeOf DirectCast(_children(channel), LeafSpan)._inner Is DataStream.MissingNode
		End Function

		''' <summary>
		''' Returns Failed as soon as any row fails. Otherwise it reports Degraded if any row lost a
		''' slot.
		''' </summary>
		Friend Function GetHealth() As Health
			Dim state As Health = Health.Normal
			Dim channel As Integer
			Dim cylinder As Long

			Select Case _kind
				' Counts empty slots and slots on missing channels per row. Two or more mean
				' Failed, and exactly one means Failed for MIRROR but only Degraded for RAID6.
				Case ClusterModule.ClusterInfo.MIRROR, ClusterModule.ClusterInfo.RAID6
					For Each key As Integer In _slots.Keys
						Dim missing As Integer = 0
						Dim i As Integer
						For i = 0 To GetCount() - 1
							If _slots(key)(i) < 0 Then
								missing += 1
							Else
								TagPacking.UnpackTag(_slots(key)(i), channel, cylinder)
								If IsChannelMissing(channel) Then missing += 1
							End If
						Next
						If missing > 1 Then Return Health.Failed
						If missing = 1 Then
							If _kind = ClusterModule.ClusterInfo.MIRROR Then Return Health.Failed
							state = Health.Degraded
						End If
					Next
				' Any missing slot makes the set Degraded, while a group with no present member
				' makes it Failed. Channels after the last full group are not checked.
				Case ClusterModule.ClusterInfo.RAID0, ClusterModule.ClusterInfo.RAID5
					Dim width As Integer = 2
					If _kind = ClusterModule.ClusterInfo.RAID5 Then width = 3

					For Each key As Integer In _slots.Keys
						Dim first As Integer = 0
						While first + width <= GetCount()
							Dim found As Boolean = False
							Dim i As Integer
							For i = first To first + width - 1
								If _slots(key)(i) < 0 Then
									state = Health.Degraded
								Else
									TagPacking.UnpackTag(_slots(key)(i), channel, cylinder)
									If IsChannelMissing(channel) Then
										state = Health.Degraded
									Else
										found = True
									End If
								End If
							Next
							If Not found Then Return Health.Failed
							first += width
						End While
					Next
				Case Else
					Trace.Assert(False)
			End Select

			Return state
		End Function

	End Class

	''' <summary>
	''' Splits the children into consecutive groups of _groupSize, stripes units across the groups,
	''' and treats the members of a group as alternatives for the same addresses.
	''' </summary>
	Friend NotInheritable Class GroupedSet
		Inherits TreeNode

		Private _unit As Long = 1
		Private _groupSize As Long = 1
		Private _groupCount As Long = 1
		Private _offset As Long = 0
		''' <summary>
		''' Remembers the member that last served each group, keyed by group index. Entries are
		''' created on first use.
		''' </summary>
		Private _active As New Dictionary(Of Integer, Integer)

		Public Sub New(ByVal unit As Long, _
			ByVal groupSize As Long, _
			ByVal groupCount As Long, _
			ByVal offset As Long)

			If unit <= 0 Then unit = 1
			' Only one group set and offset 0 are handled. Capacity divides by groupCount, and the
			' address arithmetic ignores offset.
			Trace.Assert(groupCount = 1)
			Trace.Assert(offset = 0)
			_groupCount = groupCount
			_offset = offset
			_groupSize = groupSize
			_unit = unit

			_label = ResourceStrings.GetString(-6194680) & GetUnit().ToString() & _
				ResourceStrings.GetString(-6200225) & GetGroupSize() & _
				ResourceStrings.GetString(-6200225) & GetGroupCount() & _
				ResourceStrings.GetString(-6200225) & GetOffset()
		End Sub

		Friend Function GetUnit() As Long
			Return _unit
		End Function

		Friend Function GetGroupSize() As Long
			Return _groupSize
		End Function

		Friend Function GetGroupCount() As Long
			Return _groupCount
		End Function

		Friend Function GetOffset() As Long
			Return _offset
		End Function

		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock

			If _children.Count = 0 Then Return False

			Trace.Assert(_children.Count Mod GetGroupSize() = 0)
			Dim groups As Long = _children.Count \ GetGroupSize()

			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			' For example, 6 children with groupSize 2 form 3 groups. With unit 8, acc 45 is unit
			' 5, which is group 2 (members 4 and 5) at inner address 8 + 5 = 13.
			Dim block As Long = acc \ GetUnit()
			Dim row As Long = block \ groups
			Dim inner As Long = row * GetUnit() + acc Mod GetUnit()
			Dim groupIndex As Long = block Mod groups
			Dim first As Long = groupIndex * GetGroupSize()

			If Not _active.ContainsKey(CInt(groupIndex)) Then
				_active(CInt(groupIndex)) = 0
			End If

			' Tries the remembered member first, then the others in order. The first one that
			' succeeds becomes the remembered member.
			If _children(CInt(first + _active(CInt(groupIndex)))).TryGetBlock(inner, outbuf) Then Return True

			Dim m As Integer
			For m = 0 To CInt(GetGroupSize() - 1)
				If _active(CInt(groupIndex)) <> m AndAlso _
					_children(CInt(first + m)).TryGetBlock(inner, outbuf) Then
					_active(CInt(groupIndex)) = m
					Return True
				End If
			Next

			Return False
		End Function

		''' <summary>
		''' Starts from the first non-zero capacity and keeps the smallest positive one. For
		''' example, 6 children of 100 with groupSize 2 give 300.
		''' </summary>
		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim size As Long = 0
				Dim i As Integer
				For i = 0 To _children.Count - 1
					If size = 0 Then
						size = _children(i).Capacity
					ElseIf _children(i).Capacity > 0 Then
						size = Math.Min(size, _children(i).Capacity)
					End If
				Next
				Return (size * _children.Count) \ GetGroupSize() \ GetGroupCount()
			End Get
		End Property

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6194680))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200146))
			x.WriteValue(_unit)
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200075))
			x.WriteValue(GetGroupSize())
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200092))
			x.WriteValue(GetGroupCount())
			x.WriteEndAttribute()

			x.WriteStartAttribute(ResourceStrings.GetString(-6200108))
			x.WriteValue(GetOffset())
			x.WriteEndAttribute()

			MyBase.WriteXml(x)

			x.WriteEndElement()
		End Sub

		Friend Overrides Function Describe() As String
			Dim t As String = ResourceStrings.GetString(-6200124)

			Return String.Format(t, _children.Count, _unit, _
				GetGroupSize(), GetGroupCount(), GetOffset())
		End Function

	End Class

	''' <summary>
	''' Round-robin striping: consecutive runs of _stride addresses go to successive children.
	''' </summary>
	Friend NotInheritable Class StrideSet
		Inherits TreeNode

		Private _stride As Long = 1

		Public Sub New(ByVal stride As Long, Optional ByVal t As String = "")
			If stride <= 0 Then stride = 1
			_stride = stride
			_label = ResourceStrings.GetString(-6200132) & stride
			_caption = t
		End Sub

		Friend Function GetStride() As Long
			Return _stride
		End Function

		Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef outbuf As DataStream.DataBlock) As Boolean
			If TryGetCached(acc, outbuf) Then Return True
			outbuf = DataStream.EmptyBlock

			If _children.Count = 0 Then Return False
			If acc < 0 Then Return False
			If acc >= Capacity Then Return False

			' For example, 3 children with stride 4 and acc 30 give block 7, child 1, row 2 and
			' inner address 8 + 2 = 10.
			Dim block As Long = acc \ GetStride()
			Dim child As Long = block Mod _children.Count
			Dim row As Long = block \ _children.Count
			Dim inner As Long = row * GetStride() + acc Mod GetStride()

			Return _children(CInt(child)).TryGetBlock(inner, outbuf)
		End Function

		''' <summary>
		''' Uses the smallest positive child capacity times the number of children, so a larger
		''' child's extra space is not addressed.
		''' </summary>
		Friend Overrides ReadOnly Property Capacity As Long
			Get
				Dim size As Long = 0
				Dim i As Integer
				For i = 0 To _children.Count - 1
					If size = 0 Then
						size = _children(i).Capacity
					ElseIf _children(i).Capacity > 0 Then
						size = Math.Min(size, _children(i).Capacity)
					End If
				Next
				Return size * _children.Count
			End Get
		End Property

		Friend Overrides Sub WriteXml(ByVal x As System.Xml.XmlWriter)
			x.WriteStartElement(ResourceStrings.GetString(-6194237))

			x.WriteStartAttribute(ResourceStrings.GetString(-6200146))
			x.WriteValue(_stride)
			x.WriteEndAttribute()

			MyBase.WriteXml(x)

			x.WriteEndElement()
		End Sub

		Friend Overrides Function Describe() As String
			Return ResourceStrings.GetString(-6200162) & _children.Count & _
				ResourceStrings.GetString(-6200177) & _stride
		End Function

	End Class

	''' <summary>
	''' Chooses which member ParityGroup leaves out of XOR reconstruction: Ptop offsets the rotating
	''' slot by the skew, and Pbottom uses it directly.
	''' </summary>
	Friend Enum Alignment As Integer
		Ptop = 0
		Pbottom = 1
	End Enum

	''' <summary>
	''' Sets the order in which data blocks fill a row. Async fills in index order around the
	''' excluded members, and Sync starts just after them and wraps.
	''' </summary>
	Friend Enum Timing As Integer
		Sync = 0
		Async = 1
	End Enum

	''' <summary>
	''' Undefined is what ParseNode holds before a type attribute is recognised, and it is rejected
	''' there.
	''' </summary>
	Friend Enum Delivery As Integer
		Undefined = 0
		Near = 1
		Promise = 2
	End Enum

	''' <summary>
	''' Values rise with severity. GetHealth returns Failed immediately and otherwise only moves
	''' from Normal to Degraded.
	''' </summary>
	Friend Enum Health As Integer
		Normal = 0
		Degraded = 1
		Failed = 2
	End Enum

End Module
