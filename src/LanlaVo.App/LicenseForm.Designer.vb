Partial Class LicenseForm

    Private ReadOnly _state As New Label
    Private ReadOnly _message As New Label
    Private ReadOnly _keyBox As New TextBox
    Private ReadOnly _checkButton As New Button
End Class
