' Each job as a user runs it: the program's window on the stand-in Windows host (run through stubs/windows-host),
' its check boxes set, 執行 clicked, then the log box and the host's state read.
Public Class MainFormTests
    Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"
    Const WindowsUpdatePolicyKey As String = "SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate"

    ' The program finds the C: drive in its current folder, as when stubs/windows-host starts it.
    Public Sub New()
        Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("WINDOWS_HOST_DRIVE"))
    End Sub

    ' Shows the window, leaves 移除WSUS and 設定KMS unchecked unless setUp checks them, clicks 執行 and closes
    ' the final message box from a timer, which ticks inside its modal loop.
    Private Shared Function ClickExecute(setUp As Action(Of mainForm)) As mainForm
        Dim form As New mainForm()
        form.Show()
        ' Both are cleared before setUp, so a test that does not check them skips the WSUS reset
        ' and the retried KMS activation. Every other check box keeps whatever state the form
        ' starts with.
        form.chkRemoveWSUS.Checked = False
        form.chkKMSSet.Checked = False
        setUp(form)
        ' A Windows Forms timer ticks through the message loop, so it still fires while the click
        ' is blocked in a message box's modal loop. Each tick closes every open form except the
        ' main one. ToList copies OpenForms first, because closing a form changes that collection.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(open) open IsNot form).ToList().ForEach(Sub(box) box.Close())
            closer.Start()
            ' PerformClick runs the handler synchronously and returns only when the handler has
            ' finished. The Using block then disposes the timer, so it stops before the caller
            ' reads the log.
            form.btnExecute.PerformClick()
        End Using
        ' The caller owns the returned form and must dispose it, either with Using or with
        ' Dispose.
        Return form
    End Function

    ' Opened and closed on each read, so that what another process (a stand-in command) wrote is seen.
    Private Shared Function ValueOf(root As RegistryKey, keyPath As String, name As String) As Object
        Using key = root.OpenSubKey(keyPath)
            ' The ?. operator makes a missing key read as Nothing, just like a missing value, and
            ' the Assert.Null checks rely on this.
            Return key?.GetValue(name)
        End Using
    End Function

    ' Services with no state yet (running), and the folders that the WSUS step deletes.
    Private Shared Sub FreshWindowsUpdateHost()
        For Each service In {"wuauserv", "bits", "cryptsvc"}
            Registry.LocalMachine.DeleteSubKeyTree(ServicesKey & service, False)
        Next
        For Each folder In {"C:/Windows/SoftwareDistribution", "C:/Windows/System32/catroot2"}
            Directory.CreateDirectory(folder)
            ' The placeholder makes each folder non-empty, so only a recursive delete (rd /s)
            ' passes the later Directory.Exists checks.
            File.WriteAllText(folder & "/placeholder", "")
        Next
    End Sub

    <Fact>
    Public Sub StartShowsTwoListedDnsServersThen8888()
        Using form As New mainForm()
            form.Show()
            ' Any two distinct addresses from this list are accepted, because the test does not
            ' fix which pair the form picks.
            Dim listed = {"163.28.136.21", "163.28.136.22", "163.28.136.23", "163.28.136.24"}
            Assert.Contains(form.txtDNS1.Text, listed)
            Assert.Contains(form.txtDNS2.Text, listed)
            Assert.NotEqual(form.txtDNS1.Text, form.txtDNS2.Text)
            Assert.Equal("8.8.8.8", form.txtDNS3.Text)
            Assert.Contains(String.Join(Environment.NewLine, form.txtDNS1.Text, form.txtDNS2.Text, "8.8.8.8"), form.TxtExcuteResult.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DnsSetsShownServersOnEachIpEnabledInterfaceOrDhcp()
        Dim enabled = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Where(Function(adapter) adapter.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso
            adapter.GetIPProperties().UnicastAddresses.Any(Function(unicast) unicast.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)).ToList()
        Assert.NotEmpty(enabled)
        For Each dnsSet In {True, False}
            Using form = ClickExecute(Sub(f) f.chkDnsSet.Checked = dnsSet)
                Dim servers = String.Join(",", form.txtDNS1.Text, form.txtDNS2.Text, form.txtDNS3.Text)
                For Each adapter In enabled
                    Assert.Equal(If(dnsSet, servers, ""), ValueOf(Registry.LocalMachine, ServicesKey & "Tcpip\Parameters\Interfaces\" & adapter.Id, "NameServer"))
                Next
                ' The log shows the servers one per line, so the commas are swapped for newlines.
                Assert.Contains(If(dnsSet, "✅ DNS 設定成功：" & Environment.NewLine & servers.Replace(",", Environment.NewLine), "✅ 已設定為自動取得 DNS"), form.TxtExcuteResult.Text)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DohOffInBrowserPoliciesAndFirefoxOnceThenBackOn()
        Dim prefs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mozilla/Firefox/Profiles/tests.default/prefs.js")
        Directory.CreateDirectory(Path.GetDirectoryName(prefs))
        ' The unrelated pref must survive both the off and the back-on runs.
        File.WriteAllText(prefs, "user_pref(""browser.startup.page"", 3);")
        Dim offLine = "user_pref(""network.trr.mode"", 5);"
        Using form = ClickExecute(Sub(f) f.chkCloseDoH.Checked = True)
            Assert.Contains("✅ 已關閉 Firefox 的 DoH", form.TxtExcuteResult.Text)
        End Using
        Using form = ClickExecute(Sub(f) f.chkCloseDoH.Checked = True)
            Assert.Contains("✅ Firefox 的 DoH 已經關閉", form.TxtExcuteResult.Text)
        End Using
        ' After two runs with DoH off, Single proves that the second run found the line and did
        ' not add it again.
        Assert.Single(File.ReadAllLines(prefs).Where(Function(line) line = offLine))
        For Each browser In {"Microsoft\Edge", "Google\Chrome"}
            ' The registry returns a DWORD as a boxed Integer, so it compares equal to 0.
            Assert.Equal(0, ValueOf(Registry.LocalMachine, "SOFTWARE\Policies\" & browser, "BuiltInDnsClientEnabled"))
        Next
        ClickExecute(Sub(f) f.chkCloseDoH.Checked = False).Dispose()
        Assert.DoesNotContain(offLine, File.ReadAllText(prefs))
        Assert.Contains("browser.startup.page", File.ReadAllText(prefs))
        For Each browser In {"Microsoft\Edge", "Google\Chrome"}
            Assert.Null(ValueOf(Registry.LocalMachine, "SOFTWARE\Policies\" & browser, "BuiltInDnsClientEnabled"))
        Next
    End Sub

    <Fact>
    Public Sub PasswordPolicySetThenReset()
        ' The order True then False matters: the reset runs while complexity is still on from the
        ' first pass.
        For Each policySet In {True, False}
            Using form = ClickExecute(Sub(f) f.chkPasswdSet.Checked = policySet)
                Dim log = form.TxtExcuteResult.Text
                Dim accounts = If(policySet, {"1", "90", "8", "3"}, {"0", "42", "0", "None"})
                ' The expected text has no spaces, so the log must hold the net accounts lines
                ' with their padding and spaces removed.
                Assert.Contains(String.Format("Minimumpasswordage(days):{0}{4}Maximumpasswordage(days):{1}{4}Minimumpasswordlength:{2}{4}Lengthofpasswordhistorymaintained:{3}{4}",
                                              accounts(0), accounts(1), accounts(2), accounts(3), Environment.NewLine), log)
                Assert.Contains(If(policySet, "✅ 密碼策略設定成功", "✅ 密碼策略恢復成預設值"), log)
                Assert.Contains(If(policySet, "✅ 密碼複雜度已啟用", "✅ 密碼複雜度已停用"), log)
                ' Complexity was on from the click before, so the reset turns it off in the registry itself.
                If Not policySet Then Assert.Contains("ℹ️ 已透過登錄表直接停用密碼複雜度", log)
                Assert.Equal(If(policySet, 1, 0), ValueOf(Registry.LocalMachine, "SYSTEM\CurrentControlSet\Control\Lsa", "PasswordComplexity"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ScreenSaverLocksAfterTenMinutesThenIsCancelled()
        Dim desktop = Function(name As String) ValueOf(Registry.CurrentUser, "Control Panel\Desktop", name)
        Using form = ClickExecute(Sub(f) f.chkScreenProtect.Checked = True)
            Assert.Contains("✅ 螢幕保護設定成功", form.TxtExcuteResult.Text)
        End Using
        Assert.Equal("C:\Windows\System32\scrnsave.scr", desktop("SCRNSAVE.EXE"))
        ' 600 seconds is ten minutes. The values are stored as strings, not DWORDs.
        Assert.Equal("600", desktop("ScreenSaveTimeOut"))
        Assert.Equal("1", desktop("ScreenSaveActive"))
        Assert.Equal("1", desktop("ScreenSaverIsSecure"))
        Using form = ClickExecute(Sub(f) f.chkScreenProtect.Checked = False)
            Assert.Contains("✅ 已取消螢幕保護設定", form.TxtExcuteResult.Text)
        End Using
        Assert.Equal("0", desktop("ScreenSaveActive"))
        ' Cancelling keeps ScreenSaveActive as "0" but deletes the other three values.
        Assert.Null(desktop("SCRNSAVE.EXE"))
        Assert.Null(desktop("ScreenSaveTimeOut"))
        Assert.Null(desktop("ScreenSaverIsSecure"))
    End Sub

    <Fact>
    Public Sub RemoveWsusDeletesPolicyAndRestoresUpdateServices()
        FreshWindowsUpdateHost()
        ' A service that is already stopped: its net stop fails, and the rest of the reset still runs.
        Call New ServiceProcess.ServiceController("bits").Stop()
        ' CreateSubKey also creates the missing WindowsUpdate parent. The later Null check proves
        ' the whole policy tree was deleted, not just AU.
        Registry.LocalMachine.CreateSubKey(WindowsUpdatePolicyKey & "\AU").Close()
        Using form = ClickExecute(Sub(f) f.chkRemoveWSUS.Checked = True)
            Assert.Contains("✅ Windows Update 服務已恢復為官方設定。", form.TxtExcuteResult.Text)
        End Using
        Assert.Null(Registry.LocalMachine.OpenSubKey(WindowsUpdatePolicyKey))
        ' These values are expected to stay as empty strings rather than be deleted.
        Assert.Equal("", ValueOf(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate", "WUServer"))
        Assert.Equal("", ValueOf(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate", "WUStatusServer"))
        For Each service In {"wuauserv", "bits", "cryptsvc"}
            ' This includes bits, which was stopped beforehand, so its start must run even after
            ' its stop failed.
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, New ServiceProcess.ServiceController(service).Status)
            Assert.Equal(2, ValueOf(Registry.LocalMachine, ServicesKey & service, "Start"))
        Next
        Assert.False(Directory.Exists("C:/Windows/SoftwareDistribution"))
        Assert.False(Directory.Exists("C:/Windows/System32/catroot2"))
    End Sub

    <Fact>
    Public Sub WindowsUpdateOffStandingAfterWsusThenOnAgain()
        FreshWindowsUpdateHost()
        Using form = ClickExecute(Sub(f)
                                      f.chkRemoveWSUS.Checked = True
                                      f.chkWinUpd.Checked = False
                                  End Sub)
            Assert.Contains("✅ 已關閉 Windows Update", form.TxtExcuteResult.Text)
        End Using
        ' The WSUS step ran whole (it sets bits to automatic), and before this one: its changes are undone.
        Assert.Equal(2, ValueOf(Registry.LocalMachine, ServicesKey & "bits", "Start"))
        Assert.Equal(1, ValueOf(Registry.LocalMachine, WindowsUpdatePolicyKey, "DisableWindowsUpdateAccess"))
        Assert.Equal(4, ValueOf(Registry.LocalMachine, ServicesKey & "wuauserv", "Start"))
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, New ServiceProcess.ServiceController("wuauserv").Status)
        ' The service is disabled now: turning updates on sets it back to automatic and starts it.
        Using form = ClickExecute(Sub(f) f.chkWinUpd.Checked = True)
            Assert.Contains("✅ 已啟用 Windows Update", form.TxtExcuteResult.Text)
        End Using
        Assert.Null(ValueOf(Registry.LocalMachine, WindowsUpdatePolicyKey, "DisableWindowsUpdateAccess"))
        Assert.Equal(2, ValueOf(Registry.LocalMachine, ServicesKey & "wuauserv", "Start"))
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, New ServiceProcess.ServiceController("wuauserv").Status)
    End Sub

    <Fact>
    Public Sub KmsActivationIsRefusedFiveTimesForWindowsAndOffice()
        Dim licensingKeys = {"SOFTWARE\Microsoft\Windows NT\CurrentVersion\SoftwareProtectionPlatform", "SOFTWARE\Microsoft\OfficeSoftwareProtectionPlatform"}
        For Each key In licensingKeys
            ' Deleting both keys first means any server name read at the end was written by this
            ' run.
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        Next
        Using form = ClickExecute(Sub(f) f.chkKMSSet.Checked = True)
            Dim log = form.TxtExcuteResult.Text
            For Each product In {"Windows", "Office"}
                Assert.Equal(5, RegularExpressions.Regex.Matches(log, "🔄 正在啟動 " & product & "\.\.\.").Count)
                Assert.Equal(5, RegularExpressions.Regex.Matches(log, "❌ " & product & " 啟用失敗，5 秒後重試\.\.\.").Count)
                Assert.Contains("❌ " & product & " 已達到最大重試次數", log)
            Next
            Assert.DoesNotContain("啟用成功", log)
            ' EndsWith proves the completion message comes last, after both products have run out
            ' of retries.
            Assert.EndsWith("✅ KMS 檢查與啟用流程完成！" & Environment.NewLine, log)
        End Using
        For Each key In licensingKeys
            Assert.Equal("kms.school.example", ValueOf(Registry.LocalMachine, key, "KeyManagementServiceName"))
            ' The port is stored as the string "1688", not as a number.
            Assert.Equal("1688", ValueOf(Registry.LocalMachine, key, "KeyManagementServicePort"))
        Next
    End Sub
End Class
