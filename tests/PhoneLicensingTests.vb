Imports AutoprovLibs.v2017
Imports HelpersAutoprov

Public Class PhoneLicensingTests
    ''' <summary>
    ''' Used as ValidUntil for keys that must never count as expired.
    ''' </summary>
    Private Shared ReadOnly NoExpiry As New Date(1899, 12, 31)

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from an empty store. The
    ''' only row present is scheme S1 with a 14-day trial.
    ''' </summary>
    Public Sub New()
        Site.Reset()
        Site.Insert("ninja_schemes", "GUID", "S1", "TrialDays", 14)
    End Sub

    Private Shared Sub Key(ByVal guid As String, ByVal licenseKey As String, ByVal isTestKey As Integer, ByVal counter As Integer, ByVal validUntil As Date, ByVal ParamArray more() As Object)
        ' Inserts a licence code under scheme S1. Extra column/value pairs passed in more are
        ' appended to the list, for example "IsActive", 0 or "Deleted", 1.
        Site.Insert("ninja_keys_license_codes", New Object() {"GUID", guid, "SchemeGUID", "S1", "LicenseKey", licenseKey, "IsTestKey", isTestKey, "LicenseCounter", counter, "ValidUntil", validUntil}.Concat(more).ToArray())
    End Sub

    Private Shared Sub Phone(ByVal guid As String, ByVal licenseKey As String, ByVal machine As String, ByVal status As Enums.PhoneStatus)
        ' Stores the machine id together with its MD5Hash(machine, 0) and the status as an
        ' integer.
        Site.Insert("ninja_keys_license_codes_phoneids", "GUID", guid, "LicenseKey", licenseKey, "PhoneId", machine, "MD5", HelpersObnorelPublic.Crypt.MD5.MD5Hash(machine, 0), "PhoneStatus", CInt(status))
    End Sub

    Private Shared Function Licenses(ByVal machine As String, Optional ByVal prevMachine As String = "") As List(Of AutoprovLibs.v2.Structures.LicenseCode)
        Dim ex As Exception = Nothing
        ' Passes 30, "C1", "S1", the machine, the previous machine and 5. Any error comes back
        ' through ex, which must stay Nothing.
        Dim result = Queries.PhoneLicensing.GetPhoneLicenses(30, "C1", "S1", machine, prevMachine, 5, ex)
        Assert.Null(ex)
        Return result
    End Function

    <Fact>
    Public Sub GivesAMachineWithoutKeyANewRegisteredTrialKey()
        ' With no keys in the store, exactly one licence comes back: a newly created test key.
        Dim license = Licenses("M1").Single()
        Assert.True(license.IsTestKey)
        ' The key is expected as four dash-separated groups of five word characters.
        Assert.Matches("^\w{5}(-\w{5}){3}$", license.LicenseKey)
        ' The trial length is the scheme profile's, not the licence's 30 days.
        Assert.InRange(license.ValidUntil, Now.AddDays(14).AddMinutes(-1), Now.AddDays(14).AddMinutes(1))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", String.Format("LicenseKey='{0}' AND PhoneId='M1' AND PhoneStatus=0", license.LicenseKey)))
        ' Asked again, the machine keeps its key.
        Assert.Equal(license.LicenseKey, Licenses("M1").Single().LicenseKey)
    End Sub

    <Fact>
    Public Sub PrefersAPaidKeyWithRoomAndCarriesATrialSlotOverToTheNewMachineID()
        ' PAID allows two machines and only OTHER uses it, so one slot is free. Asked for M1 with
        ' previous machine M0, only PAID is returned, even though M0 holds a TRIAL slot.
        Key("T", "TRIAL", 1, 1, Now.AddDays(5))
        Phone("PT", "TRIAL", "M0", Enums.PhoneStatus.Registered)
        Key("P", "PAID", 0, 2, NoExpiry)
        Phone("PP", "PAID", "OTHER", Enums.PhoneStatus.Registered)
        Assert.Equal("PAID", Licenses("M1", "M0").Single().LicenseKey)

        ' Without a paid key, the trial is returned and its existing row PT is rewritten from M0
        ' to M1 instead of a second row being added.
        Site.Reset()
        Key("T", "TRIAL", 1, 1, Now.AddDays(5))
        Phone("PT", "TRIAL", "M0", Enums.PhoneStatus.Registered)
        Assert.Equal("TRIAL", Licenses("M1", "M0").Single().LicenseKey)
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "GUID='PT' AND PhoneId='M1' AND PhoneStatus=0"))
    End Sub

    <Fact>
    Public Sub SkipsExpiredInactiveAndDeletedKeys()
        ' Each key fails exactly one rule: its date is past, IsActive is 0, or Deleted is 1.
        Key("E", "EXPIRED", 0, 5, Now.AddDays(-1))
        Key("I", "INACTIVE", 0, 5, NoExpiry, "IsActive", 0)
        Key("D", "DELETED", 0, 5, NoExpiry, "Deleted", 1)
        Assert.Empty(Licenses("M1"))
        ' Still three rows: here no trial key is added alongside the skipped ones.
        Assert.Equal(3, Site.Count("ninja_keys_license_codes", ""))
    End Sub

    <Fact>
    Public Sub OffersNoFullKeyAndNoBannedSlot()
        ' FULL's single slot is taken by OTHER, and BANNED has room but bans M1. Neither is
        ' offered, so a new trial key becomes the third row.
        Key("F", "FULL", 0, 1, NoExpiry)
        Phone("PF", "FULL", "OTHER", Enums.PhoneStatus.Registered)
        Key("B", "BANNED", 0, 5, NoExpiry)
        Phone("PB", "BANNED", "M1", Enums.PhoneStatus.Banned)
        Dim license = Licenses("M1").Single()
        Assert.True(license.IsTestKey)
        Assert.Equal(3, Site.Count("ninja_keys_license_codes", ""))
    End Sub

    <Fact>
    Public Sub ReadsOneLicenseWithItsPhonesAndParamsAfterUpdatingThePhoneID()
        ' With LicenseCounter 3 and Factor 1.5, the licence is expected to report 5.
        Key("K", "KEY1", 0, 3, NoExpiry, "Factor", 1.5)
        Phone("P1", "KEY1", "M1", Enums.PhoneStatus.Registered)
        ' The params text has four lines. Only "A=1" and "B=x=y" survive, the latter split at its
        ' first '='; the empty line and "bad", which has no '=', are dropped.
        Site.Insert("ninja_keys_license_codes_params", "GUID", "PR", "LicenseCodeGUID", "K", "Params", "A=1" & Environment.NewLine & "B=x=y" & Environment.NewLine & Environment.NewLine & "bad")

        ' M2 is the new machine and M1 the old one. Reading the licence first rewrites the phone
        ' row to M2 and recomputes its MD5.
        Dim license = Queries.PhoneLicensing.GetPhoneLicense("S1", "M2", "M1", 0, "KEY1")
        Assert.Equal(5, license.LicenseCounter)
        Assert.Equal("M2", license.LicenseCodePhoneIds.Single().PhoneId)
        Assert.Equal(HelpersObnorelPublic.Crypt.MD5.MD5Hash("M2", 0), license.LicenseCodePhoneIds.Single().MD5)
        Assert.Equal({"A=1", "B=x=y"}, license.LicenseCodeParams.Select(Function(p) p.Name & "=" & p.Value).ToArray())
        ' An unknown key still yields an object; only its LicenseKey is Nothing.
        Assert.Null(Queries.PhoneLicensing.GetPhoneLicense("S1", "M2", "", 0, "NOKEY").LicenseKey)
    End Sub

    <Fact>
    Public Sub RegistersAndUnregistersAPhone()
        ' A licence with 30 trial days is handed in before registering.
        Site.SetLicense(New XLicense.Lic With {.Licensing = New XLicense.Lic.LicLicensing With {.TrialDays = 30}})
        Key("K", "KEY1", 0, 3, NoExpiry)
        ' Registering adds one row with status 0. Unregistering flips that same row to status 1,
        ' and unregistering a machine that was never registered returns False.
        Assert.True(Queries.PhoneLicensing.RegisterPhone("", "KEY1", "M3", True))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "LicenseKey='KEY1' AND PhoneId='M3' AND PhoneStatus=0"))
        Assert.True(Queries.PhoneLicensing.UnregisterPhone("", "KEY1", "M3", True))
        Assert.Equal(1, Site.Count("ninja_keys_license_codes_phoneids", "LicenseKey='KEY1' AND PhoneId='M3' AND PhoneStatus=1"))
        Assert.False(Queries.PhoneLicensing.UnregisterPhone("", "KEY1", "M4", True))
    End Sub
End Class
