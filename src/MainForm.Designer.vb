Partial Class MainForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly drawing As New Panel()
    Private ReadOnly sheetSelector As New ComboBox()
    Private ReadOnly summary As New Label()
    Private ReadOnly widthBox As New NumericUpDown()
    Private ReadOnly heightBox As New NumericUpDown()
    Private ReadOnly kerfBox As New NumericUpDown()
    Private ReadOnly marginBox As New NumericUpDown()
    Private ReadOnly toolBox As New NumericUpDown()
    Private ReadOnly cncMode As New CheckBox()
    Private ReadOnly printer As New PrintDocument()
End Class
