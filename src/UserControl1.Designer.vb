<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserControl1
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SIP_Password As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents SIP_UserID As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents My_No As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Server_Port As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Server_IP As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents My_Port As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Button1 As Button

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SIP_Password = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SIP_UserID = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.My_No = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Server_Port = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Server_IP = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.My_Port = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(139, 172)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(47, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "OK"
        Me.ToolTip1.SetToolTip(Me.Button1, "了解しました")
        '
        'SIP_Password
        '
        Me.SIP_Password.Enabled = False
        Me.SIP_Password.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.SIP_Password.Location = New System.Drawing.Point(212, 143)
        Me.SIP_Password.Name = "SIP_Password"
        Me.SIP_Password.Size = New System.Drawing.Size(113, 20)
        Me.SIP_Password.TabIndex = 23
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(14, 146)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(103, 13)
        Me.Label6.TabIndex = 22
        Me.Label6.Text = "SIP Password"
        '
        'SIP_UserID
        '
        Me.SIP_UserID.Enabled = False
        Me.SIP_UserID.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.SIP_UserID.Location = New System.Drawing.Point(212, 117)
        Me.SIP_UserID.Name = "SIP_UserID"
        Me.SIP_UserID.Size = New System.Drawing.Size(113, 20)
        Me.SIP_UserID.TabIndex = 21
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(14, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(87, 13)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "SIP UserID"
        '
        'My_No
        '
        Me.My_No.Enabled = False
        Me.My_No.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.My_No.Location = New System.Drawing.Point(212, 89)
        Me.My_No.Name = "My_No"
        Me.My_No.Size = New System.Drawing.Size(113, 20)
        Me.My_No.TabIndex = 19
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(14, 92)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "内線番号"
        '
        'Server_Port
        '
        Me.Server_Port.Enabled = False
        Me.Server_Port.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Server_Port.Location = New System.Drawing.Point(212, 63)
        Me.Server_Port.Name = "Server_Port"
        Me.Server_Port.Size = New System.Drawing.Size(113, 20)
        Me.Server_Port.TabIndex = 17
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(14, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(166, 13)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "SIPサーバのポート番号"
        '
        'Server_IP
        '
        Me.Server_IP.Enabled = False
        Me.Server_IP.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Server_IP.Location = New System.Drawing.Point(212, 36)
        Me.Server_IP.Name = "Server_IP"
        Me.Server_IP.Size = New System.Drawing.Size(113, 20)
        Me.Server_IP.TabIndex = 15
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(14, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(167, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "SIPサーバのIPアドレス"
        '
        'My_Port
        '
        Me.My_Port.Enabled = False
        Me.My_Port.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.My_Port.Location = New System.Drawing.Point(212, 9)
        Me.My_Port.Name = "My_Port"
        Me.My_Port.Size = New System.Drawing.Size(113, 20)
        Me.My_Port.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(14, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(172, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "パソコン側のポート番号"
        '
        'UserControl1
        '
        Me.BackColor = System.Drawing.SystemColors.Info
        Me.Controls.Add(Me.SIP_Password)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.SIP_UserID)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.My_No)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Server_Port)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Server_IP)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.My_Port)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Name = "UserControl1"
        Me.Size = New System.Drawing.Size(337, 200)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
