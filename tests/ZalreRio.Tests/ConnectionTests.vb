Imports Xunit

Public Class ConnectionTests

    <Fact>
    Public Sub QueryWithoutClientSaysNotConnected()
        Using h As New Host(connect:=False)
            Assert.Equal("Not Connected(please speciy ServerName='yourserver' and IsConnected=true)", h.Control.About)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectLogsInAndShowsTheConnectedGlobe()
        Using h As New Host(connect:=False)
            Dim before = h.Control.BackgroundImage
            Dim s = Host.Server
            h.Control.ServerName = "localhost"
            h.Control.IsConnected = True
            Assert.True(h.WaitFor("State|Connected|0"))
            Assert.True(h.Has("State|Connecting|0"))
            Assert.True(h.Control.IsConnected)
            Assert.NotNull(h.Control.BackgroundImage)
            Assert.NotSame(before, h.Control.BackgroundImage)
        End Using
    End Sub
End Class
