Imports LanlaVo.Stubs

''' <summary>
''' The one place that sets what the program reads once per process: its settings profile and the
''' outside servers (LANLAVO_JRA_BASE and LANLAVO_IPAT_BASE go into Shared ReadOnly fields on first
''' use). Test classes that open the program's windows or touch such a class call EnsureStarted first.
''' </summary>
Public Module TestHosts
    Private ReadOnly Gate As New Object
    Private _started As Boolean

    ''' <summary>The profile name; the settings folder is LanlaVo-&lt;Profile&gt; under the local application data.</summary>
    Public ReadOnly Property Profile As String = $"test-{Process.GetCurrentProcess().Id}"
    Public ReadOnly Property StubDataDirectory As String = Path.Combine(Path.GetTempPath(), $"lanlavo-{Profile}")
    Public Property JraBase As String
    Public Property IpatBase As String

    Public Sub EnsureStarted()
        SyncLock Gate
            If _started Then Return
            Environment.SetEnvironmentVariable("LANLAVO_PROFILE", Profile)
            ' What Program.Main does with LANLAVO_PROFILE before the licence check.
            AppPaths.UseFolderName($"{AppPaths.AppFolderName}-{Profile}")
            JraBase = StartOrClosed("jra")
            IpatBase = StartOrClosed("ipat")
            Environment.SetEnvironmentVariable("LANLAVO_JRA_BASE", JraBase)
            Environment.SetEnvironmentVariable("LANLAVO_IPAT_BASE", IpatBase)
            Dim folder = AppPaths.SettingsDirectory
            AddHandler AppDomain.CurrentDomain.ProcessExit,
                Sub()
                    Try
                        Directory.Delete(folder, True)
                        Directory.Delete(StubDataDirectory, True)
                    Catch
                    End Try
                End Sub
            _started = True
        End SyncLock
    End Sub

    ''' <summary>Starts the named stand-in, or gives a closed 127.0.0.1 port while none is registered.</summary>
    Private Function StartOrClosed(name As String) As String
        Try
            Return StubServer.Start(name, 0, StubDataDirectory)
        Catch ex As ArgumentException
            Return $"http://127.0.0.1:{StubServer.FreePort()}/"
        End Try
    End Function
End Module
