''' <summary>
''' The registration dialog that clsProductKey.ShowRegForm fills and shows. Register saves the
''' typed key as RegKey and closes; OK closes.
''' </summary>
Public Class clsProductKeyForm
    Inherits Form

    ''' <summary>
    ''' Controls sit at fixed pixel positions, and the form does no layout of its own.
    ''' </summary>
    Friend WithEvents picIcon As New PictureBox With {.Location = New Point(12, 12), .Size = New Size(48, 48), .SizeMode = PictureBoxSizeMode.Zoom}
    Friend WithEvents lblDescription As New Label With {.Location = New Point(72, 12), .Size = New Size(300, 48)}
    Friend WithEvents pnlKeyInfo As New Panel With {.Location = New Point(12, 68), .Size = New Size(360, 90)}
    Friend WithEvents txtRegCode As New TextBox With {.Location = New Point(0, 0), .Width = 260}
    Friend WithEvents btnRegister As New Button With {.Location = New Point(270, 0), .Text = "Register"}
    Friend WithEvents lblKeyInfo As New Label With {.Location = New Point(0, 30), .Size = New Size(360, 60)}
    Friend WithEvents btnOK As New Button With {.Location = New Point(297, 166), .Text = "OK"}

    ''' <summary>Where Register saves the key: HKEY_CURRENT_USER when True, else HKEY_LOCAL_MACHINE.</summary>
    Public bUserRegistryBased As Boolean = True
    ''' <summary>False once the trial has expired.</summary>
    Public bCanContinue As Boolean = True
    ''' <summary>
    ''' Only Register sets this, after the key is written, so the caller can tell a close with a new
    ''' key from a plain OK.
    ''' </summary>
    Public bNewKeyEntered As Boolean = False

    Public Sub New()
        Text = "Registration"
        ClientSize = New Size(384, 200)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ' The text box, the Register button and the key label are placed inside pnlKeyInfo, so
        ' their Location values are relative to that panel and not to the form.
        pnlKeyInfo.Controls.AddRange(New Control() {txtRegCode, btnRegister, lblKeyInfo})
        Controls.AddRange(New Control() {picIcon, lblDescription, pnlKeyInfo, btnOK})
    End Sub

    Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegister.Click
        Dim regc As New clsRegControl
        ' The hive is chosen from bUserRegistryBased when the button is clicked, and the text is
        ' stored as typed under the RegKey name at clsRegControl's default strKey path.
        regc.SettingSave("RegKey", txtRegCode.Text, If(bUserRegistryBased, clsRegControl.ForceMainKey.HKEY_CURRENT_USER, clsRegControl.ForceMainKey.HKEY_LOCAL_MACHINE))
        bNewKeyEntered = True
        Close()
    End Sub

    ''' <summary>
    ''' OK closes without writing to the registry and leaves bNewKeyEntered False.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Close()
    End Sub

End Class
