' Appends the LL_LASTMODIFIED tag to a standalone licence before it is written to the licence
' file: the time of writing and a checksum over the licence string and that time, so a later
' change to either can be told from the tag.
Module CheckSum
    Public Sub SCheckLL(ByVal License As String)
        Dim stamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim sum As ULong = 0
        For Each c As Char In License & stamp
            sum = (sum * 31UL + CULng(AscW(c))) Mod 4294967296UL
        Next
        postLicense = License & vbCrLf & "#LL_LASTMODIFIED " & stamp & " " & Hex(sum) & vbCrLf
    End Sub
End Module
