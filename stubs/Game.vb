' Stand-in for the game's script API (the game can't be had here): the game, its player, camera,
' subtitles and the enums the script names. The game's side sets FPS, the camera and the keys.
Namespace GTA
    Public NotInheritable Class Game
        Private Shared ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        Friend Shared ReadOnly KeysHeld As New HashSet(Of Keys)

        Public Shared Property Player As New Player
        ' The frame rate; the game's side paces its frames by it.
        Public Shared Property FPS As Single = 60
        Public Shared Property Nightvision As Boolean
        Public Shared Property ThermalVision As Boolean

        Public Shared ReadOnly Property GameTime As Integer
            Get
                Return CInt(clock.ElapsedMilliseconds)
            End Get
        End Property

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return KeysHeld.Contains(key)
        End Function

        ' The stand-in draws nothing, so there is no screen to fade.
        Public Shared Sub FadeScreenOut(time As Integer)
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer)
        End Sub
    End Class

    Public NotInheritable Class Player
        Public Property Character As Ped = World.CreatePed(New Model(PedHash.Michael), Vector3.Zero)
        Public Property CanControlRagdoll As Boolean
        Public Property CanControlCharacter As Boolean = True

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Character.IsDead
            End Get
        End Property
    End Class

    Public NotInheritable Class UI
        ' The last subtitle shown; the game's side reads it.
        Public Shared Property Subtitle As String

        Public Shared Sub ShowSubtitle(message As String, Optional duration As Integer = 2500)
            Subtitle = message
        End Sub
    End Class

    Public NotInheritable Class GameplayCamera
        Public Shared Property Position As Vector3
        ' Degrees: X pitch, Y roll, Z yaw.
        Public Shared Property Rotation As Vector3
        Public Shared Property IsShaking As Boolean

        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Entity.Forward(Rotation)
            End Get
        End Property

        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
            IsShaking = True
        End Sub

        Public Shared Sub StopShaking()
            IsShaking = False
        End Sub
    End Class

    Public Enum PedHash
        Michael = 225514697
    End Enum

    Public Enum Bone
        FACIAL_facialRoot
    End Enum

    Public Enum MarkerType
        LostMCLight
    End Enum

    Public Enum ExplosionType
        Grenade
        PlaneRocket
    End Enum

    Public Enum CameraShake
        SkyDiving
    End Enum

    Public Enum Control
        Sprint
    End Enum
End Namespace
