Imports System.IO
Imports AutoprovLibs.v2
Imports HelpersAutoprov

''' <summary>
''' Checks that TraceLog writes to today's licensing log only for licence keys and phones listed in
''' the config's Logging entries. Each call writes a fresh marker, so a hit can be told apart from
''' earlier writes to the same file.
''' </summary>
Public Class TraceLogTests
    ''' <summary>
    ''' Named by Today, so every call on the same day shares one file, which is why Traced looks for
    ''' its own marker.
    ''' </summary>
    Private Shared ReadOnly LicensingLog As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\licensing_{0:yyyy-MM-dd}.log", Today)

    ''' <summary>
    ''' True only if the log exists and holds this call's marker; the request begun first gives
    ''' TraceLog a current HttpContext.
    ''' </summary>
    Private Shared Function Traced(ByVal licenseKey As String, ByVal phoneId As String) As Boolean
        Dim marker As String = Guid.NewGuid().ToString("N")
        Call New Site.Request("services.aspx", "").Begin()
        TraceLog.TraceLogCaller_LicenseKey(licenseKey, phoneId, marker)
        Return File.Exists(LicensingLog) AndAlso File.ReadAllText(LicensingLog).Contains(marker)
    End Function

    ''' <summary>
    ''' The listed key "AAAA-BBBB" matches "AAAABBBB" without its dash. The log records the key and
    ''' the calling method's name, and an unlisted key writes nothing.
    ''' </summary>
    <Fact>
    Public Sub WritesTheCallPathForAListedKeyOnly()
        Dim config As Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        config.Logging = New List(Of Structures.Config.Log) From {New Structures.Config.Log With {.LicenseKey = "AAAA-BBBB", .PhoneID = ""}}
        Assert.True(AutoprovLibs.v2.Config.SaveConfig(config))

        Assert.True(Traced("AAAABBBB", ""))
        Assert.Contains("License key:" & vbTab & "AAAABBBB", File.ReadAllText(LicensingLog))
        Assert.Contains(NameOf(TraceLogTests.Traced), File.ReadAllText(LicensingLog))
        Assert.False(Traced("CCCCDDDD", ""))
    End Sub

    ''' <summary>
    ''' A phone entry matches either its plain id (phone1) or the MD5 of the id (phone2). A listed
    ''' phone under the wrong key, or an empty key and phone, is not traced.
    ''' </summary>
    <Fact>
    Public Sub MatchesThePhoneByIdOrItsMD5()
        Dim config As Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        config.Logging = New List(Of Structures.Config.Log) From {
            New Structures.Config.Log With {.LicenseKey = "K1", .PhoneID = "phone1"},
            New Structures.Config.Log With {.LicenseKey = "K2", .PhoneID = HelpersObnorelPublic.Crypt.MD5.MD5Hash("phone2", 0)}}
        Assert.True(AutoprovLibs.v2.Config.SaveConfig(config))

        Assert.True(Traced("K1", "phone1"))
        Assert.True(Traced("K2", "phone2"))
        Assert.False(Traced("K1", "phone2"))
        Assert.False(Traced("", ""))
    End Sub
End Class
