' Runs an animated melee lunge as a small state machine that advances once per doTick call on the
' parent's user ped. Step 1 lands a flying user and starts the attack animation. Step 2 drives the
' user along lungeDir until a capsule ray finds something in front. Step 3 plays the hit part of
' the animation and drops back to step 0 when it ends. The values attackStep, attackTriggerTime,
' lungeDir and wasFlying carry over between ticks, and the trigger time is reset at each step
' change so the timers measure time within the current step.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Windows.Forms

Partial Public Class Superman
    Inherits Script

    Private Partial Class THero

        Partial Public Class TMelee

            ''' <summary>
            ''' Does nothing while attackStep is 0, so a nonzero step is the only thing that makes a
            ''' tick act.
            ''' </summary>
            Private Sub doTick()
                If Me.attackStep > 0 Then
                    Dim timeDiff As TimeSpan = DateAndTime.Now.Subtract(Me.attackTriggerTime)
                    ' The trigger time restarts at each step change, so the 2000 ms limit applies
                    ' per step: a step 2 lunge that never hits ends two seconds after step 2
                    ' began. Stopping the animation and lifting the freeze keeps the ped from
                    ' staying stuck when aborting.
                    If timeDiff.TotalMilliseconds > 2000 OrElse parent.user.IsRagdoll Then
                        THelper.anim_stopPedAnim(parent.user, Me.animSet, Me.anim, 2)
                        Me.attackStep = 0 : parent.user.FreezePosition = False
                        Exit Sub
                    End If
                    ' This only applies to the player's character, and flightCamKeepTime is
                    ' refreshed each tick while an attack that began in flight runs.
                    If wasFlying AndAlso parent.user.Handle = Game.Player.Character.Handle Then
                        Superman.flightCamKeepTime = DateAndTime.Now
                    End If
                    ' In steps 1 and 2 the direction tracks a live target. From step 3 on,
                    ' lungeDir keeps its value from impact, so the final pose does not swing.
                    If Me.attackStep < 3 AndAlso THelper.Exists(target) Then
                        Me.posTarget = Me.target.Position
                        Me.lungeDir = Vector3.Normalize(posTarget - parent.user.Position)
                    End If

                    ' The rotation is set every tick, so the ped faces lungeDir throughout the
                    ' attack.
                    Dim ajustedRot As Vector3 = THelper.directionToRotation(Me.lungeDir, 0)

                    If Me.attackStep = 3 Then
                        'this is the final anim
                        ajustedRot.X = 0
                        ' Zeroing the pitch keeps the ped upright for the final animation before
                        ' finalRotOffset is added.
                        ajustedRot = ajustedRot + Me.finalRotOffset
                    End If

                    Native.Function.Call(Hash.SET_ENTITY_ROTATION, parent.user, ajustedRot.X, ajustedRot.Y, ajustedRot.Z, 0, True)
                    If Me.attackStep = 1 Then
                        'Play before anim
                        If parent.bFlying Then
                            ' Landing first lets the ground animation play; wasFlying lets step 3
                            ' restore flight afterwards.
                            parent.land(True)
                            Me.wasFlying = True
                        End If
                        ' Until the animation reports as playing, the ped is frozen and the
                        ' animation is requested again each tick, but only when canTaskPlayAnim
                        ' allows it. Non-player peds have their tasks cleared first.
                        If Not THelper.anim_isPlayingPedAnim(parent.user, Me.animSet, Me.anim, 1) Then
                            If THelper.canTaskPlayAnim(parent.user) Then
                                parent.user.FreezePosition = True
                                If Not parent.bPlayer Then
                                    parent.user.Task.ClearAllImmediately()
                                End If
                                THelper.anim_playPedAnim(parent.user, Me.animSet, Me.anim, 100, THelper.animFlags.unk2_air, False)
                            End If
                        Else
                            ' Entering step 2 unfreezes the ped, restarts the step timer, and
                            ' optionally jumps to timeStartAnim. It also sets hitTrigered on
                            ' meleeAttack.
                            Me.attackStep = 2
                            parent.user.FreezePosition = False
                            Me.attackTriggerTime = DateAndTime.Now
                            If Me.timeStartAnim > 0 Then
                                THelper.anim_setAnimTime(parent.user, Me.animSet, Me.anim, Me.timeStartAnim)
                            End If
                            Me.meleeAttack.hitTrigered = True
                        End If
                    ElseIf Me.attackStep = 2 Then
                        Dim doAdjust As Boolean = False
                        ' When timeHoldAnim is set, the animation is pinned there once it passes
                        ' that time, and doAdjust allows the forward push below.
                        If Me.timeHoldAnim > 0 Then
                            If THelper.anim_getAnimTime(parent.user, Me.animSet, Me.anim) > Me.timeHoldAnim Then
                                THelper.anim_setAnimTime(parent.user, Me.animSet, Me.anim, Me.timeHoldAnim)
                                doAdjust = True
                            End If
                        End If
                        timeDiff = DateAndTime.Now.Subtract(Me.attackTriggerTime)
                        ' For the first 300 ms of step 2 the user moves backwards at 10 along
                        ' lungeDir. The target's velocity is added (five times in slow motion)
                        ' plus a slight upward term. With a still target, the user simply backs
                        ' off at about 10 units per second.
                        If timeDiff.TotalMilliseconds < 300 Then
                            'decelerate
                            Dim targetSpeed As Vector3 = Vector3.Zero
                            If THelper.Exists(target) Then _
                                targetSpeed = target.Velocity
                            Dim mult As Double = 1
                            If parent.bSlowMo Then mult = 5
                            parent.user.Velocity = Me.lungeDir * -10 + targetSpeed * mult + Vector3.WorldUp * 0.2
                            Exit Sub
                        Else
                            ' The capsule has radius 0.1 and is swept from 0.5 to 2 units ahead
                            ' along lungeDir, excluding the user.
                            Dim ray As RaycastResult = World.RaycastCapsule(parent.user.Position + Me.lungeDir * 0.5,
                                                                            parent.user.Position + Me.lungeDir * 2, 0.1,
                                                                            IntersectOptions.Everything, parent.user)
                            ' Impact happens on any hit. Without a target, the lunge ends right
                            ' after the 300 ms backward phase instead of waiting for a hit.
                            If ray.DitHitAnything OrElse (Not THelper.Exists(target) AndAlso DateAndTime.Now.Subtract(Me.attackTriggerTime).TotalMilliseconds > 300) Then
                                ' Step 3 starts with the supersonic effect and doubles the
                                ' animation speed. It also jumps to 80% of timeHitAnim, which
                                ' leads into the strike pose.
                                Me.attackStep = 3 : parent.playSupersonicStartFx(0.5, True)
                                THelper.anim_setAnimSpeed(parent.user, Me.animSet, Me.anim, 2)
                                THelper.anim_setAnimTime(parent.user, Me.animSet, Me.anim, Me.timeHitAnim * 0.8)
                                ' Only entity hits cause the explosion and knockback. For the
                                ' player, the explosion is credited to playerAttacker(); otherwise
                                ' it is credited to the user ped itself.
                                If ray.DitHitEntity Then
                                    If parent.user.Handle = Game.Player.Character.Handle Then
                                        If Not Superman.bDontShakeCamera Then
                                            THelper.shakePlayerCam(2, 0.1)
                                        End If
                                        THelper.addExplosion(parent.user.Position, THelper.TExplosionType.Boat,
                                                         0.5, 0, False, True, parent.playerAttacker())
                                    Else
                                        THelper.addExplosion(parent.user.Position, THelper.TExplosionType.Boat,
                                                         0.5, 0.5, False, True, parent.user)
                                    End If
                                    Dim list As New List(Of Entity)
                                    list.Add(ray.HitEntity)
                                    For Each ent As Entity In list
                                        Try
                                            ' This skips the user's own entity, and each entity is
                                            ' handled in its own Try so one failing call does not
                                            ' stop the tick.
                                            If THelper.Exists(ent) AndAlso Not ent.Handle = parent.user.Handle Then
                                                Dim mult As Double = 1
                                                ' The maximum speed is raised before the velocity
                                                ' and force below are applied.
                                                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, ent, 1000.0)
                                                If THelper.isPed(ent) Then
                                                    THelper.setPedToRagdoll(ent, 1000, 1000, THelper.TRagdollType.Normal, True, True, False)
                                                    Superman.shootEntityWithBullet(ent, parent.user)
                                                    ' A player with MaxHealth under 300 takes 25 damage.
                                                    ' Everyone else takes the larger of 150 and a tenth
                                                    ' of MaxHealth: MaxHealth 2000 gives 200, and 500
                                                    ' gives 150.
                                                    If ent.Handle = Game.Player.Character.Handle AndAlso ent.MaxHealth < 300 Then
                                                        Superman.punchPed(ent, CInt(25 * mult), True, Nothing)
                                                    Else
                                                        Superman.punchPed(ent, CInt(System.Math.Max(150, ent.MaxHealth * 0.1) * mult), True, Nothing)
                                                    End If
                                                    ' Peds are launched at speed 100 along lungeDir.
                                                    ' Every hit entity, ped or not, then gets a force of
                                                    ' 50 in that direction.
                                                    ent.Velocity = Me.lungeDir * 100 * mult
                                                End If
                                                ent.ApplyForce(Me.lungeDir * 50 * mult, Vector3.WorldEast + Vector3.WorldNorth)
                                                parent.registerHitEntity(ent)
                                                If THelper.isVehicle(ray.HitEntity) Then _
                                                    parent.smashPunchedVehicle(ray.HitEntity)
                                                ' Helicopters and planes are also set out of
                                                ' control.
                                                If ent.Model.IsHelicopter OrElse ent.Model.IsPlane Then
                                                    Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, ent, False, True)
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    Next
                                End If
                                ' Restarting the timer here makes step 3's 250 ms window and its
                                ' 2000 ms limit count from the moment of impact.
                                Me.attackTriggerTime = DateAndTime.Now
                            ElseIf doAdjust Then
                                ' The push speed is 30 without a target, or 100 plus the target's
                                ' speed with one, multiplied by 5 in slow motion. A target moving
                                ' at 20 gives 120, or 600 in slow motion.
                                Dim targetSpeed As Double = 30
                                If THelper.Exists(target) Then _
                                    targetSpeed = 100 + target.Velocity.Length
                                Dim mult As Double = 1
                                If parent.bSlowMo Then mult = 5
                                parent.user.Velocity = Me.lungeDir * targetSpeed * mult
                            End If
                        End If
                    ElseIf Me.attackStep = 3 Then
                        ' During step 3 the user is held still every tick.
                        parent.user.Velocity = Vector3.Zero
                        ' decelerate
                        timeDiff = DateAndTime.Now.Subtract(Me.attackTriggerTime)
                        ' For the first 250 ms after impact, the animation is pinned at
                        ' timeHitAnim. Normal speed is also restored, undoing the doubled speed
                        ' set at impact.
                        If timeDiff.TotalMilliseconds < 250 Then
                            THelper.anim_setAnimTime(parent.user, Me.animSet, Me.anim, Me.timeHitAnim)
                            THelper.anim_setAnimSpeed(parent.user, Me.animSet, Me.anim, 1)
                        End If
                        ' A positive timeEndAnim cuts the animation short once it passes that
                        ' time, which lets the check below end the attack.
                        If Me.timeEndAnim > 0 Then
                            If THelper.anim_getAnimTime(parent.user, Me.animSet, Me.anim) > Me.timeEndAnim Then
                                THelper.anim_stopPedAnim(parent.user, Me.animSet, Me.anim, 2)
                            End If
                        End If

                        ' Once the animation stops, the attack is over: endTrigered is set and
                        ' flight is restored if the user flew before the attack and is no longer
                        ' flying.
                        If Not THelper.anim_isPlayingPedAnim(parent.user, Me.animSet, Me.anim, 1) Then
                            Me.attackStep = 0 : Me.meleeAttack.endTrigered = True
                            If Me.wasFlying AndAlso Not parent.bFlying Then
                                parent.toggleFlight()
                            End If
                            Me.wasFlying = False
                        End If
                    End If
                End If
            End Sub

        End Class

    End Class

End Class
