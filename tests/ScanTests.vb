Imports System.Text.RegularExpressions

''' <summary>
''' Runs that ping the saved devices, read the adapters and the ARP table, show both tables and
''' save the list.
''' </summary>
Public Class ScanTests


    ''' <summary>
    ''' The rows of the table under the given title: the lines between its divider and the next
    ''' blank line, each cut down to its words.
    ''' </summary>
    Private Shared Function Rows(ByVal output As String, ByVal title As String) As List(Of String)
        ' Lines are split on LF only; the Trim calls remove any leftover CR.
        Dim lines As String() = output.Split(vbLf)
        Dim start As Integer = Array.FindIndex(lines, Function(line) line.Trim() = title)
        ' Nothing means the title was never printed. Tests tell that apart from an empty table
        ' with Assert.Null.
        If start < 0 Then Return Nothing
        ' U+2550 is the double horizontal box-drawing line. The search starts at the title, so the
        ' divider of an earlier table is skipped.
        Dim divider As Integer = Array.FindIndex(lines, start, Function(line) line.StartsWith(ChrW(9552)))
        Return lines.Skip(divider + 1).TakeWhile(Function(line) line.Trim() <> "").Select(Function(line) Regex.Replace(line.Trim(), "\s+", " ")).ToList()
    End Function

    <Fact>
    Public Sub APlainRunShowsAndSavesTheFoundAndTheMissingDevices()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop, TestNetwork.Printer)
            Dim output As String = net.Run("")

            ' The host gets its machine name, and the Printer keeps its saved "old-name" even
            ' though the hosts file says otherwise. The broadcast and mDNS rows carry generated
            ' descriptions.
            Assert.Equal({"10.77.0.1 dynamic " & TestNetwork.HostMac & " " & System.Net.Dns.GetHostName(),
                          "10.77.0.2 dynamic " & TestNetwork.DeviceMac & " old-name Printer",
                          "10.77.0.255 static FF:FF:FF:FF:FF:FF Broadcast 10.77.0",
                          "224.0.0.251 static 01:00:5E:00:00:FB Multicast mDNS"}, Rows(output, "Added"))
            Assert.Equal({"10.77.0.9 dynamic AA:00:00:00:00:09 laptop Old laptop 02.01.2026 10:00:00"}, Rows(output, "Missing"))

            Dim saved As List(Of XElement) = net.Saved()
            ' The first four saved entries are the network ones, in no fixed order. The missing
            ' Laptop is written after them, unchanged, as checked below.
            Assert.Equal({"10.77.0.1", "10.77.0.2", "10.77.0.255", "224.0.0.251"}, saved.Take(4).Select(Function(d) d.<IP>.Value).Order())
            Dim found As XElement = saved.Single(Function(d) d.<MAC>.Value = TestNetwork.DeviceMac)
            Assert.Equal("Printer", found.<Description>.Value)
            ' Only the date part is compared, because the time of the run varies.
            Assert.Equal(Now.ToString("dd.MM.yyyy"), found.<LastSeen>.Value.Substring(0, 10))
            Assert.Equal(TestNetwork.Laptop.ToString(), saved(4).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AnArpTableLargerThanAPipeIsReadWhole()
        Using net As New TestNetwork
            net.AddArpEntries(1500, "02:00:00:00:00:01")
            Assert.Single(Rows(net.Run("/NOPING"), "Added"), Function(row) row.Contains(" static 02:00:00:00:00:01"))
        End Using
    End Sub

    <Fact>
    Public Sub AKnownDeviceKeepsItsSavedNameUnlessResolveIp()
        Using net As New TestNetwork
            net.Save(TestNetwork.Printer)
            Assert.Contains("10.77.0.2 dynamic " & TestNetwork.DeviceMac & " old-name Printer", Rows(net.Run(""), "Added"))
            ' With /RESOLVEIP the name comes from the namespace's hosts file, and the next line
            ' shows that it is also saved.
            Assert.Contains("10.77.0.2 dynamic " & TestNetwork.DeviceMac & " printer.test Printer", Rows(net.Run("/RESOLVEIP"), "Added"))
            Assert.Equal("printer.test", net.Saved().Single(Function(d) d.<MAC>.Value = TestNetwork.DeviceMac).<HostName>.Value)
        End Using
    End Sub

    <Fact>
    Public Sub NoPingSendsNoPing()
        Using net As New TestNetwork
            net.Save(TestNetwork.Printer)
            Assert.Equal({"10.77.0.2 dynamic " & TestNetwork.DeviceMac & " old-name Printer 01.01.2026 10:00:00"}, Rows(net.Run("/NOPING"), "Missing"))
            ' Without a ping the device never enters the kernel's ARP table, which is why it is
            ' listed as Missing above.
            Assert.DoesNotContain("10.77.0.2 ", net.ArpTable())
        End Using
    End Sub

    <Fact>
    Public Sub LinkedAndSelfAssignedDevicesAreMarkedOnce()
        Using net As New TestNetwork
            ' The first two MACs differ only in their first byte, and the third address is in
            ' 169.254.
            net.Save(TestNetwork.Device("10.77.0.5", "02:00:00:AB:CD:EF", "", "", "01.01.2026 10:00:00"),
                     TestNetwork.Device("10.77.0.6", "AA:00:00:AB:CD:EF", "nas", "NAS (linked)", "01.01.2026 10:00:00"),
                     TestNetwork.Device("169.254.7.7", "AA:00:00:00:00:07", "camera", "Camera", "01.01.2026 10:00:00"))
            net.Run("/NOPING")
            ' A second run shows that the marks are not added again.
            net.Run("/NOPING")
            ' None of these are in the network, so they come after the found entries, in their
            ' saved order.
            Assert.Equal({"NAS (linked)", "NAS", "Camera (APIPA)"}, net.Saved().TakeLast(3).Select(Function(d) d.<Description>.Value))
        End Using
    End Sub

    <Fact>
    Public Sub TheFiltersHideWhatTheyName()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop)
            Dim output As String = net.Run("/NOPING /NOWRITEDYNAMIC")
            ' The Laptop is of type dynamic, so it disappears too. The Missing table is still
            ' printed, just empty.
            Assert.Equal({"10.77.0.255", "224.0.0.251"}, Rows(output, "Added").Select(Function(row) row.Split(" "c)(0)))
            Assert.Empty(Rows(output, "Missing"))
            output = net.Run("/NOPING /NOWRITESTATIC")
            Assert.Equal({"10.77.0.1"}, Rows(output, "Added").Select(Function(row) row.Split(" "c)(0)))
            Assert.Equal({"10.77.0.9"}, Rows(output, "Missing").Select(Function(row) row.Split(" "c)(0)))
            ' Here the whole table is left out, so Rows gives Nothing.
            Assert.Null(Rows(net.Run("/NOPING /NOWRITEFIXED"), "Missing"))
            Assert.Null(Rows(net.Run("/NOPING /NOWRITEUNRESOLVED"), "Added"))
            ' Three network entries plus the Laptop are still saved, so these filters narrowed
            ' only the output.
            Assert.Equal(4, net.Saved().Count)
        End Using
    End Sub

    <Fact>
    Public Sub FiltersThatExcludeEachOtherStopTheRun()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop)
            Dim output As String = net.Run("/NOPING /NOWRITEDYNAMIC /NOWRITESTATIC")
            Assert.Contains("/nowritedynamic /nowritestatic schließen sich aus!", output)
            Assert.Null(Rows(output, "Added"))
            Assert.Contains("/nowriteunresolved /nowritefixed schließen sich aus!", net.Run("/NOPING /NOWRITEUNRESOLVED /NOWRITEFIXED"))
            ' The file keeps the single Laptop exactly as it was saved, so neither conflicting
            ' pair got as far as writing.
            Assert.Equal(TestNetwork.Laptop.ToString(), Assert.Single(net.Saved()).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub SilentPrintsNothingAndSaves()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop)
            Assert.Equal("", net.Run("/SILENT /NOPING"))
            ' Nothing is printed, yet the file holds the three network entries plus the Laptop.
            Assert.Equal(4, net.Saved().Count)
        End Using
    End Sub

End Class
