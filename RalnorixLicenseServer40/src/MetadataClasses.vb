''' <summary>
''' Stores and reads named metadata values in the ServerMetaData table, keyed by extension,
''' application name and key value, and hides the differences between three database kinds behind
''' DatabaseHelper. ServerMetadata builds each query from helper parameters and passes the text
''' through PrepareCommandText. It then fills a DataSet through an adapter from CreateDataAdapter
''' and writes changes back with Update, which relies on the command builder that call attaches.
''' Strings are stored as they are and other values as DictionarySerializer XML, tagged with their
''' lowercased full type name so that reads can deserialize them. The helper keeps only one adapter
''' and builder alive, and each new adapter disposes the previous one, so the writers call Update
''' before using the helper again.
''' </summary>
Friend Class ServerMetadata
    Implements IDisposable

    ''' <summary>
    ''' Every method here uses this helper's connection, commands and adapters; Dispose closes and
    ''' disposes it whichever constructor supplied it.
    ''' </summary>
    Private mDBS As DatabaseHelper
    Private mDisposed As Boolean

    Public Sub New(dbs As DatabaseHelper)

        mDBS = dbs

    End Sub

    ''' <summary>
    ''' Opens its own connection to the given license store
    ''' </summary>
    ''' <param name="cnt"></param>
    ''' <remarks></remarks>
    Public Sub New(cnt As LicenseStore)
        ' The connection string and kind come from the store, and the same kind goes to the helper
        ' so that its provider classes match the connection.
        mDBS = New DatabaseHelper(DatabaseHelper.CreateConnection(cnt.ConnectionString, cnt.ConnectionType), cnt.ConnectionType)
        ' The connection is opened here and stays open until Dispose closes it.
        mDBS.Connection.Open()
    End Sub

    ''' <summary>
    ''' Looks up the Extensions row whose ObjectName equals objname and returns its first column as
    ''' an Integer. When no row exists, it returns -1 if add is False, and otherwise inserts a row
    ''' and returns the first column of the stored row.
    ''' </summary>
    Public Function GetOrCreateExtension(objname As String, add As Boolean) As Integer
        Dim pobjectname = mDBS.CreateParameter("objectnameinfo", DbType.String, objname)
        Dim icmd = mDBS.CreateCommand()
        icmd.Parameters.Add(pobjectname)
        icmd.CommandText = mDBS.PrepareCommandText("SELECT * FROM Extensions WHERE(Extensions.ObjectName = @objectnameinfo)", icmd.Parameters)

        Dim da As IDataAdapter = mDBS.CreateDataAdapter(icmd)
        Dim ds As New DataSet()
        Dim rows As Integer = da.Fill(ds)

        If rows = 0 Then
            If Not add Then
                Return -1
            End If

            ' The new row sets only ObjectName and leaves the first column for the database to
            ' fill, which is why the table is read again after Update.
            Dim dr = ds.Tables(0).NewRow()

            dr("ObjectName") = objname
            ds.Tables(0).Rows.Add(dr)

            ' Update uses the insert command generated by the command builder that
            ' CreateDataAdapter attached to this adapter.
            da.Update(ds)
            'reload
            ds = New DataSet()
            ' Refilling with the same adapter reruns the ObjectName query, so Rows(0) is the row
            ' just stored.
            da.Fill(ds)
        End If

        ' If several rows share the name, only the first one returned is used.
        Return CInt(ds.Tables(0).Rows(0)(0))
    End Function


    ''' <summary>
    ''' Gets the metadata for the given license using the given origin
    ''' </summary>
    ''' <param name="origin">The product ID identifying origin. 
    ''' Value is >=0 to match the extension, negative for any origin</param>
    ''' <param name="appname">The application identifier used to further categorize the metadata.</param>
    ''' <param name="keyvalue">the key value. This string value is in addition to the license key and is
    ''' used to further categorize the metadata.</param>
    ''' <remarks></remarks>
    Public Sub LoadServerMetaData(origin As Integer, appname As String, keyvalue As String, ByRef embedmeta As IDictionary, ByRef servermeta As IDictionary)

        ' Both output dictionaries are replaced by new Hashtables even when no rows match, so
        ' callers never get Nothing back; each row goes to embedmeta or servermeta according to
        ' its Embed column.
        Dim qextension = mDBS.CreateParameter("pextension", DbType.Int32, origin)
        Dim qappname = mDBS.CreateParameter("papplicationName", DbType.String, appname)
        Dim qkeyvalue = mDBS.CreateParameter("pkeyValue", DbType.String, keyvalue)

        Dim icmd = mDBS.CreateCommand()

        ' With a negative origin, both the condition and the extension parameter are left out.
        ' OleDb and Odbc bind parameters by position, so an unused parameter would shift the
        ' values.
        If origin >= 0 Then
            icmd.Parameters.Add(qextension)
        End If

        icmd.Parameters.Add(qappname)
        icmd.Parameters.Add(qkeyvalue)

        Dim sql As String
        If origin >= 0 Then
            sql = "SELECT * FROM ServerMetaData WHERE(ServerMetaData.Extension = @pextension AND " +
         "ServerMetaData.ApplicationName = @papplicationName AND ServerMetaData.KeyValue = @pkeyValue)"
        Else
            sql = "SELECT * FROM ServerMetaData WHERE(ServerMetaData.ApplicationName = @papplicationName AND " +
         "ServerMetaData.KeyValue = @pkeyValue)"
        End If

        icmd.CommandText = mDBS.PrepareCommandText(sql, icmd.Parameters)

        Dim da As IDataAdapter = mDBS.CreateDataAdapter(icmd)

        Dim ds As New DataSet()

        Dim count = da.Fill(ds)

        embedmeta = New Hashtable
        servermeta = New Hashtable

        Dim dr As DataRow
        ' Each value is rebuilt from MetaValue: "system.string" rows are taken as stored and all
        ' others are deserialized using the stored type name. A deserialization error is not
        ' caught here and leaves the method.
        For Each dr In ds.Tables(0).Rows
            Dim tp As String = dr("DataType").ToString.ToLower
            Dim [obj] As Object

            If tp = "system.string" Then
                [obj] = dr("MetaValue")
            Else
                [obj] = DictionarySerializer.XmlDeserialize(dr("MetaValue").ToString, tp)
            End If

            ' Hashtable.Add throws on a key already present. A second row with the same MetaName,
            ' which can happen when a negative origin matches several extensions, is therefore
            ' reported and skipped, and the first one read is kept.
            Try
                If CBool(dr("Embed")) Then
                    embedmeta.Add(dr("MetaName").ToString, [obj])
                Else
                    servermeta.Add(dr("MetaName").ToString, [obj])
                End If
            Catch ex As Exception
                ServiceSupport.ReportError("GetServerMetadata - duplicate MetaName found " & dr("MetaName").ToString, ex, TraceLevel.Error)

            End Try
        Next


    End Sub

    ''' <summary>
    ''' Unlike LoadServerMetaData, a negative origin is used here as a literal filter value. The
    ''' method returns Nothing when no row matches or deserialization fails, and in that case embed
    ''' is left unchanged.
    ''' </summary>
    Public Function GetServerMetaVariable(origin As Integer, appname As String, keyvalue As String, MetaName As String, ByRef embed As Boolean) As Object
        ' Throws ArgumentException before any query if appname, keyvalue or MetaName is empty.
        ValidateMetadataDBParameters(appname, keyvalue, MetaName)

        Dim qextension = mDBS.CreateParameter("pextension", DbType.Int32, origin)
        Dim qappname = mDBS.CreateParameter("papplicationName", DbType.String, appname)
        Dim qkeyvalue = mDBS.CreateParameter("pkeyValue", DbType.String, keyvalue)
        Dim qmetaname = mDBS.CreateParameter("pmetaname", DbType.String, MetaName)

        Dim icmd = mDBS.CreateCommand()

        icmd.Parameters.Add(qextension)
        icmd.Parameters.Add(qappname)
        icmd.Parameters.Add(qkeyvalue)
        icmd.Parameters.Add(qmetaname)

        icmd.CommandText = mDBS.PrepareCommandText("SELECT * FROM ServerMetaData WHERE(ServerMetaData.Extension = @pextension AND " +
         "ServerMetaData.ApplicationName = @papplicationName AND ServerMetaData.KeyValue = @pkeyValue AND ServerMetaData.MetaName = @pmetaname)", icmd.Parameters)

        Dim da As IDataAdapter = mDBS.CreateDataAdapter(icmd)

        Dim ds As New DataSet()

        Dim rows As Integer = da.Fill(ds)

        If rows = 0 Then
            Return Nothing
        End If

        ' Only the first matching row is read.
        Dim dr As DataRow = ds.Tables(0).Rows(0)

        Dim tp As String = dr("DataType").ToString.ToLower
        Dim [obj] As Object

        If tp = "system.string" Then
            [obj] = dr("MetaValue")
        Else
            ' A failed deserialization is reported and turned into Nothing, the same result as a
            ' missing row.
            Try
                [obj] = DictionarySerializer.XmlDeserialize(dr("MetaValue").ToString, tp)
            Catch ex As Exception
                ServiceSupport.ReportError("Unable to serialize item " & dr("MetaName").ToString, ex, TraceLevel.Error)
                Return Nothing
            End Try
        End If

        embed = CBool(dr("embed"))
        Return [obj]

    End Function

    ''' <summary>
    ''' Replaces the metadata stored for the given origin, application and key value
    ''' with the contents of the two dictionaries.
    ''' </summary>
    ''' <param name="origin">The product ID identifying origin.</param>
    ''' <param name="appname">The application identifier used to further categorize the metadata.</param>
    ''' <param name="keyvalue">the key value. This string value is in addition to the license key and is
    ''' used to further categorize the metadata.</param>
    ''' <remarks>Stored entries that are in neither dictionary are deleted.</remarks>
    Public Sub SaveServerMetaData(origin As Integer, appname As String, keyvalue As String, _
                                  embedmeta As IDictionary, servermeta As IDictionary, _
                                  licenseid As String)

        ' Makes the stored rows for one extension, application and key value match the two
        ' dictionaries in three passes: existing rows are marked for update or deletion, deletions
        ' are applied, then entries with no stored row are added. For example, stored rows A
        ' (embedded) and B (server), with embedmeta {A, C} and an empty servermeta, leave A
        ' updated, B deleted and C added with Embed True.
        Dim qextension = mDBS.CreateParameter("pextension", DbType.Int32, origin)
        Dim qappname = mDBS.CreateParameter("papplicationName", DbType.String, appname)
        Dim qkeyvalue = mDBS.CreateParameter("pkeyValue", DbType.String, keyvalue)

        Dim cmd As IDbCommand = mDBS.CreateCommand()

        cmd.Parameters.Add(qextension)
        cmd.Parameters.Add(qappname)
        cmd.Parameters.Add(qkeyvalue)

        cmd.CommandText = mDBS.PrepareCommandText("SELECT * FROM ServerMetaData WHERE(ServerMetaData.Extension = @pextension AND " +
         "ServerMetaData.ApplicationName = @papplicationName AND ServerMetaData.KeyValue = @pkeyValue)", cmd.Parameters)

        Dim da As IDataAdapter = mDBS.CreateDataAdapter(cmd)

        Dim ds As New DataSet()

        Dim rows = da.Fill(ds)

        'Use two sets of the dictionary, embedded and not

        'collection of rows to be changed. We don't change
        'any rows until all of the handling is done
        Dim delrows As New List(Of DataRow)
        ' Holds the names whose stored row was matched; the add pass skips them so they are not
        ' inserted twice.
        Dim updatedEmbedNames As New List(Of String)

        Dim updatedServerNames As New List(Of String)

        For Each dr As DataRow In ds.Tables(0).Rows
            Dim mname As String = dr("MetaName").ToString
            Dim embedded As Boolean = CBool(dr("Embed"))
            Dim obj As IDictionary

            ' A row is matched only against the dictionary of its own Embed kind. A name that
            ' moved from servermeta to embedmeta therefore has its old row deleted and a new
            ' embedded row added.
            If embedded Then
                obj = embedmeta
            Else
                obj = servermeta
            End If

            If obj.Contains(mname) Then
                'update needed
                If embedded Then
                    updatedEmbedNames.Add(mname)
                Else
                    updatedServerNames.Add(mname)
                End If

                ' Type names are lowercased full names; for example, an Integer value is stored as
                ' "system.int32", the same form the readers compare against.
                Dim tp As String = obj(mname).GetType.FullName.ToLower
                Dim val As String
                If tp = "system.string" Then
                    val = obj(mname).ToString()
                Else
                    val = DictionarySerializer.XmlSerialize(obj(mname))
                End If

                ' Columns are written only when the type or text differs, so an unchanged row
                ' stays Unchanged and adds nothing to HasChanges.
                If Not (dr("DataType").ToString() = tp AndAlso dr("MetaValue").ToString = val) Then
                    dr("DataType") = tp
                    dr("MetaValue") = val
                End If

            Else
                'delete needed
                delrows.Add(dr)
            End If
        Next

        For Each drow In delrows
            drow.Delete()
        Next

        ' Pass 0 adds new server entries and pass 1 adds new embedded entries, each checked
        ' against its own list of matched names.
        For i = 0 To 1

            Dim ht As IDictionary
            Dim names As List(Of String)
            Dim embed As Boolean

            If i = 1 Then
                embed = True
            Else
                embed = False
            End If

            If embed Then
                ht = embedmeta
                names = updatedEmbedNames
            Else
                ht = servermeta
                names = updatedServerNames
            End If

            For Each item In ht

                Dim entry As DictionaryEntry = item

                Dim k = entry.Key.ToString()

                ' Keys are compared through ToString, matching how MetaName was read from the
                ' stored rows.
                If names.Contains(k) = False Then

                    'Another object type to be added to the row
                    Dim tp As String = entry.Value.GetType.FullName.ToLower
                    Dim dr As DataRow = ds.Tables(0).NewRow()
                    dr("Extension") = origin
                    dr("ApplicationName") = appname
                    dr("KeyValue") = keyvalue
                    dr("MetaName") = entry.Key
                    If tp = "system.string" Then
                        dr("MetaValue") = entry.Value.ToString()
                    Else
                        dr("MetaValue") = DictionarySerializer.XmlSerialize(entry.Value)
                    End If
                    dr("DataType") = tp

                    dr("Embed") = embed
                    ds.Tables(0).Rows.Add(dr)
                End If
            Next
        Next

        ' Without changes, nothing is written and the update date is left alone. Update runs first
        ' because any later CreateDataAdapter call on the helper disposes this adapter.
        If ds.HasChanges Then
            da.Update(ds)

            LicenseQueries.UpdateCodeUpdatesDate(mDBS, licenseid)
        End If

    End Sub

    ''' <summary>
    ''' Writes or removes one value. With a matching row, Nothing deletes it and any other value
    ''' overwrites it; with no row, a value is inserted and Nothing does nothing. The Embed flag is
    ''' part of the match, so the same name with the other flag gets a separate row.
    ''' </summary>
    Public Sub SetServerMetaVariable(origin As Integer, appname As String, keyvalue As String, _
                                    MetaName As String, obj As Object, embed As Boolean, licenseid As String)

        ValidateMetadataDBParameters(appname, keyvalue, MetaName)


        Dim qextension = mDBS.CreateParameter("pextension", DbType.Int32, origin)
        Dim qappname = mDBS.CreateParameter("papplicationName", DbType.String, appname)
        Dim qkeyvalue = mDBS.CreateParameter("pkeyvalue", DbType.String, keyvalue)
        Dim qmetaname = mDBS.CreateParameter("pmetaname", DbType.String, MetaName)
        Dim qembed = mDBS.CreateParameter("pembed", DbType.Boolean, embed)

        Dim icmd = mDBS.CreateCommand()

        icmd.Parameters.Add(qextension)
        icmd.Parameters.Add(qappname)
        icmd.Parameters.Add(qkeyvalue)
        icmd.Parameters.Add(qmetaname)
        icmd.Parameters.Add(qembed)


        icmd.CommandText = mDBS.PrepareCommandText("SELECT * FROM ServerMetaData WHERE(ServerMetaData.Extension = @pextension AND " +
         "ServerMetaData.ApplicationName = @papplicationName AND ServerMetaData.KeyValue = @pkeyvalue AND " +
         "ServerMetaData.MetaName = @pmetaname AND ServerMetaData.Embed = @pembed)", icmd.Parameters)

        Dim da As IDataAdapter = mDBS.CreateDataAdapter(icmd)
        Dim ds As New DataSet()
        Dim rows As Integer = da.Fill(ds)

        Dim dr As DataRow = Nothing

        If rows > 0 Then
            dr = ds.Tables(0).Rows(0)
            'just delete the object
            If obj Is Nothing Then
                dr.Delete()
            End If

        Else

            If obj IsNot Nothing Then
                dr = ds.Tables(0).NewRow()

                ' The row is added before its columns are set; it is still sent as an insert
                ' because its state is Added.
                ds.Tables(0).Rows.Add(dr)

                dr("Extension") = origin
                dr("ApplicationName") = appname
                dr("KeyValue") = keyvalue
                dr("MetaName") = MetaName
                dr("Embed") = embed

            End If

        End If

        ' dr is never Nothing here, because when obj is set it is either the matched row or the
        ' one just added.
        If obj IsNot Nothing Then
            Dim tp As String = obj.GetType.FullName.ToLower
            dr("DataType") = tp
            If tp = "system.string" Then
                dr("MetaValue") = obj.ToString
            Else
                dr("MetaValue") = DictionarySerializer.XmlSerialize(obj)
            End If

        End If

        ' Update and the update date run on every call, even when obj is Nothing and no row
        ' existed.
        da.Update(ds)
        LicenseQueries.UpdateCodeUpdatesDate(mDBS, licenseid)

    End Sub

    ''' <summary>
    ''' Verifies that none of the metadata key parameters is empty.
    ''' </summary>
    ''' <param name="appname">The application identifier used to further categorize the metadata.</param>
    ''' <param name="keyvalue"></param>
    ''' <param name="MetaName"></param>
    ''' <remarks></remarks>
    Private Sub ValidateMetadataDBParameters(appname As String, keyvalue As String, MetaName As String)
        ' The checks run in order and each failure overwrites er, so with several empty values the
        ' exception names the last one; empty appname and MetaName give "Metadata Name". VB's = ""
        ' comparison is also True for Nothing, so null strings fail too.
        Dim er As String = Nothing

        If appname = "" Then
            er = "Application Name"
        End If

        If keyvalue = "" Then
            er = "Key value"
        End If

        If MetaName = "" Then
            er = "Metadata Name"
        End If

        If er Is Nothing Then
            Exit Sub
        End If

        ' er becomes the ArgumentException's ParamName, and the error is reported before it is
        ' thrown.
        Dim exc As ArgumentException = New ArgumentException("Invalid parameter value in metadata call", er)
        ServiceSupport.ReportError("Invalid parameter value in metadata call", exc, TraceLevel.Error)
        Throw exc
    End Sub


    ''' <summary>
    ''' Merges the embedded metadata of the object key value and the module key value
    ''' and returns it serialized as a base64 string
    ''' </summary>
    ''' <param name="keyvalue">Object keyvalue</param>
    ''' <returns>The serialized dictionary, or Nothing if there is no embedded metadata</returns>
    ''' <remarks></remarks>
    Public Function GetMergedMetaData(appname As String, _
                                keyvalue As String, ByVal embedded As String) As String
        Dim embeddedmeta As IDictionary
        Dim serverMeta As IDictionary

        Dim embeddedmeta2 As IDictionary = Nothing
        Dim serverMeta2 As IDictionary = Nothing


        ' Both loads pass -1, so rows of every extension are read for each key.
        embeddedmeta = Nothing
        serverMeta = Nothing
        'now handle object specific metadata
        If keyvalue <> "" Then
            LoadServerMetaData(-1, appname, keyvalue, embeddedmeta, serverMeta)
        End If

        'and again for module specific metadata
        If embedded <> "" Then
            LoadServerMetaData(-1, appname, embedded, embeddedmeta2, serverMeta2)
        End If

        ' Nothing is returned when neither key yields embedded entries; server-only entries are
        ' never part of the result.
        If embeddedmeta2 Is Nothing OrElse embeddedmeta2.Count = 0 Then
            If embeddedmeta Is Nothing OrElse embeddedmeta.Count = 0 Then
                Return Nothing
            End If
        End If

        Dim dict As IDictionary
        ' embeddedmeta is Nothing only when keyvalue is empty. Otherwise it is the Hashtable that
        ' LoadServerMetaData just created, so adding to it changes no shared state.
        If embeddedmeta Is Nothing Then
            dict = embeddedmeta2
        Else
            dict = embeddedmeta
            If embeddedmeta2 IsNot Nothing Then
                For Each item In embeddedmeta2
                    Dim dte As DictionaryEntry = item
                    Try
                        ' Add throws for a key already present and the empty Catch skips it, so
                        ' the object key's value wins over the module key's for the same name.
                        dict.Add(dte.Key, dte.Value)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If

        ' The dictionary is binary serialized by DictionarySerializer and returned as base64 text.
        Return Convert.ToBase64String(DictionarySerializer.BSerialize(dict))
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)


    End Sub

    ''' <summary>
    ''' On the first explicit Dispose, this closes an open connection and disposes the helper; later
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not mDisposed Then
            If disposing Then
                If mDBS.Connection.State = ConnectionState.Open Then
                    mDBS.Connection.Close()
                End If
                mDBS.Dispose()
                mDBS = Nothing

            End If
        End If
        mDisposed = True
    End Sub


End Class

''' <summary>
''' The database kinds DatabaseHelper works with. ServiceSupport maps the type names "sql",
''' "oledb" and "odbc" to MsSQLServer, MsAccess and MySQL; ODBC sources get the MySQL dialect.
''' </summary>
Friend Enum ConnectionKind
    ''' <summary>
    ''' For this kind the helper uses the Odbc classes throughout.
    ''' </summary>
    MsSQLServer
    MsAccess
    MySQL
