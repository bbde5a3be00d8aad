''' <summary>
''' A small window that shows what a long scan is doing, with an optional Cancel button that the
''' scan loops poll through IsCancelRequested.
''' </summary>
Friend Module ProgressOverlay

    Private overlay As Form
    Private cancelRequested As Boolean

    Friend Sub ShowOverlay(ByVal text As String, ByVal allowCancel As Boolean, ByVal topMost As Boolean)
        cancelRequested = False
        If overlay IsNot Nothing Then overlay.Dispose()

        overlay = New Form()
        overlay.FormBorderStyle = FormBorderStyle.FixedToolWindow
        overlay.StartPosition = FormStartPosition.CenterScreen
        overlay.ClientSize = New Size(320, 80)
        overlay.ControlBox = False
        overlay.ShowInTaskbar = False
        overlay.TopMost = topMost
        overlay.Text = Application.ProductName

        Dim message As New Label()
        message.Text = text
        message.SetBounds(10, 10, 300, 30)
        overlay.Controls.Add(message)

        If allowCancel Then
            Dim cancel As New Button()
            cancel.Text = "Cancel"
            cancel.SetBounds(235, 45, 75, 23)
            AddHandler cancel.Click, Sub() cancelRequested = True
            overlay.Controls.Add(cancel)
        End If

        overlay.Show()
        overlay.Refresh()
    End Sub

    ''' <summary>
    ''' True once Cancel was clicked, until the next ShowOverlay.
    ''' </summary>
    Friend Function IsCancelRequested() As Boolean
        Return cancelRequested
    End Function

End Module
