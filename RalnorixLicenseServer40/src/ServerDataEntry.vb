' Keeps a shared registry of plug-in objects loaded from assemblies, grouped by lowercased
' application name with "~default" as a fallback group, and routes license-server hooks to them.
' AddEntry builds each entry by creating the object through reflection, then records an optional
' ProvideServerData method and an optional Dls.IPlugin interface. The lookup functions search the
' application's group first and then "~default". Server data and external commands use the first
' suitable entry, while preview, ProvideServerData2 and installation-code notifications call every
' IPlugin entry in both groups. The diagnostic functions turn the same registry into XML.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Reflection

Public Class ServerDataEntry

#Region "Configuration"
    ''' <summary>
    ''' The key is the lowercased application name, or "~default" for the fallback group. Each list
    ''' keeps entries in the order AddEntry added them, and that order decides which entry wins in
    ''' the first-match lookups below. Only AddEntry writes to it, under SyncLock.
    ''' </summary>
    Private Shared SDEList As New Dictionary(Of String, List(Of ServerDataEntry))
    ''' <summary>Holds an application name. The value ~default is used for activation types not specifying an application name.</summary>
    Private _applicationname As String
    ''' <summary>Assembly and location holding the ProvideServerData function</summary>
    Private _assemblypath As String
    ''' <summary>Assembly and location holding the ProvideServerData function, for diagnostic purposes.</summary>
    Private _asminfo As String
    ''' <summary>Type of object defining ProvideServerData. This may be the ObjectName tag from activation types, or a default object</summary>
    Private _objectname As String
    ''' <summary>Instantiated object providing the ProvideServerData function</summary>
    Private _instance As Object
    ''' <summary>Method pointer to the ProvideServerData method</summary>
    Private _provideServerDataMethod As MethodInfo
    ''' <summary>Interface pointer to the IPlugin interface if it is supported by the object.</summary>
    Private _iplugininterface As Dls.IPlugin = Nothing
    ''' <summary>License conflict error offset for this object.</summary>
    Private _erroroffset As Integer


    ''' <summary>
    ''' The constructor is private, so entries come only through AddEntry. Any exception raised
    ''' here, such as a missing file or type, reaches AddEntry, which logs it and does not register
    ''' the entry.
    ''' </summary>
    Private Sub New(appname As String, apppath As String, objectname As String, erroroffset As Integer, asminfo As String)
        _applicationname = appname
        _assemblypath = apppath
        _asminfo = asminfo
        _objectname = objectname
        _erroroffset = erroroffset
        ' CreateInstanceFrom loads the assembly from its file path and creates the named type with
        ' its parameterless constructor. Unwrap returns the object itself.
        _instance = Activator.CreateInstanceFrom(_assemblypath, _objectname).Unwrap()

        ServiceSupport.ReportError("Adding ServerData entries for app: " & appname & " entry: " & _assemblypath & " object:" & _objectname, TraceLevel.Info)

        ' Only a public instance method with exactly the parameters (String, String, String,
        ' StringDictionary) is found. Any other signature leaves _provideServerDataMethod as Nothing, and the
        ' entry then supplies no server data.
        _provideServerDataMethod = _instance.GetType.GetMethod("ProvideServerData", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, New Type() {GetType(String), GetType(String), GetType(String), GetType(Specialized.StringDictionary)}, Nothing)

        ' An object may offer both hooks, one of them, or neither. Entries with neither stay
        ' registered and still show up in GetActivePlugins and the registry document.
        If TypeOf (_instance) Is Dls.IPlugin Then
            _iplugininterface = DirectCast(_instance, Dls.IPlugin)
        End If


        If _provideServerDataMethod IsNot Nothing Then
            ServiceSupport.ReportError("Adding ProvideServerData method", TraceLevel.Verbose)
        End If

        If _iplugininterface IsNot Nothing Then
            ServiceSupport.ReportError("Adding IPlugin interface support", TraceLevel.Verbose)
        End If

    End Sub

    ''' <summary>
    ''' Callers get Nothing instead of an exception in three cases: when there is no method, when
    ''' the plug-in throws (Invoke wraps that exception), and when the returned Object can't be
    ''' converted to Byte(). The conversion also happens inside the Try.
    ''' </summary>
    Friend Function InvokeProvideServerData(appname As String, uniqueInstallGuid As String, installCode As String, customData As Specialized.StringDictionary) As Byte()
        If _provideServerDataMethod Is Nothing Then Return Nothing
        Try
            Return _provideServerDataMethod.Invoke(_instance, {appname, uniqueInstallGuid, installCode, customData})
        Catch ex As Exception
            ServiceSupport.ReportError("Error retrieving Server Data (ProvideServerData) assembly " & _assemblypath, ex, TraceLevel.Error)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Initialization"
    ''' <summary>
    ''' Returns True if either the application's group or "~default" holds an entry with the
    ''' ProvideServerData method. The provider string must be exactly "ProvideServerData",
    ''' case-sensitive; any other value gives False. For example, if "foo" has only IPlugin entries
    ''' but "~default" has one with the method, the result is True.
    ''' </summary>
    Friend Shared Function HasProvideServerDataEntry(appname As String, provider As String) As Boolean
        Dim serverdatalist As List(Of ServerDataEntry)
        ' An appname of Nothing also compares equal to "" in VB, so both cases skip straight to
        ' the default group.
        If appname <> "" Then
            ' Lowercasing matches the keys AddEntry stores, so the application lookup ignores
            ' case.
            serverdatalist = If(SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
            If serverdatalist IsNot Nothing Then

                For Each ssd As ServerDataEntry In serverdatalist
                    Select Case provider
                        Case "ProvideServerData"
                            If ssd._provideServerDataMethod IsNot Nothing Then Return True
                    End Select
                Next
            End If
        End If
        'Explicit app name match didn't find a match at all, try the default instead.
        serverdatalist = Nothing
        If (SDEList.ContainsKey("~default")) Then serverdatalist = SDEList("~default")

        If serverdatalist IsNot Nothing Then

            For Each ssd As ServerDataEntry In serverdatalist
                Select Case provider
                    Case "ProvideServerData"
                        If ssd._provideServerDataMethod IsNot Nothing Then Return True
                End Select
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the plug-in bytes as Base64, taking them from at most one entry per group: the first
    ''' one that has the method. For example, with app entries [A without the method, B returning
    ''' Nothing, C with the method], C is never called, and the first such entry in "~default" is
    ''' tried instead. The default plug-in still receives the caller's appname.
    ''' </summary>
    Friend Shared Function GetServerDataBase64(appname As String, uniqueInstallGuid As String, installCode As String, customData As Specialized.StringDictionary) As String
        Dim serverdata As Byte() = Nothing
        Dim serverdatalist As List(Of ServerDataEntry)

        If appname <> "" Then
            serverdatalist = If(SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
            If serverdatalist IsNot Nothing Then
                For Each sde As ServerDataEntry In serverdatalist
                    If sde._provideServerDataMethod IsNot Nothing Then
                        Try
                            serverdata = sde.InvokeProvideServerData(appname, uniqueInstallGuid, installCode, customData)
                        Catch ex As Exception
                            ServiceSupport.ReportError("ProvideServerData exception in " & sde._asminfo, ex, TraceLevel.Error)
                        End Try
                        ' Only the first entry with the method is consulted, whatever it returns.
                        Exit For
                    End If
                Next
            End If
        End If

        'No data from an explicit app name match, try the default instead.
        serverdatalist = Nothing
        ' The default group is tried whenever the application group produced no bytes. That
        ' includes a failure or a Nothing result from its plug-in, not only a missing group.
        If serverdata Is Nothing Then
            If SDEList.ContainsKey("~default") Then serverdatalist = SDEList("~default")

            If serverdatalist IsNot Nothing Then
                For Each sde As ServerDataEntry In serverdatalist
                    If sde._provideServerDataMethod IsNot Nothing Then
                        Try
                            serverdata = sde.InvokeProvideServerData(appname, uniqueInstallGuid, installCode, customData)
                        Catch ex As Exception
                            ServiceSupport.ReportError("ProvideServerData exception in " & sde._asminfo, ex, TraceLevel.Error)
                        End Try
                        Exit For
                    End If
                Next
            End If
        End If

        ' If neither group produced data, the result is Nothing.
        If serverdata Is Nothing Then Return Nothing
        ' An empty array from a plug-in gives an empty string here, not Nothing.
        Return Convert.ToBase64String(serverdata)
    End Function


    ''' <summary>
    ''' Calls PreviewCertificate on each IPlugin entry, first in the application group and then in
    ''' "~default", and stops at the first result other than Success. Each plug-in gets its own
    ''' LicensePluginSupport, whose metadata is saved only after a normal return. One ServiceSupport
    ''' manager is created on first need and shared by all plug-ins.
    ''' </summary>
    Friend Shared Function RunPreviewCertificate(certificate As LicenseCertificate2, dbs As LicenseStore, hasActivationID As Boolean, codeUsage As Integer, UniqueInstallGUID As String, installMatchedGuid As String, demoMatchedGuid As String, SigningResult As SigningResults, systemIds As Dls.SystemIdentifierInfo()) As SigningResults
        Dim sr As SigningResults = SigningResults.Success
        Dim retcode As Integer = 0

        Dim serverdatalist As List(Of ServerDataEntry) = Nothing
        Dim mymanager As Dls.IManagement = Nothing

        For q = 0 To 1
            Select Case q
                Case 0
                    serverdatalist = If(SDEList.ContainsKey(certificate.ApplicationName.ToLower), SDEList(certificate.ApplicationName.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select

            If serverdatalist IsNot Nothing Then
                For Each ssd As ServerDataEntry In serverdatalist
                    If ssd._iplugininterface IsNot Nothing Then
                        ' The manager is built only when some entry has IPlugin, so an application
                        ' without such plug-ins never opens one.
                        If mymanager Is Nothing Then mymanager = New ServiceSupport(dbs.ConnectionString, dbs.ConnectionType)
                        Dim myplugininstance As New LicensePluginSupport(certificate, dbs, codeUsage, hasActivationID, UniqueInstallGUID, SigningResult, systemIds) With {.PluginObjectName = ssd._objectname}
                        myplugininstance.SetMatchedGuids(installMatchedGuid, demoMatchedGuid)

                        Try
                            sr = ssd._iplugininterface.PreviewCertificate(myplugininstance, mymanager)
                            myplugininstance.SaveServerMetadata()
                        Catch ex As Exception
                            ServiceSupport.ReportError("Preview Certificate Error " & ssd._asminfo, ex, TraceLevel.Error)
                            ' retcode is still 0 here, because it is set only just before the
                            ' loops are left. A throwing plug-in therefore yields PluginBlock
                            ' itself, with no offset and no sr added, and no later plug-in runs.
                            Return CType(SigningResults.PluginBlock + (retcode * 100), SigningResults)
                        End Try

                        If sr <> SigningResults.Success Then
                            ' The blocking entry's configured offset is remembered so that the
                            ' returned code identifies which plug-in blocked.
                            retcode = ssd._erroroffset
                            ServiceSupport.ReportError("Install blocked by plugin " & ssd._asminfo & " result: " & sr.ToString, TraceLevel.Warning)
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Leaves the group loop as well, so a block from the application group keeps the
            ' "~default" plug-ins from running.
            If sr <> SigningResults.Success Then Exit For
        Next

        ' The code packs the offset and the plug-in's result together: with _erroroffset 2, the
        ' result is PluginBlock + 200 + sr. When nothing blocks, the function returns Nothing,
        ' which is SigningResults' zero value, rather than sr.
        If sr <> SigningResults.Success Then Return CType(SigningResults.PluginBlock + (retcode * 100) + sr, SigningResults)
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the certificate's system identifiers to every IPlugin entry of both groups through
    ''' PreviewCertificate before the installation is registered. A plug-in that sets
    ''' CertificateSystemIds replaces them in systemIds, and True tells the caller to write the new set
    ''' into the certificate. Blocking results are left to RunPreviewCertificate; a failing
    ''' plug-in is logged and does not stop the others.
    ''' </summary>
    Friend Shared Function PreviewCertSystemIdentifiers(certificate As LicenseCertificate2, dbs As LicenseStore, hasActivationID As Boolean, UniqueInstallGUID As String, ByRef systemIds As Dls.SystemIdentifierInfo()) As Boolean
        ' Stays False unless at least one plug-in flags a change, so the caller rewrites the
        ' certificate only when needed.
        Dim changed As Boolean = False
        Dim mymanager As Dls.IManagement = Nothing
        For q = 0 To 1
            Dim groupname As String = If(q = 0, certificate.ApplicationName.ToLower, "~default")
            If SDEList.ContainsKey(groupname) Then
                For Each ssd As ServerDataEntry In SDEList(groupname)
                    If ssd._iplugininterface IsNot Nothing Then
                        ' As in RunPreviewCertificate, one manager is created on first need and
                        ' shared by every plug-in in both groups.
                        If mymanager Is Nothing Then mymanager = New ServiceSupport(dbs.ConnectionString, dbs.ConnectionType)
                        ' Each plug-in gets codeUsage 0 and SigningResults.Success instead of real
                        ' values. It also gets systemIds as it stands now, so a later plug-in sees
                        ' the replacements made by an earlier one.
                        Dim myplugininstance As New LicensePluginSupport(certificate, dbs, 0, hasActivationID, UniqueInstallGUID, SigningResults.Success, systemIds) With {.PluginObjectName = ssd._objectname}
                        Try
                            ssd._iplugininterface.PreviewCertificate(myplugininstance, mymanager)
                            ' The list is taken only when the plug-in flagged a change. No server
                            ' metadata is saved on this path.
                            If myplugininstance._certificateSystemIdsChanged Then
                                systemIds = myplugininstance.CertificateSystemIds
                                changed = True
                            End If
                        Catch ex As Exception
                            ServiceSupport.ReportError("PreviewCertSystemIdentifiers Error " & ssd._asminfo, ex, TraceLevel.Error)
                        End Try
                    End If
                Next
            End If
        Next
        Return changed
    End Function

    ''' <summary>
    ''' Calls ProvideServerData2 on every IPlugin entry of both groups, with no early stop. A
    ''' failure is logged and skipped, and metadata is saved only for plug-ins that return normally.
    ''' </summary>
    Friend Shared Sub ProvideServerData2(certificate As LicenseCertificate2, dbs As LicenseStore, codeUsage As Integer, hasActivationID As Boolean, UniqueInstallGUID As String, SigningResult As SigningResults, systemIds As Dls.SystemIdentifierInfo())
        Dim mymanager As Dls.IManagement = Nothing
        For q = 0 To 1
            Dim serverdatalist As List(Of ServerDataEntry) = Nothing
            Select Case q
                Case 0
                    serverdatalist = If(SDEList.ContainsKey(certificate.ApplicationName.ToLower), SDEList(certificate.ApplicationName.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select
            If serverdatalist IsNot Nothing Then
                For Each ssd As ServerDataEntry In serverdatalist
                    If ssd._iplugininterface IsNot Nothing Then
                        If mymanager Is Nothing Then mymanager = New ServiceSupport(dbs.ConnectionString, dbs.ConnectionType)
                        Dim myplugininstance As New LicensePluginSupport(certificate, dbs, codeUsage, hasActivationID, UniqueInstallGUID, SigningResult, systemIds) With {.PluginObjectName = ssd._objectname}
                        Try
                            ssd._iplugininterface.ProvideServerData2(myplugininstance, mymanager)
                            myplugininstance.SaveServerMetadata()
                        Catch ex As Exception
                            ServiceSupport.ReportError("ProvideServerData2 Error " & ssd._asminfo, ex, TraceLevel.Error)
                        End Try

                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the entry whose object name matches ignoring case, searching the application group and
    ''' then "~default". The first match wins even without IPlugin: a match in the application group
    ''' that lacks the interface throws InvalidPluginObject, even if "~default" holds a usable entry
    ''' of the same name. appname and objectname must not be Nothing, because ToLower is called on
    ''' both.
    ''' </summary>
    Friend Shared Function RunExternalCommand(mgr As Dls.IManagement, dbs As LicenseStore, objectname As String, appname As String, command As String, installCode As String, uniqueInstallGuid As String, parameters As IDictionary) As Object
        Dim serverdatalist As List(Of ServerDataEntry)
        Dim serverdatatouse As ServerDataEntry = Nothing

        For q = 0 To 1
            serverdatalist = Nothing
            Select Case q
                Case 0
                    serverdatalist = If(SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select

            If serverdatalist IsNot Nothing Then
                For Each serv As ServerDataEntry In serverdatalist
                    If serv._objectname.ToLower = objectname.ToLower Then
                        serverdatatouse = serv
                        Exit For
                    End If
                Next
            End If
            ' A match in the application group ends the search, so the same name in "~default" is
            ' never reached.
            If serverdatatouse IsNot Nothing Then Exit For
        Next

        If serverdatatouse Is Nothing OrElse serverdatatouse._iplugininterface Is Nothing Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidPluginObject, objectname)
        Else
            Dim pluginsupport As New LicensePluginSupport(dbs, appname, command, installCode, uniqueInstallGuid, parameters)
            pluginsupport.PluginObjectName = objectname

            ' Assigning to the function name sets the return value. Exceptions from the plug-in
            ' are not caught here, so they propagate and SaveServerMetadata is skipped.
            RunExternalCommand = serverdatatouse._iplugininterface.ExternalCommand(pluginsupport, mgr)
            pluginsupport.SaveServerMetadata()
        End If
    End Function

    ''' <summary>
    ''' Uses the same lookup rules as RunExternalCommand, but the support object carries the
    ''' client's certificate document and the command or GUID instead of install details.
    ''' </summary>
    Friend Shared Function RunExternalClientCommand(mgr As Dls.IManagement, dbs As LicenseStore, objectname As String, appname As String, clientCertificate As Xml.XmlDocument, commandOrGuid As String, extraData As IDictionary) As Object

        Dim serverdatalist As List(Of ServerDataEntry)
        Dim serverdatatouse As ServerDataEntry = Nothing

        ' Nothing also equals "" here, so a missing object name returns Nothing with a warning
        ' instead of throwing.
        If objectname = "" Then
            ServiceSupport.ReportError("Call to ExternalClientPluginCommand with no ObjectName", TraceLevel.Warning)
            Return Nothing
        End If

        For q = 0 To 1
            serverdatalist = Nothing
            Select Case q
                Case 0
                    serverdatalist = If(SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select

            If serverdatalist IsNot Nothing Then
                For Each serv As ServerDataEntry In serverdatalist
                    If serv._objectname.ToLower = objectname.ToLower Then
                        serverdatatouse = serv
                        Exit For
                    End If
                Next
            End If
            If serverdatatouse IsNot Nothing Then Exit For
        Next

        If serverdatatouse Is Nothing OrElse serverdatatouse._iplugininterface Is Nothing Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidPluginObject, objectname)
        Else
            Dim pluginsupport As New LicensePluginSupport(dbs, appname, clientCertificate, commandOrGuid, extraData)
            pluginsupport.PluginObjectName = objectname

            RunExternalClientCommand = serverdatatouse._iplugininterface.ExternalCommand(pluginsupport, mgr)
            pluginsupport.SaveServerMetadata()

        End If

    End Function

    ''' <summary>
    ''' Lists object names from the application group and then "~default", keeping first-seen order
    ''' and dropping exact duplicates. For example, app ["A","B"] and default ["B","C"] give
    ''' ["A","B","C"]. Entries with neither hook are included.
    ''' </summary>
    Friend Shared Function GetActivePlugins(appname As String) As String()
        Dim ssd As ServerDataEntry = Nothing

        Dim serverdatalist As List(Of ServerDataEntry) = Nothing
        Dim reval As New List(Of String)

        For q = 0 To 1
            Select Case q
                Case 0
                    ' Unlike the other lookups, this one accepts Nothing for appname; only the
                    ' default group is then listed.
                    serverdatalist = If(appname IsNot Nothing AndAlso SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select

            If serverdatalist IsNot Nothing Then

                For Each ssd In serverdatalist
                    ' List.Contains compares with case, so "Obj" and "obj" would both be listed.
                    If reval.Contains(ssd._objectname) = False Then
                        reval.Add(ssd._objectname)
                    End If
                Next
            End If
        Next

        Return reval.ToArray

    End Function

    ''' <summary>
    ''' Notifies every IPlugin entry of both groups about newly created codes. A failing plug-in is
    ''' logged and the rest still run.
    ''' </summary>
    Friend Shared Sub InstallationCodesCreated(appname As String, mgr As Dls.IManagement, dbs As LicenseStore, codes As String())
        Dim serverdatalist As List(Of ServerDataEntry) = Nothing
        For q = 0 To 1
            Select Case q
                Case 0
                    serverdatalist = If(SDEList.ContainsKey(appname.ToLower), SDEList(appname.ToLower), Nothing)
                Case 1
                    serverdatalist = If(SDEList.ContainsKey("~default"), SDEList("~default"), Nothing)
            End Select

            If serverdatalist IsNot Nothing Then
                For Each ssd In serverdatalist
                    If ssd._iplugininterface IsNot Nothing Then
                        ' A manager built here is kept in mgr, so later plug-ins reuse it. A
                        ' manager supplied by the caller is used as given.
                        If mgr Is Nothing Then mgr = New ServiceSupport(dbs.ConnectionString, dbs.ConnectionType)
                        ' The typed Nothing selects the constructor overload whose last parameter
                        ' is an IDictionary, the same one RunExternalCommand uses. No metadata is
                        ' saved after this hook.
                        Dim myplugininstance As New LicensePluginSupport(dbs, appname, Nothing, Nothing, Nothing, CType(Nothing, IDictionary)) With {.PluginObjectName = ssd._objectname}
                        Try
                            ssd._iplugininterface.InstallationCodesCreated(myplugininstance, mgr, codes)
                        Catch ex As Exception
                            ServiceSupport.ReportError("InstallationCodesCreated Error " & ssd._asminfo, ex, TraceLevel.Error)
                        End Try
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>Adds an entry to the list of provider dlls. An entry includes an object name separated by a comma.</summary>
    Friend Shared Sub AddEntry(appname As String, assemblydesc As String, assemblypath As String, erroroffset As Integer)
        Dim serverdata As ServerDataEntry = Nothing
        Try
            ' assemblydesc has the form "file,type". For example, "Plug.dll,My.Obj" with
            ' assemblypath "plugins" loads "plugins\Plug.dll" and creates "My.Obj". Parts after
            ' the second are ignored, and spaces are kept, so "Plug.dll, My.Obj" asks for "
            ' My.Obj". With fewer than two parts, uris(1) throws, which is caught and logged
            ' below.
            Dim uris() As String = assemblydesc.Split(","c)

            ' The whole description is kept as _asminfo and used to name this entry in later error
            ' messages.
            serverdata = New ServerDataEntry(appname, assemblypath & "\" & uris(0), uris(1), erroroffset, assemblydesc)

            SyncLock SDEList
                If SDEList.ContainsKey(appname.ToLower) = False Then SDEList.Add(appname.ToLower, New List(Of ServerDataEntry))
                ' Adding the same description twice gives two entries. First-match lookups use the
                ' earlier one, while the call-all hooks run both.
                SDEList(appname.ToLower).Add(serverdata)
                ServiceSupport.ReportError("Adding ProvideServerData entry for app: " & appname & " entry: " & assemblydesc, TraceLevel.Info)
            End SyncLock
        Catch ex As Exception
            ServiceSupport.ReportError("Error loading server data entry for: " & appname & " entry: " & assemblydesc, ex, TraceLevel.Error)
        End Try

    End Sub

    ''' <summary>Produces an XElement for standard diagnostics reports. </summary>
    Friend Function ToXElement() As XElement
        ' The empty namespace keeps every element name unqualified in the report.
        Dim ns As XNamespace = XNamespace.Get("")
        Dim ssdetail As XName = ns.GetName("serverdataentry")
        Dim xp As XName = ns.GetName("defaultdisplay")
        Dim aa As XName = ns.GetName("application")
        Dim pp As XName = ns.GetName("path")
        Dim oo As XName = ns.GetName("objectname")
        Dim ai As XName = ns.GetName("asminfo")
        Dim pinfo As XName = ns.GetName("provideserverdata")
        Dim ipinfo As XName = ns.GetName("implementsiplugin")
        Dim eoff As XName = ns.GetName("erroroffset")

        Dim ssdxml As New XElement(ssdetail)
        ' The defaultdisplay attribute names which child element a viewer shows by default.
        ssdxml.Add(New XAttribute(xp, "asminfo"))

        Dim ssdsub As XElement

        ssdsub = New XElement(aa)
        ssdsub.Add(_applicationname)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(pp)
        ssdsub.Add(_assemblypath)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(oo)
        ssdsub.Add(_objectname)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(ai)
        ssdsub.Add(_asminfo)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(pinfo)
        ' LINQ to XML writes Boolean content as "true" or "false".
        ssdsub.Add(_provideServerDataMethod IsNot Nothing)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(ipinfo)
        ssdsub.Add(_iplugininterface IsNot Nothing)
        ssdxml.Add(ssdsub)

        ssdsub = New XElement(eoff)
        ssdsub.Add(_erroroffset)
        ssdxml.Add(ssdsub)

        Return ssdxml

    End Function

    ''' <summary>
    ''' Emits one serverdataentry per registered entry across all groups, in dictionary enumeration
    ''' order, followed by SystemMatch's own diagnostic element.
    ''' </summary>
    Friend Shared Function BuildRegistryDocument() As XDocument
        Dim ns As XNamespace = XNamespace.Get("")
        Dim serverdatamain As XName = ns.GetName("serverdata")

        BuildRegistryDocument = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))

        Dim srvdata As New XElement(serverdatamain)

        ' The double From flattens every group's list into one sequence of elements.
        srvdata.Add((From pair In SDEList From se In pair.Value Select se.ToXElement))
        srvdata.Add(SystemMatch.GetDiagnosticInfo())

        BuildRegistryDocument.Add(srvdata)
    End Function

    ''' <summary>
    ''' Collects the distinct object names of IPlugin entries that report DiagnosticInfoAvailable.
    ''' Because of AndAlso, the property is read only for names not already listed.
    ''' </summary>
    Private Shared Function AllDiagnosticEntries() As List(Of String)
        AllDiagnosticEntries = New List(Of String)

        For Each appname As String In SDEList.Keys
            For Each se As ServerDataEntry In SDEList(appname)
                If AllDiagnosticEntries.Contains(se._objectname) = False AndAlso se._iplugininterface IsNot Nothing AndAlso se._iplugininterface.DiagnosticInfoAvailable Then
                    AllDiagnosticEntries.Add(se._objectname)
                End If
            Next
        Next
    End Function
    ''' <summary>Retrieves a list of the available diagnostic plugins from the server. This list is used by the DLS client to list available diagnostics when running the client in interactive mode.</summary>
    Friend Shared Function BuildDiagnosticList() As XElement
        Dim availabledianosticplugins = AllDiagnosticEntries()
        Dim ns As XNamespace = XNamespace.Get("")
        Dim plugindiaglist As XName = ns.GetName("diagnosticlist")
        Dim plugindiag As XName = ns.GetName("diagnosticinfo")
        Dim nn As XName = ns.GetName("name")
        Dim dd As XName = ns.GetName("description")
        ' Each name gets the same fixed description, since the plug-ins supply no text of their
        ' own here.
        Return New XElement(plugindiaglist, availabledianosticplugins.Select(Function(x) New XElement(plugindiag, {New XElement(nn, x), New XElement(dd, "plugin diagnostics")})))
    End Function

    ''' <summary>Returns diagnostic element of interest.</summary>
    Friend Shared Function BuildPluginDiagnostics(objectname As String, ss As Dls.IManagement) As XDocument
        Dim ns As XNamespace = XNamespace.Get("")
        Dim plugindiagnostics As XName = ns.GetName("plugindiagnostics")
        Dim plugindiaginfo As XName = ns.GetName("plugindiagnostic")
        Dim appinfo As XName = ns.GetName("appname")
        Dim reportresult As XName = ns.GetName("result")

        Dim msgdoc As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))

        Dim x As XElement = New XElement(plugindiagnostics)
        ' The empty text keeps the root written with separate start and end tags, even when no
        ' plug-in matches.
        x.Add("")
        msgdoc.Add(x)


        For Each appname As String In SDEList.Keys
            For Each se As ServerDataEntry In SDEList(appname)
                ' This match is case-sensitive, unlike the command lookups. An object registered
                ' under several groups gives one plugindiagnostic per group, each called with that
                ' group's lowercased key. Exceptions from ProvideDiagnosticInfo are not caught.
                If se._objectname = objectname AndAlso se._iplugininterface IsNot Nothing Then
                    x = New XElement(plugindiaginfo)
                    x.Add({New XElement(appinfo, appname), New XElement(reportresult, se._iplugininterface.ProvideDiagnosticInfo(appname, ss))})
                    msgdoc.Root.Add(x)
                End If
            Next
        Next

        Return msgdoc
    End Function

#End Region
End Class
