' Compares the devices seen by this machine and its network with a per-user XML list of known
' devices, saves the merged list and prints found and missing devices as colored tables. Setup
' parses the switches, runs the file actions and loads the list into ardata_file. Unless runscan
' is cleared, Main then pings saved devices, gathers local adapters and arp -a rows into
' ardata_network, shares linked descriptions and marks APIPA addresses, all before writing and
' printing. CreateEntry ties the two arrays together by marking saved entries whose MAC turns up
' as STATE_FOUND. Option Compare Text makes string = and <> case-insensitive here.
Option Compare Text

Imports System.Management

Partial Module HostsFileManager

    ''' <summary>
    ''' When not empty, StartingArguments parses this text in place of the real command line.
    ''' </summary>
    Private debugarguments As String = String.Empty
    ''' <summary>
    ''' Holds the trimmed command line with its own slashes and case. The /ADD and /REM branches of
    ''' Setup cut the MAC and description out of it.
    ''' </summary>
    Private cmdlinearguments As String
    Private arguments As CommandOptions
    Private appname As String
    ''' <summary>
    ''' Saved devices from the data file, pre-sized to 5001 slots. ReadArdata fills it from index 0
    ''' and then trims it to what was read. A file with more than 5001 devices makes the fill throw
    ''' inside Setup's Try, which ends the run.
    ''' </summary>
    Private ardata_file() As HostEntry = New HostEntry(5000) {}
    ''' <summary>
    ''' Starts at 0 because ReadArdata uses it as the next free slot while reading. Afterwards /ADD,
    ''' /REM and CreateEntry rely on it as the last index, with -1 for an empty list.
    ''' </summary>
    Private ardataindex As Integer = 0 ' letzter Index der Datensätze aus der Datei
    ''' <summary>
    ''' Room for 1001 network entries. ardataindex_network counts entries while ReadAdapters and
    ''' ReadArpScan fill the array, and becomes the last index once ReadArpScan trims it.
    ''' </summary>
    Private ardata_network() As HostEntry = New HostEntry(1000) {}
    Private ardataindex_network As Integer = 0 ' Anzahl der Arp-Einträge im Netzwerk
    Private pcap_file As String
    Private pcap_file_bac As String
    ''' <summary>
    ''' Cleared by Setup for help, for conflicting switches and for /ADD and /REM. Main then skips
    ''' the ping, the adapter and arp scan, and the description steps.
    ''' </summary>
    Private runscan As Boolean = True
    ''' <summary>
    ''' Cleared wherever runscan is cleared, and also by /SILENT. When cleared, Main prints no
    ''' tables.
    ''' </summary>
    Private showconsole As Boolean = True
    ''' <summary>
    ''' Taken at the start of Setup so the colored output helpers can return to the user's color.
    ''' </summary>
    Private oldconsolecolor As System.ConsoleColor
    ''' <summary>
    ''' Eighty box-drawing characters. CutFill trims it to each column's width for the separator row
    ''' under the column heads.
    ''' </summary>
    Private divider As String = StrDup(80, ChrW(9552))

    ' Elemente der Datendatei
    Private Const ELEM_ROOT As String = "Devices"
    ''' <summary>
    ''' ReadArdata selects child elements by these names and WriteArdata writes them. Renaming one
    ''' changes the file format, and a device node lacking any of the children makes ReadArdata
    ''' throw.
    ''' </summary>
    Private Const ELEM_DEVICE As String = "Device"
    Private Const ELEM_STATE As String = "State"
    ''' <summary>
    ''' CreateEntry sets this on a saved entry whose MAC is seen in the network. Such entries are
    ''' left out of the missing table. They are also not written again, because their network copy
    ''' is saved in their place.
    ''' </summary>
    Private Const STATE_FOUND As String = "Found"
    Private Const ELEM_TYPE As String = "Type"
    Private Const IP As String = "IP"
    Private Const MAC As String = "MAC"
    Private Const NAME As String = "HostName"
    Private Const DESCR As String = "Description"
    Private Const ELEM_LASTSEEN As String = "LastSeen"
    Private Const [NOTHING] As String = ""

    ' Tabellen
    Private Const HEAD_IP As String = "IP address"
    Private Const HEAD_LASTIP As String = "Last IP"
    Private Const HEAD_TYPE As String = "Type"

    ' Arten und Typen aus arp -a
    Private Const KIND_DYNAMIC As String = "dynamic"
    ''' <summary>
    ''' KIND_DYNAMIC and KIND_STATIC are stored in Kind and tested by the table filters. DYNAMIC and
    ''' [STATIC] are the words searched for in arp -a rows. Each pair holds the same text.
    ''' </summary>
    Private Const KIND_STATIC As String = "static"
    Private Const DYNAMIC As String = "dynamic"
    Private Const [STATIC] As String = "static"

    ' WMI
    Private Const WMI_ADAPTERCONFIG As String = "Win32_NetworkAdapterConfiguration"
    ''' <summary>
    ''' ReadAdapters reads these properties from each adapter configuration instance. IPAddress is
    ''' an array, and only its first element is used.
    ''' </summary>
    Private Const WMI_IPENABLED As String = "IPEnabled"
    Private Const WMI_IPADDRESS As String = "IPAddress"
    Private Const WMI_MACADDRESS As String = "MACAddress"

    ' GetAddressName
    Private Const BROADCAST_SUFFIX As String = ".255"
    Private Const BROADCAST_PREFIX As String = "Broadcast "
    Private Const MULTICAST_PREFIX As String = "Multicast "
    Private Const MULTICAST_LIST As String = "224.0.0.1 All hosts" & vbCrLf & "224.0.0.22 IGMP" & vbCrLf & "224.0.0.251 mDNS" & vbCrLf & "224.0.0.252 LLMNR" & vbCrLf & "239.255.255.250 SSDP"

    ' ShareLinkedDescriptions / MarkApipa
    Private Const LINKED_PREFIX As String = "02:"
    ''' <summary>
    ''' Appended to the linked entry's copy of a description. ShareLinkedDescriptions strips it
    ''' before copying a description back to the partner, so the mark is not doubled there.
    ''' </summary>
    Private Const LINKED_MARK As String = " (linked)"
    Private Const APIPA_PREFIX As String = "169.254."
    Private Const APIPA_MARK As String = " (APIPA)"

    ''' <summary>
    ''' Once Setup returns, the data file is rewritten on every run. Only the scan steps and the
    ''' tables depend on the flags Setup leaves set.
    ''' </summary>
    <STAThread>
    Sub Main()

        ' Default Werte und Argumente einlesen
        Setup()

        ' runscan is False after help, after conflicting switches, and after /ADD or /REM. Then
        ' nothing is pinged or scanned, and only the saved list is rewritten.
        If runscan = True Then

            ' Bekannte Geräte anpingen
            Ping()

            ' Arp-Einträge
            ReadAdapters()

            ' Arp-Einträge im Netzwerk
            ReadArpScan()

            ' Beschreibungen abgleichen
            ShareLinkedDescriptions()

            ' ShareLinkedDescriptions and MarkApipa must run before WriteArdata so the adjusted
            ' descriptions are saved.
            MarkApipa()

        Else
            ' Every path that clears runscan also clears showconsole. With ardata_network set to
            ' Nothing, WriteArdata saves just the loaded list, including any /ADD or /REM edit,
            ' and no table is printed.
            ardata_network = Nothing
        End If

        ' Xml-Datei schreiben
        WriteArdata()

        ' Alle Arp-Einträge auf der Konsole anzeigen
        If showconsole = True Then
            ' The found table comes first, then the missing one. Both print methods sort their
            ' arrays by IpValue only here, after the file was written in reading order.
            WriteTableHead(True)
            WriteConsole()
            WriteTableHead(False)
            WriteConsoleFile()

            Console.WriteLine(String.Empty)
        End If

        ' Waits for Enter only when /PAUSE was given without /SILENT, then restores the console
        ' color.
        EndRun()

    End Sub

#Region "Get Data"

    ''' <summary>
    ''' Handles the file switches (backup, delete, restore, open) before ReadArdata, so ReadArdata
    ''' loads the result. /REM and /ADD only edit ardata_file and leave early. The outer Catch
    ''' prints any other exception and ends the run with exit code 1.
    ''' </summary>
    Private Sub Setup()

        Try

            ' Default Werte einlesen
            oldconsolecolor = Console.ForegroundColor

            ' Passt die Konsolenbreite an. A console that cannot be widened keeps its width.
            Try
                ' A table row is 142 characters: the column widths 15, 7, 17, 15, 64 and 19 plus
                ' five separating spaces. A width of 143 columns keeps each row on one console
                ' line.
                If Console.WindowWidth < 143 Then
                    Console.SetWindowSize(143, Console.WindowHeight)
                    Console.SetCursorPosition(0, Console.CursorTop)
                End If
            Catch
            End Try

            ' Pfade und Dateinamen definieren
            SetPath()

            ' Argumente einlesen
            StartingArguments()

            ' Bildschirm löschen
            If arguments.ClearScreenRequested = True Then
                ' /DELETEARP only clears the screen here; no ARP entries are removed.
                Console.Clear()
            End If

            ' /SILENT skips the conflict checks and the help text. With /SILENT, /HELP is
            ' therefore ignored and the scan still runs.
            If arguments.Force = True Then

                ' Leise ausführen - keine Tabellen auf der Konsole
                showconsole = False

            Else

                ' Hiding both tables would print nothing, so the run is reduced to rewriting the
                ' data file.
                If arguments.HideSuccess = True AndAlso arguments.HideFailure = True Then
                    WriteColorText("/nowriteunresolved /nowritefixed schließen sich aus!", System.ConsoleColor.Yellow, True, True)
                    runscan = False
                    showconsole = False
                End If

                If arguments.HideDynamic = True AndAlso arguments.HideStatic = True Then
                    WriteColorText("/nowritedynamic /nowritestatic schließen sich aus!", System.ConsoleColor.Yellow, True, True)
                    runscan = False
                    showconsole = False
                End If

                ' Hilfe anzeigen
                If arguments.ShowHelp = True Then
                    ' Help also stops the scan. The file actions and /ADD or /REM below still run
                    ' if their switches are present.
                    WriteHelp()
                    runscan = False
                    showconsole = False
                End If

            End If

            ' Alte Arp-Datei kopieren
            If arguments.BackupRequested = True Then
                ' The file actions run in the order backup, delete, restore, open, all before
                ' ReadArdata. So /BACKUP /DELETEFILE keeps a copy of the old file, and the run
                ' then starts from an empty list.
                If IO.File.Exists(pcap_file) = True Then
                    ' An existing backup is overwritten without asking.
                    IO.File.Copy(pcap_file, pcap_file_bac, True)
                    WriteColorText(pcap_file & " copied to " & pcap_file_bac, ConsoleColor.Green, True, True)
                Else
                    WriteColorText(pcap_file & " not found, no backup arp file from same day created", ConsoleColor.Red, True, True)
                End If
            End If

            ' Alte Arp-Datei löschen
            If arguments.DeleteRequested = True Then
                If IO.File.Exists(pcap_file) = True Then
                    ' /SILENT answers the question with yes. Otherwise AskYesNo waits for Y or N.
                    If (arguments.Force = True) OrElse (AskYesNo("Really delete the data file ") = True) Then
                        IO.File.Delete(pcap_file)
                        WriteColorText(pcap_file & " successfully deleted", ConsoleColor.Green, True, True)
                    Else
                        WriteColorText("canceled", ConsoleColor.Gray, True, True)
                    End If
                Else
                    WriteColorText(pcap_file & " not found, therefore no file to be deleted", ConsoleColor.Yellow, True, True)
                End If
            End If

            ' Sicherung wieder zurückkopieren
            If arguments.RestoreRequested = True Then
                ' Without a backup file nothing is copied, and the current data file stays in use.
                If IO.File.Exists(pcap_file_bac) = True Then
                    If IO.File.Exists(pcap_file) = True Then
                        ' Only overwriting an existing data file needs confirmation. When none
                        ' exists, the backup is copied straight in.
                        If (arguments.Force = True) OrElse (AskYesNo("Really overwrite the data file ") = True) Then
                            IO.File.Copy(pcap_file_bac, pcap_file, True)
                            WriteColorText("Data file restored", ConsoleColor.Green, True, True)
                        Else
                            WriteColorText("canceled", ConsoleColor.Gray, True, True)
                        End If
                    Else
                        IO.File.Copy(pcap_file_bac, pcap_file)
                        WriteColorText("Data file restored", ConsoleColor.Green, True, True)
                    End If
                Else
                    WriteColorText(pcap_file_bac & " not found, no restore file from same day created", ConsoleColor.Yellow, True, True)
                End If
            End If

            ' Datei mit CScript öffnen
            If arguments.OpenRequested = True Then
                If IO.File.Exists(pcap_file) = True Then
                    WriteColorText(pcap_file & " gestartet...", ConsoleColor.White, True, False)
                    WriteColorText("Bitte warten...", ConsoleColor.White, False, True)
                    ' CScript is started on the quoted data file path. The loop below polls every
                    ' 100 ms until it exits, so ReadArdata reads the file afterwards.
                    Dim info As New ProcessStartInfo("CScript", ControlChars.Quote & pcap_file & ControlChars.Quote)
                    info.RedirectStandardOutput = True
                    info.UseShellExecute = False
                    info.WindowStyle = ProcessWindowStyle.Normal
                    info.CreateNoWindow = False
                    Using proc As New Process
                        proc.StartInfo = info
                        proc.Start()
                        While proc.HasExited = False
                            Threading.Thread.Sleep(100)
                        End While
                    End Using
                Else
                    WriteColorText(pcap_file & " not found", ConsoleColor.Yellow, True, True)
                End If
            End If

            ' Bekannte Geräte aus der Datei einlesen
            ReadArdata()

            ' Einzelne Mac aus der Datei löschen
            If arguments.RemoveRequested = True Then

                ' /REM only edits the loaded list. The scan and tables are switched off, and Main
                ' then rewrites the file from ardata_file.
                showconsole = False
                runscan = False
                ' Set for any invalid input. On that path nothing is removed, and the file is
                ' written back as loaded.
                Dim eingabe As Boolean = False

                Try

                    ' Mac aus der Befehlszeile
                    Dim searchstring As String = cmdlinearguments.Trim

                    ' StartingArguments finds /REM anywhere, but here it must begin the command
                    ' line. Example: /rem aa:bb:cc:dd:ee:ff leaves aa:bb:cc:dd:ee:ff once the
                    ' switch and the following blanks are removed.
                    If searchstring.ToUpper.StartsWith("/REM") Then
                        searchstring = searchstring.Remove(0, 4)
                        searchstring = searchstring.TrimStart()
                    Else
                        eingabe = True
                    End If

                    ' A valid MAC is exactly 17 characters with five colons, so any text after the
                    ' MAC makes the input invalid.
                    If searchstring.Length = 17 Then
                        If searchstring.Count(Function(a) a = ":"c) <> 5 Then eingabe = True
                    Else
                        eingabe = True
                    End If

                    If eingabe Then
                        WriteColorText("No valid arguments. Use command:", ConsoleColor.Red, True, False)
                        WriteColorText("/rem xx:xx:xx:xx:xx:xx", ConsoleColor.Red, False, True)
                        Exit Sub
                    End If

                    ' ItemExists and the loop below both compare case-insensitively under Option
                    ' Compare Text. Only the first matching entry is removed.
                    If ItemExists(ardata_file, searchstring.ToUpper) = True Then

                        For i = 0 To ardata_file.Count - 1
                            If searchstring.ToUpper = ardata_file(i).Mac Then
                                ' loesche die gesuchte Zeile
                                Dim ardata_temp As List(Of HostEntry) = ardata_file.ToList
                                ardata_temp.RemoveAt(i)
                                ardata_file = ardata_temp.ToArray
                                ardataindex = ardata_file.Count - 1
                                WriteColorText("Mac successfully deleted in current connection", ConsoleColor.Green, True, True)
                                Exit For
                            End If
                        Next

                    Else
                        WriteColorText("Deletemac (" & searchstring & ") not found ", ConsoleColor.Red, True, True)
                        ' Marks the unknown MAC as an input error, and the saved list stays as
                        ' loaded.
                        eingabe = True
                    End If

                Catch
                End Try

                ' Fehler ausgegeben, Programm beenden
                If eingabe Then
                    showconsole = False
                    runscan = False
                End If

                ' Returning here means /ADD is never handled when /REM is also present.
                Exit Sub

            End If

            ' Einzelne Mac hinzufügen oder Beschreibung ändern
            If arguments.AddRequested = True Then

                ' /ADD also only edits the loaded list, which Main then writes back without
                ' scanning.
                showconsole = False
                runscan = False
                Dim eingabe As Boolean = False

                Try

                    ' Mac und Beschreibung aus der Befehlszeile
                    Dim addstring As String = cmdlinearguments.Trim

                    ' As with /REM, the switch must begin the command line, even though
                    ' StartingArguments matched it anywhere.
                    If addstring.ToUpper.StartsWith("/ADD") Then
                        addstring = addstring.Remove(0, 4)
                        addstring = addstring.TrimStart()
                    Else
                        eingabe = True
                    End If

                    Dim addmac As String = String.Empty
                    Dim addname As String = String.Empty

                    ' The first 17 characters after the switch are the MAC, upper-cased, and the
                    ' trimmed rest is the description. Example: /add aa:bb:cc:dd:ee:ff Printer
                    ' gives AA:BB:CC:DD:EE:FF and Printer.
                    If addstring.Length < 17 Then
                        eingabe = True
                    Else
                        addmac = addstring.Substring(0, 17).ToUpper
                        If addmac.Count(Function(a) a = ":"c) <> 5 Then
                            eingabe = True
                        End If
                    End If

                    If eingabe Then
                        WriteColorText("No valid arguments. Use command: /add xx:xx:xx:xx:xx:xx desciption", ConsoleColor.Red, True, False)
                        WriteColorText("desciption is optional", ConsoleColor.Red, False, True)
                        Exit Sub
                    End If

                    ' Name vorhanden?
                    addname = addstring.Remove(0, 17).Trim

                    ' Update / Add
                    If ItemExists(ardata_file, addmac) Then

                        ' update des Namens / (Beschreibung des Geräts)
                        If addname.Length > 0 Then

                            ' A known MAC only gets a new description. The first matching saved
                            ' entry is updated, and its other fields stay as saved.
                            For i = 0 To ardata_file.Count - 1
                                If addmac = ardata_file(i).Mac Then
                                    ' Beschreibung aktualisieren
                                    ardata_file(i).Comment = addname

                                    If addname.Length > 0 Then
                                        WriteColorText("add description successfully updated", ConsoleColor.Green, True, True)
                                    Else
                                        WriteColorText("add description successfully added", ConsoleColor.Green, True, True)
                                    End If

                                    Exit For
                                End If
                            Next

                        Else
                            ' A known MAC without a description changes nothing, and the list is
                            ' written back as loaded.
                            WriteColorText("No description specified for " & addmac & ".", ConsoleColor.Yellow, True, True)
                            eingabe = True
                            Exit Sub
                        End If

                    Else
                        ' hinzufügen 
                        ardataindex += 1
                        ' ardataindex is the last index, so adding one gives the new slot.
                        ' Example: 3 loaded devices give ardataindex 2, then 3, and an array of
                        ' length 4. With no data file it goes from -1 to 0.
                        ReDim Preserve ardata_file(ardataindex)

                        With ardata_file(ardataindex)
                            ' The state is not STATE_FOUND, so WriteArdata saves the entry. The
                            ' missing table lists it until a later run sees the MAC in the
                            ' network.
                            .State = "1"
                            ' Placeholder address with IpValue 0, so the entry sorts at the top of
                            ' the missing table.
                            .Ip = "000.000.000.000"
                            .IpValue = 0
                            .Mac = addmac
                            .HostName = [NOTHING]
                            .Kind = [NOTHING]
                            .Comment = addname
                            ' Shown in the last-seen column in place of a timestamp.
                            .LastSeen = "manual"
                        End With

                        ' Erfolgsmeldung
                        WriteColorText("add description successfully added", ConsoleColor.Green, True, True)

                    End If

                Catch
                End Try

                ' Also reached after an exception in the block above, which is swallowed. Main
                ' still writes the list as it then stands.
                Exit Sub

            End If

        Catch ex As Exception
            ' The saved list may not be loaded, so the run ends before Main rewrites the file.
            Console.Error.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try

    End Sub

    ''' <summary>
    ''' Sets every flag by a case-insensitive substring test on the command line. The tests are
    ''' independent, so switches can be given in any order.
    ''' </summary>
    Private Sub StartingArguments()

        cmdlinearguments = Command().Trim()
        If debugarguments <> String.Empty Then
            cmdlinearguments = debugarguments
        End If
        ' Backslashes become slashes and the text is upper-cased, so \backup and /Backup both
        ' count. cmdlinearguments itself keeps the original form for the /ADD and /REM parsing.
        Dim x As String = cmdlinearguments.Replace(Chr(92), Chr(47)).ToUpper

        With arguments
            ' Contains matches anywhere, so a switch name inside an /ADD description also sets
            ' that flag. So does a longer word such as /REMOVE.
            .ShowHelp = x.Contains("/HELP")
            .AddRequested = x.Contains("/ADD")
            .RemoveRequested = x.Contains("/REM")
            .ClearScreenRequested = x.Contains("/DELETEARP")
            .BackupRequested = x.Contains("/BACKUP")
            .DeleteRequested = x.Contains("/DELETEFILE")
            .OpenRequested = x.Contains("/TEST")
            .RestoreRequested = x.Contains("/RESTORE")
            .HideSuccess = x.Contains("/NOWRITEUNRESOLVED")
            .HideFailure = x.Contains("/NOWRITEFIXED")
            .HideDynamic = x.Contains("/NOWRITEDYNAMIC")
            .HideStatic = x.Contains("/NOWRITESTATIC")
            .SkipDiscovery = x.Contains("/NOPING")
            .PauseAtEnd = x.Contains("/PAUSE")
            .Force = x.Contains("/SILENT")
            .ResolveNames = x.Contains("/RESOLVEIP")
            ' WriteColorText, the progress lines and the pause at the end all depend on this.
            ' /SILENT therefore also mutes the file-action messages.
            .ShowOutput = Not .Force
        End With

    End Sub

    ''' <summary>
    ''' Prints the version, the data file path and the switch list. Setup calls it after SetPath, so
    ''' the path is already set.
    ''' </summary>
    Private Sub WriteHelp()

        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim indent As String = StrDup(20, " ")

        Console.ForegroundColor = ConsoleColor.Gray
        Console.WriteLine(String.Empty)
        Console.WriteLine("Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
        Console.WriteLine("Zeigt die Arp-Einträge dieses Rechners und des Netzwerks an")
        Console.WriteLine("und vergleicht sie mit den bekannten Geräten der Datendatei.")
        Console.WriteLine("Gefundene und fehlende Geräte werden farbig angezeigt.")
        Console.WriteLine(String.Empty)
        Console.WriteLine("Current directory: " & Environment.CurrentDirectory)
        Console.WriteLine("Data file:         " & pcap_file)
        Console.WriteLine(String.Empty)
        Console.Write("Usage: ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(name & " [options]")
        Console.ForegroundColor = ConsoleColor.Gray
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "Options (upper or lower case):")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/NOWRITEUNRESOLVED  hide the devices found in the network")
        Console.WriteLine(indent & "/NOWRITEFIXED       hide the known devices that were not found")
        Console.WriteLine(indent & "/NOWRITEDYNAMIC     hide dynamic entries")
        Console.WriteLine(indent & "/NOWRITESTATIC      hide static entries")
        Console.WriteLine(indent & "/NOPING             do not ping the known devices")
        Console.WriteLine(indent & "/RESOLVEIP          resolve the host names of known devices again")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/BACKUP             copy the data file to the backup file")
        Console.WriteLine(indent & "/RESTORE            copy the backup file to the data file")
        Console.WriteLine(indent & "/DELETEFILE         delete the data file")
        Console.WriteLine(indent & "/TEST               open the data file")
        Console.WriteLine(indent & "/DELETEARP          clear the screen first")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/SILENT             no tables, no questions")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/ADD xx:xx:xx:xx:xx:xx description")
        Console.WriteLine(indent & "                    adds a device to the data file")
        Console.WriteLine(indent & "                    or updates the description of a known device")
        Console.WriteLine(indent & "                    the description is optional for new devices")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/REM xx:xx:xx:xx:xx:xx   removes a device from the data file")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "/PAUSE              wait for Enter at the end")
        Console.WriteLine(indent & "/HELP               show this help")
        Console.WriteLine(indent & "Options can be combined, e.g. /BACKUP /PAUSE")
        Console.WriteLine(indent & "The data file is kept per user in the application data folder")
        Console.WriteLine(String.Empty)
        Console.WriteLine(indent & "Columns: IP, type, MAC address, host name, description, date")
        Console.WriteLine(indent & "Green:  devices found in the network")
        Console.WriteLine(indent & "Yellow: known devices that were not found")
        Console.WriteLine(String.Empty)
        Console.ForegroundColor = oldconsolecolor

    End Sub

    ''' <summary>
    ''' Adds one entry per IP-enabled adapter of this machine, starting at the current
    ''' ardataindex_network. It must run before ReadArpScan, which skips MACs already present and
    ''' then trims the array.
    ''' </summary>
    Private Sub ReadAdapters()

        ' Arp-Einträge über WMI
        Dim objects As New Management.ManagementClass(WMI_ADAPTERCONFIG)
        Dim item As Management.ManagementObject

        For Each item In objects.GetInstances()
            If item(WMI_IPENABLED) = True Then
                ' IPAddress is a string array, and its first element becomes the entry's IP.
                Dim ip As String = CType(item(WMI_IPADDRESS), String())(0)
                Dim mac As String = item(WMI_MACADDRESS).ToString.ToUpper
                ' localarp True makes CreateEntry use this computer's own host name.
                ardata_network(ardataindex_network) = CreateEntry(mac, ip, True)
                ardata_network(ardataindex_network).Kind = KIND_DYNAMIC
                ardataindex_network += 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs arp -a through cmd.exe, keeps the rows containing a dynamic or static type, and appends
    ''' each new MAC after the adapter entries. The Catch shows any error in a message box. The
    ''' array is trimmed in every case.
    ''' </summary>
    Private Sub ReadArpScan()

        ' liest die Arp-Einträge aus dem Netzwerk ein 
        Try

            ' The output is read before waiting, so arp never blocks on a full pipe.
            Dim ps As New Diagnostics.ProcessStartInfo("cmd.exe", "/C Arp -a") With {
                        .RedirectStandardOutput = True,
                        .UseShellExecute = False,
                        .WindowStyle = ProcessWindowStyle.Hidden,
                        .CreateNoWindow = True
                    }

            Dim output As New Text.StringBuilder
            Using proc As New Process
                proc.StartInfo = ps
                proc.Start()
                Dim reader As IO.StreamReader = proc.StandardOutput
                output.Append(reader.ReadToEnd)
                While proc.HasExited = False
                    Threading.Thread.Sleep(100)
                End While
            End Using

            ' After splitting on CR, every line but the first starts with LF. Both filters match
            ' anywhere in a line. Dynamic rows come before static ones.
            Dim temp As String() = output.ToString.Split(CChar(vbCr))
            ' Lines with neither word, such as the interface lines and column headings of arp -a,
            ' are dropped here.
            Dim temp_dynamic As String() = Filter(temp, DYNAMIC, True, CompareMethod.Text)
            Dim temp_static As String() = Filter(temp, [STATIC], True, CompareMethod.Text)
            Dim temp2 As String() = temp_dynamic.Concat(temp_static).ToArray

            ' Console ausgaben
            If arguments.ShowOutput = True Then
                Console.ForegroundColor = ConsoleColor.White
                Console.Write("Scan network ")
                Console.Write(StrDup(temp2.Count, vbTab))
                Console.SetCursorPosition(24, Console.CursorTop)
                Console.ForegroundColor = ConsoleColor.Green
            End If

            ' Auswertung
            For Each item As String In temp2

                Dim split As String() = item.Split(New String() {}, StringSplitOptions.RemoveEmptyEntries)
                Dim ip As String = split(0)
                Dim mac As String = split(1).ToUpper.Replace("-"c, ":"c)

                ' Mac schon vorhanden?
                If ItemExists(ardata_network, mac) = False Then

                    ' Only the first row for a MAC is kept. A MAC already added from an adapter,
                    ' or listed under another interface, is skipped.
                    ardata_network(ardataindex_network) = CreateEntry(mac, ip, False)

                    ' Compared case-insensitively under Option Compare Text. A static entry
                    ' without a saved description gets the result of GetAddressName.
                    If split(2) = [STATIC] Then
                        ardata_network(ardataindex_network).Kind = KIND_STATIC
                        If ardata_network(ardataindex_network).Comment = [NOTHING] Then
                            ardata_network(ardataindex_network).Comment = GetAddressName(ip)
                        End If
                    Else
                        ardata_network(ardataindex_network).Kind = KIND_DYNAMIC
                    End If

                    ardataindex_network += 1

                End If

                If arguments.ShowOutput = True Then
                    Console.Write(vbTab)
                End If

            Next

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' Array auf die gelesenen Einträge kürzen, also after an error
        ardataindex_network -= 1
        ' The counter becomes the last index before trimming. Example: 2 adapters and 5 new arp
        ' rows give 7, then 6, and an array of length 7. With nothing found it is -1, and the
        ' array is empty.
        ReDim Preserve ardata_network(ardataindex_network)

        If arguments.ShowOutput = True Then
            Console.SetCursorPosition(0, Console.CursorTop)
            Console.Write(StrDup(99, " "))
            Console.SetCursorPosition(0, Console.CursorTop)
            Console.ForegroundColor = oldconsolecolor
        End If

    End Sub

    ''' <summary>
    ''' Pairs each saved entry whose MAC starts with LINKED_PREFIX with another saved entry whose
    ''' MAC ends with the same tail, and shares the description between them. The copy on the
    ''' linked entry is marked with LINKED_MARK.
    ''' </summary>
    Private Sub ShareLinkedDescriptions()

        Dim found_linked As Boolean = False

        For Each k In ardata_file
            If k.Mac.StartsWith(LINKED_PREFIX) Then
                found_linked = True
                Exit For
            End If
        Next

        If found_linked = False Then
            For Each k In ardata_network
                If k.Mac.StartsWith(LINKED_PREFIX) Then
                    found_linked = True
                    Exit For
                End If
            Next
        End If


        ' Nothing changes unless some saved or network MAC starts with LINKED_PREFIX. Only saved
        ' entries are paired.
        If found_linked = True Then

            Dim changed As Boolean = False

            For i = 0 To ardata_file.Count - 1
                If ardata_file(i).Mac.StartsWith(LINKED_PREFIX) Then

                    ' Drops the 02: prefix and the next two octets: 02:11:22:33:44:55 gives the
                    ' key 33:44:55, its last three octets.
                    Dim key As String = ardata_file(i).Mac.Remove(0, 9)

                    For j = 0 To ardata_file.Count - 1

                        ' The partner is the first other saved entry whose MAC ends in the key. It
                        ' may itself start with LINKED_PREFIX.
                        If (i <> j) AndAlso (ardata_file(j).Mac.EndsWith(key) = True) Then

                            Dim t1 As String
                            Dim t2 As String

                            ' The partner's own description wins. LINKED_MARK is stripped from the
                            ' partner and appended to the linked entry's copy.
                            If ardata_file(j).Comment <> [NOTHING] Then

                                ' Example: the linked entry has no description, and the partner
                                ' AA:BB:CC:33:44:55 is described as Laptop. The partner keeps
                                ' Laptop, and the linked entry becomes Laptop (linked). changed
                                ' turns True, and the search ends.
                                t1 = ardata_file(i).Comment
                                t2 = ardata_file(j).Comment
                                ardata_file(j).Comment = ardata_file(j).Comment.Replace(LINKED_MARK, String.Empty).Trim
                                ardata_file(i).Comment = ardata_file(j).Comment.Trim & LINKED_MARK

                                If changed = False Then
                                    changed = (t1 <> ardata_file(i).Comment) OrElse (t2 <> ardata_file(j).Comment)
                                End If

                            End If

                            ' Stops at the first partner when something changed or the linked
                            ' entry has no description. Otherwise the linked entry's
                            ' description is copied back to the partner.
                            If changed = True OrElse ardata_file(i).Comment = [NOTHING] Then
                                Exit For
                            End If

                            ' Reached when nothing has changed yet and the linked entry has a
                            ' description, as when the partner has none. The linked text without
                            ' its mark then goes to the partner.
                            t1 = ardata_file(i).Comment
                            t2 = ardata_file(j).Comment
                            ardata_file(j).Comment = ardata_file(i).Comment.Replace(LINKED_MARK, String.Empty).Trim
                            ardata_file(i).Comment = ardata_file(j).Comment & LINKED_MARK
                            changed = (t1 <> ardata_file(i).Comment) OrElse (t2 <> ardata_file(j).Comment)
                            Exit For
                        End If

                    Next

                    ' Every linked entry ends with LINKED_MARK afterwards, even without a partner,
                    ' and adding it counts as a change.
                    If ardata_file(i).Comment.EndsWith(LINKED_MARK) = False Then
                        changed = True
                        ardata_file(i).Comment += LINKED_MARK
                    End If

                End If
            Next

            ' Beschreibungen in die Netzwerkeinträge übernehmen
            If changed = True Then

                ' CreateEntry copied descriptions into the network entries before this ran. The
                ' updated texts are therefore copied over again, by MAC, for the table.
                For i = 0 To ardata_network.Count - 1
                    For j = 0 To ardata_file.Count - 1
                        If ardata_network(i).Mac = ardata_file(j).Mac Then
                            ardata_network(i).Comment = ardata_file(j).Comment
                            Exit For
                        End If
                    Next
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Linear search of the array's Mac fields. A Nothing array gives False, and Option Compare
    ''' Text makes the match case-insensitive.
    ''' </summary>
    Private Function ItemExists(ByVal arr As HostEntry(), ByVal key As String) As Boolean

        Dim found As Boolean = False

        If arr IsNot Nothing Then
            For i = 0 To arr.Count - 1
                If key = arr(i).Mac Then
                    found = True
                    Exit For
                End If
            Next
        End If

        Return found

    End Function

    ''' <summary>
    ''' Builds an entry for a MAC seen in the network. A saved entry with the same MAC is marked
    ''' STATE_FOUND. That mark is how WriteConsoleFile and WriteArdata tell found entries from missing
    ''' ones. Host name, description and kind are taken over, though callers then overwrite Kind.
    ''' </summary>
    Private Function CreateEntry(ByVal mac As String, ByVal ip As String, ByVal localarp As Boolean) As HostEntry

        Dim found As Boolean = False
        Dim entry As HostEntry

        With entry
            ' The literal ELEM_STATE text marks a new network entry. WriteArdata saves it as the
            ' State of every network entry.
            .State = ELEM_STATE
            .Mac = mac
            .Ip = ip
            .IpValue = ConvertIPtoInt(ip)
            .HostName = [NOTHING]
            .Comment = [NOTHING]
            ' Day.month.year hours:minutes:seconds is 19 characters, exactly the width of the
            ' last-seen column.
            .LastSeen = Now.ToString("dd.MM.yyyy HH:mm:ss")
            .Kind = [NOTHING]
        End With

        ' Mac-Adresse schon vorhanden
        ' Info aus der xml-Datei einlesen und bekannte Daten übernehmen
        For i = 0 To ardataindex
            ' Only indexes 0 to ardataindex, the loaded devices, are searched. The first saved
            ' entry with this MAC is the one marked and copied from.
            If ardata_file(i).Mac = mac Then

                ardata_file(i).State = STATE_FOUND
                entry.HostName = ardata_file(i).HostName
                entry.Comment = ardata_file(i).Comment
                entry.Kind = ardata_file(i).Kind
                found = True

                Exit For
            End If
        Next

        ' Local adapters always take this computer's name from Dns.GetHostName.
        If localarp = True Then

            ' Eigener Rechnername
            entry.HostName = System.Net.Dns.GetHostName

        Else

            ' A known device keeps its saved host name unless ResolveNames is set. A MAC not in
            ' the saved list is always looked up.
            If found = True Then

                If arguments.ResolveNames = True Then
                    entry.HostName = GetHostName(ip)
                End If

            Else
                entry.HostName = GetHostName(ip)
            End If

        End If

        Return entry

    End Function

    ''' <summary>
    ''' Reverse lookup through Dns.GetHostEntry. A failed lookup gives an empty name, and so does a
    ''' result equal to the IP itself.
    ''' </summary>
    Private Function GetHostName(ByVal ip As String) As String

        Dim name As String = [NOTHING]

        ' Hostname ermitteln
        Try
            name = System.Net.Dns.GetHostEntry(ip).HostName
        Catch
        End Try
        If name = ip Then name = [NOTHING]

        Return name

    End Function

    Private Sub EndRun()

        If arguments.ShowOutput = True AndAlso arguments.PauseAtEnd = True Then
            ShowPauseInfo()
        End If

        Console.ForegroundColor = oldconsolecolor

    End Sub

