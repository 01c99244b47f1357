Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

''' <summary>
''' Shared helpers of the script, on top of the host API: entity tests, maths, animation, particle
''' effects, sounds, damage, input, camera, screen and melee attacks.
''' </summary>
Public Module THelper

#Region "Enums"

    ' Control indices as the game numbers them (INPUT_*).
    Public Enum controls
        INPUT_WEAPON_WHEEL_NEXT = 14
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DUCK = 36
        INPUT_SELECT_WEAPON = 37
        INPUT_COVER = 44
        INPUT_DETONATE = 47
        INPUT_CONTEXT = 51
        INPUT_DIVE = 55
        INPUT_VEH_DUCK = 73
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_CELLPHONE_DOWN = 173
        INPUT_REPLAY_TOOLS = 309
    End Enum

    ' Flags of TASK_PLAY_ANIM (bits as the game reads them).
    <Flags> Public Enum animFlags
        normal = 0
        [loop] = 1
        [repeat] = 1
        stopOnLastFrame = 2
        notInterruptable = 8
        upperBody = 16
        upperBodyOnly = 16
        secondary = 32
        secondaryAnim = 32
        enablePlCtrl = 32
        uppercontrol_repeat = 49
        moveBoner = 4
        unk2_air = 2048
    End Enum

    Public Enum TExplosionType
        Bike = 10
        Boat = 15
    End Enum

    Public Enum TDecalTypes
        bang_concrete_bang = 3000
        bang_concrete_bang2 = 3001
        bang_glass = 3006
        bang_glass2 = 3007
    End Enum

    Public Enum TRagdollType
        Normal = 0
    End Enum

    ' Pain ids of PLAY_PAIN.
    Public Enum TPainType
        pain_punch_1 = 27
        pain_punch_3 = 29
        pain_long = 7
        pain_eletric_shock = 8
    End Enum

#End Region

