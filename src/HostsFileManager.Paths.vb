' Builds the per-user data folder under the application data path, named after the running
' assembly, and creates it when absent. It then sets the data and backup file paths and copies a
' starting data file from the program's base directory when none exists yet. A failed copy is
' printed, and the run goes on.
Partial Module HostsFileManager

#Region "Files"

    Private Sub SetPath()

        ' Pfade und Dateinamen definieren
        appname = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        ' Kontrolle, Ordner existiert?
        Dim folder As String = appdata & "\" & appname
        If System.IO.Directory.Exists(folder) = False Then
            System.IO.Directory.CreateDirectory(folder)
        End If

        pcap_file = folder & "\Pcap_New_Komplett.xml"
        pcap_file_bac = folder & "\Pcap_New_Backup.xml"

        Try

            ' Datei Pcap_New_Komplett.xml kopiert?
            If IO.File.Exists(pcap_file) = False Then
                IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory() & "\Pcap_New_Komplett.xml", pcap_file)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

End Module
