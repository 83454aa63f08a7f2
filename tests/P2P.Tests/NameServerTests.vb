Imports System.Net.Sockets

' Form1's connection jobs, driven by its 接続 button against the name server stand-in.
Public Class NameServerTests
    Private Shared Function Entry(ByVal f As Form1) As String
        ' The line a peer shows for another peer: user name, loopback address and that peer's
        ' listening port.
        Return "[ユーザー名]" & f.UserName & " [アドレス]127.0.0.1 [ポート]" & Find(Of Label)(f, "lblPort").Text
    End Function

    Private Shared Function ConnectedTo(ByVal f As Form1, ByVal ParamArray others As Form1()) As Boolean
        Dim ports As Integer() = Array.ConvertAll(others, Function(o) CInt(Find(Of Label)(o, "lblPort").Text))
        ' Matches the remote ports of f's outgoing connections against the other peers' listening
        ' ports. Both sides are sorted, so order does not matter, but a missing or doubled
        ' connection fails.
        Return f.ClientConnects.Cast(Of ClientConnect).Select(Function(c) CType(c.ConSock.Client.RemoteEndPoint, Net.IPEndPoint).Port).OrderBy(Function(p) p).SequenceEqual(ports.OrderBy(Function(p) p))
    End Function

    <Fact>
    Public Sub ConnectingRegistersListensAndConnectsToEachPeerListed()
        WithPeers(1, Sub(group)
                         Dim first As Form1 = group(0)
                         ' A lone peer sees only its own registration and makes no outgoing
                         ' connection.
                         Assert.Equal({first.UserName & " を登録しました"}, Lines(first, "ListBox1"))
                         Assert.Empty(first.ClientConnects)
                         Assert.True(Find(Of Button)(first, "btnSend").Enabled)
                         Assert.False(Find(Of Button)(first, "btnConnect").Enabled)
                         ' The constructor throws if nothing listens on the shown port, so this
                         ' proves the peer listens.
                         Using probe As New TcpClient("127.0.0.1", CInt(Find(Of Label)(first, "lblPort").Text))
                         End Using

                         Dim second As Form1 = Peers.Connect()
                         Try
                             ' Two lines are its own registration and the first peer's entry.
                             Assert.True(WaitFor(Function() Lines(second, "ListBox1").Length = 2))
                             Assert.Equal({second.UserName & " を登録しました", Entry(first)}, Lines(second, "ListBox1"))
                             Assert.True(ConnectedTo(second, first))
                             Assert.True(Find(Of Button)(second, "btnSend").Enabled)
                         Finally
                             Peers.Close(second)
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub EachEarlierPeerShowsAndConnectsToALaterOne()
        WithPeers(3, Sub(group)
                         Dim a As Form1 = group(0), b As Form1 = group(1), c As Form1 = group(2)
                         Assert.True(WaitFor(Function() group.All(Function(p) Lines(p, "ListBox1").Length = 3)))
                         ' Skip(1) drops each peer's own registration line. The entries follow in
                         ' registration order, including those of peers that registered later.
                         Assert.Equal({Entry(b), Entry(c)}, Lines(a, "ListBox1").Skip(1))
                         Assert.Equal({Entry(a), Entry(c)}, Lines(b, "ListBox1").Skip(1))
                         Assert.Equal({Entry(a), Entry(b)}, Lines(c, "ListBox1").Skip(1))
                         Assert.True(WaitFor(Function() ConnectedTo(a, b, c) AndAlso ConnectedTo(b, a, c) AndAlso ConnectedTo(c, a, b)))
                     End Sub)
    End Sub

    <Fact>
    Public Sub APeerStopsReadingWhenTheNameServerClosesWithoutNotice()
        ' A bare listener takes the place of the name server. It accepts the peer and closes at
        ' once, so the peer reads end of stream.
        Dim server As New TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        Dim f As Form1 = Peers.Start()
        Try
            ' The peer takes the server's port from lblHPort.
            Find(Of Label)(f, "lblHPort").Text = CType(server.LocalEndpoint, Net.IPEndPoint).Port
            Click(f, "btnConnect")
            server.AcceptTcpClient().Close()
            Assert.True(PrivateThread(f, "HostThread").Join(5000))
            ' No registration reply ever arrived, so the list stays empty.
            Assert.Empty(Lines(f, "ListBox1"))
        Finally
            server.Stop()
            Peers.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EachPeerShowsWhenTheNameServerStops()
        Dim server As Process = StartNameServer()
        Dim a As Form1 = Peers.Connect(), b As Form1 = Peers.Connect()
        Try
            StopNameServer(server)
            Assert.True(WaitFor(Function() Lines(a, "ListBox1").Last() = "サーバーから切断されました" AndAlso Lines(b, "ListBox1").Last() = "サーバーから切断されました"))
        Finally
            Peers.Close(a, b)
        End Try
    End Sub
End Class
