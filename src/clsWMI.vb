Imports System.Management

Public Class clsWMI

	Public Shared Function WMIGetProperty(ByVal strWMIClass As String, ByVal strPropFindName As String, ByVal strPropFindVal As String, ByVal strPropReturnName As String, Optional ByVal strServer As String = ".", Optional ByVal strUsername As String = "", Optional ByVal strPassword As String = "") As Object
		'Returns:
		' Nothing if no props match criteria (class, wmiprop-value pair)
		' WMI value
		Dim objItem As ManagementObject
		Dim objVal As PropertyData
		'create WMI "connection string" out of method args
		Dim arr(0) As String
		arr(0) = strPropReturnName
		Dim oQry As New System.Management.SelectQuery(strWMIClass, strPropFindName & "='" & strPropFindVal & "'", arr)
		Dim oSearcher As New System.Management.ManagementObjectSearcher(oQry)
		oSearcher.Scope.Path.Server = strServer
		If Not strUsername = "" Then
			'If you hardcode username and password then they end up in the .exe
			'so instead, we pass the username and password in to this method...
			oSearcher.Scope.Options.Username = strUsername
			oSearcher.Scope.Options.Password = strPassword
		End If
		'create WMI query to pick machine properties, and extract val from it
		WMIGetProperty = Nothing
		Dim colItems As ManagementObjectCollection = oSearcher.Get
		For Each objItem In colItems
			For Each objVal In objItem.Properties
				WMIGetProperty = objVal.Value
			Next
		Next
		colItems.Dispose()
		oSearcher.Dispose()
	End Function

	Private Shared Function WMIPropDbl(ByVal strClass As String, ByVal strProperty As String, Optional ByVal strDisk As String = "C:", Optional ByVal strServer As String = ".") As Double
		Return Convert.ToDouble(WMIGetProperty(strClass, "Name", strDisk, strProperty, strServer, "", ""))
	End Function
	Private Shared Function WMIPropStr(ByVal strClass As String, ByVal strProperty As String, Optional ByVal strDisk As String = "C:", Optional ByVal strServer As String = ".") As String
		Return Convert.ToString(WMIGetProperty(strClass, "Name", strDisk, strProperty, strServer, "", ""))
	End Function
	Public Shared Function DiskFree(Optional ByVal strDisk As String = "C:", Optional ByVal strServer As String = ".") As Double
		'typically pass in C: into strDisk
		Try
			Return GetObject("winmgmts:\\" & strServer & "\root\cimv2").get("win32_logicaldisk=" & "'" & strDisk & "'").freespace
		Catch ex As Exception
			Return 0
		End Try
	End Function
	Public Shared Function DiskSize(Optional ByVal strDisk As String = "C:", Optional ByVal strServer As String = ".") As Double
		'eg if strDisk is a floppy drive with no disk, return 0
		Try
			Return GetObject("winmgmts:\\" & strServer & "\root\cimv2").get("win32_logicaldisk=" & "'" & strDisk & "'").size
		Catch ex As Exception
			Return 0
		End Try
	End Function

	Public Shared Function DiskTypeInt(Optional ByVal strDisk As String = "C:", Optional ByVal strServer As String = ".") As Double
		Return WMIPropDbl("Win32_LogicalDisk", "DriveType", strDisk, strServer)
	End Function
	Public Shared Function DriveLetterAvail() As String
		'return the next drive letter not in use...
		Dim bFound As Boolean
		Dim intLetter As Integer = 67
		bFound = False
		While Not bFound And intLetter < 90
			intLetter += 1
			If DiskTypeInt(Chr(intLetter) & ":", ".") = 0 Then bFound = True
		End While
		If bFound Then Return Chr(intLetter) & ":" Else Return ""
	End Function

End Class
