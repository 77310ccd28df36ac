Imports System.IO
Imports System.Text

''' <summary>
''' System information as ini text: each query returns one [EntryPrefix + NAME] section ending with
''' a line break. Read from what the framework and the /proc and /sys files of this machine offer.
''' </summary>
Public Module WinOSinfo
    ''' <summary>
    ''' Every Query_ function here puts this prefix before its section name. "PC1_" gives
    ''' [PC1_OSINFO]; the empty default gives [OSINFO].
    ''' </summary>
    Public EntryPrefix As String = String.Empty

    Public Function GetProductVersion() As String
        ' This is the version of this library's assembly, as text followed by CRLF.
        Return GetType(WinOSinfo).Assembly.GetName().Version.ToString & vbCrLf
    End Function

    ''' <summary>First line of a system file, or "" when it can't be read.</summary>
    Friend Function ReadSys(ByVal p_path As String) As String
        Try
            ' Only the text before the first LF is kept, trimmed, so the trailing newline of sysfs
            ' files drops out. Any read error gives "".
            If File.Exists(p_path) Then Return File.ReadAllText(p_path).Split(ControlChars.Lf)(0).Trim
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>Value of the first "key : value" line of a /proc file starting with p_key.</summary>
    Private Function ProcValue(ByVal p_path As String, ByVal p_key As String) As String
        If Not File.Exists(p_path) Then Return String.Empty
        ' Unlike ReadSys, a read error here propagates to the Query_ caller.
        For Each t_line As String In File.ReadAllLines(p_path)
            ' The match is by case-sensitive prefix, and the value is everything after the first
            ' colon. "MemTotal:   16318480 kB" gives "16318480 kB", unit kept.
            If t_line.StartsWith(p_key) AndAlso t_line.Contains(":") Then Return t_line.Substring(t_line.IndexOf(":"c) + 1).Trim
        Next
        Return String.Empty
    End Function

    Friend Function Section(ByVal p_prefix As String, ByVal p_name As String, ByVal ParamArray p_pairs() As String) As String
        Dim t_sb As New StringBuilder("[" & p_prefix & p_name & "]" & vbCrLf)
        ' Pairs are read as name then value. An odd count drops the last name: ("A","1","B")
        ' writes only "A=1". No pairs writes just the header.
        For i As Integer = 0 To p_pairs.Length - 2 Step 2
            t_sb.Append(p_pairs(i) & "=" & p_pairs(i + 1) & vbCrLf)
        Next
        Return t_sb.ToString
    End Function

    Public Function Query_OSMODEL() As String
        ' When the DMI files are absent, the keys are still written, with empty values.
        Return Section(EntryPrefix, "OSMODEL", "Manufacturer", ReadSys("/sys/class/dmi/id/sys_vendor"), "Model", ReadSys("/sys/class/dmi/id/product_name"))
    End Function

    Public Function Query_OSINFO() As String
        Return Section(EntryPrefix, "OSINFO", "Caption", Environment.OSVersion.VersionString, "Version", Environment.OSVersion.Version.ToString,
                       "OSArchitecture", If(Environment.Is64BitOperatingSystem, "64", "32"), "CSName", Environment.MachineName, "UserName", Environment.UserName)
    End Function

    Public Function Query_BIOS() As String
        Return Section(EntryPrefix, "BIOS", "Manufacturer", ReadSys("/sys/class/dmi/id/bios_vendor"), "Version", ReadSys("/sys/class/dmi/id/bios_version"),
                       "ReleaseDate", ReadSys("/sys/class/dmi/id/bios_date"))
    End Function

    Public Function Query_Processor() As String
        ' The name comes from the first "model name" line only. The count comes from the
        ' framework.
        Return Section(EntryPrefix, "PROCESSOR", "Name", ProcValue("/proc/cpuinfo", "model name"), "NumberOfLogicalProcessors", Environment.ProcessorCount.ToString)
    End Function

    Public Function Query_Memory() As String
        ' MemAvailable is reported as the free memory. Both values keep /proc's "kB" text.
        Return Section(EntryPrefix, "MEMORY", "TotalPhysicalMemory", ProcValue("/proc/meminfo", "MemTotal"), "FreePhysicalMemory", ProcValue("/proc/meminfo", "MemAvailable"))
    End Function

    Public Function Query_DiskDrive() As String
        Dim t_pairs As New List(Of String)
        If Directory.Exists("/sys/block") Then
            For Each t_disk As String In Directory.GetDirectories("/sys/block")
                Dim t_name As String = Path.GetFileName(t_disk)
                ' Devices named loop* and ram* are left out.
                If t_name.StartsWith("loop") OrElse t_name.StartsWith("ram") Then Continue For
                ' The size file counts 512-byte sectors: "1000215216" gives 512110190592. A
                ' missing file gives Val("")=0, so Size=0. The "0" format keeps the Double out of
                ' exponent notation.
                t_pairs.AddRange({t_name & "_Model", ReadSys(Path.Combine(t_disk, "device/model")),
                                  t_name & "_Size", (Val(ReadSys(Path.Combine(t_disk, "size"))) * 512).ToString("0")})
            Next
        End If
        Return Section(EntryPrefix, "DISKDRIVE", t_pairs.ToArray)
    End Function

    Public Function Query_LogicalDisk() As String
        Dim t_pairs As New List(Of String)
        For Each t_drive As DriveInfo In DriveInfo.GetDrives()
            ' OrElse reads TotalSize only on ready drives, since TotalSize throws otherwise.
            ' Mounts reporting size 0 are skipped.
            If Not t_drive.IsReady OrElse t_drive.TotalSize = 0 Then Continue For
            ' Name is the mount point, so the root gives keys like "/_Size".
            t_pairs.AddRange({t_drive.Name & "_FileSystem", t_drive.DriveFormat, t_drive.Name & "_Size", t_drive.TotalSize.ToString,
                              t_drive.Name & "_FreeSpace", t_drive.AvailableFreeSpace.ToString})
        Next
        Return Section(EntryPrefix, "LOGICALDISK", t_pairs.ToArray)
    End Function

    Public Function Query_VideoController() As String
        Dim t_pairs As New List(Of String)
        If Directory.Exists("/sys/class/drm") Then
            ' "card?" matches "card" plus at most one character, so connector entries such as
            ' card0-HDMI-A-1 are left out.
            For Each t_card As String In Directory.GetDirectories("/sys/class/drm", "card?")
                t_pairs.AddRange({Path.GetFileName(t_card) & "_Vendor", ReadSys(Path.Combine(t_card, "device/vendor")),
                                  Path.GetFileName(t_card) & "_Device", ReadSys(Path.Combine(t_card, "device/device"))})
            Next
        End If
        Return Section(EntryPrefix, "VIDEOCONTROLLER", t_pairs.ToArray)
    End Function

    Public Function Query_NetworkAdapter() As String
        Dim t_pairs As New List(Of String)
        For Each t_nic As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim t_ips As New List(Of String)
            For Each t_addr As Net.NetworkInformation.UnicastIPAddressInformation In t_nic.GetIPProperties.UnicastAddresses
                t_ips.Add(t_addr.Address.ToString)
            Next
            ' Several addresses, IPv4 and IPv6, are joined by commas. An interface with none gives
            ' an empty _IPAddress.
            t_pairs.AddRange({t_nic.Name & "_MACAddress", t_nic.GetPhysicalAddress.ToString, t_nic.Name & "_IPAddress", String.Join(",", t_ips)})
        Next
        Return Section(EntryPrefix, "NETWORKADAPTER", t_pairs.ToArray)
    End Function
End Module
