' Stand-in for the game's script API (the game can't be had here): a small world of entities on
' flat ground at Z = 0. Reset and the Create functions are the game's side.
Namespace GTA
    Public NotInheritable Class World
        Public Shared ReadOnly Entities As New List(Of Entity)
        Public Shared ReadOnly Explosions As New List(Of Tuple(Of ExplosionType, Vector3))
        Public Shared ReadOnly Markers As New List(Of Tuple(Of MarkerType, Vector3))

        ' A new world with only the player in it.
        Public Shared Sub Reset()
            Entities.Clear()
            Explosions.Clear()
            Markers.Clear()
            Native.[Function].Calls.Clear()
            Native.[Function].LoadedDictionaries.Clear()
            Game.KeysHeld.Clear()
            Game.Nightvision = False
            Game.ThermalVision = False
            GameplayCamera.Position = Vector3.Zero
            GameplayCamera.Rotation = Vector3.Zero
            GameplayCamera.StopShaking()
            UI.Subtitle = Nothing
            Game.Player = New Player
        End Sub

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Return Add(New Ped(model, position))
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return Add(New Vehicle(model, position))
        End Function

        Public Shared Function CreateProp(model As Model, position As Vector3) As Prop
            Return Add(New Prop(model, position))
        End Function

        Private Shared Function Add(Of T As Entity)(entity As T) As T
            Entities.Add(entity)
            Return entity
        End Function

        Private Shared Function Nearby(Of T As Entity)(position As Vector3, radius As Single) As T()
            Return Entities.OfType(Of T)().Where(Function(e) e.Position.DistanceTo(position) <= radius).
                OrderBy(Function(e) e.Position.DistanceTo(position)).ToArray()
        End Function

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Nearby(Of Entity)(position, radius)
        End Function

        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Nearby(Of Ped)(position, radius)
        End Function

        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Nearby(Of Vehicle)(position, radius)
        End Function

        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return Nearby(Of Prop)(position, radius)
        End Function

        Public Shared Function GetDistance(origin As Vector3, destination As Vector3) As Single
            Return origin.DistanceTo(destination)
        End Function

        ' The first thing on the segment: an entity (a sphere of 1 m) or the ground.
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As Integer) As RaycastResult
            ' The options argument is ignored here, so every entity can be hit, whereas the game
            ' uses it to choose what the ray may hit.
            Dim segment As Vector3 = target - source
            Dim nearest As Single = If(source.Z > 0 AndAlso target.Z <= 0, source.Z / (source.Z - target.Z), 2)
            Dim hit As Entity = Nothing
            For Each entity In Entities
                Dim toEntity As Vector3 = entity.Position - source
                Dim along As Single = (toEntity.X * segment.X + toEntity.Y * segment.Y + toEntity.Z * segment.Z) / (segment.Length() ^ 2)
                along = System.Math.Max(0, System.Math.Min(1, along))
                If along < nearest AndAlso (source + segment * along).DistanceTo(entity.Position) < 1 Then
                    nearest = along
                    hit = entity
                End If
            Next
            If nearest > 1 Then Return New RaycastResult
            Return New RaycastResult(hit, source + segment * nearest)
        End Function

        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, radius As Single, cameraShake As Single)
            ' The explosion is only recorded here. The radius and camera shake are ignored and
            ' nothing is damaged, unlike a real explosion.
            Explosions.Add(Tuple.Create(type, position))
        End Sub

        Public Shared Sub DrawMarker(type As MarkerType, position As Vector3, direction As Vector3, rotation As Vector3, scale As Vector3, color As Drawing.Color)
            Markers.Add(Tuple.Create(type, position))
        End Sub
    End Class

    Public Structure RaycastResult
        Public ReadOnly Property DitHitAnything As Boolean
        Public ReadOnly Property HitEntity As Entity
        Public ReadOnly Property HitCoords As Vector3

        Friend Sub New(entity As Entity, coords As Vector3)
            DitHitAnything = True
            HitEntity = entity
            HitCoords = coords
        End Sub

        Public ReadOnly Property DitHitEntity As Boolean
            Get
                Return HitEntity IsNot Nothing
            End Get
        End Property
    End Structure
End Namespace
