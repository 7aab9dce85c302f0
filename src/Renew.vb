' Renews licences on the activation server, choosing one of four paths from the shared
' ActLicenseType and ActTask values. Every path authenticates the EID to get an ID, reads the
' entitlement details and line item, and works out a new end date. That date is one year from
' today, capped at the entitlement's end date. It then gets a fresh login token and renews the
' line item. The licence paths also fetch the renewed licence string, replace the local file or
' the network licence, and store custom attributes. All of this runs through shared module state
' such as EID, token, oneEntitlement, Entitlements, Activations, nEID and nAID, so GetLineItemInfo
' must run before LineItemId or the end dates are read.
Imports System.Xml

Module Renew
    Public Function RenewLicense() As Boolean

        ' Starts as False, so a licence type other than "Standalone" or "Network", or a task other
        ' than 3 or 8, returns False without contacting the server.
        RenewLicense = False

        If ActLicenseType = "Standalone" Then
            'Standalone Licenses
            Select Case ActTask
                Case eAction.Renew 'License Renewal
                    RenewLicense = RenewStandaloneLicense()
                Case eAction.RenewActivate 'Product Renewal
                    RenewLicense = RenewStandaloneProduct()
            End Select
        ElseIf ActLicenseType = "Network" Then
            'Network Licenses
            Select Case ActTask
                Case eAction.Renew 'License Renewal
                    RenewLicense = RenewNetworkLicense()
                Case eAction.RenewActivate 'Product Renewal
                    RenewLicense = RenewNetworkProduct()
            End Select
        End If

    End Function

    Public Function RenewStandaloneLicense() As Boolean
        Try
            Dim sid As String

            'Initialize activation ID
            nAID = 0
            'Get the Entitlement ID for this product
            'The Entitlement stores the License Request Key and the Software details
            If readKeyInConfig("EID", EID) = False Then
                ' Without an EID in the configuration there is nothing to renew, so the path stops
                ' before any server call.
                Return False
            End If

            'Get the activation ID associated with this EID
            Dim entId As String
            entId = authenticate(EID)
            ' authenticate gives an empty string when it fails; otherwise the text is parsed as an
            ' Integer just below, and a non-numeric value throws and is caught by the generic
            ' handler.
            If entId.Equals("") Then
                Return False
            End If
            Dim entitlementDoc As XmlDocument = New XmlDocument()

            'Get the entitlement details of this EID
            'This is done to get the line item ID of this EID
            entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
            ' Any reply whose stat node is not exactly "ok" ends the renewal, with no message
            ' shown.
            If Not readXMLNode(entitlementDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            ' Only the exact text "false" blocks renewal; any other value of activationAllowed
            ' goes on.
            If readXMLNode(entitlementDoc, "activationAllowed", False) = "false" Then
                Return False
            Else
                ' The shared entitlement is reinitialised and given this EID before
                ' GetLineItemInfo fills it, because its EndDate, EIDendDate and LineItemId are
                ' read further down.
                oneEntitlement.initialize()
                oneEntitlement.EID = EID
                'Get the Line Item ID and other entitlement details
                If GetLineItemInfo(entId, entitlementDoc, oneEntitlement) = False Then
                    Return False
                End If
                'Get the list of activations associated with this EID
                getActivationsForEID(entId, entitlementDoc, oneEntitlement)
            End If

            ' The new end date is one year from today. If the current end date is already at or
            ' past that, nothing is renewed. If the entitlement itself ends sooner, for example in
            ' six months, the new date is cut back to that entitlement end date.
            Dim tNewEndDate As DateTime = Date.Today().AddYears(1)
            If tNewEndDate <= oneEntitlement.EndDate Then
                Return False
            End If
            If (tNewEndDate > oneEntitlement.EIDendDate) Then tNewEndDate = oneEntitlement.EIDendDate

            'Verify the login ID and get the token
            token = emsWrapper.verifyLogin("EMS_LOGIN_ID", px)
            If token.isError = True Then
                MessageBox.Show(token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim renewDoc As XmlDocument = New XmlDocument()
            ' The line item is renewed by its numeric ID; a LineItemId that is not numeric throws
            ' in Integer.Parse and ends in the generic handler.
            renewDoc = emsWrapper.renewLineItem(token, "true", False, tNewEndDate, Integer.Parse(oneEntitlement.LineItemId))
            If Not readXMLNode(renewDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            Dim renewedLicenseDoc As XmlDocument = New XmlDocument()

            'Get license file for specific activation
            'This requires you to specify the activation ID which is unique for every activation
            renewedLicenseDoc = emsWrapper.getRenewedLicense(token, Activations(nAID).activationID)

            'Read the machine related information from the host machine
            getMachineInfo()

            'Store the custom attributes on the Activation Server
            addCustomAttributeValues(token, Activations(nAID).activationID)

            ' The renewed licence carries its own activationId. If that text is not numeric, CInt
            ' throws and the handler returns False before the old licence file is deleted.
            sid = readXMLNode(renewedLicenseDoc, "activationId", False)
            addCustomAttributeValues(token, CInt(sid))

            License = readXMLNode(renewedLicenseDoc, "licenseString", False)
            ' Without a renewed licence string the old licence file is kept.
            If License = "" Then
                Return False
            End If

            'Delete old licenses
            GetLicenseStoragePath()
            ' The old file is deleted first, so AppendAllText below creates a new file that holds
            ' only postLicense rather than adding to the old content.
            System.IO.File.Delete(LicStoragePath)
            'Append the LL_LASTMODIFIED tag for SCSA to the license string
            GetLicenseStoragePath()
            ' The file is written with postLicense rather than License, so this CheckSum step has
            ' to come between reading the licence string and writing the file.
            CheckSum.SCheckLL(License)
            System.IO.File.AppendAllText(LicStoragePath, postLicense)

            'Inform the user
            MessageBox.Show("License has been renewed for " + oneEntitlement.EMSProductName + " " + oneEntitlement.EMSProductVersion, "License Renewal", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Return True
        Catch localEMSException As EMSException
            ' EMS errors go to HandleEMSError, while every other exception just shows its message;
            ' both return False.
            HandleEMSError(localEMSException)
            Return False
        Catch err As Exception
            MessageBox.Show(err.Message())
            Return False
        End Try

    End Function

    Public Function RenewNetworkLicense() As Boolean

        nAID = 0

        ' configEID receives the configured EID, but the loop below works from the Entitlements array
        ' and nEID instead.
        Dim configEID As String = ""
        'Get the EID from the configuration
        readKeyInConfig("EID", configEID)

        ' With no entitlements loaded, the server pass is skipped and the form is still shown.
        If nEID > 0 Then
            ' Entitlements is walked from index 1 to nEID, and each EID is also stored in the
            ' shared EID field before authenticate is called.
            For i As Integer = 1 To nEID

                EID = Entitlements(i).EID
                'Get the activation ID associated with this EID
                Dim entId As String
                entId = authenticate(EID)
                ' An EID that fails authentication is skipped quietly, while a reply that is not
                ' "ok" aborts the whole function with False.
                If entId.Equals("") = False Then
                    'Get the entitlement details of this EID
                    'This is done to get the line item ID of this EID
                    Dim entitlementDoc As XmlDocument = New XmlDocument()
                    entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
                    If readXMLNode(entitlementDoc, "stat", False).Equals("ok") Then
                        If readXMLNode(entitlementDoc, "activationAllowed", False) = "false" Then
                            ' An entitlement that does not allow activation is skipped, and the
                            ' loop moves on to the next one.
                            Continue For
                        Else
                            'Get the Line Item ID and other entitlement details
                            If GetLineItemInfo(entId, entitlementDoc, Entitlements(i)) = False Then
                                Return False
                            End If
                            If ActLicenseType = "Network" Then
                                ' A licence that needs RMS 8.6 cannot be used on a server whose
                                ' licence manager is older, so the whole renewal stops.
                                If RMS86License = True And LM86Server = False Then
                                    MessageBox.Show("Sentinel RMS License Manager 8.6 or later must be running on this server to activate this activation key.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Return False
                                End If
                            End If
                            'Get the list of activations associated with this EID
                            getActivationsForEID(entId, entitlementDoc, Entitlements(i))
                        End If
                    Else
                        Return False
                    End If
                End If

            Next

        End If
        'Need to display a form to show all networks licenses
        FormCancelled = False
        ' FormCancelled is cleared before the dialog so that only a value set during this dialog
        ' stops the renewals below.
        Dim f2 As NetLicensesForm = New NetLicensesForm()
        f2.ShowDialog()
        f2.Dispose()

        If FormCancelled = False Then
            For i As Integer = 1 To nEID
                For j As Integer = 1 To nAID
                    ' Each activation is matched to its entitlement by EID, and only those flagged
                    ' Renew are passed on; Renewed is set only when renewNetLicense returns True.
                    If Entitlements(i).EID = Activations(j).EID Then
                        If Activations(j).Renew = True Then
                            oneEntitlement = Entitlements(i)
                            oneActivation = Activations(j)
                            If renewNetLicense(oneEntitlement, oneActivation) Then
                                Activations(j).Renewed = True
                            End If
                        End If
                    End If
                Next
            Next

            ' A second server pass reloads the line item details of every entitlement after the
            ' renewals; the result of GetLineItemInfo is not checked here.
            For i As Integer = 1 To nEID

                EID = Entitlements(i).EID
                'Get the activation ID associated with this EID
                Dim entId As String
                entId = authenticate(EID)
                If entId.Equals("") = False Then
                    'Get the entitlement details of this EID
                    'This is done to get the line item ID of this EID
                    Dim entitlementDoc As XmlDocument = New XmlDocument()
                    entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
                    'Get the Line Item ID and other entitlement details
                    GetLineItemInfo(entId, entitlementDoc, Entitlements(i))
                End If

            Next
            ' ActTask is set to 9 before the same form class is shown again, so anything reading
            ' ActTask from then on sees 9 instead of 3.
            ActTask = eAction.Renewed
            'Need to display a form to show all networks licenses
            Dim f3 As NetLicensesForm = New NetLicensesForm()
            f3.ShowDialog()
            f3.Dispose()
        End If

        ' Returns True even when the form was cancelled or a renewal failed; per-activation
        ' results are kept only in the Renewed flags.
        Return True
    End Function

    ''' <summary>
    ''' Inside this function, the parameters oneEntitlement and oneActivation hide the shared fields
    ''' of the same names.
    ''' </summary>
    Public Function renewNetLicense(oneEntitlement As Entitlement, oneActivation As Activation) As Boolean
        Try
            EID = oneEntitlement.EID
            'Get the activation ID associated with this EID
            Dim entId As String
            entId = authenticate(EID)
            If entId.Equals("") Then
                Return False
            End If
            ' Same date rule as the standalone path: one year from today, refused if not later
            ' than EndDate, and capped at EIDendDate.
            Dim tNewEndDate As DateTime = Date.Today().AddYears(1)
            If tNewEndDate <= oneEntitlement.EndDate Then
                Return False
            End If
            If (tNewEndDate > oneEntitlement.EIDendDate) Then tNewEndDate = oneEntitlement.EIDendDate
            'Verify the login ID and get the token
            token = emsWrapper.verifyLogin("EMS_LOGIN_ID", px)
            If token.isError = True Then
                MessageBox.Show(token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim renewDoc As XmlDocument = New XmlDocument()
            renewDoc = emsWrapper.renewLineItem(token, "true", False, tNewEndDate, Integer.Parse(oneEntitlement.LineItemId))
            If Not readXMLNode(renewDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            Dim renewedLicenseDoc As XmlDocument = New XmlDocument()
            ' Unlike the standalone path, the renewed licence is fetched by the activation ID
            ' chosen in the form.
            renewedLicenseDoc = emsWrapper.getRenewedLicense(token, oneActivation.activationID)
            License = readXMLNode(renewedLicenseDoc, "licenseString", False)
            ' Without a renewed licence string the previous licence stays on the server.
            If License = "" Then
                Return False
            End If

            'Delete the previous license
            deleteNetLicense(oneEntitlement, oneActivation)
            'Add the license for this activation
            If AddNetworkLicense(License) = False Then
                ' The previous licence is put back, so the server is not left without one.
                AddNetworkLicense(oneActivation.licenseString)
                Return False
            End If
            'Read the machine related information from the host machine
            getMachineInfo()
            'Store the custom attributes on the Activation Server
            addCustomAttributeValues(token, oneActivation.activationID)

            ' Custom attributes are stored both under the chosen activation ID and under the
            ' activationId returned with the renewed licence.
            Dim sid As String = readXMLNode(renewedLicenseDoc, "activationId", False)
            addCustomAttributeValues(token, CInt(sid))

            Return True
        Catch localEMSException As EMSException
            HandleEMSError(localEMSException)
            Return False
        Catch err As Exception
            MessageBox.Show(err.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renews only the line item on the server; no licence string is fetched and nothing local
    ''' changes, and the activation parameter is not read.
    ''' </summary>
    Public Function renewNetProduct(oneEntitlement As Entitlement, oneActivation As Activation) As Boolean
        Try
            EID = oneEntitlement.EID
            'Get the activation ID associated with this EID
            Dim entId As String
            entId = authenticate(EID)
            If entId.Equals("") Then
                Return False
            End If
            ' Applies the same one-year rule, capped at the entitlement end date and refused when
            ' the current EndDate already reaches it.
            Dim tNewEndDate As DateTime = Date.Today().AddYears(1)
            If tNewEndDate <= oneEntitlement.EndDate Then
                Return False
            End If
            If (tNewEndDate > oneEntitlement.EIDendDate) Then tNewEndDate = oneEntitlement.EIDendDate
            token = emsWrapper.verifyLogin("EMS_LOGIN_ID", px)
            If token.isError = True Then
                MessageBox.Show(token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim renewDoc As XmlDocument = New XmlDocument()
            renewDoc = emsWrapper.renewLineItem(token, "true", False, tNewEndDate, Integer.Parse(oneEntitlement.LineItemId))
            If Not readXMLNode(renewDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            Return True
        Catch localEMSException As EMSException
            HandleEMSError(localEMSException)
            Return False
        Catch err As Exception
            MessageBox.Show(err.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the shared EID as it already stands, because this path does not read it from the
    ''' configuration.
    ''' </summary>
    Public Function RenewStandaloneProduct() As Boolean
        Try
            'Get the activation ID associated with this EID
            Dim entId As String
            entId = authenticate(EID)
            If entId.Equals("") Then
                Return False
            End If
            Dim entitlementDoc As XmlDocument = New XmlDocument()
            entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
            If Not readXMLNode(entitlementDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            If readXMLNode(entitlementDoc, "activationAllowed", False) = "false" Then
                Return False
            Else
                oneEntitlement.initialize()
                oneEntitlement.EID = EID
                'Get the Line Item ID and other entitlement details
                If GetLineItemInfo(entId, entitlementDoc, oneEntitlement) = False Then
                    Return False
                End If
                ' Activations are loaded here although this path then renews only the line item
                ' and writes no licence file.
                getActivationsForEID(entId, entitlementDoc, oneEntitlement)
            End If

            Dim tNewEndDate As DateTime = Date.Today().AddYears(1)
            If tNewEndDate <= oneEntitlement.EndDate Then
                Return False
            End If
            If (tNewEndDate > oneEntitlement.EIDendDate) Then tNewEndDate = oneEntitlement.EIDendDate
            token = emsWrapper.verifyLogin("EMS_LOGIN_ID", px)
            If token.isError = True Then
                MessageBox.Show(token.ErrorMessage & vbCrLf & "Cannot connect to the ZENLELIX License Activation Server!", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim renewDoc As XmlDocument = New XmlDocument()
            ' The product path ends once the line item is renewed, so the local licence file stays
            ' as it was.
            renewDoc = emsWrapper.renewLineItem(token, "true", False, tNewEndDate, Integer.Parse(oneEntitlement.LineItemId))
            If Not readXMLNode(renewDoc, "stat", False).Equals("ok") Then
                Return False
            End If
            Return True
        Catch localEMSException As EMSException
            HandleEMSError(localEMSException)
            Return False
        Catch err As Exception
            MessageBox.Show(err.Message)
            Return False
        End Try
    End Function

    Public Function RenewNetworkProduct() As Boolean
        ' The shared entitlement is reset and given the current EID before anything else, because
        ' GetLineItemInfo fills it and renewNetProduct reads it.
        oneEntitlement.initialize()
        oneEntitlement.EID = EID
        Dim entId As String
        entId = authenticate(EID)
        If entId.Equals("") Then
            Return False
        End If
        Dim entitlementDoc As XmlDocument = New XmlDocument()
        ' This function has no Try block of its own, so an exception from authenticate,
        ' Integer.Parse or GetLineItemInfo reaches the caller of RenewLicense.
        entitlementDoc = emsWrapper.getEntitlementDetailsById(token, True, Integer.Parse(entId))
        If Not readXMLNode(entitlementDoc, "stat", False).Equals("ok") Then
            Return False
        End If
        If readXMLNode(entitlementDoc, "activationAllowed", False) = "false" Then
            Return False
        Else
            If GetLineItemInfo(entId, entitlementDoc, oneEntitlement) = False Then
                Return False
            End If
            If ActLicenseType = "Network" Then
                ' This is the same RMS 8.6 check as in the network licence loop, applied to a
                ' single entitlement before the renewal.
                If RMS86License = True And LM86Server = False Then
                    MessageBox.Show("Sentinel RMS License Manager 8.6 or later must be running on this server to renew this license.", "License Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End If
            ' The shared oneActivation passed here is not used by renewNetProduct, which renews
            ' only from the entitlement's dates and line item.
            If renewNetProduct(oneEntitlement, oneActivation) = True Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Module
