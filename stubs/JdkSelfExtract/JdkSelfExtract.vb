' STAND-IN for the Windows JDK/JRE self-extracting installer that gisupdate's IMGR_JAVASYS copies
' into giserver\jdk|jre\<version> and starts there. The real one unpacks a Java runtime; this plain
' stand-in only lays the runtime's "release" marker in its working folder and exits 0.
Module JdkSelfExtract
    Function Main() As Integer
        IO.File.WriteAllText(IO.Path.Combine(Environment.CurrentDirectory, "release"), "IMPLEMENTOR=""stand-in""" & vbLf)
        Return 0
    End Function
End Module
