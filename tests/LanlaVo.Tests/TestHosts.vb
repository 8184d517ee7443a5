Imports LanlaVo.Core.Settings
Imports LanlaVo.Stubs

''' <summary>
''' Starts the stand-ins once per test run, in this process, and points the program at them
''' through its LANLAVO_* variables. The program reads some of them once per process, so every
''' test that touches the program's classes calls EnsureStarted first.
''' </summary>
Friend Module TestHosts
    Private ReadOnly Gate As New Object()
    Private ReadOnly Started As New Dictionary(Of String, String)
    Private _done As Boolean

    ''' <summary>Folder the stand-ins keep their data in (logs, board posts…).</summary>
    Friend ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), $"lanlavo-tests-{Process.GetCurrentProcess().Id}")

    Private ReadOnly Variables As New Dictionary(Of String, String) From {
        {"jra", "LANLAVO_JRA_BASE"}, {"ipat", "LANLAVO_IPAT_BASE"}, {"board", "LANLAVO_BOARD_URL"}}

    ''' <summary>Base URL of a started stand-in ("http://127.0.0.1:port/"), or Nothing.</summary>
    Friend Function Url(name As String) As String
        EnsureStarted()
        Dim u As String = Nothing
        Started.TryGetValue(name, u)
        Return u
    End Function

    Friend Sub EnsureStarted()
        SyncLock Gate
            If _done Then Return
            _done = True
            AppPaths.UseFolderName($"{AppPaths.AppFolderName}-tests-{Process.GetCurrentProcess().Id}")
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("LANLAVO_BROWSER")) Then
                Environment.SetEnvironmentVariable("LANLAVO_BROWSER", "/usr/bin/chromium")
            End If
            For Each name In {"jra", "ipat", "board", "relay", "update"}
                Try
                    Started(name) = StubServer.Start(name, 0, DataDir)
                Catch ex As ArgumentException
                    Continue For ' not registered in this build
                End Try
                Dim variable As String = Nothing
                If Variables.TryGetValue(name, variable) Then Environment.SetEnvironmentVariable(variable, Started(name))
                ' The relay address is a setting, not a variable: it goes into this run's settings.json.
                If name = "relay" Then
                    Dim settings = SettingsStore.Load()
                    settings.Strategy.RelayUrl = Started(name)
                    SettingsStore.Save(settings)
                End If
            Next
            ' An address where nothing answers, for the hosts without a stand-in.
            For Each kv In Variables
                If Environment.GetEnvironmentVariable(kv.Value) Is Nothing Then
                    Environment.SetEnvironmentVariable(kv.Value, $"http://127.0.0.1:{StubServer.FreePort()}/")
                End If
            Next
        End SyncLock
    End Sub
End Module
