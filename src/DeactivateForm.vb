' Shown after a completed deactivation: names the product and the key that was deactivated, so
' the key can be activated again later, and closes with OK.
Public Class DeactivateForm
    Inherits Form
    Friend WithEvents butOK As New Button
    Private lblMessage As New Label

    Public Sub New()
        Text = "License Deactivation"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 110)
        lblMessage.SetBounds(12, 12, 396, 50)
        butOK.SetBounds(333, 72, 75, 25)
        butOK.Text = "OK"
        AcceptButton = butOK
        Controls.AddRange(New Control() {lblMessage, butOK})
    End Sub

    Private Sub DeactivateForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CenterForm(Me, False)
        lblMessage.Text = "The license for " & oneEntitlement.EMSProductName & " " & oneEntitlement.EMSProductVersion &
            " has been deactivated." & vbCrLf & "Keep this Activation Key to activate it again: " & EID
    End Sub

    Private Sub butOK_Click(sender As Object, e As EventArgs) Handles butOK.Click
        Close()
    End Sub
End Class
