Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Public Class clsUtils

#Region "Progress Bar"

	''' <summary>
	''' Clamps the requested value into the bar's Minimum..Maximum range before assigning it,
	''' because ProgressBar.Value throws when given a value outside that range; with Minimum 0 and
	''' Maximum 100, a request of 130 becomes 100 and -5 becomes 0.
	''' </summary>
	Public Shared Sub ProgressBarSetValueSafely(ByVal pbar As ProgressBar, ByVal intValue As Integer)
		If intValue < pbar.Minimum Then intValue = pbar.Minimum
		If intValue > pbar.Maximum Then intValue = pbar.Maximum
		pbar.Value = intValue
	End Sub

	Public Shared Function TimeLeftString(ByVal lngValue As Long, ByVal lngMax As Long, ByVal dtStart As Date) As String
		' Converts the remaining seconds from TimeLeftSecs into a TimeSpan and formats it with
		' clsStringUtils.TimeSpanString.
		Return clsStringUtils.TimeSpanString(TimeSpan.FromSeconds(TimeLeftSecs(lngValue, lngMax, dtStart)))
	End Function
	''' <summary>
	''' Estimates the seconds left by assuming progress keeps its average rate since dtStart; for
	''' example, 60 seconds elapsed at 25 of 100 gives a projected total of 100*60/25 = 240 seconds,
	''' so 180 is returned.
	''' </summary>
	Public Shared Function TimeLeftSecs(ByVal lngValue As Long, ByVal lngMax As Long, ByVal dtStart As Date) As Long
		Dim dtime As Long
		Dim tspan As TimeSpan = Now.Subtract(dtStart)
		' With no progress yet the rate is unknown and dividing by zero must be avoided, so the
		' projected total is 0 and the result falls to 0 below.
		If lngValue = 0 Then
			dtime = 0
		Else
			dtime = CType(lngMax * tspan.TotalSeconds / lngValue, Long)
		End If
		Dim lngLeft As Long = CType(dtime - tspan.TotalSeconds, Long)
		' Rounding, or a value already past lngMax, can make the estimate negative, so it is
		' floored at zero.
		If lngLeft <= 0 Then lngLeft = 0
		Return lngLeft
	End Function

	Public Shared Function PercentOf100(ByVal lngValue As Long, ByVal lngMax As Long) As Long
		If lngMax = 0 Then Return 0
		' Multiplies before dividing to keep precision, and the Double-to-Long conversion rounds
		' half to even; 37 of 200 gives 18.5, which becomes 18.
		Return CType(((lngValue * 100) / lngMax), Long)
	End Function

#End Region

	Public Shared Function PrevInstance(Optional ByVal bActivateIt As Boolean = False) As Boolean
		' Counts every process sharing this executable's process name; more than one means another
		' copy is running besides this one.
		If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
			If bActivateIt Then
				For Each procOther As Process In Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
					' Brings the first process that is not the current one to the front, then
					' stops looking.
					If procOther.Id <> Process.GetCurrentProcess.Id Then AppActivate(procOther.Id) : Exit For
				Next
			End If
			Return True
		Else
			Return False
		End If
	End Function

#Region "Screen Capture"

	Public Shared Function GetScreenCapture(Optional ByVal FullScreen As Boolean = False) As Image
		'Use CRT Snapshot
		Dim bitmap As Image
		' Sends the Print Screen key so that Windows places an image on the clipboard; the
		' non-full-screen branch adds Alt, which captures only the active window.
		If FullScreen Then
			SendKeys.SendWait("{PRTSC 2}")
		Else
			SendKeys.SendWait("%{PRTSC}")
		End If
		'Clipboard bitmap to a System bitmap Object
		bitmap = CType(Clipboard.GetDataObject().GetData(DataFormats.Bitmap), Image)
		Return bitmap
	End Function

