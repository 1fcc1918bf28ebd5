Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit

Public Class QueryTests

    ''' <summary>Asks through the control, then lets the stand-in push a reply of the test's own.</summary>
    Private Shared Function AskThenPush(ByVal ask As Func(Of String), ByVal frame As String) As String
        ' ask runs on a pool thread because it blocks until a reply arrives. The 500 ms pause lets
        ' the command go out before the test's own frame is pushed, and Result waits for ask to
        ' return.
        Dim pending As Task(Of String) = Task.Run(ask)
        Thread.Sleep(500)
        Host.Server.Execute(frame)
        Return pending.Result
    End Function

    <Fact>
    Public Sub QueriesReturnTheServersReply()
        Using h As New Host()
            Assert.Contains("version", h.Control.About)
            ' The server answers CARDS with 1 through the card count; REC1 has 2 cards, giving
            ' "CARDS:1,2".
            Assert.Equal("CARDS:1,2", h.Control.CardsList("REC1"))
            Assert.Equal("CARDS STRUCT:CARD 2,CHANNELS 4", h.Control.CardInfo("REC1", "2"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingChangesShowInTheMatchingQuery()
        Using h As New Host()
            ' FLASHTIME is a recorder setting and has one argument, so the server stores 300 and
            ' echoes it. The change persists on the shared server for later tests.
            Assert.Equal("FLASHTIME:300 SUCCESS", h.Control.FlashTime("REC1", "300"))
            Assert.Contains("FLASHTIME 300", h.Control.Setting("REC1"))
            Assert.Equal("SAVEMODE(1,2):0 SUCCESS", h.Control.SetSaveMode("REC1", "1", "2", "0"))
            ' The server replies "DISWATCHER(1,2):1 SUCCESS", and the control is expected to
            ' return only "SUCCESS".
            Assert.Equal("SUCCESS", h.Control.SetDisWatcher("REC1", "1", "2", "1"))
            Dim channel As String = h.Control.ChannelSetting("REC1", "1", "2")
            Assert.Contains("SAVEMODE 0", channel)
            Assert.Contains("DISWATCHER 1", channel)
        End Using
    End Sub

    <Fact>
    Public Sub VoxSensitivityAndUsbWatcherRepliesAreMatched()
        Using h As New Host()
            ' The server stores its third argument as VOXAVG and its fourth as SENSITIVITY. Given
            ' the read-back of AVG 6, SENSITIVITY 7, the control is expected to send 7 and 6 in
            ' reverse order.
            h.Control.SetVoxSensitivity("REC1", "2", "1", "7", "6")
            ' Card 9 does not exist, so the server replies with "ERROR no such card 9", which the
            ' control is expected to raise as an Exception.
            Assert.Contains("ERROR", Assert.Throws(Of Exception)(Sub() h.Control.SetVoxSensitivity("REC1", "9", "1", "7", "6")).Message)
            Assert.Equal("GETVOXSENSITIVITY(2,1):AVG 6,SENSITIVITY 7", h.Control.GetVoxSensitivity("REC1", "2", "1"))
            Assert.Equal("USBWATCHER:0 SUCCESS", h.Control.UsbWatcher("REC1", "0"))
        End Using
    End Sub

    <Fact>
    Public Sub UserDtmfThroughTheDefaultProperty()
        Using h As New Host()
            ' A successful USERDTMF reply also makes the server push a USERDTMF event, which the
            ' next line waits for.
            Assert.Equal("USERDTMF:1,2,123 SUCCESS", h.Control("REC1", "1", "2", "123", "ref"))
            Assert.True(h.WaitFor("Event|UserDTMF|REC1|1|2|Card 1 Channel 2|123|123|"))
        End Using
    End Sub

    <Fact>
    Public Sub RawCommandReplyArrivesAsMessage()
        Using h As New Host()
            h.Control.SendCommand("REC1:TIME?")
            Assert.True(Host.WaitUntil(Function() h.Log.ToArray().Any(Function(l) l.StartsWith("Message|Report|REC1=>TIME:"))))
        End Using
    End Sub

    <Fact>
    Public Sub ServersStatusAsksEachRecordersCards()
        Using h As New Host()
            Assert.StartsWith("Archive Server RECORDS SERVERS STATUS:", h.Control.ServersStatus)
            Assert.True(h.WaitFor("Event|RefreshServerState|REC2|-1|-1||||"))
            ' ServersStatus is expected to refresh each recorder; REC1's entry carries the "1,2"
            ' card list from its CARDS reply.
            Assert.True(h.WaitFor("Event|RefreshServerState|REC1|-1|-1||1,2||"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyTheAskedRecordersReplyAnswers()
        Using h As New Host()
            ' REC9 is unknown, so the server answers "Unknown recorder". The pushed reply from
            ' REC2 does not match the asked recorder, so the control is expected to give "No
            ' Answer.".
            Assert.Equal("No Answer.", AskThenPush(Function() h.Control.CardsList("REC9"), "REC2=>CARDS:7"))
            Assert.Equal("CARDS:7", AskThenPush(Function() h.Control.CardsList("REC9"), "REC9=>CARDS:7"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineInfoDashesOnlyALongReference()
        Using h As New Host()
            Host.Server.Execute("offhook REC1 1 3 5551234")
            ' The server's ONLINEINFO reply is 13 CR-separated lines, with OffHookTime at index 5
            ' and Ref at index 12.
            Dim lines As String() = h.Control.OnlineInfo("REC1", "1", "3").Split(ChrW(13))
            ' The server's Ref is 14 time digits, 3 card digits and 4 channel digits, 21 in all.
            ' The control is expected to regroup them as 9-4-3-5, and to strip the t and p from
            ' the OffHookTime value.
            Assert.Matches("^Ref:\d{9}-\d{4}-\d{3}-\d{5}$", lines(12))
            Assert.Matches("^OffHookTime:\d+$", lines(5))
            Host.Server.Execute("onhook REC1 1 3")

            ' A 12-digit Ref and lines whose names are not OffHookTime are expected to pass
            ' through unchanged.
            Dim reply As String = String.Join(vbCr, Enumerable.Range(0, 12).Select(Function(i) "ONLINEINFO:" & i & ":t" & i & "p")) & vbCr & "Ref:123456789012"
            Assert.Equal(reply, AskThenPush(Function() h.Control.OnlineInfo("REC9", "1", "1"), "REC9=>" & reply))
        End Using
    End Sub

    <Fact>
    Public Sub ClientCallsAnswerAndCountFromLogin()
        Using h As New Host(connect:=False)
            Dim s = Host.Server
            Dim c As New clsASClient("localhost", h.Control)
            Assert.Equal("00:00:00", c.TimeElapsed)
            ' An empty string from Connect is expected to mean success.
            Assert.Equal("", c.Connect("localhost"))
            Assert.True(h.WaitFor("State|Connected|0"))
            ' The byte counters are expected to go back to zero once login completes.
            Assert.True(Host.WaitUntil(Function() c.nSentBytes = 0 AndAlso c.nReceivedBytes = 0))
            Assert.Matches("^00:00:0\d$", c.TimeElapsed)
            Assert.StartsWith("TIME:", c.Time)
            ' "TIME?" plus its CR is 6 bytes.
            Assert.Equal(6, c.nSentBytes)
            Assert.StartsWith("TIME:", c.Time("REC1"))
            ' The server lists each client as user, space, address, so this expects the client to
            ' log in as USERNAME from 127.x.
            Assert.Contains("USERNAME 127", c.ClientsList)
            Assert.Equal("PERFORMANCE:COMMANDS 1,EVENTS 0", c.PerFormance("REC2"))
            Assert.Contains("version", c.About("REC2"))
            ' The server keys its logs by the client IP without the port, so localhost is replaced
            ' with the address the server saw. Logged lines are joined by CR, and the next command
            ' follows this one.
            Assert.Contains(vbCr & "REC2:PERFORMANCE?" & vbCr, c.GetLogs(c.Server.Replace("localhost", "127.0.0.1")))
            Assert.True(c.nReceivedBytes > 0)
            ' "03" and " 5" are expected to be read as card 3 and channel 5.
            Assert.Equal("Card 3 Channel 5", c.GetChannelName("03", " 5"))
            Assert.Equal("UnKnown", c.ShowDC("REC1", "1", "1"))
            c.DisConnect()
            Assert.True(h.WaitFor("Event|DestroyAll|ARCHIVESERVER|-1|-1||||"))
        End Using
    End Sub
End Class
