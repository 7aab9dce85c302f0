' STAND-IN for the RMS licensing library SentinelRMSCore, a licence server's client that can't be
' had here. It always refuses licences: every licence request, addition, deletion and revocation
' raises RMSLicenseCoreException. Server info and machine ids answer from this machine.
Imports System.Net
Imports System.Text

Namespace SentinelRMSCore.Structs
    Public Class VLSmachineID
        Public host_name As String = ""
        Public ip_addr As String = ""
    End Class

    Public Class VLSservInfo
        Public major_no As Integer
        Public minor_no As Integer
        Public machine_id As New VLSmachineID
    End Class
End Namespace

Namespace SentinelRMSCore.Constants
    Public Class Constants
        Public Enum VLS_FILE_TYPE
            VLS_FILENAME = 1
        End Enum
    End Class
End Namespace

Namespace SentinelRMSCore.RMSException
    Public Class RMSLicenseCoreException
        Inherits Exception
        Private ReadOnly code As Integer
        Public Sub New(ByVal code As Integer, ByVal message As String)
            MyBase.New(message)
            Me.code = code
        End Sub
        Public Function getErrorCode() As Integer
            Return code
        End Function
        Public Function getErrorMessage() As String
            Return Message
        End Function
    End Class
End Namespace

Namespace SentinelRMSCore
    Public Class RMSDKCore
        ''' <summary>The code every refused licence call raises.</summary>
        Public Const REFUSED As Integer = 1
        ''' <summary>The version this stand-in reports as its licence manager's.</summary>
        Public Const MAJOR_NO As Integer = 9, MINOR_NO As Integer = 7
        Private Const SELECTOR_IP As UInteger = &H2UI, SELECTOR_HOST As UInteger = &H8UI

        ' Error handling, the server to contact and the licence file change nothing here: every
        ' licence call is refused whatever they are.
        Private Sub Refuse(ByVal request As String)
            Throw New RMSException.RMSLicenseCoreException(REFUSED, request & " refused: this stand-in licence library grants no licences.")
        End Sub

        Public Sub VLSerrorHandle(ByVal onOff As Integer)
        End Sub
        Public Function VLSinitialize() As Integer
            Return 0
        End Function
        Public Sub VLScleanup()
        End Sub
        Public Sub VLSsetContactServer(ByVal server As String)
        End Sub
        Public Sub VLSsetFileName(ByVal fileType As Constants.Constants.VLS_FILE_TYPE, ByVal fileName As String)
        End Sub

        ''' <summary>Writes the first bufferLength - 1 hex digits of the licence string's MD5.</summary>
        Public Sub VLScalculateLicenseHash(ByVal license As String, ByVal hash As StringBuilder, ByVal bufferLength As Integer)
            Dim digest As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(license))
            hash.Clear()
            hash.Append(BitConverter.ToString(digest).Replace("-", "").Substring(0, bufferLength - 1))
        End Sub

        ''' <summary>
        ''' serverHost is ignored here: this stub always reports the fixed version 9.7 and this
        ''' machine's host name, whereas the real call asks the licence server on that host and
        ''' fails when none answers there.
        ''' </summary>
        Public Function VLSgetServInfo(ByVal serverHost As String, ByVal info As Structs.VLSservInfo) As Integer
            info.major_no = MAJOR_NO
            info.minor_no = MINOR_NO
            info.machine_id.host_name = Dns.GetHostName()
            Return 0
        End Function

        Public Sub VLSinitMachineID(ByVal machine As Structs.VLSmachineID)
            machine.host_name = ""
            machine.ip_addr = ""
        End Sub

        ''' <summary>Fills the host name (selector 8) and the first IPv4 address (selector 2) as asked.</summary>
        Public Function VLSgetMachineID(ByVal selectorRequired As UInteger, ByVal machine As Structs.VLSmachineID, ByRef selectorUsed As UInteger) As Integer
            ' Only the IP (2) and host-name (8) selector bits are kept in selectorUsed; any other
            ' bit asked for is dropped, where the real library also locks to further machine
            ' properties.
            selectorUsed = selectorRequired And (SELECTOR_IP Or SELECTOR_HOST)
            If (selectorUsed And SELECTOR_HOST) <> 0 Then machine.host_name = Dns.GetHostName()
            If (selectorUsed And SELECTOR_IP) <> 0 Then
                For Each address As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                    If address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                        machine.ip_addr = address.ToString()
                        Exit For
                    End If
                Next
            End If
            Return 0
        End Function

        ''' <summary>The lock code: the selector and a hash of the selected machine fields, in hex.</summary>
        Public Function VLSmachineIDToLockCodeEx(ByVal machine As Structs.VLSmachineID, ByVal selector As UInteger, ByVal lockCode As StringBuilder) As Integer
            Dim digest As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(machine.host_name & "|" & machine.ip_addr))
            lockCode.Clear()
            lockCode.Append(Hex(selector) & "-" & BitConverter.ToString(digest, 0, 8).Replace("-", ""))
            Return 0
        End Function

        Public Function LSRequest(ByVal licenseSystem As String, ByVal publisher As String, ByVal featureName As String, ByVal featureVersion As String, ByRef units As UInteger, ByVal logComment As String, ByRef vendorAttrs As Object, ByRef handle As Integer) As Integer
            Refuse("Licence request for " & featureName & " " & featureVersion)
            Return REFUSED
        End Function
        Public Sub VLSgetLicInUseFromHandle(ByVal handle As Integer, ByRef totalInUse As Integer)
            Refuse("Licence handle " & handle)
        End Sub
        Public Sub LSRelease(ByVal handle As Integer, ByVal units As Integer, ByVal logComment As String)
            Refuse("Licence handle " & handle)
        End Sub
        Public Sub VLSaddFeatureToFile(ByVal license As String)
            Refuse("Adding a licence")
        End Sub
        Public Sub VLSdeleteLicenseFromFile(ByVal featureName As String, ByVal featureVersion As String, ByVal licenseHash As String, ByVal hashLength As Integer, ByVal deleteTicket As StringBuilder, ByVal maxTicketSize As Integer)
            Refuse("Deleting the licence for " & featureName & " " & featureVersion)
        End Sub
        Public Sub VLSrevokeByPermissionTicket(ByVal featureName As String, ByVal featureVersion As String, ByVal permissionTicket As Byte(), ByVal ticketLength As UInteger, ByRef revocationTicket As Byte())
            Refuse("Revocation")
        End Sub
    End Class
End Namespace