#End Region

#Region "Console"

    ''' <summary>
    ''' found True is the green "Added" table, which has no last-seen column. False is the yellow
    ''' "Missing" table. /NOWRITEUNRESOLVED hides only the first and /NOWRITEFIXED only the second.
    ''' </summary>
    Private Sub WriteTableHead(ByVal found As Boolean)

        If arguments.HideSuccess = False OrElse found = False Then
            If arguments.HideFailure = False OrElse found = True Then

                ' One scratch entry is filled three times, for the title, the column heads and the
                ' divider. Each is printed through WriteConsole, so the heads line up with the
                ' rows.
                Dim arp_data As New HostEntry

                If found = True Then
                    Console.ForegroundColor = ConsoleColor.Green
                Else
                    Console.ForegroundColor = ConsoleColor.Yellow
                End If
                Console.WriteLine()

                ' Kopfzeile
                arp_data.Ip = IIf(found = True, "Added", "Missing")
                arp_data.Kind = " "
                arp_data.Mac = " "
                arp_data.HostName = " "
                arp_data.Comment = " "
                arp_data.LastSeen = " "

                ' Kopfzeile anzeigen
                WriteConsole(arp_data, True)
                Console.WriteLine()

                ' Spaltenköpfe
                arp_data.Ip = IIf(found = True, HEAD_IP, HEAD_LASTIP)
                arp_data.Kind = HEAD_TYPE
                arp_data.Mac = "Mac address"
                arp_data.HostName = "Host name"
                arp_data.Comment = DESCR
                arp_data.LastSeen = IIf(found = True, " ", "Last seen")

                ' Spaltenköpfe schreiben
                WriteConsole(arp_data, False)

                ' Trennzeile
                arp_data.Ip = divider
                ' CutFill cuts divider to each column's width, so the separator matches the row
                ' layout.
                arp_data.Kind = divider
                arp_data.Mac = divider
                arp_data.HostName = divider
                arp_data.Comment = divider
                arp_data.LastSeen = IIf(found = True, " ", divider)

                ' Trennzeile schreiben
                WriteConsole(arp_data, found)

                ' Reset
                Console.ForegroundColor = ConsoleColor.White

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sorts ardata_network in place by IpValue and prints every network entry the kind filters let
    ''' through. /NOWRITEUNRESOLVED suppresses all of them.
    ''' </summary>
    Private Sub WriteConsole()

        ' sortieren nach IP-Adresse
        Array.Sort(ardata_network, Function(x, y) x.IpValue.CompareTo(y.IpValue))

        ' Gefundene Einträge anzeigen
        If arguments.HideSuccess = False Then
            For Each k In ardata_network

                If arguments.HideDynamic = False OrElse k.Kind <> KIND_DYNAMIC Then
                    If arguments.HideStatic = False OrElse k.Kind <> KIND_STATIC Then
                        WriteConsole(k, True)
                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Lists only saved entries that CreateEntry did not mark as found.
    ''' </summary>
    Private Sub WriteConsoleFile()

        ' sortieren nach IP-Adresse
        Array.Sort(ardata_file, Function(x, y) x.IpValue.CompareTo(y.IpValue))

        ' /NOWRITEFIXED suppresses the whole missing list, including the No entries line.
        If arguments.HideFailure = False Then

            Dim anymissing As Boolean = False

            For Each k In ardata_file

                ' nur Einträge, die im Netzwerk nicht gefunden wurden
                If k.State <> STATE_FOUND Then

                    ' Set for every entry not found, even one hidden by the kind filters. No
                    ' entries therefore appears only when every saved device was found or the list
                    ' is empty.
                    anymissing = True

                    If arguments.HideDynamic = False OrElse k.Kind <> KIND_DYNAMIC Then
                        If arguments.HideStatic = False OrElse k.Kind <> KIND_STATIC Then
                            anymissing = True
                            WriteConsole(k, False)
                        End If
                    End If

                End If
            Next

            If anymissing = False Then
                ' Printed without the last-seen column, like the title line of the table head.
                WriteConsole(New HostEntry With {.Ip = "No entries", .Mac = " ", .HostName = " ", .Comment = " "}, True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Column widths are 15, 7, 17, 15, 64 and 19. Rows with nolastseen True leave out the
    ''' last-seen column.
    ''' </summary>
    Private Sub WriteConsole(ByVal k As HostEntry, ByVal nolastseen As Boolean)

        ' Each field is cut or padded to its width and followed by one space, except the last
        ' column.
        Dim ip As String = CutFill(k.Ip, 15) & " "
        Dim kind As String = CutFill(k.Kind, 7) & " "
        Dim mac As String = CutFill(k.Mac, 17) & " "
        Dim hostname As String = CutFill(k.HostName, 15) & " "
        Dim comment As String = CutFill(k.Comment, 64) & " "
        Dim lastseen As String = CutFill(k.LastSeen, 19)

        If nolastseen = True Then
            Console.WriteLine(ip & kind & mac & hostname & comment)
        Else
            Console.WriteLine(ip & kind & mac & hostname & comment & lastseen)
        End If

    End Sub

    ''' <summary>
    ''' Returns exactly length characters: the value is padded with length spaces and cut at length.
    ''' Example: abc with 5 gives abc plus two spaces. An empty or Nothing value becomes all spaces.
    ''' </summary>
    Private Function CutFill(ByVal value As String, ByVal length As Integer) As String

        ' Cut oder Auffuellen
        If value Is Nothing OrElse value.Length = 0 Then value = " "
        Return (value & StrDup(length, " ")).Remove(length)

    End Function

    ''' <summary>
    ''' Waits for Enter. The echo of any other key is erased by BackSpace.
    ''' </summary>
    Private Sub ShowPauseInfo()

        Console.ForegroundColor = System.ConsoleColor.Cyan
        Console.WriteLine("Drücken Sie die Eingabetaste, um das Programm zu beenden!")
        Console.ForegroundColor = System.ConsoleColor.Gray
        While Console.ReadKey.Key <> ConsoleKey.Enter
            BackSpace()
        End While

    End Sub

