' Runs one tick of a flying hero ped and its melee and train-impact helpers. processFlight applies
' the velocity it computed on the previous call, handles ragdoll, wall and ground impacts, and
' turns direction-input timers into speed, drift, vertical push and body rotation. It starts limb
' trails in fast flight and stops them through finiFxFly otherwise. TrainListener entries live in
' the shared trainListeners list and push a struck train along its impact velocity before
' releasing or deleting it. TMelee keeps one attack's state: attack fixes target, destination and
' lunge direction, and tick advances the wrapped THelper.TMeleeAttack or its own stepped sequence.
Imports GTA
Imports GTA.Math

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        ''' <summary>
        ''' Changes made here to flightCoef, flightTempVel and flightTempSideCoef reach the ped one
        ''' call later, because the velocity is applied before flightVel is rebuilt. A direction
        ''' counts as held while its timer is under 100 ms old.
        ''' </summary>
        Private Sub processFlight()
            If Me.bFlying Then
                ' A dead or ragdolled ped ends flight through toggleFlight before anything else
                ' runs this tick.
                If Me.user.IsDead OrElse Me.user.IsRagdoll Then
                    Me.toggleFlight()
                    Return
                End If

                ' Runs only when iTickCounter is a multiple of 1000, zero included.
                If iTickCounter Mod 1000 = 0 Then
                    Native.Function.Call(CType(&HE46A3FCBDE2A1B1L, Native.Hash), {Me.user, maxFlightSpeed * 1.1})
                End If

                If THelper.entHitAnything(Me.user) Then

                    THelper.setEntRecordsCollision(Me.user, False)
                    THelper.setEntRecordsCollision(Me.user, True)

                    ' velPrev is read after the impact, so the speed adopted below is the ped's
                    ' actual post-hit velocity, not the commanded one.
                    Dim velPrev As Vector3 = user.Velocity
                    Dim forwardDir As Vector3 = THelper.RotationToDirection(Me.flightRot)
                    ' The ray runs from one unit behind to two units ahead along flightRot and
                    ' tests only map geometry, excluding the ped. Hits with anything else leave
                    ' flight unchanged.
                    Dim ray As RaycastResult = World.Raycast(user.Position - forwardDir, user.Position + forwardDir * 2.0F, IntersectOptions.Map, user)
                    If ray.DitHitAnything Then

                        ' With bSupersonic set, a ray from one unit above and behind the ped to three units
                        ' below decides the landing. Return keeps the flight velocity below from
                        ' overwriting the downward velocity set here.
                        If bSupersonic Then
                            Dim ray2 As RaycastResult = World.Raycast(user.Position + Vector3.WorldUp - THelper.HeadingToDirection(user.Heading), user.Position + Vector3.WorldDown * 3.0F, IntersectOptions.Everything, user)
                            If ray2.DitHitAnything Then
                                land(False)
                                user.Velocity = Vector3.WorldDown
                                groundAttack(attackTarget, True, False)
                                Return
                            End If
                        End If

                        ' Flight resumes from the post-impact velocity, for example (3, 4, 0)
                        ' gives flightCoef 5, and supersonic mode is dropped.
                        Me.flightVel = velPrev
                        Me.flightCoef = velPrev.Length()

                        bSupersonic = False
                    End If
                End If

                ' During grab steps 1 to 3 and lift steps 1 to 5, the rest of the update is
                ' skipped: velocity, rotation, input and trails.
                If Me.grabPedStep > 0 AndAlso Me.grabPedStep < 4 Then Return
                If Me.liftEntityStep > 0 AndAlso Me.liftEntityStep < 6 Then Return

                ' The factor is never below 1.0. For example, getSlowMoSpeedMult() = 2 gives 1.5 times flightVel.
                Me.user.Velocity = Me.flightVel * CSng(System.Math.Max(1.0, Me.getSlowMoSpeedMult() * 0.75))

                Dim extraRot As Vector3 = Vector3.Zero

                ' flightStep is recomputed every tick: 0 for slow or idle flight, 1 for forward
                ' input above speed 4, 2 for fast flight.
                flightStep = 0

                If (Now.Subtract(supersonicStartTime).TotalMilliseconds < 500) Then
                    ' For 500 ms after supersonicStartTime, speed is held at no less than 1.1 * minSupersonicSpeed.
                    If Me.flightCoef < minSupersonicSpeed * 1.1 Then Me.flightCoef = minSupersonicSpeed * 1.1
                End If

                ' flightStep = 2 is the only state that starts camera shake and trails and keeps the
                ' flightRot pitch.
                If (Me.currentSpeed > minSupersonicSpeed OrElse Now.Subtract(supersonicStartTime).TotalMilliseconds < 500) Then
                    flightStep = 2

                    If Not bDontShakeCamera Then
                        If Me.bPlayer AndAlso THelper.camAux IsNot Nothing AndAlso Not THelper.camAux.IsShaking Then
                            ' Shake is started only when none is running, so it is not restarted
                            ' every tick. Amplitude is 5 * currentSpeed / maxFlightSpeed with a floor of 0.5, so
                            ' currentSpeed = maxFlightSpeed / 2 gives 2.5.
                            THelper.camAux.Shake(CameraShake.SkyDiving, CSng(System.Math.Max(0.5, 5.0 * (Me.currentSpeed / maxFlightSpeed))))
                        End If
                    End If

                Else
                    bSupersonic = False
                    If THelper.camAux IsNot Nothing AndAlso THelper.camAux.IsShaking Then THelper.camAux.StopShaking()

                    ' Tilt scales up to -55 when currentSpeed reaches maxNormalFlightSpeed. currentSpeed = maxNormalFlightSpeed / 2 gives -27.5.
                    extraRot = New Vector3(CSng(-55.0 * System.Math.Min(1.0, currentSpeed / maxNormalFlightSpeed)), 0.0F, 0.0F)

                    If Me.currentSpeed > 4.0 AndAlso Now.Subtract(Me.timerMovingFwd).TotalMilliseconds < 100 Then

                        ' Forward input keeps the tilt at -35 or steeper. At currentSpeed =
                        ' maxNormalFlightSpeed / 2, the plain tilt of -27.5 becomes -35.
                        extraRot = New Vector3(CSng(System.Math.Min(-35.0, -55.0 * System.Math.Min(1.0, currentSpeed / maxNormalFlightSpeed))), 0.0F, 0.0F)
                        flightStep = 1

                    End If
                End If

                ' The heading change since the last tick is scaled by 10 with bSupersonic, 1 with flightStep = 0,
                ' and 5 otherwise. A 2-degree turn at flightStep = 1 gives 10. flightPrevAngle keeps this tick's
                ' heading for the next diff.
                Dim headingNeeded As Double = THelper.directionToHeading(THelper.RotationToDirection(Me.flightRot))
                Dim headingDeltaExtra As Double = 5.0
                If bSupersonic Then
                    headingDeltaExtra = 10
                ElseIf flightStep = 0 Then
                    headingDeltaExtra = 1
                End If
                extraRot.Y = CSng(THelper.headingDiff(Me.flightPrevAngle, headingNeeded) * headingDeltaExtra)
                flightPrevAngle = headingNeeded

                ' An attack adds 15 to the Z rotation, except in fast flight or while an entity is
                ' being thrown.
                If Me.attackInProgress() AndAlso flightStep < 2 AndAlso Me.thrownEntStep = 0 Then extraRot.Z = extraRot.Z + 15.0F

                ' flightRotExtra closes 5% of the remaining gap each tick. Moving from 0 toward
                ' -55 gives -2.75 on the first tick and about -5.36 on the second.
                Me.flightRotExtra += (extraRot - Me.flightRotExtra) * 0.05F

                ' targetRot is the steering rotation plus the eased extra rotation, and it is
                ' passed with the ped to the native call below.
                Dim targetRot As Vector3 = Me.flightRot
                ' Below flightStep = 2 the body stays level, and only the extra rotation tilts it.
                If flightStep < 2 Then targetRot.X = 0.0F
                targetRot += Me.flightRotExtra
                Native.Function.Call(CType(&H8524A8B0171D5E07UL, Native.Hash), Me.user, targetRot.X, targetRot.Y, targetRot.Z, 0, True)
                Native.Function.Call(CType(&HE46A3FCBDE2A1B1L, Native.Hash), {Me.user, System.Math.Max(1000.0, Me.flightCoef * 1.2)})

                ' flightVel is rebuilt from flightRot and flightCoef here and applied at the start
                ' of the next call.
                Me.flightVel = THelper.RotationToDirection(Me.flightRot) * CSng(Me.flightCoef)
                If Me.flightTempVel <> Vector3.Zero Then
                    Me.flightVel = Me.flightVel + Me.flightTempVel
                    ' Once 200 ms pass without up or down input, the vertical push shrinks by a
                    ' quarter each tick (10, then 7.5, then 5.625) and snaps to zero below 0.01.
                    If Now.Subtract(Me.timerKeepFlightTempVel).TotalMilliseconds > 200 Then
                        Me.flightTempVel *= 0.75F
                        If Me.flightTempVel.Length() < 0.01 Then Me.flightTempVel = Vector3.Zero
                    End If
                End If
                ' The cap is applied before sideways drift is added, so drift can take the speed
                ' up to 20 past maxNormalFlightSpeed.
                If Not bSupersonic AndAlso Me.flightVel.Length() > maxNormalFlightSpeed Then Me.flightVel = Vector3.Normalize(Me.flightVel) * CSng(maxNormalFlightSpeed)

                ' Forward wins over backward in the same tick. Speed grows by 0.2 below 20, then
                ' by 0.5 up to 0.9 * minSupersonicSpeed, and never grows past that by this input.
                If Now.Subtract(Me.timerMovingFwd).TotalMilliseconds < 100 Then
                    If Me.flightCoef < 20.0 Then
                        Me.flightCoef += 0.2
                    ElseIf Me.flightCoef < minSupersonicSpeed * 0.9 Then
                        Me.flightCoef += 0.5
                    End If
                ElseIf Now.Subtract(Me.timerMovingBwd).TotalMilliseconds < 100 Then
                    ' Backward input ends super boost, then slows by bands: 5% above 100 (200
                    ' becomes 190), 3 above 50, 1 above 0, and 0.1 above -10. flightCoef can
                    ' therefore turn slightly negative, to just past -10, and the ped flies
                    ' backwards.
                    If Me.bSuperBoostMoving Then Me.endsuperSpeed(False)
                    If Me.flightCoef > 100.0 Then
                        Me.flightCoef *= 0.95
                    ElseIf Me.flightCoef > 50.0 Then
                        Me.flightCoef -= 3.0
                    ElseIf Me.flightCoef > 0.0 Then
                        Me.flightCoef -= 1.0
                    ElseIf Me.flightCoef > -10.0 Then
                        Me.flightCoef -= 0.1
                    End If
                End If

                ' Left raises and right lowers flightTempSideCoef by 0.2 per tick, within ±20. The
                ' timer marks the last side input for the decay below.
                If Now.Subtract(Me.timerMovingLeft).TotalMilliseconds < 100 Then
                    Me.flightTempSideCoef = Me.flightTempSideCoef + 0.2
                    If Me.flightTempSideCoef > 20.0 Then Me.flightTempSideCoef = 20.0
                    Me.timerKeepFlightTempSideCoef = Now
                ElseIf Now.Subtract(Me.timerMovingRight).TotalMilliseconds < 100 Then
                    Me.flightTempSideCoef -= 0.2
                    If Me.flightTempSideCoef < -20.0 Then Me.flightTempSideCoef = -20.0
                    Me.timerKeepFlightTempSideCoef = Now
                End If

                If Me.flightTempSideCoef <> 0 Then

                    ' After 100 ms without side input, the coefficient loses 4% per tick, for
                    ' example 20 becomes 19.2, and it drops to zero below 0.01 in magnitude.
                    If Now.Subtract(Me.timerKeepFlightTempSideCoef).TotalMilliseconds > 100 Then
                        Me.flightTempSideCoef *= 0.96
                        If System.Math.Abs(Me.flightTempSideCoef) < 0.01 Then Me.flightTempSideCoef = 0.0
                    End If

                    ' tempSide is the ped's unit left vector, so a positive coefficient drifts
                    ' left and a negative one drifts right.
                    Dim tempSide As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeLeft) - user.Position)
                    Me.flightVel += tempSide * CSng(Me.flightTempSideCoef)

                End If

                ' Up and down change flightTempVel.Z by 0.2 per tick until it passes 10 or -10, so
                ' it can end just beyond those limits. The timer delays the decay above.
                If Now.Subtract(Me.timerMovingUp).TotalMilliseconds < 100 Then
                    If Me.flightTempVel.Z < 10 Then Me.flightTempVel += Vector3.WorldUp * 0.2F
                    Me.timerKeepFlightTempVel = Now
                ElseIf Now.Subtract(Me.timerMovingDown).TotalMilliseconds < 100 Then
                    If Me.flightTempVel.Z > -10 Then Me.flightTempVel += Vector3.WorldDown * 0.2F
                    Me.timerKeepFlightTempVel = Now
                End If


                If flightStep > 1 Then
                    ' Two sets of four trails are placed on the same bones. The second set starts
                    ' 500 ms after the first, and neither restarts until finiFxFly clears the lists.
                    If Me.supersonicTrailFx.Count = 0 Then
                        Dim radius As Double = 0.25
                        Dim scale As Double = 0.15
                        Me.supersonicTrailFx.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_L_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_R_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_L_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_R_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.timerSupersonicTrail = Now
                    End If

                    If Me.supersonicTrailFx2.Count = 0 AndAlso Now.Subtract(Me.timerSupersonicTrail).TotalMilliseconds > 500 Then
                        Dim radius As Double = 0.25
                        Dim scale As Double = 0.15
                        Me.supersonicTrailFx2.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_L_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx2.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_R_Hand, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx2.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_L_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.supersonicTrailFx2.Add(THelper.ptfx_startOnPedBone(Me.user, Bone.SKEL_R_Foot, "scr_tennis_ball_trail", "scr_minigametennis", Vector3.Zero, Vector3.Zero, radius, scale))
                        Me.timerSupersonicTrail = Now
                    End If

                Else
                    ' Trails run only while flightStep = 2.
                    Me.finiFxFly()

                End If

            End If
        End Sub

        ''' <summary>
        ''' Stops every trail id and then clears both trail lists, so the next fast phase starts new trails.
        ''' </summary>
        Private Sub finiFxFly()
            ' The Count checks make repeated calls with empty lists do nothing.
            If Me.supersonicTrailFx.Count > 0 Then
                For Each id As Integer In Me.supersonicTrailFx
                    THelper.ptfx_stop(id)
                Next
                Me.supersonicTrailFx.Clear()
            End If
            If Me.supersonicTrailFx2.Count > 0 Then
                For Each id As Integer In Me.supersonicTrailFx2
                    THelper.ptfx_stop(id)
                Next
                Me.supersonicTrailFx2.Clear()
            End If
        End Sub

        ''' <summary>
        ''' The anchor prop is hidden and the cape prop shown, each only when that prop exists. A
        ''' missing one is skipped.
        ''' </summary>
        Private Sub updateCapeVisibility()
            If THelper.Exists(capeAnchorProp) Then capeAnchorProp.IsVisible = False
            If THelper.Exists(capeProp) Then
                capeProp.IsVisible = True
            End If
        End Sub

