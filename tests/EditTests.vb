''' <summary>
''' The switches that only show the help or edit the saved list, without a scan.
''' </summary>
Public Class EditTests

    <Fact>
    Public Sub HelpPrintsTheUsageAndTheDataFile()
        Using net As New TestNetwork
            Dim output As String = net.Run("/HELP")
            Assert.Contains("Usage: HostsFileManager [options]", output)
            Assert.Contains("/REM xx:xx:xx:xx:xx:xx   removes a device from the data file", output)
            ' The help shows the path with backslashes around the HostsFileManager folder, so only
            ' those two separators of the Linux path are swapped before comparing.
            Assert.Contains("Data file:         " & net.DataFile.Replace("/HostsFileManager/", "\HostsFileManager\"), output)
            ' Saved loads the file, so this also shows that a /HELP run leaves a data file behind,
            ' but one with no devices.
            Assert.Empty(net.Saved())
        End Using
    End Sub

    <Fact>
    Public Sub AddSavesANewDeviceThenUpdatesItsDescription()
        Using net As New TestNetwork
            Assert.Contains("add description successfully added", net.Run("/ADD aa:bb:cc:dd:ee:ff Printer upstairs"))
            Dim device As XElement = Assert.Single(net.Saved())
            ' The MAC was typed in lower case and is stored in upper case, and a device added by
            ' hand gets "manual" instead of a time.
            Assert.Equal("AA:BB:CC:DD:EE:FF", device.<MAC>.Value)
            Assert.Equal("Printer upstairs", device.<Description>.Value)
            Assert.Equal("manual", device.<LastSeen>.Value)

            ' A lower-case switch and the same MAC update the one entry rather than adding a
            ' second, as the Assert.Single below confirms.
            Assert.Contains("add description successfully updated", net.Run("/add AA:BB:CC:DD:EE:FF Laser Büro"))
            Assert.Equal("Laser Büro", Assert.Single(net.Saved()).<Description>.Value)
        End Using
    End Sub

    <Fact>
    Public Sub RemRemovesTheDevice()
        Using net As New TestNetwork
            net.Save(TestNetwork.Laptop, TestNetwork.Printer)
            ' The lower-case MAC matches the saved upper-case Laptop entry, which leaves only the
            ' Printer.
            Assert.Contains("Mac successfully deleted", net.Run("/REM aa:00:00:00:00:09"))
            Assert.Equal(TestNetwork.DeviceMac, Assert.Single(net.Saved()).<MAC>.Value)
        End Using
    End Sub

    <Fact>
    Public Sub MalformedOrUnknownMacsLeaveTheFileAsItWas()
        Using net As New TestNetwork
            net.Save(TestNetwork.Printer)
            Dim before As String = XElement.Load(net.DataFile).ToString()

            ' This covers four failures: too few MAC parts, dashes instead of colons, a MAC that
            ' was never saved (only the Printer is), and /ADD with no description.
            Assert.Contains("No valid arguments. Use command: /add", net.Run("/ADD aa:bb:cc Printer"))
            Assert.Contains("No valid arguments. Use command:", net.Run("/REM aa-bb-cc-dd-ee-ff"))
            Assert.Contains("Deletemac (AA:00:00:00:00:09) not found", net.Run("/REM AA:00:00:00:00:09"))
            Assert.Contains("No description specified for " & TestNetwork.DeviceMac, net.Run("/ADD " & TestNetwork.DeviceMac))

            ' Comparing the whole serialized file shows that none of the four runs changed its
            ' content.
            Assert.Equal(before, XElement.Load(net.DataFile).ToString())
        End Using
    End Sub

End Class