#End Region

#Region "Subs"

    ''' <summary>
    ''' Y returns True and N returns False. Enter is ignored, the echo of any other key is erased,
    ''' and keys are read until Y or N.
    ''' </summary>
    Private Function AskYesNo(ByVal name As String) As Boolean

        Dim validatenext As Boolean = False

        Console.ForegroundColor = System.ConsoleColor.White
        Console.WriteLine(name & "Y/N?")

        Dim k As ConsoleKeyInfo = Console.ReadKey()
        Do While True
            Select Case k.Key
                Case ConsoleKey.N
                    BackSpace()
                    validatenext = False
                    Exit Do
                Case ConsoleKey.Enter
                Case ConsoleKey.Y
                    BackSpace()
                    validatenext = True
                    Exit Do
                Case Else
                    BackSpace()
            End Select
            k = Console.ReadKey()
        Loop

        Console.ForegroundColor = System.ConsoleColor.Gray
        Return validatenext

    End Function

    ''' <summary>
    ''' Prints only without /SILENT. writefirst and writelast add a blank line before and after, and
    ''' the original color is restored.
    ''' </summary>
    Private Sub WriteColorText(ByVal name As String, ByVal textcolor As ConsoleColor, ByVal writefirst As Boolean, ByVal writelast As Boolean)

        If arguments.ShowOutput = True Then
            Console.ForegroundColor = textcolor
            If writefirst = True Then Console.WriteLine(" ")
            Console.WriteLine(name)
            If writelast = True Then Console.WriteLine(" ")
            Console.ForegroundColor = oldconsolecolor
        End If

    End Sub

    Private Sub BackSpace()

        ' At column 0 nothing was echoed, e.g. for an arrow key or Backspace.
        If Console.CursorLeft = 0 Then Exit Sub
        ' Writing the space moves the cursor right again, so it is stepped back a second time to
        ' leave it where the erased character was.
        Console.SetCursorPosition(Console.CursorLeft - 1, Console.CursorTop)
        Console.Write(" ")
        Console.SetCursorPosition(Console.CursorLeft - 1, Console.CursorTop)

    End Sub

#End Region

End Module
