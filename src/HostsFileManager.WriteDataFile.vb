Option Compare Text

Imports System.Xml
Imports System.Text

Partial Module HostsFileManager

    ''' <summary>
    ''' Rewrites the data file completely: all network entries first, then saved entries not found
    ''' in this run.
    ''' </summary>
    Private Sub WriteArdata()

        ' Opening the writer truncates the file at once.
        Dim settings As New XmlTextWriter(pcap_file, Encoding.UTF8)

        ' XML Dokument erzeugen
        settings.WriteStartDocument(True)
        settings.Formatting = Formatting.Indented
        settings.Indentation = 2
        settings.WriteStartElement(ELEM_ROOT)

        If ardata_network IsNot Nothing Then

            ' Netzwerkkomponenten immer rein
            For i = 0 To ardata_network.Count - 1
                WriteArdata(ardata_network(i), settings)
            Next

        End If

        ' bekannte, nicht gefundene Elemente
        For i = 0 To ardata_file.Count - 1
            ' STATE_FOUND entries were already written as network entries. When ardata_network is
            ' Nothing, every saved entry without that mark is written.
            If ardata_file(i).State <> STATE_FOUND AndAlso ItemExists(ardata_network, ardata_file(i).Mac) = False Then
                WriteArdata(ardata_file(i), settings)
            End If
        Next

        ' XML Dokument vollständig
        settings.WriteEndElement()
        settings.WriteEndDocument()
        settings.Close()

    End Sub

    ''' <summary>
    ''' ReadArdata selects child nodes by name, so the element order here does not matter for
    ''' reading.
    ''' </summary>
    Private Sub WriteArdata(ByVal k As HostEntry, ByVal settings As XmlTextWriter)

        settings.WriteStartElement(ELEM_DEVICE)

        settings.WriteStartElement(ELEM_STATE)
        settings.WriteString(k.State)
        settings.WriteEndElement()

        settings.WriteStartElement(ELEM_TYPE)
        settings.WriteString(k.Kind)
        settings.WriteEndElement()

        settings.WriteStartElement(IP)
        settings.WriteString(k.Ip)
        settings.WriteEndElement()

        settings.WriteStartElement(MAC)
        settings.WriteString(k.Mac)
        settings.WriteEndElement()

        settings.WriteStartElement(NAME)
        settings.WriteString(k.HostName)
        settings.WriteEndElement()

        settings.WriteStartElement(DESCR)
        settings.WriteString(k.Comment)
        settings.WriteEndElement()

        settings.WriteStartElement(ELEM_LASTSEEN)
        settings.WriteString(k.LastSeen)
        settings.WriteEndElement()

        settings.WriteEndElement()

    End Sub

    ' @param IPstr, IP4 Adresse xxx.xxx.xxx.xxx 
    Private Function ConvertIPtoInt(ByVal IPstr As String) As Long

        ' Any error skips the assignment and returns 0, e.g. for a missing part or a non-numeric
        ' part.
        On Error Resume Next

        ' String auteilen mit Punktpositionen
        Dim myIP_Arr() As String = Split(IPstr, ".")

        ConvertIPtoInt = CLng(myIP_Arr(0)) * 16777216 + CLng(myIP_Arr(1)) * 65536 + CLng(myIP_Arr(2)) * 256 + CLng(myIP_Arr(3))

    End Function

End Module
