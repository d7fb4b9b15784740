' Stand-in for the game's script API (the game can't be had here): the entities of the world, which
' keep what the script writes. The game's side sets the states the game itself changes as it plays.
Namespace GTA
    Public Class Entity
        Private Shared lastHandle As Integer
        Private Const Radians As Double = System.Math.PI / 180

        Public ReadOnly Property Handle As Integer
        Public Property Model As Model
        Public Property Position As Vector3
        ' Degrees: X pitch, Y roll, Z yaw.
        Public Property Rotation As Vector3
        Public Property Velocity As Vector3
        Public Property Health As Integer = 1000
        Public Property MaxHealth As Integer = 1000
        Public Property IsInvincible As Boolean
        Public Property IsBulletProof As Boolean
        Public Property IsCollisionProof As Boolean
        Public Property IsMeleeProof As Boolean
        Public Property IsFireProof As Boolean
        Public Property IsExplosionProof As Boolean
        Public Property IsOnlyDamagedByPlayer As Boolean
        Public Property HasCollision As Boolean = True
        Public Property FreezePosition As Boolean
        Public Property HasGravity As Boolean = True
        Public Property IsVisible As Boolean = True
        Public Property IsInAir As Boolean
        Public Property HeightAboveGround As Single
        ' The entity that last damaged this one.
        Public Property LastDamager As Entity
        ' The forces received, added up: in the world's axes, and in the entity's own.
        Public Property Force As Vector3
        Public Property RelativeForce As Vector3
        Public Property AttachedTo As Entity
        Public Property AttachedBone As Integer
        Public Property AttachOffset As Vector3

        Friend Sub New(model As Model, position As Vector3)
            lastHandle += 1
            Handle = lastHandle
            Me.Model = model
            Me.Position = position
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return World.Entities.Contains(Me)
            End Get
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Health <= 0
            End Get
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Not IsDead
            End Get
        End Property

        Public ReadOnly Property ForwardVector As Vector3
            Get
                Return Forward(Rotation)
            End Get
        End Property

        ' The rotation turns about Z (yaw), then X (pitch), then Y (roll).
        Public ReadOnly Property UpVector As Vector3
            Get
                Dim pitch As Double = Rotation.X * Radians, roll As Double = Rotation.Y * Radians, yaw As Double = Rotation.Z * Radians
                Return New Vector3(System.Math.Cos(yaw) * System.Math.Sin(roll) + System.Math.Sin(yaw) * System.Math.Sin(pitch) * System.Math.Cos(roll),
                                   System.Math.Sin(yaw) * System.Math.Sin(roll) - System.Math.Cos(yaw) * System.Math.Sin(pitch) * System.Math.Cos(roll),
                                   System.Math.Cos(pitch) * System.Math.Cos(roll))
            End Get
        End Property

        Public ReadOnly Property IsUpsideDown As Boolean
            Get
                Return UpVector.Z < 0
            End Get
        End Property

        Public ReadOnly Property IsAttached As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property

        Friend Shared Function Forward(rotation As Vector3) As Vector3
            Dim pitch As Double = rotation.X * Radians, yaw As Double = rotation.Z * Radians
            Return New Vector3(-System.Math.Sin(yaw) * System.Math.Cos(pitch), System.Math.Cos(yaw) * System.Math.Cos(pitch), System.Math.Sin(pitch))
        End Function

        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return AttachedTo IsNot Nothing AndAlso AttachedTo = entity
        End Function

        ' Two entities touch when they are less than 1 m apart.
        Public Function IsTouching(entity As Entity) As Boolean
            Return Position.DistanceTo(entity.Position) < 1
        End Function

        Public Function HasBeenDamagedBy(entity As Entity) As Boolean
            Return LastDamager IsNot Nothing AndAlso LastDamager = entity
        End Function

        ''' <summary>
        ''' Here the force is only added up in Force and the entity never moves, whereas in the game
        ''' it pushes the entity.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3)
            Force += direction
        End Sub

        Public Sub ApplyForceRelative(direction As Vector3)
            RelativeForce += direction
        End Sub

        Public Sub ApplyDamage(amount As Integer)
            Health -= amount
        End Sub

        ''' <summary>
        ''' This stub ignores the rotation argument, whereas the game attaches the entity turned by
        ''' it.
        ''' </summary>
        Public Sub AttachTo(entity As Entity, boneIndex As Integer, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing)
            AttachedTo = entity
            AttachedBone = boneIndex
            AttachOffset = offset
        End Sub

        Public Sub Detach()
            AttachedTo = Nothing
        End Sub

        ' The game may then clean the entity up; the stand-in keeps it.
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        Public Shared Operator =(left As Entity, right As Entity) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return left Is right
            Return left.Handle = right.Handle
        End Operator

        Public Shared Operator <>(left As Entity, right As Entity) As Boolean
            Return Not left = right
        End Operator

        Public Overrides Function ToString() As String
            Return Me.GetType().Name & " " & Handle
        End Function
    End Class

    Public Class Ped
        Inherits Entity

        Public ReadOnly Property Task As New Tasks(Me)
        Public ReadOnly Property Weapons As New WeaponCollection
        ' The animations playing, as "dictionary name".
        Public ReadOnly Property Animations As New List(Of String)
        Public Property LookTarget As Vector3?
        Public Property Armor As Integer
        Public Property AlwaysDiesOnLowHealth As Boolean = True
        Public Property DiesInstantlyInWater As Boolean
        Public Property DrownsInWater As Boolean = True
        Public Property CanRagdoll As Boolean = True
        Public Property IsRagdoll As Boolean
        Public Property IsFalling As Boolean
        Public Property IsIdle As Boolean = True
        Public Property IsSprinting As Boolean
        Public Property IsInMeleeCombat As Boolean
        Public Property IsPerformingStealthKill As Boolean
        Public Property ShowsDamage As Boolean
        Public Property CurrentVehicle As Vehicle

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
            Health = 200
            MaxHealth = 200
        End Sub

        Public ReadOnly Property IsInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property

        Public Function GetBoneIndex(bone As Bone) As Integer
            ' This stub returns the bone's enum value as the index, whereas the real call asks the
            ' game for that bone's index in the ped's skeleton.
            Return bone
        End Function

        ' A bone stands at the ped's position.
        Public Function GetBoneCoord(bone As Bone, Optional offset As Vector3 = Nothing) As Vector3
            Return Position + offset
        End Function

        Public Sub ResetVisibleDamage()
            ShowsDamage = False
        End Sub

        Public Sub ClearBloodDamage()
            ShowsDamage = False
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Public Property EngineHealth As Single = 1000
        Public Property Speed As Single
        Public ReadOnly Property SmashedWindows As New List(Of Integer)
        Public ReadOnly Property BurstTyres As New List(Of Integer)

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
        End Sub

        Public Sub Explode()
            ' Here the vehicle's health is only set to 0. No explosion is added to
            ' World.Explosions and nothing nearby is hurt, unlike in the game.
            Health = 0
        End Sub
    End Class

    Public Class Prop
        Inherits Entity

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
        End Sub
    End Class

    Public NotInheritable Class Tasks
        Private ReadOnly ped As Ped

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub PlayAnimation(dictionary As String, name As String, speed As Single, duration As Integer, looped As Boolean, playbackRate As Single)
            ' Speed, duration, looping and playback rate are ignored here, and the animation stays
            ' listed until it is cleared, whereas the game plays it by them.
            ped.Animations.Add(dictionary & " " & name)
        End Sub

        Public Sub ClearAnimation(dictionary As String, name As String)
            ped.Animations.Remove(dictionary & " " & name)
        End Sub

        ' Ends every task at once, a ragdoll among them.
        Public Sub ClearAllImmediately()
            ped.Animations.Clear()
            ped.IsRagdoll = False
        End Sub

        Public Sub LookAt(position As Vector3)
            ped.LookTarget = position
        End Sub

        Public Sub ClearLookAt()
            ped.LookTarget = Nothing
        End Sub
    End Class

    Public NotInheritable Class WeaponCollection
        Public Property Count As Integer

        Public Sub RemoveAll()
            Count = 0
        End Sub

        Public Overrides Function ToString() As String
            Return Count.ToString()
        End Function
    End Class

    ' A model by the hash of its name, as the game hashes model names.
    Public Structure Model
        Private Shared ReadOnly Names As New Dictionary(Of Integer, String)

        Public ReadOnly Property Hash As Integer

        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub

        Public Sub New(hash As PedHash)
            Me.New(CInt(hash))
            Names(Me.Hash) = hash.ToString()
        End Sub

        Public Sub New(name As String)
            Dim h As Long = 0
            For Each c As Char In name.ToLowerInvariant()
                h = (h + AscW(c)) And &HFFFFFFFFL
                h = (h + (h << 10)) And &HFFFFFFFFL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFL
            Me.Hash = CInt(If(h > Integer.MaxValue, h - &H100000000L, h))
            Names(Me.Hash) = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        ' Every model is at hand in the stand-in.
        Public Sub Request()
        End Sub

        Public ReadOnly Property IsBike As Boolean
            Get
                ' Here only these two names count as bikes, and likewise for bicycles and planes
                ' below, whereas the game knows the class of every model.
                Return NameIn("bati", "sanchez")
            End Get
        End Property

        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return NameIn("bmx", "cruiser")
            End Get
        End Property

        Public ReadOnly Property IsPlane As Boolean
            Get
                Return NameIn("lazer", "cuban800")
            End Get
        End Property

        Private Function NameIn(ParamArray modelNames As String()) As Boolean
            Return Array.IndexOf(modelNames, ToString().ToLowerInvariant()) >= 0
        End Function

        Public Overrides Function ToString() As String
            Dim name As String = Nothing
            Return If(Names.TryGetValue(Hash, name), name, Hash.ToString())
        End Function
    End Structure
End Namespace
