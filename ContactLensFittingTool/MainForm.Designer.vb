Partial Class MainForm
    Inherits Form

    Private ReadOnly _menu As New MenuStrip

    Private ReadOnly _nav As New NavRail
    Private ReadOnly _top As New TopBar
    Private ReadOnly _host As New Panel

    Private ReadOnly versionChip As New StatusChip With {
        .Cursor = System.Windows.Forms.Cursors.Hand, .TabStop = False}

    Private ReadOnly chipTip As New ToolTip

    Private ReadOnly schemePicker As New SchemePicker(Program.Settings.ColourScheme)

    Private ReadOnly cboLanguage As New ComboBox

    Private ReadOnly _fittingPage As New FittingPage

End Class
