' A plain stand-in for the central archive server that ucZalreRio logs into. It is not that
' server, which commands recorder machines and is not to be had here: it keeps a few virtual
' recorders in memory, on the loopback address and port 2022, and speaks only as much of the
' protocol as the client's own code reads (the login in DecodeMsg, the reply keywords in
' clsCommandsMgr, the frame forms in GetServer, PackAnswer, PackEvent and PackRecorderEvent).
' Every frame it sends ends with "." and carries "$" for any "." inside; text is code page 1256.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Program
    ''' <summary>
    ''' Arguments NAME=CARDSxCHANNELS, one per recorder (default REC1=2x4). Lines typed on the
    ''' console go to Execute; at the end of input the server goes on serving.
    ''' </summary>
    Public Sub Main(ByVal args As String())
        Dim server As New ArchiveServer(args)
        server.Start()
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            server.Execute(line)
        Loop
    End Sub
End Module

Public Class Channel
    Public Settings As New Dictionary(Of String, String) From {{"SAVEMODE", "1"}, {"SLIENCETIMEOUT", "10"}, {"VOXAVG", "5"}, {"VOXSENSITIVITY", "5"}, {"DISWATCHER", "0"}}
    Public OffHook As Boolean
    Public Number As String = ""
    Public OffHookTime As DateTime
End Class

Public Class Recorder
    Public Name As String
    Public Cards As New List(Of Channel())
    Public Settings As New Dictionary(Of String, String) From {{"FLASHTIME", "700"}, {"STATECLEAR", "30"}, {"NUMBERCLEAR", "30"}, {"CIDTIMEOUT", "10"}, {"MAXRECORDTIME", "3600"}, {"OFFLINEDETECTION", "1"}, {"STEREO", "0"}, {"RINGPATTERNCOUNT", "2"}, {"RESETMSPTIME", "0"}, {"REALIGHNTIME", "0"}, {"USBWATCHER", "1"}}
    Public Served As Integer
    Public Events As Integer
End Class

Public Class ArchiveServer
    Public Const Port As Integer = 2022
    Public Const ResetNotice As String = "*Reset TVSServer connection(in 10 second later)"
    Private Shared ReadOnly Enc As Encoding = Encoding.GetEncoding(1256)

    Private Class Client
        Public Socket As TcpClient
        Public Address As String
        Public User As String = ""
        Public LoggedIn As Boolean
    End Class

    Private ReadOnly m_Recorders As New List(Of Recorder)
    Private ReadOnly m_Clients As New List(Of Client)
    Private ReadOnly m_Logs As New Dictionary(Of String, List(Of String))
    Private m_Listener As TcpListener

    Public Sub New(ByVal args As String())
        If args.Length = 0 Then args = {"REC1=2x4"}
        For Each a As String In args
            Dim sp As String() = a.Split("="c, "x"c, "X"c)
            Dim r As New Recorder With {.Name = sp(0).ToUpper}
            For c As Integer = 1 To CInt(sp(1))
                Dim chs(CInt(sp(2)) - 1) As Channel
                For ch As Integer = 0 To chs.Length - 1
                    chs(ch) = New Channel
                Next
                r.Cards.Add(chs)
            Next
            m_Recorders.Add(r)
        Next
    End Sub

    Public Sub Start()
        m_Listener = New TcpListener(IPAddress.Loopback, Port)
        m_Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Listener.Start()
        Console.WriteLine("Archive server stand-in on " & m_Listener.LocalEndpoint.ToString & ", recorders " & String.Join(", ", m_Recorders.Select(Function(r) r.Name & "=" & r.Cards.Count & "x" & r.Cards(0).Length)))
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Stops listening and drops every client, as a server going down does.</summary>
    Public Sub [Stop]()
        m_Listener.Stop()
        SyncLock m_Clients
            For Each c As Client In m_Clients
                c.Socket.Close()
            Next
            m_Clients.Clear()
        End SyncLock
    End Sub

    ''' <summary>The user names of the clients logged in now.</summary>
    Public Function ClientsList() As List(Of String)
        SyncLock m_Clients
            Return m_Clients.Where(Function(c) c.LoggedIn).Select(Function(c) c.User & " " & c.Address).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' A console line: "offhook NAME card channel number", "onhook NAME card channel", "reset", or
    ''' any other text, sent as it is, as one frame, to every logged-in client.
    ''' </summary>
    Public Sub Execute(ByVal line As String)
        Dim w As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 Then Return
        Select Case w(0).ToLower
            Case "offhook", "onhook"
                Dim r As Recorder = If(w.Length > 3, FindRecorder(w(1)), Nothing)
                Dim ch As Channel = If(r Is Nothing, Nothing, FindChannel(r, w(2), w(3)))
                If ch Is Nothing Then
                    Console.WriteLine("no such recorder, card or channel: " & line)
                    Return
                End If
                Dim info As String
                If w(0).ToLower = "offhook" Then
                    ch.OffHook = True
                    ch.OffHookTime = Now
                    ch.Number = If(w.Length > 4, w(4), "")
                    info = ch.Number
                Else
                    info = If(ch.OffHook, CInt((Now - ch.OffHookTime).TotalSeconds).ToString, "0")
                    ch.OffHook = False
                End If
                r.Events += 1
                Push(r.Name & "=>**" & w(0).ToUpper & "|" & Now.ToString("yyyyMMddHHmmss") & "|" & w(2) & "|" & w(3) & "|" & info)
            Case "reset"
                Push(ResetNotice)
            Case Else
                Push(line)
        End Select
    End Sub

    Private Sub Push(ByVal frame As String)
        SyncLock m_Clients
            For Each c As Client In m_Clients.Where(Function(x) x.LoggedIn)
                Send(c, frame)
            Next
        End SyncLock
        Console.WriteLine("pushed " & frame)
    End Sub

    Private Sub Send(ByVal c As Client, ByVal frame As String)
        Dim data As Byte() = Enc.GetBytes(frame.Replace(".", "$") & ".")
        Try
            SyncLock c
                c.Socket.GetStream().Write(data, 0, data.Length)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim c As New Client With {.Socket = m_Listener.AcceptTcpClient()}
                c.Address = c.Socket.Client.RemoteEndPoint.ToString
                SyncLock m_Clients
                    m_Clients.Add(c)
                End SyncLock
                Console.WriteLine("connected " & c.Address)
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Login, then one reply per CR-ended command line until the client leaves.</summary>
    Private Sub Serve(ByVal c As Client)
        Dim buffer As String = ""
        Dim data(1023) As Byte
        Send(c, "*Please Enter your UserName")
        Try
            Do
                Dim n As Integer = c.Socket.GetStream().Read(data, 0, data.Length)
                If n = 0 Then Exit Do
                buffer &= Enc.GetString(data, 0, n)
                Dim i As Integer = buffer.IndexOf(vbCr)
                While i >= 0
                    Dim line As String = buffer.Substring(0, i).Replace(vbLf, "").Trim()
                    buffer = buffer.Substring(i + 1)
                    i = buffer.IndexOf(vbCr)
                    If c.LoggedIn Then
                        Command(c, line)
                    ElseIf line = "" Then
                        Send(c, If(c.User = "", "*Please Enter your UserName", "*Please Enter your Password"))
                    ElseIf c.User = "" Then
                        c.User = line
                        Send(c, "*Please Enter your Password")
                    Else
                        c.LoggedIn = True
                        Console.WriteLine("logged in " & c.User & " from " & c.Address)
                        Send(c, "*----WellCome To NorvivexCentralizer Service----")
                    End If
                End While
            Loop
        Catch ex As Exception
        End Try
        SyncLock m_Clients
            m_Clients.Remove(c)
        End SyncLock
        c.Socket.Close()
        Console.WriteLine("left " & c.Address)
    End Sub

    Private Sub Command(ByVal c As Client, ByVal line As String)
        If line = "" Then Return
        Dim ip As String = c.Address.Substring(0, c.Address.LastIndexOf(":"))
        SyncLock m_Logs
            If Not m_Logs.ContainsKey(ip) Then m_Logs(ip) = New List(Of String)
            m_Logs(ip).Add(line)
        End SyncLock
        Console.WriteLine(c.Address & " " & line)

        Dim cmd As String = line.ToUpper.Replace(" ", "")
        Dim colon As Integer = cmd.IndexOf(":")
        If colon < 0 OrElse (cmd.IndexOf("(") >= 0 AndAlso cmd.IndexOf("(") < colon) Then
            Send(c, ArchiveReply(cmd))
            Return
        End If
        Dim r As Recorder = FindRecorder(cmd.Substring(0, colon))
        If r Is Nothing Then
            Send(c, "Unknown recorder")
            Return
        End If
        r.Served += 1
        Dim reply As String = RecorderReply(r, cmd.Substring(colon + 1))
        Send(c, If(reply Is Nothing, "Unknown command", r.Name & "=>" & reply))
        If reply IsNot Nothing AndAlso reply.StartsWith("USERDTMF:") AndAlso reply.EndsWith("SUCCESS") Then
            Dim a As String() = Args(cmd)
            r.Events += 1
            Push(r.Name & "=>**USERDTMF|" & Now.ToString("yyyyMMddHHmmss") & "|" & a(0) & "|" & a(1) & "|" & a(2))
        End If
    End Sub

    ''' <summary>Text that a reply echoes loses the characters that would route its frame elsewhere.</summary>
    Private Shared Function Clean(ByVal s As String) As String
        Return s.Replace("<", "").Replace(">", "").Replace("*", "")
    End Function

    Private Function ArchiveReply(ByVal cmd As String) As String
        Select Case cmd
            Case "ABOUT?"
                Return "Archive Server stand-in version 1, recorders " & m_Recorders.Count
            Case "TIME?"
                Return "TIME:" & Now.ToString("yyyy-MM-dd HH:mm:ss")
            Case "CLIENTSLIST?"
                Return "CLIENTS LIST:" & vbCr & Clean(String.Join(vbCr, ClientsList()))
            Case "SERVERSSTATUS?"
                Return "Archive Server RECORDS SERVERS STATUS:" & String.Concat(m_Recorders.Select(Function(r) vbCr & r.Name & ":" & IPAddress.Loopback.ToString & ",CONNECTED"))
        End Select
        If cmd.StartsWith("GETLOGS(") Then
            Dim ip As String = Args(cmd)(0)
            SyncLock m_Logs
                Return "GETLOGS(" & ip & "):" & vbCr & Clean(String.Join(vbCr, If(m_Logs.ContainsKey(ip), m_Logs(ip), New List(Of String))))
            End SyncLock
        End If
        Return "Unknown command"
    End Function

    Private Function RecorderReply(ByVal r As Recorder, ByVal cmd As String) As String
        Dim key As String = cmd.Split("("c)(0).TrimEnd("?"c, "!"c)
        Dim a As String() = Args(cmd)
        Select Case key
            Case "ABOUT"
                Return "ABOUT:Recorder " & r.Name & " stand-in version 1, cards " & r.Cards.Count
            Case "TIME"
                Return "TIME:" & Now.ToString("yyyy-MM-dd HH:mm:ss")
            Case "CARDS"
                Return "CARDS:" & String.Join(",", Enumerable.Range(1, r.Cards.Count))
            Case "SETTING"
                Return "SETTING:" & String.Join(",", r.Settings.Select(Function(kv) kv.Key & " " & kv.Value))
            Case "PERFORMANCE"
                Return "PERFORMANCE:COMMANDS " & r.Served & ",EVENTS " & r.Events
        End Select
        If r.Settings.ContainsKey(key) AndAlso a.Length = 1 Then
            r.Settings(key) = a(0)
            Return key & ":" & a(0) & " SUCCESS"
        End If

        Dim label As String = If(key = "CARDSSTRUCT", "CARDS STRUCT", If(key = "ALLCHANNELSSTATUS", "ALLCHANNELSTATUS", key))
        If a.Length = 0 Then Return Nothing
        Dim card As Integer
        If Not Integer.TryParse(a(0), card) OrElse card < 1 OrElse card > r.Cards.Count Then Return label & ":ERROR no such card " & a(0)
        Dim chs As Channel() = r.Cards(card - 1)
        Select Case key
            Case "CARDSSTRUCT"
                Return label & ":CARD " & card & ",CHANNELS " & chs.Length
            Case "CARDSETTING"
                Return label & "(" & card & "):CHANNELS " & chs.Length & ",SAVEMODE " & String.Join(" ", chs.Select(Function(x) x.Settings("SAVEMODE")))
            Case "ALLCHANNELSSTATUS"
                Return label & "(" & card & "):" & String.Concat(chs.Select(Function(x, i) vbCr & (i + 1) & If(x.OffHook, " OFFHOOK " & x.Number, " ONHOOK")))
        End Select

        If a.Length < 2 Then Return Nothing
        Dim ch As Channel = FindChannel(r, a(0), a(1))
        If ch Is Nothing Then Return label & ":ERROR no such channel " & a(0) & "," & a(1)
        Dim at As String = "(" & a(0) & "," & a(1) & ")"
        Select Case key
            Case "CHANNELSETTING"
                Return label & at & ":" & String.Join(",", ch.Settings.Select(Function(kv) kv.Key & " " & kv.Value))
            Case "GETVOXSENSITIVITY"
                Return label & at & ":AVG " & ch.Settings("VOXAVG") & ",SENSITIVITY " & ch.Settings("VOXSENSITIVITY")
            Case "ONLINEINFO"
                Dim secs As Integer = If(ch.OffHook, CInt((Now - ch.OffHookTime).TotalSeconds), 0)
                Dim ref As String = If(ch.OffHook, ch.OffHookTime.ToString("yyyyMMddHHmmss") & card.ToString("000") & CInt(a(1)).ToString("0000"), "")
                Return String.Join(vbCr, {label & ":" & r.Name & at, "PhoneNumber:" & ch.Number, "State:" & If(ch.OffHook, "OFFHOOK", "ONHOOK"),
                    "Card:" & card, "Channel:" & a(1), "OffHookTime:t" & secs & "p", "SaveMode:" & ch.Settings("SAVEMODE"),
                    "SlienceTimeOut:" & ch.Settings("SLIENCETIMEOUT"), "VoxAvg:" & ch.Settings("VOXAVG"), "VoxSensitivity:" & ch.Settings("VOXSENSITIVITY"),
                    "DisWatcher:" & ch.Settings("DISWATCHER"), "Recorder:" & r.Name, "Ref:" & ref})
            Case "SAVEMODE", "SLIENCETIMEOUT", "DISWATCHER"
                If a.Length < 3 Then Return Nothing
                ch.Settings(key) = a(2)
                Return label & at & ":" & a(2) & " SUCCESS"
            Case "VOXSENSIVITY"
                If a.Length < 4 Then Return Nothing
                ch.Settings("VOXAVG") = a(2)
                ch.Settings("VOXSENSITIVITY") = a(3)
                Return label & at & ":AVG " & a(2) & ",SENSITIVITY " & a(3) & " SUCCESS"
            Case "USERDTMF"
                If a.Length < 3 Then Return Nothing
                Return label & ":" & a(0) & "," & a(1) & "," & a(2) & " SUCCESS"
        End Select
        Return Nothing
    End Function

    ''' <summary>The comma-separated values between the brackets of a command.</summary>
    Private Shared Function Args(ByVal cmd As String) As String()
        Dim open As Integer = cmd.IndexOf("(")
        Dim close As Integer = cmd.LastIndexOf(")")
        If open < 0 OrElse close < open Then Return New String() {}
        Return cmd.Substring(open + 1, close - open - 1).Split(","c)
    End Function

    Private Function FindRecorder(ByVal name As String) As Recorder
        Return m_Recorders.FirstOrDefault(Function(r) r.Name = name.ToUpper)
    End Function

    Private Function FindChannel(ByVal r As Recorder, ByVal card As String, ByVal channel As String) As Channel
        Dim c, ch As Integer
        If Not Integer.TryParse(card, c) OrElse Not Integer.TryParse(channel, ch) OrElse c < 1 OrElse c > r.Cards.Count OrElse ch < 1 OrElse ch > r.Cards(c - 1).Length Then Return Nothing
        Return r.Cards(c - 1)(ch - 1)
    End Function
End Class
