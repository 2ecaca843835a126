' Stand-in for WMI (System.Management), a Windows service that this machine lacks: only the members that the
' program calls. The instances of Win32_NetworkAdapterConfiguration are this machine's network interfaces, and
' SetDNSServerSearchOrder keeps the order where Windows keeps it: in the registry value NameServer of
' HKLM\SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\<the interface's id>.
Public Class ManagementClass
    Private ReadOnly className As String

    Public Sub New(path As String)
        className = path
    End Sub

    Public Function GetInstances() As ManagementObjectCollection
        If className <> "Win32_NetworkAdapterConfiguration" Then Throw New NotSupportedException("The stand-in WMI has no class " & className)
        Dim instances As New ManagementObjectCollection()
        For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
            instances.Add(New ManagementObject(adapter))
        Next
        Return instances
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

Public Class ManagementBaseObject
    Private ReadOnly properties As New Dictionary(Of String, Object)

    Default Public Property Item(propertyName As String) As Object
        Get
            Return properties(propertyName)
        End Get
        Set(value As Object)
            properties(propertyName) = value
        End Set
    End Property
End Class

Public Class ManagementObject
    Inherits ManagementBaseObject

    Friend Sub New(adapter As NetworkInterface)
        Me("SettingID") = adapter.Id
        ' IP-enabled: up, with an IPv4 address.
        Me("IPEnabled") = adapter.OperationalStatus = OperationalStatus.Up AndAlso
            adapter.GetIPProperties().UnicastAddresses.Any(Function(unicast) unicast.Address.AddressFamily = AddressFamily.InterNetwork)
    End Sub

    Public Function GetMethodParameters(methodName As String) As ManagementBaseObject
        Dim inParameters As New ManagementBaseObject()
        inParameters("DNSServerSearchOrder") = Nothing
        Return inParameters
    End Function

    Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
        If methodName <> "SetDNSServerSearchOrder" Then Throw New NotSupportedException("The stand-in WMI has no method " & methodName)
        ' No search order (Nothing) takes the DNS servers from DHCP again: NameServer is emptied.
        Dim servers = CType(inParameters("DNSServerSearchOrder"), String())
        Using key = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\" & CStr(Me("SettingID")))
            key.SetValue("NameServer", If(servers Is Nothing, "", String.Join(",", servers)))
        End Using
        Dim outParameters As New ManagementBaseObject()
        outParameters("ReturnValue") = 0UI
        Return outParameters
    End Function
End Class
