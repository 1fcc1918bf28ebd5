' Keeps a TCP session to the server named in m_sServer on port 2022 and turns it into events,
' connection-state changes and blocking request/answer calls for the m_parent control. Three
' worker threads share the work. tr_Connect runs Connect, which reads the socket and hands each
' decoded block to GiveMsg. tr_Msg dequeues those blocks, and DecodeMsg cuts them into '.'-ended
' frames that become events (PackEvent, PackRecorderEvent), login replies or answers (PackAnswer),
' while tr_Command writes queued command lines to the same socket. The query properties register a
' clsCommand with clsCommandsMgr, queue its text and wait two or three seconds for
' clsCommandsMgr.Answer to fill it; all three loops stop on the one shared m_bStop flag, so
' Connect(sServer) and DisConnect start and stop them together.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Collections.ObjectModel

Public Class clsASClient
    ''' <summary>
    ''' Target of every RaiseOnEvent, RaiseOnConnectionStateChanged and RaiseOnMessage call; its
    ''' Retry flag is set by Connect(sServer) and cleared by DisConnect.
    ''' </summary>
    Private m_parent As ucZalreRio
    ''' <summary>
    ''' Worker threads started by the Enable* setters. A .NET Thread cannot be started a second
    ''' time, so those setters build a fresh Thread when Start on a finished one throws.
    ''' </summary>
    Private m_trConnect As System.Threading.Thread
    Private m_trMsg As System.Threading.Thread
    Private m_trCommand As System.Threading.Thread

    ''' <summary>
    ''' Raw text blocks passed from the socket reader (through GiveMsg) to tr_Msg. New wraps it in
    ''' Queue.Synchronized; m_mutex and m_evtMsgs add the empty-check and wait handshake on top of
    ''' that.
    ''' </summary>
    Private m_qMsgs As System.Collections.Queue
    ''' <summary>
    ''' Outgoing command lines, each ending in vbCr, written by Command in FIFO order; guarded by
    ''' m_mutexCommand and signalled through m_evtCommand.
    ''' </summary>
    Private m_qCommand As System.Collections.Queue
    Private m_qExpected As New System.Collections.Generic.Queue(Of String)
    Private m_mutex As System.Threading.Mutex
    ''' <summary>
    ''' Manual-reset, so it stays set until tr_Msg resets it under m_mutex after finding the queue
    ''' empty; a Set from GiveMsg therefore cannot be lost between tr_Msg's check and its wait.
    ''' </summary>
    Private m_evtMsgs As System.Threading.ManualResetEvent
    Private m_mutexCommand As New System.Threading.Mutex(False)
    Private m_evtCommand As New System.Threading.ManualResetEvent(False)
    Private m_timer As System.Threading.Timer
    ''' <summary>
    ''' One flag for all three loops: setting it through any Enable* setter ends the reader, the
    ''' message loop and the command loop the next time each one checks it.
    ''' </summary>
    Private m_bStop As Boolean = False
    Private m_bAlive As Boolean = True

    Private m_client As TcpClient
    ''' <summary>
    ''' Text received after the last '.' seen so far; DecodeMsg keeps it here until the rest of that
    ''' frame arrives in a later block.
    ''' </summary>
    Private m_sMsg As String = ""

    'Received Bytes
    Private m_nReceivedBytes As Long = 0

    'Sent Bytes
    Private m_nSentBytes As Long = 0

    'Start time 
    Private m_dstarttime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Lock object for TimeElapsed's reading of m_dstarttime.
    ''' </summary>
    Private m_objdstarttime As Object = New Object()

    'server name
    Private m_sServer As String

    'Command Manager
    Private m_CommandMgr As clsCommandsMgr

    ''' <summary>
    ''' Connection attempts finished since the last successful TcpClient creation, passed with each
    ''' state change. Connect resets it to 0 once the socket opens and tr_Connect adds one each time
    ''' Connect returns, so three refused connects in a row report 1, 2 and 3.
    ''' </summary>
    Private m_Count As Integer = 0

    Private m_dConnectTime As DateTime
    
    ''' <summary>
    ''' Matched with Contains in DecodeMsg on '*' notices; either text makes it raise DestroyAll for
    ''' ARCHIVESERVER.
    ''' </summary>
    Public Const cResetMsg As String = "Reset TVSServer connection(in 10 second later)"
    Public Const cReconnectMsg As String = "Reconnect TVSServer connection(in 10 second later)"

    ''' <summary>
    ''' Time since the last welcome notice set m_dstarttime, as hh:mm:ss with a day prefix once a
    ''' full day has passed; before any welcome it is "00:00:00". For 1 day, 2 h, 3 min and 4 s it
    ''' returns "1day(s) and 02:03:04"; t.Hours is only the hours part of the span, so it stays
    ''' between 0 and 23.
    ''' </summary>
    Public ReadOnly Property TimeElapsed() As String
        Get
            SyncLock m_objdstarttime
                Try
                    If m_dstarttime = DateTime.MinValue Then
                        Return "00:00:00"
                    End If

                    Dim t As TimeSpan = Now() - m_dstarttime

                    If t.Days > 0 Then
                        Return t.Days.ToString + "day(s) and " + t.Hours.ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")

                    Else
                        Return t.Hours.ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")

                    End If

                Catch ex As Exception
                    Return "Error:" + ex.Message

                End Try

            End SyncLock

        End Get

    End Property


    ''' <summary>
    ''' Bytes read since the last welcome notice; the reader adds to it with Interlocked.Add and
    ''' DecodeMsg zeroes it on the welcome.
    ''' </summary>
    Public ReadOnly Property nReceivedBytes() As Long
        Get
            Return m_nReceivedBytes
        End Get
    End Property

    Public ReadOnly Property nSentBytes() As Long
        Get
            Return m_nSentBytes
        End Get
    End Property


    ''' <summary>
    ''' Get reports whether the connection thread is running. Set True clears m_bStop, sets
    ''' ucZalreRio.This.Retry and starts tr_Connect if it is not alive. Set False raises m_bStop,
    ''' closes m_client so a stream.Read blocked in Connect fails and ends its loop, raises
    ''' DestroyAll and waits at most one second for the thread.
    ''' </summary>
    Public Property EnableConnection() As Boolean
        Get
            Return m_trConnect.IsAlive
        End Get

        Set(ByVal value As Boolean)
            If value Then
                ucZalreRio.This.Retry = True
                m_bStop = False

                If Not m_trConnect.IsAlive Then
                    Try
                        ' Start throws on a thread that has already run, so the catch replaces it
                        ' with a new Thread on tr_Connect and starts that one instead.
                        m_trConnect.Start()
                    Catch ex As Exception
                        m_trConnect = New Threading.Thread(AddressOf tr_Connect)
                        Try
                            m_trConnect.Start()
                        Catch ex3 As Exception
                        End Try
                    End Try
                End If


            Else
                m_bStop = True
                Try
                    ' Any exception here, including a Nothing m_client before the first connect,
                    ' skips the m_Count reset and the DestroyAll raise below.
                    m_client.Close()
                    m_Count = 0
                    m_parent.RaiseOnEvent(EventType.DestroyAll, "ARCHIVESERVER", -1, -1, "", "", "", "")

                Catch ex As Exception

                End Try
                If m_trConnect.IsAlive Then
                    m_trConnect.Join(1000)
                End If
            End If


        End Set

    End Property

    ''' <summary>
    ''' Get reports whether tr_Msg is running. Set False raises m_bStop and sets m_evtMsgs so a
    ''' tr_Msg blocked on an empty queue wakes, sees the flag and exits; then it waits up to one
    ''' second for that thread.
    ''' </summary>
    Public Property EnableMsg() As Boolean
        Get
            Return m_trMsg.IsAlive
        End Get

        Set(ByVal value As Boolean)
            If value Then
                m_bStop = False

                If Not m_trMsg.IsAlive Then
                    Try
                        m_trMsg.Start()
                    Catch ex As Exception
                        m_trMsg = New Threading.Thread(AddressOf tr_Msg)
                        Try
                            m_trMsg.Start()
                        Catch ex2 As Exception

                        End Try
                    End Try
                End If

            Else
                m_bStop = True
                m_evtMsgs.Set()
                If m_timer IsNot Nothing Then
                    m_timer.Dispose()
                End If
                If EnableMsg Then
                    m_trMsg.Join(1000)
                End If

            End If
        End Set

    End Property

    Public Property Server() As String
        Get
            Return m_sServer
        End Get
        Set(ByVal value As String)
            m_sServer = value
        End Set
    End Property

    ''' <summary>
    ''' Same start and restart pattern for tr_Command. Set False wakes the writer through
    ''' m_evtCommand and empties the answer manager's pending list. Callers already waiting on a
    ''' removed clsCommand are not signalled by that, and they return after their own timeout with
    ''' its unanswered text.
    ''' </summary>
    Public Property EnableCommands() As Boolean
        Get
            Return m_trCommand.IsAlive
        End Get
        Set(ByVal value As Boolean)
            If value Then
                m_bStop = False

                If Not m_trCommand.IsAlive Then
                    Try
                        m_trCommand.Start()
                    Catch ex As Exception
                        m_trCommand = New Threading.Thread(AddressOf tr_Command)
                        Try
                            m_trCommand.Start()
                        Catch ex2 As Exception

                        End Try
                    End Try
                End If
            Else
                m_bStop = True
                m_evtCommand.Set()

                Me.m_CommandMgr.ClearCommands()

                If EnableCommands Then
                    m_trCommand.Join(1000)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pattern shared by the query properties below. AddCommand registers the text with
    ''' m_CommandMgr and queues it, WaitOne blocks this caller for up to two seconds, and Answer is
    ''' whatever clsCommandsMgr.Answer stored by then. With no matching reply in time the result is
    ''' clsCommand.NoAnswer ("No Answer."), and the record stays pending until it is answered or
    ''' dropped by the 50-second timer. "UnKnown" comes back only when AddCommand gives Nothing or
    ''' something throws.
    ''' </summary>
    Public ReadOnly Property About() As String
        Get
            Try
                ' No server prefix and no ':', so CheckAnswer accepts a reply to it only from a
                ' source whose name, with spaces removed, is ARCHIVESERVER, and it does so through
                ' CheckArchiveServerAnswers.
                Dim cmd As clsCommand = AddCommand("ABOUT?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Default property taking recorder, card, channel, dtmf and reference. The wire text is
    ''' "recorder:USERDTMF(card,channel,dtmf)!" and its reply is matched by the USERDTMF key in
    ''' CheckAnswer; sRefrence is not part of it.
    ''' </summary>
    Default Public ReadOnly Property UserDTMF(ByVal sRecorder As String, ByVal sCard As String, ByVal sChannel As String, ByVal sDTMF As String, ByVal sRefrence As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sRecorder + ":USERDTMF(" + sCard + "," + sChannel + "," + sDTMF + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Reads use the spelling GETVOXSENSITIVITY while the setter below sends VOXSENSIVITY.
    ''' CheckAnswer has a separate key for each, and neither key is a substring of the other.
    ''' </summary>
    Public ReadOnly Property GetVoxSensivity(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String
        Get
            Try

                Dim cmd As clsCommand = AddCommand(sServer + ":GETVOXSENSITIVITY(" + sCardid + "," + sChannelId + ")?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' The wire order is card, channel, average, sensitivity, which differs from the order of this
    ''' property's parameters.
    ''' </summary>
    Public ReadOnly Property SetVoxSensivity(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sVoxSensivity As String, ByVal sVoxAvg As String) As String
        Get
            Try

                Dim cmd As clsCommand = AddCommand(sServer + ":VOXSENSIVITY(" + sCardid + "," + sChannelId + "," + sVoxAvg + "," + sVoxSensivity + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Sends server:SLIENCETIMEOUT(card,channel,value)!; the reply must contain SLIENCETIMEOUT,
    ''' compared case-insensitively, to be accepted.
    ''' </summary>
    Public ReadOnly Property SetSlienceTimeOut(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sSlienceTimeOut As String) As String
        Get
            Try

                Dim cmd As clsCommand = AddCommand(sServer + ":SLIENCETIMEOUT(" + sCardid + "," + sChannelId + "," + sSlienceTimeOut + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' GETLOGS(ip) carries no server prefix, so only a reply from the ARCHIVESERVER source that
    ''' contains GETLOGS can answer it.
    ''' </summary>
    Public ReadOnly Property GetLogs(ByVal sIP As String) As String

        Get
            Try

                Dim cmd As clsCommand = AddCommand("GETLOGS" + "(" + sIP + ")")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property PerFormance(ByVal sServer As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":PERFORMANCE?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property About(ByVal sServer As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":ABOUT?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property Time() As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand("TIME?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' An empty sServer falls back to the unprefixed TIME? query; a Nothing sServer throws on
    ''' Length and gives "UnKnown".
    ''' </summary>
    Public ReadOnly Property Time(ByVal sServer As String) As String
        Get
            Try
                Dim cmd As clsCommand
                If sServer.Length > 0 Then
                    cmd = AddCommand(sServer + ":TIME?")
                Else
                    cmd = AddCommand("TIME?")
                End If

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, False)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' CheckArchiveServerAnswers removes the spaces, so this is looked up as CLIENTSLIST? and
    ''' accepts a reply containing CLIENTS LIST.
    ''' </summary>
    Public ReadOnly Property ClientsList() As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand("CLIENTS LIST?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property OnlineInfo(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String
        Get


            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":ONLINEINFO(" + sCardid + "," + sChannelId + ")?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)
                    Dim str As String = cmd.Answer
                    If str.Contains("Ref") Then
                        Try

                            Dim sparr() As String
                            Dim sp() As String = str.Split(New Char() {vbCr})
                            ' Fewer than 13 lines, or a line without ':', throws into the inner
                            ' catch, and the text is returned as received.
                            sparr = sp(12).Split(New Char() {":"c})

                            Dim sRef As String = sparr(1)
                            ' Dashes go in at 9, 14 and 18, each index counted after the earlier
                            ' inserts: a 20-character value ABCDEFGHIJKLMNOPQRST becomes
                            ' ABCDEFGHI-JKLM-NOP-QRST. A value of 6 to 15 characters makes one of
                            ' the Inserts throw before any replacement has been made.
                            If sRef.Length > 5 Then
                                sRef = sRef.Insert(9, "-")
                                sRef = sRef.Insert(14, "-")
                                sRef = sRef.Insert(18, "-")
                                str = str.Replace(sparr(1), sRef)
                            End If
                            sparr = sp(5).Split(New Char() {":"c})
                            Dim sTime As String = sparr(1)
                            ' Every lowercase t and p is removed from the line-5 value, which is
                            ' then substituted across the whole reply in the same way.
                            sTime = sTime.Replace("t", "").Replace("p", "")
                            str = str.Replace(sparr(1), sTime)
                        Catch ex As Exception

                        End Try
                    End If
                    Return str
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property CardSetting(ByVal sServer As String, ByVal sCardid As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":CARDSETTING(" + sCardid + ")?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property ChannelSetting(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":CHANNELSETTING(" + sCardid + "," + sChannelId + ")?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Queued with SendCommand, which registers nothing with m_CommandMgr, so "SUCCESS" only means
    ''' the text was queued; no reply is awaited.
    ''' </summary>
    Public ReadOnly Property SetDisWatcher(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sMode As String) As String
        Get
            Try
                SendCommand(sServer + ":DISWATCHER(" + sCardid + "," + sChannelId + "," + sMode + ")!")
                Return "SUCCESS"
            Catch ex As Exception
                Return "UnKnown"
            End Try

        End Get

    End Property

    Public ReadOnly Property ShowDC(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String
        Get
            Try
                Dim cmd As clsCommand = Nothing

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Waits three seconds instead of two. A reply containing CARDS: is also turned by PackAnswer
    ''' into a RefreshServerState event carrying the card list.
    ''' </summary>
    Public ReadOnly Property CardsList(ByVal sServer As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":CARDS?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(3000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' The second argument of ALLCHANNELSSTATUS is fixed at 1, and this query also waits three
    ''' seconds.
    ''' </summary>
    Public ReadOnly Property AllChannelStatus(ByVal sServer As String, ByVal CardNum As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":ALLCHANNELSSTATUS(" + CardNum + ",1)?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(3000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Sends CARDSSTRUCT, whose reply must contain CARDS STRUCT: for CheckAnswer to accept it.
    ''' </summary>
    Public ReadOnly Property CardInfo(ByVal sServer As String, ByVal sCardid As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":CARDSSTRUCT(" + sCardid + ")?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' CheckAnswer matches the reply to this command through its SAVEMODE key.
    ''' </summary>
    Public ReadOnly Property SetSaveMode(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sMode As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":SAVEMODE(" + sCardid + "," + sChannelId + "," + sMode + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Unprefixed, so it is answered through CheckArchiveServerAnswers with the SERVERS STATUS
    ''' keyword. PackAnswer also reacts to a reply containing "Archive Server RECORDS SERVERS
    ''' STATUS" by raising RefreshServerState and sending Cards? for each server listed as
    ''' connected.
    ''' </summary>
    Public ReadOnly Property ServersStatus() As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand("SERVERSSTATUS?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get



    End Property

    ''' <summary>
    ''' Runs on the tr_Connect thread and returns only when the session ends. It clears unsent
    ''' command lines, opens a TcpClient to m_sServer, then reads until m_bStop, a zero-byte read or
    ''' a read error, decoding each block with code page 1256 and queuing the text through GiveMsg.
    ''' Only ArgumentNullException and SocketException are caught here; any other failure goes up to
    ''' tr_Connect, which reports Errored.
    ''' </summary>
    Public Sub Connect()
        Try
            ' Buffer for the received bytes.
            Dim data As [Byte]()


            Dim port As Integer = 2022

            ' Lines queued while disconnected are dropped here, so the login exchange starts on an
            ' empty queue; the pending answer records in m_CommandMgr are left untouched.
            ClearCommands()

            ' Create a TcpClient.
            ' Note, for this client to work you need to have a TcpServer 
            ' connected to the same address as specified by the server, port
            ' combination.


            m_client = New TcpClient(Me.m_sServer, port)

            ' Get a client stream for reading and writing.
            Dim stream As NetworkStream = m_client.GetStream()

            ' New Byte(256) has 257 elements (0 to 256), so each Read returns at most 257 bytes. A
            ' block can end inside a frame, which DecodeMsg handles by carrying the remainder in
            ' m_sMsg.
            data = New [Byte](256) {}

            ' String to store the response.
            Dim responseData As [String] = [String].Empty

            ' Read the first batch of the TcpServer response bytes.
            Dim bytes As Int32
            ' Reached only after the socket opened, so a successful connection restarts the
            ' attempt count that tr_Connect reports.
            m_Count = 0
            While Not m_bStop

                Try
                    bytes = stream.Read(data, 0, data.Length)

                    'Received bytes
                    If bytes = 0 Then
                        ' A zero-byte Read means the remote side closed the stream.
                        Exit While
                    End If

                    Interlocked.Add(m_nReceivedBytes, bytes)

                    responseData = System.Text.Encoding.GetEncoding(1256).GetString(data, 0, bytes)
                    GiveMsg(responseData)
                Catch ex As Exception
                    Exit While
                End Try


            End While

            Try
                m_client.Close()
            Catch ex As Exception

            End Try

        Catch e As ArgumentNullException
            ' A refused or unreachable host ends up here, so Connect returns normally and
            ' tr_Connect counts it as one more attempt.
            Console.WriteLine("ArgumentNullException: {0}", e)
        Catch e As SocketException
            Console.WriteLine("SocketException: {0}", e)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the reader with each decoded block. Enqueue and Set happen under m_mutex, so
    ''' tr_Msg cannot reset the event between them; any failure is swallowed and the block is lost.
    ''' </summary>
    Public Sub GiveMsg(ByVal st As String)
        Try

            SyncLock m_evtMsgs
                m_mutex.WaitOne()
                m_qMsgs.Enqueue(st)
                m_evtMsgs.Set()
                m_mutex.ReleaseMutex()
            End SyncLock
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Maps a trimmed event name to EventType. A name containing CARDDETACHED anywhere counts as a
    ''' detach before the exact matching below; the second parameter is not read.
    ''' </summary>
    Private Function GetEventType(ByVal str As String, ByVal t As String) As EventType
        Dim sT1 As String = Trim(str)

        If sT1.Contains("CARDDETACHED") Then
            Return EventType.DetachCard
        End If

        ' Exact, case-sensitive match on the trimmed name. Anything not listed is Unknown, and
        ' PackEvent and PackRecorderEvent drop it, except for the ConnectionChange handling in
        ' PackRecorderEvent.
        Select Case sT1
            Case "DOWNLOADTMS"
                Return EventType.DownloadTMS

            Case "LEDSTATECHANGED"
                Return EventType.LEDStateChanged

            Case "CARDDETACHED"
                Return EventType.DetachCard

            Case "CARDERROR"
                Return EventType.DetachCard
            Case "CARDATTACHED"
                Return EventType.AttachCard
            Case "CARDREATTACHED"
                Return EventType.AttachCard

            Case "DOWNLOADFIRMAWARE" 'WRONG SPELLED FIREWARE
                Return EventType.DownloadFirmware
            Case "DOWNLOADFIRMWARE"
                Return EventType.DownloadFirmware

            Case "USERDTMF"
                Return EventType.UserDTMF

            Case "HOOKLEVELCHANGED"
                Return EventType.HookLevelChanged

            ' This case has no Return, so the Select ends and the final Return gives Unknown.
            Case "CARDREFINDED" 'we dont want to refresh here

            Case "INCTESTERROR"
                Return EventType.Unknown

            Case "FPGALOOPBACKCHANGED"
                Return EventType.FpgaLoopbackChanged
            Case "WATCHDOGTIMERSTATE"
                Return EventType.WatchDogTimerStateChanged
            Case "CARDETACHED"
                Return EventType.DetachCard
            Case "STARTSAVE"
                Return EventType.StartSave

            Case "STOPSAVE"
                Return EventType.StopSave

            Case "DTMFDETECT"
                Return EventType.Dialling
            Case "CID"
                Return EventType.Cid

            Case "SENDMODECHANGED"
                Return EventType.SendmodeChanged
            Case "RINGTIMEOUT"
                Return EventType.RingTimeout

            Case "READWRITEMODE"
                Return EventType.ReadWriteMode

            Case "SAVEMODECHANGED"
                Return EventType.SaveModechanged


            Case "DXSNOTFIND"
                Return EventType.DxsNotFind
            Case "OFFHOOK"

                Return EventType.OffHook

            Case "ONHOOK"

                Return EventType.OnHook

            Case "PULSEDETECT"

                Return EventType.PulseDetect

            Case "SUBSCRIBERDETECT"

                Return EventType.SubscriberDetect

            Case "RINGTIMEOUT"

                Return EventType.RingTimeout
            Case "RING"
                Return EventType.Ringing
            Case "MessageSending"
                Return EventType.GetMassage
            Case "FindContact"
                Return EventType.Unknown
            Case "FindContactName"
                Return EventType.FindContact
            Case "UpdatePhoneBookN"
                Return EventType.Unknown
            Case "UpdateRecords"
                Return EventType.UpdatePhoneBook
            Case "ConnectionChange"
                Return EventType.ConnectionChanged
            Case Else
                Return EventType.Unknown
        End Select

        Return EventType.Unknown

    End Function

    ''' <summary>
    ''' Connection loop: report Connecting, run one session with Connect, then report DisConnected
    ''' and DestroyAll and pause before the next try. The pause is 101 steps of 50 ms, about 5 s,
    ''' and ends early when m_bStop is set or ucZalreRio.This.Retry turns False. In that second case
    ''' it reports DisConnected and sets m_bStop, which also stops the other two loops.
    ''' </summary>
    Private Sub tr_Connect()
        While Not m_bStop
            Try
                m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.Connecting, m_Count)
                Connect()
                ' Incremented whether the session ended normally or the connect failed inside
                ' Connect with one of the exceptions it catches.
                m_Count += 1

                ' A stop requested during the session skips the DisConnected and DestroyAll raises
                ' that follow.
                If m_bStop Then
                    Exit Sub
                End If
                m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.DisConnected, m_Count)
                m_parent.RaiseOnEvent(EventType.DestroyAll, "ARCHIVESERVER", -1, -1, "", "", "", "")
                System.Threading.Thread.Sleep(100)

                If m_bStop Then
                    Try
                        m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.DisConnected, m_Count)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If

            Catch ex As Exception
                ' If Connect itself throws, this path is taken before the increment, so m_Count
                ' stays unchanged for that attempt.
                m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.Errored, m_Count)
            End Try

            Try
                m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.Connecting, m_Count)
                For i As Integer = 0 To 100
                    If m_bStop Then
                        Exit Sub
                    End If

                    If Not ucZalreRio.This.Retry Then
                        m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.DisConnected, m_Count)
                        m_bStop = True
                        Exit Sub
                    End If
                    System.Threading.Thread.Sleep(50)

                Next
            Catch ex As Exception

            End Try

        End While

    End Sub

    ''' <summary>
    ''' Builds a display name from card and channel text. Card text that CInt cannot read becomes 0,
    ''' and spaces are removed from the channel: ("03", "1 2") gives "Card 3 Channel 12", and ("x",
    ''' "4") gives "Card 0 Channel 4". A Nothing ch throws on Replace, and the outer catch returns
    ''' the inputs unchanged.
    ''' </summary>
    Public Function GetChannelName(ByVal c As String, ByVal ch As String) As String
        Try

            Dim nC As Integer = 0

            Try
                nC = CInt(c)
            Catch ex As Exception

            End Try

            Return "Card " + nC.ToString + " Channel " + ch.Replace(" ", "")

        Catch ex As Exception
            Return "Card " + c + " Channel " + ch
        End Try

    End Function

    ''' <summary>
    ''' Handles event frames from every source except ARCHIVESERVER. The type name is read from
    ''' st(0), and for frames of up to six fields the card and channel come from st(2) and st(3).
    ''' Unknown and UpdatePhoneBook types are dropped after the ConnectionChange check; the rest
    ''' raise one event plus, for some types, a follow-up refresh.
    ''' </summary>
    Private Sub PackRecorderEvent(ByVal s As String, ByVal st() As String, ByVal sRServer As String)

        Dim Et As EventType = GetEventType(st(0), st(4))

        ' A detach is card-level: only the card number is sent and the channel is -1. A
        ' non-numeric st(2) throws out of PackRecorderEvent and DecodeMsg drops the frame. A
        ' failure inside the raise falls through to the generic path below.
        If Et = EventType.DetachCard Then
            Dim c As Integer = CInt(st(2))

            Try
                m_parent.RaiseOnEvent(Et, sRServer, CShort(c), -1, "", "", "", "")
                Exit Sub
            Catch ex As Exception

            End Try
        End If

        ' Recognises a ConnectionChange in st(2) by the text of st(4). DisConnected is tested
        ' first because it also contains Connected. Card and channel become "0" so that the CShort
        ' conversions and GetChannelName below succeed.
        If Et = EventType.Unknown Then
            If st(2).Contains("ConnectionChange") Then
                If st(4).Contains("DisConnected") Then
                    Et = EventType.DisConnectARecorder
                ElseIf st(4).Contains("Connected") Then
                    Et = EventType.ConnectRecorder
                End If
                st(2) = "0"
                st(3) = "0"
            End If

        End If
        ' Unknown and UpdatePhoneBook fall through to the Return; every other type jumps to SKP
        ' and is raised.
        Select Case Et
            Case EventType.Unknown
            Case EventType.UpdatePhoneBook
            Case Else
                GoTo SKP
        End Select


        Return
