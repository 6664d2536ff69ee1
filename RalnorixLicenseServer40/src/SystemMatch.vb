Imports Ralnorix.Dls

Imports System.Configuration
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO

''' <summary>
''' System Match processing class. Handles built-in matching routines based on methods
''' defined in the configuration files, determines when system match objects have been
''' specified for specific application names, and instantiates and retrieves information
''' from the objects. Also handles built in system match logic
''' </summary>
''' <remarks>Match algorithms should return true if the hardware match is
''' considered to indicate a match. Matching can be either considered "loose" i.e.
''' more of the existing match items have to match, and "tight" i.e. less have to match.
''' Algorithms can also be either preserving i.e. they effectively try to match
''' across hardware changes, or non-preserving.</remarks>
Public Class SystemMatch

    ''' <summary>System Match functions loaded from configuration document.</summary>
    Shared SystemMatchObjects As New Hashtable

    ''' <summary>Match identifiers to exclude when considering demo match</summary>
    Shared DefaultExcludeIds As ArrayList

    ''' <summary>Shared constructor that initiates match objects specified in configuration file.</summary>
    ''' <remarks>Since the constructor requires access to the config file and components, this
    ''' information is loaded when the class is first instantiated.</remarks>
    Shared Sub New()
        ' Runs once, before SystemMatch is first used. Without a config document only code
        ' registrations and the built-in algorithms are available.
        Dim ConfigDoc As XmlDocument = Nothing
        ConfigDoc = ServiceSupport._configDocument
        ServiceSupport.ReportError("Entered SystemMatch Shared Constructor", TraceLevel.Verbose)

        If ConfigDoc Is Nothing Then
            ServiceSupport.ReportError("No config document found", TraceLevel.Info)
        End If

        Dim AppName As String
        Dim ComponentString As String
        Dim DefaultExcludeIdsString As String
        Dim cf As XmlNode
        If Not ConfigDoc Is Nothing Then
            Dim cfl As XmlNodeList = ConfigDoc.GetElementsByTagName("SystemMatchAlgorithms")
            If cfl Is Nothing Then
                Exit Sub
            End If
            ' Exactly one SystemMatchAlgorithms element is required. With none or several, no
            ' matchers come from configuration and DefaultExcludeIds stays Nothing.
            If cfl.Count <> 1 Then
                Exit Sub
            End If
            cfl = cfl.Item(0).ChildNodes
            For Each cf In cfl
                ' Reset for each entry so a missing attribute does not inherit the previous
                ' entry's value.
                AppName = Nothing
                ComponentString = Nothing
                DefaultExcludeIdsString = Nothing
                If cf.Name = "add" Then
                    ' An exception for one entry is swallowed so the remaining entries are still
                    ' processed.
                    Try
                        If Not cf.Attributes("application") Is Nothing Then
                            AppName = cf.Attributes("application").Value
                        End If
                        If Not cf.Attributes("value") Is Nothing Then
                            ComponentString = cf.Attributes("value").Value
                        End If
                        ' This comparison is case-sensitive, so only application="default" spelled
                        ' exactly supplies excludeDefaultIds, even though registration keys are
                        ' lowercased. A later default entry replaces the list. Items are not
                        ' trimmed, so "A, B" yields "A" and " B".
                        If AppName = "default" _
                           And Not cf.Attributes("excludeDefaultIds") Is Nothing Then
                            DefaultExcludeIdsString = cf.Attributes("excludeDefaultIds").Value
                            Try
                                DefaultExcludeIds = _
                                    New ArrayList(DefaultExcludeIdsString.Split(New Char() {","}))

                            Catch e As Exception
                                ServiceSupport.ReportError("Unable to parse entry for excludeDefaultIds " & _
                                    DefaultExcludeIdsString, TraceLevel.Error)
                            End Try

                        End If

                        ' In VB a Nothing string equals "", so an entry lacking either attribute
                        ' is not registered. A default entry without value can still set
                        ' DefaultExcludeIds above.
                        If AppName <> "" And ComponentString <> "" Then
                            RegisterFromComponentString(AppName, ComponentString, ServiceSupport._pluginsFolder)
                        End If

                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>Loads interface with type based on component string data.</summary>
    ''' <param name="AppName">Name of the MatchObject - typically application name</param>
    ''' <param name="ComponentString">Comma delimited component information - assembly name,class name</param>
    ''' <param name="AppRoot">Folder containing the component assembly</param>
    ''' <remarks> This function loads the assembly and class defined in the 
    ''' config file and registers the supplied object for later use in match validation.</remarks>
    Private Shared Sub RegisterFromComponentString(ByVal AppName As String, ByVal ComponentString As String, _
        ByVal AppRoot As String)
        ' Component string should indicate class information to load via Reflection
        ' For reference, the line should be of the form:
        ' <add application="appname" value="dlcomponent.dll,dlclass" />
        Dim TempText() As String
        Dim MatchObject As Object
        Try
            ' "dlcomponent.dll,dlclass" gives the file name relative to AppRoot and the type name
            ' to create. Without a comma, TempText(1) throws and the exception is logged below.
            ' The text after the comma is used as is, including spaces, and parts after a second
            ' comma are ignored.
            TempText = ComponentString.Split(New Char() {","})

            MatchObject = Activator.CreateInstanceFrom(AppRoot & "\" & TempText(0), TempText(1)).Unwrap
            ' Objects implementing neither interface are not registered, because the check methods
            ' cast to one of them.
            If TypeOf MatchObject Is ISystemMatch OrElse TypeOf MatchObject Is ISystemMatch2 Then
                RegisterMatchProcess(AppName, MatchObject)
                ServiceSupport.ReportError("System match object " & TempText(1) & " registered", TraceLevel.Info)
            Else
                ServiceSupport.ReportError("System match object " & TempText(1) & " does not implement ISystemMatch or ISystemMatch2", _
                    TraceLevel.Error)
                Exit Sub
            End If
            ServiceSupport.ReportError("Adding match processor to " & AppName, TraceLevel.Verbose)
        Catch ex As Exception
            ServiceSupport.ReportError("Exception occurred adding match processor to " & AppName, ex, TraceLevel.Error)
        End Try
    End Sub

    ''' <summary>Retrieves array of default match algorithms to exclude for specified application, or Nothing if none specified.</summary>
    ''' <param name="AppName">Application name to use in matching</param>
    ''' <returns>ExcludeDemoIdentifiers from supplied application or Nothing/VB6 Null is none specified.</returns>
    ''' <remarks>Uses the ExcludeDemoIdentifiers method to determine whether a default list of exclusions
    ''' is requested.</remarks>
    Friend Shared Function GetExcludeDemoIdentifiers(ByVal AppName As String) As ArrayList
        Dim MFuncs As Object = Nothing
        Dim Imeth As MethodInfo
        Dim Retvals As ArrayList
        ' Lookup order matches the check methods: the lowercased application key first, then
        ' "default".
        SyncLock SystemMatchObjects.SyncRoot
            If SystemMatchObjects.Contains(AppName.ToLower) Then
                MFuncs = SystemMatchObjects(AppName.ToLower)
            End If
            If MFuncs Is Nothing AndAlso SystemMatchObjects.Contains("default") Then
                MFuncs = SystemMatchObjects("default")
            End If
        End SyncLock

        ' DefaultExcludeIds applies only when no matcher object is registered under either key. A
        ' registered object's answer replaces it, even when that answer is Nothing.
        If MFuncs Is Nothing Then
            If Not DefaultExcludeIds Is Nothing AndAlso DefaultExcludeIds.Count > 0 Then
                Return DefaultExcludeIds
            End If
            Return Nothing
        End If

        ' The method is found by name through reflection, so the object need not declare it on
        ' either interface. Without a public parameterless method of that name the result is
        ' Nothing. The call runs outside the lock.
        Imeth = MFuncs.GetType.GetMethod("ExcludeDemoMatchIdentifiers")
        If Imeth Is Nothing Then
            Return Nothing
        End If
        Try
            ' The return value is converted to ArrayList. An exception from the call or from the
            ' conversion is logged, and Nothing is returned.
            Retvals = Imeth.Invoke(MFuncs, BindingFlags.Public Or BindingFlags.InvokeMethod, Nothing, Nothing, Nothing)
            Return Retvals
        Catch e As Exception
            ServiceSupport.ReportError("ExcludeDemoMatchIdentifiers", e, TraceLevel.Error)
            Exit Function
        End Try
    End Function

