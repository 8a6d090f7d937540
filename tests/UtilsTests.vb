Imports Microsoft.Win32

''' <summary>
''' Covers the clsUtils helpers one test at a time. Several tests start real processes or show
''' dialogs answered through WhileShown.
''' </summary>
Public Class UtilsTests

    <Fact>
    Public Sub ProgressReporting()
        Dim pbar As New ProgressBar With {.Minimum = 0, .Maximum = 100}
        ' Values past Minimum or Maximum are pulled into range instead of throwing, so 150 later
        ' ends up as 100.
        For Each intValue As Integer In {150, -5, 40}
            clsUtils.ProgressBarSetValueSafely(pbar, intValue)
        Next
        Assert.Equal(40, pbar.Value)
        clsUtils.ProgressBarSetValueSafely(pbar, 150)
        Assert.Equal(100, pbar.Value)
        ' 1 of 3 gives 33. A total of 0 gives 0 instead of a division error.
        Assert.Equal(33, clsUtils.PercentOf100(1, 3))
        Assert.Equal(0, clsUtils.PercentOf100(1, 0))
        ' A quarter done in an hour leaves about three hours.
        Assert.InRange(clsUtils.TimeLeftSecs(25, 100, Now.AddHours(-1)), 10799, 10801)
        ' Elapsed time scaled by the share still to do: 25 of 100 done in 3600 s leaves 3600 * 75
        ' / 25 = 10800 s, shown as text starting "3h ".
        Assert.StartsWith("3h ", clsUtils.TimeLeftString(25, 100, Now.AddHours(-1)))
        ' Both nothing done and everything done give 0 seconds.
        Assert.Equal(0, clsUtils.TimeLeftSecs(0, 100, Now.AddHours(-1)))
        Assert.Equal(0, clsUtils.TimeLeftSecs(100, 100, Now.AddHours(-1)))
    End Sub

    <Fact>
    Public Sub PreviousInstance()
        ' At first no other process has this test host's name. Starting a copy under that name
        ' makes PrevInstance report one.
        Assert.False(clsUtils.PrevInstance())
        Using proc As Process = StartNamed(Process.GetCurrentProcess.ProcessName)
            Assert.True(clsUtils.PrevInstance())
            Assert.True(clsUtils.PrevInstance(True))
            proc.Kill()
        End Using
    End Sub

    ''' <summary>Starts a sleeping process under the given name.</summary>
    Private Shared Function StartNamed(ByVal strName As String) As Process
        ' Copies /bin/sleep under the wanted name so the process list shows that name. An older
        ' copy is overwritten.
        Dim strExe As String = Path.Combine(Path.GetTempPath, strName)
        File.Copy("/bin/sleep", strExe, True)
        Return Process.Start(strExe, "60")
    End Function

    <Fact>
    Public Sub FindOrStartAProcess()
        Using proc As Process = StartNamed("ralvovexsleeper")
            ' The lookup ignores case and accepts part of the process name: "RalvovexSleep" finds
            ' the process named ralvovexsleeper.
            Assert.True(clsUtils.ProcessIsRunning("RalvovexSleep"))
            ' A running match is reported with its process id, and nothing is started.
            Assert.Equal("OK: Found PID " & proc.Id, clsUtils.ProcessActivate("ralvovexsleep", ""))
            proc.Kill()
            proc.WaitForExit()
        End Using
        Assert.False(clsUtils.ProcessIsRunning("ralvovexsleep"))
        ' With no running match the program path is tried, and a missing file gives this error
        ' text.
        Assert.Equal("ERR: Process not found, EXE not found", clsUtils.ProcessActivate("ralvovexsleep", "/no/such.exe"))
        Dim strMarker As String = Path.Combine(Path.GetTempPath, "ralvovex-launched")
        File.Delete(strMarker)
        ' A launch returns "OK: Launched EXE ", and the marker file shows the script really ran.
        ' SpinUntil waits up to 10 seconds for it.
        Assert.Equal("OK: Launched EXE ", clsUtils.ProcessActivate("ralvovexsleep", Script("touch " & strMarker)))
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(strMarker), 10000))
    End Sub

    ''' <summary>Writes an executable shell script and returns its path.</summary>
    Friend Shared Function Script(ByVal strCommand As String) As String
        ' A random name keeps scripts from different calls apart, and chmod makes the file
        ' runnable.
        Dim strPath As String = Path.Combine(Path.GetTempPath, "ralvovex-" & Guid.NewGuid.ToString("N") & ".sh")
        File.WriteAllText(strPath, "#!/bin/sh" & vbLf & strCommand & vbLf)
        Process.Start("chmod", "+x " & strPath).WaitForExit()
        Return strPath
    End Function

    <Fact>
    Public Sub ReversibleScrambling()
        ' With the defaults, "aaa" becomes "opq", so the same character is shifted by a different
        ' amount at each position.
        Assert.Equal("opq", clsUtils.Encode("aaa"))
        Assert.Equal("aaa", clsUtils.Decode("opq"))
        Dim strText As String = "Hello, World 0789 - zZ!"
        Dim strScrambled As String = clsUtils.Encode(strText, 22, "iamsuperman")
        ' With the 11-character key the output is 11 characters longer than the input. Decoding
        ' with the same number and key restores it.
        Assert.Equal(strText.Length + 11, strScrambled.Length)
        Assert.Equal(strText, clsUtils.Decode(strScrambled, 22, "iamsuperman"))
        Assert.Equal(strText, clsUtils.Decode(clsUtils.Encode(strText)))
    End Sub

    <Fact>
    Public Sub OutputTextBoxes()
        Using frm As New Form, txt As New TextBox With {.Multiline = True}
            frm.Controls.Add(txt)
            frm.Show()
            ' AppendMsg puts a CRLF between messages, and False appends without one, so "+"
            ' follows "second" directly.
            clsUtils.AppendMsg(txt, "first")
            clsUtils.AppendMsg(txt, "second")
            clsUtils.AppendMsg(txt, "+", False)
            Assert.Equal("first" & vbCrLf & "second+", txt.Text)
            txt.Select(0, 3)
            ' SelectAtEnd moves the caret after the last character and clears the selection.
            clsUtils.SelectAtEnd(txt)
            Assert.Equal(txt.TextLength, txt.SelectionStart)
            Assert.Equal(0, txt.SelectionLength)
        End Using
    End Sub

    <Fact>
    Public Sub ForgivingConversions()
        ' Each conversion falls back instead of throwing when it can't read its input: 0.0,
        ' Date.MinValue, "False" or "".
        Assert.Equal(2.0, clsUtils.ToDouble("2"))
        Assert.Equal(0.0, clsUtils.ToDouble("two"))
        Assert.Equal(New Date(2026, 1, 2), clsUtils.ToDate(New Date(2026, 1, 2).ToString))
        Assert.Equal(Date.MinValue, clsUtils.ToDate("someday"))
        Assert.Equal("True", clsUtils.ToBoolean("true"))
        Assert.Equal("False", clsUtils.ToBoolean("maybe"))
        Assert.Equal("12", clsUtils.ToString2(12))
        ' DBNull and a plain Object both give "", while a number gives its text.
        Assert.Equal("", clsUtils.ToString2(DBNull.Value))
        Assert.Equal("", clsUtils.ToString2(New Object))
    End Sub

    <Fact>
    Public Sub ListViewHelpers()
        Dim lvw As New ListView With {.CheckBoxes = True, .Width = 800}
        For Each intWidth As Integer In {100, 100, 50}
            lvw.Columns.Add("c", intWidth)
        Next
        lvw.Items.Add(New ListViewItem({"Solar", "92001", "215"}))
        lvw.Items.Add(New ListViewItem({"Wind", "", "7"}))
        ' Every item is checked, then the second is unchecked so the saved text holds both states.
        clsUtils.ListViewCheckAll(lvw)
        lvw.Items(1).Checked = False
        Dim strSaved As String = clsUtils.ListViewDataSave(lvw)
        ' Records are separated by "@". Each holds the checked state followed by the subitems, all
        ' split by "|", and an empty subitem stays as an empty field.
        Assert.Equal("True|Solar|92001|215@False|Wind||7", strSaved)
        Dim lvwLoaded As New ListView With {.CheckBoxes = True}
        clsUtils.ListViewDataLoad(lvwLoaded, strSaved)
        Assert.Equal(strSaved, clsUtils.ListViewDataSave(lvwLoaded))
        ' Loading "" clears the list.
        clsUtils.ListViewDataLoad(lvwLoaded, "")
        Assert.Equal(0, lvwLoaded.Items.Count)
        clsUtils.ListViewCheckAll(lvw, False)
        Assert.Equal(0, lvw.CheckedItems.Count)

        ' The last column is widened into the control's free width. After the control narrows to
        ' 600 it stays at 500.
        clsUtils.ListViewMaxLastCol(lvw)
        Assert.Equal(500, lvw.Columns(2).Width)
        lvw.Width = 600
        clsUtils.ListViewMaxLastCol(lvw)
        Assert.Equal(500, lvw.Columns(2).Width)
        ' Sets the given column to the width. With Nothing, every column but the last gets that
        ' width.
        clsUtils.ListViewAutoSizeColumn(lvw, lvw.Columns(0), 120)
        Assert.Equal({120, 100, 500}, lvw.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width))
        clsUtils.ListViewAutoSizeColumn(lvw, Nothing, 130)
        Assert.Equal({130, 130, 500}, lvw.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width))
    End Sub

    <Fact>
    Public Sub DataGridColumnIndex()
        Dim ds As New DataSet
        ds.Tables.Add("People").Columns.AddRange({New DataColumn("Name"), New DataColumn("Age")})
        Dim dg As New DataGrid With {.DataSource = ds, .DataMember = "People"}
        ' Looks the name up among the columns of the grid's DataMember table, and an unknown name
        ' gives -1.
        Assert.Equal(1, clsUtils.DGColumnIndex("Age", dg))
        Assert.Equal(-1, clsUtils.DGColumnIndex("Height", dg))
    End Sub

    <Fact>
    Public Sub SmallHelpers()
        ' ModAdd(low, high, value, step) adds the step and wraps within low..high: 5 + 3 = 8 in
        ' 0..6 gives 1, 2 - 3 = -1 in 1..7 gives 6, and 0 - 15 in 0..6 gives 6.
        Assert.Equal(1, clsUtils.ModAdd(0, 6, 5, 3))
        Assert.Equal(6, clsUtils.ModAdd(1, 7, 2, -3))
        Assert.Equal(6, clsUtils.ModAdd(0, 6, 0, -15))
        ' Two upper-case hex digits per byte. The optional start and count pick bytes, here byte 1
        ' alone.
        Assert.Equal("00ABFF", clsUtils.ByteArrayToHexString({0, 171, 255}))
        Assert.Equal("AB", clsUtils.ByteArrayToHexString({0, 171, 255}, 1, 1))
        ' A trailing null character is cut off, and text without one comes back as it is.
        Assert.Equal("abc", clsUtils.RemoveNull("abc" & vbNullChar))
        Assert.Equal("abc", clsUtils.RemoveNull("abc"))
        ' GetHash returns upper-case hex by default and Base64 with True.
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", clsUtils.GetHash("abc"))
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", clsUtils.GetHash("abc", True))
    End Sub

    <Fact>
    Public Sub WaitKeepsTheUIAlive()
        Dim intTicks As Integer = 0
        Using tmr As New Timer With {.Interval = 100}
            AddHandler tmr.Tick, Sub() intTicks += 1
            tmr.Start()
            ' Wait keeps handling window messages, so the 100 ms timer ticks during the one-second
            ' wait.
            clsUtils.Wait(1)
        End Using
        Assert.NotEqual(0, intTicks)
    End Sub

    <Fact>
    Public Sub FormToBottomRight()
        Using frm As New Form With {.Size = New Size(300, 200)}
            ' Puts the form's corner on the bottom right of the working area, which leaves out the
            ' taskbar.
            clsUtils.FormToBottomRight(frm)
            Dim rct As Rectangle = SystemInformation.WorkingArea
            Assert.Equal(New Point(rct.Right - 300, rct.Bottom - 200), frm.Location)
        End Using
    End Sub

    <Fact>
    Public Sub SaltedEncryption()
        For Each strText As String In {"short", New String("x"c, 60)}
            ' The 60-character text spans several cipher blocks. Both lengths must come back
            ' unchanged with the same key and IV.
            Dim strEncrypted As String = clsUtils.Encrypt(strText, "twenty-four characters!!", "my iv")
            Assert.Equal(strText, clsUtils.Decrypt(strEncrypted, "twenty-four characters!!", "my iv"))
        Next
    End Sub

    <Fact>
    Public Sub OpenADocumentOrProgram()
        Dim strOut As String = Path.GetTempFileName
        Dim strScript As String = Script("echo ""$@"" > " & strOut)
        ' StartProcess returns the Process, so the test can wait until the script has written its
        ' arguments.
        clsUtils.StartProcess(strScript, "one two").WaitForExit()
        Assert.Equal("one two", File.ReadAllText(strOut).Trim)
        File.Delete(strOut)
        ' OpenDocOrApp hands back no process, so the test waits for the output file instead.
        clsUtils.OpenDocOrApp(strScript)
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(strOut), 10000))
        Dim strTitle As String = ""
        WhileShown(Of Boolean)(Sub(frm)
                                   strTitle = frm.Text
                                   Click(frm, "OK")
                               End Sub, Function()
                                            ' A missing file is reported in a message box titled
                                            ' "File not found", which is closed here with OK.
                                            clsUtils.OpenDocOrApp("/no/such.doc")
                                            Return True
                                        End Function)
        Assert.Equal("File not found", strTitle)
    End Sub

    <Fact>
    Public Sub CompareTwoLists()
        Dim strSummary As String = ""
        ' Items only in the first list are "added" and items only in the second are "removed". The
        ' result is sorted, empty items are ignored, Nothing acts as an empty list, and the
        ' separator defaults to ", ".
        clsUtils.ListCompare({"c", "a", "b"}, {"d", "b", "c", ""}, strSummary)
        Assert.Equal("a(added), d(removed)", strSummary)
        clsUtils.ListCompare(Nothing, {"x"}, strSummary, "; ")
        Assert.Equal("x(removed)", strSummary)
        clsUtils.ListCompare({"x", "y"}, Nothing, strSummary, "; ")
        Assert.Equal("x(added); y(added)", strSummary)
        clsUtils.ListCompare({"x"}, {"x"}, strSummary)
        Assert.Equal("", strSummary)
    End Sub

    <Fact>
    Public Sub YesNoQuestion()
        For Each strAnswer As String In {"Yes", "No"}
            ' AskYesNo returns True only for the Yes button.
            Dim bAnswer As Boolean = WhileShown(Sub(frm) Click(frm, strAnswer), Function() clsUtils.AskYesNo())
            Assert.Equal(strAnswer = "Yes", bAnswer)
        Next
    End Sub

    <Fact>
    Public Sub MailProgramPath()
        Const MAILTO As String = "mailto\shell\open\command"
        ' Without a mailto handler the path is "".
        Registry.ClassesRoot.DeleteSubKeyTree("mailto", False)
        Assert.Equal("", clsUtils.GetOutlookExePath())
        Try
            For Each strCommand As String In {"""/bin/sh"" -c ""%1""", "/bin/sh", """/no/such/mail"" %1"}
                Registry.ClassesRoot.CreateSubKey(MAILTO).SetValue("", strCommand)
                ' The program path is read from the open command, quoted or not, and a path to a
                ' missing file gives "".
                Assert.Equal(If(strCommand.Contains("such"), "", "/bin/sh"), clsUtils.GetOutlookExePath())
            Next
        Finally
            ' The mailto key is removed again even when an assertion fails.
            Registry.ClassesRoot.DeleteSubKeyTree("mailto", False)
        End Try
    End Sub

End Class
