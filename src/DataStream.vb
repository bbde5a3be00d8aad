Imports System.IO

''' <summary>
''' The data layer every scan reads through. Sizes and offsets are in 512-byte blocks.
''' </summary>
Friend Module DataStream

    Friend Enum EntryKind As Integer
        None = 0
        Composite = 1
        Volume = 2
        MbrPartition = 3
        GptPartition = 4
        ApplePartition = 5
    End Enum

    Friend Enum Availability As Integer
        Available = 0
        Degraded = 1
        Unavailable = 2
    End Enum

    Friend Enum RepairState As Integer
        None = 0
        Pending = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' One shared empty block; a failed read leaves it in the caller's argument.
    ''' </summary>
    Friend ReadOnly EmptyBlock As New DataBlock

    ''' <summary>
    ''' One shared source with no data.
    ''' </summary>
    Friend ReadOnly NullSource As New MissingNode

    ' Every file opened by a source, so that Close can release them all.
    Private openFiles As New List(Of FileStream)

    ''' <summary>
    ''' Called once at start-up, before any form locks on SharedState.
    ''' </summary>
    Friend Sub Open()
        InteropUtilities.SharedState = New Object
        InteropUtilities.Initialized = True
        MemoryCache.Initialize()
    End Sub

    ''' <summary>
    ''' The cache thread is a foreground thread, so the process ends only once it is stopped.
    ''' </summary>
    Friend Sub Close()
        SyncLock openFiles
            For Each file As FileStream In openFiles
                file.Dispose()
            Next
            openFiles.Clear()
        End SyncLock
        MemoryCache.Shutdown()
    End Sub

    ''' <summary>
    ''' MemoryCache keys on it.
    ''' </summary>
    Friend MustInherit Class CacheOwner
    End Class

    Friend NotInheritable Class DataBlock
        Private _data(511) As Byte

        Friend ReadOnly Property Data As Byte()
            Get
                Return _data
            End Get
        End Property

        Friend Function GetByte(ByVal index As Integer) As Byte
            Return _data(index)
        End Function

        Friend Sub ReadStructure(ByVal offset As Integer, ByVal length As Integer, ByVal target As Object)
            Try
                InteropUtilities.FillStructureFromBytes(_data, CUInt(offset), CUInt(length), target)
            Catch ex As ArgumentException
                ' Mono reads text fields as UTF-8 and throws on other bytes. Such bytes hold no
                ' record: zero bytes clear every field so that the caller's checks reject it.
                InteropUtilities.FillStructureFromBytes(New Byte(length - 1) {}, 0UI, CUInt(length), target)
            End Try
        End Sub
    End Class

    Friend MustInherit Class DataSource
        Inherits CacheOwner

        ''' <summary>
        ''' The caption, shown instead of RenderText when set.
        ''' </summary>
        Protected _caption As String = String.Empty
        Private _kind As EntryKind = EntryKind.None
        Friend LogicalStart As Long
        Friend LogicalSize As Long

        Friend MustOverride ReadOnly Property Capacity As Long

        Friend MustOverride Function TryGetBlock(ByVal acc As Long, ByRef block As DataBlock) As Boolean

        Protected Overridable Sub CollectLeaves(ByVal list As List(Of LayoutParser.LeafSpan))
            list.Add(New LayoutParser.LeafSpan(0, Capacity, Me, String.Empty))
        End Sub

        Friend Sub getExtents(ByVal list As List(Of LayoutParser.LeafSpan))
            CollectLeaves(list)
        End Sub

        ''' <summary>
        ''' The path the source was opened from, so that ParseReference reopens it.
        ''' </summary>
        Friend Overridable ReadOnly Property GetName As String
            Get
                Return String.Empty
            End Get
        End Property

        Friend Overridable Function RenderText() As String
            Return GetName
        End Function

        Friend Function DisplayText() As String
            If _caption <> String.Empty Then Return _caption
            Return RenderText()
        End Function

        Friend Overridable Function BuildKey() As String
            Return GetName
        End Function

        Friend Function GetCaption() As String
            Return _caption
        End Function

        Friend Sub SetCaption(ByVal text As String)
            _caption = text
        End Sub

        Friend Sub SetKind(ByVal kind As EntryKind)
            _kind = kind
        End Sub

        Friend Function SizeInBytes() As Long
            Return Capacity * 512
        End Function

        Friend Function BytesPerSector() As Integer
            Return 512
        End Function

        ''' <summary>
        ''' The text LeafSpan writes beside the source's name.
        ''' </summary>
        Friend Overridable ReadOnly Property GetSummary As String
            Get
                Return InteropUtilities.FormatFileSize(SizeInBytes())
            End Get
        End Property

        Friend Overridable ReadOnly Property GetAvailability As Availability
            Get
                Return Availability.Available
            End Get
        End Property

        Friend Overridable ReadOnly Property GetRepairState As RepairState
            Get
                Return RepairState.None
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Stands for a member that is gone: no blocks, every read fails.
    ''' </summary>
    Friend NotInheritable Class MissingNode
        Inherits DataSource

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                Return 0
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef block As DataBlock) As Boolean
            block = EmptyBlock
            Return False
        End Function

        Friend Overrides ReadOnly Property GetAvailability As Availability
            Get
                Return Availability.Unavailable
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A disk, volume or image file read through a file stream. Reads are cached per source.
    ''' </summary>
    Friend MustInherit Class FileSource
        Inherits DataSource

        Protected _path As String
        Protected _stream As FileStream
        Protected _size As Long

        ''' <summary>
        ''' Throws when nothing can be opened at path.
        ''' </summary>
        Protected Sub New(ByVal path As String)
            _path = path
            OpenStream(FileAccess.Read, FileShare.ReadWrite)
            _size = _stream.Length
        End Sub

        Protected Sub OpenStream(ByVal access As FileAccess, ByVal share As FileShare)
            Dim opened As New FileStream(_path, FileMode.Open, access, share)
            SyncLock openFiles
                openFiles.Add(opened)
            End SyncLock
            _stream = opened
        End Sub

        Protected Sub CloseStream()
            If _stream Is Nothing Then Return
            SyncLock openFiles
                openFiles.Remove(_stream)
            End SyncLock
            _stream.Dispose()
            _stream = Nothing
        End Sub

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                Return _size \ 512
            End Get
        End Property

        Friend Overrides ReadOnly Property GetName As String
            Get
                Return _path
            End Get
        End Property

        Friend Function TotalSize() As Long
            Return _size
        End Function

        Friend Overrides Function TryGetBlock(ByVal acc As Long, ByRef block As DataBlock) As Boolean
            block = EmptyBlock
            If acc < 0 OrElse acc >= Capacity Then Return False
            If MemoryCache.TryGet(Me, acc, block) Then Return True

            Dim read As New DataBlock
            If Not ReadBlocks(acc, read.Data) Then
                block = EmptyBlock
                Return False
            End If
            MemoryCache.Add(Me, acc, read)
            block = read
            Return True
        End Function

        ''' <summary>
        ''' Reads data.Length bytes from block start, past the cache.
        ''' </summary>
        Friend Function ReadBlocks(ByVal start As Long, ByVal data() As Byte) As Boolean
            Try
                If _stream Is Nothing Then OpenStream(FileAccess.Read, FileShare.ReadWrite)
                SyncLock _stream
                    _stream.Position = start * 512
                    Dim done As Integer = 0
                    Do While done < data.Length
                        Dim count As Integer = _stream.Read(data, done, data.Length - done)
                        If count <= 0 Then Return False
                        done += count
                    Loop
                End SyncLock
                Return True
            Catch ex As Exception
                ErrorReporter.LogException(ex)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A disk, found by its number through the DevicePath setting.
    ''' </summary>
    Friend NotInheritable Class BlockDevice
        Inherits FileSource

        Public Sub New(ByVal number As String)
            MyBase.New(String.Format(My.Settings.DevicePath, number))
        End Sub

        Friend Function Name() As String
            Return _path
        End Function

        ''' <summary>
        ''' Shared opens read; exclusive opens read/write with no sharing. This device's own earlier
        ''' handle is closed first. False when nothing opens or the device has no medium.
        ''' </summary>
        Friend Function TryOpen(ByVal exclusive As Boolean, ByRef openHandles As List(Of IntPtr)) As Boolean
            CloseStream()
            Try
                If exclusive Then
                    OpenStream(FileAccess.ReadWrite, FileShare.None)
                Else
                    OpenStream(FileAccess.Read, FileShare.ReadWrite)
                End If
            Catch ex As Exception
                ErrorReporter.LogException(ex)
                Return False
            End Try
            openHandles = New List(Of IntPtr) From {_stream.SafeFileHandle.DangerousGetHandle()}
            Return _stream.Length > 0
        End Function

        Friend Sub SetLocalVariables(ByVal openHandles As List(Of IntPtr))
            Trace.Assert(openHandles IsNot Nothing AndAlso _stream IsNot Nothing)
            _size = _stream.Length
        End Sub

        ''' <summary>
        ''' Writes data at block start. Without a writable handle (the user went on after a failed
        ''' exclusive open) one is opened with sharing.
        ''' </summary>
        Friend Function WriteBlocks(ByVal start As Long, ByVal data() As Byte) As Boolean
            Try
                If _stream Is Nothing OrElse Not _stream.CanWrite Then
                    CloseStream()
                    OpenStream(FileAccess.ReadWrite, FileShare.ReadWrite)
                End If
                SyncLock _stream
                    _stream.Position = start * 512
                    _stream.Write(data, 0, data.Length)
                    _stream.Flush()
                End SyncLock
                Return True
            Catch ex As Exception
                ErrorReporter.LogException(ex)
                Return False
            End Try
        End Function

        Friend Function IsSameDisk(ByVal source As DataSource) As Boolean
            Return TypeOf source Is BlockDevice AndAlso source.GetName = GetName
        End Function

        Private Function DiskSignature() As UInteger
            Dim block As DataBlock = EmptyBlock
            If Not TryGetBlock(0, block) Then Return 0
            Return BitConverter.ToUInt32(block.Data, 440)
        End Function

        ''' <summary>
        ''' The other listed disks that carry this disk's MBR signature.
        ''' </summary>
        Friend Function AnotherNameOfTheSameDisk() As String
            Dim signature As UInteger = DiskSignature()
            If signature = 0 Then Return String.Empty
            Dim names As New List(Of String)
            For Each entry As DataSource In EntryCatalog.Entries
                Dim other As BlockDevice = TryCast(entry, BlockDevice)
                If other Is Nothing OrElse IsSameDisk(other) Then Continue For
                If other.DiskSignature() = signature Then names.Add(other.Name())
            Next
            Return String.Join(", ", names)
        End Function

        ''' <summary>
        ''' The system volume's name when it lies on this disk.
        ''' </summary>
        Friend Function AnotherNameOfTheSystemDisk() As String
            Dim systemDrive As String = Environment.GetEnvironmentVariable("SystemDrive")
            If String.IsNullOrEmpty(systemDrive) Then Return String.Empty
            Try
                Using volume As New DiskDrive(systemDrive.Substring(0, 1))
                    If IsSameDisk(volume.getDisk()) Then Return volume.Name()
                End Using
            Catch ex As Exception
                ErrorReporter.LogException(ex)
            End Try
            Return String.Empty
        End Function
    End Class

    ''' <summary>
    ''' A volume, found by its letter through the VolumePath setting.
    ''' </summary>
    Friend NotInheritable Class DiskDrive
        Inherits FileSource
        Implements IDisposable

        Private _letter As String

        Public Sub New(ByVal letter As String)
            MyBase.New(String.Format(My.Settings.VolumePath, letter))
            _letter = letter.ToUpper()
        End Sub

        Friend Function Name() As String
            Return _letter & ":"
        End Function

        ''' <summary>
        ''' The file system its boot sector names.
        ''' </summary>
        Friend ReadOnly Property VolumeScheme As String
            Get
                Dim boot As DataBlock = EmptyBlock
                If Not TryGetBlock(0, boot) Then Return "RAW"
                If InteropUtilities.BytesToStringRange(boot.Data, 3, 4) = "NTFS" Then Return "NTFS"
                If InteropUtilities.BytesToStringRange(boot.Data, 3, 5) = "EXFAT" Then Return "exFAT"
                If InteropUtilities.BytesToStringRange(boot.Data, 82, 5) = "FAT32" Then Return "FAT32"
                If InteropUtilities.BytesToStringRange(boot.Data, 54, 5) = "FAT16" Then Return "FAT16"
                Return "RAW"
            End Get
        End Property

        ''' <summary>
        ''' The listed disk holding a partition of this volume's size that starts with this
        ''' volume's first block. Throws when no listed disk does.
        ''' </summary>
        Friend Function getDisk() As BlockDevice
            Dim first As DataBlock = EmptyBlock
            If TryGetBlock(0, first) Then
                For Each entry As DataSource In EntryCatalog.Entries
                    Dim disk As BlockDevice = TryCast(entry, BlockDevice)
                    If disk Is Nothing Then Continue For
                    Dim sources As New List(Of DataSource) From {disk}
                    Dim special As New List(Of DataSource)
                    Dim partitions As List(Of DataSource) = ScanModule.ScanAllPartitions(sources, special, True)
                    partitions.AddRange(ScanModule.ScanEntries(sources, special))
                    For Each partition As DataSource In partitions
                        Dim start As DataBlock = EmptyBlock
                        If partition.Capacity = Capacity AndAlso partition.TryGetBlock(0, start) AndAlso
                            start.Data.SequenceEqual(first.Data) Then Return disk
                    Next
                Next
            End If
            Throw New IOException("No listed disk holds volume " & Name())
        End Function

        Friend Sub Dispose() Implements IDisposable.Dispose
            CloseStream()
        End Sub
    End Class

    ''' <summary>
    ''' An image file used as a source.
    ''' </summary>
    Friend NotInheritable Class ItemTag
        Inherits FileSource

        Public Sub New(ByVal path As String)
            MyBase.New(path)
        End Sub
    End Class

End Module
