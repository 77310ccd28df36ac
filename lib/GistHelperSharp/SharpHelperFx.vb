Imports Microsoft.Win32
Imports GisTypeLib.Konstants

''' <summary>Machine settings for the GiDesk Java client.</summary>
Public Class SharpHelperFx

    ''' <summary>The registry key where Windows keeps the machine environment variables.</summary>
    Const k__MachineEnvKey As String = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"

    ''' <summary>
    ''' Sets the machine variables GISJREC732, GISJREC832 and GISJREC864 to the GiDesk JRE folders
    ''' under the BTech root; False when the registry cannot be written.
    ''' </summary>
    Public Shared Function SetSystemVar_JCLIENT(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_log As IO.StreamWriter) As Boolean
        Try
            Dim t_javabase As String = p_GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir & k__GiDeskJavaBase & "\"
            Using t_key As RegistryKey = Registry.LocalMachine.CreateSubKey(k__MachineEnvKey)
                For Each t_var As String() In {New String() {k__GideskJre7ENV, k__GiDeskJre7Rel}, New String() {k__GideskJre8ENV, k__GiDeskJre8Rel},
                                               New String() {k__GideskJre8x64ENV, k__GiDeskJre8x64Rel}}
                    t_key.SetValue(t_var(0), t_javabase & t_var(1), RegistryValueKind.ExpandString)
                    If p_log IsNot Nothing Then p_log.WriteLine("SetSystemVar_JCLIENT: " & t_var(0) & "=" & t_javabase & t_var(1))
                Next
            End Using
            Return True
        Catch ex As Exception
            If p_log IsNot Nothing Then p_log.WriteLine("SetSystemVar_JCLIENT: " & ex.Message)
            Return False
        End Try
    End Function
End Class
