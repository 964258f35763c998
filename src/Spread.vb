' Wraps a native Spread client: it connects to a daemon, joins a shared group and a per-machine
' group, polls for messages on a timer and multicasts strings. StartConnect connects through
' JoinMailboxes and then starts a 100 ms timer whose TimerProc drains the mailbox through
' p_receive and raises MessageArrive for each complete message. Messages starting with "@@" arrive
' in pieces, and AddToCollection joins them in RecvBuf, which is also the lock TimerProc holds.
' The field r keeps the latest native return value, and the receive path reads the byte count
' SP_receive leaves in it. DesInit leaves the group, disconnects and stops the timer, while
' duringDesinit blocks JoinMailboxes from reconnecting.
Imports System.Runtime
Imports System.Threading
Friend Class Spread
#Region "Spread Constant"
    Private Const MY_ID As String = "API_NET"
    Private Const LOCAL_HOST As String = "localhost"
    Private Const MY_JOIN_GROUP As String = "gui"
    ''' <summary>
    ''' Together with LOCAL_HOST this gives the default configuration "4803@localhost" built in New.
    ''' </summary>
    Private Const DEFAULT_SPREAD_PORT As Integer = 4803
    Private Const MAX_PRIVATE_NAME As Integer = 10
    Private Const MAX_MESSAGE_LENGTH As Integer = 140000
    Private Const MAX_GROUP_NAME As Integer = 32
    Private Const SP_MAJOR_VERSION As Byte = 3
    Private Const SP_MINOR_VERSION As Byte = 16
    Private Const SP_PATCH_VERSION As Byte = 0
    Private Const ACCEPT_SESSION = 1
    Private Const MAX_AUTH_NAME As Integer = 30
    Private Const MAX_AUTH_METHODS As Integer = 3
    ''' <summary>
    ''' Passed ByRef to SP_receive; because it is a constant, VB hands the DLL a temporary, so any
    ''' value written back is discarded.
    ''' </summary>
    Private Const MyServiceType As Long = &H100000
    Private Const SAFE_MESS As Integer = &H20
    ''' <summary>
    ''' Negative codes returned by the native calls; TimerProc compares r with CONNECTION_CLOSED and
    ''' ILLEGAL_SESSION to decide whether to reconnect.
    ''' </summary>
    Private Const ILLEGAL_SPREAD As Integer = -1
    Private Const COULD_NOT_CONNECT As Integer = -2
    Private Const REJECT_QUOTA As Integer = -3
    Private Const REJECT_NO_NAME As Integer = -4
    Private Const REJECT_ILLEGAL_NAME As Integer = -5
    Private Const REJECT_NOT_UNIQUE As Integer = -6
    Private Const REJECT_VERSION As Integer = -7
    Private Const CONNECTION_CLOSED As Integer = -8
    Private Const REJECT_AUTH As Integer = -9
    Private Const ILLEGAL_SESSION As Integer = -11
    Private Const ILLEGAL_SERVICE As Integer = -12
    Private Const ILLEGAL_MESSAGE As Integer = -13
    Private Const ILLEGAL_GROUP As Integer = -14
    Private Const BUFFER_TOO_SHORT As Integer = -15
    Private Const GROUPS_TOO_SHORT As Integer = -16
    Private Const MESSAGE_TOO_LONG As Integer = -17

    ''' <summary>
    ''' Public copies of the codes a SpreadPollingError handler or caller may compare against.
    ''' </summary>
    Public Const SPREAD_ERROR_CONNECTION_CLOSED As Integer = -8
    Public Const SPREAD_ERROR_ILLEGAL_SESSION As Integer = -11
    Public Const SPREAD_ACCEPT_SESSION As Integer = 1

