Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Settings that belong to the whole installation rather than to any one user, and so
''' cannot live in Settings.vb: at present just the password that locks the Admin page.
''' 
''' The stored password is a salted SHA-256 hash, never the password itself, so
''' even a valid Admin.json reveals nothing about what the password is.
''' A missing or damaged file simply means no password has been set, which is the
''' same position the program would be in at the very start.
''' </summary>
Public NotInheritable Class AdminSettings

    ''' <summary>The password a fresh installation comes with, and that stays in
    ''' force until one is set. It is stored only as this salted SHA-256 hash: the
    ''' program holds no copy of it in the clear. A different salt to the
    ''' user-chosen case is used, so the built-in hash means nothing against any other</summary>
    Private Const BuiltInSalt As String = "DChart.Publish.v1|"
    ''' <summary>
    ''' This is matched against the hash of the built-in salt followed by the typed text, with
    ''' no "|" between them as the user's own password has.
    ''' </summary>
    Private Const BuiltInHash As String = "CEE35F4E3BAB43B5BC059E356DBBF07100215976BD5A422CACB1BE2BAFC9E762"

    ''' <summary>The least a password may be when the Admin password owner sets it</summary>
    Public Const MinimumLength As Integer = 6

#Region "The single shared instance"

    ''' <summary>
    ''' Filled on first use and kept for the whole run.
    ''' </summary>
    Private Shared _current As AdminSettings

    ''' <summary>The Admin page's view of the password, loaded once for the whole program</summary>
    Public Shared ReadOnly Property Current As AdminSettings
        Get
            If _current Is Nothing Then
                ' A missing or unreadable file gives a fresh instance with no password of its
                ' own, so the built-in password applies.
                _current = If(TryLoad(), New AdminSettings)
            End If
            Return _current
        End Get
    End Property

#End Region

#Region "The password"

    ''' <summary>
    ''' An empty hash is what marks that no password of the user's own has been set.
    ''' </summary>
    Public PasswordHash As String = ""
    Public PasswordSalt As String = ""

    ''' <summary>True once the password owner has set his own; until then the
    ''' built-in password is in force</summary>
    Public ReadOnly Property HasOwnPassword As Boolean
        Get
            Return PasswordHash <> ""
        End Get
    End Property

    ''' <summary>True where what was typed is right: checked against the built-in
    ''' hash until the password owner sets his own, against his own from then on -
    ''' so he is genuinely locked out if he loses it, through his own doing</summary>
    Public Function CheckPassword(entered As String) As Boolean
        ' Null or empty input never matches, whichever password is in force.
        If String.IsNullOrEmpty(entered) Then Return False
        If PasswordHash = "" Then Return SameHash(Hash(BuiltInSalt & entered), BuiltInHash)
        ' The salt, then "|", then the password: this must match the order used in
        ' SetPassword.
        Return SameHash(Hash(PasswordSalt & "|" & entered), PasswordHash)
    End Function

    Public Sub SetPassword(newPassword As String)
        ' A new 16-byte random salt is made each time, so setting the same password twice
        ' stores a different hash.
        Dim salt(15) As Byte
        RandomNumberGenerator.Create().GetBytes(salt)
        PasswordSalt = Convert.ToBase64String(salt)
        ' MinimumLength is not checked here, so callers must check it before calling.
        PasswordHash = Hash(PasswordSalt & "|" & newPassword)
        Save()
    End Sub

    ''' <summary>Back to no password (the built-in one applying again)</summary>
    Public Sub ResetPassword()
        PasswordSalt = ""
        PasswordHash = ""
        Save()
    End Sub

    Private Shared Function Hash(text As String) As String
        ' Upper-case hex of 64 characters, the same form as BuiltInHash.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
    End Function

    Private Shared Function SameHash(a As String, b As String) As Boolean
        ' The time taken does not depend on where the two hashes differ. Hashes of different
        ' lengths never match.
        Return CryptographicOperations.FixedTimeEquals(Encoding.ASCII.GetBytes(a), Encoding.ASCII.GetBytes(b))
    End Function

#End Region

#Region "Persistence"

    ''' <summary>The single JSON file: the password details, as stored, which reveal nothing</summary>
    Public Shared ReadOnly Property AdminFile As String
        Get
            Return IO.Path.Combine(AppSettings.SettingsFolder, "Admin.json")
        End Get
    End Property

    Private Shared Function TryLoad() As AdminSettings
        If Not IO.File.Exists(AdminFile) Then Return Nothing
        Try
            Return SettingsJson.Read(Of AdminSettings)(IO.File.ReadAllText(AdminFile))
        Catch ex As Exception
            ' The damaged file is set aside and Nothing is returned, so the defaults apply.
            SettingsJson.SetAsideDamagedFile(AdminFile, ex)
            Return Nothing
        End Try
    End Function

    Public Sub Save()
        SettingsJson.WriteFileSafely(AdminFile, SettingsJson.Write(Me))
    End Sub

#End Region

End Class
