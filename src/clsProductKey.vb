' Works out whether the product is licensed and, when it is not, how many trial uses or days
' remain. GetProdKey reads a key from the registry and checks it against strKeyBase; IsRegistered
' returns only its validity flag. UsesLeft keeps an encoded trial counter or expiry date in the
' registry and optionally advances it. ShowRegForm combines both results to set up the
' registration dialog and decide whether it must be shown and whether the program may continue.
Option Strict On
Option Explicit On

Imports Ralvovex.clsRegControl

Public Class clsProductKey

    ''' <summary>
    ''' With Days the stored value is an expiry date; with Uses it is a remaining count.
    ''' </summary>
    Public Enum UseMethods
        Days
        Uses
    End Enum

    Public UsesMethod As UseMethods = UseMethods.Uses
    ''' <summary>
    ''' A value of -1 turns the limit off: UsesLeft then skips the registry, and ShowRegForm skips
    ''' the warning check when numUsesWarn is -1.
    ''' </summary>
    Public numUsesMax As Integer = -1
    Public numUsesWarn As Integer = -1
    Public bUserRegistryBased As Boolean = True
    ''' <summary>
    ''' Empty means no licence is needed, non-numeric text means a site licence under that name, and
    ''' a number is the divisor a valid key's digits must be a multiple of.
    ''' </summary>
    Public strKeyBase As String = ""
    Public imgIcon As System.Drawing.Image
    Public icoIcon As System.Drawing.Icon
    Public strDescription As String = ""

    Public Function IsRegistered() As Boolean
        Dim b As Boolean
        Dim s1 As String = ""
        Dim s2 As String = ""
        GetProdKey(s1, s2, b)
        Return b
    End Function

    ''' <summary>
    ''' For example, with strKeyBase "7", key "S21" gives "Licensed" because 21 Mod 7 = 0, "L14"
    ''' gives " Site License", and "S20" or "X21" give "Invalid key".
    ''' </summary>
    Public Sub GetProdKey(Optional ByRef strKeyinreg As String = "", Optional ByRef strKeyDescription As String = "", Optional ByRef bIsvalid As Boolean = False)
        If strKeyBase = "" Then
            strKeyDescription = "No License Required"
            bIsvalid = True
        ElseIf IsNumeric(strKeyBase) = False Then
            strKeyDescription = "Site license for " & strKeyBase
            bIsvalid = True
        Else
            Dim regc As New clsRegControl
            If bUserRegistryBased Then
                strKeyinreg = regc.SettingLoad("RegKey", "", clsRegControl.ForceMainKey.HKEY_CURRENT_USER)
            Else
                strKeyinreg = regc.SettingLoad("RegKey", "", clsRegControl.ForceMainKey.HKEY_LOCAL_MACHINE)
            End If

            If strKeyinreg = "" Then
                'No key found, so return false and leave.
                strKeyDescription = "No key found"
                bIsvalid = False
            Else
                ' Taking the first character cannot fail here because an empty key was handled
                ' just above.
                Dim s As String = strKeyinreg.Substring(0, 1).ToUpper
                If s = "S" Or s = "L" Then
                    Dim l As Long
                    ' A non-numeric tail is treated as 0 and so is rejected the same way as an
                    ' explicit zero.
                    If IsNumeric(strKeyinreg.Substring(1)) Then
                        l = CLng(strKeyinreg.Substring(1))
                    Else
                        l = 0
                    End If

                    If l = 0 Then
                        strKeyDescription = "Invalid key"
                        bIsvalid = False
                    Else
                        Dim baseNum As Long = CLng(strKeyBase)
                        If l Mod baseNum = 0 Then
                            'Registered
                            bIsvalid = True
                            If s = "L" Then
                                strKeyDescription = " Site License"
                            Else
                                strKeyDescription = "Licensed"
                            End If
                        Else
                            'Not valid
                            strKeyDescription = "Invalid key"
                            bIsvalid = False
                        End If
                    End If
                Else
                    strKeyDescription = "Invalid key"
                    bIsvalid = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 10001 for no limit and 10000 when registered, so these sentinels always exceed a
    ''' real remaining count; otherwise it returns the count left, or -1 once expired.
    ''' </summary>
    Public Function UsesLeft(Optional ByVal bDecrement As Boolean = False, Optional ByRef strMessage As String = "") As Integer
        Dim returnValue As Integer
        If numUsesMax = -1 Then
            'No restrictions
            returnValue = 10001
            strMessage = "no expiration"
        ElseIf IsRegistered() Then
            'Registered
            returnValue = 10000
            strMessage = "registered"
        Else
            'Do it silently, by default.
            Dim regc As New clsRegControl
            Dim regKey As clsRegControl.ForceMainKey
            If bUserRegistryBased Then
                regKey = clsRegControl.ForceMainKey.HKEY_CURRENT_USER
            Else
                regKey = clsRegControl.ForceMainKey.HKEY_LOCAL_MACHINE
            End If

            'HKEY_LOCAL_MACHINE used to store it once upon a time, so run
            'this just in case.
            regc.strKey = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\TikNighter"
            Dim sResult As String
            ' The value name is built from the product name plus part of the version string and
            ' then encoded, so each product and version gets its own counter.
            Dim sKey As String = Application.ProductName & clsStringUtils.StringBefore(Application.ProductVersion, ".", False, 1)
            sKey = clsUtils.Encode(sKey, 22, "iamsuperman")
            sResult = regc.SettingLoad(sKey, "", regKey)

            sResult = clsUtils.Decode(sResult, 22, "iamsuperman")

            Dim sDecrement As String = ""
            Dim s As String

            ' In Days mode with an expiry three days ahead, this returns 3. With no date stored it
            ' returns numUsesMax and, if decrementing, saves today plus numUsesMax as the expiry,
            ' so the trial starts at the first decrementing call.
            If UsesMethod = UseMethods.Days Then
                s = "day"
                If IsDate(sResult) Then
                    returnValue = CInt(DateDiff(DateInterval.Day, Today, CDate(sResult)))
                Else
                    returnValue = numUsesMax
                    If bDecrement Then sDecrement = DateAdd(DateInterval.Day, numUsesMax, Today).ToShortDateString
                End If
            Else
                ' For example, with numUsesMax 5 and nothing stored, this returns 5 and, if
                ' decrementing, saves 4.
                s = "use"
                If IsNumeric(sResult) Then
                    returnValue = CInt(sResult)
                Else
                    returnValue = numUsesMax
                End If
                If bDecrement Then sDecrement = CStr(returnValue - 1)
            End If

            ' Any negative result is clamped to -1, the value ShowRegForm checks for expiry. A
            ' result of 0 still allows this final use.
            If returnValue < 0 Then
                returnValue = -1
                strMessage = "Expired after " & Format(numUsesMax, "#,###") & " " & s & "s!"
            ElseIf returnValue = 0 Then
                strMessage = "This is the last " & s & " of " & Format(numUsesMax, "#,###") & "!"
            ElseIf returnValue = 1 Then
                strMessage = "1 " & s & " left of " & Format(numUsesMax, "#,###") & "!"
            Else
                strMessage = Format(returnValue, "#,###") & " " & s & "s left"
                strMessage &= " of " & Format(numUsesMax, "#,###")
            End If

            ' In Days mode something is written only when no date existed yet, so later calls
            ' never move the expiry date.
            If sDecrement <> "" Then
                sDecrement = clsUtils.Encode(sDecrement, 22, "iamsuperman")
                regc.SettingSave(sKey, sDecrement, regKey)
            End If
        End If
        Return returnValue
    End Function

    Public Function ShowRegForm(Optional ByVal bOnlyIfPastWarning As Boolean = False) As Boolean
        Dim returnValue As Boolean = True
        Dim frm As New clsProductKeyForm
        Dim bDoRegForm As Boolean = True
        ' When bOnlyIfPastWarning is set, the dialog appears only if the warning or expiry checks
        ' below switch this back on.
        bDoRegForm = Not bOnlyIfPastWarning

        frm.Icon = icoIcon
        frm.picIcon.Image = imgIcon
        frm.bUserRegistryBased = bUserRegistryBased
        frm.lblDescription.Text = strDescription

        If strKeyBase = "" Then
            'No key needed
            frm.pnlKeyInfo.Hide()
        Else
            frm.pnlKeyInfo.Show()

            Dim existingKey As String = ""
            Dim s As String = ""
            Dim bIsvalid As Boolean
            GetProdKey(existingKey, s, bIsvalid)
            ' A valid key is shown read-only, and registering again is disabled.
            If bIsvalid Then
                frm.txtRegCode.Text = existingKey
                frm.lblKeyInfo.Text = "(" & s & ")"
                frm.btnRegister.Enabled = False
                frm.txtRegCode.Enabled = False
            Else
                frm.txtRegCode.Text = existingKey
                frm.lblKeyInfo.Text = "(not licensed)"
                Dim strMessage As String = ""
                Dim numLeft As Integer = UsesLeft(False, strMessage)
                frm.lblKeyInfo.Text &= vbCrLf & strMessage

                If numUsesWarn <> -1 Then
                    If numLeft <= numUsesWarn Then
                        bDoRegForm = True
                        frm.lblKeyInfo.ForeColor = Color.Red
                    End If
                End If

                ' Once expired, the dialog is forced and bCanContinue is cleared so the caller can
                ' stop the program.
                If numLeft < 0 Then
                    'Expired totally
                    bDoRegForm = True
                    frm.bCanContinue = False
                    frm.btnOK.Text = "Exit"
                End If
            End If
        End If

        If bDoRegForm Then
            ' IsRegistered rereads the registry, so the form must have saved the entered key. An
            ' invalid key leaves bNewKeyEntered set and reopens the dialog, while a valid one
            ' clears it to end the loop.
            Do
                frm.bNewKeyEntered = False
                frm.ShowDialog()
                If frm.bNewKeyEntered Then
                    If IsRegistered() Then
                        MsgBox("Thanks for registering")
                        frm.bNewKeyEntered = False
                    Else
                        MsgBox("Invalid key")
                    End If
                End If
            Loop While frm.bNewKeyEntered
            ' If the dialog was never shown, True is returned.
            returnValue = frm.bCanContinue
        End If
        frm = Nothing
        Return returnValue
    End Function

End Class
