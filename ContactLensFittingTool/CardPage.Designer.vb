Partial Public MustInherit Class CardPage

    ''' <summary>The tip that explains each control when the pointer pauses on it.</summary>
    Protected ReadOnly Tip As New ToolTip With {.AutoPopDelay = 12000}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Tip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