#Region "Entities"

    Private helperRnd As New Random()

    Public Function Exists(ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso ent.Exists()
    End Function

    Public Function isPed(ent As Entity) As Boolean
        Return Exists(ent) AndAlso (TypeOf ent Is Ped OrElse [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_PED, ent))
    End Function

    Public Function isVehicle(ent As Entity) As Boolean
        Return Exists(ent) AndAlso (TypeOf ent Is Vehicle OrElse [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_VEHICLE, ent))
    End Function

    Public Function isObject(ent As Entity) As Boolean
        Return Exists(ent) AndAlso (TypeOf ent Is Prop OrElse [Function].Call(Of Boolean)(Hash.IS_ENTITY_AN_OBJECT, ent))
    End Function

    ' Ped types 6 (cop), 27 (swat) and 29 (army).
    Public Function isCop(ped As Ped) As Boolean
        If Not Exists(ped) Then Return False
        Dim pedType As Integer = [Function].Call(Of Integer)(Hash.GET_PED_TYPE, ped)
        Return pedType = 6 OrElse pedType = 27 OrElse pedType = 29
    End Function

    ' A ped of a group (e.g. the player's followers) or an animal (type 28) is never grabbed.
    Public Function isGroupOrHorse(ent As Entity) As Boolean
        If Not isPed(ent) Then Return False
        Return [Function].Call(Of Boolean)(Hash.IS_PED_IN_GROUP, ent) OrElse [Function].Call(Of Integer)(Hash.GET_PED_TYPE, ent) = 28
    End Function

    ' The ped, or the driver of the vehicle, that fights or hates the player and is no cop (a
    ' criminal): a free target for the player's allies.
    Public Function isWantedNPC_Helper(ent As Entity) As Boolean
        Dim ped As Ped = npcOf(ent)
        If ped Is Nothing OrElse isCop(ped) Then Return False
        Return [Function].Call(Of Boolean)(Hash.IS_PED_IN_COMBAT, ped, Game.Player.Character) OrElse
            [Function].Call(Of Integer)(Hash.GET_RELATIONSHIP_BETWEEN_PEDS, ped, Game.Player.Character) = 5
    End Function

    ' Any other living ped (or driven vehicle) but the player: a free target for enemy heroes.
    Public Function isNonWantedNPC_Helper(ent As Entity) As Boolean
        Return npcOf(ent) IsNot Nothing AndAlso Not isWantedNPC_Helper(ent)
    End Function

    Private Function npcOf(ent As Entity) As Ped
        Dim ped As Ped = Nothing
        If isPed(ent) Then
            ped = CType(ent, Ped)
        ElseIf isVehicle(ent) Then
            ped = CType(ent, Vehicle).GetPedOnSeat(VehicleSeat.Driver)
        End If
        If Not Exists(ped) OrElse Not ped.IsAlive OrElse ped.Handle = Game.Player.Character.Handle Then Return Nothing
        Return ped
    End Function

    Public Function entityListContains(list As List(Of Entity), handle As Integer) As Boolean
        For Each ent As Entity In list
            If ent IsNot Nothing AndAlso ent.Handle = handle Then Return True
        Next
        Return False
    End Function

    Public Function pedListContains(list As List(Of Ped), handle As Integer) As Boolean
        For Each ped As Ped In list
            If ped IsNot Nothing AndAlso ped.Handle = handle Then Return True
        Next
        Return False
    End Function

    ' Sorts the list in place by distance to pos, nearest first when bAscending.
    Public Sub orderListByDistance(list As List(Of Entity), pos As Vector3, bAscending As Boolean)
        list.Sort(Function(e1 As Entity, e2 As Entity)
                      Dim c As Integer = e1.Position.DistanceTo(pos).CompareTo(e2.Position.DistanceTo(pos))
                      If bAscending Then Return c
                      Return -c
                  End Function)
    End Sub

    ''' <summary>
    ''' The entity of type T closest to the ray from origin along dir, at most maxDistFromRay metres
    ''' off it. bAliveOnly skips dead ones, bVehicles and bPeds choose the kinds, excludeHandles are
    ''' never picked, bInFrontOnly skips what is behind origin, bLineOfSight asks for a clear ray.
    ''' Nothing when none qualifies.
    ''' </summary>
    Public Function getTargetedEntity(Of T As Entity)(list As List(Of Entity), maxDistFromRay As Double, bAliveOnly As Boolean,
                                                    bVehicles As Boolean, bPeds As Boolean, excludeHandles As List(Of Integer),
                                                    bInFrontOnly As Boolean, origin As Vector3, dir As Vector3, bLineOfSight As Boolean) As T
        Dim best As T = Nothing
        Dim bestDist As Double = maxDistFromRay
        dir = Vector3.Normalize(dir)
        For Each ent As Entity In list
            If Not Exists(ent) OrElse Not TypeOf ent Is T Then Continue For
            If excludeHandles IsNot Nothing AndAlso excludeHandles.Contains(ent.Handle) Then Continue For
            If bAliveOnly AndAlso Not ent.IsAlive Then Continue For
            If Not ((bPeds AndAlso isPed(ent)) OrElse (bVehicles AndAlso isVehicle(ent))) Then Continue For
            Dim toEnt As Vector3 = ent.Position - origin
            Dim along As Double = toEnt.X * dir.X + toEnt.Y * dir.Y + toEnt.Z * dir.Z
            If bInFrontOnly AndAlso along <= 0 Then Continue For
            Dim distFromRay As Double = (toEnt - dir * CSng(along)).Length()
            If distFromRay > bestDist Then Continue For
            If bLineOfSight Then
                Dim ray As RaycastResult = World.Raycast(origin, ent.Position, IntersectOptions.Everything, Game.Player.Character)
                If ray.DitHitEntity AndAlso ray.HitEntity IsNot Nothing AndAlso ray.HitEntity.Handle <> ent.Handle Then Continue For
            End If
            best = CType(ent, T)
            bestDist = distFromRay
        Next
        Return best
    End Function

    Public Function getRoomOfEntity(ent As Entity) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, ent)
    End Function

    ' Scales a push by the entity's size: 1 for a car-sized volume (about 10 m3), from 0.2 for small
    ' props up to 10 for the largest vehicles. Peds count as 1.
    Public Function getMassCoef(ent As Entity) As Double
        If Not Exists(ent) OrElse isPed(ent) Then Return 1
        Dim dims As Vector3 = ent.Model.GetDimensions()
        Dim volume As Double = System.Math.Abs(dims.X * dims.Y * dims.Z)
        Return System.Math.Max(0.2, System.Math.Min(10.0, volume / 10.0))
    End Function

    Public Function getPedBoneIndex(ped As Ped, boneId As Integer) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    ' Deletes the props of that model within radius of pos, except the given entity.
    Public Sub clearObjects(model As Model, pos As Vector3, radius As Double, except As Entity)
        For Each p As Prop In World.GetNearbyProps(pos, CSng(radius))
            If Exists(p) AndAlso p.Model.Hash = model.Hash AndAlso Not (Exists(except) AndAlso except.Handle = p.Handle) Then p.Delete()
        Next
    End Sub

    Public Function blipExists(b As Blip) As Boolean
        Return b IsNot Nothing AndAlso b.Exists()
    End Function

#End Region

