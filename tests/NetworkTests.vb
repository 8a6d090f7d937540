Imports System.Security.Principal

Public Class NetworkTests

    <Fact>
    Public Sub ImpersonationOfALocalAccount()
        Dim strCaller As String = WindowsIdentity.GetCurrent().Name
        ' Switches to a local account with an empty password and domain. ImpersonateOff must then
        ' restore the caller's identity.
        Assert.True(clsNetwork.ImpersonateOn("nobody", "", ""))
        Dim strImpersonated As String = WindowsIdentity.GetCurrent().Name
        clsNetwork.ImpersonateOff()
        Assert.Equal("nobody", strImpersonated)
        Assert.Equal(strCaller, WindowsIdentity.GetCurrent().Name)
        ' An unknown account returns False instead of throwing.
        Assert.False(clsNetwork.ImpersonateOn("no-such-account", "", ""))
    End Sub

    <Fact>
    Public Sub SharesOfAServer()
        Assert.Equal({
            "Share Name: Public Type: disk drive Remark: Files for everyone",
            "Share Name: LaserJet Type: print queue Remark: Second floor printer",
            "Share Name: COM1 Type: communication device Remark: Modem",
            "Share Name: IPC$ Type: ipc Remark: Remote IPC",
            "Share Name: C$ Type: administrative Remark: Default share",
            "Share Name: PIPE Type: ipc Remark: Named pipes"}, clsNetwork.sGet_Shares("srv1"))
        ' Each share becomes one line with its name, its type in words and its remark. A leading
        ' \\ on the server name changes nothing, and an unknown server gives an empty list.
        Assert.Equal(clsNetwork.sGet_Shares("srv1"), clsNetwork.sGet_Shares("\\srv1"))
        Assert.Empty(clsNetwork.sGet_Shares("srv9"))
    End Sub

End Class
