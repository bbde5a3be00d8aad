''' <summary>
''' Values shared between forms. Declared in the project so that it is found before
''' Microsoft.VisualBasic.Globals.
''' </summary>
Friend Module Globals

    Friend sharedVars As New SharedVariables

    Friend NotInheritable Class SharedVariables
        Friend userChoices As New UserChoices
        Friend mgmtEvidenceFields As New List(Of String)
    End Class

    Friend NotInheritable Class UserChoices
        Friend isSpecialMgmtField As Boolean
        Friend specialMgmtField As String = String.Empty
        Friend isSpecialMgmtFieldApproved As Boolean
    End Class

End Module
