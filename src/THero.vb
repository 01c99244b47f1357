' Adds shared helpers and two nested classes to the Superman script: ShootObj for short-lived
' laser shots fired from a ped's weapon, and THero for a superpowered ped with its eye and cape
' props. All shots share one hidden, frozen anchor prop (effectsProp), made lazily 50 units below
' the world origin. Each shot's invisible carrier prop is attached to that anchor at an offset, so
' a shot is moved by re-attaching it at a new offset. A shot registers itself in listCopShots, and
' each tick advances it and raycasts until it hits a hero or times out. It then returns its
' carrier to copShotPropPool for the next shot to reuse.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script
    ''' <summary>
    ''' effectsProp is the single anchor shared by every shot. helperPropModel is the model used to
    ''' create that anchor and each hero's two eye props.
    ''' </summary>
    Private Shared effectsProp As Prop, helperPropModel As Model


#Region "FLASH enemies"
    ''' <summary>
    ''' True only when the entity is the ped of a registered ally. Entities not in listSuper, or whose ped
    ''' no longer exists, give False.
    ''' </summary>
    Private Shared Function isAlly(ByVal ent As Entity) As Boolean
        ' Matching on Handle finds the same game entity even when a different wrapper object
        ' refers to it. The Exists check comes first, so a deleted ally ped is never read.
        ' ent.Handle is only read once a live ally is reached, so ent may be Nothing only when
        ' there is no such ally.
        For Each c As THero In listSuper
            If c.bAlly AndAlso Exists(c.user) AndAlso c.user.Handle = ent.Handle Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' While bDontUseScreenEffects is set, screen effects are never started.
    ''' </summary>
    Private Shared Sub startScreenEffect(ByVal effectName As String, ByVal duration As Integer, ByVal looped As Boolean)
        If Not bDontUseScreenEffects Then Native.Function.Call(Hash._START_SCREEN_EFFECT, effectName, duration, looped)
    End Sub


    ''' <summary>
    ''' Mirrors startScreenEffect: while bDontUseScreenEffects is set, nothing is stopped either.
    ''' </summary>
    Private Shared Sub stopScreenEffect(ByVal effectName As String)
        If Not bDontUseScreenEffects Then Native.Function.Call(Hash._STOP_SCREEN_EFFECT, effectName)
    End Sub

    ''' <summary>
    ''' Creates the anchor on first use, or again if it no longer exists, and reports whether it
    ''' exists afterwards. WorldDown * 50 places it at (0, 0, -50).
    ''' </summary>
    Private Shared Function ensureEffectsProp() As Boolean
        If Not Exists(Superman.effectsProp) Then
            Superman.effectsProp = World.CreateProp(Superman.helperPropModel, Vector3.WorldDown * 50.0F, False, False)
            ' Yields one frame so the new prop can be configured. Any caller may therefore span
            ' frames.
            Script.Wait(0)
            If Exists(Superman.effectsProp) Then
                ' Freezing and then setting the position again pins the anchor exactly at (0, 0,
                ' -50), with zero rotation, no collision and no visibility.
                Superman.effectsProp.FreezePosition = True
                Superman.effectsProp.Position = Vector3.WorldDown * 50.0F
                Superman.effectsProp.Rotation = Vector3.Zero
                setCollision(Superman.effectsProp, False, True)
                Superman.effectsProp.IsVisible = False
            End If
        End If
        ' Returns False when creation failed. The ShootObj constructor then exits before
        ' registering the shot.
        Return Exists(Superman.effectsProp)
    End Function

    ''' <summary>
    ''' A single laser shot. It lives in Superman.listCopShots until it hits something or 1000 ms pass.
    ''' </summary>
    Private Class ShootObj
        Private shotPos, shotDir As Vector3
        Private shotPtfx As List(Of Integer) = New List(Of Integer)
        Private shotStartTime As Date
        Private gunProp As Prop = Nothing
        Private shooterPed As Ped = Nothing
        Private shotProp As Prop = Nothing


        Public Sub New(ByVal pShooter As Ped)
            ' Shots are attached to the anchor (made on first use), so none can be made without it.
            If Not Superman.ensureEffectsProp() Then Exit Sub
            shooterPed = pShooter
            ' Looks within 1.0 unit of the shooter for a prop that is attached to the shooter and
            ' has the current weapon's model. Exceptions for individual props, such as a ped with
            ' no weapon model, are swallowed so the search continues.
            Dim nearbyProps() As Prop = World.GetNearbyProps(shooterPed.Position, 1.0F)
            For i As Integer = 0 To nearbyProps.Length - 1
                Dim c As Prop = nearbyProps(i)
                Try
                    If Exists(c) AndAlso (c.Model.Hash = shooterPed.Weapons.Current.Model.Hash AndAlso c.IsAttachedTo(shooterPed)) Then
                        gunProp = c
                        Exit For
                    End If
                Catch
                End Try
            Next
            ' Without a weapon prop the constructor returns early. The object is never added to
            ' listCopShots, so it is never ticked.
            If Not Exists(gunProp) Then Exit Sub
            shotPos = gunProp.Position
            ' Carriers returned by finished shots are reused first. A new carrier is only created,
            ' as a copy of the weapon model, when the pool is empty.
            If Superman.copShotPropPool.Count > 0 Then
                shotProp = Superman.copShotPropPool(0)
                Superman.copShotPropPool.RemoveAt(0)
            Else
                shotProp = World.CreateProp(gunProp.Model, getCreationPos(15, 15), False, False)
                Script.Wait(0)
            End If
            If Not Exists(shotProp) Then Exit Sub
            shotProp.IsVisible = False
            ' Because the anchor is frozen at a fixed spot, attaching at the anchor-relative
            ' offset of shotPos puts the carrier at shotPos in world space.
            shotProp.AttachTo(Superman.effectsProp, 0, Superman.effectsProp.GetOffsetFromWorldCoords(shotPos), Vector3.Zero)
            ' The starting direction is the unit vector from the weapon prop's origin along its
            ' local right axis. A fixed tilt of -2.8 on X and 3.0 on Z is added to the matching
            ' rotation before converting back to the direction shotDir.
            Dim v3Rot As Vector3 = THelper.directionToRotation(Vector3.Normalize(gunProp.GetOffsetInWorldCoords(Vector3.RelativeRight) - gunProp.GetOffsetInWorldCoords(Vector3.Zero)), 0)
            Dim v3RotFin As Vector3 = v3Rot + New Vector3(-2.8F, 0.0F, 3.0F)
            shotDir = THelper.RotationToDirection(v3RotFin)
            ' The shot is registered before its effects start. tick relies on shotPtfx indices 0,
            ' 1 and 2 holding the three effects added below, each recoloured to pure green (0,
            ' 255, 0).
            Superman.listCopShots.Add(Me)
            Dim strength As Double = 0.08
            shotPtfx.Add(ptfx_startOnEntity(shotProp, "proj_laser_player", "core", Vector3.Zero, Vector3.Zero, strength, 1))
            ptfx_setColor(shotPtfx(shotPtfx.Count - 1), 0, 255, 0)
            shotPtfx.Add(ptfx_startOnEntity(shotProp, "scr_trev2_flare_L", "scr_trevor2", Vector3.Zero, Vector3.Zero, 0.25, 1))
            ptfx_setColor(shotPtfx(shotPtfx.Count - 1), 0, 255, 0)
            shotPtfx.Add(ptfx_startOnEntity(shotProp, "scr_trev2_flare_L", "scr_trevor2", Vector3.Zero, Vector3.Zero, strength, 1))
            ptfx_setColor(shotPtfx(shotPtfx.Count - 1), 0, 255, 0)
            ' The start time is set last, and tick measures the shot's age from here.
            shotStartTime = Now


        End Sub
        Sub tick()
            Try
                ' The age in milliseconds decides whether the shot keeps flying (under 1000) or
                ' retires.
                Dim spent As Double = Now.Subtract(shotStartTime).TotalMilliseconds
                If spent < 1000 Then
                    ' The shot moves 2 units per tick along shotDir. Its speed depends on frame rate.
                    shotPos += shotDir * 2.0F
                    ' v3Dir is the sideways spread axis: shotDir plus the heading-90 direction,
                    ' not normalized.
                    Dim v3Dir As Vector3 = shotDir + THelper.HeadingToDirection(90)
                    Dim i2 As Integer = 2
                    ' The spread grows linearly with age. At 500 ms fSpentPerc is 0.5 and i2 is 2,
                    ' so the outer effects and rays sit at ±v3Dir * 1.0 from the centre, reaching
                    ' ±2 just before 1000 ms.
                    Dim fSpentPerc As Double = spent / 1000

                    ' Effects 0 and 2 are pushed out symmetrically on either side, while effect 1
                    ' stays at the carrier's centre.
                    ptfx_setOffset(shotPtfx(0), shotProp.GetOffsetFromWorldCoords(shotProp.Position + v3Dir * CSng(fSpentPerc) * CSng(i2)), Vector3.Zero)
                    ptfx_setOffset(shotPtfx(1), Vector3.Zero, Vector3.Zero)
                    ptfx_setOffset(shotPtfx(2), shotProp.GetOffsetFromWorldCoords(shotProp.Position + v3Dir * CSng(fSpentPerc) * CSng(i2 * -1)), Vector3.Zero)

                    ' Re-attaching at the new offset is what actually moves the carrier to the
                    ' advanced shotPos.
                    shotProp.AttachTo(Superman.effectsProp, 0, Superman.effectsProp.GetOffsetFromWorldCoords(shotPos), Vector3.Zero)
                    ' Three parallel rays, left, centre and right, cover the widened beam. The
                    ' weapon prop gunProp is ignored.
                    For i As Short = -1 To 1
                        ' Each ray starts at shotPos shifted sideways by i * 2 * fSpentPerc *
                        ' v3Dir and spans one shotDir length forward, so the three rays sweep the
                        ' current width of the beam.
                        Dim rRay As RaycastResult = World.Raycast(shotPos + (v3Dir * CSng(fSpentPerc) * CSng(i2 * i)), shotPos + shotDir + (v3Dir * CSng(fSpentPerc) * CSng(i2 * i)), IntersectOptions.Everything, gunProp)
                        ' The shooter's last weapon impact point is read again for every ray. Any
                        ' non-zero value counts as a possible hit even when the ray itself hit
                        ' nothing.
                        Dim v3Impact As Vector3 = shooterPed.getLastWeaponImpactCoords()
                        If rRay.DitHitAnything OrElse v3Impact <> Vector3.Zero Then
                            For Each target As THero In Superman.listSuper
                                ' AndAlso binds tighter than OrElse, so a live hero counts as hit
                                ' if the ray hit its ped or the impact point lies within 1.0 unit
                                ' of it.
                                If Exists(target.user) AndAlso (Exists(rRay.HitEntity) AndAlso target.user.Handle = rRay.HitEntity.Handle OrElse v3Impact.DistanceTo(target.user.Position) < 1.0F) Then
                                    ' The damage is 10% of the target's max health; for example, a
                                    ' max of 5000 gives 500.
                                    Superman.punchPed(target.user, CInt(target.user.MaxHealth * 0.1), True, shooterPed.Position)

                                    Superman.shootEntityWithBullet(target.user, shooterPed)
                                    target.user.ApplyForce(shotDir * 15.0F, Vector3.WorldNorth)
                                    ' The throw serves as an early exit into the Catch cleanup, so
                                    ' a shot damages only the first hero it finds and then
                                    ' retires.
                                    Throw New Exception("hit")
                                End If
                            Next
                        End If
                    Next
                Else
                    ' Reaching 1000 ms retires the shot through the same cleanup path.
                    Throw New Exception("done")
                End If
            Catch ex As Exception
                ' Any exception, expected or not, retires the shot. A live carrier goes back to
                ' the pool hidden and attached at the anchor's origin.
                If Exists(shotProp) Then
                    Superman.copShotPropPool.Add(shotProp)
                    shotProp.IsVisible = False
                    shotProp.AttachTo(Superman.effectsProp, 0)
                End If
                For Each pID As Integer In shotPtfx
                    ' Handles equal to -1 are skipped, and every other effect is stopped.
                    If pID <> -1 Then ptfx_stop(pID)
                Next
                ' The shot is taken out of listCopShots, the list it joined in the constructor.
                Superman.listCopShots.Remove(Me)
            End Try
        End Sub
    End Class

    Partial Private Class THero

#Region "variables"

        ''' <summary>
        ''' bPlayer is set in the constructor by comparing Handles with the player's character. It
        ''' decides whether remove deletes or keeps the ped.
        ''' </summary>
        Public user As Ped = Nothing, bPlayer As Boolean = False
        Private capeProp As Prop = Nothing
        Private capeAnchorProp As Prop = Nothing
        ''' <summary>
        ''' eyeAnchorProp is attached to the head bone, and eyeFxProp is physically attached to
        ''' eyeAnchorProp; both are invisible.
        ''' </summary>
        Private eyeFxProp As Prop = Nothing, eyeAnchorProp As Prop = Nothing
        ''' <summary>
        ''' These values are read from the suit configuration and added to the base eye offset in
        ''' the constructor.
        ''' </summary>
        Private eyeOffsetY As Double = 0, eyeOffsetZ As Double = 0, eyeOffsetX As Double = 0
        ''' <summary>
        ''' remove does not delete these props; updatePropsOnVehicleChange only changes their
        ''' collision.
        ''' </summary>
        Private heroAttachedProps As List(Of Prop) = New List(Of Prop)
        Private onFootState As Short = 0
        Public bEnemy As Boolean = False, bKiller As Boolean = False, bAlly As Boolean = False

        Public AI_Target As Entity = Nothing, AI_TempTarget As Entity = Nothing, AI_VIP As Entity = Nothing

        Private AI_Target_Pos, followOldPos As Vector3
        Private LastDamageAskUser As Date
        ''' <summary>
        ''' An NPC hero's random delay between attacks; its first value is also the max and current
        ''' health in the constructor.
        ''' </summary>
        Private randomDamageDelay As Short = 5000
        Private timerStartDriving As Date
        Private bWantedExpiration As Boolean = False


        Public visionMode As TVisionMode = TVisionMode.normal
        Public defaultXVisionmode As TVisionMode = TVisionMode.v6


        ''' <summary>
        ''' Shared, so a single list serves every hero.
        ''' </summary>
        Private Shared trainListeners As List(Of TrainListener) = New List(Of TrainListener)

        ' ATTACK VARS
        Private loadedEntities As List(Of Entity) = New List(Of Entity)
        Private fadedEntities As List(Of Entity) = New List(Of Entity)
        Public attackMode As TAttackMode = TAttackMode.laser, lastAttackMode As TAttackMode = TAttackMode.laser
        Public liftedEntity As Entity = Nothing, liftEntityStep As Short = 0
        Private liftStartTime As Date
        Public grabbedPed As Ped = Nothing, grabPedStep As Short = 0, grabPedEntAux As Vehicle = Nothing
        ''' <summary>
        ''' The default lift animation, given as a dictionary and clip name pair.
        ''' </summary>
        Private liftAnimDict As String = "ladders", liftAnimName As String = "slide_get_off_bottom"
        Public thrownEntStep As Short = 0
        Private thrownEntTime As Date, throwDir As Vector3
        Private throwHoldStart As Date
        Private throwSoundId As Integer = -1
        Private flungPed As Ped = Nothing
        Private flungPedTime As Date
        Private flungPedHits As List(Of Entity) = New List(Of Entity)
        Private AI_StuckVehicle As Entity = Nothing
        Private AI_StuckTimer As Date

        Private ptfxHandles As List(Of Integer) = New List(Of Integer)
        Private ragdollBlockTime As Date
        Private breathHitEntities As List(Of Entity) = New List(Of Entity)
        Private meleeAttackList As List(Of TMelee) = New List(Of TMelee)
        Private groundMeleeQueue As List(Of TMelee) = New List(Of TMelee)
        Private airMeleeQueue As List(Of TMelee) = New List(Of TMelee)
        Public currentMeleeAttack As TMelee, groundSmashAttack As TMelee = Nothing
        Private meleeChargeCoef As Double = 0, meleeChargeStart As Date
        Private bMeleeChargeStopped As Boolean = True, bMeleeHitStop As Boolean = False, hitStopDuration As Short = 250

        Public bSlowMo As Boolean = False
        Private hitStopStart As Date, bRestoreMeleeAnimSpeed As Boolean = False
        Private bMeleeDashDone As Boolean = False

        Private breathStartTime As Date, breathStep As Short = 0, breathSoundId As Integer = 0
        Private bBreathFreeze As Boolean = False, breathDetachedProps As List(Of Entity) = New List(Of Entity)

        Private bFiringLaser As Boolean = False, laserScaleCoef As Double, bLaserFx As Boolean = False

        Private laserSmokeFx As List(Of Integer) = New List(Of Integer)
        Private bLaserBurst As Boolean = False, laserAttackStep As Short = 0
        Private laserFlareFx As List(Of Integer) = New List(Of Integer)
        Private laserSparksTime As Date, laserSound As T3DSoundPlayer = Nothing
        Private timerAttackSwitch As Date
        Private mpFistTargets As List(Of Vector3) = New List(Of Vector3)
        Private vehHits As List(Of Integer) = New List(Of Integer)
        Private vehHitData As List(Of vehHitDataStruct) = New List(Of vehHitDataStruct)
        Public moveDir As Vector3, timerSprinting As Date
        Private bSuperBoostMoving As Boolean = False, bSprintBoostActive As Boolean = False
        Private animSpeed As Double = 20, minSpeed As Double = 20
        Private maxSpeed As Double = 200
        Public sprintStep As Short = -1
        Private currentBoostSpeed As Double = 4
        Private listTrail As List(Of Integer) = New List(Of Integer)
        Private timerEndSpeedBoost As Date, bTrailsEnding As Boolean = False
        Private timerSpawedDebris As Date, currentRotMod As Double = 0.0


        ' SUPERMAN FLAGS
        Private bSpecialIdle As Boolean = False, bFlightChargeStart As Boolean = True


        ' FLIGHT VARS
        Private flightChargeTime As Date, extraVehicleToThrowFx As Integer = -1, flightChargeSound As T3DSoundPlayer = Nothing
        Public flightChargeAmount As Double = 0.0
        Private bChargingFlight As Boolean = False
        Public bChargingSupersonic As Boolean = False
        Private flightChargeSupersonicStep As Short = 0
        Public bCancelNextChargeSupersonic As Boolean = False
        Private bIgnoreNextToggle As Boolean = False, bCancelNextLoopAnimationCheck As Boolean = False, standLegTimeCoef As Double = 0.0, standLegTimeStep As Short = 1, standLegTimeTempCoef As Double = 0.0, standLegSpeedStep As Short = 1, standLegSpeedCoef As Double = 0.00025
        Private airFistTimeCoef As Double = 0.0, currentSpeed As Double = 0.0
        Public flightRotExtra As Vector3
        Public flightVel As Vector3
        Public flightTempVel As Vector3
        Public timerKeepFlightTempVel As Date
        Public flightTempSideCoef As Double
        Public timerKeepFlightTempSideCoef As Date
        Public flightCoef As Double = 0.0
        Public timerMovingLeft As Date
        Public timerMovingRight As Date
        Private flightStep As Short = 0, flightPrevStep As Short = 0, flightPrevAngle As Double, minSupersonicSpeed As Short = 200, bSupersonic As Boolean = False, maxNormalFlightSpeed As Short = 80
        Private supersonicStartTime As Date, bSupersonicFx As Boolean = False, supersonicMaxSpeedCoef As Double = 1.1

        ' PTFX VARS
        Private supersonicTrailFx As List(Of Integer) = New List(Of Integer), supersonicTrailFx2 As List(Of Integer) = New List(Of Integer)


        Private timerSupersonicTrail As Date

#End Region
#Region "constructor"
        ''' <summary>
        ''' Compares Handles to decide whether the ped is the player's character, then applies the
        ''' muscle clipset to the ped.
        ''' </summary>
        Public Sub New(ByVal pUser As Ped, ByVal suit As TSuitClass.TSuit)
            user = pUser
            bPlayer = (user.Handle = Game.Player.Character.Handle)
            requestPedMovementClipset("move_m@muscle@a")
            setPedMovementClipset(user, "move_m@muscle@a", 1)
            ' Objects of the helper model within 1.2 units of the ped are cleared before the two
            ' eye props are created.
            clearObjects(helperPropModel, user.Position, 1.2, Nothing)
            eyeFxProp = World.CreateProp(helperPropModel, getCreationPos(15, 15), False, False)
            eyeAnchorProp = World.CreateProp(helperPropModel, getCreationPos(15, 15), False, False)
            Script.Wait(0)
            ' NPC heroes get a blip here, before the eye props are checked.
            If Not bPlayer Then user.AddBlip()
            If Not Exists(eyeFxProp) OrElse Not Exists(eyeAnchorProp) Then
                ' If either eye prop is missing, construction ends with user = Nothing, and none
                ' of the setup below runs.
                user = Nothing
            Else
                eyeFxProp.IsVisible = False
                eyeAnchorProp.IsVisible = False
                eyeOffsetX = suit.loadCustomCFG("eye_offset_x", "general", 0, TSuitClass.TSuit.TConfigType.tpFloat)
                eyeOffsetY = suit.loadCustomCFG("eye_offset_y", "general", -0.008, TSuitClass.TSuit.TConfigType.tpFloat)
                eyeOffsetZ = suit.loadCustomCFG("eye_offset_z", "general", 0, TSuitClass.TSuit.TConfigType.tpFloat)
                ' With the default configuration (x 0, y -0.008, z 0), the anchor sits at (0.115,
                ' 0.092, 0) from the head bone, rotated (65, 0, 45).
                eyeAnchorProp.AttachTo(user, user.GetBoneIndex(Bone.SKEL_Head), New Vector3(CSng(0.115 + eyeOffsetX), CSng(0.1 + eyeOffsetY), CSng(eyeOffsetZ)), New Vector3(65.0F, 0.0F, 45.0F))
                ' Gives the head attachment time to settle before eyeFxProp is physically attached to eyeAnchorProp.
                Script.Wait(10)
                setCollision(eyeFxProp, False, True)
                attachEntToEntPhysically(eyeFxProp, eyeAnchorProp, 0, 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0, False, False, False, 0)
                ' randomDamageDelay still holds its initial 5000 here, so a new hero starts with
                ' 5000 max and current health.
                user.MaxHealth = randomDamageDelay
                user.Health = randomDamageDelay
                ' Toughness and melee setup run only for a successfully built hero, after health
                ' is set.
                initToughness()
                initMeleeAttacks()
            End If
        End Sub
#End Region
#Region "methods"
        Private Function playerAttacker() As Entity
            ' While Superman.bDontIncreaseWantedLvl is set, no entity is reported.
            If Superman.bDontIncreaseWantedLvl Then Return Nothing
            Return user
        End Function

        ''' <summary>
        ''' Applies proofs to the ped, blocks ragdoll for 1000, and calls two raw-hash natives with
        ''' the values 10.0 and 5000.0.
        ''' </summary>
        Private Sub initToughness()
            setEntityProofs(user, False, True, True, True, True, False, False, False)
            avoidRagdoll(user, 1000, False, True)
            Native.Function.Call(CType(&HDC2C5C242AAC342BUL, Hash), user, 10.0)
            Native.Function.Call(CType(&HE46A3FCBDDF9471UL, Hash), user, 5000.0)
        End Sub

        ''' <summary>
        ''' The anchor prop is only created if the cape prop exists. Each model is requested and
        ''' cleared within 2.0 units before its prop is created, followed by a one-frame wait.
        ''' </summary>
        Public Sub createCape()
            Dim capeModel As New Model("apa_prop_flag_argentina")
            capeModel.Request()
            clearObjects(capeModel, user.Position, 2.0, Nothing)
            capeProp = World.CreateProp(capeModel, getCreationPos(15, 15), True, False)
            Script.Wait(0)
            If Exists(capeProp) Then
                capeModel = New Model("cs_remote_01")
                capeModel.Request()
                clearObjects(capeModel, user.Position, 2.0, Nothing)
                capeAnchorProp = World.CreateProp(capeModel, getCreationPos(15, 15), True, False)
                Script.Wait(0)
                If Exists(capeAnchorProp) Then
                    Dim v3styleRot As Vector3 = user.Rotation
                    capeAnchorProp.IsVisible() = False
                    ' The cape hangs from the invisible spine anchor capeAnchorProp, not from the ped itself.
                    attachEntToEnt(capeAnchorProp, user, 0, user.GetBoneIndex(Bone.SKEL_Spine3), New Vector3(0.3, -0.081, 0), Vector3.Zero, False, False, False, False, True)
                    capeProp.Alpha = 254
                    ' The ped's rotation is zeroed, and 100 ms pass before the cape is attached to
                    ' the anchor flipped 180 on X. The attachment is therefore made with the ped
                    ' at zero rotation, which is not restored afterwards.
                    user.Rotation = Vector3.Zero
                    Script.Wait(100)
                    setCollision(capeAnchorProp, True, True)
                    attachEntToEnt(capeProp, capeAnchorProp, 0, 0, Vector3.Zero, New Vector3(180, 0, 0), False, False, False, False, True)
                    setCollision(capeProp, True, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lands the hero and resets its clipset and blip before releasing the ped. An NPC ped is
        ''' deleted or marked as no longer needed, depending on bDeleteUser, and user is cleared.
        ''' The player's ped is kept, and user is left set.
        ''' </summary>
        Public Sub remove(ByVal bDeleteUser As Boolean)
            If Exists(user) Then
                land(False)
                resetPedMovementClipset(user, 1)
                If blipExists(user.CurrentBlip) Then user.CurrentBlip.Remove()
                If Not bPlayer Then
                    If bDeleteUser Then user.Delete() Else user.MarkAsNoLongerNeeded()
                    user = Nothing
                End If
            End If
            ' The effects and the four hero props are cleaned up even when the ped no longer
            ' exists.
            finiFxFly()
            stopPtfxVehThrowFx()
            If Exists(capeProp) Then capeProp.Delete()
            If Exists(capeAnchorProp) Then capeAnchorProp.Delete()
            If Exists(eyeFxProp) Then eyeFxProp.Delete()
            If Exists(eyeAnchorProp) Then eyeAnchorProp.Delete()
        End Sub

        ''' <summary>
        ''' onFootState records the last state: 1 means on foot, 0 means in a vehicle. Props are only updated
        ''' on a change, not on every call.
        ''' </summary>
        Private Sub updatePropsOnVehicleChange()
            ' Getting into a vehicle already counts as being in one. Each prop is wrapped in its
            ' own Try, so one failing prop does not stop the rest from being updated.
            If Exists(user.CurrentVehicle) OrElse user.IsGettingIntoAVehicle Then
                'onVehicle
                If onFootState = 1 Then
                    onFootState = 0
                    For Each v As Prop In heroAttachedProps
                        Try
                            If Exists(v) Then
                                setCollision(v, False, True)
                                v.IsVisible = False
                            End If
                        Catch
                        End Try
                    Next
                End If
            ElseIf onFootState = 0 Then
                'not onVehicle
                onFootState = 1
                ' Because onFootState starts at 0, the first call made on foot turns collision on. In both
                ' states the props stay invisible; only their collision changes.
                For Each v As Prop In heroAttachedProps
                    Try
                        If Exists(v) Then
                            setCollision(v, True, True)
                            v.IsVisible = False
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub

#End Region
    End Class

#End Region
End Class
