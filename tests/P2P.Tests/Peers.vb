' Helpers that start the name server stand-in and peers (Form1) in this process, and drive a
' peer as its user does: the test thread is the peers' UI thread.
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Peers
    Private LastStart As Integer = -1

    ' Form1 takes its port from the second of the clock: each peer starts in a second of its own.
    ' Controls refuse other threads, as Windows Forms' own check makes them under a debugger.
    Public Function Start() As Form1
        Control.CheckForIllegalCrossThreadCalls = True
        Do While Second(Now) = LastStart
            Thread.Sleep(20)
        Loop
        LastStart = Second(Now)
        Dim f As New Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Starts a peer and clicks its 接続 button.
    Public Function Connect() As Form1
        Dim f As Form1 = Start()
        Click(f, "btnConnect")
        Assert.True(WaitFor(Function() f.ClientConnects IsNot Nothing))
        Return f
    End Function

    Public Function Find(Of T As Control)(ByVal f As Form1, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(ByVal f As Form1, ByVal button As String)
        Find(Of Button)(f, button).PerformClick()
    End Sub

    Public Function Lines(ByVal f As Form1, ByVal list As String) As String()
        Dim items As ListBox.ObjectCollection = Find(Of ListBox)(f, list).Items
        Dim copy(items.Count - 1) As Object
        items.CopyTo(copy, 0)
        Return Array.ConvertAll(copy, Function(o) CStr(o).TrimEnd(ChrW(0), ChrW(&HFFFD)))
    End Function

    ' Types a keyword and clicks 問い合わせ.
    Public Sub Search(ByVal f As Form1, ByVal keyword As String)
        Find(Of TextBox)(f, "txtSend").Text = keyword
        Click(f, "btnSend")
    End Sub

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ' Waits until the list holds no new line for a while, and returns its distinct lines.
    Public Function Settled(ByVal f As Form1, ByVal list As String) As String()
        Dim count As Integer = -1
        Do Until count = Lines(f, list).Length
            count = Lines(f, list).Length
            WaitFor(Function() False, 1)
        Loop
        Return Lines(f, list).Distinct().OrderBy(Function(s) s).ToArray()
    End Function

    Public Function PrivateThread(ByVal owner As Object, ByVal field As String) As Thread
        Return CType(owner.GetType().GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), Thread)
    End Function

    Public Sub Close(ByVal ParamArray peers As Form1())
        For Each f As Form1 In peers.Where(Function(p) Not p.IsDisposed)
            f.Close()
            f.Dispose()
        Next
    End Sub

    ' Runs a test against the name server stand-in with peers that connect one after another.
    Public Sub WithPeers(ByVal count As Integer, ByVal test As Action(Of Form1()))
        Dim server As Process = StartNameServer()
        Dim started As New List(Of Form1)
        Try
            For i As Integer = 1 To count
                started.Add(Connect())
            Next
            test(started.ToArray())
        Finally
            Close(started.ToArray())
            StopNameServer(server)
        End Try
    End Sub

    ' The name server stand-in on its usual port 9053; closing its standard input stops it.
    Public Function StartNameServer() As Process
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NameServer.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Dim server As Process = Process.Start(info)
        Assert.StartsWith("name server listening", server.StandardOutput.ReadLine())
        Return server
    End Function

    Public Sub StopNameServer(ByVal server As Process)
        server.StandardInput.Close()
        server.WaitForExit(10000)
    End Sub

    Public Sub Send(ByVal client As TcpClient, ByVal msg As String)
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(msg)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public Function Receive(ByVal client As TcpClient) As String
        Dim buffer(81919) As Byte
        client.ReceiveTimeout = 5000
        Return Encoding.Unicode.GetString(buffer, 0, client.GetStream().Read(buffer, 0, buffer.Length))
    End Function
End Module
