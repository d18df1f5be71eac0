''' <summary>
''' The Light / Dark / Blue picker in the top bar. Raises SchemeChosen when the user picks a
''' scheme other than the one shown.
''' </summary>
Public Class SchemePicker
    Inherits SegmentedControl

    ''' <summary>The schemes in the order of the options.</summary>
    Private Shared ReadOnly Schemes As ColourScheme() = {ColourScheme.Light, ColourScheme.Dark, ColourScheme.Blue}

    Public Event SchemeChosen(sender As Object, scheme As ColourScheme)

    Public Sub New(scheme As ColourScheme)
        SetOptions(Schemes.Select(Function(s) SchemeTile.SchemeName(s)).ToArray())
        ' Selected before the handler is attached, so showing the current scheme raises nothing.
        SelectedIndex = Math.Max(0, Array.IndexOf(Schemes, scheme))
        AddHandler SelectedIndexChanged, Sub() RaiseEvent SchemeChosen(Me, Schemes(SelectedIndex))
    End Sub

End Class
