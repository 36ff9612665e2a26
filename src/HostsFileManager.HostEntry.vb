Partial Module HostsFileManager

    ''' <summary>
    ''' One device row. State holds the ELEM_STATE or STATE_FOUND marker. IpValue is only a sort
    ''' key and is not saved.
    ''' </summary>
    Friend Structure HostEntry
        Friend State As String
        Friend Ip As String
        Friend IpValue As Long
        Friend Mac As String
        Friend HostName As String
        Friend Comment As String
        Friend LastSeen As String
        Friend Kind As String
    End Structure

End Module
