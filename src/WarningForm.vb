Public Class WarningForm

    ''' <summary>
    ''' BtnOk has TabIndex 0; focusing Cancel keeps Enter from confirming.
    ''' </summary>
    Private Sub WarningForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Event for loading dialog
        Me.BtnCancel.Focus()
    End Sub
End Class
