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

        ' The game's hashes of the natives that the code calls by a raw hash: answered as by their names.
        Private ReadOnly gameHashes As New Dictionary(Of ULong, Hash) From {
            {&H8524A8B0171D5E07UL, Hash.SET_ENTITY_ROTATION}, {&HE46A3FCBDE2A1B1UL, Hash.SET_ENTITY_MAX_SPEED},
            {&HA9A41C1E940FB0E8UL, Hash.DISABLE_PED_PAIN_AUDIO}}

        ' Native call: arguments are recorded; the listed natives are answered.
        Friend Function CallNative(hash As Hash, args As InputArgument()) As Object
            If gameHashes.ContainsKey(hash) Then hash = gameHashes(hash)
            Dim a As New List(Of Object)
            For Each x As InputArgument In If(args, New InputArgument() {})
                Dim o As Object = If(x Is Nothing, Nothing, x.Value)
                a.Add(o)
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
                Case Hash.IS_USING_KEYBOARD_AND_MOUSE
                    Return Not Controller

                ' ---- animations
                Case Hash.HAS_ANIM_DICT_LOADED, Hash.HAS_CLIP_SET_LOADED, Hash.HAS_NAMED_PTFX_ASSET_LOADED,
                     Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE
                    ' These all answer True at once, whereas the game reports an asset as loaded
                    ' only some frames after it is requested; no particle effect is drawn here.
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

                ' ---- particle effects
                Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE
                    ' Only a fresh id from the shared counter comes back; unlike the game, no
                    ' looped effect is started or tracked.
                    nextId += 1
                    Return nextId

                ' ---- sounds by name
                Case Hash.GET_SOUND_ID
                    nextId += 1
                    GameSounds(nextId) = True
                    Return nextId
                Case Hash.RELEASE_SOUND_ID
                    GameSounds.Remove(N(0))
                Case Hash.PLAY_SOUND_FROM_ENTITY
                    PlayGameSound(N(0), S(1), S(3))
                Case Hash.STOP_SOUND
                    If GameSounds.ContainsKey(N(0)) Then GameSounds(N(0)) = True
                Case Hash.PLAY_PAIN
                    If ped IsNot Nothing Then Log("sound pain " & N(1) & " [ped " & ped.Handle & "]")
                Case Hash.HAS_SOUND_FINISHED
                    Return Not GameSounds.ContainsKey(N(0)) OrElse GameSounds(N(0))

                ' ---- screen
                Case Hash.SET_TIMECYCLE_MODIFIER
                    TimecycleModifier = S(0)
                Case Hash.CLEAR_TIMECYCLE_MODIFIER
                    TimecycleModifier = ""
                Case Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT
                    pendingText = ""
                Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
                    pendingText &= S(0)
                Case Hash.END_TEXT_COMMAND_DISPLAY_TEXT
                    DrawText(pendingText)
                Case Hash.DRAW_MARKER
                    ' Only the marker type and position are used; the size, color, rotation and
                    ' the other arguments the game reads are ignored.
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

                ' ---- peds and entities
                Case Hash.SET_PED_TO_RAGDOLL
                    If ped IsNot Nothing AndAlso ped.CanRagdoll Then ped.RagdollUntil = GameTime + N(1) : Return True
                    Return False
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
                Case Hash.GET_PED_BONE_INDEX
                    ' The bone id is handed back as its own index, and any bone name gives 0,
                    ' whereas the game maps both to the entity's actual skeleton index.
                    Return N(1)
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    Return 0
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
                    ' The game gives the player a fresh ped of that model: its health is the default again.
                    PlayerPed.HP = 200 : PlayerPed.MaxHP = 200
                Case Hash.IS_PED_IN_ANY_VEHICLE
                    Return ped IsNot Nothing AndAlso ped.Vehicle IsNot Nothing
                Case Hash.GET_PED_TYPE
                    Return If(ped Is Nothing, 0, ped.PedType)
                Case Hash.SET_ENTITY_ROTATION
                    If ent IsNot Nothing Then ent.Rotation = V(1)
                Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
                    Return If(ent Is Nothing, Vector3.Zero, ent.GetOffsetFromWorldCoords(V(1)))
                Case Hash.IS_ENTITY_A_PED
                    Return TypeOf ent Is Ped
                Case Hash.IS_ENTITY_A_VEHICLE
                    Return TypeOf ent Is Vehicle
                Case Hash.IS_ENTITY_AN_OBJECT
                    Return TypeOf ent Is Prop
                Case Hash.GET_GROUND_Z_FOR_3D_COORD
                    ' Ground height is always 0 and the call always succeeds, unlike the game,
                    ' which probes collision under the point and can fail.
                    If TypeOf arg(3) Is OutputArgument Then DirectCast(arg(3), OutputArgument).Value = 0.0F
                    Return True
                Case Hash.IS_ENTITY_STATIC
                    Return ent IsNot Nothing AndAlso (ent.FreezePosition OrElse TypeOf ent Is Prop AndAlso ent.Vel.Length() = 0)
                Case Hash.TASK_COMBAT_PED
                    ' A ped set to fight another turns to face it.
                    If ped IsNot Nothing AndAlso E(1) IsNot Nothing Then ped.Heading = DirectionToRotation(E(1).Pos - ped.Pos).Z
                Case Hash.ARE_PLAYER_FLASHING_STARS_ABOUT_TO_DROP
                    Return False
                Case Hash.APPLY_DAMAGE_TO_PED
                    Damage(ped, N(1), Nothing, False)
                Case Hash.IS_PED_IN_COMBAT
                    ' Combat is derived only from ped type, wanted level, liveness and the target
                    ' being the player, not from the tasks the game tracks.
                    Return ped IsNot Nothing AndAlso ped.PedType = 6 AndAlso Wanted > 0 AndAlso ped.IsAlive AndAlso E(1) Is PlayerPed
                Case Hash.GET_RELATIONSHIP_BETWEEN_PEDS
                    Dim other As Entity = E(1)
                    ' The relationship comes from ped type and wanted level alone rather than from
                    ' the game's relationship groups; every other pair gets 3.
                    If ped IsNot Nothing AndAlso Wanted > 0 AndAlso ((ped.PedType = 6 AndAlso other Is PlayerPed) OrElse (ped Is PlayerPed AndAlso TypeOf other Is Ped AndAlso DirectCast(other, Ped).PedType = 6)) Then Return 5
                    Return 3
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
                    Return ent IsNot Nothing AndAlso ent.LastDamager IsNot Nothing AndAlso ent.LastDamager Is E(1)
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_PED
                    Return ent IsNot Nothing AndAlso TypeOf ent.LastDamager Is Ped
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_VEHICLE
                    Return ent IsNot Nothing AndAlso TypeOf ent.LastDamager Is Vehicle
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                    If ent IsNot Nothing Then ent.LastDamager = Nothing
                Case Hash.GET_PED_LAST_DAMAGE_BONE
                    If ped Is Nothing OrElse Not ped.HasDamageBone Then Return False
                    ' The bone reported is always the pelvis, whereas the game gives the bone that
                    ' was actually hit.
                    DirectCast(arg(1), OutputArgument).Value = CInt(Bone.SKEL_Pelvis)
                    Return True
                Case Hash.CLEAR_PED_LAST_DAMAGE_BONE
                    If ped IsNot Nothing Then ped.HasDamageBone = False

                ' ---- cameras
                Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE
                    ' The view mode is fixed at 1; the game reports the camera's current mode.
                    Return 1
            End Select
            ' A native not listed here changes nothing and gives Nothing, which ConvertResult
            ' turns into the default of the requested type.
            Return Nothing
        End Function

        Private Function ToSingle(o As Object) As Single
            If o Is Nothing Then Return 0
            If TypeOf o Is Boolean Then Return If(CBool(o), 1, 0)
            If TypeOf o Is Entity Then Return DirectCast(o, Entity).Handle
            If TypeOf o Is Player Then Return 0
            If TypeOf o Is String OrElse TypeOf o Is OutputArgument Then Return 0
            Return Convert.ToSingle(o, CultureInfo.InvariantCulture)
        End Function

        Private Function ToInt(o As Object) As Integer
            If TypeOf o Is Integer Then Return CInt(o)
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
