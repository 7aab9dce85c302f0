' Holds the shared state and helpers for activating, renewing and deactivating licenses through
' Sentinel EMS and the local Sentinel RMS license manager. Module fields carry the current
' entitlement, the matched activations, the session token, the machine lock code and the chosen
' task between calls. Initialize must run first, because it sets the executable folder and the
' first part of px. DetermineTask then authenticates the stored key and loads entitlement details,
' and GetLineItemInfo and GetLicenseModelInfo fill oneEntitlement and compute lockingCode.
' getActivationsForEID matches server activations to that lock code, and deleteNetLicense and
' isValidLicense contact the license manager whose host CheckLicenseServer recorded. Keys live as
' appSettings entries in the executable's config file, and both services' errors pass through
' HandleEMSError or HandleRMSError, which record errorCode, usually show a dialog and append to
' the log.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Text
Imports SentinelRMSCore
Imports SentinelRMSCore.Structs

Module Util
    ''' <summary>
    ''' Fills a SYSTEM_INFO in place through kernel32; the structure's fields are marshalled in
    ''' declaration order, so that order must match the native layout.
    ''' </summary>
    Public Declare Sub GetNativeSystemInfo Lib "kernel32" (ByRef lpSystemInfo As SYSTEM_INFO)
    Private Const LS_INSUFFICIENTUNITS As UInt32 = &HC8001002UI
    Private Const LS_NOLICENSESAVAILABLE As UInt32 = &HC8001006UI
    Private Const LS_LICENSE_EXPIRED As UInt32 = &HC800100DUI
    Private Const ERR_KEY_INFO_SUCCESS As Integer = 0
    Public Const VLS_OFF As Integer = 0
    Public Const VLS_ON As Integer = 1
    Public Const MAX_PERMISSION_TKT_LEN As Integer = 7000
    Public Const MAX_REVOCATION_TKT_LEN As Integer = 7000
    ''' <summary>
    ''' The entitlement being worked on: GetLineItemInfo and GetLicenseModelInfo fill it by
    ''' reference, and HandleRMSError reads its product name and version for the in-use message.
    ''' </summary>
    Friend oneEntitlement As Entitlement
    ''' <summary>
    ''' Filled by ReadAppSettings from index 1 up to nEID; slot 0 is never written.
    ''' </summary>
    Friend Entitlements() As Entitlement
    Friend nEID As Integer
    Friend oneActivation As Activation
    ''' <summary>
    ''' Filled by getActivationsForEID from index 1 up to nAID; nAID isn't reset there, so repeated
    ''' calls append after earlier entries.
    ''' </summary>
    Friend Activations() As Activation
    Friend nAID As Integer
    Friend ActivationError As Boolean
    Friend FVsDeleted() As String
    Friend nDeleted As Integer
    Friend Server As String
    Friend SSLServer As String
    ''' <summary>
    ''' Host of the license manager, set by CheckLicenseServer from the server info;
    ''' deleteNetLicense and isValidLicense contact this host for Network licenses.
    ''' </summary>
    Friend hostName As String
    ''' <summary>
    ''' This machine's lock code, set by GetLineItemInfo through getLockCode; getActivationsForEID
    ''' counts only activations whose locking value equals it.
    ''' </summary>
    Friend lockingCode As String
    Friend computerName As String
    Friend IPAddress As String
    Friend ActString As String
    Friend License As String
    Friend ActivatedLockingCode As String
    ''' <summary>
    ''' Set True by GetLicenseModelInfo when the model's LICENSE_VERSION is "15"; nothing here sets
    ''' it back to False.
    ''' </summary>
    Friend RMS86License As Boolean
    ''' <summary>
    ''' Set by CheckLicenseServer to True when the server version works out to 8.6 or more.
    ''' </summary>
    Friend LM86Server As Boolean
    ''' <summary>
    ''' Last code recorded by HandleEMSError or HandleRMSError; removeKeyInConfig reads it to keep a
    ''' key after error 141 during Revoke.
    ''' </summary>
    Friend errorCode As Integer
    ''' <summary>
    ''' Set True by getLockCode when the SDK can't supply the required locking selector.
    ''' </summary>
    Friend CloseApp As Boolean
    ''' <summary>
    ''' While True, HandleEMSError shows the expired-key error 657, which is otherwise only logged.
    ''' </summary>
    Friend firstCall As Boolean
    Friend AllLicensesInUse As Boolean
    Friend LicenseExpired As Boolean
    ''' <summary>
    ''' Written by isValidLicense from the handle of a granted request.
    ''' </summary>
    Friend totalKeysIssued As Integer
    ''' <summary>
    ''' Shared SDK instance used by isValidLicense and CheckLicenseServer; getLockCode,
    ''' getMachineInfo and deleteNetLicense each create their own.
    ''' </summary>
    Friend Obj_RMSDKCore As RMSDKCore = New RMSDKCore
    Friend postLicense As String = ""
    ''' <summary>
    ''' Every EMS call goes through this one wrapper, which hands back responses as XmlDocument.
    ''' </summary>
    Friend emsWrapper As EMSWrapper(Of System.Xml.XmlDocument) = New EMSWrapper(Of System.Xml.XmlDocument)
    ''' <summary>
    ''' Replaced on each successful authenticate together with token, so later EMS calls run in the
    ''' session of the last key that logged in.
    ''' </summary>
    Friend SessionId As String = Nothing
    Friend token As EMSToken
    Friend EID As String = ""
    ''' <summary>
    ''' Built in pieces: Initialize sets the start, and DetermineTask and CheckVersionCompatibility
    ''' append to it each time they run; GetLicenseModelInfo passes it to verifyLogin.
    ''' </summary>
    Friend px As String
    Friend py As String
    ''' <summary>
    ''' "Standalone" or "Network" picks the branch in most methods; any other value makes them skip
    ''' the type-specific work.
    ''' </summary>
    Friend ActLicenseType As String
    ''' <summary>
    ''' Holds an eAction value, chosen by DetermineTask or DetermineUninstallTask and read by later
    ''' steps and the error handlers.
    ''' </summary>
    Friend ActTask As Integer
    ''' <summary>
    ''' Values kept in ActTask; DoNothing is 99 so it stays apart from the working tasks 1 to 9.
    ''' </summary>
    Public Enum eAction
        Activate = 1
        Revoke = 2
        Renew = 3
        InstallActivate = 4
        UnInstallDeactivate = 5
        EIDFromCommandLine = 6
        DeactivateActivate = 7
        RenewActivate = 8
        Renewed = 9
        DoNothing = 99
    End Enum
    ''' <summary>
    ''' Login id that GetLicenseModelInfo passes to verifyLogin together with px.
    ''' </summary>
    Friend Const EMSIn As String = "<EMS_LOGIN_ID>"
    ''' <summary>
    ''' File name that GetLicenseStoragePath joins to a folder to form LicStoragePath.
    ''' </summary>
    Friend Const LICENSE_STORAGE As String = "lservrc"
    Friend LicStoragePath As String
    ''' <summary>
    ''' The config file next to the executable; addKeyInConfig, removeKeyInConfig and
    ''' readKeyInConfig edit it as raw XML rather than through the Configuration API.
    ''' </summary>
    Friend configFileName As String = Application.ExecutablePath + ".config"
    Friend MAX_NUMBER_EID As Object = 100
    Friend quantityChosen As String
    Friend serverNotFound As Boolean
    ''' <summary>
    ''' Together with fromUninstall and fromCommandLine, these flags tell DetermineTask how the tool
    ''' was started.
    ''' </summary>
    Friend fromInstall As Boolean
    Friend fromUninstall As Boolean
    Friend fromCommandLine As Boolean
    ''' <summary>
    ''' WriteErrorLog takes a fresh file number for each entry and appends to LogFileName, which
    ''' must be set before any error is handled.
    ''' </summary>
    Friend LogFileNumber As Integer
    Friend LogFileName As String
    Friend FormCancelled As Boolean
    ''' <summary>
    ''' Set by Initialize with a trailing backslash so LoadDLL can append a file name directly.
    ''' </summary>
    Friend ExecutableFilePath As String
    Friend OS64Flag As Boolean
    Friend hlSAPIdll As Integer
    Friend hlRMSCOREdll As Integer
    ''' <summary>
    ''' ANSI LoadLibrary; it returns 0 when the library can't be loaded, which LoadDLL tests.
    ''' </summary>
    Public Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Public Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer

    'System Info Structure and Function
    Public Structure SYSTEM_INFO
        Dim dwOemID As Integer
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As Integer
        Dim lpMaximumApplicationAddress As Integer
        Dim dwActiveProcessorMask As Integer
        Dim dwNumberOfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim dwReserved As Integer
    End Structure
    ''' <summary>
    ''' Entitlement and line-item details as read from EMS; quantities stay as text except
    ''' quantityActivated, which getActivationsForEID sums.
    ''' </summary>
    Public Structure Entitlement
        Public EID As String
        Public key As String
        Public EIDendDate As Date
        Public XMLEIDendDate As String
        Public LineItemId As String
        Public licenseType As String
        Public EMSProductName As String
        Public EMSProductVersion As String
        Public featureName As String
        Public featureVersion As String
        Public endDate As Date
        Public lockingCriteria As String
        Public quantity As String
        Public remainingQuantity As String
        Public quantityActivated As Integer
        Public trial As Boolean
        ''' <summary>
        ''' Resets every field; both dates become the current time rather than an empty date, so an
        ''' unfilled date compares as now.
        ''' </summary>
        Public Sub initialize()
            EID = ""
            key = ""
            EIDendDate = Date.Now
            XMLEIDendDate = ""
            LineItemId = ""
            licenseType = ""
            EMSProductName = ""
            EMSProductVersion = ""
            featureName = ""
            featureVersion = ""
            endDate = Date.Now
            lockingCriteria = ""
            quantity = ""
            remainingQuantity = ""
            quantityActivated = 0
            trial = False
        End Sub
    End Structure

    ''' <summary>
    ''' One server activation that matches this machine's lock code, as recorded by
    ''' getActivationsForEID; the Revoke, Renew and Renewed flags start False.
    ''' </summary>
    Public Structure Activation
        Public AID As String
        Public EID As String
        Public activationID As Integer
        Public quantityActivated As Integer
        Public licenseString As String
        Public lockingCode As String
        Public Revoke As Boolean
        Public Renew As Boolean
        Public Renewed As Boolean
        Public Sub initialize()
            AID = ""
            EID = ""
            activationID = 0
            quantityActivated = 0
            licenseString = ""
            lockingCode = ""
            Revoke = False
            Renew = False
            Renewed = False
        End Sub
    End Structure

    ''' <summary>
    ''' Hides the form, gives it the main form's icon and centres it in the primary screen's working
    ''' area, e.g. a working width of 1920 and a form width of 400 give Left = 760. A form named
    ''' "MainForm" must be open, or MForm is Nothing and reading its Icon throws.
    ''' </summary>
    Public Sub CenterForm(ByRef x As Form, Optional ByVal KeepInvisible As Boolean = False)
        x.Visible = False
        Dim MForm As MainForm
        MForm = Application.OpenForms("MainForm")
        x.Icon = MForm.Icon
        x.Left = (Screen.PrimaryScreen.WorkingArea.Width - x.Width) / 2
        x.Top = (Screen.PrimaryScreen.WorkingArea.Height - x.Height) / 2
    End Sub
    ''' <summary>
    ''' Completes px, logs in with the stored EID and loads its license model; a failed login or
    ''' model load sets DoNothing, and every other path leaves ActTask as it was.
    ''' </summary>
    Public Sub CheckVersionCompatibility()
        px = px + "<PASSWORD_PART_B>"
        Dim entId As String = authenticate(EID)
        ' authenticate returns "" both after a reported EMS error and when the reply has no entId.
        If entId.Equals("") Then
            ActTask = eAction.DoNothing
            Return
        End If
        Dim xmlDoc As New System.Xml.XmlDocument
        ' Integer.Parse throws FormatException on a non-numeric entitlement id; nothing here
        ' catches it.
        xmlDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
        If readXMLNode(xmlDoc, "stat", False).Equals("ok") Then
            oneEntitlement.initialize()
            If GetLicenseModelInfo(xmlDoc, oneEntitlement) = False Then
                ActTask = eAction.DoNothing
                Return
            End If
            Dim cmpVer As String = Application.ProductVersion
            If RMS86License Then
                If Application.ProductVersion < cmpVer Then
                    ActTask = eAction.DoNothing
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Sets ActTask from the license type, the start-up flags, whether the license file exists and
    ''' the stored key's state on EMS. On paths where a lookup fails without an exception, ActTask
    ''' keeps its previous value. EMS exceptions end in DoNothing.
    ''' </summary>
    Public Sub DetermineTask()
        Try
            If ActLicenseType = "Standalone" Then
                GetLicenseStoragePath()
                ' px must be complete before GetLineItemInfo reaches GetLicenseModelInfo, which
                ' logs in with it.
                px = px + "<PASSWORD_PART_B>"
                ' Without a license file there is nothing to deactivate or renew: an uninstall
                ' does nothing, and any other run goes to activation, using the command-line key
                ' when one was given.
                If Not File.Exists(LicStoragePath) Then
                    If fromUninstall Then
                        ActTask = eAction.DoNothing
                    ElseIf fromCommandLine Then
                        ActTask = eAction.EIDFromCommandLine
                    Else
                        ActTask = eAction.Activate
                    End If
                ElseIf fromInstall Then
                    ActTask = eAction.DoNothing
                Else
                    ' A license file with no EID entry can't be tied to an EMS key; the message is
                    ' suppressed during uninstall so it doesn't interrupt it.
                    If Not readKeyInConfig("EID", EID) Then
                        If Not fromUninstall Then
                            MessageBox.Show("This license was not web activated and cannot be deactivated or renewed using this tool.  Please contact license@softwarevendor.example for help.", "Standalone License Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        ActTask = eAction.DoNothing
                    Else
                        Dim entId As String = authenticate(EID)
                        ' A failed login removes both the license file and the EID entry, so the
                        ' next run finds no file and goes to activation.
                        If entId.Equals("") Then
                            ActTask = eAction.DoNothing
                            File.Delete(LicStoragePath)
                            removeKeyInConfig("EID")
                            Exit Sub
                        End If

                        Dim xmlDoc As New System.Xml.XmlDocument
                        xmlDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
                        If readXMLNode(xmlDoc, "stat", False).Equals("ok") Then
                            oneEntitlement.initialize()
                            ' GetLineItemInfo also computes lockingCode; if it fails, or stat
                            ' isn't "ok", no branch below sets ActTask.
                            If GetLineItemInfo(entId, xmlDoc, oneEntitlement) Then
                                ' A trial license is never offered renewal and goes straight to
                                ' deactivation.
                                If oneEntitlement.trial Then
                                    ActTask = eAction.Revoke
                                Else

                                    If fromUninstall Then
                                        ActTask = eAction.Revoke
                                        MessageBox.Show("The License for this product is activated and will be deactivated by the Uninstallation.", "License Deactivation ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Else
                                        ' Renewal is considered only when the line item ends
                                        ' within 30 days: an end 20 days from today is before
                                        ' today plus 30, while one 45 days away goes directly to
                                        ' Revoke.
                                        If oneEntitlement.endDate < Today.AddDays(30) Then
                                            ' Equal line-item and entitlement end dates leave no
                                            ' entitlement time to renew into, so only deactivation
                                            ' is offered.
                                            If oneEntitlement.endDate = oneEntitlement.EIDendDate Then
                                                MessageBox.Show("Your Standalone license is not renewable and will expire on " & oneEntitlement.endDate & ".", "License Renewal", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                ActTask = eAction.Revoke
                                            Else
                                                If MessageBox.Show("Your Standalone license will expire on " & oneEntitlement.endDate & ControlChars.NewLine & "Do you want to Renew your license now?", "License Renewal", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                    ActTask = eAction.Renew
                                                Else
                                                    ActTask = eAction.Revoke
                                                End If
                                            End If
                                        Else
                                            ActTask = eAction.Revoke
                                        End If

                                    End If

                                End If
                            End If
                        End If

                    End If
                End If
                Return
            Else
                ' For Network licenses px is completed the same way before any model lookup.
                px = px + "<PASSWORD_PART_B>"
                If fromInstall Then
                    ActTask = eAction.Activate
                Else
                    If fromCommandLine Then
                        ActTask = eAction.EIDFromCommandLine
                    Else
                        If fromUninstall Then
                            ' For Network, readKeyInConfig returns True only when ReadAppSettings
                            ' found at least one stored key whose entitlement still allows
                            ' activation.
                            If Not readKeyInConfig("EID", EID) Then
                                ActTask = eAction.DoNothing
                            Else
                                MessageBox.Show("Network Licenses are activated and will be deactivated by this Uninstallation.", "License Deactivation ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                ActTask = eAction.Revoke
                            End If
                        Else
                            ' An interactive Network run without start-up flags shows NetTaskForm
                            ' modally; this method sets no ActTask on that path.
                            Dim f As NetTaskForm = New NetTaskForm
                            f.ShowDialog()
                            f.Dispose()
                        End If

                    End If
                End If

                Return
            End If
        Catch ex As EMSException
            ' Catches EMS exceptions from calls made directly here, such as
            ' getEntitlementDetailsById; they are reported, and the run ends with DoNothing.
            HandleEMSError(ex)
            ActTask = eAction.DoNothing
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Chooses Revoke whenever readKeyInConfig finds a stored key, after telling the user, and
    ''' DoNothing otherwise; nothing is checked on EMS here.
    ''' </summary>
    Public Sub DetermineUninstallTask()
        If readKeyInConfig("EID", EID) Then
            If ActLicenseType = "Standalone" Then
                ' Sets LicStoragePath, which the Standalone deactivation needs.
                GetLicenseStoragePath()
                MessageBox.Show("The License for this product is activated and will be deactivated by the Uninstallation.", "License Deactivation ", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Else
                MessageBox.Show("Network Licenses are activated and will be deactivated by this Uninstallation.", "License Deactivation ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ActTask = eAction.Revoke
        Else
            ActTask = eAction.DoNothing
        End If
        Return
    End Sub
    ''' <summary>
    ''' Logs in to EMS with an activation key, replaces SessionId and the module token with the new
    ''' session, and returns the entitlement id as text. On an EMSException it reports through
    ''' HandleEMSError and returns "".
    ''' </summary>
    Public Function authenticate(ByVal EID As String) As String
        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc = emsWrapper.loginByEID(token, EID)
            ' Update session and token
            SessionId = readXMLNode(xmlDoc, "sessionId", False)
            token = New EMSToken(SessionId)
            authenticate = readXMLNode(xmlDoc, "entId", False)
        Catch ex As EMSException
            HandleEMSError(ex)
            authenticate = ""
        End Try

    End Function
    ''' <summary>
    ''' Returns the text, or the inner markup when getXML is True, of the first element with that
    ''' tag anywhere in the document. It returns "" when there is none, so callers can't tell a
    ''' missing element from an empty one.
    ''' </summary>
    Public Function readXMLNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal nodeName As String, Optional ByVal getXML As Boolean = False) As String
        Dim xmlNode As System.Xml.XmlNodeList
        xmlNode = xmlDoc.GetElementsByTagName(nodeName)
        If xmlNode.Count > 0 Then
            If getXML Then
                Return xmlNode.Item(0).InnerXml
            Else
                Return xmlNode.Item(0).InnerText
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Stores a key through the Configuration API and through addKeyInConfig's direct XML edit.
    ''' Standalone writes the key as given; Network adds the value under the lowest unused EIDn.
    ''' Configuration errors are only written to the console.
    ''' </summary>
    Public Sub AddUpdateAppSettings(ByVal key As String, ByVal value As String)
        Try
            Dim configFile = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None)
            Dim settings = configFile.AppSettings.Settings
            Dim strEID As String

            If ActLicenseType = "Standalone" Then
                addKeyInConfig(key, value)
            ElseIf ActLicenseType = "Network" Then
                Dim i As Integer = 0
                Do
                    i = i + 1
                    strEID = "EID" & i
                Loop Until IsNothing(settings.Item((strEID)))
                settings.Add(strEID, value)
                addKeyInConfig(key, value)
            End If

            ' Modified mode writes only changed settings; RefreshSection makes
            ' ConfigurationManager.AppSettings read the file again instead of its cached copy.
            configFile.Save(ConfigurationSaveMode.Modified)
            ConfigurationManager.RefreshSection(configFile.AppSettings.SectionInformation.Name)
            Dim appSettings = ConfigurationManager.AppSettings
        Catch ex As ConfigurationErrorsException
            Console.WriteLine("Error writing app settings")
        End Try
    End Sub
    ''' <summary>
    ''' Edits the config file as XML. Setting XmlResolver to Nothing keeps Load from fetching any
    ''' external resources the file refers to.
    ''' </summary>
    Public Sub addKeyInConfig(ByVal key As String, ByVal value As String)
        Dim oDoc As New Xml.XmlDocument
        oDoc.XmlResolver = Nothing
        oDoc.Load(configFileName)
        Dim oAppSettings As System.Xml.XmlNode = oDoc.SelectSingleNode("/configuration/appSettings")
        Dim AddNode As Xml.XmlElement
        Dim i As Integer
        Dim strEID As String
        If ActLicenseType = "Standalone" Then
            ' The "//add" path matches an add element with this key anywhere in the file, not only
            ' under appSettings.
            AddNode = oDoc.SelectSingleNode("//add[@key='" & key & "']")
            'Add New Key if it doesn't exist
            If AddNode Is Nothing Then
                AddNode = oDoc.CreateElement("add")
                oAppSettings.AppendChild(AddNode)
                AddNode.SetAttribute("key", key)
            End If
            ' An existing value is overwritten. A new element gets key before value, which is the
            ' attribute order that readKeyInConfig's text slicing relies on.
            AddNode.SetAttribute("value", value)
            oDoc.Save(configFileName)
        ElseIf ActLicenseType = "Network" Then
            ' For Network the key parameter is ignored and the value goes to the first unused
            ' EIDn, as in AddUpdateAppSettings.
            i = 0                                               ' Index
            Do
                i = i + 1                                       ' Increment Index
                strEID = "EID" & i      ' Key
                AddNode = oDoc.SelectSingleNode("//add[@key='" & strEID & "']")
            Loop Until AddNode Is Nothing                       ' Loop unless a valid location is found
            AddNode = oDoc.CreateElement("add")
            oAppSettings.AppendChild(AddNode)
            AddNode.SetAttribute("key", strEID)
            AddNode.SetAttribute("value", value)
            oDoc.Save(configFileName)

            'Refresh the configuration file
            ConfigurationManager.RefreshSection("appSettings")
            Dim appSettings = ConfigurationManager.AppSettings
        End If
    End Sub
    ''' <summary>
    ''' Removes the first add element for the key and saves; a missing key leaves the file
    ''' untouched.
    ''' </summary>
    Public Sub removeKeyInConfig(ByVal key As String)
        ' After error 141 during Revoke (reported by HandleRMSError as license in use) the key is
        ' kept, so the license can still be deactivated on a later run.
        If errorCode = 141 And ActTask = eAction.Revoke Then
            Return
        End If
        Dim oDoc As New Xml.XmlDocument
        oDoc.XmlResolver = Nothing
        oDoc.Load(configFileName)
        Dim oAppSettings As System.Xml.XmlNode = oDoc.SelectSingleNode("/configuration/appSettings")
        If oDoc.SelectSingleNode("//add[@key='" & key & "']") IsNot Nothing Then
            oAppSettings.RemoveChild(oDoc.SelectSingleNode("//add[@key='" & key & "']"))
            oDoc.Save(configFileName)
        End If
    End Sub
    ''' <summary>
    ''' Tells whether a stored key exists. Standalone returns its value through value; Network
    ''' rebuilds Entitlements and leaves value untouched; any other license type returns True
    ''' unchanged. A missing config file gives False.
    ''' </summary>
    Public Function readKeyInConfig(ByVal key As String, ByRef value As String) As Boolean
        If Not File.Exists(configFileName) Then
            Return False
        End If
        Dim oDoc As New Xml.XmlDocument
        oDoc.XmlResolver = Nothing
        oDoc.Load(configFileName)
        Dim oAppSettings As System.Xml.XmlNode = oDoc.SelectSingleNode("/configuration/appSettings")
        Dim oNode As Xml.XmlNode

        If ActLicenseType = "Standalone" Then
            oNode = oDoc.SelectSingleNode("//add[@key='" & key & "']")
            If Not oNode Is Nothing Then
                ' The value is sliced from the serialized element: for <add key="EID" value="abc"
                ' />, i is 16, Mid starts at 23 and takes 29 - 26 = 3 characters, giving "abc".
                ' This works only while value is the last attribute and the element ends with a
                ' quote, a space and "/>".
                value = oNode.OuterXml
                Dim i As Integer
                i = InStr(value, "value")
                If i = 0 Then
                    Return False

                Else
                    value = Mid(value, i + 7, Len(value) - (i + 10))
                    Return True
                End If

            Else
                Return False
            End If
        ElseIf ActLicenseType = "Network" Then
            ' ReadAppSettings keeps only entries named like EIDn and skips the plain key itself.
            ReadAppSettings(key)
            ' nEID of 0 means no stored key logged in with activation still allowed; the message
            ' is suppressed during uninstall.
            If nEID = 0 Then
                If Not fromUninstall Then
                    MessageBox.Show("No Activation Key found, please contact your administrator.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                Return False
            End If
            Return True
        End If
        Return True
    End Function
    ''' <summary>
    ''' Records the SDK error code in errorCode, builds a message from it, shows it and logs it.
    ''' Code 141 gets product-specific text only during Revoke, and 231 gets fixed text.
    ''' </summary>
    Public Sub HandleRMSError(ByVal ex As RMSException.RMSLicenseCoreException)
        Dim errorMsg As String

        errorCode = CInt(ex.getErrorCode())
        Select Case ex.getErrorCode()
            Case 141
                If ActTask = eAction.Revoke Then
                    errorMsg = "License  for " & oneEntitlement.EMSProductName & " " & oneEntitlement.EMSProductVersion & " is in use and cannot be deactivated."
                Else
                    errorMsg = ex.getErrorMessage
                End If
            Case 231 'VLS_MISMATCH
                errorMsg = "Vendor ID mismatch. The permission ticket cannot be used for revoking licenses of other vendors."
            Case Else
                errorMsg = ex.getErrorMessage
        End Select
        errorMsg = errorMsg & "   Error-code: " & ex.getErrorCode()
        ' Error 141 during Renew is logged but not shown.
        If ex.getErrorCode() = 141 And ActTask = eAction.Renew Then
            ' Not display error message
        Else
            MessageBox.Show(errorMsg, "Licensing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        WriteErrorLog("RMS", errorMsg)
    End Sub
    ''' <summary>
    ''' Maps known EMS codes to user messages, appends the code and the current EID, then shows and
    ''' logs the result.
    ''' </summary>
    Public Sub HandleEMSError(ByVal ex As EMSException)

        Dim errorMsg As String
        errorCode = CInt(ex.errorCode)
        Select Case ex.errorCode
            Case 618 'invalid line item, no line item with that activation key
                errorMsg = "Could not find the Activation Key line item."
            Case 621 'invalid key
                errorMsg = "Key does not exist. Try again with a correct Activation Key."
            Case 626 'line item not network activatable
                errorMsg = "Activation is not allowed for this Key."
            Case 650
                errorMsg = "The Activation Key can not be null."
            Case 652 'pending deactivation
                errorMsg = "Deactivation is not allowed. The Activation Key already has a pending deactivation." & "The pending deactivation must be completed first.  Please contact license@softwarevendor.example for help."
            Case 653 'Key already completely revoked (deactivated)
                errorMsg = "Deactivation is not allowed. The Activation Key has already been completely revoked."
            Case 656 'Key Start Date has not occured yet
                errorMsg = "The Activation Key Start Date has not occurred yet."
            Case 657 'key is expired
                errorMsg = "The following Activation Key has expired"
            Case 658 'key is in draft state
                errorMsg = "The Activation Key is in the draft stage."
            Case 659 'key is Unavailable
                errorMsg = "The Activation Key is unavailable.  Contact the system administrator for assistance."
            Case 702 'invalid action for renew
                errorMsg = "Deactivation is not allowed for this Activation Key."
            Case 827 'renew end date is before current license expiration date
                errorMsg = "The end date must be ahead of the Activation Key end date."
            Case 831 'could not create license with the given parameters.  qty
                errorMsg = "Activation not allowed as remaining quantity is 0."
            Case Else
                errorMsg = ex.errorDesc
        End Select
        errorMsg = errorMsg & "   Error-code: " & ex.errorCode
        errorMsg = errorMsg & Environment.NewLine & "Key: " & EID
        ' Error 657 (expired) is shown only while firstCall is True, and errorCode is then reset
        ' to 0. Error 831 is never shown, but every case is still logged.
        If errorCode = 657 And firstCall = True Then
            MessageBox.Show(errorMsg, "Licensing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            errorCode = 0
        ElseIf ex.errorCode <> 657 And ex.errorCode <> 831 Then
            MessageBox.Show(errorMsg, "Licensing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        WriteErrorLog("EMS", errorMsg)
    End Sub
    ''' <summary>
    ''' Reinterprets each byte as signed and joins the values with commas, so {1, 200} becomes
    ''' "1,-56"; an empty array gives "".
    ''' </summary>
    Public Function getStringFromByte(ByVal bytes As Byte()) As String
        Dim signedBytes As SByte() = New SByte(bytes.Length - 1) {}
        Buffer.BlockCopy(bytes, 0, signedBytes, 0, bytes.Length)
        Dim sb As New Text.StringBuilder
        Dim i As Int32
        For i = 0 To signedBytes.Length - 1
            sb.Append(signedBytes(i))
            If (i <> signedBytes.Length - 1) Then
                sb.Append(",")
            End If
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Inverse of getStringFromByte: line breaks, brackets and spaces are stripped, so "[1, -56]"
    ''' becomes {1, 200}. A value outside -128 to 127, or an empty item (including empty input),
    ''' makes SByte.Parse throw, which isn't caught.
    ''' </summary>
    Public Function getByteArrayFromString(ByVal str As String) As Byte()
        str = str.Replace(vbCrLf, "").Replace("[", "").Replace("]", "").Replace(" ", "")

        Dim tempArray As String() = str.Split(Convert.ToChar(","))
        Dim signedByteArray As SByte() = New SByte(tempArray.Length - 1) {}
        Dim i As Integer
        For i = 0 To signedByteArray.Length - 1
            signedByteArray(i) = SByte.Parse(tempArray.GetValue(i).ToString())
        Next

        Dim byteArray As Byte() = New Byte(signedByteArray.Length - 1) {}
        Buffer.BlockCopy(signedByteArray, 0, byteArray, 0, signedByteArray.Length)
        Return byteArray
    End Function
    ''' <summary>
    ''' Rebuilds Entitlements from config entries whose first three characters equal key, so it
    ''' works only with a three-letter key such as "EID". Each entry is logged in, which replaces
    ''' token every time. Only entitlements whose stat is "ok" and whose activationAllowed is "true"
    ''' are kept.
    ''' </summary>
    Public Sub ReadAppSettings(ByVal key As String)
        Try
            Dim entId As String

            'Get the AppSettings collection.
            Dim appSettings As NameValueCollection = ConfigurationManager.AppSettings
            ' The count restarts at 0, but the array isn't cleared; entries past the new nEID from
            ' an earlier call stay in memory.
            nEID = 0
            For i As Integer = 0 To appSettings.Count - 1
                ' The exact key is skipped because a plain "EID" entry is the Standalone key, not
                ' one of the numbered Network keys.
                If appSettings.GetKey(i) <> key Then
                    If Mid(appSettings.GetKey(i), 1, 3) = key Then
                        'Try authentication to get fresh sessionid , token
                        entId = authenticate(appSettings(i))
                        If Not entId.Equals("") Then
                            'Try getEntitlementByID to get fresh entitlement information
                            Dim xmlEnt As New System.Xml.XmlDocument
                            ' A non-numeric entId (FormatException) or an EMS exception here isn't
                            ' caught by the configuration handler below and propagates to the
                            ' caller.
                            xmlEnt = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
                            If readXMLNode(xmlEnt, "stat", False).Equals("ok") Then
                                If readXMLNode(xmlEnt, "activationAllowed", False) = "true" Then
                                    'Increment Number of EIDs
                                    nEID = nEID + 1
                                    'Redimension Activation Array
                                    ReDim Preserve Entitlements(nEID)
                                    'Retrieve activation info
                                    Entitlements(nEID).initialize()
                                    Entitlements(nEID).EID = appSettings(i)
                                    Entitlements(nEID).key = appSettings.GetKey(i)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As ConfigurationErrorsException
            MessageBox.Show(ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when any EID-prefixed setting holds the given key. It reads the cached
    ''' AppSettings, so it sees direct file edits only after a RefreshSection.
    ''' </summary>
    Public Function FindAppSetting(ByVal EID As String) As Boolean
        Try
            Dim appSettings As NameValueCollection = ConfigurationManager.AppSettings
            For i As Integer = 0 To appSettings.Count - 1
                If Mid(appSettings.GetKey(i), 1, 3) = "EID" Then
                    If appSettings(i) = EID Then
                        Return True
                    End If
                End If
            Next
        Catch ex As ConfigurationErrorsException
            MessageBox.Show(ex.ToString())
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Parses the hexadecimal locking criteria (e.g. "1C" becomes 28) and returns the lock code
    ''' only when the SDK used exactly that selector. A mismatch shows an error and sets CloseApp; a
    ''' failed conversion or an RMS exception returns "". VLScleanup runs on every path inside the
    ''' Try.
    ''' </summary>
    Public Function getLockCode(ByVal ActLockCriteria As String) As String
        Dim oneDK As RMSDKCore = New RMSDKCore
        Dim oneMachine As VLSmachineID = New VLSmachineID
        Dim lockingSelectorRequired As UInt32
        Dim lockingSelectorUsed As UInt32

        ' Text that isn't hexadecimal makes CInt throw InvalidCastException before the Try, so it
        ' reaches the caller; GetLineItemInfo catches it and returns False.
        lockingSelectorRequired = CInt("&H" & ActLockCriteria)

        Try
            'initialize
            oneDK.VLSinitialize()
            'reset & initialize machine ID - get the full machine ID to create a lock code from
            oneDK.VLSinitMachineID(oneMachine)

            'get the machine ID for the locking selector
            oneDK.VLSgetMachineID(lockingSelectorRequired, oneMachine, lockingSelectorUsed)

            ' The SDK writes the lock code into this 50-character buffer.
            Dim MIDLockCode As StringBuilder = New StringBuilder(50)
            'create the lock code for the locking selector retrieved from the license manager
            If (oneDK.VLSmachineIDToLockCodeEx(oneMachine, lockingSelectorUsed, MIDLockCode) = 0) Then
                ' The SDK can fall back to another selector, so a successful conversion alone
                ' isn't enough.
                If lockingSelectorRequired <> lockingSelectorUsed Then
                    MessageBox.Show("Required locking selector is not available on this computer." + _
                    vbCrLf + "Locking selector is " + Hex(lockingSelectorUsed) + " and locking selector required is " + Hex(lockingSelectorRequired) + "." + vbCrLf + "License activation cannot be completed.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    CloseApp = True
                Else
                    Return MIDLockCode.ToString
                End If
            End If

        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
        Finally
            oneDK.VLScleanup()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Runs two separate queries, each re-initialising the SDK and the machine ID: selector 8 for
    ''' host_name into computerName and selector 2 for ip_addr into IPAddress. Each field is set
    ''' only if the SDK used exactly that selector, and RMS exceptions are silently ignored, which
    ''' leaves the fields as they were.
    ''' </summary>
    Public Sub getMachineInfo()
        Dim lockingSelectorUsed As UInt32
        Dim lockingSelectorRequired As UInt32

        Dim oneDK As RMSDKCore = New RMSDKCore
        Dim oneMachineID As VLSmachineID = New VLSmachineID
        Try

            'First get the computer name
            lockingSelectorRequired = &H8
            'initialize
            oneDK.VLSinitialize()
            oneDK.VLSinitMachineID(oneMachineID)

            If oneDK.VLSgetMachineID(lockingSelectorRequired, oneMachineID, lockingSelectorUsed) = 0 Then
                If lockingSelectorRequired = lockingSelectorUsed Then
                    computerName = oneMachineID.host_name
                End If
            End If
            'End the computername retrieval

            'Now get the IP address
            lockingSelectorRequired = &H2
            'initialize
            oneDK.VLSinitialize()
            oneDK.VLSinitMachineID(oneMachineID)

            If oneDK.VLSgetMachineID(lockingSelectorRequired, oneMachineID, lockingSelectorUsed) = 0 Then
                If lockingSelectorRequired = lockingSelectorUsed Then
                    IPAddress = oneMachineID.ip_addr
                End If
            End If
            'End the IP address retrieval part

        Catch ex As RMSException.RMSLicenseCoreException

        Finally
            oneDK.VLScleanup()

        End Try
    End Sub
    ''' <summary>
    ''' Fills oneEntitlement from an entitlement-details reply, loads the license model, then
    ''' computes lockingCode unless the task is RenewActivate. Any exception, such as a missing
    ''' element or an unparsable date, shows its message and returns False.
    ''' </summary>
    Public Function GetLineItemInfo(ByVal entid As String, ByVal xmlDoc As System.Xml.XmlDocument, ByRef oneEntitlement As Entitlement) As Boolean
        Try
            oneEntitlement.EID = readXMLNode(xmlDoc, "eid", False)

            ' CDate throws InvalidCastException on a missing or empty endDate; the handler below
            ' catches it.
            oneEntitlement.EIDendDate = CDate(readXMLNode(xmlDoc, "endDate", False))
            oneEntitlement.XMLEIDendDate = readXMLNode(xmlDoc, "endDate", False)

            ' The license model is read first, so trial and RMS86License are set even when a later
            ' step fails.
            If Not GetLicenseModelInfo(xmlDoc, oneEntitlement) Then
                Return False
            End If
            Dim xmlNodes As System.Xml.XmlNodeList = xmlDoc.GetElementsByTagName("lineItem")
            If xmlNodes.Count = 0 Then
                MessageBox.Show("No line item detected for the EID, please contact your administrator.", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If


            ' Each lineItem overwrites the same fields, so when there are several the last one
            ' wins. featureName and featureVersion come from the first matches in the whole
            ' document, not from this line item.
            For Each node As System.Xml.XmlNode In xmlNodes
                oneEntitlement.LineItemId = node.SelectSingleNode("lineItemId").InnerText
                oneEntitlement.licenseType = node.SelectSingleNode("licenseType").InnerText
                oneEntitlement.EMSProductName = node.SelectSingleNode("lineItemName").InnerText
                oneEntitlement.EMSProductVersion = node.SelectSingleNode("lineItemVersion").InnerText
                oneEntitlement.featureName = readXMLNode(xmlDoc, "featureName", False)
                oneEntitlement.featureVersion = readXMLNode(xmlDoc, "featureVersion", False)
                oneEntitlement.endDate = CDate(node.SelectSingleNode("endDate").InnerText)
                oneEntitlement.quantity = node.SelectSingleNode("quantity").InnerText
                oneEntitlement.remainingQuantity = node.SelectSingleNode("remainingQuantity").InnerText
            Next

            Dim xmlLicenseNodes As System.Xml.XmlNodeList = xmlDoc.GetElementsByTagName("lineItemLicensingAttributes")
            If xmlLicenseNodes.Count = 0 Then
                MessageBox.Show("Invalid activation string", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' RenewActivate returns before the lock code is computed, so lockingCode keeps its
            ' earlier value.
            If ActTask = eAction.RenewActivate Then
                Return True
            End If
            ' Only the first attribute block is read; each child with a non-empty
            ' associatedAttribute recomputes lockingCode, so the last one wins, and any empty code
            ' aborts.
            For Each xmlLicenseAttributeNode As System.Xml.XmlElement In xmlLicenseNodes.Item(0).ChildNodes
                Dim associatedAttribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("associatedAttribute")

                Dim attribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("attribute")

                'get locking criteria, get locking code (Get the default locking criteria as well, if only default locking criteria is present.)
                If Not associatedAttribute.InnerText.Equals("") Then
                    oneEntitlement.lockingCriteria = attribute.SelectSingleNode("attributeValue").InnerText
                    lockingCode = getLockCode(oneEntitlement.lockingCriteria)

                    If lockingCode = "" Then
                        Return False
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sums this machine's quantity across the line item's previous activations and appends each
    ''' match to Activations. It relies on lockingCode already set by GetLineItemInfo and on the
    ''' token from the last authenticate.
    ''' </summary>
    Public Sub getActivationsForEID(ByVal entid As String, ByVal xmlDoc As System.Xml.XmlDocument, ByRef oneEntitlement As Entitlement)
        Dim aqty As Integer = 0
        oneEntitlement.quantityActivated = 0
        Dim lockingAttribute As String = ""
        ' The locking value sits under CLIENT_1_INFO for Standalone and PRIMARY_1_INFO for
        ' Network; any other type leaves the name "" and matches nothing.
        If ActLicenseType = "Standalone" Then
            lockingAttribute = "CLIENT_1_INFO"
        End If

        If ActLicenseType = "Network" Then
            lockingAttribute = "PRIMARY_1_INFO"
        End If

        Try
            Dim activationDoc As New System.Xml.XmlDocument
            activationDoc = emsWrapper.getPreviousActivations(token, CInt(entid), CInt(oneEntitlement.LineItemId))
            Dim xmlNodes As System.Xml.XmlNodeList = activationDoc.GetElementsByTagName("activation")

            For Each node As System.Xml.XmlNode In xmlNodes
                ' Only activations whose activationState is "2" are fetched in full.
                If node.SelectSingleNode("activationState").InnerText = "2" Then
                    Dim aid As String = node.SelectSingleNode("aid").InnerText
                    Dim xmlAct As New System.Xml.XmlDocument
                    xmlAct = emsWrapper.getActivationByAid(token, aid)
                    Dim xmlActNodes As System.Xml.XmlNodeList = xmlAct.GetElementsByTagName("activation")

                    For Each actNode As System.Xml.XmlNode In xmlActNodes
                        ' Implicit string-to-Integer conversion: a non-numeric quantity throws
                        ' InvalidCastException, which the EMSException handler below doesn't
                        ' catch.
                        aqty = actNode.SelectSingleNode("quantity").InnerText

                        If aqty > 0 Then
                            Dim xmlLicenseNodes As System.Xml.XmlNodeList = xmlAct.GetElementsByTagName("lineItemLicensingAttributes")
                            If xmlLicenseNodes.Count = 0 Then
                                Continue For
                            End If
                            For Each xmlLicenseAttributeNode As System.Xml.XmlElement In xmlLicenseNodes.Item(0).ChildNodes
                                Dim associatedAttribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("associatedAttribute")
                                If Not associatedAttribute.InnerText.Equals("") Then
                                    If associatedAttribute.SelectSingleNode("attributeName").InnerText = lockingAttribute Then
                                        ActivatedLockingCode = associatedAttribute.SelectSingleNode("attributeValue").InnerText
                                        ' Activations locked to other machines are skipped, e.g.
                                        ' matches of 1 and 2 units on this machine give
                                        ' quantityActivated 3.
                                        If ActivatedLockingCode = lockingCode Then

                                            oneEntitlement.quantityActivated = oneEntitlement.quantityActivated + aqty
                                            'Increment Number of aids
                                            nAID = nAID + 1
                                            'Redimension Activation Array
                                            ReDim Preserve Activations(nAID)
                                            'Retrieve activation info
                                            Activations(nAID).initialize()
                                            Activations(nAID).AID = aid
                                            Activations(nAID).EID = oneEntitlement.EID
                                            Activations(nAID).activationID = actNode.SelectSingleNode("activationId").InnerText
                                            Activations(nAID).quantityActivated = aqty
                                            Activations(nAID).licenseString = actNode.SelectSingleNode("licenseString").InnerText
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                End If
            Next
        Catch ex As EMSException
            ' EMS errors here show the raw message without HandleEMSError, so errorCode isn't
            ' updated and nothing is logged.
            MessageBox.Show(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Deletes an activated license from the license manager on hostName, identified by the hash of
    ''' its license string, and drops its config key on Revoke. Returns False after an RMS exception
    ''' and True otherwise, with SDK error handling restored on both paths.
    ''' </summary>
    Public Function deleteNetLicense(ByVal oneEntitlement As Entitlement, ByVal oneactivation As Activation) As Boolean
        Dim Net_Ident_Key As String
        Dim oDK As RMSDKCore = New RMSDKCore
        Try
            oDK.VLSerrorHandle(VLS_OFF)
            Dim hashLength As Integer
            Dim license_Hash As StringBuilder
            ' The hash is written into a 17-character buffer whose size is also passed to the
            ' delete call.
            hashLength = 17
            license_Hash = New StringBuilder(hashLength)
            oDK.VLScalculateLicenseHash(oneactivation.licenseString, license_Hash, hashLength)
            Net_Ident_Key = license_Hash.ToString
            Dim MaxDeleteSize As Integer = 5200
            Dim TicketPacket As StringBuilder = New StringBuilder(MaxDeleteSize)
            ' hostName must already be set by CheckLicenseServer.
            oDK.VLSsetContactServer(hostName)
            If oDK.VLSinitialize() = 0 Then
                oDK.VLSdeleteLicenseFromFile(oneEntitlement.featureName, oneEntitlement.featureVersion, Net_Ident_Key, hashLength, TicketPacket, MaxDeleteSize)
                ' The key is removed only for Revoke; other tasks keep it for reuse.
                If ActTask = eAction.Revoke Then
                    removeKeyInConfig(oneEntitlement.key)
                End If
            End If
        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
            ' The key is removed on failure too, except after error 141, which removeKeyInConfig
            ' keeps.
            If ActTask = eAction.Revoke Then
                removeKeyInConfig(oneEntitlement.key)
            End If
            oDK.VLSerrorHandle(VLS_ON)
            Return False
        Finally
            oDK.VLScleanup()
        End Try
        oDK.VLSerrorHandle(VLS_ON)
        Return True
    End Function
    ''' <summary>
    ''' Checks that one unit of the feature can be obtained: from the local license file for
    ''' Standalone, or from hostName for Network. Any RMS exception is reported and gives False.
    ''' </summary>
    Public Function isValidLicense(ByVal featureName As String, ByVal featureVersion As String) As Boolean
        Dim lsHandle As Integer = 0
        Dim vendorAttrs As Object = Nothing
        Dim quantity As UInt32 = 1
        Obj_RMSDKCore.VLSerrorHandle(VLS_OFF)

        If ActLicenseType = "Standalone" Then
            Try
                GetLicenseStoragePath()
                If Not File.Exists(LicStoragePath) Then
                    Return False
                End If
                Obj_RMSDKCore.VLSsetFileName(SentinelRMSCore.Constants.Constants.VLS_FILE_TYPE.VLS_FILENAME, LicStoragePath)
                ' "no-net" together with the file name keeps the request on the local license
                ' file.
                Obj_RMSDKCore.VLSsetContactServer("no-net")
            Catch ex As RMSException.RMSLicenseCoreException
                HandleRMSError(ex)
                Return False
            End Try

        ElseIf ActLicenseType = "Network" Then
            Try
                Obj_RMSDKCore.VLSsetContactServer(hostName)
            Catch ex As RMSException.RMSLicenseCoreException
                HandleRMSError(ex)
                Return False
            End Try
        End If
        Try
            Obj_RMSDKCore.VLSinitialize()
        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
            Return False
        End Try
        Try
            ' On a grant, the in-use count is saved to totalKeysIssued and the unit is released
            ' straight away, so the check holds no license.
            If Obj_RMSDKCore.LSRequest("LSANY", "Computers and Structures, Inc.", featureName, featureVersion, quantity, Nothing, vendorAttrs, lsHandle) = 0 Then
                Obj_RMSDKCore.VLSgetLicInUseFromHandle(lsHandle, totalKeysIssued)
                Obj_RMSDKCore.LSRelease(lsHandle, 1, Nothing)

                Return True
            Else
                Return False
            End If
        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
            Return False
        Finally
            Obj_RMSDKCore.VLScleanup()
        End Try

    End Function
    ''' <summary>
    ''' Loads a DLL from the executable's folder and returns its handle through hDLL. A zero handle
    ''' gives False and a message unless bSilent is True. Initialize must run first, because it sets
    ''' ExecutableFilePath.
    ''' </summary>
    Public Function LoadDLL(ByVal DLL As String, ByRef hDLL As Integer, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim DLLFilePath As String = ""
        LoadDLL = False
        DLLFilePath = ExecutableFilePath & DLL
        hDLL = LoadLibrary(DLLFilePath)
        If CBool(hDLL) = False Then
            If Not bSilent Then
                MsgBox("File " & DLLFilePath & " Not Found!!", MsgBoxStyle.Critical)
            End If
        Else
            LoadDLL = True
        End If
    End Function
    ''' <summary>
    ''' Must run before the task methods: it sets the first part of px and py, and the folder
    ''' LoadDLL uses.
    ''' </summary>
    Public Sub Initialize()
        px = cDataTransfer.SharedData.px + "<PASSWORD_PART_A>"
        ExecutableFilePath = My.Application.Info.DirectoryPath
        ' The trailing backslash lets LoadDLL append a file name directly.
        If Right(ExecutableFilePath, 1) <> "\" Then
            ExecutableFilePath = ExecutableFilePath & "\"
        End If
        py = "<PASSWORD_PART_C>"
    End Sub
    ''' <summary>
    ''' For Network licenses, queries the license manager on localhost, records its host in hostName
    ''' and checks its version. It sets DoNothing and serverNotFound when the version is too old or
    ''' an RMS exception occurs. A non-zero return from initialise or the server query changes
    ''' nothing.
    ''' </summary>
    Public Sub CheckLicenseServer()
        Dim info As New VLSservInfo
        serverNotFound = False
        If ActLicenseType <> "Standalone" Then
            Try
                Dim serverHost As String = "localhost"

                Obj_RMSDKCore.VLSerrorHandle(VLS_OFF)


                If Obj_RMSDKCore.VLSinitialize() = 0 Then
                    If Obj_RMSDKCore.VLSgetServInfo(serverHost, info) = 0 Then
                        'info.major_no and info.minor_no (as numbers) as ints.
                        hostName = info.machine_id.host_name
                        ' The version is major plus minor/10: 8 and 5 give 8.5, which passes; 8
                        ' and 4 give 8.4, which fails; 8.6 or more also sets LM86Server.
                        Dim ver As Single = info.major_no + info.minor_no / 10
                        If ver < 8.5 Then
                            MessageBox.Show("Sentinel RMS License Manager 8.5 or later must be running on this server to use web activated licensing.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ActTask = eAction.DoNothing
                            serverNotFound = True
                        End If
                        LM86Server = False
                        If (ver >= 8.6) Then
                            LM86Server = True
                        End If
                    End If

                End If
            Catch ex As RMSException.RMSLicenseCoreException
                ' Any RMS exception here is treated as the license manager being absent or
                ' stopped.
                MessageBox.Show("The Sentinel RMS License Manager is not installed or not running.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ActTask = eAction.DoNothing
                serverNotFound = True
            End Try
            Obj_RMSDKCore.VLSerrorHandle(VLS_ON)
        End If
    End Sub
    ''' <summary>
    ''' Loads the entitlement's license model and sets trial and RMS86License from its attributes.
    ''' EMS errors go through HandleEMSError; any other exception, such as CInt on a missing
    ''' licenseModelId, shows its message. Both return False.
    ''' </summary>
    Public Function GetLicenseModelInfo(ByVal xmlDoc As System.Xml.XmlDocument, ByRef oneEntitlement As Entitlement) As Boolean
        Try
            Dim licenseModelId As Integer = CInt(readXMLNode(xmlDoc, "licenseModelId", False))

            ' This local token shadows the module one: the model is read in a separate login with
            ' EMSIn and px, and the key session is left untouched.
            Dim token As EMSToken = emsWrapper.verifyLogin(EMSIn, px)
            If token.isError = True Then
                MessageBox.Show(token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return False
            End If
            Dim xmlAttributes As New System.Xml.XmlDocument
            xmlAttributes = emsWrapper.getLicenseModelById(token, licenseModelId)

            Dim xmlNodes As System.Xml.XmlNodeList = xmlAttributes.GetElementsByTagName("licensingAttributes")
            If xmlNodes.Count = 0 Then
                MessageBox.Show("Invalid License Model", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            For Each xmlLicenseAttributeNode As System.Xml.XmlElement In xmlNodes.Item(0).ChildNodes
                Dim associatedAttribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("attributeName")

                ' Both flags are only ever set to True here, so values from an earlier entitlement
                ' carry over.
                If associatedAttribute.InnerText.Equals("IS_TRIAL") Then
                    Dim attribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("attributeValue")
                    If attribute.InnerText.Equals("TRUE") Then
                        oneEntitlement.trial = True
                    End If
                ElseIf (associatedAttribute.InnerText.Equals("LICENSE_VERSION")) Then
                    Dim attribute As System.Xml.XmlNode = xmlLicenseAttributeNode.SelectSingleNode("attributeValue")
                    If attribute.InnerText.Equals("15") Then
                        RMS86License = True
                    End If
                End If

            Next


            Return True

        Catch ex As EMSException
            HandleEMSError(ex)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone keeps the license file one folder above the program, e.g. startup folder X\bin
    ''' gives X\lservrc; Network keeps it in the startup folder itself.
    ''' </summary>
    Public Sub GetLicenseStoragePath()
        If ActLicenseType = "Standalone" Then
            LicStoragePath = Directory.GetParent(Application.StartupPath).FullName + "\" + Util.LICENSE_STORAGE
        Else
            LicStoragePath = Application.StartupPath + "\" + Util.LICENSE_STORAGE
        End If
        Return
    End Sub
    ''' <summary>
    ''' Deletes the file if Dir finds a match for it; any failure is ignored.
    ''' </summary>
    Public Sub KillFile(ByRef fileName As String)
        Try

            If Dir(fileName) <> "" Then
                Kill(fileName)
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Appends a two-line entry to LogFileName: a timestamp with the key type and product version,
    ''' then the API name and the message.
    ''' </summary>
    Private Sub WriteErrorLog(ByVal api As String, ByVal message As String)

        ' Any error jumps to L0 so the file is still closed; a successful write reaches L0 as
        ' well.
        On Error GoTo L0
        LogFileNumber = FreeFile()
        FileOpen(LogFileNumber, LogFileName, OpenMode.Append)
        Dim ext As String = "StandaloneKey"
        If Util.ActLicenseType = "Network" Then
            ext = "NetKey"
        End If
        PrintLine(LogFileNumber, Today & " " & TimeOfDay & "   " & ext & " v" & Application.ProductVersion)
        PrintLine(LogFileNumber, api & " Error:  " & message + vbNewLine)
L0:
        FileClose(LogFileNumber)
    End Sub

End Module
