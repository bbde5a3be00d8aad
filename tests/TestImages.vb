''' <summary>
''' Image files written for one test, and the settings pointed at them.
''' </summary>
Friend NotInheritable Class TestImages
    Implements IDisposable

    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "llf-" & Guid.NewGuid().ToString("N"))

    Sub New()
        Directory.CreateDirectory(Folder)
        LowLevelFormat.My.MySettings.Default("DevicePath") = Path.Combine(Folder, "disk{0}.img")
        LowLevelFormat.My.MySettings.Default("VolumePath") = Path.Combine(Folder, "{0}.img")
        If InteropUtilities.SharedState Is Nothing Then InteropUtilities.SharedState = New Object
        EntryCatalog.Entries.Clear()
        MemoryCache.Clear()
    End Sub

    ''' <summary>
    ''' Writes a file of the given number of blocks, each byte set to fill.
    ''' </summary>
    Friend Function Write(ByVal name As String, ByVal blocks As Integer, Optional ByVal fill As Byte = 0) As String
        Dim file As String = Path.Combine(Folder, name)
        Dim data(blocks * 512 - 1) As Byte
        If fill <> 0 Then
            For i As Integer = 0 To data.Length - 1
                data(i) = fill
            Next
        End If
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    ''' <summary>
    ''' Puts bytes into a file at a byte offset.
    ''' </summary>
    Friend Sub Poke(ByVal name As String, ByVal offset As Long, ByVal bytes() As Byte)
        Using stream As New FileStream(Path.Combine(Folder, name), FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            stream.Position = offset
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' An MBR disk of the given blocks with signature 0x12345678 and the given primary entries,
    ''' each (type, start, length).
    ''' </summary>
    Friend Sub WriteMbrDisk(ByVal name As String, ByVal blocks As Integer, ByVal ParamArray entries()() As Long)
        Write(name, blocks)
        Poke(name, 440, BitConverter.GetBytes(&H12345678UI))
        Poke(name, 510, {&H55, &HAA})
        For i As Integer = 0 To entries.Length - 1
            Poke(name, 446 + i * 16 + 4, {CByte(entries(i)(0))})
            Poke(name, 446 + i * 16 + 8, BitConverter.GetBytes(CUInt(entries(i)(1))))
            Poke(name, 446 + i * 16 + 12, BitConverter.GetBytes(CUInt(entries(i)(2))))
        Next
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        EntryCatalog.Entries.Clear()
        MemoryCache.Clear()
        DataStream.Close()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
