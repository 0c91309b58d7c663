Partial Class CncForm
    Inherits Form

    Private ReadOnly sheetBox As New ComboBox()
    Private ReadOnly preview As New TextBox()
    Private ReadOnly plot As New Panel()
End Class
