' Revokes an activated licence locally and reports the revocation back to the entitlement server.
' RevokeTool is the entry point: it takes the standalone path through RevokeSATool, or the network
' path through RevokeNetTool, which calls RevokeNetLicense for each activation marked for
' revocation. Both paths follow the same sequence. The server creates a revocation request that
' yields an RID and a permission ticket; the local RMS core revokes against that ticket and
' produces a revocation ticket; that ticket is then uploaded under the same RID. Module-level
' state such as EID, token, oneEntitlement, Entitlements, Activations, errorCode, ActTask and
' ActivationError carries data between these steps, and EID is authenticated before each server
' exchange.
Imports EMSWrapper
Imports SentinelRMSCore
Imports System.IO
Imports System.Configuration
Module Deactivate

    '*************************************************************************************
    'Purpose: To revoke/deactivate a product
    'Parameters: 
    'Return: true means revocation completed successfully, false means revocation attempt was not succcessful
    'Comments 
    '***********************************************************************************
    Public Function RevokeTool() As Boolean
        ' The licence type string picks the path. Any value other than "Standalone" or "Network"
        ' falls through to the final Return True without doing anything.
        If ActLicenseType = "Standalone" Then
            Dim bSuccessFul As Boolean
            Dim msg As String
            ' The user is asked to confirm only for an interactive deactivation with no pending
            ' activation error. An uninstall, or recovery after a failed activation, revokes
            ' straight away.
            If fromUninstall = False Then
                If ActivationError = False Then
                    ' Trial entitlements get their own wording, but the revocation that follows is
                    ' the same.
                    If oneEntitlement.trial = False Then
                        msg = "Do you want to Deactivate your Standalone license?"
                    Else
                        msg = "Do you want to Deactivate your Trial Standalone license?"
                    End If
                    If MessageBox.Show(msg, "License Deactivation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        bSuccessFul = RevokeSATool()
                    Else
                        ' Declining counts as success, so the caller treats "No" as nothing left
                        ' to do rather than as a failure.
                        Return True
                    End If
                Else
                    bSuccessFul = RevokeSATool()
                End If
            Else
                bSuccessFul = RevokeSATool()
            End If

            ' A failed standalone revocation gets a second attempt through CompleteRevocation,
            ' unless errorCode is 141.
            If Not bSuccessFul And errorCode <> 141 Then
                bSuccessFul = CompleteRevocation()
            End If
            ' When errorCode is 141 and ActTask is 2, the stored licence file and the EID
            ' configuration entry are kept. In every other case both are removed, even if the
            ' revocation failed.
            If errorCode = 141 And ActTask = eAction.Revoke Then

            Else
                ' LicStoragePath is filled by GetLicenseStoragePath, so this call must come before
                ' the delete.
                GetLicenseStoragePath()
                File.Delete(LicStoragePath)
                removeKeyInConfig("EID")
                If bSuccessFul Then
                    ' The success message and follow-up form appear only for a normal
                    ' deactivation. A run that recovers from an activation error stays silent.
                    If Not ActivationError Then
                        MessageBox.Show(String.Format("Deactivation completed for " & oneEntitlement.EMSProductName & " " & oneEntitlement.EMSProductVersion), "License Deactivation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' The form is shown modally and disposed once it closes.
                        Dim DeactivateForm As New DeactivateForm
                        DeactivateForm.ShowDialog()
                        DeactivateForm.Dispose()
                    End If
                End If
            End If
            Return bSuccessFul
        ElseIf ActLicenseType = "Network" Then
            ' Only the boolean from RevokeNetTool is passed on. Network deactivation shows its own
            ' messages inside RevokeNetLicense.
            If RevokeNetTool() = False Then
                Return False
            Else
                Return True
            End If
        End If
        Return True
    End Function

    '*************************************************************************************
    'Purpose: To revoke/deactivate a stanalone product
    'Parameters: 
    'Return: true means revocation completed successfully, false means revocation attempt was not succcessful
    'Comments Steps: 
    '1. Create a revocation ticket.  
    '2. Exchange the revocation ticket and permission ticket 
    '3. Upload revocation output ticket
    '***********************************************************************************
    Public Function RevokeSATool() As Boolean
        Dim RID As String = ""
        ' This is a 7001-byte placeholder buffer. createSARevocationTicket replaces it with the
        ' ticket decoded from the server reply.
        Dim permissionTicket(MAX_PERMISSION_TKT_LEN) As Byte

        Try
            ' An empty EID falls back to the value saved in the application settings under the
            ' "EID" key.
            If EID.Equals("") Then EID = ConfigurationManager.AppSettings("EID")
            If EID Is Nothing OrElse EID.Equals("") Then
                Return False
            End If

            ' Authentication is checked before any server exchange. An empty result means the EID
            ' was not accepted, and nothing is revoked.
            If Util.authenticate(EID).Equals("") Then
                Return False
            End If

            If createSARevocationTicket(RID, permissionTicket) = False Then
                Return False
            End If

            ' An empty RID means the server never created a revocation request. Without an RID
            ' there is nothing to upload, so the steps stop here.
            If RID.Equals("") Then
                Return False
            End If

            Dim revocationTicket(MAX_REVOCATION_TKT_LEN) As Byte
            ' Revocation output is written into revocationTicket. A false result means the RMS
            ' core raised a licence error, which has already been reported.
            If Not performRevocation(permissionTicket, revocationTicket) Then
                Return False
            End If

            ' The upload result is not checked here. A successful local revocation is enough for
            ' this function to return True.
            uploadRevocation(RID, revocationTicket)
            Return True


        Catch ex As EMSException
            ' EMS errors are passed to the shared handler, and other exceptions are shown as a
            ' message box. Either way the caller gets False.
            Util.HandleEMSError(ex)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function

    '*************************************************************************************
    'Purpose: To create a permission ticket for Revocation
    'Parameters: 
    'RID - revocation ID
    '
    'Return: true means that permission ticket created successfully, false means Permission ticket was not created
    'Comments: If the Util.ActivationError is true, that means an activation error occured.  
    'You already have the Permission Ticket. 
    ' We need to just send up the revocation ticket.
    '***********************************************************************************
    Private Function createSARevocationTicket(ByRef RID As String, ByRef permissionTicket() As Byte) As Boolean
        ' The licence string identifies to the server which licence is being revoked.
        Dim licString = ""
        Try
            ' Normally the licence string comes from the server: the entitlement details are
            ' fetched again, oneEntitlement is re-initialised, and the first activation's licence
            ' string is used. After an activation error, the licence string already held in
            ' Util.License is used instead.
            If Util.ActivationError = False Then
                Dim entId As String = Util.authenticate(EID)
                If entId.Equals("") Then Return False
                Dim xmlDoc As New Xml.XmlDocument
                xmlDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
                If Util.readXMLNode(xmlDoc, "stat", False).Equals("ok") Then
                    oneEntitlement.initialize()
                    If Util.GetLineItemInfo(entId, xmlDoc, oneEntitlement) Then
                        Util.getActivationsForEID(entId, xmlDoc, oneEntitlement)
                        ' Activations is indexed from 1 here, so this is the first activation
                        ' found for the EID.
                        licString = Activations(1).licenseString
                    End If
                End If
            Else
                licString = Util.License
            End If
        Catch ex As Exception
            ' Any failure while collecting the licence string ends the attempt before a revocation
            ' request is sent.
            Return False
        End Try

        Try
            Dim xmlDoc As New Xml.XmlDocument
            ' An empty activation ID is sent for standalone licences. The network path passes the
            ' activation's AID instead.
            xmlDoc = emsWrapper.createRevocationRequest(Util.token, licString, "")
            Dim stat As String = Util.readXMLNode(xmlDoc, "stat", False)
            ' The RID is read whatever the status, so a request that already exists on the server
            ' can still be followed up.
            RID = Util.readXMLNode(xmlDoc, "rid", False)
            ' A status of "ok" carries the permission ticket inline. If the status is not "ok" but
            ' an RID came back, the ticket is fetched separately by that RID.
            If stat.Equals("ok") Then
                ' Get permission ticket 
                permissionTicket = getByteArrayFromString(Util.readXMLNode(xmlDoc, "permissionTicket", False))
            ElseIf RID.Equals("") = False Then
                permissionTicket = getPermissionTicketByRID(RID)
            End If
            ' True is returned even when neither branch produced a ticket. The caller's empty-RID
            ' check decides whether to go on.
            Return True
        Catch ex As EMSException
            Util.HandleEMSError(ex)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

    End Function

    '*************************************************************************************
    'Purpose: To revoke/deactivate a network product
    'Parameters: 
    'Return: true means revocation completed successfully, false means revocation attempt was not succcessful
    'Comments -- This function finds all the activations and sort out the activations based on latest version. Then it checks
    'to see if those activations need to be revoked based on input XML.
    '***********************************************************************************
    Public Function RevokeNetTool() As Boolean
        Dim aid As String

        ' During an uninstall, the licence server is located first, and the network deactivation
        ' stops if it cannot be found.
        If fromUninstall = True Then
            CheckLicenseServer()
            If serverNotFound = True Then
                Return False
            End If
        End If

        ' The activation and deletion counters are reset so that this run starts from zero.
        nAID = 0
        nDeleted = 0
        aid = ""
        If ActivationError = False Then
            Util.readKeyInConfig("EID", aid)
        Else
            ' After an activation error, the entitlement list is replaced with one entry built
            ' from oneEntitlement and the current EID. Index 0 is unused because these arrays are
            ' walked from 1.
            oneEntitlement.EID = EID
            nEID = 1
            ReDim Preserve Entitlements(nEID)
            Entitlements(nEID) = oneEntitlement
        End If

        If nEID > 0 Then

            ' Entitlements may repeat an EID. The inner loop skips any entry whose EID already
            ' appeared at a lower index, so each distinct EID is queried once. For example, with
            ' EIDs A, B, A only entries 1 and 2 are processed.
            For i = 1 To nEID
                Dim bFound As Boolean = False
                For j = 1 To i - 1
                    If Entitlements(j).EID = Entitlements(i).EID Then
                        bFound = True
                    End If
                Next
                If bFound = False Then
                    EID = Entitlements(i).EID
                    Dim entId As String = authenticate(EID)
                    If entId.Equals("") Then Continue For
                    Dim xmlDoc As New Xml.XmlDocument

                    xmlDoc = emsWrapper.getEntitlementDetailsById(Util.token, True, Integer.Parse(entId))
                    If Util.readXMLNode(xmlDoc, "stat", False).Equals("ok") Then
                        ' Get license info which includes the version number
                        If Util.GetLineItemInfo(entId, xmlDoc, Entitlements(i)) = False Then
                            Return False
                        End If

                        If ActLicenseType = "Network" Then
                            ' A licence flagged as RMS 8.6 cannot be revoked unless the server
                            ' runs License Manager 8.6 or later. In that case the user is told,
                            ' and the deactivation stops.
                            If RMS86License And Not LM86Server Then
                                MessageBox.Show("Sentinel RMS License Manager 8.6 or later must be running on this server to deactivate this license.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return False
                            End If
                        End If
                    Else
                        Return False
                    End If

                    ' Get activation info which has license string
                    getActivationsForEID(entId, xmlDoc, Entitlements(i))
                End If
            Next

            ' Uninstall and activation-error recovery revoke every gathered activation without
            ' asking. Otherwise the modal form is shown, and the Revoke flags as they stand after
            ' it closes decide what is revoked.
            If fromUninstall = True Or ActivationError = True Then
                For k = 1 To nAID
                    Activations(k).Revoke = True
                Next k
            Else
                'See if doing entire EID or just one license
                Dim NetLicensesForm = New NetLicensesForm
                NetLicensesForm.ShowDialog()
                NetLicensesForm.Dispose()
            End If

            ' The same first-occurrence rule as above runs each distinct EID's activations once.
            For i = 1 To nEID
                Dim bFound As Boolean = False
                For j = 1 To i - 1
                    If Entitlements(j).EID = Entitlements(i).EID Then
                        bFound = True
                    End If
                Next
                If bFound = False Then
                    ' do all activations in EID that have been marked for revocation
                    For k = 1 To nAID
                        If Activations(k).Revoke = True Then
                            ' errorCode is cleared before each revocation, so a code left over
                            ' from an earlier activation cannot affect the next one.
                            errorCode = 0
                            If Entitlements(i).EID = Activations(k).EID Then
                                If Activations(k).Revoke = True Then
                                    oneEntitlement = Entitlements(i)
                                    oneActivation = Activations(k)
                                    ' When a revocation fails, the EID configuration entry is
                                    ' removed and the loop moves on to the remaining activations.
                                    If RevokeNetLicense(oneEntitlement, oneActivation) = False Then
                                        removeKeyInConfig("EID")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' True means the loop finished. It does not mean every RevokeNetLicense call
            ' succeeded.
            Return True
        Else
            Return False
        End If
    End Function

    '*************************************************************************************
    'Purpose: To revoke/deactivate a network product
    'Parameters: 
    'oneEntitlement - Entitlement structure 
    'oneActivation - Activation structure 
    'Return: true means revocation completed successfully, false means revocation attempt was not succcessful
    'Comments: 
    '***********************************************************************************
    Public Function RevokeNetLicense(ByVal oneEntitlement As Entitlement, ByVal oneActivation As Activation) As Boolean
        Dim bDeleted As Boolean = False
        Try
            ' EID is set from the entitlement so that authentication and the later server calls
            ' use this entitlement's identity.
            EID = oneEntitlement.EID

            If Util.authenticate(EID).Equals("") Then
                Return False
            End If

            ' For any task other than 7, deleteNetLicense runs before revocation, and its failure
            ' stops the revocation.
            If ActTask <> eAction.DeactivateActivate Then
                If deleteNetLicense(oneEntitlement, oneActivation) = False Then
                    Return False
                End If
            End If

            Dim RID As String = ""
            Dim permissionTicket(MAX_PERMISSION_TKT_LEN) As Byte

            ' Errors are reported inside this call rather than returned. An empty RID afterwards
            ' is the only sign that the request failed.
            createNetRevocationTicket(RID, permissionTicket, oneEntitlement, oneActivation)
            If RID.Equals("") Then
                Return False
            End If

            Dim revocationTicket(MAX_REVOCATION_TKT_LEN) As Byte
            If performRevocation(permissionTicket, revocationTicket) = False Then
                Return False
            End If
            If uploadRevocation(RID, revocationTicket) Then
                ' On a normal run, the quantity and product are reported, and the configuration
                ' entry named by the entitlement's key is removed.
                If Not ActivationError Then
                    MessageBox.Show(String.Format("Deactivation completed for " & oneActivation.quantityActivated & " " & oneEntitlement.EMSProductName & " " & oneEntitlement.EMSProductVersion), "License Deactivation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    removeKeyInConfig(oneEntitlement.key)
                    EID = oneEntitlement.EID

                    Dim DeactivateForm = New DeactivateForm
                    DeactivateForm.ShowDialog()
                    DeactivateForm.Dispose()
                End If

                Return True
            End If


        Catch ex As EMSException
            Util.HandleEMSError(ex)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        ' This line is reached when uploadRevocation returns False. That function has already
        ' shown its own error message.
        Return True
    End Function

    '*************************************************************************************
    'Purpose: Used to create revocation ticket
    'Parameters: 
    'RID - Revocation ID 
    'permissionTicket - Issuance permission ticket
    'oneEntitlement - Entitlement structure 
    'oneActivation - Activation structure
    'Return: From EMS Server,  
    'Comments - 
    'RID - It's a unique ID from EMS Server. Its a reference for a particular activation. It is used throughout the whole activation process from initiate 
    'to end. It is used in all of the ems communication. 
    '***********************************************************************************
    Public Sub createNetRevocationTicket(ByRef RID As String, ByRef permissionTicket As Byte(), ByVal oneEntitlement As Entitlement, ByVal oneActivation As Activation)
        Try
            Dim xmlDoc As New Xml.XmlDocument
            ' The activation ID (AID) ties the request to one activation, so one entitlement can
            ' be revoked piece by piece.
            xmlDoc = emsWrapper.createRevocationRequest(token, oneActivation.licenseString, oneActivation.AID)
            Dim stat As String = readXMLNode(xmlDoc, "stat", False)
            RID = readXMLNode(xmlDoc, "rid", False)
            If stat.Equals("ok") Then
                ' Get permission ticket 
                permissionTicket = getByteArrayFromString(readXMLNode(xmlDoc, "permissionTicket", False))
            ElseIf RID.Equals("") = False Then
                ' Any exception raised while fetching the ticket by RID is caught below. RID may
                ' already be set at that point.
                permissionTicket = getPermissionTicketByRID(RID)
            End If
        Catch ex As EMSException
            Util.HandleEMSError(ex)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    '*************************************************************************************
    'Purpose: To perform revocation
    'Parameters: 
    'permissionTicket - Issuance permission ticket
    'revocationTicket - revocation ticket 
    'Return: true means revocation completed successfully, false means revocation attempt was not succcessful
    'Comments: 
    '***********************************************************************************
    Private Function performRevocation(ByVal permissionTicket() As Byte, ByRef revocationTicket As Byte()) As Boolean
        Dim oRMSDKCore As New RMSDKCore()
        ' The ticket length passed to the RMS core is the array's full length. That is the decoded
        ' ticket's length once it has been replaced, or 7001 for the untouched placeholder.
        Dim ticketLength As Integer = permissionTicket.Length
        performRevocation = True
        Try
            ' Standalone revocation runs against the local licence store ("no-net"). Network
            ' revocation contacts the licence server named by hostName.
            If ActLicenseType = "Standalone" Then
                oRMSDKCore.VLSsetContactServer("no-net")
            Else
                oRMSDKCore.VLSsetContactServer(hostName)
            End If

            oRMSDKCore.VLSinitialize()

            ' Only RMSLicenseCoreException is caught here. Other exceptions pass to the caller's
            ' handlers after cleanup.
            oRMSDKCore.VLSrevokeByPermissionTicket(Nothing, Nothing, permissionTicket, CUInt(ticketLength), revocationTicket)

        Catch ex As RMSException.RMSLicenseCoreException
            HandleRMSError(ex)
            performRevocation = False
        Finally
            ' Cleanup sits in Finally, so each VLSinitialize is paired with VLScleanup even when
            ' revocation throws.
            oRMSDKCore.VLScleanup()
        End Try
    End Function

    '*************************************************************************************
    'Purpose: To upload revocation ticket
    'Parameters: 
    'RID - Revocation ID 
    'revocationTicket - revocation ticket 
    'Return: From EMS Server, true means revocation completed successfully, false means revocation attempt was not succcessful,
    '       it could be issue from EMS Serve when trying to upload revocation ticket
    'Comments - 
    'RID - It's a unique ID from EMS Server. Its a reference for a particular activation. It is used throughout the whole activation process from initiate 
    'to end. It is used in all of the ems communication. 
    '***********************************************************************************
    Public Function uploadRevocation(ByVal RID As String, ByVal revocationTicket As Byte()) As Boolean

        ' The revocation ticket bytes are converted to a string before upload. This is the reverse
        ' of getByteArrayFromString, which decodes permission tickets.
        Dim str As String = getStringFromByte(revocationTicket)

        Try
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc = emsWrapper.uploadRevocationOutput(token, str, RID)
            Dim stat = readXMLNode(xmlDoc, "stat", False)
            ' Only a status of "ok" counts as accepted. Any other status shows an error and
            ' returns False.
            If stat.Equals("ok") Then
                Return True
            Else
                MessageBox.Show("Unable to upload revocation ticket...", "Unable to upload revocation ticket", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

        Catch ex As EMSException
            Util.HandleEMSError(ex)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finishes the standalone revocation of the licence held in License: the server's revocation
    ''' request for it (the one still pending, or a new one) gives the RID and permission ticket,
    ''' the local revocation produces the revocation ticket, and the upload completes it. True only
    ''' when the upload is accepted.
    ''' </summary>
    Public Function CompleteRevocation() As Boolean
        If ActLicenseType <> "Standalone" Then Return False
        Try
            Dim xmlDoc As Xml.XmlDocument = emsWrapper.createRevocationRequest(token, License, "")
            Dim RID As String = readXMLNode(xmlDoc, "rid")
            If RID.Equals("") Then Return False
            Dim permissionTicket As Byte()
            If readXMLNode(xmlDoc, "stat").Equals("ok") Then
                permissionTicket = getByteArrayFromString(readXMLNode(xmlDoc, "permissionTicket"))
            Else
                permissionTicket = getPermissionTicketByRID(RID)
            End If
            Dim revocationTicket(MAX_REVOCATION_TKT_LEN) As Byte
            Return performRevocation(permissionTicket, revocationTicket) AndAlso uploadRevocation(RID, revocationTicket)
        Catch ex As EMSException
            ' Nothing pending for this key: the server's refusal is not reported.
            Return False
        End Try
    End Function

    Public Function ConfirmAndRecredit(ByVal LineItemId As String, ByVal RID As String, ByVal quantity As Integer) As Boolean
    End Function

    '*****************************************************************************
    'Function: getPermissionTicketByRID
    '
    'Description:  given a revocation/recredit RID, exchange another permission ticket
    'because each RID is unique 
    'Inputs: RID
    'Returns: permission ticket
    '*****************************************
    Public Function getPermissionTicketByRID(ByVal RID As String) As Byte()
        Dim xmlDoc As New Xml.XmlDocument
        ' Exceptions from this exchange are not caught here. They reach the calling method's
        ' handlers.
        xmlDoc = emsWrapper.getPermissionTicketByRID(token, RID)
        Dim stat = readXMLNode(xmlDoc, "stat", False)
        If stat.Equals("ok") Then
            Return getByteArrayFromString(readXMLNode(xmlDoc, "permissionTicket", False))
        End If
        ' A status other than "ok" yields Nothing rather than a ticket.
        Return Nothing
    End Function
End Module
