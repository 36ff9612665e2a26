Partial Module HostsFileManager

    ''' <summary>
    ''' Built from VENDORCOMPANY on the first call to GetCompany and reused afterwards.
    ''' </summary>
    Private vendor_codes() As String

    ''' <summary>
    ''' A name ending in UNICAST gives VENDORPREFIX plus the name without its last 4 characters.
    ''' Otherwise the first list line starting with the name is used, after VENDORUNKNOWN. No match
    ''' gives [NOTHING].
    ''' </summary>
    Private Function GetCompany(ByVal name As String) As String

        ' Herstellerliste einmalig aufbereiten
        If vendor_codes Is Nothing Then

            ' Splits on CR only. The Trim below removes the leftover LF.
            vendor_codes = VENDORCOMPANY.Split(New Char() {vbCr})

            For i = 0 To vendor_codes.Count - 1
                vendor_codes(i) = vendor_codes(i).Trim
            Next

        End If

        ' Firma suchen
        Dim company As String = [NOTHING]

        If name.EndsWith(UNICAST) = True Then
            company = VENDORPREFIX & name.Remove(name.Length - 4)
        Else
            For Each VendorCode As String In vendor_codes
                If VendorCode.StartsWith(name) = True Then
                    company = VENDORUNKNOWN & VendorCode.Replace(name, " ").TrimStart()
                    Exit For
                End If
            Next
        End If

        Return company

    End Function

    ''' <summary>
    ''' Appends EMPTYSik once to every entry whose IP starts with CONNECTEDSik. The EndsWith check
    ''' keeps saved descriptions from collecting the mark again on every run.
    ''' </summary>
    Private Sub EmptyOrder()

        ' Kennzeichen an die Beschreibung anhängen
        If ardata_file IsNot Nothing Then

            For i = 0 To ardata_file.Count - 1
                If ardata_file(i).Ip.StartsWith(CONNECTEDSik) Then
                    If ardata_file(i).Comment.EndsWith(EMPTYSik) = False Then
                        ardata_file(i).Comment += EMPTYSik
                    End If
                End If
            Next

        End If

        If ardata_network IsNot Nothing Then

            For i = 0 To ardata_network.Count - 1
                If ardata_network(i).Ip.StartsWith(CONNECTEDSik) Then
                    If ardata_network(i).Comment.EndsWith(EMPTYSik) = False Then
                        ardata_network(i).Comment += EMPTYSik
                    End If
                End If
            Next

        End If

    End Sub

End Module
