Imports System.Runtime.InteropServices
''' <summary>
'''  Retrieve a list of the network systems. Similar to Net Server List /domain:[DOMAIN]
''' </summary>
''' <remarks></remarks>
Public Class NetworkServers


#Region "API stuff"

    ' Enumeration for the first parameter in the NetServerEnum proc as listed at MSDN. 
    Private Enum PLATFORM_ID
        PLATFORM_ID_DOS = 300
        PLATFORM_ID_OS2 = 400
        PLATFORM_ID_NT = 500
        PLATFORM_ID_OSF = 600
        PLATFORM_ID_VMS = 700
    End Enum


    ' Structure for the return data ByRef from the NetServerEnum proc as listed at MSDN. 
    ''' <summary>
    ''' Sequential layout with fields in the native SERVER_INFO_101 order; PtrToStructure and
    ''' Marshal.SizeOf both rely on this order, so fields must not be reordered, added or
    ''' removed.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SERVER_INFO_101
        <MarshalAs(UnmanagedType.U4)> _
        Public sv101_platform_id As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public sv101_name As String
        <MarshalAs(UnmanagedType.U4)> _
        Public sv101_version_major As UInteger
        <MarshalAs(UnmanagedType.U4)> _
        Public sv101_version_minor As UInteger
        <MarshalAs(UnmanagedType.U4)> _
        Public sv101_type As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public sv101_comment As String
    End Structure


    ' Enumeration for the last Parameter (servertype) in the NetServerEnum Proc as listed at MSDN. 
    ''' <summary>
    ''' Bit values here must equal those in NetworkServer.ServerType, because GetServers
    ''' converts one to the other by number.
    ''' </summary>
    Private Enum SV_101_TYPES
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SERVER = &H2
        SV_TYPE_SQLSERVER = &H4
        SV_TYPE_DOMAIN_CTRL = &H8
        SV_TYPE_DOMAIN_BAKCTRL = &H10
        SV_TYPE_TIME_SOURCE = &H20
        SV_TYPE_AFP = &H40
        SV_TYPE_NOVELL = &H80
        SV_TYPE_DOMAIN_MEMBER = &H100
        SV_TYPE_LOCAL_LIST_ONLY = &H40000000
        SV_TYPE_PRINTQ_SERVER = &H200
        SV_TYPE_DIALIN_SERVER = &H400
        SV_TYPE_XENIX_SERVER = &H800
        ''' <summary>
        ''' Xenix and Unix share the same bit, so a returned &amp;H800 cannot tell them apart.
        ''' </summary>
        SV_TYPE_SERVER_UNIX = &H800
        SV_TYPE_NT = &H1000
        SV_TYPE_WFW = &H2000
        SV_TYPE_SERVER_NT = &H8000
        SV_TYPE_POTENTIAL_BROWSER = &H10000 '/* backup list not used */
        SV_TYPE_BACKUP_BROWSER = &H20000 '/* backup list not used */
        SV_TYPE_MASTER_BROWSER = &H40000 '/* backup list used */
        SV_TYPE_DOMAIN_MASTER = &H80000 '/* backup list used */
        SV_TYPE_DOMAIN_ENUM = &H80000000 'enumerate domains               (only pass to NetServerEnum() )
        SV_TYPE_WINDOWS = &H400000
        SV_TYPE_ALL = &HFFFFFFFF 'enumerate everything     (only pass to NetServerEnum() )
        SV_TYPE_TERMINALSERVER = &H2000000
        SV_TYPE_CLUSTER_NT = &H1000000 '/* NT Cluster */
        SV_TYPE_CLUSTER_VS_NT = &H4000000 '/* NT Cluster Virtual Server Name */
    End Enum


    ' The NetServerEnum Proc as defined at MSDN. 
    <DllImport("netapi32.dll", EntryPoint:="NetServerEnum")> _
    Private Shared Function NetServerEnum(<MarshalAs(UnmanagedType.LPWStr)> ByVal servername As String, ByVal level As Integer,
      ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer,
      ByRef entriesRead As Integer, ByRef totalEntries As Integer,
      ByVal servertype As SV_101_TYPES,
      <MarshalAs(UnmanagedType.LPWStr)> ByVal domain As String, ByRef resume_handle As Integer) As Integer
    End Function


    ' The NetApiBufferFree Proc as defined at MSDN. 
    Private Declare Function NetApiBufferFree Lib "Netapi32.dll" _
      (ByVal Buffer As IntPtr) As Integer
#End Region

    ''' <summary>
    ''' Get all the domains in the network
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetDomains() As List(Of String)
        Dim domains As New List(Of String)
        ' With the DomainEnum flag, each returned entry names a domain rather than a machine.
        ' Nothing selects the primary domain as the starting point.
        Dim ds = GetServers(NetworkServer.ServerType.DomainEnum, Nothing)
        For Each d As NetworkServer In ds
            domains.Add(d.Name)
        Next
        Return domains
    End Function

    ''' <summary>
    ''' serverType is a bit mask that selects which machines to return. A Nothing domain means the
    ''' primary domain. The result is an empty list when nothing matches.
    ''' </summary>
    Public Function GetServers(ByVal serverType As NetworkServer.ServerType, ByVal domain As String) As List(Of NetworkServer)
        Dim servers As New List(Of NetworkServer)

        ' List of servers mentioned above, loop through the 
        ' entries if there is > 0 
        Dim dwEntriesread As Integer = 0
        Dim dwTotalentries As Integer = 0
        ' Keeps its value across passes, so each pass goes on where the one before stopped.
        Dim dwResumehandle As Integer = 0

        ' The call is repeated until a pass reports that every entry was read.
        Do
            ' Each pass gets its own buffer pointer, which is freed at the end of that pass.
            Dim pBuf As New IntPtr()
            Dim valuePtr As Long
            ' Level 101 selects SERVER_INFO_101 entries. A Nothing server name queries the local
            ' computer. A prefmaxlen of -1 lets the API allocate a buffer big enough for all
            ' entries, so one call normally returns everything.
            Dim returnValue As Integer = NetServerEnum(Nothing, 101, pBuf, -1, dwEntriesread, dwTotalentries, _
              CType(serverType, SV_101_TYPES), domain, dwResumehandle)

            ' if the result = 0 (NERR_Success as defined at MSDN) it is ok to use the result. ' 
            ' 234 will be ERROR_MORE_DATA which is OK as well. 
            If returnValue = NetworkErrors.NERR_Success Or returnValue = 234 Or dwEntriesread > 0 Then
                ' Anything read is used, even when the return code is an error, as long as entries
                ' were returned.
                valuePtr = pBuf.ToInt64()

                Dim i As Integer
                ' With zero entries read, the loop body never runs and nothing is added.
                For i = 0 To dwEntriesread - 1
                    Dim ipBufPtr As New IntPtr(valuePtr)

                    ' At this point, we have gotten the info of ONE machine... 
                    ' Name of the current machine. 
                    Dim itm As SERVER_INFO_101 = CType(Marshal.PtrToStructure(ipBufPtr, GetType(SERVER_INFO_101)), SERVER_INFO_101)

                    ' Entries are laid out back to back, so the next one starts one marshaled
                    ' struct size further on. On a 32-bit process that size is 24 bytes, so the
                    ' third entry starts at the buffer start plus 48.
                    valuePtr += Marshal.SizeOf(itm)

                    ' Platform ids not listed in ServerPlatform are kept as their plain numbers.
                    Dim platform As NetworkServer.ServerPlatform = CType(itm.sv101_platform_id, NetworkServer.ServerPlatform)
                    Dim name = itm.sv101_name
                    ' Version numbers from the API are small, so narrowing to Integer keeps their
                    ' value.
                    Dim versionMajor = CInt(itm.sv101_version_major)
                    Dim versionMinor = CInt(itm.sv101_version_minor)
                    Dim type As NetworkServer.ServerType
                    Try
                        ' The API returns a combination of bits, so the value is often not a
                        ' single named member. A plain workstation and server, for example, gives
                        ' &H3 (Workstation Or Server).
                        type = CType(itm.sv101_type, NetworkServer.ServerType)
                    Catch ex As Exception

                    End Try
                    Dim comment = itm.sv101_comment
                    ' PtrToStructure has already copied the LPWStr fields into managed strings, so
                    ' this object stays valid after the native buffer is freed.
                    Dim nserver = New NetworkServer(platform, name, versionMajor, versionMinor, type, comment)
                    servers.Add(nserver)
                Next
            End If

            ' Free the allocated memory. 
            NetApiBufferFree(pBuf)

        Loop While (dwEntriesread <> dwTotalentries)

        Return servers

    End Function


    ''' <summary>
    ''' Immutable snapshot of one enumerated entry. Values are set once by the constructor and
    ''' exposed only through read-only properties.
    ''' </summary>
    Public Class NetworkServer

        ''' <summary>
        ''' Friend so that only this assembly can create entries, all of them from GetServers.
        ''' </summary>
        Friend Sub New(ByVal platform As ServerPlatform, ByVal name As String, ByVal versionMajor As Integer, ByVal versionMinor As Integer, ByVal type As ServerType, ByVal comment As String)
            Me._platform = platform
            Me._name = name
            Me._versionMajor = versionMajor
            Me._versionMinor = versionMinor
            Me._type = type
            Me._comment = comment
        End Sub

