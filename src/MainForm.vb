' Drives license activation from one form. Load initializes shared Util state, loads the licensing
' DLL, logs in to the activation server, reads the license type, task code and key from
' cDataTransfer.SharedData, and dispatches on the task code. Codes 2 and 3 deactivate or renew and
' then close, 99 just closes, 1 shows key entry, and 6 hides the form and passes the given key
' straight to the Activate click handler. Activation_Click calls Activate.DoActivation, may retry
' through DeactivateActivate or RenewActivate depending on Util.errorCode, validates the
' entitlement, and swaps between the key entry and result panels. All state lives in Util's shared
' fields.
Imports System.IO

Public Class MainForm
    ''' <summary>
    ''' Public so the code creating the form can supply the window icon; Load applies it only after
    ''' the server login succeeds.
    ''' </summary>
    Public myIcon As Icon


    Public Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Util.Initialize()
            Util.LogFileName = Application.StartupPath & "\LicenseError.log"
            Util.ActivationError = False
            Util.firstCall = False
            ' If the licensing DLL cannot be loaded, the form closes before any server contact. On
            ' success, OS64Flag is cleared, so CloseMe later frees both DLL handles.
            If Not Util.LoadDLL("lsapiw32.dll", Util.hlSAPIdll, False) Then
                Me.CloseMe()
                Exit Sub
            Else
                Util.OS64Flag = False
                Util.CloseApp = False
            End If

            ' The login token stays in Util.token for the rest of the run; if it reports an error,
            ' the form closes without reading the task.
            EMSAct.Util.token = EMSAct.Util.emsWrapper.verifyLogin("support", Util.py + "*" + Util.py)
            If Util.token.isError Then
                MessageBox.Show(Util.token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                CloseMe()
                Exit Sub
            End If
            Util.CenterForm(Me, False)
            Me.Icon = myIcon
            textBoxEid.Focus()

            ' The type, task code and key come from the shared transfer object, so the caller must
            ' fill it before this form loads.
            Util.ActLicenseType = cDataTransfer.SharedData.LicenseType
            Util.ActTask = cDataTransfer.SharedData.Task
            Util.EID = cDataTransfer.SharedData.EIDTransfer

            ' These flags come from the task code as received, before DetermineTask runs;
            ' Activation_Click reads fromInstall to decide whether to probe the license server
            ' first.
            If Util.ActTask = Util.eAction.InstallActivate Then
                Util.fromInstall = True
            ElseIf Util.ActTask = Util.eAction.UnInstallDeactivate Then
                Util.fromUninstall = True
            ElseIf Util.ActTask = Util.eAction.EIDFromCommandLine Then
                Util.fromCommandLine = True
            End If

            If Util.ActLicenseType = "Standalone" Then
                Me.Text = "Contoso Engineering Ltd. - Standalone License Activation"
            ElseIf Util.ActLicenseType = "Network" Then
                Me.Text = "Contoso Engineering Ltd. - Network License Activation"
            End If

            ' The Select below reads Util.ActTask after DetermineTask has run, not the value taken
            ' from SharedData.
            Util.DetermineTask()
            Select Case Util.ActTask
                ' For install and uninstall, Load returns and leaves the form waiting for the
                ' user.
                Case Util.eAction.InstallActivate
                    Exit Sub
                Case Util.eAction.UnInstallDeactivate
                    Exit Sub
                Case Util.eAction.Activate
                    pnlMessage.Visible = False
                    btnCloseSA.Visible = False
                    btnNext.Visible = False
                    pnlActivate.Visible = True
                    lblMessage.Text = "Enter Activation Key for your " & Util.ActLicenseType & " license."
                    Exit Sub
                ' Command-line run: the key that was passed in is activated at once by calling the
                ' click handler directly, and that handler makes the form visible again at its
                ' end.
                Case Util.eAction.EIDFromCommandLine
                    Me.Visible = False
                    textBoxEid.Text = Util.EID
                    Activation_Click(btnActivation, New System.EventArgs())
                    Exit Sub
                Case Util.eAction.Revoke
                    ' Deactivation and renewal failures are reported only for standalone licenses;
                    ' either way the form then closes.
                    If Not EMSAct.Deactivate.RevokeTool() Then
                        If Util.ActLicenseType = "Standalone" Then
                            MessageBox.Show("Unable to Deactivate the license!", "License Deactivation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                    CloseMe()
                    Exit Sub
                Case Util.eAction.Renew
                    If (Not Renew.RenewLicense()) Then
                        If Util.ActLicenseType = "Standalone" Then
                            MessageBox.Show("Unable to Renew the license!", "License Renewal", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                    CloseMe()
                    Exit Sub
                Case Util.eAction.DoNothing
                    CloseMe()
                    Exit Sub
            End Select
        Catch ex As Exception
            ' An exception during load closes the form with Me.Close rather than CloseMe.
            MessageBox.Show(ex.Message)
            Me.Close()
        End Try
    End Sub

    Private Sub Activation_Click(sender As Object, e As EventArgs) Handles btnActivation.Click
        ' Trimming means a key of only blanks counts as empty.
        Util.EID = Trim(textBoxEid.Text)
        If Util.EID = "" Then
            MessageBox.Show("Please enter Activation Key", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit Sub
        Else
            Me.Cursor = Cursors.WaitCursor
            btnClose.Enabled = False

            ' During install, the server is checked first; if it is not found, only the standalone
            ' Close button remains and no activation is attempted.
            If Util.fromInstall Then
                Util.CheckLicenseServer()
                If Util.serverNotFound Then
                    Me.Cursor = Cursors.Default
                    btnCloseSA.Visible = True
                    btnClose.Enabled = True
                    btnNext.Visible = False
                    btnClose.Visible = False
                    btnActivation.Visible = False

                    Exit Sub
                End If
            End If

            Dim activationSuccess As Boolean = EMSAct.Activate.DoActivation(Util.EID)

            ' Util.errorCode is read as DoActivation left it. Example: DoActivation returns False
            ' with code 831, so the task becomes 7, DeactivateActivate is tried, and if it also
            ' fails the user sees the locking code the key is already bound to. Code 657 routes to
            ' RenewActivate instead.
            If Util.errorCode = 831 Then
                Util.ActTask = Util.eAction.DeactivateActivate
            End If
            If Util.errorCode = 657 Then
                Util.ActTask = Util.eAction.RenewActivate
            End If

            If activationSuccess = False Then
                If Util.ActTask = Util.eAction.DeactivateActivate Then
                    activationSuccess = EMSAct.Activate.DeactivateActivate(Util.EID)
                    If activationSuccess = False Then
                        Me.Visible = False
                        MessageBox.Show("License is activated on another computer, locking code " & Util.ActivatedLockingCode & ".", "Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Me.Visible = True
                    End If
                ElseIf Util.ActTask = Util.eAction.RenewActivate Then
                    activationSuccess = EMSAct.Activate.RenewActivate(Util.EID)
                End If

            End If

            ' Standalone shows one Close button; network shows Next and Close so more keys can be
            ' activated in the same session.
            If activationSuccess Then
                pnlMessage.Visible = True
                pnlActivate.Visible = False
                If Util.ActLicenseType = "Standalone" Then
                    btnCloseSA.Visible = True
                    btnClose.Enabled = True
                    btnNext.Visible = False
                    btnClose.Visible = False
                    btnActivation.Visible = False
                Else
                    Me.Cursor = Cursors.WaitCursor

                    btnCloseSA.Visible = False
                    btnNext.Visible = True
                    btnClose.Visible = True
                    btnClose.Enabled = True
                    btnActivation.Visible = False
                End If
                Me.Cursor = Cursors.Default
                ' A successful activation counts only if the entitlement's feature and version
                ' then test as a valid license; otherwise it is revoked again and the form closes.
                If Util.isValidLicense(Util.oneEntitlement.featureName, Util.oneEntitlement.featureVersion) Then
                    lblMessage2.Text = Util.oneEntitlement.EMSProductName & " " & Util.oneEntitlement.EMSProductVersion

                    If Util.ActLicenseType = "Network" Then
                        ' With quantityChosen 1 this appends " for 1 user"; with 5 it appends "
                        ' for 5 users".
                        If Util.quantityChosen = 1 Then
                            lblMessage2.Text &= " for " & Util.quantityChosen & " user"
                        Else
                            lblMessage2.Text &= " for " & Util.quantityChosen & " users"
                        End If
                    End If
                    ' Only a key that passed validation is saved to the app settings under "EID".
                    Util.AddUpdateAppSettings("EID", Util.EID)
                Else
                    Util.ActivationError = True
                    EMSAct.Deactivate.RevokeTool()
                    Me.Visible = False
                    MessageBox.Show("License could not be activated. Please contact license@vendor.example.", "Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Visible = True
                    lblMessage2.Text = ""
                    CloseMe()
                End If
                grpActRevoke.Visible = True
                textBoxEid.Text = ""
            Else
                btnClose.Enabled = True
                ' After a failed activation, Util.CloseApp decides between closing and staying
                ' open for another key.
                If Util.CloseApp Then
                    CloseMe()
                Else

                    grpActRevoke.Visible = True
                    textBoxEid.Text = ""
                End If
            End If
            ' The command-line path hid the form before calling this handler, so it is shown again
            ' here.
            Me.Visible = True
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Returns from the result panel to an empty key entry panel for the next network key.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        pnlMessage.Visible = False
        pnlActivate.Visible = True
        btnCloseSA.Visible = False
        btnNext.Visible = False
        btnClose.Visible = True
        btnActivation.Visible = True
        textBoxEid.Text = ""
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click, btnCloseSA.Click
        CloseMe()
    End Sub

    ''' <summary>
    ''' Frees the lsapiw32 handle, and the RMS core handle when OS64Flag is False, before closing.
    ''' </summary>
    Private Sub CloseMe()

        Util.FreeLibrary(Util.hlSAPIdll)
        If Not Util.OS64Flag Then
            Util.FreeLibrary(Util.hlRMSCOREdll)
        End If

        Me.Close()

    End Sub
    ''' <summary>
    ''' Call before ReadFile, which opens whatever name the dialog holds.
    ''' </summary>
    Friend Sub SetFileName(FileName As String)
        openFileDialog1.FileName = FileName
    End Sub

    ''' <summary>
    ''' OpenFile opens the named file read-only, and the whole text is handed back through contents.
    ''' </summary>
    Friend Sub ReadFile(ByRef contents As String)
        Dim fileReader As StreamReader = New StreamReader(openFileDialog1.OpenFile())
        contents = fileReader.ReadToEnd()
        fileReader.Close()

    End Sub


    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Focus is set again because the call in Load runs before the form is visible.
        textBoxEid.Focus()
    End Sub

    Private Sub pnlActivate_Paint(sender As Object, e As PaintEventArgs) Handles pnlActivate.Paint

    End Sub
End Class
