''' <summary>
''' Runs each job of the library against the netapi32 stand-in. The tests share its state
''' folder, so they stay in this one class (one xunit collection) and each writes the state
''' lines it needs.
''' </summary>
Public Class NetworkToolsTests

    ''' <summary>
    ''' When the variable is unset, the relative folder name resolves against the working directory.
    ''' </summary>
    Private Shared ReadOnly StateFolder As String = If(Environment.GetEnvironmentVariable("NETAPI32_STATE"), "netapi32-state")

    ''' <summary>Writes one state file; fields are given separated by ";".</summary>
    Private Shared Sub State(file As String, ParamArray lines As String())
        Directory.CreateDirectory(StateFolder)
        ' Each ";" becomes a tab, so state fields are tab-separated and can never hold a literal
        ' ";". WriteAllLines replaces the whole file, so each call wipes what earlier tests left
        ' there.
        System.IO.File.WriteAllLines(Path.Combine(StateFolder, file), lines.Select(Function(l) l.Replace(";", vbTab)))
    End Sub

    Private Shared Sub Servers()
        ' The fields are domain, name, platform, major, minor, type bits and comment. BETA's
        ' 0x1008 reads back as DomainPrimaryController Or WindowsNt, and GAMMA's plain 8 still
        ' passes the DomainPrimaryController filter.
        State("servers", "CORP;ALPHA;500;10;0;0x3;first",
                         "CORP;BETA;500;6;1;0x1008;second",
                         "LAB;GAMMA;600;1;0;8;third",
                         "corp;DELTA;500;10;0;0x9;fourth")
    End Sub

    <Fact>
    Public Sub GetDomainsListsEachDomainOnce()
        Servers()
        ' "corp" folds into "CORP", so domains are told apart ignoring case, and the spelling seen
        ' first is the one expected.
        Assert.Equal({"CORP", "LAB"}, New NetworkServers().GetDomains())
    End Sub

    <Fact>
    Public Sub GetServersSelectsByTypeBitsAndDomain()
        Servers()
        ' GAMMA also carries bit 8 but is not returned, so a Nothing domain here yields only the
        ' CORP servers, not every domain. ALPHA's 0x3 lacks bit 8.
        Dim found = New NetworkServers().GetServers(NetworkServers.NetworkServer.ServerType.DomainPrimaryController, Nothing)
        Assert.Equal({"BETA", "DELTA"}, found.Select(Function(s) s.Name))
        Dim beta = found(0)
        Assert.Equal(NetworkServers.NetworkServer.ServerPlatform.NT, beta.Platform)
        Assert.Equal({6, 1}, {beta.VersionMajor, beta.VersionMinor})
        Assert.Equal(NetworkServers.NetworkServer.ServerType.DomainPrimaryController Or NetworkServers.NetworkServer.ServerType.WindowsNt, beta.Type)
        Assert.Equal("second", beta.Comment)

        ' "lab" finds LAB, so the domain argument also ignores case.
        Dim lab = New NetworkServers().GetServers(NetworkServers.NetworkServer.ServerType.DomainPrimaryController, "lab")
        Assert.Equal("GAMMA", Assert.Single(lab).Name)
        Assert.Equal(NetworkServers.NetworkServer.ServerPlatform.OSF, lab(0).Platform)
        ' GAMMA's only bit is 8, so a Workstation filter finds nothing in LAB.
        Assert.Empty(New NetworkServers().GetServers(NetworkServers.NetworkServer.ServerType.Workstation, "LAB"))
    End Sub

    <Fact>
    Public Sub GetSharesListsAllOrOneTypeOfAComputer()
        ' The fields are name, type, remark, permissions, maximum, current connections and path,
        ' and the trailing ";" adds an empty last field. C$'s type 2147483648 does not fit a
        ' signed 32-bit integer.
        State("shares", "C$;2147483648;Default share;0;-1;0;/;",
                        "data;0;Data;1;10;2;/srv/data;",
                        "printer;1;Printer;0;-1;0;;")
        Dim shares As New NetworkShares()
        Assert.Equal({"C$", "data", "printer"}, shares.GetShares(Nothing, NetworkShares.NetworkShare.NetworkShareType.All).Select(Function(s) s.NetName))
        ' An empty computer name reads the same shares as Nothing, and C$'s 2147483648 comes back
        ' as Windows.
        Assert.Equal(NetworkShares.NetworkShare.NetworkShareType.Windows, shares.GetShares("", NetworkShares.NetworkShare.NetworkShareType.All)(0).Type)

        ' Only "data" has type 0. C$, whose low bits are also zero, is still not counted as
        ' DiskDrive.
        Dim data = Assert.Single(shares.GetShares("localhost", NetworkShares.NetworkShare.NetworkShareType.DiskDrive))
        Assert.Equal({"data", "Data", "/srv/data"}, {data.NetName, data.Remark, data.Path})
        Assert.Equal(NetworkShares.NetworkShare.NetworkShareAccess.Read, data.Permissions)
        Assert.Equal({10, 2}, {data.MaxConcurrentConnections, data.CurrentConnections})

        ' An unknown computer yields an empty list here, while Create and Delete on the same name
        ' throw native code 53.
        Assert.Empty(shares.GetShares("nowhere", NetworkShares.NetworkShare.NetworkShareType.All))
    End Sub

    <Fact>
    Public Sub CreateAddsAShareAndReportsDuplicatesAndMissingFolders()
        ' Resetting to one share puts the two shares created below at indexes 1 and 2.
        State("shares", "data;0;Data;1;10;2;/srv/data;")
        ' A real folder is needed because creating a share on a missing folder fails, as checked
        ' further down.
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Call New NetworkShares.NetworkShare("docs", folder, "Documents").Create(Nothing)
        ' In this longer constructor, the path is the fifth argument rather than the second.
        Call New NetworkShares.NetworkShare("team", "Team", NetworkShares.NetworkShare.NetworkShareAccess.Read, 5, folder, Nothing).Create(Nothing)

        Dim created = New NetworkShares().GetShares(Nothing, NetworkShares.NetworkShare.NetworkShareType.All)
        ' Skip(1) passes over "data". "docs", made without a limit, reads back -1, and "team"
        ' reads back 5.
        Assert.Equal({-1, 5}, created.Skip(1).Select(Function(s) s.MaxConcurrentConnections))
        Dim docs = created(1)
        Assert.Equal({"docs", folder, "Documents"}, {docs.NetName, docs.Path, docs.Remark})
        Assert.Equal(NetworkShares.NetworkShare.NetworkShareType.DiskDrive, docs.Type)

        ' "DOCS" collides with "docs", so share names are compared ignoring case. Assert.Throws
        ' wants exactly Exception here, not a Win32Exception.
        Dim duplicate = Assert.Throws(Of Exception)(Sub() Call New NetworkShares.NetworkShare("DOCS", folder).Create(Nothing))
        Assert.Equal("The share name is already in use on this server.", duplicate.Message)
        Dim missing = Assert.Throws(Of Exception)(Sub() Call New NetworkShares.NetworkShare("gone", Path.Combine(folder, "none")).Create(Nothing))
        Assert.Equal("The device or directory does not exist.", missing.Message)
        Assert.Equal(53, Assert.Throws(Of Win32Exception)(Sub() Call New NetworkShares.NetworkShare("away", folder).Create("nowhere")).NativeErrorCode)
        ' Deleting without recursion needs the folder to be empty.
        Directory.Delete(folder)
    End Sub

    <Fact>
    Public Sub DeleteRemovesAShareAndReportsAnUnknownName()
        State("shares", "data;0;Data;1;10;2;/srv/data;", "logs;0;Logs;1;10;0;/srv/logs;")
        Call New NetworkShares.NetworkShare("data", "").Delete(Nothing)
        Assert.Equal({"logs"}, New NetworkShares().GetShares(Nothing, NetworkShares.NetworkShare.NetworkShareType.All).Select(Function(s) s.NetName))

        ' Deleting a name that is already gone gives a plain Exception with this text.
        Dim unknown = Assert.Throws(Of Exception)(Sub() Call New NetworkShares.NetworkShare("data", "").Delete(Nothing))
        Assert.Equal("The share name does not exist.", unknown.Message)
        ' "logs" exists locally, yet targeting "nowhere" still fails with native code 53.
        Assert.Equal(53, Assert.Throws(Of Win32Exception)(Sub() Call New NetworkShares.NetworkShare("logs", "").Delete("nowhere")).NativeErrorCode)
    End Sub

    Private Shared Sub SessionsAndFiles()
        ' The fields are computer, user, time, idle time, flags, client type and transport. Bob's
        ' flags 1 reads back as Guest.
        State("sessions", "\\PC1;alice;120;30;2;Windows 10;\Device\NetBT_Tcpip",
                          "\\PC2;bob;60;5;1;Linux;\Device\NetbiosSmb")
        ' The fields are id, permissions, locks, path and user. Alice owns files 1 and 2, one
        ' spelled "ALICE", and bob owns file 3.
        State("files", "1;3;0;/srv/a.txt;alice", "2;1;1;/srv/b.txt;ALICE", "3;1;0;/srv/c.txt;bob")
    End Sub

    <Fact>
    Public Sub GetSessionsReadsEachSessionAndCountsItsFiles()
        SessionsAndFiles()
        Dim sessions = New NetworkSessions().GetSessions(Nothing)
        Assert.Equal({"alice", "bob"}, sessions.Select(Function(s) s.Username))
        Dim bob = sessions(1)
        Assert.Equal({"\\PC2", "Linux", "\Device\NetbiosSmb"}, {bob.Computer, bob.ClientType, bob.Transport})
        Assert.Equal({60, 5}, {bob.Time, bob.IdleTime})
        Assert.Equal(NetworkSessions.NetworkSession.SessionUserFlags.Guest, bob.UserFlags)
        ' No session line carries a file count. Alice's 2 comes from files 1 and 2, so file owners
        ' match user names ignoring case.
        Assert.Equal({2, 1}, sessions.Select(Function(s) s.Files))
    End Sub

    <Fact>
    Public Sub SessionCloseEndsTheUsersSessionsAndFiles()
        SessionsAndFiles()
        Dim alice = New NetworkSessions().GetSessions(Nothing)(0)
        alice.Close()
        Assert.Equal({"bob"}, New NetworkSessions().GetSessions(Nothing).Select(Function(s) s.Username))
        ' Closing alice's session also drops both her files, leaving only id 3.
        Assert.Equal({3}, New NetworkFiles().GetFiles().Select(Function(f) f.Id))

        ' The closed object stays usable, and a second Close reports native code 2312.
        Dim again = Assert.Throws(Of Win32Exception)(Sub() alice.Close())
        Assert.Equal(2312, again.NativeErrorCode)
    End Sub

    <Fact>
    Public Sub GetFilesReadsEveryOpenFile()
        SessionsAndFiles()
        Dim files = New NetworkFiles().GetFiles()
        Assert.Equal({1, 2, 3}, files.Select(Function(f) f.Id))
        Dim second = files(1)
        Assert.Equal(NetworkFiles.NetworkFile.NetworkFilePermissions.Read, second.Permissions)
        Assert.Equal(1, second.Locks)
        Assert.Equal({"/srv/b.txt", "ALICE"}, {second.PathName, second.Username})
    End Sub

    <Fact>
    Public Sub FileCloseClosesTheFileAndReportsAnIdNoLongerOpen()
        SessionsAndFiles()
        Dim first = New NetworkFiles().GetFiles()(0)
        first.Close()
        ' Only file 1 goes; files 2 and 3 stay in their original order.
        Assert.Equal({2, 3}, New NetworkFiles().GetFiles().Select(Function(f) f.Id))

        Dim again = Assert.Throws(Of Win32Exception)(Sub() first.Close())
        ' Closing the same file again reports native code 2314.
        Assert.Equal(2314, again.NativeErrorCode)
    End Sub

End Class
