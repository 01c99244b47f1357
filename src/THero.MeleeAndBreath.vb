' Runs the hero's melee and breath attacks. startMeleeAttack takes the next attack from an air or
' ground queue and starts it toward attackTarget along attackDir. Each call to processMeleeAttacks
' then steers a dash at the target and resolves first contact with a short capsule probe. It also
' ticks every attack in meleeAttackList and reacts to their woosh, hit and end flags with sound,
' particles, hit-stop and animation speed changes. The breath attack is a step machine in
' breathStep: startBreathAttack arms it, updateBreathAttack advances it, and detectBreathHits
' casts rays ahead to call applyBreathHit. Shared fields such as attackDir, currentMeleeAttack,
' meleeChargeCoef and the hit-stop fields carry state between these calls.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits GTA.Script

    Partial Private Class THero

        ''' <summary>
        ''' Entity the melee dash aims at. startMeleeAttack exits without it, and
        ''' processMeleeAttacks re-aims attackDir at it on each call until bMeleeDashDone is set.
        ''' </summary>
        Private attackTarget As Entity

        ''' <summary>
        ''' Does nothing while an attack is in progress or attackTarget is gone. Otherwise it tops
        ''' up the queue for the current mode and starts the queue's head as currentMeleeAttack. It
        ''' then removes that attack from the queue and resets the charge ramp and bMeleeDashDone,
        ''' so processMeleeAttacks performs a fresh dash.
        ''' </summary>
        Private Sub startMeleeAttack()
            If attackInProgress() OrElse Not THelper.Exists(attackTarget) Then Exit Sub

            If bFlying Then
                ' While flying, animless entries are pruned from groundMeleeQueue. Counting down
                ' keeps RemoveAt from skipping the element that shifts into the freed index.
                For i As Short = groundMeleeQueue.Count - 1 To 0 Step -1
                    If groundMeleeQueue(i).anim = "" Then
                        groundMeleeQueue.RemoveAt(i)
                    End If
                Next

                ' Target size of the air queue: the number of attacks in meleeAttackList that have
                ' an animation.
                Dim iniMeleeAmount As Short = 0
                For Each animAttack As TMelee In meleeAttackList
                    If animAttack.anim <> "" Then
                        iniMeleeAmount = iniMeleeAmount + 1
                    End If
                Next
                ' The air queue is refilled in random order with distinct attacks that have an
                ' animation, never groundSmashAttack. The loop ends only once airMeleeQueue holds
                ' iniMeleeAmount such attacks.
                While airMeleeQueue.Count < iniMeleeAmount
                    Dim i As Short = rndGen.Next(0, meleeAttackList.Count)
                    If Not (meleeAttackList(i) Is groundSmashAttack OrElse airMeleeQueue.Contains(meleeAttackList(i)) OrElse meleeAttackList(i).anim = "") Then
                        airMeleeQueue.Add(meleeAttackList(i))
                    End If
                End While
            Else
                ' The ground queue is refilled in random order with every attack but one. The loop
                ' ends only once groundMeleeQueue holds Count - 1 distinct attacks other than
                ' groundSmashAttack.
                While groundMeleeQueue.Count < meleeAttackList.Count - 1
                    Dim i As Short = rndGen.Next(0, meleeAttackList.Count)
                    If Not (meleeAttackList(i) Is groundSmashAttack OrElse groundMeleeQueue.Contains(meleeAttackList(i))) Then
                        groundMeleeQueue.Add(meleeAttackList(i))
                    End If
                End While
            End If

            ' newVelocity is the pre-attack velocity plus 1.5 times attackDir. It is written back
            ' at the end, so any velocity change made during the attack() call is overwritten.
            Dim newVelocity As Vector3 = user.Velocity + attackDir * 1.5

            user.Heading = THelper.directionToHeading(attackDir)

            user.Velocity += attackDir * 1.5

            Dim nextAttack As TMelee = Nothing

            ' The head of the queue is used. If the candidates number exactly the queue target,
            ' removing the head leaves only that attack missing, and the next call's refill
            ' appends it at the tail. After the first random fill, the attacks then repeat in one
            ' fixed cycle.
            If bFlying Then
                nextAttack = airMeleeQueue(0)
            Else
                nextAttack = groundMeleeQueue(0)
            End If

            currentMeleeAttack = nextAttack

            currentMeleeAttack.attack(attackTarget, attackDir, Nothing)

            If bFlying Then
                airMeleeQueue.Remove(nextAttack)
            Else
                groundMeleeQueue.Remove(nextAttack)
            End If

            ' Restarts the charge ramp. meleeChargeCoef climbs from 0.5 to 1 in processMeleeAttacks.
            meleeChargeStart = Now()
            meleeChargeCoef = 0.5
            user.Velocity = newVelocity
            bMeleeDashDone = False
        End Sub

        Private Sub smashPunchedVehicle(vehicle As Vehicle)
            ' Doors 0 to 7 each break with chance 0.5, about four on average. The four side
            ' windows always shatter, and then a metal-impact effect plays at the current attack's
            ' fxBone.
            For i As Short = 0 To 7 Step 1
                If rndGen.NextDouble() < 0.5 Then
                    vehicle.BreakDoor(i)
                End If
            Next
            vehicle.SmashWindow(VehicleWindow.BackLeftWindow)
            vehicle.SmashWindow(VehicleWindow.BackRightWindow)
            vehicle.SmashWindow(VehicleWindow.FrontLeftWindow)
            vehicle.SmashWindow(VehicleWindow.FrontRightWindow)
            THelper.ptfx_triggerOnPedBone(user, currentMeleeAttack.meleeAttack.fxBone, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5, 1)
        End Sub

        ''' <summary>
        ''' Returns False when currentMeleeAttack is Nothing, and that case also latches
        ''' bMeleeChargeStopped.
        ''' </summary>
        Public Function keepChargingMeleeAttack() As Boolean
            ' Charging goes on while meleeChargeCoef is below 1 and the attack asks for it. bMeleeChargeStopped latches, so the
            ' ramp restarts once each time charging resumes after a stop.
            If (Not currentMeleeAttack Is Nothing) AndAlso ((meleeChargeCoef < 1 AndAlso currentMeleeAttack.meleeAttack.keepCharging())) Then
                If bMeleeChargeStopped = True Then
                    bMeleeChargeStopped = False
                    meleeChargeStart = Now()
                    meleeChargeCoef = 0.5
                End If
                Return True
            Else
                If bMeleeChargeStopped = False Then
                    bMeleeChargeStopped = True
                End If
                Return False
            End If
        End Function

        Private Function getSlowMoSpeedMult() As Double
            If bSlowMo Then
                ' Time factor: 1 at normal speed, 5 in slow motion, 2 in slow motion when bSuperBoostMoving is
                ' set or the user is flying.
                If bSuperBoostMoving OrElse bFlying Then Return 2
                Return 5
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Handles the dash and impact of the active attack and ramps meleeChargeCoef. It then
        ''' ticks every attack and reacts to its trigger flags.
        ''' </summary>
        Private Sub processMeleeAttacks()
            If meleeAttackInProgress() Then
                If Not bMeleeDashDone AndAlso THelper.Exists(attackTarget) Then
                    ' attackDir is recomputed from current positions on every call, so the dash
                    ' follows a moving target.
                    attackDir = Vector3.Normalize(attackTarget.Position - user.Position)

                    If Not currentMeleeAttack.meleeAttack.triggerHit Then

                        Dim timeMultipiler As Double = 1
                        If bSlowMo Then
                            timeMultipiler = 3
                        End If
                        ' Speed is the larger of 150 and the distance, plus the target's speed,
                        ' tripled in slow motion. A target 20 away moving at 10 gives 160, or 480
                        ' in slow motion.
                        user.Velocity = attackDir * (System.Math.Max(150, user.Position.DistanceTo(attackTarget.Position)) + attackTarget.Velocity.Length()) * timeMultipiler
                    Else
                        ' Once the attack has triggered its hit, the user is held still. With
                        ' velocity just zeroed, the speed test below fails, so no new impact is
                        ' resolved.
                        user.Velocity = Vector3.Zero
                    End If


                    ' Capsule probe from 0.5 to 2 units ahead along attackDir with radius 0.1,
                    ' ignoring the user. It only counts as contact above speed 4.
                    Dim res As RaycastResult = World.RaycastCapsule(user.Position + attackDir * 0.5, user.Position + attackDir * 2, 0.1, IntersectOptions.Everything, user)
                    If (res.DitHitAnything AndAlso ((user.Velocity.Length() > 4))) Then
                        If res.DitHitEntity Then
                            ' The player's explosion is credited to playerAttacker() and shakes
                            ' the camera unless bDontShakeCamera is set. Any other user is the
                            ' owner of its own explosion.
                            If user.Handle = GTA.Game.Player.Character.Handle Then
                                If Not bDontShakeCamera Then
                                    THelper.shakePlayerCam(2, 0.1)
                                End If
                                THelper.addExplosion(user.Position, THelper.TExplosionType.Boat, 0.25, 0, False, True, playerAttacker())
                            Else
                                THelper.addExplosion(user.Position, THelper.TExplosionType.Boat, 0.25, 0.35, False, True, user)
                            End If

                            If THelper.isPed(res.HitEntity) Then
                                shootEntityWithBullet(res.HitEntity, user)


                                ' The player with MaxHealth under 300 takes 20. Anyone else takes
                                ' 10 percent of MaxHealth with a floor of 150, so MaxHealth 5000
                                ' gives 500 and MaxHealth 200 gives 150.
                                If res.HitEntity.Handle = GTA.Game.Player.Character.Handle AndAlso ((res.HitEntity.MaxHealth < 300)) Then
                                    punchPed(res.HitEntity, 20, True, Nothing)
                                Else
                                    punchPed(res.HitEntity, System.Math.Max(150, res.HitEntity.MaxHealth * 0.1), True, Nothing)
                                End If

                                THelper.setPedToRagdoll(res.HitEntity, 1000, 1000, 0, True, True, False)

                                Native.Function.Call(CType(&HE46A3FCBDE2A1B1UL, Hash), New InputArgument() {res.HitEntity, 1000.0})

                                ' Yields the script for 10 ms between the ragdoll call and the
                                ' launch. The ped is then thrown at speed 100 along attackDir.
                                Wait(10)

                                res.HitEntity.Velocity = attackDir * 100
                            Else
                                ' Non-ped entities are passed to registerHitEntity, and vehicles
                                ' among them are also smashed.
                                registerHitEntity(res.HitEntity)
                                If THelper.isVehicle(res.HitEntity) Then
                                    smashPunchedVehicle(res.HitEntity)
                                End If
                            End If
                            ' Every hit entity, ped or not, also receives a force of 50 along
                            ' attackDir, applied at an offset.
                            res.HitEntity.ApplyForce(attackDir * 50, Vector3.WorldEast + Vector3.WorldNorth)

                            ' Helicopters and planes that are hit are put out of control.
                            If res.HitEntity.Model.IsHelicopter OrElse res.HitEntity.Model.IsPlane Then
                                Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, New InputArgument() {res.HitEntity, False, True})
                            End If
                        End If

                        ' Set after any contact, so the dash and impact above run once per attack
                        ' until startMeleeAttack clears bMeleeDashDone.
                        bMeleeDashDone = True
                    End If
                Else
                    ' Without an active dash, because bMeleeDashDone is set or the target is gone,
                    ' the user stays in place while the attack plays.
                    user.Velocity = Vector3.Zero
                End If
                user.Heading = THelper.directionToHeading(attackDir)
                ' meleeChargeCoef ramps over 150 ms and is clamped to [0.5, 1]. At 120 ms it is 0.8, and at 150
                ' ms or more it is 1.
                meleeChargeCoef = System.Math.Max(0.5, System.Math.Min(1, (Now.Subtract(meleeChargeStart).TotalMilliseconds) / (150)))
            End If
            ' Every attack in the list is ticked, not only currentMeleeAttack. Its woosh, hit and
            ' end flags are cleared when read, so each trigger is handled once. The empty Catch
            ' swallows any exception in an entry's body, including from blocks that use
            ' currentMeleeAttack while it is Nothing, and the loop moves on to the next entry.
            For j As Integer = meleeAttackList.Count - 1 To 0 Step -1
                Try
                    meleeAttackList(j).tick()


                    If meleeAttackList(j).meleeAttack.wooshTrigered Then
                        meleeAttackList(j).meleeAttack.wooshTrigered = False
                        If meleeChargeCoef > 0.5 Then
                            ' The woosh argument follows the charge. meleeChargeCoef = 1 gives 0.71, and meleeChargeCoef at
                            ' or below 0.5 gives 0.3.
                            playSupersonicStartFx(meleeChargeCoef - 0.29, True)
                        Else
                            playSupersonicStartFx(0.3, True)
                        End If
                    End If

                    If meleeAttackList(j).meleeAttack.hitTrigered Then
                        ' On a hit the user stops, and trail effects start on both hands and both
                        ' feet, plus a small flash at fxBone.
                        user.Velocity = Vector3.Zero
                        meleeAttackList(j).meleeAttack.hitTrigered = False
                        stopBlackout()

                        Dim ptfx_scale As Double = 1
                        ' Effect handles are kept in ptfxHandles.
                        ptfxHandles.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_L_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, 0.5 * ptfx_scale, 2.3))
                        ptfxHandles.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_R_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, 0.5 * ptfx_scale, 2.3))

                        ptfxHandles.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_L_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, 0.5 * ptfx_scale, 2.3))
                        ptfxHandles.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_R_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, 0.5 * ptfx_scale, 2.3))

                        ptfxHandles.Add(THelper.ptfx_startOnPedBone(user, currentMeleeAttack.meleeAttack.fxBone, "scr_josh3_light_explosion",
                                                    "scr_josh3", Vector3.Zero, Vector3.Zero, 0.01, 0.1))
                        ' Hit-stop lasts 500 ms times currentSpeed / (maxFlightSpeed * 0.01), clamped to [0.2, 1]. A
                        ' ratio of 0.5 gives 250 ms, and the floor is 100 ms. The value stays
                        ' within a Short.
                        hitStopDuration = 500 * System.Math.Min(1, System.Math.Max(0.2, currentSpeed / (maxFlightSpeed * 0.01)))
                        bMeleeHitStop = True
                        hitStopStart = Now()
                    End If

                    ' While the hit-stop window lasts, the animation crawls at 0.05. On the call
                    ' where the window expires, the speed is set once to playSpeed * 2.
                    If bMeleeHitStop Then
                        bMeleeHitStop = Now().Subtract(hitStopStart).TotalMilliseconds < hitStopDuration
                        If bMeleeHitStop Then
                            THelper.anim_setAnimSpeed(user, currentMeleeAttack.meleeAttack.getAnimSet(), currentMeleeAttack.meleeAttack.anim, 0.05)
                        Else
                            THelper.anim_setAnimSpeed(user, currentMeleeAttack.meleeAttack.getAnimSet(), currentMeleeAttack.meleeAttack.anim, currentMeleeAttack.meleeAttack.playSpeed * 2)
                        End If
                    End If

                    ' The end flag clears the blackout and the vehicle-throw effect and stops the
                    ' user.
                    If meleeAttackList(j).meleeAttack.endTrigered Then
                        meleeAttackList(j).meleeAttack.endTrigered = False
                        stopBlackout()
                        stopPtfxVehThrowFx()
                        user.Velocity = Vector3.Zero
                    End If

                    ' In slow motion the animation speed is doubled every tick. bRestoreMeleeAnimSpeed asks for a
                    ' one-time return to playSpeed.
                    If bSlowMo Then
                        THelper.anim_setAnimSpeed(user, currentMeleeAttack.meleeAttack.getAnimSet(), currentMeleeAttack.meleeAttack.anim, currentMeleeAttack.meleeAttack.playSpeed * 2)
                    ElseIf bRestoreMeleeAnimSpeed Then
                        bRestoreMeleeAnimSpeed = False
                        THelper.anim_setAnimSpeed(user, currentMeleeAttack.meleeAttack.getAnimSet(), currentMeleeAttack.meleeAttack.anim, currentMeleeAttack.meleeAttack.playSpeed)
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Calls made while a breath is running are ignored. A new breath empties
        ''' breathDetachedProps and fetches a sound id into breathSoundId.
        ''' </summary>
        Private Sub startBreathAttack(freeze As Boolean)
            ' A breath attack only starts from idle (state 0). bBreathFreeze chooses freeze (True) or wind.
            If (breathStep = 0) Then
                breathStep = 1
                bBreathFreeze = freeze
                breathDetachedProps.Clear()
                THelper.getSoundID(breathSoundId)
            End If
        End Sub

        ''' <summary>
        ''' Step machine: 1 starts the intro animation, 2 plays the facial animation and sounds, and
        ''' 3 pins the clip and spawns particles. Step 4 detects hits until 2000 ms pass. Steps only
        ''' move forward, and endBreathAttack finishes the attack.
        ''' </summary>
        Private Sub updateBreathAttack()
            If (breathStep > 0) Then
                If Not bFlying AndAlso ((Not IsPedDrivingVehicle())) Then
                    user.Heading = THelper.directionToHeading(attackDir)
                End If

                eyeFxProp.Rotation = THelper.directionToRotation(attackDir, 0)
                eyeFxProp.IsVisible = False
                eyeAnchorProp.IsVisible = False

                ' From step 2 on, the breath ends as soon as the intro animation is no longer
                ' playing.
                If breathStep > 1 AndAlso ((Not THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1))) Then
                    endBreathAttack()
                    Exit Sub
                End If

                ' Step 1 keeps requesting the animation whenever canTaskPlayAnim allows.
                ' Non-player users have their tasks cleared first.
                If (breathStep = 1) Then
                    If (Not THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1)) Then
                        If (THelper.canTaskPlayAnim(user)) Then
                            If (Not bPlayer) Then
                                user.Task.ClearAllImmediately()
                            End If
                            ' Flying, or when IsPedDrivingVehicle() holds, only the upper body is animated.
                            If (bFlying OrElse IsPedDrivingVehicle()) Then
                                THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.moveBoner Or THelper.animFlags.secondaryAnim Or THelper.animFlags.upperBodyOnly, False)
                                bCancelNextLoopAnimationCheck = True
                            Else
                                THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.normal, False)
                            End If
                        End If
                    Else
                        ' Step 1 moves to step 2 only once the animation is seen playing. A random
                        ' file numbered 1 to 3 is chosen, since Next(1, 4) excludes 4. Freeze uses
                        ' freeze_attack_ files with argument 0.5, and wind uses wind_attack_ files
                        ' with 0.35.
                        breathStep = 2
                        Native.Function.Call(Hash.PLAY_FACIAL_ANIM, New InputArgument() {user, "mood_elkcal_1", "facials@p_m_one@variations@elkcall"})
                        If (bBreathFreeze) Then
                            THelper.playSoundFromEntity(breathSoundId, "Woosh_04", eyeFxProp, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                            THelper.play3DSound(soundsPath & "freeze_attack_" & rndGen.Next(1, 4) & ".mp3", eyeFxProp, False, 0.5, 150)
                        Else
                            THelper.playSoundFromEntity(breathSoundId, "Woosh_04", eyeFxProp, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                            THelper.play3DSound(soundsPath & "wind_attack_" & rndGen.Next(1, 4) & ".mp3", eyeFxProp, False, 0.35, 150)
                        End If
                    End If
                ElseIf (breathStep = 2) Then
                    ' Step 2 waits until the animation time passes 0.102. It then pins the time
                    ' there and slows the clip to 0.1 before step 3.
                    If (THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.102) Then
                        THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.1)
                        THelper.anim_setAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln", 0.102)
                        breathStep = 3
                    End If
                ElseIf breathStep = 3 Then

                    ' Step 3 runs once and spawns four effects on eyeFxProp. Freeze scales offsets
                    ' and sizes by 0.2 and doubles the time argument, so the first burst sits 0.73
                    ' ahead instead of 3.65, with size 2.4 instead of 12.
                    Dim ptfx_scale As Double = 1
                    Dim ptfx_timeScale As Double = 1
                    If bBreathFreeze Then
                        ptfx_scale = 0.2
                        ptfx_timeScale = 2
                    End If

                    ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "ent_brk_steam_burst", "core", New Vector3(0, 3.65 * ptfx_scale, -0.1), New Vector3(-90, 0, -5), 12 * ptfx_scale, 0.1 * ptfx_timeScale))
                    ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "ent_brk_steam_burst", "core", New Vector3(0, 1.65 * ptfx_scale, -0.125), New Vector3(-90, 0, -5), 7 * ptfx_scale, 0.2 * ptfx_timeScale))
                    ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "ent_brk_steam_burst", "core", New Vector3(0, 0.35 * ptfx_scale, -0.125), New Vector3(-90, 0, -15), 2 * ptfx_scale, 0.25 * ptfx_timeScale))

                    ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "scr_pro_door_snow", "scr_prologue", New Vector3(0, 2 * ptfx_scale, -0.1), New Vector3(-90, 90, -5), 2 * ptfx_scale, 3 * ptfx_timeScale))
                    breathStartTime = Now()
                    breathStep = 4
                ElseIf breathStep = 4 Then
                    ' Step 4 slows the clip further to 0.025 past time 0.132 and checks hits on
                    ' each call. It ends the breath 2000 ms after step 3 began.
                    If (THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.132) Then
                        THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.025)
                    End If

                    detectBreathHits()

                    If (Now().Subtract(breathStartTime).TotalMilliseconds > 2000) Then
                        endBreathAttack()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Collects entities with a grid of rays in front of the user. It applies breath hits to
        ''' those close to the aim line and in clear view, then adds one short capsule cast straight
        ''' ahead.
        ''' </summary>
        Private Sub detectBreathHits()
            Dim aimDir As Vector3 = attackDir

            Dim hitEntities As New List(Of Entity)
            Dim dist As Double
            Dim scale As Double
            Dim hit As RaycastResult
            ' Rays start 0.7 above and 0.35 in front of the user, while each end point is measured
            ' from the user's position.
            Dim origin As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeTop * 0.7 + Vector3.RelativeFront * 0.35)
            Dim uiDir As Vector3 = THelper.HeadingToDirection(user.Heading + 90)
            ' With X and Y zeroed, sweepDir is vertical only, with Z equal to attackDir.Z + 1.
            ' uiDir is the sideways direction at heading + 90.
            Dim sweepDir As Vector3 = attackDir + Vector3.WorldUp
            scale = 1.5
            sweepDir.X = 0
            sweepDir.Y = 0
            If bBreathFreeze Then
                scale = 0.75
            End If

            ' At scale 1.5 the offsets run from -4.5 to 4.5 in steps of 1.5, and at 0.75 from
            ' -2.25 to 2.25. Either way that is 7 by 7 = 49 rays, reaching 22.5 or 11.25 along
            ' attackDir.
            For yoff As Double = -3 * scale To 3 * scale Step 1 * scale
                For xoff As Double = -3 * scale To 3 * scale Step 1 * scale
                    hit = World.Raycast(origin, user.Position + sweepDir * xoff + uiDir * yoff + attackDir * 15 * scale, IntersectOptions.Everything, user)

                    ' Entities are deduplicated by handle, so each is checked once per call
                    ' however many rays hit it.
                    If ((hit.DitHitEntity AndAlso Not THelper.entityListContains(hitEntities, hit.HitEntity.Handle))) Then
                        hitEntities.Add(hit.HitEntity)
                    End If
                Next
            Next


            For Each ent As Entity In hitEntities
                Try
                    ' Skips the user, anything attached to the user, and targeted VIPs. An
                    ' exception on one entity is swallowed and the loop continues.
                    If (THelper.Exists(ent) AndAlso ((ent.Handle <> user.Handle) AndAlso ((Not ent.IsAttachedTo(user) AndAlso ((Not isTargetedVIP(ent))))))) Then
                        dist = ent.Position.DistanceTo(user.Position)
                        Dim dir As Vector3 = user.Position + aimDir * dist
                        ' The point at the entity's distance along aimDir must lie within max(1,
                        ' 0.2 * distance) of the entity. At distance 20 the tolerance is 4, and at
                        ' distance 3 it is 1.
                        If (dir.DistanceTo(ent.Position) < System.Math.Max(1, (user.Position.DistanceTo(ent.Position) * 0.2))) Then
                            Dim toEntity As Vector3 = Vector3.Normalize(ent.Position - user.Position)
                            ' Line-of-sight check from just in front of the head to 0.5 past the
                            ' entity. The hit applies only if that entity is the first one struck,
                            ' so occluded entities are skipped.
                            hit = World.RaycastCapsule(user.GetBoneCoord(Bone.SKEL_Head) + toEntity * 0.3, ent.Position + toEntity * 0.5, 0.15, IntersectOptions.Everything, user)
                            If hit.DitHitEntity AndAlso ((hit.HitEntity.Handle = ent.Handle)) Then
                                applyBreathHit(ent)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next

            ' Capsule from the user's position to 15 * scale ahead and 1 up, radius 0.2. It hits
            ' whatever entity is directly in front, without the filters above.
            hit = World.RaycastCapsule(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeFront * 15 * scale + Vector3.RelativeTop), 0.2, IntersectOptions.Everything, user)
            If (hit.DitHitEntity) Then
                applyBreathHit(hit.HitEntity)
            End If

            ' Runs only when iTickCounter is a multiple of 500.
            If (iTickCounter Mod (1000 \ 2) = 0) Then
                Dim ahead As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 10)
                Native.Function.Call(CType(&H56A8A219B8E829FUL, Hash), New InputArgument() {ahead.X, ahead.Y, ahead.Z, 20.0})
            End If
        End Sub
    End Class
End Class
