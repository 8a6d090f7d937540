''' <summary>
''' The message that clsUtils.TimedMessage shows without taking the focus. Go, or the countdown
''' running out, sets bResult; Cancel leaves it False.
''' </summary>
Public Class frmTimedMessage
    Inherits Form

    Friend WithEvents lblMessage As New Label With {.Location = New Point(12, 12), .Size = New Size(320, 60)}
    Friend WithEvents lblCountdown As New Label With {.Location = New Point(12, 80), .Size = New Size(150, 23)}
    Friend WithEvents btnGo As New Button With {.Location = New Point(176, 80)}
    Friend WithEvents btnCancel As New Button With {.Location = New Point(257, 80)}
    ''' <summary>
    ''' Ticks once a second while started, and each tick takes one from intSecsLeft.
    ''' </summary>
    Friend WithEvents tmrCountdown As New Timer With {.Interval = 1000}

    Public bResult As Boolean = False
    ''' <summary>
    ''' Seconds still to run, as shown in lblCountdown. TimerStart sets it and each tick lowers it.
    ''' </summary>
    Private intSecsLeft As Integer

    Public Sub New()
        ClientSize = New Size(344, 115)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange(New Control() {lblMessage, lblCountdown, btnGo, btnCancel})
    End Sub

    ''' <summary>
    ''' Returning True lets the form appear without taking the focus from the window the user is
    ''' working in.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Shows the message. The captions are for buttons that have none yet.
    ''' </summary>
    Public Sub SetInfo(ByVal strMessage As String, ByVal strGo As String, ByVal strCancel As String)
        lblMessage.Text = strMessage
        ' A caption is only set while the button has none, so a second SetInfo call keeps the
        ' first captions.
        If btnGo.Text = "" Then btnGo.Text = strGo
        If btnCancel.Text = "" Then btnCancel.Text = strCancel
    End Sub

    ''' <summary>
    ''' Nothing counts down until this is called, and until then the form waits for a button. For
    ''' example, 30 shows "30s" and the form closes as Go after 30 ticks.
    ''' </summary>
    Public Sub TimerStart(ByVal intSecs As Integer)
        intSecsLeft = intSecs
        lblCountdown.Text = intSecsLeft & "s"
        tmrCountdown.Start()
    End Sub

    Private Sub tmrCountdown_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCountdown.Tick
        intSecsLeft -= 1
        lblCountdown.Text = intSecsLeft & "s"
        ' Reaching zero runs the Go handler, so a timeout counts as a yes and sets bResult to
        ' True. With 1 second, the first tick shows "0s" and closes.
        If intSecsLeft <= 0 Then btnGo_Click(btnGo, e)
    End Sub

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGo.Click
        bResult = True
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        bResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Stops the countdown whichever way the form was closed.
    ''' </summary>
    Private Sub frmTimedMessage_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        tmrCountdown.Stop()
    End Sub

End Class
