' Installs an update in stages. DownloadAndApplyAsync checks that the app folder is writable,
' downloads the zip through DownloadAsync and checks its size and SHA-256 against an
' UpdateManifest. It then hands the zip to ApplyZip and deletes it whatever the outcome. ApplyZip
' first extracts every entry next to its target with the .upd_new suffix, then moves each existing
' file aside as .upd_old and moves the new one into place, undoing in reverse order on a file
' error. CleanupLeftovers removes leftover suffixed files and downloaded zips, and a restarted
' process passes its arguments to WaitForPreviousInstance. Failures come back as message strings,
' and success as Nothing.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace Updates

    ''' <summary>
    ''' アップデートを「ダウンロード → SHA-256 で検証 → zip をアプリフォルダへ反映」するための非UI部品（.NET 版）。
    ''' GUI を持たないので Core に置ける。
    ''' </summary>
    Public NotInheritable Class UpdateInstaller

        ''' <summary>再起動するときに渡す引数の接頭辞。「--updated-from=&lt;親プロセスID&gt;」。</summary>
        Public Const RestartArgPrefix As String = "--updated-from="

        ''' <summary>更新ファイル（zip）に必ず入っているべきメインアセンブリ名。</summary>
        Public Const MainAssemblyFileName As String = "LanlaVo.exe"

        ''' <summary>
        ''' The private constructor means no instance can be created from outside the class, so only
        ''' the shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>退避させる旧ファイルを表す接尾辞。次回起動時の <see cref="CleanupLeftovers"/> で消す。</summary>
        Private Const OldSuffix As String = ".upd_old"

        ''' <summary>
        ''' Staged copies of new files carry this suffix; CleanupLeftovers looks for exactly
        ''' *.upd_new, while backups are matched as *.upd_old* so that backups with a GUID suffix
        ''' are found too.
        ''' </summary>
        Private Const NewSuffix As String = ".upd_new"

        ''' <summary>
        ''' zip を <paramref name="appDir"/> に反映する。同名ファイル・ディレクトリは杓子定規に上書きし、
        ''' zip にないファイル（利用者が書き換える可能性がある設定・DB 等）は触らない。
        ''' </summary>
        ''' <remarks>
        ''' まず全エントリを一時ファイル（新規ファイル名 + <see cref="NewSuffix"/>）へ展開し、
        ''' 入れ替え前の旧ファイルを <see cref="OldSuffix"/> へ退避してから新ファイルを所定の場所へ移す。
        ''' 途中で失敗したら元に戻す（戻せずに残った .upd_old / .upd_new は次回起動時に <see cref="CleanupLeftovers"/> が消す）。
        ''' </remarks>
        ''' <returns>表示すべきエラー文字列、成功なら Nothing</returns>
        Public Shared Function ApplyZip(zipPath As String, appDir As String) As String
            ' Ending the root with a separator makes the StartsWith check below reject sibling
            ' folders: with root C:\App\, the target C:\AppData\x does not match, although it
            ' would match C:\App.
            Dim root = Path.GetFullPath(appDir)
            If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar

            ' フェーズ1: 新ファイルをすべて展開する（失敗しても既存のファイルは無傷）
            Dim staged As New List(Of (target As String, tmp As String))
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim hasMain = False
            Try
                Using za = ZipFile.OpenRead(zipPath)
                    For Each entry In za.Entries
                        ' Forward slashes let a folder entry be recognised by its trailing slash
                        ' whichever separator the archiver used.
                        Dim rel = entry.FullName.Replace("\"c, "/"c)
                        Dim target = Path.GetFullPath(Path.Combine(root, rel))
                        ' An entry whose resolved path leaves the app folder, such as ../x, is
                        ' skipped quietly and does not fail the update.
                        If Not target.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Continue For

                        ' An entry that ends in a slash or has an empty name is a folder: it is
                        ' created but not staged, so rollback never touches it.
                        If rel.EndsWith("/"c) OrElse entry.Name.Length = 0 Then
                            Directory.CreateDirectory(target)
                        ElseIf seen.Add(target) Then
                            ' Only the first entry for each target path (ignoring case) gets here,
                            ' so later duplicates are dropped. The main assembly counts only at
                            ' the zip root; "sub/LanlaVo.exe" does not.
                            If rel.Equals(MainAssemblyFileName, StringComparison.OrdinalIgnoreCase) Then hasMain = True
                            Directory.CreateDirectory(Path.GetDirectoryName(target))
                            Dim tmp = target & NewSuffix
                            ' On Unix a fresh file loses the mode of the one it replaces (e.g. the
                            ' executable bit of a bundled tool); a copy keeps it and the extract
                            ' below only rewrites its content.
                            If Path.DirectorySeparatorChar = "/"c AndAlso File.Exists(target) Then File.Copy(target, tmp, True)
                            ' Overwrite is needed because tmp may already hold the copy made just
                            ' above or a stale .upd_new from an earlier attempt.
                            entry.ExtractToFile(tmp, True)
                            staged.Add((target, tmp))
                        End If
                    Next
                End Using
            Catch ex As Exception When IsFileError(ex) OrElse TypeOf ex Is InvalidDataException
                ' Only file errors and invalid zip data become a message, and other exceptions
                ' propagate; deleting what was staged leaves the existing files unchanged, apart
                ' from any folders already created.
                DeleteTemps(staged)
                Return "更新ファイル（zip）を展開できませんでした: " & ex.Message
            End Try

            ' メインのアセンブリが入っていない zip で差し替えると、再起動してもアプリが動かなくなる
            If Not hasMain Then
                DeleteTemps(staged)
                Return $"更新ファイルに {MainAssemblyFileName} が入っていません（更新ファイルが正しくありません）。"
            End If

            ' フェーズ2: 旧ファイルを退避させてから新ファイルを置く。失敗したら戻して後始末する
            Dim placed As New List(Of (target As String, backup As String))
            ' These are cleared after each successful placement, so at most one file is ever half
            ' moved.
            Dim inFlightTarget As String = Nothing ' 退避したがまだ新ファイルを置けていないファイル
            Dim inFlightBackup As String = Nothing
            Try
                For Each item In staged
                    Dim backup As String = Nothing
                    If File.Exists(item.target) Then
                        backup = item.target & OldSuffix
                        ' If a backup from an earlier update cannot be deleted, for example while
                        ' it is locked, a GUID suffix makes a unique name; the *.upd_old* cleanup
                        ' pattern still matches it.
                        If File.Exists(backup) AndAlso Not TryDelete(backup) Then backup = $"{backup}_{Guid.NewGuid():N}"
                        File.Move(item.target, backup)
                        inFlightTarget = item.target
                        inFlightBackup = backup
                    End If
                    ' When the target did not exist before, backup stays Nothing, so rollback only
                    ' deletes the new file.
                    File.Move(item.tmp, item.target)
                    placed.Add((item.target, backup))
                    inFlightTarget = Nothing
                    inFlightBackup = Nothing
                Next
            Catch ex As Exception When IsFileError(ex)
                ' A failure at any rollback step only sets ok to False and the loop carries on, so
                ' as many files as possible are restored before the message is chosen.
                Dim ok = (inFlightBackup Is Nothing OrElse TryMove(inFlightBackup, inFlightTarget)) ' 退避中だったものを先に戻す
                For i = placed.Count - 1 To 0 Step -1
                    Dim entry = placed(i)
                    ' If the new file cannot be deleted, its backup is left in place instead of
                    ' being moved over it.
                    If Not TryDelete(entry.target) Then ok = False : Continue For
                    If entry.backup IsNot Nothing AndAlso Not TryMove(entry.backup, entry.target) Then ok = False
                Next
                ' Temps that were already moved no longer exist, and TryDelete counts a missing
                ' file as deleted, so only the unplaced temps are actually removed.
                DeleteTemps(staged)
                If Not ok Then
                    Return "ファイルを置き換えられず、一部を元に戻せませんでした。アプリを入れ直してください: " & ex.Message
                End If
                Return "ファイルを置き換えられなかったため、元に戻しました: " & ex.Message
            End Try

            ' 残った .upd_old は次回起動時の CleanupLeftovers が消すので、ここでは残してよい
            Return Nothing
        End Function

        ''' <summary>前回のアップデートで残った .upd_old / .upd_new とダウンロードした zip を掃除する。</summary>
        Public Shared Sub CleanupLeftovers(appDir As String, downloadDir As String)
            ' The search covers all subfolders, since ApplyZip also stages files in subfolders; a
            ' file that fails to delete is left and tried again on the next call.
            For Each f In FindFiles(appDir, "*.upd_old*").Concat(FindFiles(appDir, "*.upd_new")).Concat(FindFiles(downloadDir, "*.zip"))
                TryDelete(f)
            Next
        End Sub

        ''' <summary>
        ''' コマンドライン引数で渡された旧プロセスが終了するまで（最大 20 秒）待つ。
        ''' </summary>
        Public Shared Sub WaitForPreviousInstance(args As IEnumerable(Of String))
            For Each a In args
                ' An argument without the prefix or with a number that cannot be parsed is
                ' ignored; for example, --updated-from=4120 waits on process 4120.
                If a.StartsWith(RestartArgPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim pid As Integer = 0
                    If Integer.TryParse(a.Substring(RestartArgPrefix.Length), pid) Then
                        Try
                            ' GetProcessById throws ArgumentException when no such process is
                            ' running, and the catch below treats that as already exited.
                            Using prev As Process = Process.GetProcessById(pid)
                                ' If the old process is still running after 20 seconds, startup
                                ' continues anyway.
                                ' Mono returns from WaitForExit at once for a process it did not
                                ' start, so HasExited is polled instead.
                                Dim sw = Stopwatch.StartNew()
                                ' Polling every 200 ms keeps the wait to about 20 seconds plus at
                                ' most one sleep.
                                Do Until prev.HasExited OrElse sw.ElapsedMilliseconds >= 20000
                                    Threading.Thread.Sleep(200)
                                Loop
                            End Using
                        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                            ' 既に終了している or プロセスIDが不正ならそのまま起動を続ける
                        End Try
                    End If
                End If
            Next
        End Sub

        ''' <summary>ファイルをハッシュ化し、小文字16進の SHA-256（64桁）を返す。</summary>
        Public Shared Function ComputeSha256(filePath As String) As String
            Using fs = File.OpenRead(filePath)
                ' The hash is returned in lowercase hex. The result is
                ' always 64 characters.
                Return Infrastructure.NetFx.Sha256Hex(fs)
            End Using
        End Function

        ''' <summary>検証コード（SHA-256）の行として読めるか（16進64桁）。</summary>
        Public Shared Function IsSha256Hex(text As String) As Boolean
            ' Surrounding whitespace is accepted, to match DownloadAndApplyAsync, which trims the
            ' manifest hash before comparing.
            Return text IsNot Nothing AndAlso Regex.IsMatch(text.Trim(), "^[0-9a-fA-F]{64}$")
        End Function

        ''' <summary>指定したフォルダに今のユーザーで書き込めるかを判定する。</summary>
        Public Shared Function IsDirectoryWritable(dir As String) As Boolean
            ' A random name keeps the probe from colliding with an existing file, and an empty
            ' file is enough to prove the rights to create and delete.
            Dim probe = Path.Combine(dir, ".upd_probe_" & Guid.NewGuid().ToString("N"))
            Try
                File.WriteAllBytes(probe, Array.Empty(Of Byte)())
                File.Delete(probe)
                Return True
            Catch ex As Exception When IsFileError(ex)
                Return False
            End Try
        End Function

        ''' <summary>ファイルまわりの例外ならそれを捕まえ、想定外はそのまま外に出すための分類（バグが握りつぶされないように）。</summary>
        Private Shared Function IsFileError(ex As Exception) As Boolean
            ' ArgumentException and NotSupportedException are included because path APIs raise
            ' them for malformed paths, such as ones built from zip entries.
            Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
        End Function

        Private Shared Function FindFiles(dir As String, pattern As String) As IEnumerable(Of String)
            Try
                ' A missing or unreadable folder yields no files, so cleanup does nothing when
                ' there is nothing to search.
                If Not Directory.Exists(dir) Then Return Array.Empty(Of String)()
                Return Directory.GetFiles(dir, pattern, SearchOption.AllDirectories)
            Catch ex As Exception When IsFileError(ex)
                Return Array.Empty(Of String)()
            End Try
        End Function

        ''' <summary>版の文字列をファイル名に使える形にする（空なら "latest"）。</summary>
        Private Shared Function SafeFileName(text As String) As String
            ' Every character other than a letter, digit, dot or hyphen becomes an underscore; for
            ' example, "1.2.0 beta" becomes "1.2.0_beta".
            Dim name = Regex.Replace(If(text, ""), "[^0-9A-Za-z.\-]", "_")
            Return If(name.Length = 0, "latest", name)
        End Function

        Private Shared Sub DeleteTemps(staged As IEnumerable(Of (target As String, tmp As String)))
            For Each item In staged
                TryDelete(item.tmp)
            Next
        End Sub

        Private Shared Function TryMove(source As String, dest As String) As Boolean
            Try
                File.Move(source, dest)
                Return True
            Catch ex As Exception When IsFileError(ex)
                Return False
            End Try
        End Function

        Private Shared Function TryDelete(filePath As String) As Boolean
            Try
                If File.Exists(filePath) Then
                    ' The attributes are reset first because File.Delete fails on a read-only file
                    ' on Windows.
                    File.SetAttributes(filePath, FileAttributes.Normal)
                    File.Delete(filePath)
                End If
                ' A file that does not exist counts as deleted.
                Return True
            Catch ex As Exception When IsFileError(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 更新 zip のダウンロード → SHA-256 検証 → 反映まで行う。戻り値は表示すべきエラー文字列（成功なら Nothing）。
        ''' </summary>
        Public Shared Async Function DownloadAndApplyAsync(http As HttpClient, manifest As UpdateManifest, appDir As String,
                                                           downloadDir As String, progress As IProgress(Of UpdateProgress),
                                                           ct As Threading.CancellationToken) As Task(Of String)
            ' ダウンロードを始める前に、アプリのフォルダに書き込めるかを確かめる
            If Not IsDirectoryWritable(appDir) Then
                Return $"アプリのフォルダに書き込めません（{appDir}）。"
            End If

            Directory.CreateDirectory(downloadDir)
            ' SafeFileName keeps path separators out of the zip name, and CleanupLeftovers also
            ' removes any *.zip left in this folder.
            Dim zipPath = Path.Combine(downloadDir, $"LanlaVo_update_{SafeFileName(manifest.Version)}.zip")
            Try
                ' Cancellation or an HTTP error throws out of this method, and the Finally block
                ' still deletes the partial zip.
                Await DownloadAsync(http, manifest.UpdateZipUrl, zipPath, progress, ct).ConfigureAwait(False)
                ' A size of 0 in the manifest means unknown; otherwise it must match exactly.
                If manifest.UpdateZipSize > 0 AndAlso New FileInfo(zipPath).Length <> manifest.UpdateZipSize Then
                    Return "ダウンロードしたファイルの大きさが公開されている大きさと違います。"
                End If

                progress?.Report(New UpdateProgress(UpdateStage.Verifying, 0, 0))
                ' Hashing runs on a worker thread so a large zip does not block the caller; the
                ' comparison ignores case and trims the manifest value.
                Dim actual = Await Task.Run(Function() ComputeSha256(zipPath)).ConfigureAwait(False)
                If Not actual.Equals(manifest.UpdateZipSha256.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return "ダウンロードしたファイルが壊れています（SHA-256 が一致しません）。"
                End If

                progress?.Report(New UpdateProgress(UpdateStage.Applying, 0, 0))
                ' ファイルを置き換える I/O を呼び出し元のスレッドから外す
                Return Await Task.Run(Function() ApplyZip(zipPath, appDir)).ConfigureAwait(False)
            Finally
                ' 検証に失敗したものや反映済みのものを残さない
                TryDelete(zipPath)
            End Try
        End Function

        ''' <summary>URL から <paramref name="destPath"/> へダウンロードする（キャンセル・進捗報告対応）。</summary>
        Public Shared Async Function DownloadAsync(http As HttpClient, url As String, destPath As String,
                                                   progress As IProgress(Of UpdateProgress),
                                                   ct As Threading.CancellationToken) As Task
            ' ResponseHeadersRead lets the body stream to disk in chunks instead of being buffered
            ' whole in memory.
            Using resp = Await http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                resp.EnsureSuccessStatusCode()
                ' Without a Content-Length header, total is reported as 0.
                Dim total = resp.Content.Headers.ContentLength.GetValueOrDefault()
                Using src = Await resp.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    ' File.Create truncates any existing file with the same name.
                    Using dst = File.Create(destPath)
                        ' VB array bounds are inclusive, so this buffer holds 81,920 bytes.
                        Dim buf(81919) As Byte
                        Dim done As Long = 0
                        Dim read As Integer
                        Do
                            read = Await src.ReadAsync(buf, 0, buf.Length, ct).ConfigureAwait(False)
                            If read = 0 Then Exit Do
                            Await dst.WriteAsync(buf, 0, read, ct).ConfigureAwait(False)
                            done += read
                            ' Each chunk reports the running byte count against the total.
                            progress?.Report(New UpdateProgress(UpdateStage.Downloading, done, total))
                        Loop
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
