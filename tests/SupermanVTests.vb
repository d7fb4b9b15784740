' Each test starts the script as the game does, in a new world of the stand-in, and drives it with
' keys and frames. The tests share that world, so they stay in this one class and run one at a time.
Public Class SupermanVTests
    ''' <summary>
    ''' The settings file sits beside the assembly that holds SupermanV, with the same name and an
    ''' .ini extension. Start deletes it first, so each test sees only the settings it passes in, or
    ''' none at all.
    ''' </summary>
    Private Shared ReadOnly IniFile As String = Path.ChangeExtension(GetType(SupermanV).Assembly.Location, ".ini")

    ''' <summary>
    ''' When ini is Nothing no file exists, so the script has to write its defaults, as the first
    ''' test checks. FPS is pinned at 25 because the Space build-up for flight depends on the frame
    ''' rate.
    ''' </summary>
    Private Shared Function Start(Optional ini As String = Nothing) As SupermanV
        World.Reset()
        Game.FPS = 25
        File.Delete(IniFile)
        If ini IsNot Nothing Then File.WriteAllText(IniFile, ini)
        Return New SupermanV()
    End Function

    ''' <summary>
    ''' Each key gets a full KeyDown and KeyUp before the next key, with no frame in between. So any
    ''' effect checked right after a Press comes from the key handlers, not from a tick.
    ''' </summary>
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

    ' Space held down: the keyboard repeats its KeyDown.
    Private Shared Sub HoldSpace(script As SupermanV, repeats As Integer)
        ' Only KeyDown repeats and no KeyUp is sent, so the flight build-up keeps growing across
        ' the calls.
        For i = 1 To repeats
            script.PressKey(Keys.Space)
        Next
    End Sub

    Private Shared Function Character() As Ped
        Return Game.Player.Character
    End Function

    Private Shared Sub AssertNear(expected As Vector3, actual As Vector3)
        ' The 0.001 tolerance absorbs float rounding in the vector math, and the message prints
        ' both vectors when they differ.
        Assert.True(expected.DistanceTo(actual) < 0.001, "expected " & expected.ToString() & ", got " & actual.ToString())
    End Sub

    <Fact>
    Public Sub SettingsDefaultsAreWrittenAndValuesInTheFileKept()
        ' With no file present, the script writes every default key and value shown below.
        Start()
        Dim written As String = File.ReadAllText(IniFile)
        For Each line In {"[Main]", "Superman Key=L", "Superman Model=U_M_Y_ImpoRage", "Use Superman Model=1", "[General]",
                          "Thermal Vision Key=Z", "Night Vision Key=X", "Heat Vision Key=Q", "Maximun Sprint Speed=1.5"}
            Assert.Contains(line, written)
        Next

        ' The file's values win over the defaults: K replaces L, the model swap is off, and sprint
        ' speed becomes 3.
        Dim script = Start("[Main]" & vbLf & "Superman Key=K" & vbLf & "Use Superman Model=0" & vbLf & "[General]" & vbLf & "Maximun Sprint Speed=3" & vbLf)
        ' The key the file sets survives the defaults being written out, so the file is not
        ' overwritten with L.
        Assert.Contains("Superman Key=K", File.ReadAllText(IniFile))
        Press(script, Keys.L)
        Assert.False(script.SupermanOn)
        Press(script, Keys.K)
        Assert.Equal("SupermanV On", UI.Subtitle)
        Assert.Equal(New Model(PedHash.Michael).Hash, Character().Model.Hash)
        Character().IsSprinting = True
        script.NextFrame()
        ' The forward push equals the Maximun Sprint Speed value, 3 here against 1.5 in the
        ' default sprint test, plus a fixed -0.5 downward.
        AssertNear(New Vector3(0, 3, -0.5), Character().Force)
    End Sub
    <Fact>
    Public Sub ThermalAndNightVisionKeysToggleTheirOwnModeAndClearTheOther()
        Dim script = TurnOn()
        ' Vision modes are checked only after a frame, and switching to one mode clears the other.
        Press(script, Keys.Z)
        script.NextFrame()
        Assert.True(Game.ThermalVision)
        Assert.False(Game.Nightvision)
        Press(script, Keys.X)
        script.NextFrame()
        Assert.True(Game.Nightvision)
        Assert.False(Game.ThermalVision)
        ' Pressing X a second time turns night vision off rather than keeping it on.
        Press(script, Keys.X)
        script.NextFrame()
        Assert.False(Game.Nightvision)
    End Sub
    <Fact>
    Public Sub ToggleNeedsALivePlayerAndOffUndoesEverything()
        Dim script = Start()
        ' With a dead player the toggle is ignored completely: powers stay off and no subtitle is
        ' shown at all.
        Character().Health = 0
        Press(script, Keys.L)
        Assert.False(script.SupermanOn)
        Assert.Null(UI.Subtitle)

        Character().Health = 200
        Press(script, Keys.L)
        Assert.Equal("SupermanV On", UI.Subtitle)
        Assert.Equal(New Model("U_M_Y_ImpoRage").Hash, Character().Model.Hash)
        ' Turning on also stops the player from always dying on low health.
        Assert.False(Character().AlwaysDiesOnLowHealth)
        ' Heat vision and thermal vision are switched on first, so the off path has modes to undo.
        Press(script, Keys.Q, Keys.Z)
        script.NextFrame()
        Press(script, Keys.L)
        Assert.Equal("SupermanV Off", UI.Subtitle)
        Assert.Equal(New Model(PedHash.Michael).Hash, Character().Model.Hash)
        ' Turning off puts health and max health back at 100, not the 10000 the tick keeps while
        ' the powers are on.
        Assert.Equal(100, Character().Health)
        Assert.Equal(100, Character().MaxHealth)
        Assert.False(Character().IsInvincible OrElse Character().IsBulletProof OrElse Character().IsCollisionProof OrElse
                     Character().IsMeleeProof OrElse Character().IsFireProof OrElse Character().IsExplosionProof)
        Assert.False(script.HeatVisionOn OrElse script.ThermalVision)
    End Sub

    <Fact>
    Public Sub InvulnerabilityIsReappliedEachTick()
        Dim script = TurnOn()
        Character().Weapons.Count = 2
        Character().ShowsDamage = True
        Character().Health = 50
        ' A single tick overwrites the damaged state: health 50 becomes 10000, two weapons become
        ' none, and damage no longer shows.
        script.NextFrame()
        Assert.Equal(10000, Character().Health)
        Assert.Equal(10000, Character().MaxHealth)
        Assert.Equal(10000, Character().Armor)
        Assert.Equal(0, Character().Weapons.Count)
        Assert.False(Character().ShowsDamage)
        Assert.True(Character().IsInvincible AndAlso Character().IsBulletProof AndAlso Character().IsCollisionProof AndAlso
                    Character().IsMeleeProof AndAlso Character().IsFireProof AndAlso Character().IsExplosionProof)
    End Sub

    <Fact>
    Public Sub SuperSprintPushesThePlayerAndWhatItTouchesOnTheGroundOnly()
        Dim script = TurnOn()
        ' Only the ped 0.5 m away counts as touched; the one 5 m away must get no force at all.
        Dim touched = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(0.5, 0, 0))
        Dim farther = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(5, 0, 0))
        Character().IsSprinting = True
        script.NextFrame()
        AssertNear(New Vector3(0, 1.5, -0.5), Character().Force)
        ' The touched ped is pushed along its offset from the player, +X with a size of 8, and it
        ' ragdolls.
        AssertNear(New Vector3(8, 0, 0), touched.Force)
        Assert.True(touched.IsRagdoll)
        AssertNear(Vector3.Zero, farther.Force)
        ' Sprinting alone does not shake the camera; the shake appears only at a high flight speed
        ' further down.
        Assert.False(GameplayCamera.IsShaking)

        Character().IsInAir = True
        script.NextFrame()
        AssertNear(New Vector3(0, 1.5, -0.5), Character().Force)
    End Sub

    <Fact>
    Public Sub FlightTogglesOnceTheSpaceBuildUpPasses25()
        Dim script = TurnOn()
        ' At 25 FPS, three repeats are not enough and the fourth toggles flight on. At 50 FPS it
        ' takes the seventh repeat.
        HoldSpace(script, 3)
        Assert.False(script.FlightOn)
        script.PressKey(Keys.Space)
        Assert.True(script.FlightOn)
        Assert.Equal("Flight On", UI.Subtitle)

        ' At 50 FPS a step is 5, and 25 is not enough.
        Game.FPS = 50
        ' A high speed is set so the test can show that turning flight off resets FlightSpeed to
        ' 1.
        script.FlightSpeed = 300
        HoldSpace(script, 6)
        Assert.True(script.FlightOn)
        script.PressKey(Keys.Space)
        Assert.False(script.FlightOn)
        Assert.Equal("Flight Off", UI.Subtitle)
        Assert.Equal(1, script.FlightSpeed)
    End Sub

    <Fact>
    Public Sub FlightHoversFollowsTheCameraAndTakesTheFlightKeys()
        Dim script = TurnOn()
        HoldSpace(script, 4)
        script.ReleaseKey(Keys.Space)
        ' With the camera yawed 90 degrees, the next frame zeroes velocity, turns gravity off,
        ' copies the camera yaw to the player and pushes along that heading: (-1, 0, 0) at speed
        ' 1.
        GameplayCamera.Rotation = New Vector3(0, 0, 90)
        Character().Velocity = New Vector3(1, 1, 1)
        script.NextFrame()
        AssertNear(Vector3.Zero, Character().Velocity)
        Assert.False(Character().HasGravity)
        AssertNear(New Vector3(0, 0, 90), Character().Rotation)
        AssertNear(New Vector3(-1, 0, 0), Character().Force)
        Assert.Equal("Flight Speed:  1", UI.Subtitle)
        ' While C is held the player keeps the old heading, 90, even though the camera turns to
        ' 180.
        script.PressKey(Keys.C)
        GameplayCamera.Rotation = New Vector3(0, 0, 180)
        script.NextFrame()
        AssertNear(New Vector3(0, 0, 90), Character().Rotation)
        script.ReleaseKey(Keys.C)

        script.PressKey(Keys.W)
        ' The W animation starts on KeyDown, before any frame runs.
        Assert.Contains("move_clown@generic idle", Character().Animations)
        script.NextFrame()
        script.NextFrame()
        script.ReleaseKey(Keys.W)
        ' Two W frames raise the speed from 1 to 11, so W adds 5 per frame.
        Assert.Equal(11, script.FlightSpeed)

        ' FlightMovementSpeed fell to 0 on the first frame, so D ramps 1, 2; it falls back while no key acts.
        script.PressKey(Keys.D)
        script.NextFrame()
        script.NextFrame()
        AssertNear(New Vector3(3, 0, 4), Character().RelativeForce)
        script.FlightSpeed = 251
        script.NextFrame()
        AssertNear(New Vector3(3, 0, 4), Character().RelativeForce)
        script.ReleaseKey(Keys.D)

        script.PressKey(Keys.S)
        script.NextFrame()
        ' One S frame lowers 251 to 241, so S takes 10 per frame. CapsLock then drops the speed to
        ' 0 at once on KeyDown.
        Assert.Equal(241, script.FlightSpeed)
        script.PressKey(Keys.CapsLock)
        Assert.Equal(0, script.FlightSpeed)
        script.NextFrame()
        AssertNear(New Vector3(3, -2, 6), Character().RelativeForce)
        script.ReleaseKey(Keys.S)

        script.FlightSpeed = 751
        script.NextFrame()
        ' At 751 the flight speed is high enough to shake the camera.
        Assert.True(GameplayCamera.IsShaking)
    End Sub

    <Fact>
    Public Sub HeatVisionBurnsWhereTheCameraLooksButNeverExplodesThePlayer()
        Dim script = TurnOn()
        ' The car is 10 m ahead along +Y at camera height, so the gaze ray from (0, 0, 1) meets
        ' it.
        Dim car = World.CreateVehicle(New Model("adder"), New Vector3(0, 10, 1))
        GameplayCamera.Position = New Vector3(0, 0, 1)
        Press(script, Keys.Q)
        Assert.Equal("Heat Vision On", UI.Subtitle)
        ' The native call log is cleared so the DRAW_LINE count covers only the next two frames: 4
        ' lines, two per frame.
        Native.Function.Calls.Clear()
        script.NextFrame()
        script.NextFrame()
        Assert.Equal(4, Native.Function.Calls.Where(Function(c) c.Item1 = Native.Hash.DRAW_LINE).Count())
        Assert.NotEmpty(World.Markers)
        Assert.NotEmpty(World.Explosions)
        Assert.Equal({0, 1, 2, 3, 4}, car.SmashedWindows.Take(5))
        Assert.Equal({0, 1, 2, 3, 4}, car.BurstTyres.Take(5))
        Assert.True(car.EngineHealth <= 985)
        ' The burn also pushes the car away along +Y, on top of smashing windows, bursting tyres
        ' and wearing down the engine.
        Assert.True(car.Force.Y > 0)

        ' Now the ray meets the player first: fire, but no explosion.
        GameplayCamera.Position = New Vector3(0.5, -5, 0)
        ' Explosions are cleared so the empty check below reflects only the frames where the ray
        ' meets the player first.
        World.Explosions.Clear()
        Native.Function.Calls.Clear()
        script.NextFrame()
        script.NextFrame()
        Assert.Empty(World.Explosions)
        Assert.Contains(Native.Function.Calls, Function(c) c.Item1 = Native.Hash.START_SCRIPT_FIRE)
    End Sub

    <Fact>
    Public Sub HitVehicleExplodesItOnlyBelowMinus2000EngineHealth()
        ' HitVehicle is called directly without the powers being on, so it does not depend on the
        ' toggle.
        Dim script = Start()
        Dim car = World.CreateVehicle(New Model("adder"), New Vector3(0, 10, 0))
        car.EngineHealth = -2000
        ' At -2000 the car is not yet below -2000, so this hit only takes 15 off, leaving -2015.
        ' The second hit finds -2015 and destroys the car.
        script.HitVehicle(car)
        Assert.False(car.IsDead)
        Assert.Equal(-2015, car.EngineHealth)
        script.HitVehicle(car)
        Assert.True(car.IsDead)
    End Sub

    <Fact>
    Public Sub PeopleAreGrabbedMovedDroppedAndThrown()
        Dim script = TurnOn()
        Dim victim = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(1, 0, 0))
        Press(script, Keys.E)
        ' The first E attaches the ped to one bone of the player; a second E moves it to another
        ' bone.
        Assert.True(victim.IsAttachedTo(Character()))
        Assert.Equal(64112, victim.AttachedBone)
        Press(script, Keys.E)
        Assert.Equal(4185, victim.AttachedBone)
        Press(script, Keys.F)
        Assert.False(victim.IsAttached)

        Press(script, Keys.E)
        ' A throw follows the camera: yaw 90 sends the victim along (-150, 0, 0). It also ragdolls
        ' the victim and sets its health to -100.
        GameplayCamera.Rotation = New Vector3(0, 0, 90)
        Press(script, Keys.T)
        Assert.False(victim.IsAttached)
        AssertNear(New Vector3(-150, 0, 0), victim.Force)
        Assert.True(victim.IsRagdoll)
        Assert.Equal(-100, victim.Health)
    End Sub

    <Fact>
    Public Sub VehiclesAreLiftedCarriedDroppedAndThrown()
        Dim script = TurnOn()
        Dim car = World.CreateVehicle(New Model("adder"), New Vector3(2, 0, 0))
        Press(script, Keys.E)
        Assert.True(car.IsAttachedTo(Character()))
        ' A carried car rides 1.2 above the player with its collision off, and the next frame
        ' plays the lift animation.
        AssertNear(New Vector3(0, 0, 1.2), car.AttachOffset)
        Assert.False(car.HasCollision)
        script.NextFrame()
        Assert.Contains("rcmpaparazzo_4 lift_hands_in_air_loop", Character().Animations)

        ' The car is flipped before the drop, and F rights it, turns collision back on and pushes
        ' it along (0, 5, 0).
        car.Rotation = New Vector3(0, 180, 0)
        Press(script, Keys.F)
        Assert.False(car.IsAttached)
        Assert.True(car.HasCollision)
        Assert.False(car.IsUpsideDown)
        AssertNear(New Vector3(0, 5, 0), car.Force)

        ' The car is removed so the next E finds the bike instead. The bike rides only 1 above the
        ' player and is thrown with 100 along the default camera heading.
        World.Entities.Remove(car)
        Dim bike = World.CreateVehicle(New Model("bati"), New Vector3(0, -1, 0))
        Press(script, Keys.E)
        AssertNear(New Vector3(0, 0, 1), bike.AttachOffset)
        Press(script, Keys.T)
        Assert.False(bike.IsAttached)
        AssertNear(New Vector3(0, 100, 0), bike.Force)
        Assert.True(bike.HasCollision)

        ' The plane the player sits in is never lifted.
        World.Entities.Remove(bike)
        Dim plane = World.CreateVehicle(New Model("lazer"), New Vector3(0, 1, 0))
        Character().CurrentVehicle = plane
        Press(script, Keys.E)
        Assert.False(plane.IsAttached)
    End Sub

    <Fact>
    Public Sub SuperMeleeKicksWhatThePlayerDamaged()
        Dim script = Start()
        ' Only entities whose LastDamager is the player get kicked; the prop above the player has
        ' none and must stay still.
        Dim victim = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(1, 0, 0))
        Dim flying = World.CreateVehicle(New Model("adder"), New Vector3(0, 2, 0))
        Dim parked = World.CreateVehicle(New Model("adder"), New Vector3(0, -2, 0))
        Dim crate = World.CreateProp(New Model("prop_box_wood02a"), New Vector3(-1, 0, 0))
        Dim untouched = World.CreateProp(New Model("prop_box_wood02a"), New Vector3(0, 0, 1))
        flying.IsInAir = True
        flying.Speed = 25
        ' The powers are turned on only after the entities exist.
        Press(script, Keys.L)
        For Each hit As Entity In {victim, flying, parked, crate}
            hit.LastDamager = Character()
        Next
        Character().IsInMeleeCombat = True
        script.NextFrame()
        Assert.True(victim.IsRagdoll)
        Assert.Equal(-100, victim.Health)
        ' The victim sits at +X yet is pushed along +Y, so the kick's direction does not come from
        ' the victim's offset from the player.
        AssertNear(New Vector3(0, 250, 0), victim.Force)
        ' Both cars get the same 45 push, but only the one in the air at speed 25 is destroyed.
        Assert.True(flying.IsDead)
        AssertNear(New Vector3(0, 45, 0), flying.Force)
        Assert.False(parked.IsDead)
        AssertNear(New Vector3(0, 45, 0), parked.Force)
        AssertNear(New Vector3(0, 100, 0), crate.Force)
        AssertNear(Vector3.Zero, untouched.Force)
        ' LastDamager is cleared on every kicked entity.
        Assert.True({victim, flying, parked, crate}.All(Function(hit) hit.LastDamager Is Nothing))
    End Sub

    <Fact>
    Public Sub RagdollRecoveryStandsThePlayerUp()
        Dim script = TurnOn()
        ' One frame runs before the ragdoll starts, and one frame alone does not recover the
        ' player.
        script.NextFrame()
        Character().IsRagdoll = True
        script.NextFrame()
        Assert.True(Character().IsRagdoll)
        ' Recovery waits on wall-clock time rather than a count of frames, so the test sleeps 700
        ' ms before the frame that stands the player up.
        Threading.Thread.Sleep(700)
        script.NextFrame()
        Assert.False(Character().IsRagdoll)

        ' A falling ragdoll is cleared only under 5 m above ground.
        Character().IsRagdoll = True
        Character().IsFalling = True
        Character().HeightAboveGround = 10
        script.NextFrame()
        Assert.True(Character().IsRagdoll)
        Character().HeightAboveGround = 4
        script.NextFrame()
        Assert.False(Character().IsRagdoll)
    End Sub
End Class
