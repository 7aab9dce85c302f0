' The start: EMSAct.exe LicenseType Task [Key [px]], e.g. "EMSAct.exe Standalone 1" or
' "EMSAct.exe Network 6 KEY". The arguments fill cDataTransfer.SharedData, which MainForm reads
' when it loads.
Module Program
    Public Sub Main(ByVal args As String())
        With cDataTransfer.SharedData
            If args.Length > 0 Then .LicenseType = args(0)
            If args.Length > 1 Then .Task = CInt(args(1))
            If args.Length > 2 Then .EIDTransfer = args(2)
            If args.Length > 3 Then .px = args(3)
        End With
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
    End Sub
End Module
