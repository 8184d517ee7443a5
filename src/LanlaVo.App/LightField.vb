''' <summary>ライトテーマの入力欄(枠線面に内側のコントロールを納める)。</summary>
Friend NotInheritable Class LightField
    Inherits LightCard

    Private ReadOnly _inner As Control      ' 内側コントロール(枠線面に納める)
    Private ReadOnly _multiline As Boolean  ' 複数行(面を埋める)
    ''' <summary>
    ''' Kept so that focus loss returns to the caller's border, or to FieldLineColor when none was
    ''' given.
    ''' </summary>
    Private ReadOnly _restBorder As Color   ' 静止時枠色
    Private ReadOnly _padX As Integer       ' 単一行の左右内側幅

    ''' <summary>multiline で埋め込み型(面を埋める)か単一行型(高さ40)かを選ぶ。</summary>
    Public Sub New(
        ByVal inner As Control,
        ByVal multiline As Boolean,
        Optional ByVal border As Color = Nothing,
        Optional ByVal padding As Padding = Nothing,
        Optional ByVal showFocus As Boolean = True
    )

        _inner = inner
        _multiline = multiline
        _restBorder = If(border.IsEmpty, FieldLineColor, border)

        Radius = 8
        BorderColor = _restBorder
        BackColor = FieldColor
        inner.BackColor = FieldColor

        If multiline Then

            ' An all-zero Padding equals Nothing, so it falls back to the defaults here and in the
            ' single-line branch.
            Me.Padding = If(padding = Nothing, New Padding(12, 10, 4, 10), padding)
            inner.Dock = DockStyle.Fill
        Else

            ' Single-line fields use only padding.Left; OnLayout applies it on both sides.
            _padX = If(padding = Nothing, 12, padding.Left)
            Height = 40
        End If

        Controls.Add(inner)

        If showFocus Then

            ' The border follows focus of the inner control, not of the field itself.
            AddHandler inner.Enter, Sub(s, e) SetBorder(LightTheme.AccentColor)
            AddHandler inner.Leave, Sub(s, e) SetBorder(_restBorder)
        End If
    End Sub

    ''' <summary>枠色を切り替えて再描画。</summary>
    Private Sub SetBorder(ByVal c As Color)

        BorderColor = c

        Invalidate()
    End Sub

    ''' <summary>単一行の内側コントロールを上下中央・左右内側幅に置く。</summary>
    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)

        MyBase.OnLayout(levent)
        If _multiline Then Return

        ' The inner control keeps its own height and is centred vertically. Example: Width 200,
        ' padX 12 and an inner height of 23 give bounds (12, 8, 176, 23). Top never goes below 1
        ' and width never below 10.
        _inner.SetBounds(
            _padX,
            Math.Max(1, (Height - _inner.Height) \ 2),
            Math.Max(10, Width - (_padX * 2)),
            _inner.Height
        )
    End Sub

End Class