#Region "Train crash"

        ''' <summary>
        ''' One entry exists per struck train; it is created with the train and ticked while it
        ''' stays in trainListeners.
        ''' </summary>
        Private Class TrainListener

            Public train As Vehicle = Nothing
            Public vel As Vector3
            ''' <summary>
            ''' crashTime is the creation time and anchors both the 3 s decay start and the 30 s
            ''' release.
            ''' </summary>
            Dim crashTime As Date

            Sub New(v As Vehicle)
                Me.train = v

                If THelper.Exists(Me.train) Then

                    ' The push target is 1.25 times the train's velocity at creation. The entry
                    ' registers in trainListeners only if the train exists.
                    Me.vel = Me.train.Velocity * 1.25F

                    Me.crashTime = Now

                    trainListeners.Add(Me)

                End If

            End Sub

            Sub tick()
                Try

                    ' After 30 s, the train is deleted if it is more than 75 units from the
                    ' gameplay camera, or marked no longer needed otherwise. This repeats every
                    ' tick until the train no longer exists, and then the thrown exception removes
                    ' the entry.
                    If (Now.Subtract(crashTime).TotalSeconds > 30) Then
                        If Not THelper.Exists(Me.train) Then Throw New Exception("gone")
                        If Me.train.Position.DistanceTo(GameplayCamera.Position) > 75 Then
                            Me.train.Delete()
                        Else
                            Me.train.MarkAsNoLongerNeeded()
                        End If
                    End If

                    ' The push lasts only while the target velocity is longer than 0.2.
                    If Me.vel.Length() > 0.2 Then

                        If Me.train.Velocity.Length() < Me.vel.Length() Then
                            ' Below target speed, the train gets a force along the target
                            ' direction of at most 1 in size, plus 0.5 downward.
                            Me.train.ApplyForce(Vector3.Normalize(Me.vel) * System.Math.Min(1.0F, Me.vel.Length()) + Vector3.WorldDown * 0.5F)

                        Else

                            ' At or above target speed, the train instead loses 1% of its speed
                            ' per tick.
                            Me.train.Speed *= 0.99

                        End If

                        ' After 3 s, the target shrinks 1% per tick. A target of length 20 falls
                        ' under 0.2 after 459 ticks, which ends the push.
                        If Now.Subtract(Me.crashTime).TotalMilliseconds > 3000 Then
                            Me.vel *= 0.99F
                        End If

                    End If

                Catch bug As Exception

                    ' Any exception, including the one thrown above, drops this entry from trainListeners.
                    trainListeners.Remove(Me)

                End Try

            End Sub

        End Class

