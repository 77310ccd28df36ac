' Collects Windows and application details into ini files, and packs a tally folder into an
' encoded archive. SetWindowsInfo calls MID_setLocal first, then deletes version.ini and rewrites
' systeminfo.ini. fx10tely empties the tally folder and copies resolved base files and ACU
' .alc/.3lc files into place. It then runs vutil32 to unload one file, zips the folder,
' XOR-encodes the zip into a .w file and deletes the zip and the folder. Every path comes from
' SupportFx.SynResolver keys, and any exception ends the process through Terminate.AbEnd instead
' of returning False.
Imports System
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.Text
Imports System.Text.ASCIIEncoding
Imports GisTypeLib
Imports GiSystemInfo.WinOSinfo

Module SysinfoHelper4server
    
  ''' <summary>
  ''' Returns True only after systeminfo.ini is fully written. On any exception AbEnd exits the
  ''' process, so callers never receive False.
  ''' </summary>
  Function SetWindowsInfo() As Boolean
    Try
      PushLog()
      Writelog("SetWindowsInfo()")
      '20220208 JP_2121019199_Defect0028549_Cleanup TempSurvey and serial info
      MID_setLocal()
      '
      Dim t_versionini As String = Fx_ComposeBTdir() & "giserver" & k__dsp & "ini" & k__dsp & "version.ini"
      If File.Exists(t_versionini) Then
        File.Delete(t_versionini)
      End If
      '
      Dim t_SysteminfoFile As String = Fx_ComposeBTdir() & "giserver" & k__dsp & "ini" & k__dsp & "systeminfo.ini"
      ' StreamWriter(path) truncates an existing systeminfo.ini, so each run replaces the whole
      ' file. The date and time use the current culture's short formats.
      Dim t_SystemInfoSW As New StreamWriter(t_SysteminfoFile)
      With t_SystemInfoSW
        .WriteLine("#D=" & Now.ToShortDateString) '補上日期顯示 2012/5/8
        .WriteLine("#T=" & Now.ToShortTimeString) '補上時間顯示 2012/5/8
        '
        .Write("#V=" & GiSystemInfo.WinOSinfo.GetProductVersion())
        '
        GiSystemInfo.WinOSinfo.EntryPrefix = "WINOS_"
        ' EntryPrefix is shared state assigned before the Query_ calls. Write adds no newline, so
        ' the #V= value and each query result run together unless the returned text carries its
        ' own breaks.
        .Write(GiSystemInfo.WinOSinfo.Query_OSMODEL())
        .Write(GiSystemInfo.WinOSinfo.Query_OSINFO())
        .Write(GiSystemInfo.WinOSinfo.Query_BIOS())
        .Write(GiSystemInfo.WinOSinfo.Query_Processor())
        .Write(GiSystemInfo.WinOSinfo.Query_Memory())
        .Write(GiSystemInfo.WinOSinfo.Query_DiskDrive())
        .Write(GiSystemInfo.WinOSinfo.Query_LogicalDisk())
        .Write(GiSystemInfo.WinOSinfo.Query_VideoController())
        .Write(GiSystemInfo.WinOSinfo.Query_NetworkAdapter())
        '
        .WriteLine("[SRVWINACU]")
        .WriteLine("Folder=" & COBOL.VersionFolder)
        ' The prefix is assigned before the query that follows, so moving this line changes the
        ' state that call runs under.
        GiSystemInfo.AppInfo.EntryPrefix = "SRVWINAPP_"
        .Write(GiSystemInfo.AppInfo.Query_AppliSize(GlobalData.gv_GisRootPath))
      End With
      ' Close flushes the buffered text to systeminfo.ini.
      t_SystemInfoSW.Close()
      Writelog(Boolean.TrueString)
      PopLog()
      SetWindowsInfo = True
    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Function
  '
  '20220208 JP_2121019199_Defect0028549_Cleanup TempSurvey and serial info
  Private Sub MID_setLocal()
    ' Deletes the ${_mid} file on every call. The ${_guid_s} file is kept when it already holds 36
    ' bytes, the length of a hyphenated Guid string; a missing or wrong-length file is replaced
    ' with a fresh GUID, written as ASCII with no trailing newline.
    Try
      PushLog()
      Writelog("MID_setLocal()")
      Dim t_currfile As String
      Dim t_guidfile As String

      t_currfile = SupportFx.SynResolver("${_mid}")
      If File.Exists(t_currfile) Then
        File.Delete(t_currfile)
      End If
      '
      Dim t_newvalue As String = System.Guid.NewGuid.ToString
      t_newvalue = t_newvalue.Replace("{", String.Empty).Replace("}", String.Empty)
      '
      t_guidfile = SupportFx.SynResolver("${_guid_s}")
      If Not File.Exists(t_guidfile) Then
        Writelog("MID_setLocal() -new:" & t_newvalue)
        ' CreateNew throws if the file appeared after the Exists check, which sends the run to
        ' AbEnd.
        Dim t_fx As FileStream = File.Open(t_guidfile, FileMode.CreateNew, FileAccess.Write)
        Dim t_contx As Byte() = New ASCIIEncoding().GetBytes(t_newvalue)
        t_fx.Write(t_contx, 0, t_contx.Length)
        t_fx.Flush()
        t_fx.Close()
      Else
        Dim t_finfo As New FileInfo(t_guidfile)
        ' Only the length is checked, not the content; for example, a 38-byte braced GUID fails
        ' the test and is rewritten.
        If t_finfo.Length <> 36 Then
          Writelog("MID_setLocal() -t_finfo.Length:" & t_finfo.Length.ToString)
          Writelog("MID_setLocal() -upd:" & t_newvalue)
          ' The file is deleted first because CreateNew below refuses to open an existing file.
          File.Delete(t_guidfile)
          Dim t_fx As FileStream = File.Open(t_guidfile, FileMode.CreateNew, FileAccess.Write)
          Dim t_contx As Byte() = New ASCIIEncoding().GetBytes(t_newvalue)
          t_fx.Write(t_contx, 0, t_contx.Length)
          t_fx.Flush()
          t_fx.Close()
        End If
      End If
      Writelog(Boolean.TrueString)
      PopLog()
    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Runs in a fixed order: clean outputs, copy files into place, unload, zip, encode, then delete
  ''' the zip and folder. Later steps read files that earlier ones produce, so reordering breaks the
  ''' run.
  ''' </summary>
  Sub fx10tely()
    Try
      PushLog()
      Writelog("fx10tely()")

      '>>>20101026 for clean tally folder
      Dim t_tallypath As String
      t_tallypath = SupportFx.SynResolver("${_tly}")
      ' The recursive delete and re-create leave the zip step a folder holding only this run's
      ' files.
      If IO.Directory.Exists(t_tallypath) Then
        IO.Directory.Delete(t_tallypath, True)
      End If
      Threading.Thread.Sleep(256)
      IO.Directory.CreateDirectory(t_tallypath)
      Threading.Thread.Sleep(256)

      '>>>20101006 for old file-remove
      Writelog("fx10tely().removeold")
      Dim t_gpiPath As String
      t_gpiPath = SupportFx.SynResolver("${_GPIold}")
      ' This step has its own Try because Directory.Delete throws when the folder is absent; that
      ' failure is only logged and the run continues.
      Try
        IO.Directory.Delete(t_gpiPath, True)
      Catch ex As Exception
        Writelog(ex.Message)
      End Try

      '>>>20101006 for new file-remove
      Writelog("fx10tely().removenew")
      Dim t_tallyd_old As String
      Dim t_tallyd_new As String
      t_tallyd_old = SupportFx.SynResolver("${_tlyzip_d}")
      ' The .w path is the zip path with ".zip" replaced, e.g. x.zip becomes x.w.
      t_tallyd_new = t_tallyd_old.Replace(".zip", ".w")
      ' Both outputs are removed up front: the encoder opens the .w file with CreateNew, which
      ' fails if it exists.
      If IO.File.Exists(t_tallyd_old) Then
        IO.File.Delete(t_tallyd_old)
      End If
      If IO.File.Exists(t_tallyd_new) Then
        IO.File.Delete(t_tallyd_new)
      End If

      '>>>20120704 for copy specialfiles
      Writelog("fx10tely().baseinfo")
      ' File.Copy without overwrite throws when a destination exists, ending the run through
      ' AbEnd. The ${_guid_s} source is copied but not deleted below, so it stays for
      ' MID_setLocal's length check.
      IO.File.Copy(SupportFx.SynResolver("${_fres_s}"), SupportFx.SynResolver("${_fres_d}"))
      IO.File.Copy(SupportFx.SynResolver("${_guid_s}"), SupportFx.SynResolver("${_guid_d}"))
      IO.File.Copy(SupportFx.SynResolver("${_sysini_s}"), SupportFx.SynResolver("${_sysini_d}"))

      '>>>20120704 for clean specialfiles
      Writelog("fx10tely().baseinfo.del")
      IO.File.Delete(SupportFx.SynResolver("${_fres_s}"))
      IO.File.Delete(SupportFx.SynResolver("${_finx}"))
      IO.File.Delete(SupportFx.SynResolver("${_fvix}"))

      '>>>20101006 for ACU & bat
      Writelog("fx10tely().acuinfo")
      Dim acuRunBase As String
      Dim upd_ConBase As String
      Dim updbase(1) As String
      ' Two bases times five version folders times four file names give 40 candidate paths, e.g.
      ' <conbase>\700\bin\wrun32.alc; only the ones that exist are copied.
      Dim updsubdir() As String = {"700", "800", "900", "920", "1000"}
      Dim updFilebase() As String = {"acurcl.alc", "wrun32.alc", "acurcl.3lc", "wrun32.3lc"}
      '
      upd_ConBase = SupportFx.SynResolver("${_acuconbase}")
      acuRunBase = SupportFx.SynResolver("${_acurunbase}")
      updbase(0) = upd_ConBase
      updbase(1) = acuRunBase

      Dim b As String
      Dim ds As String
      Dim fb As String
      For Each b In updbase
        For Each ds In updsubdir
          For Each fb In updFilebase
            Dim t_acupathX As String
            Dim t_destpathX As String
            t_acupathX = b & "\" & ds & "\bin\" & fb
            Writelog("t_acupathX:" & t_acupathX)
            If IO.File.Exists(t_acupathX) Then
              '20121212 JP_1210049921_Defect540_OMNNext_9101_Mantis7379
              t_destpathX = t_tallypath & "\" & ds & "_" & fb
              Writelog("t_destpathX:" & t_destpathX)
              '
              '20130411 JP_0712183970_Defect AP Install_Mantis0006031
              If IO.File.Exists(t_destpathX) Then
                Dim t_dtnow As Date
                Dim t_name As String
                Dim t_rndNum As Integer
                t_dtnow = Now()
                t_rndNum = (New Random(t_dtnow.Millisecond)).Next()
                t_name = t_rndNum.ToString()
                t_destpathX = t_destpathX & "." & t_name
                Writelog("new t_destpathX:" & t_destpathX)
              End If
              '
              IO.File.Copy(t_acupathX, t_destpathX)
            End If
          Next
        Next
      Next

      Dim t_lmanold As String
      Dim t_lmannew As String
      t_lmanold = SupportFx.SynResolver("${_lman}")
      t_lmannew = SupportFx.SynResolver("${_lmanseq}")
      '
      If IO.File.Exists(t_lmanold) Then
        Dim t_lmancmdx As String = String.Empty
        ' Runs only when the ${_lman} file exists. vutil32 is taken from the runtime base when
        ' gv_IsLocal is set and from the other base otherwise, under COBOL.VersionFolder.
        If gv_IsLocal Then
          t_lmancmdx = acuRunBase & "\" & COBOL.VersionFolder & "\bin\" & "vutil32.exe"
        Else
          t_lmancmdx = upd_ConBase & "\" & COBOL.VersionFolder & "\bin\" & "vutil32.exe"
        End If
        Dim t_vutilcmd As String = t_lmancmdx & " -unload -q " & t_lmanold & " " & t_lmannew
        Writelog("t_vutilcmd:" & t_vutilcmd)
        ' Shell with Wait=True blocks until vutil32 exits and hides its window. Its exit code is
        ' not read, so the existence test below is the only check.
        Shell(t_vutilcmd, AppWinStyle.Hide, True)

        If Not IO.File.Exists(t_lmannew) Then
          Throw New Exception("!NOTFOUND:" & t_lmannew)
        End If

      End If

      '>>>20130709 add license file.
      If IO.File.Exists(SupportFx.SynResolver("${_lsigle_s}")) Then
        IO.File.Copy(SupportFx.SynResolver("${_lsigle_s}"), SupportFx.SynResolver("${_lsigle_d}"))
      End If
      If IO.File.Exists(SupportFx.SynResolver("${_lsigleloc_s}")) Then
        IO.File.Copy(SupportFx.SynResolver("${_lsigleloc_s}"), SupportFx.SynResolver("${_lsigleloc_d}"))
      End If
      

      '>>>20101006 for Zip
      Writelog("fx10tely().zip ...")
      ' Zips into ${_tlyzip_d}, the same path held in t_tallyd_old, which the encoder reads next.
      Zipper.ZipDir(t_tallypath, SupportFx.SynResolver("${_tlyzip_d}"))

      '>>>20130322 encode
      Dim t_filenx As FileStream = File.Open(t_tallyd_old, FileMode.Open, FileAccess.Read)
      Dim nsize As Integer = t_filenx.Length
      ' sbyte depends only on the file length and lies in 1..512; e.g. a 1000-byte zip gives 1000
      ' Mod 512 + 1 = 489.
      Dim [sbyte] As Integer = nsize Mod 512 + 1

      ' A VB array declares its upper bound, so this holds nsize + 1 bytes; only the first nsize
      ' are written out.
      Dim arrbytefx(nsize) As Byte
      Dim orderx As Integer = 0
      For orderx = 0 To nsize - 1
        Dim seqx As Integer = orderx + 1
        ' First mask k1 = 1 + ((seqx*sbyte) Mod 255), range 1..255. For seqx=1 and sbyte=489: 1 +
        ' 234 = 235.
        Dim t_posbase10 As Byte = 1 + (seqx * [sbyte] Mod 255)
        Dim curract As Byte = t_filenx.ReadByte
        '
        If orderx = 0 Then
          arrbytefx(orderx) = curract Xor t_posbase10  '2013/06/13 add
        Else
          ' Each byte after the first also Xors in the previous output byte after its second mask,
          ' chaining every byte to all before it, so bytes must be processed in order.
          arrbytefx(orderx) = curract Xor t_posbase10 Xor arrbytefx(orderx - 1)   '2013/06/13 add
        End If
        '
        Dim i255tocolumn As Integer = (seqx Mod 255) + 1
        ' Continuing the example: column = 1 Mod 255 + 1 = 2, then 2*489 Mod 512 + 1 = 467, then
        ' k2 = 1 + (2*467 Mod 255) = 170. The first output byte is therefore b Xor 235 Xor 170.
        Dim jse512tonumber As Integer = (i255tocolumn * [sbyte]) Mod 512 + 1
        Dim t_posbase255 As Byte = 1 + (i255tocolumn * jse512tonumber Mod 255)
        arrbytefx(orderx) = arrbytefx(orderx) Xor t_posbase255
      Next
      t_filenx.Close()

      ' The .w file starts with the two bytes 22, 1, followed by the nsize encoded bytes.
      Dim t_defaverx() As Byte = {22, 1}
      Dim t_filenz As FileStream = File.Open(t_tallyd_new, FileMode.CreateNew, FileAccess.Write)
      t_filenz.Write(t_defaverx, 0, 2)
      t_filenz.Write(arrbytefx, 0, nsize)
      t_filenz.Flush()
      t_filenz.Close()


      '>>>20101006 for clean
      IO.File.Delete(t_tallyd_old)
      ' Only the .w file is left; the plain zip and the tally folder are removed.
      IO.Directory.Delete(t_tallypath, True)

      Writelog(Boolean.TrueString)
      PopLog()

    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Sub

End Module
