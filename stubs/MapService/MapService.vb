' Stand-in for the cloud map service that PadGISMapUpdate signs in to and downloads from.
' It is not the real service: it answers from its data folder on http://127.0.0.1:<port>/ only.
'   mono MapService.exe <port> <data folder>
' The data folder holds accounts.txt (account TAB password TAB end date yyyy-MM-dd TAB City-Town,City-Town)
' and the map zips at <remoteFolder>/<version>/<City-Town>.zip (remoteFolder: Airphoto or landmaps).
Module MapService
    Private DataFolder As String
    Private BaseUrl As String

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: MapService.exe <port> <data folder>")
            Environment.Exit(2)
        End If
        BaseUrl = "http://127.0.0.1:" & Integer.Parse(args(0)) & "/"
        DataFolder = Path.GetFullPath(args(1))

        Dim listener As New HttpListener()
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        Console.WriteLine("MapService listening on " & BaseUrl & " with data folder " & DataFolder)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(context))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Try
            Dim request As HttpListenerRequest = context.Request
            Dim urlPath As String = Uri.UnescapeDataString(request.Url.AbsolutePath)
            If request.HttpMethod = "POST" AndAlso urlPath.Equals("/AuthApi.ashx", StringComparison.OrdinalIgnoreCase) Then
                Dim body As String
                Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                WriteJson(context.Response, SignIn(body))
            ElseIf request.HttpMethod = "GET" OrElse request.HttpMethod = "HEAD" Then
                SendMapFile(context.Response, urlPath, request.HttpMethod = "HEAD")
            Else
                context.Response.StatusCode = 405
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Try
                context.Response.StatusCode = 500
            Catch answerBegun As InvalidOperationException
            End Try
        Finally
            Try
                context.Response.Close()
            Catch clientHungUp As Exception
            End Try
        End Try
    End Sub

    Private Function SignIn(body As String) As Dictionary(Of String, Object)
        Dim serializer As New JavaScriptSerializer()
        Dim posted As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(body)
        Dim account As String = If(posted IsNot Nothing AndAlso posted.ContainsKey("account"), Convert.ToString(posted("account")), "")
        Dim password As String = If(posted IsNot Nothing AndAlso posted.ContainsKey("password"), Convert.ToString(posted("password")), "")
        Dim result As New Dictionary(Of String, Object)

        Dim accountsPath As String = Path.Combine(DataFolder, "accounts.txt")
        Dim fields As String() = Nothing
        If File.Exists(accountsPath) Then
            For Each line As String In File.ReadAllLines(accountsPath, Encoding.UTF8)
                Dim parts As String() = line.Split(ControlChars.Tab)
                If parts.Length >= 4 AndAlso parts(0) = account Then fields = parts
            Next
        End If

        If fields Is Nothing OrElse fields(1) <> password Then
            result("success") = False
            result("message") = "帳號或密碼錯誤"
            Return result
        End If

        Dim endDate As DateTime = DateTime.ParseExact(fields(2).Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        If endDate < DateTime.Today Then
            result("success") = False
            result("message") = "圖資更新服務已於 " & endDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & " 到期"
            Return result
        End If

        result("success") = True
        result("version") = NewestVersion()
        result("dataURL") = BaseUrl
        result("access") = fields(3).Split(","c).Select(Function(name) name.Trim()).Where(Function(name) name <> "").ToList()
        Return result
    End Function

    ' The newest <remoteFolder>/<version> folder name in the data folder.
    Private Function NewestVersion() As String
        Dim newest As String = ""
        For Each folder As String In Directory.GetDirectories(DataFolder)
            For Each versionFolder As String In Directory.GetDirectories(folder)
                Dim name As String = Path.GetFileName(versionFolder)
                If String.CompareOrdinal(name, newest) > 0 Then newest = name
            Next
        Next
        Return newest
    End Function

    Private Sub SendMapFile(response As HttpListenerResponse, urlPath As String, headOnly As Boolean)
        Dim filePath As String = Path.GetFullPath(Path.Combine(DataFolder, urlPath.TrimStart("/"c)))
        If Not filePath.StartsWith(DataFolder & Path.DirectorySeparatorChar) OrElse Not File.Exists(filePath) _
           OrElse Path.GetFileName(filePath) = "accounts.txt" Then
            response.StatusCode = 404
            Return
        End If

        Dim info As New FileInfo(filePath)
        response.ContentType = "application/zip"
        response.ContentLength64 = info.Length
        response.Headers(HttpResponseHeader.LastModified) = info.LastWriteTimeUtc.ToString("r", CultureInfo.InvariantCulture)
        If headOnly Then Return
        Using input As FileStream = info.OpenRead()
            input.CopyTo(response.OutputStream)
        End Using
    End Sub

    Private Sub WriteJson(response As HttpListenerResponse, value As Object)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(value))
        response.ContentType = "application/json; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
