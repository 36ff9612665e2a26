Partial Module HostsFileManager

#Region "Ping"

    Private Sub Ping()

        ' Bekannte Geräte anpingen
        If arguments.SkipDiscovery = False AndAlso ardataindex >= 0 Then

            If arguments.ShowOutput = True Then
                Console.ForegroundColor = ConsoleColor.White
                Console.Write("Ping Arp ")
                Console.Write(StrDup(ardata_file.Count, vbTab))
                Console.SetCursorPosition(8, Console.CursorTop)
                Console.ForegroundColor = ConsoleColor.Green
            End If

            ' Pings every saved entry in parallel so they show up in the ARP table that ReadArpScan
            ' reads next. Each ping waits up to 5000 ms, and failures are ignored.
            Parallel.ForEach(ardata_file, Sub(entry)

                                              Try
                                                  Using p As New System.Net.NetworkInformation.Ping
                                                      p.Send(entry.Ip, 5000)
                                                  End Using
                                              Catch
                                              End Try

                                              If arguments.ShowOutput = True Then Console.Write(vbTab)
                                          End Sub)

            If arguments.ShowOutput = True Then
                Console.SetCursorPosition(0, Console.CursorTop)
                Console.Write(StrDup(99, " "))
                Console.SetCursorPosition(0, Console.CursorTop)
                Console.ForegroundColor = oldconsolecolor
            End If

        End If

    End Sub


#End Region

End Module
