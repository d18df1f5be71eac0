''' <summary>One release description: the version, release date, download and notes.</summary>
Public NotInheritable Class UpdateInfo
    ''' <summary>
    ''' Computed from Version on every read rather than stored, so it cannot drift from Version, and
    ''' it has no setter.
    ''' </summary>
    Public ReadOnly Property VersionText As String
        Get
            Return UpdateService.VersionText(Version)
        End Get
    End Property

    Public Property Version As Version
    Public Property Released As String = ""
    Public Property FileName As String = ""
    Public Property DownloadUrl As String = ""
    Public Property Size As Long
    Public Property Sha256 As String = ""
    Public Property Notes As String = ""
End Class
