Partial Public NotInheritable Class AdminDialog
    ''' <summary>The "which password is this computer using" line, refreshed when the password changes.</summary>
    Private ReadOnly lblPassword As Label = Theme.MakeLabel("", True)
    ''' <summary>Back to the built-in password, offered only when this computer has its own.</summary>
    Private ReadOnly btnReset As ModernButton
End Class
