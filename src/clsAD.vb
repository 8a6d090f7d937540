''' <summary>
''' Wraps System.DirectoryServices to locate and read Active Directory objects. ADDomainRoot is the
''' common entry point. It binds a root DirectoryEntry, and when no domain is given it first
''' discovers the default naming context. Every search method builds a DirectorySearcher on that
''' root, disposes the root afterwards and hands the caller the found DirectoryEntry or a DataTable.
''' User searches pass the account text through LdapFilterEscape before splicing it into an LDAP
''' filter. ADPropertyGet and ADPropertyList turn property values of varying CLR types into display
''' strings by switching on the type name.
''' </summary>
Public Class clsAD

    Private Shared Function Connect(ByVal strDomain As String) As Boolean

        Dim bResult As Boolean
        Dim dseRoot As System.DirectoryServices.DirectoryEntry
        Dim strFilter As String
        Dim strAttributes() As String
        Dim dssSearch As System.DirectoryServices.DirectorySearcher
        Dim srcResults As System.DirectoryServices.SearchResultCollection
        Dim srcResult As System.DirectoryServices.SearchResult

        ' Binds the default domain root with the current process credentials, since no domain or
        ' account is passed.
        dseRoot = ADDomainRoot

        strFilter = "(&(objectClass=user)(sAMAccountName=sampleuser))"
        strFilter = "(&(objectClass=user)(objectcategory=Person))"
        ' Only this last assignment reaches the searcher; it matches every person-category user
        ' object that has any account name.
        strFilter = "(&(objectClass=user)(objectcategory=Person)(sAMAccountName=*))"

        ' ReDim(3) gives four slots, indexes 0 to 3, naming the only attributes the search results
        ' will carry.
        ReDim strAttributes(3)
        strAttributes(0) = "objectClass"
        strAttributes(1) = "cn"
        strAttributes(2) = "objectCategory"
        strAttributes(3) = "sAMAccountName"
        dssSearch = New System.DirectoryServices.DirectorySearcher(dseRoot, strFilter, strAttributes)

        srcResults = dssSearch.FindAll()
        ' Each result is handed to SRPropertyList, which walks the attributes loaded above.
        For Each srcResult In srcResults
            SRPropertyList(srcResult)
        Next srcResult

        ' Both the result collection and the root hold unmanaged directory handles, so they are
        ' released here.
        srcResults.Dispose()
        dseRoot.Dispose()

        Return bResult

    End Function

    ''' <summary>
    ''' Walks every attribute of one search result and joins its values into a comma-separated
    ''' string followed by the type of the attribute's last value; for example, values "a" and "b"
    ''' give "a,b (System.String)".
    ''' </summary>
    Private Shared Sub SRPropertyList(ByVal dsSearchResult As System.DirectoryServices.SearchResult)

        Dim strType As String = ""
        Dim strValueType As String
        Dim enumProperties As System.Collections.IDictionaryEnumerator = dsSearchResult.Properties.GetEnumerator()
        Dim dict As DictionaryEntry
        Dim DictValues As IEnumerator
        Dim value As Object

        While enumProperties.MoveNext()
            dict = CType(enumProperties.Current, DictionaryEntry)

            strValueType = ""

            ' Each attribute value is itself a collection, because directory attributes can be
            ' multi-valued.
            DictValues = CType(dict.Value, IEnumerable).GetEnumerator

            While DictValues.MoveNext()
                value = DictValues.Current
                ' strType is overwritten for each value, so only the last value's type survives,
                ' and it carries over from the previous attribute if an attribute has no values.
                strType = value.GetType().ToString()

                ' Every value is prefixed with a comma, so the string starts with one, which the
                ' Trim below removes.
                strValueType = strValueType & ("," & value)
            End While

            strValueType = strValueType.Trim(",") & " (" & strType & ")"

        End While

    End Sub

    ''' <summary>
    ''' Runs a caller-supplied LDAP filter against the root that ADDomainRoot builds from the same
    ''' domain, credentials and context type. It returns the first match as a new DirectoryEntry, or
    ''' Nothing. strSearch is used unescaped, so it must already be a well-formed filter.
    ''' </summary>
    Public Shared Function ADEntryGet(ByVal strSearch As String, Optional ByVal strDomain As String = "", Optional ByVal strUsername As String = "", Optional ByVal strPassword As String = "", Optional ByVal adContext As System.DirectoryServices.ActiveDirectory.DirectoryContextType = System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain) As System.DirectoryServices.DirectoryEntry

        Dim deRoot As System.DirectoryServices.DirectoryEntry
        Dim dsSearcher As System.DirectoryServices.DirectorySearcher
        Dim srFound As System.DirectoryServices.SearchResult
        Dim objResult As System.DirectoryServices.DirectoryEntry

        deRoot = ADDomainRoot(strDomain, strUsername, strPassword, adContext)
        dsSearcher = New System.DirectoryServices.DirectorySearcher(deRoot, strSearch)

        srFound = dsSearcher.FindOne()

        ' FindOne yields Nothing rather than throwing when no object matches.
        If srFound Is Nothing Then
            objResult = Nothing
        Else
            objResult = srFound.GetDirectoryEntry
        End If

        ' Only the root is disposed; the returned entry is a separate object that the caller must
        ' dispose.
        deRoot.Dispose()
        Return objResult

    End Function

    ''' <summary>
    ''' Looks up one person-category user by account name under the default root and returns the
    ''' first match as a DirectoryEntry, or Nothing.
    ''' </summary>
    Public Shared Function ADUserGet(ByVal strAccount As String, Optional ByVal bExact As Boolean = False) As System.DirectoryServices.DirectoryEntry

        Dim deRoot As System.DirectoryServices.DirectoryEntry
        Dim strFilter As String
        Dim strAttributes() As String
        Dim dssSearch As System.DirectoryServices.DirectorySearcher
        Dim deResult As System.DirectoryServices.DirectoryEntry = Nothing
        Dim srcResult As System.DirectoryServices.SearchResult

        deRoot = ADDomainRoot

        If bExact Then
            ' Exact mode matches the escaped name literally; for example, "a*b" becomes "a\2ab",
            ' so the star is not a wildcard.
            strFilter = "(&(objectClass=user)(objectcategory=Person)(sAMAccountName=" & LdapFilterEscape(strAccount) & "))"
        Else
            ' Substring mode wraps the escaped name in wildcards. Escaping turns every "*" into
            ' \2a, so "**" can only arise from an empty name, and the Replace then leaves a single
            ' "*" that matches every account: "" gives sAMAccountName=*.
            strFilter = "(&(objectClass=user)(objectcategory=Person)(sAMAccountName=*" & LdapFilterEscape(strAccount) & "*))"
            strFilter = strFilter.Replace("**", "*")
        End If

        ReDim strAttributes(3)
        strAttributes(0) = "objectClass"
        strAttributes(1) = "cn"
        strAttributes(2) = "objectCategory"
        strAttributes(3) = "sAMAccountName"
        dssSearch = New System.DirectoryServices.DirectorySearcher(deRoot, strFilter, strAttributes)

        ' FindOne returns only the first hit, so in substring mode the directory's ordering
        ' decides which of several matching accounts comes back.
        srcResult = dssSearch.FindOne()

        If Not (srcResult Is Nothing) Then
            deResult = srcResult.GetDirectoryEntry
        End If

        deRoot.Dispose()
        Return deResult

    End Function

    '-------------------------------------------------
    ' Macro to set value in given property
    '-------------------------------------------------
    Public Shared Sub ADPropertySet(ByVal deEntry As System.DirectoryServices.DirectoryEntry, ByVal strProperty As String, ByVal strValue As String)

        ' A property with no values reports Value as Nothing, so the value is added. Otherwise,
        ' assigning Value replaces all existing values with this single string. Either way the
        ' change sits in the entry's property cache until the caller commits it with
        ' CommitChanges.
        If deEntry.Properties(strProperty).Value Is Nothing Then
            deEntry.Properties(strProperty).Add(strValue)
        Else
            deEntry.Properties(strProperty).Value = strValue
        End If

    End Sub
    '-------------------------------------------------
    ' Get value from given property
    '-------------------------------------------------
    Public Shared Function ADPropertyGet(ByVal deEntry As System.DirectoryServices.DirectoryEntry, ByVal strProperty As String, Optional ByVal strDelim As String = ";") As String

        ' Converts one property to display text by switching on the CLR type name of its Value,
        ' with the same branches as ADPropertyList.
        Dim strType As String
        Dim strValue As String = ""
        Dim strValue1 As String = ""
        Dim enumValues As System.Collections.IEnumerator

        If deEntry.Properties(strProperty).Value Is Nothing Then
            strType = "Nothing"
        Else
            strType = deEntry.Properties(strProperty).Value.GetType().ToString()
        End If

        Select Case strType
            Case "Nothing"
                strValue = ""

            Case "System.String"
                strValue = strValue & deEntry.Properties(strProperty).Value.ToString()

            ' Multi-valued properties come back as Object(), and each value is prefixed with the
            ' delimiter. For example, "a" and "b" with ";" give ";a;b", and TrimStart strips the
            ' leading delimiter to give "a;b". CChar keeps only the first character of a longer
            ' delimiter.
            Case "System.Object[]"
                enumValues = CType(deEntry.Properties(strProperty).Value, IEnumerable).GetEnumerator
                While enumValues.MoveNext()
                    strValue1 = enumValues.Current
                    strValue = strValue & strDelim & strValue1
                End While
                strValue = strValue.TrimStart(CChar(strDelim))

            Case "System.Int32", "System.DateTime", "System.Boolean"
                strValue = strValue & deEntry.Properties(strProperty).Value.ToString()

            ' COM-backed values are not converted and show only a placeholder.
            Case "System.__ComObject"
                strValue = strValue & "(ComObject)"

            ' Binary values show only their length; for example, a 16-byte value becomes "Bytes
            ' (16)".
            Case "System.Byte[]"
                Dim bytes As Array = CType(deEntry.Properties(strProperty).Value, Array)
                strValue = strValue & "Bytes (" & bytes.Length & ")"

            Case Else
                strValue = strValue & deEntry.Properties(strProperty).Value.ToString()

        End Select

        Return strValue

    End Function

    ''' <summary>
    ''' Lists an entry's properties as Property/Contents rows in a new DataTable; a Nothing entry
    ''' gives an empty table with just the two columns.
    ''' </summary>
    Public Shared Function ADPropertyList(ByVal prpHolder As System.DirectoryServices.DirectoryEntry) As DataTable

        Dim strProperty As String
        Dim strType As String
        Dim strValue As String = ""
        Dim strValue1 As String
        Dim bIncludeProperty As Boolean
        Dim colExclude As New Collection()
        Dim drNewRow As DataRow
        Dim dtFill As New DataTable
        Dim Ex As Exception

        dtFill.Columns.Add("Property")
        dtFill.Columns.Add("Contents")

        If Not prpHolder Is Nothing Then
            For Each strProperty In prpHolder.Properties.PropertyNames
                Try
                    strValue = ""
                    ' The flag is reset before the type lookup. A property whose read throws, for
                    ' example a Value of Nothing failing in GetType, is swallowed by the empty
                    ' Catch and left out of the table.
                    bIncludeProperty = False
                    strType = prpHolder.Properties(strProperty).Value.GetType().ToString()

                    Select Case strType
                        Case "System.String"
                            ' Only this branch sets the flag, so rows appear only for properties
                            ' whose Value is a single String.
                            bIncludeProperty = True
                            strValue = strValue & prpHolder.Properties(strProperty).Value.ToString()

                        Case "System.Object[]"
                            For Each strValue1 In CType(prpHolder.Properties(strProperty).Value, IEnumerable)
                                strValue = strValue & "," & strValue1
                            Next strValue1

                        Case "System.Int32", "System.DateTime", "System.Boolean"
                            strValue = strValue & prpHolder.Properties(strProperty).Value.ToString()

                        Case "System.__ComObject"
                            strValue = strValue & "(ComObject)"

                        Case "System.Byte[]"
                            Dim bytes As Array = CType(prpHolder.Properties(strProperty).Value, Array)
                            strValue = strValue & "Bytes (" & bytes.Length & ")"

                        Case Else
                            strValue = strValue & prpHolder.Properties(strProperty).Value.ToString()

                    End Select

                    ' Multi-valued text starts with a comma from the loop above, which this Trim
                    ' removes.
                    strValue = strValue.Trim(",")

                Catch Ex
                End Try

                If bIncludeProperty Then
                    drNewRow = dtFill.NewRow
                    drNewRow.Item(0) = strProperty
                    drNewRow.Item(1) = strValue
                    dtFill.Rows.Add(drNewRow)
                End If

            Next strProperty
        End If


        Return dtFill

    End Function

    ''' <summary>
    ''' Finds person-category users whose account name or common name matches the text. It returns
    ''' an Account/Description table holding the sAMAccountName and cn of every hit.
    ''' </summary>
    Public Shared Function ADUserFind(ByVal strUser As String, Optional ByVal bExact As Boolean = False) As DataTable

        Dim deRoot As System.DirectoryServices.DirectoryEntry
        Dim strFilter As String
        Dim strAttributes() As String
        Dim dssSearch As System.DirectoryServices.DirectorySearcher
        Dim srcResults As System.DirectoryServices.SearchResultCollection
        Dim srcResult As System.DirectoryServices.SearchResult
        Dim dtFill As New DataTable
        Dim drNewRow As DataRow
        Dim strAccount As String
        Dim strDescription As String

        deRoot = ADDomainRoot()

        ReDim strAttributes(3)
        strAttributes(0) = "objectClass"
        strAttributes(1) = "cn"
        strAttributes(2) = "objectCategory"
        strAttributes(3) = "sAMAccountName"

        Dim strUserValue As String = LdapFilterEscape(strUser)

        If bExact Then
            ' The OR clause lets one escaped value match either the account name or the common
            ' name; for example, "abc" matches an account "abc" or a cn of "abc".
            strFilter = "(&(objectClass=user)(objectcategory=Person)(|(sAMAccountName=" & strUserValue & ")(cn=" & strUserValue & ")))"
        Else
            ' As in ADUserGet, the Replace only changes the filter when the text is empty, turning
            ' both clauses into "=*" so that every person user is listed.
            strFilter = "(&(objectClass=user)(objectcategory=Person)(|(sAMAccountName=*" & strUserValue & "*)(cn=*" & strUserValue & "*)))"
            strFilter = strFilter.Replace("**", "*")
        End If

        dssSearch = New System.DirectoryServices.DirectorySearcher(deRoot, strFilter, strAttributes)

        dtFill.Columns.Add("Account")
        dtFill.Columns.Add("Description")

        srcResults = dssSearch.FindAll()

        For Each srcResult In srcResults

            ' Index 0 takes the first value of each attribute, so every result must carry both
            ' sAMAccountName and cn, otherwise the access throws.
            strAccount = srcResult.Properties.Item("sAMaccountName")(0).ToString
            strDescription = srcResult.Properties.Item("cn")(0).ToString

            drNewRow = dtFill.NewRow
            drNewRow.Item(0) = strAccount
            drNewRow.Item(1) = strDescription
            dtFill.Rows.Add(drNewRow)

        Next

        ' The results, searcher and root can all be disposed here because the table holds only
        ' copied strings.
        srcResults.Dispose()
        dssSearch.Dispose()
        deRoot.Dispose()

        Return dtFill

    End Function

    ''' <summary>
    ''' Escapes LDAP filter special characters as a backslash plus two hex digits so user text is
    ''' matched literally; for example, "a(b)" becomes "a\28b\29". Each character is handled once,
    ''' so backslashes introduced by an escape are never escaped again. Nothing gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function LdapFilterEscape(ByVal strValue As String) As String

        If strValue Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In strValue
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Builds and verifies the root DirectoryEntry that every search here starts from; the caller
    ''' owns the returned entry and must dispose it. When a username is given, the username and
    ''' password are applied to both the rootDSE lookup and the final bind.
    ''' </summary>
    Public Shared Function ADDomainRoot(Optional ByVal strDomain As String = "", Optional ByVal strUsername As String = "", Optional ByVal strPassword As String = "", Optional ByVal adContext As System.DirectoryServices.ActiveDirectory.DirectoryContextType = System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain) As System.DirectoryServices.DirectoryEntry

        Dim rootConnect As System.DirectoryServices.DirectoryEntry
        Dim rootDSE As System.DirectoryServices.DirectoryEntry
        Dim strConnect As String
        Dim iValue As Integer
        Dim strError As String

        ' An empty domain is replaced by the rootDSE's defaultNamingContext, the distinguished
        ' name of the default domain, for example DC=a,DC=b.
        If strDomain = "" Or strDomain Is Nothing Then

            If strUsername = "" Then
                rootDSE = New System.DirectoryServices.DirectoryEntry("LDAP://rootDSE")
            Else
                rootDSE = New System.DirectoryServices.DirectoryEntry("LDAP://rootDSE", strUsername, strPassword)
            End If

            strDomain = rootDSE.Properties("defaultNamingContext").Value
            rootDSE.Dispose()

        End If

        ' strConnect first holds the enum name so that the Case Else message can name the
        ' unsupported context type.
        strConnect = adContext.ToString()

        Select Case adContext
            Case System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain
                strConnect = "LDAP://" & strDomain
            Case System.DirectoryServices.ActiveDirectory.DirectoryContextType.ConfigurationSet
                strConnect = "LDAP://CN=Configuration," & strDomain
            Case Else
                Throw New ApplicationException("ADDomainRoot Can't handle " & strConnect)
        End Select

        If strUsername = "" Then
            rootConnect = New System.DirectoryServices.DirectoryEntry(strConnect)
        Else
            rootConnect = New System.DirectoryServices.DirectoryEntry(strConnect, strUsername, strPassword)
        End If

        Try
            ' DirectoryEntry binds lazily, so reading the property names forces the actual bind.
            ' Bad paths or credentials therefore surface here instead of in the caller's first
            ' search.
            iValue = rootConnect.Properties.PropertyNames.Count
        Catch Ex1 As Exception
            strError = "Couldn't connect Directory Services using " & strConnect & _
                        Environment.NewLine & Ex1.ToString
            ' The unusable entry is disposed before a new exception carrying the connect string
            ' and the original error text is thrown.
            rootConnect.Dispose()
            Throw New Exception(Environment.NewLine & strError)
        End Try

        ADDomainRoot = rootConnect

    End Function

End Class
