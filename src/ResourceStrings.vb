''' <summary>
''' Stand-in for the program's hidden strings. Every id gives a token made from the id alone, so
''' nothing is decoded and no text of the program is restored. What depends on the real texts
''' (known GPT types, written layout names, hex prefixes, the hidden-partition marker) cannot match.
''' </summary>
Friend Module ResourceStrings

    ''' <summary>
    ''' The token is lower case, a valid XML name and holds no braces, so XML, String.Format and
    ''' number formats accept it.
    ''' </summary>
    Friend Function GetString(ByVal id As Integer) As String
        Return "id" & Math.Abs(CLng(id)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
