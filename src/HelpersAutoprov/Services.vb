Imports System.Web

Namespace HelpersAutoprov
''' <summary>
''' The site's services.aspx: answers the other server's licence sync (?sync_lic) and licence
''' removal (?license_removal) requests. The server licence is the one in application state.
''' </summary>
Public Class Services
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim license As XLicense.Lic = context.Application("AppVarName_License")
        ' Without a licence the answer carries Server_license_could_not_be_loaded, encoded with an
        ' empty key.
        Dim saltKey As String = If(license Is Nothing, Nothing, license.saltKey)

        Select Case context.Request.Url.Query
            Case "?sync_lic"
                dbSync.PhoneLicensing.StreamSyncResponse(dbSync.PhoneLicensing.ReceiveSyncRequest(license, context.Request.InputStream, context.Request.ContentLength), saltKey)
            Case "?license_removal"
                dbSync.PhoneLicensing.StreamSyncResponse(dbSync.PhoneLicensing.ReceiveLicenseRemovalFromPrimary(license, context.Request.InputStream, context.Request.ContentLength), saltKey)
            Case Else
                context.Response.StatusCode = 404
        End Select
    End Sub

End Class
End Namespace
