''' <summary>
''' Decides whether freshly collected system identifiers match previously stored entries, for either
''' an installation check or a demo check. Each check first looks for a matcher registered under the
''' application name, ignoring case. Failing that, it uses one registered under "default", and only
''' if neither exists does it run the built-in algorithm the caller selected. Matchers implementing
''' ISystemMatch2 also receive a DefaultSystemMatchCaller, so they can delegate to the built-in
''' algorithms. Every built-in algorithm first applies the _LSEXCLUDE gate and the _LSINCLUDE
''' shortcut. It then weighs NICMAC and HDInfo matches through CountMatches and falls back to
''' counting other matching identifier names through MatchesEnoughIdentifiers.
''' </summary>
Public Class SystemMatch

    ''' <summary>
    ''' Registered matchers, keyed by lowercased application name; the key "default" is the fallback
    ''' for names with no entry of their own. Values must implement ISystemMatch or ISystemMatch2,
    ''' because the check methods cast them without testing for ISystemMatch.
    ''' </summary>
    Private Shared matchProcesses As New Hashtable()

    ''' <summary>
    ''' Replaces any existing matcher for the name, and passing Nothing as MatchFunctions only
    ''' removes it, so this also unregisters. The name is lowercased, so "MyApp" and "myapp" share
    ''' one slot.
    ''' </summary>
    Public Shared Sub RegisterMatchProcess(ByVal ApplicationName As String, ByVal MatchFunctions As Object)
        SyncLock matchProcesses.SyncRoot
            If matchProcesses.Contains(ApplicationName.ToLower()) Then
                matchProcesses.Remove(ApplicationName.ToLower())
            End If
            If MatchFunctions IsNot Nothing Then
                matchProcesses.Add(ApplicationName.ToLower(), MatchFunctions)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The first of these that exists decides: the matcher registered for AppName, then the
    ''' "default" matcher, then the built-in algorithm. An unknown algorithm value yields False.
    ''' </summary>
    Friend Shared Function CheckInstallationMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal algorithm As BuiltInMatchAlgorithms, ByVal entryType As DataEntryTypes) As Boolean
        Dim matcher As Object
        ' The registered matcher runs while this lock is held, so registrations from other threads
        ' wait until it returns.
        SyncLock matchProcesses.SyncRoot
            If matchProcesses.Contains(AppName.ToLower()) Then
                matcher = matchProcesses(AppName.ToLower())
                Try
                    ' ISystemMatch2 is tested first because it also receives the entry type and a
                    ' DefaultSystemMatchCaller. Any other object is cast to ISystemMatch, which
                    ' throws InvalidCastException if it implements neither interface.
                    If TypeOf matcher Is ISystemMatch2 Then
                        Return DirectCast(matcher, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller(), entryType)
                    End If
                    Return DirectCast(matcher, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
            ' Reached only when nothing is registered under AppName; a registered "default"
            ' matcher then overrides the algorithm argument entirely.
            If matchProcesses.Contains("default") Then
                matcher = matchProcesses("default")
                Try
                    If TypeOf matcher Is ISystemMatch2 Then
                        Return DirectCast(matcher, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller(), entryType)
                    End If
                    Return DirectCast(matcher, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        End SyncLock

        Select Case algorithm
            Case BuiltInMatchAlgorithms.originalloose
                Return OriginalInstallationMatch(Identifiers, ExistingEntries)
            Case BuiltInMatchAlgorithms.newdefault
                Return DefaultInstallationMatch(Identifiers, ExistingEntries)
            Case BuiltInMatchAlgorithms.tight
                Return TightInstallationMatch(Identifiers, ExistingEntries)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same resolution order as CheckInstallationMatch, except that an unknown algorithm value
    ''' yields True, so demo checks pass where installation checks would fail.
    ''' </summary>
    Friend Shared Function CheckDemoMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal algorithm As BuiltInMatchAlgorithms, ByVal entryType As DataEntryTypes) As Boolean
        Dim matcher As Object
        SyncLock matchProcesses
            If matchProcesses.Contains(AppName.ToLower()) Then
                matcher = matchProcesses(AppName.ToLower())
                Try
                    If TypeOf matcher Is ISystemMatch2 Then
                        Return DirectCast(matcher, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller(), entryType)
                    End If
                    Return DirectCast(matcher, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
            If matchProcesses.Contains("default") Then
                matcher = matchProcesses("default")
                Try
                    If TypeOf matcher Is ISystemMatch2 Then
                        Return DirectCast(matcher, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller(), entryType)
                    End If
                    Return DirectCast(matcher, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        End SyncLock

        Try
            Select Case algorithm
                Case BuiltInMatchAlgorithms.originalloose
                    Return OriginalDemoMatch(Identifiers, ExistingEntries)
                Case BuiltInMatchAlgorithms.newdefault
                    Return DefaultDemoMatch(Identifiers, ExistingEntries)
                Case BuiltInMatchAlgorithms.tight
                    Return TightDemoMatch(Identifiers, ExistingEntries)
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Check the entries marked with _LSEXCLUDE (checkExclude True) or _LSINCLUDE (checkExclude False)
    ''' </summary>
    Private Shared Function MatchesSpecialEntries(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo, ByVal checkExclude As Boolean) As Boolean
        Dim entryName As String
        ' With checkExclude True, the first _LSEXCLUDE identifier decides: True if some existing
        ' entry Equals it, otherwise False, and True if there are none. With checkExclude False,
        ' any _LSINCLUDE identifier that has an equal existing entry gives True, otherwise False.
        For Each identifier As SystemIdentifierInfo In identifiers
            entryName = identifier.Name
            If (checkExclude AndAlso entryName.EndsWith("_LSEXCLUDE")) OrElse (Not checkExclude AndAlso entryName.EndsWith("_LSINCLUDE")) Then
                For Each existing As SystemIdentifierInfo In existingEntries
                    If identifier.Equals(existing) Then
                        Return True
                    End If
                Next
                If checkExclude Then
                    Return False
                End If
            End If
            ' Checked in both modes: a domaininfo2_LSINCLUDE identifier matches an existing plain
            ' domaininfo2 entry by Value alone. It returns True before any later _LSEXCLUDE
            ' identifier is examined.
            If entryName = "domaininfo2_LSINCLUDE" Then
                For Each existing As SystemIdentifierInfo In existingEntries
                    If existing.Name = "domaininfo2" AndAlso identifier.Value = existing.Value Then
                        Return True
                    End If
                Next
            End If
        Next
        If checkExclude Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Entries with either suffix are kept out of the ordinary identifier comparisons in the
    ''' built-in algorithms and in MatchesEnoughIdentifiers.
    ''' </summary>
    Private Shared Function IsSpecialEntry(ByVal entryName As String) As Boolean
        If entryName.EndsWith("_LSINCLUDE") OrElse entryName.EndsWith("_LSEXCLUDE") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Count the matches between identifiers of the given name.
    ''' Returns -1 when no identifier of that name exists.
    ''' </summary>
    Private Shared Function CountMatches(ByVal identifierName As String, ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo, Optional ByRef matchCount As Integer = 0) As Integer
        Dim existingItems As List(Of SystemIdentifierInfo)
        Dim existing As SystemIdentifierInfo
        Dim matches As Integer
        Dim minimum As Integer
        Dim newItems As New List(Of SystemIdentifierInfo)
        existingItems = New List(Of SystemIdentifierInfo)

        ' Separates out the entries carrying this name on each side; entries with other names play
        ' no part.
        For Each identifier As SystemIdentifierInfo In identifiers
            If identifier.Name = identifierName Then
                newItems.Add(identifier)
            End If
        Next
        For Each existing In existingEntries
            If existing.Name = identifierName Then
                existingItems.Add(existing)
            End If
        Next

        ' -1 comes back only when neither side has the name. If just one side lacks it, minimum
        ' becomes -1, zero matches still meet it, and the result is 0.
        If newItems.Count = 0 AndAlso existingItems.Count = 0 Then
            Return -1
        End If

        matches = 0
        ' Every pair is compared, so duplicate entries on either side can each add a match.
        For Each identifier As SystemIdentifierInfo In newItems
            For Each existing In existingItems
                If identifier.Equals(existing) Then
                    matches = matches + 1
                End If
            Next
        Next

        ' A single item on either side with exactly one match returns 1 at once. On this path
        ' matchCount is not written, so the caller's variable keeps its prior value.
        If newItems.Count = 1 OrElse existingItems.Count = 1 Then
            If matches = 1 Then
                Return 1
            End If
        End If

        ' Otherwise the matches must reach one less than the smaller list. Example: 4 new and 4
        ' existing entries with 2 matches give minimum 3, so the result is 0 while matchCount is
        ' 2; with 3 matches the result is 3.
        minimum = newItems.Count
        If existingItems.Count < minimum Then
            minimum = existingItems.Count
        End If
        minimum = minimum - 1
        matchCount = matches
        If matches >= minimum Then
            Return matches
        End If
        Return 0
    End Function

    Private Shared Function MatchesEnoughIdentifiers(ByVal required As Integer, ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        Dim identifierNames As List(Of String)
        Dim matched As Integer = 0
        identifierNames = New List(Of String)

        ' Collects distinct names from the new identifiers only. Special entries are left out, and
        ' so are NICMAC and HDInfo, which the callers weigh separately.
        For Each identifier As SystemIdentifierInfo In identifiers
            If Not IsSpecialEntry(identifier.Name) AndAlso identifier.Name <> "NICMAC" AndAlso identifier.Name <> "HDInfo" AndAlso Not identifierNames.Contains(identifier.Name) Then
                identifierNames.Add(identifier.Name)
            End If
        Next

        ' required is capped at the number of names, then raised by one for each name beyond
        ' three. Example: required 2 with 5 names becomes 4, and required 3 with 2 names becomes
        ' 2. With no names it becomes 0, and the method returns True.
        If required > identifierNames.Count Then
            required = identifierNames.Count
        End If
        If identifierNames.Count > 3 Then
            required = required + (identifierNames.Count - 3)
        End If

        For Each identifierName As String In identifierNames
            ' A name counts only when CountMatches is positive, so a name present on one side
            ' only, or matched too sparsely, does not count.
            If CountMatches(identifierName, identifiers, existingEntries) > 0 Then
                matched = matched + 1
            End If
        Next

        If matched >= required Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function OriginalInstallationMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        ' These two gates open every built-in algorithm: an unmatched _LSEXCLUDE entry rejects,
        ' and a matched _LSINCLUDE entry accepts before any ordinary identifier is compared.
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        ' Loose rule: one non-special identifier equal to any existing entry is enough.
        For Each identifier As SystemIdentifierInfo In identifiers
            If Not IsSpecialEntry(identifier.Name) Then
                For Each existing As SystemIdentifierInfo In existingEntries
                    If identifier.Equals(existing) Then
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function

    Private Shared Function OriginalDemoMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        Dim found As Boolean = False
        ' Stricter than the installation variant: every non-special existing entry needs an equal
        ' identifier. An empty or all-special existing list therefore passes.
        For Each existing As SystemIdentifierInfo In existingEntries
            If Not IsSpecialEntry(existing.Name) Then
                For Each identifier As SystemIdentifierInfo In identifiers
                    If identifier.Equals(existing) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    Return False
                End If
                ' found is reset for the next existing entry, since Exit For left it True.
                found = False
            End If
        Next
        Return True
    End Function

    Private Shared Function DefaultInstallationMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        Dim hdResult As Integer
        Dim hdCount As Integer
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        Dim nicResult As Integer
        Dim nicCount As Integer
        ' A positive CountMatches result for NICMAC, or failing that for HDInfo, accepts on its
        ' own.
        nicResult = CountMatches("NICMAC", identifiers, existingEntries, nicCount)
        If nicResult >= 1 Then
            Return True
        End If
        hdResult = CountMatches("HDInfo", identifiers, existingEntries, hdCount)
        If hdResult >= 1 Then
            Return True
        End If
        ' nicCount and hdCount hold raw pair matches, so they are positive when some hardware
        ' matched but too little to meet the threshold, as with 2 of 4 NICs. Only then must two
        ' other identifier names match; with no hardware match at all the result is False.
        If nicCount > 0 OrElse hdCount > 0 Then
            If MatchesEnoughIdentifiers(2, identifiers, existingEntries) Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Shared Function DefaultDemoMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        Dim hdResult As Integer
        Dim result As Boolean
        Dim nicResult As Integer
        nicResult = CountMatches("NICMAC", identifiers, existingEntries)
        hdResult = CountMatches("HDInfo", identifiers, existingEntries)
        result = False
        ' When neither hardware name appears on either side, three other identifier names must
        ' match, subject to the adjustment in MatchesEnoughIdentifiers.
        If nicResult < 0 AndAlso hdResult < 0 Then
            Return MatchesEnoughIdentifiers(3, identifiers, existingEntries)
        End If
        ' Both hardware kinds matching accepts outright, and exactly one matching requires two
        ' other names. Any other combination returns False, such as NICMAC present but unmatched
        ' with no HDInfo.
        If hdResult > 0 AndAlso nicResult > 0 Then
            Return True
        End If
        If hdResult > 0 OrElse nicResult > 0 Then
            result = MatchesEnoughIdentifiers(2, identifiers, existingEntries)
        End If
        Return result
    End Function

    Private Shared Function TightInstallationMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        Dim hdResult As Integer
        Dim hdCount As Integer
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        Dim nicResult As Integer
        Dim nicCount As Integer
        nicResult = CountMatches("NICMAC", identifiers, existingEntries, nicCount)
        hdResult = CountMatches("HDInfo", identifiers, existingEntries, hdCount)
        ' Unlike DefaultInstallationMatch, NICMAC and HDInfo must both match to accept outright.
        If hdResult >= 1 AndAlso nicResult >= 1 Then
            Return True
        End If
        ' If either hardware name appears on at least one side (a result of 0 or more), two other
        ' identifier names must match. When both are absent the result is False, whatever else
        ' matches.
        If nicResult >= 0 OrElse hdResult >= 0 Then
            If MatchesEnoughIdentifiers(2, identifiers, existingEntries) Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Shared Function TightDemoMatch(ByVal identifiers() As SystemIdentifierInfo, ByVal existingEntries() As SystemIdentifierInfo) As Boolean
        If Not MatchesSpecialEntries(identifiers, existingEntries, True) Then
            Return False
        End If
        If MatchesSpecialEntries(identifiers, existingEntries, False) Then
            Return True
        End If

        Dim hdResult As Integer
        Dim result As Boolean
        Dim nicResult As Integer
        nicResult = CountMatches("NICMAC", identifiers, existingEntries)
        hdResult = CountMatches("HDInfo", identifiers, existingEntries)
        result = False
        If nicResult < 0 AndAlso hdResult < 0 Then
            Return MatchesEnoughIdentifiers(3, identifiers, existingEntries)
        End If
        If hdResult > 0 AndAlso nicResult > 0 Then
            Return True
        End If
        ' Same shape as DefaultDemoMatch, but when only one hardware kind matches, a single other
        ' identifier name is enough.
        If hdResult > 0 OrElse nicResult > 0 Then
            result = MatchesEnoughIdentifiers(1, identifiers, existingEntries)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gives ISystemMatch2 matchers access to the private built-in algorithms, so a custom matcher
    ''' can delegate to them or combine them. Each method forwards to the SystemMatch function of
    ''' the same name.
    ''' </summary>
    Public Class DefaultSystemMatchCaller
        Implements IDefaultSystemMatchers

        Public Function DefaultDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.DefaultDemoMatch
            Return SystemMatch.DefaultDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function DefaultInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.DefaultInstallationMatch
            Return SystemMatch.DefaultInstallationMatch(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.OriginalDemoMatch
            Return SystemMatch.OriginalDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.OriginalInstallationMatch
            Return SystemMatch.OriginalInstallationMatch(Identifiers, ExistingEntries)
        End Function

        Public Function TightDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.TightDemoMatch
            Return SystemMatch.TightDemoMatch(Identifiers, ExistingEntries)
        End Function

        Public Function TightInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.TightInstallationMatch
            Return SystemMatch.TightInstallationMatch(Identifiers, ExistingEntries)
        End Function
    End Class

End Class
