' Runs the hero's flight states: charging a jump on the ground, taking off and landing, charging
' and launching supersonic speed, and keeping the looping flight animations posed. chargeFlight
' and processSupersonicCharge advance a little on each call and keep their progress in shared
' fields such as flightChargeTime, flightChargeAmount, flightChargeSupersonicStep and
' bChargingSupersonic. takeOff seeds flightRot, flightVel and flightCoef from the ped's current
' motion, and startSupersonicSpeed later turns them into velocity. bCancelNextChargeSupersonic is
' set by takeOff and launchChargedSupersonic and blocks both startChargeSupersonic and
' processSupersonicCharge. Screen effects and time-scale changes are gated on bPlayer.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native


Partial Public Class Superman
    Inherits Script

    Partial Private Class THero

        ''' <summary>
        ''' force scales the sound volume and the particle size, and a force below 0.5 counts as a
        ''' manual stop, which skips the slow motion and the particle burst. A call with force 0.5,
        ''' as made by the extra supersonic path, still gets the burst at particle scale 0.25. When
        ''' grounded, coef drops the particle alpha to 0.1.
        ''' </summary>
        Private Sub playSupersonicStartFx(force As Double, Optional bLowVolume As Boolean = False)

            Dim bManualStop As Boolean = force < 0.5
            Dim coef As Double = 1.0R
            If Not bFlying Then coef = 0.1R

            If bPlayer Then

                If visionMode = TVisionMode.normal Then
                    startScreenEffect("MP_Celeb_Preload_Fade", 2000, False)
                End If

                If Not bManualStop AndAlso bFlying Then
                    Game.TimeScale = 0.5!
                End If

            End If

            ' The debris explosion sound plays only above force 0.1.
            If force > 0.1R Then playSoundFromEntity(-1, "Explosion_02", user, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")

            ' Low volume fixes the level at 0.15 whatever the force, and it also skips the
            ' particle burst below.
            If bLowVolume Then
                play3DSound(soundsPath & "supersonicStart.mp3", user, False, 0.15, 150.0R)
            Else
                play3DSound(soundsPath & "supersonicStart.mp3", user, False, force, 150.0R)
            End If

            If Not bManualStop AndAlso Not bLowVolume Then

                Dim xtraOff As Double = 0.0R
                Dim zOff As Double = 0.0R

                ' While grounded, each particle's second offset component (1 to 5 along the loop)
                ' is pushed out by 3 and its third by 0.25.
                If Not bFlying Then
                    xtraOff = 0.25R
                    zOff = 3.0R
                End If

                For i As Int16 = 1 To 5

                    ptfx_triggerOnEntity(user, "scr_ojdg4_water_exp", "scr_oddjobtraffickingair", New Vector3(0.0!, i + zOff, xtraOff), New Vector3(90.0!, 0.0!, 0.0!), 0.5 * force)
                    ptfx_setAlpha(-1, coef)
                    ' The sprint timer is refreshed on every burst step, so it stays current for
                    ' the whole effect while boosting.
                    If bSuperBoostMoving Then
                        timerSprinting = Now
                    End If

                    ' Five 10 ms waits make the effect block the script for about 50 ms before the
                    ' screen effects below run.
                    Wait(10)

                Next

            End If

            If bPlayer Then

                If visionMode = TVisionMode.normal Then
                    ' RaceTurbo loops with no duration and only for forces of 0.5 or more. It and
                    ' FocusIn stay on until stopBlackout stops them.
                    If force >= 0.5 Then startScreenEffect("RaceTurbo", -1, True)
                    startScreenEffect("FocusIn", -1, False)
                End If

                If Not bManualStop AndAlso bFlying Then
                    Game.TimeScale = 1.0!
                End If

                If Not camAux Is Nothing Then camAux.StopShaking()

            End If


        End Sub

        ''' <summary>
        ''' Stops every stored particle handle except the -1 placeholders, then empties the list so
        ''' no handle is stopped twice.
        ''' </summary>
        Private Sub stopPtfxVehThrowFx()

            For Each ptfxId In ptfxHandles
                If Not ptfxId = -1 Then ptfx_stop(ptfxId)
            Next
            ptfxHandles.Clear()

        End Sub

        Sub jump(force As Double)
        End Sub

        ''' <summary>
        ''' Ground charge-up, advanced once per call while not flying. It waits 100 ms, chains a
        ''' kneel animation and an upper-body strike, freezes both into a crouch, and then grows
        ''' flightChargeAmount toward 1 over 1.5 s. At full charge it takes off on its own.
        ''' </summary>
        Sub chargeFlight()

            ' The charge is refused while flight or charging is blocked, while lifting an entity,
            ' or during a super boost.
            If isFlightBlocked() OrElse isChargeBlocked() OrElse liftEntityStep > 0 OrElse bSuperBoostMoving Then Exit Sub

            If Not bFlying Then

                bChargingFlight = True
                ' takeOff sets bFlightChargeStart again, so each new charge restarts the timer and
                ' the amount from zero.
                If bFlightChargeStart Then
                    bFlightChargeStart = False
                    flightChargeTime = Now
                    flightChargeAmount = 0.0R
                End If
                Dim timePassed As TimeSpan = Now.Subtract(flightChargeTime)

                If timePassed.TotalMilliseconds > 100 Then

                    ' On the first pass this starts kneel_exit, and on a later pass the strike as
                    ' a secondary upper-body layer. The Else branch is reached only once both are
                    ' playing.
                    If Not anim_isPlayingPedAnim(user, "rcmfanatic1", "kneel_exit", 1.0!) Then

                        bSpecialIdle = False

                        If canTaskPlayAnim(user) Then
                            If Not bPlayer Then user.Task.ClearAllImmediately()
                            anim_playPedAnim(user, "rcmfanatic1", "kneel_exit", 4.0!, animFlags.normal, False)
                        End If

                    ElseIf Not anim_isPlayingPedAnim(user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 1.0!) Then

                        bSpecialIdle = False

                        If canTaskPlayAnim(user) Then
                            If Not bPlayer Then user.Task.ClearAllImmediately()
                            anim_playPedAnim(user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 4.0!, animFlags.upperBody Or animFlags.secondary, False)
                        End If

                    Else

                        ' Past 0.015, kneel_exit is slowed almost to a stop. The first time this
                        ' happens, the charge is marked active (bSpecialIdle) and the charge sound
                        ' starts; the sound is kept so takeOff can stop it.
                        If anim_getAnimTime(user, "rcmfanatic1", "kneel_exit") > 0.015 Then
                            anim_setAnimSpeed(user, "rcmfanatic1", "kneel_exit", 0.05)
                            If Not bSpecialIdle Then
                                bSpecialIdle = True
                                flightChargeSound = play3DSound(soundsPath & "flightCharge.mp3", user, False, 0.5, 50.0!)
                            End If
                        End If

                        ' Pinning the strike at one frame on every call, at near-zero speed, holds
                        ' the fist-to-ground pose.
                        anim_setAnimTime(user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.289)
                        anim_setAnimSpeed(user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.01)

                        If bSpecialIdle Then

                            Dim elapsedMs As Double = Now.Subtract(flightChargeTime).TotalMilliseconds
                            ' The time counts from flightChargeTime, so it includes the 100 ms
                            ' lead-in. For example, 900 ms gives 0.6 and anything from 1500 ms on
                            ' gives exactly 1.0.
                            flightChargeAmount = Min(1.0R, elapsedMs / 1500.0R)

                            ' Debris, decals, camera shake, explosions and the full-charge takeoff
                            ' all fire only on ticks where iTickCounter is a multiple of 300.
                            If iTickCounter Mod 300 = 0 Then

                                ' The impact point is the ground under a spot within 0.3 of the
                                ' ped, lifted 2 units so the probe starts above the surface.
                                Dim location As Vector3 = getGroundPos(user.Position.Around(0.3!) + 2.0! * Vector3.WorldUp)
                                If ensureEffectsProp() Then
                                    Dim ptfx As New List(Of String)
                                    ptfx.Add("ent_dst_ceramics")
                                    ptfx_triggerOnEntity(effectsProp, ptfx(rndGen.Next(0, ptfx.Count)), "core", effectsProp.GetOffsetFromWorldCoords(location), Vector3.Zero, 0.35R + rndGen.NextDouble * 0.25R)
                                End If

                                ' Each decal side is between 1 and 2.5 units.
                                Dim decalScale As Double = rndGen.NextDouble * 1.5R
                                Dim decalList As New List(Of TDecalTypes)
                                decalList.Add(TDecalTypes.bang_concrete_bang)
                                decalList.Add(TDecalTypes.bang_concrete_bang2)
                                decalList.Add(TDecalTypes.bang_glass)
                                decalList.Add(TDecalTypes.bang_glass2)
                                addDecal(location, decalList(rndGen.Next(0, decalList.Count)), 1.0R + decalScale, 1.0R + decalScale, 20.0R, 1.0R, 0.1R, 0.1R, 0.1R)

                                ' The player's ground blast also shakes the camera, at up to 2.5
                                ' for a full charge. The NPC version differs only in its fourth
                                ' numeric argument.
                                If user.Handle = Game.Player.Character.Handle Then

                                    If Not bDontShakeCamera Then shakePlayerCam(CameraShake.SkyDiving, flightChargeAmount * 2.5R)
                                    addExplosion(user.Position + 5.0! * Vector3.WorldDown, TExplosionType.Bike, 0.0R, 0.0R, False, False, Nothing)

                                Else

                                    addExplosion(user.Position + 5.0! * Vector3.WorldDown, TExplosionType.Bike, 0.0R, 0.5R, False, False, Nothing)

                                End If

                                ' Exact equality holds because Min returns the literal 1.0 once
                                ' 1500 ms have passed.
                                If flightChargeAmount = 1.0R Then
                                    takeOff()
                                    ' The release that follows toggles nothing: the hold passed
                                    ' 0.2 s and the hero flies.
                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Arms the supersonic charge state machine at step 1. Calls made while a charge is already
        ''' running do not restart it.
        ''' </summary>
        Sub startChargeSupersonic()

            If isFlightBlocked() OrElse isChargeBlocked() Then Exit Sub
            If bCancelNextChargeSupersonic Then Exit Sub

            If Not bChargingSupersonic Then
                flightChargeSupersonicStep = 1
                bChargingSupersonic = True
            End If

        End Sub

        ''' <summary>
        ''' Supersonic charge state machine. Step 1 stops the flight animations. Step 2 starts the
        ''' throw animation and, once it is playing, sets its speed and moves to step 3. Step 3
        ''' tilts the body and launches once the animation time passes 0.06. If the animation ends
        ''' before that, the charge is dropped.
        ''' </summary>
        Private Sub processSupersonicCharge()

            ' Once this flag is set, nothing here runs until other code clears it.
            If bCancelNextChargeSupersonic Then Exit Sub

            Dim [lib], anim As String, rotX, rotZ As Integer, speed As Double, animFinishedTime As Double, startFrame As Double

            If bChargingSupersonic Then

                ' toggleFlight is refused for a ragdoll, so bFlying may still be false after this
                ' call. takeOff also sets bCancelNextChargeSupersonic.
                If Not bFlying Then toggleFlight()

                [lib] = "weapons@first_person@aim_rng@generic@projectile@grenade_str" : anim = "throw_h_fb_backward" : startFrame = 0.0R : animFinishedTime = 0.35 : speed = 0.06R : rotX = -55 : rotZ = -10

                ' When already supersonic, the wind-up animation is skipped and the launch happens
                ' at once.
                If bSupersonic Then
                    launchChargedSupersonic()
                    Exit Sub
                End If

                If flightChargeSupersonicStep = 1 Then

                    stopFlightAnims()
                    flightChargeSupersonicStep = 2

                ElseIf flightChargeSupersonicStep = 2 Then

                    If Not anim_isPlayingPedAnim(user, [lib], anim, 1.0!) Then

                        If canTaskPlayAnim(user) Then
                            If Not bPlayer Then user.Task.ClearAllImmediately()
                            anim_playPedAnim(user, [lib], anim, 6.0!, animFlags.loop Or animFlags.notInterruptable Or animFlags.secondary, False)
                        End If

                    Else
                        flightChargeSupersonicStep = 3
                        ' animFinishedTime (0.35) is used here as the playback speed.
                        anim_setAnimSpeed(user, [lib], anim, animFinishedTime)
                        If startFrame > 0 Then anim_setAnimTime(user, [lib], anim, startFrame)

                    End If

                ElseIf flightChargeSupersonicStep = 3 Then


                    ' The pose tilt is set again on every step-3 call while the throw animation
                    ' plays.
                    flightRotExtra.X = rotX
                    flightRotExtra.Z = rotZ

                    If Not anim_isPlayingPedAnim(user, [lib], anim, 1.0!) Then
                        flightChargeSupersonicStep = 0
                        bChargingSupersonic = False
                    Else

                        Dim coef As Double = anim_getAnimTime(user, [lib], anim)

                        ' For example, a time of 0.055 is above 0.05, so playback slows to 0.1 to
                        ' land near the threshold. At 0.061 the animation stops and the launch
                        ' fires.
                        If coef > speed Then
                            anim_stopPedAnim(user, [lib], anim, 2.0!)
                            launchChargedSupersonic()
                        ElseIf coef > speed - 0.01R Then
                            anim_setAnimSpeed(user, [lib], anim, 0.1R)
                        End If

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Resets the charge machine and sets the cancel flag so no further charge steps run. It
        ''' tilts the pose 15 degrees and starts supersonic, taking the extra path if already
        ''' flying. supersonicMaxSpeedCoef is set only after the call, so the 1.1 affects the next
        ''' launch, not this one.
        ''' </summary>
        Private Sub launchChargedSupersonic()

            flightChargeSupersonicStep = 0
            bChargingSupersonic = False
            bCancelNextChargeSupersonic = True
            flightRotExtra.X = 15.0!
            flightRotExtra.Y = 0.0!
            startSupersonicSpeed(bFlying)
            supersonicMaxSpeedCoef = 1.1

        End Sub

        ''' <summary>
        ''' bIgnoreNextToggle swallows exactly one call and then clears itself. A ragdolling ped is
        ''' never toggled.
        ''' </summary>
        Sub toggleFlight()

            If bIgnoreNextToggle Then
                bIgnoreNextToggle = False
                Exit Sub
            End If

            If user.IsRagdoll Then Exit Sub

            If bFlying Then
                land()
            Else
                takeOff()
            End If

        End Sub

        ''' <summary>
        ''' Enters flight and seeds the flight state from the ped's current rotation and velocity.
        ''' After a charged crouch (bSpecialIdle) it also releases a shockwave whose strength and
        ''' radius scale with flightChargeAmount.
        ''' </summary>
        Private Sub takeOff()

            If Not isFlightBlocked() AndAlso Not user.IsRagdoll Then

                bChargingFlight = False
                If Not bFlying Then

                    bFlying = True
                    bCancelNextChargeSupersonic = True

                    If bPlayer Then
                        ' The player takes off facing the camera direction.
                        user.Heading = CSng(directionToHeading(GameplayCamera.Direction))
                    End If

                    If Not flightChargeSound Is Nothing Then flightChargeSound.stopPlay()

                    flightRot = user.Rotation
                    flightVel = user.Velocity
                    flightCoef = flightVel.Length
                    ' Zeroing Y removes any roll taken over from the ground pose.
                    flightRot.Y = 0.0!
                    flightRotExtra.Y = 0.0!
                    flightPrevAngle = directionToHeading(RotationToDirection(flightRot))
                    ' -1 never matches a real flightStep, so the first playFlyAnims call takes its
                    ' step-change branch.
                    flightPrevStep = -1

                    If bSpecialIdle Then
                        bSpecialIdle = False
                        ' The launch speed is at least 10 upward. For example, an amount of 0.2
                        ' gives 10 and a full charge gives 30.
                        flightTempVel = Vector3.WorldUp * CSng(Max(10.0R, 30.0R * flightChargeAmount))
                        If Not extraVehicleToThrowFx = -1 Then ptfx_stop(extraVehicleToThrowFx)
                        playSoundFromEntity(-1, "Explosion_02", user, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        play3DSound(soundsPath & "flightCharge2.mp3", user.Position, False, 0.5, 150.0R)

                        If ensureEffectsProp() Then

                            ' The particle scale has a floor of 0.2. The push below uses the raw
                            ' amount.
                            Dim coef As Double = Max(0.2R, flightChargeAmount)
                            ptfx_triggerOnEntity(effectsProp, "scr_ojdg4_water_exp", "scr_oddjobtraffickingair", effectsProp.GetOffsetFromWorldCoords(user.Position + 0.9! * Vector3.WorldDown), Vector3.Zero, 0.75R * coef)
                            ptfx_triggerOnEntity(effectsProp, "ent_dst_rocks", "core", effectsProp.GetOffsetFromWorldCoords(user.Position + 0.9! * Vector3.WorldDown), Vector3.Zero, 2.0R * coef)

                            If bPlayer Then
                                ' A 100 ms slow-motion hitch for the player. Wait blocks the
                                ' script for that time.
                                Game.TimeScale = 0.5!
                                Wait(100)
                                Game.TimeScale = 1.0!
                            End If

                        End If

                        If bPlayer Then GameplayCamera.StopShaking()

                        ' The radius is 5 to 15 units. The strength falls off linearly: with a
                        ' full charge, a radius of 15 and an entity at distance 6, coef is (1 -
                        ' 6/15) × 1 = 0.6.
                        Dim dist As Double = Max(5.0R, 15.0R * flightChargeAmount)
                        Dim closeObjects As Entity() = World.GetNearbyEntities(user.Position, CSng(dist))

                        For Each ent In closeObjects

                            ' An exception from any one entity is swallowed so the rest of the
                            ' loop still runs.
                            Try

                                If Exists(ent) AndAlso Not ent.Handle = user.Handle AndAlso ent.IsVisible Then

                                    Dim coef As Double = (1.0R - ent.Position.DistanceTo(user.Position) / dist) * flightChargeAmount

                                    If coef > 0.01R Then

                                        If isPed(ent) Then

                                            ' Only peds on foot are ragdolled and punched, with a
                                            ' strength of 25 × amount rounded to an integer.
                                            If Not Exists(DirectCast(ent, Ped).CurrentVehicle) Then
                                                setPedToRagdoll(DirectCast(ent, Ped), 1000, 1000, TRagdollType.Normal, True, True, False)
                                                punchPed(DirectCast(ent, Ped), CInt(25.0R * flightChargeAmount), True, Nothing)
                                            End If

                                        ElseIf isVehicle(ent) Then

                                            Dim baseZoff As Double = -0.5R

                                            ' Dents the side of the vehicle facing the hero, 2
                                            ' units in from its centre, at local heights -0.5,
                                            ' -0.25, 0, 0.25 and 0.5: five hits, since the check
                                            ' comes after each pass.
                                            Do
                                                Dim tempVec As Vector3 = ent.Position + Vector3.Normalize(user.Position - ent.Position) * 2.0!
                                                tempVec = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, ent, tempVec.X, tempVec.Y, tempVec.Z + baseZoff)
                                                [Function].Call(Hash.SET_VEHICLE_DAMAGE, ent, tempVec.X, tempVec.Y, tempVec.Z, 300.0R * coef, 300.0R * coef, 1)
                                                baseZoff += 0.25R
                                            Loop While baseZoff <= 0.5R

                                        Else

                                            ' Other entities get a small explosion only if they
                                            ' are static and not attached.
                                            If [Function].Call(Of Boolean)(Hash.IS_ENTITY_STATIC, ent) AndAlso Not ent.IsAttached() Then
                                                addExplosion(ent.Position, TExplosionType.Bike, 0.5R, 0.0R, False, False, Nothing)
                                            End If

                                        End If

                                        ' Every affected entity, of any kind, is thrown along the
                                        ' line from the hero to a point 2 units above it, so the
                                        ' push goes outward and upward.
                                        ent.Velocity = Vector3.Normalize(ent.Position + 2.0! * Vector3.WorldUp - user.Position) * CSng(coef) * 5.0!
                                        ent.ApplyForce(Vector3.Normalize(ent.Position + 2.0! * Vector3.WorldUp - user.Position) * CSng(coef) * 10.0!, Vector3.WorldEast + Vector3.WorldNorth)

                                    End If

                                End If

                            Catch
                            End Try

                        Next

                    Else
                        ' An uncharged takeoff lifts at only 2 units/s.
                        flightTempVel = 2.0! * Vector3.WorldUp
                    End If

                    ' The temporary lift velocity is kept for one second from now.
                    timerKeepFlightTempVel = Now.Add(New TimeSpan(0, 0, 1))
                    bFlightChargeStart = True

                    anim_stopPedAnim(user, "rcmfanatic1", "kneel_exit", 2.0!)
                    playFlyAnims()

                    setEntRecordsCollision(user, False)
                    setEntRecordsCollision(user, True)

                End If

            End If
        End Sub

        ''' <summary>
        ''' Leaves flight. Unless forced or the ped is dead, landing is allowed only if at least one
        ''' of 81 rays (a 9×9 grid from -1 to 1 in steps of 0.25, front and left, cast 5 units down)
        ''' hits something. Otherwise flight continues. finiFxFly runs before that check, even when
        ''' the landing is refused.
        ''' </summary>
        Private Sub land(Optional bForce As Boolean = False)

            If bFlying Then

                finiFxFly()

                If user.IsAlive Then

                    Dim bContinue As Boolean = bForce

                    If Not bContinue Then

                        For i As Double = -1 To 1 Step 0.25

                            For j As Double = -1 To 1 Step 0.25

                                Dim result As RaycastResult = World.Raycast(user.Position, user.GetOffsetInWorldCoords(5.0! * Vector3.RelativeBottom + CSng(i) * Vector3.RelativeFront + CSng(j) * Vector3.RelativeLeft), IntersectOptions.Everything, user)
                                If result.DitHitAnything Then
                                    bContinue = True
                                    Exit For
                                End If

                            Next

                            If bContinue Then Exit For

                        Next

                    End If

                    If Not bContinue Then Exit Sub

                End If

                stopSupersonic()
                bFlying = False
                stopFlightAnims()

                ' Halves the velocity, caps X and Y at 10 from above only, and forces Z to -2 or
                ' lower so the ped drops. For example, (30, -30, 5) becomes (15, -15, 2.5) and
                ' then (10, -15, -2).
                Dim vel As Vector3 = user.Velocity * 0.5!
                vel.X = Min(10.0!, vel.X) : vel.Y = Min(10.0!, vel.Y) : vel.Z = Min(-2.0!, vel.Z)
                user.Velocity = vel

            End If

        End Sub

        ''' <summary>
        ''' Stops every flight-related animation that playFlyAnims, chargeFlight and the lift or
        ''' supersonic steps may have left running, each with a blend of 2.
        ''' </summary>
        Private Sub stopFlightAnims()

            anim_stopPedAnim(user, "skydive@parachute@first_person", "chute_idle", 2.0!)
            anim_stopPedAnim(user, "amb@world_human_muscle_flex@arms_at_side@idle_a", "idle_b", 2.0!)
            anim_stopPedAnim(user, "random@car_thief@victimpoints_ig_3", "arms_waving", 2.0!)
            anim_stopPedAnim(user, "skydive@freefall", "free_forward", 2.0!)
            anim_stopPedAnim(user, "veh@van@exit_skydive", "van_rps_jump_out_skydive", 2.0!)
            anim_stopPedAnim(user, "swimming@scuba", "dive_sprint", 2.0!)

        End Sub

        ''' <summary>
        ''' Picks an idle animation and an upper-body overlay from flightStep, or from the lift
        ''' animation, and holds them on chosen frames by nudging their times on every call. Flight
        ''' steps 1 and 2 get special handling; other steps use the default pair. It returns early
        ''' while a ped is grabbed (steps 1 to 3), during lift steps 1 to 5 and during a throw; the
        ''' last two also zero vertical velocity so the hero hovers.
        ''' </summary>
        Private Sub playFlyAnims()

            If Not user.IsRagdoll Then

                Dim animNameIdle, animDictIdle, animNameX, animDictX As String, speed As Double, speedX As Double, animX_finishAnimFrame As Double, forceStop As Double

                animNameIdle = "chute_idle" : animDictIdle = "skydive@parachute@first_person" : animNameX = "idle_b" : animDictX = "amb@world_human_muscle_flex@arms_at_side@idle_a"
                speed = 1.0R : animX_finishAnimFrame = -1.0R : speedX = -1.0R : forceStop = 0.0R

                Dim animDuration As Double = 2.0R

                If flightStep = 1 Then

                    ' Resetting this lets the next entry into step 2 seed its oscillation again.
                    airFistTimeCoef = 0.0R

                ElseIf flightStep = 2 Then

                    animDuration = 4.0R
                    animDictX = "veh@van@exit_skydive" : animNameX = "van_rps_jump_out_skydive" : animX_finishAnimFrame = 0.968 : animDictIdle = "swimming@scuba" : animNameIdle = "dive_sprint" : speedX = 0.767 : forceStop = 0.015

                    ' Seeds once per entry into step 2: standLegTimeCoef = 0.968, airFistTimeCoef
                    ' = 0.767 - 0.015 = 0.752, and a temp value between 0.752 and 0.767.
                    If airFistTimeCoef = 0.0R Then
                        standLegTimeCoef = animX_finishAnimFrame
                        airFistTimeCoef = speedX - forceStop

                        If forceStop > 0.0R Then
                            standLegTimeTempCoef = (airFistTimeCoef + forceStop * rndGen.NextDouble)
                        Else
                            standLegTimeTempCoef = 0.0R
                        End If

                    End If

                End If

                If grabPedStep > 0 AndAlso grabPedStep < 4 Then Exit Sub

                If liftEntityStep > 0 Then

                    If liftEntityStep < 6 Then
                        Dim liftVel As Vector3 = user.Velocity
                        liftVel.Z = 0.0!
                        user.Velocity = liftVel
                        Exit Sub
                    End If

                    animDictX = liftAnimDict
                    animNameX = liftAnimName
                    ' From lift step 6 on, the overlay becomes the lift animation, held around
                    ' frame 0.226.
                    animX_finishAnimFrame = 0.226

                ElseIf thrownEntStep > 0 Then

                    Dim thrownVel As Vector3 = user.Velocity
                    thrownVel.Z = 0.0!
                    user.Velocity = thrownVel
                    Exit Sub

                End If

                ' A step change ends supersonic when leaving step 2, clears the step-specific
                ' overlays, and sets the flag that lets the new overlay start.
                If flightStep <> flightPrevStep Then
                    If flightPrevStep = 2 Then stopSupersonic()
                    flightPrevStep = flightStep
                    anim_stopPedAnim(user, "random@car_thief@victimpoints_ig_3", "arms_waving", 2.0!)
                    anim_stopPedAnim(user, "skydive@freefall", "free_forward", 2.0!)
                    bCancelNextLoopAnimationCheck = True
                End If

                ' The beam (bFiringLaser) and the breath (breathStep) too: restarting the idle clears an NPC's
                ' tasks, their wind-up with them.
                If attackInProgress() OrElse bChargingSupersonic OrElse bFiringLaser OrElse breathStep > 0 Then

                    ' During attacks, supersonic charging, the beam or the breath, the idle is
                    ' left alone. The flag stays set, so the overlay restarts once those end.
                    bCancelNextLoopAnimationCheck = True

                Else

                    Dim startDropSpeed As Double = 8.0R
                    ' In supersonic flight both animations blend in at 20 instead of 2 and 8.
                    If bSupersonic Then animDuration = 20.0R : startDropSpeed = 20.0R

                    ' The idle restarts only when it is neither playing nor partway through.
                    If Not anim_isPlayingPedAnim(user, animDictIdle, animNameIdle, 1.0R) AndAlso anim_getAnimTime(user, animDictIdle, animNameIdle) <= 0.0R Then
                        bCancelNextLoopAnimationCheck = True
                        If canTaskPlayAnim(user) Then
                            If Not bPlayer Then user.Task.ClearAllImmediately()
                            anim_playPedAnimSecure(user, animDictIdle, animNameIdle, animDuration, animFlags.loop Or animFlags.notInterruptable, False)
                        End If

                    Else

                        If Not speed = 1.0R Then anim_setAnimSpeed(user, animDictIdle, animNameIdle, speed)

                        If Not speedX = -1.0R Then

                            'x
                            If standLegTimeTempCoef > 0.0R Then

                                ' The idle is frozen and stepped frame by frame. airFistTimeCoef
                                ' moves by standLegSpeedCoef × standLegSpeedStep and reverses when
                                ' it leaves 0.752 to 0.782 (speedX ± forceStop).
                                anim_setAnimSpeed(user, animDictIdle, animNameIdle, 0.01R)
                                anim_setAnimTime(user, animDictIdle, animNameIdle, airFistTimeCoef)
                                airFistTimeCoef += standLegSpeedCoef * standLegSpeedStep

                                If airFistTimeCoef > speedX + forceStop Then
                                    standLegSpeedStep = -1
                                    standLegTimeTempCoef = airFistTimeCoef - forceStop * rndGen.NextDouble
                                ElseIf airFistTimeCoef < speedX - forceStop Then
                                    standLegSpeedStep = 1
                                    standLegTimeTempCoef = airFistTimeCoef + forceStop * rndGen.NextDouble
                                End If

                            Else
                                ' Without the random seed, the idle is held near frame speedX.
                                anim_setAnimSpeed(user, animDictIdle, animNameIdle, 0.1R)
                                anim_setAnimTime(user, animDictIdle, animNameIdle, speedX)
                            End If

                        End If

                        If Not animNameX = "" Then

                            If Not anim_isPlayingPedAnim(user, animDictX, animNameX, 1.0R) Then

                                ' The overlay is started only while the flag is set, which happens
                                ' on a step change, on an idle restart, or after an attack.
                                If bCancelNextLoopAnimationCheck Then
                                    If canTaskPlayAnim(user) Then anim_playPedAnim(user, animDictX, animNameX, startDropSpeed, animFlags.loop Or animFlags.notInterruptable Or animFlags.upperBody Or animFlags.secondary, False)
                                End If

                            Else

                                bCancelNextLoopAnimationCheck = False

                                If Not animX_finishAnimFrame = -1 Then

                                    anim_setAnimSpeed(user, animDictX, animNameX, 0.1R)
                                    ' The overlay time drifts 0.00025 per call and turns back
                                    ' beyond ±0.005 of the target frame. For 0.968 that sweeps
                                    ' 0.963 to 0.973, about 40 calls each way.
                                    standLegTimeCoef += 0.00025R * standLegTimeStep

                                    If standLegTimeCoef > animX_finishAnimFrame + 0.005 Then
                                        standLegTimeStep = -1
                                    ElseIf standLegTimeCoef < animX_finishAnimFrame - 0.005 Then
                                        standLegTimeStep = 1
                                    End If

                                    anim_setAnimTime(user, animDictX, animNameX, standLegTimeCoef)

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End Sub

        Private Sub processFlyAnims()

            ' Flight animations are driven only while flying.
            If bFlying Then playFlyAnims()

        End Sub

        ''' <summary>
        ''' Starts supersonic flight and turns flight on first if needed. A repeat call is ignored
        ''' unless it is an extra boost.
        ''' </summary>
        Sub startSupersonicSpeed(Optional bExtraSupersonic As Boolean = False)

            If Not bExtraSupersonic AndAlso bSupersonic Then Exit Sub

            If Not bFlying Then toggleFlight()

            ' A lifted entity or grabbed ped is dropped before speeding up.
            leaveLiftedEntity()
            releaseGrabbedPed()

            supersonicStartTime = Now
            bChargingSupersonic = False
            anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_h_fb_backward", 2.0!)
            Dim usingExtraSupersonic As Boolean = bExtraSupersonic AndAlso bSupersonicFx
            bSupersonic = True
            Dim coef As Double = 1.0!
            If usingExtraSupersonic Then coef = 0.5R
            playSupersonicStartFx(coef, False)

            ' The speed is raised to at least minSupersonicSpeed × supersonicMaxSpeedCoef. If it
            ' is already above that, an extra boost doubles it; for example, 60 becomes 120.
            If flightCoef < minSupersonicSpeed * supersonicMaxSpeedCoef Then
                flightCoef = minSupersonicSpeed * supersonicMaxSpeedCoef
            Else
                If bExtraSupersonic Then flightCoef *= 2.0!
            End If

            ' The velocity points along the current flight rotation.
            flightVel = RotationToDirection(flightRot) * CSng(flightCoef)
            user.Velocity = flightVel
            currentSpeed = flightVel.Length

            bSupersonicFx = True

        End Sub

        Private Sub stopSupersonic()

            ' Only for the player, and only once per supersonic run, since the effect flag is
            ' cleared before the end sound.
            If Not bPlayer OrElse Not bSupersonicFx Then Exit Sub
            bSupersonicFx = False
            play3DSound(soundsPath & "supersonicEnd.mp3", user, False, 0.25, 150.0R)
            ' Screen effects are reset only in normal vision, the only mode where
            ' playSupersonicStartFx starts them.
            If Not bPlayer OrElse Not visionMode = TVisionMode.normal Then Exit Sub
            stopBlackout()

        End Sub

        ''' <summary>
        ''' Stops the looping RaceTurbo and FocusIn started by playSupersonicStartFx and plays
        ''' 2-second fade-out effects in their place.
        ''' </summary>
        Private Sub stopBlackout()

            If bPlayer Then

                stopScreenEffect("RaceTurbo")
                stopScreenEffect("FocusIn")

                startScreenEffect("FocusOut", 2000, False)
                startScreenEffect("MinigameTransitionOut", 2000, False)

            End If

        End Sub

    End Class

End Class
