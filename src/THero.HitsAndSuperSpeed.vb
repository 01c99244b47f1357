' Handles the hero's contact hits and the staged ground sprint. doClosestMeleeAttack sweeps short
' capsules around the user through doFistMeleeAttack, which skips protected entities, punches
' peds, pushes whatever it hits and damages vehicles or static objects. doFlightLandEffect and
' hitVehicle keep small shared lists (mpFistTargets, vehHits, vehHitData), so repeated impacts at
' one spot are limited or added to a single record. incSprintSpeed raises sprintStep from -1 up to
' 3 and sets a floor on animSpeed; each call to doBoostSpeed reads that state to steer, hold
' height over the ground, set velocity and start trails. endsuperSpeed puts sprintStep, animSpeed
' and the flags back to their resting values.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero
        ''' <summary>
        ''' Checked only in doClosestMeleeAttack: while a melee attack is running, a value below 0.1
        ''' stops the closest-hit sweep.
        ''' </summary>
        Private timerPainAnim As Double
        ''' <summary>
        ''' Set to 1.5 when the sprint reaches step 3.
        ''' </summary>
        Private sprintBoostFactor As Double

        ''' <summary>
        ''' Spawns a fire effect at most once per 20 ms. A hit is dropped if it lies within minDist
        ''' of an earlier effect, or if its entity already has three entries in vehHits. The effect
        ''' scale is 0.1 * fIntensity plus up to 0.2 at random, so a normal hit gets 0.1 to 0.3.
        ''' </summary>
        Private Sub doFlightLandEffect(ByVal hit As RaycastResult)
            Dim bImpactWithinOtherEffect As Boolean = False

            ' impact effect frequency
            If Date.Now.Subtract(timerAttackSwitch).TotalMilliseconds > 20 Then
                ' The timer is reset before the overlap checks, so a rejected impact still uses up
                ' the 20 ms slot.
                timerAttackSwitch = Date.Now

                ' effect intensity
                Dim fIntensity As Double = 1
                Dim minDist As Double = 0.05
                ' bLaserBurst makes effects 15 times larger (0.1 becomes 1.5, plus up to 0.2
                ' at random) and spaces them at least 0.2 apart.
                If bLaserBurst Then
                    fIntensity = 15
                    minDist = 0.2
                End If

                ' check if impact is within some other impact
                For Each pos In mpFistTargets
                    If pos.DistanceTo(hit.HitCoords) < minDist Then
                        bImpactWithinOtherEffect = True
                        Exit For
                    End If
                Next

                ' limit the max amount of effects to be layered in the same place
                If hit.DitHitEntity Then
                    Dim iCounter As Short = 0
                    For Each ent In vehHits
                        If ent = hit.HitEntity.Handle Then
                            iCounter += 1S
                        End If
                    Next
                    ' Each spawned effect on an entity adds its handle to vehHits, so once three
                    ' entries exist, further impacts on that entity are refused.
                    If iCounter > 2 Then
                        bImpactWithinOtherEffect = True
                    End If
                End If

                ' spawn impact effect
                If Not bImpactWithinOtherEffect Then
                    mpFistTargets.Add(hit.HitCoords)
                    If hit.DitHitEntity Then
                        vehHits.Add(hit.HitEntity.Handle)
                        THelper.ptfx_triggerOnEntity(hit.HitEntity, "ent_sht_petrol_fire", "core", hit.HitEntity.GetOffsetFromWorldCoords(hit.HitCoords), Vector3.Zero, 0.1 * fIntensity + rndGen.NextDouble * 0.2)
                    Else
                        ' map hits have no entity, so the effect is anchored to effectsProp at
                        ' the matching local offset.
                        THelper.ptfx_triggerOnEntity(effectsProp, "ent_sht_petrol_fire", "core", effectsProp.GetOffsetFromWorldCoords(hit.HitCoords), Vector3.Zero, 0.1 * fIntensity + rndGen.NextDouble * 0.2)
                    End If
                    THelper.ptfx_setAlpha(-1, 0.15)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Keeps one damage record for each vehicle and spot. Before anything is added, the oldest
        ''' record is dropped when there are more than 10, so the list holds at most 11 after an
        ''' add. A hit within 0.2 of an existing record's position on the same vehicle goes to that
        ''' record.
        ''' </summary>
        Private Sub hitVehicle(ByVal veh As Vehicle, ByVal dir As Vector3, ByVal hitCoord As Vector3)
            If vehHitData.Count > 10 Then
                vehHitData.RemoveAt(0)
            End If

            ' The loop runs backwards, so RemoveAt does not shift records that have not been
            ' checked yet.
            For i As Integer = vehHitData.Count - 1 To 0 Step -1
                If Not THelper.Exists(vehHitData(i).veh) Then
                    vehHitData.RemoveAt(i)
                End If
            Next

            Dim hits As vehHitDataStruct = Nothing
            For Each _hits In vehHitData
                If THelper.Exists(_hits.veh) AndAlso _hits.veh.Handle = veh.Handle AndAlso _hits.posHit.DistanceTo(hitCoord) < 0.2 Then
                    hits = _hits
                    Exit For
                End If
            Next
            ' The record is tested with Is Nothing, so it is a reference type, and changes made
            ' through hits reach the entry stored in the list.
            If hits Is Nothing Then
                hits = New vehHitDataStruct(veh)
                vehHitData.Add(hits)
            End If
            ' a laser burst hit sets the record to 200 hits and removes all doors and four windows
            ' before the hit is applied.
            If bLaserBurst Then
                hits.hits = 200
                veh.BreakDoor(VehicleDoor.BackLeftDoor)
                veh.BreakDoor(VehicleDoor.BackRightDoor)
                veh.BreakDoor(VehicleDoor.FrontLeftDoor)
                veh.BreakDoor(VehicleDoor.FrontRightDoor)
                veh.BreakDoor(VehicleDoor.Hood)
                veh.BreakDoor(VehicleDoor.Trunk)
                veh.SmashWindow(VehicleWindow.BackLeftWindow)
                veh.SmashWindow(VehicleWindow.BackRightWindow)
                veh.SmashWindow(VehicleWindow.FrontLeftWindow)
                veh.SmashWindow(VehicleWindow.FrontRightWindow)
            End If
            hits.hit(dir, hitCoord)
        End Sub
        ''' <summary>
        ''' Does nothing while the user is in a vehicle. During a melee attack it also stops when
        ''' timerPainAnim is under 0.1 or the attack is a ground smash. Each offset is its own
        ''' capsule sweep, so one entity can be hit by several probes in a single call.
        ''' </summary>
        Private Sub doClosestMeleeAttack()
            If THelper.Exists(user.CurrentVehicle) Then Return
            If attackMode = TAttackMode.melee AndAlso attackInProgress() Then
                If timerPainAnim < 0.1 OrElse currentMeleeAttack.bGroundSmash Then Return
            End If

            ' Above speed 20 the forward probes move out to 1.0 and spread 0.35 to each side.
            ' Otherwise there is a single forward probe at 0.35. The back, right and left probes
            ' are always at 0.35.
            If currentSpeed > 20 Then
                doFistMeleeAttack(Vector3.RelativeFront * 1.0F)
                doFistMeleeAttack(Vector3.RelativeFront * 1.0F)
                doFistMeleeAttack(Vector3.RelativeFront * 1.0F + Vector3.RelativeRight * 0.35F)
                doFistMeleeAttack(Vector3.RelativeFront * 1.0F + Vector3.RelativeLeft * 0.35F)
            Else
                doFistMeleeAttack(Vector3.RelativeFront * 0.35F)
            End If
            doFistMeleeAttack(Vector3.RelativeBack * 0.35F)
            doFistMeleeAttack(Vector3.RelativeRight * 0.35F)
            doFistMeleeAttack(Vector3.RelativeLeft * 0.35F)
        End Sub
        Private Sub doFistMeleeAttack(ByVal offset As Vector3)
            ' The vertical capsule runs from 0.5 above to 0.85 below the offset point, with a
            ' radius of 0.1, and skips the user.
            Dim hitResult As RaycastResult = World.RaycastCapsule(user.GetOffsetInWorldCoords(offset + Vector3.RelativeTop * 0.5F), user.GetOffsetInWorldCoords(offset + Vector3.RelativeBottom * 0.85F), 0.1F, IntersectOptions.Everything, user)

            If hitResult.DitHitEntity Then
                ' ignore entities that are carried, protected or targeted
                If THelper.Exists(liftedEntity) AndAlso liftedEntity.Handle = hitResult.HitEntity.Handle Then Return
                If THelper.Exists(grabbedPed) AndAlso grabbedPed.Handle = hitResult.HitEntity.Handle Then Return
                If THelper.Exists(grabPedEntAux) AndAlso grabPedEntAux.Handle = hitResult.HitEntity.Handle Then Return
                If THelper.Exists(AI_VIP) AndAlso AI_VIP.Handle = hitResult.HitEntity.Handle Then Return
                If THelper.isPed(AI_VIP) Then
                    Dim vipVeh As Vehicle = CType(AI_VIP, Ped).CurrentVehicle
                    If THelper.Exists(vipVeh) AndAlso vipVeh.Handle = hitResult.HitEntity.Handle Then Return
                End If
                If THelper.Exists(AI_Target) AndAlso AI_Target.Handle = hitResult.HitEntity.Handle Then Return
                If THelper.isPed(AI_Target) Then
                    Dim targetVeh As Vehicle = CType(AI_Target, Ped).CurrentVehicle
                    If THelper.Exists(targetVeh) AndAlso targetVeh.Handle = hitResult.HitEntity.Handle Then Return
                End If
                ' A stuck vehicle is ignored for 3 s after AI_StuckTimer. After that the reference
                ' is cleared, so the vehicle can be hit again.
                If THelper.Exists(AI_StuckVehicle) Then
                    If Date.Now.Subtract(AI_StuckTimer).TotalMilliseconds < 3000 Then
                        If AI_StuckVehicle.Handle = hitResult.HitEntity.Handle Then Return
                    Else
                        AI_StuckVehicle = Nothing
                    End If
                End If

                ' Peds are only hit while the user moves at speed 2 or more. Peds that are dead,
                ' ragdolled or have MaxHealth above 200 are skipped. A ped in a vehicle takes no
                ' punch but still gets the push below.
                If THelper.isPed(hitResult.HitEntity) Then
                    If isActionInProgress() Then Return
                    Dim ped As Ped = CType(hitResult.HitEntity, Ped)
                    If currentSpeed < 2 OrElse (ped.IsRagdoll AndAlso ped.Position.Z < user.Position.Z) Then Return
                    If ped.MaxHealth > 200 OrElse ped.IsRagdoll OrElse ped.IsDead Then Return

                    THelper.playPainSound(ped, THelper.TPainType.pain_punch_1)
                    If Not THelper.Exists(ped.CurrentVehicle) Then
                        ' Health up to 200 takes 25 damage plus a 1000 ms ragdoll. Higher health
                        ' takes 5% of MaxHealth instead.
                        If ped.Health < 201 Then
                            If Not ped.IsRagdoll Then punchPed(ped, 25, True, Nothing)
                            THelper.setPedToRagdoll(ped, 1000, 1000, THelper.TRagdollType.Normal, True, True, False)
                        Else
                            punchPed(ped, CInt(ped.MaxHealth * 0.05), True, Nothing)
                        End If
                    End If
                    ' The force scales with the ped's own current speed along the user-to-ped
                    ' line, so a ped standing still gets no force from this call.
                    ped.ApplyForce(ped.Velocity.Length() * Vector3.Normalize(ped.Position - user.Position), Vector3.WorldNorth + Vector3.WorldEast)
                Else
                    ' Non-ped hits skip the user's current vehicle and the one being entered. All
                    ' others are registered.
                    If isUserVehicle(hitResult.HitEntity) Then Return
                    registerHitEntity(hitResult.HitEntity)
                End If

                ' push the hit entity away
                Dim minForce As Double = System.Math.Max(4, currentSpeed * 1.05)
                Dim dir As Vector3 = Vector3.Normalize(hitResult.HitEntity.Position - user.Position)
                ' The Z part of the direction is at least 0.1, so the push always lifts a little.
                dir.Z = CSng(System.Math.Max(0.1, dir.Z))
                ' Both powers are speed / 20, capped at 1. Example: the user at speed 10 hits a
                ' still car, so hitPower = 0.5 and minForce = max(4, 10.5) = 10.5, giving a new
                ' velocity of 10.5 * 0.75 = 7.875 along dir. This is applied only if the car is
                ' moving slower than that.
                Dim hitPower As Double = System.Math.Min(1, currentSpeed / 20)
                Dim entPower As Double = System.Math.Min(1.0F, hitResult.HitEntity.Velocity.Length() / 20.0F)
                ' An entity moving faster than the user gets its velocity set to a tenth of its
                ' speed along dir. At speed 30 that leaves 3, so fast incoming entities are
                ' largely stopped.
                If entPower > hitPower Then
                    hitPower = entPower
                    hitResult.HitEntity.Velocity = CSng(System.Math.Max(minForce, hitResult.HitEntity.Velocity.Length())) * dir * 0.1F
                Else
                    Dim newVel As Vector3 = CSng(System.Math.Max(minForce, hitResult.HitEntity.Velocity.Length())) * dir * 0.75F
                    If hitResult.HitEntity.Velocity.Length() < newVel.Length() Then
                        ' The entity's speed cap is raised to 1.1 * maxSpeed before the new
                        ' velocity is set.
                        [Function].Call(Hash.SET_ENTITY_MAX_SPEED, hitResult.HitEntity, maxSpeed * 1.1)
                        hitResult.HitEntity.Velocity = newVel
                        hitResult.HitEntity.ApplyForce(newVel * 0.3F, Vector3.WorldEast + Vector3.WorldNorth)
                    End If
                End If

                ' Vehicles take damage at five heights (-0.5 to 0.5 in steps of 0.25), at a point
                ' 2 units from their centre toward the user, turned into a local offset. dmgMult
                ' is at least 0.5, so each point gets at least 100 damage with a radius of 75.
                If THelper.isVehicle(hitResult.HitEntity) Then
                    If hitPower > 0.2 AndAlso isVehicleCarBike(CType(hitResult.HitEntity, Vehicle)) Then THelper.playSoundFromEntity(-1, "FAMILY1_CAR_CRASH_BIG", hitResult.HitEntity, "")
                    Dim dmgMult As Double = System.Math.Max(0.5, hitPower)
                    For zOffset As Double = -0.5 To 0.5 Step 0.25
                        Dim dmgPos As Vector3 = hitResult.HitEntity.Position + Vector3.Normalize(user.Position - hitResult.HitEntity.Position) * 2.0F
                        dmgPos = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, hitResult.HitEntity, dmgPos.X, dmgPos.Y, dmgPos.Z + zOffset)
                        [Function].Call(Hash.SET_VEHICLE_DAMAGE, hitResult.HitEntity, dmgPos.X, dmgPos.Y, dmgPos.Z, 200 * dmgMult, 150 * dmgMult, 1)
                    Next
                ElseIf THelper.isObject(hitResult.HitEntity) Then
                    ' Only static objects get the small explosion at the hit point. Peds fall to
                    ' the sound branch.
                    If [Function].Call(Of Boolean)(Hash.IS_ENTITY_STATIC, hitResult.HitEntity) Then THelper.addExplosion(hitResult.HitCoords, THelper.TExplosionType.Bike, 0.1, 0, False, False, Nothing)
                Else
                    If hitPower > 0.2 Then THelper.playSoundFromEntity(-1, "Architect_Fall", hitResult.HitEntity, "FBI_HEIST_SOUNDSET")
                End If
            End If

            ' Rock debris is shown only for map hits while flying faster than 10.
            ' ensureEffectsProp comes last, so it runs only when the other conditions hold.
            If bFlying AndAlso currentSpeed > 10 AndAlso hitResult.DitHitAnything AndAlso Not hitResult.DitHitEntity AndAlso ensureEffectsProp() Then
                THelper.ptfx_triggerOnEntity(effectsProp, "ent_dst_rocks", "core", effectsProp.GetOffsetFromWorldCoords(hitResult.HitCoords), Vector3.Zero, 0.75)
            End If
        End Sub
        ''' <summary>
        ''' Returns False when ent does not exist. Otherwise returns True if ent is the user's
        ''' current vehicle or the vehicle the user is trying to enter.
        ''' </summary>
        Private Function isUserVehicle(ByVal ent As Entity) As Boolean
            If THelper.Exists(ent) Then
                If THelper.Exists(user.CurrentVehicle) AndAlso user.CurrentVehicle.Handle = ent.Handle Then Return True
                If THelper.Exists(user.GetVehicleIsTryingToEnter()) AndAlso user.GetVehicleIsTryingToEnter().Handle = ent.Handle Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Getting into a vehicle counts as driving, so the sprint ends and the ground pull stops
        ''' as soon as entry begins.
        ''' </summary>
        Private Function IsPedDrivingVehicle() As Boolean
            If THelper.Exists(user.CurrentVehicle) OrElse user.IsGettingIntoAVehicle Then Return True
            Return False
        End Function
        Private Function isVehicleCarBike(ByVal veh As Vehicle) As Boolean
            If veh.Model.IsCar OrElse veh.Model.IsBicycle OrElse veh.Model.IsBike OrElse veh.Model.IsQuadbike Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Runs the sprint boost once per call. The boost runs only while sprint input came within
        ''' the last 150 ms, sprintStep is above -1 and the user is not flying. On the first such
        ''' call only the sprint animation is started; movement is applied on later calls, once that
        ''' animation is playing.
        ''' </summary>
        Private Sub doBoostSpeed()
            ' stop the trails a while after the boost ended
            If bTrailsEnding Then
                ' The trails keep running for 500 ms after timerEndSpeedBoost is set in
                ' endsuperSpeed.
                bTrailsEnding = Date.Now.Subtract(timerEndSpeedBoost).TotalMilliseconds < 500
                If Not bTrailsEnding Then stopTrails()
            End If

            If IsPedDrivingVehicle() OrElse isActionInProgress() Then
                If sprintStep > -1 Then endsuperSpeed(False)
            Else
                [Function].Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.2)

                If sprintStep > -1 AndAlso Date.Now.Subtract(timerSprinting).TotalMilliseconds < 150 AndAlso Not bFlying Then
                    ' start move speed boost
                    bSuperBoostMoving = True
                    bSprintBoostActive = True
                    If Not THelper.anim_isPlayingPedAnim(user, "move_m@generic", "sprint", 1) Then
                        If THelper.canTaskPlayAnim(user) Then
                            If Not bPlayer Then
                                user.Task.ClearAllImmediately()
                            End If
                            THelper.anim_playPedAnim(user, "move_m@generic", "sprint", 8, THelper.animFlags.loop Or THelper.animFlags.notInterruptable, False)
                        End If
                    Else
                        ' At lift step 6 the lift animation is layered on the upper body, so a
                        ' carried entity stays held while sprinting.
                        If liftEntityStep = 6 Then
                            If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict, liftAnimName, 1) Then
                                If THelper.canTaskPlayAnim(user) Then
                                    If Not bPlayer Then
                                        user.Task.ClearAllImmediately()
                                    End If
                                    THelper.anim_playPedAnim(user, liftAnimDict, liftAnimName, 10, THelper.animFlags.loop Or THelper.animFlags.notInterruptable Or THelper.animFlags.upperBody Or THelper.animFlags.secondary, False)
                                End If
                            End If
                        End If
                        ' Playback rate is max(1, animSpeed / (maxSpeed * 0.35)). For example,
                        ' animSpeed = 0.7 * maxSpeed plays at 2x, and the result is then scaled
                        ' for slow motion.
                        THelper.anim_setAnimSpeed(user, "move_m@generic", "sprint", System.Math.Max(1, animSpeed / (maxSpeed * 0.35)) * getSlowMoSpeedMult())

                        Dim angle As Double = 0 ' make turning less "unresponsive"
                        If Date.Now.Subtract(timerMovingLeft).TotalMilliseconds < 100 Then
                            angle = 45
                        ElseIf Date.Now.Subtract(timerMovingRight).TotalMilliseconds < 100 Then
                            angle = -45
                        End If

                        ' The turn offset eases toward ±45 degrees: 5% per call at step 0 and 20%
                        ' at higher steps. From 0 at 20%, it goes to 9, then 16.2, and so on.
                        Dim rSpeed As Double = 0.05
                        If sprintStep > 0 Then rSpeed = 0.2
                        currentRotMod += (angle - currentRotMod) * rSpeed
                        user.Heading = CSng(THelper.directionToHeading(moveDir) + currentRotMod)

                        Dim inputDir As Vector3 = THelper.HeadingToDirection(user.Heading)
                        ' Probes the map 1 unit ahead, from 2 above down to 10 below.
                        Dim rFront As RaycastResult = World.Raycast(user.Position + inputDir + Vector3.WorldUp * 2.0F, user.Position + inputDir + Vector3.WorldDown * 10.0F, IntersectOptions.Map, user)
                        ' At step 0 the speed eases 5% per call toward animSpeed. Higher steps
                        ' snap straight to it.
                        If sprintStep < 1 Then
                            currentBoostSpeed += (animSpeed - currentBoostSpeed) * 0.05
                        Else
                            currentBoostSpeed = animSpeed
                        End If
                        inputDir *= CSng(currentBoostSpeed)
                        If rFront.DitHitAnything Then
                            ' Vertical velocity is (1 - height above ground ahead) * speed * 0.5,
                            ' capped at 1. At speed 20 and 1.5 above the ground, this gives -5 and
                            ' pulls the user down. At 0.5 above, it gives +5, capped to 1.
                            inputDir.Z = CSng(System.Math.Min(1, (1.0F - (user.Position.Z - rFront.HitCoords.Z)) * currentBoostSpeed * 0.5))
                        Else
                            ' With no ground within 10 units ahead, the sprint ends and flight is
                            ' toggled.
                            endsuperSpeed(False)
                            toggleFlight()
                            Return
                        End If

                        ' buff speed magnitude
                        Dim maxMult As Double = 0
                        ' Caps animSpeed for each step: 0.2, 0.5 and 1 times maxSpeed. Step 0 has
                        ' a cap of 0, so animSpeed does not grow there. Below the cap it rises by
                        ' 1% of maxSpeed per call.
                        If sprintStep = 1 Then maxMult = 0.2 Else If sprintStep = 2 Then maxMult = 0.5 Else If sprintStep = 3 Then maxMult = 1
                        If animSpeed < maxSpeed * maxMult Then
                            animSpeed += maxSpeed * 0.01
                        End If

                        ' boost
                        user.Velocity = inputDir * CSng(getSlowMoSpeedMult())

                        ' boost the trail
                        If sprintStep > 0 Then
                            ' Trails start only when the list is empty and 500 ms after
                            ' timerSpawedDebris. incSprintSpeed clears the list and resets that
                            ' timer, so every step-up restarts the nine trails at the new size:
                            ' half size for steps 1 and 2, full size at step 3.
                            If listTrail.Count = 0 Then
                                If Date.Now.Subtract(timerSpawedDebris).TotalMilliseconds > 500 Then
                                    Dim boostMult As Double = 0.5
                                    If sprintStep = 3 Then boostMult = 1

                                    listTrail.Add(THelper.ptfx_startOnEntity(user, "scr_stuntplane_trail", "scr_minigamepilot", New Vector3(0, 0, -0.5F), Vector3.Zero, 2 * boostMult, 0.15))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Head, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_L_UpperArm, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_R_UpperArm, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_L_Hand, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_R_Hand, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Pelvis, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_L_Calf, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                    listTrail.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_R_Calf, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.5 * boostMult, 2.3))
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Sprint input older than 150 ms, or flying, ends an active boost.
                    If bSprintBoostActive Then
                        endsuperSpeed(False)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' speedNeeded is capped at 0, so this only ever adds downward velocity. At 3 units above
        ''' the ground 0.2 ahead, it adds -2; at 1 unit or lower, it adds nothing.
        ''' </summary>
        Private Sub doGroundSmashFlightHitDetection()
            If bFlying OrElse IsPedDrivingVehicle() OrElse groundSmashAttack.flightAttack2 OrElse (isActionInProgress() AndAlso currentMeleeAttack.wasFlying) Then Return

            Dim dir As Vector3 = THelper.RotationToDirection(user.Rotation) * 0.2F
            Dim hitResult As RaycastResult = World.Raycast(user.Position + dir + Vector3.WorldUp * 2.0F, user.Position + dir + Vector3.WorldDown * 10.0F, IntersectOptions.Map, user)
            If hitResult.DitHitAnything Then
                Dim speedNeeded As Double = System.Math.Min(0.0F, 1.0F - (user.Position.Z - hitResult.HitCoords.Z))
                user.Velocity = user.Velocity + Vector3.WorldUp * CSng(speedNeeded)
            End If
        End Sub
        ''' <summary>
        ''' Handles equal to -1 are skipped. Clearing the list lets doBoostSpeed start fresh trails.
        ''' </summary>
        Private Sub stopTrails()
            For Each trail As Integer In listTrail
                If trail <> -1 Then THelper.ptfx_stop(trail)
            Next
            listTrail.Clear()
        End Sub
        ''' <summary>
        ''' stopBlackout is checked before sprintStep is reset to -1, because the check needs the
        ''' old step. Unless the flag is set, velocity drops to moveDir * 4. The trails are not
        ''' stopped here; doBoostSpeed stops them 500 ms later.
        ''' </summary>
        Private Sub endsuperSpeed(Optional ByVal bAllowFlightThusAvoidEndFlight As Boolean = False)
            bSuperBoostMoving = False
            bSprintBoostActive = False
            If sprintStep > 1 Then
                stopBlackout()
            End If
            sprintStep = -1
            THelper.anim_setAnimSpeed(user, "move_m@generic", "sprint", 1)
            THelper.anim_stopPedAnim(user, "move_m@generic", "sprint", 2)
            animSpeed = minSpeed
            currentBoostSpeed = 4
            If Not bAllowFlightThusAvoidEndFlight Then
                user.Velocity = moveDir * 4.0F
            End If
            bTrailsEnding = True
            If bPlayer Then
                stopScreenEffect("RaceTurbo")
                stopScreenEffect("FocusIn")
            End If
            timerEndSpeedBoost = Date.Now
        End Sub
        ''' <summary>
        ''' Raises the sprint one step, up to 3. It is refused in a vehicle, while flying, during an
        ''' action, or within 100 ms of backward movement. From the resting -1, the first call
        ''' reaches step 0, which has no effect and no speed floor.
        ''' </summary>
        Public Sub incSprintSpeed()
            Dim maxMult As Double = 0
            If IsPedDrivingVehicle() OrElse bFlying OrElse isActionInProgress() OrElse Date.Now.Subtract(timerMovingBwd).TotalMilliseconds < 100 Then Return

            If sprintStep < 3 Then
                stopTrails()
                sprintStep += 1S
                If sprintStep = 1 Then
                    maxMult = 0.2
                    playSupersonicStartFx(0.1, False)
                ElseIf sprintStep = 2 Then
                    maxMult = 0.5
                    playSupersonicStartFx(0.3, False)
                ElseIf sprintStep = 3 Then
                    maxMult = 1
                    playSupersonicStartFx(1, False)
                    sprintBoostFactor = 1.5
                End If
                ' The floor takes effect at once: going to step 3 sets animSpeed to at least
                ' maxSpeed right away.
                animSpeed = System.Math.Max(animSpeed, maxSpeed * maxMult)
                timerSpawedDebris = Date.Now
            End If
        End Sub
    End Class

End Class
