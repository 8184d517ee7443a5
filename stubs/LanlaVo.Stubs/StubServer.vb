' Stand-in host for the outside servers (JRA site, IPAT, board, AI relay, update server).
' Not the real services: each site is a small working replacement on 127.0.0.1, see README.
' Usage: LanlaVo.Stubs.exe [--data DIR] [--settings FILE] name=port [name=port ...]   (name: jra, ipat, board, relay, update)
' Prints "ready <name> <url>" per site, then serves until the process is ended. With --settings, the
' relay's address is written into that settings.json as Strategy.RelayUrl (the program has no variable for it).
Imports System.Text.Json
Imports System.Threading

Public Interface IStubSite
    ''' <summary>Answers one request. The host closes the response afterwards.</summary>
    Sub Handle(ctx As HttpListenerContext)
End Interface

Public Module StubServer
    Public Function Main(args As String()) As Integer
        Dim dataDir = Path.Combine(Path.GetTempPath(), "lanlavo-stubs")
        Dim pairs As New List(Of String)
        Dim settingsFile As String = Nothing
        For i = 0 To args.Length - 1
            If args(i) = "--data" AndAlso i + 1 < args.Length Then
                dataDir = args(i + 1) : i += 1
            ElseIf args(i) = "--settings" AndAlso i + 1 < args.Length Then
                settingsFile = args(i + 1) : i += 1
            Else
                pairs.Add(args(i))
            End If
        Next
        If pairs.Count = 0 Then
            Console.Error.WriteLine("usage: LanlaVo.Stubs.exe [--data DIR] name=port ...")
            Return 2
        End If
        For Each p In pairs
            Dim parts = p.Split("="c)
            Dim url = Start(parts(0), Integer.Parse(parts(1)), dataDir)
            Console.WriteLine($"ready {parts(0)} {url}")
            If parts(0) = "relay" AndAlso settingsFile IsNot Nothing Then WriteRelayUrl(settingsFile, url)
        Next
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>Sets Strategy.RelayUrl in a settings.json, keeping everything else in it.</summary>
    Public Sub WriteRelayUrl(settingsFile As String, url As String)
        Dim root As Nodes.JsonObject = Nothing
        If File.Exists(settingsFile) Then root = TryCast(Nodes.JsonNode.Parse(File.ReadAllText(settingsFile).TrimStart(ChrW(&HFEFF))), Nodes.JsonObject)
        If root Is Nothing Then root = New Nodes.JsonObject()
        Dim strategy = TryCast(root("Strategy"), Nodes.JsonObject)
        If strategy Is Nothing Then
            strategy = New Nodes.JsonObject()
            root("Strategy") = strategy
        End If
        strategy("RelayUrl") = url
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(settingsFile)))
        File.WriteAllText(settingsFile, root.ToJsonString(New Json.JsonSerializerOptions With {.WriteIndented = True, .Encoder = Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}))
    End Sub

    ''' <summary>Creates the named site and serves it on 127.0.0.1:port (0 = a free port). Returns its base URL.</summary>
    Public Function Start(name As String, port As Integer, dataDir As String) As String
        Directory.CreateDirectory(dataDir)
        Dim site = CreateSite(name.ToLowerInvariant(), dataDir)
        Return Serve(site, port)
    End Function

    Public Function CreateSite(name As String, dataDir As String) As IStubSite
        Select Case name
            ' Each stand-in adds its line here.
            Case "jra" : Return New JraSite(dataDir)
            Case "board" : Return New BoardSite(dataDir)
            Case "update" : Return New UpdateSite(dataDir)
            Case "ipat" : Return New IpatSite(dataDir)
            Case "relay" : Return New RelaySite(dataDir)
            Case Else
                Throw New ArgumentException("unknown stand-in: " & name)
        End Select
    End Function

    Public Function Serve(site As IStubSite, port As Integer) As String
        If port = 0 Then port = FreePort()
        Dim url = $"http://127.0.0.1:{port}/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim t As New Thread(
            Sub()
                While listener.IsListening
                    Dim ctx As HttpListenerContext
                    Try
                        ctx = listener.GetContext()
                    Catch
                        Exit While
                    End Try
                    ThreadPool.QueueUserWorkItem(Sub(state) Answer(site, ctx))
                End While
            End Sub) With {.IsBackground = True}
        t.Start()
        Return url
    End Function

    Private Sub Answer(site As IStubSite, ctx As HttpListenerContext)
        Try
            SyncLock site
                site.Handle(ctx)
            End SyncLock
        Catch ex As Exception
            Try
                ctx.Response.StatusCode = 500
                Dim b = Encoding.UTF8.GetBytes(ex.ToString())
                ctx.Response.OutputStream.Write(b, 0, b.Length)
            Catch
            End Try
        Finally
            Try : ctx.Response.Close() : Catch : End Try
        End Try
    End Sub

    Public Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>Reads a urlencoded or JSON request body as text.</summary>
    Public Function ReadBody(ctx As HttpListenerContext) As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>The request body as a JSON object; Nothing when it is not one.</summary>
    Public Function ReadJsonObject(ctx As HttpListenerContext) As Nodes.JsonObject
        Try
            Return TryCast(Nodes.JsonNode.Parse(ReadBody(ctx)), Nodes.JsonObject)
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    Public Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
    End Sub
End Module
