Imports System.Data.Odbc
Imports System.Text.RegularExpressions

''' <summary>
''' The older query builder (005 LicenseQueries): its input patterns, EscapeSqlString, and its
''' queries and parameterised commands on the MariaDB test database (RALNORIX_CONNECTION, or the
''' server .ci/mariadb starts). Each test makes its own application, so runs repeat.
''' </summary>
Public Class LicenseQueriesTests

    ''' <summary>
    ''' If returns the environment variable whenever it is not Nothing, so a set but empty variable
    ''' is still used; only an unset one falls back to the local server string.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("RALNORIX_CONNECTION"),
        "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=ralnorix_test;Uid=ralnorix;Pwd=ralnorix-test;Option=2")
    Private Const Password As String = "PASSWORD1"
    ''' <summary>
    ''' A Const with an inferred enum type, so assertions can compare ExceptionType values to it
    ''' directly.
    ''' </summary>
    Private Const InvalidParameter = MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter

    ''' <summary>
    ''' A shared constructor runs once, before the first test of the class touches the database, so
    ''' every query below sees the schema already created or checked. The "Call New ...()" form
    ''' builds a throwaway instance only to call the method.
    ''' </summary>
    Shared Sub New()
        Call New ServiceSupport(ConnectionString, "odbc", "127.0.0.1").CreateOrVerifyDB()
    End Sub

    ''' <summary>A new application and its codes, one per UserDefined value given.</summary>
    Private Shared Function NewApp(ParamArray userDefined As String()) As Tuple(Of String, String())
        ' Format "N" gives 32 hex digits with no dashes; the first 16 give a name unique per call,
        ' so tests sharing one database and repeated runs never see each other's applications or
        ' codes.
        Dim app = "App" & Guid.NewGuid().ToString("N").Substring(0, 16)
        Using store As New LicenseStore(ConnectionString, ConnectionKind.MySQL)
            store.AddApplication(app, "Test application", 1, 2, 30, Password, 0, BuiltInMatchAlgorithms.newdefault)
            ' One code is made per UserDefined value, and tests index Item2 by the position of its
            ' value: NewApp("acme-1", "", "acme-2") gives Item2(1) the empty value.
            Return Tuple.Create(app, store.CreateInstallCodes(app, userDefined.Length, userDefined))
        End Using
    End Function

    ''' <summary>
    ''' Runs raw SQL on a fresh connection of its own, which the adapter's Fill opens and closes, so
    ''' it works whatever state the test's own connection is in.
    ''' </summary>
    Private Shared Function Query(sql As String) As DataRow()
        Using c As New OdbcConnection(ConnectionString), da As New OdbcDataAdapter(sql, c)
            Dim t As New DataTable
            da.Fill(t)
            Return t.Rows.Cast(Of DataRow).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Unlike Query, this executes on the command's connection, which the caller must already have
    ''' open. DataTable.Load consumes the reader into a table.
    ''' </summary>
    Private Shared Function Rows(cmd As IDbCommand) As DataRow()
        Dim t As New DataTable
        t.Load(cmd.ExecuteReader())
        Return t.Rows.Cast(Of DataRow).ToArray()
    End Function

    ''' <summary>
    ''' Sorted so that comparisons with Guids do not depend on the order in which the database
    ''' returns rows.
    ''' </summary>
    Private Shared Function Codes(rows As DataRow()) As String()
        Return rows.Select(Function(r) CStr(r("CodeGUID"))).OrderBy(Function(g) g).ToArray()
    End Function

    ''' <summary>The code GUIDs of the code texts, sorted.</summary>
    Private Shared Function Guids(ParamArray codeTexts As String()) As String()
        ' Each code text is decoded with the shared password to get the GUID the database stores.
        ' Both this and Codes use the same default string ordering, so Assert.Equal on the two
        ' arrays compares them as sets.
        Return codeTexts.Select(Function(c) New InstallationCode2(c, Password).Guid).OrderBy(Function(g) g).ToArray()
    End Function

    ' Job: the input patterns
    <Fact> Public Sub PatternsRefuseQuotesAndUnsafeCharactersAndTakeGuidsWithOrWithoutBraces()
        Dim g = Guid.NewGuid().ToString()
        Dim all = Function(p As Regex, s As String()) s.All(Function(x) p.IsMatch(x))
        Dim none = Function(p As Regex, s As String()) Not s.Any(Function(x) p.IsMatch(x))
        Assert.True(all(LicenseQueries.GuidPattern, {g, g.ToUpper()}))
        ' GuidPattern takes only the bare form: braces, a trailing quote, a 35-character
        ' truncation and the empty string all fail.
        Assert.True(none(LicenseQueries.GuidPattern, {"{" & g & "}", g & "'", g.Substring(1), ""}))
        Assert.True(all(LicenseQueries.ExtendedIdPattern, {g, "{" & g.ToUpper() & "}"}))
        Assert.True(none(LicenseQueries.ExtendedIdPattern, {g & "'", "a b", "a;b", ""}))
        Assert.True(all(LicenseQueries.UserDefinedPattern, {"Acme Corp. 2-3", "ü"}))
        ' Letters beyond ASCII, digits, spaces, dots and dashes pass, but quotes, slashes,
        ' backslashes, ampersands, wildcards and other symbols fail, as does the empty string.
        Assert.True(none(LicenseQueries.UserDefinedPattern, {"", "O'Brien", "a""b", "a/b", "a\b", "a&b", "a*", "$", "!", "#", "~"}))
        Assert.True(all(LicenseQueries.CodeStartPattern, {"", "*", "AB1_9", "ab*"}))
        ' The six-character "ABCDEF" fails while the five-character "AB1_9" passes; a "*" is
        ' allowed only at the end, and dashes and "%" are refused.
        Assert.True(none(LicenseQueries.CodeStartPattern, {"ABCDEF", "A'*", "*A", "A-B", "A%"}))
        Assert.True(all(LicenseQueries.WordPattern, {"App_1"}))
        Assert.True(none(LicenseQueries.WordPattern, {"", "a b", "a'b", "a-b", "a;--"}))

        ' The builders refuse what the patterns refuse, with 003's exception types.
        Dim refusal = Function(a As Action) Assert.Throws(Of MachineLicenseException)(a).ExceptionType
        ' A classic injection string fails the word pattern, so the builder throws rather than
        ' embedding it.
        Assert.Equal(InvalidParameter, refusal(Sub() LicenseQueries.GetApplicationQuery("x' OR '1'='1")))
        Assert.Equal(InvalidParameter, refusal(Sub() LicenseQueries.BuildInstallationCodeFilterQuery("App", "", "AB'")))
        ' GetUniqueInstallQuery checks against the bare GUID pattern and reports InvalidGUID,
        ' while BuildInstallSearchQueryAlt checks against the extended pattern and puts the braced
        ' id verbatim inside the closing quoted literal.
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, refusal(Sub() LicenseQueries.GetUniqueInstallQuery("{" & g & "}")))
        Assert.EndsWith("'{" & g & "}')", LicenseQueries.BuildInstallSearchQueryAlt("{" & g & "}"))
    End Sub

    ' Job: EscapeSqlString's order of replacements
    <Fact> Public Sub EscapeSqlStringDoublesFirstThenSplitsLineBreaksThenBlanksControlCharacters()
        ' Traced: the quote and backslash are doubled; CR LF becomes a closing quote, CHAR(13),
        ' CHAR(10) and a reopening quote; LF then CR keeps that order; a lone LF or CR gets its
        ' own CHAR; tab and NUL each become a space ("g  "); the non-breaking space is kept.
        ' Doubling has to come first, or the quotes added around each CHAR would be doubled as
        ' well.
        Assert.Equal("a''b\\c' + CHAR(13) + CHAR(10) + 'd' + CHAR(10) + CHAR(13) + 'e' + CHAR(10) + 'f' + CHAR(13) + 'g  " & ChrW(&HA0) & "h",
                     LicenseQueries.EscapeSqlString("a'b\c" & vbCrLf & "d" & vbLf & vbCr & "e" & vbLf & "f" & vbCr & "g" & vbTab & ChrW(0) & ChrW(&HA0) & "h"))
    End Sub

    ' Job: BuildInstallationCodesQuery takes one filter by precedence
    <Fact> Public Sub InstallationCodesQueryTakesOnlyTheFirstFilterSet()
        ' A tag unique to this test, so the tag filter matches only the two codes made here.
        Dim tag = "T" & Guid.NewGuid().ToString("N")
        Dim a = NewApp(tag, tag)
        ' With empty UserDefined and code-start filters this lists every code of the application,
        ' which gives each code's database ID for the checks below.
        Dim rows = Query(LicenseQueries.BuildInstallationCodeFilterQuery(a.Item1, "", ""))
        Dim first = rows.Single(Function(r) CStr(r("CodeGUID")) = Guids(a.Item2(0)).Single())
        Dim second = rows.Single(Function(r) CStr(r("CodeGUID")) = Guids(a.Item2(1)).Single())

        ' The GUID, passed in upper case, wins over both the ID and the tag: only the first code
        ' comes back, even though the ID names the second.
        Assert.Equal({CStr(first("CodeGUID"))}, Codes(Query(LicenseQueries.BuildInstallationCodesQuery(CStr(first("CodeGUID")).ToUpper(), CInt(second("ID")), tag))))
        ' With no GUID, the ID wins over the tag and only the second code comes back.
        Assert.Equal({CStr(second("CodeGUID"))}, Codes(Query(LicenseQueries.BuildInstallationCodesQuery("", CInt(second("ID")), tag))))
        ' With only the tag set, both codes sharing it are returned.
        Assert.Equal(Guids(a.Item2), Codes(Query(LicenseQueries.BuildInstallationCodesQuery("", 0, tag))))
        ' With no filter at all, the builder emits no WHERE clause.
        Assert.Equal("SELECT InstallationCodes.* FROM InstallationCodes", LicenseQueries.BuildInstallationCodesQuery("", 0, ""))
        ' A filter of lower precedence is still checked when a higher one is used.
        Assert.Throws(Of MachineLicenseException)(Sub() LicenseQueries.BuildInstallationCodesQuery("", CInt(second("ID")), "a'b"))
    End Sub

    ' Job: the parameterised commands
    <Fact> Public Sub CommandsFilterInsertAndUpdateThroughParametersAndTheValueSearchFindsTheInstall()
        ' Three codes, the middle one with an empty UserDefined value, so a UserDefined filter can
        ' be seen to skip it.
        Dim a = NewApp("acme-1", "", "acme-2")
        Dim app = a.Item1
        Dim code = a.Item2

        Using conn As New OdbcConnection(ConnectionString), db As New DatabaseHelper(conn, ConnectionKind.MySQL)
            ' Rows executes directly on this connection, so it must be open before any found call.
            conn.Open()
            ' Runs the parameterised filter command and returns the sorted GUIDs of the matching
            ' codes.
            Dim found = Function(userDefined As String, codeStart As String, installs As Integer) Codes(Rows(LicenseQueries.CreateInstallationCodeCommand(db, app, userDefined, codeStart, installs)))
            ' A trailing "*" works as a prefix wildcard: "acme*" matches codes 0 and 2 but not the
            ' empty one.
            Assert.Equal(Guids(code(0), code(2)), found("acme*", "", 0))
            ' A full five-character start matches exactly this application's code 1.
            Assert.Equal(Guids(code(1)), found("", code(1).Substring(0, 5), 0))
            ' Three characters plus "*" may also match codes left by other tests or runs in the
            ' same database, so only containment is asserted.
            Assert.Contains(Guids(code(1)).Single(), found("", code(1).Substring(0, 3) & "*", 0))

            Dim appData As New DataSet
            ' Fills the application's row, which InsertUniqueInstall reads from the DataSet.
            db.CreateDataAdapter(LicenseQueries.GetApplicationQuery(app), True).Fill(appData)
            Dim cert As New LicenseCertificate2(New InstallationCode2(code(0), Password), app, Password, BuiltInMatchAlgorithms.newdefault, Date.MinValue)
            cert.SetSystemIdentifiers({New MachineNameIdentifier}, True)
            cert.DemoExpiration = 30
            ' Creating the document fixes the installation and expiration dates that are compared
            ' with the stored row below.
            cert.CreateLicenseDocument()
            ' The NicMac value carries "+/=" so the search SQL can later be checked for its
            ' absence.
            Dim ids = {New SystemIdentifierInfo("NicMac", app & "+/="), New SystemIdentifierInfo("MachineName", app)}
            Dim uid As String = Nothing
            ' uid is passed ByRef and receives the GUID of the new install row.
            Assert.Equal(SigningResults.Success, LicenseQueries.InsertUniqueInstall(conn, ConnectionKind.MySQL, appData, New InstallationCode2(code(0), Password), ids, cert, uid))

            ' Once code 0 has an install, the installs argument separates it from the others: 2
            ' returns code 0, and 1 returns codes 1 and 2.
            Assert.Equal(Guids(code(0)), found("", "", 2))
            Assert.Equal(Guids(code(1), code(2)), found("", "", 1))
            Dim install = Query(LicenseQueries.GetUniqueInstallQuery(uid)).Single()
            Assert.Equal(Guids(code(0)).Single(), install("CodeGUID"))
            ' The columns hold dates only, so the certificate's times are cut to the date before
            ' comparing.
            Assert.Equal(cert.InstallationDate.Date, install("InstallationDate"))
            Assert.Equal(cert.CertificateExpirationDate.Date, install("DemoExpiration"))
            Dim stored = Query("SELECT Name, Value FROM SystemIdentifiers WHERE UniqueInstallGUID = '" & uid & "'")
            ' Ordering by name descending puts NicMac before MachineName, matching the order of
            ' ids; the comparison relies on SystemIdentifierInfo equality comparing name and
            ' value.
            Assert.Equal(ids, stored.Select(Function(r) New SystemIdentifierInfo(CStr(r("Name")), CStr(r("Value")))).OrderByDescending(Function(i) i.Name))

            ' The value search leaves out identifiers the application names as modifiers, wherever
            ' they stand, and still returns every identifier of the install it finds.
            SystemMatch.RegisterMatchProcess(app, New NicMacModifier)
            ' The modifier is registered first, so the builder drops the NicMac value from its
            ' search terms.
            Dim search = LicenseQueries.BuildValueSearchQuery(app, ids)
            Assert.DoesNotContain("+/=", search)
            ' Two rows, both for the same install: matching on the machine name alone still
            ' returns each stored identifier of that install.
            Assert.Equal({uid, uid}, Query(search).Select(Function(r) r("UniqueInstallGUID")))
            ' When every given identifier is a modifier, no term is left, and the builder throws
            ' InvalidQueryTerm instead of building a query that would match everything.
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidQueryTerm,
                         Assert.Throws(Of MachineLicenseException)(Sub() LicenseQueries.BuildValueSearchQuery(app, {ids(0)})).ExceptionType)

            ' True when a row was updated; an unknown install GUID updates nothing and gives
            ' False.
            Assert.True(LicenseQueries.UpdateDemoExpiration(conn, db, uid, #1/2/2030#))
            Assert.False(LicenseQueries.UpdateDemoExpiration(conn, db, Guid.NewGuid().ToString(), #1/2/2030#))
            Assert.Equal(#1/2/2030#, Query(LicenseQueries.GetUniqueInstallQuery(uid)).Single()("DemoExpiration"))

            ' The certificate row is inserted directly, named after the unique application, so
            ' CreateServerCertificateCommand should find exactly one row.
            Dim insert = db.CreateCommand()
            insert.CommandText = "INSERT INTO ServerLicenseCertificates (CertificateName, CertificateData) VALUES ('" & app & "', 'data')"
            insert.ExecuteNonQuery()
            Assert.Equal({app}, Rows(LicenseQueries.CreateServerCertificateCommand(db, app)).Select(Function(r) r("CertificateName")))
        End Using

        ' A closed connection is opened for the update and closed again.
        Using closed As New OdbcConnection(ConnectionString), db As New DatabaseHelper(closed, ConnectionKind.MySQL)
            ' The helper wraps a connection that was never opened.
            LicenseQueries.UpdateCodeUpdatesDate(db, Guids(code(1)).Single())
            Assert.Equal(ConnectionState.Closed, closed.State)
        End Using
        ' UpdatesDate holds the date only, so it reads back as today at midnight.
        Assert.Equal(Date.Today, Query(LicenseQueries.BuildInstallationCodesQuery(Guids(code(1)).Single(), 0, "")).Single()("UpdatesDate"))
    End Sub
End Class

''' <summary>A match process that names NicMac a query modifier (found by name through reflection).</summary>
Public Class NicMacModifier
    ''' <summary>
    ''' Looked up by this name through reflection; it returns the identifier names that the value
    ''' search leaves out.
    ''' </summary>
    Public Function ExcludeDemoMatchIdentifiers() As ArrayList
        Return New ArrayList({"NicMac"})
    End Function
End Class
