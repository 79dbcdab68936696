' Writes diagnostic and licensing entries to text files under a fixed local application-data
' folder. Most methods build a file path, often date-stamped so each day or hour gets its own
' file, then assemble the message and hand path, header and message to a shared Log.WriteLine
' helper. Yoda and WriteRequestUrl append with a StreamWriter instead. The editor and poll logs
' are size-capped through DeleteFileIfTooBig, while the dated software and licensing logs first
' create their folder with CreateParentDirectory. Each public method swallows its own failures,
' except that the Exception overloads of SoftwareSign and SoftwarePatchVersion only format a
' message before delegating to their guarded string overloads.
Imports System.DirectoryServices
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Public Class Log

    ''' <summary>
    ''' Takes everything before the last backslash as the folder and creates it along with any
    ''' missing parents; a path with no backslash makes Substring throw, which the callers' Catch
    ''' absorbs.
    ''' </summary>
    Private Shared Sub CreateParentDirectory(ByVal filePath As String)

        Dim directory As String = filePath.Substring(0, filePath.LastIndexOf("\"))
        Dim di As New DirectoryInfo(directory)
        If Not di.Exists Then di.Create()

    End Sub

    ''' <summary>
    ''' Logs only the function name and the response size, never the response bytes; a Nothing array
    ''' is logged as 0 bytes.
    ''' </summary>
    Public Shared Sub WriteRequestLog(ByVal functionName As String, ByVal respBytes() As Byte)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)

            ' Checked before every write, so the file is rotated as soon as it exceeds 2,097,152
            ' bytes (2 MiB).
            DeleteFileIfTooBig(logFilePath, 2097152)

            Dim length As Integer = 0

            If respBytes IsNot Nothing Then
                length = respBytes.Length
            End If

            HelpersObnorelPublic.Log.WriteLine(logFilePath, String.Format("{0}()", functionName), String.Format("Response length: {0} bytes", length))
        Catch
        End Try

    End Sub

    Public Shared Sub WritePollLog(ByVal pollError As String,
                                   ByVal URI As String,
                                   ByVal respPoll As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152)
            ' Yields the URI, a line break, the response with its line breaks removed, and a final
            ' line break; e.g. URI u and response "a"+CRLF+"b" give u, CRLF, ab, CRLF.
            Dim poll As String = String.Format("{1}{0}{2}{0}", Environment.NewLine, URI, Replace(respPoll, Environment.NewLine, ""))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, pollError, poll)
        Catch
        End Try

    End Sub

    Public Shared Sub LicenseRequestInternal(ByVal xmlDoc As XmlDocument)

        Try

            ' One file per calendar day, with the date in the name taken from Today.
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\LicenseRequest\internal_{0:yyyy-MM-dd}.log", Today)

            Dim log As New System.Text.StringBuilder()
            log.AppendLine()
            log.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(xmlDoc))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "", log.ToString())

        Catch
        End Try

    End Sub

    Public Shared Sub LicenseRequestExternal(ByVal dt As DataTable)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\LicenseRequest\external_{0:yyyy-MM-dd}.log", Today)
            Dim xmlDoc As XmlDocument = New XmlDocument
            ' GetXml serializes the whole owning DataSet, every table in it, not just dt; a table
            ' outside any DataSet leaves dt.DataSet as Nothing, and the Catch drops the entry.
            xmlDoc.LoadXml(dt.DataSet.GetXml())
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            sb.AppendLine()
            sb.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(xmlDoc))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "", sb.ToString())

        Catch

        End Try

    End Sub

    Public Shared Sub [Global](ByVal ex As Exception, ByVal functionPointer As String)

        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Global\global_{0:yyyy-MM-dd}.log", Today)
            Dim log As StringBuilder = New StringBuilder()
            log.AppendLine()
            ' Current.Request needs an active HTTP request; without one this throws and nothing is
            ' logged.
            log.AppendLine(Current.Request.Path)

            ' Walks the inner-exception chain outermost first, writing Source when present and
            ' then Message for each level.
            While ex IsNot Nothing
                If ex.Source IsNot Nothing Then
                    log.AppendLine(ex.Source)
                End If
                log.AppendLine(ex.Message)
                ex = ex.InnerException
            End While

            HelpersObnorelPublic.Log.WriteLine(logFilePath, Environment.NewLine & functionPointer, log.ToString())

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the exception chain into pairs of "Exception:" and message lines; a Nothing
    ''' exception still logs an empty message.
    ''' </summary>
    Public Shared Sub SoftwareSign(ByVal ex As Exception)

        Dim log As System.Text.StringBuilder = New System.Text.StringBuilder()

        While ex IsNot Nothing
            log.AppendLine("Exception:")
            log.AppendLine(ex.Message)
            ex = ex.InnerException
        End While

        SoftwareSign(log.ToString())

    End Sub

    Public Shared Sub SoftwareSign(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\SoftwareSign\sw_sign_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Software sign", message)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same flattening as SoftwareSign, routed to the patch-version log.
    ''' </summary>
    Public Shared Sub SoftwarePatchVersion(ByVal ex As Exception)

        Dim log As System.Text.StringBuilder = New System.Text.StringBuilder()

        While ex IsNot Nothing
            log.AppendLine("Exception:")
            log.AppendLine(ex.Message)
            ex = ex.InnerException
        End While

        SoftwarePatchVersion(log.ToString())

    End Sub

    Public Shared Sub SoftwarePatchVersion(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\SoftwarePatchVersion\sw_path_ver_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Software patch version", message)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub Licensing(ByVal message As String,
                                Optional ByVal sessionID As String = "")

        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\licensing_{0:yyyy-MM-dd}.log", Today)
            ' Any non-empty sessionID compares greater than "" and gets its own file, e.g. "abc"
            ' gives licensing_<day>_abc.log; an empty or Nothing value compares equal to "" and
            ' keeps the shared daily file.
            If sessionID > "" Then
                logFilePath = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\licensing_{0:yyyy-MM-dd}_{1}.log", Today, sessionID)
            End If
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Licensing", message)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Shares the Licensing folder with the other license logs but writes to its own daily file.
    ''' </summary>
    Public Shared Sub LicenseCheck(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Licensing", message)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub LicenseCheckPoll(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_poll_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Poll", message)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub LicenseCheckYoda(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_yoda_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Yoda", message)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub LicenseSDK(ByVal message As String)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_sdk_{0:yyyy-MM-dd}.log", Today)
            Log.CreateParentDirectory(logFilePath)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "SDK", message)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub LicenseValidation(ByVal ComputerID As String,
                                        ByVal LicenseKey As String,
                                        ByVal SchemeGUID As String,
                                        ByVal RegUnregReason As Enums.RegUnregReason)

        Try

            ' DateTime.Now and Today format to the same day, so this file follows the same daily
            ' naming as the others.
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\validation_{0:yyyy-MM-dd}.log", DateTime.Now)
            Log.CreateParentDirectory(logFilePath)
            Dim sb As New System.Text.StringBuilder()
            sb.AppendFormat("{0}ComputerID: {1}", Environment.NewLine, ComputerID)
            sb.AppendFormat("{0}SchemeGUID: {1}", Environment.NewLine, SchemeGUID)
            sb.AppendFormat("{0}LicenseKey: {1}", Environment.NewLine, LicenseKey)
            ' GetName returns Nothing for a value with no named member, which formats as an empty
            ' string.
            sb.AppendFormat("{0}UnregReason: {1}", Environment.NewLine, System.Enum.GetName(GetType(Enums.RegUnregReason), RegUnregReason))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Validation", sb.ToString)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes a timestamp line, then the list joined by ArrayToString with line breaks. It writes
    ''' directly to the file rather than through HelpersObnorelPublic.Log.
    ''' </summary>
    Public Shared Sub Yoda(ByVal arrLogs As ArrayList)

        Try

            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\yoda_{0:yyyy-MM-dd}.log", DateTime.Now)
            Log.CreateParentDirectory(logFilePath)
            Dim sb As New System.Text.StringBuilder()
            sb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now)
            sb.Append(Environment.NewLine)
            sb.Append(HelpersObnorelPublic.Common.ArrayToString(arrLogs, Environment.NewLine))
            sb.Append(Environment.NewLine)

            ' Opens in append mode, creating the file if absent; Using closes it even when Write
            ' throws.
            Using sw As New StreamWriter(logFilePath, True)
                sw.Write(sb.ToString())
            End Using

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes to the same size-capped editor log as WriteRequestLog: the request path, then one
    ''' line per exception in the inner chain, outermost first.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal ex As Exception)

        Try
            Dim logFilePath As String = "C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log"

            DeleteFileIfTooBig(logFilePath, 2097152)

            Dim message As String = HttpContext.Current.Request.Path

            While ex IsNot Nothing
                message += Environment.NewLine
                message += ex.Message
                ex = ex.InnerException
            End While
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Error on function", message)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The header reads "Error in name()"; e.g. functionName Save gives "Error in Save()".
    ''' </summary>
    Public Shared Sub WriteLog(ByVal functionName As String, ByVal err As String)

        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)

            DeleteFileIfTooBig(logFilePath, 2097152)

            HelpersObnorelPublic.Log.WriteLine(logFilePath, String.Format("Error in {0}()", functionName), err)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Rotates by renaming the file to a timestamp-prefixed name in the same folder; e.g. a
    ''' 2,097,153-byte app.log becomes &lt;yyyyMMdd_HHmmss&gt;_app.log. A file at or under
    ''' maxLength, or a missing one, is left alone.
    ''' </summary>
    Private Shared Sub DeleteFileIfTooBig(ByVal logFilePath As String, ByVal maxLength As Long)

        Try

            ' Failures here, such as a locked file, are ignored so the caller still attempts its
            ' write.
            Dim fi As New FileInfo(logFilePath)

            If fi.Exists AndAlso fi.Length > maxLength Then
                fi.MoveTo(Path.Combine(fi.DirectoryName, String.Format("{0}_{1}", Format(Now, "yyyyMMdd_HHmmss"), fi.Name)))
                ' After MoveTo the FileInfo points at the renamed file, so this Delete removes
                ' that file; either way the original name no longer exists and the next write
                ' starts a new log.
                fi.Delete()
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub WriteRequestUrl(ByVal url As String)

        Try

            ' The HH00 pattern groups entries per hour; a request at 14:37 goes to the file ending
            ' -1400.
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\logs\RequestURLs\request_urls_{0:yyyy-MM-dd-HH00}.log", Now)

            Dim directory As String = logFilePath.Substring(0, logFilePath.LastIndexOf("\"))
            Dim di As New DirectoryInfo(directory)
            If Not di.Exists Then
                di.Create()
            End If

            ' Each entry begins with a line break, so the file starts with an empty line and every
            ' URL sits on its own line after a local timestamp.
            Using w As New StreamWriter(logFilePath, True)
                w.Write(Environment.NewLine)
                w.Write(Format(Now, "yyyy-MM-ddTHH:mm:ss "))
                w.Write(url)
            End Using

        Catch
        End Try
    End Sub

    Public Class Generics
    End Class

End Class
End Namespace
