' Stand-in for the submission web site: HTTPS on localhost (Mono's HttpListener, with the certificate that
' stubs/setup.sh makes). GET /api/config/anon answers config.json; GET /api/facilities answers the Basic-
' authenticated user's facilities from users.json (401 otherwise); POST /api/edp starts an upload and
' answers its Location, PATCH to it adds chunks placed by Content-Range, and the finished zip is saved in
' the site's folder under its EDDFileName.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class SiteServer
    Private ReadOnly listener As New HttpListener
    Private ReadOnly uploads As New Dictionary(Of String, Upload)
    Public ReadOnly Property Folder As String
    Public ReadOnly Property Address As String

    Private Class Upload
        Public FileName As String
        Public Data() As Byte
        Public Received As Integer
    End Class

    Public Sub New(port As Integer, folder As String)
        Me.Folder = folder
        Address = String.Format("https://localhost:{0}", port)
        listener.Prefixes.Add(Address & "/")
    End Sub

    Public Sub Start()
        Directory.CreateDirectory(Folder)
        listener.Start()
        listener.BeginGetContext(AddressOf Received, Nothing)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Received(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = listener.EndGetContext(result)
            listener.BeginGetContext(AddressOf Received, Nothing)
        Catch ex As ObjectDisposedException
            Return
        End Try
        Try
            Dim path As String = context.Request.Url.AbsolutePath.ToLowerInvariant
            If path = "/api/config/anon" Then
                Answer(context, 200, File.ReadAllText(Here("config.json")))
            ElseIf User(context) Is Nothing Then
                Answer(context, 401, "")
            ElseIf path = "/api/facilities" Then
                Answer(context, 200, User(context)("facilities").ToString)
            ElseIf path.StartsWith("/api/edp") Then
                Receive(context, path)
            Else
                Answer(context, 404, "")
            End If
        Catch ex As Exception
            Answer(context, 500, ex.Message)
        End Try
    End Sub

    Private Shared Function Here(file As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
    End Function

    ''' <summary>The users.json entry that the request's Basic authentication names, or Nothing.</summary>
    Private Function User(context As HttpListenerContext) As JObject
        Dim header As String = context.Request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ") Then Return Nothing
        Dim pair() As String = Encoding.Default.GetString(Convert.FromBase64String(header.Substring(6))).Split({":"c}, 2)
        Return JArray.Parse(File.ReadAllText(Here("users.json"))).OfType(Of JObject).FirstOrDefault(Function(u) u("user").ToString = pair(0) AndAlso pair.Length = 2 AndAlso u("password").ToString = pair(1))
    End Function

    Private Sub Receive(context As HttpListenerContext, path As String)
        Dim body As JObject
        Using reader As New StreamReader(context.Request.InputStream)
            body = JObject.Parse(reader.ReadToEnd)
        End Using
        Dim range() As String = context.Request.Headers("Content-Range").Replace("bytes ", "").Split("-"c, "/"c)
        Dim upload As Upload
        SyncLock uploads
            If context.Request.HttpMethod = "POST" Then
                upload = New Upload With {.FileName = IO.Path.GetFileName(body("EDDFileName").ToString), .Data = New Byte(CInt(range(2)) - 1) {}}
                uploads(Guid.NewGuid.ToString("N")) = upload
            ElseIf context.Request.HttpMethod = "PATCH" AndAlso uploads.ContainsKey(path.Substring(path.LastIndexOf("/"c) + 1)) Then
                upload = uploads(path.Substring(path.LastIndexOf("/"c) + 1))
            Else
                Answer(context, 404, "")
                Return
            End If
        End SyncLock
        Dim chunk() As Byte = Convert.FromBase64String(body("ContentStream").ToString)
        Array.Copy(chunk, 0, upload.Data, CInt(range(0)), chunk.Length)
        upload.Received += chunk.Length
        If upload.Received >= upload.Data.Length Then File.WriteAllBytes(IO.Path.Combine(Folder, upload.FileName), upload.Data)
        context.Response.Headers("Location") = String.Format("{0}/api/edp/{1}", Address, uploads.First(Function(u) u.Value Is upload).Key)
        Answer(context, If(context.Request.HttpMethod = "POST", 201, 202), "")
    End Sub

    Private Shared Sub Answer(context As HttpListenerContext, status As Integer, text As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        context.Response.KeepAlive = False
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Class

Module Program
    ''' <summary>Site.exe [PORT [FOLDER]]: serves until Enter is pressed or the process ends.</summary>
    Sub Main(args() As String)
        Dim server As New SiteServer(If(args.Length > 0, CInt(args(0)), 8443), If(args.Length > 1, args(1), Path.Combine(Environment.CurrentDirectory, "received")))
        server.Start()
        Console.WriteLine("Submission site stand-in at {0}, saving to {1}", server.Address, server.Folder)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
