Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.Json

''' <summary>
''' Simple translation system. English text is the source of the messages; French, German,
''' Italian and Spanish come from Lang/Strings-XX.json files (parsed with System.Text.Json).
''' Without a translation (text missing or language English), <see cref="Tr(String, Object())"/> returns the English text.
''' </summary>
Public Module Lang

    Private _language As AppLanguage = AppLanguage.English
    ''' <summary>
    ''' Keys are the English texts, matched ordinally and case-sensitively.
    ''' </summary>
    Private _table As New Dictionary(Of String, String)(StringComparer.Ordinal)

    ''' <summary> Currently active language. </summary>
    Public ReadOnly Property Language As AppLanguage
        Get
            Return _language
        End Get
    End Property

    ''' <summary> All available languages, in the interface display order. </summary>
    Public ReadOnly Property Languages As AppLanguage()
        Get
            Return {AppLanguage.English, AppLanguage.French, AppLanguage.German,
                AppLanguage.Italian, AppLanguage.Spanish}
        End Get
    End Property

    ''' <summary> ISO 639-1 code of a language ("en", "fr", "de", "it", "es"). Also used in the file name Strings-XX.json. </summary>
    Public Function LanguageCode(language As AppLanguage) As String
        Select Case language
            Case AppLanguage.French : Return "fr"
            Case AppLanguage.German : Return "de"
            Case AppLanguage.Italian : Return "it"
            Case AppLanguage.Spanish : Return "es"
            Case Else : Return "en"
        End Select
    End Function

    ''' <summary> Language matching an ISO code, or English if unknown/missing. </summary>
    Public Function LanguageFromCode(value As String) As AppLanguage
        For Each item As AppLanguage In Languages
            If String.Equals(LanguageCode(item), value, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return AppLanguage.English
    End Function

    ''' <summary> Native name of a language (displayed in the interface, not translated). </summary>
    Public Function LanguageName(language As AppLanguage) As String
        Select Case language
            Case AppLanguage.French : Return "Français"
            Case AppLanguage.German : Return "Deutsch"
            Case AppLanguage.Italian : Return "Italiano"
            Case AppLanguage.Spanish : Return "Español"
            Case Else : Return "English"
        End Select
    End Function

    ''' <summary> Changes the active language (reloads the table, updates the current UI culture). </summary>
    Public Sub SetLanguage(language As AppLanguage)
        _language = language
        ' The table is replaced rather than modified, so a failed load leaves an empty table and
        ' English text.
        _table = LoadTable(language)
        Try
            ' If the culture cannot be created, the language still changes and only the UI culture
            ' stays as it was.
            Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(LanguageCode(language))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Translates an English text. Placeholders {0}, {1}... are replaced by
    ''' <paramref name="args"/>, whatever the language.
    ''' </summary>
    Public Function Tr(english As String, ParamArray args() As Object) As String
        If english Is Nothing Then Return ""
        Dim txt As String = Nothing
        ' A missing key or an empty translation falls back to English.
        If _language = AppLanguage.English OrElse Not _table.TryGetValue(english, txt) OrElse String.IsNullOrEmpty(txt) Then
            txt = english
        End If
        ' Without arguments, the text is not passed to String.Format, so literal braces stay
        ' intact.
        If args Is Nothing OrElse args.Length = 0 Then Return txt
        Try
            ' This uses CurrentCulture, not CurrentUICulture, so numbers in the arguments follow
            ' the system format rather than the chosen language.
            Return String.Format(CultureInfo.CurrentCulture, txt, args)
        Catch ex As FormatException
            ' A translation with broken placeholders falls back to the English pattern. If that is
            ' broken too, the FormatException propagates.
            Return String.Format(CultureInfo.CurrentCulture, english, args)
        End Try
    End Function

    ''' <summary> Plural: adds the count (first placeholder {0}) at the start of the argument list. </summary>
    Public Function Plural(count As Integer, one As String, many As String, ParamArray more() As Object) As String
        ' The count becomes {0} and further arguments shift to {1}, {2}… Only exactly 1 picks the
        ' singular, so 0 uses many.
        Dim all As New List(Of Object) From {count}
        If more IsNot Nothing Then all.AddRange(more)
        Return Tr(If(count = 1, one, many), all.ToArray())
    End Function

    ''' <summary>
    ''' Loads the translation table from Lang/Strings-XX.json (output folder first, then resource
    ''' embedded in the assembly). A missing file or raised error is not blocking: text stays in
    ''' English (an empty table).
    ''' </summary>
    Private Function LoadTable(language As AppLanguage) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ' English never reads a file.
        If language = AppLanguage.English Then Return result
        Dim fileName As String = $"Strings-{LanguageCode(language)}.json"
        Try
            Dim filePath As String = IO.Path.Combine(AppContext.BaseDirectory, "Lang", fileName)
            Dim json As String = Nothing
            ' A file in the output folder takes precedence over the embedded resource of the same
            ' name.
            If IO.File.Exists(filePath) Then
                json = IO.File.ReadAllText(filePath)
            Else
                Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(fileName)
                    If stream IsNot Nothing Then
                        Using reader As New StreamReader(stream)
                            json = reader.ReadToEnd()
                        End Using
                    End If
                End Using
            End If
            If json Is Nothing Then
                Log.Warn($"Translations {fileName} not found in the program; text will show in English.")
                Return result
            End If
            ' Comments and trailing commas in the file are accepted.
            Dim opts As New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip, .AllowTrailingCommas = True}
            Using doc = JsonDocument.Parse(json, opts)
                For Each prop As JsonProperty In doc.RootElement.EnumerateObject()
                    ' Non-string values are skipped. For a repeated key the last value wins.
                    If prop.Value.ValueKind = JsonValueKind.String Then
                        result(prop.Name) = prop.Value.GetString()
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any read or parse error is logged and not thrown. Whatever was collected is
            ' returned, which is empty if parsing failed.
            Log.Warn($"Could not load translations {fileName}: {ex.Message}")
        End Try
        Return result
    End Function

End Module