#End Region

	''' <summary>
	''' Reverses Encode when called with the same intFactor and strConfuser: each letter or digit is
	''' shifted back within its own class by (intFactor + position) modulo the class size. For
	''' example, 'o' at position 1 with factor 13 gives 14 + 26 - (14 Mod 26) = 26, and 26 Mod 26 =
	''' 0, which is 'a'.
	''' </summary>
	Public Shared Function Decode(ByVal strThis As String, Optional ByVal intFactor As Integer = 13, Optional ByVal strConfuser As String = "") As String
		Dim strDecoded As String = ""
		' Strips the number of characters Encode appended as the confuser; the trim happens only
		' when the input is longer than the confuser.
		If Not strConfuser = "" And Len(strThis) > Len(strConfuser) Then strThis = Mid(strThis, 1, Len(strThis) - Len(strConfuser))
		Dim intOldCode, intIndex, intBase, intstep, intChar As Integer
		Dim strChar As String
		For intIndex = 1 To Len(strThis)
			intOldCode = Asc(Mid(strThis, intIndex, 1))
			' Lowercase letters, uppercase letters and digits each wrap within their own range of
			' 26, 26 and 10 codes; every other character passes through unchanged.
			If (intOldCode >= 97) And (intOldCode <= 122) Then
				intBase = 97
				intstep = 122 - intBase + 1
			ElseIf (intOldCode >= 65) And (intOldCode <= 90) Then
				intBase = 65
				intstep = 90 - intBase + 1
			ElseIf (intOldCode >= 48) And (intOldCode <= 57) Then
				intBase = 48
				intstep = 57 - intBase + 1
			Else
				intBase = 0
				intstep = 1
			End If
			If intBase = 0 Then
				intChar = intOldCode
			Else
				intChar = intOldCode - intBase
				' Adding intstep before subtracting keeps intChar non-negative, so the following
				' Mod never sees a negative value.
				intChar += intstep - ((intFactor + intIndex) Mod intstep)
				intChar = intChar Mod intstep
				intChar += intBase
			End If
			strChar = Chr(intChar)
			strDecoded += strChar
		Next intIndex
		Return strDecoded
	End Function

	''' <summary>
	''' Appends strConfuser and then shifts each letter or digit forward within its class by
	''' intFactor plus its 1-based position, so the same character encodes differently at different
	''' positions. For example, 'a' at position 1 with factor 13 becomes (0 + 14) Mod 26 = 14, which
	''' is 'o', and '5' becomes (5 + 14) Mod 10 = 9, which is '9'.
	''' </summary>
	Public Shared Function Encode(ByVal strThis As String, Optional ByVal intFactor As Integer = 13, Optional ByVal strConfuser As String = "") As String
		Dim strEncoded As String = ""
		strThis &= strConfuser
		Dim intOldCode, intIndex, intBase, intstep, intChar As Integer
		Dim strChar As String
		For intIndex = 1 To Len(strThis)
			intOldCode = Asc(Mid(strThis, intIndex, 1))
			If (intOldCode >= 97) And (intOldCode <= 122) Then
				intBase = 97
				intstep = 122 - intBase + 1
			ElseIf (intOldCode >= 65) And (intOldCode <= 90) Then
				intBase = 65
				intstep = 90 - intBase + 1
			ElseIf (intOldCode >= 48) And (intOldCode <= 57) Then
				intBase = 48
				intstep = 57 - intBase + 1
			Else
				intBase = 0
				intstep = 1
			End If
			If intBase = 0 Then
				intChar = intOldCode
			Else
				intChar = intOldCode - intBase
				intChar += (intFactor + intIndex)
				intChar = intChar Mod intstep
				intChar += intBase
			End If
			strChar = Chr(intChar)
			strEncoded += strChar
		Next intIndex
		Return strEncoded
	End Function

	Public Shared Sub SelectAtEnd(ByVal ctlThis As TextBoxBase)
		With ctlThis
			' The selection length is cleared first so that moving the start to TextLength leaves
			' a bare caret at the end of the text, not a selection.
			.SelectionLength = 0
			.SelectionStart = .TextLength
		End With
	End Sub

	Public Shared Sub AppendMsg(ByVal rtOutput As TextBoxBase, ByVal strMsg As String, Optional ByVal bNewline As Boolean = True)
		' A nonzero line count converts to True, so a line break is inserted only when the box
		' already holds text; the first message therefore starts without a leading blank line.
		If rtOutput.Lines.GetLength(0) Then
			If bNewline Then rtOutput.AppendText(vbCrLf)
		End If
		With rtOutput
			.AppendText(strMsg)
			' Focus is needed for ScrollToCaret to bring the newly appended text into view.
			.Focus()
			.ScrollToCaret()
		End With
	End Sub

