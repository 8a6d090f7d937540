Imports Microsoft.Win32

' Sizes as text, the folder menu and the database helpers.
Public Class MiscTests

    <Fact>
    Public Sub SizesAsText()
        ' Below 1024 the result is a whole number of bytes. Above that it keeps three significant
        ' digits: 1536 is "1.50 KB", 10 MB is "10.0 MB" and 200 GB is "200 GB".
        Assert.Equal("500 bytes", clsFileSize.FormatBytes(500))
        Assert.Equal("1.50 KB", clsFileSize.FormatBytes(1536))
        Assert.Equal("10.0 MB", clsFileSize.FormatBytes(10 * 1024 ^ 2))
        Assert.Equal("200 GB", clsFileSize.FormatBytes(200 * 1024 ^ 3))
        Assert.Equal("2.00 YB", clsFileSize.FormatBytes(2 * 1024 ^ 8))
        Assert.Equal(1536, clsFileSize.FormatBytesToNumber("1.5 KB"))
        Assert.Equal(2 * 1024 ^ 4, clsFileSize.FormatBytesToNumber("2 TB"))
        Assert.Equal(3, clsFileSize.FormatBytesToNumber("3 bytes"))
        Assert.Equal(7, clsFileSize.FormatBytesToNumber("7"))
        ' Parsing is the reverse: "1.5 KB" gives 1.5*1024 = 1536. A bare number counts as bytes,
        ' and text with no number gives -1.
        Assert.Equal(-1, clsFileSize.FormatBytesToNumber("lots"))
    End Sub

    <Fact>
    Public Sub ExploreFromHereFolderMenu()
        ' Starts with no menu entry, whatever an earlier run left behind.
        If clsContextMenu.CheckFolderShell() Then clsContextMenu.RemoveFolderShell()
        Assert.False(clsContextMenu.CheckFolderShell())
        clsContextMenu.AddFolderShell()
        Try
            Assert.True(clsContextMenu.CheckFolderShell())
            Using regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Folder\shell\Explore From Here...")
                ' The default caption has an & before the x to mark the access key, and the
                ' Command subkey holds strDefaultCommand.
                Assert.Equal("E&xplore From Here...", regKey.GetValue(""))
                Assert.Equal(clsContextMenu.strDefaultCommand, regKey.OpenSubKey("Command").GetValue(""))
            End Using
        Finally
            ' Removed in Finally so a failed assertion doesn't leave the entry in
            ' HKEY_CLASSES_ROOT.
            clsContextMenu.RemoveFolderShell()
        End Try
        Assert.False(clsContextMenu.CheckFolderShell())
        clsContextMenu.AddFolderShell("&Open Here", "open %1")
        ' The check succeeds with "Op&en Here" although the entry was added as "&Open Here", so
        ' the & plays no part in the lookup.
        Assert.True(clsContextMenu.CheckFolderShell("Op&en Here"))
        clsContextMenu.RemoveFolderShell("&Open Here")
        Assert.False(clsContextMenu.CheckFolderShell("&Open Here"))
        ' Removing an entry that is already gone throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() clsContextMenu.RemoveFolderShell("&Open Here"))
    End Sub

    <Fact>
    Public Sub DatabaseHelpers()
        ' The parts are joined in a fixed order, each one ending with a semicolon.
        Assert.Equal("Server=srv;Database=sales;User ID=me;Password=pw;Trusted_Connection=True;", clsDB.SQLConnectionString("srv", "sales", "me", "pw", True))
        Assert.Null(clsDB.ExcelImport("/no/such/book.xls"))
        ' Declining to overwrite an existing book ends the export before any connection.
        Dim strBook As String = Path.GetTempFileName
        Dim strAsked As String = ""
        ' Answers No to the overwrite prompt. The dialog's caption must be "Overwrite?" and the
        ' book must still exist afterwards.
        WhileShown(Of Boolean)(Sub(frm)
                                   strAsked = frm.Text
                                   Click(frm, "No")
                               End Sub, Function()
                                            clsDB.ExcelExport(strBook, New DataTable("Sheet1"))
                                            Return True
                                        End Function)
        Assert.Equal("Overwrite?", strAsked)
        Assert.True(File.Exists(strBook))
        File.Delete(strBook)
    End Sub

End Class
