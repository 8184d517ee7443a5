Imports System.Diagnostics
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Threading
Imports LanlaVo.App
Imports LanlaVo.Core.Updates

''' <summary>
''' Each test gets a temporary root holding a fake installed program (an old LanlaVo.exe and a
''' user.json) and a download folder; Dispose clears the manifest variable and deletes the root.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the GUID gives each test its own folders.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "lanlavo-update-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _appDir As String
    Private ReadOnly _downloadDir As String

    Public Sub New()
        _appDir = Directory.CreateDirectory(Path.Combine(_root, "app")).FullName
        ' This is only a path, and the constructor does not create the folder.
        _downloadDir = Path.Combine(_root, "downloads")
        File.WriteAllText(Path.Combine(_appDir, "LanlaVo.exe"), "old main")
        ' user.json is not part of the build, so it checks that files outside the update survive.
        File.WriteAllText(Path.Combine(_appDir, "user.json"), "kept")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Environment variables are process-wide, so the manifest address a test set is cleared
        ' before other tests run.
        Environment.SetEnvironmentVariable(UpdateChecker.ManifestUrlVariable, Nothing)
        ' Errors while deleting are ignored, so cleanup never fails a test.
        Try : Directory.Delete(_root, True) : Catch : End Try
    End Sub

    ''' <summary>Starts the update stand-in publishing a build folder with a newer LanlaVo.exe; returns the manifest URL.</summary>
    Private Function StartStandIn(ParamArray extraLines As String()) As String
        ' The build folder is what the newer version ships: a changed main program and a file in a
        ' subfolder.
        Dim build = Directory.CreateDirectory(Path.Combine(_root, "build")).FullName
        File.WriteAllText(Path.Combine(build, "LanlaVo.exe"), "new main")
        Directory.CreateDirectory(Path.Combine(build, "sub"))
        File.WriteAllText(Path.Combine(build, "sub", "extra.txt"), "new extra")
        Dim data = Path.Combine(_root, "stub")
        Directory.CreateDirectory(data)
        ' Extra lines are appended after folder, version and notes; the tests use them to make the
        ' manifest announce a hash or size the zip does not have.
        File.WriteAllLines(Path.Combine(data, "update.txt"), {"folder=" & build, "version=9.9.9", "notes=fixes"}.Concat(extraLines))
        ' The returned base address ends in "/", so appending "manifest.json" gives the manifest's
        ' URL.
        Return LanlaVo.Stubs.StubServer.Start("update", 0, data) & "manifest.json"
    End Function

    Private Function AppFiles() As String()
        ' Paths are cut to be relative to the app folder and paired with their contents, then
        ' sorted, so two snapshots compare regardless of the order of enumeration.
        Return Directory.GetFiles(_appDir, "*", SearchOption.AllDirectories).
            Select(Function(f) f.Substring(_appDir.Length) & "=" & File.ReadAllText(f)).OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>
    ''' Report can be called from the download's continuations, so adding to the list is locked.
    ''' </summary>
    Private NotInheritable Class Recorder
        Implements IProgress(Of UpdateProgress)
        Public ReadOnly Seen As New List(Of UpdateProgress)
        Public Sub Report(value As UpdateProgress) Implements IProgress(Of UpdateProgress).Report
            SyncLock Seen
                Seen.Add(value)
            End SyncLock
        End Sub
    End Class

    <Fact>
    Public Async Function NewerVersionIsFoundDownloadedCheckedAndSwappedIn() As Task
        ' AppUpdate.CheckAsync finds the manifest through this variable.
        Environment.SetEnvironmentVariable(UpdateChecker.ManifestUrlVariable, StartStandIn())

        Dim result = Await AppUpdate.CheckAsync(CancellationToken.None)
        Assert.True(result.IsNewer)
        Assert.True(result.CanAutoUpdate)
        Assert.Equal("9.9.9", AppVersion.ToDisplay(result.LatestVersion))
        Assert.Equal("fixes", result.Manifest.Notes)

        Dim progress As New Recorder()
        Using http As New HttpClient()
            Dim failure = Await UpdateInstaller.DownloadAndApplyAsync(http, result.Manifest, _appDir, _downloadDir, progress, CancellationToken.None)
            Assert.Null(failure)
        End Using

        Assert.Equal("new main", File.ReadAllText(Path.Combine(_appDir, "LanlaVo.exe")))
        Assert.Equal("new extra", File.ReadAllText(Path.Combine(_appDir, "sub", "extra.txt")))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(_appDir, "user.json")))
        ' The swap keeps the previous main program beside the new one under the .upd_old suffix.
        Assert.Equal("old main", File.ReadAllText(Path.Combine(_appDir, "LanlaVo.exe.upd_old")))
        ' The downloaded zip does not remain after applying.
        Assert.Empty(Directory.GetFiles(_downloadDir))
        ' The bar ends at the size the manifest announced, then the zip is checked and applied.
        Dim last = progress.Seen.Last(Function(p) p.Stage = UpdateStage.Downloading)
        Assert.Equal(result.Manifest.UpdateZipSize, last.DoneBytes)
        Assert.Equal(result.Manifest.UpdateZipSize, last.TotalBytes)
        ' The last two reports are Verifying and then Applying, in that order.
        Assert.Equal(New UpdateStage() {UpdateStage.Verifying, UpdateStage.Applying}, progress.Seen.Skip(progress.Seen.Count - 2).Select(Function(p) p.Stage).ToArray())

        ' The restarted program clears what the swap left behind.
        UpdateInstaller.CleanupLeftovers(_appDir, _downloadDir)
        Assert.False(File.Exists(Path.Combine(_appDir, "LanlaVo.exe.upd_old")))
    End Function

    ''' <summary>
    ''' The appended line makes the manifest disagree with the zip on hash or size; the failure must
    ''' name that check, and neither folder may change.
    ''' </summary>
    <Theory>
    <InlineData("sha256=" & "0000000000000000000000000000000000000000000000000000000000000000", "SHA-256")>
    <InlineData("size=12", "大きさ")>
    Public Async Function ZipNotMatchingTheManifestIsRefusedAndNothingChanges(line As String, expected As String) As Task
        Environment.SetEnvironmentVariable(UpdateChecker.ManifestUrlVariable, StartStandIn(line))
        Dim before = AppFiles()
        Using http As New HttpClient()
            ' The current version is given as 1.0, so 9.9.9 counts as newer whatever the test
            ' assembly's own version is.
            Dim result = Await UpdateChecker.CheckAsync(http, New Version(1, 0), CancellationToken.None)
            Assert.True(result.CanAutoUpdate)
            ' No progress sink is passed, so the installer must work without one.
            Dim failure = Await UpdateInstaller.DownloadAndApplyAsync(http, result.Manifest, _appDir, _downloadDir, Nothing, CancellationToken.None)
            Assert.Contains(expected, failure)
        End Using
        Assert.Equal(before, AppFiles())
        Assert.Empty(Directory.GetFiles(_downloadDir))
    End Function

    <Fact>
    Public Sub ManifestChecksDecideBetweenAutomaticAndManualUpdate()
        ' SHA-256 in hex is 64 characters; Substring(1) later gives 63, which must be refused.
        Dim hex = New String("a"c, 64)
        ' In the interpolated string, "{{" gives a literal brace and doubled quotes give one
        ' quote, which builds the JSON text.
        Dim manifest = Function(min As String, url As String, sha As String) UpdateManifest.Parse(
            $"{{""version"":""2.0"",""minVersion"":""{min}"",""updateZipUrl"":""{url}"",""updateZipSha256"":""{sha}"",""updateZipSize"":10}}")

        ' An empty minVersion sets no minimum.
        Assert.True(New UpdateCheckResult(manifest("", "https://h/u.zip", hex), New Version(1, 0)).CanAutoUpdate)
        ' Below minVersion the update is offered only as a manual download.
        Dim old = New UpdateCheckResult(manifest("1.5", "https://h/u.zip", hex), New Version(1, 0))
        Assert.True(old.IsNewer)
        Assert.False(old.CanAutoUpdate)
        ' A current version equal to minVersion, here 1.5, may update automatically.
        Assert.True(New UpdateCheckResult(manifest("1.5", "https://h/u.zip", hex), New Version(1, 5)).CanAutoUpdate)
        ' A malformed hash or a non-web zip address is never installed automatically.
        Assert.False(New UpdateCheckResult(manifest("", "https://h/u.zip", hex.Substring(1)), New Version(1, 0)).CanAutoUpdate)
        ' Only a web scheme qualifies; a file: address gives manual update only.
        Assert.False(New UpdateCheckResult(manifest("", "file:///tmp/u.zip", hex), New Version(1, 0)).CanAutoUpdate)
        ' The same version is not newer.
        Assert.False(New UpdateCheckResult(manifest("", "https://h/u.zip", hex), New Version(2, 0, 0, 0)).IsNewer)
    End Sub

    Private Function MakeZip(ParamArray entries As String()) As String
        Dim zipPath = Path.Combine(_root, Guid.NewGuid().ToString("N") & ".zip")
        ' The archive is disposed before the file stream, so the zip is complete before the file
        ' closes.
        Using fs = File.Create(zipPath), za As New ZipArchive(fs, ZipArchiveMode.Create)
            For Each name In entries
                Using w As New StreamWriter(za.CreateEntry(name).Open())
                    ' Each entry holds "new " plus its name, which tells it apart from the app's
                    ' existing contents.
                    w.Write("new " & name)
                End Using
            Next
        End Using
        Return zipPath
    End Function

    <Fact>
    Public Sub ApplyZipPutsEverythingBackWhenAFileCannotBePlaced()
        ' "blocker" is a folder in the app, so the zip's file of that name cannot be moved there.
        Directory.CreateDirectory(Path.Combine(_appDir, "blocker"))
        ' a.txt already exists with old contents, so a rollback must restore an overwritten file
        ' as well as remove the new b.txt.
        File.WriteAllText(Path.Combine(_appDir, "a.txt"), "old a")
        Dim before = AppFiles()

        ' "blocker" is the last entry, after files that can be placed, so the rollback has earlier
        ' changes to undo.
        Dim message = UpdateInstaller.ApplyZip(MakeZip("LanlaVo.exe", "a.txt", "b.txt", "blocker"), _appDir)

        Assert.Contains("元に戻しました", message)
        ' The snapshot matches exactly: the old main program and a.txt are back, and b.txt is
        ' gone.
        Assert.Equal(before, AppFiles())
        Assert.True(Directory.Exists(Path.Combine(_appDir, "blocker")))
    End Sub

    <Fact>
    Public Sub ApplyZipRefusesAZipWithoutTheMainAssemblyAtItsRoot()
        Dim before = AppFiles()
        ' A DLL at the root and the main program only in a subfolder are refused before any app
        ' file changes.
        Dim message = UpdateInstaller.ApplyZip(MakeZip("LanlaVo.dll", "sub/LanlaVo.exe"), _appDir)
        Assert.Contains("LanlaVo.exe", message)
        Assert.Equal(before, AppFiles())
    End Sub

    <Fact>
    Public Sub RestartWaitsForTheOldProcessThatItDidNotStart()
        ' The test needs /bin/sh, so it runs only where "/" separates paths.
        If Path.DirectorySeparatorChar <> "/"c Then Return
        ' The shell leaves a sleeping process behind that is not this process's child, like the old
        ' program for the restarted one.
        Dim psi As New ProcessStartInfo("/bin/sh", "-c ""sleep 2 >/dev/null 2>&1 & echo $!""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim pid As String
        Using sh = Process.Start(psi)
            ' "echo $!" prints the process id of the background sleep; the shell exits at once and
            ' leaves the sleep running without being this process's child.
            pid = sh.StandardOutput.ReadLine().Trim()
            sh.WaitForExit()
        End Using
        Dim sw = Stopwatch.StartNew()
        ' The argument is formed as the restarted program receives it, and the call must block
        ' until the sleep ends.
        UpdateInstaller.WaitForPreviousInstance({UpdateInstaller.RestartArgPrefix & pid})
        ' Part of the two-second sleep has already passed, so at least one second is required; the
        ' upper bound fails a wait that hangs.
        Assert.InRange(sw.ElapsedMilliseconds, 1000L, 25000L)
    End Sub
End Class