#Region "E/A"

	''' <summary>
	''' Any failed conversion, including one from Nothing or a non-numeric string, is absorbed and
	''' returns 0, so callers cannot tell a real zero from bad input.
	''' </summary>
	Public Shared Function ToDouble(ByRef objThis As Object) As Double
		Try
			Return CType(objThis, Double)
		Catch ex As Exception
			Return 0
		End Try
	End Function

	Public Shared Function ToDate(ByRef objThis As Object) As Date
		Try
			Return CType(objThis, Date)
		Catch ex As Exception
			' Date.MinValue acts as the "no date" marker for inputs that cannot be converted.
			Return Date.MinValue
		End Try
	End Function

	Public Shared Function ToBoolean(ByVal objThis As Object) As String
		Try
			Return CType(objThis, Boolean)
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Shared Function ToString2(ByVal objThis As Object) As String
		Try
			' Database nulls and conversion failures both come back as an empty string.
			If objThis Is DBNull.Value Then
				Return ""
			Else
				Return CType(objThis, String)
			End If
		Catch ex As Exception
			Return ""
		End Try
	End Function

#End Region

#Region "Disk Volume"

	Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Integer

	Public Shared Function GetSpaceFree(ByVal strPath As String) As Long
		Dim lngFreeSpace As Long
		Dim lngCallerSize As Long
		Dim lngTotalSize As Long
		Dim lngResult As Long
		' The Win32 call returns nonzero on success and fills the three ByRef totals; the value
		' returned here is the volume's total free bytes, not the caller's quota.
		lngResult = GetDiskFreeSpaceEx(strPath, lngCallerSize, lngTotalSize, lngFreeSpace)
		If lngResult > 0 Then
			Return lngFreeSpace
		Else
			Throw New Exception("Invalid or unreadable drive :" & strPath)
		End If
	End Function

	Public Shared Function GetSpaceTotal(ByVal strPath As String) As Long
		Dim lngFreeSpace As Long
		Dim lngCallerSize As Long
		Dim lngTotalSize As Long
		Dim lngResult As Long
		' Uses the same call as GetSpaceFree but returns the volume's total size, and it fails the
		' same way.
		lngResult = GetDiskFreeSpaceEx(strPath, lngCallerSize, lngTotalSize, lngFreeSpace)
		If lngResult > 0 Then
			Return lngTotalSize
		Else
			Throw New Exception("Invalid or unreadable drive :" & strPath)
		End If
	End Function

#End Region

