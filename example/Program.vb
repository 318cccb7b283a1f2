''' <summary>
''' Runs each job of the library from the command line and prints one line an entry.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        ' Indexes past the end of args give Nothing, so each missing optional argument arrives as
        ' Nothing. With no arguments at all, no Case matches, so usage is printed and 1 is
        ' returned.
        Dim arg = Function(i As Integer) If(args.Length > i, args(i), Nothing)
        Try
            Select Case arg(0)
                Case "domains"
                    For Each domain In New NetworkServers().GetDomains()
                        Console.WriteLine(domain)
                    Next
                Case "servers"
                    ' A missing TYPE means All. Enum.Parse ignores case here, so "workstation" is
                    ' accepted; an unknown name throws, and the last Catch prints it and returns
                    ' 1.
                    Dim type = If(arg(1) Is Nothing, NetworkServers.NetworkServer.ServerType.All,
                                  [Enum].Parse(Of NetworkServers.NetworkServer.ServerType)(arg(1), True))
                    For Each s In New NetworkServers().GetServers(type, arg(2))
                        Console.WriteLine($"{s.Name}{vbTab}{s.Platform}{vbTab}{s.VersionMajor}.{s.VersionMinor}{vbTab}{s.Type}{vbTab}{s.Comment}")
                    Next
                Case "shares"
                    ' Unlike servers, shares takes the computer first and the type second, so the
                    ' type comes from arg(2).
                    Dim type = If(arg(2) Is Nothing, NetworkShares.NetworkShare.NetworkShareType.All,
                                  [Enum].Parse(Of NetworkShares.NetworkShare.NetworkShareType)(arg(2), True))
                    For Each s In New NetworkShares().GetShares(arg(1), type)
                        ' Connections print as current over maximum, such as "2/10".
                        Console.WriteLine($"{s.NetName}{vbTab}{s.Type}{vbTab}{s.Path}{vbTab}{s.Remark}{vbTab}{s.Permissions}{vbTab}{s.CurrentConnections}/{s.MaxConcurrentConnections}")
                    Next
                Case "addshare"
                    Call New NetworkShares.NetworkShare(arg(1), arg(2), arg(3)).Create(Nothing)
                Case "delshare"
                    ' Deleting needs only the share name, so the path is passed empty.
                    Call New NetworkShares.NetworkShare(arg(1), "").Delete(Nothing)
                Case "sessions"
                    For Each s In New NetworkSessions().GetSessions(arg(1))
                        Console.WriteLine($"{s.Computer}{vbTab}{s.Username}{vbTab}{s.Files}{vbTab}{s.Time}{vbTab}{s.IdleTime}{vbTab}{s.UserFlags}{vbTab}{s.ClientType}{vbTab}{s.Transport}")
                    Next
                Case "endsession"
                    ' First takes the first local session whose user name equals USER, ignoring
                    ' case. If none matches, it throws, and the last Catch reports it.
                    Call New NetworkSessions().GetSessions(Nothing).First(Function(s) String.Equals(s.Username, arg(1), StringComparison.OrdinalIgnoreCase)).Close()
                Case "files"
                    For Each f In New NetworkFiles().GetFiles()
                        Console.WriteLine($"{f.Id}{vbTab}{f.Permissions}{vbTab}{f.Locks}{vbTab}{f.PathName}{vbTab}{f.Username}")
                    Next
                Case "closefile"
                    ' An ID that is not open makes First throw, and so does non-numeric text
                    ' reaching CInt; both end in the last Catch.
                    Call New NetworkFiles().GetFiles().First(Function(f) f.Id = CInt(arg(1))).Close()
                Case Else
                    Console.WriteLine("usage: domains | servers [TYPE] [DOMAIN] | shares [COMPUTER] [TYPE] | addshare NAME PATH [REMARK]" &
                                      " | delshare NAME | sessions [COMPUTER] | endsession USER | files | closefile ID")
                    Return 1
            End Select
        Catch ex As Win32Exception
            ' Windows failures keep their native code, such as 53 for an unreachable computer in
            ' the tests, so it is printed after the message.
            Console.WriteLine($"{ex.Message} ({ex.NativeErrorCode})")
            Return 1
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
