' Lists, creates and deletes shared resources on a local or remote computer. GetShares calls
' NetShareEnum once at level 2, walks the returned SHARE_INFO_2 records, keeps those matching the
' requested type, wraps them as NetworkShare objects and frees the buffer. A NetworkShare built
' with a public constructor describes a disk share to be made. Create fills a SHARE_INFO_2 from
' its properties and hands it to NetShareAdd, and Delete removes a share by name through
' NetShareDel. Both turn a set of known result codes into messages and throw on any other failure.
Imports System
Imports System.Text
Imports System.Runtime.InteropServices

Public Class NetworkShares

#Region "API-structures"

    ' This Structure is used to pass share data for Get, Set, and Create
    ''' <summary>
    ''' Strings marshal as Unicode pointers and the U4 fields as 32-bit values, in the order of
    ''' the native SHARE_INFO_2. Both PtrToStructure and NetShareAdd depend on this layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure SHARE_INFO_2
        Public shi2_netname As String
        <MarshalAs(UnmanagedType.U4)> Public shi2_type As Integer
        Public shi2_remark As String
        <MarshalAs(UnmanagedType.U4)> Public shi2_permissions As Integer
        <MarshalAs(UnmanagedType.U4)> Public shi2_max_uses As Integer
        <MarshalAs(UnmanagedType.U4)> Public shi2_current_uses As Integer
        Public shi2_path As String
        Public shi2_passwd As String
    End Structure

#End Region

#Region "API-calls"

    ''' <summary>
    ''' The server name is passed as a StringBuilder that GetShares builds with the leading
    ''' backslashes; Nothing selects the local computer.
    ''' </summary>
    <DllImport("Netapi32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function NetShareEnum(ServerName As StringBuilder, _
                                         level As Integer, _
                                         ByRef BufPtr As IntPtr, _
                                         prefmaxbufferlen As Integer, _
                                         ByRef entriesread As Integer, _
                                         ByRef totalentries As Integer, _
                                         ByRef resume_handle As Integer _
    ) As Integer
    End Function

    ''' <summary>
    ''' buf is passed by reference, so the marshaler builds a native SHARE_INFO_2, with Unicode
    ''' string pointers, for the duration of the call.
    ''' </summary>
    <DllImport("Netapi32.dll")> _
    Private Shared Function NetShareAdd(<MarshalAs(UnmanagedType.LPWStr)> serverName As String, _
                                        level As Integer, _
                                        ByRef buf As SHARE_INFO_2, _
                                        parm_err As UInt32 _
    ) As UInt32
    End Function

    ''' <summary>
    ''' Delete passes NetName as netName and 0 for reserved.
    ''' </summary>
    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetShareDel(<MarshalAs(UnmanagedType.LPWStr)> serverName As String, _
                                        <MarshalAs(UnmanagedType.LPWStr)> netName As String, _
                                        reserved As Integer _
    ) As UInt32
    End Function

    <DllImport("Netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' A shareType of All keeps every share. Any other value keeps only records whose shi2_type
    ''' equals it exactly, so a type carrying extra flag bits matches only a filter equal to its
    ''' whole value. A failing call yields an empty list rather than an exception.
    ''' </summary>
    Public Function GetShares(computer As String, shareType As NetworkShare.NetworkShareType) As List(Of NetworkShare)
        Dim bufptr As IntPtr

        Dim shares As New List(Of NetworkShare)

        Dim iter As IntPtr
        Dim nStructSize, retval, read, total, reshandle As Integer
        Dim i As Long
        Dim shinfo2 As SHARE_INFO_2
        ' For computer "srv1" this gives "\\srv1". For a null or empty computer the builder goes
        ' unused and Nothing is passed instead, which selects the local computer.
        Dim serverName As New StringBuilder("\\" + computer)

        ' 2 selects SHARE_INFO_2, and -1 asks for all entries in one buffer. read counts the
        ' records actually returned, and the resume handle is not passed to any later call.
        retval = NetShareEnum(If(String.IsNullOrEmpty(computer), Nothing, serverName), 2, bufptr, -1, read, total, reshandle)

        If retval = NetworkErrors.NERR_Success Then
            iter = bufptr
            nStructSize = Marshal.SizeOf(GetType(SHARE_INFO_2))

            ' Each record is copied out before iter moves on by the marshaled record size, so
            ' record i starts i record sizes past bufptr.
            For i = 0 To read - 1
                shinfo2 = Marshal.PtrToStructure(iter, GetType(SHARE_INFO_2))
                iter = New IntPtr(iter.ToInt64 + nStructSize)


                Dim addShare As Boolean = False
                If shareType = NetworkShare.NetworkShareType.All Then
                    addShare = True
                ElseIf shinfo2.shi2_type = shareType Then
                    addShare = True
                End If

                If addShare Then
                    ' Permissions is cast from the raw integer; the other values, shi2_passwd
                    ' included, are copied as read.
                    Dim share As New NetworkShare(shinfo2.shi2_netname, shinfo2.shi2_type, shinfo2.shi2_remark, CType(shinfo2.shi2_permissions, NetworkShare.NetworkShareAccess), shinfo2.shi2_max_uses, shinfo2.shi2_current_uses, shinfo2.shi2_path, shinfo2.shi2_passwd)
                    shares.Add(share)
                End If
            Next


            'Buffer needs to be freed
        End If
        ' Runs on both the success and the failure path.
        NetApiBufferFree(bufptr)
        Return shares
    End Function

#End Region

#Region "NetworkShare"

    ''' <summary>
    ''' Either a listed share, built by the Friend constructor with every field from the record, or
    ''' a new disk share described through a public constructor and then made with Create.
    ''' </summary>
    Public Class NetworkShare

        Private _netName As String
        Public ReadOnly Property NetName() As String
            Get
                Return _netName
            End Get
        End Property

        ''' <summary>
        ''' GetShares compares these values directly with shi2_type. It checks for All before any
        ''' comparison, so All acts only as a filter value and never has to equal a real share type.
        ''' </summary>
        Public Enum NetworkShareType
            DiskDrive = 0
            PrintQueue = 1
            CommunicationDevice = 2
            Ipc = 3
            Special = -2147483645
            Temporary = 1073741824
            Windows = -2147483648
            All = 23
        End Enum
        Private _type As NetworkShareType
        Public ReadOnly Property Type() As NetworkShareType
            Get
                Return _type
            End Get
        End Property

        Private _remark As String
        Public ReadOnly Property Remark() As String
            Get
                Return _remark
            End Get
        End Property

        ''' <summary>
        ''' Bit flags combined with Or. All is &amp;H7F, the sum 1+2+4+8+&amp;H10+&amp;H20+&amp;H40
        ''' = 127 of every other member.
        ''' </summary>
        Public Enum NetworkShareAccess
            Read = &H1
            Write = &H2
            Create = &H4
            Exec = &H8
            Delete = &H10
            Atrib = &H20
            Perm = &H40
            All = &H7F
        End Enum
        Private _permissions As NetworkShareAccess
        Public ReadOnly Property Permissions() As NetworkShareAccess
            Get
                Return _permissions
            End Get
        End Property

        ''' <summary>
        ''' Only the Friend constructor and the public one taking maxConcurrentConnections overwrite
        ''' this -1. Shares built through the shorter constructors therefore send -1 from Create.
        ''' </summary>
        Private _maxConcurrentConnections As Integer = -1
        Public ReadOnly Property MaxConcurrentConnections() As Integer
            Get
                Return _maxConcurrentConnections
            End Get
        End Property

        Private _currentConnections As Integer
        Public ReadOnly Property CurrentConnections() As Integer
            Get
                Return _currentConnections
            End Get
        End Property

        Private _path As String
        Public ReadOnly Property Path() As String
            Get
                Return _path
            End Get
        End Property

        Private _password As String
        Public ReadOnly Property Password() As String
            Get
                Return _password
            End Get
        End Property

        ''' <summary>
        ''' Used by GetShares to copy every field of a listed record, including its real type and
        ''' current connection count.
        ''' </summary>
        Friend Sub New( _
            netName As String, _
            type As NetworkShareType, _
            remark As String, _
            permissions As NetworkShareAccess, _
            maxConcurrentConnections As Integer, _
            currentConnections As Integer, _
            path As String, _
            password As String _
            )
            Me._netName = netName
            Me._type = type
            Me._remark = remark
            Me._permissions = permissions
            Me._maxConcurrentConnections = maxConcurrentConnections
            Me._currentConnections = currentConnections
            Me._path = path
            Me._password = password
        End Sub

        ''' <summary>
        ''' Every public constructor sets the type to DiskDrive. Fields a constructor doesn't take
        ''' stay Nothing, or 0 for permissions, and Create sends them that way.
        ''' </summary>
        Public Sub New( _
            netName As String, _
            remark As String, _
            permissions As NetworkShareAccess, _
            maxConcurrentConnections As Integer, _
            path As String, _
            password As String _
            )
            Me._netName = netName
            Me._remark = remark
            Me._permissions = permissions
            Me._maxConcurrentConnections = maxConcurrentConnections
            Me._path = path
            Me._password = password
            Me._type = NetworkShareType.DiskDrive
        End Sub
        Public Sub New(ByVal netName As String, ByVal path As String)
            Me._netName = netName
            Me._path = path
            Me._type = NetworkShareType.DiskDrive
        End Sub
        Public Sub New(ByVal netName As String, ByVal path As String, ByVal remark As String)
            Me._netName = netName
            Me._path = path
            Me._remark = remark
            Me._type = NetworkShareType.DiskDrive
        End Sub
        Public Sub New(ByVal netName As String, ByVal path As String, ByVal permissions As NetworkShareAccess)
            Me._netName = netName
            Me._path = path
            Me._permissions = permissions
            Me._type = NetworkShareType.DiskDrive
        End Sub
        Public Sub New(ByVal netName As String, ByVal path As String, ByVal remark As String, permissions As NetworkShareAccess)
            Me._netName = netName
            Me._path = path
            Me._password = Password
            Me._remark = remark
            Me._permissions = permissions
            Me._type = NetworkShareType.DiskDrive
        End Sub
        Public Sub New(ByVal netName As String, ByVal path As String, ByVal password As String, ByVal remark As String, permissions As NetworkShareAccess)
            Me._netName = netName
            Me._path = path
            Me._password = password
            Me._remark = remark
            Me._permissions = permissions
            Me._type = NetworkShareType.DiskDrive
        End Sub

        ''' <summary>
        ''' computer goes to NetShareAdd as given, without the backslash prefix GetShares adds;
        ''' Nothing creates the share on the local computer. Level 2 matches the SHARE_INFO_2 built
        ''' here.
        ''' </summary>
        Public Sub Create(computer As String)
            Dim info As New SHARE_INFO_2
            info.shi2_netname = NetName
            ' The enum values go in as their integers, so a listed share that is created again
            ' keeps its original type.
            info.shi2_type = Type
            info.shi2_remark = Remark
            info.shi2_permissions = Permissions
            ' -1, kept when no limit was given, requests no limit on concurrent users.
            info.shi2_max_uses = MaxConcurrentConnections
            ' Always 0 here; the object's CurrentConnections is not sent.
            info.shi2_current_uses = 0
            info.shi2_path = Path
            info.shi2_passwd = Password
            Dim retval As UInt32 = NetShareAdd(computer, 2, info, 0)

            ' The codes listed below raise an exception with their own message; any other failure
            ' raises a Win32Exception carrying its code.
            Dim resultValue = CType(retval, NetworkErrors)
            If resultValue = NetworkErrors.ERROR_ACCESS_DENIED Then
                Throw New Exception("Security context does not have permission to make this call.")
            ElseIf resultValue = NetworkErrors.ERROR_INVALID_LEVEL Then
                Throw New Exception("The value specified for the level parameter is invalid.")
            ElseIf resultValue = NetworkErrors.ERROR_INVALID_NAME Then
                Throw New Exception("The character or file system name is invalid.")
            ElseIf resultValue = NetworkErrors.ERROR_INVALID_PARAMETER Then
                Throw New Exception("The specified parameter is invalid.")
            ElseIf resultValue = NetworkErrors.NERR_DuplicateShare Then
                Throw New Exception("The share name is already in use on this server.")
            ElseIf resultValue = NetworkErrors.NERR_RedirectedPath Then
                Throw New Exception("The operation is invalid for a redirected resource. The specified device name is assigned to a shared resource.")
            ElseIf resultValue = NetworkErrors.NERR_UnknownDevDir Then
                Throw New Exception("The device or directory does not exist.")
            ElseIf resultValue <> NetworkErrors.NERR_Success Then
                Throw New ComponentModel.Win32Exception(resultValue)
            End If
        End Sub

        ''' <summary>
        ''' computer is passed as given, as in Create. Only NetName identifies the share, so any
        ''' NetworkShare with the right NetName can delete it.
        ''' </summary>
        Public Sub Delete(computer As String)
            Dim nRet As UInt32
            nRet = NetShareDel(computer, NetName, 0)

            ' The codes listed below raise an exception with their own message; any other failure
            ' raises a Win32Exception carrying its code.
            Dim resultValue = CType(nRet, NetworkErrors)
            If resultValue = NetworkErrors.ERROR_ACCESS_DENIED Then
                Throw New Exception("Security context does not have permission to make this call.")
            ElseIf resultValue = NetworkErrors.ERROR_INVALID_PARAMETER Then
                Throw New Exception("The specified parameter is invalid.")
            ElseIf resultValue = NetworkErrors.ERROR_NOT_ENOUGH_MEMORY Then
                Throw New Exception("Out of memory.")
            ElseIf resultValue = NetworkErrors.NERR_NetNameNotFound Then
                Throw New Exception("The share name does not exist.")
            ElseIf resultValue <> NetworkErrors.NERR_Success Then
                ' Win32Exception takes its message from the system text for that numeric code.
                Throw New ComponentModel.Win32Exception(resultValue)
            End If
        End Sub

    End Class

#End Region

#Region "not used at the moment"

    ' These constants are used for the share types (shi2_type)
    Private Enum STYPE As Integer
        ''' <summary>
        ''' Same numbers as the first four NetworkShareType members.
        ''' </summary>
        STYPE_DISKTREE = 0
        STYPE_PRINTQ = 1
        STYPE_DEVICE = 2
        STYPE_IPC = 3
        STYPE_SPECIAL = &H80000000I
        STYPE_TEMPORARY = &H40000000I
    End Enum

    ' these constants are used for share permissions
    Private Enum ACCESS As Integer
        ''' <summary>
        ''' Same values as NetworkShareAccess, member for member.
        ''' </summary>
        ACCESS_READ = &H1
        ACCESS_WRITE = &H2
        ACCESS_CREATE = &H4
        ACCESS_EXEC = &H8
        ACCESS_DELETE = &H10
        ACCESS_ATRIB = &H20
        ACCESS_PERM = &H40
        ACCESS_ALL = &H7F
    End Enum

#End Region

End Class
