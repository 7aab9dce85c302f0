<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NetTaskForm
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
        Me.grpMain = New System.Windows.Forms.GroupBox()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butOK = New System.Windows.Forms.Button()
        Me.grpTask = New System.Windows.Forms.GroupBox()
        Me.butRenew = New System.Windows.Forms.RadioButton()
        Me.butDeactivate = New System.Windows.Forms.RadioButton()
        Me.butActivate = New System.Windows.Forms.RadioButton()
        Me.grpMain.SuspendLayout()
        Me.grpTask.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpMain
        '
        Me.grpMain.Controls.Add(Me.butCancel)
        Me.grpMain.Controls.Add(Me.butOK)
        Me.grpMain.Controls.Add(Me.grpTask)
        Me.grpMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpMain.Location = New System.Drawing.Point(14, 8)
        Me.grpMain.Name = "grpMain"
        Me.grpMain.Size = New System.Drawing.Size(271, 223)
        Me.grpMain.TabIndex = 0
        Me.grpMain.TabStop = False
        '
        'butCancel
        '
        Me.butCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butCancel.Location = New System.Drawing.Point(151, 183)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(66, 22)
        Me.butCancel.TabIndex = 16
        Me.butCancel.Text = "Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'butOK
        '
        Me.butOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butOK.Location = New System.Drawing.Point(58, 183)
        Me.butOK.Name = "butOK"
        Me.butOK.Size = New System.Drawing.Size(66, 22)
        Me.butOK.TabIndex = 15
        Me.butOK.Text = "OK"
        Me.butOK.UseVisualStyleBackColor = True
        '
        'grpTask
        '
        Me.grpTask.Controls.Add(Me.butRenew)
        Me.grpTask.Controls.Add(Me.butDeactivate)
        Me.grpTask.Controls.Add(Me.butActivate)
        Me.grpTask.Location = New System.Drawing.Point(13, 18)
        Me.grpTask.Name = "grpTask"
        Me.grpTask.Size = New System.Drawing.Size(245, 151)
        Me.grpTask.TabIndex = 2
        Me.grpTask.TabStop = False
        Me.grpTask.Text = "Select Task"
        '
        'butRenew
        '
        Me.butRenew.AutoSize = True
        Me.butRenew.Location = New System.Drawing.Point(24, 101)
        Me.butRenew.Name = "butRenew"
        Me.butRenew.Size = New System.Drawing.Size(172, 19)
        Me.butRenew.TabIndex = 4
        Me.butRenew.TabStop = True
        Me.butRenew.Text = "Renew Network License(s)"
        Me.butRenew.UseVisualStyleBackColor = True
        '
        'butDeactivate
        '
        Me.butDeactivate.AutoSize = True
        Me.butDeactivate.Location = New System.Drawing.Point(24, 64)
        Me.butDeactivate.Name = "butDeactivate"
        Me.butDeactivate.Size = New System.Drawing.Size(190, 19)
        Me.butDeactivate.TabIndex = 3
        Me.butDeactivate.TabStop = True
        Me.butDeactivate.Text = "Deactivate Network License(s)"
        Me.butDeactivate.UseVisualStyleBackColor = True
        '
        'butActivate
        '
        Me.butActivate.AutoSize = True
        Me.butActivate.Location = New System.Drawing.Point(24, 29)
        Me.butActivate.Name = "butActivate"
        Me.butActivate.Size = New System.Drawing.Size(170, 19)
        Me.butActivate.TabIndex = 2
        Me.butActivate.TabStop = True
        Me.butActivate.Text = "Activate a Network License"
        Me.butActivate.UseVisualStyleBackColor = True
        '
        'NetTaskForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(295, 235)
        Me.Controls.Add(Me.grpMain)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NetTaskForm"
        Me.Text = "ZenleLix Network License Management"
        Me.TopMost = True
        Me.grpMain.ResumeLayout(False)
        Me.grpTask.ResumeLayout(False)
        Me.grpTask.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpMain As System.Windows.Forms.GroupBox
    Friend WithEvents grpTask As System.Windows.Forms.GroupBox
    Friend WithEvents butRenew As System.Windows.Forms.RadioButton
    Friend WithEvents butDeactivate As System.Windows.Forms.RadioButton
    Friend WithEvents butActivate As System.Windows.Forms.RadioButton
    Private WithEvents butCancel As System.Windows.Forms.Button
    Private WithEvents butOK As System.Windows.Forms.Button
End Class
