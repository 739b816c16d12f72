Imports System.Net
Imports System.Net.Sockets
Imports PelroZo.WelvaNex
Imports Xunit

Public Class RemoteTests
    ' A loopback port that nothing listens on: bound once for its number, then let go.
    Friend Shared Function FreePort() As UShort
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return CUShort(port)
    End Function

    <Fact>
    Public Sub NoServerFailsWithCommExceptionAfterThreeAttempts()
        Dim watch = Stopwatch.StartNew()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() WelvaNexFactory.GetWelvaNex(WelvaNexBase.WelvaNexType.PPMS, True, "127.0.0.1", FreePort()))
        Assert.True(ex.GetType().Name = "WelvaNexCommException", ex.ToString())
        Assert.Equal("SetMultiVuType failed after 3 retries.", ex.Message)
        Assert.IsAssignableFrom(Of ServiceModel.CommunicationException)(ex.InnerException)
        Assert.True(watch.Elapsed.TotalSeconds >= 3)
    End Sub
End Class
