' Test helper: sets GistCore going as App.exe does, then ends the run with
' Terminate.AbEnd(<errno>, ..., <UI message>) from the command line; "manual" stands for a server
' that asked for a manual update (the _gisupdate answer 3072). "prereq <zip> <unzip folder>" first
' installs that prerequisites pack with the local installer and ends with 0 when it went in.
Module AbEndRunner
    Sub Main(ByVal args As String())
        Dim gd As New GistCore.GlobalData
        gd.AssignDefaultGlobalValues()
        GistCore.Storage.Get_GISTALLERSYS(gd)
        GistCore.Logging.StartLog("default")
        gd.ReAssignGlobalVars()
        GistCore.Storage.Get_GistSettings(gd)
        If args(0) = "prereq" Then
            gd.Modes.UseLocalInstaller = True
            Dim t_ok As Boolean = GistCore.PreReq.Install(gd, New GisTypeLib.Structures.s__Archivio With {.ZipFilePath = args(1), .UnzipDir = args(2)})
            GistCore.Terminate.AbEnd(gd, If(t_ok, 0, 1))
        End If
        gd.Patching.ManuallyUpdateALL = (args.Length > 1 AndAlso args(1) = "manual")
        GistCore.Terminate.AbEnd(gd, CInt(args(0)), Nothing, Nothing, If(args.Length > 1 AndAlso args(1) <> "manual", args(1), Nothing), "test")
    End Sub
End Module
