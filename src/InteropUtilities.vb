' Converts between byte buffers and marshaled structures, decodes text from raw bytes, swaps byte
' order, formats sizes, durations and ages, cleans paths and file names, and drives a few Windows
' Forms effects, alongside small set and list classes. The structure helpers share one pinned
' scratch buffer guarded by bufferLock, and the hash and zero-comparison helpers likewise
' serialize on their own shared objects. RunSelfTests also fills invalidChars, so it must run
' before SanitizeFileName can replace more than control characters. The cursor is loaded once and
' cached, and forms registered for fading are tracked until they are disposed.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module InteropUtilities

    ''' <summary>
    ''' EndianConverter swaps values only for LittleEndian; None and any other value pass values
    ''' through unchanged.
    ''' </summary>
    Friend Enum ByteOrder
        None = 0
        LittleEndian = 1
    End Enum

    Friend SharedState As Object
    Friend Initialized As Boolean

    ''' <summary>
    ''' DateTime of Unspecified kind, so FromUnixSeconds returns Unspecified times rather than UTC.
    ''' </summary>
    Private unixEpoch As DateTime = New DateTime(1970, 1, 1)
    ''' <summary>
    ''' Empty until RunSelfTests adds the platform's invalid file-name and path characters.
    ''' </summary>
    Private invalidChars As New LookupSet(Of Char)

    <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile", CharSet:=CharSet.Unicode)>
    Private Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Copies length bytes from source at offset into a reused pinned buffer, then marshals them
    ''' onto target; the Object overload of PtrToStructure fills an existing object, so target must
    ''' be a class instance with a defined layout.
    ''' </summary>
    Friend Sub FillStructureFromBytes(ByVal source() As Byte, ByVal offset As UInt32, ByVal length As UInt32, ByVal target As Object)

        ' Zero length or a range past the end of source returns without touching target.
        If length = 0UI Then Return
        ' The sum is taken in UInt64 so offset plus length cannot wrap around in UInt32.
        Dim endPosition As UInt64 = CULng(offset) + length
        If endPosition > CULng(source.Length) Then
            Return
        End If
        SyncLock bufferLock
            ' The buffer grows to twice the request and is reused for smaller ones; for example a
            ' first call with length 40 allocates 80 bytes, and a later call with 50 needs no
            ' reallocation.
            If length > bufferSize Then
                ' The old handle is released before the array is replaced so the previous buffer
                ' is no longer pinned.
                If pinnedHandle.IsAllocated Then pinnedHandle.Free()
                bufferSize = CInt(2 * length)
                ReDim pinnedBuffer(bufferSize - 1)
                pinnedHandle = GCHandle.Alloc(pinnedBuffer, GCHandleType.Pinned)
            End If
            ' Only length bytes are refreshed; bytes beyond them keep data from earlier, larger
            ' calls.
            Array.Copy(source, offset, pinnedBuffer, 0, length)
            Marshal.PtrToStructure(pinnedHandle.AddrOfPinnedObject, target)
        End SyncLock

    End Sub

    Private bufferSize As Integer
    Private pinnedBuffer() As Byte
    Private pinnedHandle As GCHandle
    Private bufferLock As New Object

    ''' <summary>
    ''' Marshals a structure into the start of target through a temporary unmanaged block; target
    ''' must be at least the marshaled size, and bytes past that size are left as they were.
    ''' </summary>
    Friend Sub CopyStructureToBytes(ByVal [structure] As Object, ByVal target() As Byte)

        Trace.Assert(target.Length >= Marshal.SizeOf([structure]))
        Dim memory As IntPtr
        memory = Marshal.AllocHGlobal(Marshal.SizeOf([structure]))
        ' False because the block was just allocated and holds no earlier structure whose contents
        ' would need releasing.
        Marshal.StructureToPtr([structure], memory, False)
        Marshal.Copy(memory, target, 0, Marshal.SizeOf([structure]))
        Marshal.FreeHGlobal(memory)

    End Sub

    ''' <summary>
    ''' Same marshaling path as CopyStructureToBytes, but the result is a new array of exactly the
    ''' marshaled size.
    ''' </summary>
    Friend Function StructureToByteArray(ByVal [structure] As Object) As Byte()

        Dim result(Marshal.SizeOf([structure]) - 1) As Byte
        Dim memory As IntPtr
        memory = Marshal.AllocHGlobal(Marshal.SizeOf([structure]))
        Marshal.StructureToPtr([structure], memory, False)
        Marshal.Copy(memory, result, 0, Marshal.SizeOf([structure]))
        Marshal.FreeHGlobal(memory)
        Return result

    End Function

    ''' <summary>
    ''' Clears buffer, then writes the items back to back from offset 0 and stops at the first item
    ''' that is Nothing, so items after a gap are ignored; buffer must hold the combined size or
    ''' Array.Copy throws.
    ''' </summary>
    Friend Sub PackStructures(ByVal buffer() As Byte, ByVal item1 As Object, ByVal item2 As Object, ByVal item3 As Object, ByVal item4 As Object, ByVal item5 As Object, ByVal item6 As Object, ByVal item7 As Object, ByVal item8 As Object)

        Array.Clear(buffer, 0, buffer.Length)
        Dim offset As Integer = 0
        Dim bytes() As Byte
        ' item1 is always written; unlike the others, it is not tested for Nothing first.
        bytes = StructureToByteArray(item1)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item2 Is Nothing Then Return
        bytes = StructureToByteArray(item2)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item3 Is Nothing Then Return
        bytes = StructureToByteArray(item3)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item4 Is Nothing Then Return
        bytes = StructureToByteArray(item4)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item5 Is Nothing Then Return
        bytes = StructureToByteArray(item5)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item6 Is Nothing Then Return
        bytes = StructureToByteArray(item6)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item7 Is Nothing Then Return
        bytes = StructureToByteArray(item7)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length
        If item8 Is Nothing Then Return
        bytes = StructureToByteArray(item8)
        Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        offset += bytes.Length

    End Sub

    ''' <summary>
    ''' Reads one structure's worth of bytes with a single Read call and fills target even when
    ''' fewer bytes arrived, in which case the missing tail is zero.
    ''' </summary>
    Friend Function ReadStructureFromStream(ByVal stream As System.IO.Stream, ByVal target As Object) As Boolean

        Dim size As Integer = Marshal.SizeOf(target)
        Dim data(size - 1) As Byte
        Dim count As Integer = stream.Read(data, 0, size)
        FillStructureFromBytes(data, 0, CUInt(size), target)

        ' True only for a complete read; callers must check this to know whether target holds
        ' stream data or zero padding.
        Return count = size

    End Function

    ''' <summary>
    ''' Maps each byte from index onward to the character with the same code (0 to 255) until
    ''' reading past the array end raises the exception that ends the loop; zero bytes do not stop
    ''' it.
    ''' </summary>
    Friend Function BytesToStringFromIndex(ByVal data() As Byte, ByVal index As Integer) As String

        Dim result As String = String.Empty
        Try
            While True
                result &= ChrW(data(index))
                index += 1
            End While
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Same byte-to-character mapping over count bytes; if the range runs past the array, the
    ''' characters read so far are returned.
    ''' </summary>
    Friend Function BytesToStringRange(ByVal data() As Byte, ByVal startIndex As Integer, ByVal count As Integer) As String

        Dim result As String = String.Empty
        Try
            Dim first As Integer = startIndex
            For position As Integer = first To startIndex + count - 1
                result &= ChrW(data(position))
            Next
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' count is a number of characters, each read from two bytes at startIndex plus twice its
    ''' position in the machine's byte order; a read past the end keeps the characters decoded so
    ''' far.
    ''' </summary>
    Friend Function Utf16BytesToString(ByVal data() As Byte, ByVal startIndex As Integer, ByVal count As Integer) As String

        Dim result As String = String.Empty
        Try
            Dim first As Integer = 0
            For position As Integer = first To count - 1
                result &= ChrW(BitConverter.ToUInt16(data, startIndex + position * 2))
            Next
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Like Utf16BytesToString, but each two-byte unit is swapped first, so bytes 0x00 0x41 give
    ''' "A".
    ''' </summary>
    Friend Function BigEndianUtf16ToString(ByVal data() As Byte, ByVal startIndex As Integer, ByVal count As Integer) As String

        Dim result As String = String.Empty
        Try
            Dim first As Integer = 0
            For position As Integer = first To count - 1
                result &= ChrW(SwapUInt16Endian(BitConverter.ToUInt16(data, startIndex + position * 2)))
            Next
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Converts count bytes from sourceEncoding to UTF-16 little-endian and rebuilds the string two
    ''' bytes at a time; any failure, including count 0, which leaves nothing to read, returns an
    ''' empty string.
    ''' </summary>
    Friend Function DecodeBytes(ByRef data() As Byte, ByVal startIndex As Integer, ByVal count As Integer, ByVal sourceEncoding As Encoding) As String

        Try
            Dim slice(count - 1) As Byte
            Array.Copy(data, startIndex, slice, 0, count)
            Dim unicodeBytes() As Byte = Encoding.Convert(sourceEncoding, Encoding.Unicode, slice)
            Dim builder As New StringBuilder(15)
            Dim charIndex As Integer
            ' The upper bound is UBound \ 2, so 4 converted bytes (UBound 3) give indexes 0 and 1,
            ' that is two characters.
            For charIndex = 0 To UBound(unicodeBytes) \ 2
                builder.Append(BitConverter.ToChar(unicodeBytes, charIndex * 2))
            Next
            Return builder.ToString
        Catch
            Return String.Empty
        End Try

    End Function

    Friend Function FromUnixSeconds(ByVal seconds As Integer) As Date

        Return unixEpoch.AddSeconds(seconds)

    End Function

    ''' <summary>
    ''' ToFileTimeUtc treats Local and Unspecified values as local time and FromFileTime converts
    ''' back to local time, so the result always has Local kind, and a Utc input comes back shifted
    ''' to local time.
    ''' </summary>
    Friend Function ToFileTimeRoundTrip(ByVal value As Date) As Date

        Return DateTime.FromFileTime(value.ToFileTimeUtc())

    End Function

    ''' <summary>
    ''' Example: 65 becomes 97 after the Or and passes, 91 becomes 123 and fails, and 96 stays 96
    ''' and fails, so only A to Z and a to z pass.
    ''' </summary>
    Friend Function IsAsciiLetter(ByVal value As Byte) As Boolean

        If value < 65 Then Return False 'A
        If value > 122 Then Return False 'z
        value = CByte(value Or 32) 'Convert to lower case
        If value < 97 Then Return False 'a
        If value > 122 Then Return False 'z
        Return True

    End Function

    ''' <summary>
    ''' An empty path becomes a lone backslash; otherwise at most one backslash is added.
    ''' </summary>
    Friend Function EnsureTrailingBackslash(ByVal path As String) As String

        If path = String.Empty Then
            Return "\"
        End If
        If Right(path, 1) = "\" Then
            Return path
        Else
            Return path & "\"
        End If

    End Function

    ''' <summary>
    ''' Removes a single trailing backslash only, so "a\\" becomes "a\".
    ''' </summary>
    Friend Function TrimTrailingBackslash(ByVal path As String) As String

        If path = String.Empty Then Return String.Empty
        If Right(path, 1) = "\" Then
            Return Left(path, path.Length - 1)
        Else
            Return path
        End If

    End Function

    ''' <summary>
    ''' Replaces control characters and every member of invalidChars with an underscore, then trims
    ''' spaces and trailing backslashes; for example " a:b " becomes "a_b" once RunSelfTests has
    ''' filled the set.
    ''' </summary>
    Friend Function SanitizeFileName(ByVal name As String) As String

        Dim builder As New StringBuilder(name.Length + 10)
        Dim index As Integer, current As Char
        For index = 0 To name.Length - 1
            current = name(index)
            If current < " "c Then
                builder.Append("_"c)
            ElseIf invalidChars.Contains(current) Then
                builder.Append("_"c)
            Else
                builder.Append(current)
            End If
        Next
        Dim result As String = builder.ToString.Trim
        Do While result.EndsWith("\")
            result = Left(result, result.Length - 1)
        Loop
        Return result.Trim

    End Function

    Friend Function GetExecutableDirectory() As String

        Dim executable As New System.IO.FileInfo(System.Windows.Forms.Application.ExecutablePath)
        Return executable.DirectoryName

    End Function

    Friend Function FormatDate(ByVal value As Date) As String

        ' Time of day only, 24-hour clock with no leading zero on the hour, for example 9:05:03.
        Return value.ToString("H:mm:ss")

    End Function

    ''' <summary>
    ''' Picks the largest fitting unit: 1200 days gives 1200 \ 365 = "3 years", 400 days gives
    ''' floor(400 / 30) = "13 months", 30 days gives "4 weeks", and 2 days gives "2 day".
    ''' </summary>
    Friend Function FormatTimeSpanAgo(ByVal age As TimeSpan) As String

        If age.TotalDays > 365 * 3 Then
            ' CLng rounds TotalDays to the nearest whole day before the integer division.
            Return CLng(age.TotalDays) \ 365 & " years"
        ElseIf age.TotalDays > 60 Then
            Dim months As Integer = CInt(Math.Floor(age.TotalDays / 30))
            Return months.ToString & " months"
        ElseIf age.TotalDays > 20 Then
            Dim weeks As Integer = CInt(Math.Floor(age.TotalDays / 7))
            Return weeks.ToString & " weeks"
        ElseIf age.TotalDays > 3 Then
            Dim days As Integer = CInt(Math.Floor(age.TotalDays))
            Return days.ToString & " days"
        ElseIf age.TotalDays >= 1 Then
            Return CInt(Math.Floor(age.TotalDays)).ToString & " day"
        ElseIf age.TotalHours > 1 Then
            Return age.TotalHours.ToString("0.0") & " hours"
        Else
            Return age.TotalMinutes.ToString("0.0") & " minutes"
        End If

    End Function

    ''' <summary>
    ''' Under a minute always reads "~0 minutes"; 5400 seconds gives 90 minutes, which splits into
    ''' "~1 hour 30.0 minutes".
    ''' </summary>
    Friend Function FormatMinutesSeconds(ByVal seconds As Double) As String

        If seconds < 60 Then
            Return "~0 minutes"
        Else
            Dim minutes As Double = seconds / 60
            If minutes < 60 Then
                Return String.Format("~{0:f1} minutes", minutes)
            Else
                Dim hours As Double = Math.Floor(minutes / 60)
                minutes = minutes Mod 60
                Return String.Format("~{0:f0} hour {1:f1} minutes", hours, minutes)
            End If
        End If

    End Function

    ''' <summary>
    ''' Like FormatTimeSpanAgo but coarser: anything over 365 days is "over a year", and anything of
    ''' 3 days or less, even a few minutes, reads "over a day".
    ''' </summary>
    Friend Function FormatRelativeAge(ByVal age As TimeSpan) As String

        Dim result As String = String.Empty
        If age.TotalDays > 365 Then
            Return "over a year"
        ElseIf age.TotalDays > 60 Then
            Dim months As Integer = CInt(Math.Floor(age.TotalDays / 30))
            Return months.ToString & " months"
        ElseIf age.TotalDays > 20 Then
            Dim weeks As Integer = CInt(Math.Floor(age.TotalDays / 7))
            Return weeks.ToString & " weeks"
        ElseIf age.TotalDays > 3 Then
            Return CInt(Math.Floor(age.TotalDays)).ToString & " days"
        Else
            Return "over a day"
        End If

    End Function

    ''' <summary>
    ''' Runs Application.DoEvents at most once every 100 ms, so it can be called inside tight loops;
    ''' lastPump starts at its default minimum value, so the first call always pumps.
    ''' </summary>
    Friend Sub PumpMessagesThrottled()

        sinceLastPump = Now.Subtract(lastPump)
        If sinceLastPump.TotalMilliseconds < 100 Then Return
        Application.DoEvents()
        lastPump = Now

    End Sub

    Private sinceLastPump As TimeSpan
    Private lastPump As DateTime

    ''' <summary>
    ''' The first result, either the loaded cursor or the default fallback, is cached, so a missing
    ''' cursor file is tried only once.
    ''' </summary>
    Friend Function LoadAppCursor() As Cursor

        If appCursor IsNot Nothing Then Return appCursor

        Dim result As Cursor = Nothing
        Try
            Dim handle As IntPtr = LoadCursorFromFile(GetExecutableDirectory() & "\Low-level format.cur")
            Dim zero As IntPtr = IntPtr.Zero
            If Not zero.Equals(handle) Then
                result = New Cursor(handle)
            Else
                ' Thrown inside the Try so that a zero handle takes the same logging and fallback
                ' path as any other failure.
                Throw New ApplicationException("Cursor file not found")
            End If
        Catch ex As Exception
            ErrorReporter.LogException(ex)
            result = Cursors.Default
        End Try
        appCursor = result
        Return result

    End Function

    Private appCursor As Cursor

    ''' <summary>
    ''' Matches the FormClosed signature so the fade can be attached as that event's handler.
    ''' </summary>
    Friend Sub OnFormClosedFade(sender As Object, e As FormClosedEventArgs)

        FadeOutForm(sender, Nothing)

    End Sub

    ''' <summary>
    ''' Blocks the calling thread while the opacity steps from 0.90 down to 0.10 in 0.05 steps with
    ''' a 20 ms pause between them, 17 steps or about a third of a second.
    ''' </summary>
    Friend Sub FadeOutForm(sender As Object, e As EventArgs)

        CType(sender, Form).Opacity = 0.99
        Dim percent As Integer = 90
        Do
            CType(sender, Form).Opacity = percent / 100.0
            CType(sender, Form).Refresh()
            System.Threading.Thread.Sleep(20)
            percent += -5
        Loop While percent >= 10

    End Sub

    ''' <summary>
    ''' Steps the opacity up from 0.10 to 0.90 in the same 17 steps and then sets it to fully
    ''' opaque.
    ''' </summary>
    Friend Sub FadeInForm(sender As Object, e As EventArgs)

        Dim percent As Integer = 10
        Do
            CType(sender, Form).Opacity = percent / 100.0
            CType(sender, Form).Refresh()
            System.Threading.Thread.Sleep(20)
            percent += 5
        Loop While percent <= 90

        CType(sender, Form).Opacity = 1

    End Sub

    Private fadingForms As New LookupSet(Of Form)

    ''' <summary>
    ''' The set check keeps a form from receiving duplicate fade handlers when it is registered
    ''' again.
    ''' </summary>
    Friend Sub RegisterFadingForm(ByVal form As Form)

        If fadingForms.Contains(form) Then Return

        AddHandler form.FormClosed, AddressOf OnFormClosedFade
        AddHandler form.Shown, AddressOf FadeInForm

        ' A form not yet shown starts at 0.1 opacity so it does not flash fully opaque before the
        ' Shown fade begins.
        If form.Visible = False Then
            form.Opacity = 0.1
        End If

        fadingForms.Add(form)
        ' Dropping the form on Disposed keeps the set from holding closed forms forever.
        AddHandler form.Disposed, Sub() fadingForms.Remove(form)

    End Sub

    ''' <summary>
    ''' Reverses the four bytes, so 0x01020304 becomes 0x04030201.
    ''' </summary>
    Friend Function SwapInt32Endian(ByVal value As Integer) As Integer

        Dim original() As Byte = BitConverter.GetBytes(value)
        Dim swapped(3) As Byte
        swapped(0) = original(3)
        swapped(1) = original(2)
        swapped(2) = original(1)
        swapped(3) = original(0)
        Return BitConverter.ToInt32(swapped, 0)

    End Function

    Friend Function SwapUInt64Endian(ByVal value As ULong) As ULong

        Dim original() As Byte = BitConverter.GetBytes(value)
        Dim swapped(7) As Byte
        swapped(0) = original(7)
        swapped(1) = original(6)
        swapped(2) = original(5)
        swapped(3) = original(4)
        swapped(4) = original(3)
        swapped(5) = original(2)
        swapped(6) = original(1)
        swapped(7) = original(0)
        Return BitConverter.ToUInt64(swapped, 0)

    End Function

    Friend Function SwapInt64Endian(ByVal value As Long) As Long

        Dim original() As Byte = BitConverter.GetBytes(value)
        Dim swapped(7) As Byte
        swapped(0) = original(7)
        swapped(1) = original(6)
        swapped(2) = original(5)
        swapped(3) = original(4)
        swapped(4) = original(3)
        swapped(5) = original(2)
        swapped(6) = original(1)
        swapped(7) = original(0)
        Return BitConverter.ToInt64(swapped, 0)

    End Function

    ''' <summary>
    ''' Extracts the bytes arithmetically, since \ binds tighter than Mod, and rebuilds them in
    ''' reverse order in Double before converting back; 0x11223344 becomes 0x44332211.
    ''' </summary>
    Friend Function SwapUInt32Endian(ByVal value As UInteger) As UInteger

        Dim byte0 As Byte = CByte((value \ 1 Mod 256))
        Dim byte1 As Byte = CByte((value \ 256 Mod 256))
        Dim byte2 As Byte = CByte((value \ 65536 Mod 256))
        Dim byte3 As Byte = CByte((value \ 16777216 Mod 256))
        Return CUInt((byte0 * 16777216.0) + (byte1 * 65536.0) + (byte2 * 256.0) + (byte3 * 1.0))

    End Function

    Friend Function SwapUInt16Endian(ByVal value As UInt16) As UInt16

        Dim original() As Byte = BitConverter.GetBytes(value)
        Dim swapped(1) As Byte
        swapped(0) = original(1)
        swapped(1) = original(0)
        Return BitConverter.ToUInt16(swapped, 0)

    End Function

    Friend Function SwapInt16Endian(ByVal value As Short) As Short

        Dim original() As Byte = BitConverter.GetBytes(value)
        Dim swapped(1) As Byte
        swapped(0) = original(1)
        swapped(1) = original(0)
        Return BitConverter.ToInt16(swapped, 0)

    End Function

    ''' <summary>
    ''' SHA-256 of the UTF-32 bytes of text, of which the first 8 hash bytes are read as a UInt64 in
    ''' machine byte order; the lock keeps the shared hash object out of concurrent use.
    ''' </summary>
    Friend Function ComputeStringHash(ByVal text As String) As ULong

        SyncLock hasher
            Return BitConverter.ToUInt64(hasher.ComputeHash(utf32.GetBytes(text)), 0)
        End SyncLock

    End Function

    ''' <summary>
    ''' The thresholds are ten units of each size, so 5000 gives "5000 bytes" and 20480 gives "20
    ''' KiB".
    ''' </summary>
    Friend Function FormatFileSize(ByVal size As Double) As String

        If size < 1024 * 10 Then
            Return size.ToString("0") & " bytes"
        ElseIf size < 1024 * 1024 * 10 Then
            Return (size / 1024).ToString("0.") & " KiB"
        ElseIf size < 1024 * 1024 * 1024 * 10.0R Then
            Return (size / 1024 / 1024).ToString("0.") & " MiB"
        Else
            Return (size / 1024 / 1024 / 1024).ToString("0.") & " GiB"
        End If

    End Function

    ''' <summary>
    ''' Compares data with zeroBuffer, which holds only zero bytes because it is only ever freshly
    ''' ReDimmed; an empty array counts as a match without the native call.
    ''' </summary>
    Friend Function BufferMatchesNative(ByVal data() As Byte) As Boolean

        SyncLock compareLock
            If data.Length = 0 Then Return True
            If data.Length + 32 > zeroBuffer.Length Then
                ' The buffer is kept 33 bytes longer than the largest input seen so far and never
                ' shrinks.
                ReDim zeroBuffer(data.Length + 32)
            End If
            Return NativeBuffers.memcmp(data, zeroBuffer, New UIntPtr(CULng(data.Length))) = 0
        End SyncLock

    End Function

    Private utf32 As New UTF32Encoding
    Private hasher As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.SHA256.Create()
    Private compareLock As New Object
    Private zeroBuffer() As Byte = New Byte() {}

    ''' <summary>
    ''' Logs the target and passes it to Process.Start; a failure is shown to the user in a warning
    ''' box owned by owner and is not rethrown.
    ''' </summary>
    Friend Sub OpenLink(ByVal owner As Control, ByVal target As String)

        ViewHelpers.WriteLog("opening " & target, Nothing)
        Try
            Process.Start(target)
        Catch ex As Exception
            Dim message As String = "Failed to open " & target
            MessageBox.Show(owner, message, ResourceStrings.GetString(-6208448), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Rounds to the nearest integer, so 1000 gives log2 of about 9.97 and returns 10; zero and
    ''' negative values make Math.Log return infinity or NaN, which CLng cannot convert.
    ''' </summary>
    Friend Function Log2Rounded(ByVal value As Long) As Long

        Return CLng(Math.Log(value, 2))

    End Function

    ''' <summary>
    ''' Besides asserting the behaviour of LookupSet, the backslash helpers and IsAsciiLetter, this
    ''' fills invalidChars; repeated calls add nothing new because LookupSet ignores duplicates.
    ''' </summary>
    Friend Sub RunSelfTests()

        Dim testSet As New LookupSet(Of Integer)()
        testSet.Add(1)
        Trace.Assert(testSet.Contains(1))
        Trace.Assert(testSet.Contains(1))
        Trace.Assert(testSet.Count = 1)
        testSet.Add(2)
        Trace.Assert(testSet.Count = 2)
        Trace.Assert(testSet.Contains(2))
        testSet.Remove(1)
        Trace.Assert(testSet.Count = 1)
        Trace.Assert(testSet.Contains(2))
        Trace.Assert(testSet.Contains(1) = False)
        Trace.Assert(EnsureTrailingBackslash("test") = "test\")
        Trace.Assert(TrimTrailingBackslash("test") = "test")
        Trace.Assert(TrimTrailingBackslash("test\") = "test")
        Dim chars() As Char
        chars = System.IO.Path.GetInvalidFileNameChars
        For Each fileChar As Char In chars
            invalidChars.Add(fileChar)
        Next
        chars = System.IO.Path.GetInvalidPathChars
        For Each pathChar As Char In chars
            If invalidChars.Contains(pathChar) Then Continue For
            invalidChars.Add(pathChar)
        Next
        Trace.Assert(invalidChars.Contains("\"c))
        Trace.Assert(invalidChars.Contains("*"c))
        Trace.Assert(invalidChars.Contains("?"c))
        Trace.Assert(invalidChars.Contains(":"c))
        Trace.Assert(invalidChars.Contains("/"c))
        Trace.Assert(invalidChars.Contains("<"c))
        Trace.Assert(invalidChars.Contains(">"c))
        Trace.Assert(invalidChars.Contains("|"c))
        Trace.Assert(Not IsAsciiLetter(64))
        Trace.Assert(IsAsciiLetter(65))
        Trace.Assert(IsAsciiLetter(90))
        Trace.Assert(Not IsAsciiLetter(91))
        Trace.Assert(Not IsAsciiLetter(96))
        Trace.Assert(IsAsciiLetter(97))
        Trace.Assert(IsAsciiLetter(122))
        Trace.Assert(Not IsAsciiLetter(123))

    End Sub

    ''' <summary>
    ''' Applies the module's swap helpers only when constructed with LittleEndian; for any other
    ''' order each method returns its input unchanged.
    ''' </summary>
    Friend NotInheritable Class EndianConverter

        Private sourceOrder As ByteOrder

        Sub New(ByVal order As ByteOrder)
            sourceOrder = order
        End Sub

        Friend Function ToInt32(ByVal value As Integer) As Integer
            If sourceOrder = ByteOrder.LittleEndian Then
                Return InteropUtilities.SwapInt32Endian(value)
            Else
                Return value
            End If
        End Function

        Friend Function ToInt64(ByVal value As Long) As Long
            If sourceOrder = ByteOrder.LittleEndian Then
                Return InteropUtilities.SwapInt64Endian(value)
            Else
                Return value
            End If
        End Function

        Friend Function ToUInt16(ByVal value As UInt16) As UInt16
            If sourceOrder = ByteOrder.LittleEndian Then
                Return InteropUtilities.SwapUInt16Endian(value)
            Else
                Return value
            End If
        End Function

        Friend Function ToUInt32(ByVal value As UInteger) As UInteger
            If sourceOrder = ByteOrder.LittleEndian Then
                Return InteropUtilities.SwapUInt32Endian(value)
            Else
                Return value
            End If
        End Function

        Friend Function ToUInt64(ByVal value As ULong) As ULong
            If sourceOrder = ByteOrder.LittleEndian Then
                Return InteropUtilities.SwapUInt64Endian(value)
            Else
                Return value
            End If
        End Function

    End Class

    ''' <summary>
    ''' Sorted set built on a SortedDictionary with ignored values; Add throws on a duplicate key as
    ''' SortedDictionary.Add does.
    ''' </summary>
    Friend NotInheritable Class SortedKeySet(Of T)

        Private items As New SortedDictionary(Of T, Integer)

        Friend Function Contains(ByVal key As T) As Boolean
            Return items.ContainsKey(key)
        End Function

        Friend Sub Add(ByVal key As T)
            Try
                items.Add(key, 0)
            Catch ex As OutOfMemoryException
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                items.Add(key, 0)
            End Try
        End Sub

        Friend Sub Clear()
            items.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' Spreads keys over several dictionaries, opening a new one once the current one exceeds
    ''' 2,000,000 entries, so Contains checks each dictionary in turn.
    ''' </summary>
    Friend NotInheritable Class LargeKeySet(Of T)

        Private dictionaries As New List(Of Dictionary(Of T, Integer))
        Private totalCount As Long = 0

        Friend Function Contains(ByVal key As T) As Boolean
            For index As Integer = 0 To dictionaries.Count - 1
                If dictionaries(index).ContainsKey(key) Then Return True
            Next
            Return False
        End Function

        Friend Sub Add(ByVal key As T)

            ' Clear empties the list, so the first dictionary is created lazily here.
            If dictionaries.Count = 0 Then dictionaries.Add(New Dictionary(Of T, Integer))
            ' Duplicates are ignored, so totalCount counts distinct keys.
            If Contains(key) Then Return
            Dim lastIndex As Integer = dictionaries.Count - 1
            dictionaries(lastIndex).Add(key, 0)
            totalCount += 1
            If dictionaries(lastIndex).Count > 2000000 Then
                dictionaries.Add(New Dictionary(Of T, Integer))
            End If

        End Sub

        Friend Function GetCount() As Integer
            ' Throws OverflowException if the total ever exceeds Integer.MaxValue.
            Return CInt(totalCount)
        End Function

        Friend Sub Clear()
            dictionaries.Clear()
            totalCount = 0
        End Sub

        ''' <summary>
        ''' Copies dictionary by dictionary into consecutive slots from startIndex; target must have
        ''' room for every key.
        ''' </summary>
        Friend Sub CopyKeysTo(ByVal target() As T, ByVal startIndex As Integer)
            For index As Integer = 0 To dictionaries.Count - 1
                dictionaries(index).Keys.CopyTo(target, startIndex)
                startIndex += dictionaries(index).Count
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Fixed-size bit array packed eight bits per byte, least significant bit first.
    ''' </summary>
    Friend NotInheritable Class BitSet

        Private size As Integer = 0
        Private bits(0) As Byte

        Sub New(ByVal bitCount As Integer)
            size = bitCount
            ' ReDim takes an upper bound, so 16 bits give byteCount 3 and four bytes of storage.
            Dim byteCount As Integer = (bitCount \ 8) + 1
            ReDim bits(byteCount)
        End Sub

        Friend Sub ClearAll()
            Array.Clear(bits, 0, bits.Length)
        End Sub

        Friend Function GetBit(ByVal index As Integer) As Boolean
            Trace.Assert(index >= 0)
            Trace.Assert(index < size)
            ' Example: index 10 is byte 1, bit 2, mask 4.
            Dim byteIndex As Integer = index \ 8
            Dim bitIndex As Integer = (index Mod 8)
            Dim mask As Integer = CInt(2 ^ bitIndex)
            Return (bits(byteIndex) And mask) <> 0
        End Function

        Friend Sub SetBit(ByVal index As Integer, ByVal value As Boolean)
            Trace.Assert(index >= 0)
            Trace.Assert(index < size)
            Dim byteIndex As Integer = index \ 8
            Dim bitIndex As Integer = (index Mod 8)
            Dim mask As Integer = CInt(2 ^ bitIndex)
            If value Then
                bits(byteIndex) = CByte(bits(byteIndex) Or mask)
            Else
                bits(byteIndex) = CByte(bits(byteIndex) And (Not mask))
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Measures from construction using the wall clock Now, so clock adjustments during a run
    ''' change the readings.
    ''' </summary>
    Friend NotInheritable Class ElapsedTimer

        Private startTime As System.DateTime = Now

        Friend Function ElapsedMilliseconds() As Double
            Return Now.Subtract(startTime).TotalMilliseconds
        End Function

        Friend Function ElapsedMinutes() As Double
            Return Now.Subtract(startTime).TotalMinutes
        End Function

    End Class

    ''' <summary>
    ''' Sorted list of unique items, with values unused, whose capacity is grown by hand to reduce
    ''' reallocations.
    ''' </summary>
    Friend NotInheritable Class SortedCollection(Of T)

        Private items As New SortedList(Of T, Integer)
        Private growthStep As Integer = 64

        Friend Sub Add(ByVal item As T)
            If items.ContainsKey(item) = False Then
                If items.Count = items.Capacity Then
                    ' Grows by 20% or growthStep, whichever is larger: capacity 0 goes to 64 and
                    ' capacity 1000 goes to 1200.
                    items.Capacity = CInt(items.Capacity + Math.Max(items.Capacity * 0.2, growthStep))
                End If
                items.Add(item, 0)
            End If
        End Sub

        Friend Sub SetGrowthStep(ByVal stepSize As Integer)
            ' Zero restores the default step of 64; other values are taken as given.
            If stepSize = 0 Then stepSize = 64
            growthStep = stepSize
        End Sub

        Friend Function Contains(ByVal item As T) As Boolean
            Return items.ContainsKey(item)
        End Function

        Friend Function Count() As Integer
            Return items.Count
        End Function

        Friend Function IndexOf(ByVal item As T) As Integer
            Return items.IndexOfKey(item)
        End Function

        Friend Function GetItem(ByVal index As Integer) As T
            Return items.Keys(index)
        End Function

        Friend Sub SetItem(ByVal index As Integer, ByVal value As T)
            ' Keys are read-only: the item goes and the value takes its own sorted place.
            items.RemoveAt(index)
            ' If value is already present, Add ignores it and the collection ends up one item
            ' shorter.
            Add(value)
        End Sub

        Friend Sub Remove(ByVal item As T)
            items.Remove(item)
        End Sub

        Friend Sub RemoveAt(ByVal index As Integer)
            items.RemoveAt(index)
        End Sub

        Friend Sub Clear()
            items.Clear()
        End Sub

        Friend Sub CopyTo(ByVal target() As T, ByVal startIndex As Integer)
            items.Keys.CopyTo(target, startIndex)
        End Sub

    End Class

    ''' <summary>
    ''' Hash set on a Dictionary with ignored values; Add returns False for an item already present,
    ''' and Remove reports whether anything was removed.
    ''' </summary>
    Friend NotInheritable Class LookupSet(Of T)

        Private items As Dictionary(Of T, Integer)

        Sub New()
            items = New Dictionary(Of T, Integer)
        End Sub

        Sub New(ByVal capacity As Integer)
            items = New Dictionary(Of T, Integer)(capacity)
        End Sub

        Public Function Add(ByVal item As T) As Boolean
            If items.ContainsKey(item) Then
                Return False
            End If
            items(item) = 0
            Return True
        End Function

        Public Function Contains(ByVal item As T) As Boolean
            Return items.ContainsKey(item)
        End Function

        Public Function Count() As Integer
            Return items.Count
        End Function

        Friend Sub Clear()
            items.Clear()
        End Sub

        Friend Function Remove(ByVal item As T) As Boolean
            Return items.Remove(item)
        End Function

        Friend Sub CopyTo(ByVal target() As T, ByVal startIndex As Integer)
            items.Keys.CopyTo(target, startIndex)
        End Sub

    End Class

End Module
