' Jobs of clsUtils that reach the host: disk space through kernel32 and the Explorer.
Public Class HostTests

    <Fact>
    Public Sub DiskSpaceOfAPath()
        ' The total for "/" must equal what DriveInfo reports for the same volume.
        Dim drive As New DriveInfo("/")
        Assert.Equal(drive.TotalSize, clsUtils.GetSpaceTotal("/"))
        Dim lngFree As Long = clsUtils.GetSpaceFree(Path.GetTempPath)
        Assert.InRange(lngFree, 1, clsUtils.GetSpaceTotal(Path.GetTempPath))
        ' A path that doesn't exist throws a plain Exception whose message ends with the path
        ' after "drive :".
        Dim ex = Assert.Throws(Of Exception)(Function() clsUtils.GetSpaceFree("/no/such/path"))
        Assert.Equal("Invalid or unreadable drive :/no/such/path", ex.Message)
        Assert.Throws(Of Exception)(Function() clsUtils.GetSpaceTotal("/no/such/path"))
    End Sub

    <Fact>
    Public Sub ExploreShowsTheFolderGiven()
        Dim strDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "ralvovex-explore")).FullName
        File.WriteAllText(Path.Combine(strDir, "a.txt"), "")
        Assert.Equal(0, ExitCodeOf(clsUtils.Explore(strDir)))
        ' A missing folder or file must make the launched process exit with a non-zero code.
        Assert.NotEqual(0, ExitCodeOf(clsUtils.Explore(strDir & "-missing")))
        Assert.Equal(0, ExitCodeOf(clsUtils.ExploreAndSelect(Path.Combine(strDir, "a.txt"))))
        Assert.NotEqual(0, ExitCodeOf(clsUtils.ExploreAndSelect(Path.Combine(strDir, "b.txt"))))
        Directory.Delete(strDir, True)
    End Sub

    ''' <summary>
    ''' Waits for the launched process, so its exit code shows whether the folder or file could be
    ''' opened.
    ''' </summary>
    Private Shared Function ExitCodeOf(ByVal proc As Process) As Integer
        proc.WaitForExit()
        Return proc.ExitCode
    End Function

End Class
