Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script
    Private Shared es As Prop, et As Model


#Region "FLASH enemies"
    ''' <summary>
    ''' True only when the entity is the ped of a registered ally. Entities not in listSuper, or whose ped
    ''' no longer exists, give False.
    ''' </summary>
    Private Shared Function ge(ByVal ent As Entity) As Boolean
        For Each c As THero In listSuper
            If c.bAlly AndAlso Exists(c.user) AndAlso c.user.Handle = ent.Handle Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' While bDontUseScreenEffects is set, screen effects are never started.
    ''' </summary>
    Private Shared Sub gf(ByVal effectName As String, ByVal duration As Integer, ByVal looped As Boolean)
        If Not bDontUseScreenEffects Then Native.Function.Call(Hash._START_SCREEN_EFFECT, effectName, duration, looped)
    End Sub


    ''' <summary>
    ''' Mirrors gf: while bDontUseScreenEffects is set, nothing is stopped either.
    ''' </summary>
    Private Shared Sub gg(ByVal effectName As String)
        If Not bDontUseScreenEffects Then Native.Function.Call(Hash._STOP_SCREEN_EFFECT, effectName)
    End Sub

    ''' <summary>
    ''' Creates the shared anchor prop on first use and again whenever it has been lost. Returns
    ''' False if it still does not exist, so callers can bail out.
    ''' </summary>
    Private Shared Function gh() As Boolean
        If Not Exists(Superman.es) Then
            Superman.es = World.CreateProp(Superman.et, Vector3.WorldDown * 50.0F, False, False)
            ' One frame is yielded so the new prop is usable before it is frozen, hidden and
            ' stripped of collision.
            Script.Wait(0)
            If Exists(Superman.es) Then
                Superman.es.FreezePosition = True
                Superman.es.Position = Vector3.WorldDown * 50.0F
                Superman.es.Rotation = Vector3.Zero
                setCollision(Superman.es, False, True)
                Superman.es.IsVisible = False
            End If
        End If
        Return Exists(Superman.es)
    End Function

    ''' <summary>
    ''' A single laser shot. It lives in Superman.B30AA until it hits something or 1000 ms pass.
    ''' </summary>
    Private Class ShootObj
        Private gi, gj As Vector3
        Private B8AAA As List(Of Integer) = New List(Of Integer)
        Private C8AA1 As Date
        Private gk As Prop = Nothing
        Private gl As Ped = Nothing
        Private gm As Prop = Nothing


        Public Sub New(ByVal pShooter As Ped)
            ' Shots are attached to the anchor (made on first use), so none can be made without it.
            If Not Superman.gh() Then Exit Sub
            gl = pShooter
            Dim près() As Prop = World.GetNearbyProps(gl.Position, 1.0F)
            For i As Integer = 0 To près.Length - 1
                Dim c As Prop = près(i)
                ' Errors while reading the weapon model are swallowed, and that prop is skipped.
                Try
                    If Exists(c) AndAlso CBool(c.Model.Hash = gl.Weapons.Current.Model.Hash AndAlso c.IsAttachedTo(gl)) Then
                        gk = c
                        Exit For
                    End If
                Catch
                End Try
            Next
            If Not Exists(gk) Then Exit Sub
            gi = gk.Position
            ' Reuses a pooled projectile prop before creating a new one. tick returns props to
            ' this pool.
            If Superman.C30A1.Count > 0 Then
                gm = Superman.C30A1(0)
                Superman.C30A1.RemoveAt(0)
            Else
                gm = World.CreateProp(gk.Model, getCreationPos(15, 15), False, False)
                Script.Wait(0)
            End If
            If Not Exists(gm) Then Exit Sub
            gm.IsVisible = False
            ' The prop is moved by changing its offset from the anchor, which stays frozen. tick
            ' repeats this every frame.
            gm.AttachTo(Superman.es, 0, Superman.es.GetOffsetFromWorldCoords(gi), Vector3.Zero)
            ' The shot's direction is the weapon's local right axis, turned by a fixed (-2.8, 0,
            ' 3) rotation.
            Dim v3Rot As Vector3 = THelper.directionToRotation(Vector3.Normalize(gk.GetOffsetInWorldCoords(Vector3.RelativeRight) - gk.GetOffsetInWorldCoords(Vector3.Zero)), 0)
            Dim v3RotAdd As New Vector3(-2.8F, 0.0F, 3.0F)
            Dim v3RotFin As Vector3 = v3Rot + v3RotAdd
            gj = THelper.RotationToDirection(v3RotFin)
            Superman.B30AA.Add(Me)
            Dim strength As Double = 0.08
            ' tick reads these effects by index: 0 and 2 fan out on either side, and 1 stays
            ' centred. Keep this order.
            B8AAA.Add(ptfx_startOnEntity(gm, "proj_laser_player", "core", Vector3.Zero, Vector3.Zero, strength, 1))
            ptfx_setColor(B8AAA(B8AAA.Count - 1), 0, 255, 0)
            B8AAA.Add(ptfx_startOnEntity(gm, "scr_trev2_flare_L", "scr_trevor2", Vector3.Zero, Vector3.Zero, 0.25, 1))
            ptfx_setColor(B8AAA(B8AAA.Count - 1), 0, 255, 0)
            B8AAA.Add(ptfx_startOnEntity(gm, "scr_trev2_flare_L", "scr_trevor2", Vector3.Zero, Vector3.Zero, strength, 1))
            ptfx_setColor(B8AAA(B8AAA.Count - 1), 0, 255, 0)
            C8AA1 = Now


        End Sub
        ''' <summary>
        ''' Every way out goes through the Catch, including "hit", "done" and any unexpected error.
        ''' It pools the prop, stops the effects and unregisters the shot.
        ''' </summary>
        Sub tick()
            Try
                Dim spent As Double = Now.Subtract(C8AA1).TotalMilliseconds
                If spent < 1000 Then
                    ' The shot moves 2 units per tick along gj. Its speed depends on frame rate.
                    gi += gj * CSng(2.0)
                    Dim v3Dir As Vector3 = gj + THelper.HeadingToDirection(90)
                    Dim i2 As Integer = 2
                    ' The spread grows with age. At 500 ms, fSpentPerc is 0.5, so effects 0 and 2
                    ' sit 1 unit (0.5 * 2) either side of centre.
                    Dim fSpentPerc As Double = spent / 1000

                    ptfx_setOffset(B8AAA(0), gm.GetOffsetFromWorldCoords(gm.Position + v3Dir * CSng(fSpentPerc) * CSng(i2)), Vector3.Zero)
                    ptfx_setOffset(B8AAA(1), Vector3.Zero, Vector3.Zero)
                    ptfx_setOffset(B8AAA(2), gm.GetOffsetFromWorldCoords(gm.Position + v3Dir * CSng(fSpentPerc) * CSng(i2 * -1)), Vector3.Zero)

                    gm.AttachTo(Superman.es, 0, Superman.es.GetOffsetFromWorldCoords(gi), Vector3.Zero)
                    ' Three parallel rays, left, centre and right, cover the widened beam. The
                    ' weapon prop gk is ignored.
                    For i As Short = -1 To 1
                        Dim rRay As RaycastResult = World.Raycast(gi + (v3Dir * CSng(fSpentPerc) * CSng(i2 * i)), gi + gj + (v3Dir * CSng(fSpentPerc) * CSng(i2 * i)), IntersectOptions.Everything, gk)
                        Dim v3Impact As Vector3 = gl.getLastWeaponImpactCoords()
                        ' A weapon impact recorded for the shooter also counts as a hit when it
                        ' lands within 1 unit of a target.
                        If rRay.DitHitAnything OrElse v3Impact <> Vector3.Zero Then
                            For Each target As THero In Superman.listSuper
                                If Exists(target.user) AndAlso CBool(Exists(rRay.HitEntity) AndAlso target.user.Handle = rRay.HitEntity.Handle OrElse v3Impact.DistanceTo(target.user.Position) < 1.0F) Then
                                    ' Each hit takes 10% of max health. At the default 5000, that
                                    ' is 500.
                                    Dim currentHealth As Integer = CInt(target.user.MaxHealth * 0.1)
                                    Superman.punchPed(target.user, currentHealth, True, gl.Position)

                                    Superman.shootEntityWithBullet(target.user, gl)
                                    target.user.ApplyForce(gj * 15.0F, Vector3.WorldNorth)
                                    ' Ends the shot after the first target hit. One shot never
                                    ' damages two targets.
                                    Throw New Exception("hit")
                                End If
                            Next
                        End If
                    Next
                Else
                    Throw New Exception("done")
                End If
            Catch ex As Exception
                If Exists(gm) Then
                    Superman.C30A1.Add(gm)
                    gm.IsVisible = False
                    gm.AttachTo(Superman.es, 0)
                End If
                For Each pID As Integer In B8AAA
                    ' -1 marks an effect that never started, and it is skipped.
                    If pID <> -1 Then ptfx_stop(pID)
                Next
                Superman.B30AA.Remove(Me)
            End Try
        End Sub
    End Class

    Partial Private Class THero

#Region "variables"

        Public user As Ped = Nothing, bPlayer As Boolean = False
        Private gn As Prop = Nothing
        Private go As Prop = Nothing
        Private gp As Prop = Nothing, gq As Prop = Nothing
        Private gr As Double = 0, gs As Double = 0, gt As Double = 0
        Private gu As List(Of Prop) = New List(Of Prop)
        Private gv As Short = 0
        Public bEnemy As Boolean = False, bKiller As Boolean = False, bAlly As Boolean = False

        Private gw As List(Of Integer) = New List(Of Integer)
        Public AI_Target As Entity = Nothing, AI_TempTarget As Entity = Nothing, AI_VIP As Entity = Nothing

        Private AI_Target_Pos, followOldPos As Vector3
        Private LastDamageAskUser As Date
        ''' <summary>
        ''' Used as both max and current health in the constructor.
        ''' </summary>
        Private gz As Short = 5000
        Private timerStartDriving As Date
        Private bWantedExpiration As Boolean = False


        Public visionMode As TVisionMode = TVisionMode.normal
        Public defaultXVisionmode As TVisionMode = TVisionMode.v6


        Private Shared BBAAA As List(Of TrainListener) = New List(Of TrainListener)

        ' ATTACK VARS
        Private loadedEntities As List(Of Entity) = New List(Of Entity)
        Private hd As List(Of Entity) = New List(Of Entity)
        Public attackMode As TAttackMode = TAttackMode.laser, lastAttackMode As TAttackMode = TAttackMode.laser
        Public liftedEntity As Entity = Nothing, liftEntityStep As Short = 0
        Private hf As Date
        Public grabbedPed As Ped = Nothing, grabPedStep As Short = 0, grabPedEntAux As Vehicle = Nothing
        Private hg As String = "ladders", BCAAA As String = "slide_get_off_bottom"
        Public thrownEntStep As Short = 0
        Private thrownEntTime As Date, throwDir As Vector3
        Private throwHoldStart As Date
        Private throwSoundId As Integer = -1
        Private flungPed As Ped = Nothing
        Private flungPedTime As Date
        Private flungPedHits As List(Of Entity) = New List(Of Entity)
        Private AI_StuckVehicle As Entity = Nothing
        Private AI_StuckTimer As Date

        Private hp As List(Of Integer) = New List(Of Integer)
        Private hq As Date
        Private BDAAA As List(Of Entity) = New List(Of Entity)
        Private CDAA1 As List(Of TMelee) = New List(Of TMelee)
        Private hr As List(Of TMelee) = New List(Of TMelee)
        Private hs As List(Of TMelee) = New List(Of TMelee)
        Public currentMeleeAttack As TMelee, groundSmashAttack As TMelee = Nothing
        Private ht As Double = 0, hu As Date
        Private hv As Boolean = True, hw As Boolean = False, hx As Short = 250

        Public bSlowMo As Boolean = False
        Private hy As Date, hz As Boolean = False
        Private ia As Boolean = False

        Private BEAAA As Date, CEAA1 As Short = 0, ib As Integer = 0
        Private ic As Boolean = False, ie As List(Of Entity) = New List(Of Entity)

        Private ig As Boolean = False, ih As Double, ii As Boolean = False

        Private im As List(Of Integer) = New List(Of Integer)
        Private BFAAA As Boolean = False, CFAA1 As Short = 0
        Private io As List(Of Integer) = New List(Of Integer)
        Private ip As Date, iq As T3DSoundPlayer = Nothing
        Private it As List(Of Integer) = New List(Of Integer)
        Private timerAttackSwitch As Date
        Private mpFistTargets As List(Of Vector3) = New List(Of Vector3)
        Private vehHits As List(Of Integer) = New List(Of Integer)
        Private vehHitData As List(Of vehHitDataStruct) = New List(Of vehHitDataStruct)
        Public moveDir As Vector3, timerSprinting As Date
        Private iy As Boolean = False, bSprintBoostActive As Boolean = False
        Private animSpeed As Double = 20, minSpeed As Double = 20
        Private maxSpeed As Double = 200
        ''' <summary>
        ''' -1 means the boost is off, 0 is the base boost, and 1 to 3 are the speed stages.
        ''' </summary>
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
        Private jk As Boolean = False
        Public bChargingSupersonic As Boolean = False
        Private flightChargeSupersonicStep As Short = 0
        Public bCancelNextChargeSupersonic As Boolean = False
        Private bIgnoreNextToggle As Boolean = False, bCancelNextLoopAnimationCheck As Boolean = False, standLegTimeCoef As Double = 0.0, standLegTimeStep As Short = 1, standLegTimeTempCoef As Double = 0.0, standLegSpeedStep As Short = 1, standLegSpeedCoef As Double = 0.00025
        Private airFistTimeCoef As Double = 0.0, CA0A1 As Double = 0.0
        Public flightRotExtra As Vector3
        Public flightVel As Vector3
        Public flightTempVel As Vector3
        Public timerKeepFlightTempVel As Date
        Public flightTempSideCoef As Double
        Public timerKeepFlightTempSideCoef As Date
        Public flightCoef As Double = 0.0
        Public timerMovingLeft As Date
        Public timerMovingRight As Date
        Private jt As Short = 0, flightPrevStep As Short = 0, jv As Double, jw As Short = 200, jx As Boolean = False, jy As Short = 80
        Private jz As Date, bSupersonicFx As Boolean = False, supersonicMaxSpeedCoef As Double = 1.1

        ' PTFX VARS
        Private kc As List(Of Integer) = New List(Of Integer), B00AA As List(Of Integer) = New List(Of Integer)


        Private C00A1 As Date

#End Region
#Region "constructor"
        Public Sub New(ByVal pUser As Ped, ByVal suit As TSuitClass.TSuit)
            user = pUser
            ' Player status is decided once, by handle, when the object is built.
            bPlayer = (user.Handle = Game.Player.Character.Handle)
            requestPedMovementClipset("move_m@muscle@a")
            setPedMovementClipset(user, "move_m@muscle@a", 1)
            clearObjects(et, user.Position, 1.2, Nothing)
            gp = World.CreateProp(et, getCreationPos(15, 15), False, False)
            gq = World.CreateProp(et, getCreationPos(15, 15), False, False)
            Script.Wait(0)
            If Not bPlayer Then user.AddBlip()
            ' If either helper prop fails to appear, user is cleared. Callers must check user
            ' before using this object.
            If Not Exists(gp) OrElse Not Exists(gq) Then
                user = Nothing
            Else
                gp.IsVisible = False
                gq.IsVisible = False
                ' The eye offsets come from the suit config. With the defaults (y = -0.008), the
                ' head attachment's y offset is 0.092.
                gt = suit.loadCustomCFG("eye_offset_x", "general", 0, TSuitClass.TSuit.TConfigType.tpFloat)
                gr = suit.loadCustomCFG("eye_offset_y", "general", -0.008, TSuitClass.TSuit.TConfigType.tpFloat)
                gs = suit.loadCustomCFG("eye_offset_z", "general", 0, TSuitClass.TSuit.TConfigType.tpFloat)
                gq.AttachTo(user, user.GetBoneIndex(Bone.SKEL_Head), New Vector3(CSng(0.115 + gt), CSng(0.1 + gr), CSng(gs)), New Vector3(CSng(65), CSng(0), CSng(45)))
                ' Gives the head attachment time to settle before gp is physically attached to gq.
                Script.Wait(10)
                setCollision(gp, False, True)
                attachEntToEntPhysically(gp, gq, 0, 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0, False, False, False, 0)
                ' Health is set after MaxHealth so it is not limited by the old maximum.
                user.MaxHealth = gz
                user.Health = gz
                CAAA1()
                ks()
            End If
        End Sub
#End Region
#Region "methods"
        Private Function BAAAA() As Entity
            ' While Superman.bDontIncreaseWantedLvl is set, no entity is reported.
            If Superman.bDontIncreaseWantedLvl Then Return Nothing
            Return user
        End Function

        Private Sub CAAA1()
            setEntityProofs(user, False, True, True, True, True, False, False, False)
            avoidRagdoll(user, 1000, False, True)
            Native.Function.Call(CType(&HDC2C5C242AAC342BUL, Hash), user, 10.0)
            Native.Function.Call(CType(&HE46A3FCBDDF9471UL, Hash), user, 5000.0)
        End Sub

        Public Sub createCape()
            Dim capeModel As New Model("apa_prop_flag_argentina")
            capeModel.Request()
            clearObjects(capeModel, user.Position, 2.0, Nothing)
            gn = World.CreateProp(capeModel, getCreationPos(15, 15), True, False)
            Script.Wait(0)
            If Exists(gn) Then
                capeModel = New Model("cs_remote_01")
                capeModel.Request()
                clearObjects(capeModel, user.Position, 2.0, Nothing)
                go = World.CreateProp(capeModel, getCreationPos(15, 15), True, False)
                Script.Wait(0)
                If Exists(go) Then
                    Dim v3styleRot As Vector3 = user.Rotation
                    go.IsVisible() = False
                    ' The cape hangs from the invisible spine anchor go, not from the ped itself.
                    attachEntToEnt(go, user, 0, user.GetBoneIndex(Bone.SKEL_Spine3), New Vector3(0.3, -0.081, 0), New Vector3(0, 0, 0), False, False, False, False, True)
                    gn.Alpha = 254
                    user.Rotation = Vector3.Zero
                    ' The ped's rotation is zeroed and the game is given 100 ms before the cape is
                    ' attached.
                    Script.Wait(100)
                    setCollision(go, True, True)
                    attachEntToEnt(gn, go, 0, 0, Vector3.Zero, New Vector3(180, 0, 0), False, False, False, False, True)
                    setCollision(gn, True, True)
                End If
            End If
        End Sub

        Public Sub remove(ByVal bDeleteUser As Boolean)
            If Exists(user) Then
                land(False)
                resetPedMovementClipset(user, 1)
                If blipExists(user.CurrentBlip) Then user.CurrentBlip.Remove()
                ' The player's ped is never deleted or released, and user stays set. Other peds
                ' are deleted or released depending on bDeleteUser.
                If Not bPlayer Then
                    If bDeleteUser Then user.Delete() Else user.MarkAsNoLongerNeeded()
                    user = Nothing
                End If
            End If
            ' Cleanup of the other helpers runs even when the ped no longer exists.
            lz()
            stopPtfxVehThrowFx()
            If Exists(gn) Then gn.Delete()
            If Exists(go) Then go.Delete()
            If Exists(gp) Then gp.Delete()
            If Exists(gq) Then gq.Delete()
        End Sub

        ''' <summary>
        ''' gv records the last state: 1 means on foot, 0 means in a vehicle. Props are only updated
        ''' on a change, not on every call.
        ''' </summary>
        Private Sub kd()
            If Exists(user.CurrentVehicle) OrElse user.IsGettingIntoAVehicle Then
                'onVehicle
                If gv = 1 Then
                    gv = 0
                    For Each v As Prop In gu
                        ' Each prop has its own Try, so one failure does not skip the rest.
                        Try
                            If Exists(v) Then
                                setCollision(v, False, True)
                                v.IsVisible = False
                            End If
                        Catch
                        End Try
                    Next
                End If
            ElseIf gv = 0 Then
                'not onVehicle
                gv = 1
                ' Because gv starts at 0, the first call made on foot turns collision on. In both
                ' states the props stay invisible; only their collision changes.
                For Each v As Prop In gu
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
