' Part of the stand-in of the game's scripting host (not the real host): the natives the engine answers.
Imports System.Globalization
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace SHVDN

    Partial Public Module Host

        Public Function ConvertResult(Of T)(r As Object) As T
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            Dim tt As Type = GetType(T)
            If TypeOf r Is Entity Then
                If tt Is GetType(Integer) Then Return DirectCast(CObj(DirectCast(r, Entity).Handle), T)
                Return Nothing
            End If
            If GetType(Entity).IsAssignableFrom(tt) Then
                Dim e As Entity = FindEntity(Convert.ToInt32(r))
                If TypeOf e Is T Then Return DirectCast(CObj(e), T)
                Return Nothing
            End If
            If TypeOf r Is Vector3 OrElse tt Is GetType(Vector3) Then Return Nothing
            Try
                If tt.IsEnum Then Return DirectCast([Enum].ToObject(tt, Convert.ToInt64(r)), T)
                Return DirectCast(Convert.ChangeType(r, tt, CultureInfo.InvariantCulture), T)
            Catch
                Return Nothing
            End Try
        End Function

        ' Native call: arguments (a Vector3 counts as three numbers) are recorded; the listed natives are answered.
        Friend Function CallNative(hash As Hash, args As InputArgument()) As Object
            Dim a As New List(Of Object)
            For Each x As InputArgument In If(args, New InputArgument() {})
                Dim o As Object = If(x Is Nothing, Nothing, x.Value)
                If TypeOf o Is Vector3 Then
                    Dim q As Vector3 = DirectCast(o, Vector3)
                    a.Add(q.X) : a.Add(q.Y) : a.Add(q.Z)
                Else
                    a.Add(o)
                End If
            Next
            Dim name As String = If([Enum].IsDefined(GetType(Hash), hash), hash.ToString(), "0x" & CULng(hash).ToString("X16"))
            Record(name & "(" & String.Join(", ", a.Select(Function(o) Show(o))) & ")")
            Dim arg As Func(Of Integer, Object) = Function(i) If(i < a.Count, a(i), Nothing)
            Dim F As Func(Of Integer, Single) = Function(i) ToSingle(arg(i))
            Dim N As Func(Of Integer, Integer) = Function(i) ToInt(arg(i))
            Dim B As Func(Of Integer, Boolean) = Function(i) ToSingle(arg(i)) <> 0
            Dim S As Func(Of Integer, String) = Function(i) If(arg(i) Is Nothing, "", Convert.ToString(arg(i), CultureInfo.InvariantCulture))
            Dim E As Func(Of Integer, Entity) = Function(i) ToEntity(arg(i))
            Dim V As Func(Of Integer, Vector3) = Function(i) New Vector3(F(i), F(i + 1), F(i + 2))
            Dim P As Func(Of Integer, Ped) = Function(i) TryCast(E(i), Ped)
            Dim ent As Entity = E(0)
            Dim ped As Ped = TryCast(ent, Ped)

            Select Case hash
                ' ---- input
                Case Hash.IS_CONTROL_PRESSED
                    Return Pressed(CurControls, N(1)) AndAlso Not DisabledControls.Contains(N(1))
                Case Hash.IS_CONTROL_JUST_PRESSED
                    Return Pressed(CurControls, N(1)) AndAlso Not Pressed(PrevControls, N(1)) AndAlso Not DisabledControls.Contains(N(1))
                Case Hash.IS_CONTROL_JUST_RELEASED
                    Return Not Pressed(CurControls, N(1)) AndAlso Pressed(PrevControls, N(1)) AndAlso Not DisabledControls.Contains(N(1))
                Case Hash.IS_DISABLED_CONTROL_PRESSED
                    Return Pressed(CurControls, N(1))
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                    Return Pressed(CurControls, N(1)) AndAlso Not Pressed(PrevControls, N(1))
                Case Hash.IS_DISABLED_CONTROL_JUST_RELEASED
                    Return Not Pressed(CurControls, N(1)) AndAlso Pressed(PrevControls, N(1))
                Case Hash.DISABLE_CONTROL_ACTION
                    DisabledControls.Add(N(1))
                Case Hash.ENABLE_CONTROL_ACTION
                    DisabledControls.Remove(N(1))
                Case Hash.GET_CONTROL_NORMAL
                    Return If(DisabledControls.Contains(N(1)), 0.0F, ControlValue(CurControls, N(1)))
                Case Hash.GET_DISABLED_CONTROL_NORMAL
                    Return ControlValue(CurControls, N(1))
                Case Hash.IS_USING_KEYBOARD_AND_MOUSE
                    Return Not Controller

                ' ---- animations
                Case Hash.HAS_ANIM_DICT_LOADED, Hash.HAS_CLIP_SET_LOADED, Hash.HAS_ANIM_SET_LOADED, Hash.HAS_NAMED_PTFX_ASSET_LOADED,
                     Hash.HAS_MODEL_LOADED, Hash.IS_MODEL_VALID, Hash.IS_MODEL_IN_CDIMAGE, Hash.HAS_WEAPON_ASSET_LOADED,
                     Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, Hash.START_PARTICLE_FX_NON_LOOPED_AT_COORD
                    Return True
                Case Hash.TASK_PLAY_ANIM
                    If ent Is Nothing Then Return Nothing
                    Dim st As New AnimState With {.Flags = N(6), .DurationMs = F(5)}
                    If F(7) > 0 Then st.Speed = F(7)
                    ent.Anims(AnimKey(S(1), S(2))) = st
                Case Hash.STOP_ANIM_TASK
                    If ent IsNot Nothing Then ent.Anims.Remove(AnimKey(S(1), S(2)))
                Case Hash.IS_ENTITY_PLAYING_ANIM
                    Return ent IsNot Nothing AndAlso ent.Anims.ContainsKey(AnimKey(S(1), S(2)))
                Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                    Dim st As AnimState = FindAnim(ent, S(1), S(2))
                    Return If(st Is Nothing, 0.0F, st.Phase)
                Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                    Dim st As AnimState = FindAnim(ent, S(1), S(2))
                    If st IsNot Nothing Then st.Phase = F(3)
                Case Hash.SET_ENTITY_ANIM_SPEED
                    Dim st As AnimState = FindAnim(ent, S(1), S(2))
                    If st IsNot Nothing Then st.Speed = F(3)
                Case Hash.GET_ENTITY_ANIM_TOTAL_TIME
                    Return 1000.0F
                Case Hash.GET_ANIM_DURATION
                    Return 1.0F
                Case Hash.SET_PED_MOVEMENT_CLIPSET
                    If ped IsNot Nothing Then ped.Clipset = S(1)
                Case Hash.RESET_PED_MOVEMENT_CLIPSET
                    If ped IsNot Nothing Then ped.Clipset = ""

                ' ---- particle effects
                Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, Hash.START_PARTICLE_FX_LOOPED_AT_COORD,
                     Hash.START_NETWORKED_PARTICLE_FX_LOOPED_ON_ENTITY
                    nextId += 1
                    LoopedFx.Add(nextId)
                    Return nextId
                Case Hash.STOP_PARTICLE_FX_LOOPED, Hash.REMOVE_PARTICLE_FX
                    LoopedFx.Remove(N(0))
                Case Hash.DOES_PARTICLE_FX_LOOPED_EXIST
                    Return LoopedFx.Contains(N(0))

                ' ---- sounds by name
                Case Hash.GET_SOUND_ID
                    nextId += 1
                    GameSounds(nextId) = True
                    Return nextId
                Case Hash.RELEASE_SOUND_ID
                    GameSounds.Remove(N(0))
                Case Hash.PLAY_SOUND_FROM_ENTITY
                    PlayGameSound(N(0), S(1), S(3))
                Case Hash.PLAY_SOUND_FROM_COORD
                    PlayGameSound(N(0), S(1), S(5))
                Case Hash.PLAY_SOUND_FRONTEND, Hash.PLAY_SOUND
                    PlayGameSound(N(0), S(1), S(2))
                Case Hash.STOP_SOUND
                    If GameSounds.ContainsKey(N(0)) Then GameSounds(N(0)) = True
                Case Hash.PLAY_PAIN
                    If ped IsNot Nothing Then Log("sound pain " & N(1) & " [ped " & ped.Handle & "]")
                Case Hash.HAS_SOUND_FINISHED
                    Return Not GameSounds.ContainsKey(N(0)) OrElse GameSounds(N(0))

                ' ---- screen
                Case Hash.ANIMPOSTFX_PLAY, Hash._START_SCREEN_EFFECT
                    ScreenEffects.Add(S(0))
                Case Hash.ANIMPOSTFX_STOP, Hash._STOP_SCREEN_EFFECT
                    ScreenEffects.Remove(S(0))
                Case Hash.ANIMPOSTFX_STOP_ALL
                    ScreenEffects.Clear()
                Case Hash.ANIMPOSTFX_IS_RUNNING
                    Return ScreenEffects.Contains(S(0))
                Case Hash.SET_TIMECYCLE_MODIFIER
                    TimecycleModifier = S(0)
                Case Hash.CLEAR_TIMECYCLE_MODIFIER
                    TimecycleModifier = ""
                Case Hash.SET_TIME_SCALE
                    TimeScale = F(0)
                Case Hash.SHAKE_GAMEPLAY_CAM
                    GameplayShake = S(0)
                Case Hash.STOP_GAMEPLAY_CAM_SHAKING
                    GameplayShake = Nothing
                Case Hash.IS_GAMEPLAY_CAM_SHAKING
                    Return GameplayShake IsNot Nothing
                Case Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT, Hash._SET_TEXT_ENTRY, Hash.BEGIN_TEXT_COMMAND_DISPLAY_HELP, Hash.BEGIN_TEXT_COMMAND_THEFEED_POST
                    pendingText = ""
                Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, Hash.ADD_TEXT_COMPONENT_STRING, Hash.ADD_TEXT_COMPONENT_INTEGER,
                     Hash.ADD_TEXT_COMPONENT_FLOAT
                    pendingText &= S(0)
                Case Hash.END_TEXT_COMMAND_DISPLAY_TEXT, Hash._DRAW_TEXT
                    DrawText(pendingText)
                Case Hash.END_TEXT_COMMAND_DISPLAY_HELP
                    DrawText("help: " & pendingText)
                Case Hash.END_TEXT_COMMAND_THEFEED_POST_TICKER
                    Log("notification: " & pendingText)
                Case Hash.DRAW_MARKER
                    DrawMarker(N(0), V(1))

                ' ---- world effects
                Case Hash.ADD_EXPLOSION
                    Explosion(Nothing, V(0), N(3), F(4))
                Case Hash.ADD_OWNED_EXPLOSION
                    Explosion(ent, V(1), N(4), F(5))
                Case Hash.ADD_DECAL
                    nextId += 1
                    Return nextId
                Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                    ShootBullet(V(0), V(3), N(6), E(9))
                Case Hash.EXPLODE_VEHICLE
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).Explode()

                ' ---- peds and entities
                Case Hash.SET_PED_TO_RAGDOLL
                    If ped IsNot Nothing AndAlso ped.CanRagdoll Then ped.RagdollUntil = GameTime + N(1) : Return True
                    Return False
                Case Hash.IS_PED_RAGDOLL
                    Return ped IsNot Nothing AndAlso ped.IsRagdoll
                Case Hash.SET_PED_CAN_RAGDOLL
                    If ped IsNot Nothing Then ped.CanRagdoll = B(1)
                Case Hash.SET_ENTITY_PROOFS
                    If ent IsNot Nothing Then
                        ent.IsBulletProof = B(1) : ent.IsFireProof = B(2) : ent.IsExplosionProof = B(3)
                        ent.IsCollisionProof = B(4) : ent.IsMeleeProof = B(5)
                    End If
                Case Hash.SET_ENTITY_COLLISION
                    If ent IsNot Nothing Then ent.Collision = B(1)
                Case Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING
                    Return ent IsNot Nothing AndAlso CollidedWithAnything(ent)
                Case Hash.ATTACH_ENTITY_TO_ENTITY
                    If ent IsNot Nothing Then ent.AttachTo(E(1), N(2), V(3), V(6))
                Case Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY
                    If ent IsNot Nothing Then ent.AttachTo(E(1), N(2), V(4), V(10))
                Case Hash.DETACH_ENTITY
                    If ent IsNot Nothing Then ent.Detach()
                Case Hash.IS_ENTITY_ATTACHED
                    Return ent IsNot Nothing AndAlso ent.IsAttached()
                Case Hash.IS_ENTITY_ATTACHED_TO_ENTITY
                    Return ent IsNot Nothing AndAlso ent.IsAttachedTo(E(1))
                Case Hash.GET_PED_BONE_INDEX
                    Return N(1)
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    Return 0
                Case Hash.GET_PED_BONE_COORDS
                    If ent Is Nothing Then Return Vector3.Zero
                    Return BoneCoord(ent, N(1), V(2))
                Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE
                    If ent Is Nothing Then Return Vector3.Zero
                    Return BoneCoord(ent, N(1), Vector3.Zero)
                Case Hash.GET_ROOM_KEY_FROM_ENTITY
                    Return 0
                Case Hash.SET_PED_COMPONENT_VARIATION
                    If ped IsNot Nothing Then ped.Components(N(1)) = {N(2), N(3)}
                Case Hash.GET_PED_DRAWABLE_VARIATION, Hash.GET_PED_TEXTURE_VARIATION
                    If ped Is Nothing OrElse Not ped.Components.ContainsKey(N(1)) Then Return 0
                    Return ped.Components(N(1))(If(hash = Hash.GET_PED_DRAWABLE_VARIATION, 0, 1))
                Case Hash.SET_PED_DEFAULT_COMPONENT_VARIATION
                    If ped IsNot Nothing Then ped.Components.Clear()
                Case Hash.SET_PLAYER_MODEL
                    PlayerPed.Model = If(TypeOf arg(1) Is String, New Model(S(1)), New Model(N(1)))
                Case Hash.GET_PED_IN_VEHICLE_SEAT
                    If TypeOf ent Is Vehicle Then Return PedInSeat(DirectCast(ent, Vehicle), N(1))
                    Return Nothing
                Case Hash.SET_PED_INTO_VEHICLE
                    If ped IsNot Nothing AndAlso TypeOf E(1) Is Vehicle Then ped.Vehicle = DirectCast(E(1), Vehicle) : ped.Seat = N(2)
                Case Hash.IS_PED_IN_ANY_VEHICLE
                    Return ped IsNot Nothing AndAlso ped.Vehicle IsNot Nothing
                Case Hash.IS_PED_IN_VEHICLE
                    Return ped IsNot Nothing AndAlso ped.Vehicle IsNot Nothing AndAlso ped.Vehicle Is E(1)
                Case Hash.IS_PED_A_PLAYER
                    Return ped IsNot Nothing AndAlso ped Is PlayerPed
                Case Hash.IS_PED_HUMAN
                    Return ped IsNot Nothing
                Case Hash.GET_PED_TYPE
                    Return If(ped Is Nothing, 0, ped.PedType)
                Case Hash.APPLY_FORCE_TO_ENTITY
                    If ent IsNot Nothing Then ent.ApplyForce(If(B(9), ent.GetOffsetInWorldCoords(V(2)) - ent.Pos, V(2)))
                Case Hash.APPLY_FORCE_TO_ENTITY_CENTER_OF_MASS
                    If ent IsNot Nothing Then ent.ApplyForce(If(B(6), ent.GetOffsetInWorldCoords(V(2)) - ent.Pos, V(2)))
                Case Hash.SET_ENTITY_VELOCITY
                    If ent IsNot Nothing Then ent.Vel = V(1)
                Case Hash.GET_ENTITY_VELOCITY
                    Return If(ent Is Nothing, Vector3.Zero, ent.Vel)
                Case Hash.SET_ENTITY_COORDS, Hash.SET_ENTITY_COORDS_NO_OFFSET
                    If ent IsNot Nothing Then ent.Pos = V(1)
                Case Hash.GET_ENTITY_COORDS
                    Return If(ent Is Nothing, Vector3.Zero, ent.Pos)
                Case Hash.SET_ENTITY_HEADING
                    If ent IsNot Nothing Then ent.Heading = F(1)
                Case Hash.GET_ENTITY_HEADING
                    Return If(ent Is Nothing, 0.0F, ent.Heading)
                Case Hash.SET_ENTITY_ROTATION
                    If ent IsNot Nothing Then ent.Rotation = V(1)
                Case Hash.GET_ENTITY_ROTATION
                    Return If(ent Is Nothing, Vector3.Zero, ent.Rot)
                Case Hash.GET_ENTITY_SPEED
                    Return If(ent Is Nothing, 0.0F, ent.Vel.Length())
                Case Hash.GET_ENTITY_FORWARD_VECTOR
                    Return If(ent Is Nothing, Vector3.Zero, ent.ForwardVector)
                Case Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS
                    Return If(ent Is Nothing, Vector3.Zero, ent.GetOffsetInWorldCoords(V(1)))
                Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
                    Return If(ent Is Nothing, Vector3.Zero, ent.GetOffsetFromWorldCoords(V(1)))
                Case Hash.SET_ENTITY_HEALTH
                    If ent IsNot Nothing Then ent.HP = N(1)
                Case Hash.GET_ENTITY_HEALTH
                    Return If(ent Is Nothing, 0, ent.HP)
                Case Hash.GET_ENTITY_MAX_HEALTH
                    Return If(ent Is Nothing, 0, ent.MaxHP)
                Case Hash.SET_ENTITY_MAX_HEALTH
                    If ent IsNot Nothing Then ent.MaxHP = N(1)
                Case Hash.SET_ENTITY_INVINCIBLE
                    If ent IsNot Nothing Then ent.Invincible = B(1)
                Case Hash.SET_PLAYER_INVINCIBLE
                    PlayerPed.Invincible = B(1)
                Case Hash.SET_ENTITY_VISIBLE
                    If ent IsNot Nothing Then ent.IsVisible = B(1)
                Case Hash.IS_ENTITY_VISIBLE
                    Return ent IsNot Nothing AndAlso ent.IsVisible
                Case Hash.SET_ENTITY_ALPHA
                    If ent IsNot Nothing Then ent.Alpha = N(1)
                Case Hash.RESET_ENTITY_ALPHA
                    If ent IsNot Nothing Then ent.Alpha = 255
                Case Hash.GET_ENTITY_ALPHA
                    Return If(ent Is Nothing, 0, ent.Alpha)
                Case Hash.FREEZE_ENTITY_POSITION
                    If ent IsNot Nothing Then ent.FreezePosition = B(1)
                Case Hash.SET_ENTITY_HAS_GRAVITY, Hash.SET_PED_GRAVITY, Hash.SET_VEHICLE_GRAVITY
                    If ent IsNot Nothing Then ent.Gravity = B(1)
                Case Hash.DOES_ENTITY_EXIST
                    Return ent IsNot Nothing AndAlso Not ent.Deleted
                Case Hash.DELETE_ENTITY
                    If TypeOf arg(0) Is OutputArgument Then ent = ToEntity(DirectCast(arg(0), OutputArgument).Value)
                    If ent IsNot Nothing Then ent.Delete()
                Case Hash.IS_ENTITY_DEAD, Hash.IS_PED_DEAD_OR_DYING
                    Return ent Is Nothing OrElse ent.IsDead
                Case Hash.IS_ENTITY_A_PED
                    Return TypeOf ent Is Ped
                Case Hash.IS_ENTITY_A_VEHICLE
                    Return TypeOf ent Is Vehicle
                Case Hash.IS_ENTITY_AN_OBJECT
                    Return TypeOf ent Is Prop
                Case Hash.IS_ENTITY_IN_AIR, Hash.IS_PED_FALLING
                    Return ent IsNot Nothing AndAlso ent.IsInAir
                Case Hash.GET_ENTITY_HEIGHT_ABOVE_GROUND
                    Return If(ent Is Nothing, 0.0F, ent.Pos.Z)
                Case Hash.GET_ENTITY_MODEL
                    Return If(ent Is Nothing, 0, ent.Model.Hash)
                Case Hash.GET_GROUND_Z_FOR_3D_COORD
                    If TypeOf arg(3) Is OutputArgument Then DirectCast(arg(3), OutputArgument).Value = 0.0F
                    Return True
                Case Hash.IS_ENTITY_ON_SCREEN
                    Return ent IsNot Nothing AndAlso ent.IsOnScreen
                Case Hash.IS_ENTITY_STATIC
                    Return ent IsNot Nothing AndAlso (ent.FreezePosition OrElse TypeOf ent Is Prop AndAlso ent.Vel.Length() = 0)
                Case Hash.TASK_COMBAT_PED
                    ' A ped set to fight another turns to face it.
                    If ped IsNot Nothing AndAlso E(1) IsNot Nothing Then ped.Heading = DirectionToRotation(E(1).Pos - ped.Pos).Z
                Case Hash.IS_PED_SHOOTING
                    Return ped IsNot Nothing AndAlso ped.IsShooting
                Case Hash.IS_PED_ON_FOOT
                    Return ped IsNot Nothing AndAlso ped.Vehicle Is Nothing
                Case Hash.SET_PLAYER_WANTED_LEVEL, Hash.SET_PLAYER_WANTED_LEVEL_NOW
                    If hash = Hash.SET_PLAYER_WANTED_LEVEL Then Game.Player.WantedLevel = N(1)
                Case Hash.GET_PLAYER_WANTED_LEVEL
                    Return Wanted
                Case Hash.CLEAR_PLAYER_WANTED_LEVEL
                    Wanted = 0
                Case Hash.ARE_PLAYER_FLASHING_STARS_ABOUT_TO_DROP
                    Return False
                Case Hash.PLAYER_PED_ID, Hash.GET_PLAYER_PED
                    Return PlayerPed
                Case Hash.PLAYER_ID
                    Return 0
                Case Hash.CLEAR_PED_TASKS
                    If ped IsNot Nothing Then ped.Task.ClearAll()
                Case Hash.CLEAR_PED_TASKS_IMMEDIATELY
                    If ped IsNot Nothing Then ped.Task.ClearAllImmediately()
                Case Hash.APPLY_DAMAGE_TO_PED
                    Damage(ped, N(1), Nothing, False)
                Case Hash.IS_PED_IN_COMBAT
                    Return ped IsNot Nothing AndAlso ped.PedType = 6 AndAlso Wanted > 0 AndAlso ped.IsAlive AndAlso E(1) Is PlayerPed
                Case Hash.GET_RELATIONSHIP_BETWEEN_PEDS
                    Dim other As Entity = E(1)
                    If ped IsNot Nothing AndAlso Wanted > 0 AndAlso ((ped.PedType = 6 AndAlso other Is PlayerPed) OrElse (ped Is PlayerPed AndAlso TypeOf other Is Ped AndAlso DirectCast(other, Ped).PedType = 6)) Then Return 5
                    Return 3
                Case Hash.GET_VEHICLE_MAX_NUMBER_OF_PASSENGERS
                    Return If(TypeOf ent Is Vehicle, 3, 0)
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
                    Return ent IsNot Nothing AndAlso ent.LastDamager IsNot Nothing AndAlso ent.LastDamager Is E(1)
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_PED
                    Return ent IsNot Nothing AndAlso TypeOf ent.LastDamager Is Ped
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_VEHICLE
                    Return ent IsNot Nothing AndAlso TypeOf ent.LastDamager Is Vehicle
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                    If ent IsNot Nothing Then ent.LastDamager = Nothing

                ' ---- models and weapons
                Case Hash.GET_HASH_KEY
                    Return HashKey(S(0))
                Case Hash.IS_MODEL_A_VEHICLE
                    Return New Model(N(0)).IsVehicle
                Case Hash.IS_THIS_MODEL_A_TRAIN
                    Return New Model(N(0)).IsTrain
                Case Hash.GIVE_WEAPON_TO_PED
                    If ped IsNot Nothing Then ped.Weapons.Give(CType(CUInt(Convert.ToInt64(arg(1)) And &HFFFFFFFFL), WeaponHash), N(2), B(4), True)
                Case Hash.GET_SELECTED_PED_WEAPON
                    Return If(ped Is Nothing, 0, ToInt32(CLng(ped.Weapons.Current.Hash)))
                Case Hash.GET_CURRENT_PED_WEAPON
                    If ped IsNot Nothing AndAlso TypeOf arg(1) Is OutputArgument Then DirectCast(arg(1), OutputArgument).Value = ToInt32(CLng(ped.Weapons.Current.Hash))
                    Return True

                ' ---- time and cameras
                Case Hash.GET_GAME_TIMER
                    Return CInt(GameTime)
                Case Hash.GET_FRAME_TIME
                    Return FrameSeconds
                Case Hash.GET_GAMEPLAY_CAM_COORD
                    Return GameplayCamPosition()
                Case Hash.GET_GAMEPLAY_CAM_ROT
                    Return GameplayCamRotation()
                Case Hash.GET_GAMEPLAY_CAM_RELATIVE_HEADING
                    Return GameplayCamera.RelativeHeading
                Case Hash.SET_GAMEPLAY_CAM_RELATIVE_HEADING
                    GameplayCamera.RelativeHeading = F(0)
                Case Hash.SET_GAMEPLAY_CAM_RELATIVE_PITCH
                    GameplayCamera.RelativePitch = F(0)
                Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE, Hash.GET_FOLLOW_VEHICLE_CAM_VIEW_MODE
                    Return 1
                Case Hash.DESTROY_ALL_CAMS
                    World.DestroyAllCameras()
                Case Hash.RENDER_SCRIPT_CAMS
                    If Not B(0) Then RenderCam = Nothing

                ' ---- vehicles
                Case Hash.SET_VEHICLE_FORWARD_SPEED
                    If ent IsNot Nothing Then ent.Vel = ent.ForwardVector * F(1)
                Case Hash.SET_VEHICLE_ENGINE_HEALTH
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).EngineHealth = F(1)
                Case Hash.GET_VEHICLE_ENGINE_HEALTH
                    Return If(TypeOf ent Is Vehicle, DirectCast(ent, Vehicle).EngineHealth, 0.0F)
                Case Hash.SET_VEHICLE_DOOR_BROKEN
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).BreakDoor(CType(N(1), VehicleDoor))
                Case Hash.SET_VEHICLE_TYRE_BURST
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).BurstTire(N(1))
                Case Hash.SMASH_VEHICLE_WINDOW
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).SmashWindow(CType(N(1), VehicleWindow))
                Case Hash.SET_VEHICLE_LIVERY
                    If TypeOf ent Is Vehicle Then DirectCast(ent, Vehicle).Livery = N(1)
                Case Hash.GET_VEHICLE_LIVERY
                    Return If(TypeOf ent Is Vehicle, DirectCast(ent, Vehicle).Livery, -1)
            End Select
            Return Nothing
        End Function

        Private Function ToSingle(o As Object) As Single
            If o Is Nothing Then Return 0
            If TypeOf o Is Boolean Then Return If(CBool(o), 1, 0)
            If TypeOf o Is Entity Then Return DirectCast(o, Entity).Handle
            If TypeOf o Is Player Then Return 0
            If TypeOf o Is String OrElse TypeOf o Is OutputArgument OrElse TypeOf o Is Camera Then Return 0
            Return Convert.ToSingle(o, CultureInfo.InvariantCulture)
        End Function

        Private Function ToInt(o As Object) As Integer
            If TypeOf o Is Integer Then Return CInt(o)
            If TypeOf o Is Long OrElse TypeOf o Is UInteger OrElse TypeOf o Is Short OrElse TypeOf o Is Byte Then Return ToInt32(Convert.ToInt64(o))
            If TypeOf o Is ULong Then Return ToInt32(CLng(CULng(o) And &HFFFFFFFFUL))
            Return CInt(System.Math.Truncate(ToSingle(o)))
        End Function

        Friend Function ToEntity(o As Object) As Entity
            If TypeOf o Is Entity Then Return DirectCast(o, Entity)
            If TypeOf o Is Player Then Return PlayerPed
            If TypeOf o Is Integer Then Return FindEntity(CInt(o))
            Return Nothing
        End Function

        Private Function AnimKey(dict As String, name As String) As String
            Return (dict & "|" & name).ToLowerInvariant()
        End Function
        Private Function FindAnim(e As Entity, dict As String, name As String) As AnimState
            Dim st As AnimState = Nothing
            If e IsNot Nothing Then e.Anims.TryGetValue(AnimKey(dict, name), st)
            Return st
        End Function

        Private Sub PlayGameSound(id As Integer, name As String, soundSet As String)
            GameSounds(id) = False
            Log("sound " & name & " [" & soundSet & "]")
        End Sub

    End Module

End Namespace