#Region "DiagnosticChanges"
    ''' <summary>Retrieves XML element containing diagnostic information on System Match.</summary>
    ''' <returns>XElement containing diagnostic information on SystemMatch.</returns>
    ''' <remarks>Provides a listing of application names and matching objects for the registered
    ''' .NET objects.</remarks>
    Friend Shared Function GetDiagnosticInfo() As XElement
        ' One registration produces <SystemMatch
        ' defaultdisplay="application"><application>myapp</application><matchobject>type full
        ' name</matchobject></SystemMatch>, with the application shown as its lowercased key.
        Dim BaseNamespace As XNamespace = XNamespace.Get("")
        Dim RootName As XName = BaseNamespace.GetName("SystemMatchProcessors")
        Dim MatchName As XName = BaseNamespace.GetName("SystemMatch")
        Dim DefaultAttr As XName = BaseNamespace.GetName("defaultdisplay")
        Dim ApplicationElement As XName = BaseNamespace.GetName("application")
        Dim MatchObjectElement As XName = BaseNamespace.GetName("matchobject")

        SyncLock SystemMatchObjects.SyncRoot
            Dim XDoc As XElement = New XElement(RootName, _
                                                From MatchObject In SystemMatchObjects.Keys _
                                                Select New XElement(MatchName, New XAttribute(DefaultAttr, "application"), _
                                                              New XElement(ApplicationElement, MatchObject), _
                                                              New XElement(MatchObjectElement, SystemMatchObjects(MatchObject).GetType.FullName)))
            Return XDoc
        End SyncLock
    End Function
