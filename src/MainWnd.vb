' Lists the machine's block devices in a combo box, confirms the chosen one through a warning
' dialog that shows the volumes lying on it, then starts SurfaceScanner's scan and follows its
' progress. The handlers share state through SurfaceScanner's shared fields. _device is set before
' the dialog and the scan, and _cells and _progressText are read on every ProgressTimer tick. Each
' tick calls Render, which paints _cells onto DiskMap as a grid of texture-brush tiles, until the
' scan reports it has finished. Stopping or closing turns the timer off, then stops and waits for
' the scan before re-enabling the controls.
Option Strict On
Option Explicit On 


Imports Trace=System.Diagnostics.Trace
Imports System.Drawing.Imaging

Public Class MainWnd

    ''' <summary>
    ''' Devices are added to ComboDisks in this same order after its placeholder entry, so combo
    ''' index N corresponds to DiskList(N - 1).
    ''' </summary>
    Private DiskList As New List(Of DataStream.BlockDevice)
    ''' <summary>
    ''' Filled by TryOpen(True, ...) when the selected device is opened for exclusive use in
    ''' BtnStart_Click.
    ''' </summary>
    Private SelectedDiskVolList As List(Of IntPtr) = Nothing

    ' ----------------------------------------------------------------------------------------------------

    Private Sub MainWnd_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Each argument is lowercased before comparison; the first match sets
        ' SurfaceScanner._writeTestPattern and ends the search.
        For Each p As String In System.Environment.GetCommandLineArgs()

            Dim param As String = p.ToLower()

            If param = "" Then
                SurfaceScanner._writeTestPattern = True
                Exit For
            End If
        Next

        Me.Text = "Galsavio+ Format Tool " + CStr(VersionInfo.GetBuildOffset()) + " by calnomex"

        DiskList = New List(Of DataStream.BlockDevice)
        Dim diskHandle As List(Of IntPtr) = Nothing
        ' PopulateDrives fills EntryCatalog.Entries, and every entry is cast to BlockDevice, so an
        ' entry of any other type would make CType throw here.
        EntryCatalog.PopulateDrives(False)

        For Each volInfo As DataStream.DataSource In EntryCatalog.Entries
            DiskList.Add(CType(volInfo, DataStream.BlockDevice))
        Next

        ComboDisks.Items.Clear()
        ' Index 0 is a placeholder meaning nothing is selected, which shifts every device entry up
        ' by one.
        ComboDisks.Items.Add("")


        For Each disk As DataStream.BlockDevice In DiskList

            Dim nameDisk As String = disk.Name()

            ' A device that fails to open stays in the list with a suffix instead of being
            ' dropped, so combo indexes still line up with DiskList.
            If disk.TryOpen(False, diskHandle) Then
                disk.SetLocalVariables(diskHandle)
            Else
                nameDisk = nameDisk & " (not ready or not a disk)"
            End If

            ComboDisks.Items.Add(nameDisk)

        Next

        ComboDisks.SelectedIndex = 0

        ' Each item is measured with the combo's font on a throwaway bitmap, and the widest gets
        ' 50 px of margin; for example, a widest item of 230 px gives a combo width of 280.
        Dim bmp As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bmp)
        Dim maxlen As Integer = 0
        For Each ct As String In ComboDisks.Items
            Dim r As SizeF = g.MeasureString(ct, ComboDisks.Font, 10000)
            Dim len As Integer = CInt(r.Width)
            maxlen = Math.Max(maxlen, len)
        Next
        ComboDisks.Width = maxlen + 50
        g.Dispose()
        bmp.Dispose()

        ' The splash screen is hidden on this timer's first tick.
        SplashTimer.Enabled() = True

    End Sub

    Private Sub ComboDisks_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboDisks.SelectedIndexChanged
        ' Index 0 is the placeholder, so Start is enabled only when a real device is chosen.
        BtnStart.Enabled() = (ComboDisks.SelectedIndex > 0)

        If ComboDisks.SelectedIndex > 0 Then
            LabelStatus.Text = "Please click on button to start formatting"
        Else
            LabelStatus.Text = "Please select "
        End If
    End Sub

    ''' <summary>
    ''' Requires SurfaceScanner._device to be set. Fills WarningForm with that device's names and
    ''' size and with each lettered volume that has an extent on it, then returns whether the user
    ''' pressed OK.
    ''' </summary>
    Private Function AskUserAboutLockAndVolume() As Boolean

        Dim f As WarningForm = My.Forms.WarningForm
        f.GetListViewParams.Items.Clear()
        f.GetListViewVolumes.Items.Clear()

        Dim lvItem As ListViewItem

        lvItem = New ListViewItem()
        lvItem.Text = "System Disk"
        lvItem.SubItems.Add(SurfaceScanner._device.Name())
        f.GetListViewParams.Items.Add(lvItem)
        

        ' Si certains lecteurs peuvent être au même endroit physique
        ' ...voilà leurs noms
        If (SurfaceScanner._device.AnotherNameOfTheSystemDisk() <> String.Empty) Then
            lvItem = New ListViewItem()
            lvItem.Text = "System Disk (but...)"
            lvItem.SubItems.Add(SurfaceScanner._device.AnotherNameOfTheSystemDisk())
            f.GetListViewParams.Items.Add(lvItem)
        End If

        ' Le disque physique utilisé
        lvItem = New ListViewItem()
        lvItem.Text = "Selected Disk"
        lvItem.SubItems.Add(InteropUtilities.FormatFileSize(SurfaceScanner._device.TotalSize()))
        f.GetListViewParams.Items.Add(lvItem)

        If SurfaceScanner._device.AnotherNameOfTheSameDisk() <> String.Empty Then
            lvItem = New ListViewItem()
            lvItem.Text = "Selected Disk (but, another name...)"
            lvItem.SubItems.Add(SurfaceScanner._device.AnotherNameOfTheSameDisk())
            f.GetListViewParams.Items.Add(lvItem)
        End If

        ' Ensuite, tous les volumes
        For driveCode As Integer = 67 To 90

            ' Codes 67 to 90 give the letters C through Z, so A and B are never probed.
            Dim letter As String = CStr(Chr(driveCode))

            ' An exception for any letter skips that letter and moves on to the next.
            Try
                Using VolInfo As New DataStream.DiskDrive(letter)

                    Dim targetDisk As DataStream.BlockDevice = VolInfo.getDisk()

                    Trace.Assert(Not targetDisk Is Nothing)
                    Dim diskExtents As New List(Of LayoutParser.LeafSpan)
                    ' A volume can have several extents, and it gets one row for each extent that
                    ' lies on the selected device.
                    VolInfo.getDisk().getExtents(diskExtents)

                    For Each anExtent As LayoutParser.LeafSpan In diskExtents

                        If SurfaceScanner._device.IsSameDisk(anExtent._inner) Then

                            lvItem = New ListViewItem()
                            lvItem.Text = VolInfo.Name()
                            lvItem.SubItems.Add(InteropUtilities.FormatFileSize(VolInfo.TotalSize()))
                            lvItem.SubItems.Add(VolInfo.VolumeScheme)
                            f.GetListViewVolumes.Items.Add(lvItem)

                        End If

                    Next
                End Using

            Catch e As Exception
            End Try

        Next

        ' Any result other than OK makes BtnStart_Click return without opening or scanning.
        Return (My.Forms.WarningForm.ShowDialog() = Windows.Forms.DialogResult.OK)

    End Function

    Private Sub BtnStart_Click(sender As System.Object, e As System.EventArgs) Handles BtnStart.Click

        ' Subtracting 1 undoes the placeholder offset; for example, combo index 2 selects
        ' DiskList(1).
        SurfaceScanner._device = DiskList(ComboDisks.SelectedIndex - 1)


        If Not AskUserAboutLockAndVolume() Then
            Exit Sub
        End If

        ' Opening with True asks for exclusive access; if that fails, the user may still go on
        ' without it.
        If (Not SurfaceScanner._device.TryOpen(True, SelectedDiskVolList)) Then
            Dim ans As DialogResult =
                MessageBox.Show(Me,
                                "Cannot get exclusive access to drive.  Continue anyway ?",
                                "Access Denied",
                                MessageBoxButtons.YesNo,
                                MessageBoxIcon.Question)
            If ans = Windows.Forms.DialogResult.No Then
                Return
            End If
        End If

        ' These controls stay locked until BtnStop_Click or a finished scan restores them. The
        ' timer is enabled only after StartScan, so its first tick follows a started scan.
        BtnStart.Enabled() = False
        BtnStop.Enabled() = True
        ComboDisks.Enabled() = False

        SurfaceScanner.StartScan()
        ProgressTimer.Enabled() = True
    End Sub

    ''' <summary>
    ''' Keeps a 32bpp bitmap the same size as DiskMap. When both dimensions are positive and differ
    ''' from the image's, the old image is disposed and replaced.
    ''' </summary>
    Private Sub MakeSureWeHaveAnImage()
        ' 32bpp: Mono's PictureBox draws nothing for a 24bpp image as large as the box.
        If (Me.DiskMap.Image Is Nothing) Then
            Me.DiskMap.Image = New Bitmap(DiskMap.Width, DiskMap.Height, Imaging.PixelFormat.Format32bppRgb)
        End If
        If (DiskMap.Width > 0 AndAlso DiskMap.Height > 0 AndAlso
            (Not Me.DiskMap.Image.Width = DiskMap.Width Or Not Me.DiskMap.Image.Height = DiskMap.Height)) Then
            Me.DiskMap.Image.Dispose()
            Me.DiskMap.Image = New Bitmap(DiskMap.Width, DiskMap.Height, Imaging.PixelFormat.Format32bppRgb)
        End If
    End Sub

    ''' <summary>
    ''' Builds one texture brush per CellState value, tiles DiskMap with squares of the first
    ''' image's height, and colours each tile by the highest state among the cells it covers.
    ''' </summary>
    Private Sub Render()

        MakeSureWeHaveAnImage()

        Dim NbBrushes As Integer = [Enum].GetValues(GetType(SurfaceScanner.CellState)).Length
        ' CellState values index the brush images, so there must be at least as many images as
        ' states, and each must be square with the first image's height, as asserted below.
        Dim BrushSize As Integer = BrushImageList.Images(0).Height

        Dim TextureBrushes(NbBrushes - 1) As TextureBrush

        For II As Integer = 0 To UBound(TextureBrushes)
            TextureBrushes(II) = New TextureBrush(BrushImageList.Images(II))

            System.Diagnostics.Trace.Assert(TextureBrushes(II).Image.Height = BrushSize)
            System.Diagnostics.Trace.Assert(TextureBrushes(II).Image.Width = BrushSize)
        Next

        ' Integer division drops partial tiles; for example, a 250x130 box with 16 px brushes
        ' gives 15 columns by 8 rows, or 120 tiles.
        Dim nbLignes As Integer = Me.DiskMap.Height \ BrushSize
        Dim nbColones As Integer = Me.DiskMap.Width \ BrushSize

        Dim tailleDuDisque As Integer = nbLignes * nbColones

        Dim CurrentBitmap As Bitmap = CType(DiskMap.Image, Bitmap)
        Dim Graph As Graphics = Graphics.FromImage(CurrentBitmap)

        ' Fully opaque light gray that shows in the strips left over from partial tiles.
        Dim semitransparent As Color = Color.FromArgb(&HFFF0F0F0)

        Graph.Clear(semitransparent)
        For Col As Integer = 0 To nbColones - 1
            For Lig As Integer = 0 To nbLignes - 1

                Dim CurX As Integer = Col * BrushSize
                Dim CurY As Integer = Lig * BrushSize

                ' Tiles are numbered row by row, left to right.
                Dim cel As Integer = Col + Lig * nbColones

                ' Pour qu'une cellule reste visible
                ' le calcul valeur réelle (20.5) est ensuite arrondi vers le bas
                Dim idx As Integer = CInt(Math.Floor((cel / tailleDuDisque) * SurfaceScanner._cells.Length))
                ' A tile covers cells floor(cel/tiles*N) through floor((cel+1)/tiles*N) inclusive,
                ' so neighbouring tiles share their boundary cell. For example, with 120 tiles and
                ' 1000 cells, tile 3 covers cells 25 to 33. The last tile's upper bound would be
                ' N, so it is clamped to the last cell.
                Dim idxBis As Integer = CInt(Math.Floor(((cel + 1) / tailleDuDisque) * SurfaceScanner._cells.Length))
                idx = Math.Max(idx, 0)
                idxBis = Math.Min(UBound(SurfaceScanner._cells), idxBis)

                ' Je cherche la plus grosse couleur
                ' car je préfère le rouge au blanc

                Dim Val As SurfaceScanner.CellState = SurfaceScanner.CellState.Unknown

                ' The largest byte value wins, so the CellState numbering sets which state shows;
                ' brush images must be in the same order as the enum values.
                For idxGlobal As Integer = idx To idxBis
                    Val = CType(Math.Max(CByte(Val), CByte(SurfaceScanner._cells(idxGlobal))), SurfaceScanner.CellState)
                Next

                Graph.FillRectangle(TextureBrushes(CByte(Val)), CurX, CurY, BrushSize, BrushSize)
            Next
        Next

        Graph.Dispose()
        For Each brush As TextureBrush In TextureBrushes
            brush.Dispose()
        Next

        DiskMap.Image = CurrentBitmap
    End Sub

    Private Sub ProgressTimer_Tick(sender As Object, e As System.EventArgs) Handles ProgressTimer.Tick

        Render()

        ' The progress text is read while holding the InteropUtilities.SharedState lock.
        SyncLock InteropUtilities.SharedState

            LabelStatus.Text = SurfaceScanner._progressText
        End SyncLock
        ' The timer is turned off before WaitForScan and the modal message, so no further ticks
        ' render while the dialog is open.
        If SurfaceScanner.IsScanFinished() Then

            ProgressTimer.Enabled() = False
            SurfaceScanner.WaitForScan()
            BtnStart.Enabled() = (ComboDisks.SelectedIndex > 0)
            BtnStop.Enabled() = False
            ComboDisks.Enabled() = True

            MessageBox.Show(Me, "Great success !", "Yeah !", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If
    End Sub

    Private Sub MainWnd_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        ' MakeSureWeHaveAnImage inside Render resizes the bitmap to the new box before redrawing.
        Render()
    End Sub

    Private Sub MainWnd_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' BtnStop is enabled only while a scan runs, so closing mid-scan stops it, waits for it
        ' and shows the abort message.
        If BtnStop.Enabled() Then
            BtnStop_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub BtnStop_Click(sender As System.Object, e As System.EventArgs) Handles BtnStop.Click

        ' Order matters: ticks stop first, StopScan signals, and WaitForScan blocks until the scan
        ' ends, and only then are the controls re-enabled.
        ProgressTimer.Enabled() = False
        SurfaceScanner.StopScan()
        SurfaceScanner.WaitForScan()

        BtnStop.Enabled() = False
        BtnStart.Enabled() = (ComboDisks.SelectedIndex > 0)
        ComboDisks.Enabled() = True

        MessageBox.Show(Me, _
            "Format aborted. Good luck...", _
            "Cancel", _
            MessageBoxButtons.OK, _
            MessageBoxIcon.Information)

    End Sub

    Private Sub SplashTimer_Tick(sender As Object, e As System.EventArgs) Handles SplashTimer.Tick
        ' Turned off on its first tick, so the splash screen is hidden exactly once.
        SplashTimer.Enabled = False
        My.Forms.SplashScreen.Hide()
    End Sub

    Private Sub BtnHelp_Click(sender As Object, e As EventArgs) Handles BtnHelp.Click
        ' Opens a help web page through InteropUtilities.OpenLink, with this form passed as owner.
        InteropUtilities.OpenLink(Me, "http://www.galsavio.example/blog/formatting-your-dreamspark-card/?utm_source=Software&utm_medium=banner&utm_campaign=formatvta")
    End Sub
End Class
