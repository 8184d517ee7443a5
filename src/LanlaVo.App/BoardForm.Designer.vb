Partial Class BoardForm
    Inherits Form

    Private ReadOnly _meChip As New LightChip(LightTheme.BodyBoldFont, 12, 30)
    Private ReadOnly _meNote As New Label()
    Private ReadOnly _nicknameButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _sortBox As New ComboBox()
    Private ReadOnly _betTypeBox As New ComboBox()
    Private ReadOnly _queryBox As New TextBox()
    Private ReadOnly _searchButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _mineBox As New CheckBox()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _countLabel As New Label()
    Private ReadOnly _moreButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _postButton As New LightButton(LightButtonKind.Primary)
    Private ReadOnly _detail As New RichTextBox()
    Private ReadOnly _importButton As New LightButton(LightButtonKind.Primary)
    Private ReadOnly _reportButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _editButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _deleteButton As New LightButton(LightButtonKind.Secondary)

End Class
