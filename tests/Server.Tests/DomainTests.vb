Imports System.Web

''' <summary>
''' The web domain and the NIC as system identifiers, the match that compares them with stored
''' identifiers, and the dictionary form in which validators and extra data travel.
''' </summary>
Public Class DomainTests

    Private Shared Function DomainId(url As String) As ISystemIdentifier2
        ' Builds a request for the URL and takes the first identifier that domainidentifier
        ' derives from it.
        Return domainidentifier.GetSystemIdentifierArray(New HttpRequest("", url, ""))(0)
    End Function

    Private Shared Function Ids(ParamArray pairs As String()) As SystemIdentifierInfo()
        ' Reads the arguments as name/value pairs; an odd last argument is dropped by the integer
        ' division.
        Return Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) New SystemIdentifierInfo(pairs(2 * i), pairs(2 * i + 1))).ToArray()
    End Function

    ' Job 8
    <Fact> Public Sub DomainIdentifierHashesTheHostAndDomainMatchComparesIt()
        Dim shop = DomainId("http://Shop.Example.com/default.aspx")
        Dim value = shop.Values.Single()
        Assert.Equal("DLS_domaininfo2", shop.Name)
        ' Host case and path leave the value unchanged; a different host changes it.
        Assert.Equal(value, DomainId("http://shop.example.com/other.aspx").Values.Single())
        Assert.NotEqual(value, DomainId("http://www.example.com/default.aspx").Values.Single())
        ' The validators carry that same single value.
        Assert.Equal(value, shop.Validators.Values.Cast(Of String)().Single())

        Dim match As New DomainSystemMatch, defaults As New SystemMatch.DefaultSystemMatchCaller
        Dim stored = Ids("DLS_domaininfo2", value, "NICMAC", "AAAA")
        ' The same domain value matches the stored install; a different value does not.
        Assert.True(match.CheckInstallationMatch(Ids("DLS_domaininfo2", value), stored, defaults, DataEntryTypes.Installed))
        Assert.False(match.CheckInstallationMatch(Ids("DLS_domaininfo2", "other"), stored, defaults, DataEntryTypes.Installed))
        ' The demo check fails when the request holds only a domain and the stored demo only a
        ' NIC.
        Assert.False(match.CheckDemoMatch(Ids("DLS_domaininfo2", value), Ids("NICMAC", "AAAA"), defaults, DataEntryTypes.Installed))
        ' A stored domain is waived only for system data, and the other identifiers then decide.
        Assert.False(match.CheckInstallationMatch(Ids("NICMAC", "AAAA"), stored, defaults, DataEntryTypes.Installed))
        Assert.True(match.CheckInstallationMatch(Ids("NICMAC", "AAAA"), stored, defaults, DataEntryTypes.SystemData))
        Assert.False(match.CheckInstallationMatch(Ids("NICMAC", "BBBB"), stored, defaults, DataEntryTypes.SystemData))
    End Sub

    <Fact> Public Sub EveryNicIdentifierKeepsItsValidators()
        ' Two fresh instances must report at least one validator, and the same number each time.
        Dim first = New NicMacIdentifier().Validators
        Assert.NotEmpty(first)
        Assert.Equal(first.Count, New NicMacIdentifier().Validators.Count)
    End Sub

    Public Class Seat
        Public Number As Integer
    End Class

    <Fact> Public Sub DictionaryRoundTripsValuesOfTheCallersTypesAndNothing()
        ' Serializes a table that holds an instance of this class's own Seat type and a Nothing
        ' value, then reads it back.
        Dim back = DictionarySerializer.BDeserialize(DictionarySerializer.BSerialize(New Hashtable From {{"seat", New Seat With {.Number = 7}}, {"none", Nothing}}))
        Assert.Equal(7, DirectCast(back("seat"), Seat).Number)
        ' The Nothing entry comes back as a key with a Nothing value, not as a missing key.
        Assert.True(back.Contains("none"))
        Assert.Null(back("none"))
    End Sub

End Class