#Region "Maths"

    ' Game headings: 0 is north (+Y), 90 is west (-X).
    Public Function directionToHeading(dir As Vector3) As Double
        Dim h As Double = System.Math.Atan2(-dir.X, dir.Y) * 180.0 / System.Math.PI
        If h < 0 Then h += 360.0
        Return h
    End Function

    Public Function HeadingToDirection(heading As Double) As Vector3
        Dim r As Double = heading * System.Math.PI / 180.0
        Return New Vector3(CSng(-System.Math.Sin(r)), CSng(System.Math.Cos(r)), 0.0F)
    End Function

    ' Rotation in degrees: X pitch, Y roll, Z heading (-180..180).
    Public Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        dir = Vector3.Normalize(dir)
        Dim pitch As Double = System.Math.Atan2(dir.Z, System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)) * 180.0 / System.Math.PI
        Dim yaw As Double = System.Math.Atan2(-dir.X, dir.Y) * 180.0 / System.Math.PI
        Return New Vector3(CSng(pitch), CSng(roll), CSng(yaw))
    End Function

    Public Function RotationToDirection(rot As Vector3) As Vector3
        Dim x As Double = rot.X * System.Math.PI / 180.0, z As Double = rot.Z * System.Math.PI / 180.0
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * c), CSng(System.Math.Cos(z) * c), CSng(System.Math.Sin(x)))
    End Function

    ' Signed shortest turn from h2 to h1 in degrees (-180..180]: headingDiff(10, 350) = 20.
    Public Function headingDiff(h1 As Double, h2 As Double) As Double
        Dim d As Double = (h1 - h2) Mod 360.0
        If d > 180.0 Then d -= 360.0
        If d <= -180.0 Then d += 360.0
        Return d
    End Function

    ' A random point at distance d from pos, in any direction.
    Public Function around3D(pos As Vector3, d As Double) As Vector3
        Dim v As New Vector3(CSng(helperRnd.NextDouble() * 2 - 1), CSng(helperRnd.NextDouble() * 2 - 1), CSng(helperRnd.NextDouble() * 2 - 1))
        If v.Length() < 0.001F Then v = Vector3.WorldUp
        Return pos + Vector3.Normalize(v) * CSng(d)
    End Function

    ' The ground below pos (pos itself when no ground is found).
    Public Function getGroundPos(pos As Vector3) As Vector3
        Dim groundZ As New OutputArgument()
        If [Function].Call(Of Boolean)(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, groundZ, False) Then
            Return New Vector3(pos.X, pos.Y, groundZ.GetResult(Of Single)())
        End If
        Dim ray As RaycastResult = World.Raycast(pos, pos + Vector3.WorldDown * 1000.0F, IntersectOptions.Map, Game.Player.Character)
        If ray.DitHitAnything Then Return ray.HitCoords
        Return pos
    End Function

    ' A spot out of sight near the player (distance away, depth below him) where helper props are
    ' created before they are attached.
    Public Function getCreationPos(distance As Double, depth As Double) As Vector3
        Return Game.Player.Character.Position.Around(CSng(distance)) + Vector3.WorldDown * CSng(depth)
    End Function

#End Region

#Region "Animation"

    Public Sub anim_requestDict(dict As String, Optional bWait As Boolean = True, Optional bRemove As Boolean = False)
        If bRemove Then
            [Function].Call(Hash.REMOVE_ANIM_DICT, dict)
            Exit Sub
        End If
        [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
        Dim start As Date = Now
        While bWait AndAlso Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) AndAlso Now.Subtract(start).TotalMilliseconds < 1000
            Script.Wait(0)
        End While
    End Sub

    ' A ped can be given an animation when alive, not ragdolled and not in a vehicle.
    Public Function canTaskPlayAnim(ped As Ped) As Boolean
        Return Exists(ped) AndAlso ped.IsAlive AndAlso Not ped.IsRagdoll AndAlso Not [Function].Call(Of Boolean)(Hash.IS_PED_IN_ANY_VEHICLE, ped, False)
    End Function

    Public Sub anim_playPedAnim(ped As Ped, dict As String, name As String, blendIn As Double, flags As animFlags, lockPos As Boolean)
        If Not Exists(ped) Then Exit Sub
        If Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) Then [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
        [Function].Call(Hash.TASK_PLAY_ANIM, ped, dict, name, CSng(blendIn), -8.0F, -1, CInt(flags), 0.0F, lockPos, lockPos, lockPos)
    End Sub

    ' Loads the dictionary first (waiting for it) and plays only when the animation is not playing.
    Public Sub anim_playPedAnimSecure(ped As Ped, dict As String, name As String, blendIn As Double, flags As animFlags, lockPos As Boolean)
        anim_requestDict(dict, True, False)
        If Not anim_isPlayingPedAnim(ped, dict, name, 1) Then anim_playPedAnim(ped, dict, name, blendIn, flags, lockPos)
    End Sub

    Public Sub anim_stopPedAnim(ped As Ped, dict As String, name As String, blendOut As Double)
        If Exists(ped) Then [Function].Call(Hash.STOP_ANIM_TASK, ped, dict, name, CSng(blendOut))
    End Sub

    ' Playing and, when endTime is below 1, still before that phase (0.42 counts the throw as over
    ' once it passes 42% of the clip).
    Public Function anim_isPlayingPedAnim(ped As Ped, dict As String, name As String, Optional endTime As Double = 1) As Boolean
        If Not Exists(ped) OrElse Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, name, 3) Then Return False
        Return endTime >= 1 OrElse anim_getAnimTime(ped, dict, name) < endTime
    End Function

    Public Function anim_getAnimTime(ped As Ped, dict As String, name As String) As Double
        If Not Exists(ped) Then Return 0
        Return [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name)
    End Function

    Public Sub anim_setAnimTime(ped As Ped, dict As String, name As String, phase As Double)
        If Exists(ped) Then [Function].Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name, CSng(phase))
    End Sub

    Public Sub anim_setAnimSpeed(ped As Ped, dict As String, name As String, speed As Double)
        If Exists(ped) Then [Function].Call(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, name, CSng(speed))
    End Sub

    Public Sub requestPedMovementClipset(clipset As String)
        [Function].Call(Hash.REQUEST_CLIP_SET, clipset)
        Dim start As Date = Now
        While Not [Function].Call(Of Boolean)(Hash.HAS_CLIP_SET_LOADED, clipset) AndAlso Now.Subtract(start).TotalMilliseconds < 1000
            Script.Wait(0)
        End While
    End Sub

    Public Sub setPedMovementClipset(ped As Ped, clipset As String, transition As Double)
        If Exists(ped) Then [Function].Call(Hash.SET_PED_MOVEMENT_CLIPSET, ped, clipset, CSng(transition))
    End Sub

    Public Sub resetPedMovementClipset(ped As Ped, transition As Double)
        If Exists(ped) Then [Function].Call(Hash.RESET_PED_MOVEMENT_CLIPSET, ped, CSng(transition))
    End Sub

