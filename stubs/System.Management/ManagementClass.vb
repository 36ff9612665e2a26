' Stand-in for Windows' WMI classes in System.Management, which Mono does not implement. It knows
' only Win32_NetworkAdapterConfiguration, read for real from this machine's adapters.

Namespace System.Management

    Public Class ManagementClass

        Public Sub New(ByVal path As String)
            ' Any other class name throws here, while System.Management's constructor takes any
            ' path without checking it.
            If path <> "Win32_NetworkAdapterConfiguration" Then Throw New NotSupportedException(path)
        End Sub

        ''' <summary>
        ''' One object per adapter, loopback left out as WMI does.
        ''' </summary>
        Public Function GetInstances() As List(Of ManagementObject)

            Dim instances As New List(Of ManagementObject)

            For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
                If adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    ' Only IPv4 addresses are kept, whereas WMI's IPAddress property also lists
                    ' IPv6 addresses.
                    Dim addresses As String() = (From a In adapter.GetIPProperties().UnicastAddresses
                                                 Where a.Address.AddressFamily = AddressFamily.InterNetwork
                                                 Select address = a.Address.ToString()).ToArray()
                    Dim item As New ManagementObject
                    item.properties("IPEnabled") = adapter.OperationalStatus = OperationalStatus.Up AndAlso addresses.Length > 0
                    item.properties("IPAddress") = addresses
                    item.properties("MACAddress") = String.Join(":", adapter.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
                    instances.Add(item)
                End If
            Next

            Return instances

        End Function

    End Class

    Public Class ManagementObject

        Friend ReadOnly properties As New Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return properties(name)
            End Get
        End Property

    End Class

End Namespace