#End Region
#Region "Class Variable"
    Private isLocalhost As Boolean
    Private r As Integer ' Use to read spread return value
    ''' <summary>
    ''' Keyed by message ID, each item holds the text gathered so far for a message still arriving
    ''' in pieces.
    ''' </summary>
    Private RecvBuf As New Collection  ' Store the message string
    ''' <summary>
    ''' Only read by inSubnetCol, which compares items by value.
    ''' </summary>
    Private ColSubnet As New Collection

    Private duringDesinit As Boolean ' Do not allow joinmailboxes during disconnect
    Private myComputerName As String
    Private App_id As String

    Private m_SpreadConfiguration As String
    Private autoEvent As AutoResetEvent
    Private stateTimer As Timer

#End Region
#Region "Class Sub Types"
    ''' <summary>
    ''' VBFixedArray(32) sets an upper bound of 32, so txt has 33 slots, and Initialize must run
    ''' before use because a structure cannot allocate its array itself.
    ''' </summary>
    Public Structure sbuf
        <VBFixedArray(MAX_GROUP_NAME)> Public txt() As String
        Public Sub Initialize()
            ReDim txt(MAX_GROUP_NAME)
        End Sub
    End Structure
#End Region
#Region "Global Variable"
    ''' <summary>
    ''' Mailbox handle written by SP_connect through its ByRef argument and passed to every later
    ''' native call.
    ''' </summary>
    Public mbox As Integer
    Public SpreadInit As Boolean
#End Region
#Region "declare dll"
    ''' <summary>
    ''' Strings go out as ANSI through Declare; byte buffers are passed by their first element so
    ''' the DLL writes into the whole array.
    ''' </summary>
    Public Declare Function SP_connect Lib "libtspd.dll" (ByVal spread_name As String, ByVal private_name As String, ByVal Priority As Integer, ByVal group_membership As Integer, ByRef mbox As Integer, ByRef private_group As Byte) As Integer
    Public Declare Function SP_poll Lib "libtspd.dll" (ByVal mbox As Integer) As Integer
    Public Declare Function SP_receive Lib "libtspd.dll" (ByVal mbox As Integer, ByRef service_type As Integer, ByRef sender As Byte, ByVal max_groups As Integer, ByRef num_groups As Integer, ByRef Groups As Byte, ByRef mess_type As Short, ByRef endian_mismatch As Integer, ByVal max_mess_len As Integer, ByRef mess As Byte) As Integer
    Public Declare Function SP_multicast Lib "libtspd.dll" (ByVal mbox As Integer, ByVal service_type As Integer, ByVal Group As String, ByVal mess_type As Short, ByVal mess_len As Integer, ByVal mess As String) As Integer
    Public Declare Function SP_join Lib "libtspd.dll" (ByVal mbox As Integer, ByVal Group As String) As Integer
    Public Declare Function SP_disconnect Lib "libtspd.dll" (ByVal mbox As Integer) As Integer
    Public Declare Function SP_leave Lib "libtspd.dll" (ByVal mbox As Integer, ByVal Group As String) As Integer
    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)
#End Region
#Region "Public Event"
    Public Event MessageArrive(ByVal Message As String)
    Public Event SpreadPollingError(ByVal r As Integer)
    Public Event ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception)
#End Region
#Region "Properties"
    ''' <summary>
    ''' Connection string in "port@host" form; a change takes effect at the next JoinMailboxes,
    ''' including a reconnect triggered from TimerProc.
    ''' </summary>
    Public Property SpreadConfiguration() As String
        Get
            Try
                Return m_SpreadConfiguration
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:SpreadConfiguration", ex)
                Return ""
            End Try

        End Get
        Set(ByVal value As String)
            Try
                m_SpreadConfiguration = value
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:SpreadConfiguration", ex)
            End Try
        End Set
    End Property
#End Region
#Region "New"
    Public Sub New()
        Try
            m_SpreadConfiguration = DEFAULT_SPREAD_PORT & "@" & LOCAL_HOST
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:New", ex)
        End Try
    End Sub
#End Region
#Region "Public Sub"
    ''' <summary>
    ''' SpreadInit is set even when JoinMailboxes could not connect; the timer then polls with
    ''' whatever mbox holds and reconnects only on the two reconnect codes.
    ''' </summary>
    Public Sub StartConnect()
        Try
            Call JoinMailboxes()
            SpreadInit = True

            ' use Threading.Timer instead
            ' Create an AutoResetEvent to signal the timeout threshold in the
            ' timer callback has been reached.
            autoEvent = New AutoResetEvent(False)
            ' TimerProc declares no parameter, so the autoEvent state given to the timer does not
            ' reach it.
            Dim stateTCB As New TimerCallback(AddressOf TimerProc)

            ' Create a timer that calls a procedure to update the public state. 
            stateTimer = New Timer(stateTCB, autoEvent, 100, 100)
            '             Delay  Interval
            OutputDebugString(Now & " stateTimer Created" & vbCrLf)

        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:StartConnect", ex)
        End Try
    End Sub

    Private Sub TimerProc()
        ' A tick that starts while the previous one still runs is skipped, so r and RecvBuf have
        ' one user at a time.
        If Not Monitor.TryEnter(RecvBuf) Then Exit Sub
        Try
            ' Receive all incoming packets (if any) from SPREAD daemon
            r = SP_poll(mbox)
            ' A positive poll result means data is waiting, zero means nothing, and a negative
            ' value is an error code.
            If r > 0 Then
' Loops by label to drain every queued message in one tick; an empty result, from an unfinished
' piece or a failure, ends the tick even if more data waits.
NOT_READ:
                Dim recv_str As String
                recv_str = p_receive()
                If recv_str = "" Then
                    GoTo WAIT
                End If
                OutputDebugString(Now & " " & "Spread.TimerProc.MessageArrive " & recv_str & vbCrLf)
                RaiseEvent MessageArrive(recv_str)
                r = SP_poll(mbox)
                If r > 0 Then
                    GoTo NOT_READ
                End If
            Else
                If r <> 0 Then
                    OutputDebugString(Now & " " & "SP_poll return " & r & vbCrLf)
                    RaiseEvent SpreadPollingError(r)
                    ' Only these two codes trigger a reconnect; other negative codes are only
                    ' reported through SpreadPollingError.
                    If r = CONNECTION_CLOSED Or r = ILLEGAL_SESSION Then
                        Call JoinMailboxes()
                    End If
                End If
            End If
WAIT:
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:TimerProc", ex)
        Finally
            Monitor.Exit(RecvBuf)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text of one received message, or "" when it is an unfinished piece or receiving
    ''' failed.
    ''' </summary>
    Private Function p_receive() As String
        Try
            Dim recv_str As String
            Dim Sender() As Byte
            Dim RecvMsg() As Byte
            Dim Groups() As Byte
            Dim num_groups As Integer
            Dim mess_type As Short
            Dim endian_type As Integer

            p_receive = ""
            ' ReDim gives upper bounds, so RecvMsg holds MAX_MESSAGE_LENGTH + 1 bytes while the
            ' DLL is told MAX_MESSAGE_LENGTH, leaving a zero byte at the end for Byte2Str to stop
            ' on.
            ReDim RecvMsg(MAX_MESSAGE_LENGTH)
            ReDim Sender(MAX_GROUP_NAME)
            ReDim Groups(2 * MAX_GROUP_NAME)
            recv_str = ""
            ' Sender holds MAX_GROUP_NAME + 1 bytes and Groups 2 * MAX_GROUP_NAME + 1, room for the
            ' 2 groups below. Both are passed by their first element so the DLL fills the array.
            r = SP_receive(mbox, MyServiceType, Sender(0), 2, num_groups, Groups(0), mess_type, endian_type, MAX_MESSAGE_LENGTH, RecvMsg(0)) ' 2 is the max number of groups this process can receive messages from.
            ' REG_MEMB_MESS cause mess_len to length 140000! BUFFER_TOO_SHORT
            ' num_groups = MAX_GROUPS, 32! otherwise GROUPS_TOO_SHORT
            Byte2Str(RecvMsg, recv_str)
            ' Messages prefixed "@@" carry an ID and piece counters and must be joined before
            ' being returned.
            If Left(recv_str, 2) = "@@" Then ' This is a chat character
                p_receive = AddToCollection(recv_str)

            Else
                ' r holds the byte count from SP_receive, so with r = 5 and a buffer reading
                ' "hello" the result is "hello".
                p_receive = recv_str.Substring(0, r)
            End If


        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:p_receive", ex)
            p_receive = ""

        End Try
    End Function


    ''' <summary>
    ''' The private name adds the current minute and second to MY_ID, so a call at minute 7, second
    ''' 5 sends "API_NET75".
    ''' </summary>
    Public Sub JoinMailboxes()
        Try
            ' Receives the private group name from SP_connect; its value is not read afterwards.
            Dim PriGroup(MAX_GROUP_NAME + 2) As Byte
            If duringDesinit Then Exit Sub
            OutputDebugString(Now & " " & "JoinMailboxes " & m_SpreadConfiguration & vbCrLf)

            r = SP_connect(m_SpreadConfiguration, MY_ID & Now.Minute & Now.Second, 0, 0, mbox, PriGroup(0))
            If ValidateSpreadReturnValue(r, "SP_connect") = False Then
                Exit Sub
            End If
            r = SP_join(mbox, MY_JOIN_GROUP)
            ' This overwrites r from the first join, so the validation below sees only the second
            ' join's result.
            r = SP_join(mbox, "API_" & My.Computer.Name)

            If ValidateSpreadReturnValue(r, "SP_join") = False Then
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:JoinMailboxes", ex)
        Finally
        End Try
    End Sub

    Public Sub DesInit()
        Try
            If SpreadInit = False Then Exit Sub
            ' Cleared before disconnecting so myHttpSend stops sending, and so a second DesInit
            ' call exits at once. duringDesinit keeps a tick from reconnecting after the disconnect.
            SpreadInit = False
            duringDesinit = True
            ' Native errors here are swallowed so the timer is still disposed.
            Try
                r = SP_leave(mbox, MY_JOIN_GROUP)
                r = SP_disconnect(mbox)
            Catch ex As Exception

            End Try

            stateTimer.Dispose()

        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:DesInit", ex)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when myHttpSend gives Nothing, and also when an exception is caught, because
    ''' the function result keeps its default.
    ''' </summary>
    Public Function SpreadSend(ByVal Group As String, ByVal Buffer As String) As Boolean
        Try
            ' myHttpSend returns Nothing when not initialised, when the group is empty, when
            ' SP_multicast fails, or when sending throws.
            SpreadSend = (myHttpSend(Group, Buffer) IsNot Nothing)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:SpreadSend", ex)
        End Try
    End Function
#End Region
#Region "Private Sub"

    ''' <summary>
    ''' Returns the sent text on success, so callers test for Nothing rather than for content.
    ''' </summary>
    Private Function myHttpSend(ByVal group As String, ByVal Buffer As String) As String
        Try
            Dim send_str As String = Nothing
            Dim send_len As Long
            Dim sent As Long
            If SpreadInit = False Then
                Return send_str
            End If
            If group = "" Then Return send_str
            send_str = Buffer

            ' Counts bytes as the ANSI string will be marshalled, so "ab" gives 2, while a
            ' character whose Asc falls outside 0 to 255 adds 2.
            send_len = getLen(send_str)
            ' Sent with the SAFE_MESS service type and message type 0.
            sent = SP_multicast(mbox, SAFE_MESS, group, 0, send_len, send_str)
            If ValidateSpreadReturnValue(sent, "SP_multicast") = False Then
                Return Nothing
            End If
            Return send_str
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:myHttpSend", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A positive count counts as success for SP_multicast, only ACCEPT_SESSION (1) for SP_connect
    ''' and only 0 for SP_join; any other function name falls through and returns the default False.
    ''' </summary>
    Private Function ValidateSpreadReturnValue(ByVal r As Integer, ByVal SpreadFunction As String) As Boolean
        Try
            Select Case SpreadFunction
                Case "SP_multicast"
                    Select Case r
                        Case 0
                            Return False
                        Case Is > 0 ' Success
                            Return True
                        Case Is < 0
                            Return False

                    End Select
                Case "SP_connect"
                    Select Case r
                        Case ACCEPT_SESSION
                            Return True
                        Case Else
                            Return False
                    End Select
                Case "SP_join"
                    Select Case r
                        Case 0
                            Return True
                        Case Else
                            Return False
                    End Select
            End Select
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:ValidateSpreadReturnValue", ex)
        End Try
    End Function
    ''' <summary>
    ''' Collection indexes start at 1; when nothing matches, the default False is returned.
    ''' </summary>
    Private Function inSubnetCol(ByVal Subnet As String) As Boolean
        Try
            Dim i As Integer
            For i = 1 To ColSubnet.Count
                If ColSubnet.Item(i) = Subnet Then
                    Return True
                End If
            Next
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:inSubnetCol", ex)
        End Try
    End Function
    ''' <summary>
    ''' Chr converts each byte through the system code page, and the copy stops at the first zero
    ''' byte.
    ''' </summary>
    Private Sub Byte2Str(ByVal arrByte() As Byte, ByRef convertedString As String)
        Try

            Dim i As Integer
            convertedString = ""
            For i = 0 To arrByte.Length
                If arrByte(i) = 0 Then Exit For
                convertedString = convertedString & Chr(arrByte(i))
            Next
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:Byte2Str", ex)
        End Try
    End Sub
    Private Function AddToCollection(ByVal mess As String) As String
        Try
            Dim posIDseperator As Integer
            Dim ID As String
            Dim posPackageSeperator As Integer
            Dim buffSeq As Integer
            Dim buffMaxSeq As Integer
            Dim buffVal As String
            ID = ""
            buffVal = ""
            AddToCollection = ""
            posIDseperator = InStr(3, mess, "@@")
            posPackageSeperator = InStr(posIDseperator + 2, mess, "$$")
            If posPackageSeperator > 0 Then
                Dim posSequanceSeperator As Integer
                posSequanceSeperator = InStr(posIDseperator + 2, mess, "/")
                ' Mid returns strings here, and assignment to Integer converts them, so
                ' non-numeric counters raise an exception that is caught below.
                buffSeq = Mid(mess, posSequanceSeperator + 1, posPackageSeperator - posSequanceSeperator - 1)
                buffMaxSeq = Mid(mess, posIDseperator + 2, posSequanceSeperator - posIDseperator - 2)
                ID = Mid(mess, 3, posIDseperator - 3)
                Try
                    ' A missing key throws, which marks the first piece of this ID and starts from
                    ' "".
                    buffVal = RecvBuf.Item(ID)
                Catch ex As Exception
                    buffVal = ""
                End Try
                ' r - (posPackageSeperator + 1) is the number of bytes from the first payload
                ' character to the end of the received data.
                buffVal = buffVal + Mid(mess, posPackageSeperator + 2, r - (posPackageSeperator + 1))
            End If

            ' When index equals total, the joined text is returned and its entry dropped. Without
            ' "$$" both counters stay 0, so the result is "".
            If buffSeq = buffMaxSeq Then
                AddToCollection = buffVal
                If RecvBuf.Contains(ID) Then
                    RecvBuf.Remove(ID)
                End If
            Else
                ' A Collection item cannot be overwritten, so an existing entry is removed and
                ' re-added with the longer text.
                If buffMaxSeq > 1 AndAlso RecvBuf.Contains(ID) Then
                    RecvBuf.Remove(ID)
                End If
                RecvBuf.Add(buffVal, ID)
                AddToCollection = ""
            End If


        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:AddToCollection", ex)
            Return ""
        End Try
    End Function
    Private Function getLen(ByVal strMsg As String) As Long
        Try

            Dim lenT As Long
            Dim iA As Long
            Dim iT As Long
            lenT = 0
            For iT = 1 To Len(strMsg)
                iA = Asc(Mid(strMsg, iT, 1))
                If iA < 0 Or iA > 255 Then
                    lenT = lenT + 2
                Else
                    lenT = lenT + 1
                End If
            Next
            Return lenT
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:getLen", ex)
        End Try

    End Function
    ''' <summary>
    ''' Left-pads with "0" up to Length, so Zero(7) gives "07" and Zero(123) stays "123". Length =
    ''' Nothing equals 0 for Integer, so passing 0 also means 2.
    ''' </summary>
    Public Function Zero(ByVal s As Object, Optional ByVal Length As Integer = Nothing) As String
        Try
            If Length = Nothing Then
                Length = 2
            End If

            While Len(CStr(s)) < Length
                s = "0" & s.ToString
            End While

            Return s.ToString()

        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:Zero", ex)
            Return ""
        End Try

    End Function
#End Region
End Class
