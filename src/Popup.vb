''' <summary>
''' Borderless window that hosts a control and opens just below an anchor control. Closing asks the
''' hosted control's AcceptPopupClosing; an accepted close only hides the window, so it can be shown
''' again.
''' </summary>
Public Class Popup
    Inherits Form

    Public Interface IPopupUserControl
        Function AcceptPopupClosing() As Boolean
    End Interface

    Private ReadOnly Content As Control
    Private ReadOnly AnchorControl As Control

    Public Sub New(ByVal content As Control, ByVal anchorControl As Control)
        Me.Content = content
        Me.AnchorControl = anchorControl
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        ClientSize = content.Size
        Controls.Add(content)
    End Sub

    Public Shadows Sub Show()
        Location = AnchorControl.PointToScreen(New Point(0, AnchorControl.Height))
        MyBase.Show()
        Activate()
    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
        MyBase.OnDeactivate(e)
        Close()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        e.Cancel = True
        Dim hosted As IPopupUserControl = TryCast(Content, IPopupUserControl)
        If hosted Is Nothing OrElse hosted.AcceptPopupClosing() Then
            Hide()
        End If
    End Sub
End Class
