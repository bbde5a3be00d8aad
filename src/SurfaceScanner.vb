Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The format pass: a background thread writes zeros over _device cell by cell and reads each cell
''' back, while MainWnd draws _cells and shows _progressText.
''' </summary>
Friend Module SurfaceScanner

    ''' <summary>
    ''' In the order of MainWnd's brush images; the highest state of a screen cell is drawn.
    ''' </summary>
    Friend Enum CellState As Byte
        Unknown = 0
        Busy = 1
        Written = 2
        Verified = 3
        Bad = 4
    End Enum

    Friend _device As DataStream.BlockDevice
    Friend _cells(9999) As CellState
    ''' <summary>
    ''' Read and written under SyncLock InteropUtilities.SharedState.
    ''' </summary>
    Friend _progressText As String = String.Empty
    Friend _writeTestPattern As Boolean

    Private Const TestPattern As Byte = &HA5
    ' Cells of large disks are written in pieces of at most this many blocks, so buffers stay small.
    Private Const BlocksPerWrite As Long = 2048

    Private scanThread As Thread
    Private stopRequested As Boolean

    Friend Sub StartScan()
        Trace.Assert(_device IsNot Nothing)
        Trace.Assert(IsScanFinished())
        Dim blocks As Long = _device.TotalSize() \ 512
        _cells = New CellState(CInt(Math.Min(10000, blocks)) - 1) {}
        stopRequested = False
        scanThread = New Thread(AddressOf RunPass)
        scanThread.IsBackground = True
        scanThread.Start()
    End Sub

    ''' <summary>
    ''' The pass stops once the cell it is writing is done.
    ''' </summary>
    Friend Sub StopScan()
        stopRequested = True
    End Sub

    Friend Sub WaitForScan()
        If scanThread IsNot Nothing Then scanThread.Join()
    End Sub

    Friend Function IsScanFinished() As Boolean
        Return scanThread Is Nothing OrElse Not scanThread.IsAlive
    End Function

    Private Sub SetProgress(ByVal text As String)
        SyncLock InteropUtilities.SharedState
            _progressText = text
        End SyncLock
    End Sub

    Private Sub RunPass()
        Dim device As DataStream.BlockDevice = _device
        Dim blocks As Long = device.TotalSize() \ 512
        Dim cellCount As Integer = _cells.Length
        Dim timer As New InteropUtilities.ElapsedTimer
        Dim done As Long = 0
        Dim stopped As Boolean = False

        For cell As Integer = 0 To cellCount - 1
            _cells(cell) = CellState.Busy
            Dim first As Long = cell * blocks \ cellCount
            Dim last As Long = (cell + 1) * blocks \ cellCount
            Dim ok As Boolean = True

            Dim start As Long = first
            Do While start < last
                Dim count As Long = Math.Min(BlocksPerWrite, last - start)
                Dim data(CInt(count * 512) - 1) As Byte
                If _writeTestPattern Then
                    For i As Integer = 0 To data.Length - 1
                        data(i) = TestPattern
                    Next
                End If
                If Not device.WriteBlocks(start, data) Then
                    ok = False
                ElseIf Not _writeTestPattern Then
                    ' Read back what was just written; a zeroed piece must compare equal to zeros.
                    ok = ok AndAlso device.ReadBlocks(start, data) AndAlso InteropUtilities.BufferMatchesNative(data)
                End If
                start += count
            Loop

            If Not ok Then
                _cells(cell) = CellState.Bad
            ElseIf _writeTestPattern Then
                _cells(cell) = CellState.Written
            Else
                _cells(cell) = CellState.Verified
            End If

            done = start
            Dim seconds As Double = timer.ElapsedMilliseconds() / 1000
            Dim speed As Double = If(seconds > 0, done * 512 / seconds, 0)
            Dim left As Double = If(speed > 0, (blocks - done) * 512 / speed, 0)
            SetProgress(String.Format("{0}% done, {1}/s, {2} left",
                CInt(100 * (cell + 1) \ cellCount),
                InteropUtilities.FormatFileSize(speed),
                InteropUtilities.FormatMinutesSeconds(left)))

            If stopRequested Then
                stopped = True
                Exit For
            End If
        Next

        ' Blocks read before the pass no longer hold what the disk holds.
        MemoryCache.Clear()
        If stopped Then
            SetProgress(String.Format("Stopped after {0}", InteropUtilities.FormatFileSize(done * 512)))
        Else
            SetProgress(String.Format("Done: {0}, {1} bad cells", InteropUtilities.FormatFileSize(done * 512),
                _cells.Count(Function(state) state = CellState.Bad)))
        End If
    End Sub

End Module

''' <summary>
''' C's memcmp; Mono maps msvcrt to libc.
''' </summary>
Friend Module NativeBuffers

    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Friend Function memcmp(ByVal first() As Byte, ByVal second() As Byte, ByVal count As UIntPtr) As Integer
    End Function

End Module
