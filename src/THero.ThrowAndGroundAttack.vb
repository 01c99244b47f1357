' Handles the hero's throw of a lifted object or grabbed ped, the ground smash attack, passive
' toughness and ground-impact shockwaves. updateThrownEntity runs two parts. One tracks a flung
' ped for hits. The other is a six-step throw state machine driven by thrownEntStep that advances
' at most one step per call, so it relies on repeated calls. Every exit from the throw goes
' through leaveLiftedEntity and releaseGrabbedPed, which reset the shared lift and throw state.
' attackInProgress combines that state with the melee and ground smash flags, and groundAttack
' uses it to refuse starting while another attack is active.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math


Partial Public Class Superman
    Inherits Script

    Partial Private Class THero
        '=======================================
        'SUPERMAN MELEE STUFF
        '=======================================

        'going into the sky
        Private skyLaunchStep As Short
        'melee circle attack
        Private bCircleAttack As Boolean
        ''' <summary>
        ''' When True, groundAttack exits immediately.
        ''' </summary>
        Private bPreparingAttack As Boolean
        ''' <summary>
        ''' Set True by leaveLiftedEntity, but only when a lifted entity still existed and was
        ''' actually dropped.
        ''' </summary>
        Private bEntityDropped As Boolean

        ''' <summary>
        ''' Runs the flung-ped hit check first and the throw state machine second; any exception
        ''' drops the lifted entity and releases the grabbed ped.
        ''' </summary>
        Private Sub updateThrownEntity()
            Try
                '====== Ped flung in the air
                If (Exists(flungPed)) Then
                    'max 2.0s
                    If ((Now.Subtract(flungPedTime)).TotalMilliseconds < 2000) Then
                        'if velocity is still high enough
                        If (flungPed.Velocity.Length > 5) Then
                            'hit some near entities

                            Dim hitResult As RaycastResult = World.RaycastCapsule(flungPed.GetBoneCoord(Bone.SKEL_Spine3), flungPed.GetBoneCoord(Bone.MH_R_Knee), 0.25F, IntersectOptions.Everything, flungPed)

                            ' Vehicles qualify on every touch. A ped qualifies only if it is not
                            ' the user, has MaxHealth of 300 or less, and was not already hit
                            ' during this fling, so each ped is hit at most once per fling.
                            If (hitResult.DitHitEntity AndAlso (isVehicle(hitResult.HitEntity) OrElse (isPed(hitResult.HitEntity) AndAlso hitResult.HitEntity.Handle <> user.Handle AndAlso hitResult.HitEntity.MaxHealth < 301 AndAlso Not (entityListContains(flungPedHits, hitResult.HitEntity.Handle))))) Then
                                ' Stays 1 for peds; the vehicle branch sets it to 0, so vehicles
                                ' get only deformation and no push from the force below.
                                Dim forceMult As Double = 1
                                If (isPed(hitResult.HitEntity)) Then
                                    ' Both the struck ped and the flung ped ragdoll into each
                                    ' other and take 20 damage each.
                                    setPedToRagdoll(hitResult.HitEntity, 1000, 1000, TRagdollType.Normal, True, True, False)
                                    Superman.punchPed(CType(hitResult.HitEntity, Ped), 20, True, Nothing)
                                    Superman.punchPed(flungPed, 20, True, Nothing)
                                    playSoundFromEntity(-1, "Architect_Fall", hitResult.HitEntity, "FBI_HEIST_SOUNDSET")
                                Else
                                    playSoundFromEntity(-1, "FAMILY1_CAR_CRASH_BIG", hitResult.HitEntity, "")
                                    ' Fixed at 1 here, so every dent uses 200 and 150 as its
                                    ' damage values.
                                    Dim zDiff As Double = 1
                                    Dim angle As Double = -0.5
                                    ' Angle runs -0.5, -0.25, 0, 0.25 and 0.5, making five dents
                                    ' stacked vertically at a point 2 units from the vehicle
                                    ' toward the flung ped, converted to vehicle-local coordinates
                                    ' for SET_VEHICLE_DAMAGE.
                                    While (angle <= 0.5)
                                        Dim pos As Vector3 = hitResult.HitEntity.Position + Vector3.Normalize(flungPed.Position - hitResult.HitEntity.Position) * 2
                                        pos = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, hitResult.HitEntity, pos.X, pos.Y, pos.Z + angle)

                                        [Function].Call(Hash.SET_VEHICLE_DAMAGE, hitResult.HitEntity, pos.X, pos.Y, pos.Z, 200 * zDiff, 150 * zDiff, 1)

                                        angle += 0.25
                                    End While
                                    forceMult = 0
                                End If

                                ' The force is the flung ped's velocity plus half its speed along
                                ' the direction from flung ped to victim. Example: velocity
                                ' (10,0,0) with the victim straight along +Y gives (10,5,0).
                                hitResult.HitEntity.ApplyForce((flungPed.Velocity + Vector3.Normalize(hitResult.HitEntity.Position - flungPed.Position) * flungPed.Velocity.Length * 0.5F) * forceMult, Vector3.WorldEast)
                                ' Recording the entity is what keeps the same ped from being hit
                                ' again on later calls.
                                flungPedHits.Add(hitResult.HitEntity)
                            End If
                        End If
                    Else
                        ' After 2 s no more hits are processed, but tracking only ends once speed
                        ' drops below 5.
                        If (flungPed.Velocity.Length < 5) Then flungPed = Nothing
                    End If
                End If

                ' Throw state machine. Step 0 means idle, and only leaveLiftedEntity resets it to
                ' 0.
                If (thrownEntStep > 0) Then
                    ' From step 2 on, losing the throw animation aborts the throw entirely.
                    If (thrownEntStep > 1 AndAlso Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1)) Then
                        leaveLiftedEntity()
                        releaseGrabbedPed()
                        Exit Sub
                    End If

                    ' A grabbed ped takes precedence over a lifted entity as the object being
                    ' thrown.
                    Dim ENTToMove As Entity = liftedEntity
                    If (Exists(grabbedPed)) Then ENTToMove = grabbedPed

                    ' throwDir is recomputed each call, so a moving target is tracked right up to
                    ' release.
                    If (Exists(attackTarget)) Then
                        throwDir = Vector3.Normalize(attackTarget.Position - ENTToMove.GetOffsetInWorldCoords(Vector3.Zero))
                    Else
                        throwDir = attackDir
                    End If

                    ' During steps 1–4 the user turns 20% of the remaining heading gap per call,
                    ' easing toward the throw direction.
                    If (thrownEntStep < 5) Then
                        '=== align thrown ent direction
                        user.Heading += headingDiff(directionToHeading(throwDir), user.Heading) * 0.2
                    End If

                    ' Step 1 keeps trying to start the animation; it moves to step 2 only on a
                    ' later call, once the animation is seen playing.
                    If (thrownEntStep = 1) Then
                        If (Not (anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1))) Then
                            If (canTaskPlayAnim(user)) Then
                                ' Non-player users have their tasks cleared first so the animation
                                ' is not overridden.
                                If (Not bPlayer) Then
                                    user.Task.ClearAllImmediately()
                                End If
                                anim_playPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 100, animFlags.unk2_air, False)
                            End If
                        Else
                            thrownEntStep = 2
                        End If
                    ElseIf (thrownEntStep = 2) Then
                        '=== blend in animation
                        If (anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward") > 0.07) Then
                            thrownEntStep = 3
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0)
                            anim_setAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.07)
                            throwHoldStart = Now
                        Else
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                        End If
                    ElseIf (thrownEntStep = 3) Then
                        ' The wind-up is held 200 ms × getSlowMoSpeedMult(). During it peds sway
                        ' at speed 0.25, while props keep it frozen.
                        If ((Now.Subtract(throwHoldStart)).TotalMilliseconds > (200 * getSlowMoSpeedMult())) Then
                            ' After the hold, the animation resumes at 1.2 toward the release
                            ' point.
                            thrownEntStep = 4
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                        Else
                            Dim animSpeed As Double = 0
                            If (isPed(ENTToMove)) Then animSpeed = 0.25
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", animSpeed)
                        End If
                    ElseIf (thrownEntStep = 4) Then
                        '=== throw
                        If (anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward") > 0.185) Then
                            thrownEntStep = 5
                            If (isPed(ENTToMove)) Then
                                setLastTimeShot()
                                Superman.shootEntityWithBullet(ENTToMove, user)
                                ' Example: the player character with MaxHealth 200 takes max(50,
                                ' 10) × 0.5 = 25. Any other ped with MaxHealth 2000 takes max(50,
                                ' 100) = 100.
                                If (ENTToMove.Handle = Game.Player.Character.Handle AndAlso ENTToMove.MaxHealth < 300) Then
                                    Superman.punchPed(CType(ENTToMove, Ped), CType(System.Math.Max(50, ENTToMove.MaxHealth * 0.05) * 0.5, Integer), True, Nothing)
                                Else
                                    Superman.punchPed(CType(ENTToMove, Ped), CType(System.Math.Max(50, ENTToMove.MaxHealth * 0.05), Integer), True, Nothing)
                                End If
                            Else
                                playSoundFromEntity(-1, "CAR_DROP_WRAP", ENTToMove, "")
                            End If
                            playSoundFromEntity(-1, "Architect_Fall", ENTToMove, "FBI_HEIST_SOUNDSET")

                            ' The entity is detached and made visible before the push in step 5
                            ' starts.
                            ENTToMove.Detach()
                            ENTToMove.IsVisible = True

                            ' The small explosion 2 units below the user is blamed on
                            ' playerAttacker() for the player and on the user otherwise. Its
                            ' fourth argument also differs between the two cases.
                            If (user.Handle = Game.Player.Character.Handle) Then
                                If (Not (Superman.bDontShakeCamera)) Then
                                    shakePlayerCam(2, 0.1)
                                End If
                                addExplosion((user.Position + Vector3.WorldDown * 2), TExplosionType.Boat, 0.005, 0, False, False, playerAttacker())
                            Else
                                addExplosion((user.Position + Vector3.WorldDown * 2), TExplosionType.Boat, 0.005, 0.5, False, False, user)
                            End If

                            If (throwSoundId > 0) Then playSoundFromEntity(throwSoundId, "Woosh_04", ENTToMove, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")

                            ' Lifts the entity's speed cap so the push in step 5 is not clipped.
                            [Function].Call(Hash.SET_ENTITY_MAX_SPEED, ENTToMove, 1000.0)
                            ' Marks the start of the push window that step 5 measures.
                            thrownEntTime = Now
                        End If
                    ElseIf (thrownEntStep = 5) Then
                        '=== slow down anim speed around the release point
                        user.Velocity *= 0.1
                        ' In step 5 the user's velocity is cut to 10% each call. The animation
                        ' slows to 0.5 only within 0.2879–0.2951 and otherwise runs at 1.2.
                        Dim animTime As Double = anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward")
                        If (System.Math.Abs(animTime - 0.2915) < 0.0036) Then
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.5)
                        Else
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                        End If

                        If (Exists(ENTToMove)) Then
                            Dim timeout As Double = 50
                            ' For a ped, flungPed, flungPedTime and the hit list are reset on
                            ' every step-5 call. The 2 s hit window therefore counts from the last
                            ' push call.
                            Dim bWasPed As Boolean = isPed(ENTToMove)
                            If (bWasPed) Then
                                timeout = 100
                                flungPed = CType(ENTToMove, Ped)
                                flungPedTime = Now
                                flungPedHits.Clear()
                            End If
                            ' The push lasts 50 ms for props or 100 ms for peds, scaled by
                            ' getSlowMoSpeedMult(). After that it ends.
                            If ((Now.Subtract(thrownEntTime)).TotalMilliseconds < (timeout * getSlowMoSpeedMult())) Then
                                [Function].Call(Hash.SET_ENTITY_MAX_SPEED, ENTToMove, 1000.0)

                                If (bWasPed) Then
                                    ' Peds get a plain 50× push. Other entities are scaled by
                                    ' getMassCoef and pushed at an offset point.
                                    ENTToMove.ApplyForce(throwDir * 50)
                                Else
                                    ENTToMove.ApplyForce((throwDir * 50 * getMassCoef(ENTToMove)), Vector3.WorldNorth + Vector3.WorldEast)
                                End If

                                ENTToMove.IsVisible = True
                            Else
                                ' After the push window, the thrown entity's alpha is reset and
                                ' the throw sound stops, but the user's animation continues in
                                ' step 6.
                                thrownEntStep = 6

                                ENTToMove.ResetAlpha()

                                If (throwSoundId > 0) Then stopSound(throwSoundId)
                            End If
                        Else
                            ' If the thrown entity vanished mid-push, the throw is abandoned.
                            leaveLiftedEntity()
                            releaseGrabbedPed()
                        End If
                    ElseIf (thrownEntStep = 6) Then
                        '=== slow down anim speed around the release point
                        Dim animTime As Double = anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward")
                        ' Step 6 uses a wider slow-down window, 0.2815–0.3015, than step 5.
                        If (System.Math.Abs(animTime - 0.2915) < 0.01) Then
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.5)
                        Else
                            anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                        End If

                        ' Once this check with 0.42 no longer reports the animation playing, the
                        ' animation is blended out and all throw state is cleared.
                        If (Not (anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.42))) Then
                            anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)

                            leaveLiftedEntity()
                            releaseGrabbedPed()
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure in either part cleans up the throw so it cannot stay stuck at a
                ' nonzero step.
                leaveLiftedEntity()
                releaseGrabbedPed()
            End Try
        End Sub

        ''' <summary>
        ''' Drops whatever is lifted and resets the lift and throw steps to 0, which ends the throw
        ''' state machine. The lift animations are stopped even when nothing was held.
        ''' </summary>
        Public Sub leaveLiftedEntity()
            If (throwSoundId > 0) Then stopSound(throwSoundId)

            If (Exists(liftedEntity)) Then
                ' The dropped entity and the drop time are stored in AI_StuckVehicle and
                ' AI_StuckTimer.
                AI_StuckVehicle = liftedEntity
                AI_StuckTimer = Now

                liftedEntity.Detach()
                liftedEntity.ResetAlpha()

                liftedEntity.IsVisible = True

                ' Gives a gentle toss of force 3 toward a point to the user's front-right and 1.5
                ' up.
                Dim dirToOffset As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeRight + Vector3.RelativeFront + (Vector3.RelativeTop * 1.5)) - user.Position)
                liftedEntity.ApplyForce(dirToOffset * 3)

                bEntityDropped = True
            End If

            anim_stopPedAnim(user, "veh@aligns@bike@ds", "pickup", 2)
            anim_stopPedAnim(user, liftAnimDict, liftAnimName, 2)

            ' Clearing thrownEntStep here is what makes attackInProgress stop reporting the throw.
            liftedEntity = Nothing
            liftEntityStep = 0
            thrownEntStep = 0
        End Sub

        ''' <summary>
        ''' Does nothing during any other attack, while charging or preparing, or when flying faster
        ''' than minSupersonicSpeed.
        ''' </summary>
        Public Sub groundAttack(ByVal pTarget As Entity, ByVal pFlyingSupersonic As Boolean, ByVal pFlying As Boolean)
            If (attackInProgress() OrElse bChargingSupersonic OrElse bPreparingAttack) Then Exit Sub

            If (bFlying AndAlso currentSpeed > minSupersonicSpeed) Then Exit Sub

            ' A held entity is dropped before the smash begins.
            If (Exists(liftedEntity)) Then
                leaveLiftedEntity()
            End If

            Dim targetPos As Vector3 = Vector3.Zero
            ' When flying, a ray is cast from 1 unit ahead out to 100 units along attackDir. Its
            ' hit point becomes the target; with no hit the target's position is used, and with no
            ' target the attack aborts before any stance change. When not flying, targetPos stays
            ' zero.
            If (pFlying) Then
                Dim r1 As RaycastResult = World.Raycast((user.Position + attackDir), (user.Position + (attackDir * 100)), IntersectOptions.Everything, user)

                If (Not (r1.DitHitAnything)) Then
                    If (Not (Exists(pTarget))) Then Exit Sub
                    targetPos = pTarget.Position
                Else
                    targetPos = r1.HitCoords
                End If
                setWatchingFlyTarget(True)
            End If

            ' The landing stance is set before attack() is called, and the two flight flags are
            ' assigned only after it.
            setInLandingStance(True)
            groundSmashAttack.attack(pTarget, attackDir, targetPos)
            groundSmashAttack.flightAttack = pFlyingSupersonic
            groundSmashAttack.flightAttack2 = pFlying

            ' Trail effects go on both hands and both feet, and each handle is stored in
            ' ptfxHandles.
            Dim ballTrailWidth As Double = 0.7

            ptfxHandles.Add(ptfx_startOnPedBone(user, Bone.SKEL_L_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, ballTrailWidth, 2.3))
            ptfxHandles.Add(ptfx_startOnPedBone(user, Bone.SKEL_R_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, ballTrailWidth, 2.3))
            ptfxHandles.Add(ptfx_startOnPedBone(user, Bone.SKEL_L_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, ballTrailWidth, 2.3))
            ptfxHandles.Add(ptfx_startOnPedBone(user, Bone.SKEL_R_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, ballTrailWidth, 2.3))
        End Sub

        '=== returns TRUE if the player is doing something that
        '    requires him to not play animations
        Public Function attackInProgress() As Boolean
            ' True if any of these hold: circle attack, sky launch step above 0, melee attack,
            ' ground smash, or throw step above 0.
            If (bCircleAttack OrElse skyLaunchStep > 0 OrElse meleeAttackInProgress()) OrElse groundSmashAttack.performingMeleeAttack() OrElse thrownEntStep > 0 Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Every 100th tick the user regains 10 health, but only while more than 10 below max.
        ''' Example: MaxHealth 1000 and health 985 gives 995; at 990 nothing is added.
        ''' </summary>
        Private Sub updateToughness()
            If (Superman.iTickCounter Mod 100 = 0) Then
                If (user.Health < user.MaxHealth - 10) Then
                    user.Health += 10
                End If
            End If

            ' Blood is cleared on every call, not just on tick multiples.
            user.ClearBloodDamage()

            ' Every 500th tick, ragdoll is re-enabled if ragdollBlockTime is more than 1 s old.
            If (Superman.iTickCounter Mod 500 = 0) Then
                If ((Now.Subtract(ragdollBlockTime)).TotalMilliseconds > 1000) Then
                    [Function].Call(Hash.SET_PED_CAN_RAGDOLL, user, True)
                End If
            End If

            Dim r As OutputArgument = New OutputArgument
            If ([Function].Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, user, r)) Then
                ' The last-damage bone is cleared after reading so the same hit does not spawn
                ' the effects again next frame.
                [Function].Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, user)

                ' The bone id read from the output argument picks where the sparks spawn.
                Dim hitBone As Bone = CType(r.GetResult(Of Integer), Bone)

                ' A coin flip picks one of two concrete debris effects on the body.
                If (Superman.rndGen.NextDouble < 0.5) Then
                    ptfx_triggerOnEntity(user, "ent_dst_concrete_large", "core", Vector3.Zero, Vector3.Zero, 0.0001)
                Else
                    ptfx_triggerOnEntity(user, "ent_brk_concrete", "core", Vector3.Zero, Vector3.Zero, 0.0001)
                End If

                ' The sparks get random X and Z rotations from 0 to 89 and a scale from 1.5 to
                ' 2.0.
                ptfx_triggerOnPedBone(user, hitBone, "cs_trev1_lighter_sparks", "cut_jh_trev", Vector3.Zero, New Vector3(Superman.rndGen.Next(0, 90), 0, Superman.rndGen.Next(0, 90)), 1.5 + (Superman.rndGen.NextDouble * 0.5), 1)

                ' Weapon damage records are cleared along with the damage bone.
                [Function].Call(Hash.CLEAR_ENTITY_LAST_WEAPON_DAMAGE, user)
            End If
        End Sub

        ''' <summary>
        ''' Applies a radial shockwave around pPed, scaled by pStrength, which sets both radius and
        ''' effect size.
        ''' </summary>
        Private Shared Sub groundImpact(ByVal pPed As Ped, ByVal pStrength As Double)
            playSoundFromEntity(-1, "Explosion_02", pPed, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
            play3DSound(Superman.soundsPath & "flightCharge2.mp3", pPed.Position, False, 0.15, 150)

            If (Superman.ensureEffectsProp()) Then
                ' Makes five rock bursts at random points within pStrength × 3 of the ped and 0.5
                ' below it, placed as offsets from effectsProp, each with size at least 0.5.
                For i As Short = 1 To 5
                    ptfx_triggerOnEntity(Superman.effectsProp, "ent_dst_rocks", "core", Superman.effectsProp.GetOffsetFromWorldCoords(pPed.Position.Around(pStrength * 3 * Superman.rndGen.NextDouble) + (Vector3.WorldDown * 0.5)), Vector3.Zero, System.Math.Max(0.5, 1.25 * pStrength))
                Next
            End If

            ' Impacts above strength 0.8 add a larger pipe-impact burst.
            If (pStrength > 0.8) Then
                ptfx_triggerOnEntity(pPed, "ent_sht_dust", "core", Vector3.RelativeBottom, Vector3.Zero, 3)
                ptfx_triggerOnEntity(pPed, "scr_reconstruct_pipe_impact", "scr_reconstructionaccident", Vector3.RelativeBottom * 0.5, Vector3.Zero, 1)
            Else
                ptfx_triggerOnEntity(pPed, "ent_sht_dust", "core", Vector3.RelativeBottom, Vector3.Zero, 2.5)
            End If

            If (pPed.Handle = Game.Player.Character.Handle) Then GameplayCamera.StopShaking()

            ' The radius is 15 × strength clamped to 5–20. Example: strength 0.2 gives 5, 1 gives
            ' 15, and 2 gives 20.
            Dim radius As Double = System.Math.Min(20, System.Math.Max(5, 15 * pStrength))

            For Each l As Entity In World.GetNearbyEntities(pPed.Position, radius)
                Try
                    If (Exists(l) AndAlso l.Handle <> pPed.Handle AndAlso l.IsVisible) Then
                        ' Damage falls off linearly with distance. Example: radius 15, strength 1,
                        ' distance 6 gives 0.6. Entities at damage 0.01 or below are skipped.
                        Dim damage As Double = (1 - l.Position.DistanceTo(pPed.Position) / radius) * pStrength
                        If (damage > 0.01) Then
                            If (isPed(l)) Then
                                ' Peds inside vehicles skip the ragdoll and damage but still get
                                ' the velocity and force below.
                                If (Not (Exists((CType(l, Ped).CurrentVehicle)))) Then
                                    If (pStrength >= 0.5) Then
                                        setPedToRagdoll(CType(l, Ped), 1000, 1000, TRagdollType.Normal, True, True, False)
                                        ' At strength 1, the player character with MaxHealth under
                                        ' 300 takes 10 damage and every other ped takes 150.
                                        If (l.Handle = Game.Player.Character.Handle AndAlso l.MaxHealth < 300) Then
                                            Superman.punchPed(CType(l, Ped), CType(10 * pStrength, Integer), True, Nothing)
                                        Else
                                            Superman.punchPed(CType(l, Ped), CType(150 * pStrength, Integer), True, Nothing)
                                        End If
                                    Else
                                        ' Below strength 0.5, peds only ragdoll for 500 ms and
                                        ' take no damage.
                                        setPedToRagdoll(CType(l, Ped), 500, 500, TRagdollType.Normal, True, True, False)
                                    End If
                                End If
                            Else
                                If (isVehicle(l)) Then
                                    ' Uses the same five vertical dents as the flung-ped hit, but
                                    ' with 300 × damage.
                                    Dim angle As Double = -0.5
                                    While (angle <= 0.5)
                                        Dim pos As Vector3 = l.Position + Vector3.Normalize(pPed.Position - l.Position) * 2
                                        pos = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, l, pos.X, pos.Y, pos.Z + angle)

                                        [Function].Call(Hash.SET_VEHICLE_DAMAGE, l, pos.X, pos.Y, pos.Z, 300 * damage, 300 * damage, 1)

                                        angle += 0.25
                                    End While
                                Else
                                    ' Static, unattached entities that are neither peds nor
                                    ' vehicles get a small explosion at their position.
                                    If ([Function].Call(Of Boolean)(Hash.IS_ENTITY_STATIC, l) AndAlso Not (l.IsAttached)) Then
                                        ' The explosion is unblamed only when bDontIncreaseWantedLvl is
                                        ' set and the impact is the player's.
                                        If (Superman.bDontIncreaseWantedLvl AndAlso pPed.Handle = Game.Player.Character.Handle) Then
                                            addExplosion(l.Position, TExplosionType.Bike, 0.5, 0, False, False, Nothing)
                                        Else
                                            addExplosion(l.Position, TExplosionType.Bike, 0.5, 0, False, False, pPed)
                                        End If
                                    End If
                                End If
                            End If

                            ' Each affected entity is thrown away from pPed and slightly upward at
                            ' speed damage × 15, plus a force of damage × 20 at an offset.
                            ' Example: damage 0.6 gives speed 9.
                            l.Velocity = Vector3.Normalize(l.Position + (Vector3.WorldUp * 2) - pPed.Position) * damage * 15
                            l.ApplyForce(Vector3.Normalize(l.Position + (Vector3.WorldUp * 2) - pPed.Position) * damage * 20, Vector3.WorldEast + Vector3.WorldNorth)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Returns False when no current melee attack is set.
        ''' </summary>
        Private Function meleeAttackInProgress() As Boolean
            If (Not currentMeleeAttack Is Nothing AndAlso currentMeleeAttack.performingMeleeAttack) Then Return True

            Return False
        End Function
    End Class

End Class
