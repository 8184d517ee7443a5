Imports LanlaVo.Stubs

''' <summary>
''' The one place that sets what the program reads once per process: its settings profile and the
''' outside servers. The stand-ins are started once per test run, in this process, and the program
''' is pointed at them through its LANLAVO_* variables (LANLAVO_JRA_BASE and LANLAVO_IPAT_BASE go
''' into Shared ReadOnly fields on first use). Test classes that open the program's windows or
''' touch such a class call EnsureStarted first.
''' </summary>
Public Module TestHosts
    Private ReadOnly Gate As New Object
    Private ReadOnly Started As New Dictionary(Of String, String)
    Private _started As Boolean

    ''' <summary>The profile name; the settings folder is LanlaVo-&lt;Profile&gt; under the local application data.</summary>
    Public ReadOnly Property Profile As String = $"test-{Process.GetCurrentProcess().Id}"
    ''' <summary>Folder the stand-ins keep their data in (logs, board posts…).</summary>
    Public ReadOnly Property StubDataDirectory As String = Path.Combine(Path.GetTempPath(), $"lanlavo-{Profile}")

    Private ReadOnly Variables As New Dictionary(Of String, String) From {
        {"jra", "LANLAVO_JRA_BASE"}, {"ipat", "LANLAVO_IPAT_BASE"}, {"board", "LANLAVO_BOARD_URL"}}

    ''' <summary>Base URL of a started stand-in ("http://127.0.0.1:port/"), or Nothing.</summary>
    Public Function Url(name As String) As String
        EnsureStarted()
        Dim u As String = Nothing
        Started.TryGetValue(name, u)
        Return u
    End Function

    Public Sub EnsureStarted()
        SyncLock Gate
            If _started Then Return
            _started = True
            Environment.SetEnvironmentVariable("LANLAVO_PROFILE", Profile)
            ' What Program.Main does with LANLAVO_PROFILE before the licence check.
            AppPaths.UseFolderName($"{AppPaths.AppFolderName}-{Profile}")
            ' The program finds Playwright's driver (.playwright) beside its exe; under the runner
            ' (-noappdomain) the base directory is the runner's, so it is pointed at this folder,
            ' where the build copies the driver as it does beside LanlaVo.exe.
            GetType(MainForm).Assembly.GetType("LanlaVo.App.PlaywrightBootstrap").
                GetField("_baseDir", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
                SetValue(Nothing, Path.GetDirectoryName(GetType(TestHosts).Assembly.Location))
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("LANLAVO_BROWSER")) Then
                Environment.SetEnvironmentVariable("LANLAVO_BROWSER", "/usr/bin/chromium")
            End If
            For Each name In {"jra", "ipat", "board", "relay", "update"}
                Try
                    Started(name) = StubServer.Start(name, 0, StubDataDirectory)
                Catch ex As ArgumentException
                    Continue For ' not registered in this build
                End Try
            Next
            ' A closed 127.0.0.1 port for the hosts without a stand-in.
            For Each kv In Variables
                Dim u As String = Nothing
                If Not Started.TryGetValue(kv.Key, u) Then u = $"http://127.0.0.1:{StubServer.FreePort()}/"
                Environment.SetEnvironmentVariable(kv.Value, u)
            Next
            Dim folder = AppPaths.SettingsDirectory
            AddHandler AppDomain.CurrentDomain.ProcessExit,
                Sub()
                    Try
                        Directory.Delete(folder, True)
                        Directory.Delete(StubDataDirectory, True)
                    Catch
                    End Try
                End Sub
        End SyncLock
    End Sub
End Module
