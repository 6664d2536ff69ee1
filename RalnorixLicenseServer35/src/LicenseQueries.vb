' Builds SQL text and ADO.NET commands for the license tables (Application, InstallationCodes,
' UniqueInstalls, SystemIdentifiers, CustomData, ServerLicenseCertificates), and runs the inserts
' and updates that record installs. String-built queries first check each argument against one of
' the shared Regex fields and throw MachineLicenseException (InvalidParameter or InvalidGUID) on a
' mismatch, before any SQL is assembled. The Create...Command methods and the update methods
' instead bind values as parameters through DatabaseHelper. FindDemoMatch and ResolveInstallMatch
' read result rows carrying UniqueInstallGUID, Name and Value, group them per install, and hand
' each group to SystemMatch for comparison.
Imports System.Text.RegularExpressions
Imports Ralnorix.Dls

''' <summary>
''' Every member is Shared. Most pattern matches run inside a SyncLock on the pattern object, so
''' concurrent callers that use the same pattern take turns.
''' </summary>
Friend Class LicenseQueries
    ''' <summary>
    ''' Accepts only the bare 8-4-4-4-12 hexadecimal GUID form, in either letter case. Braces,
    ''' spaces and an empty string are rejected.
    ''' </summary>
    Friend Shared GuidPattern As New Regex("^(?i:[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12})$")
    ''' <summary>
    ''' One or more letters, digits or underscores. Because of the + quantifier, an empty
    ''' application name fails this check.
    ''' </summary>
    Friend Shared WordPattern As New Regex("^\w+$")

    ' These tests are not exhaustive, but they should eliminate many
    ' possible SQL injection attacks by rejecting most of the possibilites.
    Friend Shared Base64Pattern As New Regex("^(\w|[/=\+])+$")
    ''' <summary>
    ''' Word characters plus hyphen and braces, so a braced GUID such as {xxxxxxxx-...} also passes.
    ''' Quotes and spaces do not.
    ''' </summary>
    Friend Shared ExtendedIdPattern As New Regex("^(\w|[-{}])+$") 'GUID
    ''' <summary>
    ''' Any non-empty text that avoids / \ ' " &amp; * $ ! # ~. Spaces and most other punctuation
    ''' are allowed.
    ''' </summary>
    Friend Shared UserDefinedPattern As New Regex("^[^\/\\'""&\*\$!#~]+$") 'No dangerous char
    ''' <summary>
    ''' Up to five word characters followed by at most one asterisk. It also matches "" and "*", so
    ''' callers test for an empty filter separately.
    ''' </summary>
    Friend Shared CodeStartPattern As New Regex("^\w{0,5}\*?$") 'start of Codes


    ''' <summary>
    ''' Returns text meant to sit between single quotes in a SQL literal. s must not be Nothing,
    ''' because the first Replace call would throw.
    ''' </summary>
    Friend Shared Function EscapeSqlString(ByVal s As String) As String
        Dim ch As Char
        Dim acceptable As Boolean

        Dim sNew As String
        ' NUL characters are turned into spaces before anything else runs, so no later step ever
        ' sees a zero character.
        sNew = s.Replace(ChrW(0), " "c)

        sNew = sNew.Replace("\", "\\")
        ' The quote is doubled after the backslash step. The quotes added by the line-break
        ' replacements below are therefore not doubled and close and reopen the literal as
        ' intended.
        sNew = sNew.Replace("'", "''")

        ' Now handle the most common line breaks.
        sNew = sNew.Replace(Chr(10) + Chr(13), "' + CHAR(10) + CHAR(13) + '")
        sNew = sNew.Replace(Chr(13) + Chr(10), "' + CHAR(13) + CHAR(10) + '")
        sNew = sNew.Replace(Chr(10), "' + CHAR(10) + '")
        sNew = sNew.Replace(Chr(13), "' + CHAR(13) + '")

        ' The loop scans sNew but edits SafeSoFar. Each unacceptable character is replaced
        ' everywhere in one call, so a repeated character is simply replaced again with no effect.
        Dim SafeSoFar As String = sNew

        ' Now take away any remaining difficult characters, such as control characters.
        For Each ch In sNew.ToCharArray()
            acceptable = False

            If Char.IsLetterOrDigit(ch) OrElse _
            Char.IsPunctuation(ch) OrElse _
            Char.IsSymbol(ch) Then

                acceptable = True
            End If

            ' Only space-separator characters count as whitespace here. A tab (a control
            ' character) is not in this category, so "a<tab>b" comes out as "a b".
            If Char.GetUnicodeCategory(ch) = Globalization.UnicodeCategory.SpaceSeparator Then
                acceptable = True
            End If

            ' More likely control characters in the remaining string
            If Not acceptable Then
                ' A lone surrogate half has its own Unicode category, so a character outside the
                ' Basic Multilingual Plane becomes two spaces.
                SafeSoFar = SafeSoFar.Replace(ch, " "c)
            End If

        Next ch
        EscapeSqlString = SafeSoFar

    End Function

    ''' <summary>
    ''' ApplicationName must be a non-empty word. The result selects every column of the matching
    ''' Application row.
    ''' </summary>
    Friend Shared Function GetApplicationQuery(ByVal ApplicationName As String) As String

        SyncLock WordPattern
            If Not WordPattern.IsMatch(ApplicationName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "Application[ApplicationName]")
            End If

            Return "SELECT * from Application WHERE (ApplicationName = '" & ApplicationName & "')"
        End SyncLock

    End Function

    'This query retrieves all public application information
    'Note: Unsupported datatypes like images are not returned
    Friend Shared Function GetApplicationListQuery() As String
        ' The columns are listed explicitly instead of using *, which keeps the image-type columns
        ' mentioned above out of the result.
        Return "SELECT Application.ApplicationName, Application.ApplicationDescription, " & _
              "Application.WarningCount, Application.BlockCount, Application.DemoExpirationDays, " & _
              "Application.ApplicationPassword, Application.SignatureKey, Application.SubscriptionExpirationDays, Application.DefaultCompareAlgorithm FROM Application"

    End Function

    Friend Shared Function GetApplicationSummaryQuery() As String

        ' Narrower than the list query: it returns only the name, description and
        ' subscription-expiration days of each application.
        Return "SELECT Application.ApplicationName, Application.ApplicationDescription, " & _
               "Application.SubscriptionExpirationDays  FROM Application"

    End Function

    'Retrieve information on installation codes. Only one type of search is permitted.
    Friend Shared Function BuildInstallationCodesQuery(ByVal CodeGUID As String, ByVal PrimaryKey As Integer, ByVal UserDefined As String) As String

        'Must be used carefully to avoid SQL injection attacks
        SyncLock ExtendedIdPattern
            ' An empty CodeGUID skips validation because it means "not searching by GUID". The
            ' same holds for UserDefined below.
            If CodeGUID <> "" AndAlso Not ExtendedIdPattern.IsMatch(CodeGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock

        ' UserDefined is validated even when CodeGUID or PrimaryKey will decide the WHERE clause,
        ' so invalid text fails regardless of which branch is used.
        SyncLock UserDefinedPattern
            If UserDefined <> "" AndAlso Not UserDefinedPattern.IsMatch(UserDefined) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[UserDefined]")
            End If
        End SyncLock

        Dim q As String

        q = "SELECT InstallationCodes.* FROM InstallationCodes"

        ' The first criterion present wins: CodeGUID, then PrimaryKey greater than zero, then
        ' UserDefined. For example, CodeGUID "" and PrimaryKey 7 give WHERE (ID = 7). With none
        ' set, every code is returned.
        If CodeGUID <> "" Then
            ' The GUID is lower-cased before comparison; the other GUID queries in this class
            ' compare it as given.
            q = q + " WHERE (CodeGUID = '" + CodeGUID.ToLower + "')"
        ElseIf PrimaryKey > 0 Then
            q = q + " WHERE (ID = " + PrimaryKey.ToString + ")"
        ElseIf UserDefined <> "" Then
            q = q + " WHERE (UserDefined = '" & UserDefined & "')"
        End If

        Return q
    End Function

    ''' <summary>
    ''' Get a query list of all matching installation codes. Note that other routines
    ''' are used to handle the UniqueInstalls table matching.
    ''' </summary>
    Friend Shared Function BuildInstallationCodeFilterQuery(ByVal ApplicationName As String, ByVal UserDefined As String, ByVal CodeFilter As String) As String

        Dim sql As New System.Text.StringBuilder


        'Parameter checking. Check against injection attack.
        SyncLock WordPattern
            ' ApplicationName is mandatory here, unlike UserDefined and CodeFilter, which are
            ' optional narrowing terms.
            If ApplicationName = "" OrElse Not WordPattern.IsMatch(ApplicationName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[ApplicationName]")
            End If
        End SyncLock

        SyncLock UserDefinedPattern
            If UserDefined <> "" AndAlso Not UserDefinedPattern.IsMatch(UserDefined) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[UserDefined]")
            End If
        End SyncLock

        SyncLock CodeStartPattern
            If CodeFilter <> "" AndAlso Not CodeStartPattern.IsMatch(CodeFilter) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[] filtered")
            End If
        End SyncLock

        sql.Append("SELECT InstallationCodes.* FROM InstallationCodes")

        'Add the application name
        sql.Append(" WHERE ((ApplicationName = '" + ApplicationName + "')")

        'Add the UserDefined
        If (UserDefined <> "") Then
            ' This is an exact match on UserDefined; CreateInstallationCodeCommand applies it as a
            ' LIKE pattern instead.
            sql.Append(" AND (UserDefined = '" + UserDefined + "')")
        End If

        If (CodeFilter <> "") Then
            ' A prefix without a wildcard is turned into a prefix search. For example, "ab"
            ' becomes "ab*", then "AB%", giving CodeStart Like 'AB%'.
            If CodeFilter.EndsWith("*") = False Then
                CodeFilter = CodeFilter + "*"
            End If
            ' Upper-casing makes the filter case-insensitive only if the stored CodeStart values
            ' are upper case.
            CodeFilter = UCase(CodeFilter.Replace("*"c, "%"c)).Replace("'", "''")
            sql.Append(" AND (CodeStart Like '" + CodeFilter + "')")
        End If

        sql.Append(")")
        Return sql.ToString

    End Function

    ''' <summary>
    ''' This is the parameterised counterpart of the filter query. UniqueInstalls selects the
    ''' install state: 0 adds no join, 1 keeps codes with no install rows, and 2 keeps codes with at
    ''' least one. Any other positive value joins without filtering.
    ''' </summary>
    Friend Shared Function CreateInstallationCodeCommand(ByVal DataService As DatabaseHelper, ByVal ApplicationName As String, ByVal UserDefined As String, ByVal CodeFilter As String, ByVal UniqueInstalls As Integer) As IDbCommand
        Dim sql As New System.Text.StringBuilder
        Dim p As IDataParameter
        Dim res As IDbCommand

        res = DataService.CreateCommand

        ' DISTINCT collapses the repeated code rows that the LEFT JOIN produces when one code has
        ' several installs.
        sql.Append("SELECT DISTINCT InstallationCodes.* FROM InstallationCodes")

        If UniqueInstalls > 0 Then
            sql.Append(" LEFT JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID ")
        End If

        sql.Append(" WHERE ((InstallationCodes.ApplicationName = @ApplicationName)")

        p = DataService.CreateParameter("ApplicationName", DbType.String, ApplicationName)
        res.Parameters.Add(p)

        If UserDefined <> "" Then
            ' Asterisks become SQL % wildcards. Unlike the string-built filter, nothing is
            ' upper-cased and no trailing wildcard is added, so "AB" matches only exactly "AB".
            UserDefined = UserDefined.Replace("*"c, "%"c)
            sql.Append(" AND (InstallationCodes.UserDefined Like @UserDefinedFilter)")
            p = DataService.CreateParameter("UserDefinedFilter", DbType.String, UserDefined)
            res.Parameters.Add(p)
        End If

        If CodeFilter <> "" Then
            CodeFilter = CodeFilter.Replace("*"c, "%"c)
            sql.Append(" AND (InstallationCodes.CodeStart Like @CodeStartFilter)")
            p = DataService.CreateParameter("CodeStartFilter", DbType.String, CodeFilter)
            res.Parameters.Add(p)
        End If

        If UniqueInstalls = 1 Then
            ' With a LEFT JOIN, a null UniqueInstallGUID means the code has no matching install
            ' row.
            sql.Append(" AND (UniqueInstalls.UniqueInstallGUID Is Null)")
        End If
        If UniqueInstalls = 2 Then
            sql.Append(" AND (UniqueInstalls.UniqueInstallGUID Is Not Null)")
        End If
        sql.Append(")")
        ' PrepareCommandText receives the final parameter collection, so it must run after every
        ' parameter has been added.
        res.CommandText = DataService.PrepareCommandText(sql.ToString, res.Parameters)
        Return res
    End Function

    'Retrieve data to determine warnings or blocks
    'Note this retrieves CustomData values as well. Custom data values
    'are returned on many of these queries to avoid the need to requery.
    Friend Shared Function GetInstallationCodeDetailQuery(ByVal CodeGUID As String) As String

        ' A strict GUID is required here, and a mismatch is reported as InvalidGUID rather than
        ' InvalidParameter.
        SyncLock GuidPattern
            If Not GuidPattern.IsMatch(CodeGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock

        Dim q As String
        ' Because of the INNER JOIN, a code with no install rows returns no rows at all. The LEFT
        ' JOIN to CustomData gives one row per custom value, or one row with null custom columns.
        q = "SELECT InstallationCodes.WarningCount, InstallationCodes.BlockCount, InstallationCodes.UserDefined, " & _
        "InstallationCodes.SubscriptionExpirationDate, InstallationCodes.UpdatesDate, InstallationCodes.DisableKey," & _
        " UniqueInstalls.*, CustomData.CustomName, CustomData.CustomValue " & _
        "FROM InstallationCodes INNER JOIN (UniqueInstalls LEFT JOIN CustomData ON UniqueInstalls.UniqueInstallGUID = CustomData.UniqueInstallGUID) " & _
        "ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID WHERE (((InstallationCodes.CodeGUID)='" + CodeGUID + "'))"

        Return q
    End Function

    'Retrieve demo expiration information. Custom data is not relevant to demo installations.
    Friend Shared Function GetUniqueInstallQuery(ByVal UniqueInstallGUID As String) As String
        SyncLock GuidPattern
            If Not GuidPattern.IsMatch(UniqueInstallGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "UniqueInstalls[UniqueInstallGUID]")
            End If
        End SyncLock

        Dim q As String
        ' The RIGHT JOIN keeps the install row even when its CodeGUID matches no code. In that
        ' case UpdatesDate comes back null.
        q = "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.DemoExpiration, UniqueInstalls.InstallationDate, " & _
        "UniqueInstalls.CodeGUID, UniqueInstalls.ApplicationName, InstallationCodes.UpdatesDate " & _
       "FROM InstallationCodes RIGHT JOIN UniqueInstalls ON InstallationCodes.CodeGUID=UniqueInstalls.CodeGUID " & _
       "WHERE (((UniqueInstalls.UniqueInstallGUID)='" & UniqueInstallGUID & "'))"

        Return q
    End Function

    Friend Shared Function BuildInstallationCodesByGuidsQuery(ByVal CodeGUIDs As String()) As String
        Dim s As String

        ' Every GUID is checked before any SQL is built, so one bad entry rejects the whole array.
        SyncLock GuidPattern
            For Each s In CodeGUIDs
                If Not GuidPattern.IsMatch(s) Then 'Watch for SQL injection attempt
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "InstallationCodes[CodeGUID]")
                End If
            Next s
        End SyncLock

        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT InstallationCodes.CodeGUID, InstallationCodes.WarningCount, InstallationCodes.BlockCount, InstallationCodes.UserDefined, ")
        sb.Append("InstallationCodes.SubscriptionExpirationDate, InstallationCodes.UpdatesDate, InstallationCodes.DisableKey, ")
        sb.Append("UniqueInstalls.UniqueInstallGUID, UniqueInstalls.DemoExpiration, UniqueInstalls.InstallationDate, ")
        sb.Append("CustomData.CustomName, CustomData.CustomValue ")
        ' The LEFT JOIN keeps codes that have no installs; they appear once with null install and
        ' custom columns.
        sb.Append("FROM InstallationCodes LEFT JOIN (UniqueInstalls LEFT JOIN CustomData ON UniqueInstalls.UniqueInstallGUID = CustomData.UniqueInstallGUID) ")
        sb.Append("ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID WHERE (")

        Dim i As Integer
        ' Adds one equality term per GUID, joined by OR. For example, two GUIDs give (...='g1') OR
        ' (...='g2') inside the WHERE parentheses.
        For i = 0 To UBound(CodeGUIDs)
            sb.Append("((InstallationCodes.CodeGUID)='" + CodeGUIDs(i) + "')")
            If i < UBound(CodeGUIDs) Then
                sb.Append(" OR ")
            End If
        Next i
        sb.Append(")")

        Return sb.ToString

    End Function

    ' SERVER LICENSE CERTIFICATES
    Friend Shared Function CreateServerCertificateCommand(ByVal DataService As DatabaseHelper, ByVal CertificateName As String) As IDbCommand
        Dim sql As New System.Text.StringBuilder
        Dim p As IDataParameter

        Dim res As IDbCommand

        res = DataService.CreateCommand

        ' The certificate name is bound as a parameter, so no pattern check is needed here.
        sql.Append("SELECT * FROM ServerLicenseCertificates WHERE (CertificateName = @certname)")
        p = DataService.CreateParameter("certname", DbType.String, CertificateName)
        res.Parameters.Add(p)

        res.CommandText = DataService.PrepareCommandText(sql.ToString, res.Parameters)
        Return res

    End Function

    ' Matches the key against the applicationName
    Friend Shared Function BuildValueSearchQuery(ByVal ApplicationName As String, ByVal Identifiers() As SystemIdentifierInfo) As String
        Dim sql As New System.Text.StringBuilder
        Dim b As Boolean = False
        Dim si As SystemIdentifierInfo

        SyncLock WordPattern
            If Not WordPattern.IsMatch(ApplicationName) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallatioNCodes[ApplicationName]")
            End If
        End SyncLock

        'Check for SQL injection attempts
        For Each si In Identifiers
            ' Only Value is checked, because only values are placed in the SQL. Names are used for
            ' comparison in memory.
            If Not Base64Pattern.IsMatch(si.Value) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "SystemIdentifiers[Value]")
            End If
        Next si

        ' This call sits outside the Try, so its own exceptions propagate unwrapped. Only failures
        ' during pruning are converted to InvalidQueryTerm.
        Dim queryModifiers As ArrayList = SystemMatch.GetExcludeDemoIdentifiers(ApplicationName)
        Try
            If Not queryModifiers Is Nothing Then
                ServiceSupport.ReportError("Found query modifiers", TraceLevel.Verbose)

                Dim i As Integer = 0
                'Remove modifiers that don't really exist.
                Do
                    Dim found As Boolean = False

                    For Each si In Identifiers
                        If si.Name = queryModifiers.Item(i).ToString Then
                            ServiceSupport.ReportError("Query modifier removing: " & si.Name, TraceLevel.Verbose)
                            found = True
                            Exit For
                        End If
                    Next si

                    If found Then
                        i = i + 1
                    Else
                        queryModifiers.RemoveAt(i)
                    End If

                Loop While (i < queryModifiers.Count)
            End If
        Catch ex As Exception
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidQueryTerm, ex, Nothing)
        End Try

        ' The outer query returns every identifier row of each candidate install. The inner
        ' subquery picks as candidates the installs of this application that share at least one
        ' identifier value.
        sql.Append("SELECT SystemIdentifiers.Name, SystemIdentifiers.Value, UniqueInstalls.* FROM SystemIdentifiers")
        sql.Append(" INNER JOIN UniqueInstalls ON SystemIdentifiers.UniqueInstallGUID = UniqueInstalls.UniqueInstallGUID WHERE (")

        sql.Append("(UniqueInstalls.ApplicationName='" + ApplicationName + "') AND (SystemIdentifiers.UniqueInstallGUID IN ")

        sql.Append("(SELECT DISTINCT SystemIdentifiers.UniqueInstallGUID FROM SystemIdentifiers")
        sql.Append(" INNER JOIN UniqueInstalls ON SystemIdentifiers.UniqueInstallGUID = UniqueInstalls.UniqueInstallGUID WHERE (")

        ' Values are matched without regard to their Name, so a value equal to one stored under a
        ' different identifier name still selects that install.
        If queryModifiers Is Nothing OrElse queryModifiers.Count = 0 Then
            For Each si In Identifiers
                If b Then
                    sql.Append(" OR ")
                Else
                    b = True
                End If

                sql.Append("(SystemIdentifiers.Value='" + si.Value + "')")
            Next si
            sql.Append("))")

        Else
            'This handles the query modifiers, except for % which is left over on the end
            Dim atLeastOne As Boolean = False

            For Each si In Identifiers
                ' Identifiers whose names remain in queryModifiers do not help find candidates.
                ' Their rows still come back through the outer query.
                If Not queryModifiers.Contains(si.Name) Then
                    If b Then
                        sql.Append(" OR ")
                    Else
                        b = True
                    End If

                    sql.Append("(SystemIdentifiers.Value='" + si.Value + "')")
                    atLeastOne = True
                End If
            Next si
            ' This really should never happen
            If Not atLeastOne Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidQueryTerm)
            End If
            sql.Append("))")
        End If
        ' Closes the IN group and the outer WHERE. Together with the "))" above, this balances the
        ' four parentheses opened earlier.
        sql.Append("))")

        ServiceSupport.ReportError("GetValueSearchString: " + sql.ToString, TraceLevel.Verbose)
        Return sql.ToString
    End Function

    Friend Shared Function BuildInstallSearchQuery(ByVal CodeGUID As String, ByVal ids As ArrayList) As String
        Dim sql As String
        Dim first As Boolean
        Dim idFilter As System.Text.StringBuilder, id As String

        SyncLock ExtendedIdPattern
            If Not ExtendedIdPattern.IsMatch(CodeGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If

            ' The ID list is used only when it holds 1 to 1999 entries. With 2000 or more, the IDs
            ' are neither validated nor used, and every install of the code is returned. Each
            ' element must be a String, or the For Each conversion throws.
            If Not ids Is Nothing AndAlso ids.Count > 0 AndAlso ids.Count < 2000 Then
                For Each id In ids
                    If id Is Nothing OrElse Not ExtendedIdPattern.IsMatch(id) Then
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "UniqueInstalls[UniqueInstallGUID]")
                    End If
                Next id
            End If
        End SyncLock

        ' The INNER JOINs return one row per identifier and drop installs that have no identifier
        ' rows.
        sql = "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.InstallationDate, InstallationCodes.*, SystemIdentifiers.Name, SystemIdentifiers.Value" & _
        " FROM (InstallationCodes INNER JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID)" & _
        " INNER JOIN SystemIdentifiers ON UniqueInstalls.UniqueInstallGUID = SystemIdentifiers.UniqueInstallGUID" & _
        " WHERE ((UniqueInstalls.CodeGUID='" & CodeGUID & "')"

        If Not ids Is Nothing AndAlso ids.Count > 0 AndAlso ids.Count < 2000 Then
            idFilter = New System.Text.StringBuilder

            ' For example, IDs x and y add AND ( ...UniqueInstallGUID = 'x' OR
            ' ...UniqueInstallGUID = 'y'). The closing ")" below then ends the WHERE group.
            idFilter.Append(" AND (")
            first = True
            For Each id In ids
                If first = False Then idFilter.Append(" OR ")
                first = False

                idFilter.Append(" UniqueInstalls.UniqueInstallGUID = '")
                idFilter.Append(Replace(id, "'", "''"))
                idFilter.Append("'")
            Next id
            idFilter.Append(")")
            sql = sql + idFilter.ToString
        End If

        sql = sql + ")"
        ServiceSupport.ReportError("GetInstallSearchString: " & sql, TraceLevel.Verbose)
        Return sql
    End Function

    Friend Shared Function BuildInstallSearchQueryAlt(ByVal CodeGUID As String) As String
        Dim s As String

        SyncLock ExtendedIdPattern
            If Not ExtendedIdPattern.IsMatch(CodeGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock
        ' Unlike BuildInstallSearchQuery, there is no SystemIdentifiers join. Each install appears
        ' once, including installs with no identifier rows.
        s = "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.InstallationDate, InstallationCodes.*" & _
        " FROM (InstallationCodes INNER JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID)" & _
        " WHERE (UniqueInstalls.CodeGUID='" + CodeGUID + "')"

        ServiceSupport.ReportError("GetInstallSearchString2: " & s, TraceLevel.Verbose)
        Return s
    End Function

    Friend Shared Function GetCustomDataQuery(ByVal UniqueInstallGUID As String) As String

        SyncLock ExtendedIdPattern
            If Not ExtendedIdPattern.IsMatch(UniqueInstallGUID) Then 'Watch for SQL injection attempt
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "CustomData[UniqueInstallGUID]")
            End If
        End SyncLock

        ' UniqueInstallGUID is checked with the looser extended pattern, so a braced GUID is also
        ' accepted.
        Return "SELECT CustomData.* from CustomData WHERE (UniqueInstallGUID = '" + UniqueInstallGUID + "')"
    End Function

    ''' <summary>
    ''' Tables(0) must contain UniqueInstallGUID, Name, Value and CodeGUID columns. The method
    ''' returns the first install, in ascending GUID text order, that SystemMatch.CheckDemoMatch
    ''' accepts, and sets sCodeGUID from it. If none matches, it returns Nothing and leaves
    ''' sCodeGUID unchanged.
    ''' </summary>
    Friend Shared Function FindDemoMatch(ByVal applicationName As String, ByVal ListDataSet As DataSet, ByVal ServerDemoIdentifiers As SystemIdentifierInfo(), ByRef sCodeGUID As String, ByVal algorithm As BuiltInMatchAlgorithms, ByVal dataEntryType As DataEntryTypes) As String
        Dim uniqueTable As DataTable = ListDataSet.Tables(0)
        Dim uniqueView As New DataView(uniqueTable)
        ' Sorting groups equal GUIDs together, so comparing each row only with the previous one
        ' gives the distinct list.
        uniqueView.Sort = "UniqueInstallGUID"

        Dim lastGuid As String = Nothing

        Dim guids As New ArrayList
        Dim i As Integer
        For i = 0 To uniqueView.Count - 1
            Dim currentRow As DataRowView = uniqueView(i)
            Dim rowGuid As String = currentRow("UniqueInstallGUID").ToString

            If rowGuid <> lastGuid Then
                guids.Add(rowGuid)
                lastGuid = rowGuid
            End If
        Next

        ServiceSupport.ReportError("GetDemoMatch. Algorithm: " & algorithm.ToString, TraceLevel.Verbose)
        ' The sort is cleared before each RowFilter below selects one install's rows.
        uniqueView.Sort = Nothing

        For Each lastGuid In guids
            uniqueView.RowFilter = "UniqueInstallGUID = '" & lastGuid & " '"
            ServiceSupport.ReportError("Unique ID: " & lastGuid & " count " & uniqueView.Count.ToString, TraceLevel.Verbose)
            If uniqueView.Count > 0 Then
                ' The array is sized to exactly the filtered row count, giving one
                ' SystemIdentifierInfo per identifier row of this install.
                Dim SystemIdentifiers(uniqueView.Count - 1) As SystemIdentifierInfo
                Dim i2 As Integer

                For i2 = 0 To uniqueView.Count - 1
                    Dim rv As DataRowView = uniqueView.Item(i2)
                    SystemIdentifiers(i2) = New SystemIdentifierInfo(rv("Name").ToString, rv("Value").ToString)
                    ServiceSupport.ReportError(" Name: " & SystemIdentifiers(i2).Name & " value " & SystemIdentifiers(i2).Value, TraceLevel.Verbose)
                Next i2

                ServiceSupport.ReportError("Value array", TraceLevel.Verbose)
                For Each si As SystemIdentifierInfo In ServerDemoIdentifiers
                    ServiceSupport.ReportError(" Name: " & si.Name & " value " & si.Value, TraceLevel.Verbose)
                Next si

                If SystemMatch.CheckDemoMatch(applicationName, ServerDemoIdentifiers, SystemIdentifiers, algorithm, dataEntryType) Then
                    ServiceSupport.ReportError("It's a match", TraceLevel.Verbose)
                    ' All rows in the view belong to the same install, so the first row's CodeGUID
                    ' is used.
                    sCodeGUID = uniqueView.Item(0)("CodeGUID").ToString
                    FindDemoMatch = lastGuid
                    Exit Function
                End If
            End If
        Next lastGuid

        Return Nothing
    End Function

    ''' <summary>
    ''' Decides whether an install matches an existing one, or how close the code is to its reuse
    ''' limits. ref holds per-identifier candidate rows; ExactMatch holds rows whose
    ''' UniqueInstallGUIDs are counted as extra installs. UniqueInstallCount is set on every path.
    ''' </summary>
    Friend Shared Function ResolveInstallMatch(ByVal data As DataSet, ByVal ref As DataSet, ByVal ExactMatch As DataSet, ByVal installationCode As InstallationCode2, ByVal ServerDemoIdentifiers As SystemIdentifierInfo(), ByRef sUniqueInstallGUID As String, ByRef IsExactMatch As Boolean, ByVal algorithm As BuiltInMatchAlgorithms, ByRef UniqueInstallCount As Integer, ByVal dataEntryType As DataEntryTypes, Optional ByVal RestrictUniqueInstallGUIDs As ArrayList = Nothing) As SigningResults
        Dim applicationName As String
        ' These defaults of 1 apply only when both tables are empty. With a count of 0, that case
        ' yields Success.
        Dim IntWarning As Integer = 1
        Dim IntExcess As Integer = 1
        Dim i As Integer
        Dim DataTable As DataTable = ref.Tables(0)
        Dim ExactTable As DataTable = ExactMatch.Tables(0)

        Dim GUIDs As ArrayList
        Dim DemoGuids As ArrayList

        If DataTable.Rows.Count > 0 Then
            IntWarning = CInt(DataTable.Rows(0)("WarningCount"))
            IntExcess = CInt(DataTable.Rows(0)("BlockCount"))
        ElseIf ExactTable.Rows.Count > 0 Then 'Check for an exact match
            IntWarning = CInt(ExactTable.Rows.Item(0)("WarningCount"))
            IntExcess = CInt(ExactTable.Rows.Item(0)("BlockCount"))
        End If

        If DataTable.Rows.Count = 0 Then 'No data rows - no exact matches
            UniqueInstallCount = ExactTable.Rows.Count

            ServiceSupport.ReportError("GetInstallMatch: No matching rows found for install key", TraceLevel.Info)
            ServiceSupport.ReportError("GetInstallMatch: Found " & UniqueInstallCount.ToString & " other matching rows for install key", TraceLevel.Info)

            ' For example, WarningCount 2 and BlockCount 5: a count of 3 gives a warning and 5
            ' gives a block. A negative WarningCount disables warnings but not blocks.
            If UniqueInstallCount >= IntExcess Then
                ResolveInstallMatch = SigningResults.CodeReuseBlock
            ElseIf IntWarning >= 0 AndAlso UniqueInstallCount >= IntWarning Then
                ResolveInstallMatch = SigningResults.CodeReuseWarning
            Else
                ResolveInstallMatch = SigningResults.Success
            End If
            Exit Function
        End If

        applicationName = DataTable.Rows(0)("ApplicationName").ToString
        Dim lastGuid As String = Nothing

        GUIDs = New ArrayList
        DemoGuids = New ArrayList

        Dim UniqueView As New DataView(DataTable)
        UniqueView.Sort = "UniqueInstallGUID"

        'Get a list of the unique GUIDs
        For i = 0 To UniqueView.Count - 1
            Dim rv As DataRowView = UniqueView(i)
            Dim Guid As String = rv("UniqueInstallGUID").ToString

            If (Guid <> lastGuid) Then

                ' lastGuid moves only when a GUID is accepted. The rows of an excluded GUID are
                ' each tested against the restriction list, but none is added.
                If RestrictUniqueInstallGUIDs Is Nothing OrElse RestrictUniqueInstallGUIDs.Contains(Guid) Then
                    GUIDs.Add(Guid)
                    lastGuid = Guid
                End If

            End If
        Next

        ' Counts installs that appear only in the exact table. One entry is added per such row,
        ' not per distinct GUID.
        For Each rw As DataRow In ExactTable.Rows
            Dim rowGuid As String = rw("UniqueInstallGUID").ToString
            If Not GUIDs.Contains(rowGuid) Then
                DemoGuids.Add(rowGuid)
            End If
        Next

        UniqueInstallCount = GUIDs.Count + DemoGuids.Count

        UniqueView.Sort = Nothing

        For Each lastGuid In GUIDs

            UniqueView.RowFilter = "UniqueInstallGUID = '" & lastGuid & " '"
            ServiceSupport.ReportError("GetInstallMatch: Checking UniqueInstallGUID " & lastGuid & " rows: " & UniqueView.Count.ToString, TraceLevel.Verbose)

            If UniqueView.Count > 0 Then
                Dim SystemIdentifiers(UniqueView.Count - 1) As SystemIdentifierInfo
                Dim i2 As Integer

                For i2 = 0 To UniqueView.Count - 1
                    Dim rv As DataRowView = UniqueView.Item(i2)
                    SystemIdentifiers(i2) = New SystemIdentifierInfo(rv("Name").ToString, rv("Value").ToString)
                Next

                ' The demo check runs before the installation check for each install. A demo match
                ' leaves IsExactMatch as the caller set it.
                If SystemMatch.CheckDemoMatch(applicationName, ServerDemoIdentifiers, SystemIdentifiers, algorithm, dataEntryType) Then
                    'Applies to all application types
                    sUniqueInstallGUID = lastGuid
                    ResolveInstallMatch = SigningResults.Success
                    Exit Function
                End If

                If SystemMatch.CheckInstallationMatch(applicationName, ServerDemoIdentifiers, SystemIdentifiers, algorithm, dataEntryType) Then
                    'These cases only apply to full installation applications
                    sUniqueInstallGUID = lastGuid
                    IsExactMatch = True
                    ResolveInstallMatch = SigningResults.Success
                    Exit Function
                End If
            End If
        Next

        'OK, still nothing so we get to return a warning or error result
        If UniqueInstallCount >= IntExcess Then
            ResolveInstallMatch = SigningResults.CodeReuseBlock
        ElseIf IntWarning >= 0 AndAlso UniqueInstallCount >= IntWarning Then
            ResolveInstallMatch = SigningResults.CodeReuseWarning
        Else
            ResolveInstallMatch = SigningResults.Success
        End If

    End Function

    ''' <summary>
    ''' The new GUID is assigned to the ByRef argument before any insert runs. A missing installation code
    ''' stores the install without a CodeGUID. Failures surface as exceptions, and the method
    ''' otherwise always returns Success.
    ''' </summary>
    Friend Shared Function InsertUniqueInstall(ByVal conn As IDbConnection, ByVal provider As ConnectionKind, ByVal AppDataSet As DataSet, ByVal installationCode As InstallationCode2, ByVal UserSystemIdentifiers As SystemIdentifierInfo(), ByVal uInfo As LicenseCertificate2, ByRef UniqueInstallGUID As String) As SigningResults
        Dim sql As String
        Dim cmd As IDbCommand
        Dim DataService As DatabaseHelper
        Dim IdName As IDataParameter
        Dim IdValue As IDataParameter

        cmd = conn.CreateCommand
        DataService = New DatabaseHelper(conn, provider)

        ' The GUID is generated here, so UniqueInstallGUID is unique per call whether or not the
        ' inserts succeed.
        UniqueInstallGUID = System.Guid.NewGuid.ToString

        ' The application name comes from the first row of AppDataSet. The DemoExpiration column
        ' stores the certificate's expiration date.
        Dim applicationName As String = AppDataSet.Tables(0).Rows(0)("ApplicationName").ToString
        Dim DemoExpirationDays As Integer = CInt(AppDataSet.Tables(0).Rows(0)("DemoExpirationDays"))

        ' The two branches differ only in whether the CodeGUID column is written.
        If installationCode Is Nothing Then
            sql = "INSERT INTO UniqueInstalls (UniqueInstallGUID, DemoExpiration, InstallationDate, ApplicationName)" & _
            " VALUES ('" + UniqueInstallGUID + "', '" + SQLDate(conn, uInfo.CertificateExpirationDate) & "' , '" + SQLDate(conn, uInfo.InstallationDate) & "' , '" + Replace(applicationName, "'", "''") + "')"
        Else

            sql = "INSERT INTO UniqueInstalls (UniqueInstallGUID, DemoExpiration, InstallationDate, CodeGUID, ApplicationName)" & _
            " VALUES ('" + UniqueInstallGUID + "', '" + SQLDate(conn, uInfo.CertificateExpirationDate) & "' , '" + SQLDate(conn, uInfo.InstallationDate) + " ' , '" + Replace(installationCode.Guid, "'", "''") + "','" + Replace(applicationName, "'", "''") + "')"
        End If
        ' conn must already be open; this method does not open or close it. The command and
        ' DataService are created here, so they are disposed here.
        Try
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The parameters are created once with empty values, then reassigned for each
            ' identifier. Every identifier insert reuses the same command.
            IdName = DataService.CreateParameter("nameparam", DbType.String, "")
            IdValue = DataService.CreateParameter("valueparam", DbType.String, "")
            Dim uniqueParam As IDataParameter = DataService.CreateParameter("uniqueparam", DbType.String, UniqueInstallGUID)

            cmd.Parameters.Clear()
            cmd.Parameters.Add(IdName)
            cmd.Parameters.Add(IdValue)
            cmd.Parameters.Add(uniqueParam)

            Dim s As SystemIdentifierInfo
            For Each s In UserSystemIdentifiers
                IdName.Value = s.Name
                IdValue.Value = s.Value

                Dim idsql As String
                ' PrepareCommandText runs on each pass with the same parameter collection.
                idsql = DataService.PrepareCommandText("INSERT INTO SystemIdentifiers ([Name], [Value], UniqueInstallGUID) VALUES ( @nameparam, @valueparam, @uniqueparam )", cmd.Parameters)
                cmd.CommandText = idsql
                cmd.ExecuteNonQuery()
            Next s
        Finally
            cmd.Dispose()

            DataService.Dispose()
        End Try

        Return SigningResults.Success

    End Function

    ''' <summary>
    ''' Matching on both the install GUID and the application name means an install of another
    ''' application is left unchanged. conn must already be open.
    ''' </summary>
    Friend Shared Sub UpdateUniqueInstallCode(ByVal conn As IDbConnection, ByVal UniqueInstallGUID As String, ByVal ApplicationName As String, ByVal CodeGUID As String)
        Dim cmd As IDbCommand
        Dim sql As String

        cmd = conn.CreateCommand
        sql = "UPDATE UniqueInstalls SET UniqueInstalls.CodeGUID = '" & Replace(CodeGUID, "'", "''") & "'" & _
        " WHERE (((UniqueInstalls.UniqueInstallGUID)='" & Replace(UniqueInstallGUID, "'", "''") & "') AND ((UniqueInstalls.ApplicationName)='" & Replace(ApplicationName, "'", "''") & "'))"

        cmd.CommandText = sql
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ' Private date method that adds proper delimiters
    Private Shared Function SQLDate(ByVal conn As IDbConnection, ByVal dt As Date) As String
        ' SQL Server receives the unseparated year-month-day form; other connections receive the
        ' dash-separated form. The time of day is dropped, and callers wrap the result in quotes.
        If TypeOf conn Is SqlClient.SqlConnection Then
            Return dt.ToString("yyyyMMdd")

        ElseIf TypeOf conn Is Odbc.OdbcConnection Then
            Return dt.ToString("yyyy-MM-dd")
        Else
            Return dt.ToString("yyyy-MM-dd")
        End If
    End Function

    Friend Shared Sub UpdateCodeUpdatesDate(ByVal DataService As DatabaseHelper, ByVal CodeGUID As String)
        Dim p As IDataParameter
        Dim p2 As IDataParameter
        Dim openedHere As Boolean

        ' A Nothing CodeGUID also exits here, because VB treats a Nothing string as equal to "".
        If CodeGUID = "" Then Exit Sub
        Dim cmd As IDbCommand

        Dim conn As IDbConnection = DataService.Connection

        openedHere = False

        cmd = DataService.Connection.CreateCommand
        ' The stamp is the local current time, bound as DbType.Date.
        p = DataService.CreateParameter("newdate", DbType.Date, Now)
        p2 = DataService.CreateParameter("code", DbType.String, CodeGUID)
        cmd.Parameters.Add(p)
        cmd.Parameters.Add(p2)

        Dim sql As String = DataService.PrepareCommandText("UPDATE InstallationCodes SET  InstallationCodes.UpdatesDate = @newdate WHERE (InstallationCodes.CodeGUID = @code )", cmd.Parameters)
        cmd.CommandText = sql

        ' The connection is opened only when closed, and closed only if opened here, so the
        ' caller's connection state is preserved.
        If conn.State = ConnectionState.Closed Then
            conn.Open()
            openedHere = True
        End If
        Try
            cmd.ExecuteNonQuery()
        Finally
            If openedHere Then
                conn.Close()
            End If
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' conn must be open. Returns False when no install row has that GUID, and True when at least
    ''' one row was updated.
    ''' </summary>
    Friend Shared Function UpdateDemoExpiration(ByVal conn As IDbConnection, ByVal DataService As DatabaseHelper, ByVal UniqueInstallGUID As String, ByVal dt As Date) As Boolean
        Dim p As IDataParameter
        Dim p2 As IDataParameter
        Dim Cmd As IDbCommand
        Cmd = conn.CreateCommand

        p = DataService.CreateParameter("newdate", DbType.Date, dt)
        p2 = DataService.CreateParameter("unique", DbType.String, UniqueInstallGUID)
        Cmd.Parameters.Add(p)
        Cmd.Parameters.Add(p2)

        Dim sql As String = DataService.PrepareCommandText("UPDATE UniqueInstalls SET UniqueInstalls.DemoExpiration = @newdate WHERE (UniqueInstalls.UniqueInstallGUID = @unique )", Cmd.Parameters)
        Cmd.CommandText = sql

        Dim res As Integer = Cmd.ExecuteNonQuery
        Cmd.Dispose()

        Return res > 0
    End Function


End Class
