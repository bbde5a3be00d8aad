Public Class WarningForm

    ''' <summary>
    ''' BtnOk has TabIndex 0; focusing Cancel keeps Enter from confirming.
    ''' </summary>
    Private Sub WarningForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Event for loading dialog; the form is not visible yet, so Focus would do nothing
        Me.BtnCancel.Select()
    End Sub

    ''' <summary>
    ''' The rows that name the selected disk.
    ''' </summary>
    Friend Function GetListViewParams() As ListView
        Return Me.ListViewParams
    End Function

    ''' <summary>
    ''' The volumes that lie on the selected disk.
    ''' </summary>
    Friend Function GetListViewVolumes() As ListView
        Return Me.ListViewVolumes
    End Function
End Class
