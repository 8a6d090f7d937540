Imports System.DirectoryServices

' Runs against the directory stand-in that stubs/setup.sh starts (stubs/ad).
Public Class ADTests

    ''' <summary>
    ''' The bind user for the write test. The read tests pass no credentials.
    ''' </summary>
    Private Const ADMIN As String = "cn=admin,dc=ralvovex,dc=test"

    ''' <summary>
    ''' Turns a table into sorted "first=second" column pairs joined by commas, so assertions don't
    ''' depend on the order the directory returns. An empty table gives "".
    ''' </summary>
    Private Shared Function Accounts(ByVal dt As DataTable) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r(1)).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub DirectoryRoot()
        Using deRoot As DirectoryEntry = clsAD.ADDomainRoot()
            Assert.Equal("LDAP://dc=ralvovex,dc=test", deRoot.Path)
        End Using
        ' A base that can't be reached throws, and the message names the LDAP path it tried.
        Dim ex = Assert.Throws(Of Exception)(Function() clsAD.ADDomainRoot("dc=nowhere,dc=test"))
        Assert.Contains("Couldn't connect Directory Services using LDAP://dc=nowhere,dc=test", ex.Message)
    End Sub

    <Fact>
    Public Sub FindUsers()
        ' Without the exact flag, "smith" is a partial match and finds both accounts. With True,
        ' only a whole account name or full name matches, so "smith" then finds nothing.
        Assert.Equal("asmith=Alice Smith,csmithers=Carol Smithers", Accounts(clsAD.ADUserFind("smith")))
        Assert.Equal("asmith=Alice Smith", Accounts(clsAD.ADUserFind("asmith", True)))
        Assert.Equal("bjones=Bob Jones", Accounts(clsAD.ADUserFind("Bob Jones", True)))
        Assert.Equal("", Accounts(clsAD.ADUserFind("smith", True)))
        ' An empty search text lists every user, while "*" returns an empty table.
        Assert.Equal("asmith=Alice Smith,bjones=Bob Jones,csmithers=Carol Smithers", Accounts(clsAD.ADUserFind("")))
        Assert.Equal("", Accounts(clsAD.ADUserFind("*")))
        ' ADUserGet returns one entry: "jon" reaches bjones by partial match. An exact lookup with
        ' no hit gives Nothing.
        Assert.Equal("bjones", clsAD.ADPropertyGet(clsAD.ADUserGet("jon"), "sAMAccountName"))
        Assert.Equal("Carol Smithers", clsAD.ADPropertyGet(clsAD.ADUserGet("csmithers", True), "cn"))
        Assert.Null(clsAD.ADUserGet("smith", True))
    End Sub

    <Fact>
    Public Sub ReadProperties()
        Dim deAlice As DirectoryEntry = clsAD.ADEntryGet("(mail=alice@ralvovex.test)")
        Assert.Equal("Alice Smith", clsAD.ADPropertyGet(deAlice, "cn"))
        ' A multi-valued attribute comes back joined by the given separator, and a missing
        ' attribute reads as an empty string.
        Assert.Equal("555-0101|555-0102", clsAD.ADPropertyGet(deAlice, "telephoneNumber", "|"))
        Assert.Equal("", clsAD.ADPropertyGet(deAlice, "description"))
        Assert.Null(clsAD.ADEntryGet("(mail=nobody@ralvovex.test)"))
        Assert.Equal("Alice Smith", clsAD.ADPropertyGet(clsAD.ADEntryGet("(mail=alice@ralvovex.test)", "dc=ralvovex,dc=test"), "cn"))
        Assert.Throws(Of Exception)(Function() clsAD.ADEntryGet("(mail=alice@ralvovex.test)", "dc=nowhere,dc=test"))
        Dim dt As DataTable = clsAD.ADPropertyList(deAlice)
        ' ADPropertyList gives one row per attribute name and value, compared here without regard
        ' to case. Nothing gives an empty table, not an error.
        Assert.Equal("cn=Alice Smith,mail=alice@ralvovex.test,objectCategory=Person,objectClass=user,sAMAccountName=asmith,sn=Smith", Accounts(dt), ignoreCase:=True)
        Assert.Equal(0, clsAD.ADPropertyList(Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub WriteProperties()
        For Each strValue As String In {"Sales", "Support"}
            ' Each pass fetches the entry again with the admin credentials. The change is only
            ' stored once CommitChanges runs, and the read after it uses a fresh entry to show the
            ' directory kept it.
            Dim deBob As DirectoryEntry = clsAD.ADEntryGet("(sAMAccountName=bjones)", "", ADMIN, "secret")
            clsAD.ADPropertySet(deBob, "description", strValue)
            deBob.CommitChanges()
            Assert.Equal(strValue, clsAD.ADPropertyGet(clsAD.ADEntryGet("(sAMAccountName=bjones)"), "description"))
        Next
    End Sub

End Class
