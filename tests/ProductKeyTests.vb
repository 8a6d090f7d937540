Imports Microsoft.Win32

''' <summary>
''' Each test starts with no licence or trial data. The constructor and Dispose both delete the
''' application's key in both hives and the trial key under the current user.
''' </summary>
Public Class ProductKeyTests
    Implements IDisposable

    ''' <summary>
    ''' The application's key path without its hive name, so it can be deleted under either hive.
    ''' </summary>
    Private ReadOnly strAppKey As String = clsStringUtils.SplitAtString(New clsRegControl().strKey, "\", False)
    Private Const TRIAL_KEY As String = "SOFTWARE\Microsoft\TikNighter"

    Public Sub New()
        ' Also cleared here before a test, in case an earlier run stopped before Dispose.
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The False argument makes a missing key no error.
        Registry.CurrentUser.DeleteSubKeyTree(strAppKey, False)
        Registry.LocalMachine.DeleteSubKeyTree(strAppKey, False)
        Registry.CurrentUser.DeleteSubKeyTree(TRIAL_KEY, False)
    End Sub

    ''' <summary>
    ''' Runs the key check with an empty key and returns IsRegistered followed by the description it
    ''' fills in, for example "False No key found".
    ''' </summary>
    Private Shared Function Describe(ByVal pk As clsProductKey) As String
        Dim strDescription As String = ""
        pk.GetProdKey("", strDescription)
        Return pk.IsRegistered & " " & strDescription
    End Function

    <Fact>
    Public Sub LicenceKeyCheck()
        ' With no strKeyBase, no licence is needed. A base of "Acme" reports a site licence for
        ' that name, while "7" requires a stored key.
        Assert.Equal("True No License Required", Describe(New clsProductKey))
        Assert.Equal("True Site license for Acme", Describe(New clsProductKey With {.strKeyBase = "Acme"}))
        Dim pk As New clsProductKey With {.strKeyBase = "7"}
        Assert.Equal("False No key found", Describe(pk))
        For Each strKey As String In {"S20", "S0", "X21"}
            ' None of these stored keys is accepted for base 7, so each is reported as invalid
            ' rather than missing.
            Call New clsRegControl().SettingSave("RegKey", strKey, clsRegControl.ForceMainKey.HKEY_CURRENT_USER)
            Assert.Equal("False Invalid key", Describe(pk))
        Next
        ' A machine-wide licence is read from HKEY_LOCAL_MACHINE, not from the user's key.
        pk.bUserRegistryBased = False
        ' HKEY_LOCAL_MACHINE still holds no key, so the one saved for the user is not seen.
        Assert.Equal("False No key found", Describe(pk))
        Call New clsRegControl().SettingSave("RegKey", "S20", clsRegControl.ForceMainKey.HKEY_LOCAL_MACHINE)
        Assert.Equal("False Invalid key", Describe(pk))
    End Sub

    <Fact>
    Public Sub TrialCountingInUses()
        Dim pk As New clsProductKey With {.strKeyBase = "7", .numUsesMax = 2}
        Dim strMessage As String = ""
        ' False only reads the count, and True counts a use. With a maximum of 2, the first
        ' counted use still reports 2, then 1, then 0 (the last use), then -1 once the trial has
        ' expired.
        Assert.Equal(2, pk.UsesLeft(False, strMessage))
        Assert.Equal(2, pk.UsesLeft(True, strMessage))
        Assert.Equal("2 uses left of 2", strMessage)
        Assert.Equal(1, pk.UsesLeft(True, strMessage))
        Assert.Equal("1 use left of 2!", strMessage)
        Assert.Equal(0, pk.UsesLeft(True, strMessage))
        Assert.Equal("This is the last use of 2!", strMessage)
        Assert.Equal(-1, pk.UsesLeft(True, strMessage))
        Assert.Equal("Expired after 2 uses!", strMessage)
        ' With no use limit the result is not a countdown: 10001 when a key base is set and 10000
        ' without one.
        Assert.Equal(10001, New clsProductKey With {.strKeyBase = "7"}.UsesLeft(True))
        Assert.Equal(10000, New clsProductKey With {.numUsesMax = 2}.UsesLeft(True))
    End Sub

    <Fact>
    Public Sub TrialCountingInDays()
        Dim pk As New clsProductKey With {.strKeyBase = "7", .numUsesMax = 5, .UsesMethod = clsProductKey.UseMethods.Days}
        Dim strMessage As String = ""
        ' In Days mode the first counted run stores the expiry date, so 5 days remain.
        Assert.Equal(5, pk.UsesLeft(True, strMessage))
        Assert.Equal("5 days left of 5", strMessage)
        ' The expiry date is stored on first run, so a larger allowance later changes nothing.
        pk.numUsesMax = 30
        Assert.Equal(5, pk.UsesLeft(False))
    End Sub

    <Fact>
    Public Sub RegistrationDialogRefusesAnInvalidKey()
        Dim pk As New clsProductKey With {.strKeyBase = "7", .strDescription = "Widget"}
        Dim strShown As New List(Of String)
        ' The first dialog gets "S20" and Register. The key is refused with a message box, then
        ' the dialog reopens showing the saved "S20" and is closed with OK.
        Dim bResult As Boolean = WhileShown(
            Sub(frm)
                If TypeOf frm Is clsProductKeyForm Then
                    strShown.Add(AllControls(frm).OfType(Of TextBox).First.Text)
                    If strShown.Count = 1 Then
                        AllControls(frm).OfType(Of TextBox).First.Text = "S20"
                        Click(frm, "Register")
                    Else
                        Click(frm, "OK")
                    End If
                Else
                    strShown.Add("message")
                    Click(frm, "OK")
                End If
            End Sub, Function() pk.ShowRegForm())
        ' True because the trial has not run out, so the program may go on although the key is not
        ' registered.
        Assert.True(bResult)
        Assert.Equal({"", "message", "S20"}, strShown)
        Assert.False(pk.IsRegistered)
    End Sub

    <Fact>
    Public Sub RegistrationDialogEndsAnExpiredTrial()
        Dim pk As New clsProductKey With {.strKeyBase = "7", .numUsesMax = 0, .numUsesWarn = 0}
        ' One counted use against a maximum of 0 ends the trial, so the dialog's last button reads
        ' Exit and ShowRegForm returns False.
        pk.UsesLeft(True)
        Dim strButton As String = ""
        Assert.False(WhileShown(Sub(frm)
                                    strButton = AllControls(frm).OfType(Of Button).Last.Text
                                    Click(frm, strButton)
                                End Sub, Function() pk.ShowRegForm(True)))
        Assert.Equal("Exit", strButton)
    End Sub

End Class