#End Region

    ''' <summary>Exposed call to register match components from code.</summary>
    ''' <param name="ApplicationName">Name used for application to match.</param>
    ''' <param name="MatchFunctions">Object supporting SystemMatch Functions to be accessible by application name.</param>
    ''' <remarks>No plans to document this in the web help yet as it does not 
    ''' work in a web based scenario.</remarks>
    Public Shared Sub RegisterMatchProcess(ByVal ApplicationName As String, ByVal MatchFunctions As Object)
        ' Keys are lowercased so lookups are case-insensitive. Registering again replaces the
        ' earlier object, and passing Nothing only removes it. The object should implement
        ' ISystemMatch or ISystemMatch2, since the check methods cast to ISystemMatch whenever it
        ' is not ISystemMatch2.
        SyncLock SystemMatchObjects.SyncRoot
            If SystemMatchObjects.Contains(ApplicationName.ToLower) Then
                SystemMatchObjects.Remove(ApplicationName.ToLower)
            End If
            If Not MatchFunctions Is Nothing Then
                SystemMatchObjects.Add(ApplicationName.ToLower, MatchFunctions)
            End If
        End SyncLock
    End Sub

    ''' <summary>Check bool based on match at initial installation.</summary>
    ''' <param name="AppName">Name of the application used for determining which component to use.</param>
    ''' <param name="Identifiers">Identifiers to match.</param>
    ''' <returns>True if system ID is "close enough" to match to current configuration.</returns>
    ''' <remarks>Determines how much leeway is used in checking for appropriate original installation.</remarks>
    Friend Shared Function CheckInstallationMatch(ByVal AppName As String, _
                                                ByVal Identifiers() As SystemIdentifierInfo, _
                                                ByVal ExistingEntries() As SystemIdentifierInfo, _
                                                ByVal DefMatch As BuiltInMatchAlgorithms, _
                                                ByVal IdType As DataEntryTypes) As Boolean
        ' Retrieve object from hashtable which maps application name to class
        Dim MFuncs As Object

        ' Precedence is the application matcher, then the "default" matcher, then the DefMatch
        ' built-ins. DefMatch is ignored whenever an object is registered. The external call runs
        ' while the lock is held, so registrations and other installation checks wait until it
        ' returns.
        SyncLock SystemMatchObjects.SyncRoot
            If SystemMatchObjects.Contains(AppName.ToLower) Then
                MFuncs = SystemMatchObjects(AppName.ToLower)
                Try
                    If TypeOf MFuncs Is ISystemMatch2 Then
                        ' ISystemMatch2 receives a DefaultSystemMatchCaller so it can fall back to
                        ' the built-in algorithms. It also receives the identifier type.
                        Return CType(MFuncs, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, IdType)
                    End If
                    Return CType(MFuncs, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    ' Failures are logged and rethrown. They do not fall through to the default
                    ' matcher or to the built-ins.
                    ServiceSupport.ReportError("Error in external install match processor for App " & AppName, ex, TraceLevel.Error)
                    Throw ex
                End Try
            End If
            If SystemMatchObjects.Contains("default") Then
                MFuncs = SystemMatchObjects("default")
                Try
                    If TypeOf MFuncs Is ISystemMatch2 Then
                        Return CType(MFuncs, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, IdType)
                    End If
                    Return CType(MFuncs, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    ServiceSupport.ReportError("Error in external install match processor for App " & AppName, ex, TraceLevel.Error)
                    Throw ex
                End Try
            End If
        End SyncLock

        Select Case DefMatch
            Case BuiltInMatchAlgorithms.originalloose
                Return SystemMatch.OriginalInstallationMatch(Identifiers, ExistingEntries)

            Case BuiltInMatchAlgorithms.newdefault
                Return SystemMatch.DefaultInstallationMatch(Identifiers, ExistingEntries)

            Case BuiltInMatchAlgorithms.tight
                Return SystemMatch.TightInstallationMatch(Identifiers, ExistingEntries)

            ' An unrecognised algorithm refuses installation matches, whereas CheckDemoMatch
            ' accepts on the same value.
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>Matches based on match algorithm defined in application's methods, or default if none specified.</summary>
    ''' <param name="AppName">Name of the application used for determining which component to use.</param>
    ''' <param name="Identifiers">Identifiers to match.</param>
    ''' <returns>True if system ID is "close enough" to match to current configuration.</returns>
    ''' <remarks>Determines how much leeway is used in checking for appropriate license usage.</remarks>
    Friend Shared Function CheckDemoMatch(ByVal AppName As String, _
                                            ByVal Identifiers() As SystemIdentifierInfo, _
                                            ByVal ExistingEntries() As SystemIdentifierInfo, _
                                                ByVal DefMatch As BuiltInMatchAlgorithms, _
                                                ByVal IdType As DataEntryTypes) As Boolean

        Dim MFuncs As Object

        ' Retrieve object from hashtable which maps application name to class
        SyncLock SystemMatchObjects.SyncRoot
            ' Same precedence as CheckInstallationMatch: application, then "default", then
            ' DefMatch.
            If SystemMatchObjects.Contains(AppName.ToLower) Then
                MFuncs = SystemMatchObjects(AppName.ToLower)
                Try
                    If TypeOf MFuncs Is ISystemMatch2 Then
                        Return CType(MFuncs, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, IdType)
                    End If
                    Return CType(MFuncs, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    ServiceSupport.ReportError("Error in external demo match processor for App " & AppName, ex, TraceLevel.Error)
                    Throw ex
                End Try
            End If

            If SystemMatchObjects.Contains("default") Then
                MFuncs = SystemMatchObjects("default")
                Try
                    If TypeOf MFuncs Is ISystemMatch2 Then
                        Return CType(MFuncs, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, IdType)
                    End If
                    Return CType(MFuncs, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    ServiceSupport.ReportError("Error in external demo match processor (default) on App " & AppName, ex, TraceLevel.Error)
                    Throw ex
                End Try
            End If
        End SyncLock

        ' Default to built-in match functions.
        Try
            Select Case DefMatch
                Case BuiltInMatchAlgorithms.originalloose
                    Return SystemMatch.OriginalDemoMatch(Identifiers, ExistingEntries)
                Case BuiltInMatchAlgorithms.newdefault
                    Return SystemMatch.DefaultDemoMatch(Identifiers, ExistingEntries)
                Case BuiltInMatchAlgorithms.tight
                    Return SystemMatch.TightDemoMatch(Identifiers, ExistingEntries)
                ' Unlike installations, an unrecognised algorithm accepts the demo match.
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>Checks the INCLUDE and EXCLUDE entries of a match set against Existing entries.</summary>
    ''' <param name="MatchSet">Set of system identifier info to match</param>
    ''' <param name="ExistingEntries">Set of system identifier info in table to check against.</param>
    ''' <param name="IsInstallationMatch">True if matching existing installation, false if matching demo.</param>
    ''' <returns>True or false, depending on whether specifed entries are present in which existing entries.</returns>
    ''' <remarks>Handles logic with INCLUDE and EXCLUDE entities.</remarks>
    Private Shared Function DetermineMatchSet(ByVal MatchSet() As SystemIdentifierInfo, _
                                      ByVal ExistingEntries() As SystemIdentifierInfo, _
                                      ByVal IsInstallationMatch As Boolean) As Boolean
        ' Install mode: the first _LSEXCLUDE entry in MatchSet decides the result. It is True if
        ' that entry equals an existing entry and False otherwise, and later entries are not
        ' examined. With no _LSEXCLUDE entries the result is True. Demo mode: the result is True
        ' as soon as any _LSINCLUDE entry equals an existing entry, otherwise False. With an empty
        ' MatchSet, install mode gives True and demo mode gives False.
        Dim Newname As String
        For Each MLocal As SystemIdentifierInfo In MatchSet
            ' On installations the EXCLUDE entries, on demos the INCLUDE entries
            ' are looked up in the existing entries.
            Newname = MLocal.Name
            If (IsInstallationMatch AndAlso Newname.EndsWith("_LSEXCLUDE")) _
                OrElse (Not IsInstallationMatch AndAlso Newname.EndsWith("_LSINCLUDE")) Then
                For Each ELocal As SystemIdentifierInfo In ExistingEntries
                    If MLocal.Equals(ELocal) Then
                        Return True
                    End If
                Next
                If IsInstallationMatch Then
                    Return False
                End If
            End If
            ' This is checked in both modes. In install mode it can return True before a later
            ' _LSEXCLUDE entry is reached.
            If (Newname = "domaininfo2_LSINCLUDE") Then
                For Each ELocal As SystemIdentifierInfo In ExistingEntries
                    ' We'll really only count this as an include if both the 
                    ' include entry's value and domaininfo2 are present.
                    If ELocal.Name = "domaininfo2" AndAlso MLocal.Value = ELocal.Value Then
                        Return True
                    End If
                Next
            End If
        Next
        If IsInstallationMatch Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>Determines whether supplied Id name indicates exclusion or whether normal.</summary>
    ''' <param name="MatchName">Id Name to test</param>
    ''' <returns>True if known but hanndled as exclusion or ignore item.</returns>
    Private Shared Function HandledSpecially(ByVal MatchName As String) As Boolean
        ' Names with these suffixes are rules rather than hardware items, so the counting
        ' algorithms skip them.
        If MatchName.EndsWith("_LSINCLUDE") OrElse MatchName.EndsWith("_LSEXCLUDE") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>Scans for the number of matches of this name and complains if the number of matches is not equal</summary>
    ''' <param name="Name">Identifier name to count</param>
    ''' <param name="MatchSet">Set of system identifier info to match</param>
    ''' <param name="ExistingEntries">Set of system identifier info in table to check against.</param>
    ''' <param name="MatchCount">By Ref: Returns # of matching entries when the counts are compared.</param>
    ''' <returns>-1 if no matching entries found, 0 if # existing entries and # match don't match.</returns>
    ''' <history>
    ''' 6/26/2015   Fixes to increase matching behavior on installed apps and demos
    ''' that aren't seeing a match on fingerprint items (mainly NICMAC) that change. Result is
    ''' that existing demos or installations that otherwise are close custommers will be
    ''' better able to activate after changing a network card.
    ''' </history>
    Private Shared Function FindMatchCount(ByVal Name As String, ByVal MatchSet() As SystemIdentifierInfo, _
                                           ByVal ExistingEntries() As SystemIdentifierInfo, _
                                           Optional ByRef MatchCount As Integer = 0) As Integer
        ' Returns -1 if Name is absent from both sets, a positive count if the entries pass, and 0
        ' otherwise. MatchCount receives the raw number of equal pairs, but only on the final
        ' path.
        Dim MatchEntries As New List(Of SystemIdentifierInfo)
        Dim InstallEntries As New List(Of SystemIdentifierInfo)
        Dim MatchCounter As Integer
        Dim Indeterminate As Integer

        For Each MLocal As SystemIdentifierInfo In MatchSet
            If MLocal.Name = Name Then
                MatchEntries.Add(MLocal)
            End If
        Next
        For Each ELocal As SystemIdentifierInfo In ExistingEntries
            If ELocal.Name = Name Then
                InstallEntries.Add(ELocal)
            End If
        Next

        ' -1 means the name appears on neither side. Callers treat that differently from 0, which
        ' means present but not matching.
        If MatchEntries.Count = 0 AndAlso InstallEntries.Count = 0 Then
            Return -1
        End If

        MatchCounter = 0
        For Each MLocal In MatchEntries
            For Each ELocal In InstallEntries
                ' Every equal pair counts, so duplicate entries on either side can push
                ' MatchCounter above the size of either list.
                If MLocal.Equals(ELocal) Then
                    MatchCounter = MatchCounter + 1
                End If
            Next
        Next

        ' Option on demos to not consider if one installed 
        ' item (perhaps a trial?)
        If MatchEntries.Count = 1 OrElse InstallEntries.Count = 1 Then
            ' If either side has exactly one entry and there is exactly one equal pair, it counts
            ' as a match. MatchCount is not assigned here or on the -1 path.
            If MatchCounter = 1 Then
                Return 1
            End If
        End If


        ' Allow for one of each mismatched -- typically 
        ' mouse on machine
        Indeterminate = MatchEntries.Count
        If InstallEntries.Count < Indeterminate Then
            Indeterminate = InstallEntries.Count
        End If
        ' One mismatch is tolerated within the smaller list. Example: 4 entries against 3 with 2
        ' equal gives a threshold of 3-1=2, so 2 is returned. With only 1 equal the result is 0,
        ' though MatchCount reports 1. If either list is empty the threshold is -1 and the result
        ' is 0.
        Indeterminate = Indeterminate - 1

        MatchCount = MatchCounter
        If MatchCounter >= Indeterminate Then
            Return MatchCounter
        End If
        Return 0
    End Function

    ''' <summary>Scans over unique entries and returns true if a specified number of those items are equal.</summary>
    ''' <param name="MatchCount">Number that needs to be equal in each list</param>
    ''' <param name="MatchSet">Match system identifiers to scan</param>
    ''' <param name="ExistingEntries">Entries in configuration to scan against</param>
    ''' <returns>true if the number of items in each set matches the specified input parameter.</returns>
    ''' <history>
    ''' 6/26/2015   Created to help address installed and demo activations that aren't
    ''' working when unique items, usually NICMACs, change.
    ''' </history>
    Private Shared Function MinimumUniqueInCommon(ByVal MatchCount As Integer, _
        ByVal MatchSet() As SystemIdentifierInfo, _
        ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Only distinct names taken from MatchSet are considered, leaving out NICMAC, HDInfo and
        ' the rule entries. Names present only in ExistingEntries never count.
        Dim ExistingNames As List(Of String)
        Dim GlobalMatchCount As Integer = 0
        ExistingNames = New List(Of String)
        For Each ELocal As SystemIdentifierInfo In MatchSet
            If Not HandledSpecially(ELocal.Name) _
                AndAlso ELocal.Name <> "NICMAC" _
                AndAlso ELocal.Name <> "HDInfo" _
                AndAlso Not ExistingNames.Contains(ELocal.Name) Then
                ExistingNames.Add(ELocal.Name)
            End If
        Next

        ' The required count is first capped at the number of names available, then raised by one
        ' for each name beyond three. Example: MatchCount 2 with 5 names requires 4, and
        ' MatchCount 3 with 2 names requires 2. With no eligible names the requirement is 0 and
        ' the result is True.
        If MatchCount > ExistingNames.Count Then
            MatchCount = ExistingNames.Count
        End If

        If ExistingNames.Count > 3 Then
            MatchCount = MatchCount + (ExistingNames.Count - 3)
        End If

        For Each EName As String In ExistingNames
            ' A name counts only when its entries pass FindMatchCount's one-mismatch rule.
            If FindMatchCount(EName, MatchSet, ExistingEntries) > 0 Then
                GlobalMatchCount = GlobalMatchCount + 1
            End If
        Next

        If GlobalMatchCount >= MatchCount Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>Matches based on the match algorithm originally employed by LicenseServer.</summary>
    ''' <param name="MatchSet">Set of system identifier info to match</param>
    ''' <param name="ExistingEntries">Set of system identifier info in table to check against.</param>
    ''' <returns>True if any regular MatchSet item is present in Existing Entries.</returns>
    ''' <remarks>Only matches exact items. Does handle INCLUDE and EXCLUDE indentifier names.</remarks>
    Private Shared Function OriginalInstallationMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                      ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' After the rule checks, any single non-rule item equal on both sides is a match. Anything
        ' else is unmatched, including an empty MatchSet.
        Dim tExistingItem As SystemIdentifierInfo
        Dim MatchFound As Boolean = False ' Indicates that matching systeminfo found.

        ' Initial tests involving INCLUDE and EXCLUDE.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        ' The demo-mode include check is also applied by the installation algorithms, so an
        ' _LSINCLUDE entry equal to an existing entry passes before hardware is compared.
        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        ' Now we go through the match set, skipping over include and exclude
        ' entries, and look for an item present in the existing entries.
        For Each tMatchItem As SystemIdentifierInfo In MatchSet
            If Not HandledSpecially(tMatchItem.Name) Then
                For Each tExistingItem In ExistingEntries
                    If tMatchItem.Equals(tExistingItem) Then
                        Return True
                    End If
                Next
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Every non-rule existing entry must appear in MatchSet. Extra items in MatchSet are ignored,
    ''' so an empty or rule-only ExistingEntries always matches.
    ''' </summary>
    Private Shared Function OriginalDemoMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                      ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Returns true if and only if all of the items in the existing entries set, other than
        ' INCLUDE and EXCLUDE entries, are present in the match list.

        ' First, we do an initial scan through the set for INCLUDE and EXCLUDE conditions.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        Dim tExistingItem As SystemIdentifierInfo
        Dim ItemFound As Boolean = False
        Dim tMatchItem As SystemIdentifierInfo

        ' We'll iterate over every item in the existing entries and ensure it is
        ' present in the match set.
        For Each tExistingItem In ExistingEntries
            If Not HandledSpecially(tExistingItem.Name) Then
                For Each tMatchItem In MatchSet
                    If tMatchItem.Equals(tExistingItem) Then
                        ItemFound = True
                        Exit For
                    End If
                Next
                If Not ItemFound Then
                    Return False
                End If
                ' Reset before checking the next existing entry.
                ItemFound = False
            End If
        Next

        Return True
    End Function

    Private Shared Function DefaultInstallationMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                      ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Default matching takes into account not allowing for different network
        ' adapters, and makes use of machine name to match. Other systems components
        ' which can change fall through to those just above.
        Dim ANDdefaultmatch As Boolean = False

        ' Initial tests involving INCLUDE and  Exclude.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        ' This is the part we add so that we don't end up with a not matched based on different
        ' network adapters or HD configurations
        Dim HDmatch As Integer
        Dim HDexact As Integer
        Dim Nicmatch As Integer
        Dim NICexact As Integer

        ' A match on either network adapter or hard disks lets the match go through.
        Nicmatch = FindMatchCount("NICMAC", MatchSet, ExistingEntries, NICexact)
        ' A positive NICMAC count alone passes, even when every HDInfo entry differs.
        If Nicmatch >= 1 Then
            Return True
        End If

        HDmatch = FindMatchCount("HDInfo", MatchSet, ExistingEntries, HDexact)
        If HDmatch >= 1 Then
            Return True
        End If

        ' Treat as a popular fingerprint item changing
        If NICexact > 0 OrElse HDexact > 0 Then
            ' This is reached only when neither count passed the one-mismatch rule but at least
            ' one pair was equal, e.g. 4 NICMAC entries on each side with 1 equal. If no NICMAC or
            ' HDInfo entry is equal at all, the match fails without considering other components.
            If MinimumUniqueInCommon(2, MatchSet, ExistingEntries) Then
                Return True
            End If
        End If

        Return False
    End Function

    Private Shared Function DefaultDemoMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                      ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Default matching takes into account not allowing for different network
        ' adapters, and makes use of machine name to match. Other systems components
        ' which can change fall through to those just above.
        Dim HDmatch As Integer
        Dim Nicmatch As Integer
        Dim ANDdefaultmatch As Boolean

        ' First let's check to see if any include or exclude matches are present
        ' which either automatically include or exclude from the total match.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        ' Now we've validated EXCLUDE and INCLUDE, at least as far as the entire configuration.
        ' We do a pass through to see if we get a clean match. If we get a clean match,
        ' we bail and return a true. If we don't, we continue matching on the partials.
        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        ' Now we do a new test via version 3.x to see if we get a definite match
        ' on both network adapter and hard disks. In that case, we can rely on looser
        ' non fingerprint based entries to have the match go through.
        Nicmatch = FindMatchCount("NICMAC", MatchSet, ExistingEntries)
        HDmatch = FindMatchCount("HDInfo", MatchSet, ExistingEntries)

        ANDdefaultmatch = False

        ' If the perfect match on NICMAC or HDINFO exists, we should get that match to go through
        ' If it's a partial match, we shouldn't, but at least let's see if we have a partial
        ' match on all other items that are not NIC / HDINFO related.
        If Nicmatch < 0 AndAlso HDmatch < 0 Then 'Neither NICMAC nor HDINFO in list
            ' When neither name appears on either side, other components must match instead: 3, or
            ' fewer if fewer names exist, plus one for each name beyond three.
            Return MinimumUniqueInCommon(3, MatchSet, ExistingEntries)
        End If

        ' If Both present and match both good, automatic pass
        ' This is new. Note this would be pretty strict for certain very popular fingerprint IDs
        ' changing (one OR the other of the two possibly). For example, if the NICMAC changes but 
        ' the machine name stays the same. Fairly unlikely however that the machine name would
        ' stay the same with the NICMAC changed. BUt what about cases with more than one NICMAC
        ' such as both wired and wireless items as when a laptop is removed from the dock?
        If HDmatch > 0 AndAlso Nicmatch > 0 Then
            Return True
        End If

        ' Treat as a unique fingerprint item changing
        If HDmatch > 0 OrElse Nicmatch > 0 Then
            ' Exactly one of NICMAC and HDInfo passed, so two other component names must match as
            ' well, raised for more than three names.
            ANDdefaultmatch = MinimumUniqueInCommon(2, MatchSet, ExistingEntries)
        End If

        ' Fails whenever neither count is positive but at least one of the names is present. An
        ' example is NICMAC present with no equal entry while HDInfo is absent.
        Return ANDdefaultmatch
    End Function

    Private Shared Function TightInstallationMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                          ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Default matching takes into account not allowing for different network
        ' adapters, and makes use of machine name to match. Other systems components
        ' which can change fall through to those just above. This version
        ' demands that every change of nearly everything match up. However it WILL
        ' go through if only adding items or removing items. 
        Dim HDmatch As Integer
        Dim HDexact As Integer
        Dim Nicmatch As Integer
        Dim NICexact As Integer

        ' Initial tests involving INCLUDE and  Exclude.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        ' No clean match, so we continue matching on the partials.
        Nicmatch = FindMatchCount("NICMAC", MatchSet, ExistingEntries, NICexact)
        HDmatch = FindMatchCount("HDInfo", MatchSet, ExistingEntries, HDexact)

        ' Both must pass here, whereas DefaultInstallationMatch accepts a single passing count.
        If HDmatch >= 1 AndAlso Nicmatch >= 1 Then
            Return True ' This is different than absolute match -- allows addition or removal of items
        End If

        ' This is where we make an exception and see if there's any change other than NIC / HDINFO
        ' in which case, start considering custom matches.
        If Nicmatch >= 0 OrElse HDmatch >= 0 Then
            ' Reached whenever either name appears on either side, even with zero equal pairs.
            ' When both names are absent from both sides the match fails.
            If MinimumUniqueInCommon(2, MatchSet, ExistingEntries) Then
                Return True
            End If
        End If

        Return False
    End Function

    Private Shared Function TightDemoMatch(ByVal MatchSet() As SystemIdentifierInfo, _
                                          ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        ' Tight demo matching takes into account not allowing for different network
        ' adapters, and makes use of machine name to match. Other systems components
        ' which can change fall through to those just above. This version
        ' demands that every change of nearly everything match up. However it WILL
        ' go through if only adding items or removing items.
        Dim HDmatch As Integer
        Dim Nicmatch As Integer
        Dim ANDdefaultmatch As Boolean

        ' First let's check to see if any include or exclude matches are present
        ' which either automatically include or exclude from the total match.
        If Not DetermineMatchSet(MatchSet, ExistingEntries, True) Then
            Return False
        End If

        If DetermineMatchSet(MatchSet, ExistingEntries, False) Then
            Return True
        End If

        Nicmatch = FindMatchCount("NICMAC", MatchSet, ExistingEntries)
        HDmatch = FindMatchCount("HDInfo", MatchSet, ExistingEntries)

        ANDdefaultmatch = False

        ' If the perfect match on NICMAC or HDINFO exists, we should get that match to go through
        ' If it's a partial match, we shouldn't, but at least let's see if we have a partial
        ' match on all other items that are not NIC / HDINFO related.
        If Nicmatch < 0 AndAlso HDmatch < 0 Then 'Neither NICMAC nor HDINFO in list
            Return MinimumUniqueInCommon(3, MatchSet, ExistingEntries)
        End If

        ' If Both present and match both good, automatic pass
        If HDmatch > 0 AndAlso Nicmatch > 0 Then
            Return True
        End If

        If HDmatch > 0 OrElse Nicmatch > 0 Then
            ' Same flow as DefaultDemoMatch, except that only 1 other component name must match
            ' here. That figure is raised by one for each name beyond three, so 4 names require 2.
            ANDdefaultmatch = MinimumUniqueInCommon(1, MatchSet, ExistingEntries)
        End If

        Return ANDdefaultmatch
    End Function

    ''' <summary>
    ''' Passed to ISystemMatch2 matchers so they can call the built-in algorithms, which are
    ''' otherwise private. Each method forwards its arguments unchanged.
    ''' </summary>
    Public Class DefaultSystemMatchCaller
        Implements IDefaultSystemMatchers

        Public Function DefaultDemoMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.DefaultDemoMatch
            Return SystemMatch.DefaultDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function DefaultInstallationMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.DefaultInstallationMatch
            Return SystemMatch.DefaultInstallationMatch(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalDemoMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.OriginalDemoMatch
            Return SystemMatch.OriginalDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalInstallationMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.OriginalInstallationMatch
            Return SystemMatch.OriginalInstallationMatch(Identifiers, ExistingEntries)
        End Function

        Public Function TightDemoMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.TightDemoMatch
            Return SystemMatch.TightDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function TightInstallationMatch(ByVal Identifiers() As Ralnorix.Dls.SystemIdentifierInfo, ByVal ExistingEntries() As Ralnorix.Dls.SystemIdentifierInfo) As Boolean Implements Ralnorix.Dls.IDefaultSystemMatchers.TightInstallationMatch
            Return SystemMatch.TightInstallationMatch(Identifiers, ExistingEntries)
        End Function

    End Class


End Class