#Region "ListView"

	'experimental, probably not required
	Public Shared Sub ListViewCheckAll(ByRef lvwThis As ListView, Optional ByVal bCheck As Boolean = True)
		' Unchecking walks only CheckedItems, so items that are already unchecked are not touched.
		If bCheck Then
			For Each lviThis As ListViewItem In lvwThis.Items
				lviThis.Checked = True
			Next
		Else
			For Each lviThis As ListViewItem In lvwThis.CheckedItems
				lviThis.Checked = False
			Next
		End If
	End Sub

	Public Shared Function ListViewDataSave(ByRef lvwThis As ListView) As String
		Dim strData As String = ""
		For Each lviThis As ListViewItem In lvwThis.Items
			' Each item is written as "@", its checked flag, then "|" and each subitem's text; the
			' first subitem holds the item's own text, so it follows the flag directly.
			strData &= "@" & lviThis.Checked.ToString
			For Each lvsThis As ListViewItem.ListViewSubItem In lviThis.SubItems
				strData &= "|" & lvsThis.Text
			Next
		Next
		' Drops the leading "@" so that splitting on "@" in ListViewDataLoad yields no empty first
		' element.
		If Not strData = "" Then strData = strData.Substring(1)
		Return strData
	End Function

	Public Shared Sub ListViewDataLoad(ByRef lvwThis As ListView, ByVal strSavedData As String)
		'format: "@True|Solar|92001|215"
		lvwThis.Items.Clear()
		' An empty string means no items were saved, so the list is simply left cleared.
		If strSavedData = "" Then Exit Sub
		Dim strArray2(), strArray1() As String
		Dim lviThis As ListViewItem
		Dim intIndex, intMax As Integer
		strArray1 = Split(strSavedData, "@")
		For Each str1 As String In strArray1
			lviThis = New ListViewItem
			strArray2 = Split(str1, "|")
			' Element 0 is the saved "True" or "False" flag, element 1 the item text, and elements
			' 2 onward the remaining subitems; the text and subitems round-trip only if they
			' contain neither "@" nor "|".
			lviThis.Checked = strArray2(0)
			lviThis.SubItems.Clear()
			intMax = strArray2.Length - 1
			For intIndex = 2 To intMax
				lviThis.SubItems.Add(strArray2(intIndex))
			Next
			lviThis.Text = strArray2(1)
			lvwThis.Items.Add(lviThis)
		Next
	End Sub

	Public Shared Sub ListViewMaxLastCol(ByVal lstThis As ListView, Optional ByVal intMinimumLastColSize As Integer = 350)
		' A fixed 100 pixels is held back for the vertical scrollbar and borders.
		Dim intScrollbarWidth As Integer = 100
		If lstThis.Columns.Count = 0 Then Exit Sub
		Dim intRunningTotExceptLast As Integer = 0
		Dim intIndex As Integer
		For intIndex = 0 To lstThis.Columns.Count - 2
			intRunningTotExceptLast += lstThis.Columns(intIndex).Width
		Next
		' For example, a list 800 pixels wide with other columns of 200 and 150 gives 800 - 350 -
		' 100 = 350, which does not exceed the default minimum of 350, so the last column keeps
		' its width.
		Dim intNewVal As Integer = lstThis.Width - intRunningTotExceptLast - intScrollbarWidth
		If intNewVal > intMinimumLastColSize Then
			lstThis.Columns(lstThis.Columns.Count - 1).Width = intNewVal
		End If
	End Sub

	Public Shared Sub ListViewAutoSizeColumn(ByRef lvwThis As ListView, Optional ByVal Column As ColumnHeader = Nothing, Optional ByVal intMinwidth As Integer = 0)
		Dim chThis As ColumnHeader
		' With no column given, every column narrower than intMinwidth is widened to it; otherwise
		' only the given column is checked, and columns are never shrunk.
		If Column Is Nothing Then
			For Each chThis In lvwThis.Columns
				If chThis.Width < intMinwidth Then chThis.Width = intMinwidth
			Next
		ElseIf Column.Width < intMinwidth Then
			Column.Width = intMinwidth
		End If
		lvwThis.Refresh() 'necessary because listview repaints dynamically
	End Sub

#End Region

#Region "DataGrid"

	Public Shared Function DGColumnIndex(ByVal strColumn As String, ByVal dgMain As DataGrid) As Integer
		Try
			' Late-bound lookup that assumes DataSource is a DataSet-like object with a table
			' named by DataMember; any failure along the chain returns -1.
			Return dgMain.DataSource.tables(dgMain.DataMember).columns(strColumn).ordinal
		Catch ex As Exception
			Return -1
		End Try
	End Function

