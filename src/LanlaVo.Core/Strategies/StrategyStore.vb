' Keeps each purchase strategy in its own JSON file inside one directory. LoadAll reads every
' *.json file and collects the files that fail into LoadErrors; Save and Delete write or remove
' one file, log the change to Audit when it is set, and raise Changed. A strategy's FilePath ties
' it to its file: Save fills it on first save and reuses it afterwards, and Delete clears it.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace Strategies

    ''' <summary>
    ''' 「買い方」のいれもの（ファイル保存）。1つの買い方を1つのファイル(JSON)に書き、
    ''' 変えるたびに元のファイルへ上書き保存する。
    ''' 保存・削除のときは <see cref="Audit"/> にも記録する（いつどんな買い方を）。
    ''' </summary>
    Public NotInheritable Class StrategyStore

        ''' <summary>買い方のファイルの置き場（保存のときに無ければ作る）。</summary>
        Public ReadOnly Property Directory As String

        ''' <summary>買い方の保存・削除を記録する台帳。アプリ層が繋ぐ。繋がっていなければ記録しない。</summary>
        Public Property Audit As LanlaVo.Core.Purchase.PurchaseAuditLog

        ''' <summary>買い方が増えた・変わった・減ったときに知らせる。</summary>
        Public Event Changed As EventHandler

        '' 読み込みで読めなかったファイルの知らせ（無視せず画面に出すため）。
        '' 読み込みのたびにいちから作り直す（古い知らせを溜めない）。
        Public ReadOnly Property LoadErrors As New List(Of String)

        Public Sub New(directory As String)
            Me.Directory = directory
        End Sub

        ''' <summary>
        ''' いれものの買い方を全部読む。読めなかったものは飛ばす（他の買い方は守る）。
        ''' </summary>
        Public Function LoadAll() As List(Of PurchaseStrategy)
            ' Cleared at the start, so LoadErrors only reflects the latest load.
            LoadErrors.Clear()
            Dim list As New List(Of PurchaseStrategy)
            If Not System.IO.Directory.Exists(Me.Directory) Then Return list
            For Each fileName In System.IO.Directory.GetFiles(Me.Directory, "*.json").OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                Try
                    ' Only the listed exception types are caught, so a bad file is skipped while
                    ' the other files still load.
                    Dim s = StrategyJson.Parse(File.ReadAllText(fileName, Encoding.UTF8))
                    s.FilePath = fileName
                    If s.Name = "" Then s.Name = Path.GetFileNameWithoutExtension(fileName)
                    list.Add(s)
                Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is IOException _
                        OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is UnauthorizedAccessException
                    LoadErrors.Add($"{Path.GetFileName(fileName)}: {ex.Message}")
                End Try
            Next
            ' The final order is by CreatedAt, then by path; the name sort above only fixes the
            ' order in which files are read.
            Return list.OrderBy(Function(s) s.CreatedAt).ThenBy(Function(s) s.FilePath, StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        ''' <summary>買い方を書き込む（戻り先のファイルがあればそこへ、なければ新しいファイルを作る）。</summary>
        Public Sub [Save](s As PurchaseStrategy, now As Date)
            System.IO.Directory.CreateDirectory(Me.Directory)
            ' A default (unset) date means the strategy has never been saved, so it takes the save
            ' time.
            If s.CreatedAt = Nothing Then s.CreatedAt = now
            If s.FilePath = "" Then s.FilePath = NewPath(s.Name, now)
            '' 途中で壊れないよう、仮の名前へ書いてから置き換える。
            Dim tmp = s.FilePath & ".tmp"
            ' Writing to a ".tmp" file and moving it over the target means a failure part-way
            ' through does not leave a half-written strategy file.
            File.WriteAllText(tmp, StrategyJson.ToJson(s, indented:=True), New UTF8Encoding(False))
            Infrastructure.NetFx.MoveOverwrite(tmp, s.FilePath)
            Audit?.Write("strategy.saved", $"買い方を保存しました: 「{s.Name}」（{ModeText(s.Mode)}）",
                         New JsonObject() From {{"strategy", AutoBuyPlanner.AuditStrategy(s)}, {"sourceText", s.SourceText}})
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>買い方を片づける（ファイルを消す）。</summary>
        Public Sub Delete(s As PurchaseStrategy)
            If s.FilePath <> "" AndAlso File.Exists(s.FilePath) Then
                ' The audit entry is written before the file is removed. Changed is raised and
                ' FilePath cleared even when there was no file.
                Audit?.Write("strategy.deleted", $"買い方を削除しました: 「{s.Name}」（{ModeText(s.Mode)}）",
                             New JsonObject() From {{"strategy", AutoBuyPlanner.AuditStrategy(s)}})
                File.Delete(s.FilePath)
            End If
            s.FilePath = ""
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Shared Function ModeText(m As StrategyMode) As String
            Select Case m
                Case StrategyMode.Buy : Return "ON"
                Case StrategyMode.Test : Return "テスト"
                ' Any mode other than Buy or Test, Off included, is shown as OFF.
                Case Else : Return "OFF"
            End Select
        End Function

        '' 新しい買い方の置き方: 時刻＋名前を使えるよう整えた名前（ファイルを取り違えないまっすぐな規則）。
        Private Function NewPath(name As String, now As Date) As String
            Dim sb As New StringBuilder()
            For Each ch In (If(name, "").Trim())
                sb.Append(If(Path.GetInvalidFileNameChars().Contains(ch) OrElse Char.IsControl(ch), "_"c, ch))
            Next
            Dim clean = sb.ToString().Trim("."c, " "c)
            If clean.Length > 40 Then clean = clean.Substring(0, 40)
            If clean = "" Then clean = "買い方"
            ' The stem is the save time followed by the cleaned name. If that file exists, "_2",
            ' "_3" and so on are tried until a free name is found.
            Dim stem = $"{now:yyyyMMdd_HHmmss}_{clean}"
            Dim target = Path.Combine(Me.Directory, stem & ".json")
            Dim n = 2
            While File.Exists(target)
                target = Path.Combine(Me.Directory, $"{stem}_{n}.json")
                n += 1
            End While
            Return target
        End Function

    End Class
End Namespace
