''' <summary>
''' Two network namespaces of the test's own, joined by veth: the program runs in the first
''' (10.77.0.1), the test device answers pings in the second (10.77.0.2). The first also holds
''' permanent ARP entries for the subnet's broadcast and for mDNS, and a hosts file that names the
''' device. Each instance has its own data folder.
''' </summary>
Friend NotInheritable Class TestNetwork
    Implements IDisposable

    Friend Const DeviceMac As String = "52:54:00:12:34:56"
    Friend Const HostMac As String = "52:54:00:00:00:01"

    ''' <summary>
    ''' A saved device that is not in the network.
    ''' </summary>
    Friend Shared ReadOnly Laptop As XElement = Device("10.77.0.9", "AA:00:00:00:00:09", "laptop", "Old laptop", "02.01.2026 10:00:00")

    ''' <summary>
    ''' The saved test device, under a host name that its hosts file does not give it.
    ''' </summary>
    Friend Shared ReadOnly Printer As XElement = Device("10.77.0.2", DeviceMac, "old-name", "Printer", "01.01.2026 10:00:00")

    Private Shared counter As Integer
    Private ReadOnly hostSpace As String
    Private ReadOnly deviceSpace As String
    Private ReadOnly config As String = IO.Directory.CreateTempSubdirectory("hfm").FullName

    Friend Sub New()
        Dim id As String = "hfm" & Environment.ProcessId & "-" & Threading.Interlocked.Increment(counter)
        hostSpace = id & "a"
        deviceSpace = id & "b"
        IO.Directory.CreateDirectory("/etc/netns/" & hostSpace)
        IO.File.WriteAllText("/etc/netns/" & hostSpace & "/hosts", "127.0.0.1 localhost" & vbLf & "10.77.0.2 printer.test" & vbLf)
        IO.File.WriteAllText("/etc/netns/" & hostSpace & "/resolv.conf", "nameserver 127.0.0.1" & vbLf)
        For Each setting In {"netns add " & hostSpace, "netns add " & deviceSpace,
                             "link add va netns " & hostSpace & " address " & HostMac & " type veth peer name vb netns " & deviceSpace & " address " & DeviceMac,
                             "-n " & hostSpace & " addr add 10.77.0.1/24 dev va", "-n " & deviceSpace & " addr add 10.77.0.2/24 dev vb",
                             "-n " & hostSpace & " link set lo up", "-n " & hostSpace & " link set va up", "-n " & deviceSpace & " link set vb up",
                             "-n " & hostSpace & " neigh add 10.77.0.255 lladdr ff:ff:ff:ff:ff:ff dev va nud permanent",
                             "-n " & hostSpace & " neigh add 224.0.0.251 lladdr 01:00:5e:00:00:fb dev va nud permanent"}
            Start("ip", setting)
        Next
    End Sub

    Friend ReadOnly Property DataFile As String
        Get
            Return config & "/HostsFileManager/Pcap_New_Komplett.xml"
        End Get
    End Property

    Friend ReadOnly Property BackupFile As String
        Get
            Return config & "/HostsFileManager/Pcap_New_Backup.xml"
        End Get
    End Property

    ''' <summary>
    ''' Runs the program in the first namespace as the README starts it and returns what it printed.
    ''' </summary>
    Friend Function Run(ByVal arguments As String) As String
        Return Start("ip", Command(arguments), Root() & "/stubs")
    End Function

    ''' <summary>
    ''' Runs the program as Run does, but in a terminal of its own (tmux), types the keys once the
    ''' prompt shows, and returns the screen after the run.
    ''' </summary>
    Friend Function RunInTerminal(ByVal arguments As String, ByVal prompt As String, ByVal ParamArray keys As String()) As String
        Dim tmux As String = "-L " & hostSpace & " "
        Start("tmux", tmux & "new-session -d -x 150 -y 50 ""ip " & Command(arguments) & "; tmux " & tmux & "wait-for -S done; sleep 60""", Root() & "/stubs")
        For wait = 1 To 100
            If Start("tmux", tmux & "capture-pane -p").Contains(prompt) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        For Each key In keys
            Start("tmux", tmux & "send-keys " & key)
        Next
        Start("tmux", tmux & "wait-for done")
        Dim screen As String = Start("tmux", tmux & "capture-pane -p")
        Start("tmux", tmux & "kill-server")
        Return screen
    End Function

    ''' <summary>
    ''' Adds permanent ARP entries 10.78.x.y in the first namespace, all for one MAC as behind a
    ''' proxy ARP router.
    ''' </summary>
    Friend Sub AddArpEntries(ByVal count As Integer, ByVal mac As String)
        Dim batch As String = config & "/neighbours"
        IO.File.WriteAllLines(batch, Enumerable.Range(0, count).Select(Function(i) "neigh add 10.78." & (i \ 250) & "." & (i Mod 250 + 1) & " lladdr " & mac & " dev va nud permanent"))
        Start("ip", "-n " & hostSpace & " -batch " & batch)
    End Sub

    ''' <summary>
    ''' The ip arguments that start the built program in the first namespace.
    ''' </summary>
    Private Function Command(ByVal arguments As String) As String
        Return "netns exec " & hostSpace & " mono " & Root() & "/src/bin/" & New IO.DirectoryInfo(AppContext.BaseDirectory).Parent.Name & "/net48/HostsFileManager.exe " & arguments
    End Function

    ''' <summary>
    ''' The checkout: the first folder above the tests' output that holds stubs/.
    ''' </summary>
    Private Shared Function Root() As String
        Dim folder As String = AppContext.BaseDirectory
        Do Until IO.Directory.Exists(folder & "/stubs")
            folder = IO.Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Friend Function ArpTable() As String
        Return Start("ip", "netns exec " & hostSpace & " cat /proc/net/arp")
    End Function

    Friend Sub Save(ByVal ParamArray devices As XElement())
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DataFile))
        Call New XElement("Devices", devices.Select(Function(d) New XElement(d))).Save(DataFile)
    End Sub

    Friend Function Saved() As List(Of XElement)
        Return XElement.Load(DataFile).Elements("Device").ToList()
    End Function

    Friend Shared Function Device(ByVal ip As String, ByVal mac As String, ByVal hostName As String, ByVal description As String, ByVal lastSeen As String) As XElement
        Return <Device><State>State</State><Type>dynamic</Type><IP><%= ip %></IP><MAC><%= mac %></MAC>
                   <HostName><%= hostName %></HostName><Description><%= description %></Description><LastSeen><%= lastSeen %></LastSeen></Device>
    End Function

    ''' <summary>
    ''' Waits for the command, checks that it ended without an error and returns what it printed.
    ''' With stubs, the command gets the data folder and the start environment of the README.
    ''' </summary>
    Private Function Start(ByVal file As String, ByVal arguments As String, Optional ByVal stubs As String = Nothing) As String
        Dim info As New ProcessStartInfo(file, arguments) With {.RedirectStandardOutput = True, .RedirectStandardInput = True}
        If stubs IsNot Nothing Then
            info.Environment("XDG_CONFIG_HOME") = config
            info.Environment("MONO_IOMAP") = "all"
            info.Environment("PATH") = stubs & ":" & info.Environment("PATH")
        End If
        Using proc As Process = Process.Start(info)
            proc.StandardInput.Close()
            Dim output As Task(Of String) = proc.StandardOutput.ReadToEndAsync()
            Dim exited As Boolean = proc.WaitForExit(60000)
            If Not exited Then proc.Kill(True)
            Assert.True(exited, file & " " & arguments)
            Assert.True(proc.ExitCode = 0, file & " " & arguments & " exited with " & proc.ExitCode & ":" & vbLf & output.Result)
            Return output.Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Start("ip", "netns del " & hostSpace)
        Start("ip", "netns del " & deviceSpace)
        IO.Directory.Delete("/etc/netns/" & hostSpace, True)
        IO.Directory.Delete(config, True)
    End Sub

End Class
