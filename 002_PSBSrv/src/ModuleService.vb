''' <summary>
''' Entry point of PSBSrv.exe. Until the backup service class exists, it does nothing.
''' </summary>
Module ModuleService
    Sub Main()
    End Sub
End Module