End Enum

''' <summary>
''' Wraps one connection and picks the SqlClient, OleDb or Odbc class for each command, adapter,
''' parameter and command builder, based on the ConnectionKind given at construction. It also
''' supplies dialect pieces for table definitions: sized string and long text types, the
''' auto-increment keyword and identifier quoting.
''' </summary>
Friend Class DatabaseHelper
    Implements IDisposable

    Private mDbType As ConnectionKind
    Private mDbConnection As IDbConnection
    ''' <summary>
    ''' At most one adapter and its command builder exist at a time across all three providers;
    ''' CreateDataAdapter and DisposeAdapters manage them.
    ''' </summary>
    Private mOleDa As OleDb.OleDbDataAdapter
    Private mOleCommandBuilder As OleDb.OleDbCommandBuilder
    Private mSqlDa As SqlClient.SqlDataAdapter
    Private mSqlCommandBuilder As SqlClient.SqlCommandBuilder
    Private mOdbcDa As Odbc.OdbcDataAdapter
    Private mOdbcCommandBuilder As Odbc.OdbcCommandBuilder

    ''' <summary>
    ''' These are column type templates, where {0} takes the length. The constructor overrides them
    ''' per kind, and for SQL Server the version check may change mMemoChar once to ntext.
    ''' </summary>
    Dim mStringChar As String = "nvarchar({0})"
    Dim mMemoChar As String = "nvarchar(max)"
    ''' <summary>
    ''' Becomes True once mMemoChar is final. For SQL Server it starts False, so the first type
    ''' request probes the server.
    ''' </summary>
    Dim mMemoSet As Boolean = False 'until verssion is determined
    Const MySqlQuoteChar As Char = "`"c
    Dim mDisposed As Boolean

    Public ReadOnly Property Connection() As IDbConnection
        Get
            Connection = mDbConnection
        End Get

    End Property
    ''' <summary>
    ''' Only creates the connection; it is not opened here.
    ''' </summary>
    Public Shared Function CreateConnection(connectionString As String, dbType As ConnectionKind) As IDbConnection
        Select Case dbType

            Case ConnectionKind.MsSQLServer
                Return New SqlClient.SqlConnection(connectionString)

            Case ConnectionKind.MsAccess
                Return New OleDb.OleDbConnection(connectionString)

            Case ConnectionKind.MySQL
                Return New Odbc.OdbcConnection(connectionString)

            Case Else
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadDBType)
        End Select
    End Function

    ''' <summary>
    ''' For MsAccess, mStringChar stays nvarchar({0}) and only the long text type changes. An
    ''' unknown kind keeps the SQL Server defaults here, but CreateConnection and the adapter and
    ''' parameter factories throw for it.
    ''' </summary>
    Public Sub New(cnt As IDbConnection, ConnectionType As ConnectionKind)

        Select Case ConnectionType
            Case ConnectionKind.MsSQLServer
            Case ConnectionKind.MsAccess
                mMemoChar = "MEMO"
                mMemoSet = True
            Case ConnectionKind.MySQL
                mStringChar = "varchar({0}) CHARSET UTF8"
                mMemoChar = "MEDIUMTEXT CHARSET UTF8"
                mMemoSet = True
        End Select
        mDbConnection = cnt
        mDbType = ConnectionType

    End Sub


    ''' <summary>
    ''' Returns the builder made by the latest CreateDataAdapter call, or Nothing if that call
    ''' omitted it or the adapters were disposed.
    ''' </summary>
    Public ReadOnly Property CommandBuilder() As Common.DbCommandBuilder
        Get
            Select Case mDbType
                Case ConnectionKind.MsSQLServer
                    Return mSqlCommandBuilder
                Case ConnectionKind.MsAccess
                    Return mOleCommandBuilder
                Case ConnectionKind.MySQL
                    Return mOdbcCommandBuilder
                Case Else

                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the sized string type: 50 gives "nvarchar(50)" for SQL Server and Access and
    ''' "varchar(50) CHARSET UTF8" for MySQL. On SQL Server the first call also runs the version
    ''' check, which needs an open connection.
    ''' </summary>
    Public Function GetSizedStringType(Len As Integer) As String
        'if the prefix ntext mode hasn't been set, and we're doing 
        'a server type connection, look at the version of SQL server
        'and change the definition if required.
        If mDbType = ConnectionKind.MsSQLServer AndAlso Not mMemoSet Then
            ' Below 9, the long text type becomes ntext; the check runs at most once per helper
            ' because mMemoSet is True afterwards.
            If SQLServerVersion() < 9 Then
                mMemoChar = "ntext" 'use with older SQL Server
            End If
            mMemoSet = True
        End If

        Return String.Format(mStringChar, Len.ToString)
    End Function

    Public Function GetMemoType() As String
        If mDbType = ConnectionKind.MsSQLServer AndAlso Not mMemoSet Then
            If SQLServerVersion() < 9 Then
                mMemoChar = "ntext" 'use with older SQL Server
            End If
            mMemoSet = True
        End If

        Return mMemoChar
    End Function

    ''' <summary>
    ''' Returns an empty string for an unknown kind, as QuoteIdentifier does.
    ''' </summary>
    Public Function GetAutoIncrementKeyword() As String
        Select Case mDbType
            Case ConnectionKind.MySQL
                Return "AUTO_INCREMENT"
            Case ConnectionKind.MsAccess, ConnectionKind.MsSQLServer
                Return "IDENTITY"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' MySQL names are returned unquoted, while Access and SQL Server names get square brackets.
    ''' </summary>
    Public Function QuoteIdentifier(name As String) As String
        Select Case mDbType
            Case ConnectionKind.MySQL
                Return name
            Case ConnectionKind.MsAccess, ConnectionKind.MsSQLServer
                Return "[" & name & "]"
            Case Else
                Return ""
        End Select
    End Function

    Public ReadOnly Property IsOdbc() As Boolean
        Get
            Return (mDbType = ConnectionKind.MySQL)
        End Get
    End Property

    ''' <summary>
    ''' Reads the server's product version and returns the number before the first dot. A reply with
    ''' no dot makes IndexOf return -1 and Substring throw; that case, like a failed query or a
    ''' Nothing result, yields 0, which the callers treat as below 9.
    ''' </summary>
    Private Function SQLServerVersion() As Integer
        Dim cmd As IDbCommand = CreateCommand()
        cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
        Dim ret As Integer
        Dim retstr As String
        Try
            retstr = cmd.ExecuteScalar.ToString
            Dim pt As Integer = retstr.IndexOf(".")
            ret = CInt(retstr.Substring(0, pt))
        Catch ex As Exception
            ret = 0
        End Try

        Return ret
    End Function

    Public Function CreateCommand() As IDbCommand
        Return mDbConnection.CreateCommand
    End Function

    ''' <summary>
    ''' Both overloads first dispose the previous adapter and builder, so an adapter must finish its
    ''' Update before the helper makes another. The builder lets Update generate insert, update and
    ''' delete commands from the select; with omitcommandbuilder True, Fill still works but Update
    ''' has no commands for changed rows.
    ''' </summary>
    Public Function CreateDataAdapter(cmdstr As String, Optional omitcommandbuilder As Boolean = False) As IDataAdapter
        DisposeAdapters()

        Select Case mDbType
            Case ConnectionKind.MsSQLServer
                mSqlDa = New SqlClient.SqlDataAdapter(cmdstr, DirectCast(mDbConnection, SqlClient.SqlConnection))
                If omitcommandbuilder = False Then
                    mSqlCommandBuilder = New SqlClient.SqlCommandBuilder(mSqlDa)
                End If
                Return mSqlDa
            Case ConnectionKind.MsAccess
                mOleDa = New OleDb.OleDbDataAdapter(cmdstr, DirectCast(mDbConnection, OleDb.OleDbConnection))
                If omitcommandbuilder = False Then
                    mOleCommandBuilder = New OleDb.OleDbCommandBuilder(mOleDa)
                End If
                Return mOleDa
            Case ConnectionKind.MySQL
                mOdbcDa = New Odbc.OdbcDataAdapter(cmdstr, DirectCast(mDbConnection, Odbc.OdbcConnection))
                If omitcommandbuilder = False Then
                    mOdbcCommandBuilder = New Odbc.OdbcCommandBuilder(mOdbcDa)

                End If

                Return mOdbcDa

            Case Else
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadDBType)

        End Select

    End Function

    ''' <summary>
    ''' The command must come from this helper's CreateCommand, because it is cast to the provider's
    ''' own command class.
    ''' </summary>
    Public Function CreateDataAdapter(cmd As IDbCommand, Optional omitcommandbuilder As Boolean = False) As IDataAdapter
        DisposeAdapters()

        Select Case mDbType
            Case ConnectionKind.MsSQLServer
                mSqlDa = New SqlClient.SqlDataAdapter(DirectCast(cmd, SqlClient.SqlCommand))
                If omitcommandbuilder = False Then
                    mSqlCommandBuilder = New SqlClient.SqlCommandBuilder(mSqlDa)
                End If
                Return mSqlDa

            Case ConnectionKind.MsAccess
                mOleDa = New OleDb.OleDbDataAdapter(DirectCast(cmd, OleDb.OleDbCommand))
                If omitcommandbuilder = False Then
                    mOleCommandBuilder = New OleDb.OleDbCommandBuilder(mOleDa)
                End If
                Return mOleDa

            Case ConnectionKind.MySQL
                mOdbcDa = New Odbc.OdbcDataAdapter(DirectCast(cmd, Odbc.OdbcCommand))
                If omitcommandbuilder = False Then
                    mOdbcCommandBuilder = New Odbc.OdbcCommandBuilder(mOdbcDa)
                End If

                Return mOdbcDa

            Case Else
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadDBType)
        End Select

    End Function

    ''' <summary>
    ''' Builds an input parameter of the provider class that matches the connection kind.
    ''' </summary>
    Private Function CreateParameter(name As String, dtype As DbType, size As Integer) As IDataParameter
        Dim par As Common.DbParameter = Nothing

        Select Case mDbType
            Case ConnectionKind.MsSQLServer
                par = New SqlClient.SqlParameter
            Case ConnectionKind.MsAccess
                par = New OleDb.OleDbParameter
            Case ConnectionKind.MySQL
                par = New Odbc.OdbcParameter
            Case Else
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadDBType)
        End Select

        par.ParameterName = name
        par.DbType = dtype
        par.Size = size
        par.Direction = ParameterDirection.Input
        Return par

    End Function

    ''' <summary>
    ''' The size is VB's Len of the value: for a string it is the character count, so "abc" gives 3,
    ''' and Nothing gives 0.
    ''' </summary>
    Public Function CreateParameter(name As String, dtype As DbType, value As Object) As IDataParameter
        Dim parm As IDataParameter = CreateParameter(name, dtype, Len(value))
        parm.Value = value
        Return parm
    End Function

    Public Function PrepareCommandText(str As String, parms As IDataParameterCollection) As String
        If mDbType = ConnectionKind.MsSQLServer Then Return str

        For Each par As IDataParameter In parms
            Dim parname = "@" & par.ParameterName
            If str.Contains(parname) Then
                str = str.Replace(parname, "?")
            End If
        Next

        ' For MySQL, square-bracket quoting such as QuoteIdentifier produces is turned into
        ' backticks.
        If mDbType = ConnectionKind.MySQL Then
            str = str.Replace("[", MySqlQuoteChar)
            str = str.Replace("]", MySqlQuoteChar)

        End If

        Return str
    End Function

    ''' <summary>
    ''' Disposes whatever adapter and builder exist and clears the fields, so a second call finds
    ''' nothing left to dispose.
    ''' </summary>
    Public Sub DisposeAdapters()
        If mOleDa IsNot Nothing Then
            mOleDa.Dispose()
            mOleDa = Nothing
        End If
        If mOleCommandBuilder IsNot Nothing Then
            mOleCommandBuilder.Dispose()
            mOleCommandBuilder = Nothing
        End If
        If mSqlDa IsNot Nothing Then
            mSqlDa.Dispose()
            mSqlDa = Nothing
        End If
        If mSqlCommandBuilder IsNot Nothing Then
            mSqlCommandBuilder.Dispose()
            mSqlCommandBuilder = Nothing
        End If
        If mOdbcDa IsNot Nothing Then
            mOdbcDa.Dispose()
            mOdbcDa = Nothing
        End If
        If mOdbcCommandBuilder IsNot Nothing Then
            mOdbcCommandBuilder.Dispose()
            mOdbcCommandBuilder = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Only adapters and builders are disposed here; the connection is left to its owner, and
    ''' ServerMetadata.Dispose closes it.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not mDisposed Then
            If disposing Then
                DisposeAdapters()
            End If
        End If
        mDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
End Class

''' <summary>
''' Writes a metadata dictionary as XML for diagnostics.
''' </summary>
Friend Class MetadataXmlConverter
    ''' <summary>
    ''' An element of the given name holding the dictionary in DictionarySerializer's XML form.
    ''' </summary>
    Friend Shared Function ToXElement(ByVal metadata As IDictionary, ByVal name As String) As XElement
        ' XElement.Parse needs the serializer output to be a single well-formed root element,
        ' which becomes the only child of the new element called name.
        Return New XElement(XName.Get(name), XElement.Parse(DictionarySerializer.Serialize(metadata)))
    End Function
End Class