#End Region

	''' <summary>
	''' Adds intAdd to intX and wraps the result into the inclusive range intLow..intHi. For
	''' example, with range 0..6, x = 2 and add = -10: the offset is -8, Int(8/7) + 1 = 2 ranges are
	''' added to give 6, 6 Mod 7 = 6, and the result is 6.
	''' </summary>
	Public Shared Function ModAdd(ByVal intLow As Integer, ByVal intHi As Integer, ByVal intX As Integer, ByVal intAdd As Integer) As Integer
		'test with DayofWeek
		Dim intRange As Integer = intHi - intLow + 1
		Dim intNew As Integer = intX - intLow
		intNew = intNew + intAdd
		' VB's Mod keeps the sign of the dividend, so a negative offset is first lifted above zero
		' by whole ranges.
		If intNew < 0 Then intNew = CType(intNew + intRange * (Int(-intNew / intRange) + 1), Integer)
		intNew = intNew Mod intRange
		intNew = intNew + intLow
		Return intNew
	End Function

	Public Shared Function ByteArrayToHexString(ByVal byteArray() As Byte, Optional ByVal intStart As Integer = 0, Optional ByVal intLength As Integer = -1) As String
		Dim hex, strRet As String
		Dim intIndex, intMax As Integer
		strRet = ""
		' A length of -1 means "to the end of the array"; otherwise exactly intLength bytes from
		' intStart are converted.
		If intLength = -1 Then
			intMax = byteArray.Length - 1
		Else
			intMax = intStart + intLength - 1
		End If
		For intIndex = intStart To intMax
			' "X2" gives two uppercase hex digits per byte, so {10, 255} becomes "0AFF".
			hex = byteArray(intIndex).ToString("X2")
			strRet &= hex
		Next
		Return strRet
	End Function

#Region "Str"

	Public Shared Function RemoveNull(ByVal strThis As String) As String
		' Removes at most one trailing null character, such as the terminator left by a Win32
		' string buffer.
		If strThis.EndsWith(vbNullChar) Then
			Return strThis.Remove(strThis.Length - 1, 1)
		Else
			Return strThis
		End If
	End Function

	Public Shared Sub Wait(ByVal intSecs As Integer)
		Dim intTicker, intIndex As Integer
		For intIndex = 1 To intSecs
			' Sleeps in ten 100 ms slices per second and pumps messages between them, so the UI
			' stays responsive while waiting.
			For intTicker = 1 To 10
				System.Threading.Thread.Sleep(100)
				Application.DoEvents()
			Next
		Next
	End Sub

	Public Shared Sub FormToBottomRight(ByVal frmThis As Form)
		' WorkingArea excludes the taskbar, so the form sits just above or beside it rather than
		' under it.
		Dim rctWorkingArea As Rectangle = SystemInformation.WorkingArea
		Dim intLeft As Integer = rctWorkingArea.Left + rctWorkingArea.Width - frmThis.Width
		Dim intTop As Integer = rctWorkingArea.Top + rctWorkingArea.Height - frmThis.Height
		'frmthis anchored to bottom right of screen
		frmThis.Location = New Point(intLeft, intTop)
	End Sub

	Public Shared Function Encrypt(ByVal strPlaintext As String, ByVal strEncKey As String, ByVal strEncVect As String) As String
		' Timer is the number of seconds since midnight (below 86400), so "000000" always yields
		' exactly six digits; for example, 3723.4 becomes "003723". Prefixing this makes the same
		' plaintext encrypt differently at different times.
		Dim strTimerCode As String = Format(DateAndTime.Timer, "000000")
		Dim cCrypto As New clsCrypto
		cCrypto.DESEncryptSetKey(strEncKey, strEncVect)
		Return cCrypto.DESEncryptToText64(strTimerCode & strPlaintext)
	End Function

	Public Shared Function Decrypt(ByVal strEncryptedtext As String, ByVal strEncKey As String, ByVal strEncVect As String) As String
		Dim cCrypto As New clsCrypto
		cCrypto.DESEncryptSetKey(strEncKey, strEncVect)
		' Drops the six-digit time prefix that Encrypt added; this works only for text produced by
		' Encrypt.
		Return cCrypto.DESDecryptFromText64(strEncryptedtext).Substring(6)
	End Function

	Public Shared Function TimedMessage(Optional ByVal strMsg As String = "OK to continue?", Optional ByVal strCaption As String = "", Optional ByVal intSecs As Integer = 10, Optional ByVal strOK As String = "OK", Optional ByVal strCancel As String = "Cancel") As DialogResult
		'Non-focus-stealing MsgBox.
		TimedMessage = DialogResult.Cancel
		Dim frmMsg As New frmTimedMessage
		If strCaption = "" Then
			frmMsg.Text = Application.ProductName
		Else
			frmMsg.Text = strCaption
		End If
		frmMsg.btnGo.Text = strOK
		frmMsg.btnCancel.Text = strCancel
		frmMsg.SetInfo(strMsg, "OK", "Cancel")
		frmMsg.TimerStart(intSecs)
		'show dialog and wait for completion
		frmMsg.ShowDialog()
		' ShowDialog blocks until the form closes, either by a button or by the timer started
		' above, so bResult is final here.
		If frmMsg.bResult Then TimedMessage = DialogResult.OK
		frmMsg.Close()
		frmMsg.Dispose()
	End Function

#End Region

#Region "Explorer"

	Public Shared Function Explore(ByVal strPath As String) As Process
		'Start SysExplorer.
		Dim Spawn As New Process()
		With Spawn
			' Explorer opens the given path as a folder window; the Process is returned so callers
			' can watch or close it.
			.StartInfo.FileName = "explorer.exe"
			.StartInfo.Arguments = strPath
			.StartInfo.WindowStyle = ProcessWindowStyle.Normal
			.Start()
		End With
		Return Spawn
	End Function

	Public Shared Function ExploreAndSelect(ByVal strPath As String) As Process
		Dim Spawn As New Process()
		With Spawn
			.StartInfo.FileName = "explorer.exe"
			' The "/select," prefix makes Explorer open the containing folder with the named file
			' highlighted.
			.StartInfo.Arguments = "/select," & strPath
			.StartInfo.WindowStyle = ProcessWindowStyle.Normal
			.Start()
		End With
		Return Spawn
	End Function

#End Region

	'windows associates appropriate program, browser starts for .MHTml
	Public Shared Sub OpenDocOrApp(Optional ByVal strFile As String = "", Optional ByVal strArgs As String = "")
		' With no file given, it defaults to "User Reference.mht" beside the executable, which the
		' shell opens with the associated program.
		If strFile = "" Then strFile = Path.GetDirectoryName(Application.ExecutablePath) & "\User Reference.mht"
		If IO.File.Exists(strFile) Or IO.Directory.Exists(strFile) Then
			StartProcess(strFile, strArgs)
		Else
			MessageBox.Show("Couldn't find '" & strFile & "'", "File not found", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
		End If
	End Sub

	Public Shared Function StartProcess(ByVal strExeOrDocPath As String, Optional ByVal strArgs As String = "", Optional ByVal Startup As ProcessWindowStyle = ProcessWindowStyle.Normal) As Process
		Dim Spawn As New Process()
		With Spawn
			' With FileName set to a document, starting the process lets the shell run whatever
			' program is associated with its type.
			.StartInfo.FileName = strExeOrDocPath
			.StartInfo.Arguments = strArgs
			.StartInfo.WindowStyle = Startup
			.Start()
		End With
		Return Spawn
	End Function

	'Compare two lists -
	'report problems if any array element is duplicated in one list
	'but not in the other (which shows strings were added or removed)
	Public Shared Sub ListCompare(ByVal strListNew() As String, ByVal strListOld() As String, Optional ByRef strSummary As String = Nothing, Optional ByRef strSummaryDelim As String = ", ")
		' Both arrays are sorted in place, so the caller's arrays come back reordered. Any
		' non-empty entry missing from the other list is reported, regardless of how many times it
		' appears. For example, new {"b","a"} and old {"a","c"} give "b(added), c(removed)".
		If strListNew IsNot Nothing Then Array.Sort(strListNew)
		If strListOld IsNot Nothing Then Array.Sort(strListOld)
		strSummary = ""
		If strListNew IsNot Nothing Then
			For intIndex As Integer = 0 To strListNew.Length - 1
				Dim strList As String = strListNew(intIndex)
				If Not strList = "" Then
					If strListOld Is Nothing OrElse (Array.IndexOf(strListOld, strList) < 0) Then
						strSummary &= strSummaryDelim & strList & "(added)"
					End If
				End If
			Next
		End If
		If strListOld IsNot Nothing Then
			For intIndex As Integer = 0 To strListOld.Length - 1
				Dim strList As String = strListOld(intIndex)
				If Not strList = "" Then
					If strListNew Is Nothing OrElse (Array.IndexOf(strListNew, strList) < 0) Then
						strSummary &= strSummaryDelim & strList & "(removed)"
					End If
				End If
			Next
		End If
		' Every entry was prefixed with the delimiter, so the first one is stripped; an empty
		' summary stays empty.
		If strSummary.Length > strSummaryDelim.Length Then strSummary = strSummary.Substring(strSummaryDelim.Length)
	End Sub

	Public Shared Function GetHash(ByVal strString As String, Optional ByVal bBase64Enc As Boolean = False) As String
		'hash of string, security through obfuscation only
		Dim CryptoTransformSHA1 As New Security.Cryptography.SHA1CryptoServiceProvider
		Dim arrByteSourceText As Byte()
		' ASCIIEncoding turns each non-ASCII character into "?", so strings that differ only in
		' such characters hash the same.
		arrByteSourceText = New ASCIIEncoding().GetBytes(strString)
		CryptoTransformSHA1.ComputeHash(arrByteSourceText)
		' SHA-1 yields 20 bytes, which come back as 40 hex characters or 28 Base64 characters.
		arrByteSourceText = CryptoTransformSHA1.Hash
		If bBase64Enc Then
			Dim cCrypto As New clsCrypto
			Return cCrypto.B64EncodeBytesToString(arrByteSourceText)
		Else
			'	hash is unprintable, so convert to hex
			Return ByteArrayToHexString(arrByteSourceText)
		End If
	End Function

	Public Shared Function AskYesNo(Optional ByVal strMessage As String = "Are you sure?", Optional ByVal strTitle As String = "Please confirm") As Boolean
		Return MessageBox.Show(strMessage, strTitle, MessageBoxButtons.YesNo) = DialogResult.Yes
	End Function

#Region "Processes"

	Public Shared Function ProcessIsRunning(ByVal strName As String) As Boolean
		'eg strName="notepad" also catches "notepadx"
		Dim procThis As Process
		' Only processes in the current logon session count, so another user's copy is ignored.
		Dim intSessionId As Integer = Process.GetCurrentProcess.SessionId
		strName = strName.ToLower
		For Each procThis In Process.GetProcesses
			If procThis.SessionId = intSessionId Then
				If procThis.ProcessName.ToLower.StartsWith(strName) Then
					Return True
				End If
			End If
		Next
		Return False
	End Function

	Public Shared Function ProcessActivate(ByVal strProcessname As String, ByVal strExePathtoLaunch As String) As String
		'if app is already running, it activates
		'otherwise, runs it
		Dim intProccessID As Integer
		Dim bRunning As Boolean
		Dim procThis As Process
		ProcessActivate = ""
		Dim intSessionId As Integer = Process.GetCurrentProcess.SessionId
		strProcessname = strProcessname.ToLower
		For Each procThis In Process.GetProcesses
			If procThis.SessionId = intSessionId Then
				' Takes the first process in the same session whose lowercase name starts with the
				' given prefix.
				If procThis.ProcessName.ToLower.StartsWith(strProcessname) Then
					intProccessID = procThis.Id
					bRunning = True
					Exit For
				End If
			End If
		Next
		If bRunning Then
			' The returned text begins with "OK:" or "ERR:", and callers tell the outcomes apart
			' by that prefix.
			AppActivate(intProccessID)
			Return "OK: Found PID " & intProccessID
		Else
			If System.IO.File.Exists(strExePathtoLaunch) Then
				' Shell is called without waiting for the launched program to finish.
				Shell(strExePathtoLaunch, AppWinStyle.NormalFocus, False, -1)
				Return "OK: Launched EXE "
			Else
				Return "ERR: Process not found, EXE not found"
			End If
		End If
	End Function

#End Region

#Region "Registry"

	Public Shared Function GetOutlookExePath() As String
		'For these keys in the registry: HKEY_CLASSES_ROOT\MailTo\shell\open\command
		'The (Default) setting for: "C:\Program Files\Microsoft Office\Office 12\OUTLOOK.EXE"
		GetOutlookExePath = ""
		Dim regKey As RegistryKey
		' Reads the shell's open command for mailto links, opened read-only; a missing key returns
		' an empty string.
		regKey = Registry.ClassesRoot.OpenSubKey("mailto\shell\open\command", False)
		If regKey Is Nothing Then Exit Function
		Dim strLine As String = CStr(regKey.GetValue(""))
		regKey.Close()
		' A quoted command has its leading quote removed and the remainder passed to
		' clsStringUtils.StringBefore with the quote character, to isolate the executable path; an
		' unquoted command is kept whole.
		If strLine.StartsWith("""") Then
			strLine = strLine.Substring(1)
			strLine = clsStringUtils.StringBefore(strLine, """", False, 1)
		End If
		GetOutlookExePath = strLine
		If Not GetOutlookExePath = "" Then
			' The path is returned only if that file exists, so a command that still carries
			' arguments yields an empty string.
			If Not File.Exists(GetOutlookExePath) Then GetOutlookExePath = ""
		End If
	End Function

#End Region

End Class
