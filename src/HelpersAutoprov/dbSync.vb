' Copies phone-licensing records between a primary and a fallback server over binary HTTP POSTs,
' and can also forward a license removal from a primary to its fallback. On the sending side,
' SyncLicenses picks the target servers from the server role and works out a start timestamp.
' SendSyncRequest then serializes a SyncRequest with the salt key, posts it, deserializes the
' SyncResponse, writes the returned rows through Queries.Sync and advances the PhoneLicenses
' timestamp in the config. On the receiving side, ReceiveSyncRequest and
' ReceiveLicenseRemovalFromPrimary check the target, the requester and the request type, and act
' only when every check passed; StreamSyncResponse writes the answer back. Failures are gathered
' in each result's Errors list, and unexpected exceptions are written to a timestamped log file.
Imports System.IO
Imports AutoprovLibs.v2
Imports HelpersObnorelPublic
Imports XLicense

Namespace HelpersAutoprov
    ''' <summary>
    ''' Holds only Shared members and nested classes, so no state is kept between calls apart from
    ''' what is written to the config and the database.
    ''' </summary>
    Public Class dbSync

#Region "LOG"
        ''' <summary>
        ''' Writes each logged failure to its own file, whose name is taken from the current time.
        ''' </summary>
        Friend Class Log
            ''' <summary>
            ''' Schreibt Errors die bei der Synchronisation auftreten ins Sync Error Log
            ''' </summary>
            Friend Shared Sub WriteSyncErrorLog(config As Structures.Config, exep As Exception)
                ' This default folder is used when config is Nothing, as the receive and removal
                ' paths pass it, or when the config has no PhoneLicenses ServerSync entry.
                Dim logFilePath As String = "C:\NinjaAutoprovAppData\logs\sync_phone_licenses" ' default path
                If config IsNot Nothing Then
                    ' Find returns the first PhoneLicenses entry, and its XmlResultsFolder
                    ' replaces the default folder.
                    Dim serverSync As Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                    If serverSync IsNot Nothing Then
                        logFilePath = serverSync.XmlResultsFolder
                    End If
                End If
                ' A failure at 14:05:09 gives sync_error_<day>_140509.log, so two failures within
                ' the same second produce the same file name.
                Dim fullLogFilePath As String = Path.Combine(logFilePath, String.Format("sync_error_{0:yyyyMMdd_HHmmss}.log", Now))

                Dim sb As New System.Text.StringBuilder
                ' Walks the InnerException chain from the outermost exception inward and writes
                ' one message per line; stack traces are not included.
                While exep IsNot Nothing
                    sb.AppendLine(exep.Message)
                    exep = exep.InnerException
                End While

                ' Creates the folder before writing, so the file write has an existing directory
                ' to go to.
                Dim di As New IO.DirectoryInfo(logFilePath)
                If Not di.Exists Then
                    di.Create()
                End If

                InOut.WriteTextData(fullLogFilePath, sb.ToString, Nothing)
            End Sub
        End Class
#End Region

