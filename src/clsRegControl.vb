Imports Microsoft.Win32

''' <summary>
''' String settings in the registry. strKey is a key path led by its hive's name; the hive that
''' the ForceMainKey argument names is used in place of that one.
''' </summary>
Public Class clsRegControl

    Public Enum ForceMainKey
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
    End Enum

    Public strKey As String = "HKEY_CURRENT_USER\Software\" & Application.ProductName

    ''' <summary>
    ''' Returns the stored value, or strDefault where the key or the value is missing.
    ''' </summary>
    Public Function SettingLoad(ByVal strName As String, ByVal strDefault As String, ByVal MainKey As ForceMainKey) As String
        Dim regKey As RegistryKey = Hive(MainKey).OpenSubKey(SubKeyPath())
        If regKey Is Nothing Then Return strDefault
        SettingLoad = CStr(regKey.GetValue(strName, strDefault))
        regKey.Close()
    End Function

    ''' <summary>
    ''' Stores the value, creating the key where it is missing.
    ''' </summary>
    Public Sub SettingSave(ByVal strName As String, ByVal strValue As String, ByVal MainKey As ForceMainKey)
        Dim regKey As RegistryKey = Hive(MainKey).CreateSubKey(SubKeyPath())
        regKey.SetValue(strName, strValue)
        regKey.Close()
    End Sub

    Private Shared Function Hive(ByVal MainKey As ForceMainKey) As RegistryKey
        If MainKey = ForceMainKey.HKEY_LOCAL_MACHINE Then Return Registry.LocalMachine
        Return Registry.CurrentUser
    End Function

    ' The path below the hive: strKey less its leading hive name.
    Private Function SubKeyPath() As String
        Return clsStringUtils.SplitAtString(strKey, "\", False)
    End Function

End Class
