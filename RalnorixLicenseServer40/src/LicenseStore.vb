' Stores licensing data in a relational database and looks it up: applications with their
' passwords and signing keys, installation codes, per-install custom data and server metadata. It
' also decides whether a registration request is accepted. Each LicenseStore opens one
' IDbConnection in its constructor. Every data method wraps that connection in a short-lived
' DatabaseHelper, fills a DataSet through an adapter, edits rows and writes them back with Update,
' and Dispose closes the connection. A shared constructor reads the service configuration once to
' load server-data plugins and per-application notification handlers, which RegisterCertificate,
' the central path, calls asynchronously after each outcome.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Resources
Imports System.Runtime.Remoting.Messaging
Imports System.Xml
Imports Ralnorix.Dls

''' <summary>
''' Each instance owns one open connection and must be disposed, while the handler table and
''' password cache below are Shared and serve all instances in the process.
''' </summary>
Friend Class LicenseStore
    Implements IDisposable

#Region "Private Members"

    ' The actual Idb object corresponding to the database connection
    ' All of my SQL/database interaction is done through this connection
    Private _Connection As IDbConnection

    ' Store the connection type and string
    Private m_ConnectionType As ConnectionKind
    ''' <summary>
    ''' m_ConnectionType is passed with the connection to every DatabaseHelper, DBCreator and
    ''' RegisterInstallation call; the string is only kept for the ConnectionString property.
    ''' </summary>
    Private m_ConnectionString As String

    ' The key size used when generating signature keys
    Private _SignatureKeySize As Integer = 1024

#End Region

    'Connection accessor
    Friend ReadOnly Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
    End Property

    Friend ReadOnly Property ConnectionType() As ConnectionKind
        Get
            Return m_ConnectionType
        End Get
    End Property


    ''' <summary>
    ''' Exposes the connection this store opened and will close in Dispose; code using it does not
    ''' own it and should leave it open.
    ''' </summary>
    Friend ReadOnly Property Connection() As System.Data.IDbConnection
        Get
            Return _Connection
        End Get
    End Property

    ''' <summary>
    ''' When True, RegisterCertificate still registers as usual but skips calling the
    ''' LicenseDataNotify handler at the end.
    ''' </summary>
    Friend Property SuppressNotifications As Boolean

#Region "LicenseDataNotify Support"

    ''' <summary>
    ''' The shape of ILicenseDataEntry.LicenseDataEntered, so handlers can be called with BeginInvoke.
    ''' </summary>
    Private Delegate Sub LicenseDataEnteredDelegate(ByVal code As String, ByVal typ As DataEntryTypes)

    ''' <summary>
    ''' Maps an application name, spelled exactly as in the configuration, to its loaded
    ''' ILicenseDataEntry; Hashtable keys are case-sensitive, so a handler is only found when the
    ''' registering name has the same case. Guarded by its SyncRoot.
    ''' </summary>
    Private Shared m_Handler As Hashtable

    ' Cache of application passwords, keyed by lower case application name
    Private Shared m_Passwords As StringDictionary

    ''' <summary>
    ''' Reads the application's row and caches its password under the lower-cased name, holding the
    ''' cache lock so loads and reads of the dictionary never overlap.
    ''' </summary>
    Private Sub LoadApplicationPassword(ByVal AppName As String)
        Dim ds As DataSet
        Dim password As String
        SyncLock m_Passwords.SyncRoot
            ds = GetApplicationData(AppName)
            ' With several matching rows nothing is cached; with none, GetApplicationData has
            ' already thrown at its Rows(0) access and the exception reaches the caller.
            If ds.Tables(0).Rows.Count = 1 Then
                password = ds.Tables(0).Rows(0)("ApplicationPassword").ToString()
                m_Passwords(AppName.ToLower()) = password
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the cached password, loading it from the database on first use. The ContainsKey test
    ''' runs outside the lock, so two threads may both load the same name and the second simply
    ''' rewrites the entry. Exceptions from the load are not caught here, only those from the read.
    ''' </summary>
    Friend Function GetApplicationPassword(ByVal AppName As String) As String
        If Not m_Passwords.ContainsKey(AppName.ToLower()) Then
            LoadApplicationPassword(AppName)
        End If

        Try
            SyncLock m_Passwords.SyncRoot
                ' Reads under the same lock the loader writes under; a name whose load cached
                ' nothing yields Nothing from the StringDictionary indexer.
                Return m_Passwords(AppName.ToLower())
            End SyncLock
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decodes an install code string with the application's password and returns the GUID it
    ''' carries, the value stored as CodeGUID. Unlike GetInstallKeyInfo, validity is not checked
    ''' here.
    ''' </summary>
    Friend Function GetInstallCode(ByVal AppName As String, ByVal KeyValue As String) As String
        Dim code As InstallationCode2
        Dim password As String = GetApplicationPassword(AppName)
        code = New InstallationCode2(KeyValue, password)
        Return code.Guid
    End Function

    ''' <summary>
    ''' Runs once per process before LicenseStore is first used. Server data plugins are loaded
    ''' whenever a configuration document is present, before the notification handlers are read.
    ''' </summary>
    Shared Sub New()
        m_Handler = New Hashtable
        m_Passwords = New StringDictionary
        'Load up LicenseDataNotify configuration
        Dim xd As XmlDocument = ServiceSupport._configDocument
        If Not xd Is Nothing Then
            LoadApplicationsTable(xd)
            Dim xnl As XmlNodeList
            xnl = xd.GetElementsByTagName("LicenseDataNotify")
            If xnl IsNot Nothing Then
                ' Zero or several LicenseDataNotify sections disable notification handlers
                ' entirely, with nothing reported.
                If xnl.Count <> 1 Then Exit Sub
                xnl = xnl.Item(0).ChildNodes
                For Each xn As XmlNode In xnl
                    Dim appname As String = Nothing
                    Dim assemblyname As String = Nothing
                    If xn.Name = "add" Then
                        Try
                            If xn.Attributes("application") IsNot Nothing Then
                                appname = xn.Attributes("application").Value
                            End If

                            If xn.Attributes("value") IsNot Nothing Then
                                assemblyname = xn.Attributes("value").Value
                            End If

                            ' A Nothing string compares equal to "" in VB, so an absent attribute
                            ' counts as empty and the entry is skipped; any exception while
                            ' loading one entry is swallowed and the loop moves on to the next.
                            If appname <> "" And assemblyname <> "" Then
                                LoadAssemblyHandler(appname, assemblyname, ServiceSupport._pluginsFolder)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next

            End If

        End If
    End Sub


    'Loads the server data applications we will want to call
    Private Shared Sub LoadApplicationsTable(xd As XmlDocument)
        Dim e As XmlNodeList
        e = xd.GetElementsByTagName("ProvideServerData")
        ' A missing or duplicated ProvideServerData section only logs a warning, and then no
        ' server data entries are registered at all.
        If e Is Nothing OrElse e.Count <> 1 Then
            ServiceSupport.ReportError("ProvideServerData tag not found in configuration file or more than one present.", TraceLevel.Warning)
            Exit Sub
        End If

        e = e.Item(0).ChildNodes
        ' erroroffset carries over between entries: a numeric erroroffset attribute sets it,
        ' otherwise the previous value plus one is used. For three entries with offsets absent,
        ' 10, absent the values are 1, 10, 11. The add and default children share this counter.
        Dim erroroffset As Integer = 0

        For Each xn As XmlNode In e
            Dim appname As String = Nothing
            Dim assemblyname As String = Nothing

            If xn.Name = "add" Then
                Try
                    If xn.Attributes("application") IsNot Nothing Then
                        appname = xn.Attributes("application").Value
                    End If
                    ' An add entry with application "default" and a default child both register
                    ' under "~default", so the two spellings are interchangeable.
                    If appname = "default" Then
                        appname = "~default"
                    End If

                    If xn.Attributes("value") IsNot Nothing Then
                        assemblyname = xn.Attributes("value").Value
                    End If

                    If xn.Attributes("erroroffset") IsNot Nothing AndAlso IsNumeric(xn.Attributes("erroroffset").Value) Then
                        erroroffset = CInt(xn.Attributes("erroroffset").Value)
                    Else
                        erroroffset = erroroffset + 1
                    End If

                    ' Entries lacking an application or value still advance the error offset but
                    ' are not registered.
                    If appname <> "" And assemblyname <> "" Then
                        ServerDataEntry.AddEntry(appname, assemblyname, ServiceSupport._pluginsFolder, erroroffset)
                    End If
                Catch ex As Exception
                    ServiceSupport.ReportError("Error loading server data aseembly: " & appname & ", " & assemblyname & ", path: " & ServiceSupport._pluginsFolder, ex, TraceLevel.Warning)
                End Try
            End If

            ' A default child needs no application attribute; appname is set here only so the
            ' error message can name it.
            If xn.Name = "default" Then
                Try
                    appname = "~default"
                    If xn.Attributes("value") IsNot Nothing Then
                        assemblyname = xn.Attributes("value").Value
                    End If

                    If xn.Attributes("erroroffset") IsNot Nothing AndAlso IsNumeric(xn.Attributes("erroroffset").Value) Then
                        erroroffset = CInt(xn.Attributes("erroroffset").Value)
                    Else
                        erroroffset = erroroffset + 1
                    End If


                    If assemblyname <> "" Then
                        ServerDataEntry.AddEntry("~default", assemblyname, ServiceSupport._pluginsFolder, erroroffset)
                    End If
                Catch ex As Exception
                    ServiceSupport.ReportError("Error loading server data assembly: " & appname & ", " & assemblyname & ", path: " & ServiceSupport._pluginsFolder, ex, TraceLevel.Warning)
                End Try

            End If
        Next
    End Sub


    ''' <summary>
    ''' The value attribute is split at commas: the first part is a file name inside the plugins
    ''' folder, the second a type name. For "Notify.dll,Ns.Handler", type Ns.Handler is created from
    ''' the plugins folder's Notify.dll, and further parts are ignored. A later entry for the same
    ''' application replaces the earlier handler. Any failure, such as a value without a comma or a
    ''' type not implementing ILicenseDataEntry, is swallowed and leaves no handler.
    ''' </summary>
    Private Shared Sub LoadAssemblyHandler(appname As String, assembly As String, assembliesdir As String)
        ' First set the name of the provider libary:

        Try
            Dim parts() As String = assembly.Split(","c)

            ' CreateInstanceFrom returns a handle; Unwrap gives the object, and the DirectCast
            ' throws unless it implements ILicenseDataEntry.
            Dim f As ILicenseDataEntry =
                DirectCast(Activator.CreateInstanceFrom(assembliesdir & "\" & parts(0), parts(1)).Unwrap(), ILicenseDataEntry)
            SyncLock m_Handler.SyncRoot
                If m_Handler.Contains(appname) Then
                    m_Handler.Remove(appname)
                End If

                m_Handler.Add(appname, f)
                Return
            End SyncLock
        Catch ex As Exception
            ' Nothing doing
        End Try
    End Sub

    ''' <summary>
    ''' Starts the handler through the delegate's BeginInvoke, so the call runs on a thread-pool
    ''' thread and RegisterCertificate does not wait for plugin code. The lock covers only the
    ''' lookup and the start. Applications without a handler are ignored.
    ''' </summary>
    Private Shared Sub OnLicenseEntered(appname As String, code As String, typ As DataEntryTypes)
        Dim a As LicenseDataEnteredDelegate
        Dim f As ILicenseDataEntry
        SyncLock m_Handler.SyncRoot
            If m_Handler.Contains(appname) Then
                f = DirectCast(m_Handler(appname), ILicenseDataEntry)
                a = New LicenseDataEnteredDelegate(AddressOf f.LicenseDataEntered)
                ' OnLicenseEnteredHandler is the completion callback; the EndInvoke made there is
                ' what brings out exceptions thrown by the handler.
                a.BeginInvoke(code, typ, AddressOf OnLicenseEnteredHandler, Nothing)
            End If
        End SyncLock
    End Sub

    <OneWay()>
    Private Shared Sub OnLicenseEnteredHandler(ByVal ar As IAsyncResult)
        'Get the AsyncResult object cast to the correct class
        Dim mar As AsyncResult = DirectCast(ar, AsyncResult)
        ' The AsyncResult given to the callback carries the delegate that started the call, and
        ' EndInvoke has to be called on that same delegate.
        Dim a As LicenseDataEnteredDelegate = DirectCast(mar.AsyncDelegate, LicenseDataEnteredDelegate)

        ' Handler exceptions are reported here and go no further, so a failing plugin cannot
        ' change a registration result.
        Try
            'Invoke may block
            a.EndInvoke(ar)
        Catch ex As Exception
            'Handle invoke
            ServiceSupport.ReportError("Error occurred during LiceseDataNotify operation", ex, TraceLevel.Error)
        End Try
    End Sub

