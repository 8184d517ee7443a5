' Holds the application's persisted settings tree and reads and writes it as indented JSON at
' SettingsStore.SettingsPath. AppSettings groups the per-area settings objects and adds two
' JsonIgnore'd paths derived from DataDirectory, so they are worked out on each read rather than
' stored. Load returns defaults when the file is missing or its JSON is malformed, backing up a
' malformed file first, and fills gaps left by older files. Save writes to a side file and then
' moves it over the target. Enums are written by name, so renaming an enum member makes older
' files fail to load and fall back to defaults.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Licensing
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies

Namespace Settings
    ''' <summary>アプリ全体の設定（settings.json に保存される）。</summary>
    Public NotInheritable Class AppSettings
        Public Property Monitor As New MonitorSettings
        Public Property Movers As New MoverThresholds
        Public Property Purchase As New PurchaseSettings
        Public Property Ui As New UiSettings
        Public Property License As New LicenseSettings
        Public Property Strategy As New StrategySettings
        ''' <summary>データ置き場のフォルダ（空ならソフトと同じ場所）。</summary>
        Public Property DataDirectory As String = ""

        ''' <summary>
        ''' A whitespace-only value counts as unset, so "  " falls back to
        ''' AppPaths.DefaultDataDirectory.
        ''' </summary>
        <Text.Json.Serialization.JsonIgnore>
        Public ReadOnly Property EffectiveDataDirectory As String
            Get
                If Not String.IsNullOrWhiteSpace(DataDirectory) Then Return DataDirectory
                Return AppPaths.DefaultDataDirectory
            End Get
        End Property

        <Text.Json.Serialization.JsonIgnore>
        Public ReadOnly Property LogDirectory As String
            Get
                ' Follows EffectiveDataDirectory, so changing DataDirectory moves the logs too;
                ' the folder is only named here, not created.
                Return IO.Path.Combine(EffectiveDataDirectory, "Log")
            End Get
        End Property
    End Class

    Public Module SettingsStore
        Private ReadOnly JsonOptions As Text.Json.JsonSerializerOptions = CreateJsonOptions()

        Private Function CreateJsonOptions() As Text.Json.JsonSerializerOptions
            Dim options = New Text.Json.JsonSerializerOptions With {
                .WriteIndented = True,
                .Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            }
            options.Converters.Add(New Text.Json.Serialization.JsonStringEnumConverter())
            Return options
        End Function

        Public ReadOnly Property SettingsPath As String
            Get
                Return IO.Path.Combine(AppPaths.SettingsDirectory, "settings.json")
            End Get
        End Property

        ''' <summary>
        ''' 設定を読み込む。ファイルがない・読み込みに失敗した場合は
        ''' 既定値のインスタンスを返す（読み込み失敗時はバックアップを残す）。
        ''' </summary>
        Public Function Load(Optional path As String = Nothing) As AppSettings
            path = If(path, SettingsPath)
            If Not IO.File.Exists(path) Then Return New AppSettings()

            Try
                ' A file holding just null deserializes to Nothing and is replaced by defaults.
                ' Properties absent from the file keep their initializer values.
                Dim settings = If(Text.Json.JsonSerializer.Deserialize(Of AppSettings)(IO.File.ReadAllText(path), JsonOptions), New AppSettings())
                ' 新しく追加した設定（式別プリセットの標準版など）を古いファイルにも行き渡らせる
                settings.Ui.FormationPresets = PopularityFormation.Complete(settings.Ui.FormationPresets)
                ' An explicit null for Strategy in the file would otherwise leave it Nothing for
                ' callers.
                If settings.Strategy Is Nothing Then settings.Strategy = New StrategySettings()
                Return settings
            Catch ex As Text.Json.JsonException
                ' The broken file is copied to .bad, overwriting any earlier copy, and is left in
                ' place until the next Save replaces it.
                IO.File.Copy(path, path & ".bad", True)
                Return New AppSettings()
            End Try
        End Function

        ''' <summary>設定を保存する（一時ファイルに書いてから置き換え、途中で固まっても壊さない）。</summary>
        Public Sub [Save](settings As AppSettings, Optional path As String = Nothing)
            path = If(path, SettingsPath)
            Dim tempPath = path & ".tmp"
            ' Serialization runs before anything is written, so a serialization error leaves both
            ' the target and the side file untouched.
            IO.File.WriteAllText(tempPath, Text.Json.JsonSerializer.Serialize(settings, JsonOptions))
            Infrastructure.NetFx.MoveOverwrite(tempPath, path)
        End Sub
    End Module
End Namespace
