Namespace P2P
Partial Class Form1
#Region " Windows フォーム デザイナで生成されたコード "

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ListBox2 As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtSend As System.Windows.Forms.TextBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents lblIP As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents lblHPort As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents txtHost As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.txtHost = New System.Windows.Forms.TextBox
        Me.btnConnect = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.btnSend = New System.Windows.Forms.Button
        Me.txtSend = New System.Windows.Forms.TextBox
        Me.lblHPort = New System.Windows.Forms.Label
        Me.lblPort = New System.Windows.Forms.Label
        Me.lblIP = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.ListBox2 = New System.Windows.Forms.ListBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBox1
        '
        Me.ListBox1.ItemHeight = 12
        Me.ListBox1.Location = New System.Drawing.Point(16, 88)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(360, 40)
        Me.ListBox1.TabIndex = 2
        '
        'txtHost
        '
        Me.txtHost.Location = New System.Drawing.Point(72, 24)
        Me.txtHost.Name = "txtHost"
        Me.txtHost.TabIndex = 3
        Me.txtHost.Text = "Localhost"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(304, 40)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(72, 32)
        Me.btnConnect.TabIndex = 5
        Me.btnConnect.Text = "接続"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 16)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "アドレス"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(176, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 16)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "ポート番号"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(152, 168)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 23)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "ポート番号"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 168)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "IPアドレス"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(248, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 16)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "自ユーザー名"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(320, 0)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(64, 19)
        Me.txtUser.TabIndex = 13
        Me.txtUser.Text = "user1"
        '
        'btnSend
        '
        Me.btnSend.Enabled = False
        Me.btnSend.Location = New System.Drawing.Point(264, 16)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(112, 24)
        Me.btnSend.TabIndex = 1
        Me.btnSend.Text = "問い合わせ"
        '
        'txtSend
        '
        Me.txtSend.Location = New System.Drawing.Point(16, 16)
        Me.txtSend.Name = "txtSend"
        Me.txtSend.Size = New System.Drawing.Size(240, 19)
        Me.txtSend.TabIndex = 0
        Me.txtSend.Text = ""
        '
        'lblHPort
        '
        Me.lblHPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblHPort.Location = New System.Drawing.Point(240, 24)
        Me.lblHPort.Name = "lblHPort"
        Me.lblHPort.Size = New System.Drawing.Size(40, 16)
        Me.lblHPort.TabIndex = 14
        Me.lblHPort.Text = "9053"
        Me.lblHPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPort
        '
        Me.lblPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPort.Location = New System.Drawing.Point(208, 24)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(40, 16)
        Me.lblPort.TabIndex = 15
        Me.lblPort.Text = "0"
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblIP
        '
        Me.lblIP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblIP.Location = New System.Drawing.Point(72, 168)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(80, 16)
        Me.lblIP.TabIndex = 16
        Me.lblIP.Text = "127.0.0.1"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 72)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(168, 16)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "ネームサーバーからの応答"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPort})
        Me.GroupBox1.Location = New System.Drawing.Point(8, 144)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.GroupBox1.Size = New System.Drawing.Size(384, 56)
        Me.GroupBox1.TabIndex = 18
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "P2Pサーバー"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtHost, Me.lblHPort})
        Me.GroupBox2.Location = New System.Drawing.Point(8, 24)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(384, 112)
        Me.GroupBox2.TabIndex = 19
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "ネームサーバーへのアクセス"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.AddRange(New System.Windows.Forms.Control() {Me.TextBox2, Me.ListBox2, Me.Label8, Me.txtSend, Me.btnSend})
        Me.GroupBox3.Location = New System.Drawing.Point(8, 208)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(384, 216)
        Me.GroupBox3.TabIndex = 20
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "P2Pクライアント"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(16, 72)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(240, 24)
        Me.TextBox2.TabIndex = 21
        Me.TextBox2.Text = "レストラン、喫茶、スーパー、料理、酒"
        '
        'ListBox2
        '
        Me.ListBox2.ItemHeight = 12
        Me.ListBox2.Location = New System.Drawing.Point(16, 104)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.Size = New System.Drawing.Size(360, 100)
        Me.ListBox2.TabIndex = 20
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(16, 40)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(352, 32)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "上のテキストボックスには、例えば以下のようなキーワードを入力すると検索結果を得ることができます。。" & _
        ""
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(392, 429)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label6, Me.lblIP, Me.txtUser, Me.Label5, Me.Label3, Me.Label4, Me.Label2, Me.Label1, Me.btnConnect, Me.ListBox1, Me.GroupBox1, Me.GroupBox2, Me.GroupBox3})
        Me.Name = "Form1"
        Me.Text = "P2P"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
End Namespace