#Region "PHONE LICENSING"
        ''' <summary>
        ''' Holds both sides of the exchange: the requester methods (SyncLicenses, SendSyncRequest,
        ''' SendLicenseRemovalToFallback) and the handlers that answer them (ReceiveSyncRequest,
        ''' StreamSyncResponse, ReceiveLicenseRemovalFromPrimary).
        ''' </summary>
        Public Class PhoneLicensing
            ''' <summary>
            ''' Synchronisiert Phone Licensing Datensätze von einem Primary zu einem Fallback Autoprov 
            ''' Wenn der Autoprov Server ein primary server ist, wird also ein Sync Request an den Fallback Server gesendet 
            ''' Wenn der Autoprov Server ein fallback server ist werden für die verknüpften Primary Server Sync Requests gesendet
            ''' </summary>
            Public Shared Function SyncLicenses(xLicense As Lic, config As Structures.Config, requestTimeout As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of Structures.Sync.SyncResult)
                ' An empty list is returned for a primary without a fallback, and also for any
                ' server type that is neither Primary nor Fallback, because neither branch below
                ' runs.
                Dim lstSyncResults As New List(Of Structures.Sync.SyncResult)
                If xLicense.serverType = Global.XLicense.Enums.ServerType.Primary And xLicense.enableFallback = False Then
                    ' dieser server ist primary ABER es ist kein fallback aktiviert
                    ' also kann auch nichts synced werden
                    Return lstSyncResults
                End If

                ' Stays at this early baseline for every request type other than
                ' SendLicensesSyncRequest, and also when no PhoneLicenses entry exists, which
                ' matches the first-sync case where all data is sent.
                Dim timeStamp As New Date(1899, 12, 31)
                If requestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                    ' hole die Zeit des letztens erfogreichen Syncs aus der Config.xml
                    ' im Standardfall (Normalbetrieb) wird nur das gesendet was in den letzten 15 min überarbeitet wurde
                    ' ausse4r bei der ersten Synchronisation dann werden alle Daten gesendet
                    Dim serverSync As Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                    ' Example: a stored TimeStamp of 10:30 with BgTaskTimerInMinutes 15 sends
                    ' 10:15, so consecutive runs overlap by one timer interval.
                    If serverSync IsNot Nothing Then
                        ' reduziere den zeitstempel um die anzahl minuten, mit denen der bg task checkt 
                        ' ist der 00:15 folgt 00:00 folgt 23:45 . wenn nun der bg task um 00:15 sync ausführt und wir den zeitstempel 00:15 
                        ' an den task übergeben, würde ein Sync Befehl welcher um 00:10 ausgeführt wird ignoriert. Deshalb ziehen wir hier das Interval ab 
                        ' und prüfen mit gradeAfter anstatt nur "grade" 
                        timeStamp = serverSync.TimeStamp.AddMinutes(-serverSync.BgTaskTimerInMinutes)
                    End If
                End If

                ' A primary sends exactly one request, to its configured fallback; a fallback
                ' sends one request per enabled primary.
                If xLicense.serverType = Global.XLicense.Enums.ServerType.Primary Then
                    Dim syncResults As Structures.Sync.SyncResult
                    ' SendSyncRequest catches its own exceptions and always returns a result
                    ' object, so setting RequesterServer and TargetServer below never meets
                    ' Nothing.
                    syncResults = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, xLicense.fallbackServerGUID, requestType, timeStamp, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
                    ' The server identities are attached after the call, so even a failed result
                    ' records who requested from whom.
                    syncResults.RequesterServer = New Structures.Sync.SyncResult.Server With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                    syncResults.TargetServer = New Structures.Sync.SyncResult.Server With {.GUID = xLicense.fallbackServerGUID, .Description = xLicense.fallbackDescription, .URI = xLicense.fallbackAutoprovURL}
                    lstSyncResults.Add(syncResults)
                ElseIf xLicense.serverType = Global.XLicense.Enums.ServerType.Fallback Then
                    ' send sync request(s) for primary servers
                    For Each linkedPrimaryServer As LicPrimaryServer In xLicense.PrimaryServers.FindAll(Function(x) x.Enabled = True)
                        ' an jeden enabled primary server einen sync request senden 
                        Dim syncResults As Structures.Sync.SyncResult
                        ' Every enabled primary receives the same timestamp, and results are added
                        ' in the order of PrimaryServers; disabled primaries get no request and no
                        ' entry in the list.
                        syncResults = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, linkedPrimaryServer.ServerGUID, requestType, timeStamp, licenseKey, xLicense.saltKey, linkedPrimaryServer.AutoprovURL)
                        syncResults.RequesterServer = New Structures.Sync.SyncResult.Server With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                        syncResults.TargetServer = New Structures.Sync.SyncResult.Server With {.GUID = linkedPrimaryServer.ServerGUID, .Description = linkedPrimaryServer.Description, .URI = linkedPrimaryServer.AutoprovURL}
                        lstSyncResults.Add(syncResults)
                    Next
                End If
                Return lstSyncResults
            End Function

            ''' <summary>
            ''' Sende einen Sync Request an einen anderen Autoprov Server 
            ''' </summary>
            Public Shared Function SendSyncRequest(config As Structures.Config, requestTimeout As Integer, licensingUseInternRequest As Boolean, requestServerGUID As String, targetServerGUID As String, requestType As Enums.Sync.RequestType, timeStamp As Date, licenseKey As String, saltKey As String, targetServerBaseURL As String) As Structures.Sync.SyncResult
                ' Created outside the Try, so when an exception occurs this object is returned
                ' with whatever errors and counts were set so far; the exception itself is only
                ' logged and is not added to Errors.
                Dim syncResults As New Structures.Sync.SyncResult
                Try
                    Dim sync As New Structures.Sync.SyncRequest
                    sync.RequestType = requestType
                    sync.TimeStamp = timeStamp
                    sync.LicenseKey = licenseKey
                    sync.RequestServer = requestServerGUID
                    sync.TargetServer = targetServerGUID

                    ' The receiver deserializes with its own xlicense.saltKey, so both servers
                    ' must hold the same salt key or the request cannot be read.
                    Dim serializedSyncData As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of Structures.Sync.SyncRequest)(sync, True, saltKey)
                    ' The base URL is joined directly, so it must end with a slash; otherwise
                    ' "services.aspx" is glued onto the last path segment.
                    Dim serviceURL As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)

                    ' ServicePointManager is process-wide, so this limits every later outgoing
                    ' connection in the process to TLS 1.1 or 1.2, not only this one.
                    System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

                    Dim req As Net.WebRequest = Net.WebRequest.Create(serviceURL)
                    req.Method = "POST"
                    req.ContentType = "application/octet-stream"
                    req.ContentLength = serializedSyncData.Length
                    ' requestTimeout is in seconds and converted to milliseconds; zero or a
                    ' negative value keeps the WebRequest default.
                    If requestTimeout > 0 Then req.Timeout = requestTimeout * 1000
                    ' The request stream is written and closed before GetResponse, so the whole
                    ' body has been sent before the answer is awaited.
                    Dim dataStream As Stream = req.GetRequestStream()
                    ' Schreibe die Serialized File so wie sie ist in den Stream 
                    dataStream.Write(serializedSyncData, 0, serializedSyncData.Length)
                    dataStream.Flush()
                    dataStream.Close()

                    ' Taken before waiting for the answer, so the stored sync time does not move
                    ' past changes made while the target was building its response.
                    Dim nowTimeStamp As Date = Now
                    Dim serializedSyncReturnValue As Byte() = Nothing
                    Dim res As Net.WebResponse = Nothing
                    Try
                        ' A failed request, such as a timeout or an error status, adds an
                        ' Exception error with the message; res then stays Nothing, so the result
                        ' also gets No_data_received further down.
                        res = req.GetResponse()
                    Catch ex_req As Exception
                        syncResults.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Exception, ex_req.Message))
                    End Try

                    If res IsNot Nothing Then
                        Dim responseStream As Stream = res.GetResponseStream
                        Dim reader As New BinaryReader(responseStream)
                        ' Relies on the Content-Length header of the response; ReadBytes returns
                        ' at most that many bytes, and fewer if the stream ends early.
                        Dim nBytes As Integer = Convert.ToInt32(res.ContentLength)
                        serializedSyncReturnValue = reader.ReadBytes(nBytes)
                        reader.Close()
                        responseStream.Close()
                        res.Close()
                    End If

                    ' output 
                    If serializedSyncReturnValue IsNot Nothing AndAlso serializedSyncReturnValue.Length > 0 Then
                        ' Same salt key as for the request; a Nothing result is reported as
                        ' Sync_response_is_null, while an exception here goes to the outer Catch
                        ' and is only logged.
                        Dim syncResponse As Structures.Sync.SyncResponse = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncResponse)(serializedSyncReturnValue, True, saltKey)
                        If syncResponse Is Nothing Then
                            ' the response can not be processed 
                            syncResults.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Sync_response_is_null, String.Empty))
                        Else
                            ' The target's error list replaces the local one, no rows are written
                            ' and the timestamp is not advanced, so the next run asks again from
                            ' the same point.
                            If syncResponse.Errors.Count > 0 Then
                                ' the tartet servers has some internal errors 
                                syncResults.Errors = syncResponse.Errors
                            Else
                                ' process data
                                Dim iUpdateErrors As Integer = 0
                                Dim iCountLicenseCodes As Integer = 0
                                Dim iCountLicenseCodesParams As Integer = 0
                                Dim iCountLicenseCodesPhoneIDs As Integer = 0
                                Dim iCountLicenseCodesLogs As Integer = 0
                                Dim iCountLicenseCodesPhoneIDsDeletes As Integer = 0

                                ' Order: phone ID updates, then license codes, their parameters
                                ' and their phone IDs, and deletions last; the counters handed to
                                ' these calls are copied into the result afterwards.
                                Queries.Sync.UpdatePhoneIDs(syncResponse.PhoneIdsUpdates)
                                Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, syncResponse.LicenseCodes, iUpdateErrors, 0, iCountLicenseCodes)
                                Queries.Sync.SaveLicenseCodesParams(syncResponse.LicenseCodesParams, iUpdateErrors, 0, iCountLicenseCodesParams)
                                Queries.Sync.SaveLicenseCodesPhoneIDs(syncResponse.LicenseCodesPhoneIDs, iUpdateErrors, 0, iCountLicenseCodesPhoneIDs)
                                Queries.Sync.DeletePhoneIDs(syncResponse.PhoneIdsDeletes, iUpdateErrors, iCountLicenseCodesPhoneIDsDeletes)
                                syncResults.CountLicenseCodes = iCountLicenseCodes
                                syncResults.CountLicenseCodesParams = iCountLicenseCodesParams
                                syncResults.CountLicenseCodesPhoneIDs = iCountLicenseCodesPhoneIDs
                                syncResults.CountLicenseCodesLogs = iCountLicenseCodesLogs
                                syncResults.CountLicenseCodesPhoneIDsDeletes = iCountLicenseCodesPhoneIDsDeletes
                                syncResults.CountUpdateErrors = iUpdateErrors

                                ' update sync timestamp 
                                Dim serverSync As Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                                ' The timestamp is only advanced after all five writes have run; a
                                ' missing PhoneLicenses entry is reported instead.
                                If serverSync Is Nothing Then
                                    syncResults.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Could_not_find_server_sync_type_phone_licences, String.Empty))
                                Else
                                    ' The in-memory config already holds the new time before
                                    ' SaveConfig runs, so if saving fails the object keeps it
                                    ' while TimeStampUpdatedTo stays unset.
                                    serverSync.TimeStamp = nowTimeStamp
                                    Dim okConfigSave As Boolean = AutoprovLibs.v2.Config.SaveConfig(config)
                                    If okConfigSave Then
                                        syncResults.TimeStampUpdatedTo = nowTimeStamp
                                    Else
                                        syncResults.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Could_not_update_sync_time_stamp, String.Empty))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' no data received 
                        syncResults.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.No_data_received, String.Empty))
                    End If
                Catch ex As Exception
                    ' Passing config sends the log to the configured results folder.
                    Log.WriteSyncErrorLog(config, ex)
                End Try
                Return syncResults
            End Function


            ''' <summary>
            ''' Answers a SendLicensesSyncRequest or SendOneLicenseSyncRequest and returns a
            ''' SyncResponse whose Errors list explains any refusal; a missing license, a zero
            ''' length or an empty buffer returns at once with one error.
            ''' </summary>
            Public Shared Function ReceiveSyncRequest(xlicense As Lic, inputStream As IO.Stream, contentLength As Integer) As Structures.Sync.SyncResponse
                Dim ret As New Structures.Sync.SyncResponse

                Try
                    If xlicense Is Nothing Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Server_license_could_not_be_loaded, String.Empty))
                        Return ret
                    End If
                    ' Only a zero length is caught here; the byte reading below handles the body
                    ' itself.
                    If contentLength = 0 Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Empty_input_stream_incomming, String.Empty))
                        Return ret
                    End If
                    Dim serializedSyncData As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                    If serializedSyncData Is Nothing OrElse serializedSyncData.Length = 0 Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, String.Empty))
                        Return ret
                    End If

                    ' This inner Try turns any failure into
                    ' Could_not_convert_incoming_data_to_SyncRequest_object. That includes a
                    ' Nothing request reaching its first property access, so the caller still gets
                    ' an answer.
                    Try
                        ' Set before the checks; ret is replaced as a whole by GetLicenses below,
                        ' so this value is only guaranteed on the error paths.
                        ret.ResponseServer = xlicense.serverGUID
                        ' Decrypt + Decompress + Deserialize 
                        Dim OKRequest As Structures.Sync.SyncRequest = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncRequest)(serializedSyncData, True, xlicense.saltKey)
                        ' check some basic values
                        ' check target server guid 
                        If OKRequest.TargetServer <> xlicense.serverGUID Then ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Target_server_does_not_match, String.Empty))
                        ' A primary accepts only its own fallback as requester, while a fallback
                        ' accepts any listed primary, enabled or not, because Find here ignores
                        ' Enabled. All checks run, so several errors can pile up.
                        If xlicense.serverType = Global.XLicense.Enums.ServerType.Primary Then
                            If OKRequest.RequestServer <> xlicense.fallbackServerGUID Then ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Request_server_does_not_match, String.Empty))
                        ElseIf xlicense.serverType = Global.XLicense.Enums.ServerType.Fallback Then
                            ' check primary server guid
                            Dim OKPrimaryServer As LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = OKRequest.RequestServer)
                            If OKPrimaryServer Is Nothing Then
                                ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Request_server_does_not_match, String.Empty))
                            End If
                        End If
                        ' check request type
                        If OKRequest.RequestType <> Enums.Sync.RequestType.SendLicensesSyncRequest And OKRequest.RequestType <> Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                            ' Removal requests are refused here; they are handled by
                            ' ReceiveLicenseRemovalFromPrimary.
                            ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Wrong_request_type, String.Empty))
                        End If

                        ' The database is read only when no check added an error.
                        If ret.Errors.Count = 0 Then
                            ' get licenses 
                            If OKRequest.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                                ' A full sync is filtered by the requester's timestamp; a
                                ' single-license sync at the next branch is looked up by
                                ' LicenseKey alone.
                                ret = Queries.Sync.GetLicenses(OKRequest.TimeStamp)
                            ElseIf OKRequest.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                                ret = Queries.Sync.GetLicenses(OKRequest.LicenseKey)
                            End If
                        End If
                    Catch ex_deser As Exception
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, String.Empty))
                    End Try
                Catch ex As Exception
                    ' Logged without config, so the file goes to the default folder.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try
                ' return data
                Return ret
            End Function

            ''' <summary>
            ''' Sends the response to the HTTP caller as a binary download named data.bin; this is
            ''' the counterpart of the byte read in SendSyncRequest, and saltKey must match the one
            ''' the requester uses to deserialize.
            ''' </summary>
            Public Shared Sub StreamSyncResponse(syncResponse As Structures.Sync.SyncResponse, saltKey As String)

                Dim serializedSyncResponse As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of Structures.Sync.SyncResponse)(syncResponse, True, saltKey)
                HTTP.ResponseBYTE(serializedSyncResponse, "data.bin", HTTP.ResponseType.os, Nothing)
            End Sub

            ''' <summary>
            ''' Uses the same transport as SendSyncRequest but posts to the license_removal endpoint
            ''' with no timestamp; nothing is written locally, and an empty Errors list on return
            ''' means the target reported no problem.
            ''' </summary>
            Public Shared Function SendLicenseRemovalToFallback(requestTimeout As Integer, requestServerGUID As String, targetServerGUID As String, licenseGUID As String, licenseKey As String, saltKey As String, targetServerBaseURL As String) As Structures.Sync.SyncResult
                Dim ret As New Structures.Sync.SyncResult()
                Try
                    Dim request As New Structures.Sync.SyncRequest()
                    request.RequestType = Enums.Sync.RequestType.SendLicenseRemovalRequest
                    request.LicenseKey = licenseKey
                    ' Both LicenseGUID and LicenseKey travel in the request, and the receiver
                    ' passes both on to the removal.
                    request.LicenseGUID = licenseGUID
                    request.RequestServer = requestServerGUID
                    request.TargetServer = targetServerGUID

                    Dim serializedSyncData As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of Structures.Sync.SyncRequest)(request, True, saltKey)
                    Dim serviceURL As String = String.Format("{0}services.aspx?license_removal", targetServerBaseURL)

                    System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

                    Dim req As Net.WebRequest = Net.WebRequest.Create(serviceURL)
                    req.Method = "POST"
                    req.ContentType = "application/octet-stream"
                    req.ContentLength = serializedSyncData.Length
                    If requestTimeout > 0 Then req.Timeout = requestTimeout * 1000
                    Dim dataStream As Stream = req.GetRequestStream()
                    ' Schreibe die Serialized File so wie sie ist in den Stream 
                    dataStream.Write(serializedSyncData, 0, serializedSyncData.Length)
                    dataStream.Flush()
                    dataStream.Close()

                    Dim serializedSyncReturnValue As Byte() = Nothing
                    Dim res As Net.WebResponse = Nothing
                    Try
                        res = req.GetResponse()
                    Catch ex_req As Exception
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Exception, ex_req.Message))
                    End Try

                    ' The response handling matches SendSyncRequest, so a failed GetResponse leads
                    ' to both an Exception error and No_data_received.
                    If res IsNot Nothing Then
                        Dim responseStream As Stream = res.GetResponseStream
                        Dim reader As New BinaryReader(responseStream)
                        Dim nBytes As Integer = Convert.ToInt32(res.ContentLength)
                        serializedSyncReturnValue = reader.ReadBytes(nBytes)
                        reader.Close()
                        responseStream.Close()
                        res.Close()
                    End If

                    ' output 
                    If serializedSyncReturnValue IsNot Nothing AndAlso serializedSyncReturnValue.Length > 0 Then
                        Dim syncResponse As Structures.Sync.SyncResponse = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncResponse)(serializedSyncReturnValue, True, saltKey)
                        If syncResponse Is Nothing Then
                            ' the response can not be processed 
                            ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Sync_response_is_null, String.Empty))
                        Else
                            ' Only the target's errors are used; a response without errors carries
                            ' no data for this request type.
                            If syncResponse.Errors.Count > 0 Then
                                ' the tartet servers has some internal errors 
                                ret.Errors = syncResponse.Errors
                            End If
                        End If
                    Else
                        ' no data received 
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.No_data_received, String.Empty))
                    End If
                Catch ex As Exception
                    ' Logged without config, so the file goes to the default folder.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try
                Return ret

            End Function

            ''' <summary>
            ''' Handles a removal posted by a primary: a primary always refuses, and a fallback
            ''' accepts the request from any primary in its list, whether it is enabled or not.
            ''' </summary>
            Public Shared Function ReceiveLicenseRemovalFromPrimary(xlicense As Lic, inputStream As IO.Stream, contentLength As Integer) As Structures.Sync.SyncResponse
                Dim ret As New Structures.Sync.SyncResponse

                Try
                    If xlicense Is Nothing Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Server_license_could_not_be_loaded, String.Empty))
                        Return ret
                    End If
                    If contentLength = 0 Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Empty_input_stream_incomming, String.Empty))
                        Return ret
                    End If
                    Dim serializedSyncData As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                    If serializedSyncData Is Nothing OrElse serializedSyncData.Length = 0 Then
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, String.Empty))
                        Return ret
                    End If

                    Try
                        ret.ResponseServer = xlicense.serverGUID
                        ' Decrypt + Decompress + Deserialize 
                        Dim OKRequest As Structures.Sync.SyncRequest = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncRequest)(serializedSyncData, True, xlicense.saltKey)
                        ' check some basic values
                        ' check target server guid 
                        If OKRequest.TargetServer <> xlicense.serverGUID Then ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Target_server_does_not_match, String.Empty))
                        If xlicense.serverType = Global.XLicense.Enums.ServerType.Primary Then
                            ' The refusal is recorded, but the request-type check below still runs
                            ' and can add a second error.
                            ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.License_removal_request_not_allowd_on_primary_server, String.Empty))
                        Else
                            ' check primary server guid
                            Dim OKPrimaryServer As LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = OKRequest.RequestServer)
                            If OKPrimaryServer Is Nothing Then
                                ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Request_server_does_not_match, String.Empty))
                            End If
                        End If
                        ' check request type
                        If OKRequest.RequestType <> Enums.Sync.RequestType.SendLicenseRemovalRequest Then
                            ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Wrong_request_type, String.Empty))
                        End If
                        ' The license is removed only when the target, the requester and the
                        ' request type all passed.
                        If ret.Errors.Count = 0 Then
                            ' delete license 
                            AutoprovLibs.v2017.Queries.PhoneLicensing.SUPERADMIN_RemoveLicense(xlicense, OKRequest.LicenseGUID, OKRequest.LicenseKey, False)
                        End If
                    Catch ex_deser As Exception
                        ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, String.Empty))
                    End Try
                Catch ex As Exception
                    ' Logged without config, so the file goes to the default folder.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try
                ' return data
                Return ret
            End Function
        End Class
#End Region
    End Class
End Namespace
