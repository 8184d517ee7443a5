Option Strict On
Option Explicit On

Namespace Updates
''' <summary>
''' アプリのバージョン比較ヘルパー。公開マニフェストの
''' "version"="1.4.0.0" のような値を <see cref="System.Version"/> に正規化する。
''' </summary>
Public NotInheritable Class AppVersion

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 値を正規化する。Major.Minor.Build.Revision の4桁に欠け/負を 0 に丸める。
    ''' </summary>
    Public Shared Function Normalize(v As Version) As Version
        If v Is Nothing Then Return Nothing
        ' System.Version reports an omitted Build or Revision as -1, and clamping it to 0 turns
        ' 1.4 into 1.4.0.0.
        Return New Version(v.Major,
                           v.Minor,
                           Math.Max(0, v.Build),
                           Math.Max(0, v.Revision))
    End Function

    ''' <summary>文字列({Major}.{Minor}[.{Build}[.{Revision}]])をパースしてバージョン型へ。失敗は Nothing。</summary>
    Public Shared Function Parse(text As String) As Version
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Dim parsed As System.Version = Nothing
        If Not System.Version.TryParse(text.Trim(), parsed) Then Return Nothing
        Return Normalize(parsed)
    End Function

    ''' <summary>表示用文字列。Revision が 0 なら省く。</summary>
    Public Shared Function ToDisplay(v As Version) As String
        Dim n = Normalize(v)
        If n Is Nothing Then Return ""
        Return If(n.Revision = 0,
                  $"{n.Major}.{n.Minor}.{n.Build}",
                  n.ToString())
    End Function

End Class
End Namespace
