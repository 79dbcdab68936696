Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts the site's services.aspx handler in this process for the tests: a request made here, or
''' one from the loopback listener, runs through ASP.NET's HttpContext against its own database.
''' </summary>
Public Class Site
    Public Shared ReadOnly Primary As String = "Server=127.0.0.1;Database=autoprov_test;User ID=autoprov;Password=autoprov;SslMode=None;ConvertZeroDateTime=True"
    Public Shared ReadOnly Fallback As String = Primary.Replace("autoprov_test", "autoprov_test_fallback")

    ''' <summary>The application's folder, and SQL2 pointed at the tests' own database before any request exists.</summary>
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HelpersObnorelPublic.SQL2.ConnectionString = Primary
    End Sub

    ''' <summary>A web request of the site, with its answer kept in memory.</summary>
    Public Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly body As Byte()
        Public ReadOnly Output As New MemoryStream()
        Public ReadOnly Headers As New Dictionary(Of String, String)
        Public Status As Integer = 200

        ''' <summary>Touching Site runs its setup before the first request.</summary>
        Shared Sub New()
            Dim database As String = Primary
        End Sub

        Public Sub New(ByVal page As String, ByVal query As String, Optional ByVal body As Byte() = Nothing)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, page, query, TextWriter.Null)
            Me.body = If(body, New Byte() {})
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Return If(index = HeaderContentLength, body.Length.ToString(), Nothing)
        End Function
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            Status = statusCode
        End Sub
        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            Headers(GetKnownResponseHeaderName(index)) = value
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            Headers(name) = value
        End Sub
        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            Output.Write(data, 0, length)
        End Sub

        ''' <summary>Makes this the current request, as the site does before its code runs.</summary>
        Public Function Begin() As HttpContext
            HttpContext.Current = New HttpContext(Me)
            Return HttpContext.Current
        End Function
    End Class

    ''' <summary>Sets (or with Nothing clears) the server licence in the site's application state.</summary>
    Public Shared Sub SetLicense(ByVal license As XLicense.Lic)
        Dim context As HttpContext = New Request("services.aspx", "").Begin()
        context.Application("AppVarName_License") = license
    End Sub

    ''' <summary>Runs services.aspx with the query and body against the database, and gives its answer.</summary>
    Public Shared Function Services(ByVal query As String, ByVal body As Byte(), ByVal database As String) As Request
        Dim saved As String = HelpersObnorelPublic.SQL2.ConnectionString
        Dim wr As New Request("services.aspx", query, body)
        Try
            HelpersObnorelPublic.SQL2.ConnectionString = database
            Dim context As HttpContext = wr.Begin()
            Call New HelpersAutoprov.Services().ProcessRequest(context)
            context.Response.Flush()
        Finally
            HelpersObnorelPublic.SQL2.ConnectionString = saved
        End Try
        Return wr
    End Function

    ''' <summary>
    ''' Serves services.aspx on a loopback port from the given database for the rest of the run;
    ''' BaseURL ends with a slash, as dbSync joins it.
    ''' </summary>
    Public Class Listener
        Private ReadOnly http As New HttpListener()
        Public ReadOnly BaseURL As String

        Public Sub New(ByVal database As String)
            Dim port As Integer = New Random().Next(20000, 40000)
            BaseURL = String.Format("http://127.0.0.1:{0}/", port)
            http.Prefixes.Add(BaseURL)
            http.Start()
            Dim worker As New Thread(Sub()
                                         While http.IsListening
                                             Try
                                                 Dim ctx As HttpListenerContext = http.GetContext()
                                                 Dim body As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(ctx.Request.InputStream, CInt(ctx.Request.ContentLength64))
                                                 Dim answer As Request = Services(ctx.Request.Url.Query.TrimStart("?"c), body, database)
                                                 ctx.Response.StatusCode = answer.Status
                                                 ctx.Response.ContentLength64 = answer.Output.Length
                                                 ctx.Response.OutputStream.Write(answer.Output.ToArray(), 0, CInt(answer.Output.Length))
                                                 ctx.Response.Close()
                                             Catch
                                             End Try
                                         End While
                                     End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub
    End Class

    ''' <summary>Empties every table of both test databases.</summary>
    Public Shared Sub Reset()
        Dim tables = [Enum].GetNames(GetType(HelpersAutoprov.AutoprovConsts.dbTables)).Concat({"ninja_schemes", "ak_credentials"})
        For Each database In {Primary, Fallback}
            OnDatabase(database, Sub()
                                     For Each table In tables
                                         HelpersObnorelPublic.SQL2.ExecuteCommand(New Text.StringBuilder("DELETE FROM " & table))
                                     Next
                                 End Sub)
        Next
    End Sub

    ''' <summary>Runs the action with SQL2 pointed at the database.</summary>
    Public Shared Sub OnDatabase(ByVal database As String, ByVal action As Action)
        Dim saved As String = HelpersObnorelPublic.SQL2.ConnectionString
        HelpersObnorelPublic.SQL2.ConnectionString = database
        Try
            action()
        Finally
            HelpersObnorelPublic.SQL2.ConnectionString = saved
        End Try
    End Sub

    ''' <summary>Inserts a row given as name, value pairs; the first pair is its key.</summary>
    Public Shared Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Dim fields As New ArrayList
        For i As Integer = 0 To values.Length - 1 Step 2
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue(values(i), values(i + 1)))
        Next
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow(table, fields, values(0), values(1), True))
    End Sub

    Public Shared Function Count(ByVal table As String, ByVal where As String) As Integer
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(table, where)
    End Function
End Class