#End Region

#Region "Particle effects"

    ' Looped effects answer an Integer handle, -1 when none started. The last argument of the start
    ' calls and of ptfx_triggerOnPedBone is the effect's alpha.

    Public Function ptfx_requestAsset(asset As String) As Boolean
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
        Return [Function].Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, asset)
    End Function

    Public Function ptfx_startOnEntity(ent As Entity, fxName As String, asset As String, offset As Vector3, rot As Vector3, scale As Double, alpha As Double) As Integer
        If Not Exists(ent) OrElse Not ptfx_requestAsset(asset) Then Return -1
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Dim h As Integer = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
        If h <= 0 Then Return -1
        ptfx_setAlpha(h, alpha)
        Return h
    End Function

    Public Function ptfx_startOnPedBone(ped As Ped, boneId As Integer, fxName As String, asset As String, offset As Vector3, rot As Vector3, scale As Double, alpha As Double) As Integer
        If Not Exists(ped) OrElse Not ptfx_requestAsset(asset) Then Return -1
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Dim h As Integer = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, fxName, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, getPedBoneIndex(ped, boneId), CSng(scale), False, False, False)
        If h <= 0 Then Return -1
        ptfx_setAlpha(h, alpha)
        Return h
    End Function

    Public Function ptfx_triggerOnEntity(ent As Entity, fxName As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Boolean
        If Not Exists(ent) OrElse Not ptfx_requestAsset(asset) Then Return False
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return [Function].Call(Of Boolean)(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Function

    Public Function ptfx_triggerOnPedBone(ped As Ped, boneId As Integer, fxName As String, asset As String, offset As Vector3, rot As Vector3, scale As Double, alpha As Double) As Boolean
        If Not Exists(ped) OrElse Not ptfx_requestAsset(asset) Then Return False
        ptfx_setAlpha(-1, alpha)
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return [Function].Call(Of Boolean)(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fxName, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, getPedBoneIndex(ped, boneId), CSng(scale), False, False, False)
    End Function

    ' Handle -1 sets the alpha of the non-looped effects triggered next.
    Public Sub ptfx_setAlpha(handle As Integer, alpha As Double)
        If handle = -1 Then
            [Function].Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        Else
            [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, handle, CSng(alpha))
        End If
    End Sub

    ' Colour in 0..255 per channel.
    Public Sub ptfx_setColor(handle As Integer, r As Integer, g As Integer, b As Integer)
        If handle <> -1 Then [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, CSng(r / 255.0), CSng(g / 255.0), CSng(b / 255.0), False)
    End Sub

    Public Sub ptfx_setOffset(handle As Integer, offset As Vector3, rot As Vector3)
        If handle <> -1 Then [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, handle, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z)
    End Sub

    Public Sub ptfx_setScale(handle As Integer, scale As Double)
        If handle <> -1 Then [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, handle, CSng(scale))
    End Sub

    Public Sub ptfx_stop(handle As Integer)
        If handle = -1 Then Exit Sub
        [Function].Call(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
        [Function].Call(Hash.REMOVE_PARTICLE_FX, handle, False)
    End Sub

#End Region

#Region "Damage and physics"

    ' The owner (a ped, else none) is blamed for the explosion.
    Public Sub addExplosion(pos As Vector3, type As TExplosionType, damageScale As Double, camShake As Double, bAudible As Boolean, bInvisible As Boolean, owner As Entity)
        If isPed(owner) Then
            [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), bAudible, bInvisible, CSng(camShake))
        Else
            [Function].Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), bAudible, bInvisible, CSng(camShake))
        End If
    End Sub

    ' A decal lying on the ground at pos for timeout seconds.
    Public Function addDecal(pos As Vector3, type As TDecalTypes, width As Double, height As Double, timeout As Double, opacity As Double, r As Double, g As Double, b As Double) As Integer
        Return [Function].Call(Of Integer)(Hash.ADD_DECAL, CInt(type), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F,
                                          CSng(width), CSng(height), CSng(r), CSng(g), CSng(b), CSng(opacity), CSng(timeout), False, False, False)
    End Function

    Public Sub applyPedBloogDamage(ped As Ped, damagePack As String, damage As Double, mult As Double)
        If Exists(ped) Then [Function].Call(Hash.APPLY_PED_DAMAGE_PACK, ped, damagePack, CSng(damage), CSng(mult))
    End Sub

    ' A bullet from pFrom to pTo that damages what it hits by damage, blamed on owner (on nobody when
    ' Nothing; with bCheckOwner also when the owner is gone).
    Public Sub fireSingleBullet(pFrom As Vector3, pTo As Vector3, owner As Entity, damage As Integer, speed As Double, weaponHash As Integer,
                                p7 As Boolean, bAudible As Boolean, bInvisible As Boolean, bCheckOwner As Boolean)
        If bCheckOwner AndAlso Not Exists(owner) Then owner = Nothing
        If owner Is Nothing Then
            [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, pFrom.X, pFrom.Y, pFrom.Z, pTo.X, pTo.Y, pTo.Z, damage, p7, weaponHash, 0, bAudible, bInvisible, CSng(speed))
        Else
            [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, pFrom.X, pFrom.Y, pFrom.Z, pTo.X, pTo.Y, pTo.Z, damage, p7, weaponHash, owner, bAudible, bInvisible, CSng(speed))
        End If
    End Sub

    ' Also for peds kept up by avoidRagdoll: a deliberate ragdoll always happens.
    Public Sub setPedToRagdoll(ped As Entity, time1 As Integer, time2 As Integer, type As TRagdollType, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        If Not isPed(ped) Then Exit Sub
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ped, True)
        [Function].Call(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, CInt(type), b1, b2, b3)
    End Sub

    Private Class TAvoidRagdoll
        Public ped As Ped, maxRagdollMs As Integer, bCanRagdoll As Boolean, bKeep As Boolean
        Public untilTime As Date, ragdollSince As Date = Date.MinValue
    End Class
    Private listAvoidRagdoll As New List(Of TAvoidRagdoll)

    ''' <summary>
    ''' Keeps the ped on its feet: it gets SET_PED_CAN_RAGDOLL(bCanRagdoll), and avoidRagdollTick gets
    ''' it up again once it has lain ragdolled for maxRagdollMs (e.g. after a punch). With bKeep the
    ''' ped stays watched while it lives, otherwise for maxRagdollMs only.
    ''' </summary>
    Public Sub avoidRagdoll(ped As Ped, maxRagdollMs As Integer, bCanRagdoll As Boolean, bKeep As Boolean)
        If Not Exists(ped) Then Exit Sub
        listAvoidRagdoll.RemoveAll(Function(a) Not Exists(a.ped) OrElse a.ped.Handle = ped.Handle)
        listAvoidRagdoll.Add(New TAvoidRagdoll With {.ped = ped, .maxRagdollMs = maxRagdollMs, .bCanRagdoll = bCanRagdoll, .bKeep = bKeep, .untilTime = Now.AddMilliseconds(maxRagdollMs)})
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ped, bCanRagdoll)
    End Sub

    Public Sub avoidRagdollTick()
        For i As Integer = listAvoidRagdoll.Count - 1 To 0 Step -1
            Dim a As TAvoidRagdoll = listAvoidRagdoll(i)
            If Not Exists(a.ped) OrElse Not a.ped.IsAlive OrElse (Not a.bKeep AndAlso Now > a.untilTime) Then
                If Exists(a.ped) Then [Function].Call(Hash.SET_PED_CAN_RAGDOLL, a.ped, True)
                listAvoidRagdoll.RemoveAt(i)
                Continue For
            End If
            If a.ped.IsRagdoll Then
                If a.ragdollSince = Date.MinValue Then a.ragdollSince = Now
                If Now.Subtract(a.ragdollSince).TotalMilliseconds > a.maxRagdollMs Then
                    a.ped.Task.ClearAllImmediately()
                    a.ragdollSince = Date.MinValue
                    [Function].Call(Hash.SET_PED_CAN_RAGDOLL, a.ped, a.bCanRagdoll)
                End If
            Else
                a.ragdollSince = Date.MinValue
                [Function].Call(Hash.SET_PED_CAN_RAGDOLL, a.ped, a.bCanRagdoll)
            End If
        Next
    End Sub

    Public Sub setEntityProofs(ent As Entity, bBullet As Boolean, bFire As Boolean, bExplosion As Boolean, bCollision As Boolean, bMelee As Boolean,
                               bSteam As Boolean, p7 As Boolean, bDrown As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_PROOFS, ent, bBullet, bFire, bExplosion, bCollision, bMelee, bSteam, p7, bDrown)
    End Sub

    Public Sub setCollision(ent As Entity, bOn As Boolean, bKeepPhysics As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_COLLISION, ent, bOn, bKeepPhysics)
    End Sub

    Public Sub setEntRecordsCollision(ent As Entity, bOn As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, ent, bOn)
    End Sub

    Public Function entHitAnything(ent As Entity) As Boolean
        Return Exists(ent) AndAlso [Function].Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, ent)
    End Function

    Public Sub attachEntToEnt(ent As Entity, target As Entity, vertexIndex As Integer, boneIndex As Integer, offset As Vector3, rot As Vector3,
                              p9 As Boolean, bSoftPinning As Boolean, bCollision As Boolean, bIsPed As Boolean, bFixedRot As Boolean)
        If Not Exists(ent) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent, target, boneIndex, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z,
                        p9, bSoftPinning, bCollision, bIsPed, vertexIndex, bFixedRot)
    End Sub

    Public Sub attachEntToEntPhysically(ent As Entity, target As Entity, boneIndex1 As Integer, boneIndex2 As Integer, offset1 As Vector3, offset2 As Vector3, rot As Vector3,
                                        bFixedRot As Boolean, breakForce As Double, p15 As Boolean, bCollision As Boolean, bTeleport As Boolean, p18 As Integer)
        If Not Exists(ent) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, ent, target, boneIndex1, boneIndex2, offset1.X, offset1.Y, offset1.Z,
                        offset2.X, offset2.Y, offset2.Z, rot.X, rot.Y, rot.Z, CSng(breakForce), bFixedRot, p15, bCollision, bTeleport, p18)
    End Sub

    Private shakeNames As String() = {"HAND_SHAKE", "SMALL_EXPLOSION_SHAKE", "MEDIUM_EXPLOSION_SHAKE", "LARGE_EXPLOSION_SHAKE", "JOLT_SHAKE",
                                      "VIBRATE_SHAKE", "ROAD_VIBRATION_SHAKE", "DRUNK_SHAKE", "SKY_DIVING_SHAKE", "FAMILY5_DRUG_TRIP_SHAKE",
                                      "DEATH_FAIL_IN_EFFECT_SHAKE"}

    ' Shakes the camera the player looks through: the flight camera when it is on, else the
    ' gameplay camera.
    Public Sub shakePlayerCam(shakeType As CameraShake, amplitude As Double)
        If camAux IsNot Nothing AndAlso camAux.IsActive Then
            camAux.Shake(shakeType, CSng(amplitude))
        Else
            Dim i As Integer = System.Math.Max(0, System.Math.Min(shakeNames.Length - 1, CInt(shakeType)))
            [Function].Call(Hash.SHAKE_GAMEPLAY_CAM, shakeNames(i), CSng(amplitude))
        End If
    End Sub

#End Region

#Region "Input"

    ' Read from the disabled state too: the script disables some controls (jump, context) every
    ' frame while powered.
    Public Function isButtonPressed(control As controls) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(control)) OrElse
            [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(control))
    End Function

    ' Pressed this frame; with bOnRelease, released this frame instead (a jump takes off when it is
    ' let go, after the charge).
    Public Function isButtonJustPressed(control As controls, bOnRelease As Boolean) As Boolean
        If bOnRelease Then
            Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_JUST_RELEASED, 0, CInt(control)) OrElse
                [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_RELEASED, 0, CInt(control))
        End If
        Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, 0, CInt(control)) OrElse
            [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(control))
    End Function

    ' A disable lasts one frame, so callers repeat it every frame.
    Public Sub toggleControl(control As controls, bEnable As Boolean)
        If bEnable Then
            [Function].Call(Hash.ENABLE_CONTROL_ACTION, 0, CInt(control), True)
        Else
            [Function].Call(Hash.DISABLE_CONTROL_ACTION, 0, CInt(control), True)
        End If
    End Sub

    Public Function usingController() As Boolean
        Return Not [Function].Call(Of Boolean)(Hash.IS_USING_KEYBOARD_AND_MOUSE, 2)
    End Function

    Public Function _iskeyPressed(k As Keys) As Boolean
        Return Game.IsKeyPressed(k)
    End Function

#End Region

#Region "Sound"

    ''' <summary>
    ''' An mp3 file played at an entity or a position. Its volume falls with the distance from the
    ''' camera, from full at the source to none at range; update3DSoundPos follows the entity and
    ''' refreshes the volume every frame.
    ''' </summary>
    Public Class T3DSoundPlayer
        Public file As String, bLoop As Boolean, volume As Double, range As Double
        Public ent As Entity, pos As Vector3
        Private soundId As Integer = -1

        Sub New(pFile As String, pEnt As Entity, pPos As Vector3, pLoop As Boolean, pVolume As Double, pRange As Double)
            file = pFile : ent = pEnt : pos = pPos : bLoop = pLoop : volume = pVolume : range = pRange
            If Exists(ent) Then pos = ent.Position
            soundId = SHVDN.Host.PlaySound(file.Replace("\"c, IO.Path.DirectorySeparatorChar), bLoop, CSng(currentVolume()))
            listSounds.Add(Me)
        End Sub

        Public Function currentVolume() As Double
            If range <= 0 Then Return volume
            Return volume * System.Math.Max(0.0, 1.0 - getCamPos().DistanceTo(pos) / range)
        End Function

        Public Function isPlaying() As Boolean
            Return soundId <> -1 AndAlso SHVDN.Host.IsSoundPlaying(soundId)
        End Function

        Public Sub updatePos()
            If Exists(ent) Then pos = ent.Position
            If soundId <> -1 Then SHVDN.Host.SetSoundVolume(soundId, CSng(currentVolume()))
        End Sub

        Public Sub stopPlay()
            If soundId <> -1 Then SHVDN.Host.StopSound(soundId)
            soundId = -1
            listSounds.Remove(Me)
        End Sub
    End Class
    Private listSounds As New List(Of T3DSoundPlayer)

    Public Function play3DSound(file As String, ent As Entity, bLoop As Boolean, volume As Double, range As Double) As T3DSoundPlayer
        Return New T3DSoundPlayer(file, ent, Vector3.Zero, bLoop, volume, range)
    End Function

    Public Function play3DSound(file As String, pos As Vector3, bLoop As Boolean, volume As Double, range As Double) As T3DSoundPlayer
        Return New T3DSoundPlayer(file, Nothing, pos, bLoop, volume, range)
    End Function

    ' Moves every playing 3D sound with its entity and sets its volume from the distance to the
    ' camera. Finished sounds leave the list.
    Public Sub update3DSoundPos()
        For i As Integer = listSounds.Count - 1 To 0 Step -1
            Dim s As T3DSoundPlayer = listSounds(i)
            If s.isPlaying() Then s.updatePos() Else listSounds.RemoveAt(i)
        Next
    End Sub

    Public Sub playSoundFromEntity(soundId As Integer, name As String, ent As Entity, Optional soundSet As String = "")
        If Exists(ent) Then [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, name, ent, soundSet, 0, 0)
    End Sub

    ' Gives id a new sound id, releasing the one it held (ids are above 0).
    Public Function getSoundID(ByRef id As Integer) As Integer
        If id > 0 Then releaseSoundID(id, True, False)
        id = [Function].Call(Of Integer)(Hash.GET_SOUND_ID)
        Return id
    End Function

    ' Stops (with bStop) and releases the sound id, which becomes -1; with bOnlyIfFinished a sound
    ' still playing keeps its id.
    Public Sub releaseSoundID(ByRef id As Integer, Optional bStop As Boolean = True, Optional bOnlyIfFinished As Boolean = False)
        If id <= 0 Then Exit Sub
        If bStop Then [Function].Call(Hash.STOP_SOUND, id)
        If bOnlyIfFinished AndAlso Not [Function].Call(Of Boolean)(Hash.HAS_SOUND_FINISHED, id) Then Exit Sub
        [Function].Call(Hash.RELEASE_SOUND_ID, id)
        id = -1
    End Sub

    Public Sub stopSound(id As Integer)
        [Function].Call(Hash.STOP_SOUND, id)
    End Sub

    Public Sub playPainSound(ped As Ped, type As TPainType)
        If Exists(ped) Then [Function].Call(Hash.PLAY_PAIN, ped, CInt(type), 0, 0)
    End Sub

#End Region

#Region "Camera and screen"

    ' The flight follow camera (Nothing while the gameplay camera is used).
    Public camAux As Camera = Nothing

    Private Function getCamPos() As Vector3
        If camAux IsNot Nothing AndAlso camAux.IsActive Then Return camAux.Position
        Return GameplayCamera.Position
    End Function

    ''' <summary>
    ''' The flight camera: behind and above the ped along the look direction (distance scaled by
    ''' distCoef), eased toward that spot each frame. Created and made active on first use.
    ''' </summary>
    Public Sub camTick(ped As Ped, distCoef As Double)
        If Not Exists(ped) Then Exit Sub
        Dim dir As Vector3 = Vector3.Normalize(GameplayCamera.Direction)
        Dim wanted As Vector3 = ped.Position - dir * CSng(4.0 * distCoef) + Vector3.WorldUp * CSng(0.75 * distCoef)
        If camAux Is Nothing Then
            camAux = World.CreateCamera(wanted, directionToRotation(dir, 0), 60.0F)
            camAux.IsActive = True
            World.RenderingCamera = camAux
        End If
        camAux.Position = camAux.Position + (wanted - camAux.Position) * 0.5F
        camAux.Rotation = directionToRotation(dir, 0)
    End Sub

    ' Back to the gameplay camera; the flight camera is destroyed.
    Public Sub deactivateCam()
        If camAux Is Nothing Then Exit Sub
        World.RenderingCamera = Nothing
        camAux.IsActive = False
        camAux.Delete()
        camAux = Nothing
    End Sub

    ' Text at screen position (x, y) (0..1) on a dark box; margin widens the box on both sides.
    Public Sub drawTextWithRect(text As String, x As Double, y As Double, scale As Double, margin As Double)
        Dim w As Double = text.Length * 0.0095 * scale, h As Double = 0.045 * scale
        [Function].Call(Hash.DRAW_RECT, CSng(x + w / 2), CSng(y + h / 2), CSng(w + margin * 2), CSng(h), 0, 0, 0, 150)
        [Function].Call(Hash.SET_TEXT_FONT, 0)
        [Function].Call(Hash.SET_TEXT_SCALE, CSng(scale), CSng(scale))
        [Function].Call(Hash.SET_TEXT_COLOUR, 255, 255, 255, 255)
        [Function].Call(Hash.SET_TEXT_OUTLINE)
        [Function].Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        [Function].Call(Hash.END_TEXT_COMMAND_DISPLAY_TEXT, CSng(x), CSng(y))
    End Sub

    ' A marker floating above the entity (over a ped's head, over a vehicle's roof).
    Public Sub drawTargetIndicatorV2(ent As Entity, scale As Double, type As MarkerType, r As Integer, g As Integer, b As Integer, a As Integer)
        If Not Exists(ent) Then Exit Sub
        Dim height As Double = 1.3
        If Not isPed(ent) Then height = ent.Model.GetDimensions().Z / 2 + 0.8
        Dim pos As Vector3 = ent.Position + Vector3.WorldUp * CSng(height)
        [Function].Call(Hash.DRAW_MARKER, CInt(type), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F,
                        CSng(0.5 * scale), CSng(0.5 * scale), CSng(0.5 * scale), r, g, b, a, True, True, 2, False, 0, 0, False)
    End Sub

    Public Sub changeTimeCycle(name As String, strength As Double)
        [Function].Call(Hash.SET_TIMECYCLE_MODIFIER, name)
        [Function].Call(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH, CSng(strength))
    End Sub

    Public Sub clearTimeCycle()
        [Function].Call(Hash.CLEAR_TIMECYCLE_MODIFIER)
    End Sub

#End Region

#Region "Melee"

    ''' <summary>
    ''' One melee attack (a punch animation) of a ped. attack plays it at playSpeed; tick follows the
    ''' animation clock and sets wooshTrigered when it starts, hitTrigered (and triggerHit, which
    ''' stays set until the next attack) when its phase passes hitTime, and endTrigered when it ends
    ''' (phase 1) or is broken off. The reader clears the three flags.
    ''' </summary>
    Public Class TMeleeAttack
        Public user As Ped
        Public animSet As String, anim As String
        Public playSpeed As Double = 1.0
        Public hitTime As Double = 0.5
        Public fxBone As Integer = Bone.SKEL_R_Hand
        Public bPerformingMeleeAttack As Boolean = False
        ' Set until attack is called: an animated attack's TMelee plays the clip and makes the hit
        ' itself, so the owner's own dash and hit (which wait for triggerHit) stay out of it.
        Public triggerHit As Boolean = True
        Public wooshTrigered As Boolean = False, hitTrigered As Boolean = False, endTrigered As Boolean = False
        Friend bTicked As Boolean = False
        Private attackStep As Integer = 0
        Private startTime As Date

        Sub New(pUser As Ped, pAnimSet As String, pAnim As String, Optional pPlaySpeed As Double = 1.0, Optional pHitTime As Double = 0.5, Optional pFxBone As Integer = Bone.SKEL_R_Hand)
            user = pUser : animSet = pAnimSet : anim = pAnim : playSpeed = pPlaySpeed : hitTime = pHitTime : fxBone = pFxBone
            listMeleeAttacks.Add(New WeakReference(Me))
        End Sub

        Public Function getAnimSet() As String
            Return animSet
        End Function

        Public Sub attack(pTarget As Entity, pAttackDir As Vector3)
            triggerHit = False
            bPerformingMeleeAttack = True
            attackStep = 1
            startTime = Now
            If canTaskPlayAnim(user) Then
                anim_requestDict(animSet, True, False)
                anim_playPedAnim(user, animSet, anim, 8, animFlags.normal, False)
            End If
        End Sub

        ' Charging (slow motion after the attack press) lasts until the hit. When a TMelee plays the
        ' clip instead of attack, the hit is where the clip passes hitTime.
        Public Function keepCharging() As Boolean
            If bPerformingMeleeAttack Then Return Not triggerHit
            Return anim_isPlayingPedAnim(user, animSet, anim, 1) AndAlso anim_getAnimTime(user, animSet, anim) < hitTime
        End Function

        Public Sub tick()
            bTicked = True
            If Not bPerformingMeleeAttack Then Exit Sub
            If Not Exists(user) OrElse Not user.IsAlive OrElse user.IsRagdoll Then
                finish(True)
                Exit Sub
            End If
            Dim playing As Boolean = anim_isPlayingPedAnim(user, animSet, anim, 1)
            If attackStep = 1 Then
                If playing Then
                    attackStep = 2
                    anim_setAnimSpeed(user, animSet, anim, playSpeed)
                    wooshTrigered = True
                ElseIf Now.Subtract(startTime).TotalMilliseconds > 1000 Then
                    ' The animation never started (the ped could not be tasked).
                    finish(False)
                End If
            ElseIf attackStep = 2 Then
                If Not triggerHit AndAlso (Not playing OrElse anim_getAnimTime(user, animSet, anim) >= hitTime) Then
                    triggerHit = True
                    hitTrigered = True
                End If
                If Not playing Then finish(False)
            End If
        End Sub

        Private Sub finish(bStopAnim As Boolean)
            If bStopAnim AndAlso Exists(user) Then anim_stopPedAnim(user, animSet, anim, 2)
            attackStep = 0
            bPerformingMeleeAttack = False
            endTrigered = True
        End Sub
    End Class
    Private listMeleeAttacks As New List(Of WeakReference)

    ' Ticks every live melee attack that its owner has not ticked since the last call.
    Public Sub meleeAttacksTick()
        For i As Integer = listMeleeAttacks.Count - 1 To 0 Step -1
            Dim m As TMeleeAttack = TryCast(listMeleeAttacks(i).Target, TMeleeAttack)
            If m Is Nothing Then
                listMeleeAttacks.RemoveAt(i)
                Continue For
            End If
            Try
                If Not m.bTicked Then m.tick()
            Catch
            End Try
            m.bTicked = False
        Next
    End Sub

#End Region

#Region "Misc"

    Public Function getScriptname() As String
        Return "Superman"
    End Function

    ' Per-frame upkeep: the flight camera does not outlive the player's ped.
    Public Sub helper_tick()
        If camAux IsNot Nothing AndAlso (Not Exists(Game.Player.Character) OrElse Game.Player.Character.IsDead) Then deactivateCam()
    End Sub

#End Region

End Module
