' Turns a hex digit string into text, and keeps a second copy of the program from opening its data
' stream. HexToText reads the digits two at a time into bytes. It returns the trimmed input
' unchanged if a pair fails to parse or a byte is below 32. AcquireInstanceLock takes a named
' mutex before it opens DataStream, and ReleaseInstanceLock closes it.
Imports System.Threading

Module HexStringConverter
    Friend Function HexToText(ByVal s As String, ByVal IsUnicode As Boolean) As String
        Call ErrorReporter.LogEvent(&HF827, s, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim ret As String = String.Empty
        If s.Length < 2 Then Return String.Empty
        Dim original As String = s
        ' With an odd length the last digit is dropped, so "41424" yields two bytes.
        Dim bData As Byte() = New Byte(s.Length \ 2 - 1) {}
        Dim sHex As String
        For i As Integer = LBound(bData) To UBound(bData)
            ' The prefix makes CByte read a hex literal, so "41" becomes "&H041", which is 65.
            sHex = "&H0" & Left(s, 2)
            s = s.Remove(0, 2)
            Try
                bData(i) = CByte(sHex)
            Catch
                Return original.Trim
            End Try
            If bData(i) < 32 Then Return original.Trim
        Next
        If IsUnicode Then 'если юникод - то заполняем строку нормально ("винда" любит уникод :) )
            ' Each byte pair is swapped, so bytes 42 41 give "AB". With an odd byte count the last
            ' byte is skipped.
            For i As Integer = 1 To UBound(bData) Step 2
                ret &= ChrW(bData(i))
                ret &= ChrW(bData(i - 1))
            Next
        Else
            For i As Integer = LBound(bData) To UBound(bData)
                ret &= ChrW(bData(i))
            Next
        End If
        Return ret.Trim
    End Function
End Module

Module SingleInstanceGuard
    Dim myMutex As Mutex
    Dim myMutexWasCreated As Boolean
    Friend Function AcquireInstanceLock() As Boolean
        Call ErrorReporter.LogEntry()
        Try
            myMutex = New Mutex(True, "LowLevelFormat", myMutexWasCreated)
        Catch ex As Exception
            Call ErrorReporter.LogException(ex)
        End Try
        ' Another copy holds the mutex: this one opens nothing and does not start.
        If myMutex IsNot Nothing AndAlso Not myMutexWasCreated Then Return False
        ' This is also reached when the mutex constructor threw, because myMutex then stays
        ' Nothing.
        Call DataStream.Open()
        Return True
    End Function
    Friend Sub ReleaseInstanceLock()
        Call DataStream.Close()
    End Sub
End Module
