Imports System.IO
Imports AutoprovLibs.v2
Imports HelpersAutoprov

''' <summary>
''' Tests licence synchronisation between a primary and a fallback server, where the fallback's
''' services.aspx answers either in-process or through the shared loopback listener backed by the
''' fallback database. Before each test the constructor empties both databases, builds a primary
''' licence for P whose fallback URL is the listener, and sets the site's licence to fallback F;
''' tests that need the site to act as a primary replace it with SetLicense. Rows are seeded with
''' Licence and Site.Insert inside Site.OnDatabase so they land in the chosen database. Results are
''' read from the primary database, where SQL2 points outside OnDatabase. Config stores the sync
''' time stamp that decides which rows count as changed.
''' </summary>
Public Class SyncTests
    ''' <summary>
    ''' Builds a licence for server guid of the given type with salt key "salt". A primary gets
    ''' fallback enabled toward other at url, while a fallback instead lists other as one enabled
    ''' primary at url. Example: License(Primary, "P", "F", FallbackSite.BaseURL) makes P sync with
    ''' F through the listener.
    ''' </summary>
    Private Shared Function License(ByVal type As XLicense.Enums.ServerType, ByVal guid As String, ByVal other As String, ByVal url As String) As XLicense.Lic
        Dim lic As New XLicense.Lic With {.serverType = type, .serverGUID = guid, .saltKey = "salt", .autoprovURL = "http://127.0.0.1/"}
        If type = XLicense.Enums.ServerType.Primary Then
            lic.enableFallback = True
            lic.fallbackServerGUID = other
            lic.fallbackAutoprovURL = url
        Else
            lic.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.ServerGUID = other, .AutoprovURL = url, .Enabled = True})
        End If
        Return lic
    End Function

    ''' <summary>
    ''' Set in the constructor, after Reset, because its fallback URL comes from the shared
    ''' listener. xUnit builds a new instance for each test, so a test that changes it, as one turns
    ''' off enableFallback, does not affect the others.
    ''' </summary>
    Private ReadOnly Primary As XLicense.Lic
    ''' <summary>
    ''' The licence the site answers under by default: fallback F whose only primary is P.
    ''' </summary>
    Private ReadOnly Fallback As XLicense.Lic = License(XLicense.Enums.ServerType.Fallback, "F", "P", "")
    ' One listener serves all tests: closing one under Mono can crash the test host.
    Private Shared ReadOnly FallbackSite As New Site.Listener(Site.Fallback)

    ''' <summary>
    ''' Runs before every test: empties both databases, then makes the site answer as fallback F,
    ''' undoing any licence a previous test set.
    ''' </summary>
    Public Sub New()
        Site.Reset()
        Primary = License(XLicense.Enums.ServerType.Primary, "P", "F", FallbackSite.BaseURL)
        Site.SetLicense(Fallback)
    End Sub

    ''' <summary>
    ''' Seeds one licence in whatever database SQL2 points at: the code row with both dates set to
    ''' changed, a params row "PR"+guid holding A=1, and a phone row "PH"+guid for phone "M"+guid.
    ''' Example: guid K gives rows K, PRK and PHK.
    ''' </summary>
    Private Shared Sub Licence(ByVal guid As String, ByVal licenseKey As String, ByVal changed As Date)
        Site.Insert("ninja_keys_license_codes", "GUID", guid, "SchemeGUID", "S1", "LicenseKey", licenseKey, "CreatedDate", changed, "ChangedDate", changed)
        Site.Insert("ninja_keys_license_codes_params", "GUID", "PR" & guid, "LicenseCodeGUID", guid, "Params", "A=1")
        Site.Insert("ninja_keys_license_codes_phoneids", "GUID", "PH" & guid, "LicenseKey", licenseKey, "PhoneId", "M" & guid, "CreatedDate", changed, "ChangedDate", changed)
    End Sub

    ''' <summary>
    ''' Saves timeStamp as the last sync time and returns the saved config for SyncLicenses; Single
    ''' throws unless exactly one server sync entry exists. Rows changed after this time are what a
    ''' licence sync asks for, so 1899 takes everything.
    ''' </summary>
    Private Shared Function Config(ByVal timeStamp As Date) As Structures.Config
        Dim cfg As Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        cfg.ServerSyncs.Single().TimeStamp = timeStamp
        Assert.True(AutoprovLibs.v2.Config.SaveConfig(cfg))
        Return cfg
    End Function

    ''' <summary>
    ''' With the time stamp an hour back, only NEW (changed now) is copied, not OLD (two days back)
    ''' or its phone PHOLD. UPD takes the fallback's PhoneStatus 1, and GONE, listed as removed on
    ''' the fallback, is deleted here and counted as the one phone delete. A successful sync moves
    ''' the stored time stamp to now.
    ''' </summary>
    <Fact>
    Public Sub SyncsChangedLicencesFromTheFallbackThroughItsServicesPage()
        Site.OnDatabase(Site.Fallback, Sub()
                                           Licence("NEW", "KEY-NEW", Now)
                                           Licence("OLD", "KEY-OLD", Now.AddDays(-2))
                                           ' Same GUID as the primary's UPD row below but with
                                           ' PhoneStatus 1, so the sync has to overwrite the
                                           ' primary's 0.
                                           Site.Insert("ninja_keys_license_codes_phoneids", "GUID", "UPD", "LicenseKey", "KEY-OLD", "PhoneStatus", 1, "CreatedDate", Now.AddDays(-2))
                                           Site.Insert("ninja_keys_license_INTERNAL_removed_phoneids", "GUID", "GONE", "LicenseKey", "KEY-OLD")
                                       End Sub)
        ' Outside OnDatabase these rows land in the primary database, the side being synced.
        Site.Insert("ninja_keys_license_codes_phoneids", "GUID", "UPD", "LicenseKey", "KEY-OLD", "PhoneStatus", 0, "CreatedDate", Now.AddDays(-2))
        Site.Insert("ninja_keys_license_codes_phoneids", "GUID", "GONE", "LicenseKey", "KEY-OLD")

        ' Single holds because the primary has one fallback to ask; the listener runs the
        ' fallback's page against the fallback database.
        Dim result = dbSync.PhoneLicensing.SyncLicenses(Primary, Config(Now.AddHours(-1)), 30, Enums.Sync.RequestType.SendLicensesSyncRequest, "").Single()
        Assert.Empty(result.Errors)
        Assert.Equal(1, Site.Count("ninja_keys_license_codes", ""))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes", "GUID='NEW' AND LicenseKey='KEY-NEW'"))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_params", "LicenseCodeGUID='NEW' AND Params='A=1'"))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "GUID='PHNEW' AND PhoneId='MNEW'"))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "GUID='UPD' AND PhoneStatus=1"))
        Assert.Equal(0, Site.Count("ninja_keys_license_codes_phoneids", "GUID='GONE' OR GUID='PHOLD'"))
        Assert.Equal(1, result.CountLicenseCodesPhoneIDsDeletes)
        Assert.InRange(AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs.Single().TimeStamp, Now.AddMinutes(-1), Now)

        ' One licence by its key, whatever the time stamp.
        result = dbSync.PhoneLicensing.SyncLicenses(Primary, Config(Now), 30, Enums.Sync.RequestType.SendOneLicenseSyncRequest, "KEY-OLD").Single()
        Assert.Empty(result.Errors)
        Assert.Equal(1, Site.Count("ninja_keys_license_codes", "GUID='OLD'"))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "GUID='PHOLD' AND PhoneId='MOLD'"))
    End Sub

    ''' <summary>
    ''' The listener's database still holds the seeded rows, but the site now answers as primary P,
    ''' so F's request matches its fallback. The disabled primary Q on port 1 is skipped, leaving P
    ''' as the single target, and with the 1899 time stamp NEW is copied into the primary database.
    ''' A primary with fallback turned off returns no results at all.
    ''' </summary>
    <Fact>
    Public Sub AFallbackAsksEachEnabledPrimaryAndAPrimaryWithoutFallbackNobody()
        ' Here the listener's database and licence are those of primary P.
        Site.SetLicense(License(XLicense.Enums.ServerType.Primary, "P", "F", ""))
        Site.OnDatabase(Site.Fallback, Sub() Licence("NEW", "KEY-NEW", Now))
        ' Requester F lists P at the listener, and Q is added next as a disabled second primary.
        Dim requester = License(XLicense.Enums.ServerType.Fallback, "F", "P", FallbackSite.BaseURL)
        requester.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.ServerGUID = "Q", .AutoprovURL = "http://127.0.0.1:1/", .Enabled = False})
        Dim result = dbSync.PhoneLicensing.SyncLicenses(requester, Config(New Date(1899, 12, 31)), 30, Enums.Sync.RequestType.SendLicensesSyncRequest, "").Single()
        Assert.Equal("P", result.TargetServer.GUID)
        Assert.Empty(result.Errors)
        Assert.Equal(1, Site.Count("ninja_keys_license_codes", "GUID='NEW'"))

        Primary.enableFallback = False
        Assert.Empty(dbSync.PhoneLicensing.SyncLicenses(Primary, Config(Now), 30, Enums.Sync.RequestType.SendLicensesSyncRequest, ""))
    End Sub

    ''' <summary>
    ''' The removal clears licence K here and, through the listener, on the fallback: no code, phone
    ''' or params rows remain in either database, and each records K and its phone PHK in its
    ''' removal tables.
    ''' </summary>
    <Fact>
    Public Sub RemovesALicenceHereAndOnTheFallback()
        For Each database In {Site.Primary, Site.Fallback}
            Site.OnDatabase(database, Sub() Licence("K", "KEY-K", Now))
        Next
        Assert.True(AutoprovLibs.v2017.Queries.PhoneLicensing.SUPERADMIN_RemoveLicense(Primary, "K", "KEY-K", True))
        For Each database In {Site.Primary, Site.Fallback}
            Site.OnDatabase(database, Sub()
                                          Assert.Equal(0, Site.Count("ninja_keys_license_codes", "") + Site.Count("ninja_keys_license_codes_phoneids", "") + Site.Count("ninja_keys_license_codes_params", ""))
                                          Assert.Equal(1, Site.Count("ninja_keys_license_INTERNAL_removed_keys", "GUID='K'"))
                                          Assert.Equal(1, Site.Count("ninja_keys_license_INTERNAL_removed_phoneids", "GUID='PHK'"))
                                      End Sub)
        Next
    End Sub

    ''' <summary>
    ''' A failed request yields an Exception error followed by No_data_received, in that order, for
    ''' both licence sync and removal, and leaves the stored 1899 time stamp untouched.
    ''' </summary>
    <Fact>
    Public Sub ReportsAnErrorStatusOfTheTargetInTheResult()
        ' The target's page answers 404 to this URL.
        Dim notFound As String = FallbackSite.BaseURL & "none?"
        Dim expected = {Structures.Sync.ErrorType.Exception, Structures.Sync.ErrorType.No_data_received}
        Dim primary404 = License(XLicense.Enums.ServerType.Primary, "P", "F", notFound)
        Dim result = dbSync.PhoneLicensing.SyncLicenses(primary404, Config(New Date(1899, 12, 31)), 5, Enums.Sync.RequestType.SendLicensesSyncRequest, "").Single()
        Assert.Equal(expected, result.Errors.Select(Function(e) e.Type).ToArray())
        Assert.Equal(1899, AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs.Single().TimeStamp.Year)
        Dim removal = dbSync.PhoneLicensing.SendLicenseRemovalToFallback(5, "P", "F", "K", "KEY-K", "salt", notFound)
        Assert.Equal(expected, removal.Errors.Select(Function(e) e.Type).ToArray())
    End Sub

    ''' <summary>
    ''' Sends request to the fallback's page in-process, serialized with saltKey (an empty body when
    ''' request is Nothing), decodes the answer with "salt", and returns only the error types. A
    ''' saltKey other than "salt" gives the page a body it cannot convert.
    ''' </summary>
    Private Shared Function Errors(ByVal query As String, ByVal request As Structures.Sync.SyncRequest, Optional ByVal saltKey As String = "salt") As Structures.Sync.ErrorType()
        Dim body As Byte() = If(request Is Nothing, New Byte() {}, HelpersObnorelPublic.Data.SerializeObject(request, True, saltKey))
        Dim answer As Byte() = Site.Services(query, body, Site.Fallback).Output.ToArray()
        Dim response = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncResponse)(answer, True, "salt")
        Return response.Errors.Select(Function(e) e.Type).ToArray()
    End Function

    ''' <summary>
    ''' Under licence F from the constructor, a sync from P to F passes, and each single mismatch
    ''' gives one matching error: wrong target, wrong sender, wrong type for the query, an
    ''' undecodable body or an empty one. license_removal accepts only the removal request type.
    ''' </summary>
    <Fact>
    Public Sub TheReceivingSideRejectsRequestsThatFailItsChecks()
        Dim request = Function(type As Enums.Sync.RequestType, from As String, target As String) New Structures.Sync.SyncRequest With {.RequestType = type, .RequestServer = from, .TargetServer = target}
        Dim sync = Enums.Sync.RequestType.SendLicensesSyncRequest
        Assert.Empty(Errors("sync_lic", request(sync, "P", "F")))
        Assert.Equal({Structures.Sync.ErrorType.Target_server_does_not_match}, Errors("sync_lic", request(sync, "P", "X")))
        Assert.Equal({Structures.Sync.ErrorType.Request_server_does_not_match}, Errors("sync_lic", request(sync, "X", "F")))
        Assert.Equal({Structures.Sync.ErrorType.Wrong_request_type}, Errors("sync_lic", request(Enums.Sync.RequestType.ReceiveLicensesSyncRequest, "P", "F")))
        Assert.Equal({Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object}, Errors("sync_lic", request(sync, "P", "F"), "other"))
        Assert.Equal({Structures.Sync.ErrorType.Empty_input_stream_incomming}, Errors("sync_lic", Nothing))
        Assert.Equal({Structures.Sync.ErrorType.Wrong_request_type}, Errors("license_removal", request(sync, "P", "F")))

        ' A primary answers only its fallback, and refuses removals.
        Site.SetLicense(License(XLicense.Enums.ServerType.Primary, "F", "P", ""))
        Assert.Equal({Structures.Sync.ErrorType.Request_server_does_not_match}, Errors("sync_lic", request(sync, "X", "F")))
        ' The request is of the removal type and comes from P, this primary's fallback, so the
        ' refusal comes only from the server being a primary.
        Assert.Equal({Structures.Sync.ErrorType.License_removal_request_not_allowd_on_primary_server}, Errors("license_removal", request(Enums.Sync.RequestType.SendLicenseRemovalRequest, "P", "F")))

        ' With no licence in application state the page still answers, and its reply decodes with
        ' no key.
        Site.SetLicense(Nothing)
        Dim unlicensed = Site.Services("sync_lic", HelpersObnorelPublic.Data.SerializeObject(request(sync, "P", "F"), True, "salt"), Site.Fallback).Output.ToArray()
        Assert.Equal(Structures.Sync.ErrorType.Server_license_could_not_be_loaded, HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncResponse)(unlicensed, True, Nothing).Errors.Single().Type)
    End Sub
End Class
