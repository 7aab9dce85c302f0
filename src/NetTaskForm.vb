' Shares its result only through Util.ActTask: OK stores 1, 2 or 3 from the checked option and
' then calls Util.CheckLicenseServer, while Cancel stores 99.
Public Class NetTaskForm

    Private Sub NetTaskForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Util.CenterForm(Me, False)
        ' Preselecting Activate means OK finds a checked option on every click.
        butActivate.Checked = True
    End Sub

    ''' <summary>
    ''' Set action and close form
    ''' </summary>
    Private Sub butOK_Click(sender As Object, e As EventArgs) Handles butOK.Click
        If butActivate.Checked Then
            Util.ActTask = Util.eAction.Activate
        End If
        If butDeactivate.Checked Then
            Util.ActTask = Util.eAction.Revoke
        End If
        If butRenew.Checked Then
            Util.ActTask = Util.eAction.Renew
        End If
        ' The server check runs on the UI thread, so the form waits for it.
        Me.Cursor = Cursors.WaitCursor
        Call Util.CheckLicenseServer()
        Me.Cursor = Cursors.Default
        Me.Close()
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Util.ActTask = Util.eAction.DoNothing
        Me.Close()
    End Sub
End Class
