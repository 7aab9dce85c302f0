' Activates a licence key against the entitlement server and installs the resulting licence on
' this machine. DoActivation authenticates the key, reads its line item and checks it, then
' creates the activation and fills in the lock code and seat quantity. It completes the activation
' and saves the licence string, either to the local licence file or through the RMS network
' licence server (AddNetworkLicense). DeactivateActivate and RenewActivate first revoke or renew
' an existing licence and then call DoActivation again. All of these pass data through shared
' module-level state, such as token, oneEntitlement, Activations, nAID, quantityChosen and
' License, so the order of calls matters.
Imports System.Xml
Imports System.IO
Imports EMSWrapper
Imports SentinelRMSCore


Module Activate
    'do the activation                                                                                             
    Public Function DoActivation(ByVal EID As String) As Boolean

        Try
            Dim newXMLDocument As XmlDocument
            ' Resets the RMS 8.6 flag so a value from an earlier run can't carry over; it is
            ' tested later against LM86Server for network keys.
            RMS86License = False
            errorCode = 0
            ' firstCall is True only while authenticate runs for this key.
            firstCall = True
            Dim entId As String = authenticate(EID)
            firstCall = False
            ' An empty result from authenticate means the key was not accepted; any other result
            ' is parsed as an integer entitlement id further down.
            If entId.Equals("") Then
                Return False
            Else
                CompleteRevocation()
                ' Restarts the activation counter, so the Activations array built below is filled
                ' from index 1.
                nAID = 0
                'a network key that is already activated on this server is rejected
                If ActLicenseType = "Network" Then
                    If FindAppSetting(EID) Then
                        MessageBox.Show("This key has already been activated on this server.  To add more licenses from this key if available, first deactivate" _
                                        + " the existing license(s) and then activate for the new total number of licenses.",
                                        "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                End If

                newXMLDocument = New XmlDocument()
                ' A non-numeric id from authenticate makes Integer.Parse throw, and the general
                ' Catch turns that into False.
                newXMLDocument = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))

                Dim srval As String
                srval = readXMLNode(newXMLDocument, "stat")
                If srval.Equals("ok") Then
                    oneEntitlement.initialize()
                    Dim lineItemRead As Boolean = GetLineItemInfo(entId, newXMLDocument, oneEntitlement)
                    If lineItemRead = False Then
                        If lockingCode <> "" Then
                            MessageBox.Show(String.Format("Error reading line item for Activation", oneEntitlement.EMSProductName, _
                                                        oneEntitlement.EMSProductVersion), "License Activation", _
                                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        Return False
                    End If

                    'also check for End Date of the Activation                                                       
                    If oneEntitlement.EIDendDate <= Today Then
                        MessageBox.Show("Activation has expired.", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If

                    'check for type of license vs activation type                                      	
                    If oneEntitlement.licenseType.Equals("1") And ActLicenseType <> "Standalone" Then
                        MessageBox.Show("This Activation Key is for a Standalone license and a Network license is expected.", _
                                       "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    If oneEntitlement.licenseType.Equals("2") And ActLicenseType <> "Network" Then
                        MessageBox.Show("This Activation Key is for a Network license and a Standalone license is expected.", _
                                        "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    If ActLicenseType = "Network" Then
                        If RMS86License = True And LM86Server = False Then
                            MessageBox.Show("Sentinel RMS License Manager 8.6 or later must be running on this server to activate this activation key.", _
                                            "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return False
                        End If
                    End If
                Else
                    'error - shouldn't happen
                    Return False
                End If
            End If

            'after all that, then actually do the activation
            Dim activationDoc As New XmlDocument
            ' createActivation takes an array of line item ids; only the one line item found by
            ' GetLineItemInfo is activated.
            Dim lineItemIds(0) As Integer
            lineItemIds(0) = Integer.Parse(oneEntitlement.LineItemId)
            activationDoc = emsWrapper.createActivation(token, lineItemIds, True)
            Dim licensingAttributeNodes As XmlNodeList

            Dim aactval As String
            aactval = readXMLNode(activationDoc, "stat")
            If aactval.Equals("ok") Then
                'add lock code here
                licensingAttributeNodes = activationDoc.GetElementsByTagName("lineItemLicensingAttributes")
                If licensingAttributeNodes.Count = 0 Then
                    MessageBox.Show("Invalid activation string", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                Else
                    Dim lockCode As String = ""
                    ' For each licensing attribute that has an associated attribute, the raw
                    ' attribute value is turned into a lock code and written into the associated
                    ' attribute's value.
                    For Each xmlLicenseAttributeNode As XmlElement In licensingAttributeNodes.Item(0).ChildNodes
                        Dim associatedAttribute As XmlNode = xmlLicenseAttributeNode.SelectSingleNode("associatedAttribute")
                        Dim attribute As XmlNode = xmlLicenseAttributeNode.SelectSingleNode("attribute")
                        If associatedAttribute.InnerText.Equals("") = False Then
                            lockCode = getLockCode(attribute.SelectSingleNode("attributeValue").InnerText)
                            If lockCode.Equals("") = False Then
                                getMachineInfo()
                                associatedAttribute.SelectSingleNode("attributeValue").InnerText = lockCode
                            End If
                        End If
                    Next
                    ' lockCode holds only the last lock code computed. If no attribute had an
                    ' associated attribute, or the last lookup came back empty, the activation
                    ' stops here.
                    If lockCode.Equals("") Then
                        Return False
                    End If
                End If
                'go through activations and set quantity for chosen licensing types
                Dim activationNodes As XmlNodeList = activationDoc.GetElementsByTagName("activations")
                If activationNodes.Count = 0 Then
                    MessageBox.Show("Invalid activation string", "License Activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                Else
                    ' Sets the seat count for each activation. Standalone always takes 1. A
                    ' network key with one seat left takes 1. ActTask 7 takes the full entitlement
                    ' quantity. Otherwise NetworkForm asks the user, and a result of "0" cancels.
                    For Each actn As XmlElement In activationNodes.Item(0).ChildNodes
                        If ActLicenseType = "Standalone" Then
                            'must be only 1 license type (CPU) in SC. 
                            quantityChosen = 1
                            actn.SelectSingleNode("quantity").InnerText = quantityChosen
                        Else
                            If oneEntitlement.remainingQuantity = "1" Then
                                'if only one license left must be for this one copy
                                quantityChosen = 1
                                actn.SelectSingleNode("quantity").InnerText = quantityChosen
                            Else
                                'If it is a DMO Activation in which User already knows the number of licenses then don't open the Network Form
                                If ActTask = eAction.DeactivateActivate Then
                                    quantityChosen = oneEntitlement.quantity
                                    actn.SelectSingleNode("quantity").InnerText = quantityChosen
                                Else
                                    Dim NetworkForm As New NetworkForm
                                    NetworkForm.ShowDialog()
                                    NetworkForm.Dispose()
                                    If quantityChosen = "0" Then
                                        Return False
                                    Else
                                        actn.SelectSingleNode("quantity").InnerText = quantityChosen
                                    End If
                                End If
                            End If
                        End If
                        ' ReDim Preserve grows the array by one slot each time, so with two
                        ' activations nAID ends at 2 and Activations(1) and (2) are filled; slot 0
                        ' is never used.
                        nAID = nAID + 1
                        ReDim Preserve Activations(nAID)
                        Activations(nAID).initialize()
                        Activations(nAID).EID = oneEntitlement.EID
                        Activations(nAID).activationID = CInt(actn.SelectSingleNode("activationId").InnerText)
                        Activations(nAID).quantityActivated = CInt(quantityChosen)
                    Next
                End If

                'activation request for completeActivation is same as retrieved
                ActString = activationDoc.GetElementsByTagName("EMSResponse").Item(0).InnerXml

                Dim statIndex As Integer = ActString.IndexOf("<stat>")
                ActString = ActString.Substring(0, statIndex).Replace("null=""true""", "")
                newXMLDocument = emsWrapper.completeActivation(token, ActString)
                'add custom attributes here
                addCustomAttributeValues(token, Activations(nAID).activationID)

                Dim val As String
                val = readXMLNode(newXMLDocument, "stat")
                If val.Equals("ok") Then
                    License = readXMLNode(newXMLDocument, "licenseString")
                Else
                    Return False
                End If

            Else
                Return False
            End If

            If ActLicenseType = "Standalone" Then   'Standalone
                ' The old licence file is removed at the current path before the path is worked
                ' out again. The text appended is postLicense, not License itself.
                File.Delete(LicStoragePath)
                GetLicenseStoragePath()
                CheckSum.SCheckLL(License)
                File.AppendAllText(LicStoragePath, postLicense)
            ElseIf (ActLicenseType = "Network") Then
                ' A network licence is added through the RMS server, not written to a file.
                If AddNetworkLicense(License) = False Then
                    Return False
                End If
            End If
        Catch erc As EMSException
            HandleEMSError(erc)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes this machine's computer name and IP address into the activation's custom attribute
    ''' values (entity type 9) and sends the whole document back. If no "template" element comes
    ''' back, nothing is sent. EMSExceptions are swallowed, so a failure here never changes the
    ''' activation result.
    ''' </summary>
    Public Sub addCustomAttributeValues(ByVal token As EMSToken, ByVal activationID As Integer)

        Dim newXMLDocument As New XmlDocument
        Try
            'check if custom attributes have already been defined
            newXMLDocument = emsWrapper.getEntityCustomAttributes(token, 9, activationID)
            'empty nodelist is returned if no template is defined
            Dim newNodeList As XmlNodeList = newXMLDocument.GetElementsByTagName("template")
            If newNodeList.Count = 0 Then
                Exit Sub
            End If
            For Each temp As XmlElement In newNodeList(0).ChildNodes
                Dim newArrayNodeList1 As XmlNodeList
                newArrayNodeList1 = newXMLDocument.GetElementsByTagName("templat")
                ' The first "templat" element holds the "Computer Name" entry. Its "value" child
                ' is overwritten, and only the first "value" child is changed.
                For Each tpea As XmlElement In newArrayNodeList1(0).ChildNodes
                    If tpea.InnerText.Equals("Computer Name") Then
                        For Each tpval As XmlElement In newArrayNodeList1(0).ChildNodes
                            If tpval.Name.Equals("value") Then
                                tpval.InnerText = computerName
                                Exit For
                            End If
                        Next
                    End If
                Next
                For Each tpea As XmlElement In newArrayNodeList1(1).ChildNodes
                    If tpea.InnerText.Equals("IP Address") Then
                        For Each tpval As XmlElement In newArrayNodeList1(1).ChildNodes
                            If tpval.Name.Equals("value") Then
                                tpval.InnerText = IPAddress
                                Exit For
                            End If
                        Next
                    End If
                Next

            Next
            'updatecustomattributes
            Dim strUpdate As String
            strUpdate = newXMLDocument.InnerXml
            ' A fresh login is made for the update, and the update is sent only if that login
            ' succeeded. The token parameter is ByVal, so the caller's token is unchanged.
            token = emsWrapper.verifyLogin("LicActivator", px)
            If token.isError = False Then
                emsWrapper.updateCustomAttribute(token, strUpdate)
            End If
        Catch ex As EMSException

        End Try
    End Sub
    ''' <summary>
    ''' Reverse of addCustomAttributeValues: reads the stored computer name and IP address for an
    ''' activation into the shared variables.
    ''' </summary>
    Public Sub getCustomAttributeValues(ByVal token As EMSToken, ByVal activationID As Integer)

        Dim newXMLDocument As New XmlDocument
        Dim newNodeList As XmlNodeList
        ' Both values are cleared first, so a missing template or any exception, which is
        ' swallowed, leaves them empty.
        computerName = ""
        IPAddress = ""
        Try
            'check if custom attributes have already been defined
            newXMLDocument = emsWrapper.getEntityCustomAttributes(token, 9, activationID)
            newNodeList = newXMLDocument.GetElementsByTagName("template")
            If newNodeList.Count = 0 Then
                Exit Sub
            End If
            For Each temp As XmlElement In newNodeList(0).ChildNodes
                Dim newArrayNodeList1 As XmlNodeList
                newArrayNodeList1 = newXMLDocument.GetElementsByTagName("templat")
                For Each tpea As XmlElement In newArrayNodeList1(0).ChildNodes
                    If tpea.InnerText.Equals("Computer Name") Then
                        For Each tpval As XmlElement In newArrayNodeList1(0).ChildNodes
                            If tpval.Name.Equals("value") Then
                                computerName = tpval.InnerText
                                Exit For
                            End If
                        Next
                    End If
                Next
                For Each tpea As XmlElement In newArrayNodeList1(1).ChildNodes
                    If tpea.InnerText.Equals("IP Address") Then
                        ' There is no Exit For here, so if several "value" children exist, the
                        ' last one becomes IPAddress.
                        For Each tpval As XmlElement In newArrayNodeList1(1).ChildNodes
                            If tpval.Name.Equals("value") Then
                                IPAddress = tpval.InnerText
                            End If
                        Next
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Sends the licence string to the RMS server named by hostName. RMS core exceptions are
    ''' reported through HandleRMSError and give False. Other exceptions reach the caller, which in
    ''' DoActivation is its general Catch.
    ''' </summary>
    Public Function AddNetworkLicense(ByVal License) As Boolean
        Try
            Obj_RMSDKCore.VLSinitialize()
            Obj_RMSDKCore.VLSsetContactServer(hostName)
            Obj_RMSDKCore.VLSaddFeatureToFile(License)
        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
            Return False
        End Try
        Return True
    End Function
    'deactivate and activate a server license
    Public Function DeactivateActivate(ByVal EID As String) As Boolean

        'authenticate and get lineitem
        Dim entId As String
        Dim entitlementDoc As XmlDocument
        ' The function result starts as False and becomes True only after both the revoke and the
        ' new activation succeed.
        DeactivateActivate = False
        entId = authenticate(EID)
        If entId.Equals("") Then
            DeactivateActivate = False
        Else
            Dim lineItemRead As Boolean
            entitlementDoc = New XmlDocument()
            entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
            Dim stat As String
            stat = readXMLNode(entitlementDoc, "stat")
            If stat.Equals("ok") Then
                oneEntitlement.initialize()
                lineItemRead = GetLineItemInfo(entId, entitlementDoc, oneEntitlement)
                If lineItemRead Then
                    'now get activations for the eid
                    ActivationError = True
                    getActivationsForEID(entId, entitlementDoc, oneEntitlement)
                    ' nAID is read after getActivationsForEID. No activation means there is
                    ' nothing to redo, and more than one falls through; both return False.
                    If nAID = 0 Then
                        'do nothing more

                    ElseIf nAID = 1 Then  'can only be 1
                        ' The existing licence string is loaded into License before RevokeTool
                        ' runs.
                        License = Activations(1).licenseString
                        'deactivate the server license, then activate again
                        If RevokeTool() Then
                            ' DoActivation authenticates the same key again from scratch and
                            ' overwrites oneEntitlement and Activations.
                            If DoActivation(EID) = True Then
                                DeactivateActivate = True
                            End If
                        End If
                    Else    'error, can deactivate only license
                    End If
                End If
            End If

        End If
    End Function

    ''' <summary>
    ''' Renews first and activates only if the renewal succeeded. ActTask becomes 1 only after
    ''' DoActivation succeeds, so during that call ActTask still holds its earlier value; with 7,
    ''' the full entitlement quantity is taken without asking.
    ''' </summary>
    Public Function RenewActivate(ByVal EID As String)
        RenewActivate = False
        If RenewLicense() Then
            If DoActivation(EID) Then
                ActTask = eAction.Activate
                RenewActivate = True
            End If
        End If
    End Function

End Module
