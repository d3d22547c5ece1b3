Imports System.IO
Imports System.Media
Imports System.Threading

Public Class FrmSimu
    ''' <summary>
    ''' Holds the launcher thread started by the last Start click, so that the next Start click or
    ''' Finish can abort it before anything new is started.
    ''' </summary>
    Dim Thread_Simulate As Thread               'スレッド
    ''' <summary>
    ''' Needs a caller number, plays the ring sound if enabled, copies the inputs into shared fields
    ''' and then replaces any running launcher thread with a new one.
    ''' </summary>
    Private Sub Start_Btn_Click(sender As Object, e As EventArgs) Handles Start_Btn.Click
        If FROMNO.Text = "" Then
            Me.TopMost = False    ' so that the message box shows above this window under Mono too
            MsgBox("発信者の電話番号が入力されてません。")
            Me.TopMost = True
            Exit Sub
        End If

        ' PlaySync blocks the UI thread until the ring ends, so the simulation thread starts only
        ' after the sound has finished.
        If SoundSW = 1 Then
            Dim ring_stream As Stream = My.Resources.RingIn
            Dim soundSimple As New SoundPlayer(ring_stream)
            soundSimple.PlaySync() '「同期した形で音声を再生するにはPlaySync、非同期での再生であればPlayLooping」
            soundSimple.Dispose()
            ring_stream.Dispose()
        End If

        ' These shared fields are set before the thread is created, so the new worker reads the
        ' values entered for this click.
        From_NO = FROMNO.Text
        GetData_DispTime = Get_Data_DispTime.Text

        ' A launcher that has already stopped is simply replaced; only one that is still running
        ' is aborted first.
        If Not Thread_Simulate Is Nothing Then
            If Not Thread_Simulate.ThreadState = ThreadState.Stopped Then
                Thread_Simulate.Abort()                           'スレッド " Thread_Simulate " を強制終了
                Thread_Simulate = Nothing                                   'メモリー解放
            End If
        End If

        Thread_Simulate = New Thread(AddressOf UDP_Socket_Simulate)         'スレッド生成
        ' As a background thread it does not keep the process alive once the forms close.
        Thread_Simulate.IsBackground = True                                 'バックグラウンドモードに設定
        Thread_Simulate.Name = "UDP_Socket_Simulate"                        'スレッド名設定
        Thread_Simulate.Start()                                             'スレッド開始

    End Sub
    ''' <summary>
    ''' Holds the worker thread (DoWork_1 or DoWork_N), which is written by the launcher thread and
    ''' aborted by Finish.
    ''' </summary>
    Dim Thread As Thread           'スレッド
    Dim Thread1 As Thread           'スレッド

    ''' <summary>
    ''' Runs on the launcher thread. It aborts the previous worker, starts one worker chosen by
    ''' PopupWin_SW and returns, so the launcher usually stops almost at once.
    ''' </summary>
    Private Sub UDP_Socket_Simulate()
        If Not Thread Is Nothing Then
            If Not Thread.ThreadState = ThreadState.Stopped Then
                Thread.Abort()                           'スレッド " Thread " を強制終了
                Thread = Nothing                                   'メモリー解放
            End If
        End If

        ' Only PopupWin_SW = 1 selects DoWork_1; 0 or any other value runs DoWork_N.
        If PopupWin_SW = 1 Then
            Thread = New Thread(AddressOf DoWork_1)         'スレッド生成
            Thread.Priority = ThreadPriority.Highest        '優先度設定
            Thread.IsBackground = True                      'バックグラウンドモードに設定
            Thread.Name = "CallerNumber1"                   'スレッド名設定
            Thread.Start()                                  'スレッド開始
        Else
            Thread = New Thread(AddressOf DoWork_N)         'スレッド生成
            Thread.Priority = ThreadPriority.Highest        '優先度設定
            Thread.IsBackground = True                      'バックグラウンドモードに設定
            Thread.Name = "CallerNumberN"                   'スレッド名設定
            Thread.Start()                                  'スレッド開始
        End If

    End Sub
    ''' <summary>
    ''' Stops the launcher before the worker, then closes the form.
    ''' </summary>
    Private Sub Finish_Btn_Click(sender As Object, e As EventArgs) Handles Finish_Btn.Click
        If Not Thread_Simulate Is Nothing Then
            If Not Thread_Simulate.ThreadState = ThreadState.Stopped Then
                Thread_Simulate.Abort()                           'スレッド " Thread_Simulate " を強制終了
                Thread_Simulate.Join()                            ' so that it no longer replaces Thread below
                Thread_Simulate = Nothing                                   'メモリー解放
            End If
        End If

        ' The worker keeps running after its launcher has ended, so it is aborted separately here.
        If Not Thread Is Nothing Then
            If Not Thread.ThreadState = ThreadState.Stopped Then
                Thread.Abort()                           'スレッド " Thread " を強制終了
                Thread = Nothing                                   'メモリー解放
            End If
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Keeps the shared display time and the main form's box in step with this box on every edit.
    ''' </summary>
    Private Sub Get_Data_DispTime_TextChanged(sender As Object, e As EventArgs) Handles Get_Data_DispTime.TextChanged
        If Not IsHandleCreated Then Exit Sub    ' the designer's default, set while the window is built, is not carried over
        GetData_DispTime = Get_Data_DispTime.Text
        FrmMain.Get_Data_Disp_Time.Text = Get_Data_DispTime.Text
    End Sub
    ''' <summary>
    ''' Only the change to checked acts, so the event for a box being cleared does not alter
    ''' PopupWin_SW; the main form's matching control is checked too.
    ''' </summary>
    Private Sub PopupWin_1_CheckedChanged(sender As Object, e As EventArgs) Handles PopupWin_1.CheckedChanged
        If PopupWin_1.Checked = True Then
            PopupWin_SW = 1
            FrmMain.PopupWin_1.Checked = True
        End If
    End Sub

    Private Sub PopupWin_n_CheckedChanged(sender As Object, e As EventArgs) Handles PopupWin_n.CheckedChanged
        If PopupWin_n.Checked = True Then
            PopupWin_SW = 0
            FrmMain.PopupWin_n.Checked = True
        End If
    End Sub
End Class
