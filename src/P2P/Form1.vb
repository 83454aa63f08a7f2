' A peer-to-peer chat client form that registers with a host over TCP, learns the other users from
' the host and opens a direct connection to each of them. Pressing Connect does several things in
' order: it connects to the host, starts a listener thread that wraps each incoming peer in a
' ClientAccess, and sends this client's address, port and user name. It then starts DataRead to
' process host traffic and asks for the user list. DataRead turns each "sysmess : user" reply into
' cli_param entries and ClientConnect objects, which btnSend_Click later writes to. Closing the
' form after connecting runs end_func, which wakes and stops the listener, notifies accepted peers
' and closes the sockets it holds.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Math
Imports System.Threading
Imports System.Text
Imports System.Data
Imports System.Data.OleDb

Namespace P2P
Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Holds the socket most recently accepted by ListenerStart; end_func closes whatever it holds
    ''' at shutdown.
    ''' </summary>
    Private TcpCli As TcpClient
    Private ListenThread As Thread
    ''' <summary>
    ''' Derived from the current second: Second/100 is a fraction from 0 to 0.59, so the port ranges
    ''' from 1024 up to about 29419; at second 30 it is 48127*0.3+1024 = 15462.1, stored as 15462.
    ''' </summary>
    Private PortNumber As Integer = 48127 * (Second(Now) / 100) + 1024
    Private Tlistener As TcpListener
    ''' <summary>
    ''' Created once with the form; btnConnect is disabled after the first connect, so Connect is
    ''' called on it only once.
    ''' </summary>
    Private TcpHost As New TcpClient
    Private HostThread As Thread
    ''' <summary>
    ''' The host stream read by DataRead, also closed by end_func.
    ''' </summary>
    Private NNStream As NetworkStream
    '======================================================
    'Structure定義
    Structure Client_Array
        Dim cli_ip As String
        Dim cli_port As Integer
        Dim cli_user As String
    End Structure
    ''' <summary>
    ''' Index 0 is never filled; parsed peers are appended from index 1, so UBound(cli_param) &gt; 0
    ''' means at least one peer is recorded.
    ''' </summary>
    Public cli_param(0) As Client_Array
    '======================================================
    Public ClientConnects As ArrayList
    Public ClientAccesses As ArrayList
    ''' <summary>
    ''' Bracketed because Continue is a keyword; cleared by end_func so the accept loop in
    ''' ListenerStart exits.
    ''' </summary>
    Public [Continue] As Boolean = True
    Public UserName As String

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

#Region " フォーム初期処理 "
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        lblPort.Text = PortNumber
        ' Default name from the clock, e.g. minute 5 and second 9 give "user59".
        txtUser.Text = "user" & Minute(Now) & Second(Now)

    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' A disabled Connect button means a connection was made, so only then are there threads
        ' and sockets for end_func to shut down.
        If btnConnect.Enabled = False Then
            Call end_func()
        End If
    End Sub
#End Region
    '****************************************************************************************
    ' ネームサーバーへの接続
    '****************************************************************************************
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        '=============================================
        ' ホスト側への接続
        '=============================================
        TcpHost.Connect(txtHost.Text, lblHPort.Text)
        '=============================================
        ' ボタンの無効処理
        '=============================================
        btnConnect.Enabled = False
        btnSend.Enabled = True
        '=============================================
        ' リスナースレッドの起動
        '=============================================
        ListenThread = New Thread(AddressOf ListenerStart)
        ListenThread.Start()
        '=============================================
        ' ホスト側への接続通知の送信
        '=============================================
        Dim ns As NetworkStream = TcpHost.GetStream
        Dim msg As String
        Dim bytes As Byte()
        ' Every field, including the last, ends in a comma, the same comma-terminated ip,port,user
        ' layout DataRead parses from user-list replies; all messages here are encoded as UTF-16
        ' through Encoding.Unicode.
        msg = "sysmess : " + Trim(lblIP.Text) + "," + Trim(lblPort.Text) + "," + Trim(txtUser.Text) + ","
        bytes = System.Text.Encoding.Unicode.GetBytes(msg)
        ns.Write(bytes, 0, bytes.Length)
        '=============================================
        ' ユーザー名の設定
        '=============================================
        UserName = Trim(txtUser.Text)
        '=============================================
        ' Hostからのメッセージ読み込みスレッドの起動
        '=============================================
        HostThread = New Thread(AddressOf DataRead)
        HostThread.Start()
        ' DataRead has just been started; after a one-second pause the user-list request goes out
        ' as a write separate from the registration, and its reply is handled on the DataRead
        ' thread.
        Thread.Sleep(1000)
        Call GetUserInfo()
    End Sub
    '****************************************************************************************
    ' クライアントに対するメッセージ送信
    '****************************************************************************************
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        '=============================================
        ' ListBox2をクリアにする
        ' ワークテーブルをクリア
        '=============================================
        ListBox2.Items.Clear()
        ' Both work tables are emptied on every send, before the text goes out to peers.
        Call DeleteWorkTable()

        '=============================================
        ' クライアントコネクトへの送信処理
        '=============================================
        Dim i As Integer
        Dim bytes As Byte()
        Dim msg As String
        Dim ns As NetworkStream
        ' Peers receive "uname:" followed by the typed text.
        msg = "uname:" + Trim(txtSend.Text)
        bytes = System.Text.Encoding.Unicode.GetBytes(msg)

        ' Before the first user list arrives, there is no peer to ask yet.
        If Not ClientConnects Is Nothing Then
            For i = 0 To ClientConnects.Count - 1
                ' Write errors are swallowed per peer so one closed connection does not stop
                ' delivery to the rest; ConSock is resolved at run time because ArrayList items
                ' are typed Object.
                Try
                    ns = ClientConnects.Item(i).ConSock.GetStream
                    ns.Write(bytes, 0, bytes.Length)
                Catch
                End Try
            Next i
        End If

        '=============================================
        ' Textクリア
        '=============================================
        txtSend.Text = ""
        txtSend.Focus()
    End Sub
    '****************************************************************************************
    ' ワークテーブルのクリア
    '****************************************************************************************
    Private Sub DeleteWorkTable()
        Dim ocm As OleDbCommand
        Dim ocn As New OleDbConnection
        ocn.ConnectionString = GetConnStr()
        ocn.Open()
        '=============================================
        ' ワークテーブルクリア
        '=============================================
        ocm = ocn.CreateCommand
        ' Jet SQL accepts the "DELETE * FROM" form; both statements remove every row and share one
        ' open connection.
        ocm.CommandText = "DELETE * FROM wTokuisaki"
        ocm.ExecuteNonQuery()
        ocm.CommandText = "DELETE * FROM wOrder"
        ocm.ExecuteNonQuery()

        ocn.Close()

    End Sub
    '****************************************************************************************
    ' Hostからのメッセージ読み込みと処理
    '****************************************************************************************
    Private Sub DataRead()
        Dim msg As String
        ' Runs on HostThread; list updates below go through BeginInvoke because ListBox1 belongs
        ' to the form's thread.
        NNStream = TcpHost.GetStream
        Dim dataExist As Boolean = False
        Do
            Try
                ' The array has ReceiveBufferSize + 1 elements and is newly zeroed on each pass.
                ' The decoded string therefore carries trailing NUL characters. Each Read is
                ' handled as one whole message. Zero bytes mean the host closed the connection.
                Dim bytes(TcpHost.ReceiveBufferSize) As Byte
                Dim pnt As Integer
                Dim tmp As Integer
                If NNStream.Read(bytes, 0, TcpHost.ReceiveBufferSize) = 0 Then Exit Do
                '=============================================
                ' 切断通知を受け取る
                '=============================================
                If InStr(1, System.Text.Encoding.Unicode.GetString(bytes), "sysmess : svr shutdown") <> 0 Then
                    ListBox1.BeginInvoke(New Func(Of Object, Integer)(AddressOf ListBox1.Items.Add), "サーバーから切断されました")
                    Exit Do
                End If
                '=============================================
                ' 入力データ判定 sysmess:=>システム制御情報 それ以外は一般情報
                '=============================================
                tmp = InStr(1, System.Text.Encoding.Unicode.GetString(bytes), "sysmess : user")

                ' InStr is 1-based and "sysmess : user" is 14 characters long, so Mid from tmp +
                ' 14 starts at the first character after the marker.
                If tmp > 0 Then
                    '=============================================
                    ' ListBoxに挿入する文字列を取り出す
                    '=============================================
                    msg = Trim(Mid(System.Text.Encoding.Unicode.GetString(bytes), tmp + 14))

                    '=============================================
                    ' カンマセパレート文字列の分解
                    '=============================================
                    pnt = InStr(msg, ",")

                    '=============================================
                    ' データが存在する場合
                    '=============================================
                    If UBound(cli_param) > 0 Then
                        ' Set only when peers were recorded before this reply; it is never reset,
                        ' so every later reply takes the single-connection branch.
                        dataExist = True
                    End If
                    ' Each pass consumes three comma-terminated fields. Example:
                    ' "h1,15462,user59," gives ip h1, port 15462 and user user59, leaving no
                    ' comma, so the loop ends; a trailing fragment without a comma is ignored. The
                    ' port text is converted to Integer implicitly.
                    Do While pnt > 0
                        ReDim Preserve cli_param(UBound(cli_param) + 1)
                        cli_param(UBound(cli_param)).cli_ip = Mid(msg, 1, InStr(msg, ",") - 1)
                        msg = Trim(Mid(msg, InStr(msg, ",") + 1))
                        cli_param(UBound(cli_param)).cli_port = Mid(msg, 1, InStr(msg, ",") - 1)
                        msg = Trim(Mid(msg, InStr(msg, ",") + 1))
                        cli_param(UBound(cli_param)).cli_user = Mid(msg, 1, InStr(msg, ",") - 1)
                        msg = Trim(Mid(msg, InStr(msg, ",") + 1))
                        pnt = InStr(msg, ",")
                        '=============================================
                        ' ListBox1に接続クライアントリスト追加
                        '=============================================
                        ListBox1.BeginInvoke(New Func(Of Object, Integer)(AddressOf ListBox1.Items.Add), "[ユーザー名]" & cli_param(UBound(cli_param)).cli_user & " [アドレス]" & cli_param(UBound(cli_param)).cli_ip & " [ポート]" & cli_param(UBound(cli_param)).cli_port)
                    Loop
                    ' On a later reply only the last appended entry gets a new ClientConnect; on
                    ' the first reply ConnectAllClient connects to every entry.
                    If dataExist Then
                        tmp = ClientConnects.Add(New ClientConnect(Me))
                        ClientConnects.Item(tmp).Connect(cli_param(UBound(cli_param)).cli_ip, cli_param(UBound(cli_param)).cli_port)
                        ClientConnects.Item(tmp).CAStart()
                    Else
                        Call ConnectAllClient()
                    End If
                Else
                    '=============================================
                    ' 通常データの場合、ListBox1に出力
                    '=============================================
                    ListBox1.BeginInvoke(New Func(Of Object, Integer)(AddressOf ListBox1.Items.Add), System.Text.Encoding.Unicode.GetString(bytes))
                End If
            Catch
                Exit Do
            End Try
        Loop
        NNStream.Close()
        TcpHost.Close()
    End Sub
    '****************************************************************************************
    ' リスナースレッド関連処理
    '****************************************************************************************
    Private Sub ListenerStart()
        ClientAccesses = New ArrayList

        '=============================================
        ' LISTEN実行
        '=============================================
        Try
            ' Listens on all local addresses at PortNumber.
            Tlistener = New TcpListener(PortNumber)
            Tlistener.Start()
        Catch
            '=============================================
            ' ポート重複の場合、ポート番号を変更して
            ' 再度起動
            '=============================================
            PortNumber = 48127 * (Second(Now) / 100) + 1024
            ' The retry picks a new port from the clock and runs only once; lblPort is updated
            ' through BeginInvoke because this code runs on ListenThread.
            lblPort.BeginInvoke(New MethodInvoker(Sub() lblPort.Text = PortNumber))
            Tlistener = New TcpListener(PortNumber)
            Tlistener.Start()
        End Try

        '=============================================
        ' クライアントアクセスの取得
        '=============================================
        Do
            ' Blocks until a peer connects; the throwaway connection made by end_func is what
            ' releases it at shutdown.
            TcpCli = Tlistener.AcceptTcpClient()

            ' Checked after the accept returns, so the wake-up connection from end_func is not
            ' wrapped in a ClientAccess once Continue is False.
            If [Continue] = False Then Exit Do

            Dim i As Integer
            ' Each accepted socket is wrapped with a reference to this form and started;
            ' ClientAccesses is the list end_func walks to send the shutdown notice.
            i = ClientAccesses.Add(New ClientAccess(TcpCli, Me))
            ClientAccesses.Item(i).CAStart()
        Loop
    End Sub
    '****************************************************************************************
    ' 全クライアントの情報要求処理
    '****************************************************************************************
    Private Sub GetUserInfo()
        Dim ns As NetworkStream
        Dim Msg As String
        Dim Bytes As Byte()

        ns = TcpHost.GetStream
        ' Written on the host stream; the reply arrives in DataRead as a "sysmess : user" message.
        Msg = "sysmess : user"
        Bytes = System.Text.Encoding.Unicode.GetBytes(Msg)
        ns.Write(Bytes, 0, Bytes.Length)
    End Sub
    '****************************************************************************************
    ' 全クライアントへの一斉接続処理
    '****************************************************************************************
    Private Sub ConnectAllClient()
        Dim chk As Integer
        ' Replaces any earlier list, then connects to entries 1 through UBound; index 0 is skipped
        ' because it is never filled.
        ClientConnects = New ArrayList
        For chk = 1 To UBound(cli_param)
            Dim ret As Integer
            ret = ClientConnects.Add(New ClientConnect(Me))
            ClientConnects.Item(ret).Connect(cli_param(chk).cli_ip, cli_param(chk).cli_port)
            ClientConnects.Item(ret).CAStart()
        Next
    End Sub
    '****************************************************************************************
    ' 終了処理
    '****************************************************************************************
    Private Sub end_func()
        Dim dummy As TcpClient
        Dim i As Integer
        Dim bytes As Byte()

        '=============================================
        ' スレッドのシャットダウンフラグセット
        '=============================================
        dummy = New TcpClient
        ' Cleared before the dummy connect so the listener thread, once woken, leaves its loop
        ' instead of registering the dummy.
        [Continue] = False
        '=============================================
        ' ダミープロセスを起動し、リスナースレッドを
        ' ループから脱出させる
        '=============================================
        dummy.Connect("localhost", PortNumber)
        ' Closed right away; only its arrival at the listener matters.
        dummy.Close()

        '=============================================
        ' リスナーの停止
        '=============================================
        Tlistener.Stop()

        '=============================================
        ' 接続している全てのアクセスにシャットダウン
        ' メッセージを送る
        '=============================================
        bytes = System.Text.Encoding.Unicode.GetBytes("sysmess : svr shutdown")
        ' Each accepted peer gets "sysmess : svr shutdown", the text DataRead treats as a
        ' disconnect notice, then its stream and socket are closed; failures are ignored per peer.
        For i = 0 To ClientAccesses.Count - 1
            Try
                ClientAccesses.Item(i).nStream.Write(bytes, 0, bytes.Length)
                ClientAccesses.Item(i).nStream.Close()
                ClientAccesses.Item(i).CliSock.Close()
            Catch
            End Try
        Next i
        ' Still Nothing if no user list has been processed yet.
        If Not ClientConnects Is Nothing Then
            For i = 0 To ClientConnects.Count - 1
                Try
                    ClientConnects.Item(i).nStream.Close()
                    ClientConnects.Item(i).ConSock.Close()
                Catch
                End Try
            Next i
        End If
        TcpHost.Close()
        NNStream.Close()
        TcpCli.Close()
    End Sub
    Public Function GetConnStr() As String
        ' 実行パスを取得
        Dim ProjectPath As String = _
         System.Reflection.Assembly.GetExecutingAssembly().Location

        '末尾から"\"を検索し、その左側の文字列を検索を返す
        Dim buf As String = ProjectPath
        ' Keeps everything up to and including the last backslash. Example: "D:\bin\p.exe" has its
        ' last "\" at 7, giving "D:\bin\" and Data Source D:\bin\Northwind.mdb. If InStrR returns
        ' 0 the prefix is empty and the file name stands alone.
        buf = Strings.Left(buf, InStrR(buf, "\"))

        ' Uses the Jet 4.0 OLE DB provider, which opens Access .mdb files.
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" _
             & buf & "Northwind.mdb"
    End Function
    ''' <summary>
    ''' Returns the 1-based position where the last occurrence of seastr starts, or 0 if there is
    ''' none, by repeating a forward InStr from just past each match.
    ''' </summary>
    Public Function InStrR(ByVal seatxt As String, ByVal seastr As String) As Integer

        Dim rot As Integer
        Dim pnt As Integer
        rot = 1
        pnt = InStr(rot, seatxt, seastr)

        '文字列が発見されなかったら、0を返す
        If pnt = 0 Then Return 0

        '末尾まで検索する
        While pnt <> 0
            ' Example: for "a\b\c" and "\", matches at 2 and then 4 set rot to 3 and then 5; the
            ' next search finds nothing, and 5 - 1 = 4 is returned.
            rot = pnt + Len(seastr)
            pnt = InStr(rot, seatxt, seastr)
        End While

        Return rot - Len(seastr)
    End Function
End Class
End Namespace
