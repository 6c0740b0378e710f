' Stand-in for the official keirin site (keirin.jp): JSON API, racer photos, the licence server's refusal, and file hosting for updates.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Unicode
Imports System.Threading

''' <summary>
''' 使い方: KeirinSite.exe &lt;port&gt; [files-folder]。http://127.0.0.1:&lt;port&gt;/ で待ち受け、
''' /pc/json（公式サイトの JSON）、選手写真、ライセンスの問い合わせ（常に拒否）、それ以外はフォルダーのファイルを返す。
''' </summary>
Module Program

    Private Const PicturePath As String = "/pc/dfw/portal/picture/"
    Private Const LicensePath As String = "/keirin/api/license.php"
    Private ReadOnly JsonOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)}
    Private _files As String

    Sub Main(args As String())
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("使い方: KeirinSite.exe <port> [files-folder]")
            Environment.Exit(2)
        End If
        If args.Length > 1 Then _files = Path.GetFullPath(args(1))
        RaceDay.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.tsv"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"KeirinSite: http://127.0.0.1:{port}/ （ファイル: {If(_files, "なし")}）")
        Do
            Dim context = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(state) Answer(context))
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim status = 200
        Try
            Dim urlPath = request.Url.AbsolutePath
            If urlPath = "/pc/json" Then
                SendJson(context, SiteJson.Answer(request.QueryString))
            ElseIf urlPath = LicensePath Then
                ' Every licence request is refused, whatever its key.
                request.InputStream.CopyTo(Stream.Null)
                SendJson(context, New Dictionary(Of String, Object) From {
                    {"allowed", False}, {"message", "このライセンスキーは登録されていません。"}, {"trial", False}, {"expires", Nothing}})
            ElseIf urlPath.StartsWith(PicturePath) AndAlso urlPath.EndsWith("_00.jpg") Then
                Dim code = Uri.UnescapeDataString(urlPath.Substring(urlPath.LastIndexOf("/"c) + 1)).Replace("_00.jpg", "")
                status = If(RaceDay.FindRacer(code) Is Nothing, 404, 200)
                Send(context, status, "image/jpeg", If(status = 200, RacerPhoto.Jpeg(code), {}))
            Else
                Dim file = If(_files Is Nothing, Nothing, Path.GetFullPath(Path.Combine(_files, Uri.UnescapeDataString(urlPath).TrimStart("/"c))))
                status = If(file IsNot Nothing AndAlso file.StartsWith(_files) AndAlso IO.File.Exists(file), 200, 404)
                Send(context, status, If(file IsNot Nothing AndAlso file.EndsWith(".json"), "application/json", "application/octet-stream"),
                     If(status = 200, IO.File.ReadAllBytes(file), {}))
            End If
        Catch ex As Exception
            status = 500
            Console.Error.WriteLine(ex)
            Try
                Send(context, status, "text/plain", Encoding.UTF8.GetBytes(ex.Message))
            Catch
            End Try
        End Try
        Console.WriteLine($"{Date.Now:HH:mm:ss} {request.HttpMethod} {request.RawUrl} {status}")
    End Sub

    Private Sub SendJson(context As HttpListenerContext, answer As Dictionary(Of String, Object))
        Send(context, 200, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(JsonSerializer.Serialize(answer, JsonOptions)))
    End Sub

    Private Sub Send(context As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        Dim response = context.Response
        response.StatusCode = status
        response.ContentType = contentType
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
        response.Close()
    End Sub

End Module
