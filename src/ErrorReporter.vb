''' <summary>
''' The program's log. Every line goes to System.Diagnostics.Trace.
''' </summary>
Friend Module ErrorReporter

    Friend Sub LogMessage(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Callers pass Nothing for the arguments they do not use.
    ''' </summary>
    Friend Sub LogFormat(ByVal format As String, ByVal ParamArray args() As Object)
        LogMessage(String.Format(format, args))
    End Sub

    Friend Sub LogException(ByVal ex As Exception)
        LogMessage(ex.ToString())
    End Sub

    Friend Sub LogEvent(ByVal id As Integer, ByVal ParamArray args() As Object)
        LogMessage(id.ToString("X") & " " & String.Join(" ", args))
    End Sub

    ''' <summary>
    ''' Logs the name of the method that called it.
    ''' </summary>
    Friend Sub LogEntry()
        Dim caller As Reflection.MethodBase = New StackFrame(1).GetMethod()
        LogMessage(caller.DeclaringType.Name & "." & caller.Name)
    End Sub

    Friend Function ToHexText(ByVal data() As Byte) As String
        Return BitConverter.ToString(data).Replace("-", " ")
    End Function

End Module
