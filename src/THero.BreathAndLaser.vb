' Handles a hero ped's two ranged attacks: a breath that either freezes or blows away what it
' touches, and an eye-laser beam. The laser is a staged state machine. startLaserAttack sets
' bFiringLaser, the burst flag and the starting stage. processLaserAttack advances the wind-up
' animation on each call, fires raycasts while stage 4 lasts, and times the beam out.
' startLaserBeam builds the particle chain, sound and camera shake, and stopLaserBeam tears them
' down, guarded by bLaserFx. Each ray result goes to applyLaserHit, and breath hits go to
' applyBreathHit, which hands freezable peds to freezePed.
Imports GTA
Imports GTA.Native

Partial Public Class Superman
    Inherits GTA.Script

    Partial Private Class THero
        ''' <summary>
        ''' Time the beam began firing. It is set in stage 3 and in startLaserBeam, and
        ''' processLaserAttack measures the 5000 ms or 1000 ms firing window from it.
        ''' </summary>
        Private laserFiringStart As Date
        ''' <summary>
        ''' Set by both startLaserAttack and startLaserBeam. endLaserAttack uses it to hold a
        ''' player's beam for at least 1000 ms.
        ''' </summary>
        Private laserAttackStart As Date
        ''' <summary>
        ''' Refreshed on each firing tick of processLaserAttack and when a beam starts. The eye-prop
        ''' block at the top of processLaserAttack compares against it.
        ''' </summary>
        Private laserLastFireTime As Date
        ''' <summary>
        ''' Counts the remaining debris bursts for the current laser burst. startLaserAttack sets it
        ''' to 3, and applyLaserHit decrements it.
        ''' </summary>
        Private burstDebrisLeft As Short

        ''' <summary>
        ''' Applies one breath hit to target. With bBreathFreeze set, peds may be frozen and damaged
        ''' and vehicles lose their windows. Otherwise static objects are detached, peds are
        ''' ragdolled and damaged, vehicles are dented and stripped, and every target gets a push.
        ''' </summary>
        Private Sub applyBreathHit(ByVal target As GTA.Entity)
            ' This native call on target runs first for every hit, in both modes.
            GTA.Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), target)
            If bBreathFreeze Then
                If THelper.isPed(target) Then
                    ' Only peds at 200 health or less are frozen. ensureEffectsProp runs first
                    ' because a new TFrozenPed record is built with Superman.effectsProp.
                    If target.Health <= 200 Then
                        Superman.ensureEffectsProp()
                        freezePed(CType(target, GTA.Ped))
                    End If
                    ' Damage and the bullet effect happen only when markFirstBreathHit returns
                    ' True. The freeze above happens on every qualifying hit.
                    If markFirstBreathHit(target) Then
                        ' The player character with under 300 max health takes a flat 10. Every
                        ' other ped takes 5% of max health with a floor of 50: max health 400
                        ' gives 20, raised to 50, and max health 2000 gives 100.
                        If target.Handle = GTA.Game.Player.Character.Handle AndAlso target.MaxHealth < 300 Then
                            Superman.punchPed(CType(target, GTA.Ped), 10, False, Nothing)
                        Else
                            Superman.punchPed(CType(target, GTA.Ped), CInt(System.Math.Max(50.0, target.MaxHealth * 0.05#)), False, Nothing)
                        End If
                        Superman.shootEntityWithBullet(target, user)
                    End If
                ElseIf THelper.isVehicle(target) Then
                    ' In freeze mode a vehicle only has its four side windows smashed and gets no
                    ' push.
                    With CType(target, GTA.Vehicle)
                        .SmashWindow(VehicleWindow.BackLeftWindow)
                        .SmashWindow(VehicleWindow.BackRightWindow)
                        .SmashWindow(VehicleWindow.FrontLeftWindow)
                        .SmashWindow(VehicleWindow.FrontRightWindow)
                    End With
                End If
            Else
                ' A static object is recorded in breathDetachedProps once and detached so the push below can move
                ' it.
                If THelper.isObject(target) AndAlso GTA.Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_STATIC, target) AndAlso THelper.entityListContains(breathDetachedProps, target.Handle) = False Then
                    breathDetachedProps.Add(target)
                    target.Detach()
                End If
                If THelper.isPed(target) Then
                    ' Peds at 300 health or less are ragdolled on every breath hit, not only the
                    ' first.
                    If target.Health <= 300 Then
                        THelper.setPedToRagdoll(CType(target, Ped), 1000, 1000, 0, True, True, False)
                    End If
                    If markFirstBreathHit(target) Then
                        Superman.shootEntityWithBullet(target, user)
                        ' Peds below 200 health take 5 if they are the player character with under
                        ' 300 max health, else 5% of max health (max 200 gives 10). Healthier peds
                        ' take 0.2% of max health, so max 1000 gives 2 and max 200 rounds to 0.
                        If target.Health < 200 Then
                            If target.Handle = GTA.Game.Player.Character.Handle AndAlso target.MaxHealth < 300 Then
                                Superman.punchPed(CType(target, GTA.Ped), 5, False, Nothing)
                            Else
                                Superman.punchPed(CType(target, GTA.Ped), CInt(target.MaxHealth * 0.05#), False, Nothing)
                            End If
                        Else
                            Superman.punchPed(CType(target, GTA.Ped), CInt(target.MaxHealth * 0.002#), False, Nothing)
                        End If
                    End If
                ElseIf THelper.isVehicle(target) Then
                    If markFirstBreathHit(target) Then
                        Dim offset As GTA.Math.Vector3
                        ' Five dents are placed at world heights -0.5, -0.25, 0, 0.25 and 0.5
                        ' around a point 2 units from the vehicle toward the user.
                        For heightStep As Double = -0.5 To 0.5 Step 0.25
                            offset = target.Position + GTA.Math.Vector3.Normalize(user.Position() - target.Position) * 2.0F
                            ' The height step is added to the world Z before the point is turned
                            ' into vehicle-local coordinates for SET_VEHICLE_DAMAGE.
                            offset = GTA.Native.Function.Call(Of GTA.Math.Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, target, offset.X, offset.Y, offset.Z + heightStep)
                            GTA.Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, target, offset.X, offset.Y, offset.Z, 100.0, 100.0, 1)
                        Next
                    End If

                    ' Doors and windows are broken on every blow hit, even when markFirstBreathHit
                    ' returns False.
                    With CType(target, GTA.Vehicle)
                        .BreakDoor(VehicleDoor.BackLeftDoor)
                        .BreakDoor(VehicleDoor.BackRightDoor)
                        .BreakDoor(VehicleDoor.FrontLeftDoor)
                        .BreakDoor(VehicleDoor.FrontRightDoor)
                        .BreakDoor(VehicleDoor.Hood)
                        .BreakDoor(VehicleDoor.Trunk)
                        .SmashWindow(VehicleWindow.BackLeftWindow)
                        .SmashWindow(VehicleWindow.BackRightWindow)
                        .SmashWindow(VehicleWindow.FrontLeftWindow)
                        .SmashWindow(VehicleWindow.FrontRightWindow)
                    End With
                End If
                ' The push keeps attackDir's horizontal part but forces Z to 0.1. It is added to a
                ' 0.2 upward share and scaled by the target's mass coefficient.
                Dim pushDir As GTA.Math.Vector3 = attackDir : pushDir.Z = 0.1F
                target.ApplyForce(((pushDir * 0.5F + GTA.Math.Vector3.WorldUp * 0.2F) * CSng(THelper.getMassCoef(target))), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)
            End If
        End Sub
        ''' <summary>
        ''' Finds or creates the one TFrozenPed record for victim in Superman.listTickObjects and
        ''' freezes it. Nothing happens if the ped no longer exists.
        ''' </summary>
        Private Sub freezePed(ByVal victim As GTA.Ped)
            If Not THelper.Exists(victim) Then Exit Sub
            Dim found As Superman.TFrozenPed = Nothing
            ' An existing record for this ped is reused so the same ped never gets two entries in
            ' listTickObjects. Entries whose ped no longer exists are skipped.
            For Each item As Superman.TFrozenPed In Superman.listTickObjects
                If THelper.Exists(item.thePed) AndAlso item.thePed.Handle = victim.Handle Then
                    found = item : Exit For
                End If
            Next

            If found Is Nothing Then
                ' A new record takes the current Superman.effectsProp, which applyBreathHit
                ' ensures just before it calls this.
                found = New Superman.TFrozenPed(victim, Superman.effectsProp)
                Superman.listTickObjects.Add(found)
            End If
            ' freeze is also called on a reused record, so a ped that is hit again is frozen
            ' again.
            found.freeze()
        End Sub
        ''' <summary>
        ''' Stops the same rcmbarry wind-up animation the laser uses, so calling this while a laser
        ''' is winding up also ends that animation.
        ''' </summary>
        Private Sub endBreathAttack()
            ' Resets breathStep and releases the sound ID before stopping both animations.
            breathStep = 0 : stopPtfxVehThrowFx()
            THelper.releaseSoundID(breathSoundId, True, False)
            THelper.anim_stopPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 2)
            THelper.anim_stopPedAnim(user, "facials@p_m_one@variations@elkcall", "mood_elkcal_1", 2)
        End Sub
        ''' <summary>
        ''' A burst starts at stage 1 and waits for the wind-up animation, with three debris bursts
        ''' allowed in burstDebrisLeft. A normal beam calls startLaserBeam at once and goes straight to stage 4.
        ''' </summary>
        Private Sub startLaserAttack(Optional ByVal isBurst As Boolean = False)
            ' A call while bFiringLaser is already set is ignored, so a running beam is never
            ' restarted or switched between burst and normal.
            If bFiringLaser = False Then
                bFiringLaser = True
                bLaserBurst = isBurst
                If bLaserBurst Then burstDebrisLeft = 3
                If bLaserBurst = True Then
                    laserAttackStep = 1
                Else
                    startLaserBeam()
                    laserAttackStep = 4
                End If

                ' Set after startLaserBeam, which also stamps it, so for a normal beam both stamps
                ' are effectively the same moment.
                laserAttackStart = Now
                If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(attackDir)
            End If
        End Sub
        Public Sub endLaserAttack()
            If bFiringLaser Then
                ' For the player, a stop request is ignored until the beam is in stage 4 and at
                ' least 1000 ms have passed since startLaserAttack, so a quick tap still fires a full beam.
                If bPlayer AndAlso (Now.Subtract(laserAttackStart).TotalMilliseconds < 1000 OrElse laserAttackStep <> 4) Then Exit Sub
                ' Only the flag is cleared and the effects removed. laserAttackStep keeps its
                ' value until the next startLaserAttack.
                bFiringLaser = False
                stopLaserBeam()
            End If
        End Sub
        Private Sub processLaserAttack()
            ' laserLastFireTime is refreshed on every firing tick, so eyeFxProp keeps following attackDir, and eyeFxProp and eyeAnchorProp
            ' stay hidden, until 1000 ms after the last firing tick.
            If Now.Subtract(laserLastFireTime).TotalMilliseconds < 1000 Then
                eyeFxProp.Rotation = THelper.directionToRotation(attackDir, 0)
                eyeFxProp.IsVisible = False : eyeAnchorProp.IsVisible = False
            End If
            ' laserAttackStep is the beam stage: 1 starts the wind-up animation, 2 waits for it to reach
            ' 0.102 and then pins and slows it, 3 creates the beam and plays the blast sound, 4
            ' keeps firing.
            If laserAttackStep = 1 Then
                ' Stage 1 starts the animation while it is not playing, and moves to stage 2 only
                ' on a later call that finds it playing. The stage therefore lasts at least two
                ' calls and stalls while canTaskPlayAnim is False.
                If THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1) = False Then
                    If THelper.canTaskPlayAnim(user) Then
                        ' Non-player peds have their tasks cleared first so the animation can take
                        ' over.
                        If bPlayer = False Then user.Task.ClearAllImmediately()
                        ' When flying or driving, the animation uses upper-body flags, stops on
                        ' its last frame and keeps player control. On foot it plays with the plain
                        ' repeat flag.
                        If bFlying OrElse IsPedDrivingVehicle() Then
                            THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.stopOnLastFrame Or THelper.animFlags.uppercontrol_repeat Or THelper.animFlags.enablePlCtrl, False)
                        Else
                            THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.repeat, False)
                        End If
                    End If
                Else
                    laserAttackStep = 2
                End If
            ElseIf laserAttackStep = 2 Then
                ' Once the animation passes 0.102 it is pinned there and slowed to 0.1 speed, so
                ' the pose lingers at the start of the stare.
                If THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.102 Then
                    THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.1)
                    THelper.anim_setAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln", 0.102)
                    laserAttackStep = 3
                End If
            ElseIf laserAttackStep = 3 Then
                ' Stage 3 lasts one call. It stamps laserFiringStart, builds the beam and plays
                ' the blast sound.
                laserAttackStep = 4 : laserFiringStart = Now : startLaserBeam()
                THelper.playSoundFromEntity(-1, "Explosion_02", user, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
            ElseIf laserAttackStep = 4 Then
                ' Past 0.132 the animation is slowed again to 0.025, so the pose nearly holds for
                ' the rest of the beam.
                If THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.132 Then
                    THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.025)
                End If
            End If
            ' A burst ends on its own as soon as the wind-up animation stops playing after stage
            ' 1. It resets the stage to 0 and clears bFiringLaser without going through
            ' endLaserAttack.
            If bLaserBurst AndAlso laserAttackStep <> 1 AndAlso THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1) = False Then
                stopLaserBeam() : laserAttackStep = 0 : bFiringLaser = False
                Exit Sub
            End If
            If laserAttackStep <> 4 Then Exit Sub
            ' A burst fires for 1000 ms and a normal beam for 5000 ms.
            Dim duration As Short = 5000 : If bLaserBurst Then duration = 1000

            ' The duration is counted from laserFiringStart, which is set in stage 3 or in startLaserBeam, not from the call
            ' to startLaserAttack.
            If bFiringLaser AndAlso Now.Subtract(laserFiringStart).TotalMilliseconds < duration Then
                ' Only a normal beam shrinks. laserScaleCoef starts at 2.5 from startLaserBeam and falls 0.05 per tick
                ' down to 1, so effect scale goes from 0.25 to 0.1 after 30 ticks. The first two
                ' effects, the pair at laserStart, keep their size.
                If bLaserBurst = False AndAlso laserScaleCoef > 1 Then
                    laserScaleCoef -= 0.05 : If laserScaleCoef < 1 Then laserScaleCoef = 1
                    For Each effect As Integer In ptfxHandles
                        If ptfxHandles.IndexOf(effect) < 2 Then Continue For
                        THelper.ptfx_setScale(effect, 0.1 * laserScaleCoef)
                    Next
                End If
                laserLastFireTime = Now
                ' On foot the user's desired heading is set toward attackDir every firing tick.
                If bFlying = False Then
                    Dim desiredHeading As Double = THelper.directionToHeading(attackDir)
                    GTA.Native.Function.Call(Hash.SET_PED_DESIRED_HEADING, user, desiredHeading)
                    ' When the heading gap exceeds 20 degrees, the current facing vector is moved
                    ' one tenth of the way toward attackDir. This turns the ped gradually instead
                    ' of snapping it.
                    Dim headingGap As Double = System.Math.Abs(THelper.headingDiff(user.Heading, desiredHeading))
                    If headingGap > 20 Then
                        Dim lookDir As GTA.Math.Vector3 = THelper.RotationToDirection(user.Rotation)
                        lookDir += (attackDir - lookDir) * 0.1F
                        If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(lookDir)
                    End If
                    ' The look-at task aims at a point 100 units along attackDir and lasts 500 ms,
                    ' so it must be renewed each tick.
                    user.AlwaysKeepTask = False
                    user.Task.LookAt(user.Position + attackDir * 100.0F, 500)
                End If

                ' The ray starts 0.25 ahead of eyeFxProp so it does not start inside the head, runs 50
                ' units, and skips user.
                Dim rayEnd As GTA.Math.Vector3 = eyeFxProp.Position + attackDir * 50.0F, rayHit As GTA.RaycastResult, rayStart As GTA.Math.Vector3 = eyeFxProp.Position + attackDir * 0.25F
                ' Both rays start 0.25 units in front of eyeFxProp and end 50 units out. Each
                ' result goes to applyLaserHit, so impact effects run twice per tick.
                rayHit = GTA.World.Raycast(rayStart, rayEnd, GTA.IntersectOptions.Everything, user)
                applyLaserHit(rayHit)
                rayHit = GTA.World.Raycast(rayStart, rayEnd, GTA.IntersectOptions.Everything, user)
                applyLaserHit(rayHit)
                ' The head light reaches 30 units for a burst and 10 for a normal beam.
                If bLaserBurst Then
                    GTA.World.DrawLightWithRange(user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0.05F, 0.5F, 0.04F)), System.Drawing.Color.FromArgb(255, 255, 100, 20), 0.65F, 30.0F)
                Else
                    GTA.World.DrawLightWithRange(user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0.05F, 0.5F, 0.04F)), System.Drawing.Color.FromArgb(255, 255, 100, 20), 0.65F, 10.0F)
                End If
            Else
                ' This runs once the window has passed or bFiringLaser was cleared. bFiringLaser
                ' is left unchanged, so a timed-out normal beam stays flagged until
                ' endLaserAttack.
                If bLaserFx Then stopLaserBeam()
            End If
        End Sub
        ''' <summary>
        ''' Turns the user toward attackDir and starts two smoke effects at the eyes. It then chains
        ''' paired laser effects along eyeFxProp's Y axis, starts the looping sound and camera
        ''' shake, and stamps the timing fields.
        ''' </summary>
        Private Sub startLaserBeam()
            If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(attackDir)
            laserScaleCoef = 0.1
            Dim laserScale As Double = 0.1, smokeScale As Double = 5.0, smokeFactor As Double = 1.0, laserStart As Double = 0.4, laserStep As Double = 0.6, laserEnd As Double = 40.0
            ' A burst uses thicker, shorter beam settings: segments from 0.7 to 20 instead of 0.4
            ' to 40, and heavier smoke.
            If bLaserBurst Then laserScale = 0.2 : smokeScale = 7.5 : smokeFactor = 2.5 : laserStart = 0.7 : laserStep = 1.3 : laserEnd = 20.0
            'Smoke cjar
            laserSmokeFx.Add(THelper.ptfx_startOnPedBone(user, GTA.Bone.SKEL_Head, "cs_cig_smoke", "scr_family1", New GTA.Math.Vector3(CSng(0.05 + eyeOffsetZ), CSng(0.12 + eyeOffsetY), CSng(0.04 + eyeOffsetX)), GTA.Math.Vector3.Zero, smokeScale, smokeFactor))
            laserSmokeFx.Add(THelper.ptfx_startOnPedBone(user, GTA.Bone.SKEL_Head, "cs_cig_smoke", "scr_family1", New GTA.Math.Vector3(CSng(0.05 + eyeOffsetZ), CSng(0.12 + eyeOffsetY), CSng(-0.04 + eyeOffsetX)), GTA.Math.Vector3.Zero, smokeScale, smokeFactor))
            'Laser
            Dim distance As Double = laserStart, intensity As Double, drift As Double
            ' For a normal beam, segments sit at 0.4, 1.0, 1.6 and so on while below 40, which
            ' gives 66 positions and 132 effects. Intensity is 1 minus distance/10, so 0.96 at 0.4
            ' and 0 at 10.
            While distance < laserEnd
                intensity = 1.0 * (1.0 - distance / 10.0) : If bLaserBurst Then intensity = 1.0
                drift = 0.0
                ' Above speed 5 each segment is pushed forward by twice the ratio of currentSpeed
                ' to maxNormalFlightSpeed. At maximum normal flight speed that is 2 units.
                If currentSpeed > 5.0 Then drift = currentSpeed / maxNormalFlightSpeed * 2.0
                ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "proj_laser_enemy", "core", New GTA.Math.Vector3(CSng(0.04 + eyeOffsetX), CSng(distance + eyeOffsetY + drift), CSng(-0.05 + eyeOffsetZ)), GTA.Math.Vector3.Zero, laserScale, intensity)) : ptfxHandles.Add(THelper.ptfx_startOnEntity(eyeFxProp, "proj_laser_enemy", "core", New GTA.Math.Vector3(CSng(-0.04 - eyeOffsetX), CSng(distance + eyeOffsetY + drift), CSng(-0.05 + eyeOffsetZ)), GTA.Math.Vector3.Zero, laserScale, intensity))
                ' For a burst, after the first segment the scale grows by 0.35 while below 1.5,
                ' and the step grows by 0.05 on each pass. Tracing it: distances run 0.7, 2.05,
                ' 3.45, 4.9, 6.4, with scales 0.2, 0.55, 0.9, 1.25, 1.6.
                If bLaserBurst = True Then
                    If distance > laserStep Then
                        If laserScale < 1.5 Then laserScale += 0.35
                    End If
                    laserStep += 0.05
                End If

                distance += laserStep
            End While

            ' The 2.5 set here replaces the 0.1 above and is the value processLaserAttack shrinks
            ' toward 1.
            laserScaleCoef = 2.5 : laserSound = THelper.play3DSound(Superman.soundsPath & "laser_1.mp3", user, False, 0.5, 150.0)

            If bPlayer Then
                ' A burst shakes at 0.1 and a normal beam at 0.015. Only the player's camera is
                ' shaken, through camAux when flying and it exists.
                Dim shakeAmount As Double = 0.1
                If bLaserBurst = False Then shakeAmount = 0.015

                If Superman.bDontShakeCamera = False Then
                    If bFlying AndAlso THelper.camAux IsNot Nothing Then
                        THelper.camAux.Shake(CameraShake.SmallExplosion, CSng(shakeAmount))
                    Else
                        THelper.shakePlayerCam(CameraShake.SmallExplosion, shakeAmount)
                    End If
                End If
            End If
            ' bLaserFx marks the beam effects as live. stopLaserBeam only tears down while it is set, so a second
            ' call does nothing.
            bLaserFx = True : laserFiringStart = Now : laserAttackStart = Now : laserLastFireTime = Now
            ' A normal beam fired on foot while almost standing still (velocity under 1.2) also
            ' plays a stealth idle that keeps player control.
            If bLaserBurst = False AndAlso bFlying = False AndAlso IsPedDrivingVehicle() = False Then
                If user.Velocity.Length < 1.2 Then THelper.anim_playPedAnim(user, "move_stealth@generic@core", "idle", 8, THelper.animFlags.enablePlCtrl, False)
            End If
            ' mpFistTargets and vehHits are emptied at the start of each beam.
            mpFistTargets.Clear() : vehHits.Clear()
        End Sub
        Private Sub stopLaserBeam()
            ' laserFlareFx, laserSmokeFx and ptfxHandles are emptied here. The flare cap in applyLaserHit depends on laserFlareFx being cleared.
            If bLaserFx Then
                bLaserFx = False
                For Each effect As Integer In laserFlareFx
                    THelper.ptfx_stop(effect)
                Next
                laserFlareFx.Clear()
                For Each effect As Integer In laserSmokeFx
                    THelper.ptfx_stop(effect)
                Next
                laserSmokeFx.Clear() : stopPtfxVehThrowFx()
                ' The sound is stopped only when one was created.
                If laserSound IsNot Nothing Then laserSound.stopPlay()
                THelper.anim_stopPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 2)
                ' Both the wind-up animation and the stealth idle that startLaserBeam may play are
                ' stopped here.
                THelper.anim_stopPedAnim(user, "move_stealth@generic@core", "idle", 2)
            End If
        End Sub
        ''' <summary>
        ''' Handles one ray result. It lights the impact, then by entity type damages a ped, pushes
        ''' and damages a vehicle through hitVehicle, or pushes any other entity. When effectsProp
        ''' is available it also adds sparks, flares, the landing effect and burst debris. A ray
        ''' that hit nothing does nothing.
        ''' </summary>
        Private Sub applyLaserHit(ByVal hit As GTA.RaycastResult)
            If hit.DitHitAnything Then
                ' beamDir runs from a point 0.5 ahead of the head to the hit. Lights and effects
                ' are pulled back along it so they sit just off the surface.
                Dim eyePos As GTA.Math.Vector3 = user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0, 0.5F, 0)), beamDir As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(hit.HitCoords - eyePos)
                Dim hitIsPed As Boolean = False, hitIsVehicle As Boolean = False
                If bLaserBurst Then
                    GTA.World.DrawLightWithRange(hit.HitCoords - beamDir * 0.5F + GTA.Math.Vector3.WorldDown * 0.1F, System.Drawing.Color.FromArgb(255, 255, 50, 0), 1.0F, 100.0F)
                Else
                    GTA.World.DrawLightWithRange(hit.HitCoords - beamDir * 0.35F + GTA.Math.Vector3.WorldDown * 0.1F, System.Drawing.Color.FromArgb(255, 255, 20, 0), 0.25F, 10.0F)
                End If

                If hit.DitHitEntity Then
                    Dim struck As GTA.Entity = hit.HitEntity
                    hitIsPed = THelper.isPed(struck) : hitIsVehicle = THelper.isVehicle(struck)
                    Dim pushForce As Double = 1.0, pedPush As Double = 1.0#, liftForce As Double = 0.0#
                    ' Burst multipliers: objects and vehicles are pushed three times harder, with
                    ' a 0.2 upward lift, and peds seven times harder.
                    If bLaserBurst Then pushForce = 3.0 : pedPush = 7.0 : liftForce = 0.2
                    If hitIsPed Then
                        Dim victim As Ped = struck
                        ' Victims under 201 health get this native call before the damage below.
                        If victim.Health < 201 Then GTA.Native.Function.Call(CType(&HA9A41C1E940FB0E8UL, Hash), victim, False)
                        THelper.playPainSound(CType(struck, Ped), THelper.TPainType.pain_long)
                        Dim lightDamage As Double = 1.0, heavyDamage As Double = 1.0#
                        If bLaserBurst Then lightDamage = 5.0 : heavyDamage = 20.0
                        ' Weak victims take 1 if they are the player character with under 300 max
                        ' health. Otherwise they take 0.2% of max health times heavyDamage: max
                        ' 1000 gives 2, or 20 in a burst.
                        If victim.Health < 201 Then
                            ' The victim's bullet, explosion, collision and melee proof flags are
                            ' passed back unchanged, and the other slots get False.
                            THelper.setEntityProofs(victim, victim.IsBulletProof, False, victim.IsExplosionProof, victim.IsCollisionProof, victim.IsMeleeProof, False, False, False)
                            If bLaserBurst Then THelper.setPedToRagdoll(victim, 1000, 1000, 0, True, True, False)
                            Superman.shootEntityWithBullet(victim, user)
                            If victim.Handle = GTA.Game.Player.Character.Handle AndAlso victim.MaxHealth < 300 Then
                                Superman.punchPed(victim, 1, False, Nothing)
                            Else
                                Superman.punchPed(victim, CInt(victim.MaxHealth * 0.002 * heavyDamage), False, Nothing)
                            End If
                        Else
                            If bLaserBurst Then THelper.setPedToRagdoll(victim, 1000, 1000, 0, True, True, False)
                            ' Healthier victims take 0.05% of max health times lightDamage. With
                            ' max 1000 that is CInt(0.5)=0 for a normal beam and CInt(2.5)=2 for a
                            ' burst, because CInt rounds halves to even.
                            Superman.shootEntityWithBullet(victim, user) : Superman.punchPed(victim, CInt(victim.MaxHealth * 0.0005 * lightDamage), False, Nothing)
                        End If
                        If victim.GetBoneCoord(GTA.Bone.SKEL_Head).DistanceTo(hit.HitCoords) < 0.1 Then
                            THelper.applyPedBloogDamage(victim, "Burnt_Ped_Head_Torso", 1, 1)
                        ElseIf victim.GetBoneCoord(GTA.Bone.SKEL_R_Forearm).DistanceTo(hit.HitCoords) < 0.1 Then
                            THelper.applyPedBloogDamage(victim, "Burnt_Ped_Head_Torso", 1, 1)
                        ElseIf victim.GetBoneCoord(GTA.Bone.SKEL_L_Forearm).DistanceTo(hit.HitCoords) < 0.1 Then
                            THelper.applyPedBloogDamage(victim, "Burnt_Ped_Head_Torso", 1, 1)
                        Else
                            THelper.applyPedBloogDamage(victim, "Burnt_Ped_Head_Torso", 1, 1)
                        End If
                        ' The ped is pushed along attackDir with strength 0.25, or 1.75 in a
                        ' burst.
                        struck.ApplyForce(attackDir * 0.25F * CSng(pedPush))
                    ElseIf hitIsVehicle Then
                        ' A vehicle is pushed with strength 0.1, or 0.3 plus 0.2 lift in a burst,
                        ' then passed to hitVehicle with the user's position and the hit point.
                        struck.ApplyForce(attackDir * 0.1F * CSng(pushForce) + GTA.Math.Vector3.WorldUp * CSng(liftForce), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)

                        hitVehicle(CType(struck, GTA.Vehicle), user.Position, hit.HitCoords)
                    Else
                        struck.ApplyForce(attackDir * 0.2F * CSng(pushForce) + GTA.Math.Vector3.WorldUp * CSng(liftForce), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)
                        If bLaserBurst Then
                            ' In a burst, an entity that is attached or standing completely still
                            ' also gets a small explosion at the hit, credited to playerAttacker.
                            If struck.IsAttached() OrElse struck.Velocity.Length() = 0 Then
                                THelper.addExplosion(hit.HitCoords, THelper.TExplosionType.Bike, 0.1, 0, False, False, playerAttacker())
                            End If
                        End If

                    End If
                End If
                ' The sparks, flares, landing effect and debris below run only when
                ' ensureEffectsProp returns True, since they are all placed on
                ' Superman.effectsProp.
                If Superman.ensureEffectsProp() Then
                    If hitIsPed = False Then
                        ' Impact sparks are limited to one every 20 ms, because applyLaserHit runs twice per
                        ' tick.
                        If (Now.Subtract(laserSparksTime)).TotalMilliseconds > 20 Then
                            laserSparksTime = Now
                            If bLaserBurst = True Then
                                ' Sparks are pulled 0.1 back from the hit and rotated -90 on X. A
                                ' burst uses scale 1.0 against 0.25.
                                THelper.ptfx_triggerOnEntity(Superman.effectsProp, "ent_ray_fbi5a_ramp_metal_imp", "des_fib_floor", Superman.effectsProp.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), New GTA.Math.Vector3(-90, 0, 0), 1.0)
                            Else
                                THelper.ptfx_triggerOnEntity(Superman.effectsProp, "ent_ray_fbi5a_ramp_metal_imp", "des_fib_floor", Superman.effectsProp.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), New GTA.Math.Vector3(-90, 0, 0), 0.25)
                            End If
                        End If
                    End If
                    ' At most two flares are kept in laserFlareFx, and they are moved to the latest hit
                    ' point each call instead of being recreated. A -1 handle is left alone.
                    If laserFlareFx.Count < 2 Then laserFlareFx.Add(THelper.ptfx_startOnEntity(Superman.effectsProp, "scr_bio_flare", "scr_portoflsheist", Superman.effectsProp.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), GTA.Math.Vector3.Zero, 2, 1))
                    ' Flares sit 0.15 back from the hit, slightly further than where they were
                    ' created.
                    For Each flare As Integer In laserFlareFx
                        If flare = -1 Then Continue For
                        THelper.ptfx_setOffset(flare, Superman.effectsProp.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.15F), GTA.Math.Vector3.Zero)
                    Next
                    ' doFlightLandEffect receives every hit made while the effects prop exists,
                    ' including ped hits.
                    doFlightLandEffect(hit)
                    ' burstDebrisLeft is set to 3 in startLaserAttack, so a player burst triggers the debris effect at most
                    ' three times.
                    If bPlayer AndAlso bLaserBurst AndAlso burstDebrisLeft > 0 Then
                        burstDebrisLeft -= 1S
                        ' The debris scale is random between 0.15 and 0.25.
                        THelper.ptfx_triggerOnEntity(Superman.effectsProp, "ent_ray_shipwreck_exp", "des_shipwreck", Superman.effectsProp.GetOffsetFromWorldCoords(hit.HitCoords), GTA.Math.Vector3.Zero, 0.15 + Superman.rndGen.NextDouble * 0.1)
                    End If
                End If
            End If
        End Sub
    End Class
End Class
