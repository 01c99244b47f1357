Imports GTA
Imports GTA.Native

Partial Public Class Superman
    Inherits GTA.Script

    Partial Private Class THero
        Private ij As Date
        Private ik As Date
        Private il As Date
        Private ir As Short

        Private Sub ky(ByVal target As GTA.Entity)
            GTA.Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), target)
            If ic Then
                If THelper.isPed(target) Then
                    If target.Health <= 200 Then
                        Superman.gh()
                        kz(CType(target, GTA.Ped))
                    End If
                    ' Heavy punch damage: the player with MaxHealth under 300 loses a flat 10.
                    ' Others lose 5% of MaxHealth, but never less than 50. For example, MaxHealth
                    ' 2000 gives 100.
                    If km(target) Then
                        If target.Handle = GTA.Game.Player.Character.Handle AndAlso target.MaxHealth < 300 Then
                            Superman.punchPed(CType(target, GTA.Ped), 10, False, Nothing)
                        Else
                            Superman.punchPed(CType(target, GTA.Ped), CInt(System.Math.Max(50.0, target.MaxHealth * 0.05#)), False, Nothing)
                        End If
                        Superman.shootEntityWithBullet(target, user)
                    End If
                ElseIf THelper.isVehicle(target) Then
                    With CType(target, GTA.Vehicle)
                        .SmashWindow(VehicleWindow.BackLeftWindow)
                        .SmashWindow(VehicleWindow.BackRightWindow)
                        .SmashWindow(VehicleWindow.FrontLeftWindow)
                        .SmashWindow(VehicleWindow.FrontRightWindow)
                    End With
                End If
            Else
                ' A static object is recorded in ie once and detached so the push below can move
                ' it.
                If THelper.isObject(target) AndAlso GTA.Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_STATIC, target) AndAlso THelper.entityListContains(ie, target.Handle) = False Then
                    ie.Add(target)
                    target.Detach()
                End If
                If THelper.isPed(target) Then
                    If target.Health <= 300 Then
                        THelper.setPedToRagdoll(CType(target, Ped), 1000, 1000, 0, True, True, False)
                    End If
                    If km(target) Then
                        Superman.shootEntityWithBullet(target, user)
                        ' Light punch: under 200 health costs 5% of MaxHealth, or a flat 5 for a
                        ' low-health player. Above that it costs 0.2%, so MaxHealth 200 gives
                        ' CInt(0.4) = 0.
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
                    If km(target) Then
                        Dim offset As GTA.Math.Vector3
                        ' Five dents at heights -0.5, -0.25, 0, 0.25 and 0.5, placed 2 units from
                        ' the vehicle centre on the side facing user and turned into vehicle-local
                        ' offsets.
                        For heightStep As Double = -0.5 To 0.5 Step 0.25
                            offset = target.Position + GTA.Math.Vector3.Normalize(user.Position() - target.Position) * 2.0F
                            offset = GTA.Native.Function.Call(Of GTA.Math.Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, target, offset.X, offset.Y, offset.Z + heightStep)
                            GTA.Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, target, offset.X, offset.Y, offset.Z, 100.0, 100.0, 1)
                        Next
                    End If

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
                ' Z is forced to 0.1 so the push stays mostly flat whatever the aim, and the force
                ' is scaled by the target's mass coefficient.
                Dim pushDir As GTA.Math.Vector3 = attackDir : pushDir.Z = 0.1F
                target.ApplyForce(((pushDir * 0.5F + GTA.Math.Vector3.WorldUp * 0.2F) * CSng(THelper.getMassCoef(target))), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)
            End If
        End Sub
        Private Sub kz(ByVal victim As GTA.Ped)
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
                found = New Superman.TFrozenPed(victim, Superman.es)
                Superman.listTickObjects.Add(found)
            End If
            found.freeze()
        End Sub
        Private Sub la()
            ' Resets CEAA1 and releases the sound ID before stopping both animations.
            CEAA1 = 0 : stopPtfxVehThrowFx()
            THelper.releaseSoundID(ib, True, False)
            THelper.anim_stopPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 2)
            THelper.anim_stopPedAnim(user, "facials@p_m_one@variations@elkcall", "mood_elkcal_1", 2)
        End Sub
        ''' <summary>
        ''' A burst starts at stage 1 and waits for the wind-up animation, with three debris bursts
        ''' allowed in ir. A normal beam calls ld at once and goes straight to stage 4.
        ''' </summary>
        Private Sub lb(Optional ByVal isBurst As Boolean = False)
            If ig = False Then
                ig = True
                BFAAA = isBurst
                If BFAAA Then ir = 3
                If BFAAA = True Then
                    CFAA1 = 1
                Else
                    ld()
                    CFAA1 = 4
                End If

                ik = Now
                If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(attackDir)
            End If
        End Sub
        Public Sub endLaserAttack()
            If ig Then
                ' For the player, a stop request is ignored until the beam is in stage 4 and at
                ' least 1000 ms have passed since lb, so a quick tap still fires a full beam.
                If bPlayer AndAlso (Now.Subtract(ik).TotalMilliseconds < 1000 OrElse CFAA1 <> 4) Then Exit Sub
                ig = False
                le()
            End If
        End Sub
        Private Sub lc()
            Dim current As Date = Now, sinceLight As System.TimeSpan = current.Subtract(il)
            ' il is refreshed on every firing tick, so gp keeps following attackDir, and gp and gq
            ' stay hidden, until 1000 ms after the last firing tick.
            If sinceLight.TotalMilliseconds < 1000 Then
                gp.Rotation = THelper.directionToRotation(attackDir, 0)
                gp.IsVisible = False : gq.IsVisible = False
            End If
            ' CFAA1 is the beam stage: 1 starts the wind-up animation, 2 waits for it to reach
            ' 0.102 and then pins and slows it, 3 creates the beam and plays the blast sound, 4
            ' keeps firing.
            If CFAA1 = 1 Then
                If THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1) = False Then
                    If THelper.canTaskPlayAnim(user) Then
                        If bPlayer = False Then user.Task.ClearAllImmediately()
                        If bFlying OrElse IsPedDrivingVehicle() Then
                            THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.stopOnLastFrame Or THelper.animFlags.uppercontrol_repeat Or THelper.animFlags.enablePlCtrl, False)
                        Else
                            THelper.anim_playPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 8, THelper.animFlags.repeat, False)
                        End If
                    End If
                Else
                    CFAA1 = 2
                End If
            ElseIf CFAA1 = 2 Then
                If THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.102 Then
                    THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.1)
                    THelper.anim_setAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln", 0.102)
                    CFAA1 = 3
                End If
            ElseIf CFAA1 = 3 Then
                CFAA1 = 4 : ij = Now : ld()
                THelper.playSoundFromEntity(-1, "Explosion_02", user, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
            ElseIf CFAA1 = 4 Then
                If THelper.anim_getAnimTime(user, "rcmbarry", "bar_1_attack_intro_aln") > 0.132 Then
                    THelper.anim_setAnimSpeed(user, "rcmbarry", "bar_1_attack_intro_aln", 0.025)
                End If
            End If
            ' A burst ends once the wind-up animation stops playing after stage 1, even before its
            ' 1000 ms run out.
            If BFAAA AndAlso CFAA1 <> 1 AndAlso THelper.anim_isPlayingPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 1) = False Then
                le() : CFAA1 = 0 : ig = False
                Exit Sub
            End If
            If CFAA1 <> 4 Then Exit Sub
            Dim duration As Short = 5000 : If BFAAA Then duration = 1000

            ' The duration is counted from ij, which is set in stage 3 or in ld, not from the call
            ' to lb.
            If ig AndAlso Now.Subtract(ij).TotalMilliseconds < duration Then
                ' Only a normal beam shrinks. ih starts at 2.5 from ld and falls 0.05 per tick
                ' down to 1, so effect scale goes from 0.25 to 0.1 after 30 ticks. The first two
                ' effects, the pair at laserStart, keep their size.
                If BFAAA = False AndAlso ih > 1 Then
                    ih -= 0.05 : If ih < 1 Then ih = 1
                    For Each effect As Integer In hp
                        If hp.IndexOf(effect) < 2 Then Continue For
                        THelper.ptfx_setScale(effect, 0.1 * ih)
                    Next
                End If
                il = Now
                If bFlying = False Then
                    Dim desiredHeading As Double = THelper.directionToHeading(attackDir)
                    GTA.Native.Function.Call(Hash.SET_PED_DESIRED_HEADING, user, desiredHeading)
                    Dim headingGap As Double = System.Math.Abs(THelper.headingDiff(user.Heading, desiredHeading))
                    ' On the ground, the ped turns 10% of the way toward attackDir on each tick
                    ' while more than 20 degrees off, instead of snapping round.
                    If headingGap > 20 Then
                        Dim lookDir As GTA.Math.Vector3 = THelper.RotationToDirection(user.Rotation)
                        lookDir += (attackDir - lookDir) * 0.1F
                        If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(lookDir)
                    End If
                    user.AlwaysKeepTask = False
                    user.Task.LookAt(user.Position + attackDir * 100.0F, 500)
                End If

                ' The ray starts 0.25 ahead of gp so it does not start inside the head, runs 50
                ' units, and skips user.
                Dim rayEnd As GTA.Math.Vector3 = gp.Position + attackDir * 50.0F, rayHit As GTA.RaycastResult, rayStart As GTA.Math.Vector3 = gp.Position + attackDir * 0.25F
                rayHit = GTA.World.Raycast(rayStart, rayEnd, GTA.IntersectOptions.Everything, user)
                lf(rayHit)
                rayHit = GTA.World.Raycast(rayStart, rayEnd, GTA.IntersectOptions.Everything, user)
                lf(rayHit)
                If BFAAA Then
                    ' A burst lights the head over 30 units instead of 10.
                    GTA.World.DrawLightWithRange(user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0.05F, 0.5F, 0.04F)), System.Drawing.Color.FromArgb(255, 255, 100, 20), 0.65F, 30.0F)
                Else
                    GTA.World.DrawLightWithRange(user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0.05F, 0.5F, 0.04F)), System.Drawing.Color.FromArgb(255, 255, 100, 20), 0.65F, 10.0F)
                End If
            Else
                If ii Then le()
            End If
        End Sub
        Private Sub ld()
            If IsPedDrivingVehicle() = False Then user.Heading = THelper.directionToHeading(attackDir)
            ih = 0.1
            Dim laserScale As Double = 0.1, smokeScale As Double = 5.0, smokeFactor As Double = 1.0, laserStart As Double = 0.4, laserStep As Double = 0.6, laserEnd As Double = 40.0
            If BFAAA Then laserScale = 0.2 : smokeScale = 7.5 : smokeFactor = 2.5 : laserStart = 0.7 : laserStep = 1.3 : laserEnd = 20.0
            'Smoke cjar
            im.Add(THelper.ptfx_startOnPedBone(user, GTA.Bone.SKEL_Head, "cs_cig_smoke", "scr_family1", New GTA.Math.Vector3(CSng(0.05 + gs), CSng(0.12 + gr), CSng(0.04 + gt)), GTA.Math.Vector3.Zero, smokeScale, smokeFactor))
            im.Add(THelper.ptfx_startOnPedBone(user, GTA.Bone.SKEL_Head, "cs_cig_smoke", "scr_family1", New GTA.Math.Vector3(CSng(0.05 + gs), CSng(0.12 + gr), CSng(-0.04 + gt)), GTA.Math.Vector3.Zero, smokeScale, smokeFactor))
            'Laser
            Dim distance As Double = laserStart, intensity As Double, drift As Double
            ' Normal beam: distances 0.4, 1.0, 1.6 and on below 40 give 66 positions, 132 effects.
            ' Burst: from 0.7 the step grows by 0.05 each pass and the scale by 0.35 until it
            ' reaches at least 1.5.
            While distance < laserEnd
                ' Normal beam brightness fades with distance, for example 0.96 at 0.4 and 0.5 at
                ' 5.0.
                intensity = 1.0 * (1.0 - distance / 10.0) : If BFAAA Then intensity = 1.0
                drift = 0.0
                If CA0A1 > 5.0 Then drift = CA0A1 / jy * 2.0
                ' Each position gets a mirrored pair of effects, X = +0.04 and -0.04, one per eye.
                hp.Add(THelper.ptfx_startOnEntity(gp, "proj_laser_enemy", "core", New GTA.Math.Vector3(CSng(0.04 + gt), CSng(distance + gr + drift), CSng(-0.05 + gs)), GTA.Math.Vector3.Zero, laserScale, intensity)) : hp.Add(THelper.ptfx_startOnEntity(gp, "proj_laser_enemy", "core", New GTA.Math.Vector3(CSng(-0.04 - gt), CSng(distance + gr + drift), CSng(-0.05 + gs)), GTA.Math.Vector3.Zero, laserScale, intensity))
                If BFAAA = True Then
                    If distance > laserStep Then
                        If laserScale < 1.5 Then laserScale += 0.35
                    End If
                    laserStep += 0.05
                End If

                distance += laserStep
            End While

            ih = 2.5 : iq = THelper.play3DSound(Superman.soundsPath & "laser_1.mp3", user, False, 0.5, 150.0)

            If bPlayer Then
                Dim shakeAmount As Double = 0.1
                If BFAAA = False Then shakeAmount = 0.015

                If Superman.bDontShakeCamera = False Then
                    If bFlying AndAlso THelper.camAux IsNot Nothing Then
                        THelper.camAux.Shake(CameraShake.SmallExplosion, CSng(shakeAmount))
                    Else
                        THelper.shakePlayerCam(CameraShake.SmallExplosion, shakeAmount)
                    End If
                End If
            End If
            ' ii marks the beam effects as live. le only tears down while it is set, so a second
            ' call does nothing.
            ii = True : ij = Now : ik = Now : il = Now
            If BFAAA = False AndAlso bFlying = False AndAlso IsPedDrivingVehicle() = False Then
                If user.Velocity.Length < 1.2 Then THelper.anim_playPedAnim(user, "move_stealth@generic@core", "idle", 8, THelper.animFlags.enablePlCtrl, False)
            End If
            mpFistTargets.Clear() : vehHits.Clear()
        End Sub
        Private Sub le()
            ' Only io and im are emptied here. The flare cap in lf depends on io being cleared.
            If ii Then
                ii = False
                For Each effect As Integer In io
                    THelper.ptfx_stop(effect)
                Next
                io.Clear()
                For Each effect As Integer In im
                    THelper.ptfx_stop(effect)
                Next
                im.Clear() : stopPtfxVehThrowFx()
                If iq IsNot Nothing Then iq.stopPlay()
                THelper.anim_stopPedAnim(user, "rcmbarry", "bar_1_attack_intro_aln", 2)
                THelper.anim_stopPedAnim(user, "move_stealth@generic@core", "idle", 2)
            End If
        End Sub
        Private Sub lf(ByVal hit As GTA.RaycastResult)
            If hit.DitHitAnything Then
                Dim eyePos As GTA.Math.Vector3 = user.GetBoneCoord(GTA.Bone.SKEL_Head, New GTA.Math.Vector3(0, 0.5F, 0)), beamDir As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(hit.HitCoords - eyePos)
                Dim hitIsPed As Boolean = False, hitIsVehicle As Boolean = False
                If BFAAA Then
                    GTA.World.DrawLightWithRange(hit.HitCoords - beamDir * 0.5F + GTA.Math.Vector3.WorldDown * 0.1F, System.Drawing.Color.FromArgb(255, 255, 50, 0), 1.0F, 100.0F)
                Else
                    GTA.World.DrawLightWithRange(hit.HitCoords - beamDir * 0.35F + GTA.Math.Vector3.WorldDown * 0.1F, System.Drawing.Color.FromArgb(255, 255, 20, 0), 0.25F, 10.0F)
                End If

                If hit.DitHitEntity Then
                    Dim struck As GTA.Entity = hit.HitEntity
                    hitIsPed = THelper.isPed(struck) : hitIsVehicle = THelper.isVehicle(struck)
                    Dim pushForce As Double = 1.0, pedPush As Double = 1.0#, liftForce As Double = 0.0#
                    If BFAAA Then pushForce = 3.0 : pedPush = 7.0 : liftForce = 0.2
                    If hitIsPed Then
                        Dim victim As Ped = struck
                        If victim.Health < 201 Then GTA.Native.Function.Call(CType(&HA9A41C1E940FB0E8UL, Hash), victim, False)
                        THelper.playPainSound(CType(struck, Ped), THelper.TPainType.pain_long)
                        Dim lightDamage As Double = 1.0, heavyDamage As Double = 1.0#
                        If BFAAA Then lightDamage = 5.0 : heavyDamage = 20.0
                        ' Low-health ped: 0.2% of MaxHealth times heavyDamage. A burst multiplies
                        ' by 20, so MaxHealth 200 loses 8 per hit, while a normal beam at 1x
                        ' rounds to 0. The player with MaxHealth under 300 loses a flat 1.
                        If victim.Health < 201 Then
                            THelper.setEntityProofs(victim, victim.IsBulletProof, False, victim.IsExplosionProof, victim.IsCollisionProof, victim.IsMeleeProof, False, False, False)
                            If BFAAA Then THelper.setPedToRagdoll(victim, 1000, 1000, 0, True, True, False)
                            Superman.shootEntityWithBullet(victim, user)
                            If victim.Handle = GTA.Game.Player.Character.Handle AndAlso victim.MaxHealth < 300 Then
                                Superman.punchPed(victim, 1, False, Nothing)
                            Else
                                Superman.punchPed(victim, CInt(victim.MaxHealth * 0.002 * heavyDamage), False, Nothing)
                            End If
                        Else
                            If BFAAA Then THelper.setPedToRagdoll(victim, 1000, 1000, 0, True, True, False)
                            ' A healthier ped loses 0.05% of MaxHealth times lightDamage. With a
                            ' burst, that is 0.25%, so MaxHealth 400 loses 1.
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
                        struck.ApplyForce(attackDir * 0.25F * CSng(pedPush))
                    ElseIf hitIsVehicle Then
                        struck.ApplyForce(attackDir * 0.1F * CSng(pushForce) + GTA.Math.Vector3.WorldUp * CSng(liftForce), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)

                        hitVehicle(CType(struck, GTA.Vehicle), user.Position, hit.HitCoords)
                    Else
                        struck.ApplyForce(attackDir * 0.2F * CSng(pushForce) + GTA.Math.Vector3.WorldUp * CSng(liftForce), GTA.Math.Vector3.WorldNorth + GTA.Math.Vector3.WorldEast)
                        If BFAAA Then
                            ' A burst makes a small explosion only on objects that are attached or
                            ' not moving, because loose objects are pushed instead.
                            If struck.IsAttached() OrElse struck.Velocity.Length() = 0 Then
                                THelper.addExplosion(hit.HitCoords, THelper.TExplosionType.Bike, 0.1, 0, False, False, BAAAA())
                            End If
                        End If

                    End If
                End If
                If Superman.gh() Then
                    If hitIsPed = False Then
                        ' Impact sparks are limited to one every 20 ms, because lf runs twice per
                        ' tick.
                        If (Now.Subtract(ip)).TotalMilliseconds > 20 Then
                            ip = Now
                            If BFAAA = True Then
                                THelper.ptfx_triggerOnEntity(Superman.es, "ent_ray_fbi5a_ramp_metal_imp", "des_fib_floor", Superman.es.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), New GTA.Math.Vector3(-90, 0, 0), 1.0)
                            Else
                                THelper.ptfx_triggerOnEntity(Superman.es, "ent_ray_fbi5a_ramp_metal_imp", "des_fib_floor", Superman.es.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), New GTA.Math.Vector3(-90, 0, 0), 0.25)
                            End If
                        End If
                    End If
                    ' At most two flares are kept in io, and they are moved to the latest hit
                    ' point each call instead of being recreated. A -1 handle is left alone.
                    If io.Count < 2 Then io.Add(THelper.ptfx_startOnEntity(Superman.es, "scr_bio_flare", "scr_portoflsheist", Superman.es.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.1F), GTA.Math.Vector3.Zero, 2, 1))
                    For Each flare As Integer In io
                        If flare = -1 Then Continue For
                        THelper.ptfx_setOffset(flare, Superman.es.GetOffsetFromWorldCoords(hit.HitCoords - beamDir * 0.15F), GTA.Math.Vector3.Zero)
                    Next
                    doFlightLandEffect(hit)
                    ' ir is set to 3 in lb, so a player burst triggers the debris effect at most
                    ' three times.
                    If bPlayer AndAlso BFAAA AndAlso ir > 0 Then
                        ir -= 1S
                        THelper.ptfx_triggerOnEntity(Superman.es, "ent_ray_shipwreck_exp", "des_shipwreck", Superman.es.GetOffsetFromWorldCoords(hit.HitCoords), GTA.Math.Vector3.Zero, 0.15 + Superman.rndGen.NextDouble * 0.1)
                    End If
                End If
            End If
        End Sub
    End Class
End Class
