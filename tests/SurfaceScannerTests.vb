Public Class SurfaceScannerTests

    ' Opens disk0 as MainWnd's Start does, runs the pass and waits for it; stopAtOnce calls Stop right after Start.
    Private Shared Function RunPass(ByVal stopAtOnce As Boolean) As DataStream.BlockDevice
        Dim device As New DataStream.BlockDevice("0")
        Dim opened As List(Of IntPtr) = Nothing
        SurfaceScanner._device = device
        Assert.True(device.TryOpen(True, opened))
        SurfaceScanner.StartScan()
        If stopAtOnce Then SurfaceScanner.StopScan()
        SurfaceScanner.WaitForScan()
        Return device
    End Function

    ' The image's bytes, read once the device has let go of its exclusive handle.
    Private Shared Function ReadImage(ByVal device As DataStream.BlockDevice, ByVal file As String) As Byte()
        device.TryOpen(False, Nothing)
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim data(CInt(stream.Length) - 1) As Byte
            stream.Read(data, 0, data.Length)
            Return data
        End Using
    End Function

    Private Shared Function ProgressText() As String
        SyncLock InteropUtilities.SharedState
            Return SurfaceScanner._progressText
        End SyncLock
    End Function

    <Fact>
    Public Sub StopLeavesAZeroedHeadAndAnUntouchedTail()
        Using images As New TestImages
            Dim file As String = images.Write("disk0.img", 40000, &H5A)
            Dim device As DataStream.BlockDevice = RunPass(True)

            Dim cells As SurfaceScanner.CellState() = SurfaceScanner._cells
            Assert.Equal(10000, cells.Length)
            Dim stopped As Integer = Array.IndexOf(cells, SurfaceScanner.CellState.Unknown)
            Assert.InRange(stopped, 1, 9999)
            Assert.All(cells.Take(stopped), Sub(c) Assert.Equal(SurfaceScanner.CellState.Verified, c))
            Assert.All(cells.Skip(stopped), Sub(c) Assert.Equal(SurfaceScanner.CellState.Unknown, c))
            Assert.StartsWith("Stopped after ", ProgressText())
            ' The time left in the running text, once an hour or more is left.
            Assert.Equal("~1 hour 30.0 minutes", InteropUtilities.FormatMinutesSeconds(5400))

            ' 4 blocks a cell: the cells done are zero, the block after them and the last still hold the fill.
            Dim data As Byte() = ReadImage(device, file)
            Assert.All(data.Take(stopped * 4 * 512), Sub(b) Assert.Equal(CByte(0), b))
            Assert.Equal(CByte(&H5A), data(stopped * 4 * 512))
            Assert.Equal(CByte(&H5A), data(data.Length - 1))
        End Using
    End Sub

    <Fact>
    Public Sub TestPatternFillsTheDiskAndMarksCellsWritten()
        Using images As New TestImages
            Dim file As String = images.Write("disk0.img", 64)
            SurfaceScanner._writeTestPattern = True
            Dim device As DataStream.BlockDevice
            Try
                device = RunPass(False)
            Finally
                SurfaceScanner._writeTestPattern = False
            End Try

            Assert.All(SurfaceScanner._cells, Sub(c) Assert.Equal(SurfaceScanner.CellState.Written, c))
            Assert.All(ReadImage(device, file), Sub(b) Assert.Equal(CByte(&HA5), b))
        End Using
    End Sub

    <Fact>
    Public Sub CellsThatCannotBeWrittenEndBadAndThePassGoesOn()
        Using images As New TestImages
            Dim file As String = images.Write("disk0.img", 64, &H5A)
            Dim device As New DataStream.BlockDevice("0")
            Dim holder As New DataStream.BlockDevice("0")
            Dim opened As List(Of IntPtr) = Nothing
            ' As in MainWnd: exclusive access fails while another handle is open, and the user goes on.
            Assert.False(device.TryOpen(True, opened))
            Assert.True(holder.TryOpen(True, opened))
            SurfaceScanner._device = device
            SurfaceScanner.StartScan()
            SurfaceScanner.WaitForScan()

            Assert.True(SurfaceScanner.IsScanFinished())
            Assert.Equal(64, SurfaceScanner._cells.Length)
            Assert.All(SurfaceScanner._cells, Sub(c) Assert.Equal(SurfaceScanner.CellState.Bad, c))
            Assert.Equal("Done: 32 KiB, 64 bad cells", ProgressText())
            Assert.All(ReadImage(holder, file), Sub(b) Assert.Equal(CByte(&H5A), b))
        End Using
    End Sub

End Class
