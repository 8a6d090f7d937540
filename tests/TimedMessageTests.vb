''' <summary>
''' Runs the timed message three ways: answered Yes, cancelled, and left alone until its one-second
''' countdown runs out, which counts as OK. The first case also reads the caption, message,
''' countdown and button texts off the open form.
''' </summary>
Public Class TimedMessageTests

    <Fact>
    Public Sub GoCancelAndCountdown()
        Dim strSeen As String = ""
        Assert.Equal(DialogResult.OK, WhileShown(Sub(frm)
                                                     strSeen = frm.Text & ": " & String.Join(" ", AllControls(frm).Select(Function(c) c.Text))
                                                     Click(frm, "Yes")
                                                 End Sub, Function() clsUtils.TimedMessage("Go on?", "Ask", 30, "Yes", "No")))
        Assert.Equal("Ask: Go on? 30s Yes No", strSeen)
        Assert.Equal(DialogResult.Cancel, WhileShown(Sub(frm) Click(frm, "Cancel"), Function() clsUtils.TimedMessage(intSecs:=30)))
        Assert.Equal(DialogResult.OK, clsUtils.TimedMessage(intSecs:=1))
    End Sub

End Class
