Imports System.Xml

Partial Module HostsFileManager

    ''' <summary>
    ''' Each node fills the next slot, and the count then becomes the last index. Example: 3 nodes
    ''' give 3, then 2, for an array of length 3. No nodes, or no file, give -1 and an empty
    ''' array. A node missing a child throws, and Setup's Catch ends the run.
    ''' </summary>
    Private Sub ReadArdata()

        ' Datei Pcap_New_Komplett.xml lesen 
        If IO.File.Exists(pcap_file) = True Then

            Dim xmldoc As New XmlDocument
            ' Without a resolver, no external DTDs or entities are fetched while loading.
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(pcap_file)

            ' Knoten auswählen 
            Dim elemlist As XmlNodeList = xmldoc.DocumentElement.SelectNodes(ELEM_DEVICE)

            For Each k As XmlNode In elemlist
                With ardata_file(ardataindex)
                    .State = k.SelectSingleNode(ELEM_STATE).InnerText
                    .Ip = k.SelectSingleNode(IP).InnerText
                    .IpValue = ConvertIPtoInt(.Ip)
                    .Mac = k.SelectSingleNode(MAC).InnerText
                    .HostName = k.SelectSingleNode(NAME).InnerText
                    .Comment = k.SelectSingleNode(DESCR).InnerText
                    .LastSeen = k.SelectSingleNode(ELEM_LASTSEEN).InnerText
                    .Kind = k.SelectSingleNode(ELEM_TYPE).InnerText
                End With
                ardataindex += 1
            Next

            ardataindex -= 1

        Else
            ' keine Datei vorhanden 
            arguments.ResolveNames = True
            ardataindex = -1
        End If

        ' Array auf die gelesenen Einträge kürzen
        ReDim Preserve ardata_file(ardataindex)

    End Sub

End Module
