' Works out where settings and data files are stored: a folder under the user's local application
' data, named by a module-wide value that UseFolderName can replace. Each directory lookup creates
' that folder if it is missing, so callers always get a path that exists.
Imports System.IO

Namespace Infrastructure
''' <summary>
''' 設定・データの保存先。
''' </summary>
Public Module AppPaths
    Public Const AppFolderName As String = "LanlaVo"

    ''' <summary>
    ''' SettingsDirectory reads this on every access, so a change only affects lookups made after
    ''' it.
    ''' </summary>
    Private _folderName As String = AppFolderName

    ''' <summary>
    ''' 保存フォルダ名を上書きする。環境分離する場合にアプリ起動時 1 度だけ呼ぶ
    ''' （例: UseFolderName($"{AppFolderName}-prod")）。既定は上記定数。
    ''' </summary>
    Public Sub UseFolderName(name As String)
        _folderName = name
    End Sub

    '''<summary>設定ファイルの置き場（%LOCALAPPDATA% 配下）。</summary>
    Public ReadOnly Property SettingsDirectory As String
        Get
            Return EnsureDir(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                _folderName))
        End Get
    End Property

    '''<summary>データの既定置き場（CSV 等）。設定と同じ場所。</summary>
    Public ReadOnly Property DefaultDataDirectory As String
        Get
            Return SettingsDirectory
        End Get
    End Property

    Public Function EnsureDir(dir As String) As String
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
End Namespace
