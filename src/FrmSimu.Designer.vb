<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSimu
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
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Get_Data_DispTime = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Finish_Btn = New System.Windows.Forms.Button()
        Me.Start_Btn = New System.Windows.Forms.Button()
        Me.FROMNO = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PopupWin_1 = New System.Windows.Forms.RadioButton()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PopupWin_n = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Blue
        Me.Label8.Location = New System.Drawing.Point(346, 47)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(65, 12)
        Me.Label8.TabIndex = 39
        Me.Label8.Text = "例：5(秒)"
        '
        'Get_Data_DispTime
        '
        Me.Get_Data_DispTime.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Get_Data_DispTime.ForeColor = System.Drawing.Color.Black
        Me.Get_Data_DispTime.Location = New System.Drawing.Point(190, 43)
        Me.Get_Data_DispTime.Name = "Get_Data_DispTime"
        Me.Get_Data_DispTime.Size = New System.Drawing.Size(142, 20)
        Me.Get_Data_DispTime.TabIndex = 38
        Me.Get_Data_DispTime.Text = "5"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(24, 47)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(160, 13)
        Me.Label7.TabIndex = 37
        Me.Label7.Text = "着信ﾒｯｾｰｼﾞの表示時間"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(53, 117)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(315, 13)
        Me.Label3.TabIndex = 36
        Me.Label3.Text = "～～～電話着信動作のテストが行えます。～～～"
        '
        'Finish_Btn
        '
        Me.Finish_Btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Finish_Btn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Finish_Btn.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Finish_Btn.Location = New System.Drawing.Point(207, 145)
        Me.Finish_Btn.Name = "Finish_Btn"
        Me.Finish_Btn.Size = New System.Drawing.Size(123, 30)
        Me.Finish_Btn.TabIndex = 35
        Me.Finish_Btn.Text = "キャンセル"
        Me.Finish_Btn.UseVisualStyleBackColor = True
        '
        'Start_Btn
        '
        Me.Start_Btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Start_Btn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Start_Btn.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Start_Btn.Location = New System.Drawing.Point(70, 145)
        Me.Start_Btn.Name = "Start_Btn"
        Me.Start_Btn.Size = New System.Drawing.Size(123, 30)
        Me.Start_Btn.TabIndex = 34
        Me.Start_Btn.Text = "受信テスト"
        Me.Start_Btn.UseVisualStyleBackColor = True
        '
        'FROMNO
        '
        Me.FROMNO.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FROMNO.Location = New System.Drawing.Point(190, 14)
        Me.FROMNO.Name = "FROMNO"
        Me.FROMNO.Size = New System.Drawing.Size(142, 20)
        Me.FROMNO.TabIndex = 33
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(53, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(127, 13)
        Me.Label1.TabIndex = 32
        Me.Label1.Text = "発信者の電話番号"
        '
        'PopupWin_1
        '
        Me.PopupWin_1.AutoSize = True
        Me.PopupWin_1.BackColor = System.Drawing.Color.Transparent
        Me.PopupWin_1.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Bold)
        Me.PopupWin_1.ForeColor = System.Drawing.Color.Black
        Me.PopupWin_1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.PopupWin_1.Location = New System.Drawing.Point(3, 6)
        Me.PopupWin_1.Name = "PopupWin_1"
        Me.PopupWin_1.Size = New System.Drawing.Size(49, 16)
        Me.PopupWin_1.TabIndex = 96
        Me.PopupWin_1.Text = "単一"
        Me.PopupWin_1.UseVisualStyleBackColor = False
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.SandyBrown
        Me.Panel3.Controls.Add(Me.PopupWin_n)
        Me.Panel3.Controls.Add(Me.PopupWin_1)
        Me.Panel3.Location = New System.Drawing.Point(186, 69)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(167, 30)
        Me.Panel3.TabIndex = 107
        '
        'PopupWin_n
        '
        Me.PopupWin_n.AutoSize = True
        Me.PopupWin_n.BackColor = System.Drawing.Color.Transparent
        Me.PopupWin_n.Checked = True
        Me.PopupWin_n.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Bold)
        Me.PopupWin_n.ForeColor = System.Drawing.Color.Black
        Me.PopupWin_n.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.PopupWin_n.Location = New System.Drawing.Point(91, 6)
        Me.PopupWin_n.Name = "PopupWin_n"
        Me.PopupWin_n.Size = New System.Drawing.Size(49, 16)
        Me.PopupWin_n.TabIndex = 97
        Me.PopupWin_n.TabStop = True
        Me.PopupWin_n.Text = "多段"
        Me.PopupWin_n.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.SandyBrown
        Me.Label2.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Bold)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(12, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(180, 13)
        Me.Label2.TabIndex = 106
        Me.Label2.Text = "ﾎﾟｯﾌﾟｱｯﾌﾟ･ｳｲﾝﾄﾞｳの表示"
        '
        'FrmSimu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SandyBrown
        Me.ClientSize = New System.Drawing.Size(418, 196)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Get_Data_DispTime)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Finish_Btn)
        Me.Controls.Add(Me.Start_Btn)
        Me.Controls.Add(Me.FROMNO)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSimu"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CTIシミュレーション"
        Me.TopMost = True
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label8 As Label
    Friend WithEvents Get_Data_DispTime As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Finish_Btn As Button
    Friend WithEvents Start_Btn As Button
    Friend WithEvents FROMNO As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents PopupWin_1 As RadioButton
    Friend WithEvents Panel3 As Panel
    Friend WithEvents PopupWin_n As RadioButton
    Friend WithEvents Label2 As Label
End Class
