' The rules the jobs rest on: stored keys, ticket conversions, the task choice and the licence tag.
Module RuleTests
    ''' <summary>
    ''' The same licence file as in JobTests; TaskFor writes or deletes it to set up each case.
    ''' </summary>
    Private ReadOnly licenceFile As String = Path.Combine(Directory.GetParent(Application.StartupPath).FullName, "lservrc")

    ''' <summary>
    ''' For a standalone licence the second key replaces the first under the single EID entry, so
    ''' the read gives "second".
    ''' </summary>
    Public Sub TestStandaloneKeyIsStoredReadAndRemoved()
        Util.ActLicenseType = "Standalone" : Util.ActTask = 1 : Util.errorCode = 0
        Util.addKeyInConfig("EID", "first")
        Util.addKeyInConfig("EID", "second")
        Dim value As String = ""
        Check(Util.readKeyInConfig("EID", value) AndAlso value = "second", "read " & value)
        ' After error 141 during a revoke the key is kept for a later run.
        Util.errorCode = 141 : Util.ActTask = Util.eAction.Revoke
        ' Only the error code differs from the removal that follows, so the pair shows that error
        ' 141 during a revoke is what keeps the key.
        Util.removeKeyInConfig("EID")
        Check(Util.readKeyInConfig("EID", value), "key removed after error 141")
        Util.errorCode = 0
        Util.removeKeyInConfig("EID")
        Check(Not Util.readKeyInConfig("EID", value), "key not removed")
    End Sub

    Public Sub TestNetworkKeysGoToNumberedEntries()
        Util.ActLicenseType = "Network" : Util.fromUninstall = False
        ' Each network key goes to the next numbered entry, so the XPath reads below expect EID1
        ' for the first key and EID2 for the second, read straight from the settings file.
        Util.addKeyInConfig("EID", "NET-A")
        Util.addKeyInConfig("EID", "NET-B")
        Dim doc As New Xml.XmlDocument
        doc.Load(Util.configFileName)
        Check(doc.SelectSingleNode("//add[@key='EID1']/@value").Value = "NET-A" AndAlso doc.SelectSingleNode("//add[@key='EID2']/@value").Value = "NET-B", doc.OuterXml)
        ' Every stored network key is refused by the server, so none counts as activated.
        Check(Not Util.readKeyInConfig("EID", ""), "refused keys counted")
        Check(ShownText().Contains("No Activation Key found"), ShownText())
        ' Removed by number, as they were stored, so that later tests start without network keys.
        Util.removeKeyInConfig("EID1") : Util.removeKeyInConfig("EID2")
    End Sub

    Public Sub TestTicketBytesRoundTrip()
        ' Each byte is written as a signed value: 200 becomes 200 - 256 = -56, while 1 and 0 stay
        ' as they are.
        Check(Util.getStringFromByte(New Byte() {1, 200, 0}) = "1,-56,0", Util.getStringFromByte(New Byte() {1, 200, 0}))
        ' Parsing is expected to skip the brackets, spaces and line break and to map -56 back to
        ' 200, so the two conversions round-trip.
        Dim bytes = Util.getByteArrayFromString("[1, -56," & vbCrLf & " 0]")
        Check(bytes.SequenceEqual(New Byte() {1, 200, 0}), String.Join(",", bytes))
        Dim threw = False
        Try
            ' Unsigned text is refused: 200 lies outside -128 to 127 and is expected to raise
            ' OverflowException rather than wrap.
            Util.getByteArrayFromString("1,200")
        Catch ex As OverflowException
            threw = True
        End Try
        Check(threw, "200 is not a signed byte")
    End Sub

    ''' <summary>
    ''' Sets the licence type and the three start flags, makes the licence file exist or not, and
    ''' returns the task DetermineTask picks; ActTask is zeroed first so the result can come only
    ''' from that call.
    ''' </summary>
    Private Function TaskFor(ByVal type As String, ByVal licenceExists As Boolean, Optional ByVal install As Boolean = False, Optional ByVal uninstall As Boolean = False, Optional ByVal commandLine As Boolean = False) As Integer
        Util.ActLicenseType = type
        Util.fromInstall = install : Util.fromUninstall = uninstall : Util.fromCommandLine = commandLine
        Util.ActTask = 0
        If licenceExists Then File.WriteAllText(licenceFile, "licence") Else File.Delete(licenceFile)
        Util.DetermineTask()
        ' The file and the flags are reset after each case, so the next case and later tests start
        ' with no licence file and no flag set.
        File.Delete(licenceFile)
        Util.fromInstall = False : Util.fromUninstall = False : Util.fromCommandLine = False
        Return Util.ActTask
    End Function

    Public Sub TestDetermineTaskBranches()
        ' The stored standalone key is removed first, so that the case of a licence file without a
        ' stored key really has none.
        Util.ActLicenseType = "Standalone" : Util.removeKeyInConfig("EID")
        Check(TaskFor("Standalone", False) = Util.eAction.Activate, "no licence file")
        Check(TaskFor("Standalone", False, uninstall:=True) = Util.eAction.DoNothing, "uninstall without licence")
        Check(TaskFor("Standalone", False, commandLine:=True) = Util.eAction.EIDFromCommandLine, "command line")
        Check(TaskFor("Standalone", True, install:=True) = Util.eAction.DoNothing, "install over a licence")
        Check(TaskFor("Standalone", True) = Util.eAction.DoNothing AndAlso ShownText().Contains("not web activated"), "licence without key: " & ShownText())
        Check(TaskFor("Network", False, install:=True) = Util.eAction.Activate, "network install")
        Check(TaskFor("Network", False, commandLine:=True) = Util.eAction.EIDFromCommandLine, "network command line")
    End Sub

    Public Sub TestLicenceTagFollowsTheLicence()
        ' SCheckLL ends its tag with Hex(sum), so the last space-separated token of each result is
        ' that hex sum followed by CRLF.
        CheckSum.SCheckLL("FEATURE A")
        Dim first = Util.postLicense
        CheckSum.SCheckLL("FEATURE B")
        Dim lines = first.Split({vbCrLf}, StringSplitOptions.None)
        Check(lines(0) = "FEATURE A" AndAlso lines(1).StartsWith("#LL_LASTMODIFIED "), first)
        Check(Util.postLicense.StartsWith("FEATURE B" & vbCrLf & "#LL_LASTMODIFIED "), Util.postLicense)
        ' The two licences differ only in their last character, by 1; each of the 19 stamp
        ' characters then multiplies that difference by 31, and since 31^19 is odd it cannot
        ' vanish modulo 2^32, so the sums differ at least when both calls fall in the same second.
        Check(first.Split(" "c).Last() <> Util.postLicense.Split(" "c).Last(), "the tag does not change with the licence")
    End Sub
End Module
