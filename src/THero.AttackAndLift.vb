' Draws vision-mode highlights for the player, dispatches attacks, and runs the lift, grab and
' throw sequences of THero. liftEntity picks one hold: a vehicle goes to liftedEntity with
' liftEntityStep 1, a ped goes to grabbedPed with grabPedStep 1, and liftStartTime is stamped.
' updateLiftedEntity and updateGrabbedPed then move their step counters forward on each call,
' using animation times and distances, and fall back to leaveLiftedEntity or releaseGrabbedPed on
' a timeout or exception. attack and thrownEntity read the same fields: while something is held,
' an attack turns into a throw that zeroes both step counters and sets thrownEntStep.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        ''' <summary>
        ''' This draws vision-mode highlights, for the player only. loadedEntities is refilled when iTickCounter is
        ''' divisible by 200 or when it is empty. fadedEntities records which on-screen entities have had their
        ''' alpha changed.
        ''' </summary>
        Private Sub updateVisionHighlights()
            Dim intensity As Short
            Dim camDir As Vector3
            Dim isNew As Boolean
            Dim radiusFactor As Short
            Dim lightColor As Color
            Dim lightDistance As Double
            Dim distFactor As Double
            Dim bonePos As Vector3
            Dim targetPed As Ped

            ' Everything below is skipped for non-player heroes, including the periodic rescan and
            ' any alpha reset of entities that have left the screen.
            If Not bPlayer Then Exit Sub
            ' changeVisionMode is called only while a non-normal mode is active, and only on every
            ' 100th tick.
            If Superman.iTickCounter Mod 100 = 0 Then
                If visionMode <> TVisionMode.normal Then changeVisionMode()
            End If
            ' The rescan also runs on the first call, or whenever the scan left the list empty, so
            ' the loop always has candidates when the world has them.
            If Superman.iTickCounter Mod 200 = 0 OrElse loadedEntities.Count = 0 Then ScanWorld()
            If visionMode <> TVisionMode.normal Then
                ' Only fadedEntities is changed inside this loop, never loadedEntities, so the
                ' enumeration is not broken.
                For Each ent As Entity In loadedEntities
                    ' Any exception for one entity is swallowed, so one bad entity skips only its
                    ' own highlight and the loop goes on.
                    Try
                        If THelper.Exists(ent) Then
                            If ent.IsOnScreen Then
                                isNew = False
                                ' Membership is checked by handle, so an entity is added to fadedEntities
                                ' once, and a new entry gets its alpha set immediately.
                                If Not THelper.entityListContains(fadedEntities, ent.Handle) Then
                                    fadedEntities.Add(ent)
                                    isNew = True
                                End If
                                If THelper.isPed(ent) Then
                                    ' Otherwise the alpha is reapplied only when iTickCounter is divisible
                                    ' by 100.
                                    If isNew OrElse Superman.iTickCounter Mod 100 = 0 Then ent.Alpha = 200
                                    targetPed = CType(ent, Ped)
                                    ' distFactor is the camera distance over 150, clamped to
                                    ' 0.3..1. At 45 m or closer it is 0.3, at 90 m 0.6, and from
                                    ' 150 m on it is 1.
                                    distFactor = System.Math.Min(1.0, System.Math.Max(0.3, ent.Position.DistanceTo(GameplayCamera.Position) / 150.0F))
                                    ' intensity becomes the alpha of every light colour, so near
                                    ' peds get dimmer lights. At 0.3 it is CShort(76.5) = 76,
                                    ' because VB rounds half to even; at 1 it is 255.
                                    intensity = CShort(255.0 * distFactor)
                                    ' camDir points from the camera to the ped. Subtracting half
                                    ' of it below places each light 0.5 m in front of the bone, on
                                    ' the camera side.
                                    camDir = Vector3.Normalize(ent.Position - GameplayCamera.Position)
                                    lightDistance = 0.5
                                    ' The fifth DrawSpotLight argument is 1 + 25 * distFactor,
                                    ' which is 8.5 at 0.3 and 26 at 1.
                                    radiusFactor = 25
                                    lightColor = Color.White
                                    ' Red is used when isEnemyOrKiller is true, blue when isAlly is true, and white
                                    ' otherwise.
                                    If Superman.isEnemyOrKiller(targetPed) Then
                                        lightColor = Color.FromArgb(255, 0, 0)
                                    ElseIf Superman.isAlly(targetPed) Then
                                        lightColor = Color.FromArgb(0, 0, 255)
                                    End If
                                    ' The head light sits 0.025 m below the head bone and uses 0.5
                                    ' and 20 where the six body lights use 0.7 and 40.
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_Head) + Vector3.WorldDown * 0.025F
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 20.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_Spine3)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_Pelvis)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_L_Calf)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_R_Calf)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_L_Forearm)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                    bonePos = targetPed.GetBoneCoord(Bone.SKEL_R_Forearm)
                                    lightDistance = 0.7
                                    World.DrawSpotLight(bonePos - camDir * 0.5F, Vector3.Normalize(bonePos - GameplayCamera.Position), Color.FromArgb(intensity, lightColor.R, lightColor.G, lightColor.B), lightDistance, 1 + radiusFactor * distFactor, 1.0F, 40.0F, 0.0F)
                                ElseIf THelper.isVehicle(ent) Then
                                    ' Vehicles are faded to 150 and other entities to 175, with
                                    ' the same rule as peds: set on first sight, then on every
                                    ' 100th tick.
                                    If isNew OrElse Superman.iTickCounter Mod 100 = 0 Then ent.Alpha = 150
                                Else
                                    If isNew OrElse Superman.iTickCounter Mod 100 = 0 Then ent.Alpha = 175
                                End If
                            Else
                                ' Alpha is reset only for entities in fadedEntities, so each one is reset
                                ' once after it leaves the screen.
                                If THelper.entityListContains(fadedEntities, ent.Handle) Then
                                    ent.ResetAlpha()
                                    fadedEntities.Remove(ent)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' This returns True only the first time an entity is seen, and records its handle in
        ''' breathHitEntities. Missing entities and peds sitting in a vehicle return False and are not recorded.
        ''' </summary>
        Private Function markFirstBreathHit(ent As Entity) As Boolean
            Dim listed As Boolean
            If Not THelper.Exists(ent) Then Return False
            ' A ped sitting in a vehicle is skipped without being recorded, so it can still count
            ' as a first hit after it leaves the vehicle.
            If THelper.isPed(ent) AndAlso THelper.Exists(CType(ent, Ped).CurrentVehicle) Then Return False
            listed = THelper.entityListContains(breathHitEntities, ent.Handle)
            If Not listed Then breathHitEntities.Add(ent)
            Return Not listed
        End Function

        ''' <summary>
        ''' Starts one attack on pTarget, or throws the held entity or ped at it; a
        ''' pForcedAttackMode of 0 means no forced mode.
        ''' </summary>
        Public Sub attack(pTarget As Entity, Optional pForcedAttackMode As TAttackMode = 0)
            ' The call is ignored while an attack, a supersonic or flight charge, a lift in steps
            ' 1 to 5, or a throw is running, above minSupersonicSpeed, or while the user is
            ' ragdolled. Lift step 6 means fully held, so it passes and leads to a throw.
            If attackInProgress() OrElse bChargingSupersonic OrElse bChargingFlight OrElse (liftEntityStep > 0 AndAlso liftEntityStep < 6) OrElse thrownEntStep > 0 OrElse currentSpeed > minSupersonicSpeed OrElse user.IsRagdoll Then Exit Sub
            ' Super speed is ended before attackTarget is changed, and only on calls that passed
            ' the guard.
            endsuperSpeed(True)
            attackTarget = pTarget
            ' Holding something always turns the attack into a throw, whatever attack mode is set
            ' or forced.
            If THelper.Exists(liftedEntity) OrElse THelper.Exists(grabbedPed) Then
                thrownEntity(attackTarget)
            Else
                ' A forced mode is used for this attack only. lastAttackMode is not changed here.
                ' A mode that matches none of the branches below starts nothing.
                If pForcedAttackMode <> 0 Then
                    attackMode = pForcedAttackMode
                Else
                    attackMode = lastAttackMode
                End If
                If attackMode = TAttackMode.melee Then
                    startMeleeAttack()
                ElseIf attackMode = TAttackMode.laser Then
                    startLaserAttack(False)
                ElseIf attackMode = TAttackMode.laserBlast Then
                    startLaserAttack(True)
                ElseIf attackMode = TAttackMode.wind Then
                    startBreathAttack(False)
                ElseIf attackMode = TAttackMode.freeze Then
                    startBreathAttack(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Any current hold is dropped first, so only one of liftedEntity and grabbedPed is ever
        ''' set. Vehicles are lifted and peds are grabbed. Anything else leaves both empty and does
        ''' not restart liftStartTime.
        ''' </summary>
        Public Sub liftEntity(ent As Entity)
            ' Both holds are dropped before the type check, so an entity that is neither a vehicle
            ' nor a ped still ends any current hold.
            If THelper.Exists(liftedEntity) Then leaveLiftedEntity()
            If THelper.Exists(grabbedPed) Then releaseGrabbedPed()
            ' Step 1 is what starts the state machines: updateLiftedEntity and updateGrabbedPed do
            ' nothing while their step is 0.
            If THelper.isVehicle(ent) Then
                liftedEntity = ent
                liftEntityStep = 1
            ElseIf THelper.isPed(ent) Then
                grabbedPed = CType(ent, Ped)
                grabPedStep = 1
            Else
                Exit Sub
            End If
            ' This is the start time for the 2000 ms timeouts in updateLiftedEntity and updateGrabbedPed.
            liftStartTime = Now
        End Sub

        ''' <summary>
        ''' Runs the grab sequence. Step 1 starts the reach animation, step 2 pulls toward the ped
        ''' and pins it to the hidden hand anchor, step 3 waits out the grab, and step 4 carries the
        ''' ped.
        ''' </summary>
        Private Sub updateGrabbedPed()
            Dim bikeModel As Model
            Try
                If grabPedStep > 0 Then
                    ' grabPedEntAux is an invisible bmx attached to the user's right hand. The
                    ' grabbed ped is physically attached to it, so it acts as the hand anchor.
                    If Not THelper.Exists(grabPedEntAux) Then
                        bikeModel = New Model("bmx")
                        bikeModel.Request()
                        ' Script.Wait(0) yields a frame so the requested model can load before
                        ' CreateVehicle, and again after creation before the vehicle is used.
                        Script.Wait(0)
                        grabPedEntAux = World.CreateVehicle(bikeModel, THelper.getCreationPos(15, 15))
                        Script.Wait(0)
                        If THelper.Exists(grabPedEntAux) Then
                            grabPedEntAux.IsVisible = False
                            ' IsVisible is set to False both before and after AttachTo, and again
                            ' on every later call, so the anchor bike stays hidden.
                            grabPedEntAux.AttachTo(user, THelper.getPedBoneIndex(user, Bone.SKEL_R_Hand), New Vector3(0.1F, 0.0F, 0.1F), Vector3.Zero)
                            grabPedEntAux.IsVisible = False
                        Else
                            releaseGrabbedPed()
                        End If
                    End If
                    If THelper.Exists(grabPedEntAux) Then
                        grabPedEntAux.IsVisible = False
                        grabbedPed.IsVisible = True
                    End If
                    ' In step 2 the reach animation must keep playing; if it stopped, the grab is
                    ' abandoned at once.
                    If grabPedStep > 1 AndAlso grabPedStep < 3 AndAlso Not THelper.anim_isPlayingPedAnim(user, "swimming@swim", "melee_surface_moving_unarmed", 1) Then
                        releaseGrabbedPed()
                        Exit Sub
                    End If
                    ' Before the ped is pinned (steps 1 and 2), the user is pushed toward the ped
                    ' and the ped's velocity is halved on every call, so they close in.
                    If grabPedStep < 3 Then
                        user.ApplyForce(grabbedPed.Position - user.Position)
                        ' The heading moves by a quarter of the headingDiff result on each call.
                        ' If that result is 40, the user turns 10 degrees, then 7.5 on the next
                        ' call, and so on.
                        user.Heading += THelper.headingDiff(THelper.directionToHeading(Vector3.Normalize(grabbedPed.Position - user.Position)), user.Heading) * 0.25
                        grabbedPed.Velocity *= 0.5F
                        ' The 2000 ms timeout covers only the approach steps 1 and 2; a pinned ped
                        ' in steps 3 and 4 is not timed out.
                        If Now.Subtract(liftStartTime).TotalMilliseconds > 2000 Then
                            releaseGrabbedPed()
                            Exit Sub
                        End If
                    End If
                    ' The animation is started only when canTaskPlayAnim allows it; otherwise step
                    ' 1 just retries on the next call.
                    If grabPedStep = 1 Then
                        If Not THelper.anim_isPlayingPedAnim(user, "swimming@swim", "melee_surface_moving_unarmed", 1) Then
                            If THelper.canTaskPlayAnim(user) Then
                                If bFlying Then stopFlightAnims()
                                If Not bPlayer Then user.Task.ClearAllImmediately()
                                THelper.anim_playPedAnim(user, "swimming@swim", "melee_surface_moving_unarmed", 10, THelper.animFlags.unk2_air, False)
                            End If
                        Else
                            grabPedStep = 2
                        End If
                    ElseIf grabPedStep = 2 Then
                        ' Up to time 0.165 the reach plays at speed 1.5. After that, a ped more
                        ' than 1 m away (2D) holds the reach pose by freezing the animation at
                        ' 0.165 until the ped is close enough.
                        If THelper.anim_getAnimTime(user, "swimming@swim", "melee_surface_moving_unarmed") > 0.165 Then
                            If user.Position.DistanceTo2D(grabbedPed.Position) > 1.0F Then
                                THelper.anim_setAnimSpeed(user, "swimming@swim", "melee_surface_moving_unarmed", 0)
                                THelper.anim_setAnimTime(user, "swimming@swim", "melee_surface_moving_unarmed", 0.165)
                            Else
                                THelper.anim_setAnimSpeed(user, "swimming@swim", "melee_surface_moving_unarmed", 1.25)
                                grabPedStep = 3
                                ' The ped is detached, stopped, cleared of tasks and made to
                                ' ignore events, and its collision with the user is turned off
                                ' before it ragdolls, so the physical attach is not disturbed by
                                ' the user's body.
                                grabbedPed.Detach()
                                grabbedPed.Velocity = Vector3.Zero
                                grabbedPed.Task.ClearAllImmediately()
                                grabbedPed.BlockPermanentEvents = True
                                Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, grabbedPed, user, False)
                                THelper.setPedToRagdoll(grabbedPed, -1, -1, 0, True, True, False)
                                ' The 10 ms wait lets the ragdoll start before the ped is attached
                                ' physically to the anchor at bone 39317.
                                Script.Wait(10)
                                THelper.attachEntToEntPhysically(grabbedPed, grabPedEntAux, THelper.getPedBoneIndex(grabbedPed, 39317), 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0, False, False, False, 0)
                                THelper.playSoundFromEntity(-1, "Architect_Fall", grabbedPed, "FBI_HEIST_SOUNDSET")
                                THelper.ptfx_triggerOnPedBone(grabbedPed, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1, 1)
                            End If
                        Else
                            THelper.anim_setAnimSpeed(user, "swimming@swim", "melee_surface_moving_unarmed", 1.5)
                        End If
                    ElseIf grabPedStep = 3 Then
                        ' Step 3 lets the grab play on at speed 1.25 to time 0.25, then stops the
                        ' reach animation and moves to carrying.
                        If THelper.anim_getAnimTime(user, "swimming@swim", "melee_surface_moving_unarmed") > 0.25 Then
                            grabPedStep = 4
                            THelper.anim_stopPedAnim(user, "swimming@swim", "melee_surface_moving_unarmed", 2)
                        End If
                    ElseIf grabPedStep = 4 Then
                        ' The ped hangs on a physical attach, so a distance of more than 2 m from
                        ' the anchor means it has broken loose and the grab ends.
                        If grabbedPed.Position.DistanceTo(grabPedEntAux.Position) > 2.0F Then
                            releaseGrabbedPed()
                        Else
                            ' Above 10 m/s the ped is given 90% of the user's velocity, so it
                            ' trails the user instead of dragging behind at the end of the attach.
                            ' For example, 20 m/s becomes 18 m/s.
                            If user.Velocity.Length() > 10.0F Then grabbedPed.Velocity = user.Velocity * 0.9F
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception in the grab sequence ends the grab and clears all grab state.
                releaseGrabbedPed()
            End Try
        End Sub

        ''' <summary>
        ''' Lets the ped go: detached, ragdolled with both times at 1000, alpha reset and made
        ''' visible. Grab fields are not cleared here; that is done by releaseGrabbedPed.
        ''' </summary>
        Private Sub dropGrabbedPed()
            If THelper.Exists(grabbedPed) Then
                grabbedPed.Detach()
                THelper.setPedToRagdoll(grabbedPed, 1000, 1000, 0, True, True, False)
                grabbedPed.ResetAlpha()
                grabbedPed.IsVisible = True
            End If
        End Sub

        ''' <summary>
        ''' Ends a grab at any step. This also works with nothing grabbed, because the ped and
        ''' anchor parts check Exists and the fields are still cleared.
        ''' </summary>
        Public Sub releaseGrabbedPed()
            If THelper.Exists(grabbedPed) Then
                ' Turns collision between the ped and user back on, undoing the False set when the
                ' ped was pinned.
                Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, grabbedPed, user, True)
            End If
            THelper.anim_stopPedAnim(user, "swimming@swim", "melee_surface_moving_unarmed", 2)
            dropGrabbedPed()
            If THelper.Exists(grabPedEntAux) Then
                grabPedEntAux.Detach()
                grabPedEntAux.Delete()
            End If
            ' Both fields and grabPedStep are cleared even when the entities no longer exist, so a
            ' later liftEntity starts from a clean state.
            grabPedEntAux = Nothing
            grabbedPed = Nothing
            grabPedStep = 0
        End Sub

        ''' <summary>
        ''' Runs the vehicle lift. Steps 1 to 4 pull the user in and play the pickup animation with
        ''' two upward pushes, step 5 attaches the vehicle over the user's spine, and step 6 holds
        ''' it.
        ''' </summary>
        Private Sub updateLiftedEntity()
            Dim heightDiff As Double
            Try
                If liftEntityStep <> 0 Then
                    ' Any lift step before 6 gives up 2000 ms after liftStartTime. Steps 3 and 4 also give up
                    ' as soon as the pickup animation stops.
                    If (liftEntityStep < 6 AndAlso Now.Subtract(liftStartTime).TotalMilliseconds > 2000) OrElse (liftEntityStep > 2 AndAlso liftEntityStep < 5 AndAlso Not THelper.anim_isPlayingPedAnim(user, "veh@aligns@bike@ds", "pickup", 1)) Then
                        leaveLiftedEntity()
                        Exit Sub
                    End If
                    If THelper.Exists(liftedEntity) Then
                        ' In steps 1 to 3 the user is pushed toward the vehicle, turned by a
                        ' quarter of the heading gap, and the vehicle's velocity is cut to 60%.
                        ' From step 4 on, only its velocity is halved on each call.
                        If liftEntityStep > 3 Then
                            liftedEntity.Velocity *= 0.5F
                        Else
                            user.ApplyForce(liftedEntity.Position - user.Position)
                            liftedEntity.Velocity *= 0.6F
                            user.Heading += THelper.headingDiff(THelper.directionToHeading(Vector3.Normalize(liftedEntity.Position - user.Position)), user.Heading) * 0.25
                        End If
                        ' Step 1 lasts exactly one call and moves straight to step 2.
                        If liftEntityStep = 1 Then
                            liftEntityStep = 2
                        ElseIf liftEntityStep = 2 Then
                            ' The flexing idle animation is stopped before pickup is played, so
                            ' the two do not overlap; step 3 begins once pickup is seen playing.
                            If Not THelper.anim_isPlayingPedAnim(user, "veh@aligns@bike@ds", "pickup", 1) Then
                                If THelper.canTaskPlayAnim(user) Then
                                    THelper.anim_stopPedAnim(user, "amb@world_human_muscle_flex@arms_at_side@idle_a", "idle_b", 2)
                                    If Not bPlayer Then user.Task.ClearAllImmediately()
                                    THelper.anim_playPedAnim(user, "veh@aligns@bike@ds", "pickup", 10, THelper.animFlags.unk2_air, False)
                                End If
                            Else
                                liftEntityStep = 3
                            End If
                        ElseIf liftEntityStep = 3 Then
                            THelper.anim_setAnimSpeed(user, "veh@aligns@bike@ds", "pickup", 1.5)
                            ' Pickup plays at 1.5x. At time 0.482 the vehicle gets an upward force
                            ' of 3, and at time 0.697 (step 4) a second force of 5; each step is
                            ' taken only once.
                            If THelper.anim_getAnimTime(user, "veh@aligns@bike@ds", "pickup") > 0.482 Then
                                liftEntityStep = 4
                                liftedEntity.ApplyForce(Vector3.WorldUp * 3.0F)
                            End If
                        ElseIf liftEntityStep = 4 Then
                            THelper.anim_setAnimSpeed(user, "veh@aligns@bike@ds", "pickup", 1.5)
                            If THelper.anim_getAnimTime(user, "veh@aligns@bike@ds", "pickup") > 0.697 Then
                                liftEntityStep = 5
                                liftedEntity.ApplyForce(Vector3.WorldUp * 5.0F)
                            End If
                        ElseIf liftEntityStep = 5 Then
                            ' Step 5 starts the lift animation with flags 57 and speed 1, and the
                            ' attachment is done only on a later call, once that animation is seen
                            ' playing.
                            If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict, liftAnimName, 1) Then
                                If THelper.canTaskPlayAnim(user) Then
                                    If Not bPlayer Then user.Task.ClearAllImmediately()
                                    THelper.anim_playPedAnim(user, liftAnimDict, liftAnimName, 10, CType(57, THelper.animFlags), False)
                                    THelper.anim_setAnimSpeed(user, liftAnimDict, liftAnimName, 1)
                                End If
                            Else
                                liftedEntity.Detach()
                                liftedEntity.Rotation = Vector3.Zero
                                ' heightDiff is the vertical gap between bone 0 of the vehicle and
                                ' its wheel_lr bone. For example, bone 0 at Z 10.3 and the wheel
                                ' at Z 10.0 give 0.3, so the vehicle is attached 0.95 + 0.3 = 1.25
                                ' along the spine's X axis.
                                heightDiff = System.Math.Abs(Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, liftedEntity, 0).Z - Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, liftedEntity, Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, liftedEntity, "wheel_lr")).Z)
                                ' The vehicle is attached to the Spine3 bone, rotated 90 degrees
                                ' on Y, and its collision is turned off by setCollision so that it
                                ' rides with the user.
                                THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, Bone.SKEL_Spine3), New Vector3(0.95 + heightDiff, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)
                                THelper.setCollision(liftedEntity, False, True)
                                liftedEntity.ResetAlpha()
                                liftedEntity.IsVisible = True
                                liftEntityStep = 6
                            End If
                        ElseIf liftEntityStep = 6 Then
                            ' Step 6 has no timeout. It ends only when the vehicle is no longer
                            ' attached to the user, when the vehicle no longer exists, or by a
                            ' throw.
                            If Not liftedEntity.IsAttachedTo(user) Then
                                leaveLiftedEntity()
                            Else
                                liftedEntity.IsVisible = True
                                liftedEntity.Alpha = 100
                                ' Speed 0.01 with the time reset to 0.226 on each call keeps the
                                ' lift animation frozen in the holding pose. The vehicle alpha is
                                ' forced to 100 here on each call.
                                THelper.anim_setAnimSpeed(user, liftAnimDict, liftAnimName, 0.01)
                                THelper.anim_setAnimTime(user, liftAnimDict, liftAnimName, 0.226)
                            End If
                        End If
                    Else
                        leaveLiftedEntity()
                    End If
                End If
            Catch ex As Exception
                leaveLiftedEntity()
            End Try
        End Sub

        ''' <summary>
        ''' Starts a throw of the held vehicle or ped at pTarget; with nothing held, it clears both
        ''' holds instead.
        ''' </summary>
        Public Sub thrownEntity(pTarget As Entity)
            If THelper.Exists(liftedEntity) OrElse THelper.Exists(grabbedPed) Then
                ' A missing pTarget keeps the previous attackTarget, so the throw still has a
                ' target.
                If THelper.Exists(pTarget) Then attackTarget = pTarget
                THelper.anim_stopPedAnim(user, liftAnimDict, liftAnimName, 2)
                THelper.anim_stopPedAnim(user, "veh@aligns@bike@ds", "pickup", 2)
                If bFlying Then stopFlightAnims()
                ' Zeroing both step counters stops updateLiftedEntity and updateGrabbedPed from
                ' working on the held entity; it is not detached here. thrownEntStep 1 also makes
                ' attack ignore calls until it is cleared.
                liftEntityStep = 0
                grabPedStep = 0
                thrownEntStep = 1
                If THelper.Exists(grabbedPed) Then
                    ' Raising the max speed to 1000 lifts the entity's speed cap before the throw.
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, grabbedPed, 1000.0)
                End If
                If THelper.Exists(liftedEntity) Then
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, liftedEntity, 1000.0)
                    liftedEntity.ResetAlpha()
                End If
                ' A sound id is obtained into throwSoundId when the throw starts.
                THelper.getSoundID(throwSoundId)
            Else
                ' With nothing held, both cleanup routines still run, which resets any
                ' half-started lift or grab state.
                leaveLiftedEntity()
                releaseGrabbedPed()
            End If
        End Sub

    End Class

End Class
