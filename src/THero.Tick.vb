Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        ''' <summary>
        ''' Runs once per frame for every hero, the player's and NPCs' (Superman.onTick). The player's
        ''' input is read later in the frame by mainTick, so this frame acts on the last frame's input;
        ''' an NPC's input comes from UserAIConsole first. The movement jobs come before the holds and
        ''' the attacks, so an attack's velocity wins over the flight or sprint velocity of the frame.
        ''' </summary>
        Public Sub tick()
            ' The speed at the start of the frame; every job below reads it as the current speed.
            currentSpeed = user.Velocity.Length()

            UserAIConsole()

            updatePropsOnVehicleChange()
            updateCapeVisibility()
            updateToughness()
            updateVisionHighlights()

            processSupersonicCharge()
            processFlight()
            processFlyAnims()
            doBoostSpeed()
            doGroundSmashFlightHitDetection()

            updateLiftedEntity()
            updateGrabbedPed()
            updateThrownEntity()

            processLaserAttack()
            updateBreathAttack()
            processMeleeAttacks()
            doClosestMeleeAttack()

            ' Crashed trains: trainListeners is shared, so only the hero at the head of listSuper ticks it. Walking
            ' from the end keeps the indices valid when a listener drops itself.
            For m As Integer = If(Superman.listSuper(0) Is Me, trainListeners.Count - 1, -1) To 0 Step -1
                Try
                    trainListeners(m).tick()
                Catch
                End Try
            Next

            ' Reapplied every frame while powered; togglePowers turns them back on.
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_ARM_IK, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_TORSO_IK, user, False)
            Native.Function.Call(Hash.SET_PED_CAN_HEAD_IK, user, False)
        End Sub

        ''' <summary>
        ''' Builds the melee attacks in meleeAttackList: three punches that THelper.TMeleeAttack plays alone (no
        ''' TMelee anim, so ground only), two animated attacks driven by TMelee.doTick (the only ones
        ''' startMeleeAttack uses in the air), and groundSmashAttack, which stays in meleeAttackList so processMeleeAttacks ticks it too. The
        ''' first punch is the current attack until startMeleeAttack picks one.
        ''' </summary>
        Private Sub initMeleeAttacks()
            meleeAttackList.Add(New TMelee(Me, New THelper.TMeleeAttack(user, "melee@unarmed@streamed_core", "heavy_punch_a", 1.25, 0.35, Bone.SKEL_R_Hand)))
            meleeAttackList.Add(New TMelee(Me, New THelper.TMeleeAttack(user, "melee@unarmed@streamed_core", "heavy_punch_b", 1.25, 0.35, Bone.SKEL_L_Hand)))
            meleeAttackList.Add(New TMelee(Me, New THelper.TMeleeAttack(user, "melee@unarmed@streamed_core", "heavy_punch_c", 1.25, 0.35, Bone.SKEL_R_Hand)))
            ' An animated attack's TMeleeAttack names the same clip, since processMeleeAttacks's hit-stop sets that
            ' clip's speed. TMelee.doTick holds the clip at 0.2 until it hits, then jumps it to
            ' 0.32: the hit time 0.3 between them ends the charge at the hit.
            For Each clip As String In {"running_punch", "walking_punch"}
                Dim airAttack As New TMelee(Me, New THelper.TMeleeAttack(user, "melee@unarmed@streamed_core", clip, 1.0, 0.3))
                airAttack.animSet = "melee@unarmed@streamed_core" : airAttack.anim = clip
                airAttack.timeStartAnim = 0.1 : airAttack.timeHoldAnim = 0.2 : airAttack.timeHitAnim = 0.4 : airAttack.timeEndAnim = 0.8
                meleeAttackList.Add(airAttack)
            Next
            ' No anim: startMeleeAttack's air queue counts only attacks with one, and never takes this one.
            groundSmashAttack = New TMelee(Me, New THelper.TMeleeAttack(user, "melee@small_wpn@streamed_core", "ground_attack_on_spot"))
            groundSmashAttack.bGroundSmash = True
            meleeAttackList.Add(groundSmashAttack)
            currentMeleeAttack = meleeAttackList(0)
        End Sub

        ''' <summary>
        ''' A struck entity. Only a train needs more: one TrainListener per train, which
        ''' registers itself in trainListeners and keeps pushing it.
        ''' </summary>
        Private Sub registerHitEntity(ByVal ent As Entity)
            If Not THelper.isVehicle(ent) OrElse Not ent.Model.IsTrain Then Exit Sub
            For Each listener As TrainListener In trainListeners
                If THelper.Exists(listener.train) AndAlso listener.train.Handle = ent.Handle Then Exit Sub
            Next
            Dim crash As New TrainListener(CType(ent, Vehicle))
        End Sub

        ''' <summary>
        ''' An attack, a throw, or a lift or grab that is still picking up (lift steps 1-5, grab steps
        ''' 1-3). Holding (lift step 6, grab step 4) is not an action.
        ''' </summary>
        Private Function isActionInProgress() As Boolean
            Return attackInProgress() OrElse (liftEntityStep > 0 AndAlso liftEntityStep < 6) OrElse (grabPedStep > 0 AndAlso grabPedStep < 4)
        End Function

        ''' <summary>
        ''' No flight from a vehicle, nor while getting into one.
        ''' </summary>
        Private Function isFlightBlocked() As Boolean
            Return IsPedDrivingVehicle()
        End Function

        ''' <summary>
        ''' No flight or supersonic charge during an action.
        ''' </summary>
        Private Function isChargeBlocked() As Boolean
            Return isActionInProgress()
        End Function

        ''' <summary>
        ''' A ground attack is made on foot: a flying hero lands at once, so the smash alone moves it.
        ''' </summary>
        Private Sub setInLandingStance(ByVal bInLandingStance As Boolean)
            If bInLandingStance AndAlso bFlying Then land(True)
        End Sub

        ''' <summary>
        ''' Keeps the player's flight camera on as the hero leaves flight for the dash to the target.
        ''' </summary>
        Private Sub setWatchingFlyTarget(ByVal bWatching As Boolean)
            If bWatching AndAlso bPlayer Then Superman.flightCamKeepTime = Now
        End Sub

        ''' <summary>
        ''' Stamps the throw; updateToughness lets the hero ragdoll again only 1 s after it.
        ''' </summary>
        Private Sub setLastTimeShot()
            ragdollBlockTime = Now
        End Sub

    End Class

End Class
