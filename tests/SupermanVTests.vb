' Each test starts the script as the game does, in a new world of the stand-in, and drives it with
' keys and frames. The tests share that world, so they stay in this one class and run one at a time.
Public Class SupermanVTests
    Private Shared ReadOnly IniFile As String = Path.ChangeExtension(GetType(SupermanV).Assembly.Location, ".ini")

    Private Shared Function Start(Optional ini As String = Nothing) As SupermanV
        World.Reset()
        Game.FPS = 25
        File.Delete(IniFile)
        If ini IsNot Nothing Then File.WriteAllText(IniFile, ini)
        Return New SupermanV()
    End Function

    Private Shared Sub Press(script As SupermanV, ParamArray keys As Keys())
        For Each key In keys
            script.PressKey(key)
            script.ReleaseKey(key)
        Next
    End Sub

    ' Starts the script and turns the powers on with the Superman Key.
    Private Shared Function TurnOn() As SupermanV
        Dim script = Start()
        Press(script, Keys.L)
        Return script
    End Function

    Private Shared Function Character() As Ped
        Return Game.Player.Character
    End Function

    Private Shared Sub AssertNear(expected As Vector3, actual As Vector3)
        Assert.True(expected.DistanceTo(actual) < 0.001, "expected " & expected.ToString() & ", got " & actual.ToString())
    End Sub

    <Fact>
    Public Sub SettingsDefaultsAreWrittenAndValuesInTheFileKept()
        Start()
        Dim written As String = File.ReadAllText(IniFile)
        For Each line In {"[Main]", "Superman Key=L", "Superman Model=U_M_Y_ImpoRage", "Use Superman Model=1", "[General]",
                          "Thermal Vision Key=Z", "Night Vision Key=X", "Heat Vision Key=Q", "Maximun Sprint Speed=1.5"}
            Assert.Contains(line, written)
        Next

        Dim script = Start("[Main]" & vbLf & "Superman Key=K" & vbLf & "Use Superman Model=0" & vbLf & "[General]" & vbLf & "Maximun Sprint Speed=3" & vbLf)
        Assert.Contains("Superman Key=K", File.ReadAllText(IniFile))
        Press(script, Keys.L)
        Assert.False(script.SupermanOn)
        Press(script, Keys.K)
        Assert.Equal("SupermanV On", UI.Subtitle)
        Assert.Equal(New Model(PedHash.Michael).Hash, Character().Model.Hash)
        Character().IsSprinting = True
        script.NextFrame()
        AssertNear(New Vector3(0, 3, -0.5), Character().Force)
    End Sub
    <Fact>
    Public Sub ThermalAndNightVisionKeysToggleTheirOwnModeAndClearTheOther()
        Dim script = TurnOn()
        Press(script, Keys.Z)
        script.NextFrame()
        Assert.True(Game.ThermalVision)
        Assert.False(Game.Nightvision)
        Press(script, Keys.X)
        script.NextFrame()
        Assert.True(Game.Nightvision)
        Assert.False(Game.ThermalVision)
        Press(script, Keys.X)
        script.NextFrame()
        Assert.False(Game.Nightvision)
    End Sub
End Class