#End Region

#Region "Initialization and Destruction"

    ' Connection type requires a connection string and a connection type
    Public Sub New(ByVal ConnectionString As String, ConnectionType As ConnectionKind)

        'Store passed-in variables
        m_ConnectionType = ConnectionType
        m_ConnectionString = ConnectionString

        ' Try to create the necessary connection
        Try
            ' The connection is opened here and stays open until Dispose. Failures become
            ' MachineLicenseException types, except an InvalidOperationException from a provider
            ' other than Access, which is rethrown as it is.
            _Connection = DatabaseHelper.CreateConnection(m_ConnectionString, ConnectionType)

            _Connection.Open()
        Catch errinv As InvalidOperationException
            'One likely cause is that the driver doesn't exist
            If ConnectionType = ConnectionKind.MsAccess AndAlso System.IntPtr.Size = 8 Then
                ' IntPtr.Size is 8 only in a 64-bit process, so an Access connection failing there
                ' is reported as OleDBOn64Only.
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.OleDBOn64Only)
            End If

            Throw errinv
        Catch errarg As ArgumentException
            ' ArgumentException must be caught before the general Exception clause; it becomes
            ' InvalidConnectionString, while every other failure becomes CantOpenDBConnection.
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidConnectionString, errarg)
        Catch ex As Exception
            ' There might be an error with the connection string or the connection was not established
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.CantOpenDBConnection, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the database structure only when DBCreator's verification fails, so an existing
    ''' schema is left alone. It needs the connection opened by the constructor, and the helper is
    ''' disposed whether or not creation throws.
    ''' </summary>
    Public Sub EnsureSchema()

        Dim sc As DBCreator
        Dim uc As DatabaseHelper = New DatabaseHelper(_Connection, m_ConnectionType)
        sc = New DBCreator(_Connection, m_ConnectionType, uc)

        Try
            ' VerifyDatabase is called with False, and CreateDatabase runs only on a False result.
            If Not sc.VerifyDatabase(False) Then
                sc.CreateDatabase()
            End If
        Catch innerEx As Exception
            ' Just throw the execption back at the user
            Throw innerEx
        Finally
            uc.Dispose()
        End Try
    End Sub
#End Region

#Region "Get / Set / Update / Add Values"


    ''' <summary>
    ''' Returns the application's row with the signature key decoded.
    ''' </summary>
    ''' <param name="AppName">Name of application</param>
    ''' <returns>Dataset containing info</returns>
    Friend Function GetApplicationData(AppName As String) As DataSet

        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim DataRow As DataRow
            ' Load the stored values in the database into the main dataset
            Dim dataAdapter As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)

            ds = New DataSet()

            ' Look up the application
            dataAdapter.Fill(ds)

            ' Assumes the application exists. With no matching row, Rows(0) throws, the catch
            ' clears the DataSet and the exception reaches the caller, GetApplicationPassword and
            ' GetResourceBytes included.
            DataRow = ds.Tables(0).Rows(0)

            'The signature key will be encoded in the database
            Dim sig As String = DataRow.Item("SignatureKey").ToString()
            ' The stored SignatureKey is replaced by what LicenseCrypto.ExportPublicKeyXml returns
            ' for it. AcceptChanges then marks the row unchanged, so the replacement is not seen
            ' as an edit if the DataSet ever reaches an adapter.
            DataRow.Item("SignatureKey") = LicenseCrypto.ExportPublicKeyXml(sig)
            DataRow.AcceptChanges()
            ds.AcceptChanges()

        Catch ex As Exception
            ' Clear out the dataset in question                                     
            If ds IsNot Nothing Then
                ds.Clear()
            End If

            Throw ex
        Finally
            uc.Dispose()
        End Try

        Return ds
    End Function

    ' Return an application info row
    ' The signature key is not decoded
    Friend Function GetRawApplicationData(ByVal AppName As String) As DataSet

        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            ' Load the stored values in the database into the main dataset
            Dim dataAdapter As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)

            ds = New DataSet()

            ' Look up the application
            dataAdapter.Fill(ds)

            ' Unlike GetApplicationData, a missing application is reported as NoApplication, and
            ' SignatureKey keeps its stored form.
            If ds.Tables(0).Rows.Count = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            End If

        Catch ex As Exception
            ' Clear out the dataset in question                                     
            If ds IsNot Nothing Then
                ds.Clear()
            End If

            Throw ex
        Finally
            uc.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns a list of the available applications.
    ''' </summary>
    ''' <param name="DoDecrypt">Decode the signature key - tiny performance hit</param>
    ''' <returns>DataSet containing available applications.</returns>
    Friend Function GetApplicationList(DoDecrypt As Boolean) As DataSet
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing
        Dim sig, sqltext As String

        ' Only the full query is followed by key conversion; rows from the summary query are
        ' returned as read.
        If DoDecrypt Then
            sqltext = LicenseQueries.SelectAllApplicationsQuery()
        Else
            sqltext = LicenseQueries.SelectApplicationSummaryQuery()
        End If

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            ' Load the stored values in the database into the main dataset
            Dim dataAdapter As IDataAdapter = uc.CreateDataAdapter(sqltext, False)

            ds = New DataSet()

            ' Look up the application
            dataAdapter.Fill(ds)

            If DoDecrypt Then
                'The signature keys will be encoded in the database
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' Each row's key goes through the same ExportPublicKeyXml conversion as in
                    ' GetApplicationData, and AcceptChanges keeps the DataSet free of pending
                    ' edits.
                    sig = dr.Item("SignatureKey").ToString()
                    dr.Item("SignatureKey") = LicenseCrypto.ExportPublicKeyXml(sig)
                    dr.AcceptChanges()
                Next

                ds.AcceptChanges()
            End If

        Catch ex As Exception
            ' Clear out the dataset in question                                     
            If ds IsNot Nothing Then ds.Clear()

            Throw ex
        Finally
            uc.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Inserts a new application row with a freshly generated signing key; the name must not exist
    ''' yet. The password given here cannot be changed later through UpdateApplicationProperty.
    ''' </summary>
    Public Sub AddApplication(ByVal AppName As String, AppDescription As String, ByVal WarningCount As Integer, ByVal BlockCount As Integer, _
                              DemoDays As Integer, ByVal AppPassword As String, SubscriptionDays As Integer, DefaultCompareAlgorithm As Integer)

        Dim uc As DatabaseHelper = Nothing

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim Datarow As DataRow
            Dim ds As DataSet

            ' Create a data adapter
            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)

            ' Add the stuff to the table
            ds = New DataSet()

            ' Filling with the application query both checks for an existing row and gives the
            ' table the schema that NewRow needs.
            da.Fill(ds)

            ' An application already stored under this name ends with AppExists before anything is
            ' written.
            If ds.Tables(0).Rows.Count > 0 Then
                uc.Dispose()
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AppExists)
            End If

            Datarow = ds.Tables(0).NewRow()

            Datarow.Item("ApplicationName") = AppName
            Datarow.Item("ApplicationDescription") = AppDescription
            Datarow.Item("WarningCount") = WarningCount
            Datarow.Item("BlockCount") = BlockCount
            Datarow.Item("DemoExpirationDays") = DemoDays
            Datarow.Item("ApplicationPassword") = AppPassword
            ' The key is generated with _SignatureKeySize, 1024 unless changed, and only when an
            ' application is created; existing applications keep their stored keys.
            Datarow.Item("SignatureKey") = LicenseCrypto.GenerateKeyXml(_SignatureKeySize)
            Datarow.Item("SubscriptionExpirationDays") = SubscriptionDays
            Datarow.Item("DefaultCompareAlgorithm") = DefaultCompareAlgorithm

            ds.Tables(0).Rows.Add(Datarow)

            ' Update writes the single added row as an insert through the adapter built from the
            ' application query.
            da.Update(ds)

        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then
                uc.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Changes one column of an application's row by name and writes it back. A missing application
    ''' gives ArgumentOutOfRangeException. ApplicationPassword, SignatureKey, and any name or value
    ''' the DataRow rejects (unknown column, wrong type) are all reported as PropertyFixed.
    ''' </summary>
    Public Sub UpdateApplicationProperty(ByVal AppName As String, ByVal PropertyName As String, ByVal PropertyValue As Object)
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing

        Try
            ' Create the helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim dt As DataRow
            ' Create a data adapter
            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)

            ' Create a data set to fill the adapter with
            ds = New DataSet
            da.Fill(ds)

            If ds.Tables(0).Rows.Count = 0 Then
                Throw New ArgumentOutOfRangeException("ApplicationName")
            End If

            dt = ds.Tables(0).Rows(0)

            ' Install code text is rebuilt from each code's GUID with the application password, so
            ' changing the password would change the text of every code already issued.
            If PropertyName = "ApplicationPassword" Or PropertyName = "SignatureKey" Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed)
            End If

            'Set the property
            Try
                dt.Item(PropertyName) = PropertyValue
            Catch exOther As Exception
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed)
            End Try

            da.Update(ds)
        Catch ex As Exception
            Throw ex
        Finally
            If ds IsNot Nothing Then ds.Clear()
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Sub

    ' Builds a ResX blob holding the application's settings
    Public Function GetResourceBytes(ByVal AppName As String, HostName As String) As Byte()

        Dim CompareAlg As Integer
        Dim DemoExpirationDays As Integer
        Dim dr As DataRow

        'Use the info retrieved from the application
        Dim ds As DataSet = GetApplicationData(AppName)

        ' GetApplicationData already throws for a missing application, so this Nothing return only
        ' happens when several rows match.
        If ds.Tables(0).Rows.Count <> 1 Then
            Return Nothing
        End If

        dr = ds.Tables(0).Rows(0)

        Dim ms As MemoryStream
        Dim ApplicationPassword As String
        Dim encrypteditems As Byte()
        Dim ResXWriter As ResXResourceWriter

        ' This SignatureKey has already been converted by GetApplicationData; it is not the stored
        ' value.
        Dim SignatureKey As String = dr("SignatureKey").ToString
        DemoExpirationDays = CInt(dr("DemoExpirationDays"))
        ' The password is not written in plain form: it is encrypted with a key that
        ' LicenseCrypto2.HashToKey derives from the application name, with Nothing as the third
        ' argument.
        ApplicationPassword = dr("ApplicationPassword").ToString()
        Dim SubscriptionExpirationDays As Integer = CInt(dr("SubscriptionExpirationDays"))
        CompareAlg = CInt(dr("DefaultCompareAlgorithm"))

        'Create encrypted data from the downloaded data
        encrypteditems = LicenseCrypto2.Encrypt(
           LicenseCrypto2.GetStringBytes(ApplicationPassword, False),
           LicenseCrypto2.HashToKey(AppName), Nothing)

        'Create a ResX containing the downloaded data.
        ms = New MemoryStream
        ResXWriter = New ResXResourceWriter(ms)

        ' The resource names and value types form the blob's layout and must match whatever reads
        ' it. The day counts and CompareAlg go in as integers, the key, name and host as strings,
        ' and the encrypted password as bytes.
        ResXWriter.AddResource("a", DemoExpirationDays)
        ResXWriter.AddResource("b", encrypteditems)
        ResXWriter.AddResource("c", SignatureKey)
        ResXWriter.AddResource("d", AppName)
        ResXWriter.AddResource("e", SubscriptionExpirationDays)
        ResXWriter.AddResource("f", CompareAlg)
        ResXWriter.AddResource("DefaultHost", HostName)
        ' Close makes the writer emit the ResX XML into the stream, so reading ms before it would
        ' give an incomplete document. MemoryStream.ToArray still works after the stream has been
        ' closed.
        ResXWriter.Close()

        Return ms.ToArray()

    End Function


    ' Create new codes
    Public Function CreateInstallCodes(ByVal AppName As String, quantity As Integer, extended As String()) As String()

        Dim i As Integer
        Dim cmd_sk As IDbCommand
        ' Generates quantity new codes for an application, inserts one row per code and returns
        ' the code strings in the same order. One helper reads the application, the other checks
        ' for existing codes and inserts the new ones.
        Dim uc As DatabaseHelper = New DatabaseHelper(_Connection, m_ConnectionType)
        Dim uc_sk As DatabaseHelper = New DatabaseHelper(_Connection, m_ConnectionType)
        Dim ds As DataSet = New DataSet()
        Dim ds_sk As DataSet = New DataSet()

        cmd_sk = uc_sk.CreateCommand()

        ' A quantity of 0 gives an empty array: the loop does not run and Update writes nothing.
        Dim RetVal(quantity - 1) As String

        Try
            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)
            Dim da_sk As IDataAdapter = uc_sk.CreateDataAdapter(LicenseQueries.BuildInstallationCodeQuery(Nothing, 0, Nothing), False)

            da.Fill(ds)
            ' FillSchema loads only the code table's structure, so NewRow below has the right
            ' columns while no existing rows are loaded.
            da_sk.FillSchema(ds_sk, SchemaType.Source)

            ' A missing application raises ArgumentOutOfRangeException whose parameter name is the
            ' application name itself.
            If ds.Tables(0).Rows.Count = 0 Then
                Throw New ArgumentOutOfRangeException(AppName)
            End If

            ' Store the dataset to add to the table, but get the password/key
            ' from the database
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            ' WarningCount and BlockCount are copied from the application into each new code row,
            ' so later changes to the application leave issued codes as they are.
            Dim warncount As Integer = CInt(dr("WarningCount"))
            Dim blockcount As Integer = CInt(dr("BlockCount"))
            Dim appkey As String = dr("ApplicationPassword").ToString()

            Dim cd As InstallationCode2, s As String


            For i = 0 To quantity - 1
                ' Generate codes until one is found that isn't in the database yet
                Do
                    ' Each attempt builds a new InstallationCode2, renders its text with the
                    ' application password and runs the code query for that text. ExecuteScalar
                    ' returns Nothing when no row comes back, which ends the loop.
                    cd = New InstallationCode2()

                    s = cd(appkey)

                    cmd_sk.CommandText = LicenseQueries.BuildInstallationCodeQuery(s, 0, Nothing)
                Loop While cmd_sk.ExecuteScalar() IsNot Nothing

                Dim dr_sk As DataRow = ds_sk.Tables(0).NewRow()

                dr_sk("ApplicationName") = AppName
                dr_sk("WarningCount") = warncount
                dr_sk("BlockCount") = blockcount
                dr_sk("CodeGUID") = cd.Guid

                RetVal(i) = s
                ' CodeStart stores the first five characters of the code text, so Substring needs
                ' the text to be at least five characters long.
                dr_sk("CodeStart") = RetVal(i).Substring(0, 5)
                dr_sk("DisableKey") = 0
                ' New codes start enabled, with DisableKey 0, and UpdatesDate is set to the local
                ' creation time.
                dr_sk("UpdatesDate") = Now

                ' extended is optional and matched by index: extended(i) becomes the UserDefined
                ' value of code i. A shorter array, or empty entries, leave UserDefined unset for
                ' those codes.
                If extended IsNot Nothing AndAlso i < extended.Length Then
                    If extended(i) <> "" Then
                        dr_sk("UserDefined") = extended(i)
                    End If
                End If

                ds_sk.Tables(0).Rows.Add(dr_sk)
            Next

            ' All rows are inserted in one Update after the loop, so a failure while generating
            ' writes no codes.
            da_sk.Update(ds_sk)
            Return RetVal

        Catch ex As Exception
            Throw ex
        Finally
            If cmd_sk IsNot Nothing Then cmd_sk.Dispose()
            If ds IsNot Nothing Then ds.Clear()
            If ds_sk IsNot Nothing Then ds_sk.Clear()
            If uc IsNot Nothing Then uc.Dispose()
            If uc_sk IsNot Nothing Then uc_sk.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows for an application's matching install code, plus an InstallationCode column
    ''' holding each code's text rebuilt from its CodeGUID, or Nothing when no row matches.
    ''' </summary>
    Public Function GetInstallKeysForApplication(ByVal AppName As String, InstallCode As String) As DataSet
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim codeGuid As Guid
            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildInstallationCodeQuery(AppName, 0, InstallCode), False)

            ds = New DataSet()

            ' Look up the application
            da.Fill(ds)

            If ds Is Nothing OrElse ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

            ' Add a column to store the install code string
            ' The caller can use it to update the datatable if needed
            ds.Tables(0).Columns.Add(New DataColumn("InstallationCode", GetType(String)))
            ' AcceptChanges after adding the column, and again for each row after filling it,
            ' leaves no row marked modified, so the computed text is never taken for an edit.
            ds.Tables(0).AcceptChanges()

            For Each dr As DataRow In ds.Tables(0).Rows
                Dim code As InstallationCode2
                Dim codeText As String
                codeGuid = New Guid(dr("CodeGUID").ToString())
                code = New InstallationCode2(codeGuid)
                ' The password is looked up from each row's own ApplicationName through the shared
                ' cache, so a row of another application would still get its own password.
                codeText = code(GetApplicationPassword(dr("ApplicationName").ToString()))
                dr("InstallationCode") = codeText
                dr.AcceptChanges()
            Next

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists an application's unique installations with the code text added; rows whose CodeGUID is
    ''' null keep a null InstallationCode.
    ''' </summary>
    Public Function GetAllInstallKeys(ByVal AppName As String) As DataSet
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim codeGuid As Guid
            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildUniqueInstallQuery(AppName), False)

            ds = New DataSet()
            da.Fill(ds)

            If ds Is Nothing OrElse ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

            ds.Tables(0).Columns.Add(New DataColumn("InstallationCode", GetType(String)))
            ds.Tables(0).AcceptChanges()

            For Each dr As DataRow In ds.Tables(0).Rows
                Dim code As InstallationCode2
                Dim codeText As String
                If Not IsDBNull(dr("CodeGUID")) Then
                    codeGuid = New Guid(dr("CodeGUID").ToString())
                    code = New InstallationCode2(codeGuid)
                    codeText = code(GetApplicationPassword(dr("ApplicationName").ToString()))
                    dr("InstallationCode") = codeText
                    dr.AcceptChanges()
                End If
            Next

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Public form with no row limit and no code list. The Friend overload takes secondaryFilter
    ''' before primaryFilter, and the arguments are passed in that order.
    ''' </summary>
    Public Function GetFilteredInstallKeys(ByVal AppName As String, primaryFilter As String, secondaryFilter As String) As DataSet
        Dim codes As List(Of String) = Nothing
        Return Me.GetFilteredInstallKeys(AppName, secondaryFilter, primaryFilter, 0, codes)
    End Function

    ''' <summary>
    ''' maxCount goes to CreateInstallationCodeCommand, and the public overload passes 0. When codes
    ''' is not Nothing, each computed code text is appended to it in row order. Unlike the other
    ''' lookups, an empty result returns the empty DataSet rather than Nothing.
    ''' </summary>
    Friend Function GetFilteredInstallKeys(ByVal AppName As String, secondaryFilter As String, primaryFilter As String, maxCount As Integer, ByRef codes As List(Of String)) As DataSet
        Dim cmd As IDbCommand
        Dim uc As DatabaseHelper = Nothing
        cmd = Nothing
        Dim ds As DataSet

        Try
            uc = New DatabaseHelper(_Connection, m_ConnectionType)
            cmd = LicenseQueries.CreateInstallationCodeCommand(uc, AppName, primaryFilter, secondaryFilter, maxCount)

            Dim dr As DataRow
            Dim codeGuid As Guid
            Dim da As IDataAdapter = uc.CreateDataAdapter(cmd, False)

            ds = New DataSet()
            da.Fill(ds)

            If ds Is Nothing OrElse ds.Tables(0).Rows.Count = 0 Then
                Return ds
            End If

            ds.Tables(0).Columns.Add(New DataColumn("InstallationCode", GetType(String)))
            ds.Tables(0).AcceptChanges()

            For Each dr In ds.Tables(0).Rows
                codeGuid = New Guid(dr("CodeGUID").ToString())
                Dim code As New InstallationCode2(codeGuid)
                ' Every row is rendered with the password of AppName, not that of the row's own
                ' ApplicationName.
                Dim codeText As String = code(GetApplicationPassword(AppName))
                dr("InstallationCode") = codeText
                If codes IsNot Nothing Then
                    codes.Add(codeText)
                End If
                dr.AcceptChanges()
            Next

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    Public Function GetInstallKeyInfo(ByVal Appname As String, InstallCode As String) As DataSet
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet

        Try
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim da As IDataAdapter
            ' The text is decoded with the application password and rejected as InvalidInstallCode
            ' when InstallationCode2 reports it invalid, before any query runs.
            Dim thiscode As New InstallationCode2(InstallCode, GetApplicationPassword(Appname))
            If Not thiscode.IsValid Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidInstallCode)
            End If

            da = uc.CreateDataAdapter(LicenseQueries.BuildInstallationDetailQuery(thiscode.Guid), False)

            ds = New DataSet()
            da.Fill(ds)

            ' The column is added before the empty check, so even an empty result has an
            ' InstallationCode column.
            ds.Tables(0).Columns.Add(New DataColumn("InstallationCode", GetType(String)))
            ds.Tables(0).AcceptChanges()

            If ds.Tables(0).Rows.Count = 0 Then
                Return ds
            End If

            ' Only the first row gets the code text, copied from the caller's input rather than
            ' rebuilt from the GUID.
            ds.Tables(0).Rows(0)("InstallationCode") = InstallCode
            ds.AcceptChanges()

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    Public Function GetInstallKeyInfo2(ByVal Appname As String, Codes() As String) As DataSet
        ' The base guid/string. Strings are then adjusted
        Dim strbases() As String

        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet

        Try
            Dim i, pos As Integer
            Dim dr As DataRow
            Dim da As IDataAdapter
            Dim GUID As String
            Dim thiscode As InstallationCode2

            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            ' Get the guid for each code (using the application's password/key)
            ReDim strbases(UBound(Codes))
            ' strbases runs parallel to Codes: strbases(i) is the GUID decoded from Codes(i). One
            ' invalid code rejects the whole request before any query.
            For i = 0 To UBound(Codes)
                thiscode = New InstallationCode2(Codes(i), GetApplicationPassword(Appname))
                If Not thiscode.IsValid Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidInstallCode)
                End If

                strbases(i) = thiscode.Guid
            Next

            da = uc.CreateDataAdapter(LicenseQueries.BuildInstallationCodesByGuidQuery(strbases), False)

            ds = New DataSet()

            ' Look up the codes
            da.Fill(ds)

            ' Add a column to store the install code string
            ' The caller can use it to update the datatable if needed
            ds.Tables(0).Columns.Add(New DataColumn("InstallationCode", GetType(String)))
            ds.Tables(0).AcceptChanges()

            'Determine the install code based on the GUID. Probably more efficient this way
            For Each dr In ds.Tables(0).Rows
                GUID = dr("CodeGUID").ToString
                ' Each row is matched back to its input by the position of its GUID text in
                ' strbases. With Codes {X, Y} decoding to {gX, gY}, a row whose CodeGUID is gY
                ' gets Y. The match is an exact string comparison, and for a code given twice the
                ' first position is used.
                pos = Array.IndexOf(strbases, GUID)
                dr("InstallationCode") = Codes(pos)
                dr.AcceptChanges()
            Next
            ds.AcceptChanges()

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes one column of the code row identified by InstallGuid, which must match exactly one
    ''' row. CodeGUID, ApplicationName and CodeStart cannot be changed, and a column or value the
    ''' row rejects is also reported as PropertyFixed.
    ''' </summary>
    Public Sub SetInstallCodeProperty(ByVal InstallGuid As String, ByVal PropertyName As String, ByVal PropertyValue As Object)
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing

        Try
            Dim dt As DataRow
            Dim da As IDataAdapter

            ' Create the helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)
            ' Create a data adapter
            da = uc.CreateDataAdapter(LicenseQueries.BuildInstallationCodeQuery(InstallGuid, 0, Nothing), False)

            ' Create a data set to fill the adapter with
            ds = New DataSet
            da.Fill(ds)

            If ds.Tables(0).Rows.Count <> 1 Then
                Throw New ArgumentOutOfRangeException("InstallGuid")
            End If

            dt = ds.Tables(0).Rows(0)

            If PropertyName = "CodeGUID" Or PropertyName = "ApplicationName" OrElse PropertyName = "CodeStart" Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed)
            End If

            'Set the property
            Try
                ' Nothing is stored as DBNull, so a caller can clear a column such as UserDefined.
                If PropertyValue Is Nothing Then
                    PropertyValue = DBNull.Value
                End If
                dt.Item(PropertyName) = PropertyValue

                ' Changing these three columns also stamps UpdatesDate with the local time; other
                ' columns leave it as it was.
                Select Case PropertyName
                    Case "UserDefined", "SubscriptionExpirationDate", "DisableKey"
                        dt.Item("UpdatesDate") = Now
                End Select
            Catch exOther As Exception
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed)
            End Try

            da.Update(ds)
        Catch ex As Exception
            Throw ex
        Finally
            If ds IsNot Nothing Then ds.Clear()
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Sub

    Friend Function GetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal MetaName As String, ByRef embed As Boolean) As Object
        Dim meta As New ServerMetadata(Me)

        Try
            ' Reading never creates an extension entry: GetOrCreateExtension is called with False,
            ' and a negative index gives Nothing with embed left as the caller passed it.
            Dim extensionIndex As Integer = meta.GetOrCreateExtension(PluginInfo, False)
            If extensionIndex < 0 Then
                Return Nothing
            End If

            Return meta.GetServerMetaVariable(extensionIndex, appname, keyvalue, MetaName, embed)
        Catch ex As Exception
            Throw ex
        Finally
            meta.Dispose()
        End Try
    End Function

    Public Sub SetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal embed As Boolean, ByVal MetaName As String, ByVal MetaValue As Object)
        Dim meta As New ServerMetadata(Me)

        Try
            ' Writing creates the extension entry when needed and passes the GUID decoded from
            ' keyvalue, which ties the metadata to that install code.
            Dim installGuid As String = GetInstallCode(appname, keyvalue)
            Dim extensionIndex As Integer = meta.GetOrCreateExtension(PluginInfo, True)
            meta.SetServerMetaVariable(extensionIndex, appname, keyvalue, MetaName, MetaValue, embed, installGuid)
        Catch ex As Exception
            Throw ex
        Finally
            meta.Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Only an open connection is closed before disposal, and any error is swallowed,
            ' including one from a connection that was never created.
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
            _Connection.Dispose()
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Register"

    ''' <summary>
    ''' Refines a result for a code with subscription terms. A failure result passes through
    ''' unchanged. Otherwise a disabled key gives InstallKeyDisabled, and an expiry later than
    ''' MinValue but earlier than now gives SubscriptionExpired. MinValue therefore means no
    ''' subscription limit.
    ''' </summary>
    Private Function GetSubscriptionSigningResult(pii As LicenseCertificate2, _
                ssr As SigningResults) As SigningResults

        If ssr <> SigningResults.Success Then Return ssr

        ' The disabled check comes first, so a disabled key whose subscription has also expired
        ' reports InstallKeyDisabled.
        If pii.IsKdVerified Then Return SigningResults.InstallKeyDisabled

        If pii.SubscriptionExpiration > System.DateTime.MinValue AndAlso _
            pii.SubscriptionExpiration < Now Then
            Return SigningResults.SubscriptionExpired
        End If

    End Function


    'This function will add the entries to the UniqueInstallGUIDData table
    Private Function UpdateCustomData(customdata As StringDictionary, uninstguid As String) As SigningResults
        ' Makes the stored custom data of one unique installation match customdata, all in one
        ' adapter Update: existing names are updated, names missing from the dictionary are
        ' deleted, and new names are inserted. Stored {A=1, B=2} with input {A=9, C=3} ends as
        ' A=9, C=3. A Nothing dictionary counts as empty, so every stored entry is deleted.
        Dim tb As DataTable
        Dim consumedNames As ArrayList 'Stores consumed custom data names in a collection to locate unconsumed elements easily
        Dim uc As DatabaseHelper = Nothing
        Dim ds As DataSet = Nothing

        consumedNames = New ArrayList

        ServiceSupport.ReportError("UpdateCustom Data entered at " & Now.ToString, TraceLevel.Info)

        If customdata Is Nothing Then customdata = New StringDictionary

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            Dim da As IDataAdapter = uc.CreateDataAdapter(LicenseQueries.BuildCustomDataQuery(uninstguid), False)

            ' Load the stored values in the database into the main dataset
            ds = New DataSet()
            da.Fill(ds)

            ' Schema retrieved tables will not have a primary key set.
            ' We go through the entire table anyway
            tb = ds.Tables(0)
            ' Delete only marks a loaded row as deleted without taking it out of Rows, so the For
            ' Each keeps iterating; the adapter removes it on Update.
            For Each dr As DataRow In tb.Rows
                Dim name As String = dr.Item("CustomName").ToString()
                Dim val As String = dr.Item("CustomValue").ToString()

                If customdata.ContainsKey(name) Then
                    'Existing name with a (possibly) new value: Do an update
                    dr.Item("CustomValue") = customdata(name)
                    ' A value longer than 255 characters is cut to its first 255, the same limit
                    ' used for inserted values.
                    If customdata(name).Length > 255 Then dr.Item("CustomValue") = customdata(name).Substring(0, 255)
                    consumedNames.Add(name)
                Else
                    'Leftover (orphaned) name: Delete it
                    dr.Delete()
                End If
            Next

            'Entries in the collection not yet in the database are appended
            Dim keys As ICollection = customdata.Keys
            For Each key As String In keys
                Dim kname As String = key

                If kname.Length > 64 Then
                    kname = kname.Substring(0, 64)
                End If

                Dim kval As String = customdata(key)

                If kval.Length > 255 Then
                    kval = kval.Substring(0, 255)
                End If

                ' Names already handled as updates are skipped here, so a name yields no second
                ' row.
                If Not consumedNames.Contains(kname) Then 'new entry
                    Dim dr As DataRow = tb.NewRow
                    dr.Item("CustomName") = kname
                    dr.Item("CustomValue") = kval
                    dr.Item("UniqueInstallGUID") = uninstguid
                    tb.Rows.Add(dr)
                End If
            Next

            ' Update
            da.Update(ds)

            Return SigningResults.Success
        Catch ex As Exception
            Throw ex
        Finally
            If ds IsNot Nothing Then ds.Clear()
            If uc IsNot Nothing Then uc.Dispose()
        End Try
    End Function

    'This function updates the demo expiration data in a demo install code
    Public Function UpdateDemoExpiration(ByVal InstallCode As String, dte As DateTime, source As LicenseCertificate2) As SigningResults

        Dim uc As DatabaseHelper = Nothing
        Dim DoesUpdate As Boolean

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)

            'This won't (shouldn't) have multiple demo items, so we don't need to check rowcount
            DoesUpdate = LicenseQueries.UpdateDemoExpiration(_Connection, uc, InstallCode, dte)

        Catch ex As Exception
            Throw ex
        Finally
            If uc IsNot Nothing Then uc.Dispose()
        End Try

        ' A False result, meaning no matching unique install was found, is logged and returned as
        ' CertInvalid; database exceptions propagate instead.
        If Not DoesUpdate Then
            ServiceSupport.ReportError("UpdateDemoExpiration: Matching UniqueInstallGUID not found in database", TraceLevel.Error)
            Return SigningResults.CertInvalid
        End If

        Return SigningResults.Success
    End Function


    'Determines whether a key will be accepted and records the installation
    'On exit, IdentityCertificate is set.
    Public Function RegisterCertificate(ByVal AppName As String, _
                          ByVal key As InstallationCode2, _
                          ByRef IdentityCertificate As String, _
                          identifiers() As SystemIdentifierInfo,
                          resultcustomdata As StringDictionary, _
                          source As LicenseCertificate2,
                          update As Boolean) As SigningResults

        'Value for broadcast
        Dim loadedtype As DataEntryTypes

        ' Each query gets its own helper and DataSet on the shared connection. The Finally block
        ' releases them and also fires the notification.
        Dim uc As DatabaseHelper = Nothing
        Dim uc_regsubkey As DatabaseHelper
        Dim uc_unique As DatabaseHelper
        Dim uc_search As DatabaseHelper

        Dim ds_app As DataSet = Nothing
        uc_regsubkey = Nothing
        Dim ds_regsubkey, ds_InstallSearchString, ds_codeInstalls, ds_uniqueByApp As DataSet
        Dim DemoMatch As String
        Dim da_app As IDataAdapter
        Dim da_regsubkey As IDataAdapter = Nothing
        ds_regsubkey = Nothing
        uc_unique = Nothing
        ds_uniqueByApp = Nothing
        uc_search = Nothing
        ds_InstallSearchString = Nothing
        ds_codeInstalls = Nothing

        Dim da_InstallSearchString, da_codeInstalls, da_uniqueByApp As IDataAdapter
        Dim InstallMatchGUIDString As String = Nothing
        Dim KeyValidation As SigningResults
        ' KeyValidation holds the licensing decision. ReturnValidation holds the latest
        ' RunPreviewCertificate answer, which is returned in place of KeyValidation whenever it is
        ' not Success.
        Dim ReturnValidation As SigningResults = SigningResults.Success
        Dim UpdateMatch As Boolean
        KeyValidation = SigningResults.Success

        'Determine op for onscreen display
        loadedtype = DataEntryTypes.Installed

        ' loadedtype is the event kind sent to the notification handler: Updated for updates,
        ' InvalidCode when no key was given, otherwise Installed. It is passed to FindDemoMatch
        ' and MatchInstallation and set to MatchForUpdate where custom data is rewritten.
        If update Then
            loadedtype = DataEntryTypes.Updated
        End If

        If key Is Nothing Then
            loadedtype = DataEntryTypes.InvalidCode
        End If

        Try
            ' Create a new helper object
            uc = New DatabaseHelper(_Connection, m_ConnectionType)
            da_app = uc.CreateDataAdapter(LicenseQueries.BuildApplicationQuery(AppName), False)
            ds_app = New DataSet

            Dim VersionOp As String
            If update Then
                VersionOp = "update"
            Else
                VersionOp = "install"
            End If

            ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": loading app data for app " & AppName & " at " & Now.ToString, TraceLevel.Info)

            da_app.Fill(ds_app)

            ' An unknown application stops here with NoSuchApplication; the Finally block still
            ' notifies with the current loadedtype.
            If ds_app.Tables(0).Rows.Count = 0 Then
                Return SigningResults.NoSuchApplication
            End If

            ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": app data loaded for app " & AppName & " at " & Now.ToString, TraceLevel.Verbose)

            ' Load the specific install code, if it exists
            ' Note - ds_regsubkey could be empty, or have 1 element, but not more
            Dim DisableKey As Boolean
            If key IsNot Nothing Then
                uc_regsubkey = New DatabaseHelper(_Connection, m_ConnectionType)
                da_regsubkey = uc_regsubkey.CreateDataAdapter(LicenseQueries.BuildInstallationCodeQuery(key.Guid, 0, Nothing), False)
                ds_regsubkey = New DataSet
                da_regsubkey.Fill(ds_regsubkey)
            End If


            If key IsNot Nothing Then
                ' The code must exist and belong to this application, compared without regard to
                ' case, and either failure gives InvalidCode.
                If ds_regsubkey.Tables(0).Rows.Count = 0 Then
                    Return SigningResults.InvalidCode
                End If

                If ds_regsubkey.Tables(0).Rows(0).Item("ApplicationName").ToString.ToLower <> AppName.ToLower Then
                    Return SigningResults.InvalidCode
                End If

                DisableKey = CBool(ds_regsubkey.Tables(0).Rows(0)("DisableKey"))

                ' The stored DisableKey flag is copied into the certificate on every registration
                ' with a key.
                source.DisableCertificate(DisableKey)

                ' For subscription applications the clock starts at a code's first registration.
                ' With SubscriptionExpirationDays = 30 and no stored date, the code gets now plus
                ' 30 days, saved at once, and later registrations keep that date.
                If CInt(ds_app.Tables(0).Rows(0)("SubscriptionExpirationDays")) > 0 Then
                    ' Load the registration key's expiration date. If it's not present, then
                    ' set it. If it is present, then ignore it
                    If IsDBNull(ds_regsubkey.Tables(0).Rows(0).Item("SubscriptionExpirationDate")) Then
                        ds_regsubkey.Tables(0).Rows(0).Item("SubscriptionExpirationDate") = Now.AddDays(CInt(ds_app.Tables(0).Rows(0)("SubscriptionExpirationDays")))
                        da_regsubkey.Update(ds_regsubkey)
                    End If
                Else
                    ' Without subscriptions the certificate's expiry is set to MinValue, which
                    ' GetSubscriptionSigningResult treats as unlimited; a date already stored on
                    ' the code is still copied over it by the next block.
                    source.SubscriptionExpiration = DateTime.MinValue
                End If


                If Not IsDBNull(ds_regsubkey.Tables(0).Rows(0).Item("SubscriptionExpirationDate")) Then
                    Dim SubscriptionExpiration As DateTime = CDate(ds_regsubkey.Tables(0).Rows(0)("SubscriptionExpirationDate"))
                    source.SubscriptionExpiration = SubscriptionExpiration
                End If
            End If

            ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": Initial code processing complete ", TraceLevel.Verbose)
            ' Look up items that are registered to the app that match
            ' the incoming identifiers

            uc_unique = New DatabaseHelper(_Connection, m_ConnectionType)
            ' Loads this application's unique installations that match the incoming identifiers;
            ' both the fresh install and the update logic below read from this set.
            da_uniqueByApp = uc_unique.CreateDataAdapter(LicenseQueries.BuildValueSearchQuery(AppName, identifiers), True)
            ds_uniqueByApp = New DataSet()

            da_uniqueByApp.Fill(ds_uniqueByApp)

            ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": database query complete " & AppName & " at " & Now.ToString, TraceLevel.Verbose)

            Dim UninstCode As String = Nothing

            ' Check for a demo installation with the same app and unique values
            If Not update Then
                ' For a fresh install, FindDemoMatch gives the unique install GUID of an existing
                ' installation with the same identifiers, or an empty value. UninstCode is read
                ' afterwards as the code tied to that installation.
                DemoMatch = LicenseQueries.FindDemoMatch(AppName, ds_uniqueByApp, identifiers, UninstCode, source.Algorithm, loadedtype)
            Else
                ' An update must name the installation being refreshed in IdentityCertificate;
                ' without one the result is CertInvalid.
                If IdentityCertificate = "" Then
                    Return SigningResults.CertInvalid
                End If

                Dim uninstguidfound As Boolean = False
                Dim dr As DataRow = Nothing

                For Each dr In ds_uniqueByApp.Tables(0).Rows
                    If dr("UniqueInstallGUID").ToString = IdentityCertificate Then
                        uninstguidfound = True
                        Exit For
                    End If
                Next

                'The unique install *should* be present in the table.
                If Not uninstguidfound Then
                    'If it's not there, then don't replace -- it's been deleted or superseded
                    ServiceSupport.ReportError("RegisterCertificate update: can't find uniqueinstall in db " & Now.ToString, TraceLevel.Error)
                    Return SigningResults.UpdateConflict
                End If

                ' After Exit For, dr is the matching row. The installation must still belong to
                ' the presented code; if it has moved to another code, the update is refused as
                ' UpdateConflict.
                If dr("CodeGUID").ToString <> key.Guid Then
                    'A key has been revalidated due to passage of time, but no longer agrees
                    ServiceSupport.ReportError("RegisterCertificate update: key no longer matches " & Now.ToString, TraceLevel.Warning)
                    Return SigningResults.UpdateConflict
                End If

                'If we get here, we can update the identity certificate
                DemoMatch = IdentityCertificate

                ' Setting DemoMatch and UninstCode to this installation and code sends every
                ' update with a key down the same-system reinstall branch below.
                UninstCode = key.Guid
            End If

            ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": DBUtilities.GetDemoMatch result " & DemoMatch & " at " & Now.ToString, TraceLevel.Verbose)

            If UninstCode <> "" Then
                ServiceSupport.ReportError("RegisterCertificate " & VersionOp & ": Previous Install Code " & UninstCode, TraceLevel.Verbose)
            End If

            If key IsNot Nothing Then

                ServiceSupport.ReportError("RegisterCertificate: Doing regular " & VersionOp & " (key present) " & Now.ToString & " key:" & key.Guid, TraceLevel.Verbose)

                'This count is necessary in order to do renewals.
                Dim DemoExpirationCount As Integer = 0

                ' For a fresh install, trimlist collects the distinct unique install GUIDs found
                ' for these identifiers; it and the code's existing installs are handed to
                ' MatchInstallation.
                If Not update Then
                    Dim dr As DataRow = Nothing
                    Dim trimlist As New ArrayList

                    ' Build a trim list of the unique install guids for the app
                    ' that match the currently queried unique install info
                    For Each dr In ds_uniqueByApp.Tables(0).Rows
                        Dim newguid As String = dr("UniqueInstallGUID").ToString
                        If Not trimlist.Contains(newguid) Then
                            trimlist.Add(newguid)
                        End If
                    Next

                    ServiceSupport.ReportError("RegisterCertificate " & VersionOp & " About to query InstallSearchString at " & Now.ToString, TraceLevel.Verbose)
                    uc_search = New DatabaseHelper(_Connection, m_ConnectionType)
                    da_InstallSearchString = uc_search.CreateDataAdapter(LicenseQueries.BuildInstallSearchQuery(key.Guid, trimlist), True)
                    ds_InstallSearchString = New DataSet

                    da_InstallSearchString.Fill(ds_InstallSearchString)

                    'Get the installations registered with this code
                    da_codeInstalls = uc_search.CreateDataAdapter(LicenseQueries.BuildInstallsForCodeQuery(key.Guid), True)
                    ds_codeInstalls = New DataSet
                    da_codeInstalls.Fill(ds_codeInstalls)

                    ServiceSupport.ReportError("RegisterCertificate " & VersionOp & " About to call GetInstallMatch " & Now.ToString, TraceLevel.Verbose)
                    ' MatchInstallation gives the decision, such as Success, CodeReuseWarning or
                    ' CodeReuseBlock, and InstallMatchGUIDString, UpdateMatch and
                    ' DemoExpirationCount are read from it below.
                    KeyValidation = LicenseQueries.MatchInstallation(ds_app, ds_InstallSearchString, ds_codeInstalls,
                                                                       key, identifiers, InstallMatchGUIDString, UpdateMatch, source.Algorithm, DemoExpirationCount, loadedtype, trimlist)

                    ServiceSupport.ReportError("RegisterCertificate " & VersionOp & " GetInstallMatch call complete " & Now.ToString, TraceLevel.Verbose)
                Else
                    'We don't need to retrieve the datasets here
                    KeyValidation = SigningResults.Success
                    ' Updates skip matching: the installation was verified above, so it counts as
                    ' a duplicate of itself and its GUID becomes the match.
                    UpdateMatch = True
                    InstallMatchGUIDString = DemoMatch
                End If

                If ds_InstallSearchString IsNot Nothing Then
                    ServiceSupport.ReportError("RegisterCertificate: dsk dataset size: " & ds_InstallSearchString.Tables(0).Rows.Count.ToString, TraceLevel.Verbose)
                End If

                If UpdateMatch Then
                    ServiceSupport.ReportError("RegisterCertificate: duplicate install detected", TraceLevel.Verbose)
                End If

                If InstallMatchGUIDString <> "" Then
                    ServiceSupport.ReportError("RegisterCertificate: Found InstallMatchGUIDString " & InstallMatchGUIDString, TraceLevel.Verbose)
                End If

                ServiceSupport.ReportError("RegisterCertificate: GetInstallMatch results " & KeyValidation.ToString, TraceLevel.Verbose)

                ' An existing installation with a code attached: either the same code is
                ' reinstalling on the same system, or a different code is taking the installation
                ' over.
                If DemoMatch <> "" AndAlso UninstCode <> "" Then
                    IdentityCertificate = DemoMatch

                    If UninstCode = key.Guid Then
                        ' Already installed on same system with same code
                        ServiceSupport.ReportError("RegisterCertificate " & _
                                    VersionOp & ": Reinstall on same system with same code " & Now.ToString, TraceLevel.Info)

                        ' A reinstall only needs the subscription checks; custom data is rewritten
                        ' for installs but left as is for updates.
                        KeyValidation = GetSubscriptionSigningResult(source, SigningResults.Success)
                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation

                        If resultcustomdata IsNot Nothing AndAlso Not update Then
                            'No custom data is loaded during update because we do it simply by existing unique install
                            UpdateCustomData(resultcustomdata, DemoMatch)
                            loadedtype = DataEntryTypes.MatchForUpdate
                        End If

                        Return KeyValidation
                    End If

                    'A different code is trying to update the usage

                    If KeyValidation = SigningResults.CodeReuseBlock Then
                        ' A blocked reuse still goes through RunPreviewCertificate, then returns
                        ' CodeReuseBlock without moving the installation.
                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                        Return KeyValidation
                    End If

                    'Installation update succeeded
                    KeyValidation = GetSubscriptionSigningResult(source, KeyValidation)
                    ' In this method RunPreviewCertificate is always called before a reassignment,
                    ' a registration or a custom data write. A non-Success answer from it is
                    ' returned in place of the licensing result, and then nothing is written.
                    ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                    If ReturnValidation <> SigningResults.Success Then Return ReturnValidation

                    'Move the unique install over to this code
                    LicenseQueries.ReassignUniqueInstall(_Connection, DemoMatch, AppName, key.Guid)

                    ' Custom data is only rewritten when the caller supplied some.
                    If resultcustomdata IsNot Nothing Then
                        UpdateCustomData(resultcustomdata, DemoMatch)
                        loadedtype = DataEntryTypes.MatchForUpdate
                    End If

                    ServiceSupport.ReportError("RegisterCertificate: Returning code " & KeyValidation.ToString, TraceLevel.Info)
                    Return KeyValidation
                End If


                ' No existing installation with a code attached. CodeReuseBlock is refused,
                ' Success and CodeReuseWarning go on, and any other result is returned unchanged
                ' without a preview.
                Select Case KeyValidation
                    Case SigningResults.CodeReuseBlock ' General failure, block.. no new info
                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                        Return KeyValidation
                    Case SigningResults.Success, SigningResults.CodeReuseWarning
                        ' MatchInstallation found an installation already registered to this code.
                        ' It is reused as the identity, and its custom data is rewritten unless
                        ' UpdateMatch flagged it as a duplicate.
                        If InstallMatchGUIDString <> "" Then
                            IdentityCertificate = InstallMatchGUIDString

                            'Installation update succeeded
                            KeyValidation = GetSubscriptionSigningResult(source, KeyValidation)
                            ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                            If ReturnValidation <> SigningResults.Success Then Return ReturnValidation

                            If Not UpdateMatch Then
                                UpdateCustomData(resultcustomdata, InstallMatchGUIDString)
                                loadedtype = DataEntryTypes.MatchForUpdate
                            End If

                            Return KeyValidation
                        End If

                        ' An installation without a code, found through the identifiers, is
                        ' converted: it is reassigned to this code and keeps its GUID as the
                        ' identity.
                        If DemoMatch <> "" Then
                            IdentityCertificate = DemoMatch

                            KeyValidation = GetSubscriptionSigningResult(source, KeyValidation)
                            ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                            If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                            LicenseQueries.ReassignUniqueInstall(_Connection, DemoMatch, AppName, key.Guid)

                            UpdateCustomData(resultcustomdata, DemoMatch)
                            Return KeyValidation
                        End If

                        ' if nothing else, handle the case that we don't have a demo/registration installation match
                        ' Create a new installation for the current info
                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, DemoExpirationCount, Nothing, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                        ' Otherwise a new installation is recorded for this code, and the GUID
                        ' left in InstallMatchGUIDString becomes the identity certificate. The
                        ' subscription checks are applied only when registration returns Success.
                        Dim retval3 As SigningResults = LicenseQueries.RegisterInstallation(_Connection, m_ConnectionType, ds_app, key, identifiers, source, InstallMatchGUIDString)
                        IdentityCertificate = InstallMatchGUIDString

                        UpdateCustomData(resultcustomdata, InstallMatchGUIDString)

                        If retval3 = SigningResults.Success Then
                            Return GetSubscriptionSigningResult(source, KeyValidation)
                        End If

                        Return retval3
                    Case Else
                        Return KeyValidation
                End Select
            Else
                ' Essentially ignore the retval and do the same thing as an initial install
                ' Store the specified guidstring
                If DemoMatch <> "" Then
                    ' With no key this is a demo request: an existing installation found through
                    ' the identifiers is reused, otherwise a new demo installation is registered.
                    ServiceSupport.ReportError("RegisterCertificate: demo match found at " & Now.ToString, TraceLevel.Verbose)
                    IdentityCertificate = DemoMatch

                    'Get the demoexpiration date
                    Dim dv As New DataView(ds_uniqueByApp.Tables(0))
                    ' Single quotes are doubled so that names containing them stay valid inside
                    ' the RowFilter string literals; dv(0) expects the DemoMatch row to be among
                    ' the rows loaded for these identifiers.
                    dv.RowFilter = "UniqueInstallGUID = '" & DemoMatch.Replace("'", "''") & "' AND ApplicationName = '" & AppName.Replace("'", "''") & "'"

                    Dim RegExpirationDate As DateTime = DateTime.MinValue
                    Dim dtval As Object = dv(0)("DemoExpiration")

                    If dtval IsNot Nothing AndAlso Not TypeOf dtval Is DBNull Then
                        RegExpirationDate = CDate(dtval)
                    End If

                    ' The stored demo expiry goes into the certificate, or MinValue when the
                    ' column is null.
                    source.UpdateCertificateDates(-1, RegExpirationDate)

                    ' If the code is being repurposed as a registered license from a demo license,
                    If UninstCode <> "" Then
                        ' An installation that already has a code is not returned to demo use: the
                        ' result is DemoExpired if its demo date has passed, else
                        ' DemoInstallOnRegisteredSystem, and nothing is written. A null date is
                        ' MinValue and so counts as expired.
                        If RegExpirationDate < Now Then
                            KeyValidation = SigningResults.DemoExpired
                        Else
                            KeyValidation = SigningResults.DemoInstallOnRegisteredSystem
                        End If

                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, 0, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                        Return KeyValidation
                    End If

                    ' A plain demo installation whose date has passed, or whose date is null and
                    ' so is MinValue, gets DemoExpired without any write.
                    If RegExpirationDate < Now Then
                        KeyValidation = SigningResults.DemoExpired

                        ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, 0, IdentityCertificate, InstallMatchGUIDString, DemoMatch, KeyValidation, identifiers)
                        If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                        Return KeyValidation
                    End If

                    ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, 0, IdentityCertificate, InstallMatchGUIDString, DemoMatch, SigningResults.Success, identifiers)
                    If ReturnValidation <> SigningResults.Success Then Return ReturnValidation

                    If resultcustomdata IsNot Nothing Then
                        UpdateCustomData(resultcustomdata, DemoMatch)
                        loadedtype = DataEntryTypes.MatchForUpdate
                    End If

                    Return SigningResults.Success
                Else
                    ServiceSupport.ReportError("RegisterCertificate: Demo install no match " & Now.ToString, TraceLevel.Info)
                    Dim returnvalue As SigningResults = SigningResults.Success

                    ReturnValidation = ServerDataEntry.RunPreviewCertificate(source, Me, update, 0, Nothing, InstallMatchGUIDString, DemoMatch, returnvalue, identifiers)
                    If ReturnValidation <> SigningResults.Success Then Return ReturnValidation
                    ' A new demo installation is recorded with a Nothing key; its GUID becomes the
                    ' identity certificate, and custom data is stored under it.
                    returnvalue = LicenseQueries.RegisterInstallation(_Connection, m_ConnectionType, ds_app, key, identifiers, source, InstallMatchGUIDString)
                    IdentityCertificate = InstallMatchGUIDString

                    UpdateCustomData(resultcustomdata, InstallMatchGUIDString)
                    Return returnvalue
                End If
            End If
        Catch ex As Exception
            ' Any exception in the flow, including ones rethrown by UpdateCustomData, is logged
            ' and becomes ServerError instead of propagating.
            ServiceSupport.ReportError("Exception in RegisterCertificate", ex, TraceLevel.Error)
            Return SigningResults.ServerError
        Finally
            If ds_app IsNot Nothing Then ds_app.Clear()
            If ds_regsubkey IsNot Nothing Then ds_regsubkey.Clear()
            If ds_uniqueByApp IsNot Nothing Then ds_uniqueByApp.Clear()
            If ds_InstallSearchString IsNot Nothing Then ds_InstallSearchString.Clear()
            If uc IsNot Nothing Then uc.Dispose()
            If uc_regsubkey IsNot Nothing Then uc_regsubkey.Dispose()
            If uc_unique IsNot Nothing Then uc_unique.Dispose()
            If uc_search IsNot Nothing Then uc_search.Dispose()

            ' The notification fires on every exit, early returns and ServerError included, unless
            ' loadedtype is NoEntry or notifications are suppressed. It passes whatever
            ' IdentityCertificate holds at that point, and errors while notifying are ignored.
            If loadedtype <> DataEntryTypes.NoEntry Then
                Try
                    If Not SuppressNotifications Then
                        OnLicenseEntered(AppName, IdentityCertificate, loadedtype) 'Fire event to interested parties
                    End If
                Catch notifyEx As Exception
                    'Do nothing, because it could be any sort of error condition
                End Try
            End If
        End Try
    End Function

#End Region

End Class
