' STAND-IN for the EMS web-service wrapper, a licence server's client that can't be had here.
' It always refuses licences: verifyLogin (vendor sign-in) hands out a usable session token, but
' every key login and every licence request throws EMSException with error 621.
Namespace EMSWrapper
    Public Class EMSToken
        Public ReadOnly SessionId As String
        Public isError As Boolean
        Public ErrorMessage As String = ""
        Public Sub New(ByVal sessionId As String)
            Me.SessionId = sessionId
        End Sub
    End Class

    Public Class EMSException
        Inherits Exception
        Public ReadOnly errorCode As Integer
        Public ReadOnly errorDesc As String
        Public Sub New(ByVal code As Integer, ByVal desc As String)
            MyBase.New(desc)
            errorCode = code
            errorDesc = desc
        End Sub
    End Class

    Public Class EMSWrapper(Of T)
        Public Const REFUSED As Integer = 621

        ''' <summary>
        ''' Any user id and password are accepted, empty ones included, and a fresh random session
        ''' id comes back with isError left False, whereas the real service checks the credentials
        ''' and can refuse the sign-in.
        ''' </summary>
        Public Function verifyLogin(ByVal userId As String, ByVal password As String) As EMSToken
            Return New EMSToken(Guid.NewGuid().ToString("N"))
        End Function

        Private Function Refuse(ByVal request As String) As T
            Throw New EMSException(REFUSED, request & " refused: this stand-in licence server grants no licences.")
        End Function

        Public Function loginByEID(ByVal token As EMSToken, ByVal eid As String) As T
            Return Refuse("Login with key " & eid)
        End Function
        Public Function getEntitlementDetailsById(ByVal token As EMSToken, ByVal withLineItems As Boolean, ByVal entId As Integer) As T
            Return Refuse("getEntitlementDetailsById")
        End Function
        Public Function getLicenseModelById(ByVal token As EMSToken, ByVal licenseModelId As Integer) As T
            Return Refuse("getLicenseModelById")
        End Function
        Public Function createActivation(ByVal token As EMSToken, ByVal lineItemIds As Integer(), ByVal withDetails As Boolean) As T
            Return Refuse("createActivation")
        End Function
        Public Function completeActivation(ByVal token As EMSToken, ByVal activation As String) As T
            Return Refuse("completeActivation")
        End Function
        Public Function getEntityCustomAttributes(ByVal token As EMSToken, ByVal entityType As Integer, ByVal entityId As Integer) As T
            Return Refuse("getEntityCustomAttributes")
        End Function
        Public Function updateCustomAttribute(ByVal token As EMSToken, ByVal attributes As String) As T
            Return Refuse("updateCustomAttribute")
        End Function
        Public Function createRevocationRequest(ByVal token As EMSToken, ByVal licenseString As String, ByVal aid As String) As T
            Return Refuse("createRevocationRequest")
        End Function
        Public Function uploadRevocationOutput(ByVal token As EMSToken, ByVal revocationTicket As String, ByVal rid As String) As T
            Return Refuse("uploadRevocationOutput")
        End Function
        Public Function getPermissionTicketByRID(ByVal token As EMSToken, ByVal rid As String) As T
            Return Refuse("getPermissionTicketByRID")
        End Function
        Public Function renewLineItem(ByVal token As EMSToken, ByVal renew As String, ByVal withDetails As Boolean, ByVal endDate As Date, ByVal lineItemId As Integer) As T
            Return Refuse("renewLineItem")
        End Function
        Public Function getRenewedLicense(ByVal token As EMSToken, ByVal activationId As Integer) As T
            Return Refuse("getRenewedLicense")
        End Function
        Public Function getPreviousActivations(ByVal token As EMSToken, ByVal entId As Integer, ByVal lineItemId As Integer) As T
            Return Refuse("getPreviousActivations")
        End Function
        Public Function getActivationByAid(ByVal token As EMSToken, ByVal aid As String) As T
            Return Refuse("getActivationByAid")
        End Function
    End Class
End Namespace
