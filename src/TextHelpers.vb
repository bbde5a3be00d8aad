''' <summary>
''' Application version information.
''' </summary>
''' <remarks></remarks>
Friend Module VersionInfo

    ''' <summary>
    ''' Get process build count.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetBuildOffset() As Integer

        Return My.Application.Info.Version.Build - 4911

    End Function

End Module

''' <summary>
''' Text utilities.
''' </summary>
''' <remarks></remarks>
Friend Module TextHelpers

    ''' <summary>
    ''' Text fields.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure TextFields
        Public Name As String
        Public Description As String
        Public Version As String
        Public Publisher As String
        Public Url As String
        Public Tag As String
    End Structure

#Region "Methods"

    ''' <summary>
    ''' Get tags from multiple data string.
    ''' </summary>
    ''' <param name="Data">Full data text.</param>
    ''' <param name="Tag">Tag found.</param>
    ''' <param name="Splitter">Splitter string.</param>
    ''' <param name="Start">Start index.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindNextToken(ByRef Data As String, ByRef Tag As String, ByRef Splitter As String, ByVal Start As Long) As Long

        ' Find start of splitter.
        Dim Idx As Long = InStr(Start, Data, Splitter, CompareMethod.Binary)

        ' If found, get tag.
        If Idx > 0 Then

            ' Retrieve tag.
            Tag = Mid(Data, Start, Idx - Start)

            ' Return next start pos.
            Return Idx + Len(Splitter)

        Else

            ' If no splitter found, return the rest of the string.
            Tag = Right(Data, Len(Data) - Start + 1)

            ' Return end of string.
            Return Len(Data) + 1

        End If

    End Function

    ''' <summary>
    ''' Format path to end with a separator.
    ''' </summary>
    ''' <param name="sPath">Original path.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AppendSlash(ByVal sPath As String) As String

        Return CStr(IIf(Right(sPath, 1) = ResourceStrings.GetString(-6205099), sPath, sPath & ResourceStrings.GetString(-6205099)))

    End Function

    ''' <summary>
    ''' Format size into string.
    ''' </summary>
    ''' <param name="size">Size to format.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FormatSize(ByVal size As Double) As String

        If size < (10240) Then

            ' Bytes.
            Return size.ToString(ResourceStrings.GetString(-6208332)) & ResourceStrings.GetString(-6208341)

        ElseIf size < (10240 * 1024) Then

            ' KB.
            Return (size / 1024).ToString(ResourceStrings.GetString(-6208350)) & ResourceStrings.GetString(-6208359)

        ElseIf size < (1024 * 1024 * 1024 * 10.0#) Then

            ' MB.
            Return (size / 1024 / 1024).ToString(ResourceStrings.GetString(-6208350)) & ResourceStrings.GetString(-6208369)
        Else

            ' GB.
            Return (size / 1024 / 1024 / 1024).ToString(ResourceStrings.GetString(-6208350)) & ResourceStrings.GetString(-6208379)
        End If

    End Function

    ''' <summary>
    ''' Verify that a string is not null or empty.
    ''' </summary>
    ''' <param name="Text">String to verify.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasText(ByVal Text As String) As Boolean

        Return If(Text Is Nothing OrElse Not Text.Length > 0, False, True)

    End Function

#End Region

End Module
