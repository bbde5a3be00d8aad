''' <summary>
''' Lets the user pick one management evidence field and records the choice in the shared
''' userChoices. The list is refilled from mgmtEvidenceFields each time the form becomes visible.
''' Save stores the prefixed field name and hides the form, and Cancel only hides it. A user close
''' is turned into a cancel, so the form instance survives for reuse.
''' </summary>
Public Class frmChooseMgmtField

#Region "Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click"
    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        Dim selectField As String

        ' The flags are cleared before the selection check, so Save with nothing selected leaves
        ' no special field chosen and keeps the form open.
        Globals.sharedVars.userChoices.isSpecialMgmtField = False
        Globals.sharedVars.userChoices.specialMgmtField = ""
        Globals.sharedVars.userChoices.isSpecialMgmtFieldApproved = False

        If lstFields.SelectedIndex = -1 Then
            Exit Sub
        End If

        ' For example, selecting "Owner" stores "attribute_Owner".
        selectField = "attribute_" & lstFields.Items(lstFields.SelectedIndex)

        Globals.sharedVars.userChoices.isSpecialMgmtField = True
        Globals.sharedVars.userChoices.specialMgmtField = selectField
        Me.Hide()
    End Sub
#End Region

#Region "Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click"
    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' Hiding leaves userChoices exactly as they were before the form opened.
        Me.Hide()
    End Sub
#End Region

#Region "Private Sub frmChooseMgmtField_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged"
    Private Sub frmChooseMgmtField_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ' Clearing first stops repeated showings from duplicating entries. Hiding also raises
            ' this event, but the list is refilled only when the form becomes visible.
            lstFields.Items.Clear()

            For Each field As String In Globals.sharedVars.mgmtEvidenceFields
                lstFields.Items.Add(field)
            Next
        End If
    End Sub
#End Region

#Region "Private Sub frmChooseMgmtField_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing"
    Private Sub frmChooseMgmtField_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            ' Only user-initiated closes are intercepted; other close reasons proceed normally.
            e.Cancel = True
            btnCancel_Click(sender, e)
        End If
    End Sub
#End Region

End Class
