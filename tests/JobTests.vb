' One test a job, each starting the program through Program.Main as its command line would.
Module JobTests
    ''' <summary>
    ''' Read after a run to see that a refused key was logged; the tests that check it delete it
    ''' first, so only that run's entries count.
    ''' </summary>
    Private ReadOnly logFile As String = Path.Combine(Application.StartupPath, "LicenseError.log")
    ''' <summary>
    ''' The licence file sits in the parent of the program's folder; tests delete or write it before
    ''' a run because whether it exists steers the task the program picks.
    ''' </summary>
    Private ReadOnly licenceFile As String = Path.Combine(Directory.GetParent(Application.StartupPath).FullName, "lservrc")

    ''' <summary>
    ''' Standalone task 1 with no licence file is expected to open MainForm straight on key entry;
    ''' the step closes the form itself, since Application.Run, and so Program.Main and RunProgram,
    ''' return only once MainForm closes.
    ''' </summary>
    Public Sub TestStartShowsKeyEntry()
        File.Delete(licenceFile)
        RunProgram({"Standalone", "1"}, OnForm("MainForm", Sub(f)
                Check(f.Text.EndsWith("Standalone License Activation"), "title: " & f.Text)
                Check(Ctl(f, "pnlActivate").Visible AndAlso Ctl(f, "textBoxEid").Visible, "key entry is not shown")
                Check(Ctl(f, "lblMessage").Text = "Enter Activation Key for your Standalone license.", Ctl(f, "lblMessage").Text)
                f.Close()
            End Sub))
    End Sub

    Public Sub TestStandaloneKeyIsRefusedAndLogged()
        File.Delete(licenceFile)
        File.Delete(logFile)
        RunProgram({"Standalone", "1"}, OnForm("MainForm", Sub(f)
                ' The spaces around the key make the log check below also prove that the key is
                ' trimmed: logged untrimmed after "Key: ", it would read "Key:   KEY-123  ", which
                ' does not contain "Key: KEY-123".
                Ctl(f, "textBoxEid").Text = "  KEY-123  "
                DirectCast(Ctl(f, "btnActivation"), Button).PerformClick()
                ' PerformClick runs the activation synchronously; its message boxes are modal, so
                ' the harness timer keeps ticking inside them, records their text in Shown and
                ' closes them, and the text is there when the click returns.
                Check(ShownText().Contains("Key does not exist") AndAlso ShownText().Contains("Error-code: 621"), "refusal not shown: " & ShownText())
                Check(f.Visible AndAlso Ctl(f, "grpActRevoke").Visible AndAlso Ctl(f, "textBoxEid").Text = "", "form did not stay open for another key")
                f.Close()
            End Sub))
        ' The log is read only after RunProgram has returned, when the program has finished and
        ' its form is closed.
        Dim log = File.ReadAllText(logFile)
        Check(log.Contains("StandaloneKey") AndAlso log.Contains("EMS Error:") AndAlso log.Contains("Key: KEY-123"), "log: " & log)
        Check(Not File.Exists(licenceFile), "a licence file was written for a refused key")
    End Sub

    Public Sub TestEmptyKeyAsksForKey()
        File.Delete(licenceFile)
        RunProgram({"Standalone", "1"}, OnForm("MainForm", Sub(f)
                ' Blanks only, which is expected to count as an empty key and be caught before any
                ' server call, since a call would have shown an Error-code.
                Ctl(f, "textBoxEid").Text = "   "
                DirectCast(Ctl(f, "btnActivation"), Button).PerformClick()
                Check(ShownText().Contains("Please enter Activation Key"), ShownText())
                Check(Not ShownText().Contains("Error-code"), "the server was asked: " & ShownText())
                f.Close()
            End Sub))
    End Sub

    Public Sub TestNetworkTaskFormLeadsToNetworkKeyEntry()
        ' Network task 1 first opens NetTaskForm; OK with its default choice is expected to lead
        ' on to MainForm with activation chosen and the server host set to this machine's name.
        RunProgram({"Network", "1"},
            OnForm("NetTaskForm", Sub(f) DirectCast(Ctl(f, "butOK"), Button).PerformClick()),
            OnForm("MainForm", Sub(f)
                Check(Util.ActTask = 1, "ActTask " & Util.ActTask)
                Check(Util.hostName = Net.Dns.GetHostName(), "server host " & Util.hostName)
                Check(Ctl(f, "lblMessage").Text = "Enter Activation Key for your Network license.", Ctl(f, "lblMessage").Text)
                f.Close()
            End Sub))
    End Sub

    Public Sub TestNetworkTaskFormCancelCloses()
        ' Cancel is expected to end the program with ActTask 99 and no further form; no step waits
        ' for MainForm, so RunProgram does not fail for its absence.
        RunProgram({"Network", "1"}, OnForm("NetTaskForm", Sub(f) DirectCast(Ctl(f, "butCancel"), Button).PerformClick()))
        Check(Util.ActTask = 99, "ActTask " & Util.ActTask)
    End Sub

    Public Sub TestUninstallWithStoredKeyClearsRefusedLicence()
        ' No form step follows: with a licence file and a stored key, uninstall task 5 is expected
        ' to run unattended, try the stored key on the server and, though it is refused, delete
        ' both the licence file and the key.
        File.WriteAllText(licenceFile, "licence")
        Util.ActLicenseType = "Standalone"
        Util.addKeyInConfig("EID", "OLD-KEY")
        RunProgram({"Standalone", "5"})
        Check(Util.ActTask = 99, "ActTask " & Util.ActTask)
        Check(ShownText().Contains("Key: OLD-KEY"), ShownText())
        Check(Not File.Exists(licenceFile), "licence file kept")
        Check(Not Util.readKeyInConfig("EID", ""), "stored key kept")
    End Sub

    Public Sub TestCommandLineKeyIsActivatedAtOnce()
        File.Delete(licenceFile)
        File.Delete(logFile)
        ' A key given on the command line (task 6) is expected to be tried before the user can
        ' act, so the refusal is already in Shown when MainForm becomes visible.
        RunProgram({"Standalone", "6", "CMD-KEY"}, OnForm("MainForm", Sub(f)
                Check(Util.ActTask = 6, "ActTask " & Util.ActTask)
                Check(ShownText().Contains("Key: CMD-KEY"), "key not tried: " & ShownText())
                Check(Ctl(f, "grpActRevoke").Visible AndAlso Ctl(f, "textBoxEid").Text = "", "form not ready for another key")
                f.Close()
            End Sub))
        Check(File.ReadAllText(logFile).Contains("Key: CMD-KEY"), "refusal not logged")
    End Sub

    ''' <summary>Mono's RefreshSection keeps the settings it read first, where a new run of the
    ''' program reads the file anew; dropping Mono's cached configuration does the same here.</summary>
    Private Sub ReloadSettings()
        ' Relies on private fields of Mono's configuration classes, configSystem and then cfg,
        ' found by name through reflection; setting cfg to Nothing makes the next settings read
        ' load the file again.
        Dim system = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
        system.GetType().GetField("cfg", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(system, Nothing)
    End Sub

    Public Sub TestNetworkDeactivateRefusesStoredKeys()
        Util.ActLicenseType = "Network" : Util.fromUninstall = False
        ' For a network licence each added key takes the next numbered entry, EID1 then EID2, as
        ' the removals below assume; the reload lets the run read both.
        Util.addKeyInConfig("EID", "NET-1") : Util.addKeyInConfig("EID", "NET-2")
        ReloadSettings()
        RunProgram({"Network", "1"}, OnForm("NetTaskForm", Sub(f)
                DirectCast(Ctl(f, "butDeactivate"), RadioButton).Checked = True
                DirectCast(Ctl(f, "butOK"), Button).PerformClick()
            End Sub))
        ' The keys are removed and the settings reloaded before the checks, so a failing check
        ' does not leave them behind for later tests.
        Util.removeKeyInConfig("EID1") : Util.removeKeyInConfig("EID2")
        ReloadSettings()
        Check(Util.ActTask = 2, "ActTask " & Util.ActTask)
        ' Exactly three boxes are expected: one 621 refusal for each stored key, in order, then
        ' the notice that no activated key was found.
        Check(Shown.Count = 3 AndAlso Shown(0).Contains("Error-code: 621") AndAlso Shown(1).Contains("Error-code: 621") AndAlso
              Shown(2).Contains("No Activation Key found"), ShownText())
    End Sub

    Public Sub TestNetworkRenewShowsServerLicences()
        ' Kept in a variable because both runs below use the same step; RunProgram builds a new
        ' queue from its arguments each time.
        Dim chooseRenew = OnForm("NetTaskForm", Sub(f)
                DirectCast(Ctl(f, "butRenew"), RadioButton).Checked = True
                DirectCast(Ctl(f, "butOK"), Button).PerformClick()
            End Sub)
        RunProgram({"Network", "1"}, chooseRenew,
            OnForm("NetLicensesForm", Sub(f)
                Check(ShownText().Contains("No Activation Key found"), ShownText())
                Check(f.Text = "Renew Licenses on Server", f.Text)
                ' The renewal form is expected to name this machine as the server, even though no
                ' stored key was found activated.
                Check(Ctl(f, "GroupBox1").Text = "Server - " & Net.Dns.GetHostName(), Ctl(f, "GroupBox1").Text)
                DirectCast(Ctl(f, "butCancel"), Button).PerformClick()
            End Sub))
        Check(Util.ActTask = 3 AndAlso Util.FormCancelled, "ActTask " & Util.ActTask)
        ' The window's close button drops the choices as Cancel does, so no renewal follows.
        RunProgram({"Network", "1"}, chooseRenew, OnForm("NetLicensesForm", Sub(f)
                f.Close()
                Check(Util.FormCancelled, "closing the window did not cancel")
            End Sub))
        Check(Util.ActTask = 3, "renewals went on after the window was closed: ActTask " & Util.ActTask)
    End Sub

    Public Sub TestInstallKeyIsCheckedAndRefused()
        File.Delete(licenceFile)
        File.Delete(logFile)
        ' Install task 4 is expected to set fromInstall and turn the task into 1, activation, with
        ' key entry shown.
        RunProgram({"Standalone", "4"}, OnForm("MainForm", Sub(f)
                Check(Util.fromInstall AndAlso Util.ActTask = 1 AndAlso Ctl(f, "textBoxEid").Visible, "key entry is not shown")
                Ctl(f, "textBoxEid").Text = "INST-KEY"
                DirectCast(Ctl(f, "btnActivation"), Button).PerformClick()
                ' The refusal carries error 621 from the server, so it must not be taken to mean
                ' the server could not be reached.
                Check(Not Util.serverNotFound AndAlso ShownText().Contains("Error-code: 621"), "refusal not shown: " & ShownText())
                Check(f.Visible AndAlso Ctl(f, "btnActivation").Visible AndAlso Ctl(f, "textBoxEid").Text = "", "form did not stay open for another key")
                f.Close()
            End Sub))
        Check(File.ReadAllText(logFile).Contains("Key: INST-KEY"), "refusal not logged")
    End Sub
End Module
