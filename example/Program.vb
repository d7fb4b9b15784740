' Does the game's part for SupermanV: creates the script, then reads commands from standard input,
' one a line (see README.md), and feeds the script keys and frames through the stand-in in stubs/.
Module Program
    Sub Main()
        Dim script As New SupermanV()
        Dim line As String = Console.ReadLine()
        ' ReadLine gives Nothing at the end of input, which ends the loop.
        Do While line IsNot Nothing
            Try
                ' RemoveEmptyEntries lets words be split by several spaces. A blank line gives no
                ' words, so words(0) throws and the line is reported.
                Run(script, line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                ' Any failing command is reported here and reading goes on, whether it has an
                ' unknown name, a missing word, a bad number or an unknown handle.
                Console.WriteLine("not understood: " & line & " (" & ex.Message & ")")
            End Try
            ' The subtitle is printed once and then cleared, so it appears again only if the
            ' script shows one anew.
            If UI.Subtitle IsNot Nothing Then
                Console.WriteLine("subtitle: " & UI.Subtitle)
                UI.Subtitle = Nothing
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub Run(script As SupermanV, words As String())
        Select Case words(0)
            Case "down"
                script.PressKey([Enum].Parse(GetType(Keys), words(1), True))
            Case "up"
                script.ReleaseKey([Enum].Parse(GetType(Keys), words(1), True))
            Case "tick"
                ' The count defaults to 1. Each frame also sleeps, so tick 30 at 60 fps takes
                ' about 30 × 17 = 510 ms.
                For frame As Integer = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    script.NextFrame()
                Next
            Case "fps"
                Game.FPS = Number(words(1))
            Case "ped"
                ' The printed handle is how later set commands name the entity. Words 1 to 3 are
                ' its x, y and z.
                Console.WriteLine("ped " & World.CreatePed("a_m_y_hipster_01", Position(words, 1)).Handle)
            Case "vehicle"
                Console.WriteLine("vehicle " & World.CreateVehicle(If(words.Length > 4, words(4), "adder"), Position(words, 1)).Handle)
            Case "prop"
                Console.WriteLine("prop " & World.CreateProp("prop_bin_01a", Position(words, 1)).Handle)
            Case "set"
                Dim target As Entity = Find(words(1))
                ' The property name is matched ignoring case. A name that no public instance
                ' property has gives Nothing, and the next line then throws.
                Dim state As PropertyInfo = target.GetType().GetProperty(words(2), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                ' Entity states take player, a handle or none, and Vector3 states take three
                ' numbers. Other states are converted from the word, so set 2 health 50 gives
                ' Health 50.
                If GetType(Entity).IsAssignableFrom(state.PropertyType) Then
                    state.SetValue(target, If(words(3) = "none", Nothing, Find(words(3))))
                ElseIf state.PropertyType Is GetType(Vector3) Then
                    state.SetValue(target, Position(words, 3))
                Else
                    state.SetValue(target, Convert.ChangeType(words(3), state.PropertyType, CultureInfo.InvariantCulture))
                End If
            Case "camera"
                GameplayCamera.Position = Position(words, 1)
                ' Pitch and yaw come from words 4 and 5, and roll is always 0.
                GameplayCamera.Rotation = New Vector3(Number(words(4)), 0, Number(words(5)))
            Case "state"
                Console.WriteLine("player: " & Describe(Game.Player.Character))
                Console.WriteLine("camera: " & GameplayCamera.Position.ToString() & " rotation " & GameplayCamera.Rotation.ToString() &
                                  " shaking " & GameplayCamera.IsShaking & "; night vision " & Game.Nightvision & ", thermal vision " & Game.ThermalVision)
                For Each entity In World.Entities.Where(Function(e) e <> Game.Player.Character)
                    Console.WriteLine(entity.ToString() & ": " & Describe(entity))
                Next
                For Each nativeCall In Native.[Function].Calls
                    Console.WriteLine("native " & nativeCall.Item1.ToString() & "(" & String.Join(", ", nativeCall.Item2) & ")")
                Next
                For Each explosion In World.Explosions
                    Console.WriteLine("explosion " & explosion.Item1.ToString() & " at " & explosion.Item2.ToString())
                Next
                For Each marker In World.Markers
                    Console.WriteLine("marker " & marker.Item1.ToString() & " at " & marker.Item2.ToString())
                Next
                ' These lists are cleared once printed, so each state shows only what happened
                ' since the one before.
                Native.[Function].Calls.Clear()
                World.Explosions.Clear()
                World.Markers.Clear()
            Case Else
                Throw New ArgumentException("no such command")
        End Select
    End Sub

    Private Function Number(text As String) As Single
        Return Single.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Function Position(words As String(), first As Integer) As Vector3
        Return New Vector3(Number(words(first)), Number(words(first + 1)), Number(words(first + 2)))
    End Function

    Private Function Find(target As String) As Entity
        ' Any other word must be the number of an entity's handle, or else CInt or First throws.
        If target = "player" Then Return Game.Player.Character
        Return World.Entities.First(Function(e) e.Handle = CInt(target))
    End Function

    ' Every state of the entity, as Name=value.
    Private Function Describe(entity As Entity) As String
        Dim states As New List(Of String)
        For Each state In entity.GetType().GetProperties()
            Dim value As Object = state.GetValue(entity)
            ' Smashed windows and burst tyres are joined by spaces. Animation names already hold a
            ' space, so they are joined by & instead.
            If TypeOf value Is IEnumerable(Of Integer) Then value = String.Join(" ", CType(value, IEnumerable(Of Integer)))
            If TypeOf value Is IEnumerable(Of String) AndAlso Not TypeOf value Is String Then value = String.Join(" & ", CType(value, IEnumerable(Of String)))
            ' Tasks is skipped, as it would print only its type name. A state that is Nothing
            ' prints as Name= with nothing after it.
            If Not TypeOf value Is Tasks Then states.Add(state.Name & "=" & Convert.ToString(value, CultureInfo.InvariantCulture))
        Next
        Return String.Join(" ", states)
    End Function
End Module
