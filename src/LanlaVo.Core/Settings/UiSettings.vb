' Holds on-screen state that AppSettings persists under Ui; enum values such as SelectedBetType
' are stored by name.
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

Namespace Settings
    ''' <summary>画面の表示状態（ウィンドウ配置・表示項目・選択中の式別など）。</summary>
    Public NotInheritable Class UiSettings
        ''' <summary>ウィンドウの位置と大きさ（"x,y,幅,高さ"）。</summary>
        Public Property WindowBounds As String = ""
        Public Property Maximized As Boolean
        Public Property HideFinishedRaces As Boolean = True
        Public Property SelectedBetType As BetType = BetType.Win
        Public Property AutoFollowNextRace As Boolean = True
        Public Property AutoOpenVoteSite As Boolean = True
        Public Property AutoLive As Boolean = True
        Public Property LiveWide As Boolean
        Public Property ResultHiddenVenues As New HashSet(Of Integer)
        ''' <summary>
        ''' A list present in the file replaces this default entirely, which is why
        ''' SettingsStore.Load passes it through PopularityFormation.Complete.
        ''' </summary>
        Public Property FormationPresets As List(Of FormationPreset) = PopularityFormation.DefaultPresets()
    End Class
End Namespace
