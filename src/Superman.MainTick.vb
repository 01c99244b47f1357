' Runs the per-tick control of a powered player character for a Script-based game mod. mainTick is
' the driver. On death it strips the powers, waits, and flags bForce so the next living tick
' re-adds the suit. While playerHero exists it reads input through small wrapper functions, stamps
' movement timers on playerHero, and drives the camera, attacks, flight, slow motion and lifting
' or grabbing. handlerNearbyNpcs rebuilds nearbyEntities and picks targEnt, which the attack and
' grab code then read. handleFriendAI keeps two cop lists at high wanted levels, and togglePowers
' creates or tears down playerHero, which every power branch of mainTick needs to be non-Nothing.
Imports System.Drawing
Imports System.Windows.Forms

Imports GTA
Imports GTA.Math
Imports GTA.Native

Imports TSuitClass
Imports THelper
Imports GTA.UI

Partial Public Class Superman
    Inherits Script


    ''' <summary>
    ''' Set after the death wait and cleared on the first living tick, so the suit is re-added and
    ''' the player refreshed once per respawn.
    ''' </summary>
    Private bForce As Boolean
    ''' <summary>
    ''' Set every 500 ticks while powered. Once powers are gone it is consumed a single time to
    ''' restore pain audio and lock-on.
    ''' </summary>
    Private bRunCamTick As Boolean
    ''' <summary>
    ''' Start of the auxiliary camera shake; mainTick stops the shake 2000 ms after this while
    ''' bShaking is set.
    ''' </summary>
    Private shakeStartTime As Date
    Private bShaking As Boolean
    ''' <summary>
    ''' True when the current weapon is Unarmed. Only then do the attack buttons drive heat vision
    ''' and punches, and only then are those controls hidden.
    ''' </summary>
    Private bMelee As Boolean
    ''' <summary>
    ''' Refreshed each powered tick and used by the key wrappers to choose between keyboard and
    ''' controller bindings.
    ''' </summary>
    Private bController As Boolean
    ''' <summary>
    ''' Controller-only slow-motion toggle; it is forced back to False whenever the keyboard is in
    ''' use.
    ''' </summary>
    Private bPressOne As Boolean
    ''' <summary>
    ''' Records that slow motion was started here, so the time scale is restored exactly once when
    ''' the condition ends.
    ''' </summary>
    Private bPauseAction As Boolean
    ''' <summary>
    ''' Set when a held entity is dropped. It keeps the still-held key from grabbing again until the
    ''' key is released.
    ''' </summary>
    Private bGrabKeyHeldFromDrop As Boolean

    ''' <summary>
    ''' Nothing whenever powers are off; mainTick and togglePowers both switch on this.
    ''' </summary>
    Private playerHero As THero
    ''' <summary>
    ''' The flight camera keeps running for 100 ms after this time, even when not flying.
    ''' </summary>
    Private Shared flightCamKeepTime As Date

    ''' <summary>
    ''' Cops that get railguns once they shoot; capped by removing the oldest entry on refresh.
    ''' </summary>
    Private npcs As List(Of Ped)
    ''' <summary>
    ''' Cops already seen but left unarmed. They are kept so each refresh does not re-roll them into
    ''' npcs.
    ''' </summary>
    Private nonConsciousNpcs As List(Of Ped)
    Private nearbyEntities As List(Of Entity)
    ''' <summary>
    ''' Marks that the melee charge lowered the time scale, so the next tick restores 1.0.
    ''' </summary>
    Private bChargingAttack As Boolean
    ''' <summary>
    ''' Despite its name, this times the jump-key hold in mainTick; it is reset on every tick the
    ''' key is up.
    ''' </summary>
    Private chargingAttackTimer As Date
    ''' <summary>
    ''' Current target, chosen every 100 ticks by handlerNearbyNpcs and overridden by the
    ''' close-range pick in the grab code.
    ''' </summary>
    Private targEnt As Entity
    ''' <summary>
    ''' Cached aim direction returned by getPlayerForwardVector, which freezes it while look-back is
    ''' held.
    ''' </summary>
    Private lastLookDirection As Vector3

    '############### Suit ################
    Private suit As TSuit
    ''' <summary>
    ''' Prefix joined directly with sound file names such as flightCharge.mp3.
    ''' </summary>
    Private Shared soundsPath As String


    ''' <summary>
    ''' Called every tick. All power handling happens only when the character is alive and
    ''' playerHero exists; otherwise it just keeps the camera off.
    ''' </summary>
    Private Sub mainTick()

        If Game.Player.Character.IsDead Then
            ' Captured before togglePowers clears playerHero, so the checks below still know
            ' powers were active.
            Dim bHadPowers As Boolean = Not playerHero Is Nothing
            If bHadPowers Then
                ' With playerHero set, togglePowers takes its removal branch, so the Nothing suit
                ' is never used.
                togglePowers(Nothing)
            End If
            Wait(100)
            ' If the character counts as alive after removal and a 100 ms wait, it is killed so
            ' the death proceeds without powers.
            If bHadPowers AndAlso Game.Player.Character.IsAlive Then
                Game.Player.Character.Kill()
            End If
            ' Each dead tick blocks for over two seconds; bForce then waits for the first tick the
            ' character is alive again.
            Wait(2000)
            bForce = True
        Else


            If bForce Then
                bForce = False
                addSuit(False)
                addSuit(True)
                refreshPlayer()
            End If

            ' Without powers, the Else branch below only restores lock-on and pain audio and turns
            ' the camera off.
            If Not playerHero Is Nothing Then
                ' When iTickCounter is a multiple of 1000, a wanted level of 1 is raised to 2
                ' unless the stars are about to drop.
                If iTickCounter Mod 1000 = 0 AndAlso Game.Player.WantedLevel = 1 AndAlso Not Native.Function.Call(Of Boolean)(Hash.ARE_PLAYER_FLASHING_STARS_ABOUT_TO_DROP, Game.Player) Then
                    Game.Player.WantedLevel = 2
                End If

                handleFriendAI()
                bController = usingController()
                bMelee = Game.Player.Character.Weapons.Current.Hash = WeaponHash.Unarmed
                ' The flight camera keeps running for 100 ms after flightCamKeepTime, except in
                ' follow-cam view mode 4.
                If (playerHero.bFlying OrElse Now.Subtract(flightCamKeepTime).TotalMilliseconds < 100) AndAlso Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE) <> 4 Then
                    camTick(Game.Player.Character, 1.0)
                ElseIf (Not playerHero.groundSmashAttack.flightAttack2 OrElse Not playerHero.groundSmashAttack.performingMeleeAttack()) AndAlso Not playerHero.attackInProgress() Then
                    deactivateCam()
                End If

                ' Shaking is checked only while the auxiliary camera exists; bShaking clears
                ' itself after 2000 ms and then stops the shake once.
                If bShaking AndAlso Not camAux Is Nothing Then
                    bShaking = Now.Subtract(shakeStartTime).TotalMilliseconds < 2000
                    If Not bShaking Then
                        camAux.StopShaking()
                    End If
                End If

                handlerNearbyNpcs()
                If iTickCounter Mod 500 = 0 Then
                    bRunCamTick = True
                End If


                ' Inputs are sampled once here and reused below; bFlyUp is actually the sprint key
                ' held, from run().
                Dim bFreezeCtrls As Boolean = keepFreeze()
                Dim bFlyUp As Boolean = run()
                Dim bFlyFwd As Boolean = flyForward()

                ' Forward wins over backward, left over right and up over down when both are held.
                ' Only the winner gets its timer stamped, and playerHero reads the timers.
                If bFlyFwd Then
                    playerHero.timerMovingFwd = Now
                ElseIf flyBackward() Then
                    playerHero.timerMovingBwd = Now
                End If

                If flyLeft() Then
                    playerHero.timerMovingLeft = Now
                ElseIf flyRight() Then
                    playerHero.timerMovingRight = Now
                End If

                If bFlyUp Then
                    playerHero.timerMovingUp = Now
                ElseIf flyDown() Then
                    playerHero.timerMovingDown = Now
                End If


                If playerHero.bFlying Then
                    ' Flight rotation follows the same forward vector used for attack and move
                    ' direction, so look-back freezes all three together.
                    playerHero.flightRot = directionToRotation(getPlayerForwardVector(), 0.0)
                End If
                hideControls()
                playerHero.attackDir = getPlayerForwardVector()
                ' Movement direction is set equal to the attack direction, so flight always heads
                ' where the camera looks.
                playerHero.moveDir = playerHero.attackDir
                '##################################################################################################################
                '##################################################### BUTTONS ####################################################
                '##################################################################################################################


                If bMelee Then
                    ' Both branches restore time scale 1.0 when a charge was flagged, and they run
                    ' before the melee check each tick. So the 0.2 scale set below lasts while the
                    ' key is held and the attack still charges.
                    If keepLaseAttack() Then
                        playerHero.attack(targEnt)
                        If bChargingAttack Then
                            bChargingAttack = False
                            Game.TimeScale = 1.0F
                        End If

                    Else
                        playerHero.endLaserAttack()
                        If bChargingAttack Then
                            bChargingAttack = False
                            Game.TimeScale = 1.0F
                        End If
                    End If
                    If isButtonPressed(controls.INPUT_MELEE_ATTACK_LIGHT) Then
                        If meleeAttack() Then playerHero.attack(targEnt, THero.TAttackMode.melee)
                        If playerHero.keepChargingMeleeAttack() Then
                            Game.TimeScale = 0.2
                            bChargingAttack = True
                        End If
                    End If
                End If


                ' A ground smash starts only when no other attack is running, so a press during an
                ' attack is ignored.
                If groundSmash() Then
                    If Not playerHero.attackInProgress() Then
                        playerHero.groundAttack(targEnt, False, playerHero.bFlying)
                    End If
                End If


                ' flyUp answers on the release of jump, and chargingAttackTimer was last reset while
                ' the key was up, so this measures the hold. A tap (0.2 s or less) toggles flight, as
                ' does a longer hold on the ground that charged flight; a longer hold while flying or
                ' sprinting charged supersonic speed and leaves flight unchanged.
                Dim chargingJumpSeconds As Double = 0
                If flyUp() Then
                    chargingJumpSeconds = Now.Subtract(chargingAttackTimer).TotalMilliseconds / 1000
                    If chargingJumpSeconds > 0.2 AndAlso (bFlyUp OrElse playerHero.bFlying) Then
                        ' This timer is used not charge the bubble in the same press

                    Else
                        playerHero.toggleFlight()
                    End If
                End If

                ' With jump up, the timer follows the current time every tick. While the key is
                ' held, the elapsed time is therefore the hold length. Example: a 0.5 s hold while
                ' flying passes 0.2 s and calls startChargeSupersonic every tick; on release flyUp
                ' sees 0.5 > 0.2 and flight stays on.
                If Not jumpKey() Then
                    ' The supersonic cancel flag lasts only for the current jump press.
                    playerHero.bCancelNextChargeSupersonic = False
                    chargingAttackTimer = Now
                Else
                    chargingJumpSeconds = Now.Subtract(chargingAttackTimer).TotalMilliseconds / 1000
                    ' On foot and not sprinting, a hold charges flight from the first tick.
                    ' Flying, sprinting or at sprintStep 1 or more, it charges supersonic only
                    ' after 0.2 s.
                    If Not bFlyUp AndAlso Not (playerHero.bFlying OrElse playerHero.sprintStep >= 1) Then

                        playerHero.chargeFlight()
                    ElseIf chargingJumpSeconds > 0.2 Then

                        playerHero.startChargeSupersonic()
                    End If
                End If


                If bFlyFwd Then
                    playerHero.timerSprinting = Now
                End If

                ' Each fresh sprint press raises the sprint speed one step; holding sprint does
                ' not repeat it.
                If sprintSpeedUp() Then
                    playerHero.incSprintSpeed()
                End If


                ' Each press of the context key moves to the next mode, skipping melee. Values
                ' above 5 wrap to wind, and the result is saved as lastAttackMode and shown as a
                ' subtitle.
                If changeAttackMode() Then
                    playerHero.attackMode += 1

                    If playerHero.attackMode = THero.TAttackMode.melee Then
                        playerHero.attackMode += 1
                    End If
                    If playerHero.attackMode > 5 Then
                        playerHero.attackMode = THero.TAttackMode.wind
                    End If
                    playerHero.lastAttackMode = playerHero.attackMode
                    UI.ShowSubtitle("Special Attack mode: " & attackModeToString(playerHero.attackMode))
                End If


                ' toggle vision mode

                If changeVisionMode() Then
                    playerHero.toogleVisionMode(THero.TVisionMode.normal)

                End If


                'toogle slomo
                If bController Then
                    If isButtonJustPressed(controls.INPUT_CELLPHONE_DOWN, False) Then
                        bPressOne = Not bPressOne
                    End If
                Else
                    bPressOne = False
                End If


                ' Slow motion is refused while any carry sequence is mid-way: thrown steps 1 to 4,
                ' lift 1 to 5, grab 1 to 3 and smash 1 to 6. Pressing during one of them also
                ' restores normal speed through the ElseIf branch.
                If (bFreezeCtrls OrElse bPressOne) AndAlso ((playerHero.thrownEntStep > 4 OrElse playerHero.thrownEntStep < 1) AndAlso (playerHero.liftEntityStep < 1 OrElse playerHero.liftEntityStep > 5) AndAlso (playerHero.grabPedStep < 1 OrElse playerHero.grabPedStep > 3) AndAlso (playerHero.groundSmashAttack.attackStep < 1 OrElse playerHero.groundSmashAttack.attackStep > 6)) Then
                    Game.TimeScale = 0.2
                    bPauseAction = True
                    playerHero.bSlowMo = True
                ElseIf bPauseAction Then
                    bPauseAction = False
                    Game.TimeScale = 1.0
                    playerHero.bSlowMo = False
                End If

                ' lift ent or grab ped

                If Not Exists(playerHero.liftedEntity) AndAlso Not Exists(playerHero.grabbedPed) Then
                    Dim dir As Vector3 = GameplayCamera.Direction
                    ' A 0.15 m capsule cast 5 m along the camera direction from the player,
                    ' ignoring the player, finds what is directly in front.
                    Dim ray As RaycastResult = World.RaycastCapsule(Game.Player.Character.Position, Game.Player.Character.Position + dir * 5, 0.15, IntersectOptions.Everything, Game.Player.Character)
                    Dim npcDirEntity As Entity = ray.HitEntity
                    If Not Exists(npcDirEntity) Then
                        ' If the cast hits nothing, the periodic target is used, but only within 5
                        ' m.
                        npcDirEntity = targEnt
                        If Exists(npcDirEntity) AndAlso npcDirEntity.Position.DistanceTo(Game.Player.Character.Position) > 5 Then
                            npcDirEntity = Nothing
                        End If
                    End If
                    If Exists(npcDirEntity) AndAlso isGroupOrHorse(npcDirEntity) Then
                        npcDirEntity = Nothing
                    End If

                    If Exists(npcDirEntity) Then
                        Dim bVeh As Boolean = isVehicle(npcDirEntity)

                        If bVeh OrElse isPed(npcDirEntity) Then
                            ' A close-range pick overrides the periodic target, so attacks also
                            ' aim at it this tick.
                            targEnt = npcDirEntity

                            Dim posDrawText As PointF = New PointF(0.425, 0.95)
                            Dim stringKey As String = "T"
                            If bController Then
                                stringKey = "Left Trigger"
                            End If

                            If bVeh Then
                                drawTextWithRect("Press " & stringKey & " to lift this vehicle", posDrawText.X, posDrawText.Y, 0.75, 0.01)
                            Else
                                drawTextWithRect("Press " & stringKey & " to grab this person", posDrawText.X, posDrawText.Y, 0.75, 0.0045)

                            End If

                            ' Grabbing needs the key held, while release below needs a fresh press
                            ' of the same key; the key held on from that press grabs nothing.
                            ' Release always calls both releaseGrabbedPed and leaveLiftedEntity.
                            If grabEntityKey() AndAlso Not bGrabKeyHeldFromDrop Then
                                ' The same liftEntity call handles both vehicles and peds.
                                playerHero.liftEntity(targEnt)
                            End If
                        End If

                    End If
                Else
                    If leaveEntityKey() Then
                        playerHero.releaseGrabbedPed()
                        playerHero.leaveLiftedEntity()
                        bGrabKeyHeldFromDrop = True
                    End If
                End If
                ' The block clears only when the grab key is up, so a drop followed by a
                ' still-held key never re-grabs.
                If Not grabEntityKey() Then bGrabKeyHeldFromDrop = False
                '###############################################################################################################
                '###################################################### FIN BUTTONS ############################################
                '###############################################################################################################
            Else
                ' Runs once after powers are lost, at most every 500 ticks' worth of setting, and
                ' undoes the pain-audio and lock-on changes made while powered.
                If bRunCamTick Then
                    bRunCamTick = False

                    Native.Function.Call(Hash.DISABLE_PED_PAIN_AUDIO, Game.Player.Character, False)
                    Native.Function.Call(Hash.SET_PLAYER_LOCKON, Game.Player, True)
                End If
                deactivateCam()
            End If

        End If
    End Sub


    ''' <summary>
    ''' Deals damage through the APPLY_DAMAGE_TO_PED native with its armour-first flag set. It plays
    ''' one of two punch pain sounds with even odds, optionally spawns a blood effect offset from
    ''' the head bone, and plays a pain facial animation.
    ''' </summary>
    Private Shared Sub punchPed(p As Ped, damage As Integer, Optional bEfx As Boolean = True, Optional impactPoint As Vector3 = Nothing)

        ' Passing False re-enables pain audio so the chosen pain sound can be heard.
        Native.Function.Call(Hash.DISABLE_PED_PAIN_AUDIO, p, False)

        If rndGen.NextDouble() < 0.5 Then
            playPainSound(p, TPainType.pain_punch_3)
        Else
            playPainSound(p, TPainType.pain_punch_1)
        End If
        Native.Function.Call(Hash.APPLY_DAMAGE_TO_PED, p, damage, True)
        If bEfx Then
            ptfx_triggerOnPedBone(p, Bone.SKEL_Head, "ent_brk_blood", "core", New Vector3(0, 0.15, 0), New Vector3(-45, 0, 0), 1.0, 1.0)
        End If

        Native.Function.Call(Hash.PLAY_FACIAL_ANIM, p, "pain_4", "facials@p_m_zero@base")
    End Sub


    ''' <summary>
    ''' Cop handling runs only at wanted level 3 or more. Lists refresh when npcs is empty or when
    ''' iTickCounter is a multiple of 1000.
    ''' </summary>
    Private Sub handleFriendAI()
        If Not Game.Player.WantedLevel >= 3 Then
            Return
        End If
        If npcs.Count = 0 OrElse iTickCounter Mod 1000 = 0 Then
            ' Only one entry is dropped per refresh, so a list can stay above 50 for several
            ' refreshes.
            If npcs.Count > 50 Then
                npcs.RemoveAt(0)
            End If
            If nonConsciousNpcs.Count > 50 Then
                nonConsciousNpcs.RemoveAt(0)
            End If

            ' Iterating backwards keeps RemoveAt from skipping the next index. The throw routes
            ' dead peds to the same Catch that removes peds whose access fails.
            For i As Integer = npcs.Count - 1 To 0 Step -1

                Try
                    If Not Exists(npcs(i)) OrElse Not npcs(i).IsAlive Then
                        Throw New Exception("dead")
                    End If

                Catch ex As Exception
                    npcs.RemoveAt(i)
                End Try

            Next

            For iCn As Integer = nonConsciousNpcs.Count - 1 To 0 Step -1

                Try
                    If Not Exists(nonConsciousNpcs(iCn)) OrElse Not nonConsciousNpcs(iCn).IsAlive Then
                        Throw New Exception("dead")
                    End If

                Catch ex As Exception
                    nonConsciousNpcs.RemoveAt(iCn)
                End Try

            Next

            ' Candidates come from within 100 m of the gameplay camera, not the player.
            Dim arr As Ped() = World.GetNearbyPeds(GameplayCamera.Position, 100.0F)


            For i As Integer = 0 To arr.Length - 1
                Dim n As Ped = arr(i)

                Try
                    If Exists(n) AndAlso n.IsAlive AndAlso isCop(n) AndAlso
                        Not pedListContains(nonConsciousNpcs, n.Handle) AndAlso
                        Not pedListContains(npcs, n.Handle) Then

                        ' The first three cops always go to npcs; after that each new cop has a
                        ' 20% chance. Example: with two in npcs the next is added, with three it
                        ' is usually sent to nonConsciousNpcs.
                        If rndGen.NextDouble() < 0.2 OrElse npcs.Count < 3 Then
                            npcs.Add(n)
                        Else
                            nonConsciousNpcs.Add(n)
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next


            updateHumanCops()
        End If

        ' Only cops in npcs are armed, and only once they are already shooting. A ShootObj shot is
        ' created only when the current weapon is a railgun with ammo left; otherwise the railgun
        ' is given first.
        For Each guy As Ped In npcs
            Try
                If Exists(guy) Then
                    If guy.IsShooting Then
                        ' Both branches give the railgun with 1000 ammo and equip it; only a
                        ' shooter already holding a loaded railgun also gets a ShootObj.
                        If guy.Weapons.Current.Hash = WeaponHash.Railgun AndAlso guy.Weapons.Current.Ammo <> 0 Then
                            guy.Weapons.Give(WeaponHash.Railgun, 1000, True, True)
                            Dim shoot As ShootObj = New ShootObj(guy)
                        Else
                            guy.Weapons.Give(WeaponHash.Railgun, 1000, True, True)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

    End Sub

    Private Function meleeAttack() As Boolean
        Return isButtonJustPressed(controls.INPUT_MELEE_ATTACK_LIGHT, False)
    End Function

    Private Function changeVisionMode() As Boolean
        If Not bController Then
            Return isButtonJustPressed(controls.INPUT_VEH_DUCK, False)
        End If
        Return isButtonJustPressed(controls.INPUT_DETONATE, False)
    End Function

    Private Function changeAttackMode() As Boolean
        Return isButtonJustPressed(controls.INPUT_CONTEXT, False)
    End Function

    Private Function sprintSpeedUp() As Boolean
        Return isButtonJustPressed(controls.INPUT_SPRINT, False)
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, this passes True to isButtonJustPressed; mainTick treats it as
    ''' the jump release.
    ''' </summary>
    Private Function flyUp() As Boolean
        Return isButtonJustPressed(controls.INPUT_JUMP, True)
    End Function

    ''' <summary>
    ''' The grab needs the key held, while leaveEntityKey needs a fresh press of that same binding.
    ''' </summary>
    Private Function grabEntityKey() As Boolean
        If Not bController Then
            Return isButtonPressed(controls.INPUT_REPLAY_TOOLS)

        End If
        Return isButtonPressed(controls.INPUT_AIM)
    End Function

    Private Function leaveEntityKey() As Boolean
        If Not bController Then
            Return isButtonJustPressed(controls.INPUT_REPLAY_TOOLS, False)
        End If
        Return isButtonJustPressed(controls.INPUT_AIM, False)
    End Function

    Private Function groundSmash() As Boolean
        Return isButtonJustPressed(controls.INPUT_COVER, False)
    End Function

    Private Function keepLaseAttack() As Boolean
        Return isButtonPressed(controls.INPUT_ATTACK)
    End Function

    ''' <summary>
    ''' Keyboard slow motion while aim is held; on a controller aim is the grab key, so this returns
    ''' False there.
    ''' </summary>
    Private Function keepFreeze() As Boolean
        If Not bController Then
            Return isButtonPressed(controls.INPUT_AIM)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Keyboard only; a controller never freezes the look direction.
    ''' </summary>
    Private Function lookBack() As Boolean
        If Not bController Then
            Return isButtonPressed(controls.INPUT_LOOK_BEHIND)
        End If
        Return False
    End Function

    Private Function jumpKey() As Boolean
        Return isButtonPressed(controls.INPUT_JUMP)
    End Function

    ''' <summary>
    ''' Sprint held; mainTick uses it as the fly-up signal.
    ''' </summary>
    Private Function run() As Boolean
        Return isButtonPressed(controls.INPUT_SPRINT)
    End Function

    Private Function flyForward() As Boolean
        Return isButtonPressed(controls.INPUT_MOVE_UP_ONLY)
    End Function

    Private Function flyBackward() As Boolean
        Return isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY)
    End Function

    Private Function flyLeft() As Boolean
        Return isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY)
    End Function

    Private Function flyRight() As Boolean
        Return isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY)
    End Function

    ''' <summary>
    ''' Keyboard only; descending with a controller is not read here.
    ''' </summary>
    Private Function flyDown() As Boolean
        If Not bController Then
            Return isButtonPressed(controls.INPUT_DUCK)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Candidates are rebuilt when iTickCounter is a multiple of 500. They are peds within 50 m in
    ''' the player's room, excluding the player, dead peds and the lifted entity, plus vehicles
    ''' within 50 m of a point 25 m ahead along the look direction.
    ''' </summary>
    Private Sub handlerNearbyNpcs()
        If iTickCounter Mod 500 = 0 Then

            ' The list is cleared and rebuilt only on this cycle, so between rebuilds it can hold
            ' entities that have since died or left.
            nearbyEntities.Clear()
            Dim arr As Ped() = World.GetNearbyPeds(Game.Player.Character.Position, 50)
            For i As Integer = 0 To arr.Length - 1
                Dim n As Ped = arr(i)

                Try
                    ' Peds in another interior room than the player are skipped, as are the player
                    ' and the lifted entity.
                    If Exists(n) AndAlso n.Handle <> Game.Player.Character.Handle AndAlso n.IsAlive AndAlso Not (Exists(playerHero.liftedEntity) AndAlso playerHero.liftedEntity.Handle = n.Handle) AndAlso
                        getRoomOfEntity(n) = getRoomOfEntity(Game.Player.Character) Then


                        nearbyEntities.Add(n)
                    End If
                Catch ex As Exception

                End Try


            Next

            ' The vehicle search is centred 25 m ahead along the look direction, so it reaches up
            ' to about 75 m in front.
            Dim arrVeh As Vehicle() = World.GetNearbyVehicles(Game.Player.Character.Position + getPlayerForwardVector() * 25.0F, 50)
            For iv As Integer = 0 To arrVeh.Length - 1
                Dim veh As Vehicle = arrVeh(iv)
                Try
                    If Exists(veh) AndAlso Not (Exists(playerHero.liftedEntity) AndAlso playerHero.liftedEntity.Handle = veh.Handle) AndAlso getRoomOfEntity(veh) = getRoomOfEntity(Game.Player.Character) Then

                        nearbyEntities.Add(veh)
                    End If
                Catch ex As Exception

                End Try
            Next


        End If

        ' Retargeting runs when iTickCounter is a multiple of 100. It uses the auxiliary camera
        ' when active, otherwise the gameplay camera.
        If iTickCounter Mod 100 = 0 Then


            Dim origCam As Vector3 = GameplayCamera.Position
            Dim cameraDir As Vector3 = GameplayCamera.Direction
            If Not camAux Is Nothing AndAlso camAux.IsActive Then
                origCam = camAux.Position
                cameraDir = camAux.Direction
            End If
            ' Handles of held entities are passed to getTargetedEntity so they are not picked.
            Dim listTargetEnt As List(Of Integer) = New List(Of Integer)


            If Exists(playerHero.liftedEntity) Then
                listTargetEnt.Add(playerHero.liftedEntity.Handle)
            End If

            If Exists(playerHero.grabbedPed) Then
                listTargetEnt.Add(playerHero.grabbedPed.Handle)
            End If

            If Exists(playerHero.grabPedEntAux) Then
                listTargetEnt.Add(playerHero.grabPedEntAux.Handle)
            End If


            ' Two passes over nearbyEntities with different flag sets. If both fail, a 100 m ray
            ' from the camera (starting 1 m ahead) is cast, and a hit on an object is rejected.
            targEnt = getTargetedEntity(Of Entity)(nearbyEntities, 3,
                                                True, False, True, listTargetEnt, True, origCam, cameraDir, False)
            If Not Exists(targEnt) Then
                targEnt = getTargetedEntity(Of Entity)(nearbyEntities, 3,
                                              True, True, False, listTargetEnt, True, origCam, cameraDir, False)
            End If
            If Not Exists(targEnt) Then
                Dim ray As RaycastResult = World.Raycast(getCamAuxPos() + getPlayerForwardVector() * 1.0F, getCamAuxPos() + getPlayerForwardVector() * 100, IntersectOptions.Everything, Game.Player.Character)
                targEnt = ray.HitEntity
                If Exists(targEnt) AndAlso isObject(targEnt) Then
                    targEnt = Nothing
                End If
            End If


            ' The target is cleared if it is a held entity or is attached to one, covering hits
            ' from the raycast fallback.
            If Exists(targEnt) Then
                If Exists(playerHero.liftedEntity) AndAlso (listTargetEnt.Contains(targEnt.Handle) OrElse targEnt.IsAttachedTo(playerHero.liftedEntity)) Then
                    targEnt = Nothing
                ElseIf Exists(playerHero.grabbedPed) AndAlso (listTargetEnt.Contains(targEnt.Handle) OrElse targEnt.IsAttachedTo(playerHero.grabbedPed)) Then
                    targEnt = Nothing
                ElseIf Exists(playerHero.grabPedEntAux) AndAlso (listTargetEnt.Contains(targEnt.Handle) OrElse targEnt.IsAttachedTo(playerHero.grabPedEntAux)) Then
                    targEnt = Nothing
                End If

            End If
        End If

        ' The marker is drawn every tick, although the target changes only every 100 ticks or on a
        ' close-range pick.
        If Exists(targEnt) Then
            drawTargetIndicatorV2(targEnt, 1.0, MarkerType.UpsideDownCone, 200, 0, 0, 150)
        End If

    End Sub


    ''' <summary>
    ''' Any mode not listed, including values the wrap logic produces, shows as None.
    ''' </summary>
    Private Function attackModeToString(mod1 As THero.TAttackMode) As String
        If mod1 = THero.TAttackMode.laser Then
            Return "Heat vision"
        ElseIf mod1 = THero.TAttackMode.laserBlast Then
            Return "Heat vision blast"
        ElseIf mod1 = THero.TAttackMode.melee Then
            Return "Melee attacks"
        ElseIf mod1 = THero.TAttackMode.wind Then
            Return "Wind blow"
        ElseIf mod1 = THero.TAttackMode.freeze Then
            Return "Freeze wind"
        End If
        Return "None"
    End Function

    ''' <summary>
    ''' Runs every powered tick. Jump and context are the flight and attack-mode keys; attack and
    ''' melee are touched only when unarmed, since they drive heat vision and punches then. Lock-on
    ''' is turned off here and restored by mainTick once powers are gone.
    ''' </summary>
    Private Sub hideControls()
        If bMelee Then
            toggleControl(controls.INPUT_ATTACK, False)
            toggleControl(controls.INPUT_MELEE_ATTACK_LIGHT, False)
        End If
        toggleControl(controls.INPUT_CONTEXT, False)
        toggleControl(controls.INPUT_JUMP, False)

        Native.Function.Call(Hash.SET_PLAYER_LOCKON, Game.Player, False)

    End Sub



    ''' <summary>
    ''' Falls back to the gameplay camera when the auxiliary camera has not been created.
    ''' </summary>
    Private Function getCamAuxPos() As Vector3
        If Not camAux Is Nothing Then
            Return camAux.Position
        Else
            Return GameplayCamera.Position
        End If
    End Function

    Private lastLookBackButtonTime As Date

    ''' <summary>
    ''' While look-back is held, and for 400 ms after it is released, the stored direction is
    ''' returned unchanged. Otherwise it follows the auxiliary camera when flying with one, or else
    ''' the gameplay camera.
    ''' </summary>
    Private Function getPlayerForwardVector() As Vector3
        If lookBack() Then
            lastLookBackButtonTime = Now
        End If
        If Now.Subtract(lastLookBackButtonTime).TotalMilliseconds > 400 Then
            If playerHero.bFlying AndAlso Not camAux Is Nothing Then
                lastLookDirection = camAux.Direction
            Else
                lastLookDirection = GameplayCamera.Direction
            End If

        End If
        Return lastLookDirection

    End Function

    ''' <summary>
    ''' Turns powers on when playerHero is Nothing and off otherwise. Turning on needs a non-Nothing
    ''' suit and the player on foot; it equips the suit, registers the hero in listSuper and briefly
    ''' plays a charge sound. Turning off unregisters and removes the hero, and calls refreshPlayer
    ''' only if slow motion or a charge was active. It then strips the suit, restores ambient,
    ''' gesture and viseme animation and all IK, and stops three screen effects.
    ''' </summary>
    Private Sub togglePowers(st As TSuit)
        If playerHero Is Nothing Then
            If Exists(Game.Player.Character.CurrentVehicle) Then
                UI.ShowSubtitle("Can't toggle powers while in a vehicle...", 5000)
                Return
            End If
            suit = st
            suit.equip(Game.Player.Character, False, True, True)
            playerHero = New THero(Game.Player.Character, suit)
            listSuper.Add(playerHero)
            Dim sound As THelper.T3DSoundPlayer = play3DSound(soundsPath & "flightCharge.mp3", Game.Player.Character, False, 0.1, 150.0)
            Wait(10)
            sound.stopPlay()
        Else
            listSuper.Remove(playerHero)
            playerHero.remove(False)
            playerHero = Nothing
            If bPauseAction OrElse bChargingAttack Then refreshPlayer()
            suit.removeSuitParts(True, True)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_ARM_IK, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_TORSO_IK, Game.Player.Character, True)
            Native.Function.Call(Hash.SET_PED_CAN_HEAD_IK, Game.Player.Character, True)
            stopScreenEffect("RaceTurbo")
            stopScreenEffect("MP_Celeb_Preload_Fade")
            stopScreenEffect("FocusIn")
        End If
    End Sub

    ''' <summary>
    ''' Scans listSuper and matches by handle, so only registered heroes flagged as enemy or killer
    ''' count.
    ''' </summary>
    Private Shared Function isEnemyOrKiller(p As Ped) As Boolean
        For Each ability As THero In listSuper
            If (ability.bEnemy OrElse ability.bKiller) AndAlso Exists(ability.user) AndAlso ability.user.Handle = p.Handle Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
