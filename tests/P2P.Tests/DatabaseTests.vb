Imports System.Net
Imports System.Net.Sockets

' A peer's answers from its own Northwind.mdb, through ClientAccess as Form1.ListenerStart creates it.
Public Class DatabaseTests
    ''' <summary>
    ''' Starts a peer and joins it to a fresh loopback socket pair, so that queries go straight to
    ''' the peer with no name server. The listener is given port 0, so the system picks a free port.
    ''' ClientAccess serves the accepted end, as Form1 would for another peer. The queries are sent
    ''' one at a time, and each is answered before the next is sent. Finally stops the listener and
    ''' closes the peer, even when an assertion fails.
    ''' </summary>
    Private Shared Function Ask(ByVal ParamArray queries As String()) As String()
        Dim f As Form1 = Peers.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' The client connects before AcceptTcpClient is called; the started listener holds the
            ' pending connection until it is accepted.
            Using asker As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
                Dim access As New ClientAccess(listener.AcceptTcpClient(), f)
                access.CAStart()
                Return Array.ConvertAll(queries, Function(q)
                                                     ' Each reply is whatever a single Read returns,
                                                     ' waiting at most 5 seconds.
                                                     Send(asker, q)
                                                     Return Receive(asker)
                                                 End Function)
            End Using
        Finally
            listener.Stop()
            Peers.Close(f)
        End Try
    End Function

    <Fact>
    Public Sub UnameListsCustomersWhoseNameHoldsTheKeywordInCodeOrder()
        Dim replies As String() = Ask("uname:レストラン", "uname:該当なし")
        Assert.Equal("uname:(1,'レストラン青山')(6,'レストラン港南')", replies(0))
        ' A keyword that matches nothing still gets an answer: the bare prefix with no tuples.
        Assert.Equal("uname:", replies(1))
    End Sub

    <Fact>
    Public Sub OrderGivesAnInsertForEachOrderLineOfEachCustomer()
        ' The second query puts two requests into one write, and both customers' rows come back in
        ' a single reply.
        Dim replies As String() = Ask("order:2", "order:2order:5")
        Const Insert As String = "insert into wOrder (受注コード,得意先コード,受注日,商品名,単価,数量,割引) values "
        Dim ofTwo As String() = {Insert & "(10250,2,'1996-07-08','チャイ',1800,10,0) ", Insert & "(10250,2,'1996-07-08','コーヒー豆',2300,5,10) "}
        Dim ofFive As String() = {Insert & "(10253,5,'1996-07-10','日本酒',3200,12,10) ", Insert & "(10253,5,'1996-07-10','ビール',350,48,15) "}
        Assert.Equal(ofTwo.OrderBy(Function(s) s), Statements(replies(0)))
        Assert.Equal(ofTwo.Concat(ofFive).OrderBy(Function(s) s), Statements(replies(1)))
    End Sub

    Private Shared Function Statements(ByVal reply As String) As IEnumerable(Of String)
        Assert.StartsWith("order:insert ", reply)
        ' Drops the 6-character "order:" prefix and splits at each "insert ", then puts the word
        ' back on each piece. Each statement keeps its trailing space. For example, "order:insert
        ' x insert y " gives "insert x " and "insert y ". The pieces are sorted so that their
        ' order in the reply does not matter.
        Return reply.Substring(6).Split({"insert "}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) "insert " & s).OrderBy(Function(s) s)
    End Function

    <Fact>
    Public Sub SearchEmptiesTheWorkTablesFirst()
        ' Opens the peer's Northwind.mdb directly through SQLite and puts one row into each work
        ' table before the peer searches.
        Using db As New Mono.Data.Sqlite.SqliteConnection("Data Source=Northwind.mdb")
            db.Open()
            Dim sql As Mono.Data.Sqlite.SqliteCommand = db.CreateCommand()
            sql.CommandText = "INSERT INTO wTokuisaki VALUES (1, 'レストラン青山'); INSERT INTO wOrder VALUES (10248, 1, '1996-07-04', 'パスタ', 1400, 12, 0)"
            sql.ExecuteNonQuery()
            WithPeers(1, Sub(group)
                             Search(group(0), "レストラン")
                             sql.CommandText = "SELECT (SELECT COUNT(*) FROM wTokuisaki) + (SELECT COUNT(*) FROM wOrder)"
                             ' The count is read right after the click returns, with no waiting,
                             ' so the tables must be emptied within the click. SQLite returns
                             ' COUNT as a 64-bit integer, hence 0L.
                             Assert.Equal(0L, sql.ExecuteScalar())
                         End Sub)
        End Using
    End Sub
End Class