#End Region

#Region "Punch Attack"

        Partial Public Class TMelee

            Dim parent As THero
            ''' <summary>
            ''' tick calls this object unconditionally, so it must be set before tick runs.
            ''' </summary>
            Public meleeAttack As THelper.TMeleeAttack = Nothing
            Public bFlyingAttack As Boolean = False
            Public bGroundSmash As Boolean = False
            ''' <summary>
            ''' A positive value means this class's own stepped attack is running. attack sets it to
            ''' 1 for ground smashes or when anim is set.
            ''' </summary>
            Public attackStep As Short = 0
            Dim tsLastStep As Date
            Dim posTarget As Vector3
            Dim attackStartSpeed As Double
            Public flightAttack As Boolean = False
            Public flightAttack2 As Boolean = False
            Dim flightDir As Vector3
            Dim currPitch As Double = 0.0
            Dim attackTriggerTime As Date
            Public anim As String = ""
            Public animSet As String = ""
            Public timeStartAnim As Double = 0.0
            Public timeHoldAnim As Double = 0.0
            Public timeHitAnim As Double = 0.0
            Public timeEndAnim As Double = 0.0
            Public target As Entity = Nothing
            Sub New(pSuper As Superman.THero, tMeleeAttack As THelper.TMeleeAttack)
                Me.parent = pSuper
                Me.meleeAttack = tMeleeAttack
            End Sub

            ''' <summary>
            ''' The ped is unfrozen first. posTarget comes from the target entity if it exists, else
            ''' from pAttackDestPos, else from a point 100 units ahead of the ped.
            ''' </summary>
            Sub attack(pTargetEnt As Entity, pAttackDir As Vector3, Optional pAttackDestPos As Vector3 = Nothing)

                Me.parent.user.FreezePosition = False

                Me.target = pTargetEnt

                ' Only a plain attack, with no ground smash and no anim, goes to the wrapped
                ' attack, and it receives the direction but no target entity.
                If Not Me.bGroundSmash AndAlso Me.anim = "" Then
                    Me.meleeAttack.attack(Nothing, pAttackDir)
                Else
                    Me.attackStep = 1
                End If

                If THelper.Exists(Me.target) Then
                    Me.posTarget = Me.target.Position
                Else
                    ' Nothing for a Vector3 is the zero vector, so a destination exactly at the
                    ' origin counts as absent.
                    If pAttackDestPos = Nothing Then
                        Me.posTarget = Me.parent.user.GetOffsetInWorldCoords(Vector3.RelativeFront * 100.0F)
                    Else
                        Me.posTarget = pAttackDestPos
                    End If
                End If
                ' lungeDir is fixed from the ped's position at this call and does not follow a
                ' moving target.
                Me.lungeDir = Vector3.Normalize(Me.posTarget - Me.parent.user.Position)
                Me.attackStartSpeed = Me.parent.user.Velocity.Length()
                Me.currPitch = 0.0
                Me.attackTriggerTime = Now
                Me.wasFlying = False
            End Sub

            Function performingMeleeAttack() As Boolean
                ' AndAlso binds tighter than OrElse, so this is true when the wrapped attack is
                ' performing or attackStep is positive.
                Return (Me.meleeAttack IsNot Nothing AndAlso Me.meleeAttack.bPerformingMeleeAttack OrElse Me.attackStep > 0)
            End Function

            Sub tick()

                ' The wrapped attack ticks on every call. Ground-smash stepping and anim handling
                ' are independent and can both run in the same tick.
                Me.meleeAttack.tick()

                If Me.bGroundSmash Then
                    Me.stepThrough()
                End If

                If Me.anim <> "" Then
                    Me.doTick()
                End If

            End Sub

            ''' <summary>
            ''' Each attack call clears wasFlying.
            ''' </summary>
            Public wasFlying As Boolean
            Public finalRotOffset As Vector3
            Dim lungeDir As Vector3

        End Class

#End Region


    End Class

End Class
