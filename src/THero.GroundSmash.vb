' Runs a ground-smash attack for the hero's user ped as a state machine in three variants: ground,
' flightAttack and flightAttack2. Each call to stepThrough advances attackStep: 1 winds up, 2
' holds, 3 dashes, 4 starts the slam animation, 5 leaps, 6 falls and strikes, and 7 recovers and
' then resets to 0. The steps pass timing and aim to each other through attackTriggerTime,
' tsLastStep, flightDir, currPitch and posTarget. makeDecals scars the ground at impact.
' vehHitDataStruct deforms a vehicle harder with every hit it records, and TFrozenPed counts
' freeze calls until it destroys its ped.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        Partial Public Class TMelee

            ''' <summary>
            ''' Does one step of the attack per call, and attackStep 0 matches no branch. Step 1
            ''' times out 2 s after attackTriggerTime, so that value must be set when attackStep
            ''' becomes 1.
            ''' </summary>
            Private Sub stepThrough()


                ' When the target is gone, posTarget keeps its last position, and step 6 still
                ' compares heights against it.
                If Exists(target) Then
                    posTarget = target.Position
                End If

                ' flightDir is set here only during step 1. The step-3 dash of flightAttack2
                ' therefore follows the last direction aimed during the wind-up.
                If attackStep = 1 AndAlso flightAttack2 Then
                    flightDir = Vector3.Normalize(posTarget - parent.user.Position)
                End If

                If attackStep = 1 Then
                    ' Abort if the wind-up has not completed within 2 s of attackTriggerTime, or if the user
                    ' is ragdolled. All three animations are stopped, and the freeze from the wait
                    ' below is released.
                    If DateAndTime.Now.Subtract(attackTriggerTime).TotalMilliseconds > 2000 OrElse parent.user.IsRagdoll Then
                        anim_stopPedAnim(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 2)
                        anim_stopPedAnim(parent.user, "rcmfanatic1", "kneel_exit", 2)
                        anim_stopPedAnim(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 2)
                        attackStep = 0
                        parent.user.FreezePosition = False
                        Exit Sub
                    End If

                    ' flightAttack skips the wind-up and the hold and goes straight to the dash.
                    ' The 2 s dash budget is then still measured from the original
                    ' attackTriggerTime.
                    If flightAttack Then
                        attackStep = 3
                    ElseIf flightAttack2 Then
                        ' The first call freezes the user and starts the pose. Once the animation
                        ' reports that it is playing, a later call unfreezes the user, pins the
                        ' frame at 0.269 with speed 0 so it holds as a still pose, and moves to
                        ' step 2.
                        If Not anim_isPlayingPedAnim(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 1) Then
                            parent.user.FreezePosition = True
                            If canTaskPlayAnim(parent.user) Then
                                ' Tasks are cleared only for non-player users, before the
                                ' animation is played.
                                If Not parent.bPlayer Then
                                    parent.user.Task.ClearAllImmediately()
                                End If
                                anim_playPedAnim(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 100, THelper.animFlags.unk2_air, False)
                            End If
                        Else
                            parent.user.FreezePosition = False
                            attackStep = 2
                            If flightAttack2 Then
                                anim_setAnimSpeed(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0)
                                anim_setAnimTime(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0.269)
                            End If
                            tsLastStep = DateAndTime.Now
                        End If
                    Else
                        ' The ground variant plays kneel_exit and moves to step 2 as soon as that
                        ' animation is detected.
                        If Not anim_isPlayingPedAnim(parent.user, "rcmfanatic1", "kneel_exit", 1) Then
                            If canTaskPlayAnim(parent.user) Then
                                If Not parent.bPlayer Then
                                    parent.user.Task.ClearAllImmediately()
                                End If
                                anim_playPedAnim(parent.user, "rcmfanatic1", "kneel_exit", 6, THelper.animFlags.unk2_air, False)
                            End If
                        Else
                            attackStep = 2
                            tsLastStep = DateAndTime.Now
                        End If
                    End If
                ElseIf attackStep = 2 Then
                    ' In step 2, flightAttack2 drifts backward at 10 (flightDir * -10) and yaws 20
                    ' degrees. currPitch falls by 1 per call to -10, and subtracting it raises
                    ' rot.X, so after ten calls the pose is tilted 10 degrees further.
                    If flightAttack2 Then
                        anim_setAnimSpeed(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0)
                        anim_setAnimTime(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0.269)
                        parent.user.Velocity = flightDir * -10
                        Dim rot As Vector3 = directionToRotation(flightDir, 0)
                        rot.X -= currPitch
                        rot.Z -= 20
                        If currPitch > -10 Then
                            currPitch -= 1
                        End If
                        Native.Function.Call(Hash.SET_ENTITY_ROTATION, New InputArgument() {parent.user, rot.X, rot.Y, rot.Z, 0, True})
                    Else
                        If Not flightAttack Then
                            ' In the ground variant, kneel_exit is slowed to speed 0.015 once it
                            ' passes time 0.015, so the crouch nearly freezes for the rest of the
                            ' hold.
                            If anim_getAnimTime(parent.user, "rcmfanatic1", "kneel_exit") > 0.015 Then
                                anim_setAnimSpeed(parent.user, "rcmfanatic1", "kneel_exit", 0.015)
                            End If
                        End If
                    End If


                    ' The hold lasts 250 ms from tsLastStep. After it, flightAttack2 dashes in
                    ' step 3 and the other variants go to step 4. A small explosion is set 2 units
                    ' under the user for the jolt, and the camera shake and screen effect run only
                    ' for the player.
                    If DateAndTime.Now.Subtract(tsLastStep).TotalMilliseconds > 250 Then
                        If flightAttack2 Then
                            attackStep = 3
                        Else
                            attackStep = 4
                        End If
                        anim_stopPedAnim(parent.user, "rcmfanatic1", "kneel_exit", 1)
                        If flightAttack2 Then
                            anim_setAnimSpeed(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0)
                            anim_setAnimTime(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0.334)
                        ElseIf Not flightAttack Then
                            ' Only the ground variant leaves take-off decals, at size 1.
                            makeDecals(1)
                        End If
                        ' A player's explosion is attributed to parent.playerAttacker(), while an
                        ' NPC's explosion is attributed to the user itself.
                        If parent.bPlayer Then
                            If Not Superman.bDontShakeCamera Then
                                THelper.shakePlayerCam(2, 0.2)
                            End If
                            startScreenEffect("MP_Celeb_Preload_Fade", 2000, False)
                            addExplosion(parent.user.Position + Vector3.WorldDown * 2.0F, THelper.TExplosionType.Boat, 0.001, 0, False, True, parent.playerAttacker())
                        Else
                            addExplosion(parent.user.Position + Vector3.WorldDown * 2.0F, THelper.TExplosionType.Boat, 0.001, 0.1, False, True, parent.user)
                        End If
                        THero.groundImpact(parent.user, 0.25)
                        ' Reset pitch for the dash, and restart attackTriggerTime: it is the 2 s budget for
                        ' both step 3 and step 6.
                        currPitch = 0
                        attackTriggerTime = DateAndTime.Now
                    End If
                ElseIf attackStep = 3 Then
                    ' The dash faces along flightDir with a 10 degree yaw offset. Starting from
                    ' the 0 set at the end of step 2, currPitch climbs by 1 per call and stops at
                    ' 5, so the nose dips by up to 5 degrees.
                    Dim rot As Vector3 = directionToRotation(flightDir, 0)
                    rot.X -= currPitch
                    rot.Z -= 10
                    If currPitch < 5 Then
                        currPitch += 1
                        If currPitch > 20 Then
                            currPitch = 20
                        End If
                    End If
                    Native.Function.Call(Hash.SET_ENTITY_ROTATION, New InputArgument() {parent.user, rot.X, rot.Y, rot.Z, 0, True})
                    parent.user.Velocity = flightDir * 125
                    If flightAttack2 Then
                        anim_setAnimSpeed(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0)
                        anim_setAnimTime(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 0.334)
                    End If
                    ' If no impact comes within 2 s, the dash goes straight to step 7 with no
                    ' slam. That does not refresh tsLastStep. For flightAttack2, tsLastStep is
                    ' already more than 2 s old, so step 7 ends on its next call.
                    If DateAndTime.Now.Subtract(attackTriggerTime).TotalMilliseconds > 2000 Then
                        attackStep = 7
                    Else
                        ' The ray runs from one unit behind the user to two units ahead and one
                        ' unit down, and it tests everything except the user. Any hit starts the
                        ' slam in step 4.
                        If World.Raycast(parent.user.Position - flightDir, parent.user.Position + flightDir * 2 + Vector3.WorldDown, IntersectOptions.Everything, parent.user).DitHitAnything Then
                            attackStep = 4
                            anim_stopPedAnim(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 2)
                        End If
                    End If
                ElseIf attackStep = 4 Then

                    ' Like step 1, this keeps the user frozen until the slam animation is playing.
                    ' A later call then unfreezes the user, stamps tsLastStep and moves to step 5.
                    If Not anim_isPlayingPedAnim(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 1) Then
                        parent.user.FreezePosition = True
                        If canTaskPlayAnim(parent.user) Then
                            If Not parent.bPlayer Then
                                parent.user.Task.ClearAllImmediately()
                            End If
                            ' The flight variants start the slam animation with the value 100, and
                            ' the ground variant uses 4.
                            If flightAttack OrElse flightAttack2 Then
                                anim_playPedAnim(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 100, THelper.animFlags.unk2_air, False)
                            Else
                                anim_playPedAnim(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 4, THelper.animFlags.unk2_air, False)
                            End If

                        End If
                    Else
                        parent.user.FreezePosition = False
                        attackStep = 5
                        tsLastStep = DateAndTime.Now
                        If parent.bPlayer Then
                            startScreenEffect("RaceTurbo", 2000, False)
                        End If
                    End If
                ElseIf attackStep = 5 Then
                    ' Once the animation passes time 0.194 it is slowed to 0.02, which holds the
                    ' raised-arms frame during the leap.
                    If anim_getAnimTime(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot") > 0.194 Then
                        anim_setAnimSpeed(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.02)
                    End If

                    ' The ground variant leaps along its heading at half of attackStartSpeed with
                    ' 25 upward. For example, attackStartSpeed 20 gives a horizontal speed of 10.
                    If Not flightAttack AndAlso Not flightAttack2 Then
                        ' The ground variant leaps along its heading at half of attackStartSpeed with
                        ' 25 upward. For example, attackStartSpeed 20 gives a horizontal speed of 10.
                        Dim tmpVelo As Vector3 = HeadingToDirection(parent.user.Heading) * attackStartSpeed * 0.5
                        tmpVelo.Z = 25
                        parent.user.Velocity = tmpVelo
                    End If

                    ' The flight variants leave step 5 on their first call. The ground variant
                    ' leaves after 500 ms of leaping. In both cases the animation jumps to the
                    ' strike frame 0.289.
                    If flightAttack OrElse DateAndTime.Now.Subtract(tsLastStep).TotalMilliseconds > 500 OrElse flightAttack2 Then
                        anim_setAnimSpeed(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.1)
                        anim_setAnimTime(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.289)
                        attackStep = 6
                        GameplayCamera.StopShaking()
                    End If
                ElseIf attackStep = 6 Then
                    ' In step 6 the animation is held just past 0.289. The ground variant keeps
                    ' its horizontal speed and is driven down at 50.
                    If anim_getAnimTime(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot") > 0.289 Then
                        anim_setAnimSpeed(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.01)
                    End If

                    If Not flightAttack AndAlso Not flightAttack2 Then
                        Dim tmpVelo As Vector3 = parent.user.Velocity
                        tmpVelo.Z = -50
                        parent.user.Velocity = tmpVelo
                    End If

                    ' This first probe tests only the map, from 0.35 units behind the user to one
                    ' unit below them.
                    Dim ray As RaycastResult = World.Raycast(parent.user.GetOffsetInWorldCoords(Vector3.RelativeBack * 0.35F), parent.user.Position + Vector3.WorldDown, IntersectOptions.Map, parent.user)

                    ' Slam if this is a flight variant, if ground is hit, if the user is more than
                    ' 1 unit below the target's height, or if 2 s have passed since attackTriggerTime.
                    If flightAttack OrElse flightAttack2 OrElse ray.DitHitAnything OrElse parent.user.Position.Z - posTarget.Z < -1 OrElse DateAndTime.Now.Subtract(attackTriggerTime).TotalMilliseconds > 2000 Then
                        ' If the first probe missed, a longer probe from further behind, reaching
                        ' 2 units down and testing every entity, gets a second chance. Decals, the
                        ' explosion and the knockback happen only if one of the probes hit
                        ' something. Otherwise the attack simply ends.
                        attackStep = 7
                        If Not ray.DitHitAnything Then
                            ray = World.Raycast(parent.user.GetOffsetInWorldCoords(Vector3.RelativeBack * 1.0F) - flightDir, parent.user.Position + Vector3.WorldDown * 2, IntersectOptions.Everything, parent.user)
                        End If
                        If ray.DitHitAnything Then
                            makeDecals(5)
                            THero.groundImpact(parent.user, 1.0)
                            If parent.bPlayer Then
                                If Not Superman.bDontShakeCamera Then
                                    THelper.shakePlayerCam(2, 0.2)
                                End If
                                addExplosion(parent.user.Position, THelper.TExplosionType.Boat, 0.5, 0.0, False, True, parent.playerAttacker())
                            Else
                                addExplosion(parent.user.Position, THelper.TExplosionType.Boat, 0.5, 0.5, False, True, parent.user)
                            End If
                            ' The targets are the entity the ray hit plus all peds except the user
                            ' and all vehicles within 15 units. The ray's entity can also turn up
                            ' in those scans, and it is then handled twice.
                            Dim lHits As New List(Of Entity)
                            If ray.DitHitEntity Then
                                lHits.Add(ray.HitEntity)
                            End If
                            For Each ped As Ped In World.GetNearbyPeds(parent.user.Position, 15)
                                ' Each entity is wrapped in its own Try, so an exception from one
                                ' entity is swallowed and the loop goes on with the rest.
                                Try
                                    If Exists(ped) AndAlso ped.Handle <> parent.user.Handle Then
                                        lHits.Add(ped)
                                    End If
                                Catch

                                End Try
                            Next
                            For Each veh As Vehicle In World.GetNearbyVehicles(parent.user.Position, 15)
                                Try
                                    If Exists(veh) Then
                                        lHits.Add(veh)
                                    End If
                                Catch

                                End Try
                            Next
                            For Each tmpEnt As Entity In lHits
                                Try
                                    If Exists(tmpEnt) Then
                                        ' dist is distance / 17, so the effect grows with
                                        ' distance. A ped 8.5 units away gets 0.5 and a launch
                                        ' speed of 50, and one 15 units away gets about 0.88. An
                                        ' NPC with MaxHealth 200 at 8.5 units takes Max(150, 20) *
                                        ' 0.5 = 75.
                                        Dim dist As Double = tmpEnt.Position.DistanceTo(parent.user.Position) / 17
                                        ' The entity's speed cap is raised to 1000 so the
                                        ' velocities and forces set below can take full effect.
                                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, tmpEnt, 1000.0)
                                        Dim dirTmp As Vector3 = Vector3.Normalize(tmpEnt.Position - parent.user.Position)
                                        ' Peds are ragdolled, shot, punched and launched. A player
                                        ' character with MaxHealth under 300 takes only 30 * dist.
                                        ' Entities that are not peds go to
                                        ' parent.registerHitEntity. After that, every entity gets
                                        ' a force, and aircraft are also sent out of control.
                                        If isPed(tmpEnt) Then
                                            setPedToRagdoll(tmpEnt, 1000, 1000, THelper.TRagdollType.Normal, True, True, False)
                                            shootEntityWithBullet(tmpEnt, parent.user)
                                            If tmpEnt.Handle = GTA.Game.Player.Character.Handle AndAlso tmpEnt.MaxHealth < 300 Then
                                                punchPed(tmpEnt, CInt(30 * dist), True)
                                            Else
                                                punchPed(tmpEnt, CInt(System.Math.Max(150, tmpEnt.MaxHealth * 0.1) * dist), True)
                                            End If
                                            tmpEnt.Velocity = dirTmp * 100 * dist
                                        Else
                                            parent.registerHitEntity(tmpEnt)
                                        End If
                                        tmpEnt.ApplyForce(dirTmp * 50 * dist, Vector3.WorldEast + Vector3.WorldNorth)
                                        If tmpEnt.Model.IsHelicopter OrElse tmpEnt.Model.IsPlane Then
                                            Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, tmpEnt, False, True)
                                        End If
                                    End If
                                Catch

                                End Try
                            Next
                        End If
                        ' Restarting tsLastStep gives step 7 its 500 ms recovery. The small
                        ' downward velocity stops the user's leftover motion.
                        tsLastStep = DateAndTime.Now
                        If parent.bPlayer Then
                            stopScreenEffect("MP_Celeb_Preload_Fade")
                            stopScreenEffect("RaceTurbo")
                        End If
                        parent.user.Velocity = Vector3.WorldDown
                    End If

                ElseIf attackStep = 7 Then
                    ' Step 7 holds the strike frame. After 500 ms it signals
                    ' meleeAttack.endTrigered, stops all three animations and clears both flight
                    ' flags, so a new attack uses the ground variant unless a flag is set again.
                    anim_setAnimSpeed(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.01)
                    anim_setAnimTime(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.289)
                    If DateAndTime.Now.Subtract(tsLastStep).TotalMilliseconds > 500 Then
                        attackStep = 0
                        meleeAttack.endTrigered = True
                        anim_stopPedAnim(parent.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 2)
                        anim_stopPedAnim(parent.user, "rcmfanatic1", "kneel_exit", 2)
                        anim_stopPedAnim(parent.user, "swimming@swim", "melee_underwater_still_unarmed", 2)
                        flightAttack = False
                        flightAttack2 = False
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Places 15 decals, 3 per pass over 5 passes, around a point 0.95 below the user, at
            ''' heights 0.1 apart. The spread radius is up to size * 0.5, so 2.5 for size 5. rndSize
            ''' is drawn once per call, so every decal has the same side length, between 5 and 6
            ''' when size is 5.
            ''' </summary>
            Private Sub makeDecals(Optional size As Double = 1.0)
                Dim dirtTypes As New List(Of THelper.TDecalTypes)
                Dim rndSize As Double = rndgen.NextDouble()


                Dim offset As Vector3 = parent.user.Position + Vector3.WorldDown * 0.95

                dirtTypes.Add(THelper.TDecalTypes.bang_concrete_bang)
                dirtTypes.Add(THelper.TDecalTypes.bang_concrete_bang2)
                dirtTypes.Add(THelper.TDecalTypes.bang_glass)
                dirtTypes.Add(THelper.TDecalTypes.bang_glass2)

                For i As Int16 = 1 To 5
                    ' rndgen.Next(0, Count) excludes its upper bound, so each of the four decal
                    ' types can be picked with equal chance.
                    addDecal(offset.Around(size * rndgen.NextDouble() * 0.5), dirtTypes(rndgen.Next(0, dirtTypes.Count)), size + rndSize, size + rndSize, 20, 1, 0.1, 0.1, 0.1)
                    addDecal(offset.Around(size * rndgen.NextDouble() * 0.5) + Vector3.WorldDown * 0.1, dirtTypes(rndgen.Next(0, dirtTypes.Count)), size + rndSize, size + rndSize, 20, 1, 0.1, 0.1, 0.1)
                    addDecal(offset.Around(size * rndgen.NextDouble() * 0.5) + Vector3.WorldUp * 0.1, dirtTypes(rndgen.Next(0, dirtTypes.Count)), size + rndSize, size + rndSize, 20, 1, 0.1, 0.1, 0.1)
                Next

            End Sub

        End Class

        ''' <summary>
        ''' Tracks how often a vehicle has been hit. hits starts at 50, so the first hit already
        ''' deforms the vehicle with a strength of 51.
        ''' </summary>
        Private Class vehHitDataStruct


            Public veh As Vehicle = Nothing
            Public hits As Double = 50
            Public posHit As Vector3 = Vector3.Zero
            Public Sub New(pVeh As Vehicle)
                Me.veh = pVeh
            End Sub

            ''' <summary>
            ''' posHit records only the first position passed in, because later calls see a non-zero
            ''' value. The loop damages five points, at yAdd -0.5, -0.25, 0, 0.25 and 0.5, on the
            ''' side of the vehicle 2 units toward the attacker, each converted to a local offset.
            ''' With the start value of 50, the 51st hit pushes hits past 100 and sends an aircraft
            ''' out of control.
            ''' </summary>
            Public Sub hit(ByVal posAttacker As Vector3, pPosHit As Vector3)
                hits += 1
                If posHit = Vector3.Zero Then
                    posHit = pPosHit
                End If

                Dim yAdd As Double = -0.5
                Do Until yAdd > 0.5
                    Dim tmpPos As Vector3 = veh.Position + Vector3.Normalize(posAttacker - veh.Position) * 2
                    tmpPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, tmpPos.X, tmpPos.Y, tmpPos.Z + yAdd)

                    Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, veh, tmpPos.X, tmpPos.Y, tmpPos.Z, hits, hits, 1)
                    yAdd += 0.25
                Loop
                If hits > 100 AndAlso (veh.Model.IsPlane OrElse veh.Model.IsHelicopter) Then
                    Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, veh, False, True)
                End If


            End Sub

            ''' <summary>
            ''' Maps wheel indices 0 to 5 to bone names and ignores any other index. The tire bursts
            ''' only if the hit lies within 0.3 units of the wheel bone, or within 0.6 for models
            ''' more than 3 units tall, and only if that tire is not already burst.
            ''' </summary>
            Private Sub breaktHitWheel(pIndex As Integer, pPosHit As Vector3)
                Dim wheelName As String
                If pIndex = 0 Then
                    wheelName = "wheel_lf"
                ElseIf pIndex = 1 Then
                    wheelName = "wheel_rf"
                ElseIf pIndex = 2 Then
                    wheelName = "wheel_lm1"
                ElseIf pIndex = 3 Then
                    wheelName = "wheel_rm1"
                ElseIf pIndex = 4 Then
                    wheelName = "wheel_lr"
                ElseIf pIndex = 5 Then
                    wheelName = "wheel_rr"
                Else
                    Exit Sub
                End If
                Dim offset As Integer = veh.GetBoneIndex(wheelName)
                If offset <> -1 Then
                    Dim maxRange As Double = 1.0
                    Dim size As Vector3 = veh.Model.GetDimensions
                    If size.Z > 3 Then maxRange = 2.0
                    Dim wheelpos As Vector3 = veh.GetBoneCoord(offset)
                    If wheelpos.DistanceTo(pPosHit) < 0.3 * maxRange AndAlso Not veh.IsTireBurst(pIndex) Then
                        veh.CanTiresBurst = True
                        veh.BurstTire(pIndex)
                    End If
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Its values start at 1, so 0 is not a named mode.
        ''' </summary>
        Enum TAttackMode
            melee = 1
            wind = 2
            freeze = 3
            laser = 4
            laserBlast = 5
        End Enum

        ''' <summary>
        ''' normal is 0, and each vN has the value N, from 1 to 14.
        ''' </summary>
        Enum TVisionMode
            normal = 0
            v1 = 1
            v2 = 2
            v3 = 3
            v4 = 4
            v5 = 5
            v6 = 6
            v7 = 7
            v8 = 8
            v9 = 9
            v10 = 10
            v11 = 11
            v12 = 12
            v13 = 13
            v14 = 14
        End Enum

    End Class

    Partial Private Class TFrozenPed
        ''' <summary>
        ''' Counts the calls to freeze. The 101st call and every later call destroy the ped.
        ''' </summary>
        Dim intscheiben As Integer = 0
        ''' <summary>
        ''' Holds the handles returned for the three looping effects started on the ped. It is
        ''' created before the existence check, so it is never Nothing even when the ped does not
        ''' exist.
        ''' </summary>
        Dim lPtfx As List(Of Integer)

        ''' <summary>
        ''' Sets up the ped only if it exists. Otherwise thePed and triggerTime are left unset.
        ''' rndgen.Next(1, 4) picks freeze_1 to freeze_3. Clearing tasks and blocking events comes
        ''' before the electrocute animation so the ped does not react over the frozen pose.
        ''' </summary>
        Public Sub New(pPed As Ped, pFloorEnt As Entity)
            lPtfx = New List(Of Integer)
            If Exists(pPed) Then
                Me.thePed = pPed
                ptfxAnchorEnt = pFloorEnt
                ptfx_triggerOnEntity(thePed, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", thePed.Position, Vector3.Zero, 0.5)
                play3DSound(soundsPath & "freeze_" & CStr(rndgen.Next(1, 4)) & ".mp3", thePed, False, 1.0, 150.0)
                playPainSound(thePed, THelper.TPainType.pain_eletric_shock)
                thePed.Task.ClearAllImmediately()
                thePed.BlockPermanentEvents = True
                anim_playPedAnim(thePed, "ragdoll@human", "electrocute", 8, THelper.animFlags.normal, False)
                lPtfx.Add(THelper.ptfx_startOnEntity(thePed, "ent_amb_dry_ice_area", "core", New Vector3(0, -0.1, -0.5), New Vector3(90, 0, 0), 1, 5))
                lPtfx.Add(THelper.ptfx_startOnEntity(thePed, "ent_amb_dry_ice_area", "core", New Vector3(0, 0.1, -0.5), New Vector3(90, 180, 0), 1, 5))
                lPtfx.Add(THelper.ptfx_startOnEntity(thePed, "ent_ray_pro_tree_crash_snow_slush", "des_pro_tree_crash", New Vector3(0.3, 0.3, -0.8), New Vector3(-35, 90, 90), 0.2, 2))
                triggerTime = DateAndTime.Now
            End If
        End Sub

        Public Sub freeze()
            intscheiben += 1
            If (intscheiben > 100) Then
                destroyPed()
            End If
        End Sub

    End Class

End Class
