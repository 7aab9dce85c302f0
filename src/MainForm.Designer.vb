<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlActivate = New System.Windows.Forms.Panel()
        Me.textBoxEid = New System.Windows.Forms.TextBox()
        Me.labelEid = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.btnActivation = New System.Windows.Forms.Button()
        Me.grpActRevoke = New System.Windows.Forms.GroupBox()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnCloseSA = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.pnlMessage = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblMessage2 = New System.Windows.Forms.Label()
        Me.openFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.pnlActivate.SuspendLayout()
        Me.grpActRevoke.SuspendLayout()
        Me.pnlMessage.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlActivate
        '
        Me.pnlActivate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlActivate.Controls.Add(Me.textBoxEid)
        Me.pnlActivate.Controls.Add(Me.labelEid)
        Me.pnlActivate.Controls.Add(Me.lblMessage)
        Me.pnlActivate.Location = New System.Drawing.Point(17, 22)
        Me.pnlActivate.Name = "pnlActivate"
        Me.pnlActivate.Size = New System.Drawing.Size(453, 81)
        Me.pnlActivate.TabIndex = 17
        '
        'textBoxEid
        '
        Me.textBoxEid.Location = New System.Drawing.Point(65, 38)
        Me.textBoxEid.Name = "textBoxEid"
        Me.textBoxEid.Size = New System.Drawing.Size(357, 21)
        Me.textBoxEid.TabIndex = 0
        '
        'labelEid
        '
        Me.labelEid.AutoSize = True
        Me.labelEid.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.labelEid.Location = New System.Drawing.Point(28, 42)
        Me.labelEid.Name = "labelEid"
        Me.labelEid.Size = New System.Drawing.Size(31, 15)
        Me.labelEid.TabIndex = 11
        Me.labelEid.Text = "Key:"
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.ForeColor = System.Drawing.Color.Black
        Me.lblMessage.Location = New System.Drawing.Point(28, 16)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(272, 16)
        Me.lblMessage.TabIndex = 18
        Me.lblMessage.Text = "Enter Key to activate your Standalone license"
        '
        'btnActivation
        '
        Me.btnActivation.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnActivation.Location = New System.Drawing.Point(154, 112)
        Me.btnActivation.Name = "btnActivation"
        Me.btnActivation.Size = New System.Drawing.Size(66, 22)
        Me.btnActivation.TabIndex = 13
        Me.btnActivation.Text = "Activate"
        Me.btnActivation.UseVisualStyleBackColor = True
        '
        'grpActRevoke
        '
        Me.grpActRevoke.Controls.Add(Me.btnNext)
        Me.grpActRevoke.Controls.Add(Me.btnCloseSA)
        Me.grpActRevoke.Controls.Add(Me.btnClose)
        Me.grpActRevoke.Controls.Add(Me.btnActivation)
        Me.grpActRevoke.Controls.Add(Me.pnlActivate)
        Me.grpActRevoke.Controls.Add(Me.pnlMessage)
        Me.grpActRevoke.Location = New System.Drawing.Point(14, 10)
        Me.grpActRevoke.Name = "grpActRevoke"
        Me.grpActRevoke.Size = New System.Drawing.Size(482, 144)
        Me.grpActRevoke.TabIndex = 20
        Me.grpActRevoke.TabStop = False
        '
        'btnNext
        '
        Me.btnNext.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNext.Location = New System.Drawing.Point(154, 112)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(66, 22)
        Me.btnNext.TabIndex = 20
        Me.btnNext.Text = "Next"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnCloseSA
        '
        Me.btnCloseSA.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCloseSA.Location = New System.Drawing.Point(207, 112)
        Me.btnCloseSA.Name = "btnCloseSA"
        Me.btnCloseSA.Size = New System.Drawing.Size(66, 22)
        Me.btnCloseSA.TabIndex = 19
        Me.btnCloseSA.Text = "Close"
        Me.btnCloseSA.UseVisualStyleBackColor = True
        Me.btnCloseSA.Visible = False
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.Location = New System.Drawing.Point(263, 112)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(66, 22)
        Me.btnClose.TabIndex = 13
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'pnlMessage
        '
        Me.pnlMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlMessage.Controls.Add(Me.Label1)
        Me.pnlMessage.Controls.Add(Me.lblMessage2)
        Me.pnlMessage.Location = New System.Drawing.Point(17, 22)
        Me.pnlMessage.Name = "pnlMessage"
        Me.pnlMessage.Size = New System.Drawing.Size(453, 81)
        Me.pnlMessage.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(19, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(135, 16)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "License Activated for "
        '
        'lblMessage2
        '
        Me.lblMessage2.AutoSize = True
        Me.lblMessage2.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage2.ForeColor = System.Drawing.Color.Black
        Me.lblMessage2.Location = New System.Drawing.Point(19, 42)
        Me.lblMessage2.Name = "lblMessage2"
        Me.lblMessage2.Size = New System.Drawing.Size(0, 13)
        Me.lblMessage2.TabIndex = 18
        Me.lblMessage2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'openFileDialog1
        '
        Me.openFileDialog1.FileName = "openFileDialog1"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(505, 160)
        Me.Controls.Add(Me.grpActRevoke)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.Tag = ""
        Me.Text = "Contoso Engineering Ltd. - Standalone License Activation"
        Me.TopMost = True
        Me.pnlActivate.ResumeLayout(False)
        Me.pnlActivate.PerformLayout()
        Me.grpActRevoke.ResumeLayout(False)
        Me.pnlMessage.ResumeLayout(False)
        Me.pnlMessage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlActivate As System.Windows.Forms.Panel
    Private WithEvents textBoxEid As System.Windows.Forms.TextBox
    Private WithEvents labelEid As System.Windows.Forms.Label
    Private WithEvents btnActivation As System.Windows.Forms.Button
    Private WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents grpActRevoke As System.Windows.Forms.GroupBox
    Private WithEvents pnlMessage As System.Windows.Forms.Panel
    Private WithEvents btnClose As System.Windows.Forms.Button
    Private WithEvents lblMessage2 As System.Windows.Forms.Label
    Private WithEvents openFileDialog1 As System.Windows.Forms.OpenFileDialog
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents btnCloseSA As System.Windows.Forms.Button
    Private WithEvents btnNext As System.Windows.Forms.Button

End Class
