' Stand-in for the Windows commands that the program starts and this machine lacks: cmd.exe /c A & B && ...
' (net, sc, rd, copy, secedit and gpupdate inside it), sc.exe, net.exe, ping, and cscript running slmgr.vbs or
' ospp.vbs. stubs/commands/<command> runs it with the command's name first. Services are those of the
' System.ServiceProcess stand-in; paths are found in the stand-in drive ./C:. The KMS server is a licence server
' that this machine lacks: like an unreachable one, it refuses every activation, so Windows and Office stay
' unlicensed here.
Module WindowsCommands
    Const AccountPolicyKey As String = "SOFTWARE\WindowsHostStandIn\AccountPolicy"
    Const WindowsLicensingKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\SoftwareProtectionPlatform"
    Const OfficeLicensingKey As String = "SOFTWARE\Microsoft\OfficeSoftwareProtectionPlatform"

    Function Main(args As String()) As Integer
        Return Run(args(0), args.Skip(1).ToArray())
    End Function

    Function Run(command As String, args As String()) As Integer
        Select Case command.ToLowerInvariant().Replace(".exe", "")
            Case "cmd" : Return RunCmd(args)
            Case "net" : Return RunNet(args)
            Case "sc" : Return RunSc(args)
            Case "rd" : Return RunRd(args)
            Case "copy" : Return RunCopy(args)
            Case "secedit" : Return RunSecedit(args)
            Case "gpupdate"
                Console.WriteLine("Updating policy..." & vbLf & vbLf & "Computer Policy update has completed successfully." & vbLf & "User Policy update has completed successfully.")
                Return 0
            Case "ping" : Return RunPing(args)
            Case "cscript" : Return RunCscript(args)
        End Select
        Console.WriteLine("'" & command & "' is not recognized as an internal or external command, operable program or batch file.")
        Return 9009
    End Function

    ' /c A & B && C ...: as in cmd, && runs the next command only after a success and binds tighter than &, which
    ' runs it whatever happened before; the exit code is that of the last command run.
    Function RunCmd(args As String()) As Integer
        Dim exitCode = 0
        Dim skipping = False
        Dim command As New List(Of String)
        For Each arg In args.Skip(1).Concat({"&"})
            If arg <> "&&" AndAlso arg <> "&" Then
                command.Add(arg)
                Continue For
            End If
            If Not skipping Then exitCode = Run(command(0), command.Skip(1).ToArray())
            skipping = arg = "&&" AndAlso (skipping OrElse exitCode <> 0)
            command.Clear()
        Next
        Return exitCode
    End Function

    ' Mono drops the backslashes of an unquoted argument (C:\Temp\password.inf arrives as C:Temppassword.inf), so
    ' a path is found in the stand-in drive by its names alone; a name that is not there is new in the deepest
    ' folder found.
    Function DrivePath(windowsPath As String) As String
        Dim names = windowsPath.Replace("%SystemRoot%", "C:Windows").Replace("\", "").Replace("/", "")
        Return FindInFolder(Path.Combine(Environment.CurrentDirectory, "C:"), names.Substring(2))
    End Function

    Function FindInFolder(folder As String, names As String) As String
        For Each entry In Directory.GetFileSystemEntries(folder)
            Dim name = Path.GetFileName(entry)
            If names.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return entry
            If Directory.Exists(entry) AndAlso names.StartsWith(name, StringComparison.OrdinalIgnoreCase) Then Return FindInFolder(entry, names.Substring(name.Length))
        Next
        Return Path.Combine(folder, names)
    End Function

    ' net stop|start <service>, through the service manager stand-in; net accounts prints the account policy.
    Function RunNet(args As String()) As Integer
        If args(0) = "accounts" Then
            Using key = Registry.LocalMachine.OpenSubKey(AccountPolicyKey)
                Dim policy = Function(name As String, windowsDefault As Integer) CInt(If(key?.GetValue(name), windowsDefault))
                Dim history = policy("PasswordHistorySize", 0)
                Console.WriteLine("Minimum password age (days):".PadRight(54) & policy("MinimumPasswordAge", 0))
                Console.WriteLine("Maximum password age (days):".PadRight(54) & policy("MaximumPasswordAge", 42))
                Console.WriteLine("Minimum password length:".PadRight(54) & policy("MinimumPasswordLength", 0))
                Console.WriteLine("Length of password history maintained:".PadRight(54) & If(history = 0, "None", CStr(history)))
            End Using
            Console.WriteLine("The command completed successfully.")
            Return 0
        End If
        Dim service As New ServiceController(args(1))
        Try
            If args(0) = "stop" Then service.Stop() Else service.Start()
            Console.WriteLine("The " & args(1) & " service was " & args(0) & If(args(0) = "stop", "ped", "ed") & " successfully.")
            Return 0
        Catch ex As InvalidOperationException
            Console.WriteLine(ex.Message)
            Return 2
        End Try
    End Function

    ' sc config <service> start= auto|demand|disabled (also start=auto).
    Function RunSc(args As String()) As Integer
        Dim startTypes As New Dictionary(Of String, Integer) From {{"auto", 2}, {"demand", 3}, {"disabled", 4}}
        Dim startType = String.Concat(args.Skip(2)).Replace("start=", "")
        If args(0) <> "config" OrElse Not startTypes.ContainsKey(startType) Then
            Console.WriteLine("[SC] This stand-in knows only: sc config <service> start= auto|demand|disabled")
            Return 1639
        End If
        Using key = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\" & args(1))
            key.SetValue("Start", startTypes(startType), RegistryValueKind.DWord)
        End Using
        Console.WriteLine("[SC] ChangeServiceConfig SUCCESS")
        Return 0
    End Function

    ' rd /s /q <folder>
    Function RunRd(args As String()) As Integer
        Dim folder = DrivePath(args.Last())
        If Not Directory.Exists(folder) Then
            Console.WriteLine("The system cannot find the file specified.")
            Return 2
        End If
        Directory.Delete(folder, True)
        Return 0
    End Function

    ' copy <from> <to> /Y
    Function RunCopy(args As String()) As Integer
        Dim source = DrivePath(args(0))
        If Not File.Exists(source) Then
            Console.WriteLine("The system cannot find the file specified.")
            Return 1
        End If
        File.Copy(source, DrivePath(args(1)), True)
        Console.WriteLine("        1 file(s) copied.")
        Return 0
    End Function

    ' secedit /configure /db <db> /cfg <inf> /quiet: the template's [System Access] values become the account policy.
    Function RunSecedit(args As String()) As Integer
        Dim template = DrivePath(args(Array.IndexOf(args, "/cfg") + 1))
        If Not File.Exists(template) OrElse Not File.ReadAllText(template).Contains("$CHICAGO$") Then
            Console.WriteLine("The template " & template & " cannot be read: a security template needs a [Version] section with its signature.")
            Return 1
        End If
        Dim section = ""
        Using key = Registry.LocalMachine.CreateSubKey(AccountPolicyKey)
            For Each line In File.ReadAllLines(template)
                Dim nameAndValue = line.Split("="c)
                If line.StartsWith("[") Then
                    section = line.Trim()
                ElseIf section = "[System Access]" AndAlso nameAndValue.Length = 2 Then
                    key.SetValue(nameAndValue(0).Trim(), CInt(nameAndValue(1)), RegistryValueKind.DWord)
                End If
            Next
        End Using
        Console.WriteLine("The task has completed successfully.")
        Return 0
    End Function

    ' ping -n <count> <host>: exits 0 only when a reply came.
    Function RunPing(args As String()) As Integer
        Dim host = args.Last()
        Dim count = If(args.Contains("-n"), CInt(args(Array.IndexOf(args, "-n") + 1)), 4)
        Dim address As IPAddress
        Try
            address = Dns.GetHostAddresses(host).First(Function(candidate) candidate.AddressFamily = AddressFamily.InterNetwork)
        Catch ex As Exception
            Console.WriteLine("Ping request could not find host " & host & ". Please check the name and try again.")
            Return 1
        End Try
        Console.WriteLine("Pinging " & host & " [" & address.ToString() & "] with 32 bytes of data:")
        Dim replies = 0
        Using pinger As New Ping()
            For attempt = 1 To count
                Dim reply = pinger.Send(address, 4000, New Byte(31) {})
                If reply.Status = IPStatus.Success Then
                    replies += 1
                    Console.WriteLine("Reply from " & address.ToString() & ": bytes=32 time=" & reply.RoundtripTime & "ms")
                Else
                    Console.WriteLine("Request timed out.")
                End If
            Next
        End Using
        Return If(replies > 0, 0, 1)
    End Function

    ' cscript //NOLOGO "<script>" <options>: acts on the script's name, slmgr.vbs or ospp.vbs.
    Function RunCscript(args As String()) As Integer
        Dim script = args(1).Substring(args(1).LastIndexOfAny({"\"c, "/"c}) + 1).ToLowerInvariant()
        If script = "slmgr.vbs" Then Return RunSlmgr(args(2).TrimStart("-"c, "/"c).ToLowerInvariant(), args.Skip(3).FirstOrDefault())
        If script = "ospp.vbs" Then Return RunOspp(args(2).Split({":"c}, 2))
        Console.WriteLine("Input Error: Can not find script file """ & args(1) & """.")
        Return 1
    End Function

    ' slmgr.vbs -skms host:port, -ato, /dli, answering as a Traditional Chinese Windows does.
    Function RunSlmgr(command As String, value As String) As Integer
        Select Case command
            Case "skms"
                Dim hostAndPort = value.Split(":"c)
                StoreKmsServer(WindowsLicensingKey, "KeyManagementServiceName", hostAndPort(0))
                StoreKmsServer(WindowsLicensingKey, "KeyManagementServicePort", hostAndPort(1))
                Console.WriteLine("金鑰管理服務電腦名稱已成功設定為 " & value & "。")
                Return 0
            Case "ato"
                Console.WriteLine("正在啟用 Windows(R), Education edition..." & vbLf & "錯誤: 0xC004F074 軟體授權服務報告無法啟用電腦。無法連絡任何金鑰管理服務 (KMS)。")
                Return 1
            Case "dli"
                Console.WriteLine("名稱: Windows(R), Education edition" & vbLf & "描述: Windows(R) Operating System, VOLUME_KMSCLIENT channel" & vbLf &
                                  "授權狀態: 通知" & vbLf & "通知原因: 0xC004F074。" & vbLf & "已登錄的 KMS 電腦名稱: " & StoredKmsServer(WindowsLicensingKey))
                Return 0
        End Select
        Console.WriteLine("無效的選項: " & command)
        Return 1
    End Function

    ' ospp.vbs /sethst:host, /setprt:port, /act, /dstatus.
    Function RunOspp(optionAndValue As String()) As Integer
        Dim optionName = optionAndValue(0).ToLowerInvariant()
        Console.WriteLine("---Processing--------------------------" & vbLf & "---------------------------------------")
        Select Case optionName
            Case "/sethst", "/setprt"
                StoreKmsServer(OfficeLicensingKey, If(optionName = "/sethst", "KeyManagementServiceName", "KeyManagementServicePort"), optionAndValue(1))
                Console.WriteLine("Successfully applied setting.")
            Case "/act"
                Console.WriteLine("ERROR CODE: 0xC004F074" & vbLf & "ERROR DESCRIPTION: No Key Management Service (KMS) could be contacted.")
                Return 1
            Case "/dstatus"
                Console.WriteLine("LICENSE NAME: Office 16, Office16ProPlusVL_KMS_Client edition" & vbLf & "LICENSE DESCRIPTION: Office 16, VOLUME_KMSCLIENT channel" & vbLf &
                                  "LICENSE STATUS:  ---NOTIFICATIONS---" & vbLf & "ERROR CODE: 0xC004F074" & vbLf & "KMS machine registry override defined: " & StoredKmsServer(OfficeLicensingKey))
            Case Else
                Console.WriteLine("Unknown option: " & optionAndValue(0))
                Return 1
        End Select
        Console.WriteLine("---------------------------------------" & vbLf & "---Exiting-----------------------------")
        Return 0
    End Function

    Sub StoreKmsServer(keyPath As String, name As String, value As String)
        Using key = Registry.LocalMachine.CreateSubKey(keyPath)
            key.SetValue(name, value)
        End Using
    End Sub

    Function StoredKmsServer(keyPath As String) As String
        Using key = Registry.LocalMachine.OpenSubKey(keyPath)
            If key?.GetValue("KeyManagementServiceName") Is Nothing Then Return "(none)"
            Return CStr(key.GetValue("KeyManagementServiceName")) & ":" & CStr(key.GetValue("KeyManagementServicePort", "1688"))
        End Using
    End Function
End Module
