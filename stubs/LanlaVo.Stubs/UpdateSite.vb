' Stand-in for the update server, used for running and testing the program's update check and install.
' Not the real service: it publishes one release, read from <data>/update.txt on every request
' (key=value lines, # starts a comment):
'   folder=/tmp/newbuild   build output to publish; zipped with its files at the zip root (LanlaVo.exe there)
'   version=1.0.1          optional; default: the assembly version of folder/LanlaVo.exe
'   minVersion=1.0.0       optional; notes=... optional (\n for a line break)
'   sha256=... / size=...  optional: publish a wrong hash or size to try the refusals
'   kbps=20000             optional: serve the zip at about this many KB per second (to watch the progress)
' Without update.txt or folder it publishes version 0.0.0 (nothing newer).
' GET /<anything>.json → manifest; GET /LanlaVo-<version>.zip → the zip; GET /download → a short page.
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text.Json

Public NotInheritable Class UpdateSite
    Implements IStubSite

    Private ReadOnly _dataDir As String
    Private ReadOnly _zipPath As String
    Private _stamp As String = ""
    Private _sha As String = ""
    Private _size As Long

    Public Sub New(dataDir As String)
        _dataDir = dataDir
        _zipPath = Path.Combine(dataDir, "update-served.zip")
    End Sub

    Public Sub Handle(ctx As HttpListenerContext) Implements IStubSite.Handle
        Dim cfg = ReadConfig()
        Dim folder = Value(cfg, "folder", "")
        Dim hasBuild = folder <> "" AndAlso File.Exists(Path.Combine(folder, "LanlaVo.exe"))
        Dim version = Value(cfg, "version", "")
        If version = "" Then
            version = If(hasBuild, AssemblyName.GetAssemblyName(Path.Combine(folder, "LanlaVo.exe")).Version.ToString(), "0.0.0")
        End If
        Dim zipName = $"LanlaVo-{version}.zip"
        Dim reqPath = ctx.Request.Url.AbsolutePath
        Dim baseUrl = ctx.Request.Url.GetLeftPart(UriPartial.Authority)

        If reqPath.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
            If hasBuild Then EnsureZip(folder, version)
            Dim manifest As New Dictionary(Of String, Object) From {
                {"version", version},
                {"minVersion", Value(cfg, "minversion", "")},
                {"updateZipUrl", If(hasBuild, $"{baseUrl}/{zipName}", "")},
                {"updateZipSha256", If(hasBuild, Value(cfg, "sha256", _sha), "")},
                {"updateZipSize", If(hasBuild, Long.Parse(Value(cfg, "size", _size.ToString())), 0L)},
                {"downloadUrl", $"{baseUrl}/download"},
                {"notes", Value(cfg, "notes", "").Replace("\n", vbLf)}}
            StubServer.Send(ctx, 200, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(JsonSerializer.Serialize(manifest)))
        ElseIf hasBuild AndAlso reqPath = "/" & zipName Then
            EnsureZip(folder, version)
            ctx.Response.ContentType = "application/zip"
            ctx.Response.ContentLength64 = New FileInfo(_zipPath).Length
            Dim kbps = Integer.Parse(Value(cfg, "kbps", "0"))
            Dim buf(65535) As Byte
            Using fs = File.OpenRead(_zipPath)
                Do
                    Dim n = fs.Read(buf, 0, buf.Length)
                    If n = 0 Then Exit Do
                    ctx.Response.OutputStream.Write(buf, 0, n)
                    If kbps > 0 Then Threading.Thread.Sleep(n \ kbps)
                Loop
            End Using
        ElseIf reqPath = "/download" Then
            Dim html = $"<html><body><h1>Download</h1><p>Version {version}: <a href=""/{zipName}"">{zipName}</a></p></body></html>"
            StubServer.Send(ctx, 200, "text/html; charset=utf-8", Encoding.UTF8.GetBytes(html))
        Else
            StubServer.Send(ctx, 404, "text/plain", Encoding.UTF8.GetBytes("not found"))
        End If
    End Sub

    Private Shared Function Value(cfg As Dictionary(Of String, String), key As String, fallback As String) As String
        Dim v As String = Nothing
        Return If(cfg.TryGetValue(key, v) AndAlso v <> "", v, fallback)
    End Function

    Private Function ReadConfig() As Dictionary(Of String, String)
        Dim cfg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim file = Path.Combine(_dataDir, "update.txt")
        If Not IO.File.Exists(file) Then Return cfg
        For Each line In IO.File.ReadAllLines(file)
            Dim t = line.Trim()
            Dim eq = t.IndexOf("="c)
            If t.StartsWith("#") OrElse eq <= 0 Then Continue For
            cfg(t.Substring(0, eq).Trim()) = t.Substring(eq + 1).Trim()
        Next
        Return cfg
    End Function

    ''' <summary>Zips the folder again only when its files or the version changed; keeps hash and size of the zip served.</summary>
    Private Sub EnsureZip(folder As String, version As String)
        Dim files = New DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories)
        Dim stamp = $"{Path.GetFullPath(folder)}|{version}|{files.Length}|{files.Sum(Function(f) f.Length)}|{files.Max(Function(f) f.LastWriteTimeUtc.Ticks)}"
        If stamp = _stamp AndAlso File.Exists(_zipPath) Then Return
        Dim tmp = _zipPath & ".tmp"
        If File.Exists(tmp) Then File.Delete(tmp)
        ZipFile.CreateFromDirectory(folder, tmp, CompressionLevel.Fastest, False)
        If File.Exists(_zipPath) Then File.Delete(_zipPath)
        File.Move(tmp, _zipPath)
        Using sha = SHA256.Create(), fs = File.OpenRead(_zipPath)
            _sha = String.Concat(sha.ComputeHash(fs).Select(Function(b) b.ToString("x2")))
        End Using
        _size = New FileInfo(_zipPath).Length
        _stamp = stamp
    End Sub
End Class
