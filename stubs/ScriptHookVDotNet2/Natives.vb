' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
' The natives answered from the stand-in's world; every other native gives the default.
' Arguments follow the signatures in shared GTA-FACTS.md; an entity argument is its handle.
Imports GTA.Math
Imports GTA.Native

Namespace GTA

    Friend Module Natives

        Function Invoke(native As Hash, a As InputArgument()) As Object
            Select Case native
                ' Assets: loaded once requested.
                Case Hash.REQUEST_ANIM_DICT, Hash.REQUEST_NAMED_PTFX_ASSET, Hash.REQUEST_WEAPON_ASSET
                    ' The asset counts as loaded at once, so the HAS_*_LOADED checks below succeed
                    ' on the very next call, whereas the game loads it over later frames.
                    Host.Loaded.Add(S(a, 0))
                Case Hash.HAS_ANIM_DICT_LOADED, Hash.HAS_NAMED_PTFX_ASSET_LOADED, Hash.HAS_WEAPON_ASSET_LOADED
                    Return Host.Loaded.Contains(S(a, 0))

                ' Animations.
                Case Hash.TASK_PLAY_ANIM
                    ' Only the dictionary, name and flags are passed on; the blend speeds,
                    ' duration and playback rate that the game honours are dropped.
                    Ent(a, 0)?.PlayAnim(S(a, 1), S(a, 2), I(a, 6))
                Case Hash.STOP_ANIM_TASK
                    Ent(a, 0)?.Anims.Remove(AnimArg(a))
                Case Hash.IS_ENTITY_PLAYING_ANIM
                    Return AnimArg(a) IsNot Nothing
                Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                    Return If(AnimArg(a)?.Phase, 0F)
                Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                    If AnimArg(a) IsNot Nothing Then AnimArg(a).Phase = F(a, 3)
                Case Hash.SET_ENTITY_ANIM_SPEED
                    If AnimArg(a) IsNot Nothing Then AnimArg(a).Speed = F(a, 3)

                ' Particle effects.
                Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE
                    Dim id = Host.NewId()
                    Host.ActiveLoopedEffects(id) = S(a, 0)
                    Host.EffectOwner(id) = I(a, 1)
                    Return id
                Case Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE
                    Return True
                Case Hash.STOP_PARTICLE_FX_LOOPED
                    Host.ActiveLoopedEffects.Remove(I(a, 0))
                Case Hash.REMOVE_PARTICLE_FX_FROM_ENTITY
                    For Each pair In Host.EffectOwner.Where(Function(p) p.Value = I(a, 0)).ToList()
                        Host.ActiveLoopedEffects.Remove(pair.Key)
                    Next

                ' Sounds: an id > 0 keeps its sound until stopped.
                Case Hash.GET_SOUND_ID
                    Return Host.NewId()
                Case Hash.PLAY_SOUND_FROM_ENTITY
                    If I(a, 0) > 0 Then Host.PlayingSounds(I(a, 0)) = S(a, 1)
                Case Hash.STOP_SOUND, Hash.RELEASE_SOUND_ID
                    Host.PlayingSounds.Remove(I(a, 0))
                Case Hash.HAS_SOUND_FINISHED
                    Return Not Host.PlayingSounds.ContainsKey(I(a, 0))

                ' Controls: (input group, control index).
                Case Hash.IS_DISABLED_CONTROL_PRESSED
                    Return Control(Host.Held, a)
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                    Return Control(Host.JustPressed, a)
                Case Hash.DISABLE_CONTROL_ACTION
                    Host.Disabled.Add(I(a, 1))
                Case Hash.ENABLE_CONTROL_ACTION
                    Host.Disabled.Remove(I(a, 1))
                Case Hash.GET_DISABLED_CONTROL_NORMAL
                    Dim c = I(a, 1)
                    Return If(c = 1, Host.MouseX, If(c = 2, Host.MouseY, If(Host.Held.Contains(c), 1.0F, 0F)))
                Case Hash._GET_LAST_INPUT_METHOD
                    Return Not Host.UsingController

                ' Drawing: text and lines are recorded for this frame.
                Case Hash.DRAW_LINE
                    Host.DrawnLines += 1
                Case Hash._SET_TEXT_ENTRY
                    Host.TextEntry = ""
                Case Hash._ADD_TEXT_COMPONENT_STRING
                    Host.TextEntry &= S(a, 0)
                Case Hash._DRAW_TEXT
                    Host.DrawnText.Add(String.Format("{0} @{1:0.###},{2:0.###}", Host.TextEntry, F(a, 0), F(a, 1)))

                ' Entities.
                Case Hash.SET_ENTITY_COLLISION
                    If Ent(a, 0) IsNot Nothing Then Ent(a, 0).HasCollision = B(a, 1)
                Case Hash.SET_ENTITY_PROOFS
                    ' Only the bullet flag is kept; the other proof flags in later arguments,
                    ' which the game applies, are ignored.
                    If Ent(a, 0) IsNot Nothing Then Ent(a, 0).BulletProof = B(a, 1)
                Case Hash.SET_ENTITY_MAX_SPEED
                    If Ent(a, 0) IsNot Nothing Then Ent(a, 0).MaxSpeed = F(a, 1)
                Case Hash.SET_PED_GRAVITY, Hash.SET_VEHICLE_GRAVITY, Hash.SET_ENTITY_HAS_GRAVITY
                    If Ent(a, 0) IsNot Nothing Then Ent(a, 0).HasGravity = B(a, 1)
                Case Hash.ATTACH_ENTITY_TO_ENTITY
                    Ent(a, 0)?.AttachTo(Ent(a, 1), I(a, 2), V3(a, 3), V3(a, 6))
                Case Hash.IS_ENTITY_ATTACHED_TO_ANY_PED, Hash.IS_ENTITY_ATTACHED_TO_ANY_VEHICLE, Hash.IS_ENTITY_ATTACHED_TO_ANY_OBJECT
                    Dim e = Ent(a, 0)
                    If e Is Nothing OrElse Not e.IsAttached() Then Return False
                    If native = Hash.IS_ENTITY_ATTACHED_TO_ANY_PED Then Return TypeOf e.Parent Is Ped
                    If native = Hash.IS_ENTITY_ATTACHED_TO_ANY_VEHICLE Then Return TypeOf e.Parent Is Vehicle
                    Return TypeOf e.Parent Is Prop
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    ' Unlike the game, which finds any named bone on any entity, only the vehicle
                    ' seat bone names resolve here, to their position in SeatBoneNames plus one;
                    ' everything else gives -1.
                    Dim k = Array.IndexOf(Vehicle.SeatBoneNames, S(a, 1))
                    Return If(TypeOf Ent(a, 0) Is Vehicle AndAlso k >= 0, k + 1, -1)
                Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE
                    Dim e = Ent(a, 0)
                    If e Is Nothing OrElse I(a, 1) = -1 Then Return Vector3.Zero
                    Return e.GetOffsetInWorldCoords(e.BoneOffset(I(a, 1)))
                Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
                    Return Ent(a, 0)?.GetOffsetFromWorldCoords(V3(a, 1))
                Case Hash.START_ENTITY_FIRE
                    If Ent(a, 0) Is Nothing Then Return 0
                    Ent(a, 0).OnFire = True
                    Return Host.NewId()
                Case Hash.STOP_ENTITY_FIRE
                    If Ent(a, 0) IsNot Nothing Then Ent(a, 0).OnFire = False
                Case Hash.GET_NUMBER_OF_FIRES_IN_RANGE
                    Return Enumerable.Count(Host.Entities.Values, Function(e As Entity) e.OnFire AndAlso e.Position.DistanceTo(V3(a, 0)) <= F(a, 3))

                ' Peds.
                Case Hash.GET_PED_BONE_INDEX
                    Return PedArg(a)?.GetBoneIndex(CType(I(a, 1), Bone))
                Case Hash.GET_PED_BONE_COORDS
                    Return PedArg(a)?.GetBoneCoord(CType(I(a, 1), Bone), V3(a, 2))
                Case Hash.IS_PED_A_PLAYER
                    Return PedArg(a) IsNot Nothing AndAlso PedArg(a) Is Host.Player.Character
                Case Hash.IS_PED_HUMAN
                    Return PedArg(a)?.IsHuman
                Case Hash.GET_PED_TYPE
                    Return PedArg(a)?.PedType
                Case Hash.SET_PED_CAN_RAGDOLL
                    If PedArg(a) IsNot Nothing Then PedArg(a).CanRagdoll = B(a, 1)
                Case Hash.SET_PED_TO_RAGDOLL
                    PedArg(a)?.Ragdoll(I(a, 1))
                    Return PedArg(a) IsNot Nothing
                Case Hash.APPLY_DAMAGE_TO_PED
                    PedArg(a)?.Damage(I(a, 1))
                Case Hash.SET_PED_MAX_HEALTH
                    If PedArg(a) IsNot Nothing Then PedArg(a).MaxHealth = I(a, 1)
                Case Hash.SET_PED_ARMOUR
                    If PedArg(a) IsNot Nothing Then PedArg(a).Armor = I(a, 1)
                Case Hash.SET_PED_COMPONENT_VARIATION
                    If PedArg(a) IsNot Nothing Then PedArg(a).Variations(I(a, 1)) = {I(a, 2), I(a, 3)}
                Case Hash.GET_PED_DRAWABLE_VARIATION, Hash.GET_PED_TEXTURE_VARIATION
                    Dim v As Integer() = Nothing
                    If PedArg(a) Is Nothing OrElse Not PedArg(a).Variations.TryGetValue(I(a, 1), v) Then Return 0
                    Return v(If(native = Hash.GET_PED_TEXTURE_VARIATION, 1, 0))
                Case Hash.SET_PED_INTO_VEHICLE, Hash.TASK_WARP_PED_INTO_VEHICLE
                    PedArg(a)?.EnterVehicle(TryCast(Ent(a, 1), Vehicle), I(a, 2))
                Case Hash.TASK_LEAVE_VEHICLE
                    PedArg(a)?.LeaveVehicle()
                Case Hash.TASK_AIM_GUN_AT_COORD
                    ' A new task replaces the ped's fight.
                    If PedArg(a) IsNot Nothing Then PedArg(a).CombatTarget = Nothing
                Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                    ' The bullet hurts the nearest ped within half a metre of its end point.
                    Dim victim = Host.Entities.Values.OfType(Of Ped)().Where(Function(p) p.Handle <> I(a, 9) AndAlso Not p.BulletProof AndAlso p.Position.DistanceTo(V3(a, 3)) < 0.5F + p.Radius).OrderBy(Function(p) p.Position.DistanceTo(V3(a, 3))).FirstOrDefault()
                    victim?.Damage(I(a, 6))

                ' Vehicles.
                Case Hash.SET_VEHICLE_ENGINE_HEALTH
                    If VehArg(a) IsNot Nothing Then VehArg(a).EngineHealth = F(a, 1)
                Case Hash.SET_VEHICLE_PETROL_TANK_HEALTH
                    If VehArg(a) IsNot Nothing Then VehArg(a).PetrolTankHealth = F(a, 1)

                ' World and game.
                Case Hash.GET_GROUND_Z_FOR_3D_COORD
                    Out(a, 3).Result = Host.GroundZ(F(a, 0), F(a, 1), F(a, 2))
                    ' Ground is always reported as found, even where the game would return false
                    ' because there is no collision there.
                    Return True
                Case Hash.GET_WATER_HEIGHT
                    Dim h As Single
                    If Not Host.WaterAt(V3(a, 0), h) Then Return False
                    Out(a, 3).Result = h
                    Return True
                Case Hash.GET_HASH_KEY
                    Return Host.ToInt(Host.Joaat(S(a, 0)))
                Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE
                    ' Fixed at 0, where the game reports the current follow camera view mode.
                    Return 0
                Case Hash.GET_TIME_SINCE_LAST_DEATH
                    Return If(Host.DeathTime < 0, -1, CInt(Host.GameTime - Host.DeathTime))
                Case Hash.GET_TIME_SINCE_LAST_ARREST
                    ' Fixed at -1, as if the player had never been arrested, where the game counts
                    ' the time since the last arrest.
                    Return -1
                Case Hash._START_SCREEN_EFFECT
                    If Not Host.ScreenEffects.Contains(S(a, 0)) Then Host.ScreenEffects.Add(S(a, 0))
                Case Hash._STOP_SCREEN_EFFECT
                    Host.ScreenEffects.Remove(S(a, 0))
                Case Hash._STOP_ALL_SCREEN_EFFECTS
                    Host.ScreenEffects.Clear()
            End Select
            Return Nothing
        End Function

        ''' <summary>A native's answer as the caller's type; Nothing gives the type's default.</summary>
        Function Cast(Of T)(o As Object) As T
            If o Is Nothing Then Return Nothing
            If TypeOf o Is T Then Return DirectCast(o, T)
            Dim target = If(GetType(T).IsEnum, [Enum].GetUnderlyingType(GetType(T)), GetType(T))
            If TypeOf o Is Integer AndAlso (target Is GetType(UInteger) OrElse target Is GetType(ULong)) Then o = CLng(o) And &HFFFFFFFFL
            o = Convert.ChangeType(o, target)
            If GetType(T).IsEnum Then o = [Enum].ToObject(GetType(T), o)
            Return DirectCast(o, T)
        End Function

        Private Function Value(a As InputArgument(), k As Integer) As Object
            Return If(a IsNot Nothing AndAlso k < a.Length AndAlso a(k) IsNot Nothing, a(k).Value, Nothing)
        End Function

        Private Function I(a As InputArgument(), k As Integer) As Integer
            Dim o = Value(a, k)
            Return If(o Is Nothing OrElse TypeOf o Is String, 0, CInt(Convert.ToDouble(o)))
        End Function

        Private Function F(a As InputArgument(), k As Integer) As Single
            Dim o = Value(a, k)
            Return If(o Is Nothing OrElse TypeOf o Is String, 0F, CSng(Convert.ToDouble(o)))
        End Function

        Private Function B(a As InputArgument(), k As Integer) As Boolean
            Return I(a, k) <> 0
        End Function

        Private Function S(a As InputArgument(), k As Integer) As String
            Return Convert.ToString(Value(a, k))
        End Function

        Private Function V3(a As InputArgument(), k As Integer) As Vector3
            Return New Vector3(F(a, k), F(a, k + 1), F(a, k + 2))
        End Function

        Private Function Out(a As InputArgument(), k As Integer) As OutputArgument
            Return If(TryCast(If(k < a.Length, a(k), Nothing), OutputArgument), New OutputArgument())
        End Function

        Private Function Ent(a As InputArgument(), k As Integer) As Entity
            Dim o = Value(a, k), e As Entity = Nothing
            If TypeOf o Is Integer Then Host.Entities.TryGetValue(CInt(o), e)
            Return e
        End Function

        Private Function PedArg(a As InputArgument()) As Ped
            Return TryCast(Ent(a, 0), Ped)
        End Function

        Private Function VehArg(a As InputArgument()) As Vehicle
            Return TryCast(Ent(a, 0), Vehicle)
        End Function

        ''' <summary>The animation named by (entity, dict, name) in the first three arguments.</summary>
        Private Function AnimArg(a As InputArgument()) As Anim
            Return Ent(a, 0)?.FindAnim(S(a, 1), S(a, 2))
        End Function

        Private Function Control(states As HashSet(Of Integer), a As InputArgument()) As Boolean
            Return states.Contains(I(a, 1))
        End Function
    End Module

End Namespace