SKP:
        Dim sAChannel As String = GetChannelName(st(2), st(3))

        ' Field layouts: more than six fields raise text st(3) and extra st(6), with card and
        ' channel from st(0) and st(1). Exactly six fields raise st(4) twice once LF and CR are
        ' stripped, or st(4) with st(5) twice when st(4) is then empty. Four or five fields raise
        ' st(4) twice. A CShort on non-numeric text throws out to DecodeMsg, which drops the
        ' frame.
        If st.Length > 5 Then

            If st(5).Length > 0 Then
                st(3) = st(3).Replace("***", "")
            End If
            If st.Length > 6 Then

                If Et = EventType.FindContact Then
                    sRServer = st(5)
                    m_parent.RaiseOnEvent(Et, sRServer, CShort(st(0)), CShort(st(1)), sAChannel, st(3), st(6), "")
                Else
                    m_parent.RaiseOnEvent(Et, sRServer, CShort(st(0)), CShort(st(1)), sAChannel, st(3), st(6), "")
                End If
            Else

                st(4) = st(4).Replace(vbLf, "")
                st(4) = st(4).Replace(vbCr, "")
                If st(4).Length > 0 Then
                    m_parent.RaiseOnEvent(Et, sRServer, CShort(st(2)), CShort(st(3)), sAChannel, st(4), st(4), "")
                Else

                    m_parent.RaiseOnEvent(Et, sRServer, CShort(st(2)), CShort(st(3)), sAChannel, st(4), st(5), st(5))
                End If
            End If
        ElseIf st.Length > 3 Then

            ' Download and attach events are card-level here, so the channel number passed is 0.
            If Et = EventType.DownloadFirmware OrElse Et = EventType.Downloadfpga OrElse Et = EventType.DownloadStart OrElse Et = EventType.DownloadStop OrElse Et = EventType.DownloadTMS OrElse Et = EventType.AttachCard Then
                m_parent.RaiseOnEvent(Et, sRServer, CShort(st(2)), 0, sAChannel, st(4), st(4), "")
            Else


                m_parent.RaiseOnEvent(Et, sRServer, CShort(st(2)), CShort(st(3)), sAChannel, st(4), st(4), "")


            End If

        End If

        ' Save and hook changes also ask the parent to refresh that channel, passing st(2) and
        ' st(3) as text.
        If (Et = EventType.StartSave OrElse Et = EventType.StopSave OrElse Et = EventType.OnHook OrElse Et = EventType.RingSave OrElse Et = EventType.CidSave OrElse Et = EventType.OnlineplayStarted OrElse Et = EventType.OnlineplayStoped OrElse Et = EventType.OffHook OrElse Et = EventType.IgnoreSave) Then
            m_parent.RaiseOnEvent(EventType.RefreshChannelState, sRServer, st(2), st(3), "", st(4), "", "")

        Else
            ' A card of "0", as set for ConnectionChange frames, refreshes the whole server with
            ' st(4) as text; any other number refreshes only that card, with channel -1.
            If Et = EventType.ConnectionChanged OrElse Et = EventType.AttachCard Then
                If st(2) = "0" Then
                    m_parent.RaiseOnEvent(EventType.RefreshServerState, sRServer, 0, 0, 0, st(4), "", "")
                Else
                    m_parent.RaiseOnEvent(EventType.RefreshServerState, sRServer, CShort(st(2)), -1, "", "", "", "")
                End If
            End If


        End If

        ' An off-hook with more than two characters of text also raises SubscriberDetect carrying
        ' that text.
        If Et = EventType.OffHook Then
            If st(4).Length > 2 Then
                m_parent.RaiseOnEvent(EventType.SubscriberDetect, sRServer, CShort(st(2)), CShort(st(3)), sAChannel, st(4), "", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point for a '**' frame once its markers are cut. Fields are split on '|', frames with
    ''' fewer than four fields are ignored, and sServer from GetServer decides between the
    ''' ARCHIVESERVER layout here and PackRecorderEvent. Events handled here are raised with the
    ''' Server property as their source, not with the tag.
    ''' </summary>
    Private Sub PackEvent(ByVal s As String, ByVal sServer As String)

        Dim st As String() = s.Split(New Char() {"|"c})

        If st.Length < 4 Then
            Exit Sub
        End If
        ' A four-field frame carries no text: an empty st(4) stands in for it.
        If st.Length = 4 Then
            ReDim Preserve st(4)
            st(4) = ""
        End If

        ' Only a tag of exactly "ARCHIVESERVER" takes this branch. Every other tag, including the
        ' untagged "Archive Server", goes to PackRecorderEvent.
        If sServer = "ARCHIVESERVER" Then
            Dim Et As EventType = GetEventType(st(2), st(3))

            Select Case Et
                Case EventType.Unknown
                Case EventType.UpdatePhoneBook
                Case Else
                    GoTo SKP
            End Select

            Return
SKP:
            ' The channel name and the card and channel numbers raised always come from st(0)/st(1);
            ' st(2) holds the type name.
            Dim sAChannel As String = GetChannelName(st(0), st(1))

            ' Field layouts match PackRecorderEvent's: more than six fields give st(3) and st(6);
            ' exactly six give the cleaned st(4) alone, or st(5) beside it when st(4) is empty;
            ' five give st(4) twice.
            If st.Length > 5 Then

                If st(5).Length > 0 Then
                    st(3) = st(3).Replace("***", "")
                End If

                If st.Length > 6 Then

                    If Et = EventType.FindContact Then
                        sServer = st(5)

                        m_parent.RaiseOnEvent(Et, Server, CShort(st(0)), CShort(st(1)), sAChannel, st(3), st(6), "")


                    Else

                        m_parent.RaiseOnEvent(Et, Server, CShort(st(0)), CShort(st(1)), sAChannel, st(3), st(6), "")
                    End If
                Else

                    st(4) = st(4).Replace(vbLf, "")
                    st(4) = st(4).Replace(vbCr, "")
                    If st(4).Length > 0 Then

                        m_parent.RaiseOnEvent(Et, Server, CShort(st(0)), CShort(st(1)), sAChannel, st(4), "", "")


                    Else
                        m_parent.RaiseOnEvent(Et, Server, CShort(st(0)), CShort(st(1)), sAChannel, st(4), st(5), "")


                    End If
                End If

            Else
                If st.Length > 3 Then
                    m_parent.RaiseOnEvent(Et, Server, CShort(st(0)), CShort(st(1)), sAChannel, st(4), st(4), "")
                End If
            End If

        Else

            PackRecorderEvent(s, st, sServer)

        End If

    End Sub

    Private Sub MyNormalize(ByRef smsg As String)
        Dim j As Integer = smsg.IndexOf(vbNullChar)

        While j = 0 And smsg.Length > 0

            If smsg(j) = vbLf Or smsg(j) = vbCr Then
                smsg = smsg.Remove(j, 1)
            Else
                Exit Sub
            End If
            j = smsg.IndexOf(vbNullChar)


        End While
    End Sub

    ''' <summary>
    ''' Runs on every frame that is neither an event nor a '*' notice. First it offers the text to
    ''' m_CommandMgr, which may complete one or more waiting query properties. Then it looks for two
    ''' reports that drive further refreshes. Failures are swallowed.
    ''' </summary>
    Private Sub PackAnswer(ByVal sServer As String, ByVal s As String)
        Try

            m_CommandMgr.Answer(sServer, s)

            ' A card-list reply, for example the one to a Cards? sent below, becomes a
            ' RefreshServerState event carrying the list without its CARDS: prefix and LF
            ' characters.
            If s.Contains("CARDS:") Then
                m_parent.RaiseOnEvent(EventType.RefreshServerState, sServer, -1, -1, "", s.Replace("CARDS:", "").Replace(vbLf, ""), "", "")

            ElseIf s.Contains("Archive Server RECORDS SERVERS STATUS") Then
                Try
                    Dim sarr() As String
                    Dim saa() As String
                    Dim sa As String
                    ' The report is upper-cased, its heading and LFs are removed, and it is cut
                    ' into lines at CR. Each line is read as comma-separated fields, with the
                    ' server name in field 0 before its first colon.
                    sarr = s.ToUpper.Replace("ARCHIVE SERVER RECORDS SERVERS STATUS:", "").Replace(vbLf, "").Split(New Char() {vbCr})

                    For i As Integer = 0 To sarr.Length - 1
                        If sarr(i).Length > 2 Then
                            saa = sarr(i).Split(New Char() {","c})
                            If saa.Length > 1 Then
                                ' Contains is a substring test on the second field; lines of two
                                ' characters or fewer, and lines with a single field, are skipped.
                                If saa(1).Contains("CONNECTED") Then

                                    ' For a line "HOST A:7, CONNECTED", sa is "HOSTA": the part
                                    ' before the colon with its spaces removed.
                                    sa = saa(0).Split(New Char() {":"c})(0)
                                    sa = sa.Replace(" ", "")

                                    m_parent.RaiseOnEvent(EventType.RefreshServerState, sa, -1, -1, "", "", "", "")
                                    ' Sent without a clsCommand, so nothing waits on it; its
                                    ' CARDS: reply comes back through the branch above.
                                    SendCommand(sa + ":Cards?")
                                End If
                            End If


                        End If
                    Next
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits the routing tag off the front of a frame and returns the source name, upper-cased. A
    ''' frame with '&gt;' is split once at '=': "srv$2&gt;=CARDS:1" gives server "SRV.2" and message
    ''' "CARDS:1". A frame with '&lt;' and no '&gt;' is split once at '-', and '&lt;' is removed
    ''' from the message. A frame with neither keeps its text and gets the name "Archive Server". If
    ''' the split does not give two parts, the name is empty and the message is left as it was.
    ''' </summary>
    Private Function GetServer(ByRef smsg As String, ByRef bOut As Boolean) As String
        Dim sp1() As String
        Dim sp2() As String

        Dim sServer As String = ""

        Try
            If smsg.Contains(">") Then
                sp1 = smsg.Split("=", 2, StringSplitOptions.RemoveEmptyEntries)
                bOut = True
                If sp1.Length = 2 Then
                    smsg = sp1(1).Replace(">", "")
                    sServer = Trim(UCase(sp1(0)).Replace(">", ""))
                End If


            ElseIf smsg.Contains("<") Then
                sp2 = smsg.Split("-", 2, StringSplitOptions.RemoveEmptyEntries)
                bOut = False

                If sp2.Length = 2 Then
                    smsg = sp2(1).Replace("<", "")
                    sServer = Trim(UCase(sp2(0)))
                End If

            Else
                bOut = True
                sServer = "Archive Server"
            End If

        Catch ex As Exception

        End Try

        Try

            ' Frames were already cut at '.', so a dotted name can only arrive with '$' in place
            ' of each dot; the dots are restored here, after the upper-casing.
            sServer = sServer.Replace("$", ".")
        Catch ex As Exception

        End Try

        Return sServer
    End Function


    ''' <summary>
    ''' Appends a received block to m_sMsg and handles every complete frame, meaning each piece
    ''' before the last '.'. The text after the last '.' stays in m_sMsg for the next block: with
    ''' m_sMsg "A.B.C" the pieces A and B are handled and "C" is kept, and a block ending in '.'
    ''' leaves m_sMsg empty. Each frame's failure is caught on its own, so one bad frame does not
    ''' stop the others.
    ''' </summary>
    Private Sub DecodeMsg(ByVal sM As String)
        Dim bOut As Boolean = True
        Dim j As Integer = -1
        Dim st As String = ""
        Dim sp As String()
        Dim sServer As String = ""

        Dim mt As enmMsgType = enmMsgType.Unknown

        'Concate MSG 
        m_sMsg += sM

        sp = m_sMsg.Split(New Char() {"."c})
        ' UBound - 1 skips the last piece, the incomplete remainder; with no '.' in m_sMsg the
        ' loop runs zero times.
        For i As Integer = LBound(sp) To UBound(sp) - 1
            Try

                st = sp(i)

                ' Leading spaces, LF and CR are stripped, always leaving at least one character,
                ' so that GetServer and the '*' tests below see the frame's first real character.
                While st.Length > 1 AndAlso (st.Chars(0) = " "c OrElse st.Chars(0) = vbLf OrElse st.Chars(0) = vbCr)
                    st = st.Substring(1, st.Length - 1)
                End While

                sServer = GetServer(st, bOut)

                ' String.Normalize applies Unicode form C, so composed and decomposed forms of a
                ' character compare equal in the tests below.
                st = st.Normalize()


                MyNormalize(st)
                MyNormalize(sServer)
                bOut = True

                If st Is Nothing Then
                    Continue For
                End If

                If st.Length < 1 Then
                    Continue For
                End If
                ' Check event marker
                Dim il As Integer = -1
                ' '**' is tested before '*' because every event frame also starts with '*'. The
                ' event markers are then cut: the leading two characters and every '***' run.
                If st.StartsWith("**") Then
                PackEventFrame:
                    st = st.Remove(0, 2)
                    st = st.Replace("***", "")
                    mt = enmMsgType.Event
                    PackEvent(st, sServer)
                ElseIf st.StartsWith("*") Then
                    ' Login prompts: the outgoing queue is emptied first so the reply is the next
                    ' line the writer sends. The literal texts <USERNAME> and <PASSWORD> are what
                    ' gets queued.
                    If st.Contains("*Please Enter your UserName") Then
                        ClearCommands()
                        SendCommand("<USERNAME>")

                    ElseIf st.Contains("*Please Enter your Password") Then
                        ClearCommands()
                        SendCommand("<PASSWORD>")

                    ElseIf st.Contains("*----WellCome To NorvivexCentralizer Service----") Then
                        m_parent.RaiseOnConnectionStateChanged(ConnectionStateType.Connected, m_Count)
                        m_dConnectTime = Now
                        m_dstarttime = Now()
                        Interlocked.Add(m_nReceivedBytes, -m_nReceivedBytes)
                        Interlocked.Add(m_nSentBytes, -m_nSentBytes)

                    ElseIf st.Contains(cReconnectMsg) Or st.Contains(cResetMsg) Then
                        m_parent.RaiseOnEvent(EventType.DestroyAll, "ARCHIVESERVER", -1, -1, "", "", "", "")

                    End If
                    mt = enmMsgType.Comment
                ElseIf Not sServer.Contains("<") Then
                    ' The event marker is not at the start: everything before the first "*" is cut
                    ' and the frame is handled as an event through PackEventFrame.
                    If st.Contains("**") Then
                        il = st.IndexOf("*")

                        st = st.Remove(0, il)
                        GoTo PackEventFrame
                    Else


                        ' Anything else is taken as a reply: PackAnswer matches it to waiting
                        ' commands by the source name in sServer.
                        PackAnswer(sServer, st)
                        mt = enmMsgType.Report
                    End If
                End If

                ' The parent receives the original piece, before tag stripping and marker removal,
                ' together with its classification.
                m_parent.RaiseOnMessage(mt, sp(i))


            Catch ex As Exception

            End Try

        Next

        Try
            ' Keeps only what follows the last '.'; every piece before it was handled above.
            j = m_sMsg.LastIndexOf(".")

            If j >= 0 Then
                m_sMsg = m_sMsg.Remove(0, j + 1)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Message loop. Under m_mutex it checks the queue; if the queue is empty it resets m_evtMsgs,
    ''' releases the mutex and waits, and GiveMsg's Set then wakes it. Each pass hands one block to
    ''' DecodeMsg, and the loop exits on m_bStop or when Dequeue throws.
    ''' </summary>
    Private Sub tr_Msg()
        Dim st As String = String.Empty

        While Not m_bStop
            Try
                m_mutex.WaitOne()

                If m_qMsgs.Count <= 0 Then
                    m_evtMsgs.Reset()
                    m_mutex.ReleaseMutex()
                    m_evtMsgs.WaitOne()
                Else
                    m_mutex.ReleaseMutex()
                End If

            Catch ex As Exception

            End Try

            Try
                If m_bStop Then
                    Exit Sub
                End If
                ' After a wake the queue can still be empty, for example when EnableMsg False set
                ' the event, so the loop checks again.
                If m_qMsgs.Count <= 0 Then
                    Continue While
                End If
                st = m_qMsgs.Dequeue()
                DecodeMsg(st)
            Catch ex As Exception
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Here and in the setting properties that follow, the text sent is server:NAME(value)! and the
    ''' raw reply is returned. CheckAnswer has a key for each NAME, and the reply must contain it.
    ''' </summary>
    Public ReadOnly Property FlashTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":FLASHTIME(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends STATECLEAR, the key CheckAnswer looks for in its reply.
    ''' </summary>
    Public ReadOnly Property ClearStateTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":STATECLEAR(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property OfflineDetection(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":OFFLINEDETECTION(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property Stereo(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":STEREO(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property ResetMSPTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":RESETMSPTIME(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property REALIGHNTIME(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":REALIGHNTIME(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property RINGPATTERNCOUNT(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":RINGPATTERNCOUNT(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property UsbWatcher(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":USBWATCHER(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property NumberClearTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":NUMBERCLEAR(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property CidTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":CIDTIMEOUT(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property MaxRecordTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":MAXRECORDTIME(" + sNewValue + ")!")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Read query; the reply must contain SETTING: to be accepted.
    ''' </summary>
    Public ReadOnly Property Setting(ByVal sServer As String) As String
        Get
            Try
                Dim cmd As clsCommand = AddCommand(sServer + ":SETTING?")

                If cmd IsNot Nothing Then
                    cmd.WaitHandle.WaitOne(2000, True)

                    Return cmd.Answer
                Else
                    Return "UnKnown"
                End If

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stops the connection first, which closes the socket and sets m_bStop for every loop. Then it
    ''' wakes and joins the message and command threads, and finally it clears m_parent.Retry.
    ''' </summary>
    Public Sub DisConnect()
        EnableConnection = False
        EnableMsg = False
        EnableCommands = False
        m_parent.Retry = False

    End Sub

    ''' <summary>
    ''' Starting point: stores the server name, sets m_parent.Retry and starts the connection,
    ''' message and command threads in that order. Returns an empty string, or the exception text if
    ''' one of the setters throws.
    ''' </summary>
    Public Function Connect(ByVal sServer As String) As String

        Try
            m_sServer = sServer
            m_parent.Retry = True
            EnableConnection = True
            EnableMsg = True
            EnableCommands = True

            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Writer loop for one socket. It returns when m_client is not set yet, when its stream cannot
    ''' be obtained, on m_bStop, or when a write fails; tr_Command then calls it again. The stream
    ''' is taken once, so after a reconnect the closed old stream's Write fails and the next call
    ''' picks up the new m_client.
    ''' </summary>
    Private Sub Command()
        Dim stream As NetworkStream = Nothing

        If m_client Is Nothing Then
            Exit Sub
        End If

        Try
            stream = m_client.GetStream()

        Catch ex As Exception
            Exit Sub
        End Try

        Dim st As String = String.Empty
        Dim data As [Byte]()

        While Not m_bStop
            Try
                m_mutexCommand.WaitOne()

                ' Same empty-check, reset and wait handshake as tr_Msg, with SendCommand and
                ' AddCommand doing the Set under m_mutexCommand.
                If m_qCommand.Count <= 0 Then
                    m_evtCommand.Reset()
                    m_mutexCommand.ReleaseMutex()
                    m_evtCommand.WaitOne()
                Else
                    m_mutexCommand.ReleaseMutex()
                End If

            Catch ex As Exception

            End Try

            Try

                If m_bStop Then
                    Exit Sub
                End If
                If m_qCommand.Count <= 0 Then
                    Continue While
                End If
                ' Peek, write, then Dequeue: a command leaves the queue only after its bytes were
                ' written. If Write throws, this returns with the command still at the head.
                ' m_mutexCommand is held from Peek to Dequeue, so the login's ClearCommands and
                ' SendCommand in DecodeMsg cannot slip in between and have their line dequeued unsent.
                m_mutexCommand.WaitOne()
                Try
                    st = m_qCommand.Peek()

                    ' Code page 1256 is single-byte, so data.Length equals the character count, and
                    ' that is what nSentBytes adds, before the write, so a login's counter reset on
                    ' the welcome notice always comes after the password line is counted.
                    data = System.Text.Encoding.GetEncoding(1256).GetBytes(st)
                    Interlocked.Add(m_nSentBytes, data.Length)
                    stream.Write(data, 0, data.Length)

                    st = st.Replace("<PASSWORD>", "[****]")

                    m_qCommand.Dequeue()
                Finally
                    m_mutexCommand.ReleaseMutex()
                End Try


            Catch ex As Exception
                Exit Sub
            End Try
        End While

        ' On a requested stop the writer sends a final #0#RESET! line; failures are ignored.
        Try
            data = System.Text.Encoding.GetEncoding(1256).GetBytes("#0#RESET!")
            stream.Write(data, 0, data.Length)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Restarts Command every time it returns: first after 50 ms, then after a further pause of 101
    ''' × 50 ms (about 5 s) that checks m_bStop at each step. Before the first connection Command
    ''' returns at once, so the thread polls at that rate until m_client exists.
    ''' </summary>
    Private Sub tr_Command()
        While Not m_bStop
            Try
                System.Threading.Thread.Sleep(50)
                Command()

                If m_bStop Then
                    Exit Sub
                End If
            Catch ex As Exception

            End Try

            For i As Integer = 0 To 100

                If m_bStop Then
                    Exit Sub
                End If

                System.Threading.Thread.Sleep(50)

            Next

        End While

    End Sub

    ''' <summary>
    ''' Empties only the outgoing line queue; the answer records held by m_CommandMgr are not
    ''' touched.
    ''' </summary>
    Public Sub ClearCommands()
        m_mutexCommand.WaitOne()
        m_qCommand.Clear()
        m_mutexCommand.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Queues a line without registering it for an answer; vbCr is appended to end the line, and
    ''' the Set wakes the writer.
    ''' </summary>
    Public Sub SendCommand(ByVal sS As String)
        m_mutexCommand.WaitOne()
        m_qCommand.Enqueue(sS + vbCr)
        m_evtCommand.Set()
        m_mutexCommand.ReleaseMutex()

    End Sub


    ''' <summary>
    ''' Registers the command with m_CommandMgr before queuing it, so the record already exists when
    ''' the reply is decoded. The record holds the text without the vbCr, and CheckAnswer strips CR
    ''' and LF from the command before its lookup.
    ''' </summary>
    Private Function AddCommand(ByVal sS As String) As clsCommand

        Dim cmd As clsCommand = m_CommandMgr.AddCommand(sS)
        m_mutexCommand.WaitOne()
        m_qCommand.Enqueue(sS + vbCr)
        m_evtCommand.Set()
        m_mutexCommand.ReleaseMutex()


        Return cmd
    End Function


    ''' <summary>
    ''' Builds the threads, queues and synchronisation objects but starts none of the threads;
    ''' Connect(sServer) or the Enable* setters do that. The answer manager's timeout timer starts
    ''' here.
    ''' </summary>
    Public Sub New(ByVal sServer As String, ByVal parent As ucZalreRio)

        m_trConnect = New System.Threading.Thread(AddressOf tr_Connect)
        m_trMsg = New System.Threading.Thread(AddressOf tr_Msg)
        m_evtMsgs = New System.Threading.ManualResetEvent(False)
        m_mutex = New System.Threading.Mutex(False)
        m_qMsgs = New System.Collections.Queue
        m_qMsgs = System.Collections.Queue.Synchronized(m_qMsgs)
        m_qCommand = New System.Collections.Queue
        m_qCommand = System.Collections.Queue.Synchronized(m_qCommand)
        m_trCommand = New System.Threading.Thread(AddressOf tr_Command)

        m_sServer = sServer

        m_parent = parent

        m_CommandMgr = New clsCommandsMgr

    End Sub

    ''' <summary>
    ''' Pending query records, guarded by SyncLock Me. Answer fills and removes the records a
    ''' decoded reply matches, timer_TimeOut removes those older than 50 s, and CanceledActually and
    ''' ClearCommands remove them on request.
    ''' </summary>
    Private Class clsCommandsMgr
        Inherits Collection(Of clsCommand)

        Private m_timerTimeOut As System.Threading.Timer

        ''' <summary>
        ''' Returns Nothing if creating or adding the record throws; the query properties then
        ''' return "UnKnown".
        ''' </summary>
        Public Function AddCommand(ByVal Command As String) As clsCommand
            Dim cmd As clsCommand = Nothing

            SyncLock Me
                Try

                    cmd = New clsCommand(Command)
                    Me.Add(cmd)
                Catch ex As Exception

                End Try

            End SyncLock
            Return cmd
        End Function

        ''' <summary>
        ''' True when a pending record has exactly this text.
        ''' </summary>
        Public Function CheckCommand(ByVal sCommand As String) As Boolean
            SyncLock Me
                Try
                    For i As Integer = 0 To Me.Count - 1
                        If Me(i).Command = sCommand Then
                            Return True
                        End If
                    Next

                    Return False

                Catch ex As Exception
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Keyword test for replies to unprefixed commands from the ARCHIVESERVER source. The
        ''' command, upper-cased with spaces removed, selects a keyword that the reply must contain,
        ''' compared case-insensitively. Unlisted commands return False, and LOGOUT! maps to "",
        ''' which every reply contains.
        ''' </summary>
        Private Function CheckArchiveServerAnswers(ByVal sServer As String, ByVal scommand As String, ByVal sanswer As String) As Boolean

            Dim s As String = ""
            Select Case UCase(Trim(scommand)).Replace(" ", "")

                Case "TIME?"
                    s = "TIME"
                Case "CLIENTSLIST?"
                    s = "CLIENTS LIST"
                Case "ERRORS?"
                    s = "ERRORS"
                Case "LOGOUT!"
                    s = ""
                Case "ABOUT?"
                    s = "version"
                Case "SERVERSSTATUS?"
                    s = "SERVERS STATUS"
                Case "TIMEADJUSTING?"
                    s = " Archive Server :"
                Case "SERVERSTATUS?"
                    s = "status of TVSServer"
                Case Else

                    ' Parameterised commands are recognised by Contains on the original command
                    ' text, in order, and the first match sets the keyword.
                    If scommand.Contains("ONLINEINFO(") Then
                        s = "PhoneNumber"

                    ElseIf scommand.Contains("CARDINFO(") Then
                        s = "CARD INFO"

                    ElseIf scommand.Contains("SARTONLINEPLAY(") Then
                        s = "SARTONLINEPLAY"
                    ElseIf scommand.Contains("SETSAVEMODE(") Then

                        s = "save mode"

                    ElseIf scommand.Contains("GETSAVEMODE(") Then

                        s = "GETSAVEMODE"
                    ElseIf scommand.Contains("GETLOGS(") Then
                        s = "GETLOGS"
                    Else

                        Return False

                    End If

            End Select


            If UCase(sanswer).Contains(UCase(s)) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Decides whether a reply from source sServer answers the pending command scommand.
        ''' Sources containing '&lt;' never answer. Unprefixed commands are answered only by the
        ''' ARCHIVESERVER source, through CheckArchiveServerAnswers; otherwise the command's text
        ''' before its first ':' must equal the source name, and the rest picks a keyword. Example:
        ''' command "SRV.2:CARDS?" with reply "CARDS:1,2" tagged srv$2 has source "SRV.2", body
        ''' CARDS? and keyword CARDS:, so it matches.
        ''' </summary>
        Private Function CheckAnswer(ByVal sServer As String, ByVal scommand As String, ByVal sanswer As String) As Boolean
            sServer = UCase(sServer.Replace(" ", ""))
            If sServer.Contains("<") Then
                Return False
            Else
                sServer = UCase(sServer.Replace(">", ""))
            End If
            If Not scommand.Contains(":") AndAlso UCase(Trim(sServer)) = "ARCHIVESERVER" Then

                Return CheckArchiveServerAnswers(sServer, scommand, sanswer)
            End If

            Dim s As String = ""
            Dim sp() As String = scommand.Split(New Char() {":"c}, 2, StringSplitOptions.RemoveEmptyEntries)
            Dim sl, sr As String

            sl = UCase(Trim(scommand)).Replace(" ", "")

            If sp.Length > 1 Then
                sp(1) = UCase(sp(1).Replace(" ", ""))
                sp(0) = UCase(sp(0).Replace(" ", ""))

                ' A command prefixed UNKNOWNHOST returns True when its text after the colon,
                ' spaces removed, equals the source name, with no keyword check.
                If sp(0) = "UNKNOWNHOST" And sp(1) = sServer Then
                    Return True
                End If
                If sp(0) = sServer Then
                    sl = sp(1)
                Else
                    Return False
                End If


            Else
                Return False
            End If

            sr = ""
            sl = sl.Replace(vbLf, "").Replace(vbCr, "")
            Select Case sl

                Case "TIME?"
                    sr = "TIME"
                Case "CLIENTSLIST?"
                    sr = "CLIENTS LIST"
                Case "CARDS?"
                    sr = "CARDS:"
                Case "ERRORS?"
                    sr = "ERRORS"
                Case "LOGOUT!"
                    sr = ""
                Case "SETTING?"
                    sr = "SETTING:"
                Case "ABOUT?"
                    sr = "version"
                Case "RECORDERSSTATUS?"
                    sr = "version"
                Case "SERVERSSTATUS?"
                    sr = "RECORDS SERVERS STATUS"
                Case "TIMEADJUSTING?"
                    sr = " Archive Server :"
                Case "RECORDSCOUNT?"
                    sr = "RECORDSCOUNT"
                Case "PERFORMANCE?"
                    sr = "PERFORMANCE"
                ' Tested in order with Contains on the original command text, so the first key
                ' found wins: STOPONLINEPLAY( reaches its own key only because the ONLINEPLAY(
                ' test excludes texts containing STOP.
                Case Else

                    If scommand.Contains("ONLINEINFO(") Then
                        sr = "ONLINEINFO:"
                    ElseIf scommand.Contains("CARDSSTRUCT(") Then
                        sr = "CARDS STRUCT:"

                    ElseIf scommand.Contains("CARDSETTING(") Then
                        sr = "CARDSETTING"

                    ElseIf scommand.Contains("CHANNELSETTING(") Then
                        sr = "CHANNELSETTING"

                    ElseIf scommand.Contains("SAVESTATE(") Then
                        sr = "SAVESTATE"

                    ElseIf scommand.Contains("STARTDC(") Then
                        sr = "STARTDC"

                    ElseIf scommand.Contains("STOPDC(") Then
                        sr = "STOPDC"

                    ElseIf scommand.Contains("ONLINEPLAY(") AndAlso (Not scommand.Contains("STOP")) Then
                        sr = "STARTONLINEPLAY"


                    ElseIf scommand.Contains("STOPONLINEPLAY(") Then
                        sr = "STOPONLINEPLAY"

                    ElseIf scommand.Contains("SAVEMODE(") Then

                        sr = "SAVEMODE"

                    ElseIf scommand.Contains("GETSAVEMODE(") Then

                        sr = "GETSAVEMODE"

                    ElseIf scommand.Contains("SETDISWATHCER(") Then

                        sr = "SETDISWATHCER"
                    ElseIf scommand.Contains("GETSCHEDULING") Then
                        sr = "GETSCHEDULING"
                    ElseIf scommand.Contains("ADDSCHEDULING") Then
                        sr = "ADDSCHEDULING"
                    ElseIf scommand.Contains("DELSCHEDULING") Then
                        sr = "DELSCHEDULING"
                    ElseIf scommand.Contains("DELALLSCHEDULING") Then
                        sr = "DELAllSCHEDULING"
                    ElseIf scommand.Contains("SETSCHEDULING") Then
                        sr = "SETSCHEDULING"
                    ElseIf scommand.Contains("VOXSENSIVITY") Then
                        sr = "VOXSENSIVITY"
                    ElseIf scommand.Contains("SLIENCETIMEOUT") Then
                        sr = "SLIENCETIMEOUT"
                    ElseIf scommand.Contains("GETVOXSENSITIVITY") Then
                        sr = "GETVOXSENSITIVITY"
                    ElseIf scommand.Contains("FLASHTIME(") Then
                        sr = "FLASHTIME"
                    ElseIf scommand.Contains("STATECLEAR(") Then
                        sr = "STATECLEAR"
                    ElseIf scommand.Contains("NUMBERCLEAR(") Then
                        sr = "NUMBERCLEAR"
                    ElseIf scommand.Contains("CIDTIMEOUT(") Then
                        sr = "CIDTIMEOUT"
                    ElseIf scommand.Contains("MAXRECORDTIME(") Then
                        sr = "MAXRECORDTIME"
                    ElseIf scommand.Contains("OFFLINEDETECTION(") Then
                        sr = "OFFLINEDETECTION"
                    ElseIf scommand.Contains("STEREO(") Then
                        sr = "STEREO"
                    ElseIf scommand.Contains("RINGPATTERNCOUNT(") Then
                        sr = "RINGPATTERNCOUNT"
                    ElseIf scommand.Contains("RESETMSPTIME(") Then
                        sr = "RESETMSPTIME"
                    ElseIf scommand.Contains("REALIGHNTIME(") Then
                        sr = "REALIGHNTIME"
                    ElseIf scommand.Contains("USBWATCHER(") Then
                        sr = "USBWATCHER"
                    ElseIf scommand.Contains("USERDTMF(") Then
                        sr = "USERDTMF"
                    ElseIf scommand.Contains("ALLCHANNELSSTATUS(") Then
                        sr = "ALLCHANNELSTATUS"
                    Else

                        Return False

                    End If


            End Select


            ' Case-insensitive substring test; an empty keyword, as for LOGOUT!, matches any
            ' reply.
            If UCase(sanswer).Contains(UCase(sr)) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Called by PackAnswer with every reply. Each pending record that is not timed out,
        ''' canceled or answered, and that CheckAnswer accepts, gets the reply and is signalled, so
        ''' one reply can complete several identical queries. Answered records are then removed.
        ''' </summary>
        Public Sub Answer(ByVal sServer As String, ByVal sAnswer As String)
            Dim i As Integer, j As Integer

            If Me.Count > 0 Then
                SyncLock Me
                    Try
                        For i = 0 To Me.Count - 1
                            If i < Me.Count AndAlso Not Me(i).TimeOut AndAlso Not Me(i).Canceled AndAlso CheckAnswer(sServer, Me(i).Command, sAnswer) AndAlso Not Me(i).Answered Then
                                Me(i).Answer = sAnswer
                                Me(i).WaitHandle.Set()

                            End If
                        Next

                        ' Removing at j shifts the next record into j, so j is stepped back; the
                        ' For bound was fixed when the loop started, hence the j < Me.Count
                        ' checks.
                        For j = 0 To Me.Count - 1
                            If j < Me.Count AndAlso Me(j).Answered Then

                                Me.RemoveAt(j)
                                j = j - 1
                            ElseIf j >= Me.Count Then
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try

                End SyncLock

            End If
        End Sub

        ''' <summary>
        ''' Marks every record with exactly this text as canceled, signals its waiter and removes
        ''' it; after each removal the scan restarts from the start, because the indexes have
        ''' shifted.
        ''' </summary>
        Public Sub CanceledActually(ByVal sCommand As String)
            Dim i As Integer

            If Me.Count > 0 Then
                SyncLock Me
                    Try
Again:
                        For i = 0 To Me.Count - 1
                            If Me(i).Command = sCommand Then
                                Me(i).Canceled = True
                                Me(i).WaitHandle.Set()
                                Me.RemoveAt(i)
                                GoTo Again

                            End If
                        Next

                    Catch ex As Exception

                    End Try

                End SyncLock

            End If
        End Sub

        ''' <summary>
        ''' Timer callback, every 2 s after a 5 s delay. A record more than 50 s past its SentTime
        ''' is marked TimeOut and signalled, and every timed-out record is then removed. A record
        ''' created at 10:00:00 is still kept at 10:00:50 and is removed on the first tick after
        ''' that.
        ''' </summary>
        Private Sub timer_TimeOut(ByVal state As Object)
            Dim sp As New TimeSpan
            Dim i, j As Integer
            If Me.Count > 0 Then

                SyncLock Me
                    Try

                        For i = 0 To Me.Count - 1
                            sp = Now - Me(i).SentTime
                            If sp.TotalSeconds > 50 And Not Me(i).TimeOut Then
                                Me(i).TimeOut = True
                                Me(i).WaitHandle.Set()
                            End If
                        Next

                        For j = 0 To Me.Count - 1
                            If j < Me.Count Then
                                If Me(j).TimeOut Then
                                    Me(j).WaitHandle.Set()
                                    Me.RemoveAt(j)
                                    j = j - 1
                                End If

                            ElseIf j >= Me.Count Then
                                Exit For
                            End If

                        Next
                    Catch ex As Exception
                    End Try
                End SyncLock
            End If

        End Sub

        ''' <summary>
        ''' Drops all records without signalling them; their waiters return when their own WaitOne
        ''' times out.
        ''' </summary>
        Public Sub ClearCommands()
            If Me.Count > 0 Then
                SyncLock Me
                    Try
                        Me.Clear()
                    Catch ex As Exception

                    End Try

                End SyncLock

            End If
        End Sub

        ''' <summary>
        ''' Kept in m_timerTimeOut so the timer stays referenced for as long as the manager exists.
        ''' </summary>
        Public Sub New()
            m_timerTimeOut = New System.Threading.Timer(AddressOf timer_TimeOut, Nothing, 5000, 2000)
        End Sub

    End Class

    ''' <summary>
    ''' One pending query: its text, creation time, reply text and a manual-reset event the calling
    ''' property waits on. It counts as answered as soon as its reply differs from NoAnswer.
    ''' </summary>
    Private Class clsCommand
        Public Const NoAnswer As String = "No Answer."

        Private m_sCommand As String
        Private m_dSendTime As Date
        Private m_bTimeOut As Boolean
        Private m_bCanceled As Boolean
        Private m_evt As System.Threading.ManualResetEvent

        Private m_sAnswer As String

        Public Property Answer() As String
            Get
                Return m_sAnswer
            End Get
            Set(ByVal value As String)
                m_sAnswer = value
            End Set
        End Property

        Public Property WaitHandle() As System.Threading.ManualResetEvent
            Get

                SyncLock m_evt
                    Try
                        Return m_evt
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End SyncLock
            End Get
            Set(ByVal value As System.Threading.ManualResetEvent)
                m_evt = value
            End Set
        End Property

        Public Property TimeOut() As Boolean
            Get
                Return m_bTimeOut
            End Get
            Set(ByVal value As Boolean)
                m_bTimeOut = value
            End Set
        End Property

        Public Property Canceled() As Boolean
            Get
                Return m_bCanceled
            End Get
            Set(ByVal value As Boolean)
                m_bCanceled = True
            End Set
        End Property

        Public ReadOnly Property Command() As String
            Get
                Return m_sCommand
            End Get
        End Property

        Public ReadOnly Property SentTime() As Date
            Get
                Return m_dSendTime
            End Get
        End Property

        ''' <summary>
        ''' A reply whose text is exactly "No Answer." therefore cannot be told apart from no reply.
        ''' </summary>
        Public ReadOnly Property Answered() As Boolean
            Get
                Return m_sAnswer <> NoAnswer
            End Get
        End Property

        ''' <summary>
        ''' SentTime is taken when the record is created, before the line is queued or written; the
        ''' 50-second timeout counts from here.
        ''' </summary>
        Public Sub New(ByVal sCommand As String)
            m_dSendTime = Now
            m_sCommand = sCommand
            m_bCanceled = False
            m_bTimeOut = False
            m_evt = New System.Threading.ManualResetEvent(False)
            m_evt.Reset()
            m_sAnswer = NoAnswer
        End Sub

    End Class


End Class
