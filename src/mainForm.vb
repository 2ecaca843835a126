' Runs a one-form admin tool that first checks the process holds the Administrator role, then
' applies or reverts a batch of machine settings chosen by checkboxes. The settings are DNS
' servers on each IP-enabled adapter, browser DNS-over-HTTPS policies, local password policy, the
' Windows Update source and service state, screen saver locking, and KMS activation for Windows
' and Office. The Load handler fills a DNS list field that the Execute handler's DNS step later
' reads, so Load must run first. Execute calls one helper per setting in a fixed order, and each
' helper catches its own exceptions and appends a status line to the result text box, so one
' failing step does not stop the rest. The helpers work through WMI, the registry, files, and
' child processes such as cmd, secedit, sc, net, ping and cscript.
Imports System.Management
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions
''' <summary>
''' All work runs in this form's event handlers and private helpers; apart from the closing message
''' box, TxtExcuteResult is where every step reports its outcome.
''' </summary>
Public Class mainForm

    ''' <summary>
    ''' Candidate resolvers; Load shuffles these and keeps two of them, so on any given run two of
    ''' the four entries are applied and two are not.
    ''' </summary>
    Dim dnsServers() As String = {"163.28.136.21", "163.28.136.22", "163.28.136.23", "163.28.136.24"}
    ''' <summary>
    ''' Filled only in the Load handler, and only when the user is an administrator; read by SetDNS.
    ''' After Load it always has three entries: the first two are drawn from dnsServers and the last
    ''' is fixed.
    ''' </summary>
    Dim selectedDNS() As String

    Private Sub mainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)

        ' The non-admin path exits without filling selectedDNS; most later steps write under
        ' HKEY_LOCAL_MACHINE or run system tools, which need elevation.
        If Not principal.IsInRole(WindowsBuiltInRole.Administrator) Then
            MessageBox.Show("請按右鍵點選程式「以系統管理員身份執行」以運行此程式", "權限不足", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Application.Exit()
        Else
            Dim rnd As New Random
            ' Ordering by a fresh random key per element shuffles the four servers, and Take(3)
            ' keeps the first three of that order. Example: if the shuffle yields indices 1, 3, 0,
            ' 2, the result is dnsServers(1), dnsServers(3), dnsServers(0) before index 2 is
            ' replaced.
            selectedDNS = dnsServers.OrderBy(Function(x) rnd.Next()).Take(3).ToArray
            ' Overwriting the third slot leaves only two shuffled servers, and makes the fixed
            ' address the last entry in every search order this tool writes.
            selectedDNS(2) = "8.8.8.8"

            txtDNS1.Text = selectedDNS(0)
            txtDNS2.Text = selectedDNS(1)
            txtDNS3.Text = selectedDNS(2)
            TxtExcuteResult.AppendText("🔄 隨機選取的DNS：" & Environment.NewLine & selectedDNS(0) & Environment.NewLine & selectedDNS(1) & Environment.NewLine & selectedDNS(2) & Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Runs every section on the UI thread in this fixed order. Each checkbox picks between
    ''' applying and reverting, except WSUS and KMS, which are skipped entirely when unchecked. Each
    ''' helper catches its own errors, so the closing message box appears even when steps failed,
    ''' and the text box is the only place failures show.
    ''' </summary>
    Private Sub btnExecute_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定DNS" & Environment.NewLine)
        If chkDnsSet.Checked = True Then
            SetDNS()
        Else
            SetAutoDNS()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定DoH" & Environment.NewLine)
        If chkCloseDoH.Checked = True Then
            DisableDoH()
        Else
            EnableDoH()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定密碼複雜度" & Environment.NewLine)
        If chkPasswdSet.Checked = True Then
            SetPasswordPolicy()
        Else
            ResetPasswordPolicy()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定WSUS" & Environment.NewLine)
        If chkRemoveWSUS.Checked = True Then
            RemoveWSUS()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定螢幕保護" & Environment.NewLine)
        If chkScreenProtect.Checked = True Then
            SetScreenSaver()
        Else
            DisableScreenSaver()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定Windows Update" & Environment.NewLine)
        If chkWinUpd.Checked = True Then
            EnableWindowsUpdate()
        Else
            DisableWindowsUpdate()
        End If

        TxtExcuteResult.AppendText(Environment.NewLine & "ℹ️開始設定KMS" & Environment.NewLine)
        If chkKMSSet.Checked = True Then
            SetKMS()
        End If

        MessageBox.Show("ℹ️設定完成，重新開機後將會生效~")
    End Sub

    Private Sub SetDNS()
        '利用WMI呼叫NIC，設定DNS伺服器排序。但可能仍會有電腦不成功。
        Dim objWMIService As New ManagementClass("Win32_NetworkAdapterConfiguration")
        ' GetInstances returns one configuration object per network adapter. The IPEnabled filter
        ' keeps only those bound to IP, and each such adapter gets its own success or failure
        ' line.
        Dim colItems As ManagementObjectCollection = objWMIService.GetInstances()
        For Each objItem As ManagementObject In colItems
            If CBool(objItem("IPEnabled")) Then
                Try
                    Dim objNewDNS = objItem.GetMethodParameters("SetDNSServerSearchOrder")
                    ' The array order is the order in which Windows queries the servers, so
                    ' selectedDNS(0) is tried first and the fixed address last.
                    objNewDNS("DNSServerSearchOrder") = selectedDNS
                    ' The success line below is written whenever InvokeMethod returns without
                    ' throwing; the method's return value is not examined.
                    objItem.InvokeMethod("SetDNSServerSearchOrder", objNewDNS, Nothing)
                    TxtExcuteResult.AppendText("✅ DNS 設定成功：" & Environment.NewLine & String.Join(Environment.NewLine, selectedDNS) & Environment.NewLine)
                Catch ex As Exception
                    TxtExcuteResult.AppendText("❌ DNS 設定失敗: " & ex.Message & Environment.NewLine)
                End Try
            End If
        Next
    End Sub

    Private Sub SetAutoDNS()
        Dim objWMIService As New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim colItems As ManagementObjectCollection = objWMIService.GetInstances()
        For Each objItem As ManagementObject In colItems
            If CBool(objItem("IPEnabled")) Then
                Try
                    Dim objNewDNS = objItem.GetMethodParameters("SetDNSServerSearchOrder")
                    ' Passing Nothing as the search order clears the static list, so the adapter
                    ' falls back to DNS servers obtained through DHCP.
                    objNewDNS("DNSServerSearchOrder") = Nothing
                    objItem.InvokeMethod("SetDNSServerSearchOrder", objNewDNS, Nothing)
                    TxtExcuteResult.AppendText("✅ 已設定為自動取得 DNS" & Environment.NewLine)
                Catch ex As Exception
                    TxtExcuteResult.AppendText("❌ 自動取得 DNS 設定失敗: " & ex.Message & Environment.NewLine)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns off built-in DNS resolution in two ways: machine policy values for Edge and Chrome,
    ''' then a preference line in each Firefox profile of the account running this process.
    ''' </summary>
    Private Sub DisableDoH()
        ' 關閉 Edge 和 Chrome 的 DoH
        Try
            ' Registry.SetValue creates the policy key if it is missing. A DWORD 0 turns off the
            ' browser's built-in DNS client, so its lookups go through the system resolver that
            ' SetDNS configures.
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Edge", "BuiltInDnsClientEnabled", 0, RegistryValueKind.DWord)
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Google\Chrome", "BuiltInDnsClientEnabled", 0, RegistryValueKind.DWord)
            TxtExcuteResult.AppendText("✅ 已關閉 Edge 和 Chrome 的 DoH" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ DoH 關閉失敗：" & ex.Message & Environment.NewLine)
        End Try

        ' 關閉 Firefox 的 DoH
        Dim firefoxProfilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\Profiles\"
        ' ApplicationData resolves to the roaming folder of the account running this process, so
        ' only that account's Firefox profiles are visited; a missing Profiles folder skips the
        ' step silently.
        If Directory.Exists(firefoxProfilesPath) Then
            Dim profileDirs() As String = Directory.GetDirectories(firefoxProfilesPath)
            For Each profileDir As String In profileDirs
                Dim prefsFilePath As String = Path.Combine(profileDir, "prefs.js")
                If File.Exists(prefsFilePath) Then
                    Dim prefsContent As String = File.ReadAllText(prefsFilePath)
                    ' The test looks only for the quoted key name. A profile that already sets
                    ' network.trr.mode to any value is reported as already closed and left
                    ' unchanged; otherwise a line setting it to 5 is appended.
                    If Not prefsContent.Contains("""network.trr.mode""") Then
                        ' The leading CRLF keeps the appended user_pref on its own line even when
                        ' the file does not end with a newline.
                        File.AppendAllText(prefsFilePath, vbCrLf & "user_pref(""network.trr.mode"", 5);")
                        TxtExcuteResult.AppendText("✅ 已關閉 Firefox 的 DoH" & Environment.NewLine)
                    Else
                        TxtExcuteResult.AppendText("✅ Firefox 的 DoH 已經關閉" & Environment.NewLine)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reverses DisableDoH by deleting the same values instead of writing enabled ones, so each
    ''' browser falls back to its own default behaviour.
    ''' </summary>
    Private Sub EnableDoH()
        ' 取消 Edge 和 Chrome 的 DoH 關閉
        Try
            Dim edgeKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Edge", True)
            If edgeKey IsNot Nothing Then
                ' The False argument makes a missing value a no-op instead of an exception, so
                ' this also runs cleanly on a machine that was never configured.
                edgeKey.DeleteValue("BuiltInDnsClientEnabled", False)
                edgeKey.Close()
            End If

            Dim chromeKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Google\Chrome", True)
            If chromeKey IsNot Nothing Then
                chromeKey.DeleteValue("BuiltInDnsClientEnabled", False)
                chromeKey.Close()
            End If
            TxtExcuteResult.AppendText("✅ 已取消 DoH 關閉設定（恢復預設）" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 取消 DoH 關閉失敗：" & ex.Message & Environment.NewLine)
        End Try

        ' 取消 Firefox 的 DoH 關閉設定
        Dim firefoxProfilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\Profiles\"
        If Directory.Exists(firefoxProfilesPath) Then
            Dim profileDirs() As String = Directory.GetDirectories(firefoxProfilesPath)
            For Each profileDir As String In profileDirs
                Dim prefsFilePath As String = Path.Combine(profileDir, "prefs.js")
                If File.Exists(prefsFilePath) Then
                    ' 移除關閉 DoH 的設定
                    Dim prefsContent As List(Of String) = File.ReadAllLines(prefsFilePath).Where(Function(line) Not line.Contains("network.trr.mode")).ToList()
                    File.WriteAllLines(prefsFilePath, prefsContent)
                    TxtExcuteResult.AppendText("✅ 已恢復 Firefox 的 DoH 預設值" & Environment.NewLine)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the local password policy in layers: a security template applied by secedit, a
    ''' forced policy refresh, a direct registry write for complexity, and finally a readback
    ''' through net accounts to judge the result. ResetPasswordPolicy follows the same flow and
    ''' staging path and differs only in the values written and checked.
    ''' </summary>
    Private Sub SetPasswordPolicy()
        Try
            ' Template values: a password can be changed after 1 day and expires after 90 days. It
            ' needs at least 8 characters, must meet complexity, and cannot repeat the last 3. The
            ' [Version] signature line is the header secedit expects in a security template.
            Dim content As String = "[Unicode]" & vbCrLf &
                                    "Unicode=yes" & vbCrLf &
                                    "[System Access]" & vbCrLf &
                                    "MinimumPasswordAge = 1" & vbCrLf &
                                    "MaximumPasswordAge = 90" & vbCrLf &
                                    "MinimumPasswordLength = 8" & vbCrLf &
                                    "PasswordComplexity = 1" & vbCrLf &
                                    "PasswordHistorySize = 3" & vbCrLf &
                                    "[Version]" & vbCrLf &
                                    "signature=""$CHICAGO$""" & vbCrLf &
                                    "Revision=1"

            ' ResetPasswordPolicy uses the same staging path, so the two methods overwrite each
            ' other's file; only one of them runs per click.
            Dim filePath As String = "C:\Temp\password.inf"

            If Not Directory.Exists("C:\Temp") Then
                Directory.CreateDirectory("C:\Temp")
            End If

            File.WriteAllText(filePath, content)

            ' The copy and secedit are joined with &&, so secedit runs only if the copy into
            ' Windows\security succeeded. secedit loads the template into the local security
            ' database and applies it to the machine.
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cmd.exe",
                    .Arguments = "/c copy C:\Temp\password.inf C:\Windows\security\password.inf /Y && secedit /configure /db C:\Windows\security\local.sdb /cfg C:\Windows\security\password.inf /quiet",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            proc.Start()
            ' Waits at most 10 seconds; ExitCode below is read right after this wait.
            proc.WaitForExit(10000)

            If proc.ExitCode <> 0 Then
                TxtExcuteResult.AppendText("⚠️ secedit 命令可能未成功執行" & Environment.NewLine)
            End If

            ' gpupdate /force reapplies policy so the new values are in effect before the net
            ' accounts readback. The 5-second wait is a ceiling and does not confirm that gpupdate
            ' finished.
            Dim updateProc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cmd.exe",
                    .Arguments = "/c gpupdate /force",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            updateProc.Start()
            updateProc.WaitForExit(5000)


            Dim registryPath As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Lsa"

            ' Registry.GetValue returns the default 0 when the value is missing and Nothing when
            ' the key itself is missing. Both cases, and any value other than 1, lead to the
            ' direct write.
            Dim currentComplexity As Object = Registry.GetValue(registryPath, "PasswordComplexity", 0)
            If currentComplexity Is Nothing OrElse CInt(currentComplexity) <> 1 Then
                Registry.SetValue(registryPath, "PasswordComplexity", 1, RegistryValueKind.DWord)
                TxtExcuteResult.AppendText("✅ 已透過登錄表直接啟用密碼複雜度" & Environment.NewLine)
            End If

            ' net accounts prints the active account policy. Its output is redirected so it can be
            ' shown and searched below.
            Dim netProc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "net.exe",
                    .Arguments = "accounts",
                    .RedirectStandardOutput = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
            }
            netProc.Start()
            ' Reading to the end before WaitForExit drains the redirected pipe while net runs, so
            ' the child cannot block on a full output buffer.
            Dim result As String = netProc.StandardOutput.ReadToEnd()
            netProc.WaitForExit(5000)

            ' Spaces are removed only in the displayed copy; the checks below search the original
            ' result.
            TxtExcuteResult.AppendText("✅ 當前設定 (net accounts)：" & Environment.NewLine & result.Replace(" ", "") & Environment.NewLine)

            ' Each check passes when the output contains both the expected number and the English
            ' label, or else when it contains the Chinese label. Example: output with both
            ' "Maximum" and "90" passes the first check; output without "Maximum" passes it only
            ' if it contains 最長. One failing check clears the flag.
            Dim policyIsApplied As Boolean = True
            If Not result.Contains("90") OrElse Not result.Contains("Maximum") Then
                If Not result.Contains("最長") Then policyIsApplied = False
            End If
            If Not result.Contains("1") OrElse Not result.Contains("Minimum") Then
                If Not result.Contains("最短") Then policyIsApplied = False
            End If
            If Not result.Contains("8") OrElse Not result.Contains("length") Then
                If Not result.Contains("長度下限") Then policyIsApplied = False
            End If
            If Not result.Contains("3") OrElse Not result.Contains("history") Then
                If Not result.Contains("歷程") Then policyIsApplied = False
            End If

            If policyIsApplied Then
                TxtExcuteResult.AppendText("✅ 密碼策略設定成功" & Environment.NewLine)
            Else
                TxtExcuteResult.AppendText("⚠️ 密碼策略設定未完全成功" & Environment.NewLine)
            End If

            ' Re-reads the value after all earlier steps, so the last line reports the registry as
            ' it now stands, independent of the net accounts checks.
            currentComplexity = Registry.GetValue(registryPath, "PasswordComplexity", 0)
            If currentComplexity IsNot Nothing AndAlso CInt(currentComplexity) = 1 Then
                TxtExcuteResult.AppendText("✅ 密碼複雜度已啟用" & Environment.NewLine)
            Else
                TxtExcuteResult.AppendText("❌ 密碼複雜度啟用失敗" & Environment.NewLine)
            End If

        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 密碼策略設定失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of SetPasswordPolicy with relaxed values: no minimum age, a 42-day maximum age,
    ''' no minimum length, no complexity and no history. It reuses the same staging file, secedit
    ''' chain, refresh, registry fallback and readback, and expects 42 and 0 instead.
    ''' </summary>
    Private Sub ResetPasswordPolicy()
        Try
            Dim content As String = "[Unicode]" & vbCrLf &
                                    "Unicode=yes" & vbCrLf &
                                    "[System Access]" & vbCrLf &
                                    "MinimumPasswordAge = 0" & vbCrLf &
                                    "MaximumPasswordAge = 42" & vbCrLf &
                                    "MinimumPasswordLength = 0" & vbCrLf &
                                    "PasswordComplexity = 0" & vbCrLf &
                                    "PasswordHistorySize = 0" & vbCrLf &
                                    "[Version]" & vbCrLf &
                                    "signature=""$CHICAGO$""" & vbCrLf &
                                    "Revision=1"

            Dim filePath As String = "C:\Temp\password.inf"

            If Not Directory.Exists("C:\Temp") Then
                Directory.CreateDirectory("C:\Temp")
            End If

            File.WriteAllText(filePath, content)

            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cmd.exe",
                    .Arguments = "/c copy C:\Temp\password.inf C:\Windows\security\password.inf /Y && secedit /configure /db C:\Windows\security\local.sdb /cfg C:\Windows\security\password.inf /quiet",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            proc.Start()
            proc.WaitForExit(10000)

            If proc.ExitCode <> 0 Then
                TxtExcuteResult.AppendText("⚠️ secedit 命令可能未成功執行" & Environment.NewLine)
            End If

            Dim updateProc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cmd.exe",
                    .Arguments = "/c gpupdate /force",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            updateProc.Start()
            updateProc.WaitForExit(5000)

            Dim registryPath As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Lsa"

            Dim currentComplexity As Object = Registry.GetValue(registryPath, "PasswordComplexity", 0)
            ' Forces the LSA value to 0 when the key or value is absent or holds anything else,
            ' matching the template.
            If currentComplexity Is Nothing OrElse CInt(currentComplexity) <> 0 Then
                Registry.SetValue(registryPath, "PasswordComplexity", 0, RegistryValueKind.DWord)
                TxtExcuteResult.AppendText("ℹ️ 已透過登錄表直接停用密碼複雜度" & Environment.NewLine)
            End If

            Dim netProc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "net.exe",
                    .Arguments = "accounts",
                    .RedirectStandardOutput = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
            }
            netProc.Start()
            Dim result As String = netProc.StandardOutput.ReadToEnd()
            netProc.WaitForExit(5000)

            TxtExcuteResult.AppendText("ℹ️ 當前設定 (net accounts)：" & Environment.NewLine & result.Replace(" ", "") & Environment.NewLine)

            Dim policyIsApplied As Boolean = True
            ' Example: output containing "Maximum" with "42", plus the labels "Minimum", "length"
            ' and "history", passes all four checks. A single "0" anywhere in the text satisfies
            ' the digit part of checks two to four.
            If Not result.Contains("42") OrElse Not result.Contains("Maximum") Then
                If Not result.Contains("最長") Then policyIsApplied = False
            End If
            If Not result.Contains("0") OrElse Not result.Contains("Minimum") Then
                If Not result.Contains("最短") Then policyIsApplied = False
            End If
            If Not result.Contains("0") OrElse Not result.Contains("length") Then
                If Not result.Contains("長度下限") Then policyIsApplied = False
            End If
            If Not result.Contains("0") OrElse Not result.Contains("history") Then
                If Not result.Contains("歷程") Then policyIsApplied = False
            End If

            If policyIsApplied Then
                TxtExcuteResult.AppendText("✅ 密碼策略恢復成預設值" & Environment.NewLine)
            Else
                TxtExcuteResult.AppendText("⚠️ 密碼策略未恢復成預設值" & Environment.NewLine)
            End If

            currentComplexity = Registry.GetValue(registryPath, "PasswordComplexity", 0)
            If currentComplexity IsNot Nothing AndAlso CInt(currentComplexity) = 0 Then
                TxtExcuteResult.AppendText("✅ 密碼複雜度已停用" & Environment.NewLine)
            Else
                TxtExcuteResult.AppendText("❌ 密碼複雜度停用失敗" & Environment.NewLine)
            End If

        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 密碼策略設定失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the screen saver values of the current user only, under HKEY_CURRENT_USER, so it
    ''' affects just the account running this process.
    ''' </summary>
    Private Sub SetScreenSaver()
        Try
            ' When the Desktop key cannot be opened, OpenSubKey returns Nothing and no value is
            ' written; the lines after End Using are appended either way.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
                If key IsNot Nothing Then

                    '設定屏幕保護為空白
                    key.SetValue("SCRNSAVE.EXE", "C:\Windows\System32\scrnsave.scr", RegistryValueKind.String)
                    '設定屏幕保護時間 Screen Saver wait_time (设置为10分钟后自动锁屏)
                    key.SetValue("ScreenSaveTimeOut", "600", RegistryValueKind.String)
                    '設定屏幕保護為啟動
                    key.SetValue("ScreenSaveActive", "1", RegistryValueKind.String)
                    '设置需要密码解锁屏幕保护
                    key.SetValue("ScreenSaverIsSecure", "1", RegistryValueKind.String)
                End If
            End Using
            TxtExcuteResult.AppendText("✅ 10分鐘後自動登出" & Environment.NewLine)
            TxtExcuteResult.AppendText("✅ 登出後必須以密碼登入" & Environment.NewLine)
            TxtExcuteResult.AppendText("✅ 螢幕保護設定成功" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 螢幕保護設定失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the active flag to 0 first, then deletes the executable, lock and timeout values. The
    ''' False flag on each DeleteValue means values that are already absent do not raise.
    ''' </summary>
    Private Sub DisableScreenSaver()
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
                If key IsNot Nothing Then
                    key.SetValue("ScreenSaveActive", "0", RegistryValueKind.String)
                    key.DeleteValue("SCRNSAVE.EXE", False)
                    key.DeleteValue("ScreenSaverIsSecure", False)
                    key.DeleteValue("ScreenSaveTimeOut", False)
                End If
            End Using

            TxtExcuteResult.AppendText("✅ 已取消螢幕保護設定" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 取消螢幕保護失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes DisableWindowsUpdate in reverse order: removes the policy value, sets the service
    ''' start type to automatic, then starts the service.
    ''' </summary>
    Private Sub EnableWindowsUpdate()
        Try
            ' 解除禁用更新
            Using wuKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", True)
                If wuKey IsNot Nothing Then
                    wuKey.DeleteValue("DisableWindowsUpdateAccess", False)
                    wuKey.Close()
                End If
            End Using

            ' 設置 Windows Update 服務自動啟動
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "sc.exe",
                    .Arguments = "config wuauserv start=auto",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            ' The start type must change before the Start call below, because a service set to
            ' disabled cannot be started. WaitForExit without a timeout blocks until sc.exe ends.
            proc.Start()
            proc.WaitForExit()

            ' 啟動 Windows Update 服務
            Dim wuService As ServiceController = New ServiceController("wuauserv")
            ' Only a Stopped service is started, and any other state is left alone. Start sends
            ' the request and returns without waiting for the service to reach Running.
            If wuService.Status = ServiceControllerStatus.Stopped Then
                wuService.Start()
            End If

            TxtExcuteResult.AppendText("✅ 已啟用 Windows Update" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 啟用 Windows Update 失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of EnableWindowsUpdate: sets the policy value to 1, stops the service if it is
    ''' running, and then marks it disabled.
    ''' </summary>
    Private Sub DisableWindowsUpdate()
        Try
            ' 禁用更新
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", "DisableWindowsUpdateAccess", 1, RegistryValueKind.DWord)

            ' 禁用 Windows Update 服務
            Dim wuService As ServiceController = New ServiceController("wuauserv")
            ' Stop returns once the request is sent; the start type change below does not wait for
            ' the service to reach Stopped.
            If wuService.Status = ServiceControllerStatus.Running Then
                wuService.Stop()
            End If

            ' 設置 Windows Update 服務為不啟動
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "sc.exe",
                    .Arguments = "config wuauserv start=disabled",
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
            }
            ' With start=disabled, the service cannot be started again until EnableWindowsUpdate
            ' sets it back to auto.
            proc.Start()
            proc.WaitForExit()

            TxtExcuteResult.AppendText("✅ 已關閉 Windows Update" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 關閉 Windows Update 失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Points the machine back at the default update source. It deletes the update policy keys,
    ''' writes empty server values under the CurrentVersion key, and then resets the update-related
    ''' services and caches through one cmd chain.
    ''' </summary>
    Private Sub RemoveWSUS()
        Try ' 1. 移除 Windows 更新策略
            ' The AU key lies under the first path, so deleting the first tree already removes it.
            ' The second delete then finds nothing, which is not an error because
            ' throwOnMissingSubKey is False.
            Dim regPaths() As String = {
    "HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate",
    "HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU"
}

            For Each regPath As String In regPaths
                Try
                    ' DeleteSubKeyTree takes a path relative to LocalMachine, so the hive prefix
                    ' is stripped from each string.
                    Registry.LocalMachine.DeleteSubKeyTree(regPath.Replace("HKEY_LOCAL_MACHINE\", ""), False)
                Catch ex As Exception
                    TxtExcuteResult.AppendText("⚠️ 登錄機碼不存在或無法刪除：" & regPath & Environment.NewLine)
                End Try
            Next

            ' 2. 重寫 Windows 更新伺服器設置
            Dim officialWUServer As String = ""
            ' Both server values are written as empty strings rather than deleted.
            Dim officialWUStatusServer As String = ""

            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate", "WUServer", officialWUServer, RegistryValueKind.String)
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate", "WUStatusServer", officialWUStatusServer, RegistryValueKind.String)

            TxtExcuteResult.AppendText("🔄 已將 Windows Update 伺服器改回官方。" & Environment.NewLine)

            ' 3. 重啟 Windows 更新服務
            Dim proc As Process = New Process With {
    .StartInfo = New ProcessStartInfo With {
    .FileName = "cmd.exe",
    .Arguments = "/c net stop wuauserv & net stop bits & net stop cryptsvc & rd /s /q %SystemRoot%\SoftwareDistribution & rd /s /q %SystemRoot%\System32\catroot2 & sc config wuauserv start= auto && sc config bits start= auto && sc config cryptsvc start= auto && net start wuauserv && net start bits && net start cryptsvc",
    .Verb = "runas",
    .WindowStyle = ProcessWindowStyle.Hidden
}
}
            ' The stop and rd steps are joined with &, which runs the next step whatever the last
            ' result was. The sc config and net start steps are joined with &&, which ends the
            ' chain at the first failure. The rd steps delete the SoftwareDistribution and
            ' catroot2 folders after the services have been asked to stop.
            proc.Start()
            proc.WaitForExit()

            ' ExitCode is cmd's code from the last command it ran, so 0 means the chain got
            ' through its final net start.
            If proc.ExitCode = 0 Then
                TxtExcuteResult.AppendText("✅ Windows Update 服務已恢復為官方設定。" & Environment.NewLine)
            Else
                TxtExcuteResult.AppendText("❌ Windows Update 服務重設失敗，結束代碼：" & proc.ExitCode & Environment.NewLine)
            End If
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 移除 WSUS 失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Pings the KMS host once, then handles Windows and Office separately. Each product is skipped
    ''' when already licensed; otherwise activation is tried up to maxRetries times, with a 5-second
    ''' pause after each failure. All pauses run on the button handler's thread.
    ''' </summary>
    Private Sub SetKMS()
        Try
            Dim kmsServer As String = "kms.school.example"
            ' The port is kept as text because it is only concatenated into tool arguments.
            Dim kmsPort As String = "1688"
            Dim retryCount As Integer = 0
            ' Shared by both loops; retryCount is reset to 0 before the Office loop.
            Dim maxRetries As Integer = 5

            ' 檢查網絡連接
            If Not CheckNetworkConnection(kmsServer) Then
                ' An unreachable host ends the whole KMS step, so the Office part is skipped as
                ' well.
                TxtExcuteResult.AppendText("❌ 無法連接到 KMS 伺服器 " & kmsServer & "，請檢查網絡連接。" & Environment.NewLine)
                Return
            End If

            ' Windows KMS 啟用檢查與啟動
            Dim windowsStatus As String = CheckWindowsActivationStatus()
            ' Both markers must appear: the licensed phrase from slmgr /dli and the KMS client
            ' channel name. An empty status, returned when slmgr.vbs is missing, fails the test
            ' and leads into the retry loop.
            If windowsStatus.Contains("已取得授權") AndAlso windowsStatus.Contains("VOLUME_KMSCLIENT") Then
                Dim daysRemaining As Integer = GetWindowsDaysRemaining(windowsStatus)
                TxtExcuteResult.AppendText("✅ Windows KMS 仍在效期內(" & daysRemaining & "天)，無需重新啟用" & Environment.NewLine)
            Else
                ' Example: five failed attempts run five activation sequences, each followed by a
                ' 5-second sleep, for about 25 seconds of sleeping plus the scripts' own run time.
                While retryCount < maxRetries
                    retryCount += 1
                    TxtExcuteResult.AppendText("🔄 正在啟動 Windows..." & Environment.NewLine)
                    If StartWindowsActivation(kmsServer, kmsPort) Then
                        TxtExcuteResult.AppendText("✅ Windows 啟用成功！" & Environment.NewLine)
                        Exit While
                    Else
                        TxtExcuteResult.AppendText("❌ Windows 啟用失敗，5 秒後重試..." & Environment.NewLine)
                        System.Threading.Thread.Sleep(5000) ' 等待 5 秒後重試
                    End If
                End While
                If retryCount >= maxRetries Then
                    TxtExcuteResult.AppendText("❌ Windows 已達到最大重試次數，請檢查錯誤。" & Environment.NewLine)
                End If
            End If

            ' Office KMS 啟用檢查與啟動
            Dim officeStatus As String = CheckOfficeActivationStatus()
            ' Office counts as licensed when the ospp /dstatus output contains LICENSED anywhere;
            ' an empty status from a missing ospp.vbs goes into the retry loop.
            If officeStatus.Contains("LICENSED") Then
                Dim daysRemaining As Integer = GetOfficeDaysRemaining(officeStatus)
                TxtExcuteResult.AppendText("✅ Office KMS 仍在效期內(" & daysRemaining & "天)，無需重新啟用" & Environment.NewLine)
            Else
                retryCount = 0
                While retryCount < maxRetries
                    retryCount += 1
                    TxtExcuteResult.AppendText("🔄 正在啟動 Office..." & Environment.NewLine)
                    If StartOfficeActivation(kmsServer, kmsPort) Then
                        TxtExcuteResult.AppendText("✅ Office 啟用成功！" & Environment.NewLine)
                        Exit While
                    Else
                        TxtExcuteResult.AppendText("❌ Office 啟用失敗，5 秒後重試..." & Environment.NewLine)
                        System.Threading.Thread.Sleep(5000) ' 等待 5 秒後重試
                    End If
                End While
                If retryCount >= maxRetries Then
                    TxtExcuteResult.AppendText("❌ Office 已達到最大重試次數，請檢查錯誤。" & Environment.NewLine)
                End If
            End If


            TxtExcuteResult.AppendText("✅ KMS 檢查與啟用流程完成！" & Environment.NewLine)
        Catch ex As Exception
            TxtExcuteResult.AppendText("❌ 設定 KMS 失敗：" & ex.Message & Environment.NewLine)
        End Try
    End Sub


    ''' <summary>
    ''' Takes the first number that is followed by 天 in the slmgr output. Example: text containing
    ''' "(180 天)" returns 180; text with no such number returns 0.
    ''' </summary>
    Private Function GetWindowsDaysRemaining(ByVal status As String) As Integer
        Dim daysMatch As Match = Regex.Match(status, "(\d+)\s*天")
        If daysMatch.Success Then
            Return Integer.Parse(daysMatch.Groups(1).Value)
        Else
            Dim minutesMatch As Match = Regex.Match(status, "(\d+)\s*分鐘\s*\((\d+)\s*天\)")
            If minutesMatch.Success Then
                Return Integer.Parse(minutesMatch.Groups(2).Value)
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The match is case-sensitive. Example: a line "REMAINING GRACE: 179 days" returns 179; output
    ''' without that phrase returns 0.
    ''' </summary>
    Private Function GetOfficeDaysRemaining(ByVal status As String) As Integer
        Dim match As Match = Regex.Match(status, "REMAINING GRACE:\s*(\d+)\s*days")
        If match.Success Then
            Return Integer.Parse(match.Groups(1).Value)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sends one echo request and treats ping's exit code 0 as reachable, so a host that does not
    ''' answer ping counts as unreachable.
    ''' </summary>
    Private Function CheckNetworkConnection(ByVal KMS As String) As Boolean
        Dim proc As Process = New Process With {
    .StartInfo = New ProcessStartInfo With {
    .FileName = "ping",
    .Arguments = "-n 1 " & KMS,
    .WindowStyle = ProcessWindowStyle.Hidden,
    .RedirectStandardOutput = True,
    .UseShellExecute = False
}
}

        proc.Start()
        proc.WaitForExit()
        Return proc.ExitCode = 0
    End Function

    ''' <summary>
    ''' Returns the full /dli text for SetKMS to search, or an empty string when the script is
    ''' missing, which SetKMS treats as not activated.
    ''' </summary>
    Private Function CheckWindowsActivationStatus() As String
        ' 確認 slmgr.vbs 是否存在
        Dim slmgrScriptPath As String = "C:\Windows\System32\slmgr.vbs"
        If File.Exists(slmgrScriptPath) Then
            Dim proc As New Process With {
.StartInfo = New ProcessStartInfo With {
.FileName = "cscript",
.Arguments = "//NOLOGO """ & slmgrScriptPath & """ /dli",
.WindowStyle = ProcessWindowStyle.Hidden,
.RedirectStandardOutput = True,
.UseShellExecute = False
}
}
            proc.Start()
            ' Reading to the end before WaitForExit drains the redirected output, so the script
            ' cannot block on a full pipe.
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        Else
            TxtExcuteResult.AppendText("❌ 找不到 slmgr.vbs，無法檢查 Windows 狀態" & Environment.NewLine)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Runs slmgr three times with one reused Process object: set the KMS host and port, activate,
    ''' then read /dli. Only the last run's output is read, and success means it contains the
    ''' licensed phrase; the first two runs' exit codes are not used.
    ''' </summary>
    Private Function StartWindowsActivation(ByVal KMS As String, ByVal KMSport As String) As Boolean
        ' 確認 slmgr.vbs 是否存在
        Dim slmgrScriptPath As String = "C:\Windows\System32\slmgr.vbs"
        If File.Exists(slmgrScriptPath) Then
            Dim proc As New Process With {
  .StartInfo = New ProcessStartInfo With {
  .FileName = "cscript",
  .Arguments = "//NOLOGO """ & slmgrScriptPath & """ -skms " & KMS & ":" & KMSport,
  .WindowStyle = ProcessWindowStyle.Hidden,
  .RedirectStandardOutput = True,
  .UseShellExecute = False
}
}
            proc.Start()
            proc.WaitForExit()

            ' Changing StartInfo.Arguments and calling Start again launches a new process with the
            ' same settings, after the previous run has exited.
            proc.StartInfo.Arguments = "//NOLOGO """ & slmgrScriptPath & """ -ato"
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "//NOLOGO """ & slmgrScriptPath & """ /dli"
            proc.Start()
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()

            Return output.Contains("已取得授權")
        Else
            TxtExcuteResult.AppendText("❌ 找不到 slmgr.vbs，無法啟動 Windows" & Environment.NewLine)
            Return False
        End If
    End Function


    ''' <summary>
    ''' Looks only in the Office16 folder, checking Program Files before Program Files (x86); any
    ''' other install location returns an empty string.
    ''' </summary>
    Private Function CheckOfficeActivationStatus() As String
        Dim osppVbsPath As String = Nothing

        ' 查找 Office 安裝路徑
        If Directory.Exists("C:\Program Files\Microsoft Office\Office16") Then
            osppVbsPath = "C:\Program Files\Microsoft Office\Office16\ospp.vbs"
        ElseIf Directory.Exists("C:\Program Files (x86)\Microsoft Office\Office16") Then
            osppVbsPath = "C:\Program Files (x86)\Microsoft Office\Office16\ospp.vbs"
        End If

        If Not String.IsNullOrEmpty(osppVbsPath) Then
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cscript",
                    .Arguments = "//NOLOGO """ & osppVbsPath & """ /dstatus",
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .RedirectStandardOutput = True,
                    .UseShellExecute = False
                }
            }
            proc.Start()
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()

            Return output
        Else
            TxtExcuteResult.AppendText("❌ 找不到 Office 版本，無法檢查 Office 狀態" & Environment.NewLine)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Sets the host and the port in two separate ospp calls, requests activation, then reads
    ''' /dstatus. Success means that final output contains LICENSED; the output and exit codes of
    ''' the earlier runs are not examined.
    ''' </summary>
    Private Function StartOfficeActivation(ByVal KMS As String, ByVal KMSport As String) As Boolean
        Dim osppVbsPath As String = Nothing

        ' 查找 Office 安裝路徑
        If Directory.Exists("C:\Program Files\Microsoft Office\Office16") Then
            osppVbsPath = "C:\Program Files\Microsoft Office\Office16\ospp.vbs"
        ElseIf Directory.Exists("C:\Program Files (x86)\Microsoft Office\Office16") Then
            osppVbsPath = "C:\Program Files (x86)\Microsoft Office\Office16\ospp.vbs"
        End If

        If Not String.IsNullOrEmpty(osppVbsPath) Then
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = "cscript",
                    .Arguments = "//NOLOGO """ & osppVbsPath & """ /sethst:" & KMS,
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .RedirectStandardOutput = True,
                    .UseShellExecute = False
                }
            }
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "//NOLOGO """ & osppVbsPath & """ /setprt:" & KMSport
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "//NOLOGO """ & osppVbsPath & """ /act"
            proc.Start()
            proc.WaitForExit()

            ' StandardOutput is read only for this last run; the earlier runs' redirected output
            ' is never read.
            proc.StartInfo.Arguments = "//NOLOGO """ & osppVbsPath & """ /dstatus"
            proc.Start()
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()

            Return output.Contains("LICENSED")
        Else
            TxtExcuteResult.AppendText("❌ 找不到 Office 版本，無法啟動 Office" & Environment.NewLine)
            Return False
        End If
    End Function

End Class
