' Drives a non-player hero and switches the player's vision filters. For an AI hero, UserAIConsole
' runs each tick: it picks a focus from the VIP, the temporary target or the main target, then
' steers flight by stamping the movement timers, then chooses and starts an attack. ScanWorld
' fills loadedEntities with nearby peds, vehicles and props, and the AI's target search only looks
' through that list, so a scan must happen before any new target can be found. toogleVisionMode
' clears loadedEntities, so the next scan rebuilds it. changeVisionMode applies the time-cycle
' filter only after toogleVisionMode has cleared the previous one.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        ''' <summary>
        ''' Unit vector from the hero's head toward a slightly jittered point on the target. While
        ''' an entity is lifted or grabbed, it instead points forward and upward from the hero just
        ''' before the throw.
        ''' </summary>
        Public attackDir As Vector3
        Public bFlying As Boolean
        ''' <summary>
        ''' Flight orientation, derived from the steering direction computed in UserAIConsole.
        ''' </summary>
        Public flightRot As Vector3
        'MovingTimers 
        Public timerMovingFwd, timerMovingBwd, timerMovingUp, timerMovingDown As DateTime

        ''' <summary>
        ''' Runs the AI for a hero that is not the player; player-controlled heroes skip it
        ''' entirely. Periodic work is spread across frames by checking iTickCounter modulo 100, 500
        ''' or 1000.
        ''' </summary>
        Private Sub UserAIConsole()

            ' Player heroes skip the whole AI. Every branch below assumes user is an AI-controlled
            ' ped.
            If Not bPlayer Then
                'AI protection against glitched missions
                If iTickCounter Mod 500 = 0 Then
                    ' Reapplied every 500 ticks rather than once, so the hero keeps these flags
                    ' even if other game logic resets them.
                    user.BlockPermanentEvents = True
                    user.CanSufferCriticalHits = False
                End If
                'Super dead?
                If user.IsDead Then
                    ' The ped is released and user is cleared before exiting, so nothing later in
                    ' this tick touches a dead hero.
                    remove(False)
                    user = Nothing
                    Exit Sub
                ElseIf user.IsRagdoll Then
                    Exit Sub
                End If
                ' False while an attack, grab or lift is in progress. The gated code below then
                ' neither drops targets nor issues movement that would interrupt the action.
                Dim ragdollAllowed As Boolean = Not (attackInProgress() OrElse grabPedStep > 0 OrElse liftEntityStep > 0)
                If bFlying = False AndAlso ragdollAllowed Then toggleFlight()
                'Calculate AI_Target new position 
                Dim bIsVIP As Boolean = False
                ' Defaults to the hero's own position. Without a VIP, the 75 m checks below
                ' therefore measure from the hero.
                Dim targetPos As Vector3 = user.Position
                Dim AI_TargetVelocity As Double = 0
                Dim targetVelocity As Vector3
                ' A VIP takes priority over AI_Target. If neither exists, AI_Target_Pos keeps its
                ' value from an earlier tick.
                If THelper.Exists(AI_VIP) Then
                    targetPos = AI_VIP.Position
                    AI_Target_Pos = AI_VIP.Position
                    targetVelocity = AI_VIP.Velocity
                    AI_TargetVelocity = targetVelocity.Length
                    bIsVIP = True
                    'wanted Expiration
                    bWantedExpiration = (AI_VIP.Handle = Game.Player.Character.Handle)
                ElseIf THelper.Exists(AI_Target) Then
                    'Target exists
                    AI_Target_Pos = AI_Target.Position
                    targetVelocity = AI_Target.Velocity
                    AI_TargetVelocity = targetVelocity.Length
                    bIsVIP = False
                End If
                'VIP switching to player
                If bWantedExpiration AndAlso THelper.Exists(AI_VIP) = False Then
                    ' Once the player has been the VIP, a vanished VIP is replaced by the player
                    ' character.
                    AI_VIP = Game.Player.Character
                End If
                'Adjust detection working pos
                Dim target As Entity = AI_TempTarget
                Dim vip As Entity = AI_VIP
                ' Falls back to the hero itself, so the damage checks and the nearest-entity
                ' ordering still have a reference when there is no VIP.
                If THelper.Exists(vip) = False Then
                    vip = user
                End If
                ' Checked every 100 ticks. The inner search runs on every 1000th tick regardless,
                ' and otherwise only when the VIP or hero reports damage.
                If iTickCounter Mod 100 = 0 Then
                    'Has the VIP or the user been damaged?
                    If (iTickCounter Mod 1000 = 0) OrElse Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_PED, vip) OrElse Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_VEHICLE, vip) OrElse
                       Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_PED, user) OrElse Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ANY_VEHICLE, user) Then
                        ' Limits rescans to one per second, because ScanWorld is the costly step.
                        If Now.Subtract(timerStartDriving).TotalMilliseconds > 1000 Then
                            timerStartDriving = Now
                            ScanWorld()
                        End If
                        'Search for a new target among the entities that damaged the VIP
                        Dim tmpEntityList As New List(Of Entity)
                        ' A candidate must be alive, be a ped or vehicle, and not be the VIP. It
                        ' must also have damaged the VIP, or match the wanted or non-wanted helper
                        ' when this hero is an ally or an enemy. Exceptions from entities that
                        ' vanish mid-loop are swallowed.
                        For Each ent As Entity In loadedEntities
                            Try
                                If THelper.Exists(ent) AndAlso
                                    ent.IsAlive AndAlso
                                    (THelper.isVehicle(ent) OrElse THelper.isPed(ent)) AndAlso
                                    ((Not THelper.Exists(AI_VIP) OrElse (AI_VIP.Handle <> ent.Handle))) Then
                                    'Is Ally or Enemy
                                    If (Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, vip, ent, 1) OrElse
                                        (bAlly AndAlso isWantedNPC_Helper(ent)) OrElse
                                        (bEnemy AndAlso isNonWantedNPC_Helper(ent))) Then
                                        'Free target
                                        tmpEntityList.Add(ent)
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                        'Search among the entities that damaged the user if none found
                        If tmpEntityList.Count = 0 Then
                            ' Same filter as above, but it only runs when nothing qualified, and
                            ' it uses damage done to the hero instead of the VIP.
                            For Each ent As Entity In loadedEntities
                                Try
                                    If THelper.Exists(ent) AndAlso
                                        ent.IsAlive AndAlso
                                            (THelper.isVehicle(ent) OrElse THelper.isPed(ent)) AndAlso
                                            ((Not THelper.Exists(AI_VIP) OrElse (AI_VIP.Handle <> ent.Handle))) Then
                                        'Is Ally or Enemy
                                        If (Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, user, ent, 1) OrElse
                                            (bAlly AndAlso isWantedNPC_Helper(ent)) OrElse
                                            (bEnemy AndAlso isNonWantedNPC_Helper(ent))) Then
                                            'Free target
                                            tmpEntityList.Add(ent)
                                        End If
                                    End If
                                Catch
                                End Try
                            Next
                        End If
                        'Define the nearest entity
                        THelper.orderListByDistance(tmpEntityList, vip.Position, True)
                        ' After the list is sorted nearest-first from the VIP or hero, the first
                        ' entry becomes the temporary target. An empty list leaves the previous
                        ' AI_TempTarget unchanged.
                        If tmpEntityList.Count > 0 Then
                            AI_TempTarget = tmpEntityList(0)
                        End If
                        'Re-activate detectors
                        If iTickCounter Mod 1000 = 0 Then
                            ' Clears the last-damage records every 1000 ticks, the same ticks on
                            ' which the search is forced.
                            Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, vip)
                            Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, user)
                        End If
                    End If
                End If
                'Probably meleeTarget with no wanted level or a far entity (AI_TempTarget)
                target = AI_TempTarget
                ' The temporary target wins. AI_Target is only the fallback.
                If Not THelper.Exists(target) Then
                    target = AI_Target
                End If
                ' A dead main target is dropped, but only when no action is in progress. This
                ' avoids pulling the target out from under a running grab or lift.
                If THelper.Exists(AI_Target) AndAlso AI_Target.IsAlive = False AndAlso ragdollAllowed Then
                    AI_Target = Nothing
                End If
                If THelper.Exists(AI_TempTarget) Then
                    ' The temporary target is dropped when it dies or wanders more than 75 m from
                    ' targetPos, which is the VIP's position or the hero's own.
                    If (AI_TempTarget.IsAlive = False OrElse AI_TempTarget.Position.DistanceTo(targetPos) > 75) AndAlso ragdollAllowed Then
                        AI_TempTarget = Nothing
                    End If
                End If
                'Update from the target if it's closer than 75
                If THelper.Exists(target) AndAlso target.Position.DistanceTo(targetPos) < 75 Then
                    ' A target within 75 m overrides the VIP as the point to chase. Clearing
                    ' bIsVIP then unlocks the attack block below.
                    AI_Target_Pos = target.Position
                    targetVelocity = target.Velocity
                    AI_TargetVelocity = targetVelocity.Length
                    bIsVIP = False
                End If

                'Real dist
                Dim dist As Double = user.Position.DistanceTo(AI_Target_Pos)
                Dim dist2D As Double = user.Position.DistanceTo2D(AI_Target_Pos)
                ' Speed threshold for forward flight. It is 5 by default; with a target it is the
                ' larger of 20 and 1.2 times the target's speed, so a car at 30 m/s gives 36. With
                ' only a VIP, it is the distance to the VIP.
                Dim distVeh As Double = 5
                If THelper.Exists(target) Then
                    distVeh = System.Math.Max(20, target.Velocity.Length * 1.2)
                ElseIf THelper.Exists(AI_VIP) Then
                    distVeh = AI_VIP.Position.DistanceTo(user.Position)
                End If
                ' Below the target means climb. More than 2 m above means descend. Between 0 and 2
                ' m above, neither timer is stamped.
                If user.Position.Z < AI_Target_Pos.Z Then
                    timerMovingUp = Now
                ElseIf user.Position.Z - AI_Target_Pos.Z > 2 Then
                    timerMovingDown = Now
                End If

                'Target normalised direction (raycast = modify if collision)
                Dim direction As Vector3 = Vector3.Normalize(AI_Target_Pos + Vector3.WorldUp - user.Position)
                Dim result As RaycastResult = World.Raycast(user.Position - direction, user.Position + direction * 10,
                                                                IntersectOptions.Map, user)
                If result.DitHitAnything Then
                    direction = Vector3.Normalize(result.HitCoords + Vector3.WorldUp * 3 - user.Position)
                    timerMovingUp = Now
                End If
                ' The condition is true unless both step counters are nonzero. The expression
                ' reduces to assigning the rotation derived from direction.
                If liftEntityStep = 0 OrElse grabPedStep = 0 Then flightRot += THelper.directionToRotation(direction, 0) - flightRot

                'default speed
                If ragdollAllowed Then
                    ' Far branch, beyond 7 m. When flying, the hero accelerates only if the target
                    ' is more than 10 m away horizontally and currentSpeed is below distVeh. On
                    ' foot, a RunTo is issued.
                    If dist > 7 Then
                        If bFlying Then
                            If dist2D > 10 AndAlso currentSpeed < distVeh Then
                                timerMovingFwd = Now
                            End If
                        ElseIf followOldPos.DistanceTo(AI_Target_Pos) > 1 OrElse (user.Velocity.Length < 0.2 AndAlso iTickCounter Mod 100 = 0) Then
                            followOldPos = AI_Target_Pos
                            ' Stops 4 m short of the target on the hero's side. For a hero at
                            ' (0,0,0) and a target at (10,0,0), the run goes to (6,0,0).
                            user.Task.RunTo(AI_Target_Pos + Vector3.Normalize(user.Position - AI_Target_Pos) * 4)
                        End If
                    Else
                        ' Within 7 m, a flying hero that is faster than the target has its
                        ' velocity cut to 20%. A hero more than 2 m/s slower speeds up to keep
                        ' pace.
                        If bFlying Then
                            If currentSpeed > AI_TargetVelocity Then
                                user.Velocity *= 0.2 'stop immediatly
                            ElseIf AI_TargetVelocity - currentSpeed > 2 Then
                                timerMovingFwd = Now
                            End If
                        End If
                        If dist2D < 5 Then
                            ' Within 5 m horizontally, the forward request is backdated by one
                            ' second and a backward move is requested, so the hero backs off
                            ' instead of overlapping the target.
                            timerMovingFwd = Now.Subtract(New TimeSpan(0, 0, 1))
                            timerMovingBwd = Now
                        End If
                    End If
                End If
                If bFiringLaser Then
                    ' The laser ends 1.5 s after the last attack stamp. The stamp is set in the
                    ' attack block below.
                    If Now.Subtract(LastDamageAskUser).TotalMilliseconds > 1500 Then
                        endLaserAttack()
                    End If
                End If
                'Attack Direction
                If THelper.Exists(target) Then
                    ' around3D adds a small 0.1 offset, so repeated shots do not all hit the exact
                    ' same point.
                    attackDir = Vector3.Normalize(THelper.around3D(target.Position, 0.1) - user.GetBoneCoord(Bone.SKEL_Head))
                End If
                'Melee
                If bIsVIP = False AndAlso THelper.Exists(target) AndAlso (ragdollAllowed OrElse liftEntityStep > 0 OrElse grabPedStep > 0) Then
                    If dist < 25 Then
                        'Allowed to attack
                        If Now.Subtract(LastDamageAskUser).TotalMilliseconds > randomDamageDelay Then
                            'Anyway actualise LastDamageAsk
                            LastDamageAskUser = Now
                            ' The next attack waits 2000 to 4999 ms, because Random.Next excludes
                            ' its upper bound. The value fits in a Short.
                            randomDamageDelay = CShort(rndGen.Next(2000, 5000))
                            ' While holding an entity, the attack turn throws it forward and
                            ' upward instead of choosing a new attack.
                            If liftEntityStep > 0 OrElse grabPedStep > 0 Then
                                attackDir = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.25 + Vector3.RelativeTop * 2) - user.Position)
                                thrownEntity(Nothing)
                            Else
                                Dim attackList As New List(Of TAttackMode)
                                ' With a VIP, this becomes the target's distance from the VIP, and
                                ' the choice of attacks below depends on it rather than on the
                                ' hero's distance.
                                Dim maxAttackDist As Double = 100
                                If dist < 15 Then
                                    attackList.Add(TAttackMode.laser)
                                End If
                                If THelper.Exists(AI_VIP) Then
                                    maxAttackDist = AI_Target_Pos.DistanceTo(AI_VIP.Position)
                                    ' A target within 10 m of the VIP is lifted away if it is a
                                    ' vehicle, or with a 20% chance if it has under 200 health.
                                    ' Otherwise it is frozen when within 5 m of the VIP. For
                                    ' example, a ped with 150 health, 8 m from the VIP and 12 m
                                    ' from the hero, usually gets only the laser.
                                    If maxAttackDist < 10 Then
                                        If THelper.isVehicle(target) OrElse (rndGen.NextDouble < 0.2 AndAlso target.Health < 200) Then
                                            user.Velocity = Vector3.Zero
                                            flightCoef = 0
                                            liftEntity(target)
                                            Exit Sub
                                        Else
                                            If maxAttackDist < 5 AndAlso target.Health < 200 Then
                                                attackList.Add(TAttackMode.freeze)
                                            End If
                                        End If
                                    Else
                                        ' A target far from the VIP gets the laser blast when the
                                        ' hero is within 15 m, wind when its MaxHealth is 300 or
                                        ' less, and always melee. Beyond 20 m from the VIP, a 20%
                                        ' roll triggers a ground attack instead.
                                        If dist < 15 Then
                                            attackList.Add(TAttackMode.laserBlast)
                                        End If
                                        If target.MaxHealth < 301 Then
                                            attackList.Add(TAttackMode.wind)
                                        End If
                                        attackList.Add(TAttackMode.melee)
                                        If maxAttackDist > 20 Then
                                            If rndGen.NextDouble < 0.2 Then
                                                user.Velocity = Vector3.Zero
                                                flightCoef = 0
                                                groundAttack(Nothing, False, bFlying)
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Without a VIP, options depend on the hero's own distance.
                                    ' Freeze needs under 3 m and under 200 health, and a lift
                                    ' needs under 5 m plus a 20% roll.
                                    If dist < 3 AndAlso target.Health < 200 Then
                                        attackList.Add(TAttackMode.freeze)
                                    End If
                                    If dist < 15 Then
                                        attackList.Add(TAttackMode.laserBlast)
                                    End If
                                    If target.MaxHealth < 301 Then
                                        attackList.Add(TAttackMode.wind)
                                    End If
                                    attackList.Add(TAttackMode.melee)
                                    If dist < 5 AndAlso rndGen.NextDouble < 0.2 AndAlso target.Health < 200 Then
                                        user.Velocity = Vector3.Zero
                                        flightCoef = 0
                                        liftEntity(target)
                                        Exit Sub
                                    End If
                                End If
                                ' Picks uniformly from the collected modes. Like the lift and
                                ' ground-attack branches, it halts the hero first so the attack
                                ' starts from rest.
                                If liftEntityStep = 0 AndAlso grabPedStep = 0 AndAlso attackList.Count > 0 Then
                                    'A better way to stop flying for this special punch
                                    user.Velocity = Vector3.Zero
                                    flightCoef = 0
                                    attack(target, attackList(rndGen.Next(0, attackList.Count)))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' True only when both entities exist and share a handle.
        ''' </summary>
        Private Function isTargetedVIP(ByVal ent As Entity) As Boolean
            Return (THelper.Exists(AI_VIP) AndAlso THelper.Exists(ent) AndAlso AI_VIP.Handle = ent.Handle)
        End Function

        ''' <summary>
        ''' Maps the current mode to a time-cycle modifier and strength. Normal, and any mode not
        ''' listed, applies nothing.
        ''' </summary>
        Private Sub changeVisionMode()

            If visionMode = TVisionMode.v1 Then
                THelper.changeTimeCycle("blackNwhite", 0.83)
            ElseIf visionMode = TVisionMode.v2 Then
                THelper.changeTimeCycle("traffic_skycam", 1.1)
            ElseIf visionMode = TVisionMode.v3 Then
                THelper.changeTimeCycle("spectator4", 0.94)
            ElseIf visionMode = TVisionMode.v4 Then
                THelper.changeTimeCycle("spectator8", 1)  'EXC GTA online
            ElseIf visionMode = TVisionMode.v5 Then
                THelper.changeTimeCycle("BulletTimeLight", 1)
            ElseIf visionMode = TVisionMode.v6 Then
                THelper.changeTimeCycle("MichaelColorCode", 0.93)
            ElseIf visionMode = TVisionMode.v7 Then
                THelper.changeTimeCycle("TrevorColorCode", 1)
            ElseIf visionMode = TVisionMode.v8 Then
                THelper.changeTimeCycle("hud_def_desatcrunch", 1)
            ElseIf visionMode = TVisionMode.v9 Then
                THelper.changeTimeCycle("phone_cam11", 1)
            ElseIf visionMode = TVisionMode.v10 Then
                THelper.changeTimeCycle("MichaelColorCodeBright", 1)
            ElseIf visionMode = TVisionMode.v11 Then
                THelper.changeTimeCycle("TrevorColorCodeBright", 1)
            ElseIf visionMode = TVisionMode.v12 Then
                THelper.changeTimeCycle("NG_filmic11", 1)
            ElseIf visionMode = TVisionMode.v13 Then
                THelper.changeTimeCycle("NG_filmic12", 1)
            ElseIf visionMode = TVisionMode.v14 Then
                THelper.changeTimeCycle("NG_filmic19", 1)
            End If

        End Sub

        ''' <summary>
        ''' Player only. With no forced mode and a default X-vision set, it toggles between normal
        ''' and that default. Otherwise it steps through v1 to v14 and wraps past v14 back to
        ''' normal. Passing normal as the forced mode cannot be told apart from passing nothing, so
        ''' it also cycles.
        ''' </summary>
        Public Sub toogleVisionMode(Optional ByVal forcedVisionMode As TVisionMode = TVisionMode.normal)

            If bPlayer Then
                'Incresed VisionMode value
                If forcedVisionMode = TVisionMode.normal Then
                    If defaultXVisionmode <> TVisionMode.normal Then
                        If visionMode <> TVisionMode.normal Then
                            visionMode = TVisionMode.normal
                        Else
                            visionMode = defaultXVisionmode
                        End If
                    Else
                        visionMode += 1
                        If visionMode > TVisionMode.v14 Then
                            visionMode = TVisionMode.normal
                        End If
                    End If
                Else
                    visionMode = forcedVisionMode
                End If

                'fadedEntities contains all the entities alpha value changed around the user
                'reset the original alpha
                For Each ent As Entity In fadedEntities
                    ' Restores the alpha of every entity faded by the previous mode before the
                    ' list is emptied.
                    Try
                        If THelper.Exists(ent) Then
                            ent.ResetAlpha()
                        End If
                    Catch
                    End Try
                Next

                ' The end sound plays when returning to normal, and the start sound only when
                ' entering the default mode. Cycling through other modes is silent.
                If visionMode = TVisionMode.normal Then
                    THelper.play3DSound(soundsPath & "xvision_end.mp3", user, False, 1, 150)
                ElseIf visionMode = defaultXVisionmode Then
                    THelper.play3DSound(soundsPath & "xvision_start.mp3", user, False, 1, 150)
                End If
                ' Night vision, thermal, the time cycle and the entity cache are all reset here.
                ' Each mode therefore starts from a clean state, and the next ScanWorld rebuilds
                ' the cache.
                startScreenEffect("MP_Celeb_Preload_Fade", 300, False)
                fadedEntities.Clear()
                'Disable nightVision
                Native.Function.Call(Hash.SET_NIGHTVISION, False)
                'Disable infrared vision
                Native.Function.Call(Hash.SET_SEETHROUGH, False)
                'Clear timeCycle
                THelper.clearTimeCycle()
                'clear loaded entities list when target properties changed
                loadedEntities.Clear()
                If bPlayer Then
                    stopScreenEffect("RaceTurbo")
                End If
                'Normal visionmode or cinematic mode?
                If visionMode <> TVisionMode.normal Then
                    ' Applied last, so the clearTimeCycle call above cannot wipe the new filter.
                    changeVisionMode()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds loadedEntities from peds within 150 m, excluding the hero, then vehicles within
        ''' 100 m, then props within 50 m. It also stamps timerStartDriving, so the one-second
        ''' rescan limit counts from the latest scan.
        ''' </summary>
        Private Sub ScanWorld()

            timerStartDriving = Now
            'clear list
            loadedEntities.Clear()
            'assign the entity to the list
            For Each ent As Entity In World.GetNearbyPeds(user.Position, 150)
                Try
                    If THelper.Exists(ent) AndAlso ent.Handle <> user.Handle Then
                        loadedEntities.Add(ent)
                    End If
                Catch
                End Try
            Next
            For Each ent As Entity In World.GetNearbyVehicles(user.Position, 100)
                Try
                    If THelper.Exists(ent) Then
                        loadedEntities.Add(ent)
                    End If
                Catch
                End Try
            Next
            For Each ent As Entity In World.GetNearbyProps(user.Position, 50)
                Try
                    If THelper.Exists(ent) Then
                        loadedEntities.Add(ent)
                    End If
                Catch
                End Try
            Next

        End Sub

    End Class

End Class
