' Serves as the program's entry point. It picks a settings folder from an optional profile
' environment variable and waits out a process being replaced by an update. A named mutex then
' allows one instance at a time. After cleaning update leftovers and installing crash handlers, it
' runs MainForm if the license check passes. Once the mutex is released, it launches the updated
' app when RestartAfterUpdate was set while the form ran.
Imports System.IO
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Updates

Friend Module Program

    ''' <summary>
    ''' This is read only after the Using block ends, so the mutex is already released before the
    ''' updated app starts.
    ''' </summary>
    Friend Property RestartAfterUpdate As Boolean

    <STAThread>
    Friend Sub Main(args As String())
        ' An unset or blank variable keeps the default folder, while "test" selects a folder named
        ' AppFolderName plus "-test".
        Dim profile = If(Environment.GetEnvironmentVariable("LANLAVO_PROFILE"), "").Trim()
        If profile <> "" Then AppPaths.UseFolderName($"{AppPaths.AppFolderName}-{profile}")
        ' 更新からの再起動なら、旧プロセスの終了を待ってから下の単一起動チェックに進む。
        UpdateInstaller.WaitForPreviousInstance(args)
        ' プロファイルに関わらず名前は共通（並列起動を抑止）
        Using singleInstance = New Mutex(
                            False,
                            "Local\LanlaVo_SingleInstance_v1")
            ' WaitOne(0) does not block, and it returns False when another process already holds
            ' the mutex.
            If Not singleInstance.WaitOne(0) Then
                MessageBox.Show(
                    "ZalriVan Horse はすでに起動しています。",
                    "ZalriVan Horse",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return
            End If
            ' 前回更新の取り残し（旧exe等）を片付ける（更新した世代から起動できる）
            UpdateInstaller.CleanupLeftovers(
                AppUpdate.AppDirectory, AppUpdate.DownloadDirectory)

            ' 例外ハンドラは Application.Run より前に登録する。Application.Run は
            ' 画面が閉じるまで戻らないため、後ろに書くと
            ' 到達せず未処理例外のクラッシュ原因を捕捉できない（STAスレッドの
            ' 例外は Application.ThreadException へ、それ以外は AppDomain の
            ' UnhandledException へ来る）。背景スレッド上の未監視 Task 例外は
            ' TaskScheduler で拾う。
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            ' With CatchException, UI-thread exceptions go to ThreadException instead of ending
            ' the process.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            AddHandler Application.ThreadException,
                Sub(s, e) ReportCrash(e.Exception, True)
            AddHandler AppDomain.CurrentDomain.UnhandledException,
                Sub(s, e) ReportCrash(TryCast(e.ExceptionObject, Exception), False)
            AddHandler TaskScheduler.UnobservedTaskException,
                Sub(s, e)
                    WriteCrashLog(e.Exception)   ' 記録だけ残して観測済みにする
                    e.SetObserved()
                End Sub

            ' If the license check fails, no form is run, but the mutex is still released below.
            If LicenseManager.EnsureAtStartup() Then
                Application.Run(New MainForm())
            End If
            ' The mutex is released on the thread that acquired it, before Using disposes it.
            singleInstance.ReleaseMutex()
        End Using

        ' ユーザーの「今すぐ再起動」で更新が入った後、アプリを再起動する
        If RestartAfterUpdate Then AppUpdate.StartUpdatedApp()
    End Sub

    ' --- 未処理例外の捕捉（無言のクラッシュをログに落として利用者報告） --------------------

    ''' <summary>クラッシュログへ記録し、利用者に通知する（canContinue=True ならアプリ継続前提）。</summary>
    Private Sub ReportCrash(ex As Exception, canContinue As Boolean)
        ' Logging runs before the message box so the dialog can show the saved path.
        Dim logPath = WriteCrashLog(ex)
        MessageBox.Show(
            $"予期しないエラーが発生しました。{Environment.NewLine}{ex?.Message}{Environment.NewLine}{Environment.NewLine}詳細: {logPath}" &
            If(canContinue, "", $"{Environment.NewLine}アプリを終了します。"),
            "ZalriVan Horse", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>例外の全文を設定フォルダの crash に書き出し、保存先パスを返す。</summary>
    Private Function WriteCrashLog(ex As Exception) As String
        Try
            Dim crashDir = AppPaths.EnsureDir(Path.Combine(AppPaths.SettingsDirectory, "crash"))
            ' The name is precise to the second, so two crashes within the same second write to
            ' the same file.
            Dim logPath = Path.Combine(crashDir,
                                    $"crash_{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.txt")
            File.WriteAllText(logPath, ex?.ToString())
            Return logPath
        Catch ioEx As IOException
            Return "(書き込めませんでした)"
        Catch accessEx As UnauthorizedAccessException
            Return "(書き込めませんでした)"
        End Try
    End Function
End Module
