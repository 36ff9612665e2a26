' One flag per command-line switch, filled by StartingArguments from case-insensitive substring
' tests, with ShowOutput as the inverse of Force; ReadArdata also sets ResolveNames when no data
' file exists, and the scan, print and file routines read the flags.
Partial Module HostsFileManager

    Private Structure CommandOptions
        Dim ShowHelp As Boolean
        Dim AddRequested As Boolean
        Dim RemoveRequested As Boolean
        Dim ClearScreenRequested As Boolean
        Dim BackupRequested As Boolean
        Dim DeleteRequested As Boolean
        Dim OpenRequested As Boolean
        Dim RestoreRequested As Boolean
        Dim ResolveNames As Boolean
        Dim PauseAtEnd As Boolean
        Dim HideSuccess As Boolean
        Dim HideFailure As Boolean
        Dim SkipDiscovery As Boolean
        Dim HideDynamic As Boolean
        Dim HideStatic As Boolean
        Dim Force As Boolean
        Dim ShowOutput As Boolean
    End Structure

End Module
