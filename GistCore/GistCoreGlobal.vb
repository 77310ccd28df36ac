' Holds program-wide title and version strings plus folder and log paths, each built from
' environment variables when the module is first used.
Imports System.Environment

Module GistCoreGlobal

    Public GistallerTitle As String = "$t_gistaller"
    Public GistallerVersion As String = "$v_gistaller"

#Region "Fields Client Globals"
    ''' <summary>
    ''' Takes the parent of the Common Files folder, so "C:\Program Files\Common Files" yields
    ''' "C:\Program Files".
    ''' </summary>
    Public sys__CommonProgramFiles As String = IO.Path.GetDirectoryName(GetEnvironmentVariable("CommonProgramFiles"))
    Public sys__UserProfileDir As String = GetEnvironmentVariable("USERPROFILE")

#Region "System Fields"
    ''' <summary>
    ''' Points at a log file under the user's temporary folder.
    ''' </summary>
    Public gsys__prelogpath As String = IO.Path.Combine(GetEnvironmentVariable("TEMP"), "Gistaller.logs\logclient\GISTALLERSYS.log")
#End Region

#End Region

End Module
