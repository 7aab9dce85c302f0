' One test a job, each starting the program through Program.Main as its command line would.
Module JobTests
    Private ReadOnly logFile As String = Path.Combine(Application.StartupPath, "LicenseError.log")
    Private ReadOnly licenceFile As String = Path.Combine(Directory.GetParent(Application.StartupPath).FullName, "lservrc")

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
                Ctl(f, "textBoxEid").Text = "  KEY-123  "
                DirectCast(Ctl(f, "btnActivation"), Button).PerformClick()
                Check(ShownText().Contains("Key does not exist") AndAlso ShownText().Contains("Error-code: 621"), "refusal not shown: " & ShownText())
                Check(f.Visible AndAlso Ctl(f, "grpActRevoke").Visible AndAlso Ctl(f, "textBoxEid").Text = "", "form did not stay open for another key")
                f.Close()
            End Sub))
        Dim log = File.ReadAllText(logFile)
        Check(log.Contains("StandaloneKey") AndAlso log.Contains("EMS Error:") AndAlso log.Contains("Key: KEY-123"), "log: " & log)
        Check(Not File.Exists(licenceFile), "a licence file was written for a refused key")
    End Sub

    Public Sub TestEmptyKeyAsksForKey()
        File.Delete(licenceFile)
        RunProgram({"Standalone", "1"}, OnForm("MainForm", Sub(f)
                Ctl(f, "textBoxEid").Text = "   "
                DirectCast(Ctl(f, "btnActivation"), Button).PerformClick()
                Check(ShownText().Contains("Please enter Activation Key"), ShownText())
                Check(Not ShownText().Contains("Error-code"), "the server was asked: " & ShownText())
                f.Close()
            End Sub))
    End Sub

    Public Sub TestNetworkTaskFormLeadsToNetworkKeyEntry()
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
        RunProgram({"Network", "1"}, OnForm("NetTaskForm", Sub(f) DirectCast(Ctl(f, "butCancel"), Button).PerformClick()))
        Check(Util.ActTask = 99, "ActTask " & Util.ActTask)
    End Sub

    Public Sub TestUninstallWithStoredKeyClearsRefusedLicence()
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
        RunProgram({"Standalone", "6", "CMD-KEY"}, OnForm("MainForm", Sub(f)
                Check(Util.ActTask = 6, "ActTask " & Util.ActTask)
                Check(ShownText().Contains("Key: CMD-KEY"), "key not tried: " & ShownText())
                Check(Ctl(f, "grpActRevoke").Visible AndAlso Ctl(f, "textBoxEid").Text = "", "form not ready for another key")
                f.Close()
            End Sub))
        Check(File.ReadAllText(logFile).Contains("Key: CMD-KEY"), "refusal not logged")
    End Sub
End Module
