Partial Class BuyTicketForm

    ' ── 画面部品 ──
    Private ReadOnly _raceLabel As New Label
    Private ReadOnly _unitCombo As New ComboBox                         ' 1点あたりの金額
    Private ReadOnly _inputPanel As New TableLayoutPanel                ' 買い目を選ぶ入力欄（券種で中身が変わる）
    Private ReadOnly _hint As New Label
    Private ReadOnly _note As New Label
    Private ReadOnly _textBox As New TextBox
    Private ReadOnly _preview As New DataGridView
    Private ReadOnly _summary As New Label
    Private ReadOnly _payoutLine As New Label
    Private ReadOnly _problems As New Label
    Private ReadOnly _ledgerLine As New Label
    Private ReadOnly _placeButton As New Button
    Private ReadOnly _toolTip As New ToolTip
    Private ReadOnly _timer As New Timer With {.Interval = 1000}

    ' ながしの入力欄の部品
    Private ReadOnly _axisPattern As New ComboBox                       ' ながしの軸の着の組み合わせ
    Private ReadOnly _multi As New CheckBox                             ' マルチ

    ' 追加済みの買い目の一覧
    Private ReadOnly _pendingList As New ListBox
    Private ReadOnly _pendingLabel As New Label
    Private ReadOnly _addToListButton As New Button

    Private ReadOnly _presetInfo As New Label

    Private ReadOnly _clearListButton As New Button

End Class
