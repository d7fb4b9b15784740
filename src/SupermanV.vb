' Turns the player character into a superpowered version of itself, switched on and off with a
' configurable key, and drives every power from two event handlers. The KeyDown handler toggles
' the modes (powers, flight, heat vision, night or thermal vision) and runs grab, drop and throw
' actions on nearby peds and vehicles. The Tick handler applies the lasting effects each frame:
' health and proofs, sprint push, heat-vision beams and explosions, melee knockback, carry
' animation, ragdoll recovery and flight physics. Both handlers share the mode flags, FlightSpeed,
' FlightMovementSpeed, the startexp timer and the nearby-entity arrays. The animation dictionaries
' must be requested in the key handler before the playback checks that need them loaded will
' succeed.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports GTA.UI
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA.Control
Imports System
Imports System.Media
Imports System.IO
Imports System.Text


Public Class SupermanV
    Inherits Script
    Private Shared InactiveBool As Boolean = False
    ''' <summary>
    ''' Base step for intervalFix, which scales it by frame rate so the Space-hold counter grows at
    ''' a similar rate per second at any FPS.
    ''' </summary>
    Private Shared myInterval As Double = 10

    ''' <summary>
    ''' Master switch: almost every block in the Tick handler and the key handler's action blocks
    ''' check this first.
    ''' </summary>
    Public SupermanOn As Boolean = False
    ''' <summary>
    ''' While true, the Tick handler zeroes velocity, disables gravity and pushes the character
    ''' forward by FlightSpeed each tick; when false it restores gravity.
    ''' </summary>
    Public FlightOn As Boolean = False
    ''' <summary>
    ''' While true, the Tick handler raycasts from the camera each tick and draws beams to the hit
    ''' point, firing explosions at most once per expInterval.
    ''' </summary>
    Public HeatVisionOn As Boolean = False
    ''' <summary>
    ''' Set when a ped or vehicle is grabbed with E, cleared on drop (F) or throw (T).
    ''' </summary>
    Public IsAttached As Boolean
    ''' <summary>
    ''' True only for the duration of a throw sequence inside the key handler.
    ''' </summary>
    Public IsThrowing As Boolean
    ''' <summary>
    ''' Night and thermal vision are kept mutually exclusive by the key handler; the Tick handler
    ''' copies both flags into the game each tick.
    ''' </summary>
    Public NightVision As Boolean = False
    Public ThermalVision As Boolean = False
    Public UseSupermanModel As Boolean = False

    ''' <summary>
    ''' Forward force applied per flight tick. W raises it by 5 per tick, S lowers it by 10 to a
    ''' floor of 0, CapsLock zeroes it, and turning flight off resets it to 1.
    ''' </summary>
    Public FlightSpeed As Double = 1
    Public SprintSpeed As Double = 0.01
    ''' <summary>
    ''' Strafe and vertical force during flight. It rises by 1 per tick while A, D, Shift, Ctrl or
    ''' S-at-standstill is held, capped at 30, and falls by 1 per tick to 0 when none is held.
    ''' </summary>
    Public FlightMovementSpeed As Double = 1
    ''' <summary>
    ''' Speed bands for flight: at or below 250 the hover idle animation plays and strafing is
    ''' allowed; above 750 the freefall animation and camera shake start; between them the skydive
    ''' base pose is used.
    ''' </summary>
    Private speedSlow As Double = 250
    Private speedFast As Double = 750

    ''' <summary>
    ''' Minimum game-time gap in milliseconds between heat-vision bursts. If startexp is 1000, the
    ''' next burst fires once GameTime reaches 1010.
    ''' </summary>
    Public expInterval As Integer = 10
    Public startexp As Integer
    Private BreathForceIncrement As Double = 1
    ''' <summary>
    ''' Counts how long Space has been held across KeyDown events. Each event while Space is down
    ''' adds intervalFix(). At 25 FPS that adds 10, so the counter goes 10, 20, 30 and the fourth
    ''' event sees a value above 25 and toggles flight.
    ''' </summary>
    Private timeActivateDown As Double = 0
    Public TimesKeyPressed As Integer = 0
    Private timeWaitSearchTargets As Double = 0
    ''' <summary>
    ''' Scratch vector reused for melee knockback, rescaled per target type: 250 for peds, 45 for
    ''' vehicles, 100 for props.
    ''' </summary>
    Private VecKickForce As Vector3
    ''' <summary>
    ''' Throw impulse built from the camera direction: times 150 for peds and times 100 for
    ''' vehicles.
    ''' </summary>
    Public VecThrowForce As Vector3
    ''' <summary>
    ''' Last moment the character was seen not ragdolled; ragdoll recovery forces a stand-up once
    ''' more than 600 ms have passed since then.
    ''' </summary>
    Public TimeAux As Date
    ''' <summary>
    ''' Colour used for both heat-vision beam lines and the hit marker.
    ''' </summary>
    Public HeatCol As Color
    Public BreathCol As Color
    ''' <summary>
    ''' Vehicles within 3 units. Refilled by the key handler on each key event and again each tick
    ''' in the carry block.
    ''' </summary>
    Public pedClosestVehs() As GTA.Vehicle
    Private SupermanModel As Model
    Private MichaelModel As Model
    ''' <summary>
    ''' Peds within 2 units, filled only by the key handler; the Tick handler's melee block reuses
    ''' whatever list was gathered last.
    ''' </summary>
    Public pedClosestPeds() As Ped
    Public DashAllVeh() As GTA.Vehicle
    Private actualTarget As GTA.Vehicle = Nothing
    Private inifile As String
    Private SupermanKey As Integer
    Private ThermalVisionKey As Integer
    Private NightVisionKey As Integer
    Private HeatVisionKey As Integer
    Public rndAnim As New Random
    ''' <summary>
    ''' Multiplier on the forward vector for the sprint push force; the camera shakes during sprint
    ''' only when it is above 2.
    ''' </summary>
    Public MaximunSprintSpeed As Double

    ''' <summary>
    ''' Win32 INI reader: copies at most nSize characters of the value into the buffer, or the
    ''' default when the key or section is absent.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (
     ByVal lpAppName As String,
     ByVal lpKeyName As String,
     ByVal lpDefault As String,
     ByVal lpReturnedString As StringBuilder,
     ByVal nSize As Integer,
     ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Win32 INI writer: creates the section or key as needed and overwrites any existing value.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (
        ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpString As String,
        ByVal lpFileName As String) As Integer


    Public Sub New()
        ' Ticks are requested every 5 ms, so the per-tick increments in flight and health logic
        ' add up quickly.
        Interval = 5
        ' Each setting that is missing or empty is written with a default, and Save then persists
        ' them, so the settings file lists every option after the first run.
        If Not Settings.GetValue("Main", "Superman Key") <> "" Then
            Settings.SetValue("Main", "Superman Key", Keys.L)
        End If
        If Not Settings.GetValue("Main", "Superman Model") <> "" Then
            Settings.SetValue("Main", "Superman Model", "U_M_Y_ImpoRage")
        End If
        If Not Settings.GetValue("Main", "Use Superman Model") <> "" Then
            Settings.SetValue("Main", "Use Superman Model", "1")
        End If
        If Not Settings.GetValue("General", "Thermal Vision Key") <> "" Then
            Settings.SetValue("General", "Thermal Vision Key", Keys.Z)
        End If
        If Not Settings.GetValue("General", "Night Vision Key") <> "" Then
            Settings.SetValue("General", "Night Vision Key", Keys.X)
        End If
        If Not Settings.GetValue("General", "Heat Vision Key") <> "" Then
            Settings.SetValue("General", "Heat Vision Key", Keys.Q)
        End If
        If Not Settings.GetValue("General", "Maximun Sprint Speed") <> "" Then
            Settings.SetValue("General", "Maximun Sprint Speed", 1.5)
        End If
        Settings.Save()
        ' Values are read back after saving; the fallbacks here apply only if a key still cannot
        ' be found.
        SupermanKey = Settings.GetValue(Of Keys)("Main", "Superman Key", Keys.L)
        SupermanModel = CType(Settings.GetValue("Main", "Superman Model", "U_M_Y_ImpoRage"), Model)
        UseSupermanModel = CBool(Settings.GetValue("Main", "Use Superman Model", "1"))
        ThermalVisionKey = Settings.GetValue(Of Keys)("General", "Thermal Vision Key", Keys.X)
        NightVisionKey = Settings.GetValue(Of Keys)("General", "Night Vision Key", Keys.Z)
        HeatVisionKey = Settings.GetValue(Of Keys)("General", "Heat Vision Key", Keys.Q)
        MaximunSprintSpeed = Settings.GetValue(Of Double)("General", "Maximun Sprint Speed", 1.8)

        ' Opaque red for the heat beams; white is kept for breath effects.
        HeatCol = Color.FromArgb(255, 255, 0, 0)
        BreathCol = Color.FromArgb(255, 255, 255)

        ' Both models are requested up front, so the swap in the key handler, which waits 500 ms
        ' around SET_PLAYER_MODEL, has them available.
        MichaelModel = New Model(PedHash.Michael)
        SupermanModel.Request()
        MichaelModel.Request()


    End Sub


    ''' <summary>
    ''' Runs on every key press and executes several independent blocks in order: the power toggle,
    ''' vision toggles, flight toggle, heat vision toggle, grab/drop/throw on peds and then on
    ''' vehicles, and the flight animation choice. Wait calls inside it pause this script for their
    ''' duration.
    ''' </summary>
    Public Sub keyDownHandler(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown

        ' The toggle is refused while the player is dead, so powers can't be switched on a corpse.
        If e.KeyCode = SupermanKey AndAlso Not Game.Player.IsDead AndAlso Game.Player.Character.IsAlive Then
            SupermanOn = Not SupermanOn
            If SupermanOn Then
                ' The fade hides the model swap. The Try block swallows any failure from the swap,
                ' so the rest of the setup still runs.
                Game.FadeScreenOut(500)
                Try
                    Wait(500)
                    If UseSupermanModel Then
                        [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, SupermanModel.Hash)
                    End If
                    Wait(500)
                Catch
                End Try
                ' Clearing tasks after the swap stops the new model from keeping the old model's
                ' in-progress animation.
                Game.Player.Character.Task.ClearAllImmediately()
                Game.Player.Character.AlwaysDiesOnLowHealth = False
                Game.Player.Character.HasCollision = True
                Game.Player.Character.FreezePosition = False
                ' Natives addressed by raw hash; the off branch later calls the last two again
                ' with False to undo them.
                [Function].Call(CType(1028689870813569457UL, Hash), Game.Player.Character, 250.0)
                [Function].Call(CType(2980682187891773776UL, Hash), Game.Player.Character, True)
                [Function].Call(CType(763475691609175112UL, Hash), Game.Player.Character, True)
                Game.FadeScreenIn(500)
                Wait(1000)
                ShowSubtitle("SupermanV On", 2000)
            Else
                ' The off branch puts the character back to normal: health 100, every proof
                ' cleared, ragdoll enabled, and the mode flags reset so the Tick handler stops its
                ' flight and heat-vision effects.
                Game.FadeScreenOut(500)
                Try
                    Wait(500)
                    If UseSupermanModel Then
                        [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, MichaelModel.Hash)
                    End If
                    Wait(500)
                Catch
                End Try
                Game.Player.Character.Task.ClearAllImmediately()
                Game.Player.Character.MaxHealth = 100
                Game.Player.Character.Health = 100
                If GameplayCamera.IsShaking = True Then
                    GameplayCamera.StopShaking()
                End If
                Game.Player.Character.FreezePosition = False
                Game.Player.Character.AlwaysDiesOnLowHealth = True
                Game.Player.Character.IsInvincible = False
                Game.Player.Character.DiesInstantlyInWater = False
                Game.Player.Character.DrownsInWater = True
                [Function].Call(Hash.SET_ENTITY_PROOFS, Game.Player.Character, False, False, False, False, False, False, False, False)
                Game.Player.Character.IsBulletProof = False
                Game.Player.Character.IsCollisionProof = False
                Game.Player.Character.IsMeleeProof = False
                Game.Player.Character.IsFireProof = False
                Game.Player.Character.IsExplosionProof = False
                Game.Player.Character.CanRagdoll = True
                Game.Player.CanControlRagdoll = False
                Game.Player.Character.HasCollision = True
                Game.Player.Character.IsOnlyDamagedByPlayer = False
                ' Reverses the two raw-hash calls made with True when the powers were switched on.
                [Function].Call(CType(2980682187891773776UL, Hash), Game.Player.Character, False)
                [Function].Call(CType(763475691609175112UL, Hash), Game.Player.Character, False)
                ' Clearing FlightOn makes the next tick turn gravity back on and stop the camera
                ' shake.
                If FlightOn Then
                    FlightOn = False
                End If
                If HeatVisionOn Then
                    HeatVisionOn = False
                End If
                If ThermalVision Then
                    ThermalVision = False
                End If
                If NightVision Then
                    NightVision = False
                End If
                Game.FadeScreenIn(500)
                Wait(1000)
                ShowSubtitle("SupermanV Off", 2000)

            End If
        End If

        If SupermanOn Then
            ' Switching one vision mode on forces the other off, so at most one filter is active.
            If e.KeyCode = NightVisionKey Then
                NightVision = Not NightVision
                If ThermalVision Then
                    ThermalVision = Not ThermalVision
                End If
            End If
            If e.KeyCode = ThermalVisionKey Then
                ThermalVision = Not ThermalVision
                If NightVision Then
                    NightVision = Not NightVision
                End If
            End If
        End If

        ' Space is polled with IsKeyPressed instead of e.KeyCode, so any KeyDown event, including
        ' auto-repeats, counts toward the hold while Space is down. An event with Space released
        ' resets the counter.
        If SupermanOn AndAlso Not Game.Player.Character.IsInVehicle Then
            If Game.IsKeyPressed(Keys.Space) Then
                If timeActivateDown > 25 Then
                    FlightOn = Not FlightOn
                    ' Flight needs these three animation dictionaries; the animation block at the
                    ' end of this handler plays them only after HAS_ANIM_DICT_LOADED reports them
                    ' ready.
                    If FlightOn Then
                        If Game.Player.Character.IsFalling OrElse Not Game.Player.Character.IsIdle Then
                            ' A falling or moving character is snapped out of its current task so
                            ' the flight pose can take over.
                            Game.Player.Character.Task.ClearAllImmediately()
                        End If
                        ShowSubtitle("Flight On", 2000)
                        [Function].Call(Hash.REQUEST_ANIM_DICT, "move_clown@generic")
                        [Function].Call(Hash.REQUEST_ANIM_DICT, "skydive@base")
                        [Function].Call(Hash.REQUEST_ANIM_DICT, "skydive@freefall")
                    Else
                        ' Landing clears all three flight animations and resets both speeds, so
                        ' the next flight starts from a speed of 1.
                        Game.Player.Character.Task.ClearAnimation("move_clown@generic", "idle")
                        Game.Player.Character.Task.ClearAnimation("skydive@base", "free_idle")
                        Game.Player.Character.Task.ClearAnimation("skydive@freefall", "free_forward")
                        Game.Player.CanControlRagdoll = False
                        ShowSubtitle("Flight Off", 2000)
                        FlightSpeed = 1
                        FlightMovementSpeed = 1
                    End If
                    timeActivateDown = 0
                Else
                    timeActivateDown += intervalFix()
                End If
            Else
                timeActivateDown = 0
            End If
        End If

        If SupermanOn AndAlso e.KeyCode = HeatVisionKey Then
            HeatVisionOn = Not HeatVisionOn
            If HeatVisionOn Then
                ShowSubtitle("Heat Vision On", 2000)
            Else
                Game.Player.Character.Task.ClearLookAt()
                ShowSubtitle("Heat Vision Off", 2000)
            End If
            ' Resetting the burst timer here makes the first heat-vision explosion wait a full
            ' expInterval after toggling.
            startexp = Game.GameTime
        End If


        If SupermanOn Then

            ' Radii of 3 and 2 units set how close a vehicle or ped must be to be grabbed.
            pedClosestVehs = World.GetNearbyVehicles(Game.Player.Character.Position, 3)
            pedClosestPeds = World.GetNearbyPeds(Game.Player.Character.Position, 2)

            For Each foundPed In pedClosestPeds
                ' Only live, on-foot peds other than the player can be grabbed or thrown.
                If foundPed.Exists AndAlso Not foundPed = Game.Player.Character AndAlso Not foundPed.IsInVehicle AndAlso foundPed.IsAlive Then
                    If e.KeyCode = Keys.E Then
                        ' E grabs the ped. A ped already held is moved to the other bone index, so
                        ' pressing E again switches between the two carry positions.
                        Game.Player.Character.Task.ClearAllImmediately()
                        Dim bone64112 As Bone = Game.Player.Character.GetBoneIndex(64112)
                        Dim bone4185 As Bone = Game.Player.Character.GetBoneIndex(4185)
                        ' The throw animation dictionary is requested at grab time so it has a
                        ' chance to load before T is pressed.
                        [Function].Call(Hash.REQUEST_ANIM_DICT, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str")
                        If foundPed.IsAttachedTo(Game.Player.Character) Then
                            foundPed.AttachTo(Game.Player.Character, bone4185)
                        Else
                            foundPed.AttachTo(Game.Player.Character, bone64112)
                        End If
                        If Not IsAttached Then
                            IsAttached = True
                        End If
                    End If
                    If foundPed.IsAttachedTo(Game.Player.Character) Then
                        ' F drops a held ped and releases it to the game's normal cleanup.
                        If e.KeyCode = Keys.F Then
                            If foundPed.IsAttachedTo(Game.Player.Character) Then
                                If foundPed.IsAttached Then
                                    foundPed.Detach()
                                End If
                                foundPed.MarkAsNoLongerNeeded()
                            End If
                            If IsAttached Then
                                IsAttached = False
                            End If
                        End If
                    End If
                    ' T runs the throw for every nearby ped, but only a ped actually attached is
                    ' launched; the freeze and flag resets happen either way.
                    If e.KeyCode = Keys.T Then
                        If FlightOn Then
                            ' Freezing in flight keeps the character still while the throw
                            ' animation plays.
                            Game.Player.Character.FreezePosition = True
                        End If
                        If IsAttached Then
                            IsAttached = False
                        End If
                        If Not IsThrowing Then
                            IsThrowing = True
                        End If
                        If foundPed.IsAttachedTo(Game.Player.Character) Then
                            Dim bone57005 As Bone = Game.Player.Character.GetBoneIndex(57005)
                            ' Facing the camera first makes the throw travel where the player is
                            ' looking.
                            Game.Player.Character.Rotation = GameplayCamera.Rotation
                            If foundPed.IsAttachedTo(Game.Player.Character) Then
                                foundPed.AttachTo(Game.Player.Character, bone57005)
                            End If
                            If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str") Then
                                If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 3) Then
                                    Game.Player.Character.Task.PlayAnimation("weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 8, -1, False, 0)
                                End If
                            End If

                            ' The 300 ms pause lets the throw animation wind up before the ped is
                            ' released.
                            Wait(300)
                            If foundPed.IsAttached Then
                                foundPed.Detach()
                            End If

                            foundPed.HasCollision = True
                            If Not foundPed.IsAttached Then

                                ' The impulse is the camera direction times 150; looking straight
                                ' ahead along Y gives (0, 150, 0).
                                VecThrowForce.X = GameplayCamera.Direction.X * 150
                                VecThrowForce.Y = GameplayCamera.Direction.Y * 150
                                VecThrowForce.Z = GameplayCamera.Direction.Z * 150

                                Game.Player.CanControlRagdoll = True
                                Game.Player.Character.CanRagdoll = False

                                ' The thrown ped ragdolls for 3000 ms and takes 300 damage. The
                                ' push is applied only if it is still within 15 units after the
                                ' pause.
                                [Function].Call(Hash.SET_PED_TO_RAGDOLL, foundPed, 3000, 3000, 0, 1, 1, 1)
                                foundPed.ApplyDamage(300)
                                If foundPed.Position.DistanceTo(Game.Player.Character.Position) < 15 Then
                                    foundPed.FreezePosition = False
                                    foundPed.ApplyForce(VecThrowForce)
                                End If

                            End If
                            ' After 1200 ms the throw is treated as done and the ped is handed
                            ' back to the game's cleanup.
                            Wait(1200)
                            If FlightOn Then
                                Game.Player.Character.FreezePosition = False
                            End If
                            foundPed.MarkAsNoLongerNeeded()
                        End If
                        If IsThrowing Then
                            IsThrowing = False
                        End If
                        Game.Player.Character.FreezePosition = False
                    End If
                End If
            Next

            ' Same grab, drop and throw controls for vehicles, skipping the one the player is
            ' sitting in.
            For Each foundVehicle In pedClosestVehs
                If foundVehicle.Exists AndAlso foundVehicle <> Game.Player.Character.CurrentVehicle Then
                    If foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 3 Then
                        ' Requested on every key event near a vehicle so the Tick handler can play
                        ' the overhead-lift animation while one is carried.
                        [Function].Call(Hash.REQUEST_ANIM_DICT, "rcmpaparazzo_4")
                        If e.KeyCode = Keys.E Then
                            ' Bone index 0 is the entity root. The vehicle sits 1 unit above it,
                            ' or 1.2 for anything that is not a bike or bicycle, and is turned to
                            ' match the player.
                            Dim bone0 As Bone = Game.Player.Character.GetBoneIndex(0)
                            [Function].Call(Hash.REQUEST_ANIM_DICT, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str")
                            Game.Player.CanControlRagdoll = True
                            Game.Player.Character.CanRagdoll = False
                            foundVehicle.Rotation = Game.Player.Character.Rotation
                            If foundVehicle.Model.IsBike OrElse foundVehicle.Model.IsBicycle Then
                                foundVehicle.AttachTo(Game.Player.Character, bone0, New Vector3(0, 0, 1), Vector3.Zero)
                            Else
                                foundVehicle.AttachTo(Game.Player.Character, bone0, New Vector3(0, 0, 1.2), Vector3.Zero)
                            End If

                            Wait(100)
                            foundVehicle.IsVisible = True
                            ' Collision stays off while the vehicle is carried and is turned back
                            ' on when it is dropped or thrown.
                            foundVehicle.HasCollision = False
                            If Not IsAttached Then
                                IsAttached = True
                            End If
                        End If
                        If foundVehicle.IsAttachedTo(Game.Player.Character) Then
                            ' F sets the vehicle down. It gets a small push forward unless it is
                            ' closer than 2 units, and an upside-down vehicle is set upright by
                            ' zeroing its rotation.
                            If e.KeyCode = Keys.F Then
                                If foundVehicle.IsAttachedTo(Game.Player.Character) Then
                                    Game.Player.Character.Task.ClearAnimation("rcmpaparazzo_4", "lift_hands_in_air_loop")
                                    If foundVehicle.IsAttached Then
                                        foundVehicle.Detach()
                                    End If
                                    If Not foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 2 Then
                                        foundVehicle.ApplyForce(Game.Player.Character.ForwardVector * 5)
                                    End If
                                    If foundVehicle.IsUpsideDown Then
                                        foundVehicle.Rotation = Vector3.Zero
                                    End If
                                    foundVehicle.HasCollision = True
                                    foundVehicle.MarkAsNoLongerNeeded()
                                End If
                                If IsAttached Then
                                    IsAttached = False
                                End If
                            End If
                        End If
                        ' The vehicle throw mirrors the ped throw with a weaker impulse (camera
                        ' direction times 100) and no ragdoll step.
                        If e.KeyCode = Keys.T Then
                            Game.Player.Character.Task.ClearAnimation("rcmpaparazzo_4", "lift_hands_in_air_loop")
                            If FlightOn Then
                                Game.Player.Character.FreezePosition = True
                            End If
                            Game.Player.Character.FreezePosition = True
                            If IsAttached Then
                                IsAttached = False
                            End If

                            If Not IsThrowing Then
                                IsThrowing = True
                            End If

                            If foundVehicle.IsAttachedTo(Game.Player.Character) Then
                                Game.Player.Character.Rotation = GameplayCamera.Rotation
                                If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str") Then
                                    If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 3) Then
                                        Game.Player.Character.Task.PlayAnimation("weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 8, -1, False, 0)
                                    End If
                                End If

                                Wait(300)
                                If foundVehicle.IsAttached Then
                                    foundVehicle.Detach()
                                End If

                                ' Raw-hash native called on the vehicle right after it is
                                ' detached.
                                [Function].Call(CType(8192198556078167562UL, Hash), foundVehicle, True)
                                If Not foundVehicle.IsAttached Then

                                    VecThrowForce.X = GameplayCamera.Direction.X * 100
                                    VecThrowForce.Y = GameplayCamera.Direction.Y * 100
                                    VecThrowForce.Z = GameplayCamera.Direction.Z * 100

                                    Game.Player.CanControlRagdoll = True
                                    Game.Player.Character.CanRagdoll = False
                                    ' A vehicle farther than 15 units after the pause gets its
                                    ' collision back but no throw force.
                                    If foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 15 Then
                                        foundVehicle.FreezePosition = False
                                        foundVehicle.HasCollision = True
                                        foundVehicle.ApplyForce(VecThrowForce)
                                    Else
                                        foundVehicle.HasCollision = True
                                    End If

                                    Wait(1200)
                                    If FlightOn Then
                                        Game.Player.Character.FreezePosition = False
                                    End If
                                    Game.Player.Character.FreezePosition = False

                                    foundVehicle.MarkAsNoLongerNeeded()
                                End If
                            End If
                            If IsThrowing Then
                                IsThrowing = False
                            End If
                            Game.Player.Character.FreezePosition = False
                        End If
                    End If
                End If
            Next
        End If

        ' Chooses the flight animation by speed band on each key event. For example, a FlightSpeed
        ' of 400 is above 250 and not above 750, so skydive@base free_idle plays.
        If SupermanOn Then
            If FlightOn Then
                ' R, melee combat or a stealth kill suspends the flight pose so those moves can
                ' animate; the else branch clears the first flight animation found playing.
                If Not e.KeyCode = Keys.R AndAlso Not Game.Player.Character.IsInMeleeCombat = True And Not Game.Player.Character.IsPerformingStealthKill Then
                    If FlightSpeed <= speedSlow Then
                        If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "move_clown@generic") Then
                            If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "move_clown@generic", "idle", 3) Then
                                Game.Player.Character.Task.PlayAnimation("move_clown@generic", "idle", 8, -1, True, 1)
                            End If
                        End If
                    ElseIf FlightSpeed > speedFast Then
                        If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "skydive@freefall") Then
                            If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "skydive@freefall", "free_forward", 3) Then
                                Game.Player.Character.Task.PlayAnimation("skydive@freefall", "free_forward", 8, -1, True, 1)
                            End If
                        End If
                    Else
                        If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "skydive@base") Then
                            If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "skydive@base", "free_idle", 3) Then
                                Game.Player.Character.Task.PlayAnimation("skydive@base", "free_idle", 8, -1, True, 1)
                            End If
                        End If
                    End If
                Else
                    If [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "move_clown@generic", "idle", 3) Then
                        Game.Player.Character.Task.ClearAnimation("move_clown@generic", "idle")
                    ElseIf [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "skydive@base", "free_idle", 3) Then
                        Game.Player.Character.Task.ClearAnimation("skydive@base", "free_idle")
                    ElseIf [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "skydive@freefall", "free_forward", 3) Then
                        Game.Player.Character.Task.ClearAnimation("skydive@freefall", "free_forward")
                    End If
                End If

                ' CapsLock stops the forward push immediately; strafing and vertical keys keep
                ' working.
                If e.KeyCode = Keys.CapsLock Then
                    FlightSpeed = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Casts a ray from the gameplay camera to a point 5000 units along its facing, using the -1
    ''' flag to test against every type. Returns Nothing if any step throws.
    ''' </summary>
    Public Function Cam_Raycast_Forward() As RaycastResult
        Try
            Dim cam_forward_loc As New GTA.Math.Vector3(RotToDir(NC_Get_Cam_Rotation).X * 5000, RotToDir(NC_Get_Cam_Rotation).Y * 5000, RotToDir(NC_Get_Cam_Rotation).Z * 5000)
            Return World.Raycast(NC_Get_Cam_Position, NC_Get_Cam_Position + cam_forward_loc, -1)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Converts a camera rotation in degrees to a unit direction, using X as pitch and Z as yaw:
    ''' (-sin yaw * |cos pitch|, cos yaw * |cos pitch|, sin pitch). A rotation of (0, 0, 0) gives
    ''' (0, 1, 0), and a pitch of 90 gives roughly (0, 0, 1), straight up. If conversion throws, it
    ''' falls through to the function's default return value.
    ''' </summary>
    Public Function RotToDir(ByVal Rot As Vector3) As Vector3
        Try
            Dim z As Double = CDbl(Rot.Z) * CSng(System.Math.PI / 180)
            Dim x As Double = CDbl(Rot.X) * CSng(System.Math.PI / 180)
            Dim cosPitch As Double = System.Math.Abs(System.Math.Cos(x))
            Return New Vector3(CType(-System.Math.Sin(z) * cosPitch, Single), CType(System.Math.Cos(z) * cosPitch, Single), CType(System.Math.Sin(x), Single))
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Camera position from the native; returns the zero vector if the call throws.
    ''' </summary>
    Public Function NC_Get_Cam_Position() As Vector3
        Try
            Return [Function].Call(Of Vector3)(Hash._GET_GAMEPLAY_CAM_COORD)
        Catch
        End Try

        Return New Vector3(0, 0, 0)
    End Function
    ''' <summary>
    ''' Camera rotation from the native using rotation order 0; returns the zero vector if the call
    ''' throws.
    ''' </summary>
    Public Function NC_Get_Cam_Rotation() As Vector3
        Try
            Return [Function].Call(Of Vector3)(Hash._GET_GAMEPLAY_CAM_ROT, 0)
        Catch
        End Try

        Return New Vector3(0, 0, 0)
    End Function

    Private Sub keyUpHandler(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp
    End Sub

    ''' <summary>
    ''' Runs every tick and applies the lasting effects in a fixed order: sprint push, health and
    ''' armour, proofs, heat vision, melee knockback, vehicle carry, ragdoll recovery and vision
    ''' filters, then flight. The flight blocks test FlightOn alone, so the gravity restore also
    ''' runs after the powers are switched off.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick

        ' The sprint boost applies only on the ground and outside ragdoll, so it never stacks with
        ' flight or falls.
        If SupermanOn AndAlso Not Game.Player.Character.IsRagdoll AndAlso Not Game.Player.Character.IsInAir Then
            If Game.Player.Character.IsSprinting Then
                SprintSpeed = MaximunSprintSpeed
                Game.Player.CanControlRagdoll = True
                Game.Player.Character.CanRagdoll = False


                ' Forward push scaled by MaximunSprintSpeed, plus a downward component of half the
                ' up vector's Z to keep the character grounded. With a forward vector of (0, 1,
                ' 0), an up Z of 1 and a speed of 1.5, the force is (0, 1.5, -0.5).
                Dim sprintForce As New Vector3
                sprintForce.X = CType((Game.Player.Character.ForwardVector.X * SprintSpeed), Single)
                sprintForce.Y = CType((Game.Player.Character.ForwardVector.Y * SprintSpeed), Single)
                sprintForce.Z = CType((Game.Player.Character.UpVector.Z * -0.5), Single)

                Game.Player.Character.ApplyForce(sprintForce)
                ' Raw-hash native called with 0 on every sprinting tick.
                [Function].Call(CType(8362644625630176081UL, Hash), 0)

                If SprintSpeed > 2 Then
                    If GameplayCamera.IsShaking = False Then
                        GameplayCamera.Shake(CameraShake.SkyDiving, 1)
                    End If
                Else
                    If GameplayCamera.IsShaking = True Then
                        GameplayCamera.StopShaking()
                    End If
                End If

                ' Anything within 30 units that is touching the sprinting player is pushed 8 units
                ' of force directly away from the player's centre, and peds are also ragdolled for
                ' 5 seconds.
                Dim nearbyEntities() As Entity = World.GetNearbyEntities(Game.Player.Character.Position, 30)
                For Each nearbyEntity As Entity In nearbyEntities
                    Dim pushDirection As Vector3 = Vector3.Normalize(nearbyEntity.Position - Game.Player.Character.Position)
                    If nearbyEntity <> Game.Player.Character AndAlso nearbyEntity <> Game.Player.Character.CurrentVehicle Then
                        If nearbyEntity.IsTouching(Game.Player.Character) Then
                            nearbyEntity.ApplyForce(pushDirection * 8.0F)
                            If [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_PED, nearbyEntity) Then
                                [Function].Call(Hash.SET_PED_CAN_RAGDOLL, nearbyEntity, True)
                                [Function].Call(Hash.SET_PED_TO_RAGDOLL, nearbyEntity, 5000, 5000, 0, 1, 1, 1)
                            End If
                        End If
                    End If
                Next

            Else
                SprintSpeed = 0
            End If
        End If

        If SupermanOn Then
            ' Health, max health and armour are pinned to 10000 on every tick while the powers are
            ' on.
            Game.Player.Character.MaxHealth = 10000
            Game.Player.Character.Health = 10000
            Game.Player.Character.Armor = 10000
            Dim myArmor As Integer = Game.Player.Character.Armor
            Dim myHealth As Integer = Game.Player.Character.Health
            If Game.Player.Character.IsAlive Then
                If myArmor < 5000 Then
                    Game.Player.Character.Armor += 10
                End If
                If myHealth < 5000 Then
                    Game.Player.Character.Health += 10
                End If
            End If
        End If

        If SupermanOn Then
            ' Weapons are stripped and every proof flag is reapplied each tick, not just when the
            ' powers are switched on.
            Game.Player.Character.Weapons.RemoveAll()
            Game.Player.Character.IsInvincible = True
            Game.Player.Character.DiesInstantlyInWater = False
            Game.Player.Character.DrownsInWater = False
            Game.Player.Character.ResetVisibleDamage()
            Game.Player.Character.ClearBloodDamage()
            [Function].Call(Hash.SET_ENTITY_PROOFS, Game.Player.Character, True, True, True, True, True, True, True, True)
            Game.Player.Character.IsBulletProof = True
            Game.Player.Character.IsCollisionProof = True
            Game.Player.Character.IsMeleeProof = True
            Game.Player.Character.IsFireProof = True
            Game.Player.Character.IsExplosionProof = True
        End If

        If HeatVisionOn Then

            ' The beam target is whatever the camera ray hits, not what the character's head
            ' faces; LookAt turns the head toward it afterwards.
            Dim raycastresults As RaycastResult = Cam_Raycast_Forward()
            If raycastresults.DitHitAnything Then
                Dim pos As Vector3 = raycastresults.HitCoords
                ' The eye points sit 0.037 units either side of the facial root bone. spread is
                ' the right eye's offset, so the beam ends at the hit point minus and plus spread,
                ' and the two lines stay parallel 0.074 units apart.
                Dim leftEye As Vector3 = Game.Player.Character.GetBoneCoord(Bone.FACIAL_facialRoot, New Vector3(-0.037, 0, 0))
                Dim rightEye As Vector3 = Game.Player.Character.GetBoneCoord(Bone.FACIAL_facialRoot, New Vector3(0.037, 0, 0))
                Dim markerSize As New Vector3(0.016, 0.016, 0.016)

                ' A zero hit position is ignored so no beam is drawn to the world origin.
                If pos <> New Vector3(0, 0, 0) Then
                    Dim spread As Vector3 = rightEye - Game.Player.Character.GetBoneCoord(Bone.FACIAL_facialRoot)
                    Dim leftBeamEnd As Vector3 = raycastresults.HitCoords - spread
                    Dim rightBeamEnd As Vector3 = raycastresults.HitCoords + spread
                    ' Within 7 units the hit marker shrinks from 0.016 to 0.009 so it stays in
                    ' proportion up close.
                    If World.GetDistance(Game.Player.Character.Position, pos) < 7 Then
                        markerSize = New Vector3(0.009, 0.009, 0.009)
                    End If
                    Game.Player.Character.Task.LookAt(pos)
                    [Function].Call(Hash.DRAW_LINE, leftEye.X, leftEye.Y, leftEye.Z, leftBeamEnd.X, leftBeamEnd.Y, leftBeamEnd.Z, CInt(HeatCol.R), CInt(HeatCol.G), CInt(HeatCol.B), 255)
                    [Function].Call(Hash.DRAW_LINE, rightEye.X, rightEye.Y, rightEye.Z, rightBeamEnd.X, rightBeamEnd.Y, rightBeamEnd.Z, CInt(HeatCol.R), CInt(HeatCol.G), CInt(HeatCol.B), 255)
                    World.DrawMarker(MarkerType.LostMCLight, pos, New Vector3(0, 0, 0), New Vector3(0, 0, 0), markerSize, HeatCol)

                    ' Explosions, fire and entity damage fire at most once per expInterval; the
                    ' beams themselves are drawn on every tick.
                    If Game.GameTime >= startexp + expInterval Then

                        ' The player's own body is never exploded when the ray hits it.
                        If raycastresults.HitEntity <> Game.Player.Character Then
                            World.AddExplosion(pos, ExplosionType.PlaneRocket, 2, 0.1)
                            World.AddExplosion(pos, ExplosionType.Grenade, 2, 0.1)
                        End If

                        [Function].Call(Hash.START_SCRIPT_FIRE, pos.X, pos.Y, pos.Z, 5000, False)

                        If raycastresults.DitHitEntity AndAlso raycastresults.HitEntity.Handle <> Game.Player.Character.Handle Then
                            Dim ent As Entity = raycastresults.HitEntity
                            If [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_PED, ent) Then
                                [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ent, True)
                                [Function].Call(Hash.SET_PED_TO_RAGDOLL, ent, 5000, 5000, 0, 1, 1, 1)
                            End If

                            If [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_VEHICLE, ent) Then
                                ' A vehicle is smashed by HitVehicle and pushed away from the left
                                ' eye. Dividing by the distance makes the push a unit vector times
                                ' 0.2, whatever the range.
                                If ent.Exists AndAlso ent.IsAlive AndAlso Not ent.IsAttachedTo(Game.Player.Character) AndAlso Not (Game.Player.Character.CurrentVehicle = ent) Then
                                    HitVehicle(ent)
                                    ent.ApplyForce((ent.Position - leftEye) * 0.2F / (ent.Position - leftEye).Length())
                                End If

                            Else
                                ' Any non-vehicle entity, peds included, gets a damage pack and a
                                ' unit push away from the eyes of strength 3.5.
                                [Function].Call(Hash._APPLY_PED_DAMAGE_PACK, ent.Handle, "BigHitByVehicle", 75.0F, 1.5F)
                                ent.ApplyForce((ent.Position - leftEye) * 3.5F / (ent.Position - leftEye).Length())
                            End If

                            ' Raw-hash native called on every entity hit by a burst.
                            [Function].Call(CType(17773976481860363231UL, Hash), ent)
                        End If
                        ' Restarting the timer here starts the next expInterval wait.
                        startexp = Game.GameTime
                    End If
                End If
            End If
        End If

        If SupermanOn Then

            ' Melee knockback runs only during a melee fight or stealth kill. Props are gathered
            ' fresh within 3 units; peds come from the list the key handler stored last.
            If Game.Player.Character.IsInMeleeCombat = True OrElse Game.Player.Character.IsPerformingStealthKill Then
                Dim nearbyProps() As Prop = World.GetNearbyProps(Game.Player.Character.Position, 3)

                For Each foundPed As Ped In pedClosestPeds
                    If foundPed.Exists AndAlso foundPed <> Game.Player.Character AndAlso Not foundPed.IsInVehicle Then

                        ' Peds get the strongest kick: the forward vector times 250.
                        VecKickForce.X = Game.Player.Character.ForwardVector.X * 250
                        VecKickForce.Y = Game.Player.Character.ForwardVector.Y * 250
                        VecKickForce.Z = Game.Player.Character.ForwardVector.Z * 250

                        Game.Player.CanControlRagdoll = True
                        Game.Player.Character.CanRagdoll = False

                        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, foundPed, True)
                        If foundPed.IsAttachedTo(Game.Player.Character) Then
                            foundPed.Detach()
                        End If
                        ' Only a ped the player has actually damaged is ragdolled for 5 s and
                        ' takes 300 damage. Within 5 units it is kicked; farther away the player
                        ' is pulled toward it with a force of 5.
                        If foundPed.HasBeenDamagedBy(Game.Player.Character) Then
                            [Function].Call(Hash.SET_PED_TO_RAGDOLL, foundPed, 5000, 5000, 0, 1, 1, 1)
                            foundPed.ApplyDamage(300)
                            If foundPed.Position.DistanceTo(Game.Player.Character.Position) < 5 Then
                                foundPed.ApplyForce(VecKickForce)
                                [Function].Call(Hash._APPLY_PED_DAMAGE_PACK, foundPed.Handle, "BigHitByVehicle", 75.0F, 1.5F)
                            Else
                                Game.Player.Character.ApplyForce(Vector3.Normalize(foundPed.Position - Game.Player.Character.Position) * 5)
                            End If
                        End If

                        ' Clearing the last-damage record keeps HasBeenDamagedBy from reporting
                        ' the same hit again on the next tick.
                        [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, foundPed)

                    End If
                Next

                For Each foundVehicle As GTA.Vehicle In pedClosestVehs
                    If foundVehicle.Exists AndAlso foundVehicle <> Game.Player.Character.CurrentVehicle AndAlso Not Game.Player.Character.IsRagdoll AndAlso Not foundVehicle.IsAttachedTo(Game.Player.Character) Then

                        ' Vehicles get a lighter kick (times 45), and collision ragdoll is turned
                        ' off so the player isn't knocked down by the impact.
                        VecKickForce.X = Game.Player.Character.ForwardVector.X * 45
                        VecKickForce.Y = Game.Player.Character.ForwardVector.Y * 45
                        VecKickForce.Z = Game.Player.Character.ForwardVector.Z * 45

                        Game.Player.CanControlRagdoll = True
                        [Function].Call(Hash.SET_PED_RAGDOLL_ON_COLLISION, Game.Player.Character, False)

                        Game.Player.Character.CanRagdoll = False
                        If Not Game.Player.Character.IsRagdoll Then
                            If foundVehicle.HasBeenDamagedBy(Game.Player.Character) Then
                                ' A vehicle explodes only when it is airborne and moving at 20 or
                                ' faster. A car at speed 25 on the ground is just kicked; the same
                                ' car in the air explodes and is then kicked if within 5 units.
                                If Not foundVehicle.IsInAir OrElse foundVehicle.Speed < 20 Then
                                    If foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 5 Then
                                        foundVehicle.ApplyForce(VecKickForce)
                                    End If
                                Else
                                    foundVehicle.Explode()
                                    If foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 5 Then
                                        foundVehicle.ApplyForce(VecKickForce)
                                    End If
                                End If
                                ' The player is held frozen for 1 second after each vehicle hit;
                                ' the Wait pauses this script for that time.
                                Game.Player.Character.FreezePosition = True
                                Game.Player.Character.CanRagdoll = False
                                Wait(1000)
                                Game.Player.Character.FreezePosition = False
                                Game.Player.Character.CanRagdoll = True
                            End If

                            [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, foundVehicle)
                        End If
                    End If
                Next

                For Each foundProp As Prop In nearbyProps
                    If foundProp.Exists AndAlso Not foundProp.IsAttachedTo(Game.Player.Character) Then

                        ' Props are kicked with the forward vector times 100 once the player has
                        ' damaged them, with the same last-damage clearing afterwards.
                        VecKickForce.X = Game.Player.Character.ForwardVector.X * 100
                        VecKickForce.Y = Game.Player.Character.ForwardVector.Y * 100
                        VecKickForce.Z = Game.Player.Character.ForwardVector.Z * 100

                        If foundProp.HasBeenDamagedBy(Game.Player.Character) Then
                            If foundProp.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                                foundProp.ApplyForce(VecKickForce)
                                [Function].Call(Hash._APPLY_PED_DAMAGE_PACK, foundProp.Handle, "BigHitByVehicle", 75.0F, 1.5F)
                            End If
                        End If

                        [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, foundProp)
                    End If
                Next

            End If
        End If

        If SupermanOn Then

            ' Nearby vehicles are requeried each tick to keep the overhead-lift animation playing
            ' while one is carried. Flag 49 makes it loop on the upper body so the player can
            ' still move.
            pedClosestVehs = World.GetNearbyVehicles(Game.Player.Character.Position, 3)
            For Each foundVehicle In pedClosestVehs
                If foundVehicle.Exists AndAlso foundVehicle <> Game.Player.Character.CurrentVehicle Then
                    If foundVehicle.Position.DistanceTo(Game.Player.Character.Position) < 3 Then

                        If foundVehicle.IsAttachedTo(Game.Player.Character) AndAlso Not (Game.Player.Character.CurrentVehicle = foundVehicle) Then
                            If [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "rcmpaparazzo_4") Then
                                If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Game.Player.Character, "rcmpaparazzo_4", "lift_hands_in_air_loop", 3) Then
                                    [Function].Call(Hash.TASK_PLAY_ANIM, Game.Player.Character, "rcmpaparazzo_4", "lift_hands_in_air_loop", 8.0, -8.0, -1, 49, 0, 0, 0, 0)
                                End If
                            End If
                        End If

                        ' Holding T near a vehicle freezes the player for 2 seconds, covering the
                        ' throw run by the key handler.
                        If Game.IsKeyPressed(Keys.T) Then
                            Game.Player.Character.FreezePosition = True
                            Wait(2000)
                            Game.Player.Character.FreezePosition = False
                        End If

                    End If
                End If
            Next
        End If

        If SupermanOn Then
            ' Ragdoll handling applies only on foot, outside melee and not attached; in every
            ' other case ragdoll is disabled outright.
            If Not Game.Player.Character.IsInMeleeCombat AndAlso Not Game.Player.Character.IsAttached AndAlso Not FlightOn Then
                If Not Game.Player.Character.IsRagdoll Then
                    ' While upright, the time is recorded and ragdoll is allowed, so a hit can
                    ' knock the character down briefly.
                    TimeAux = Now
                    Game.Player.Character.CanRagdoll = True
                Else
                    If Not Game.Player.Character.IsFalling Then
                        ' A ragdoll lasting over 600 ms on the ground is cut short and control is
                        ' returned. A falling character is cleared only within 5 units of the
                        ' ground, so long falls still play out.
                        If Now.Subtract(TimeAux).TotalMilliseconds > 600 Then
                            Game.Player.Character.CanRagdoll = False
                            Game.Player.CanControlCharacter = True
                            Game.Player.Character.Task.ClearAllImmediately()
                        End If
                    Else
                        If Game.Player.Character.HeightAboveGround < 5 Then
                            Game.Player.Character.Task.ClearAllImmediately()
                        End If
                    End If
                End If
            Else
                Game.Player.Character.CanRagdoll = False
            End If

            ' The game's filters are set from the flags on every tick, so the key handler only has
            ' to flip the booleans.
            If NightVision = True Then
                Game.Nightvision = True
            Else
                Game.Nightvision = False
            End If
            If ThermalVision = True Then
                Game.ThermalVision = True
            Else
                Game.ThermalVision = False
            End If
        End If

        If FlightOn Then
            ' Shows the current FlightSpeed as a subtitle each tick.
            ShowSubtitle("Flight Speed:  " & FlightSpeed)
            ' The body follows the camera's rotation unless C is held.
            If Not Game.IsKeyPressed(Keys.C) Then
                Game.Player.Character.Rotation = GameplayCamera.Rotation
            Else
                ' Holding C keeps the facing the player has.
                Game.Player.Character.Rotation = Game.Player.Character.Rotation
            End If
            ' Velocity is zeroed every tick before the forces below are applied, so movement comes
            ' only from this tick's pushes and stops as soon as no force is given. Gravity is off
            ' so hovering holds altitude.
            Game.Player.Character.Velocity = Vector3.Zero
            Game.Player.Character.HasGravity = False

            ' Above speedFast the sky-diving shake starts; dropping back to speedFast or below
            ' stops it.
            If FlightSpeed > speedFast Then
                If GameplayCamera.IsShaking = False Then
                    GameplayCamera.Shake(CameraShake.SkyDiving, 1)
                End If
            Else
                If GameplayCamera.IsShaking = True Then
                    GameplayCamera.StopShaking()
                End If
            End If
        Else
            Game.Player.Character.HasGravity = True
            If GameplayCamera.IsShaking = True Then
                GameplayCamera.StopShaking()
            End If
        End If

        If FlightOn Then
            ' Forward push equals FlightSpeed along the facing, so a speed of 0 hovers in place.
            Game.Player.Character.ApplyForce(Game.Player.Character.ForwardVector * CSng(FlightSpeed))

            ' W adds 5 per tick while below 2000; starting from 1, the value climbs 1, 6, ...,
            ' 1996 and stops at 2001.
            If Game.IsKeyPressed(Keys.W) Then
                If FlightSpeed < 2000 Then
                    FlightSpeed += 5
                End If
            Else
                ' Keys are checked in priority order W, A, D, Shift, Ctrl, S, so only the first
                ' held one acts each tick. Strafing with A or D works only at or below speedSlow
                ' and adds a constant upward push of 2.
                If Game.IsKeyPressed(Keys.A) AndAlso FlightSpeed <= speedSlow Then
                    If FlightMovementSpeed < 30 Then
                        FlightMovementSpeed += 1
                    End If
                    Game.Player.Character.ApplyForceRelative((Vector3.RelativeLeft * CSng(FlightMovementSpeed)) + (Vector3.RelativeTop * 2))

                Else

                    If Game.IsKeyPressed(Keys.D) AndAlso FlightSpeed <= speedSlow Then
                        If FlightMovementSpeed < 30 Then
                            FlightMovementSpeed += 1
                        End If
                        Game.Player.Character.ApplyForceRelative((Vector3.RelativeRight * CSng(FlightMovementSpeed)) + (Vector3.RelativeTop * 2))

                    Else

                        ' Shift climbs and Ctrl descends with the ramping FlightMovementSpeed;
                        ' holding either for 30 ticks reaches the cap of 30.
                        If Game.IsKeyPressed(Keys.ShiftKey) Then
                            If FlightMovementSpeed < 30 Then
                                FlightMovementSpeed += 1
                            End If
                            Game.Player.Character.ApplyForceRelative(Vector3.RelativeTop * CSng(FlightMovementSpeed))
                        Else
                            If Game.IsKeyPressed(Keys.ControlKey) Then
                                If FlightMovementSpeed < 30 Then
                                    FlightMovementSpeed += 1
                                End If
                                Game.Player.Character.ApplyForceRelative(Vector3.RelativeBottom * CSng(FlightMovementSpeed))
                            Else
                                ' S brakes by 10 per tick, clamped at 0. Once stopped, holding S
                                ' drifts backward with a slight upward push of 2.
                                If Game.IsKeyPressed(Keys.S) Then
                                    FlightSpeed -= 10
                                    If FlightSpeed < 0 Then
                                        FlightSpeed = 0
                                    End If
                                    If FlightSpeed = 0 Then
                                        If FlightMovementSpeed < 30 Then
                                            FlightMovementSpeed += 1
                                        End If
                                        Game.Player.Character.ApplyForceRelative((Vector3.RelativeBack * CSng(FlightMovementSpeed)) + (Vector3.RelativeTop * 2))
                                    End If
                                Else
                                    ' With no movement key held, the lateral ramp decays by 1 per
                                    ' tick, so the next strafe starts slow again.
                                    FlightMovementSpeed -= 1
                                    If FlightMovementSpeed < 0 Then
                                        FlightMovementSpeed = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wrecks a vehicle struck by a heat-vision burst: frees or alters the driver seat through
    ''' raw-hash natives, smashes windows and bursts tyres at indices 0 to 4, removes the
    ''' windscreen, dents the body on the side facing the player and drains engine health. It runs
    ''' once per burst, so repeated bursts add up.
    ''' </summary>
    Public Sub HitVehicle(ent As Entity)
        ' Seat -1 is the driver's seat; the raw-hash check and call run only when it is empty.
        If [Function].Call(Of Boolean)(Hash.IS_VEHICLE_SEAT_FREE, ent, -1) Then
            If [Function].Call(Of Boolean)(CType(4835145494804037428UL, Hash), ent) Then
                [Function].Call(CType(14836518586668520780UL, Hash), ent, True)
            End If
        End If

        For i As Integer = 0 To 4 Step 1
            [Function].Call(Hash.SMASH_VEHICLE_WINDOW, ent, i)
            [Function].Call(Hash.SET_VEHICLE_TYRE_BURST, ent, i, True, 1000.0F)
        Next

        If [Function].Call(Of Boolean)(CType(16703635855612878604UL, Hash), ent) Then
            [Function].Call(CType(10399707500062170502UL, Hash), ent)
        End If
        [Function].Call(Hash._DETACH_VEHICLE_WINDSCREEN, ent.Handle)
        ' After Normalize the length is 1, so damageOffset is a point 3 units from the vehicle
        ' centre toward the player. Damage of 50.5 with radius 2 is applied there.
        Dim towardPlayer = Game.Player.Character.Position - ent.Position
        towardPlayer.Normalize()
        Dim damageOffset As Vector3 = towardPlayer * 3.0F / towardPlayer.Length()
        [Function].Call(Hash.SET_VEHICLE_DAMAGE, ent, damageOffset.X, damageOffset.Y, damageOffset.Z, 50.5F, 2.0F, True)
        ' Each burst takes 15 off engine health; once it reads below -2000 the vehicle is exploded
        ' instead. An engine at 1000 goes to 985 after one burst.
        Dim engineHealth As Double = [Function].Call(Of Double)(Hash.GET_VEHICLE_ENGINE_HEALTH, ent)

        If engineHealth < -2000 Then
            [Function].Call(Hash.EXPLODE_VEHICLE, ent, True, True)
        Else
            [Function].Call(Hash.SET_VEHICLE_ENGINE_HEALTH, ent, engineHealth - 15)
        End If
    End Sub

    ''' <summary>
    ''' Scales myInterval by 25 / FPS: 10 at 25 FPS, 5 at 50 FPS and about 4.17 at 60 FPS.
    ''' </summary>
    Public Shared Function intervalFix()
        Return myInterval * (25 / Game.FPS)
    End Function

    ''' <summary>
    ''' The key name comes before the section here, the reverse of the API order, and the arguments
    ''' are swapped back in the call. Values longer than the 500-character buffer are cut off.
    ''' </summary>
    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim buf As New StringBuilder(500)
        GetPrivateProfileString(section_name, key_name, default_value, buf, 500, inifile)
        Return buf.ToString()
    End Function

    ''' <summary>
    ''' Same key-then-section parameter order as ReadINI.
    ''' </summary>
    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, inifile)
    End Sub

    Private Sub checkIniExists()
        ' Creates an empty file at the INI path, disposes the writer so the handle is released,
        ' then waits 100 ms.
        If Not File.Exists(inifile) Then
            File.CreateText(inifile).Dispose()
            Wait(100)
        End If
    End Sub

    ''' <summary>
    ''' Reads a value, first writing def if the stored value is missing or empty, so the file gains
    ''' the default on first read. An explicitly empty value is replaced by def as well.
    ''' </summary>
    Private Function Read_INI_String(ByVal opt As String, ByVal categoy As String, ByVal def As String) As String
        If ReadINI(opt, categoy, "") = "" Then
            WriteINI(opt, categoy, def)
        End If
        Return ReadINI(opt, categoy, def)
    End Function

End Class
