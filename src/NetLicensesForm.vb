' Fills a grid with one row per activation that matches a distinct entitlement, then lets the user
' tick rows to deactivate or renew, or shows which were renewed, depending on ActTask (2, 3 or 9).
' Row order is tied to the Activations array: row i is written back to Activations(i + 1) on OK
' and cleared on Cancel. Ticking a box commits at once, which fires CellValueChanged and
' re-decides whether OK is enabled. On OK, FeatureVersionCheck can block closing when a
' deactivation would leave part of a feature/version group behind.
Imports System
Imports System.Windows.Forms
Public Class NetLicensesForm

    Private Sub NetLicensesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CenterForm(Me, False)
        GroupBox1.Text = "Server - " & hostName
        Label1.Visible = False

        ' ActTask selects the mode; the header text, window title and helper labels are set to
        ' match it, and any other value leaves the designer defaults.
        If ActTask = eAction.Revoke Then
            Me.Text = "Deactivate " & Me.Text
            DataGridView1.Columns("Check").HeaderText = "Deactivate"
            CheckBox1.Text = "Deactivate All"
            CheckBox1.Visible = True
            Label2.Visible = False
            Label3.Visible = False

        ElseIf ActTask = eAction.Renew Then
            Me.Text = "Renew " & Me.Text
            DataGridView1.Columns("Check").HeaderText = "Renew"
            CheckBox1.Visible = False
            Label2.Visible = True
            Label3.Visible = True
            Label2.Text = " Licenses that will expire in less than 30 days can be renewed.  However if the Activation Key"
            Label3.Text = " for the Feature/Version has a Fixed End Date, the license cannot be renewed past that date."
        ElseIf ActTask = eAction.Renewed Then
            Me.Text = "Renewed " & Me.Text
            DataGridView1.Columns("Check").HeaderText = "Renewed"
            CheckBox1.Visible = False
            Label2.Visible = False
            Label3.Visible = False
        End If
        ' OK starts disabled and is only turned on by CellValueChanged once some row is ticked.
        butOK.Enabled = False
        Dim nRows As Integer = 0
        Dim nLockedRows As Integer = 0
        For i = 1 To nEID
            With Entitlements(i)
                Dim found As Boolean = False
                ' Skips an entitlement if an earlier one has the same EID, so a repeated EID
                ' yields its rows only once.
                For j = 1 To i - 1
                    If Entitlements(j).EID = Entitlements(i).EID Then found = True
                Next

                If found = False Then
                    For j = 1 To nAID
                        Dim licSerNum As String
                        ' The Key column shows only the first nine characters of the EID.
                        licSerNum = Mid(.EID, 1, 9)
                        If .EID = Activations(j).EID Then
                            ' The date "2500-12-31" is treated as no fixed end date and shown as
                            ' "No"; any other value shows EIDendDate.
                            If .XMLEIDendDate = "2500-12-31" Then
                                Dim fe As String = "No"
                                Dim listitem(5) As String
                                listitem(0) = .featureName & " " & .featureVersion
                                listitem(1) = licSerNum
                                listitem(2) = .endDate
                                listitem(3) = fe
                                listitem(4) = Activations(j).quantityActivated
                                ' Stored as the string "False" because the array is String; the
                                ' check column still reads it as unticked.
                                listitem(5) = False
                                DataGridView1.Rows.Add(listitem)
                            Else
                                Dim fe As String = .EIDendDate
                                Dim listitem(5) As String
                                listitem(0) = .featureName & " " & .featureVersion
                                listitem(1) = licSerNum
                                listitem(2) = .endDate
                                listitem(3) = fe
                                listitem(4) = Activations(j).quantityActivated
                                listitem(5) = False
                                DataGridView1.Rows.Add(listitem)
                            End If
                            ' nRows counts rows added so far, so nRows - 1 is the index of the
                            ' row just added; it only counts in modes 3 and 9.
                            If ActTask = eAction.Renew Then
                                nRows = nRows + 1
                                ' A row is locked against renewal when it has 30 or more days
                                ' left, already ends on its fixed end date, has a fixed end date
                                ' of today, or ends exactly one year from today. For example, a
                                ' license ending 45 days from today is locked, while one ending in
                                ' 10 days with a later fixed end date stays selectable.
                                If (.endDate >= Today.AddDays(30)) Or (.endDate = .EIDendDate) Or (.EIDendDate = Today) Or (.endDate = System.DateTime.Today.AddYears(1)) Then
                                    nLockedRows = nLockedRows + 1
                                    DataGridView1.Rows(nRows - 1).ReadOnly = True
                                    DataGridView1.Rows(nRows - 1).DefaultCellStyle.BackColor = Me.BackColor
                                    DataGridView1.Rows(nRows - 1).DefaultCellStyle.SelectionBackColor = Me.BackColor
                                    DataGridView1.Rows(nRows - 1).DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
                                    ' The check cell is reached through CurrentCell; a flat style
                                    ' with its foreground set to the form colour hides the box on
                                    ' locked rows.
                                    DataGridView1.CurrentCell = DataGridView1.Item(5, nRows - 1)
                                    Dim cell As DataGridViewCheckBoxCell = DataGridView1.CurrentCell
                                    cell.Value = False
                                    cell.FlatStyle = FlatStyle.Flat
                                    cell.Style.ForeColor = Me.BackColor
                                Else
                                    CheckBox1.Enabled = True
                                End If
                            ElseIf ActTask = eAction.Renewed Then
                                nRows = nRows + 1
                                ' In review mode every row is read-only and the box only reports
                                ' the Renewed flag.
                                If Activations(j).Renewed = True Then
                                    DataGridView1.Item("Check", nRows - 1).Value = True
                                End If
                                DataGridView1.Rows(nRows - 1).ReadOnly = True
                                DataGridView1.Rows(nRows - 1).DefaultCellStyle.BackColor = Me.BackColor
                                DataGridView1.Rows(nRows - 1).DefaultCellStyle.SelectionBackColor = Me.BackColor
                                DataGridView1.Rows(nRows - 1).DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
                            End If

                        End If
                    Next
                End If


            End With

        Next
        ' If every row was locked, there is nothing to renew and OK stays disabled.
        If ActTask = eAction.Renew AndAlso nRows = nLockedRows Then
            butOK.Enabled = False
        End If

    End Sub
    Private Sub NetLicensesForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Any close but OK's, the window's close button included, drops the choices as Cancel does.
        If Me.DialogResult <> DialogResult.OK Then
            For i = 0 To DataGridView1.RowCount - 1
                Activations(i + 1).Revoke = False
                Activations(i + 1).Renew = False
            Next
            FormCancelled = True
        End If
        ' Sender is the form itself, so neither button branch below runs.
        If sender Is butCancel Then
            butCancel_Click(butCancel, New System.EventArgs)
        ElseIf sender Is butOK Then
            butOK_Click(butOK, New System.EventArgs)
        End If
    End Sub

    Private Sub butOK_Click(sender As Object, e As EventArgs) Handles butOK.Click
        ' Row i maps to Activations(i + 1), so this relies on rows having been added in
        ' Activations order with one row per activation.
        If ActTask = eAction.Revoke Then
            For i = 0 To DataGridView1.RowCount - 1
                Activations(i + 1).Revoke = CBool(DataGridView1.Item("Check", i).Value)
            Next
        ElseIf ActTask = eAction.Renew Then
            For i = 0 To DataGridView1.RowCount - 1
                ' Locked rows are skipped, so their Renew flag keeps whatever value it had before.
                If DataGridView1.Rows(i).ReadOnly = False Then
                    Activations(i + 1).Renew = CBool(DataGridView1.Item("Check", i).Value)
                End If
            Next
        End If
        ' The dialog closes only if the feature/version grouping rule passes; otherwise it stays
        ' open with OK disabled.
        If FeatureVersionCheck() Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        ' The warning is shown at most once, and only if at least one row was ticked.
        For i = 0 To DataGridView1.RowCount - 1
            If ActTask = eAction.Revoke Then
                If DataGridView1.Item("Check", i).Value = True Then
                    Dim msg As String = "You have chosen to cancel the Deactivation(s)."
                    MessageBox.Show(msg, "License Deactivation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit For
                End If
            ElseIf ActTask = eAction.Renew Then
                If DataGridView1.Item("Check", i).Value = True Then
                    Dim msg As String = "You have chosen to cancel the Renewal(s)."
                    MessageBox.Show(msg, "License Renewal", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit For
                End If
            End If
        Next
        ' Clears both flags for every row's activation whether or not it was ticked, and
        ' FormCancelled tells the caller the choices were dropped.
        For i = 0 To DataGridView1.RowCount - 1
            Activations(i + 1).Revoke = False
            Activations(i + 1).Renew = False
        Next
        FormCancelled = True
        Me.Close()
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' Read-only rows are left alone; each change fires CellValueChanged, which re-evaluates
        ' OK.
        For i = 1 To DataGridView1.RowCount
            If DataGridView1.Rows(i - 1).ReadOnly = False Then
                DataGridView1.Item("Check", i - 1).Value = CheckBox1.Checked
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True in every mode but 2. In mode 2 it fails if a ticked row shares its
    ''' Feature/Version text with an unticked row; for example, two "X 1.0" rows with only one
    ''' ticked show the message, disable OK and return False.
    ''' </summary>
    Public Function FeatureVersionCheck() As Boolean
        FeatureVersionCheck = True
        If ActTask = eAction.Revoke Then
            For i = 0 To DataGridView1.RowCount - 1
                If DataGridView1.Item("Check", i).Value = True Then
                    For j = 0 To DataGridView1.RowCount - 1
                        If i <> j Then
                            If DataGridView1.Item("License", i).Value = DataGridView1.Item("License", j).Value And DataGridView1.Item("Check", j).Value = False Then
                                Dim msg As String = _
                                      "Currently all licenses having the same feature and version must be deactivated at the same time. " & vbCrLf & _
                                      "After doing so, you can  reactivate any license(s) that you want to remain on your license server."
                                MessageBox.Show(msg, "License Deactivation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                butOK.Enabled = False
                                FeatureVersionCheck = False
                                Exit Function
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Function

    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        butOK.Enabled = False
        ' OK is enabled when any row is ticked and disabled when none are, so a locked or cleared
        ' grid leaves it off.
        For i = 1 To DataGridView1.RowCount
            If CType(DataGridView1.Item("Check", i - 1).Value, Boolean) = True Then
                butOK.Enabled = True
            End If
        Next

    End Sub

    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' A checkbox edit otherwise stays uncommitted until the cell loses focus; committing here
        ' makes CellValueChanged fire on each click.
        If DataGridView1.IsCurrentCellDirty Then
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

End Class
