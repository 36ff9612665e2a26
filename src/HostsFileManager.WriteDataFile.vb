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
        Dim writer As New XmlTextWriter(pcap_file, Encoding.UTF8)

        ' XML Dokument erzeugen
        writer.WriteStartDocument(True)
        writer.Formatting = Formatting.Indented
        writer.Indentation = 2
        writer.WriteStartElement(ELEM_ROOT)

        If ardata_network IsNot Nothing Then

            ' Netzwerkkomponenten immer rein
            For i = 0 To ardata_network.Count - 1
                WriteArdata(ardata_network(i), writer)
            Next

        End If

        ' bekannte, nicht gefundene Elemente
        For i = 0 To ardata_file.Count - 1
            ' STATE_FOUND entries were already written as network entries. When ardata_network is
            ' Nothing, every saved entry without that mark is written.
            If ardata_file(i).State <> STATE_FOUND AndAlso ItemExists(ardata_network, ardata_file(i).Mac) = False Then
                WriteArdata(ardata_file(i), writer)
            End If
        Next

        ' XML Dokument vollständig
        writer.WriteEndElement()
        writer.WriteEndDocument()
        writer.Close()

    End Sub

    ''' <summary>
    ''' ReadArdata selects child nodes by name, so the element order here does not matter for
    ''' reading.
    ''' </summary>
    Private Sub WriteArdata(ByVal k As HostEntry, ByVal writer As XmlTextWriter)

        writer.WriteStartElement(ELEM_DEVICE)

        writer.WriteStartElement(ELEM_STATE)
        writer.WriteString(k.State)
        writer.WriteEndElement()

        writer.WriteStartElement(ELEM_TYPE)
        writer.WriteString(k.Kind)
        writer.WriteEndElement()

        writer.WriteStartElement(IP)
        writer.WriteString(k.Ip)
        writer.WriteEndElement()

        writer.WriteStartElement(MAC)
        writer.WriteString(k.Mac)
        writer.WriteEndElement()

        writer.WriteStartElement(NAME)
        writer.WriteString(k.HostName)
        writer.WriteEndElement()

        writer.WriteStartElement(DESCR)
        writer.WriteString(k.Comment)
        writer.WriteEndElement()

        writer.WriteStartElement(ELEM_LASTSEEN)
        writer.WriteString(k.LastSeen)
        writer.WriteEndElement()

        writer.WriteEndElement()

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
