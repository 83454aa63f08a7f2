Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Namespace P2P
''' <summary>
''' Client-side counterpart of ClientAccess. After Connect and CAStart, DataRead runs on its own
''' thread: it receives replies, fills the local tables wTokuisaki and wOrder, answers uname:
''' replies with order: requests, and lists the order results in ListBox2.
''' </summary>
Public Class ClientConnect
    '-------------------------------------------------------
    'サーバーとの通信用（クライアント通信）
    'クライアント側で使用するクラス
    'クライアント通信でサーバーと接続し
    'データの送受信を行う
    '-------------------------------------------------------

    '変数定義
    Public ConSock As New TcpClient                     'データを接続するソケットを定義
    Public nStream As NetworkStream
    Private ConnectThread As Thread                 'クライアントソケット通信用スレッド
    Private objForm As Form1                        'ログを表示するフォーム

    Public Sub New(ByRef f As Form1)
        'コンストラクタ
        objForm = f
    End Sub
    '---------------------------------------
    Public Sub Connect(ByVal sIP As String, ByVal sPort As Integer)
        'サーバーに接続する関数
        '---------------------------------------
        ConSock.Connect(sIP, sPort)
    End Sub

    ''' <summary>
    ''' Connect must succeed first, since DataRead calls GetStream on ConSock immediately.
    ''' </summary>
    Public Sub CAStart()
        'ConnectThreadを設定しスレッドを開始
        ConnectThread = New Thread(AddressOf Me.DataRead)
        ConnectThread.Start()
    End Sub

    ''' <summary>
    ''' One database connection is held for the thread's lifetime. It is closed together with the
    ''' stream and socket whenever the loop ends, including through the Catch.
    ''' </summary>
    Private Sub DataRead()
        Dim cnx1 As New System.Data.OleDb.OleDbConnection
        Dim cmd1 As System.Data.OleDb.OleDbCommand
        cnx1.ConnectionString = objForm.GetConnStr
        cnx1.Open()
        cmd1 = cnx1.CreateCommand()         'コマンドオブジェクトの生成
        Dim da As New System.Data.OleDb.OleDbDataAdapter


        Dim temp, s, InsertCode, wCode, wName As String
        Dim i, j, K, n As Integer
        Dim m As RegularExpressions.Match


        '-------------------------------------------------
        '対象テーブルをデータセットに取り込み読込む
        Dim dsets1 As New DataSet
        ' dsets1 lives across loop passes, so its tables are cleared explicitly before reuse.
        nStream = ConSock.GetStream    '出力ストリーム
        Dim send_bytes, recv_bytes As Byte()

        Do
            Try
                ' ReDim gives 81921 zeroed bytes on each pass; at most 81920 are read.
                ReDim recv_bytes(81920)

                '読込み
                n = nStream.Read(recv_bytes, 0, 81920)
                ' A zero-byte read means the server closed the connection.
                If n = 0 Then Exit Do

                ' The marker is searched across the whole decoded buffer, and any message
                ' containing it ends the loop.
                If InStr(1, Encoding.Unicode.GetString(recv_bytes), "sysmess : svr shutdown") Then
                    '  処理中：サーバーがサービスを停止しました
                    Exit Do
                Else
                    ' Only the n received bytes are decoded here, so no NUL padding follows the
                    ' text.
                    s = Encoding.Unicode.GetString(recv_bytes, 0, n)
                    If s = "" Then Exit Do
                    temp = Left(s, 6)
                    s = Mid(s, 7)

                    Select Case temp

                        Case "uname:"
                            '相手のデータベースの得意先名と
                            '自分のデータベースの得意先名を比較し
                            '無ければ登録。
                            '登録した場合は得意先コードに「order:」を付加して
                            '相手に返す。
                            j = InStr(s, "(")
                            InsertCode = "" '登録した得意先コードを格納する文字列
                            ' Walks the "(code,'name')" entries. For s = "(15,'Ann')(27,'Bo')":
                            ' j=1, and the comma at 4 gives wCode "15". The next "(" at 11 bounds
                            ' the entry "(15,'Ann')", and Mid from 2+4=6 for 10-2-5=3 characters
                            ' yields "Ann".
                            Do While j > 0
                                K = InStr(j + 1, s, ",")
                                wCode = Mid(s, j + 1, K - j - 1)
                                cmd1.CommandText = "SELECT 得意先コード from wTokuisaki WHERE 得意先コード=?"
                                cmd1.Parameters.Clear()
                                cmd1.Parameters.AddWithValue("?", wCode)
                                da.SelectCommand = cmd1
                                ' Checks whether the code already exists locally. work_table is
                                ' cleared after each check, so Rows.Count reflects only the
                                ' current code.
                                da.Fill(dsets1, "work_table")
                                K = InStr(j + 1, s, "(")
                                '自分に該当データが無ければ ...
                                If dsets1.Tables("work_table").Rows.Count = 0 Then
                                    'データが無かったら登録する。
                                    temp = "insert into wTokuisaki " & _
                                           "(得意先コード,得意先名)"
                                    If K > 0 Then
                                        wName = Mid(s, j, K - j)
                                    Else
                                        wName = Mid(s, j)
                                    End If
                                    '「(コード,'名前')」から名前を取り出す
                                    wName = Mid(wName, Len(wCode) + 4, Len(wName) - Len(wCode) - 5).Replace("''", "'")
                                    '得意先コードのパラメータに続けて名前を渡す
                                    cmd1.CommandText = temp & " values (?,?)"
                                    ' Parameters were not cleared after the SELECT, so the wCode
                                    ' parameter stays first and this one fills the second
                                    ' placeholder. Clearing them before this line would leave the
                                    ' insert one value short.
                                    cmd1.Parameters.AddWithValue("?", wName)
                                    cmd1.ExecuteNonQuery()
                                    ' Builds text such as "order:15order:27", which ClientAccess
                                    ' splits back into single codes.
                                    InsertCode = InsertCode & "order:" & wCode
                                End If
                                dsets1.Tables("work_table").Clear()
                                '次の得意先を検索
                                j = K
                            Loop

                            '結果をソケットを介してサーバーに返す
                            If InsertCode <> "" Then
                                ' Nothing is sent when every code already existed, so no order:
                                ' reply follows.
                                send_bytes = Encoding.Unicode.GetBytes(InsertCode)
                                nStream.Write(send_bytes, 0, send_bytes.Length)
                            End If

                        Case "order:"


                            '相手のデータベースの得意先名と(顧客コード)
                            'データベースの得意先コードが同じ得意先の
                            '受注情報のレコードを更新

                            '受け取った insert 文の値だけをパラメータとして登録する
                            j = InStr(s, "insert")
                            ' Splits the payload at each "insert". Each piece must match the
                            ' pattern in full, or the FormatException ends the loop through the
                            ' Catch.
                            Do While j > 0
                                K = InStr(j + 6, s, "insert")
                                If K > 0 Then
                                    temp = Mid(s, j, K - j)  '受注情報
                                Else
                                    temp = Mid(s, j)  '受注情報
                                End If
                                ' Group 1 keeps the fixed INSERT prefix, and groups 2 to 8 capture
                                ' the seven values; the quoted date and name may contain doubled
                                ' quotes. The values are then bound as parameters instead of
                                ' running the received text.
                                m = RegularExpressions.Regex.Match(temp, "^(insert into wOrder \(受注コード,得意先コード,受注日,商品名,単価,数量,割引\) values )\(([^,']+),([^,']+),'((?:[^']|'')*)','((?:[^']|'')*)',([^,']+),([^,']+),([^,']+)\) *$")
                                If Not m.Success Then Throw New FormatException(temp)
                                cmd1.CommandText = m.Groups(1).Value & "(?,?,?,?,?,?,?)"
                                cmd1.Parameters.Clear()
                                For i = 2 To 8
                                    cmd1.Parameters.AddWithValue("?", m.Groups(i).Value.Replace("''", "'"))
                                Next
                                cmd1.ExecuteNonQuery()
                                j = K
                            Loop
                            'データセットへ格納
                            s = "SELECT DISTINCT 受注コード, 得意先名, 受注日, 商品名, 単価, 数量, 割引"
                            ' There is no WHERE clause, so every joined row in the work tables is
                            ' listed, not only rows from this message.
                            s &= " FROM wTokuisaki INNER JOIN wOrder ON wTokuisaki.得意先コード = wOrder.得意先コード"
                            cmd1.CommandText = s
                            cmd1.Parameters.Clear()
                            da.SelectCommand = cmd1

                            Dim dtable As System.Data.DataTable
                            ' Clearing before Fill keeps rows from earlier messages from being
                            ' added a second time.
                            For Each dtable In dsets1.Tables
                                If dtable.TableName = "受注作業テーブル" Then
                                    '前回のデータをクリア
                                    dsets1.Tables("受注作業テーブル").Clear()
                                    Exit For
                                End If
                            Next
                            da.Fill(dsets1, "受注作業テーブル")

                            '結果をTo-Doリストに表示
                            Dim dt As System.Data.DataTable = dsets1.Tables("受注作業テーブル")
                            For i = 0 To dt.Rows.Count - 1
                                s = dt.Rows(i)("受注コード") & " " & dt.Rows(i)("得意先名") & " " & _
                                    dt.Rows(i)("受注日") & " " & dt.Rows(i)("商品名") & " \" & _
                                    dt.Rows(i)("単価") & " " & dt.Rows(i)("数量") & "個 " & _
                                    dt.Rows(i)("割引") & "%割引"
                                ' DataRead runs off the UI thread, so Add is queued onto the list
                                ' box's thread. Func(Of Object, Integer) matches the signature of
                                ' Items.Add.
                                objForm.ListBox2.BeginInvoke(New Func(Of Object, Integer)(AddressOf objForm.ListBox2.Items.Add), s)
                            Next

                        ' Other command prefixes are ignored and the loop reads again.
                        Case Else
                    End Select
                End If

            Catch ex As System.Exception
                '接続エラー
                Exit Do
            End Try
        Loop

        'データベースの接続を解除
        cnx1.Close()
        'ポートを閉じる
        nStream.Close()
        ConSock.Close()
    End Sub
End Class
End Namespace
