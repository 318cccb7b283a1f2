' Lists the files opened on the local computer through network sessions and lets each one be
' closed. GetFiles makes one NetFileEnum call at level 3, copies each FILE_INFO_3 record out of
' the returned buffer into a NetworkFile, and frees the buffer before returning. Each NetworkFile
' keeps the id from that listing, and its Close hands that id back to NetFileClose.
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class NetworkFiles

#Region "API-structures"

    ''' <summary>
    ''' Field order and types mirror the native record, because GetFiles reads it straight from
    ''' unmanaged memory with PtrToStructure and steps between records by its marshaled size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure FILE_INFO_3
        Public fi3_id As Integer
        Public fi3_permission As Integer
        Public fi3_num_locks As Integer
        Public fi3_pathname As String
        Public fi3_username As String
    End Structure

#End Region

#Region "API-calls"

    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetFileEnum( _
        servername As String, _
        basepath As String, _
        username As String, _
        level As Integer, _
        ByRef bufptr As IntPtr, _
        prefmaxlen As Integer, _
        ByRef entriesread As Integer, _
        ByRef totalentries As Integer, _
        resume_handle As IntPtr _
    ) As Integer
    End Function

    <DllImport("netapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function NetFileClose( _
        serverName As String, _
        fileId As Integer _
    ) As Integer
    End Function

    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' If the result is anything other than success, the list comes back empty and no exception is
    ''' raised.
    ''' </summary>
    Public Function GetFiles() As List(Of NetworkFile)
        Dim file As FILE_INFO_3
        Dim fileInfo As New List(Of NetworkFile)
        Dim iter As IntPtr
        Dim bufptr As IntPtr
        Dim totalentries, resultValue, entriesread As Integer
        Dim resume_handle As IntPtr
        ' Level 3 selects FILE_INFO_3, and a null server name targets the local computer.
        resultValue = NetFileEnum(Nothing, Nothing, Nothing, 3, bufptr, -1, entriesread, totalentries, resume_handle)
        If resultValue = NetworkErrors.NERR_Success Then
            Dim i As Integer
            ' entriesread counts the records in this one buffer. With -1 as prefmaxlen and a zero
            ' resume handle, the call is made once and no later pass is requested.
            For i = 0 To entriesread - 1
                ' Records sit back to back, so record i begins i times the marshaled size past
                ' bufptr; with 20-byte records, i = 2 begins 40 bytes in.
                iter = New IntPtr(bufptr.ToInt64 + (i * Marshal.SizeOf(file)))
                file = CType(Marshal.PtrToStructure(iter, GetType(FILE_INFO_3)), FILE_INFO_3)

                fileInfo.Add(New NetworkFile(file.fi3_id, file.fi3_permission, file.fi3_num_locks, file.fi3_pathname, file.fi3_username))
            Next
        End If
        ' Releases the buffer NetFileEnum allocated.
        NetApiBufferFree(bufptr)
        Return fileInfo
    End Function

#End Region

#Region "NetworkFile"

    Public Class NetworkFile

        Private _id As Integer
        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Bit flags cast straight from fi3_permission, so a file opened for reading and writing
        ''' reports 3 (Read Or Write).
        ''' </summary>
        Public Enum NetworkFilePermissions
            Read = 1
            Write = 2
            Create = 4
        End Enum
        Private _permissions As NetworkFilePermissions
        Public ReadOnly Property Permissions() As NetworkFilePermissions
            Get
                Return _permissions
            End Get
        End Property

        Private _locks As Integer
        Public ReadOnly Property Locks() As Integer
            Get
                Return _locks
            End Get
        End Property

        Private _pathName As String
        Public ReadOnly Property PathName() As String
            Get
                Return _pathName
            End Get
        End Property

        Private _username As String
        Public ReadOnly Property Username() As String
            Get
                Return _username
            End Get
        End Property

        Friend Sub New(ByVal id As Integer, ByVal permissions As NetworkFilePermissions, locks As Integer, pathName As String, username As String)
            Me._id = id
            Me._permissions = permissions
            Me._locks = locks
            Me._pathName = pathName
            Me._username = username

        End Sub

        ''' <summary>
        ''' Passing Nothing as the server closes the file on the local computer, the same computer
        ''' GetFiles lists. Any nonzero result becomes a Win32Exception carrying that code.
        ''' </summary>
        Public Sub Close()
            Dim resultValue As NetworkErrors = CType(NetFileClose(Nothing, Id), NetworkErrors)
            If resultValue <> NetworkErrors.NERR_Success Then
                Throw New Win32Exception(resultValue)
            End If
        End Sub
        
    End Class

#End Region

#Region "not used at the moment"

    ''' <summary>
    ''' Same values as NetworkFilePermissions.
    ''' </summary>
    Private Enum PERM As Integer
        PERM_FILE_READ = &H1
        PERM_FILE_WRITE = &H2
        PERM_FILE_CREATE = &H4
    End Enum

#End Region

End Class
