Imports AutoprovLibs.v2017
Imports HelpersAutoprov

Public Class QueriesTests
    Public Sub New()
        ' xUnit builds a new instance for every test, so each one starts from an empty store.
        Site.Reset()
    End Sub

    Private Shared Sub Poll(ByVal licid As String, ByVal scheme As String, ByVal secondsAgo As Integer)
        ' Inserts a poll row dated the given number of seconds before now.
        Site.Insert("ninja_poll_requests", "LICID", licid, "SchemeGUID", scheme, "PollDate", Now.AddSeconds(-secondsAgo))
    End Sub

    Private Shared Function Schemes() As DataTable
        ' S1 has PollTimer 0 and S2 has PollTimer 30.
        Dim dt As New DataTable()
        dt.Columns.Add("GUID")
        dt.Columns.Add("PollTimer", GetType(Integer))
        dt.Rows.Add("S1", 0)
        dt.Rows.Add("S2", 30)
        Return dt
    End Function

    <Fact>
    Public Sub TracksPolls()
        ' Two polls from L1 leave one request row carrying the later LCID, 1033, and one incoming
        ' row.
        Assert.True(Queries.addPollRequest("L1", 1031, "S1", "A1", False))
        Assert.True(Queries.addPollRequest("L1", 1033, "S1", "A1", False))
        Assert.Equal(1, Site.Count("ninja_poll_requests", "LICID='L1' AND LCID=1033"))
        Assert.Equal(1, Site.Count("ninja_poll_incoming", "LICID='L1' AND SchemeGUID='S1'"))
        Poll("L2", "S1", 0)
        Poll("L3", "S2", 0)
        Poll("L4", "S1", 200)

        ' S1 polls are L1, L2 (0 s) and L4 (200 s). L1 is the licence passed in and L4 is outside
        ' 60 seconds, so only L2 counts.
        Assert.Equal(1, Queries.GetActivePolls(60, "S1", "L1"))
        ' Across both schemes, L2 and L3 count, giving 2; the List overload gives the same result.
        Assert.Equal(2, Queries.GetActivePolls(60, Schemes(), "L1"))
        Dim list As New List(Of AutoprovLibs.v2.Structures.DB.Scheme) From {
            New AutoprovLibs.v2.Structures.DB.Scheme With {.GUID = "S1"}, New AutoprovLibs.v2.Structures.DB.Scheme With {.GUID = "S2", .pollTimer = 30}}
        Assert.Equal(2, Queries.GetActivePolls(60, list, "L1"))

        ' Removes L4, which is 200 seconds old, leaving L1, L2 and L3.
        Assert.True(Queries.removeOldPolls("S1", 60))
        Assert.Equal(0, Site.Count("ninja_poll_requests", "LICID='L4'"))
        Assert.Equal(3, Site.Count("ninja_poll_requests", ""))
    End Sub

    <Fact>
    Public Sub KeepsPollsBetweenTheActiveAndTheRemovalWindow()
        ' L5, at 65 seconds, is outside the 60-second active count yet survives removeOldPolls
        ' with 60, so removal cuts off later than the count does.
        Poll("L5", "S1", 65)
        Poll("L6", "S2", 0)
        Assert.Equal(0, Queries.GetActivePolls(60, "S1", "L1"))
        Queries.removeOldPolls("S1", 60)
        Assert.Equal(1, Site.Count("ninja_poll_requests", "LICID='L5'"))
        ' Without schemes every scheme's polls count.
        Assert.Equal(2, Queries.GetActivePolls(60, Schemes().Clone(), "L1"))
        Assert.Equal(2, Queries.GetActivePolls(60, New List(Of AutoprovLibs.v2.Structures.DB.Scheme), "L1"))
    End Sub

    Private Shared Sub Accounts()
        ' G2 is inactive. A1 is in G1 with PcInfo "1|WinUser1", A2 is in G2, A3 has no group, and
        ' A4 has empty internal credentials; only A1 to A3 get SIP credentials.
        Site.Insert("ninja_groups", "GUID", "G1", "SchemeGUID", "S1")
        Site.Insert("ninja_groups", "GUID", "G2", "SchemeGUID", "S1", "Active", 0)
        Site.Insert("ninja_accounts", "GUID", "A1", "SchemeGUID", "S1", "GroupGUID", "G1", "IntUsername", "u1", "IntPassword", "p1", "PcInfo", "1|WinUser1")
        Site.Insert("ninja_accounts", "GUID", "A2", "SchemeGUID", "S1", "GroupGUID", "G2", "IntUsername", "u2", "IntPassword", "p2", "PcInfo", "4|pc2")
        Site.Insert("ninja_accounts", "GUID", "A3", "SchemeGUID", "S1", "GroupGUID", "", "IntUsername", "u3", "IntPassword", "p3")
        Site.Insert("ninja_accounts", "GUID", "A4", "SchemeGUID", "S1", "GroupGUID", "G1", "IntUsername", "", "IntPassword", "")
        For Each acc In {"1", "2", "3"}
            Site.Insert("ninja_account_credentials", "GUID", "C" & acc, "AccountGUID", "A" & acc, "DisplayName", "d" & acc, "Username", "sip" & acc, "AuthUsername", "auth" & acc, "Password", "pw" & acc)
        Next
    End Sub

    <Fact>
    Public Sub FindsAccounts()
        Accounts()
        Assert.Equal("A1", Queries.getAccount("u1", "p1")("GUID"))
        ' With the second and fourth flags set, A1 is matched by SIP user sip1 and password pw1.
        Assert.Equal("A1", Queries.getAccount("S1", 0, 1, 0, 1, "", "sip1", "", "pw1")("GUID"))
        Dim found As Boolean
        ' "winuser1" matches A1's PcInfo "1|WinUser1" despite the case difference. The row
        ' returned also carries the credential's Username, sip1.
        Dim byPc As DataRow = Queries.getAccount(found, "S1", "winuser1", "", "", "", "")
        Assert.True(found)
        Assert.Equal("A1", byPc("GUID"))
        Assert.Equal("sip1", byPc("Username"))
        ' A3 has no group and is still found by the scheme overload.
        Assert.Equal("A3", Queries.getAccount("S1", "u3", "p3")("GUID"))
        Assert.True(Queries.groupIsActive("G1"))
        Assert.False(Queries.groupIsActive("G2"))
        ' Two of the four S1 accounts are counted.
        Assert.Equal(2, Queries.getSchemeAccountsCounter("S1"))
    End Sub

    <Fact>
    Public Sub LeavesOutInactiveGroupsUnmatchedPcInfoAndEmptyCredentials()
        Accounts()
        ' A2 sits in the inactive group G2 and is found by neither overload.
        Assert.Null(Queries.getAccount("u2", "p2"))
        Assert.Null(Queries.getAccount("S1", "u2", "p2"))
        Assert.Null(Queries.getAccount("", ""))
        ' found starts as True so the assertion shows the call clears it.
        Dim found As Boolean = True
        Assert.Null(Queries.getAccount(found, "S1", "", "", "", "PC2", ""))
        Assert.False(found)
        Assert.Null(Queries.getAccount(found, "S1", "other", "", "", "", ""))
        ' With no force flag any active account of the scheme matches.
        Assert.NotNull(Queries.getAccount("S1", 0, 0, 0, 0, "", "", "", ""))
        ' With the first flag set, the name "nobody" matches no account.
        Assert.Null(Queries.getAccount("S1", 1, 0, 0, 0, "nobody", "", "", ""))
    End Sub

    <Fact>
    Public Sub AddsRequestLogRows()
        ' The error type is cast from 7, and the row is expected with errorIndex 7 and
        ' responseParams "a=b".
        Assert.True(Queries.addLog("S1", "A1", "LIC", "1031", "KEY", "1.0", "user", "127.0.0.1", "d", "u", "au", "pw", "iu", "ip", CType(7, AutoprovConsts.ErrorTypes), "a=b"))
        Assert.Equal(1, Site.Count("ninja_logs", "schemeGUID='S1' AND errorIndex=7 AND responseParams='a=b'"))
    End Sub

    <Fact>
    Public Sub ReadsSipCredentialsByTicket()
        Site.Insert("ak_credentials", "strTicket", "T1", "strSIPUser", "su", "strSIPPassword", "sp", "strSIPDisplayName", "sd")
        ' The outputs start as "x" to show a hit overwrites all three. On the miss for T2 they
        ' keep their previous values.
        Dim user As String = "x", password As String = "x", display As String = "x"
        Assert.True(Queries.GetSipCredentialsFrom_ak_credentials("T1", user, password, display))
        Assert.Equal({"su", "sp", "sd"}, {user, password, display})
        Assert.False(Queries.GetSipCredentialsFrom_ak_credentials("T2", user, password, display))
        Assert.Equal("su", user)
    End Sub
End Class
