' What the start hands to MainForm: the licence type, the task code (an eAction number), the key
' and the first part of px, taken from the command line.
Public Class cDataTransfer
    Public Shared SharedData As New cDataTransfer
    Public LicenseType As String = ""
    Public Task As Integer
    Public EIDTransfer As String = ""
    Public px As String = ""
End Class
