' Converts an object's public instance fields to and from an indented JSON object keyed by field
' name, and writes settings text through a temporary file. Write turns each field into a node
' through ToNode. Read starts from a fresh instance so its initializers supply the defaults, then
' overwrites only the fields that the JSON names, converting each through FromNode. The two
' converters share the invariant culture and one text form for dates, enums, colours and
' rectangles, so FromNode has to accept whatever ToNode produces. SetAsideDamagedFile renames an
' unreadable file out of the way of the next save.
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>Reads and writes settings files with System.Text.Json for every
''' plain field of the given class, so new settings need no extra code here.</summary>
Public NotInheritable Class SettingsJson
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Private Sub New()
    End Sub

    Public Shared Function Write(ByVal obj As Object) As String
        Dim node As New JsonObject()
        ' Properties and shared members are skipped, and a field holding Nothing is written as
        ' JSON null.
        For Each f As Reflection.FieldInfo In obj.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            node(f.Name) = ToNode(f.GetValue(obj))
        Next
        Return node.ToJsonString(New JsonSerializerOptions() With {
            .WriteIndented = True,
            .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Function

    Public Shared Function Read(Of T As New)(ByVal json As String) As T
        Dim obj As T = New T()
        ' Comments and trailing commas are tolerated so hand-edited files still load. Text that is
        ' not JSON throws here for the caller to handle, while valid JSON that is not an object,
        ' such as [], yields all defaults.
        Dim node As JsonObject = TryCast(JsonNode.Parse(json, Nothing,
            New JsonDocumentOptions() With {.AllowTrailingCommas = True,
                                            .CommentHandling = JsonCommentHandling.Skip}), JsonObject)
        If node Is Nothing Then Return obj
        ' Held as Object so SetValue changes the same boxed instance that is later returned. This
        ' still holds if T is a structure, where setting fields on a fresh copy would otherwise be
        ' lost.
        Dim target As Object = obj
        For Each f As Reflection.FieldInfo In GetType(T).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            Dim v As JsonNode = Nothing
            ' A missing key and an explicit null both leave the field at its default.
            If Not node.TryGetPropertyValue(f.Name, v) OrElse v Is Nothing Then Continue For
            Try
                Dim value As Object = FromNode(v, f.FieldType)
                ' Nothing comes back for a field type that FromNode does not handle, and that
                ' field keeps its default too.
                If value IsNot Nothing Then f.SetValue(target, value)
            Catch ex As Exception
                ' A bad value costs only its own field; the loop goes on and the remaining fields
                ' still load.
                Log.Warn(String.Format("Settings value '{0}' ignored: {1}", f.Name, ex.Message))
            End Try
        Next
        Return CType(target, T)
    End Function

    ''' <summary>Write text to path atomically so a crash cannot leave it half-written.</summary>
    Public Shared Sub WriteFileSafely(ByVal path As String, ByVal text As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' A leftover .tmp from an earlier interrupted write is simply overwritten by WriteAllText.
        Dim temp As String = path & ".tmp"
        IO.File.WriteAllText(temp, text)
        If IO.File.Exists(path) Then
            ' File.Replace needs an existing destination, so a first save takes the Move branch
            ' instead; Nothing means no backup copy is kept.
            IO.File.Replace(temp, path, Nothing)
        Else
            IO.File.Move(temp, path)
        End If
    End Sub

    ''' <summary>Reached only when a settings file cannot be parsed: set the file aside and go
    ''' on rather than losing it to the next save.</summary>
    Public Shared Sub SetAsideDamagedFile(ByVal path As String, ByVal ex As Exception)
        Log.Error("Damaged settings file " & path, ex)
        Try
            Dim copy As String = path & "." &
                Date.Now.ToString("yyyyMMdd-HHmmss", Inv) & ".bak"
            IO.File.Move(path, copy)
        Catch ex2 As Exception
            Log.Error("Could not set aside " & path, ex2)
        End Try
    End Sub

    Private Shared Function ToNode(ByVal v As Object) As JsonNode
        If v Is Nothing Then Return Nothing
        Select Case True
            Case TypeOf v Is String : Return JsonValue.Create(CStr(v))
            Case TypeOf v Is Boolean : Return JsonValue.Create(CBool(v))
            Case TypeOf v Is Integer : Return JsonValue.Create(CInt(v))
            Case TypeOf v Is Long : Return JsonValue.Create(CLng(v))
            Case TypeOf v Is Single : Return JsonValue.Create(CSng(v))
            Case TypeOf v Is Double : Return JsonValue.Create(CDbl(v))
            Case TypeOf v Is Decimal : Return JsonValue.Create(CDec(v))
            ' The "o" format keeps full precision and the Kind, which FromNode restores through
            ' RoundtripKind.
            Case TypeOf v Is DateTime : Return JsonValue.Create(CType(v, DateTime).ToString("o", Inv))
            Case TypeOf v Is [Enum] : Return JsonValue.Create(v.ToString())
            ' Written as eight hex digits of ARGB, so opaque red becomes #FFFF0000.
            Case TypeOf v Is Drawing.Color : Return JsonValue.Create("#" & CType(v, Drawing.Color).ToArgb().ToString("X8", Inv))
            Case TypeOf v Is Drawing.Rectangle
                Dim r As Drawing.Rectangle = CType(v, Drawing.Rectangle)
                ' Stored as X,Y,Width,Height, for example "10,20,800,600", the order FromNode
                ' rebuilds from.
                Return JsonValue.Create(String.Join(",", r.X, r.Y, r.Width, r.Height))
            ' Other types fall back to invariant text, but FromNode returns Nothing for them, so
            ' reading such a field keeps its default.
            Case Else : Return JsonValue.Create(Convert.ToString(v, Inv))
        End Select
    End Function

    Private Shared Function FromNode(ByVal node As JsonNode, ByVal type As Type) As Object
        ' String nodes give their unquoted text; any other node gives its raw JSON, such as 12.5
        ' or true.
        Dim raw As String = If(node.GetValueKind() = JsonValueKind.String,
                               node.GetValue(Of String)(), node.ToJsonString())
        If type Is GetType(String) Then Return raw
        If type Is GetType(Boolean) Then Return Boolean.Parse(raw)
        ' Going through Double accepts 3.0 or 1e2, and CInt rounds half to even, so 2.5 becomes 2.
        If type Is GetType(Integer) Then Return CInt(Double.Parse(raw, Inv))
        ' Long reads through Decimal, which keeps all of its digits where Double would round them.
        If type Is GetType(Long) Then Return CLng(Decimal.Parse(raw, Globalization.NumberStyles.Float, Inv))
        If type Is GetType(Single) Then Return Single.Parse(raw, Inv)
        If type Is GetType(Double) Then Return Double.Parse(raw, Inv)
        If type Is GetType(Decimal) Then Return Decimal.Parse(raw, Inv)
        If type Is GetType(DateTime) Then Return DateTime.Parse(raw, Inv, Globalization.DateTimeStyles.RoundtripKind)
        ' Matching ignores case, and a numeric string such as "1" parses to that value even when
        ' no member has it.
        If type.IsEnum Then Return [Enum].Parse(type, raw, True)
        If type Is GetType(Drawing.Color) Then
            If raw.StartsWith("#") Then
                Dim argb As UInteger = Convert.ToUInt32(raw.Substring(1), 16)
                ' Six hex digits (#RRGGBB) get full alpha added, so #336699 becomes FF336699,
                ' while eight digits keep their own alpha.
                If raw.Length = 7 Then argb = argb Or &HFF000000UI
                ' The bytes are reinterpreted because values above &H7FFFFFFF, which includes
                ' every opaque colour, would overflow a plain conversion to Integer.
                Return Drawing.Color.FromArgb(BitConverter.ToInt32(BitConverter.GetBytes(argb), 0))
            End If
            ' Known names such as Red resolve; an unknown name gives a colour with zero ARGB
            ' rather than an error.
            Return Drawing.Color.FromName(raw)
        End If
        If type Is GetType(Drawing.Rectangle) Then
            Dim n As Integer() = raw.Split(","c).Select(Function(x) Integer.Parse(x.Trim(), Inv)).ToArray()
            ' A count other than four parts gives Rectangle.Empty, but a part that is not an
            ' integer throws, and Read logs and skips it.
            Return If(n.Length = 4, New Drawing.Rectangle(n(0), n(1), n(2), n(3)), Drawing.Rectangle.Empty)
        End If
        Return Nothing
    End Function
End Class
