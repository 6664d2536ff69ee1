' Brings a license server's database schema up to date: it creates the base tables on first run,
' and on later runs adds missing columns and tables. VerifyDatabase runs one-row SELECTs against a
' few tables. It treats an exception from a probe as the sign that a schema step is missing, and
' then calls MigrateCodeStarts or UpgradeSchema. CreateDatabase builds the base tables, then calls
' UpgradeSchema with noUpgrade set, so only the later tables are added. All methods share the
' connection, connection kind and DatabaseHelper passed to the constructor, and each method runs
' its statements on one IDbCommand whose CommandText is overwritten step by step.
Imports System.Text

''' <summary>
''' Allows server databases to update on startup of a new version.
''' </summary>
Public Class DBCreator

    ''' <summary>
    ''' Internal call by Service
    ''' </summary>
    Friend Function VerifyDatabase(Optional ByVal forceUpgrade As Boolean = False) As Boolean
        ' Declared outside the Try so that the Finally block can dispose it even when
        ' CreateCommand or a probe throws.
        Dim dbCommand As IDbCommand = Nothing

        Try
            dbCommand = _conn.CreateCommand

            Dim sb As New System.Text.StringBuilder
            ' ODBC connections use LIMIT 1 and the others use TOP 1; each probe reads at most one
            ' row, and only whether the query succeeds matters.
            If _db.IsOdbc Then
                sb.Append("SELECT UniqueInstalls.ID FROM UniqueInstalls LIMIT 1")
            Else
                sb.Append("SELECT TOP 1 UniqueInstalls.ID FROM UniqueInstalls")
            End If
            dbCommand.CommandText = sb.ToString

            ' If UniqueInstalls is missing, this throws straight to the outer Catch and the method
            ' returns False without trying any migration, so the base tables from CreateDatabase
            ' must already exist.
            dbCommand.ExecuteScalar()

            sb = New System.Text.StringBuilder
            If _db.IsOdbc Then
                sb.Append("SELECT InstallationCodes.CodeStart FROM InstallationCodes LIMIT 1")
            Else
                sb.Append("SELECT TOP 1 InstallationCodes.CodeStart FROM InstallationCodes")
            End If

            dbCommand.CommandText = sb.ToString
            ' When the CodeStart column is missing this SELECT fails and control goes to
            ' MigrateCodeStarts, which adds the column, fills it and then runs UpgradeSchema
            ' itself.
            Try
                _probeResult = dbCommand.ExecuteScalar
            Catch ex As Exception
                ' If MigrateCodeStarts throws, the exception leaves this inner Catch, reaches the
                ' outer Catch, and the method returns False.
                MigrateCodeStarts(dbCommand) 'If upgraded already, this will throw.
            End Try

            ' ServerMetaData is created only by UpgradeSchema, so a failing probe here means that
            ' upgrade step has not run yet.
            If _db.IsOdbc Then
                dbCommand.CommandText = "SELECT ServerMetaData.ID FROM ServerMetaData LIMIT 1"
            Else
                dbCommand.CommandText = "SELECT TOP 1 ServerMetaData.ID FROM ServerMetaData"
            End If

            ' forceUpgrade skips the probe and runs the upgrade unconditionally; because every
            ' step in UpgradeSchema catches its own error, rerunning it on a current schema only
            ' logs warnings.
            If forceUpgrade Then
                UpgradeSchema(dbCommand, False)
            Else


                Try
                    _probeResult = dbCommand.ExecuteScalar
                Catch ex As Exception
                    'We had a table verification error, try upgrading the database.
                    UpgradeSchema(dbCommand, False)
                End Try
            End If


            If Not (dbCommand Is Nothing) Then
                dbCommand.Dispose()
            End If

            ' Returns True even when some upgrade steps failed, since UpgradeSchema logs those as
            ' warnings and swallows them.
            Return True

        Catch ex As Exception
            ' Any unhandled error is logged at Error level, and the caller gets False instead of
            ' an exception.
            ServiceSupport.ReportError("Verify Database error", ex, TraceLevel.Error)

            Return False
        Finally
            If Not (dbCommand Is Nothing) Then
                dbCommand.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' dbs supplies the dialect-specific SQL fragments and the IsOdbc flag; conn and conntype are
    ''' also kept so that MigrateCodeStarts can build its own helper.
    ''' </summary>
    Friend Sub New(ByVal conn As IDbConnection, ByVal conntype As ConnectionKind, ByVal dbs As DatabaseHelper)
        _conn = conn
        _connType = conntype
        _db = dbs
    End Sub

    ''' <summary>
    ''' Internal call by Service
    ''' </summary>
    ''' <param name="dbCommand"></param>
    Friend Sub MigrateCodeStarts(ByVal dbCommand As IDbCommand)
        ' The column is added with an empty-string default so that existing rows satisfy NOT NULL
        ' before the loop below fills in real values.
        Dim sb As New StringBuilder()
        sb.Append("ALTER TABLE InstallationCodes")
        sb.Append(" ADD CodeStart varchar(5) NOT NULL DEFAULT ''")
        dbCommand.CommandText = sb.ToString
        dbCommand.ExecuteNonQuery()

        ' A separate DatabaseHelper over the same connection and kind builds the data adapter; it
        ' is disposed once the rows are written back, while the shared _db stays in use.
        Dim DB As New DatabaseHelper(_conn, _connType)
        Dim sqlcmd As String = "SELECT InstallationCodes.CodeGUID, InstallationCodes.CodeStart, InstallationCodes.ApplicationName, InstallationCodes.ID FROM InstallationCodes"
        ' The row set carries ID and CodeStart together, and da.Update later writes the changed
        ' CodeStart values back through this adapter.
        Dim da As IDataAdapter = DB.CreateDataAdapter(sqlcmd, False)

        Dim ds As New DataSet
        da.Fill(ds)

        For Each dr As DataRow In ds.Tables(0).Rows
            ' Single quotes in the name are doubled for the SQL literal, so an application named
            ' App's is matched as 'App''s'.
            Dim appcmd As String = "SELECT Application.ApplicationPassword From Application WHERE (ApplicationName = '" & dr!ApplicationName.ToString.Replace("'", "''") & "')"

            dbCommand.CommandText = appcmd
            Dim apppass As String = dbCommand.ExecuteScalar.ToString

            ' CodeGUID is stored as text and parsed back into a Guid; a stored value not in Guid
            ' format makes this constructor throw and ends the migration.
            Dim guid As Guid = New Guid(dr!CodeGUID.ToString)
            Dim code As New InstallationCode2(guid)
            ' CodeStart keeps the first five characters of the string the code object returns for
            ' the application password, matching the varchar(5) column; a result shorter than five
            ' characters makes Substring throw.
            dr("CodeStart") = code(apppass).Substring(0, 5)

        Next

        ' Pushes every modified CodeStart to the database in one call; Clear then drops the
        ' in-memory rows.
        da.Update(ds)
        ds.Clear()

        DB.Dispose()

        ' The migration ends by running the full upgrade, so the later columns and tables are
        ' added in the same pass.
        UpgradeSchema(dbCommand, False)
    End Sub

    ''' <summary>
    ''' Internal call by Service
    ''' </summary>
    Friend Sub UpgradeSchema(ByVal dbCommand As IDbCommand, ByVal noUpgrade As Boolean)

        'Upgrade commands vary by database. In general each table alteration in a different 
        'command and the result ignored

        'Upgrade the columns to Unicode.
        If Not noUpgrade Then
            ' Skipped when noUpgrade is True, because CreateDatabase already creates these columns
            ' in their final form. One Try covers all nine ALTERs, so the first failure skips the
            ' rest; for example, if the first Application ALTER fails, the InstallationCodes and
            ' CustomData columns stay unchanged.
            Try
                dbCommand.CommandText = String.Format("ALTER TABLE Application ALTER COLUMN ApplicationDescription {0} NULL", _db.GetSizedStringType(255))
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "ALTER TABLE Application ALTER COLUMN WarningCount smallint NOT NULL"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "ALTER TABLE Application ALTER COLUMN BlockCount smallint NOT NULL"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = String.Format("ALTER TABLE Application ALTER COLUMN SignatureKey {0} NOT NULL", _db.GetMemoType)
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = String.Format("ALTER TABLE Application ALTER COLUMN Identifiers {0} NULL", _db.GetMemoType)
                dbCommand.ExecuteNonQuery()

                dbCommand.CommandText = String.Format("ALTER TABLE InstallationCodes ALTER COLUMN UserDefined {0} NULL", _db.GetSizedStringType(255))
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "ALTER TABLE InstallationCodes ALTER COLUMN WarningCount smallint NOT NULL"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "ALTER TABLE InstallationCodes ALTER COLUMN BlockCount smallint NOT NULL"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = String.Format("ALTER TABLE CustomData ALTER COLUMN CustomValue {0} NULL", _db.GetSizedStringType(255))
                dbCommand.ExecuteNonQuery()
            Catch ex As Exception
                'Already upgraded to Unicode
                ServiceSupport.ReportError("Unable to alter column definitions to Unicode: ", ex, TraceLevel.Warning)
            End Try

            ' Both columns are added in one statement, so if either already exists the whole ALTER
            ' fails and the UPDATE is skipped, leaving existing DefaultCompareAlgorithm values
            ' untouched. After a successful add, existing applications get algorithm 1 rather than
            ' the column default of 0.
            Try
                'Add the new SubscriptionExpirationDays and DefaultAlgorithms fields to the Application table
                dbCommand.CommandText = "ALTER TABLE Application ADD SubscriptionExpirationDays int NOT NULL DEFAULT 0, DefaultCompareAlgorithm smallint NOT NULL DEFAULT 0"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "UPDATE Application SET DefaultCompareAlgorithm = 1, SubscriptionExpirationDays = 0"
                dbCommand.ExecuteNonQuery()
            Catch ex As Exception
                'Already upgraded
                ServiceSupport.ReportError("Unable to add Column SubscriptionExpirationDays/DefaultCompareAlgorithm - may already exist?: ", ex, TraceLevel.Warning)
            End Try

            ' As above, the UPDATE runs only when the ALTER succeeds; it sets DisableKey to 0 on
            ' every existing row, the same value as the column default.
            Try
                'Add the new SubscriptionExpirationDate, UpdatesDate, DisableKey to the InstallationCodes table
                dbCommand.CommandText = "ALTER TABLE InstallationCodes ADD SubscriptionExpirationDate datetime NULL, UpdatesDate datetime NULL, DisableKey bit NOT NULL DEFAULT 0"
                dbCommand.ExecuteNonQuery()
                dbCommand.CommandText = "UPDATE InstallationCodes SET DisableKey = 0"
                dbCommand.ExecuteNonQuery()
            Catch ex As Exception
                'Already upgraded
                ServiceSupport.ReportError("Unable to add Columns SubscriptionExpirationDate, UpdatesDate, DisableKey - may already exist?: ", ex, TraceLevel.Warning)
            End Try
        End If


        ' Everything from here on runs even when noUpgrade is True. Each CREATE has its own Try,
        ' so a table that already exists only logs a warning and the next step still runs.
        Try
            'try add extension table
            Dim sb As New StringBuilder
            sb.Append("CREATE TABLE Extensions ( ")
            ' GetAutoIncrementKeyword supplies the current dialect's auto-number clause for the
            ' primary key.
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            sb.Append(String.Format("ObjectName {0} NOT NULL", _db.GetSizedStringType(255)))
            sb.Append(")")

            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()
        Catch ex As Exception
            'Probably already exists
            ServiceSupport.ReportError("Unable to add Table Extensions - may already exist?: ", ex, TraceLevel.Warning)
        End Try

        Try
            ' The index is created in a separate step; it fails with a warning if it already
            ' exists or if the table could not be created.
            dbCommand.CommandText = "CREATE INDEX exindex ON Extensions(ObjectName)"
            dbCommand.ExecuteNonQuery()
        Catch ex As Exception
            'Probably already exists
            ServiceSupport.ReportError("Unable to create ObjectName index on Extensions: ", ex, TraceLevel.Warning)
        End Try

        ' VerifyDatabase probes this table, so once it exists, later startups skip UpgradeSchema
        ' unless forceUpgrade is set.
        Try
            'try add metadata
            Dim sb As New StringBuilder
            sb.Append("CREATE TABLE ServerMetaData ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            sb.Append("Extension int NOT NULL,")
            sb.Append("ApplicationName varchar(50) NOT NULL,")
            ' KeyValue gets the icindex index below so that lookups by key value do not scan the
            ' whole table.
            sb.Append(String.Format("KeyValue {0} NOT NULL,", _db.GetSizedStringType(40)))
            sb.Append(String.Format("MetaName {0} NOT NULL,", _db.GetSizedStringType(64)))
            sb.Append(String.Format("MetaValue {0} NOT NULL,", _db.GetMemoType))
            sb.Append(String.Format("DataType {0} NOT NULL,", _db.GetSizedStringType(255)))
            sb.Append("Embed bit NOT NULL DEFAULT 0")
            sb.Append(")")

            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()
        Catch ex As Exception
            'Probably already exists
            ServiceSupport.ReportError("Unable to add Table ServerMetaData - may already exist?: ", ex, TraceLevel.Warning)
        End Try

        Try
            dbCommand.CommandText = "CREATE INDEX icindex ON ServerMetaData(KeyValue)"
            dbCommand.ExecuteNonQuery()
        Catch ex As Exception
            'Probably already exists
            ServiceSupport.ReportError("Unable to create KeyValue index on ServerMetaData: ", ex, TraceLevel.Warning)
        End Try

        ' The certificate table is created without any index.
        Try
            Dim sb As New StringBuilder
            sb.Append("CREATE TABLE ServerLicenseCertificates ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            sb.Append(String.Format("CertificateName {0} NOT NULL,", _db.GetSizedStringType(255)))
            sb.Append(String.Format("CertificateData {0} NOT NULL", _db.GetMemoType))
            sb.Append(")")

            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()
        Catch ex As Exception
            'Probably already exists
            ServiceSupport.ReportError("Unable to add Table ServerMetaData - may already exist?: ", ex, TraceLevel.Warning)
        End Try


    End Sub

    ''' <summary>
    ''' Creates the SQL tables required.
    ''' </summary>
    Friend Sub CreateDatabase()
        ' Unlike VerifyDatabase, this method logs and then rethrows any failure; tables created
        ' before the failure remain, so a second run fails on its first CREATE.
        Dim dbCommand As IDbCommand = Nothing

        Try
            dbCommand = _conn.CreateCommand

            'Create the Application table

            Dim sb As StringBuilder

            sb = New StringBuilder
            sb.Append("CREATE TABLE Application ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            ' ApplicationName is unique, so the password lookup by name in MigrateCodeStarts
            ' matches at most one row.
            sb.Append("ApplicationName varchar(50) NOT NULL UNIQUE,")
            sb.Append(String.Format("ApplicationDescription {0} NULL,", _db.GetSizedStringType(255)))
            sb.Append("WarningCount smallint NOT NULL,")
            sb.Append("BlockCount smallint NOT NULL,")
            sb.Append("DemoExpirationDays smallint NULL,")
            sb.Append("ApplicationPassword varchar(50) NOT NULL,")
            sb.Append(String.Format("SignatureKey {0} NOT NULL,", _db.GetMemoType))
            sb.Append(String.Format("Identifiers {0} NULL,", _db.GetMemoType))
            sb.Append("SubscriptionExpirationDays int NOT NULL DEFAULT 0,")
            sb.Append("DefaultCompareAlgorithm int NOT NULL DEFAULT 0")
            sb.Append(")")

            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            'Create the InstallationCodes table

            'besides obvious fields, also contains
            'WarningCount (short)
            'BlockCount (short)
            'UserDefined (255 chars, nullable)
            'CodeStart (varchar(5)

            sb = New StringBuilder
            sb.Append("CREATE TABLE InstallationCodes ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            ' CodeGUID is stored as text of up to 40 characters and is parsed back into a Guid by
            ' MigrateCodeStarts.
            sb.Append("CodeGUID varchar(40) UNIQUE NOT NULL,")
            sb.Append("ApplicationName nvarchar(50) NOT NULL,")
            sb.Append("WarningCount smallint NOT NULL,")
            sb.Append("BlockCount smallint NOT NULL,")
            sb.Append(String.Format("UserDefined {0} NULL,", _db.GetSizedStringType(255)))
            ' CodeStart is created here directly, so on a new database the CodeStart probe in
            ' VerifyDatabase succeeds and MigrateCodeStarts never runs.
            sb.Append("CodeStart varchar(5) NOT NULL,")
            sb.Append("SubscriptionExpirationDate datetime NULL,")
            sb.Append("UpdatesDate datetime NULL,")
            sb.Append("DisableKey bit NOT NULL default 0")
            sb.Append(")")

            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE TABLE SystemIdentifiers ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            ' Name and Value go through QuoteIdentifier because they can clash with reserved words
            ' in some SQL dialects.
            sb.Append(String.Format("{0} varchar(50) NOT NULL,", _db.QuoteIdentifier("Name")))
            sb.Append(String.Format("{0} varchar(64) NOT NULL,", _db.QuoteIdentifier("Value")))
            sb.Append("UniqueInstallGUID varchar(40) NOT NULL")
            sb.Append(")")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append(String.Format("CREATE INDEX valueindex ON SystemIdentifiers({0})", _db.QuoteIdentifier("Value")))
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE INDEX uigindex ON SystemIdentifiers(UniqueInstallGUID)")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE TABLE UniqueInstalls ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            sb.Append("UniqueInstallGUID varchar(40) NOT NULL,")
            sb.Append("DemoExpiration datetime,")
            sb.Append("InstallationDate datetime,")
            sb.Append("CodeGUID varchar(40) NULL,")
            sb.Append("ApplicationName varchar(50) NOT NULL")
            sb.Append(")")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE INDEX uigindex ON UniqueInstalls(UniqueInstallGUID)")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE INDEX cgindex ON UniqueInstalls(CodeGUID)")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE TABLE CustomData ( ")
            sb.Append(String.Format("ID int {0} PRIMARY KEY,", _db.GetAutoIncrementKeyword))
            sb.Append("CustomName varchar(64) NOT NULL,")
            sb.Append(String.Format("CustomValue {0} NOT NULL,", _db.GetSizedStringType(255)))
            sb.Append("UniqueInstallGUID varchar(40) NOT NULL")
            sb.Append(")")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            sb = New StringBuilder
            sb.Append("CREATE INDEX uigindex ON CustomData(UniqueInstallGUID)")
            dbCommand.CommandText = sb.ToString
            dbCommand.ExecuteNonQuery()

            ' noUpgrade is True here because the tables above already have the upgraded columns;
            ' only Extensions, ServerMetaData, ServerLicenseCertificates and their indexes are
            ' added.
            UpgradeSchema(dbCommand, True)
        Catch ex As Exception
            ServiceSupport.ReportError("Error creating database tables", ex, TraceLevel.Error)

            ' The exception is rethrown so that the caller knows table creation failed.
            Throw ex
        Finally
            If Not (dbCommand Is Nothing) Then
                dbCommand.Dispose()
            End If
        End Try

    End Sub

    Private _conn As IDbConnection
    Private _connType As ConnectionKind
    Private _db As DatabaseHelper
    ''' <summary>
    ''' Holds the probe results; only whether a probe succeeds matters, and this class never reads
    ''' the value.
    ''' </summary>
    Private _probeResult As Object ' just to let it reside in memory until this object goes out of scope

End Class
