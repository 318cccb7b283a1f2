' Lists the sessions that other machines hold on a given computer and lets each one be ended.
' GetSessions calls NetSessionEnum at level 502 in a loop, carrying resume_handle from pass to
' pass. Each pass turns every SESSION_INFO_502 record into a NetworkSession and then frees that
' pass's buffer. Every NetworkSession remembers the computer it was listed from, so its Close
' sends NetSessionDel to that same computer.
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class NetworkSessions

    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetSessionEnum( _
        <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String, _
        <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal UncClientName As String, _
        <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal UserName As String, _
        ByVal Level As Integer, _
        <Out()> ByRef bufptr As IntPtr, _
        ByVal prefmaxlen As Integer, _
        ByRef entriesread As Integer, _
        ByRef totalentries As Integer, _
        ByRef resume_handle As Integer _
    ) As Integer
    End Function

    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetSessionDel( _
        <MarshalAs(UnmanagedType.LPWStr)> serverName As String, _
        <MarshalAs(UnmanagedType.LPWStr)> UncClientName As String, _
        <MarshalAs(UnmanagedType.LPWStr)> username As String _
    ) As Integer
    End Function

    <DllImport("netapi32.dll", SetLastError:=True)> _
    Private Shared Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The sequential layout, with strings marshaled as Unicode pointers, matches the record
    ''' GetSessions reads with PtrToStructure. The four UInteger counters sit between the two pairs
    ''' of strings.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SESSION_INFO_502
        <MarshalAs(UnmanagedType.LPWStr)> Public sesi502_cname As String
        <MarshalAs(UnmanagedType.LPWStr)> Public sesi502_username As String
        Public sesi502_num_opens As UInteger
        Public sesi502_time As UInteger
        Public sesi502_idle_time As UInteger
        Public sesi502_user_flags As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> Public sesi502_cltype_name As String
        <MarshalAs(UnmanagedType.LPWStr)> Public sesi502_transport As String
    End Structure


    ''' <summary>
    ''' computer is passed unchanged as the server name, and Nothing lists sessions on the local
    ''' computer. The client and user filters are Nothing, so no session is filtered out. On a
    ''' failing result the list holds whatever earlier passes gathered, and no exception is raised.
    ''' </summary>
    Public Function GetSessions(computer As String) As List(Of NetworkSession)
        Dim resultValue As Integer
        Dim bufptr As IntPtr

        Dim sessions As New List(Of NetworkSession)

        ' resume_handle starts at 0 and is updated by each call. Carrying it into the next call
        ' lets a repeated call continue after the entries already returned instead of starting
        ' over.
        Dim totalentries, resume_handle, entriesread As Integer
        entriesread = 0
        resume_handle = 0
        bufptr = New IntPtr(Marshal.SizeOf(GetType(SESSION_INFO_502)))

        Do
            ' Level 502 selects the SESSION_INFO_502 layout, and -1 asks for as much data as is
            ' available. The loop walks the entries read into this buffer.
            resultValue = NetSessionEnum(computer, Nothing, Nothing, 502, bufptr, -1, entriesread, totalentries, resume_handle)

            ' A result of 234 is handled like success: the entries read in this pass are kept, and
            ' the Loop While condition runs the call again.
            If resultValue = 234 Or resultValue = NetworkErrors.NERR_Success Then
                Dim iter As Long = bufptr.ToInt64
                Dim i As Integer
                For i = 0 To entriesread - 1
                    Dim p As New IntPtr(iter)
                    Dim sessionInfo502 As SESSION_INFO_502 = Marshal.PtrToStructure(p, GetType(SESSION_INFO_502))
                    ' iter moves on by one marshaled record after each read, so entry i is read i
                    ' record sizes past bufptr.
                    iter = iter + Marshal.SizeOf(GetType(SESSION_INFO_502))

                    ' sesi502_cname is passed as the session's computer and the enumerated
                    ' computer as its server. Computer therefore names the client, while Close
                    ' targets the server. CInt throws OverflowException for a counter above
                    ' Integer.MaxValue.
                    Dim session = New NetworkSession(sessionInfo502.sesi502_cname, _
                                                      sessionInfo502.sesi502_username, _
                                                      CInt(sessionInfo502.sesi502_num_opens), _
                                                      CInt(sessionInfo502.sesi502_time), _
                                                      CInt(sessionInfo502.sesi502_idle_time), _
                                                      CType(sessionInfo502.sesi502_user_flags, NetworkSession.SessionUserFlags), _
                                                      sessionInfo502.sesi502_cltype_name, _
                                                      sessionInfo502.sesi502_transport, _
                                                      computer)

                    sessions.Add(session)
                Next 'i
                ' Releases this pass's buffer; the next pass gets a new one.
                NetApiBufferFree(bufptr)
            End If
        Loop While resultValue = 234

        Return sessions
    End Function

    ''' <summary>
    ''' A snapshot of one session at listing time; only Close acts on the system.
    ''' </summary>
    Public Class NetworkSession

        ''' <summary>
        ''' Taken from sesi502_cname, the client side of the session, not the computer passed to
        ''' GetSessions.
        ''' </summary>
        Private _computer As String
        Public ReadOnly Property Computer() As String
            Get
                Return _computer
            End Get
        End Property

        Private _username As String
        Public ReadOnly Property Username() As String
            Get
                Return _username
            End Get
        End Property

        ''' <summary>
        ''' Copied from sesi502_num_opens as it stood at listing time.
        ''' </summary>
        Private _files As Integer
        Public ReadOnly Property Files() As Integer
            Get
                Return _files
            End Get
        End Property

        Private _time As Integer
        Public ReadOnly Property Time() As Integer
            Get
                Return _time
            End Get
        End Property

        Private _idleTime As Integer
        Public ReadOnly Property IdleTime() As Integer
            Get
                Return _idleTime
            End Get
        End Property

        ''' <summary>
        ''' Cast straight from sesi502_user_flags, so a guest session without encryption reads as 3.
        ''' Bits outside these two survive the cast as unnamed values.
        ''' </summary>
        Public Enum SessionUserFlags
            Guest = 1
            NoEncryption = 2
        End Enum
        Private _userFlags As SessionUserFlags
        Public ReadOnly Property UserFlags() As SessionUserFlags
            Get
                Return _userFlags
            End Get
        End Property

        Private _clientType As String
        Public ReadOnly Property ClientType() As String
            Get
                Return _clientType
            End Get
        End Property

        Private _transport As String
        Public ReadOnly Property Transport() As String
            Get
                Return _transport
            End Get
        End Property

        ' The computer the session was listed from, which Close passes on to NetSessionDel.
        Private _server As String

        Friend Sub New( _
                        ByVal computer As String, _
                        ByVal username As String, _
                        ByVal files As Integer, _
                        ByVal time As Integer, _
                        ByVal idleTime As Integer, _
                        ByVal userFlags As SessionUserFlags, _
                        ByVal clientType As String, _
                        ByVal transport As String, _
                        ByVal server As String _
            )
            Me._computer = computer
            Me._username = username
            Me._files = files
            Me._time = time
            Me._idleTime = idleTime
            Me._userFlags = userFlags
            Me._clientType = clientType
            Me._transport = transport
            Me._server = server
        End Sub

        ''' <summary>
        ''' Passing Nothing for the client name ends every session of this user on the computer the
        ''' session was listed from, not only this one. A nonzero result is thrown as a
        ''' Win32Exception carrying that code.
        ''' </summary>
        Public Sub Close()
            ' _server is Nothing when GetSessions was given Nothing, and that sends the delete to
            ' the local computer.
            Dim resultValue As NetworkErrors = NetSessionDel(_server, Nothing, Username)
            If resultValue <> NetworkErrors.NERR_Success Then
                Throw New Win32Exception(resultValue)
            End If
        End Sub

    End Class


End Class
