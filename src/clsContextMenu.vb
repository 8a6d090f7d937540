''' <summary>
''' Manages a folder context-menu entry under HKEY_CLASSES_ROOT\Folder\shell. The key name is the
''' caption with its "&amp;" access-key markers removed: "E&amp;xplore From Here..." becomes
''' "Explore From Here...". All three methods strip "&amp;" the same way, so they find the same key.
''' AddFolderShell writes the caption as the key's default value and the command line as the default
''' value of its Command subkey. CheckFolderShell tests for the key, and RemoveFolderShell deletes
''' it with its subkeys. Passing Nothing uses the shared defaults.
''' </summary>
Public Class clsContextMenu
    Public Shared strDefaultShowAs As String = "E&xplore From Here..."
    Public Shared strDefaultCommand As String = "Explorer.exe /e,/root,/idlist,%i "
    '----------------------------------------------
    ' search for "Explore From Here" menu option
    '----------------------------------------------
    Public Shared Function CheckFolderShell(Optional ByVal strShowAs As String = Nothing) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey

        If strShowAs Is Nothing Then strShowAs = strDefaultShowAs

        regKey = Microsoft.Win32.Registry.ClassesRoot
        ' OpenSubKey returns Nothing for a missing key, so this is a pure existence test.
        Return regKey.OpenSubKey("Folder\shell\" & strShowAs.Replace("&", "")) IsNot Nothing
    End Function
    '----------------------------------------------
    ' Remove "Explore From Here" menu option
    '----------------------------------------------
    Public Shared Sub RemoveFolderShell(Optional ByVal strShowAs As String = Nothing)
        Dim regRoot As Microsoft.Win32.RegistryKey

        If strShowAs Is Nothing Then strShowAs = strDefaultShowAs

        regRoot = Microsoft.Win32.Registry.ClassesRoot
        ' DeleteSubKeyTree throws when the key is missing, so CheckFolderShell can be called
        ' first; an empty caption is skipped so the path always ends in a caption name.
        If (strShowAs <> "") Then
            regRoot.DeleteSubKeyTree("Folder\shell\" & strShowAs.Replace("&", ""))
        End If
    End Sub
    '----------------------------------------------
    ' add "Explore From Here" menu option
    '----------------------------------------------
    Public Shared Sub AddFolderShell(Optional ByVal strShowAs As String = Nothing, Optional ByVal strCommand As String = Nothing)
        Dim regKey As Microsoft.Win32.RegistryKey

        If strShowAs Is Nothing Then strShowAs = strDefaultShowAs
        If strCommand Is Nothing Then strCommand = strDefaultCommand

        regKey = Microsoft.Win32.Registry.ClassesRoot
        ' CreateSubKey opens the key if it already exists, so repeated calls overwrite the caption
        ' and command rather than adding duplicates.
        regKey = regKey.CreateSubKey("Folder\shell\" & strShowAs.Replace("&", ""))
        If regKey IsNot Nothing Then
            regKey.SetValue("", strShowAs)
            Using regCommand As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("Command")
                regCommand.SetValue("", strCommand)
            End Using
            regKey.Close()
        End If
    End Sub

End Class
