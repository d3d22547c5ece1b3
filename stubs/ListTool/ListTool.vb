Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Stand-in for the list tool that the agent's list button writes out and runs. It only shows that
''' it ran: a window with a close button that also closes by itself after five seconds.
''' </summary>
Module ListTool
    Sub Main()
        Console.WriteLine("list tool stand-in started")
        Dim form As New Form With {.Text = "一覧ツール", .ClientSize = New Size(260, 90), .StartPosition = FormStartPosition.CenterScreen}
        Dim label As New Label With {.Text = "一覧ツール（代替）が起動しました。", .AutoSize = True, .Location = New Point(20, 15)}
        Dim closeButton As New Button With {.Text = "閉じる", .Location = New Point(90, 50)}
        AddHandler closeButton.Click, Sub() form.Close()
        Dim timer As New Timer With {.Interval = 5000}
        AddHandler timer.Tick, Sub() form.Close()
        form.Controls.Add(label)
        form.Controls.Add(closeButton)
        timer.Start()
        Application.Run(form)
    End Sub
End Module
