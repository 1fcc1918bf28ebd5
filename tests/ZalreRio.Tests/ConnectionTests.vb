Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Xunit

Public Class ConnectionTests

    ''' <summary>
    ''' With connect:=False the Host never sets ServerName or IsConnected, so About is expected to
    ''' answer with the fixed not-connected text instead of asking any server.
    ''' </summary>
    <Fact>
    Public Sub QueryWithoutClientSaysNotConnected()
        Using h As New Host(connect:=False)
            Assert.Equal("Not Connected(please speciy ServerName='yourserver' and IsConnected=true)", h.Control.About)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectLogsInAndShowsTheConnectedGlobe()
        Using h As New Host(connect:=False)
            ' The image before connecting is kept so that the assertion below can require that
            ' connecting replaces it with a different object.
            Dim before = h.Control.BackgroundImage
            ' Reading Host.Server creates and starts the shared server on first use, so the login
            ' below has something to reach.
            Dim s = Host.Server
            h.Control.ServerName = "localhost"
            h.Control.IsConnected = True
            Assert.True(h.WaitFor("State|Connected|0"))
            ' Has rather than WaitFor: by the time Connected is logged, the Connecting entry is
            ' expected to be in Log already.
            Assert.True(h.Has("State|Connecting|0"))
            Assert.True(h.Control.IsConnected)
            Assert.NotNull(h.Control.BackgroundImage)
            Assert.NotSame(before, h.Control.BackgroundImage)
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectStopsTheClientAndDestroysAll()
        Using h As New Host()
            ' The server must see exactly one logged-in client first, so the later drop to zero
            ' can only come from setting IsConnected to False.
            Assert.True(Host.WaitUntil(Function() Host.Server.ClientsList().Count = 1))
            h.Control.IsConnected = False
            Assert.False(h.Control.IsConnected)
            Assert.True(h.WaitFor("Event|DestroyAll|ARCHIVESERVER|-1|-1||||"))
            Assert.True(Host.WaitUntil(Function() Host.Server.ClientsList().Count = 0))
        End Using
    End Sub

    <Fact>
    Public Sub DisposingTheControlLeavesTheServer()
        Using h As New Host()
            ' Dispose runs through Ui because the control was built on the UI thread; the form is
            ' returned only because Ui needs a value.
            Host.Ui(Function()
                        h.Control.Dispose()
                        Return h.Form
                    End Function)
            Assert.True(Host.WaitUntil(Function() Host.Server.ClientsList().Count = 0))
        End Using
    End Sub

    <Fact>
    Public Sub LostLinkOffersTheReconnectWindowUntilRetryIsOff()
        Using h As New Host()
            ' Stop closes every client socket, which should make the control lose its link.
            ' Finally starts the server again, because every later test shares this one instance.
            Host.Server.Stop()
            Try
                Assert.True(h.WaitFor("State|DisConnected|1"), String.Join(vbLf, h.Log))
                Dim f As frmReconnect = Host.Ui(Function() h.Control.ReconnectForm)
                Assert.True(Host.WaitUntil(Function() Host.Ui(Function() f.Visible)))
                Assert.Contains("failed in 1 times", Host.Ui(Function() f.Controls("lblMsg").Text))
                Assert.NotNull(Host.Ui(Function() CType(f.Controls("PictureBox1"), PictureBox).Image))
                Assert.NotNull(Host.Ui(Function() f.Icon))

                ' The client tries again about 5 s later while the window counts down from 20.
                Assert.True(h.WaitFor("State|DisConnected|2", 10))
                ' The remaining seconds are read from the label text. Counting down from 20, the
                ' value must have moved but not yet gone below 10 when the second attempt is
                ' logged.
                Dim left As Integer = CInt(Regex.Match(Host.Ui(Function() f.Controls("lblfixed").Text), "After (\d+) seconds").Groups(1).Value)
                Assert.InRange(left, 10, 19)

                ' Turning Retry off is expected to log DisConnected with count 0 at once (Has, not
                ' WaitFor) and to leave IsConnected false within 10 s.
                h.Control.Retry = False
                Assert.True(h.Has("State|DisConnected|0"))
                Assert.True(Host.WaitUntil(Function() Not h.Control.IsConnected, 10))
                Host.Ui(Function()
                            f.Close()
                            Return f
                        End Function)
            Finally
                Host.Server.Start()
            End Try
        End Using
    End Sub
End Class
