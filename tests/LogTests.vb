Imports System.IO
Imports System.Xml
Imports HelpersAutoprov

Public Class LogTests
    ''' <summary>
    ''' Builds a daily file path under C:\NinjaAutoprovAppData\logs\&lt;folder&gt;\, named
    ''' &lt;name&gt;_&lt;today as yyyy-MM-dd&gt;.log. For example, Daily("Global", "global") points
    ''' to Global\global_ followed by today's date.
    ''' </summary>
    Private Shared Function Daily(ByVal folder As String, ByVal name As String) As String
        Return String.Format("C:\NinjaAutoprovAppData\logs\{0}\{1}_{2:yyyy-MM-dd}.log", folder, name, Today)
    End Function

    Private Shared Function Read(ByVal path As String) As String
        ' A missing file reads as an empty string, so a writer that wrote nothing makes the
        ' Contains assertion fail instead of throwing.
        Return If(File.Exists(path), File.ReadAllText(path), "")
    End Function

    <Fact>
    Public Sub EveryWriterWritesItsEntryToItsFile()
        ' A request on services.aspx with the action sync_lic is begun before any writer is
        ' called. The second test does the same with an empty action.
        Call New Site.Request("services.aspx", "sync_lic").Begin()
        ' The "N" format gives 32 hex digits with no dashes. A fresh marker lets each assertion
        ' find this run's entries in files that may already hold earlier ones.
        Dim marker As String = Guid.NewGuid().ToString("N")
        Dim xmlDoc As New XmlDocument()
        ' The internal licence request is logged from an XML document whose only text is the
        ' marker.
        xmlDoc.LoadXml(String.Format("<r>{0}</r>", marker))
        Dim ds As New DataSet()
        ds.Tables.Add("t").Columns.Add("c")
        ' The external licence request is logged from a table inside a DataSet; its one cell holds
        ' marker & "x".
        ds.Tables(0).Rows.Add(marker & "x")

        ' The request log entry is expected as the text followed by "()"; here the second argument
        ' is Nothing.
        Log.WriteRequestLog(marker & "req", Nothing)
        Log.WritePollLog(marker & "poll", "uri", "resp")
        Log.LicenseRequestInternal(xmlDoc)
        Log.LicenseRequestExternal(ds.Tables(0))
        Log.Global(New Exception(marker & "global"), "fn")
        Log.SoftwareSign(marker & "sign")
        Log.SoftwarePatchVersion(marker & "patch")
        Log.Licensing(marker & "lic")
        Log.LicenseCheck(marker & "check")
        Log.LicenseCheckPoll(marker & "checkpoll")
        Log.LicenseCheckYoda(marker & "checkyoda")
        Log.LicenseSDK(marker & "sdk")
        Log.LicenseValidation(marker & "pc", "key", "scheme", Enums.RegUnregReason.Register_Manual)
        Log.Yoda(New ArrayList From {marker & "yoda"})
        Log.WriteLog(New Exception(marker & "err"))
        Log.WriteLog("fn", marker & "err2")
        Log.WriteRequestUrl(marker & "url")

        ' Three writers share the editor log: WriteRequestLog and both WriteLog overloads.
        Dim editor As String = Read("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log")
        Assert.Contains(marker & "req()", editor)
        Assert.Contains(marker & "err", editor)
        Assert.Contains(marker & "err2", editor)
        Assert.Contains(marker & "poll", Read("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log"))
        Assert.Contains(marker, Read(Daily("LicenseRequest", "internal")))
        Assert.Contains(marker & "x", Read(Daily("LicenseRequest", "external")))
        Assert.Contains(marker & "global", Read(Daily("Global", "global")))
        Assert.Contains(marker & "sign", Read(Daily("SoftwareSign", "sw_sign")))
        Assert.Contains(marker & "patch", Read(Daily("SoftwarePatchVersion", "sw_path_ver")))
        Assert.Contains(marker & "lic", Read(Daily("Licensing", "licensing")))
        ' Several writers share the Licensing folder but each has its own file name.
        Assert.Contains(marker & "check", Read(Daily("Licensing", "license_check")))
        Assert.Contains(marker & "checkpoll", Read(Daily("Licensing", "license_check_poll")))
        Assert.Contains(marker & "checkyoda", Read(Daily("Licensing", "license_check_yoda")))
        Assert.Contains(marker & "sdk", Read(Daily("Licensing", "license_sdk")))
        ' The validation entry is matched on its reason text, "UnregReason: Register_Manual",
        ' rather than on the marker.
        Assert.Contains("UnregReason: Register_Manual", Read(Daily("Licensing", "validation")))
        Assert.Contains(marker & "yoda", Read(Daily("Licensing", "yoda")))
        ' Request URLs go to an hourly file whose name ends in the date, the hour and a literal
        ' "00".
        Assert.Contains(marker & "url", Read(String.Format("C:\NinjaAutoprovAppData\logs\RequestURLs\request_urls_{0:yyyy-MM-dd-HH00}.log", Now)))
    End Sub

    <Fact>
    Public Sub NamesFilesAndFormatsEntriesByTheirRules()
        Call New Site.Request("services.aspx", "").Begin()
        Dim marker As String = Guid.NewGuid().ToString("N")
        ' A session id gets its own daily licensing file.
        Log.Licensing(marker, "s1")
        ' A session id is appended to the file name before the extension, turning
        ' licensing_<date>.log into licensing_<date>_s1.log.
        Assert.Contains(marker, Read(Daily("Licensing", "licensing").Replace(".log", "_s1.log")))
        Assert.DoesNotContain(marker, Read(Daily("Licensing", "licensing")))
        ' The poll URI stands on its own line, the response follows without its line breaks.
        Log.WritePollLog(marker, "u", "a" & Environment.NewLine & "b")
        ' The expected layout is the message, then the URI on its own line, then the response with
        ' its line break removed, so "a", newline, "b" becomes "ab".
        Assert.Contains(marker & Environment.NewLine & "u" & Environment.NewLine & "ab", Read("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log"))
        ' The exception chain is logged outermost first.
        Log.Global(New Exception(marker & "outer", New Exception(marker & "inner")), "fn")
        Dim globalLog As String = Read(Daily("Global", "global"))
        Assert.True(globalLog.IndexOf(marker & "outer") < globalLog.IndexOf(marker & "inner"))
        ' A table outside any DataSet writes nothing.
        Dim lone As New DataTable()
        lone.Columns.Add(marker & "lone")
        ' A DataTable created on its own has no DataSet, and logging it is expected to leave the
        ' external file without its column name.
        Log.LicenseRequestExternal(lone)
        Assert.DoesNotContain(marker & "lone", Read(Daily("LicenseRequest", "external")))
    End Sub
End Class
