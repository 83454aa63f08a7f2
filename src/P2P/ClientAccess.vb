Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


Namespace P2P
''' <summary>
''' Serves one connected client on its own thread. DataReadWrite reads a request, DataReadDB builds
''' the reply text into strDataList, and DataReadWrite sends that text back. This repeats until the
''' peer closes, the form's Continue flag is False, or an exception occurs.
''' </summary>
Public Class ClientAccess
    '-------------------------------------------------------
    'クライアント通信用クラス(サーバ側で使用するクラス)
    'クライアント通信でアクセスしてきたクライアントから
    'のデータを受信してDBを検索する。その後、DBから送る
    'べきデータを取得しクライアント側に送る。
    '-------------------------------------------------------

    '変数定義
    Public CliSock As TcpClient        'クライアントソケット
    Public ClientThread As Thread      'クライアントソケット通信用スレッド
    Private objForm As Form1           'ログを表示するフォーム
    Public nStream As NetworkStream
    ''' <summary>
    ''' Holds the reply text: DataReadDB writes it and DataReadWrite sends it. An unrecognised
    ''' command does not reassign it, so it keeps its previous value.
    ''' </summary>
    Private strDataList As String       'クライアントに渡すデータリスト

    Public Sub New(ByVal ClientSocket As TcpClient, ByRef f As Form1)
        'コンストラクタ
        CliSock = ClientSocket
        objForm = f
    End Sub

    ''' <summary>
    ''' Each call starts a new thread running DataReadWrite; CliSock must already be connected
    ''' because that thread calls GetStream at once.
    ''' </summary>
    Public Sub CAStart()
        'ClientThreadを設定しスレッドを開始
        ClientThread = New Thread(AddressOf Me.DataReadWrite)
        ClientThread.Start()
    End Sub

    Private Sub DataReadWrite()
        'クライアントからの文字列を取得し
        'データベースからクライアントに渡す文字列を取得して
        '送信する
        Dim i As Integer
        Dim byteTemp() As Byte
        Dim RecParam As String     'クライアントから受け取ったデータ
        Dim SendParam As String    'クライアントに送るデデータ

        ' The stream is obtained once and kept in the public field; every read and write in the
        ' loop uses it.
        nStream = CliSock.GetStream
        Do
            Try
                'クライアントからの読み込みを行う
                ReDim byteTemp(CliSock.ReceiveBufferSize)
                ' The buffer is freshly zeroed on each pass. The returned byte count is used only
                ' to detect a closed connection (0); the message length is recovered later from
                ' the zero padding.
                If nStream.Read(byteTemp, 0, CliSock.ReceiveBufferSize) = 0 Then Exit Do

                ' The flag is checked only after a read returns, so a stop request takes effect
                ' when the next message arrives.
                If objForm.[Continue] = False Then Exit Do

                ' The whole buffer is decoded, so the unused zero bytes become NUL characters
                ' after the text, and the loop cuts at the first one. For example, a 12-byte
                ' UTF-16 read of "uname:" gives six characters followed by NULs and leaves
                ' "uname:".
                RecParam = Encoding.Unicode.GetString(byteTemp)
                For i = 1 To Len(RecParam)
                    If (Asc(Mid(RecParam, i, 1)) = 0) Then
                        RecParam = Mid(RecParam, 1, i - 1)
                        Exit For
                    End If
                Next i
                '読み込んだコマンドの応答を作成
                DataReadDB(RecParam)
                SendParam = strDataList      'データリストを作成
                '文字列をUnicode文字で切り分けてbyteとして保持
                byteTemp = Encoding.Unicode.GetBytes(SendParam)

                ' The reply goes out as UTF-16 with no length prefix or terminator.
                nStream.Write(byteTemp, 0, byteTemp.Length)

            Catch
                Exit Do
            End Try
            ' Pauses 200 ms between exchanges.
            Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' Opens a fresh OleDb connection per request and splits the six-character command prefix from
    ''' its argument. It runs the matching query and leaves the formatted reply in strDataList.
    ''' </summary>
    Private Sub DataReadDB(ByVal RecParam As String)
        'クライアント送り元コマンドとデータ：最初の６バイト(コマンドは５バイト＋コロン)
        Dim cat, data As String
        Dim s As String = ""       '検索用SQL文
        'クライアントに送るデータを格納するデータセット
        '  datasetは複雑な検索結果を入れるテーブルの集合体みたいなもの
        Dim dsets1 As New DataSet
        Dim dtable As System.Data.DataTable
        'データベース用変数
        Dim i, j As Integer

        Dim cnx1 As New System.Data.OleDb.OleDbConnection
        Dim cmd1 As System.Data.OleDb.OleDbCommand
        cnx1.ConnectionString = objForm.GetConnStr
        cnx1.Open()
        cmd1 = cnx1.CreateCommand()         'コマンドオブジェクトの生成 
        Dim da As New System.Data.OleDb.OleDbDataAdapter
        '受信文字列の先頭6文字をコマンドとしてcatに、残りをdataに格納
        '例「uname:」，「order:」，など
        cat = Left(RecParam, 6)
        ' Everything after the prefix; empty when the request is six characters or shorter.
        data = Mid(RecParam, 7)

        '前回のデータをクリア
        For Each dtable In dsets1.Tables
            If dtable.TableName = "DataTableDetail" Then
                dsets1.Tables("DataTableDetail").Clear()    'データセットから該クライアントの前回値を消去する
                Exit For
            End If
        Next

        'コマンドごとにデータベースを検索する 
        Select Case cat

            Case "uname:"
                'テーブルから該当データを取り出してデータセットに格納
                s = "SELECT 得意先コード, 得意先名 FROM 得意先"
                s = s + " WHERE (得意先名 Like ?)"
                s = s + " ORDER BY 得意先コード"
                'コマンドテキストをcmd1にセット
                cmd1.CommandText = s
                ' The trimmed argument is wrapped in % so Like matches names containing it
                ' anywhere. It is bound as a parameter rather than spliced into the SQL text.
                cmd1.Parameters.AddWithValue("?", "%" + Trim(data) + "%")
                'データセットを作成
                da.SelectCommand = cmd1
                da.Fill(dsets1, "DataTableDetail")
                'データセットの内容をDataTable型オブジェクトにコピー
                Dim dt As System.Data.DataTable
                dt = dsets1.Tables("DataTableDetail")

                'rows数だけ、データを処理
                '「得意先コード,得意先名称」をまとめて「コード名、コード名，〜」の形に整形
                'クライアントに見せるためのデータリストを作成
                strDataList = cat
                For i = 0 To dt.Rows.Count - 1
                    ' Codes 15 and 27 named Ann and O'Neil give "uname:(15,'Ann')(27,'O''Neil')".
                    ' Doubling quotes lets the receiver find each closing quote, and ClientConnect
                    ' undoes the doubling.
                    strDataList = strDataList & "(" & dt.Rows(i)("得意先コード") & ",'" & Replace(dt.Rows(i)("得意先名"), "'", "''") & "')"
                Next i

            Case "order:"
                '指定された得意先コードの受注情報を送る
                'テーブルから該当データを取り出してデータセットに格納
                j = InStr(data, "order:")
                ' The argument is a run of customer codes separated by "order:", as ClientConnect
                ' sends them. For "15order:27": j=3, so "15" is queried here, data becomes "27",
                ' the loop ends, and "27" is queried below.
                Do While j > 0
                    s = "SELECT 受注.受注コード, 受注.得意先コード, 受注.受注日, 商品.商品名, 受注明細.単価, 受注明細.数量, 受注明細.割引 FROM 商品"
                    s = s & " INNER JOIN (受注 INNER JOIN 受注明細 ON 受注.受注コード = 受注明細.受注コード) ON 商品.商品コード = 受注明細.商品コード"
                    s = s & " WHERE 受注.得意先コード = ?"

                    'コマンドテキストをcmd1にセット
                    cmd1.CommandText = s
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("?", Mid(data, 1, j - 1))
                    'データセットを作成
                    da.SelectCommand = cmd1
                    ' Fill appends to the same table each time, so rows for every code accumulate
                    ' for the single formatting pass below.
                    da.Fill(dsets1, "DataTableDetail")
                    data = Mid(data, j + 6)
                    j = InStr(data, "order:")
                Loop

                s = "SELECT 受注.受注コード, 受注.得意先コード, 受注.受注日, 商品.商品名, 受注明細.単価, 受注明細.数量, 受注明細.割引 FROM 商品"
                s = s & " INNER JOIN (受注 INNER JOIN 受注明細 ON 受注.受注コード = 受注明細.受注コード) ON 商品.商品コード = 受注明細.商品コード"
                s = s & " WHERE 受注.得意先コード = ?"

                'コマンドテキストをcmd1にセット
                cmd1.CommandText = s
                cmd1.Parameters.Clear()
                cmd1.Parameters.AddWithValue("?", data)
                'データセットを作成
                da.SelectCommand = cmd1
                da.Fill(dsets1, "DataTableDetail")
                'データセットの内容をDataTable型オブジェクトにコピー
                Dim dt As System.Data.DataTable
                dt = dsets1.Tables("DataTableDetail")
                '項目を「insert into wOrder (...) values (...)」の形式にする
                strDataList = cat
                ' Each row becomes INSERT statement text ending in ") ", which ClientConnect
                ' matches with a regex. Date and name are single-quoted with quotes doubled; the
                ' other columns are written bare.
                For i = 0 To dt.Rows.Count - 1
                    strDataList &= "insert into wOrder (受注コード,得意先コード,受注日,商品名,単価,数量,割引)"
                    strDataList = strDataList & " values (" & dt.Rows(i)("受注コード") & "," & dt.Rows(i)("得意先コード") & ",'"
                    strDataList = strDataList & dt.Rows(i)("受注日") & "','" & Replace(dt.Rows(i)("商品名"), "'", "''") & "',"
                    strDataList = strDataList & dt.Rows(i)("単価") & "," & dt.Rows(i)("数量") & "," & dt.Rows(i)("割引") & ") "
                Next

            ' Any other command leaves strDataList unchanged.
            Case Else
        End Select

        'データベースの接続を解除
        cnx1.Close()
    End Sub

End Class
End Namespace