#Region "Server Platform Enum"
        ''' <summary>
        ''' Defines the platform a server runs on,
        ''' as returned by NetServerEnum.
        ''' </summary>
        Public Enum ServerPlatform
            'The DOS platform.
            DOS = 300
            'The OS/2 platform.
            OS2 = 400
            'The Windows Server 2003 operating system and the Windows Server 2008 operating system.
            NT = 500
            'The Open Software Foundation's software based on OSF/1.
            OSF = 600
            'The VAX operating system.
            VMS = 700
            '            Windows 7	Windows Server 2008 R2	500
            'Windows Server 2008	Windows Vista	500
            'Windows Server 2003 R2	Windows Server 2003	500
            'Windows XP	Windows 2000	500
            'Windows 2000	Windows NT 4.0	500
        End Enum
#End Region

#Region "Server Types Enum"
        ''' <summary>
        ''' Defines the types of a server, as returned
        ''' by NetServerEnum and passed to it to select
        ''' which servers to enumerate.
        ''' </summary>
        Public Enum ServerType As Long
            ' All workstations have both the SV_TYPE_WORKSTATION bit and the SV_TYPE_SERVER bit set. However, server workstations have only the SV_TYPE_NT bit set
            '/* types which are more fundamental than the others */
            Workstation = &H1
            Server = &H2
            SqlServer = &H4
            ' TRUE if any server is running MS SQLServer        (may not be supported by all servers)
            DomainPrimaryController = &H8
            ' TRUE if server is a primary domain controller 
            DomainBackupController = &H10
            ' TRUE if server is a backup domain controller 
            '/* types that refer to how a server shares its information with downlevel LAN Manager systems. Primarily used on OS/2 to Distinguish whether the server is "Share-Level" or "User-Level". */
            TimeSource = &H20
            ' Server is available as a time source for network time synchronization 
            AppleFileProtocol = &H40
            ' Apple File Protocol servers 
            Novell = &H80
            ' Novell servers 
            DomainMember = &H100
            ' Domain Member 
            '/* types that refer to the kind of machine at a more fundamental level. */
            LocalListOnly = &H40000000
            ' Enumerate only entries marked "local-list-only" 
            PrintQueue = &H200
            ' Print Queue Server 
            DialinServer = &H400
            ' Dial In Server 
            Xenix = &H800
            ' Xenix Server 
            Unix = Xenix
            WindowsNt = &H1000
            ' Windows NT 
            WindowsForWorkgroups = &H2000
            ' Windows for Workgroups 
            NonDomainControllerNtServer = &H8000
            PotentialBrowser = &H10000
            ' Server can Potential Browser 
            BackupBrowser = &H20000
            ' Server is running a Backup Browser 
            MasterBrowser = &H40000
            ' Server is running a Master Browser 
            DomainMaster = &H80000
            ' Domain Master Browser 
            ' /* These servers reply to net view 
            '(0x02000000 and 0x08000000)
            ' SV_TYPE_OSF 0x04000000 OSF machine
            '* SV_TYPE_VMS           0x08000000 
            '*/
            '/* A server sets this bit if it satisfies one or more of the following conditions: & should be set 
            'Running MS SQL Server 
            '* there is an alternate machine designated for running MSSQLServer 
            'Domain Controller (either primary or backup, or potential) 
            'A time server 
            'An apple server 
            'A novell server 
            'A domain member server (means LM 2.x or DOS clients can log on) 
            'above "server" conditions are insufficient
            'to allow a server to insist it be
            '* army of the enumerated group. these 
            'servers can enumerate each other if 
            '(SV_TYPE_SERVER_ENUM is set) or if 
            'not.*/
            'All browser servers (formerly SV_TYPE_DOWNLEVEL_BROWSER_SERVER)
            'All LM servers not satisfying condition 7, 8, 9, or 10 above.
            'All LM servers with IsDfsRoot set to TRUE in their SHARES INFO *
            'All NT servers (NT servers satisfying one or more of the first six conditions listed above, or having IsDfsRoot set to TRUE. All other LM and NT servers will set at least one of the "Server Type" bits.
            '*/
            'This server is part of a domain
            'A domain controler or backup controller
            'This server is available as a time source for
            'netowork time synchronization
            'Apple file server
            'This is a Novell server
            'This is a Domain Member Server (LM 2.x or DOS-client)

            DomainEnum = &H80000000
            'Enumerate domains (only pass to NetServerEnum)
            Windows = &H400000
            'Windows
            All = &HFFFFFFFF
            'Enumerate everything (only pass to NetServerEnum)
            ' Windows 7	Windows Server 2008 R2	0x02000000
            '/* 0x01004000 and 0x04000000 are no longer used. */
            ' Windows 7	Windows Server 2008 R2	0x08000000
            ' Windows 7	Windows Server 2008 R2	0x10000000
            ' Windows 7	Windows Server 2008 R2	0x20000000
            ' Windows 7	Windows Server 2008 R2	0x40000000
            ' Windows 7	Windows Server 2008 R2	0x80000000
            'This server is a terminal server
            TerminalServer = &H2000000
            'Cluster NT server
            NtClusers = &H1000000
            'Cluster VS server
            ClusterVirtualServers = &H4000000
            ''' <summary>
            ''' The L suffix makes this the positive Long 2147487744. The unsuffixed &amp;H80000000
            ''' and &amp;HFFFFFFFF above are Integer literals, so they sign-extend to -2147483648
            ''' and -1.
            ''' </summary>
            UNKNOWN = &H80001000L
        End Enum
#End Region

        Private _platform As ServerPlatform
        Private _name As String
        Private _versionMajor As Integer
        Private _versionMinor As Integer
        Private _type As ServerType
        Private _comment As String


#Region "Properties"

        ''' <summary>
        ''' Type of system used
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Platform() As ServerPlatform
            Get
                Return Me._platform
            End Get
        End Property

        ''' <summary>
        ''' Network name of the machine
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String
            Get
                Return Me._name
            End Get
        End Property

        ''' <summary>
        ''' Version number of the service major release.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property VersionMajor() As Integer
            Get
                Return Me._versionMajor
            End Get
        End Property

        ''' <summary>
        ''' Version number of the service minor release.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property VersionMinor() As Integer
            Get
                Return Me._versionMinor
            End Get
        End Property

        ''' <summary>
        ''' Type of the server.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Type() As ServerType
            Get
                Return Me._type
            End Get
        End Property

        ''' <summary>
        ''' Comment or network name of the server.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Comment() As String
            Get
                Return Me._comment
            End Get
        End Property
#End Region

    End Class
End Class
