' Stand-in for the name server (ネームサーバー) that P2P peers register with, another program that
' is not in this repository. It listens on TCP 9053 (or the port given as argument) and speaks
' what Form1 speaks: UTF-16LE text, one message per write. Enter, or the end of standard input,
' stops it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module NameServer
    ' Registered clients and their "<ip>,<port>,<user>," entries, in the order they registered.
    Private ReadOnly Registered As New List(Of KeyValuePair(Of TcpClient, String))
    Private ReadOnly Connected As New List(Of TcpClient)

    Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Any, If(args.Length > 0, CInt(args(0)), 9053))
        listener.Start()
        Dim acceptor As New Thread(Sub() Accept(listener))
        acceptor.IsBackground = True
        acceptor.Start()
        Console.WriteLine("name server listening on " & listener.LocalEndpoint.ToString())
        Console.ReadLine()
        listener.Stop()
        SyncLock Registered
            For Each client As TcpClient In Connected
                Send(client, "sysmess : svr shutdown")
                client.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Accept(ByVal listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            SyncLock Registered
                Connected.Add(client)
            End SyncLock
            Dim reader As New Thread(Sub() Serve(client))
            reader.IsBackground = True
            reader.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim buffer(client.ReceiveBufferSize - 1) As Byte
        Try
            Do
                Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                Dim msg As String = Encoding.Unicode.GetString(buffer, 0, count)
                SyncLock Registered
                    If msg = "sysmess : user" Then
                        Dim asker As Integer = Registered.FindIndex(Function(r) r.Key Is client)
                        Dim list As New StringBuilder("sysmess : user")
                        For Each r As KeyValuePair(Of TcpClient, String) In Registered
                            If r.Key IsNot client Then list.Append(r.Value)
                        Next
                        Send(client, list.ToString())
                        For earlier As Integer = 0 To asker - 1
                            Send(Registered(earlier).Key, "sysmess : user" & Registered(asker).Value)
                        Next
                    ElseIf msg.StartsWith("sysmess : ") Then
                        Dim entry As String = msg.Substring(10)
                        Registered.Add(New KeyValuePair(Of TcpClient, String)(client, entry))
                        Send(client, entry.Split(","c)(2) & " を登録しました")
                    End If
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
        SyncLock Registered
            Registered.RemoveAll(Function(r) r.Key Is client)
            Connected.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    Private Sub Send(ByVal client As TcpClient, ByVal msg As String)
        Try
            Dim bytes As Byte() = Encoding.Unicode.GetBytes(msg)
            client.GetStream().Write(bytes, 0, bytes.Length)
        Catch ex As Exception
        End Try
    End Sub
End Module
