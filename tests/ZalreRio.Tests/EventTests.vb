Imports System.Threading
Imports Xunit

Public Class EventTests

    ''' <summary>Pushes frames through the stand-in and waits until the last has reached OnMessage.</summary>
    Private Shared Sub Push(ByVal h As Host, ByVal ParamArray lines As String())
        For Each line As String In lines
            Host.Server.Execute(line)
        Next
        ' Execute pushes any unrecognised text as a raw frame, in order, to every logged-in
        ' client. Once this END frame shows up as a Report message, the frames before it are
        ' expected to have been handled.
        Host.Server.Execute("REC1=>END")
        Assert.True(h.WaitFor("Message|Report|REC1=>END"))
    End Sub

    <Fact>
    Public Sub PushedEventReachesTheHostWithItsFollowUps()
        Using h As New Host()
            ' Execute marks card 2 channel 3 off hook and pushes
            ' "REC1=>**OFFHOOK|time|2|3|5551234". The control is expected to turn this into
            ' OffHook, RefreshChannelState and SubscriberDetect.
            Host.Server.Execute("offhook REC1 2 3 5551234")
            Assert.True(h.WaitFor("Event|OffHook|REC1|2|3|Card 2 Channel 3|5551234|5551234|"))
            Assert.True(h.WaitFor("Event|RefreshChannelState|REC1|2|3||5551234||"))
            Assert.True(h.WaitFor("Event|SubscriberDetect|REC1|2|3|Card 2 Channel 3|5551234||"))
            ' Log is copied before searching because the UI thread may add entries while this
            ' thread reads it.
            Assert.True(h.Log.ToArray().Any(Function(l) l.StartsWith("Message|Event|REC1=>**OFFHOOK|")))
            Host.Server.Execute("onhook REC1 2 3")
            ' On hook, the server's info is the seconds the channel was off hook; it is expected
            ' to read 0 when the call lasted under half a second.
            Assert.True(h.WaitFor("Event|RefreshChannelState|REC1|2|3||0||"))
        End Using
    End Sub

    <Fact>
    Public Sub RaiseRunsOnPrtsThreadOrIsDropped()
        Using h As New Host(connect:=False)
            ' The raise comes from a worker thread, yet the assertions below expect the handler to
            ' run on the UI thread that owns prt.
            Dim worker As New Thread(Sub() h.Control.RaiseOnEvent(EventType.Refresh, "REC1", 1, 2))
            worker.Start()
            worker.Join()
            Assert.True(h.WaitFor("Event|Refresh|REC1|1|2||||"))
            Assert.Equal(Host.UiThread, h.EventThread)

            ' Once prt is cleared, both raises are expected to be dropped. After the pause, Log
            ' must still hold only the single Refresh entry; with connect:=False no State entries
            ' are logged.
            h.Control.prt = Nothing
            h.Control.RaiseOnMessage(enmMsgType.Comment, "dropped")
            h.Control.RaiseOnConnectionStateChanged(ConnectionStateType.Errored, 1)
            Thread.Sleep(300)
            Assert.Equal(1, h.Log.Count)
        End Using
    End Sub

    <Theory>
    <InlineData("RING", "Event|Ringing|REC1|1|2|Card 1 Channel 2|x|x|")>
    <InlineData("NEWCARDDETACHED", "Event|DetachCard|REC1|1|-1||||")>
    <InlineData("CARDREFINDED", Nothing)>
    <InlineData("NOSUCHEVENT", Nothing)>
    Public Sub EventTypeNamesMapOrAreDropped(ByVal name As String, ByVal expected As String)
        Using h As New Host()
            ' Each name is pushed with time t, card 1, channel 2 and info x. SingleOrDefault fails
            ' on more than one Event line and gives Nothing when there is none, which is what the
            ' Nothing rows expect.
            Push(h, "REC1=>**" & name & "|t|1|2|x")
            Assert.Equal(expected, h.Log.ToArray().SingleOrDefault(Function(l) l.StartsWith("Event|")))
        End Using
    End Sub

    <Fact>
    Public Sub RecorderEventsRaiseTheirFollowUps()
        Using h As New Host()
            Push(h, "REC1=>**STOPSAVE|t|1|2|file",
                    "REC1=>**ConnectionChange|t|0|0|Connected",
                    "REC1=>**CARDATTACHED|t|2|0|ok",
                    "REC1=>**RECORDER|t|ConnectionChange|x|DisConnected",
                    "REC1=>**RECORDER|t|ConnectionChange|x|Connected",
                    "offhook REC1 1 4 12")
            For Each line As String In {"Event|StopSave|REC1|1|2|Card 1 Channel 2|file|file|",
                                        "Event|RefreshChannelState|REC1|1|2||file||",
                                        "Event|ConnectionChanged|REC1|0|0|Card 0 Channel 0|Connected|Connected|",
                                        "Event|RefreshServerState|REC1|0|0|0|Connected||",
                                        "Event|AttachCard|REC1|2|0|Card 2 Channel 0|ok|ok|",
                                        "Event|RefreshServerState|REC1|2|-1||||",
                                        "Event|DisConnectARecorder|REC1|0|0|Card 0 Channel 0|DisConnected|DisConnected|",
                                        "Event|ConnectRecorder|REC1|0|0|Card 0 Channel 0|Connected|Connected|",
                                        "Event|OffHook|REC1|1|4|Card 1 Channel 4|12|12|"}
                Assert.True(h.Has(line), line)
            Next
            ' The seven-digit number in PushedEventReachesTheHostWithItsFollowUps brings a
            ' SubscriberDetect; the number 12 is expected to bring none.
            Assert.DoesNotContain(h.Log, Function(l) l.StartsWith("Event|SubscriberDetect|"))
            ' The shared server keeps channel state across tests, so the channel is put back on
            ' hook.
            Host.Server.Execute("onhook REC1 1 4")
        End Using
    End Sub

    <Fact>
    Public Sub FramesAreParsedWhateverTheirFormOrSplit()
        Using h As New Host()
            Dim longInfo As New String("9"c, 300)
            ' The server's Send writes each "." as "$", so "rec.1" arrives disguised and is
            ' expected back as REC.1. The 300-digit info is expected to come through whole.
            Push(h, "ARCHIVESERVER=>**1|2|OFFHOOK|a|b|c|d",
                    "reset",
                    "*Reconnect TVSServer connection(in 10 second later)",
                    "rec.1=>**RING|t|1|2|x",
                    "REC1=>**RING|t|1|2|" & longInfo)
            Assert.True(h.Has("Event|OffHook|localhost|1|2|Card 1 Channel 2|a|d|"))
            ' Both "reset" (the Reset notice) and the Reconnect notice are expected to raise
            ' DestroyAll, giving exactly two entries.
            Assert.Equal(2, h.Log.Where(Function(l) l = "Event|DestroyAll|ARCHIVESERVER|-1|-1||||").Count)
            Assert.True(h.Has("Message|Comment|*Reset TVSServer connection(in 10 second later)"))
            Assert.True(h.Has("Event|Ringing|REC.1|1|2|Card 1 Channel 2|x|x|"))
            Assert.True(h.Has("Event|Ringing|REC1|1|2|Card 1 Channel 2|" & longInfo & "|" & longInfo & "|"))
        End Using
    End Sub
End Class
