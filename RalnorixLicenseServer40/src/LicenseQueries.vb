' Builds the SQL that the license server runs against its Application, InstallationCodes,
' UniqueInstalls, SystemIdentifiers, CustomData and ServerLicenseCertificates tables, and decides
' whether a signing request matches an existing install. Most Build methods check each input
' against one of the shared regex fields, throw MachineLicenseException on a mismatch, and then
' splice the checked value into literal SQL text. The Create and Update methods instead bind
' values as parameters through a DatabaseHelper. FindDemoMatch and MatchInstallation take filled
' DataSets, group their rows per UniqueInstallGUID and pass each group's Name/Value pairs to
' SystemMatch for comparison. RegisterInstallation and the update methods write through a
' connection the caller supplies.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Ralnorix.Dls

''' <summary> Helper class for string sanitizing and SQL command generation </summary>
Friend Class LicenseQueries

    ''' <summary>
    ''' Accepts only the 8-4-4-4-12 hyphenated hex form, in either letter case, and nothing before
    ''' or after it, so a braced GUID such as "{…}" fails here but passes NamePattern.
    ''' </summary>
    Friend Shared GuidPattern As New Regex("^(?i:[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12})$")
    ''' <summary>
    ''' One or more word characters only (letters, digits, underscore), with no spaces or
    ''' punctuation; the empty string fails because of the +.
    ''' </summary>
    Friend Shared WordPattern As New Regex("^\w+$")
    ''' <summary>
    ''' Word characters plus '/', '=' and '+', the alphabet of Base64 text; used for identifier
    ''' values.
    ''' </summary>
    Friend Shared Base64Pattern As New Regex("^(\w|[/=\+])+$")
    ''' <summary>
    ''' Word characters plus '-', '{' and '}', so both plain and braced GUIDs pass while quotes and
    ''' spaces do not.
    ''' </summary>
    Friend Shared NamePattern As New Regex("^(\w|[-{}])+$")
    ''' <summary>
    ''' Any text of one or more characters that contains none of / \ ' " &amp; * $ ! #, so a single
    ''' quote can never reach the literal SQL built from UserDefined.
    ''' </summary>
    Friend Shared UserDefinedPattern As New Regex("^[^\/\\'""&\*\$!#~]+$")
    ''' <summary>
    ''' Up to five word characters and an optional single trailing '*', e.g. "AB12*" or "X"; it also
    ''' matches "", but callers skip the check for empty input.
    ''' </summary>
    Friend Shared CodeStartPattern As New Regex("^\w{0,5}\*?$")

    ''' <summary> Replaces potentially dangerous quote and returns characters such as newline with their escaped equivalents </summary>
    Friend Shared Function SanitizeForSql(ByVal value As String) As String
        Dim ch As Char
        Dim keep As Boolean
        Dim result As String

        ' Embedded NUL characters become spaces before anything else is escaped.
        Dim text As String = value.Replace(ControlChars.NullChar, " "c)
        text = text.Replace("\", "\\")

        ' Doubling the quote keeps the value inside its literal, e.g. O'Neil becomes O''Neil.
        text = text.Replace("'", "''")

        ' The two-character pairs are handled before the lone CR and LF, otherwise each pair would
        ' be split into two separate CHAR() pieces. The inserted text holds no real line breaks,
        ' so later replacements leave it alone. Example: "a" & CR & LF & "b" becomes "a' +
        ' CHAR(13) + CHAR(10) + 'b".
        text = text.Replace(Chr(10) + Chr(13), "' + CHAR(10) + CHAR(13) + '")
        text = text.Replace(Chr(13) + Chr(10), "' + CHAR(13) + CHAR(10) + '")
        text = text.Replace(Chr(10), "' + CHAR(10) + '")
        text = text.Replace(Chr(13), "' + CHAR(13) + '")

        'Remove any remaining characters which don't belong.
        result = text
        ' The loop walks the escaped text but edits the copy in result. Replace swaps every
        ' occurrence of a rejected character at once, so a tab that appears three times is
        ' replaced on its first visit.
        For Each ch In text.ToCharArray()
            keep = False
            ' Control characters such as tab or any leftover CR/LF fall through all three tests
            ' and are turned into spaces.
            If Char.IsLetterOrDigit(ch) OrElse Char.IsPunctuation(ch) OrElse Char.IsSymbol(ch) Then
                keep = True
            End If

            ' Define some character that we want explicitly
            If Char.GetUnicodeCategory(ch) = UnicodeCategory.SpaceSeparator Then
                keep = True
            End If

            If keep = False Then
                result = result.Replace(ch, " "c)
            End If
        Next

        Return result
    End Function

    'Queries for table: Application

    ''' <summary>
    ''' Returns a command selecting a single Application record based on the ApplicationName field.
    ''' </summary>
    Friend Shared Function BuildApplicationQuery(ByVal applicationName As String) As String
        ' The name is matched against WordPattern before it is placed in quotes, so a name with a
        ' space or a quote is rejected rather than escaped.
        SyncLock WordPattern
            If Not WordPattern.IsMatch(applicationName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "Application[ApplicationName]")
            End If
            Return "SELECT * from Application WHERE (ApplicationName = '" & applicationName & "')"
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a command selecting all Application records.
    ''' </summary>
    Friend Shared Function SelectAllApplicationsQuery() As String
        ' The columns are named explicitly, so this result includes ApplicationPassword and
        ' SignatureKey, while SelectApplicationSummaryQuery leaves them out.
        Return "SELECT Application.ApplicationName, Application.ApplicationDescription, Application.WarningCount, Application.BlockCount, Application.DemoExpirationDays, Application.ApplicationPassword, Application.SignatureKey, Application.SubscriptionExpirationDays, Application.DefaultCompareAlgorithm FROM Application"
    End Function

    ''' <summary>
    ''' Returns a command selecting partial Application records (without any confidential information).
    ''' </summary>
    Friend Shared Function SelectApplicationSummaryQuery() As String
        Return "SELECT Application.ApplicationName, Application.ApplicationDescription, Application.SubscriptionExpirationDays  FROM Application"
    End Function

    'Queries for table: InstallationCodes

    Friend Shared Function BuildInstallationCodeQuery(ByVal codeGuid As String, ByVal id As Integer, ByVal userDefined As String) As String
        Dim query As String
        SyncLock NamePattern
            ' An empty codeGuid or userDefined skips validation, because an empty value only means
            ' that filter is not used below.
            If codeGuid <> "" AndAlso Not NamePattern.IsMatch(codeGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock
        SyncLock UserDefinedPattern
            If userDefined <> "" AndAlso Not UserDefinedPattern.IsMatch(userDefined) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[UserDefined]")
            End If
        End SyncLock
        query = "SELECT InstallationCodes.* FROM InstallationCodes"
        ' Only one filter is applied, chosen in the order codeGuid, then a positive id, then
        ' userDefined. Example: codeGuid "" with id 7 gives "... WHERE (ID = 7)" and ignores
        ' userDefined. If all three are empty or zero, the query returns every code.
        If codeGuid <> "" Then
            ' The GUID is lower-cased before comparison, so a stored CodeGUID only matches if it
            ' was saved in lower case or the database compares without regard to case.
            query = query & " WHERE (CodeGUID = '" & codeGuid.ToLower() & "')"
        Else
            If id > 0 Then
                query = query & " WHERE (ID = " & id.ToString() & ")"
            Else
                If userDefined <> "" Then
                    query = query & " WHERE (UserDefined = '" & userDefined & "')"
                End If
            End If
        End If
        Return query
    End Function

    ''' <summary> Returns a command which searches for installation codes based on strings applied to various fields </summary>
    ''' <param name="applicationName">Name of the application with which these codes are associated </param>
    ''' <param name="userDefined">A string for the UserDefined field of the codes.  Can be blank, in which case it's not checked. </param>
    ''' <param name="codeStart">A string for the CodeStart part of the code. It is checked for a suffix *
    ''' which can be used for wildcards.</param>
    Friend Shared Function BuildInstallationCodeSearchQuery(ByVal applicationName As String, ByVal userDefined As String, ByVal codeStart As String) As String
        Dim query As New StringBuilder()
        SyncLock WordPattern
            ' Unlike the other parameters, applicationName is required: an empty name is rejected
            ' here, not treated as "no filter".
            If applicationName = "" OrElse Not WordPattern.IsMatch(applicationName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[ApplicationName]")
            End If
        End SyncLock
        SyncLock UserDefinedPattern
            If userDefined <> "" AndAlso Not UserDefinedPattern.IsMatch(userDefined) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[UserDefined]")
            End If
        End SyncLock
        SyncLock CodeStartPattern
            If codeStart <> "" AndAlso Not CodeStartPattern.IsMatch(codeStart) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[] filtered")
            End If
        End SyncLock
        'Now, build the query
        query.Append("SELECT InstallationCodes.* FROM InstallationCodes")
        query.Append(" WHERE ((ApplicationName = '" & applicationName & "')")
        If userDefined <> "" Then
            query.Append(" AND (UserDefined = '" & userDefined & "')")
        End If
        If codeStart <> "" Then
            ' A prefix always becomes a LIKE pattern. "AB" becomes "AB*", then "AB%", and "ab*"
            ' becomes "AB%" after UCase, so matching is always by prefix on an upper-cased
            ' pattern.
            If Not codeStart.EndsWith("*") Then
                codeStart = codeStart & "*"
            End If
            codeStart = UCase(codeStart.Replace("*"c, "%"c))
            codeStart = Replace(codeStart, "'", "''")
            query.Append(" AND (CodeStart Like '" & codeStart & "')")
        End If
        query.Append(")")
        Return query.ToString()
    End Function

    ''' <summary> Searches for Installation codes based on various fields </summary>
    Friend Shared Function CreateInstallationCodeCommand(ByVal helper As DatabaseHelper, ByVal applicationName As String, ByVal userDefinedFilter As String, ByVal codeStartFilter As String, ByVal installFilter As Integer) As IDbCommand
        Dim query As New StringBuilder()
        Dim command As IDbCommand = helper.CreateCommand()
        ' DISTINCT collapses the duplicate code rows that the LEFT JOIN produces when a code has
        ' several installs.
        query.Append("SELECT DISTINCT InstallationCodes.* FROM InstallationCodes")
        ' installFilter 0 means no install condition. 1 keeps codes with no UniqueInstalls row,
        ' because the join leaves UniqueInstallGUID null for them. 2 keeps codes with at least one
        ' install. Any other positive value joins but adds no condition.
        If installFilter > 0 Then
            query.Append(" LEFT JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID ")
        End If
        query.Append(" WHERE ((InstallationCodes.ApplicationName = @ApplicationName)")
        command.Parameters.Add(helper.CreateParameter("ApplicationName", DbType.String, applicationName))
        If userDefinedFilter <> "" Then
            userDefinedFilter = userDefinedFilter.Replace("*"c, "%"c)
            query.Append(" AND (InstallationCodes.UserDefined Like @UserDefinedFilter)")
            command.Parameters.Add(helper.CreateParameter("UserDefinedFilter", DbType.String, userDefinedFilter))
        End If
        If codeStartFilter <> "" Then
            codeStartFilter = codeStartFilter.Replace("*"c, "%"c)
            query.Append(" AND (InstallationCodes.CodeStart Like @CodeStartFilter)")
            command.Parameters.Add(helper.CreateParameter("CodeStartFilter", DbType.String, codeStartFilter))
        End If
        If installFilter = 1 Then
            query.Append(" AND (UniqueInstalls.UniqueInstallGUID Is Null)")
        End If
        If installFilter = 2 Then
            query.Append(" AND (UniqueInstalls.UniqueInstallGUID Is Not Null)")
        End If
        query.Append(")")
        ' The text is passed to PrepareCommandText only after every parameter is in
        ' command.Parameters, so the helper sees the full set that matches the placeholders.
        command.CommandText = helper.PrepareCommandText(query.ToString(), command.Parameters)
        Return command
    End Function

    'Queries for table: InstallationCodes with their installs

    Friend Shared Function BuildInstallationDetailQuery(ByVal codeGuid As String) As String
        SyncLock GuidPattern
            ' A malformed GUID throws InvalidGUID here, while the NamePattern-based methods throw
            ' InvalidParameter.
            If Not GuidPattern.IsMatch(codeGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock
        ' The INNER JOIN returns no rows for a code that has no installs. The LEFT JOIN on
        ' CustomData keeps installs without custom data, giving one row per install and custom
        ' entry, with null CustomName and CustomValue where none exist.
        Return "SELECT InstallationCodes.WarningCount, InstallationCodes.BlockCount, InstallationCodes.UserDefined, InstallationCodes.SubscriptionExpirationDate, InstallationCodes.UpdatesDate, InstallationCodes.DisableKey, UniqueInstalls.*, CustomData.CustomName, CustomData.CustomValue FROM InstallationCodes INNER JOIN (UniqueInstalls LEFT JOIN CustomData ON UniqueInstalls.UniqueInstallGUID = CustomData.UniqueInstallGUID) ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID WHERE (((InstallationCodes.CodeGUID)='" & codeGuid & "'))"
    End Function

    'Queries for table: UniqueInstalls

    Friend Shared Function BuildUniqueInstallQuery(ByVal uniqueInstallGuid As String) As String
        SyncLock GuidPattern
            If Not GuidPattern.IsMatch(uniqueInstallGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "UniqueInstalls[UniqueInstallGUID]")
            End If
        End SyncLock
        ' The RIGHT JOIN keeps the install even when its CodeGUID has no InstallationCodes row, in
        ' which case UpdatesDate comes back null.
        Return "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.DemoExpiration, UniqueInstalls.InstallationDate, UniqueInstalls.CodeGUID, UniqueInstalls.ApplicationName, InstallationCodes.UpdatesDate FROM InstallationCodes RIGHT JOIN UniqueInstalls ON InstallationCodes.CodeGUID=UniqueInstalls.CodeGUID WHERE (((UniqueInstalls.UniqueInstallGUID)='" & uniqueInstallGuid & "'))"
    End Function

    'Queries for table: InstallationCodes by code GUID

    Friend Shared Function BuildInstallationCodesByGuidQuery(ByVal codeGuids() As String) As String
        Dim codeGuid As String
        Dim query As New StringBuilder
        Dim index As Integer
        SyncLock GuidPattern
            ' Every GUID is checked before any SQL is built, so one bad entry rejects the whole
            ' batch.
            For Each codeGuid In codeGuids
                If Not GuidPattern.IsMatch(codeGuid) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidGUID, "InstallationCodes[CodeGUID]")
                End If
            Next
        End SyncLock
        query.Append("SELECT InstallationCodes.CodeGUID, InstallationCodes.WarningCount, InstallationCodes.BlockCount, InstallationCodes.UserDefined, InstallationCodes.SubscriptionExpirationDate, InstallationCodes.UpdatesDate, InstallationCodes.DisableKey, UniqueInstalls.UniqueInstallGUID, UniqueInstalls.DemoExpiration, UniqueInstalls.InstallationDate, CustomData.CustomName, CustomData.CustomValue FROM InstallationCodes LEFT JOIN (UniqueInstalls LEFT JOIN CustomData ON UniqueInstalls.UniqueInstallGUID = CustomData.UniqueInstallGUID) ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID WHERE (")
        ' The conditions are joined with OR and no trailing separator. Example: two GUIDs g1, g2
        ' give "((InstallationCodes.CodeGUID)='g1') OR ((InstallationCodes.CodeGUID)='g2')".
        For index = 0 To UBound(codeGuids, 1)
            query.Append("((InstallationCodes.CodeGUID)='" & codeGuids(index) & "')")
            If index < UBound(codeGuids, 1) Then
                query.Append(" OR ")
            End If
        Next index
        query.Append(")")
        Return query.ToString()
    End Function

    'Queries for table: ServerLicenseCertificates

    Friend Shared Function CreateCertificateCommand(ByVal helper As DatabaseHelper, ByVal certificateName As String) As IDbCommand
        Dim query As New StringBuilder
        Dim command As IDbCommand = helper.CreateCommand()
        query.Append("SELECT * FROM ServerLicenseCertificates WHERE (CertificateName = @certname)")
        command.Parameters.Add(helper.CreateParameter("certname", DbType.String, certificateName))
        command.CommandText = helper.PrepareCommandText(query.ToString(), command.Parameters)
        Return command
    End Function

    'Queries for table: SystemIdentifiers

    Friend Shared Function BuildValueSearchQuery(ByVal applicationName As String, ByVal identifiers() As SystemIdentifierInfo) As String
        Dim hasTerm As Boolean
        Dim exclusions As ArrayList
        Dim query As New StringBuilder
        hasTerm = False
        Dim identifier As SystemIdentifierInfo
        Dim found As Boolean
        Dim index As Integer
        Dim added As Boolean
        SyncLock WordPattern
            If Not WordPattern.IsMatch(applicationName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallatioNCodes[ApplicationName]")
            End If
        End SyncLock
        For Each identifier In identifiers
            ' Each identifier value must be Base64-shaped, because it is quoted straight into the
            ' query below.
            If Not Base64Pattern.IsMatch(identifier.Value) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "SystemIdentifiers[Value]")
            End If
        Next identifier
        ' The exclusion list, if any, holds identifier names that should not take part in the
        ' value search for this application.
        exclusions = SystemMatch.GetExcludeDemoIdentifiers(applicationName)
        Try
            If exclusions IsNot Nothing Then
                ServiceSupport.ReportError("Found query modifiers", TraceLevel.Verbose)
                index = 0
                ' This trims exclusions to the names that actually appear in identifiers, and
                ' index only moves forward when the current entry is kept. Example: identifiers A
                ' and B with exclusions {B, C} leaves {B}.
                Do
                    found = False
                    For Each identifier In identifiers
                        If identifier.Name = exclusions(index).ToString() Then
                            ServiceSupport.ReportError("Query modifier removing: " & identifier.Name, TraceLevel.Verbose)
                            found = True
                            Exit For
                        End If
                    Next identifier
                    If found Then
                        index = index + 1
                    Else
                        exclusions.RemoveAt(index)
                    End If
                Loop While index < exclusions.Count
            End If
        Catch ex As Exception
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidQueryTerm, ex, Nothing)
        End Try
        ' The outer query returns every stored identifier row of each install of this application
        ' whose install owns at least one matching value. The matching is done in the IN subquery
        ' whose WHERE is finished below.
        query.Append("SELECT SystemIdentifiers.Name, SystemIdentifiers.Value, UniqueInstalls.* FROM SystemIdentifiers INNER JOIN UniqueInstalls ON SystemIdentifiers.UniqueInstallGUID = UniqueInstalls.UniqueInstallGUID WHERE ((UniqueInstalls.ApplicationName='" & applicationName & "') AND (SystemIdentifiers.UniqueInstallGUID IN (SELECT DISTINCT SystemIdentifiers.UniqueInstallGUID FROM SystemIdentifiers INNER JOIN UniqueInstalls ON SystemIdentifiers.UniqueInstallGUID = UniqueInstalls.UniqueInstallGUID WHERE (")
        ' With no remaining exclusions, every supplied value is a search term. Example: values x
        ' and y give "(SystemIdentifiers.Value='x') OR (SystemIdentifiers.Value='y')".
        If exclusions Is Nothing OrElse exclusions.Count = 0 Then
            For Each identifier In identifiers
                If hasTerm Then
                    query.Append(" OR ")
                Else
                    hasTerm = True
                End If
                query.Append("(SystemIdentifiers.Value='" & identifier.Value & "')")
            Next identifier
            query.Append("))")
        Else
            added = False
            For Each identifier In identifiers
                ' Identifiers whose name is excluded are not searched on. If that leaves no term
                ' at all, the request is rejected with InvalidQueryTerm rather than run with an
                ' empty condition.
                If Not exclusions.Contains(identifier.Name) Then
                    If hasTerm Then
                        query.Append(" OR ")
                    Else
                        hasTerm = True
                    End If
                    query.Append("(SystemIdentifiers.Value='" & identifier.Value & "')")
                    added = True
                End If
            Next identifier
            If Not added Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidQueryTerm, DirectCast(Nothing, String()))
            End If
            ' These two parentheses close the subquery's WHERE and the IN clause; the pair
            ' appended after the If closes the IN condition and the outer WHERE.
            query.Append("))")
        End If
        query.Append("))")
        ServiceSupport.ReportError("GetValueSearchString: " & query.ToString(), TraceLevel.Verbose)
        Return query.ToString()
    End Function

    'Queries for table: UniqueInstalls.

    Friend Shared Function BuildInstallSearchQuery(ByVal codeGuid As String, ByVal uniqueInstallGuids As ArrayList) As String
        SyncLock NamePattern
            If Not NamePattern.IsMatch(codeGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock
        ' The INNER JOIN with SystemIdentifiers gives one row per identifier per install, so
        ' installs with no stored identifiers do not appear.
        Dim query As String = "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.InstallationDate, InstallationCodes.*, SystemIdentifiers.Name, SystemIdentifiers.Value FROM (InstallationCodes INNER JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID) INNER JOIN SystemIdentifiers ON UniqueInstalls.UniqueInstallGUID = SystemIdentifiers.UniqueInstallGUID WHERE ((UniqueInstalls.CodeGUID='" & codeGuid & "')"
        ' The install list narrows the result only when it holds between 1 and 1999 entries.
        ' Nothing, an empty list, or 2000 or more entries return all installs of the code.
        If uniqueInstallGuids IsNot Nothing AndAlso uniqueInstallGuids.Count > 0 AndAlso uniqueInstallGuids.Count < 2000 Then
            Dim filter As New StringBuilder
            filter.Append(" AND (")
            Dim first As Boolean = True
            For Each installGuid As String In uniqueInstallGuids
                If first = False Then
                    filter.Append(" OR ")
                Else
                    first = False
                End If
                filter.Append(" UniqueInstalls.UniqueInstallGUID = '")
                ' GUIDs in the list are not regex-checked, so they are quote-doubled instead
                ' before being placed in the literal.
                filter.Append(Replace(installGuid, "'", "''"))
                filter.Append("'")
            Next installGuid
            filter.Append(")")
            query = query & filter.ToString()
        End If
        query = query & ")"
        ServiceSupport.ReportError("GetInstallSearchString: " & query.ToString(), TraceLevel.Verbose)
        Return query
    End Function

    ''' <summary> Gets the part of the select command that gets the basic information for a code </summary>
    Friend Shared Function BuildInstallsForCodeQuery(ByVal codeGuid As String) As String
        SyncLock NamePattern
            If Not NamePattern.IsMatch(codeGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "InstallationCodes[CodeGUID]")
            End If
        End SyncLock
        ' Without the SystemIdentifiers join this returns exactly one row per install of the code.
        ' The count-based checks in MatchInstallation rely on that.
        Dim query As String = "SELECT UniqueInstalls.UniqueInstallGUID, UniqueInstalls.InstallationDate, InstallationCodes.* FROM (InstallationCodes INNER JOIN UniqueInstalls ON InstallationCodes.CodeGUID = UniqueInstalls.CodeGUID) WHERE (UniqueInstalls.CodeGUID='" & codeGuid & "')"
        ServiceSupport.ReportError("GetInstallSearchString2: " & query.ToString(), TraceLevel.Verbose)
        Return query
    End Function

    'Queries for table: CustomData.

    Friend Shared Function BuildCustomDataQuery(ByVal uniqueInstallGuid As String) As String
        SyncLock NamePattern
            If Not NamePattern.IsMatch(uniqueInstallGuid) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, "CustomData[UniqueInstallGUID]")
            End If
        End SyncLock
        ' One row is returned per custom entry of the install; an install without custom data
        ' gives an empty result, not an error.
        Return "SELECT CustomData.* from CustomData WHERE (UniqueInstallGUID = '" & uniqueInstallGuid & "')"
    End Function

    ''' <summary>
    ''' Attempts to find a demo matching the provided list of systemidentifiers, using the given matching algorithm.
    ''' Returns the UniqueInstallGUID of that install and the code it may be associated with.
    ''' Returns nothing if it's not found.
    ''' </summary>
    Friend Shared Function FindDemoMatch(ByVal applicationName As String, ByVal installs As DataSet, ByVal identifiers() As SystemIdentifierInfo, ByRef codeGuid As String, _
     ByVal algorithm As BuiltInMatchAlgorithms, ByVal entryType As DataEntryTypes) As String
        ' Only the first table is read. It must have UniqueInstallGUID, Name, Value and CodeGUID
        ' columns, with one row per stored identifier.
        Dim table As DataTable = installs.Tables(0)
        Dim view As New DataView(table)
        ' Sorting puts each install's rows next to each other, so comparing against the previous
        ' GUID collects each GUID once, in ascending order.
        view.Sort = "UniqueInstallGUID"
        Dim installGuid As String = Nothing
        Dim installGuids As New ArrayList
        Dim index, position As Integer
        For index = 0 To view.Count - 1
            Dim row As DataRowView = view(index)
            Dim rowGuid As String = row("UniqueInstallGUID").ToString()
            If rowGuid <> installGuid Then
                installGuids.Add(rowGuid)
                installGuid = rowGuid
            End If
        Next index
        ServiceSupport.ReportError("GetDemoMatch. Algorithm: " & algorithm.ToString(), TraceLevel.Verbose)
        view.Sort = Nothing
        ' Installs are tried in that sorted order and the first one SystemMatch.CheckDemoMatch
        ' accepts wins; later installs are never compared.
        For Each installGuid In installGuids
            view.RowFilter = "UniqueInstallGUID = '" & installGuid & " '"
            ServiceSupport.ReportError("Unique ID: " & installGuid & " count " & view.Count.ToString(), TraceLevel.Verbose)
            If view.Count > 0 Then
                Dim stored(view.Count - 1) As SystemIdentifierInfo
                For position = 0 To view.Count - 1
                    Dim row As DataRowView = view(position)
                    stored(position) = New SystemIdentifierInfo(row("Name").ToString(), row("Value").ToString())
                    ServiceSupport.ReportError(" Name: " & stored(position).Name & " value " & stored(position).Value, TraceLevel.Verbose)
                Next position
                ServiceSupport.ReportError("Value array", TraceLevel.Verbose)
                For Each identifier As SystemIdentifierInfo In identifiers
                    ServiceSupport.ReportError(" Name: " & identifier.Name & " value " & identifier.Value, TraceLevel.Verbose)
                Next identifier
                If SystemMatch.CheckDemoMatch(applicationName, identifiers, stored, algorithm, entryType) Then
                    ServiceSupport.ReportError("It's a match", TraceLevel.Verbose)
                    ' The code is read from the install's first row; a null CodeGUID becomes ""
                    ' through DBNull.ToString. When nothing matches, codeGuid is left as the
                    ' caller passed it.
                    codeGuid = view(0)("CodeGUID").ToString()
                    Return installGuid
                End If
            End If
        Next installGuid
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Success when the request matches an install of the code. Otherwise it returns
    ''' CodeReuseBlock or CodeReuseWarning according to how many installs the code already has.
    ''' codeInstalls supplies identifier rows per install; keyInstalls supplies one row per install.
    ''' </summary>
    Friend Shared Function MatchInstallation(ByVal applicationData As DataSet, ByVal codeInstalls As DataSet, ByVal keyInstalls As DataSet, ByVal code As InstallationCode2, ByVal identifiers() As SystemIdentifierInfo, ByRef uniqueInstallGuid As String, ByRef isInstallationMatch As Boolean, _
     ByVal algorithm As BuiltInMatchAlgorithms, ByRef installCount As Integer, ByVal entryType As DataEntryTypes, ByVal allowedInstalls As ArrayList) As SigningResults

        Dim index As Integer
        Dim rowGuid As String
        Dim view As DataView

        Dim codeTable As DataTable = codeInstalls.Tables(0)
        Dim keyTable As DataTable = keyInstalls.Tables(0)
        ' Both limits default to 1 when neither table has rows. Otherwise they come from the first
        ' row of codeTable, or failing that of keyTable.
        Dim warningCount As Integer = 1
        Dim blockCount As Integer = 1
        If codeTable.Rows.Count > 0 Then
            warningCount = CInt(codeTable.Rows(0)("WarningCount"))
            blockCount = CInt(codeTable.Rows(0)("BlockCount"))
        Else
            If keyTable.Rows.Count > 0 Then
                warningCount = CInt(keyTable.Rows(0)("WarningCount"))
                blockCount = CInt(keyTable.Rows(0)("BlockCount"))
            End If
        End If
        If codeTable.Rows.Count = 0 Then
            ' Without code rows, the count is the number of key rows, which hold one row per
            ' install of the code (BuildInstallsForCodeQuery).
            installCount = keyTable.Rows.Count
            ServiceSupport.ReportError("GetInstallMatch: No matching rows found for install key", TraceLevel.Info)
            ServiceSupport.ReportError("GetInstallMatch: Found " & installCount.ToString() & " other matching rows for install key", TraceLevel.Info)
            ' The block limit is tested before the warning limit, so a count that reaches both
            ' blocks. A negative warningCount turns the warning off. Example: blockCount 3,
            ' warningCount 2: a count of 2 warns, 3 blocks.
            If installCount >= blockCount Then
                Return SigningResults.CodeReuseBlock
            End If
            If (warningCount >= 0) AndAlso (installCount >= warningCount) Then
                Return SigningResults.CodeReuseWarning
            End If
            Return SigningResults.Success
        End If
        Dim applicationName As String = codeTable.Rows(0)("ApplicationName").ToString()
        Dim installGuid As String = Nothing
        Dim matched As New ArrayList
        Dim others As New ArrayList
        view = New DataView(codeTable)
        view.Sort = "UniqueInstallGUID"
        For index = 0 To view.Count - 1
            Dim row As DataRowView = view(index)
            rowGuid = row("UniqueInstallGUID").ToString()
            If rowGuid <> installGuid Then
                ' When allowedInstalls is Nothing, every install is a candidate. Otherwise
                ' installs not in the list are skipped, though their key rows still add to the
                ' count below.
                If allowedInstalls Is Nothing OrElse allowedInstalls.Contains(rowGuid) Then
                    matched.Add(rowGuid)
                    installGuid = rowGuid
                End If
            End If
        Next index
        ' Every key row whose install is not in matched is added. Key rows hold one row per
        ' install, so each other install is counted once.
        For Each row As DataRow In keyTable.Rows
            rowGuid = row("UniqueInstallGUID").ToString()
            If Not matched.Contains(rowGuid) Then
                others.Add(rowGuid)
            End If
        Next
        ' The count is the number of existing installs: candidates plus every other install known
        ' for the key. Example: 2 candidates and 1 other give 3.
        installCount = matched.Count + others.Count
        view.Sort = Nothing
        For Each installGuid In matched
            view.RowFilter = "UniqueInstallGUID = '" & installGuid & " '"
            ServiceSupport.ReportError("GetInstallMatch: Checking UniqueInstallGUID " & installGuid & " rows: " & view.Count.ToString(), TraceLevel.Verbose)
            If view.Count > 0 Then
                Dim stored(view.Count - 1) As SystemIdentifierInfo
                For index = 0 To view.Count - 1
                    Dim row As DataRowView = view(index)
                    stored(index) = New SystemIdentifierInfo(row("Name").ToString(), row("Value").ToString())
                Next index
                ' A demo match is tried before an installation match. isInstallationMatch is only
                ' ever set to True, so the caller's value stays as it was when no match or a demo
                ' match is found.
                If SystemMatch.CheckDemoMatch(applicationName, identifiers, stored, algorithm, entryType) = True Then
                    uniqueInstallGuid = installGuid
                    Return SigningResults.Success
                Else
                    If SystemMatch.CheckInstallationMatch(applicationName, identifiers, stored, algorithm, entryType) = True Then
                        uniqueInstallGuid = installGuid
                        isInstallationMatch = True
                        Return SigningResults.Success
                    End If
                End If
            End If
        Next installGuid
        ' No stored install matched, so the request counts as a new install and the reuse limits
        ' decide. Example: blockCount 2 with one non-matching install gives a count of 1, which
        ' then warns if warningCount is 1.
        If installCount >= blockCount Then
            Return SigningResults.CodeReuseBlock
        End If
        If (warningCount >= 0) AndAlso (installCount >= warningCount) Then
            Return SigningResults.CodeReuseWarning
        End If
        Return SigningResults.Success
    End Function

    'Commands related to the InstallationProcess

    Friend Shared Function RegisterInstallation(ByVal connection As IDbConnection, ByVal kind As ConnectionKind, ByVal application As DataSet, ByVal code As InstallationCode2, ByVal identifiers() As SystemIdentifierInfo, ByVal certificate As LicenseCertificate2, ByRef uniqueInstallGuid As String) As SigningResults

        Dim command As IDbCommand = connection.CreateCommand()

        Dim helper As DatabaseHelper = New DatabaseHelper(connection, kind)

        ' The new GUID is written to the ByRef argument before any insert runs, so the caller
        ' holds it even if an insert then throws.
        uniqueInstallGuid = System.Guid.NewGuid().ToString()
        ' Only the first row of the application's first table is read; the application name is
        ' quote-doubled when spliced into the insert.
        Dim applicationName As String = application.Tables(0).Rows(0)("ApplicationName").ToString()
        Dim demoDays As Integer = CInt(application.Tables(0).Rows(0)("DemoExpirationDays"))
        Dim sql As String
        ' Without a code, the install is stored with no CodeGUID; ReassignUniqueInstall can link
        ' it to a code later.
        If code Is Nothing Then
            sql = "INSERT INTO UniqueInstalls (UniqueInstallGUID, DemoExpiration, InstallationDate, ApplicationName) VALUES ('" & uniqueInstallGuid & "', '" & FormatDate(connection, certificate.CertificateExpirationDate) & "' , '" & FormatDate(connection, certificate.InstallationDate) & "' , '" & Replace(applicationName, "'", "''") & "')"
        Else
            sql = "INSERT INTO UniqueInstalls (UniqueInstallGUID, DemoExpiration, InstallationDate, CodeGUID, ApplicationName) VALUES ('" & uniqueInstallGuid & "', '" & FormatDate(connection, certificate.CertificateExpirationDate) & "' , '" & FormatDate(connection, certificate.InstallationDate) & " ' , '" & Replace(code.Guid, "'", "''") & "','" & Replace(applicationName, "'", "''") & "')"
        End If
        Try
            command.CommandText = sql
            ' The connection must already be open, because this method does not open it. The
            ' inserts are not wrapped in a transaction. An exception in the identifier loop leaves
            ' the UniqueInstalls row and any earlier identifier rows in place.
            command.ExecuteNonQuery()

            ' The three parameters are created once and reused. Each pass of the loop changes only
            ' the name and value, while the install GUID stays fixed, and the text is re-prepared
            ' against the same collection every time.
            Dim nameParameter As IDataParameter = helper.CreateParameter("nameparam", DbType.String, "")
            Dim valueParameter As IDataParameter = helper.CreateParameter("valueparam", DbType.String, "")
            Dim uniqueParameter As IDataParameter = helper.CreateParameter("uniqueparam", DbType.String, uniqueInstallGuid)
            ' Clearing first makes sure the identifier inserts see exactly these three parameters.
            command.Parameters.Clear()
            command.Parameters.Add(nameParameter)
            command.Parameters.Add(valueParameter)
            command.Parameters.Add(uniqueParameter)

            For Each identifier As SystemIdentifierInfo In identifiers
                nameParameter.Value = identifier.Name
                valueParameter.Value = identifier.Value
                Dim str As String = helper.PrepareCommandText("INSERT INTO SystemIdentifiers ([Name], [Value], UniqueInstallGUID) VALUES ( @nameparam, @valueparam, @uniqueparam )", command.Parameters)
                command.CommandText = str
                command.ExecuteNonQuery()
            Next identifier
        Finally
            ' The command and helper are disposed whether the inserts succeed or throw; any
            ' exception still reaches the caller, and Success is returned only when every insert
            ' ran.
            command.Dispose()
            helper.Dispose()
        End Try

        Return SigningResults.Success
    End Function

    ''' <summary> Relates an unspecified install to a code based on the application and installunique GUID </summary>
    ''' <param name="uniqueInstallGuid">Installunique GUID</param>
    ''' <param name="applicationName">Application name</param>
    ''' <param name="codeGuid">Code GUID to assign to </param>
    Friend Shared Sub ReassignUniqueInstall(ByVal connection As IDbConnection, ByVal uniqueInstallGuid As String, ByVal applicationName As String, ByVal codeGuid As String)
        Dim command As IDbCommand = connection.CreateCommand()
        ' The update is limited by both install GUID and application name, so a GUID belonging to
        ' another application is left unchanged. When no row matches, nothing is updated and no
        ' error is raised.
        Dim sql As String = ("UPDATE UniqueInstalls SET UniqueInstalls.CodeGUID = '" & Replace(codeGuid, "'", "''") & "' WHERE (((UniqueInstalls.UniqueInstallGUID)='" & Replace(uniqueInstallGuid, "'", "''") & "') AND ((UniqueInstalls.ApplicationName)='" & Replace(applicationName, "'", "''") & "'))")
        command.CommandText = sql
        command.ExecuteNonQuery()
        command.Dispose()
    End Sub

    ''' <summary>
    ''' SQL Server gets the unseparated yyyyMMdd form, which it reads the same way whatever its
    ''' language or date format setting is. ODBC and every other connection type get yyyy-MM-dd.
    ''' </summary>
    Private Shared Function FormatDate(ByVal connection As IDbConnection, ByVal value As DateTime) As String
        If TypeOf connection Is SqlConnection Then
            Return value.ToString("yyyyMMdd")
        End If
        If TypeOf connection Is OdbcConnection Then
            Return value.ToString("yyyy-MM-dd")
        End If
        Return value.ToString("yyyy-MM-dd")
    End Function

    Friend Shared Sub UpdateCodeUpdatesDate(ByVal helper As DatabaseHelper, ByVal codeGuid As String)
        ' An empty code GUID returns at once without touching the connection.
        If codeGuid = "" Then
            Return
        End If
        Dim connection As IDbConnection = helper.Connection
        Dim opened As Boolean = False
        Dim command As IDbCommand = helper.Connection.CreateCommand()
        ' The stamp is the local current time, bound as DbType.Date.
        Dim dateParameter As IDataParameter = helper.CreateParameter("newdate", DbType.Date, Now())
        Dim codeParameter As IDataParameter = helper.CreateParameter("code", DbType.String, codeGuid)
        command.Parameters.Add(dateParameter)
        command.Parameters.Add(codeParameter)
        Dim sql As String = helper.PrepareCommandText("UPDATE InstallationCodes SET  InstallationCodes.UpdatesDate = @newdate WHERE (InstallationCodes.CodeGUID = @code )", command.Parameters)
        command.CommandText = sql
        ' The connection is opened only if it was closed, and only a connection opened here is
        ' closed again, also when ExecuteNonQuery throws. A caller's open connection stays open.
        If connection.State = ConnectionState.Closed Then
            connection.Open()
            opened = True
        End If

        Try
            command.ExecuteNonQuery()
        Finally
            If opened = True Then
                connection.Close()
            End If
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Changes a demo expiration date for a single install.
    ''' </summary>
    Friend Shared Function UpdateDemoExpiration(ByVal connection As IDbConnection, ByVal helper As DatabaseHelper, ByVal uniqueInstallGuid As String, ByVal expiration As DateTime) As Boolean
        ' This method does not open the connection, so the caller must pass an open one.
        Dim command As IDbCommand = connection.CreateCommand()
        Dim dateParameter As IDataParameter = helper.CreateParameter("newdate", DbType.Date, expiration)
        Dim uniqueParameter As IDataParameter = helper.CreateParameter("unique", DbType.String, uniqueInstallGuid)
        command.Parameters.Add(dateParameter)
        command.Parameters.Add(uniqueParameter)

        Dim sql As String = helper.PrepareCommandText("UPDATE UniqueInstalls SET UniqueInstalls.DemoExpiration = @newdate WHERE (UniqueInstalls.UniqueInstallGUID = @unique )", command.Parameters)
        Dim affected As Integer
        command.CommandText = sql
        affected = command.ExecuteNonQuery()
        command.Dispose()
        ' True when at least one row changed; false means no install has that GUID. The command is
        ' disposed before the result is returned.
        Return affected > 0
    End Function

End Class
