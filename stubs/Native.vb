' Stand-in for the game's script API (the game can't be had here): the game's native functions.
' Every call is kept in Calls; those whose answer or effect a script reads back act on the world,
' and the others answer their type's default.
Namespace GTA.Native
    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of Tuple(Of Hash, Object()))
        Friend Shared ReadOnly LoadedDictionaries As New HashSet(Of String)

        Public Shared Sub [Call](native As Hash, ParamArray arguments As Object())
            [Call](Of Object)(native, arguments)
        End Sub

        Public Shared Function [Call](Of T)(native As Hash, ParamArray arguments As Object()) As T
            Calls.Add(Tuple.Create(native, arguments))
            Dim a As Object() = arguments
            Dim result As Object = Nothing
            Select Case native
                Case Hash.REQUEST_ANIM_DICT
                    ' A requested dictionary counts as loaded at once here, whereas the game loads
                    ' it over later frames.
                    LoadedDictionaries.Add(a(0))
                Case Hash.HAS_ANIM_DICT_LOADED
                    result = LoadedDictionaries.Contains(a(0))
                Case Hash.IS_ENTITY_PLAYING_ANIM
                    result = CType(a(0), Ped).Animations.Contains(a(1) & " " & a(2))
                Case Hash.TASK_PLAY_ANIM
                    CType(a(0), Ped).Animations.Add(a(1) & " " & a(2))
                Case Hash.IS_ENTITY_A_PED
                    result = TypeOf a(0) Is Ped
                Case Hash.IS_ENTITY_A_VEHICLE
                    result = TypeOf a(0) Is Vehicle
                Case Hash.IS_VEHICLE_SEAT_FREE
                    result = Not World.Entities.OfType(Of Ped)().Any(Function(p) p.CurrentVehicle = CType(a(0), Vehicle))
                Case Hash.GET_VEHICLE_ENGINE_HEALTH
                    result = CType(a(0), Vehicle).EngineHealth
                Case Hash.SET_VEHICLE_ENGINE_HEALTH
                    CType(a(0), Vehicle).EngineHealth = a(1)
                Case Hash.EXPLODE_VEHICLE
                    CType(a(0), Vehicle).Explode()
                Case Hash.SET_PLAYER_MODEL
                    CType(a(0), Player).Character.Model = New Model(CInt(a(1)))
                Case Hash.SET_PED_TO_RAGDOLL
                    If CType(a(0), Ped).CanRagdoll Then CType(a(0), Ped).IsRagdoll = True
                Case Hash.SMASH_VEHICLE_WINDOW
                    CType(a(0), Vehicle).SmashedWindows.Add(a(1))
                Case Hash.SET_VEHICLE_TYRE_BURST
                    CType(a(0), Vehicle).BurstTyres.Add(a(1))
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                    CType(a(0), Entity).LastDamager = Nothing
                Case Hash._GET_GAMEPLAY_CAM_COORD
                    result = GameplayCamera.Position
                Case Hash._GET_GAMEPLAY_CAM_ROT
                    result = GameplayCamera.Rotation
            End Select
            If result Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(result, GetType(T), CultureInfo.InvariantCulture), T)
        End Function
    End Class

    ''' <summary>
    ''' These members count up from 0, whereas the real Hash members hold the game's native hashes.
    ''' </summary>
    Public Enum Hash As ULong
        SET_PLAYER_MODEL
        SET_ENTITY_PROOFS
        REQUEST_ANIM_DICT
        HAS_ANIM_DICT_LOADED
        IS_ENTITY_PLAYING_ANIM
        TASK_PLAY_ANIM
        SET_PED_TO_RAGDOLL
        SET_PED_CAN_RAGDOLL
        SET_PED_RAGDOLL_ON_COLLISION
        _GET_GAMEPLAY_CAM_COORD
        _GET_GAMEPLAY_CAM_ROT
        IS_ENTITY_A_PED
        IS_ENTITY_A_VEHICLE
        CLEAR_ENTITY_LAST_DAMAGE_ENTITY
        _APPLY_PED_DAMAGE_PACK
        DRAW_LINE
        START_SCRIPT_FIRE
        IS_VEHICLE_SEAT_FREE
        SMASH_VEHICLE_WINDOW
        SET_VEHICLE_TYRE_BURST
        _DETACH_VEHICLE_WINDSCREEN
        SET_VEHICLE_DAMAGE
        GET_VEHICLE_ENGINE_HEALTH
        SET_VEHICLE_ENGINE_HEALTH
        EXPLODE_VEHICLE
    End Enum
End Namespace
