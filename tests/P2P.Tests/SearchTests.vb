Imports System.Net
Imports System.Net.Sockets

' 問い合わせ across peers, and closing a peer, with the name server stand-in and three peers.
Public Class SearchTests
    ''' <summary>
    ''' Held in the sorted, duplicate-free form that Settled returns: order code, customer, date,
    ''' product, price, quantity and discount.
    ''' </summary>
    Private Shared ReadOnly Restaurants As String() = {
        "10248 レストラン青山 1996-07-04 チーズ \980 10個 0%割引",
        "10248 レストラン青山 1996-07-04 パスタ \1400 12個 0%割引",
        "10249 レストラン青山 1996-07-05 ビール \350 24個 5%割引",
        "10254 レストラン港南 1996-07-11 パスタ \1400 20個 5%割引"}
    Private Shared ReadOnly Cooking As String() = {
        "10252 フランス料理ソレイユ 1996-07-09 オリーブオイル \2100 4個 0%割引",
        "10252 フランス料理ソレイユ 1996-07-09 チーズ \980 8個 5%割引",
        "10255 日本料理みやび 1996-07-12 日本酒 \3200 6個 0%割引"}

    <Fact>
    Public Sub SearchListsEveryMatchingOrderOfThePeers()
        WithPeers(3, Sub(group)
                         Dim a As Form1 = group(0)
                         ' Waits until a is connected to both others, or a search could reach
                         ' fewer peers.
                         Assert.True(WaitFor(Function() a.ClientConnects.Count = 2))
                         Search(a, "レストラン")
                         ' Settled drops duplicates, so an order found through more than one path
                         ' counts once.
                         Assert.Equal(Restaurants, Settled(a, "ListBox2"))
                         Search(a, "料理")
                         Assert.Equal(Cooking, Settled(a, "ListBox2"))
                         Search(a, "該当なし")
                         ' A search with no match leaves the list empty, so each search clears the
                         ' results of the one before.
                         Assert.Empty(Settled(a, "ListBox2"))
                         Search(a, "レストラン")
                         ' Repeating the first search gives the same lines, not twice as many.
                         Assert.Equal(Restaurants, Settled(a, "ListBox2"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ClosingAPeerEndsItsThreadsAndTheOthersKeepSearching()
        WithPeers(3, Sub(group)
                         Dim a As Form1 = group(0), b As Form1 = group(1)
                         Assert.True(WaitFor(Function() a.ClientConnects.Count = 2 AndAlso b.ClientConnects.Count = 2))
                         ' The threads are gathered before b closes. Afterwards b's listener,
                         ' name-server reader, per-client and per-connection threads must all end.
                         Dim threads As New List(Of Threading.Thread) From {PrivateThread(b, "ListenThread"), PrivateThread(b, "HostThread")}
                         threads.AddRange(b.ClientAccesses.Cast(Of ClientAccess).Select(Function(access) access.ClientThread))
                         threads.AddRange(b.ClientConnects.Cast(Of ClientConnect).Select(Function(connect) PrivateThread(connect, "ConnectThread")))
                         ' The test takes a's first connection as its connection to b.
                         Dim toB As Threading.Thread = PrivateThread(a.ClientConnects(0), "ConnectThread")
                         Peers.Close(b)
                         Assert.All(threads.Concat({toB}), Sub(t) Assert.True(t.Join(5000)))
                         Search(a, "料理")
                         ' With b gone, a still gets its answers from c.
                         Assert.Equal(Cooking, Settled(a, "ListBox2"))
                     End Sub)
    End Sub

    ' Two peers may hold the same customer: one already gathered leaves the next ones to be asked for.
    <Fact>
    Public Sub CustomersAfterOneAlreadyGatheredAreStillAskedFor()
        Dim f As Form1 = Peers.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim connect As New ClientConnect(f)
        Try
            ' An empty connection list and an enabled button stand in for what connecting through
            ' a name server would set up.
            f.ClientConnects = New ArrayList
            Find(Of Button)(f, "btnSend").Enabled = True
            Click(f, "btnSend")
            connect.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
            connect.CAStart()
            Using answering As TcpClient = listener.AcceptTcpClient()
                Send(answering, "uname:(1,'レストラン青山')")
                ' The first answer names customer 1, so its orders are asked for.
                Assert.Equal("order:1", Receive(answering))
                Send(answering, "uname:(1,'レストラン青山')(6,'レストラン港南')")
                ' Customer 1 was already gathered, so only 6 is asked for, even though it comes
                ' after 1.
                Assert.Equal("order:6", Receive(answering))
            End Using
        Finally
            listener.Stop()
            Peers.Close(f)
        End Try
    End Sub
End Class
