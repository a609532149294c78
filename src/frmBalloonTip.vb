''' <summary>
''' Shows a small rounded popup with a title and message that closes itself after the given number
''' of milliseconds, or when the title, message or form body is clicked. The timer starts on Load,
''' so the countdown begins when the form is shown. A click stops the timer first, so a pending tick
''' cannot close the form again, then runs the optional callback and closes.
''' </summary>
Public Class frmBalloonTip

    Private ReadOnly _onClickAction As Action
    Private ReadOnly _timeout As Integer

    Public Sub New(title As String, msg As String, timeout As Integer, onClickAction As Action)
        Me.InitializeComponent()

        _onClickAction = onClickAction
        _timeout = timeout

        lblTitle.Text = title
        lblMessage.Text = msg
        tmrCloseTimer.Interval = timeout

        Win32Api.WindowsForms.Functions.SetRoundCorners(Me)
    End Sub


    Private Sub frmBalloonTip_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.tmrCloseTimer.Start()
    End Sub

    Private Sub tmrCloseTimer_Tick(sender As Object, e As EventArgs) Handles tmrCloseTimer.Tick
        Me.tmrCloseTimer.Stop()
        Me.Close()
    End Sub

    Private Sub HandleClick()
        Me.tmrCloseTimer.Stop()
        Me._onClickAction?.Invoke()
        Me.Close()
    End Sub

    Private Sub lblTitle_Click(sender As Object, e As EventArgs) Handles lblTitle.Click
        Me.HandleClick()
    End Sub

    Private Sub lblMessage_Click(sender As Object, e As EventArgs) Handles lblMessage.Click
        Me.HandleClick()
    End Sub

    Private Sub frmBalloonTip_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        Me.HandleClick()
    End Sub
End Class
