<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Loop_Timer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.CTI_Simulation = New System.Windows.Forms.Button()
        Me.CTI_Start_cmd = New System.Windows.Forms.Button()
        Me.CTI_End_cmd = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Get_Data_Disp_Time = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Lab_Status = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Debug_n = New System.Windows.Forms.RadioButton()
        Me.Debug_y = New System.Windows.Forms.RadioButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Sound_Y = New System.Windows.Forms.RadioButton()
        Me.Sound_N = New System.Windows.Forms.RadioButton()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PopupWin_n = New System.Windows.Forms.RadioButton()
        Me.PopupWin_1 = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.HelpIcon = New System.Windows.Forms.PictureBox()
        Me.List_cmd = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.HelpIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        resources.ApplyResources(Me.NotifyIcon1, "NotifyIcon1")
        '
        'Loop_Timer
        '
        Me.Loop_Timer.Interval = 1000
        '
        'CTI_Simulation
        '
        Me.CTI_Simulation.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.CTI_Simulation, "CTI_Simulation")
        Me.CTI_Simulation.ForeColor = System.Drawing.Color.Black
        Me.CTI_Simulation.Name = "CTI_Simulation"
        Me.ToolTip.SetToolTip(Me.CTI_Simulation, resources.GetString("CTI_Simulation.ToolTip"))
        Me.CTI_Simulation.UseVisualStyleBackColor = True
        '
        'CTI_Start_cmd
        '
        Me.CTI_Start_cmd.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.CTI_Start_cmd, "CTI_Start_cmd")
        Me.CTI_Start_cmd.ForeColor = System.Drawing.Color.Black
        Me.CTI_Start_cmd.Name = "CTI_Start_cmd"
        Me.ToolTip.SetToolTip(Me.CTI_Start_cmd, resources.GetString("CTI_Start_cmd.ToolTip"))
        Me.CTI_Start_cmd.UseVisualStyleBackColor = True
        '
        'CTI_End_cmd
        '
        Me.CTI_End_cmd.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.CTI_End_cmd, "CTI_End_cmd")
        Me.CTI_End_cmd.ForeColor = System.Drawing.Color.Black
        Me.CTI_End_cmd.Name = "CTI_End_cmd"
        Me.ToolTip.SetToolTip(Me.CTI_End_cmd, resources.GetString("CTI_End_cmd.ToolTip"))
        Me.CTI_End_cmd.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.Name = "Button1"
        Me.ToolTip.SetToolTip(Me.Button1, resources.GetString("Button1.ToolTip"))
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.BackColor = System.Drawing.Color.SandyBrown
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Name = "Label15"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.BackColor = System.Drawing.Color.SandyBrown
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Name = "Label8"
        '
        'Get_Data_Disp_Time
        '
        resources.ApplyResources(Me.Get_Data_Disp_Time, "Get_Data_Disp_Time")
        Me.Get_Data_Disp_Time.ForeColor = System.Drawing.Color.Black
        Me.Get_Data_Disp_Time.Name = "Get_Data_Disp_Time"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.BackColor = System.Drawing.Color.SandyBrown
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Name = "Label7"
        '
        'Lab_Status
        '
        resources.ApplyResources(Me.Lab_Status, "Lab_Status")
        Me.Lab_Status.BackColor = System.Drawing.Color.SandyBrown
        Me.Lab_Status.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Lab_Status.ForeColor = System.Drawing.Color.Blue
        Me.Lab_Status.Name = "Lab_Status"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BackColor = System.Drawing.Color.SandyBrown
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Name = "Label1"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.SandyBrown
        Me.Panel1.Controls.Add(Me.Debug_n)
        Me.Panel1.Controls.Add(Me.Debug_y)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Debug_n
        '
        resources.ApplyResources(Me.Debug_n, "Debug_n")
        Me.Debug_n.BackColor = System.Drawing.Color.Transparent
        Me.Debug_n.Checked = True
        Me.Debug_n.ForeColor = System.Drawing.Color.Black
        Me.Debug_n.Name = "Debug_n"
        Me.Debug_n.TabStop = True
        Me.Debug_n.UseVisualStyleBackColor = False
        '
        'Debug_y
        '
        resources.ApplyResources(Me.Debug_y, "Debug_y")
        Me.Debug_y.BackColor = System.Drawing.Color.Transparent
        Me.Debug_y.ForeColor = System.Drawing.Color.Black
        Me.Debug_y.Name = "Debug_y"
        Me.Debug_y.UseVisualStyleBackColor = False
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.SandyBrown
        Me.Panel2.Controls.Add(Me.Sound_Y)
        Me.Panel2.Controls.Add(Me.Sound_N)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Sound_Y
        '
        resources.ApplyResources(Me.Sound_Y, "Sound_Y")
        Me.Sound_Y.BackColor = System.Drawing.Color.Transparent
        Me.Sound_Y.Checked = True
        Me.Sound_Y.ForeColor = System.Drawing.Color.Black
        Me.Sound_Y.Name = "Sound_Y"
        Me.Sound_Y.TabStop = True
        Me.Sound_Y.UseVisualStyleBackColor = False
        '
        'Sound_N
        '
        resources.ApplyResources(Me.Sound_N, "Sound_N")
        Me.Sound_N.BackColor = System.Drawing.Color.Transparent
        Me.Sound_N.ForeColor = System.Drawing.Color.Black
        Me.Sound_N.Name = "Sound_N"
        Me.Sound_N.UseVisualStyleBackColor = False
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.SandyBrown
        Me.Panel3.Controls.Add(Me.PopupWin_n)
        Me.Panel3.Controls.Add(Me.PopupWin_1)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'PopupWin_n
        '
        resources.ApplyResources(Me.PopupWin_n, "PopupWin_n")
        Me.PopupWin_n.BackColor = System.Drawing.Color.Transparent
        Me.PopupWin_n.Checked = True
        Me.PopupWin_n.ForeColor = System.Drawing.Color.Black
        Me.PopupWin_n.Name = "PopupWin_n"
        Me.PopupWin_n.TabStop = True
        Me.PopupWin_n.UseVisualStyleBackColor = False
        '
        'PopupWin_1
        '
        resources.ApplyResources(Me.PopupWin_1, "PopupWin_1")
        Me.PopupWin_1.BackColor = System.Drawing.Color.Transparent
        Me.PopupWin_1.ForeColor = System.Drawing.Color.Black
        Me.PopupWin_1.Name = "PopupWin_1"
        Me.PopupWin_1.UseVisualStyleBackColor = False
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BackColor = System.Drawing.Color.SandyBrown
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Name = "Label2"
        '
        'HelpIcon
        '
        Me.HelpIcon.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpIcon.Image = My.Resources.Resources.help
        resources.ApplyResources(Me.HelpIcon, "HelpIcon")
        Me.HelpIcon.Name = "HelpIcon"
        Me.HelpIcon.TabStop = False
        '
        'List_cmd
        '
        resources.ApplyResources(Me.List_cmd, "List_cmd")
        Me.List_cmd.ForeColor = System.Drawing.Color.Black
        Me.List_cmd.Name = "List_cmd"
        Me.ToolTip.SetToolTip(Me.List_cmd, resources.GetString("List_cmd.ToolTip"))
        Me.List_cmd.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.SandyBrown
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.List_cmd)
        Me.Controls.Add(Me.HelpIcon)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CTI_End_cmd)
        Me.Controls.Add(Me.CTI_Start_cmd)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.CTI_Simulation)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Get_Data_Disp_Time)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Lab_Status)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "FrmMain"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.HelpIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Loop_Timer As System.Windows.Forms.Timer
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents CTI_Simulation As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Get_Data_Disp_Time As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Lab_Status As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Debug_n As System.Windows.Forms.RadioButton
    Friend WithEvents Debug_y As System.Windows.Forms.RadioButton
    Friend WithEvents Sound_Y As System.Windows.Forms.RadioButton
    Friend WithEvents Sound_N As System.Windows.Forms.RadioButton
    Friend WithEvents CTI_Start_cmd As System.Windows.Forms.Button
    Friend WithEvents CTI_End_cmd As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents PopupWin_n As System.Windows.Forms.RadioButton
    Friend WithEvents PopupWin_1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents HelpIcon As System.Windows.Forms.PictureBox
    Friend WithEvents List_cmd As System.Windows.Forms.Button
End Class
