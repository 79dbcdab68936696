' Writes a licensing-log trace of the current request and call stack when a license key, and
' optionally a phone id, matches a logging entry in the configuration. The entry is looked up in
' the loaded config's Logging list. The trace goes to Log.Licensing without a session id, so it
' lands in the shared daily licensing file.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Text
Imports System.Web.HttpContext
Imports AutoprovLibs.v2
Imports System.Linq
Imports HelpersObnorelPublic.Crypt
Imports System.Web
Imports HelpersAutoprov

Namespace HelpersAutoprov
Public Class TraceLog

    Public Shared Sub TraceLogCaller_LicenseKey(ByVal licenseKey As String,
                                                ByVal phoneId As String,
                                                ByVal comment As String)

        ' Empty or Nothing keys return before the configuration is loaded.
        If String.IsNullOrEmpty(licenseKey) Then Exit Sub

        Try
            Dim config As Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            If config IsNot Nothing AndAlso config.Logging IsNot Nothing Then
                ' Find returns the first entry whose key, with dashes removed, equals licenseKey
                ' and whose PhoneID equals phoneId or its hex MD5; an empty phoneId matches any
                ' PhoneID. For example, a configured AB-CD matches ABCD. VB And/Or evaluate every
                ' operand, so the hash is computed for every entry.
                Dim logEntry As Structures.Config.Log = config.Logging.Find(Function(x) Replace(x.LicenseKey, "-", "") = licenseKey And (String.IsNullOrEmpty(phoneId) Or x.PhoneID = phoneId Or x.PhoneID = HelpersObnorelPublic.Crypt.MD5.MD5Hash(phoneId, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)))
                If logEntry IsNot Nothing Then

                    Dim callstack As New StringBuilder()
                    callstack.AppendLine(Current.Request.Url.ToString())
                    callstack.Append("License key:" & vbTab & licenseKey)
                    If Not String.IsNullOrEmpty(phoneId) Then
                        callstack.AppendLine().Append("Phone id:" & vbTab & phoneId)
                    End If
                    If Not String.IsNullOrEmpty(comment) Then
                        callstack.AppendLine().Append("Comment:" & vbTab & comment)
                    End If
                    Dim stack As New System.Diagnostics.StackTrace()
                    Dim level As Integer = 0
                    ' Frames run from this method outward, and each deeper caller gets one more
                    ' tab; the walk stops after including a frame of OnInit on a type named Page.
                    For Each frame As System.Diagnostics.StackFrame In stack.GetFrames()
                        Dim indent As String = String.Join("", System.Linq.Enumerable.Repeat(vbTab, level))
                        callstack.AppendLine()
                        callstack.Append(indent & frame.GetMethod().Name)
                        callstack.AppendLine()
                        callstack.Append(indent & frame.GetMethod().ReflectedType.Name)
                        callstack.AppendLine()
                        level = level + 1
                        If frame.GetMethod().Name = "OnInit" And frame.GetMethod().ReflectedType.Name = "Page" Then
                            Exit For
                        End If
                    Next
                    Log.Licensing(callstack.ToString(), "")
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
