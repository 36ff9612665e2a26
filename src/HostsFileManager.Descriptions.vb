Partial Module HostsFileManager

    ''' <summary>
    ''' Built from MULTICAST_LIST on the first call to GetAddressName and reused afterwards.
    ''' </summary>
    Private multicast_lines() As String

    ''' <summary>
    ''' A name ending in BROADCAST_SUFFIX gives BROADCAST_PREFIX plus the name without
    ''' BROADCAST_SUFFIX. Otherwise the first list line starting with the name is used, after
    ''' MULTICAST_PREFIX. No match gives [NOTHING].
    ''' </summary>
    Private Function GetAddressName(ByVal name As String) As String

        ' Herstellerliste einmalig aufbereiten
        If multicast_lines Is Nothing Then

            ' Splits on CR only. The Trim below removes the leftover LF.
            multicast_lines = MULTICAST_LIST.Split(New Char() {vbCr})

            For i = 0 To multicast_lines.Count - 1
                multicast_lines(i) = multicast_lines(i).Trim
            Next

        End If

        ' Firma suchen
        Dim addressname As String = [NOTHING]

        If name.EndsWith(BROADCAST_SUFFIX) = True Then
            addressname = BROADCAST_PREFIX & name.Remove(name.Length - BROADCAST_SUFFIX.Length)
        Else
            For Each line As String In multicast_lines
                If line.StartsWith(name) = True Then
                    addressname = MULTICAST_PREFIX & line.Replace(name, " ").TrimStart()
                    Exit For
                End If
            Next
        End If

        Return addressname

    End Function

    ''' <summary>
    ''' Appends APIPA_MARK once to every entry whose IP starts with APIPA_PREFIX. The EndsWith check
    ''' keeps saved descriptions from collecting the mark again on every run.
    ''' </summary>
    Private Sub MarkApipa()

        ' Kennzeichen an die Beschreibung anhängen
        If ardata_file IsNot Nothing Then

            For i = 0 To ardata_file.Count - 1
                If ardata_file(i).Ip.StartsWith(APIPA_PREFIX) Then
                    If ardata_file(i).Comment.EndsWith(APIPA_MARK) = False Then
                        ardata_file(i).Comment += APIPA_MARK
                    End If
                End If
            Next

        End If

        If ardata_network IsNot Nothing Then

            For i = 0 To ardata_network.Count - 1
                If ardata_network(i).Ip.StartsWith(APIPA_PREFIX) Then
                    If ardata_network(i).Comment.EndsWith(APIPA_MARK) = False Then
                        ardata_network(i).Comment += APIPA_MARK
                    End If
                End If
            Next

        End If

    End Sub

End Module
