' Stand-in for the game's script API (the game can't be had here): the script base class and its
' settings file. PressKey, ReleaseKey and NextFrame are the game's side, which raises the events.
Namespace GTA
    Public MustInherit Class Script
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event Tick As EventHandler

        Public Property Interval As Integer
        ' <assembly name>.ini beside the script's assembly.
        Public ReadOnly Property Settings As ScriptSettings =
            ScriptSettings.Load(Path.ChangeExtension(Me.GetType().Assembly.Location, ".ini"))

        ' The game goes on while the script waits, so real time passes.
        Public Shared Sub Wait(ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Public Sub PressKey(key As Keys)
            Game.KeysHeld.Add(key)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Public Sub ReleaseKey(key As Keys)
            Game.KeysHeld.Remove(key)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        ' One frame: a Tick, then a frame's time at Game.FPS.
        Public Sub NextFrame()
            RaiseEvent Tick(Me, EventArgs.Empty)
            Threading.Thread.Sleep(CInt(1000 / Game.FPS))
        End Sub
    End Class

    ' An ini file: [section] lines, then name=value lines.
    Public NotInheritable Class ScriptSettings
        Private ReadOnly fileName As String
        Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Private Sub New(fileName As String)
            Me.fileName = fileName
        End Sub

        Public Shared Function Load(fileName As String) As ScriptSettings
            Dim settings As New ScriptSettings(fileName)
            Dim section As String = ""
            If File.Exists(fileName) Then
                For Each line As String In File.ReadAllLines(fileName)
                    line = line.Trim()
                    Dim equals As Integer = line.IndexOf("="c)
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        section = line.Substring(1, line.Length - 2)
                    ElseIf equals > 0 Then
                        settings.SetValue(section, line.Substring(0, equals).Trim(), line.Substring(equals + 1).Trim())
                    End If
                Next
            End If
            Return settings
        End Function

        Public Function GetValue(section As String, name As String) As String
            Dim values As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If sections.TryGetValue(section, values) AndAlso values.TryGetValue(name, value) Then Return value
            Return ""
        End Function

        ' Enums by name, numbers in the invariant culture; the default when missing or unreadable.
        Public Function GetValue(Of T)(section As String, name As String, defaultValue As T) As T
            Dim value As String = GetValue(section, name)
            If value = "" Then Return defaultValue
            Try
                If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), value, True), T)
                Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return defaultValue
            End Try
        End Function

        Public Sub SetValue(Of T)(section As String, name As String, value As T)
            If Not sections.ContainsKey(section) Then
                sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If
            sections(section)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each section In sections
                lines.Add("[" & section.Key & "]")
                For Each value In section.Value
                    lines.Add(value.Key & "=" & value.Value)
                Next
            Next
            File.WriteAllLines(fileName, lines)
        End Sub
    End Class
End Namespace
