''' <summary>
''' The switches that copy, delete or open the data file before the scan.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' This second device is written over the data file so that the restore and the delete have
    ''' something to replace.
    ''' </summary>
    Private Shared ReadOnly Phone As XElement = TestNetwork.Device("10.77.0.8", "AA:00:00:00:00:08", "phone", "Phone", "03.01.2026 10:00:00")

    <Fact>
    Public Sub BackupRestoreAndDeleteFileWorkOnTheDataFile()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop)
            Assert.Contains("copied to", net.Run("/BACKUP /NOPING"))
            Assert.Equal(TestNetwork.Laptop.ToString(), XElement.Load(net.BackupFile).<Device>.Single().ToString())

            net.Save(Phone)
            net.Run("/RESTORE /SILENT /NOPING")
            ' The restored Laptop is missing from the network, so it is written after the found
            ' entries and comes last.
            Assert.Equal(TestNetwork.Laptop.ToString(), net.Saved().Last().ToString())

            net.Run("/DELETEFILE /SILENT /NOPING")
            ' Without the saved devices and without pings, only the three entries in the
            ' namespace's ARP table remain. Order() is needed because their write order is not
            ' fixed.
            Assert.Equal({"10.77.0.1", "10.77.0.255", "224.0.0.251"}, net.Saved().Select(Function(d) d.<IP>.Value).Order())

            net.Save(Phone)
            ' The keys press Backspace before "y" at the prompt, and the confirmation still goes
            ' through.
            Assert.Contains("successfully deleted", net.RunInTerminal("/DELETEFILE /NOPING", "Y/N?", "BSpace", "y"))
            Assert.DoesNotContain(net.Saved(), Function(d) d.<MAC>.Value = "AA:00:00:00:00:08")
        End Using
    End Sub

    <Fact>
    Public Sub TestOpensTheDataFileAndTheRunGoesOn()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop)
            Dim output As String = net.Run("/TEST /NOPING")
            Assert.Contains("Pcap_New_Komplett.xml gestartet...", output)
            ' The Laptop shows up in the Missing table, so the run went on after /TEST.
            Assert.Contains("10.77.0.9 ", output.Substring(output.IndexOf("Missing")))
            Assert.Equal(TestNetwork.Laptop.ToString(), net.Saved().Last().ToString())
        End Using
    End Sub

End Class
