' Stand-in for the Windows service manager (System.ServiceProcess), which this machine lacks: only what the
' program calls. A service's state is kept in the registry under HKLM\SYSTEM\CurrentControlSet\Services\<name>:
' its start type in Start, as Windows keeps it (2 automatic, 3 manual, 4 disabled), and whether it runs in
' Running, a value of this stand-in's own. A service with no state yet runs, as on a fresh Windows. The key is
' opened and closed on each use, so that what the stand-in net and sc commands change in it is seen.
Public Enum ServiceControllerStatus
    Stopped = 1
    Running = 4
End Enum

Public Class ServiceController
    Private ReadOnly keyPath As String

    Public Sub New(name As String)
        keyPath = "SYSTEM\CurrentControlSet\Services\" & name
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Return If(ReadValue("Running", 1) = 1, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
        End Get
    End Property

    Public Sub Start()
        If Status = ServiceControllerStatus.Running Then Throw New InvalidOperationException("The requested service has already been started.")
        If ReadValue("Start", 3) = 4 Then Throw New InvalidOperationException("The service cannot be started, either because it is disabled or because it has no enabled devices associated with it.")
        WriteRunning(1)
    End Sub

    Public Sub [Stop]()
        If Status = ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("The service is not started.")
        WriteRunning(0)
    End Sub

    Private Function ReadValue(name As String, defaultValue As Integer) As Integer
        Using key = Registry.LocalMachine.OpenSubKey(keyPath)
            Return If(key Is Nothing, defaultValue, CInt(key.GetValue(name, defaultValue)))
        End Using
    End Function

    Private Sub WriteRunning(running As Integer)
        Using key = Registry.LocalMachine.CreateSubKey(keyPath)
            key.SetValue("Running", running, RegistryValueKind.DWord)
        End Using
    End Sub
End Class
