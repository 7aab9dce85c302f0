' Asks how many seats of a network key to activate, from 1 up to the entitlement's remaining
' quantity. OK stores the count in Util.quantityChosen; Cancel or closing the window stores "0",
' which DoActivation takes as a cancelled activation.
Public Class NetworkForm
    Inherits Form
    Friend WithEvents numQuantity As New NumericUpDown
    Friend WithEvents butOK As New Button
    Friend WithEvents butCancel As New Button
    Private lblQuantity As New Label

    Public Sub New()
        Text = "Network License Activation"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(330, 100)
        lblQuantity.SetBounds(12, 18, 200, 20)
        numQuantity.SetBounds(220, 16, 90, 20)
        butOK.SetBounds(150, 60, 75, 25)
        butCancel.SetBounds(235, 60, 75, 25)
        butOK.Text = "OK"
        butCancel.Text = "Cancel"
        AcceptButton = butOK
        CancelButton = butCancel
        Controls.AddRange(New Control() {lblQuantity, numQuantity, butOK, butCancel})
    End Sub

    Private Sub NetworkForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CenterForm(Me, False)
        quantityChosen = "0"
        numQuantity.Minimum = 1
        numQuantity.Maximum = Math.Max(1, Val(oneEntitlement.remainingQuantity))
        numQuantity.Value = 1
        lblQuantity.Text = "Number of licenses (1 to " & numQuantity.Maximum & "):"
    End Sub

    Private Sub butOK_Click(sender As Object, e As EventArgs) Handles butOK.Click
        quantityChosen = CStr(numQuantity.Value)
        Close()
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        quantityChosen = "0"
        Close()
    End Sub
End Class
