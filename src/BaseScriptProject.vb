' Gives the player character flight, strength and ranged powers through a timed tick loop on a
' Script subclass. The constructor prepares state and registers the key, tick and drawing
' handlers. Each interval, general_tick reads the controls into flag fields, then calls the
' flight, grab, melee, aim, heat vision, sprint, wind, crowd and helicopter routines in a fixed
' order. Flight warps the player into the flightAux vehicle and steers it: mySpeed is pushed as
' forward speed and vRotation is eased toward the game camera. Cooldowns are millisecond fields
' decremented by the script Interval, and several attacks loop on Wait while an animation plays,
' so the tick that started them returns only when the move ends. A two-item menu and hotkeys
' switch the alternate model and the powers, and every handler returns early unless bModOK was set
' during construction.
Imports GTA
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Holds all state as fields shared by the handlers. Flags such as bFlying, bLanding, liftedCar and
''' grabbedPole choose which branch each tick routine takes, so changing one of them changes the
''' behaviour of several methods at once.
''' </summary>
Public Class BaseScriptProject
    Inherits Script
    'PUT YOUR CODE BELOW HERE

    Dim TRandom As Random
    ''' <summary>
    ''' Set to the shared Menuz.script instance after registration. Option index 0 toggles the look
    ''' and index 1 toggles the powers, matching the checks in keyDownHandler.
    ''' </summary>
    Dim mMenu As Menuz

    ''' <summary>
    ''' Master switch for the powers. While it is False, general_tick runs only the menu tick, so no
    ''' flight, grab or attack code runs.
    ''' </summary>
    Dim bSuperMan As Boolean

    ''' <summary>
    ''' Flipped only by switchPlayerModel. While it is True the flight hotkey works, and the
    ''' hold-jump takeoff in general_tick is disabled.
    ''' </summary>
    Dim bSuperManLook As Boolean
    ''' <summary>
    ''' Built in the constructor from sSupermanModel; switchPlayerModel swaps to it and playerModel
    ''' swaps back.
    ''' </summary>
    Dim supermanModel As Model
    ''' <summary>
    ''' Captured once in the constructor so that turning the look off restores the model the player
    ''' had when the script started.
    ''' </summary>
    Dim playerModel As Model

    Dim sSupermanModel As String
    ''' <summary>
    ''' Countdown in milliseconds. scarePeds arms it, and scarePedsTick makes nearby peds react only
    ''' at the moment it crosses zero.
    ''' </summary>
    Dim timeScarePeds As Double
    ''' <summary>
    ''' Counts crowd-reaction rounds that included a cop; every sixth such round raises the wanted
    ''' level by one more.
    ''' </summary>
    Dim wantedLevelIncreaseCount As Short

    ''' <summary>
    ''' Cache filled by game_camera, which fetches the camera through a native call only while this
    ''' field does not exist.
    ''' </summary>
    Dim gameCam As Camera

    ''' <summary>
    ''' Saves the clothing of the current model before switching to the alternate model and
    ''' reapplies it after switching back.
    ''' </summary>
    Dim clothesBack As ClothesBackup

    Dim OH As ObjectsHandler

    Dim myNatives As SomeNativeCalls
    ''' <summary>
    ''' Gamepad reader. Its bumpers, triggers and B button mirror the keyboard controls, and its
    ''' right stick feeds tryFixRotation.
    ''' </summary>
    Dim XControl As XControls

    ''' <summary>
    ''' Sprint boost factor, raised by 0.007 per tick while running straight toward the camera
    ''' heading and lowered by 0.05 otherwise. It scales the push force, the sprint clip speed and
    ''' the game time scale.
    ''' </summary>
    Dim sprintCoef As Double

    ''' <summary>
    ''' Latch for melee: set on the tick an attack starts and cleared only when the attack input is
    ''' released, so holding the button gives one attack per press.
    ''' </summary>
    Dim bAttacking_Melee As Boolean
    ''' <summary>
    ''' Latch for heat vision: one beam per press, cleared when neither the hotkey nor the left
    ''' bumper is held.
    ''' </summary>
    Dim bAttacking_HeatVision As Boolean

    ''' <summary>
    ''' Latch for the wind attack, handled the same way as the heat vision latch.
    ''' </summary>
    Dim bWindBlow_in_progress As Boolean
    ''' <summary>
    ''' Both sound ids start at -1 and are polled from the game until positive on the first wind
    ''' attack. They are then kept and reused for later attacks.
    ''' </summary>
    Dim windSoundID As Integer
    Dim windSoundID2 As Integer

    ''' <summary>
    ''' Shared single message slot. Display replaces whatever is showing, and GraphicsEventHandler
    ''' draws it.
    ''' </summary>
    Private Shared DisplayMessage As New TDisplayMsg

    ''' <summary>
    ''' Returns a setting and writes sDefault first when the stored value equals the sentinel
    ''' default, meaning the key was absent. Example: with no entry, the lookup yields the sentinel,
    ''' sDefault is stored, and the second lookup returns sDefault.
    ''' </summary>
    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Me.Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    ''' <summary>
    ''' Scripted camera used for aiming, heat vision, the dive landing and car throws. Each of those
    ''' attaches or positions it and deactivates it when done.
    ''' </summary>
    Dim myCam As Camera
    ''' <summary>
    ''' Step added to the camera FOV per tick while a mouse wheel window is open. Consecutive
    ''' notches in one direction grow it by 0.5 each.
    ''' </summary>
    Dim FOVChange As Double
    ''' <summary>
    ''' Milliseconds left in the current mouse wheel window; every notch reopens it at 50.
    ''' </summary>
    Dim timeChangeFOV As Double
    ''' <summary>
    ''' True once myCam has been attached for the current aim session, so the attach offsets are set
    ''' only once. It is cleared when aiming ends or a car is thrown.
    ''' </summary>
    Dim camAttached As Boolean

    ''' <summary>
    ''' True while the player sits in flightAux and flightControl steers it.
    ''' </summary>
    Dim bFlying As Boolean
    ''' <summary>
    ''' True from switching flight off until flightControl sees the player near the ground or no
    ''' longer falling.
    ''' </summary>
    Dim bLanding As Boolean
    ''' <summary>
    ''' Requested forward speed of flightAux, written each flying tick after being clamped to the
    ''' range 0 to 300.
    ''' </summary>
    Dim mySpeed As Double
    ''' <summary>
    ''' Vehicle the player is warped into to fly. It is kept invisible by general_tick and is
    ''' excluded from every push, hit and target search.
    ''' </summary>
    Dim flightAux As Vehicle
    ''' <summary>
    ''' Milliseconds during which tryFixRotation leaves the rotation alone, set to 100 while the
    ''' look-behind key is held.
    ''' </summary>
    Dim timeDisableMouseControl As Double
    ''' <summary>
    ''' Rotation computed by tryFixRotation from its previous value and applied to flightAux at the
    ''' end of KeyboardControlTick.
    ''' </summary>
    Dim vRotation As Vector3
    ''' <summary>
    ''' Speed thresholds: at or below speedSlow the flight uses the idle clip and hover helpers,
    ''' above speedFast it uses the high-speed clip, and in between the medium one. speedMid * 0.5
    ''' is the launch speed from a jog.
    ''' </summary>
    Dim speedSlow As Double
    Dim speedMid As Double
    Dim speedFast As Double
    ''' <summary>
    ''' Measured speed, taken from flightAux while flying and from the character's velocity
    ''' otherwise, refreshed at the start of each powered tick.
    ''' </summary>
    Dim myRealSpeed As Double

    ''' <summary>
    ''' Set after a hold-jump toggles flight and cleared when jump is released, so a single long
    ''' hold cannot toggle twice.
    ''' </summary>
    Dim bWaitFlightToggle As Boolean

    Dim animSetFlight As AnimationSet
    Dim animSetFight As AnimationSet
    Dim animSetFight2 As AnimationSet
    Dim animSetFlight2 As AnimationSet
    Dim animSetMelee As AnimationSet
    Dim animSetMove_Player As AnimationSet
    Dim animSetMove_M_Generic As AnimationSet

    Dim animFlightIdle As String
    Dim animFlightMediumSpeed As String
    Dim animFlightHighSpeed As String
    Dim animHookLongL, animHookLongR, animElbowR, animKnee, animLowBlow, animLowKick, animF2StunPunch, animF2BasicPull, animHeatVision, animSledge As String

    ''' <summary>
    ''' Control flags refreshed by checkKeys each powered tick. Every routine reads these fields
    ''' rather than polling the game directly.
    ''' </summary>
    Dim bMoveFDown As Boolean
    Dim bMoveBDown As Boolean
    Dim bMoveLDown As Boolean
    Dim bMoveRDown As Boolean
    Dim bJumpDown As Boolean
    Dim bAttackDown As Boolean
    Dim bAttackDown2 As Boolean
    Dim bAimDown As Boolean
    Dim bActionDown As Boolean
    Dim bCrouchDown As Boolean
    Dim bEnterCarDown As Boolean
    Dim bEscDown As Boolean
    Dim bPhoneDown As Boolean
    Dim bRadarZoomDown As Boolean
    Dim bReloadDown As Boolean
    Dim bSeekCoverDown As Boolean
    Dim bSoundHornDown As Boolean
    Dim bSprintDown As Boolean
    Dim bDPadDown As Boolean
    Dim bDPadLeft As Boolean
    Dim bDPadRight As Boolean

    ''' <summary>
    ''' Hotkeys compared with the raw key state: grab, flight toggle, heat vision and wind.
    ''' </summary>
    Dim hkGrab As Keys
    Dim hkToggleFlight As Keys
    Dim hkHeatVision As Keys
    Dim hkWindBlow As Keys

    ''' <summary>
    ''' Force ramps for ascending and descending: each grows by 2 per held tick up to about 15 and
    ''' decays by 1 per tick after release, still pushing while it decays.
    ''' </summary>
    Dim upAmount As Double
    Dim downAmount As Double
    ''' <summary>
    ''' Forward and backward force amounts. backwardAmount runs from 0 down to -10 while backing up
    ''' and returns to 0 by 0.5 per tick.
    ''' </summary>
    Dim forwardAmount As Double
    Dim backwardAmount As Double
    ''' <summary>
    ''' Height of flightAux at the end of the previous flying tick. KeyboardControlTick compares it
    ''' with the current height to cancel sinking at low speed.
    ''' </summary>
    Dim lastZPos As Double
    ''' <summary>
    ''' Temporary upward force used when aiming close to the ground at low speed; it decays by 0.2
    ''' per tick.
    ''' </summary>
    Dim heightFix As Double

    ''' <summary>
    ''' Countdown to the next 200 ms refresh of health, armour and proofs. Setting it to 0 forces a
    ''' refresh on the next tick.
    ''' </summary>
    Dim timeTick_1 As Double
    ''' <summary>
    ''' While positive, flightControl does not clip mySpeed to the measured speed of flightAux, so a
    ''' speed just set is not undone before physics catches up.
    ''' </summary>
    Dim timeIgnoreSpeed As Double
    Dim timeSpaceDown As Double
    ''' <summary>
    ''' Countdown for the 300 ms sweep that marks nearby peds as never targeted.
    ''' </summary>
    Dim timeCheckAimlockAvoidList As Double
    ''' <summary>
    ''' Melee cooldown, set by heat vision (200) and by a car throw (500).
    ''' </summary>
    Dim timeIgnoreMelee As Double

    ''' <summary>
    ''' Gate for every handler, set in the constructor from resource checks.
    ''' </summary>
    Dim bModOK As Boolean
    Dim bKeepUnarmed As Boolean
    Dim bUseCustomRes As Boolean
    ''' <summary>
    ''' Render size used to scale drawn text. With the values set in the constructor both
    ''' coefficients are 1.
    ''' </summary>
    Dim custom_height, custom_width As Short
    ''' <summary>
    ''' Shared so that the shared drawTextWithEffect and the nested TDisplayMsg can read them.
    ''' </summary>
    Shared width_Coef, height_Coef As Double

    ''' <summary>
    ''' Key handlers are attached before the bModOK gate; the tick and graphics handlers are
    ''' attached only after it. When the gate fails, the key handlers return at once and nothing
    ''' else runs.
    ''' </summary>
    Public Sub New()
        ' TickCount can be negative, so the seed can be negative too; Random accepts that.
        TRandom = New Random((System.Environment.TickCount Mod 100000))
        AddHandler Me.KeyUp, AddressOf Me.keyUpHandler
        AddHandler Me.KeyDown, AddressOf Me.keyDownHandler

        timeTick_1 = 500

        myNatives = New SomeNativeCalls

        Dim rs As New ResourcesMain
        ' The mod starts enabled only when both resource tests pass; the block below can still
        ' enable it afterwards.
        bModOK = rs.resTest1 AndAlso rs.resTest2

        bUseCustomRes = True
        custom_width = 1680
        custom_height = 1050

        ' Dividing by the same 1680 and 1050 yields 1, so text is drawn at its design coordinates
        ' unless the custom size changes.
        width_Coef = custom_width / 1680
        height_Coef = custom_height / 1050

        OH = New ObjectsHandler

        ' When transInit returns True, four resPlugIn entries are summed. bModOK is set only when
        ' that sum exceeds 5000 and also exceeds the sum of entries 12 to 14. This block can
        ' enable the mod but never disables it.
        If transInit() Then
            rs = New ResourcesMain

            Dim tmpCheck As Integer = rs.resPlugIn(0) + rs.resPlugIn(5) + rs.resPlugIn(10) + rs.resPlugIn(15)
            If tmpCheck > 5000 Then
                If tmpCheck > rs.resPlugIn(12) + rs.resPlugIn(13) + rs.resPlugIn(14) Then
                    bModOK = True
                End If
            End If
        End If

        ' Everything after this point is skipped when the gate fails, including the handlers for
        ' ticks and drawing.
        If Not bModOK Then
            Exit Sub
        End If

        clothesBack = New ClothesBackup

        ' Fills the camera cache once so that later game_camera calls normally skip the native
        ' lookup.
        gameCam = game_camera()

        XControl = New XControls

        timeCheckAimlockAvoidList = 300

        initSomeHudColors()

        sprintCoef = 0
        camAttached = False

        mySpeed = 0

        ' Speed bands in game speed units: 8.5 and below counts as hovering, above 36 as fast.
        speedSlow = 8.5
        speedMid = 30
        speedFast = 36

        bLanding = False

        ' liftedCarZRotDif is the yaw offset between a lifted car and the camera; it starts at
        ' zero until a car is grabbed.
        liftedCarZRotDif = 0


        OH.registerNewClass("SuperMan")
        OH.registerNewClass("lampPoles")

        timeDisableMouseControl = 0
        vRotation = Vector3.Zero

        bKeepUnarmed = True

        bAttacking_Melee = False
        bAttacking_HeatVision = False
        bWindBlow_in_progress = False
        windSoundID = -1
        ' -1 marks the wind sound ids as not yet acquired, so windBlowTick polls for new ids on
        ' its first use.
        windSoundID2 = -1

        timeScarePeds = 0
        wantedLevelIncreaseCount = 0

        ' Queue of peds and vehicles temporarily flagged as mission-required, processed by
        ' restoreEntityMissionReqTick.
        restorePedMissionReq = New List(Of TrestoreMissionReq)

        clothesBack = New ClothesBackup

        supermanModel = New Model(sSupermanModel)
        ' Taken before any switch, so this is the model the player had when the script was
        ' created.
        playerModel = Player.Model

        heightFix = 0

        ' Starts True so that the first grab key press can grab without a prior release.
        bGrabButtonUp = True

        lampPoles = New List(Of GTA.Object)

        liftedCarPedTargets = New List(Of Ped)
        liftedCarVehTargets = New List(Of Vehicle)


        ' Target lists for aiming are refreshed every 100 ms while aiming; this sets the first
        ' wait.
        timeWaitSearchLiftCarTargets = 100

        ' Pole swings cycle 1, 2, 3 (right, left, ground) starting with the right swing.
        lampPoleAttackCounter = 1

        shootingHeliList = New List(Of TShootingHeli)

        timeSearchForHeli = 0

        AddHandler Me.GraphicsEvent, AddressOf Me.GraphicsEventHandler

        ' general_tick runs every script interval and drives all powered behaviour.
        AddHandler Me.Tick, AddressOf Me.general_tick


        ' Registers the menu under a translated title and then adds two options whose indexes 0
        ' and 1 are checked in keyDownHandler.
        Menuz.register(TranslationText("XFlight"))

        mMenu = Menuz.script
        mMenu.addOption(TranslationText("Toggle_Superman_look"))
        mMenu.addOption(TranslationText("Toggle_Superman_powers"))

        mMenu.bMenuON = False
    End Sub

    ''' <summary>
    ''' Shows text through the shared TDisplayMsg, drawn each graphics frame for about time/20
    ''' frames.
    ''' </summary>
    Private Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        ' Prints through the game's own text display instead of the custom drawing path.
        GTA.Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As ObjectCollection)
        mMenu.Show()
    End Sub

    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal Parameter As ObjectCollection)
        mMenu.Hide()
    End Sub

    ''' <summary>
    ''' Handles number keys for weapon choice, menu navigation and the flight hotkey, in that order.
    ''' </summary>
    Private Sub keyDownHandler(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then
            Exit Sub
        End If

        ' While powered, key 1 forces the unarmed weapon to be kept; keys 2 to 0 let the player
        ' keep other weapons until they return to unarmed, when general_tick sets the flag again.
        If bSuperMan Then
            If e.Key = Keys.D1 Then
                bKeepUnarmed = True
            ElseIf (e.Key = Keys.D2) OrElse (e.Key = Keys.D3) OrElse (e.Key = Keys.D4) OrElse (e.Key = Keys.D5) OrElse (e.Key = Keys.D6) OrElse (e.Key = Keys.D7) OrElse (e.Key = Keys.D8) OrElse (e.Key = Keys.D9) OrElse (e.Key = Keys.D0) Then
                bKeepUnarmed = False
            End If
        End If

        If (mMenu.bMenuON) Then
            ' keydown returns True when the key confirms the highlighted option; mMenu.index tells
            ' which option was chosen.
            If (mMenu.keydown(e.Key)) Then
                If mMenu.index = 0 Then
                    switchPlayerModel()

                    ' Turning the look on also turns the powers on, but turning it off leaves the
                    ' powers as they were.
                    If bSuperManLook Then
                        bSuperMan = True
                    End If

                    mMenu.updateAdditionalDescription("", bSuperManLook)

                    mMenu.Hide()
                    ' Forces the health and proof refresh on the next tick instead of waiting up
                    ' to 200 ms.
                    timeTick_1 = 0.0#
                ElseIf mMenu.index = 1 Then
                    ' Toggles the powers and stores the new state as "1" or "0" under bSuperMan in
                    ' the general section of the settings.
                    bSuperMan = Not bSuperMan

                    If bSuperMan Then
                        Me.Settings.SetValue("bSuperMan", "general", "1")
                        ' Forces an immediate refresh so the player is protected on the first
                        ' powered tick.
                        timeTick_1 = 0.0#

                        msg("Superman powers ON...", 2000)
                    Else
                        Me.Settings.SetValue("bSuperMan", "general", "0")
                        msg("Superman powers OFF...", 2000)


                        ' Switching powers off also ends the flight and drops the look.
                        If bFlying Then switchFlight()
                        If bSuperManLook Then
                            switchPlayerModel()
                        End If


                        ' The periodic refresh in general_tick no longer runs once powers are off,
                        ' so invincibility, proofs, ragdoll prevention and the endless stamina are
                        ' undone here.
                        Player.Character.Invincible = False
                        Player.Character.MakeProofTo(False, False, False, False, False)
                        Player.Character.PreventRagdoll = False
                        GTA.Native.Function.Call("SET_PLAYER_NEVER_GETS_TIRED", Player, 0)
                    End If

                    mMenu.updateAdditionalDescription("", bSuperMan)

                    mMenu.Hide()
                End If
            ElseIf e.Key = Keys.Back Then
                mMenu.Hide()
            End If
        End If

        ' The flight hotkey works only with the alternate look on or while a car is held.
        If (bSuperManLook) OrElse (Exists(liftedCar)) Then
            If e.Key = hkToggleFlight Then
                switchFlight()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only applies the bModOK gate; key releases are read by polling in checkKeys instead.
    ''' </summary>
    Private Sub keyUpHandler(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Toggles between the alternate model and the saved model behind a screen fade, saving and
    ''' restoring clothing around the swap.
    ''' </summary>
    Public Sub switchPlayerModel()
        ' A dead player is left alone, so the look flag and the model stay consistent.
        If Player.Character.Health <= 0 Then
            Exit Sub
        End If

        ' The flag flips before the swap. If the swap throws inside the Try, the flag still
        ' records the new state.
        bSuperManLook = Not bSuperManLook

        mMenu.updateAdditionalDescription("", bSuperManLook)

        If bSuperManLook Then
            ' Fade out, wait 500 ms, swap, wait 500 ms, fade in: the swap happens entirely while
            ' the screen is dark.
            Game.FadeScreenOut(200)
            Wait(500)
            Try
                ' Clothing is read before the model changes because the character then takes the
                ' new model.
                clothesBack.getClothesInfo(Player.Character)
                Player.Model = supermanModel
            Catch
            End Try
            Wait(500)
            Game.FadeScreenIn(200)
        Else
            Game.FadeScreenOut(200)
            Wait(500)
            Try
                ' Invincibility and proofs are removed before the swap back; general_tick
                ' reapplies them within 200 ms while the powers are on.
                Player.Character.Invincible = False
                Player.Character.MakeProofTo(False, False, False, False, False)

                Player.Model = playerModel
                clothesBack.reloadClothesInfo(Player.Character)
            Catch
            End Try
            Wait(500)
            Game.FadeScreenIn(200)

        End If

        ' Both branches end by resetting the movement clip group to move_player on whatever model
        ' the character now has.
        GTA.Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
    End Sub

    ''' <summary>
    ''' Starts flight by placing flightAux under the player, warping the player into its driver seat
    ''' and choosing a launch speed, or ends it through turnFlightOff.
    ''' </summary>
    Public Sub switchFlight()
        If Player.Character.Health <= 0 Then
            Exit Sub
        End If

        ' bFlying flips before the checks below; an early exit flips it back.
        bFlying = Not bFlying

        ' Peds and vehicles within 10 of the player are flagged as mission-required for about 500
        ' ms while the player is moved around.
        setRestoreEntityMissionReq(Player.Character, 10)

        If bFlying Then
            ' Sitting in a real vehicle, shown by none of the three flight clips playing, cancels
            ' the takeoff and restores bFlying.
            If Exists(Player.Character.CurrentVehicle) AndAlso Not (Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle) OrElse Player.Character.Animation.isPlaying(animSetFlight, animFlightMediumSpeed) OrElse Player.Character.Animation.isPlaying(animSetFlight, animFlightHighSpeed)) Then
                bFlying = False
                Exit Sub
            End If

            ' The horizontal ground velocity is captured before the player is warped; it decides
            ' the launch speed below.
            Dim vel As Vector3
            vel = Player.Character.Velocity
            vel.Z = 0

            bLanding = False

            OH.releaseVehicle(flightAux, False, False)

            ' The player and flightAux take the camera heading so the flight starts toward where
            ' the player is looking.
            Player.Character.Heading = Game.CurrentCamera.Heading

            ' flightAux is frozen while it is moved 1 unit above the player and rotated, then
            ' unfrozen after the warp.
            flightAux.FreezePosition = True
            flightAux.MakeProofTo(True, True, True, True, True)
            flightAux.Position = Player.Character.Position + Vector3.WorldUp

            Dim rot As Vector3
            rot = Game.CurrentCamera.Rotation

            ' Negative pitch is clamped to 0, so a takeoff while looking down starts level.
            If rot.X < 0 Then
                rot.X = 0
            End If

            flightAux.Rotation = rot

            Player.Character.Task.ClearAllImmediately()

            ' From here on the player moves by moving flightAux; flightControl sets its speed and
            ' KeyboardControlTick its rotation.
            Player.Character.WarpIntoVehicle(flightAux, VehicleSeat.Driver)

            myNatives.setCarCollision(flightAux, True)

            flightAux.FreezePosition = False

            flightAux.Velocity = Vector3.Zero


            ' Speed starts at zero, and clipping is suspended for 100 ms so the new vehicle
            ' settles first.
            mySpeed = 0
            timeIgnoreSpeed = 100

            myNatives.setPedCollision(Player.Character, True)

            ' A held car is moved from the attach point to flightAux, 1.22 above it, keeping the
            ' car's stored rotation converted to radians.
            If Exists(liftedCar) Then
                myNatives.setCarCollision(liftedCar, False)

                GTA.Native.Function.Call("detach_car", liftedCar)
                GTA.Native.Function.Call("ATTACH_CAR_TO_CAR", liftedCar, flightAux, False, 0, 0, 1.22, Helper.DegreeToRadian(liftedCarOriginalRotation.X), Helper.DegreeToRadian(liftedCarOriginalRotation.Y), Helper.DegreeToRadian(liftedCarOriginalRotation.Z))
            ElseIf Exists(grabbedPole) Then
                checkGrabbedPoleAux()
                grabbedPoleOld.Detach()
                GTA.Native.Function.Call("ATTACH_OBJECT_TO_car", grabbedPoleOld, flightAux, False, 0.25, -0.4, 0.1, Helper.DegreeToRadian(-75), 0, 0)
            Else
                ' Launch speed from ground speed: above 15 the ground speed is kept (e.g. 20 gives
                ' mySpeed 20 with the fast clip), above 6 it is speedMid * 0.5 = 15 with the
                ' medium clip, otherwise the idle clip.
                If (vel.Length > 15) Then
                    mySpeed = vel.Length
                    flightAux.Speed = mySpeed

                    ' A small upward force on launch, with clipping suspended for 200 ms so the
                    ' set speed survives.
                    flightAux.ApplyForce(Vector3.WorldUp * 5)

                    timeIgnoreSpeed = 200

                    myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightHighSpeed, 8, AnimationFlags.None)
                ElseIf vel.Length > 6 Then
                    mySpeed = speedMid * 0.5
                    flightAux.Speed = mySpeed

                    flightAux.ApplyForce(Vector3.WorldUp * 5)

                    timeIgnoreSpeed = 200

                    myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightMediumSpeed, 8, AnimationFlags.None)
                Else
                    myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.None)
                End If
            End If

            ' The character is forced unarmed and the weapon hidden, because the flight clips are
            ' played with empty hands.
            Player.Character.Weapons.Unarmed.Select()

            GTA.Native.Function.Call("HIDE_CHAR_WEAPON_FOR_SCRIPTED_CUTSCENE", Player.Character, 1)
        Else
            ' bLanding keeps flightControl checking for ground contact after the vehicle is left.
            bLanding = True
            turnFlightOff()
        End If
    End Sub

    ''' <summary>
    ''' Ends flight: the player leaves flightAux with its velocity, and any held car or pole goes
    ''' back to the on-foot attachment.
    ''' </summary>
    Private Sub turnFlightOff()
        ' Collision on flightAux is turned off before leaving it, so the vehicle does not collide
        ' with the character it just released.
        myNatives.setCarCollision(flightAux, False)
        Player.Character.Task.ClearAllImmediately()
        ' Copying the vehicle velocity carries the flight momentum into the fall.
        Player.Character.Velocity = flightAux.Velocity
        OH.hideVehicle(flightAux)

        If Exists(liftedCar) Then
            myNatives.setCarCollision(liftedCar, False)

            GTA.Native.Function.Call("detach_car", liftedCar)

            ' The car goes back to the attach point on the player's spine, offset by -0.28 of its
            ' height along Y and 0.5 up, matching the on-foot lift in GrabTick.
            GTA.Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCar, liftCar_AttachPoint, False, 0, liftedCarDimensions.Z * -0.28, 0.5, 0, 0, 0, 0, 0, 0) 'liftedCar, object, BOOL bCollision, float xOffset, float yOffset, float zOffset, float xRot, float yRot, float zRot, BOOL bFixedRot, BOOL isRelative, BOOL ignoreInitOffset
            myNatives.setCarCollision(liftedCar, False)
        ElseIf Exists(grabbedPole) Then
            myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.Unknown05)

            grabbedPoleOld.Detach()
            ' The real pole is hung 1.7 below lampPoleAux again, as it is when carried on foot.
            GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", grabbedPoleOld, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)
        Else
            myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.Unknown05)
        End If
    End Sub

    ''' <summary>
    ''' Runs once after a pole is grabbed: it deletes grabbedPoleOld and creates a new object of the
    ''' same model near the world origin. It polls every 100 ms until Exists returns True.
    ''' </summary>
    Private Sub checkGrabbedPoleAux()
        If grabbedPoleRestoreFlightObj Then
            Dim flightObjCustom As Model = grabbedPoleOld.Model
            grabbedPoleRestoreFlightObj = False

            grabbedPoleOld.Delete()
            grabbedPoleOld = Nothing

            While Not Exists(grabbedPoleOld)
                grabbedPoleOld = World.CreateObject(flightObjCustom, Vector3.Zero.Around(100))
                Wait(100)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Called each powered tick. While landing it waits for ground contact; while flying it handles
    ''' the dive landing, hover near the ground, the speed limits and the flight clip for the
    ''' current speed.
    ''' </summary>
    Private Sub flightControl()
        If Player.Character.Health <= 0 Then
            Exit Sub
        End If

        ' Distance from the character to the ground below it, used by both the landing and the
        ' flying branches.
        Dim dist As Double = World.GetGroundPosition(Player.Character.Position).DistanceTo(Player.Character.Position)

        If bLanding Then
            ' Landing ends within 2 of the ground, or as soon as vertical speed is no longer below
            ' -0.1, meaning the character stopped falling.
            If dist < 2 Or Player.Character.Velocity.Z >= -0.1 Then
                bLanding = False
                myNatives.securePlayAnim(Player.Character, animSetFlight, "", 8, AnimationFlags.Unknown05)
            End If
        ElseIf bFlying Then
            'End of flight
            If dist < 1.1 Then
                ' Below 1.1 of ground a small upward push keeps flightAux hovering.
                flightAux.ApplyForce(Vector3.WorldUp * 0.25)

                ' Setting lastZPos to a fifth of the height keeps the low-speed sink correction
                ' from firing. For example, at height 10 lastZPos is 2, so the difference of 8 is
                ' positive and no force is applied.
                lastZPos = flightAux.Position.Z * 0.2
            Else
                ' Dive landing: within 4.5 of ground, pitched more than 50 degrees nose down and
                ' faster than 30. This ends flight with an impact instead of hovering.
                If (dist < 4.5) AndAlso (flightAux.Rotation.X < -50) AndAlso (flightAux.Speed > 30) Then
                    turnFlightOff()

                    Dim tmpVeh As Vehicle

                    Dim tmpPed As Ped


                    ' The scripted camera is detached and placed 4 behind and 8 above the player,
                    ' looking at the impact point.
                    GTA.Native.Function.Call("UNATTACH_CAM", myCam)

                    myCam.Position = Player.Character.Position - (Player.Character.Direction * 4) + Vector3.WorldUp * 8
                    myCam.Direction = Vector3.Normalize(Player.Character.Position - myCam.Position)
                    myCam.Activate()

                    myCam.LookAt(Player.Character)

                    setRestoreEntityMissionReq(Player.Character, 10)

                    myNatives.playSoundFromPos("stereo_main_exp_1", Game.CurrentCamera.Position, -1)

                    ' The character is snapped to the ground and given a small downward velocity
                    ' so the landing clip starts grounded.
                    Player.Character.Position = Player.Character.Position.ToGround()
                    Player.Character.Velocity = Vector3.WorldDown

                    ' The explosion is added at ground level under the player, followed by three
                    ' concrete-impact effects at and around it.
                    World.AddExplosion(Player.Character.Position.ToGround(), ExplosionType.Default, 100, False, True, 1)
                    myNatives.triggerPTFX("imp_bullet_concrete", Player.Character.Position.ToGround(), Vector3.Zero, 3)

                    myNatives.triggerPTFX("imp_bullet_concrete", Player.Character.Position.Around(2).ToGround(), Vector3.Zero, 3)
                    myNatives.triggerPTFX("imp_bullet_concrete", Player.Character.Position.Around(2).ToGround(), Vector3.Zero, 3)


                    myNatives.securePlayAnim(Player.Character, animSetFlight2, "land_safe", 8, AnimationFlags.Unknown01)

                    ' The landing clip plays at half speed for a heavier impact.
                    myNatives.setAnimSpeed(Player.Character, animSetFlight2.Name, "land_safe", 0.5)

                    ' Both flags are cleared here, so the normal landing branch does not run after
                    ' this impact.
                    bLanding = False

                    bFlying = False


                    ' Vehicles within 10 (except flightAux) are pushed away from the player and
                    ' upward. Peds within 10 are ragdolled for 5 seconds and pushed the same way.
                    For Each tmpVeh In World.GetVehicles(Player.Character.Position, 10)
                        If Exists(tmpVeh) AndAlso (tmpVeh <> flightAux) Then
                            tmpVeh.ApplyForce(Vector3.Normalize(tmpVeh.Position - Player.Character.Position) * 5 + Vector3.WorldUp * 5, Vector3.WorldNorth + Vector3.WorldEast)
                        End If
                    Next

                    For Each tmpPed In World.GetPeds(Player.Character.Position, 10)
                        If Exists(tmpPed) AndAlso (tmpPed <> Player.Character) Then
                            tmpPed.PreventRagdoll = False
                            tmpPed.ForceRagdoll(5000, True)

                            tmpPed.ApplyForce(Vector3.Normalize(tmpPed.Position - Player.Character.Position) * 5 + Vector3.WorldUp * 5, Vector3.WorldNorth + Vector3.WorldEast)

                        End If
                    Next

                    ' Blocks this tick for one second so the landing camera holds before being
                    ' released.
                    Wait(1000)

                    GTA.Native.Function.Call("unpoint_cam", myCam)
                    myCam.Deactivate()

                    Exit Sub
                End If
            End If

            ' The engine is kept off every tick; speed comes only from SET_CAR_FORWARD_SPEED and
            ' applied forces.
            flightAux.EngineRunning = False

            ' Climbing, diving or strafing reset the 200 ms clip suspension, so mySpeed is not cut
            ' while side or vertical forces change the measured speed.
            If (bSprintDown) OrElse (bCrouchDown) OrElse (bMoveLDown) OrElse (bMoveRDown) Then
                timeIgnoreSpeed = 200
            End If

            ' Once the suspension ends, mySpeed cannot exceed the measured speed, so a collision
            ' slows the flight. For example, requested 40 and measured 12 after hitting a wall
            ' gives 12.
            If (timeIgnoreSpeed <= 0) Then
                If mySpeed > flightAux.Speed Then
                    mySpeed = flightAux.Speed
                End If
            Else
                ' Counts down the clip suspension by one script interval per tick.
                timeIgnoreSpeed -= Me.Interval
            End If


            ' With no movement keys held and speed below 5, speed bleeds off by 0.2 per tick until
            ' the flight settles at a hover.
            If mySpeed < 5 AndAlso Not bMoveFDown AndAlso Not bMoveBDown AndAlso Not bMoveLDown AndAlso Not bMoveRDown Then mySpeed -= 0.2


            ' Keyboard input changes mySpeed before it is rounded and clamped below.
            KeyboardControlTick()

            mySpeed = Math.Round(mySpeed, 2)

            ' Range rule: mySpeed stays between 0 and 300 after every flying tick.
            If (mySpeed < 0) Then
                mySpeed = 0
            End If


            If (mySpeed > 300) Then
                mySpeed = 300
            End If

            ' While back is held, forward speed is set to 0 so the backward force in
            ' KeyboardControlTick moves flightAux in reverse.
            If Not bMoveBDown Then
                GTA.Native.Function.Call("SET_CAR_FORWARD_SPEED", flightAux, mySpeed)
            Else
                GTA.Native.Function.Call("SET_CAR_FORWARD_SPEED", flightAux, 0)
            End If

            ' Recorded after the forces are applied, so the next tick's sink check compares
            ' against this tick's final height.
            lastZPos = flightAux.Position.Z

            ' Flight clip choice: the carry loop while holding a car, the idle pose while holding
            ' a pole, and otherwise a clip chosen from the measured speed bands.
            If Exists(liftedCar) Then
                If Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) Then myNatives.securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown05)
            ElseIf Exists(grabbedPole) Then
                If Not Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle) Then myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 4, AnimationFlags.Unknown05)

                ' With a pole, any speed above speedFast drops back to speedMid, so pole flight is
                ' limited to about 30 to 36.
                If mySpeed > speedFast Then mySpeed = speedMid
            Else
                If flightAux.Speed <= speedSlow Then
                    If Not Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle) Then myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 4, AnimationFlags.Unknown05)
                ElseIf flightAux.Speed > speedFast Then
                    If Not Player.Character.Animation.isPlaying(animSetFlight, animFlightHighSpeed) Then myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightHighSpeed, 4, AnimationFlags.Unknown05)
                Else
                    If Not Player.Character.Animation.isPlaying(animSetFlight, animFlightMediumSpeed) Then myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightMediumSpeed, 4, AnimationFlags.Unknown05)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns held controls into speed changes and forces on flightAux each flying tick, then
    ''' applies the eased rotation from tryFixRotation.
    ''' </summary>
    Private Sub KeyboardControlTick()
        Dim rot As Vector3
        rot = flightAux.Rotation

        ' Forward adds 1 per tick, and 2 per tick once above 100, so the top of the range is
        ' reached faster.
        If bMoveFDown Then
            mySpeed += 1
            If mySpeed > 100 Then
                mySpeed += 1
            End If
        Else
            ' Without forward input, forwardAmount decays by 0.5 per tick. Its force is applied
            ' only while aiming.
            If forwardAmount > 0 Then
                forwardAmount = forwardAmount - 0.5

                If forwardAmount < 0 Then forwardAmount = 0
                If bAimDown Then flightAux.ApplyForce(flightAux.Direction * forwardAmount)
            End If
        End If

        ' Aiming brakes fast flight by 1 per tick down to 60, and never raises a lower speed.
        If bAimDown AndAlso mySpeed > 60 Then
            mySpeed -= 1
            If mySpeed < 60 Then mySpeed = 60
        End If

        ' Back subtracts 2 per tick. Because flightControl clamps mySpeed to 0 each tick, it turns
        ' negative right away and the reverse force then ramps down to -10.
        If bMoveBDown Then
            mySpeed -= 2
            If mySpeed < 0 Then
                flightAux.ApplyForce(flightAux.Direction * backwardAmount)
                lastZPos = flightAux.Position.Z

                If backwardAmount > -10 Then
                    backwardAmount = backwardAmount - 0.5
                End If
            End If
        Else
            ' After back is released, backwardAmount climbs back toward 0 by 0.5 per tick, still
            ' pushing along the camera direction.
            If backwardAmount < 0 Then
                backwardAmount = backwardAmount + 0.5

                If backwardAmount > 0 Then backwardAmount = 0

                flightAux.ApplyForce(Game.CurrentCamera.Direction * backwardAmount)
            End If
        End If

        ' Climb: the force uses the current upAmount, which then grows by 2 per tick (0, 2, 4 ...
        ' 16). The first tick pushes with 0, and the ramp stops at 16.
        If (bSprintDown) OrElse XControl.isButtonDown(XControl.BUTTON_BUMPER_RIGHT, 0) Then
            flightAux.ApplyForce(Vector3.WorldUp * upAmount)
            lastZPos = flightAux.Position.Z

            If upAmount < 15 Then
                upAmount = upAmount + 2
            End If
        Else
            ' On release the climb force fades by 1 per tick, so ascent stops smoothly.
            If upAmount > 0 Then
                upAmount = upAmount - 1
                If upAmount < 0 Then
                    upAmount = 0
                End If
                flightAux.ApplyForce(Vector3.WorldUp * upAmount)
                lastZPos = flightAux.Position.Z
            End If
        End If

        ' Descent mirrors the climb logic with downAmount and a downward force.
        If (bCrouchDown) OrElse XControl.isButtonDown(XControl.BUTTON_BUMPER_LEFT, 0) Then
            flightAux.ApplyForce(Vector3.WorldDown * downAmount)
            lastZPos = flightAux.Position.Z

            If downAmount < 15 Then
                downAmount = downAmount + 2
            End If
        Else
            If downAmount > 0 Then
                downAmount = downAmount - 1
                If downAmount < 0 Then
                    downAmount = 0
                End If
                flightAux.ApplyForce(Vector3.WorldDown * downAmount)
                lastZPos = flightAux.Position.Z
            End If
        End If

        ' Low-speed helpers: lift when aiming near the ground, cancel sinking, strafe sideways,
        ' and apply heightFix.
        If myRealSpeed <= speedSlow Then
            If bAimDown AndAlso World.GetGroundPosition(Player.Character.Position).DistanceTo(Player.Character.Position) < 1.5 Then
                ' heightFix grows by 0.8 while below 4 minus the ground distance. For example, at
                ' distance 1 it steps 0, 0.8, 1.6, 2.4, 3.2 and stops once it reaches at least 3.
                If heightFix < 4 - World.GetGroundPosition(Player.Character.Position).DistanceTo(Player.Character.Position) Then heightFix += 0.8

                lastZPos = flightAux.Position.Z
            Else
                ' A drop since the last tick is cancelled by a force equal to the drop. WorldDown
                ' times a negative number points up: a 0.3 drop gives an upward force of 0.3.
                If (flightAux.Position.Z - lastZPos < 0) Then
                    flightAux.ApplyForce(Vector3.WorldDown * (flightAux.Position.Z - lastZPos))
                End If
            End If


            ' Sideways strafing uses a relative force of 6 plus 2 up, only at hover speed.
            If (bMoveLDown) AndAlso (flightAux.Speed <= speedSlow) Then
                flightAux.ApplyForceRelative(Vector3.RelativeLeft * 6 + Vector3.RelativeTop * 2)
            End If

            If (bMoveRDown) AndAlso (flightAux.Speed <= speedSlow) Then
                flightAux.ApplyForceRelative(Vector3.RelativeRight * 6 + Vector3.RelativeTop * 2)
            End If

            If heightFix > 0 Then
                flightAux.ApplyForce(Vector3.WorldUp * heightFix)
                heightFix -= 0.2
            End If
        End If

        ' Rotation is eased from its own previous value with a yaw easing of 0.5 and then applied
        ' in full.
        tryFixRotation(vRotation, 0, 0.5)
        flightAux.Rotation = vRotation
    End Sub

    ''' <summary>
    ''' Snapshots game controls into the flag fields once per tick; general_tick calls it before any
    ''' routine that reads them.
    ''' </summary>
    Private Sub checkKeys()
        bMoveFDown = Game.isGameKeyPressed(GameKey.MoveForward)
        bMoveBDown = Game.isGameKeyPressed(GameKey.MoveBackward)
        bMoveLDown = Game.isGameKeyPressed(GameKey.MoveLeft)
        bMoveRDown = Game.isGameKeyPressed(GameKey.MoveRight)
        bJumpDown = Game.isGameKeyPressed(GameKey.Jump)

        ' Aiming counts only while the character is not ragdolled; the gamepad left trigger also
        ' counts.
        bAimDown = (Not Player.Character.isRagdoll) AndAlso ((Game.isGameKeyPressed(GameKey.Aim)) OrElse (XControl.isButtonDown(XControl.BUTTON_TRIGGER_LEFT, 0)))

        bSprintDown = Game.isGameKeyPressed(GameKey.Sprint)

        bActionDown = Game.isGameKeyPressed(GameKey.Action)
        ' bAttackDown2 keeps the raw attack input for throwing a car or swinging a pole.
        ' bAttackDown drops it while something is held, which keeps melee from firing during those
        ' moves.
        bAttackDown = (Game.isGameKeyPressed(GameKey.Attack)) OrElse (XControl.isButtonDown(XControl.BUTTON_TRIGGER_RIGHT, 0))
        bAttackDown2 = bAttackDown

        bAttackDown = bAttackDown AndAlso (Not Exists(liftedCar)) AndAlso (Not Exists(grabbedPole))

        bSeekCoverDown = Game.isGameKeyPressed(GameKey.SeekCover)
        bCrouchDown = Game.isGameKeyPressed(GameKey.Crouch)
        bEnterCarDown = Game.isGameKeyPressed(GameKey.EnterCar)
        bEscDown = Game.isGameKeyPressed(GameKey.Esc)
        bPhoneDown = Game.isGameKeyPressed(GameKey.Phone)
        bRadarZoomDown = Game.isGameKeyPressed(GameKey.RadarZoom)
        bReloadDown = Game.isGameKeyPressed(GameKey.Reload)
        bSoundHornDown = Game.isGameKeyPressed(GameKey.SoundHorn)
        bSoundHornDown = Game.isGameKeyPressed(GameKey.SoundHorn)
    End Sub


    ''' <summary>
    ''' Returns the game camera, fetched once through GET_GAME_CAM into a pointer. It falls back to
    ''' Game.CurrentCamera when that handle does not exist.
    ''' </summary>
    Private Function game_camera() As Camera
        If Not Exists(gameCam) Then
            Dim cam_ptr As New GTA.Native.Pointer(GetType(Camera))
            GTA.Native.Function.Call("GET_GAME_CAM", cam_ptr)
            gameCam = cam_ptr
        End If

        If Exists(gameCam) Then
            Return gameCam
        End If

        Return Game.CurrentCamera
    End Function

    ''' <summary>
    ''' Computes vRotation from rot. item 0 updates pitch and yaw, 1 only pitch, 3 only yaw and
    ''' roll. ease scales how much of the yaw gap to the camera is closed per call.
    ''' </summary>
    Private Sub tryFixRotation(ByVal rot As Vector3, ByVal item As Short, ByVal ease As Double)
        ' Holding look-behind freezes the rotation for 100 ms, renewed every tick the key is held.
        If Game.isGameKeyPressed(GameKey.LookBehind) Then
            timeDisableMouseControl = 100
        End If

        If (timeDisableMouseControl > 0) Then
            timeDisableMouseControl -= Me.Interval()

            Exit Sub
        End If

        XControl.UpdateAnalogueSticksData(0)


        If Not Exists(game_camera()) Then
            Exit Sub
        End If

        ' Below height 3 the pitch rules change: the nose may not drop further and negative pitch
        ' is pulled back toward level.
        Dim bDownHill As Boolean = Player.Character.Position.Z < 3

        If item = 0 OrElse item = 1 Then
            ' Pitch follows the camera only while the right stick or mouse moves vertically. It
            ' closes half the gap each tick: from 0 toward 20 it goes 10, 15, 17.5.
            If (XControl.rightStick_y.Value <> 0) OrElse (Game.Mouse.Movement.Y <> 0) Then
                Dim oldY As Double = rot.X

                rot.X = rot.X - ((rot.X - game_camera.Rotation.X) * 0.5)

                If (bDownHill) And (rot.X < oldY) Then
                    rot.X = oldY
                End If
            End If
        End If

        If item = 0 OrElse item = 3 Then
            ' Yaw closes ease of the gap to the camera each call. A gap above 100 degrees, such as
            ' 170 against -170 across the wrap, snaps straight to the camera.
            Dim diff As Double = (rot.Z - game_camera.Rotation.Z) * ease

            If (Math.Abs(game_camera.Rotation.Z - rot.Z) > 100) Then
                rot.Z = game_camera.Rotation.Z
            Else
                rot.Z -= diff

                ' Banking: a yaw change above 0.1 tilts roll by half the change, limited to plus
                ' or minus 60. It is skipped with roll held at 0 while carrying a car or in the
                ' idle clip.
                If (Not Exists(liftedCar)) AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle)) Then
                    If (diff > 0.1) AndAlso (rot.Y < diff * 4) Then
                        rot.Y += diff * 0.5
                    End If

                    If (diff < -0.1) AndAlso (rot.Y > diff * 4) Then
                        rot.Y -= diff * -0.5
                    End If

                    If (rot.Y > 60) Then rot.Y = 60
                    If (rot.Y < -60) Then rot.Y = -60
                Else
                    rot.Y = 0
                End If
            End If

            ' Roll decays by 10 percent per call and snaps to 0 within plus or minus 1. For
            ' example, 20 becomes 18, then 16.2.
            If rot.Y > 0 Then
                rot.Y = rot.Y * 0.9

                If rot.Y <= 1 Then rot.Y = 0
            End If
            If rot.Y < 0 Then
                rot.Y = rot.Y * 0.9

                If rot.Y >= -1 Then rot.Y = 0
            End If
        End If

        ' Pitch limits: when fast and not aiming, -80 to 70, or a 20 percent pull toward level
        ' when low. When slow or aiming, -40 to 15.
        If (Not bAimDown) And (flightAux.Speed > speedSlow) Then
            If bDownHill Then
                If rot.X < 0 Then
                    rot.X += rot.X * -0.2
                    If rot.X > 0 Then rot.X = 0
                End If
            Else
                If rot.X > 70 Then rot.X = 70
                If rot.X < -80 Then rot.X = -80
            End If
        Else
            If rot.X > 15 Then
                rot.X = 15
            End If


            If rot.X < -40 Then
                rot.X = -40
            End If
        End If

        ' When aiming at speed, pitch copies the camera exactly, overriding the limits above.
        If (bAimDown) AndAlso (myRealSpeed > speedSlow) Then
            rot.X = game_camera.Rotation.X
        End If

        vRotation = rot
    End Sub

    ''' <summary>
    ''' Order matters: the periodic refresh, then checkKeys, then flight, the jump toggle, grab,
    ''' melee, aim, heat vision, sprint, collisions, wind, crowd reaction and helicopters all read
    ''' the same key snapshot.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs)
        If Not bModOK Then
            Exit Sub
        End If

        ' The menu keeps ticking even with the powers off, so the powers can be turned back on.
        mMenu.main_tick()

        If (bSuperMan) Then
            If bFlying Then
                myRealSpeed = flightAux.Speed
            Else
                myRealSpeed = Player.Character.Velocity.Length
            End If

            ' Every 200 ms the character is healed, armoured, made invincible and proof, cleaned
            ' of damage marks and kept from tiring or ragdolling, and flightAux is kept hidden.
            If timeTick_1 <= 0 Then
                timeTick_1 = 200

                Player.Character.Health = 100
                Player.Character.Armor = 100
                Player.Character.Invincible = True
                Player.Character.MakeProofTo(True, True, True, True, True)
                GTA.Native.Function.Call("RESET_VISIBLE_PED_DAMAGE", Player.Character)
                GTA.Native.Function.Call("SET_PLAYER_NEVER_GETS_TIRED", Player, 1)

                Player.Character.PreventRagdoll = True

                flightAux.Visible = False

                If Exists(liftedCar) Then
                    myNatives.setCarCollision(liftedCar, False)
                End If

                ' After switching back to unarmed by hand, the keep-unarmed rule comes back on.
                If (Not bKeepUnarmed) AndAlso (Player.Character.Weapons.Current = Weapon.Unarmed) Then
                    bKeepUnarmed = True
                End If
            Else
                timeTick_1 -= Me.Interval()
            End If


            checkKeys()

            flightControl()


            ' With the alternate look off, holding jump for 100 ms of accumulated interval toggles
            ' flight. The wait flag blocks a second toggle until jump is released.
            If (Not bSuperManLook) AndAlso (bJumpDown) Then
                If (Not bWaitFlightToggle) AndAlso (timeSpaceDown < 100) Then
                    timeSpaceDown += Me.Interval()
                End If

                If (timeSpaceDown >= 100) Then
                    switchFlight()

                    timeSpaceDown = 0
                    bWaitFlightToggle = True
                End If
            Else
                If (timeSpaceDown > 0) Then
                    timeSpaceDown = 0
                End If
            End If
            If (bWaitFlightToggle) AndAlso (Not bJumpDown) Then bWaitFlightToggle = False

            GrabTick()

            ' Every 300 ms, peds within 30 are marked as never targeted by the lock-on.
            If (timeCheckAimlockAvoidList <= 0) Then
                Dim tmpPed As Ped

                timeCheckAimlockAvoidList = 300

                For Each tmpPed In World.GetPeds(Player.Character.Position, 30)
                    If Exists(tmpPed) AndAlso (tmpPed <> Player.Character) Then
                        GTA.Native.Function.Call("SET_CHAR_NEVER_TARGETTED", tmpPed, True)
                    End If
                Next
            Else
                timeCheckAimlockAvoidList -= Me.Interval()
            End If


            restoreEntityMissionReqTick()

            meleeAttacksTick()

            aimTick()

            ' Any weapon other than unarmed is put away each tick while the keep-unarmed rule
            ' holds.
            If bKeepUnarmed AndAlso Player.Character.Weapons.Current <> Weapon.Unarmed Then
                Player.Character.Weapons.Unarmed.Select()

                GTA.Native.Function.Call("HIDE_CHAR_WEAPON_FOR_SCRIPTED_CUTSCENE", Player.Character, 1)
            End If

            heatVisionTick()

            sprintTick()

            ' A zero time since the player hit a car while flying above speed 2 means contact this
            ' tick. Touching vehicles are shoved along the player's direction with a quarter of
            ' the speed.
            If (bFlying) AndAlso (myRealSpeed > 2) AndAlso (GTA.Native.Function.Call(Of Integer)("GET_TIME_SINCE_PLAYER_HIT_CAR", Player) = 0) Then
                Dim tmpVeh As Vehicle

                ' A 50 ms clip suspension keeps the impact from cutting mySpeed at once.
                timeIgnoreSpeed = 50

                For Each tmpVeh In World.GetVehicles(Player.Character.Position, 10)
                    If Exists(tmpVeh) AndAlso (tmpVeh <> flightAux AndAlso flightAux.isTouching(tmpVeh)) Then
                        tmpVeh.ApplyForce(Player.Character.Direction * myRealSpeed * 0.25, Vector3.WorldNorth)
                    End If
                Next
            End If

            windBlowTick()

            scarePedsTick()

            heliTick()
        End If
    End Sub

    ''' <summary>
    ''' Wind attack: one per press of the wind hotkey or the right bumper, which also drives the
    ''' flight climb. It blocks in a loop while its clip plays or a car is held.
    ''' </summary>
    Private Sub windBlowTick()
        If (Game.isKeyPressed(hkWindBlow)) OrElse (XControl.isButtonDown(XControl.BUTTON_BUMPER_RIGHT, 0)) Then
            If bWindBlow_in_progress Then
                Exit Sub
            End If

            bWindBlow_in_progress = True

            ' Pass budget while holding a car: 500 less 10 per pass ends the loop after 50 passes
            ' of about 10 ms each.
            Dim hp As Double = 500
            Dim ptfxID As Integer

            ' Holding a car skips the clip because OrElse short-circuits; the effect then runs for
            ' the pass budget alone.
            If (Exists(liftedCar)) OrElse (myNatives.securePlayAnim(Player.Character, animSetFlight2, animHeatVision, 8, AnimationFlags.None)) Then
                ptfxID = myNatives.startPTFXOnPedBone("shot_directed_steam", Player.Character, Bone.Head, New Vector3(0.5, 3, 0), New Vector3(-75, 90, 0), 20)

                ' Sound ids are polled every 10 ms until positive. Once acquired they are kept, so
                ' later attacks skip this.
                While windSoundID <= 0
                    windSoundID = myNatives.getSoundID()
                    Wait(10)
                End While
                While windSoundID2 <= 0
                    windSoundID2 = myNatives.getSoundID()
                    Wait(10)
                End While

                myNatives.playSoundFromPed("new_wind_whistle_twin", Player.Character, windSoundID2)
                myNatives.playSoundFromPed("shot_directed_steam_vars_mo", Player.Character, windSoundID)

                ' Peds and vehicles within 50 are captured once at the start; the loop affects
                ' only these.
                Dim vehs() As Vehicle = World.GetVehicles(Player.Character.Position, 50)
                Dim peds() As Ped = World.GetPeds(Player.Character.Position, 50)

                scarePeds()

                While (Exists(liftedCar)) OrElse (Player.Character.Animation.isPlaying(animSetFlight2, animHeatVision) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFlight2, animHeatVision) < 0.9))
                    Wait(10)

                    If (Exists(liftedCar)) Then
                        hp -= 10
                        liftedCar.Rotation = liftedCarOriginalRotation

                        If hp <= 0 Then Exit While
                    End If

                    ' Flight keeps its speed and turns with the camera during the attack; on foot
                    ' the character faces the camera heading.
                    If bFlying Then
                        flightAux.Speed = mySpeed
                        flightAux.Rotation = Game.CurrentCamera.Rotation
                    Else
                        Player.Character.Heading = Game.CurrentCamera.Heading
                    End If


                    ' Fires in a radius of 40 around a point 20 ahead along the camera are put out
                    ' each pass.
                    World.ExtinguishFire(Player.Character.Position + (Game.CurrentCamera.Direction * 20), 40)

                    Dim tmpVeh As Vehicle
                    Dim tmpPed As Ped

                    For Each tmpVeh In vehs
                        If Exists(tmpVeh) AndAlso tmpVeh <> flightAux Then
                            ' Vehicles within 7 of the point 8 ahead are put out and pushed along
                            ' the camera direction.
                            If tmpVeh.Position.DistanceTo(Player.Character.Position + (Game.CurrentCamera.Direction * 8)) < 7 Then
                                tmpVeh.isOnFire = False

                                tmpVeh.ApplyForce(Game.CurrentCamera.Direction, Vector3.WorldNorth + Vector3.WorldUp)
                            End If
                        End If
                    Next

                    For Each tmpPed In peds
                        If Exists(tmpPed) AndAlso tmpPed <> Player.Character Then
                            ' Peds are hit inside three widening zones along the camera: within
                            ' 2.5 of the point 3 ahead, within 5 of the point 8 ahead, or within
                            ' 10 of the point 20 ahead.
                            If (tmpPed.Position.DistanceTo(Player.Character.Position + (Game.CurrentCamera.Direction * 3)) < 2.5) OrElse (tmpPed.Position.DistanceTo(Player.Character.Position + (Game.CurrentCamera.Direction * 8)) < 5) OrElse (tmpPed.Position.DistanceTo(Player.Character.Position + (Game.CurrentCamera.Direction * 20)) < 10) Then
                                'stun
                                tmpPed.PreventRagdoll = False
                                tmpPed.ForceRagdoll(3000, True)
                                tmpPed.isOnFire = False

                                tmpPed.ApplyForce(Game.CurrentCamera.Direction + Vector3.WorldUp * 0.5, Vector3.WorldNorth)
                            End If
                        End If
                    Next
                End While

                ' The effect and both sounds stop once the loop ends, whether by clip time or by
                ' the pass budget.
                myNatives.stopPTFX(ptfxID)
                myNatives.stopSound(windSoundID)
                myNatives.stopSound(windSoundID2)
            End If
        Else
            bWindBlow_in_progress = False
        End If
    End Sub

    ''' <summary>
    ''' Ground sprint boost: while sprinting forward on land near the ground, it raises sprintCoef,
    ''' speeds the clip and slows game time, and pushes the character along the camera.
    ''' </summary>
    Private Sub sprintTick()
        If (Not bFlying) Then
            If (bMoveFDown) AndAlso (bSprintDown) AndAlso (Not Player.Character.isInWater) AndAlso (Player.Character.Position.DistanceTo(Player.Character.Position.ToGround) <= 1.5) Then
                Dim tmpVel As Vector3
                Dim tmpAngle As Double

                tmpVel = Player.Character.Velocity
                tmpVel.Z = 0

                ' Below a horizontal speed of 7 nothing changes, and sprintCoef keeps its value.
                If (tmpVel.Length <= 7) Then
                    Exit Sub
                End If

                ' Above 12 the generic sprint clip is forced, with flags that keep normal movement
                ' running.
                If (tmpVel.Length > 12) AndAlso (Not Player.Character.Animation.isPlaying(animSetMove_M_Generic, "sprint")) Then
                    myNatives.securePlayAnim(Player.Character, animSetMove_M_Generic, "sprint", 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown05)
                End If

                ' With sprintCoef 1, the clip runs at 1.5 and game time at 0.9.
                myNatives.setAnimSpeed(Player.Character, animSetMove_Player.Name, "sprint", 1 + (sprintCoef * 0.5))
                Game.TimeScale = 1 - (sprintCoef * 0.1)

                ' Difference between facing yaw and camera yaw, wrapped into -180 to 180. For
                ' example, 350 becomes -10.
                tmpAngle = Helper.DirectionToRotation(Player.Character.Direction, 0).Z - game_camera.Rotation.Z
                If tmpAngle > 180 Then tmpAngle -= 360
                If tmpAngle < -180 Then tmpAngle += 360

                'applyForce
                Dim tmpDir As Vector3

                tmpDir = Game.CurrentCamera.Direction
                tmpDir.Z = 0

                ' Within 10 degrees the push is the flat camera direction times (6 - angle * 0.25)
                ' times sprintCoef. sprintCoef then grows by 0.007 per tick, reaching 1 after
                ' about 143 ticks from 0.
                If (Math.Abs(tmpAngle) < 10) Then
                    Player.Character.ApplyForce(tmpDir * (6 - (tmpAngle * 0.25)) * sprintCoef)

                    If sprintCoef < 1 Then sprintCoef += 0.007
                Else
                    ' Off-heading at very high speed bleeds sprintCoef by 0.05 per tick.
                    If (tmpVel.Length > 30) Then
                        If (sprintCoef > 0) Then
                            sprintCoef = sprintCoef - 0.05
                        End If
                    End If
                End If

                If (bMoveLDown) Then
                    Player.Character.ApplyForceRelative(Vector3.RelativeLeft * 3 * sprintCoef)
                ElseIf (bMoveRDown) Then
                    Player.Character.ApplyForceRelative(Vector3.RelativeRight * 3 * sprintCoef)
                End If

                Player.Character.Heading = Game.CurrentCamera.Heading
            ElseIf Player.Character.Animation.isPlaying(animSetMove_M_Generic, "sprint") Then
                myNatives.setAnimSpeed(Player.Character, animSetMove_Player.Name, "sprint", 1 + (sprintCoef * 0.5))

                Player.Character.Animation.Play(animSetMove_M_Generic, "run", 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09)

                Game.TimeScale = 1

                If (sprintCoef > 0) Then
                    sprintCoef = sprintCoef - 0.05
                End If
            ElseIf sprintCoef > 0 Then
                sprintCoef = sprintCoef - 0.05
            End If
        Else
            ' Flying cancels any forced sprint and zeroes the coefficient so a later landing
            ' starts fresh.
            If Player.Character.Animation.isPlaying(animSetMove_M_Generic, "sprint") Then
                myNatives.setAnimSpeed(Player.Character, animSetMove_Player.Name, "sprint", 1 + (sprintCoef * 0.5))

                Player.Character.Animation.Play(animSetMove_M_Generic, "run", 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09)

                Game.TimeScale = 1
            End If

            sprintCoef = 0
        End If
    End Sub

    ''' <summary>
    ''' Heat vision: one beam per press of the heat hotkey or the left bumper. It attaches the
    ''' scripted camera over the shoulder and loops on Wait while the clip is below 90 percent or a
    ''' car is held, calling heatVision each pass.
    ''' </summary>
    Private Sub heatVisionTick()
        If (Game.isKeyPressed(hkHeatVision)) OrElse (XControl.isButtonDown(XControl.BUTTON_BUMPER_LEFT, 0)) Then
            If bAttacking_HeatVision Then
                Exit Sub
            End If

            bAttacking_HeatVision = True

            ' Arms the crowd reaction, which fires about 200 ms later in scarePedsTick.
            scarePeds()

            Dim animationName As String
            Dim animationSet As AnimationSet

            ' Flying uses the idle flight clip as the beam pose; on foot the dedicated clip from
            ' the second flight set is used.
            If bFlying Then
                animationSet = New AnimationSet(animSetFlight.Name)
                animationName = animFlightIdle
            Else
                animationSet = New AnimationSet(animSetFlight2.Name)
                animationName = animHeatVision
            End If

            ' Holding a car bypasses the clip, as in the wind attack, and then relies on the
            ' 50-pass budget.
            If (Exists(liftedCar)) OrElse (myNatives.securePlayAnim(Player.Character, animationSet, animationName, 8, AnimationFlags.None)) Then
                myNatives.playSoundFromPed("resident_explosions_slo_mo_rpg_ex_lazer_5", Player.Character, -1)

                ' Blocks melee for 200 ms after the beam so the same press does not also punch.
                timeIgnoreMelee = 200

                ' Camera offset 0.25 right, 0.8 back and 0.65 up, relative to the character.
                GTA.Native.Function.Call("ATTACH_CAM_TO_PED", myCam, Player.Character)
                GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET", myCam, 0.25, -0.8, 0.65)
                GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", myCam, 1)

                myCam.Direction = game_camera.Direction

                If Not myCam.isActive Then myCam.Activate()

                Dim counter As Short = 0
                Dim tmpDir As Vector3
                Dim hp As Double = 500

                Dim pedsList As List(Of Ped)
                Dim vehsList As List(Of Vehicle)

                Dim tmpPed As Ped
                Dim tmpVeh As Vehicle

                pedsList = New List(Of Ped)
                vehsList = New List(Of Vehicle)

                ' Living peds and vehicles within 50 are snapshotted once; heatVision removes
                ' entries from these lists as they die or explode.
                For Each tmpPed In World.GetPeds(Player.Character.Position, 50)
                    If Exists(tmpPed) AndAlso (tmpPed.Health > 0) AndAlso (tmpPed <> Player.Character) Then
                        pedsList.Add(tmpPed)
                    End If
                Next

                For Each tmpVeh In World.GetVehicles(Player.Character.Position, 50)
                    If Exists(tmpVeh) AndAlso (tmpVeh <> flightAux) AndAlso (tmpVeh.Health > 0) Then
                        vehsList.Add(tmpVeh)
                    End If
                Next

                ' The flight speed is aligned with the measured speed, then held at that value
                ' every pass.
                If bFlying Then
                    If (mySpeed > flightAux.Speed) Then
                        mySpeed = flightAux.Speed
                    End If
                Else
                    myNatives.setAnimSpeed(Player.Character, animationSet.Name, animationName, 0.8)
                End If


                ' Ends at 90% of the clip or when the clip stops, or after 50 passes while holding a car.
                While (Exists(liftedCar)) OrElse (Player.Character.Animation.isPlaying(animationSet, animationName) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animationSet, animationName) < 0.9))
                    If Not bFlying Then
                        ' On foot the camera's vertical aim is kept between -0.1 and 0.55, so the
                        ' beam stays near level.
                        tmpDir = game_camera.Direction

                        If (tmpDir.Z < -0.1) Then
                            tmpDir.Z = -0.1
                        ElseIf (tmpDir.Z > 0.55) Then
                            tmpDir.Z = 0.55
                        End If

                        myCam.Direction = tmpDir
                    Else
                        myCam.Direction = game_camera.Direction
                    End If

                    If Exists(liftedCar) Then
                        hp -= 10
                        liftedCar.Rotation = liftedCarOriginalRotation

                        If hp <= 0 Then Exit While
                    End If

                    ' Damage is checked on every fifth pass (counter 0, 5, 10 ...); other passes
                    ' pass Nothing and only draw the beam.
                    If (counter Mod 5 = 0) Then
                        heatVision(Player.Character, Game.CurrentCamera.Direction, pedsList, vehsList)
                    Else
                        heatVision(Player.Character, Game.CurrentCamera.Direction, Nothing, Nothing)
                    End If

                    counter += 1

                    If bFlying Then
                        flightAux.Speed = mySpeed
                        flightAux.Rotation = myCam.Rotation
                    Else
                        Player.Character.Heading = Game.CurrentCamera.Heading
                    End If

                    Wait(10)
                End While

                If bFlying Then myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.Unknown05)

                myCam.Deactivate()
            End If
        Else
            bAttacking_HeatVision = False
        End If
    End Sub

    ''' <summary>
    ''' Draws two red beams of 50 coronas from eye height and, when lists are given, burns peds and
    ''' wrecks vehicles that lie on the camera ray.
    ''' </summary>
    Private Sub heatVision(ByVal attacker As Ped, ByVal dir As Vector3, ByVal peds As List(Of Ped), ByVal vehs As List(Of Vehicle))
        Dim tmpVec As Vector3
        Dim tmpVec2 As Vector3


        tmpVec = attacker.Position
        Dim tmpV, tmpV2 As Vector3
        Dim radius As Double = 1

        ' Outside the base episode the coronas start at radius 1.5 instead of 1.
        If GTA.Game.CurrentEpisode <> GameEpisode.GTAIV Then
            radius = 1.5
        End If

        ' Flying uses offsets on flightAux because the character's own offsets differ inside the
        ' vehicle.
        If (bFlying) Then
            tmpV = flightAux.GetOffsetPosition(Vector3.RelativeTop * 1.05 + Vector3.RelativeLeft * 0.1 + Vector3.RelativeFront * 0.01)
            tmpV2 = flightAux.GetOffsetPosition(Vector3.RelativeTop * 1.05 + Vector3.RelativeRight * 0.01 + Vector3.RelativeFront * 0.01)
        Else
            tmpV = attacker.GetOffsetPosition(Vector3.RelativeTop * 0.74 + Vector3.RelativeLeft * 0.1 + Vector3.RelativeFront * 0.01)
            tmpV2 = attacker.GetOffsetPosition(Vector3.RelativeTop * 0.74 + Vector3.RelativeRight * 0.01 + Vector3.RelativeFront * 0.01)

            ' Looking up lowers both origins by the camera's Z component and widens the beam by
            ' three times that amount.
            If game_camera.Direction.Z > 0 Then
                tmpV.Z -= game_camera.Direction.Z
                tmpV2.Z -= game_camera.Direction.Z

                radius += (game_camera.Direction.Z * 3)
            End If
        End If

        ' Each corona step advances a quarter of the direction, so 50 steps cover 12.5 units along
        ' it.
        dir *= 0.25

        Dim tempV3 As Vector3
        Dim tempV4 As Vector3

        For counter As Short = 1 To 50 Step 1
            tempV3 = tmpV
            tempV4 = tmpV2

            ' After the first five coronas, both beams jitter vertically by up to 0.015 in
            ' opposite directions.
            If counter > 5 Then
                tempV3.Z += TRandom.NextDouble * 0.015
                tempV4.Z -= TRandom.NextDouble * 0.015
            End If

            myNatives.drawCorona(tempV3, radius, 255, 0, 0)

            ' For the first four steps the second beam is drawn at 70 percent size.
            If counter > 4 Then
                myNatives.drawCorona(tempV4, radius, 255, 0, 0)
            Else
                myNatives.drawCorona(tempV4, radius * 0.7, 255, 0, 0)
            End If

            tmpV += dir
            tmpV2 += dir

            ' Radius grows by 0.3 per step, so the 50th corona has radius 1 + 49 * 0.3 = 15.7 in
            ' the base episode.
            radius += 0.3
        Next

        Dim tmpDist As Double
        Dim tmpTargetPos As Vector3
        Dim tmpPed As Ped
        Dim tmpVeh As Vehicle

        ' peds and vehs are passed together, so a non-Nothing peds list means both lists are
        ' present.
        If Exists(peds) Then
            For Each tmpPed In peds
                If Exists(tmpPed) Then
                    ' A dead ped is removed and the scan stops for this pass, since the list
                    ' cannot keep being enumerated after Remove.
                    If tmpPed.Health <= 0 Then
                        peds.Remove(tmpPed)
                        Exit For
                    End If

                    ' Hit test: the point on the camera ray at the ped's distance from the camera
                    ' must lie within 1 of the ped (within 2 for vehicles).
                    tmpDist = tmpPed.Position.DistanceTo(Game.CurrentCamera.Position)
                    tmpTargetPos = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * tmpDist)

                    If tmpPed.Position.DistanceTo(tmpTargetPos) < 1 Then
                        tmpPed.isOnFire = True

                        GTA.Native.Function.Call("ON_FIRE_SCREAM", tmpPed)

                        tmpPed.ApplyForce(Game.CurrentCamera.Direction * 0.5)
                    End If
                End If
            Next

            For Each tmpVeh In vehs
                If Exists(tmpVeh) Then
                    tmpDist = tmpVeh.Position.DistanceTo(Game.CurrentCamera.Position)
                    tmpTargetPos = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * tmpDist)

                    If tmpVeh.Position.DistanceTo(tmpTargetPos) < 2 Then
                        tmpVeh.BurstTire(VehicleWheel.FrontLeft)
                        tmpVeh.BurstTire(VehicleWheel.FrontRight)

                        If tmpVeh.Model.isCar Then
                            tmpVeh.BurstTire(VehicleWheel.RearLeft)
                            tmpVeh.BurstTire(VehicleWheel.RearRight)
                        End If

                        ' Each hit bursts the tyres (four on cars, two otherwise), drains the
                        ' tank, removes 50 health and smashes windows 0 to 3.
                        tmpVeh.PetrolTankHealth = -1
                        tmpVeh.Health -= 50

                        GTA.Native.Function.Call("SMASH_CAR_WINDOW", tmpVeh, 0)
                        GTA.Native.Function.Call("SMASH_CAR_WINDOW", tmpVeh, 1)
                        GTA.Native.Function.Call("SMASH_CAR_WINDOW", tmpVeh, 2)
                        GTA.Native.Function.Call("SMASH_CAR_WINDOW", tmpVeh, 3)

                        ' Explosion threshold: at 100 health the hits leave 50, 0, -50 and -100,
                        ' so the fourth hit explodes the vehicle. Exit Sub follows Remove for the
                        ' same enumeration reason as above.
                        If tmpVeh.Health < -50 Then
                            World.AddExplosion(tmpVeh.Position, ExplosionType.Default, 10, False, False, 0.5F)

                            vehs.Remove(tmpVeh)

                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Aiming: runs the over-the-shoulder camera with wheel zoom, picks a ped or vehicle target on
    ''' the camera ray, and draws its marker. It clears the targets when aiming stops.
    ''' </summary>
    Private Sub aimTick()
        ' The aim camera is used only while flying or unarmed.
        If bAimDown AndAlso (bFlying OrElse Player.Character.Weapons.Current = Weapon.Unarmed) Then
            If Not camAttached Then
                camAttached = True

                If (Exists(liftedCar)) Then
                    GTA.Native.Function.Call("ATTACH_CAM_TO_PED", myCam, Player.Character)
                    ' With a car held, the offset uses liftedCarAimAux = length * -0.2. A car of
                    ' length 5 gives -1, so the camera sits 6 back and 3.5 up.
                    GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET", myCam, 0, -5 + liftedCarAimAux, 3 + liftedCarAimAux * -0.5)
                    GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", myCam, 1)
                Else
                    GTA.Native.Function.Call("ATTACH_CAM_TO_PED", myCam, Player.Character)
                    GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET", myCam, 0.35, -0.5, 0.65)
                    GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", myCam, 1)
                End If
            End If

            Dim tmpDown As Double
            ' On foot with a car, looking down moves the camera closer and higher. At camera Z
            ' -0.5, tmpDown is 1 and the offset becomes -4 back, 5.5 up for the same car.
            If Not bFlying AndAlso Exists(liftedCar) Then
                tmpDown = Game.CurrentCamera.Direction.Z * -2
                If tmpDown < 0 Then tmpDown = 0

                GTA.Native.Function.Call("SET_CAM_ATTACH_OFFSET", myCam, 0, -5 + (tmpDown * 2) + liftedCarAimAux, 3 + (tmpDown * 2) + liftedCarAimAux * -0.5)
            End If

            If Exists(game_camera) Then
                myCam.Direction = game_camera.Direction

                ' On foot the character turns to the aim heading.
                If Not bFlying Then
                    Player.Character.Heading = myCam.Heading
                End If
            Else
                myCam.Direction = Player.Character.Direction
            End If

            If Not myCam.isActive Then myCam.Activate()

            Dim scrollAmount As New GTA.Native.Pointer(GetType(Integer))

            GTA.Native.Function.Call("GET_MOUSE_WHEEL", scrollAmount)

            ' Each wheel notch opens a 50 ms window. Repeated notches in one direction grow the
            ' per-tick step 1.0, 1.5, 2.0, and reversing restarts at plus or minus 1.0.
            If scrollAmount.Value > 0 Then
                timeChangeFOV = 50

                If FOVChange < 0 Then FOVChange = 0.5

                FOVChange += 0.5
            ElseIf scrollAmount.Value < 0 Then
                timeChangeFOV = 50

                If FOVChange > 0 Then FOVChange = -0.5

                FOVChange += -0.5
            End If


            If timeChangeFOV > 0 Then
                timeChangeFOV -= Me.Interval()

                ' When the window closes the step drops to plus or minus 0.5 and is applied once
                ' more this tick.
                If timeChangeFOV <= 0 Then
                    If FOVChange > 0 Then
                        FOVChange = 0.5
                    Else
                        FOVChange = -0.5
                    End If
                End If

                ' Zoom is limited to an FOV between 5 and 50.
                If myCam.FOV + FOVChange < 5 Then
                    myCam.FOV = 5
                ElseIf myCam.FOV + FOVChange > 50 Then
                    myCam.FOV = 50
                Else
                    myCam.FOV += FOVChange
                End If
            End If
        ElseIf myCam.isActive Then
            myCam.FOV = 50
            myCam.Deactivate()
            camAttached = False
        End If

        If bAimDown Then
            Dim tmpHitPos As Vector3
            Dim tmpDist As Double

            Dim tmpPedTarget As Ped
            Dim tmpVehTarget As Vehicle

            tmpDist = 0
            ' Targets are chosen fresh every aiming tick: the first ped within 2 of the ray wins,
            ' and only if none is found is a vehicle within 3 of the ray chosen.
            liftedCarPedTargetSet = Nothing
            liftedCarVehTargetSet = Nothing

            For Each tmpPed In liftedCarPedTargets
                ' Only standing, living peds on foot qualify as ped targets.
                If Exists(tmpPed) AndAlso (tmpPed <> Player.Character) AndAlso (Not Exists(tmpPed.CurrentVehicle)) AndAlso (Not tmpPed.isRagdoll) AndAlso (tmpPed.Health > 0) Then
                    tmpDist = tmpPed.Position.DistanceTo(Game.CurrentCamera.Position)
                    tmpHitPos = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * tmpDist)

                    If tmpPed.Position.DistanceTo(tmpHitPos) < 2 Then
                        liftedCarPedTargetSet = tmpPed
                        Exit For
                    End If
                End If
            Next

            If Not Exists(liftedCarPedTargetSet) Then
                For Each tmpVeh In liftedCarVehTargets
                    If Exists(tmpVeh) AndAlso (tmpVeh <> liftedCar) AndAlso (tmpVeh <> flightAux) Then
                        tmpDist = tmpVeh.Position.DistanceTo(Game.CurrentCamera.Position)
                        tmpHitPos = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * tmpDist)

                        If tmpVeh.Position.DistanceTo(tmpHitPos) < 3 Then
                            liftedCarVehTargetSet = tmpVeh
                            Exit For
                        End If
                    End If
                Next
            End If


            ' The candidate lists are rebuilt from everything within 100 every 100 ms, not every
            ' tick.
            If timeWaitSearchLiftCarTargets <= 0 Then
                timeWaitSearchLiftCarTargets = 100

                liftedCarPedTargets.Clear()
                liftedCarVehTargets.Clear()

                For Each tmpPedTarget In World.GetPeds(Player.Character.Position, 100)
                    If Exists(tmpPedTarget) Then liftedCarPedTargets.Add(tmpPedTarget)
                Next
                For Each tmpVehTarget In World.GetVehicles(Player.Character.Position, 100)
                    If Exists(tmpVehTarget) Then liftedCarVehTargets.Add(tmpVehTarget)
                Next
            Else
                timeWaitSearchLiftCarTargets -= Me.Interval
            End If

            myNatives.drawTargetHUD(liftedCarPedTargetSet, liftedCarVehTargetSet, 0, 150, 200)
        Else
            liftedCarPedTargetSet = Nothing
            liftedCarVehTargetSet = Nothing

            ' Zeroing the wait makes the next aim session rebuild the candidate lists at once.
            timeWaitSearchLiftCarTargets = 0
        End If
    End Sub

    ''' <summary>
    ''' Melee: on each new press (or while in melee combat or holding the right trigger) it gathers
    ''' nearby targets, optionally lunges at the aimed target, and plays one of four strikes. The
    ''' strike waits for its hit frame before applying forces.
    ''' </summary>
    Private Sub meleeAttacksTick()
        If timeIgnoreMelee > 0 Then
            timeIgnoreMelee -= Me.Interval
        Else
            ' Attacking while flying counts as a charge, which forces the sledge strike.
            Dim charging As Boolean = (bFlying) AndAlso (bAttackDown)

            If bAttackDown Then
                If bAttacking_Melee Then
                    Exit Sub
                Else
                    bAttacking_Melee = True
                End If
            Else
                bAttacking_Melee = False
            End If

            ' No melee while holding a car or a pole; those use their own attacks in GrabTick.
            If (Not Exists(liftedCar)) AndAlso (Not Exists(grabbedPole)) Then
                If (charging) OrElse (Player.Character.isInMeleeCombat) OrElse (XControl.isButtonDown(XControl.BUTTON_TRIGGER_RIGHT, 0)) Then
                    Dim tmpTargets As List(Of Ped)
                    Dim tmpVehTargets As List(Of Vehicle)
                    ' tmpRand picks the strike: below 33 the stun punch, 33 to 65 the sledge or
                    ' low kick, 66 and up a hook. The value 34 is used below to force the middle
                    ' group.
                    Dim tmpRand As Short = TRandom.Next(0, 100)
                    Dim tmpDist As Double
                    Dim tmpPos As Vector3
                    Dim doHeading As Boolean = True
                    Dim attackExplosive As Boolean = False

                    tmpTargets = New List(Of Ped)
                    tmpVehTargets = New List(Of Vehicle)

                    If charging Then
                        tmpRand = 34
                    Else
                        ' On foot, current tasks are cleared so the strike clip starts at once.
                        Player.Character.Task.ClearAllImmediately()
                    End If

                    attackExplosive = False

                    ' While aiming, a lunge at the ped target is tried first and the vehicle
                    ' target only if that did not happen. Either lunge adds its target and slows
                    ' game time.
                    If bAimDown Then
                        attackExplosive = pedDirectAttack(tmpTargets)

                        If (Not attackExplosive) Then
                            attackExplosive = vehDirectAttack(tmpVehTargets)
                        End If
                    End If

                    ' Peds within 1.2 of the point 1 ahead are hit, and the character turns to
                    ' face them. A ped that is down, ragdolled, getting up or injured forces the
                    ' middle strike group.
                    For Each tmpPed In World.GetPeds(Player.Character.Position + Player.Character.Direction, 1.2)
                        If Exists(tmpPed) AndAlso tmpPed <> Player.Character AndAlso Not tmpPed.isInVehicle Then
                            tmpTargets.Add(tmpPed)

                            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(tmpPed.Position - Player.Character.Position))
                            doHeading = False

                            If (Not tmpPed.isRagdoll AndAlso tmpPed.Health > 0) AndAlso (Not tmpPed.isGettingUp) AndAlso (Not tmpPed.isInjured) Then
                                Continue For
                            End If

                            tmpRand = 34
                        End If
                    Next

                    ' A vehicle is hit when the character touches it, or when one of seven sample
                    ' points lies within range of the point 1 ahead. The points are its centre,
                    ' its sides at half width, and its ends at half and quarter length.
                    tmpPos = Player.Character.Position + Player.Character.Direction
                    tmpDist = 1
                    For Each tmpVeh In World.GetVehicles(Player.Character.Position, 10)
                        If Exists(tmpVeh) AndAlso tmpVeh <> flightAux Then
                            Dim quarterX As Double = tmpVeh.Model.GetDimensions().X * 0.5
                            Dim quarterY As Double = tmpVeh.Model.GetDimensions().Y * 0.5

                            ' The range is 1 for cars and bikes and 3 for anything else, such as
                            ' boats or helicopters.
                            If (Not tmpVeh.Model.isCar) AndAlso (Not tmpVeh.Model.isBike) Then
                                tmpDist = 3
                            Else
                                tmpDist = 1
                            End If

                            If (Not Player.Character.isTouching(tmpVeh)) AndAlso (tmpVeh.Position.DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeLeft * quarterX).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeRight * quarterX).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeFront * quarterY).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeBack * quarterY).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeFront * (quarterY * 0.5)).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeBack * (quarterY * 0.5)).DistanceTo(tmpPos) >= tmpDist) Then
                                Continue For
                            End If

                            tmpVehTargets.Add(tmpVeh)
                        End If
                    Next

                    ' A reachable vehicle also forces the middle strike group.
                    If (tmpRand <> 34) AndAlso (meleeAgainstVehicle()) Then
                        tmpRand = 34
                    End If

                    If (Not bFlying) AndAlso (doHeading) Then
                        Player.Character.Heading = Game.CurrentCamera.Heading
                    End If

                    If (tmpTargets.Count > 0) OrElse (tmpVehTargets.Count > 0) Then
                        scarePeds()
                    End If

                    ' Stun punch: it is played only if the clip is in its first half. It runs at
                    ' double speed up to 19 percent, then returns to normal speed and throws
                    ' targets forward and up.
                    If tmpRand < 33 Then
                        If myNatives.securePlayAnim(Player.Character, animSetFight2, animF2StunPunch, 8, AnimationFlags.Unknown01) Then
                            Dim animTime As Double = 0.19

                            If Player.Character.Animation.GetCurrentAnimationTime(animSetFight2, animF2StunPunch) <= 0.5 Then
                                myNatives.playSoundFromPed("molotov_woof_near1", Player.Character, -1)
                                myNatives.setAnimSpeed(Player.Character, animSetFight2.Name, animF2StunPunch, 2)

                                While Player.Character.Animation.isPlaying(animSetFight2, animF2StunPunch) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFight2, animF2StunPunch) < animTime)
                                    Wait(10)
                                End While

                                myNatives.setAnimSpeed(Player.Character, animSetFight2.Name, animF2StunPunch, 1)

                                affectPeds(Player.Character.Direction * 10 + Vector3.WorldUp * 20, Vector3.Zero, tmpTargets)

                                affectVehicles(Vector3.WorldUp * 10 + Player.Character.Direction * 2, Vector3.WorldEast, tmpVehTargets)
                            Else
                                Exit Sub
                            End If
                        End If
                    ElseIf tmpRand < 66 Then
                        ' Sledge: it plays while charging, or on half of the other middle-group
                        ' strikes.
                        If (charging) OrElse (TRandom.NextDouble < 0.5) Then
                            'SLEDGE
                            flightAux.Rotation = Game.CurrentCamera.Rotation
                            If myNatives.securePlayAnim(Player.Character, animSetMelee, animSledge, 8, AnimationFlags.Unknown01) Then
                                ' A sledge clip already past halfway is cancelled instead of
                                ' replayed.
                                If Player.Character.Animation.GetCurrentAnimationTime(animSetMelee, animSledge) > 0.5 Then
                                    Player.Character.Animation.Play(animSetMelee, "", 5)
                                    Exit Sub
                                End If

                                ' The clip is jumped to its midpoint and nearly frozen for 50 ms
                                ' as a wind-up. It then runs at double speed up to 64 percent
                                ' while flight speed and heading are held.
                                myNatives.setAnimPercent(Player.Character, animSetMelee.Name, animSledge, 0.5)
                                myNatives.setAnimSpeed(Player.Character, animSetMelee.Name, animSledge, 0.0001)

                                Wait(50)


                                myNatives.setAnimSpeed(Player.Character, animSetMelee.Name, animSledge, 2)
                                myNatives.playSoundFromPed("molotov_woof_near1", Player.Character, -1)

                                Dim holdSpeed As Double = flightAux.Speed

                                While (Player.Character.Animation.isPlaying(animSetMelee, animSledge) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetMelee, animSledge) < 0.64))
                                    Wait(10)

                                    flightAux.Speed = holdSpeed
                                    flightAux.Rotation = Game.CurrentCamera.Rotation
                                End While

                                If (tmpTargets.Count > 0) OrElse (tmpVehTargets.Count > 0) Then
                                    ' A small explosion 6 above the point ahead is added only when
                                    ' something was hit, then targets are driven downward.
                                    World.AddExplosion(Player.Character.Position + (Player.Character.Direction * 1.5) + (Vector3.WorldUp * 6), ExplosionType.Default, 2, False, True, 0.01F)
                                End If

                                affectPeds(Player.Character.Direction * 3 + Vector3.WorldDown * 10, Vector3.Zero, tmpTargets)

                                affectVehicles(Player.Character.Direction * 4 + Vector3.WorldDown * 100, Vector3.Zero, tmpVehTargets)

                                Player.Character.Animation.Play(animSetMelee, "", 5)
                            End If
                        Else
                            'LOW kick
                            If myNatives.securePlayAnim(Player.Character, animSetFight, animLowKick, 8, AnimationFlags.Unknown01) Then
                                ' Low kick: triple speed up to 33 percent, then peds go forward
                                ' and up while vehicles take a strong downward push.
                                Dim animTime As Double = 0.33

                                If Player.Character.Animation.GetCurrentAnimationTime(animSetFight, animLowKick) <= 0.5 Then
                                    myNatives.playSoundFromPed("molotov_woof_near1", Player.Character, -1)
                                    myNatives.setAnimSpeed(Player.Character, animSetFight.Name, animLowKick, 3)

                                    While Player.Character.Animation.isPlaying(animSetFight, animLowKick) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFight, animLowKick) < animTime)
                                        Wait(10)
                                    End While

                                    myNatives.setAnimSpeed(Player.Character, animSetFight.Name, animLowKick, 1)

                                    affectPeds(Player.Character.Direction * 5 + Vector3.WorldUp * 10, Vector3.Zero, tmpTargets)
                                    affectVehicles(Player.Character.Direction * 15 + Vector3.WorldDown * 55, Vector3.WorldEast + Vector3.WorldNorth, tmpVehTargets)
                                Else
                                    Exit Sub
                                End If
                            End If
                        End If
                    Else
                        Dim tmpAnim As String

                        If (TRandom.NextDouble < 0.5) Then
                            tmpAnim = animHookLongL
                        Else
                            tmpAnim = animHookLongR
                        End If

                        If (myNatives.securePlayAnim(Player.Character, animSetFight, tmpAnim, 8, AnimationFlags.Unknown01)) Then
                            ' Hooks: quadruple speed up to 37 percent, then a mostly forward
                            ' shove.
                            Dim animTime As Double = 0.37

                            If Player.Character.Animation.GetCurrentAnimationTime(animSetFight, tmpAnim) <= 0.5 Then
                                myNatives.playSoundFromPed("molotov_woof_near1", Player.Character, -1)
                                myNatives.setAnimSpeed(Player.Character, animSetFight.Name, tmpAnim, 4)

                                While Player.Character.Animation.isPlaying(animSetFight, tmpAnim) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFight, tmpAnim) < animTime)
                                    Wait(10)
                                End While

                                myNatives.setAnimSpeed(Player.Character, animSetFight.Name, tmpAnim, 1)

                                affectPeds(Player.Character.Direction * 15 + Vector3.WorldUp * 3, Vector3.Zero, tmpTargets)

                                affectVehicles(Player.Character.Direction * 10 + Vector3.WorldDown * 55, Vector3.WorldUp, tmpVehTargets)
                            Else
                                Exit Sub
                            End If
                        End If
                    End If


                    ' A lunge had set game time to half speed; it is restored 200 ms after the
                    ' strike.
                    If attackExplosive Then
                        Wait(200)
                        Game.TimeScale = 1
                    End If

                    ' A locked helicopter target on foot starts flight, so the player can follow
                    ' it.
                    If (Not bFlying) AndAlso (Exists(liftedCarVehTargetSet)) Then
                        If liftedCarVehTargetSet.Model.isHelicopter Then
                            switchFlight()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lunges at the aimed ped if it is between 1 and 50 away, and returns True whenever the lunge
    ''' runs. The ped is added to tmpList only when the player ends within 2 of it.
    ''' </summary>
    Private Function pedDirectAttack(ByRef tmpList As List(Of Ped)) As Boolean
        If (Exists(liftedCarPedTargetSet)) Then
            If liftedCarPedTargetSet.Position.DistanceTo(Player.Character.Position) < 50 Then
                If (liftedCarPedTargetSet.Position.DistanceTo(Player.Character.Position) > 1) Then
                    ' The aim camera is dropped so the lunge is seen from the game camera.
                    myCam.Deactivate()

                    ' The target itself is passed as the caller, so it is excluded while others
                    ' within 7 of the player are flagged.
                    setRestoreEntityMissionReq(liftedCarPedTargetSet, 7)


                    Game.TimeScale = 0.5

                    myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.Unknown01)

                    ' The idle flight clip starts at 10 percent and the lunge lasts until it
                    ' reaches 50 percent or the player comes within 2.
                    myNatives.setAnimPercent(Player.Character, animSetFlight.Name, animFlightIdle, 0.1) 'Jump easing

                    If Not (liftedCarPedTargetSet.isRagdoll OrElse liftedCarPedTargetSet.isGettingUp OrElse liftedCarPedTargetSet.Health <= 0) Then
                        liftedCarPedTargetSet.Task.ClearAllImmediately()
                    End If

                    While Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFlight, animFlightIdle) < 0.5)
                        Wait(10)

                        If Player.Character.Position.DistanceTo(liftedCarPedTargetSet.Position) > 2 Then
                            If (Not bFlying) Then
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position))
                                ' Each pass pushes toward the target with a force equal to the
                                ' distance, so far targets pull harder, while the target's
                                ' velocity is zeroed.
                                Player.Character.ApplyForce(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position) * liftedCarPedTargetSet.Position.DistanceTo(Player.Character.Position))
                            Else
                                flightAux.ApplyForce(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position) * liftedCarPedTargetSet.Position.DistanceTo(Player.Character.Position))
                                flightAux.Rotation = Helper.DirectionToRotation(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position), 0)
                            End If

                            liftedCarPedTargetSet.Velocity = Vector3.Zero
                        Else
                            Exit While
                        End If
                    End While

                    ' After the lunge both sides stop, a final push of 5 closes in, and after 100
                    ' ms the target is stopped again.
                    liftedCarPedTargetSet.Velocity = Vector3.Zero

                    If Not bFlying Then
                        Player.Character.Velocity = Vector3.Zero
                    Else
                        flightAux.Speed = 0
                        flightAux.Rotation = Game.CurrentCamera.Rotation

                        mySpeed = 0
                    End If

                    If (Not bFlying) Then
                        Player.Character.ApplyForce(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position) * 5)
                    Else
                        flightAux.ApplyForce(Vector3.Normalize(liftedCarPedTargetSet.Position - Player.Character.Position) * 5)
                    End If

                    Wait(100)
                    liftedCarPedTargetSet.Velocity = Vector3.Zero

                    If (liftedCarPedTargetSet.Position.DistanceTo(Player.Character.Position) <= 2) Then
                        tmpList.Add(liftedCarPedTargetSet)
                    End If

                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same lunge as pedDirectAttack for the aimed vehicle between 2 and 100 away, stopping within
    ''' 3. The vehicle is always added to tmpList.
    ''' </summary>
    Private Function vehDirectAttack(ByRef tmpList As List(Of Vehicle)) As Boolean
        If (Exists(liftedCarVehTargetSet)) Then
            If liftedCarVehTargetSet.Position.DistanceTo(Player.Character.Position) < 100 Then
                If (liftedCarVehTargetSet.Position.DistanceTo(Player.Character.Position) > 2) Then
                    myCam.Deactivate()

                    Game.TimeScale = 0.5

                    myNatives.securePlayAnim(Player.Character, animSetFlight, animFlightIdle, 8, AnimationFlags.Unknown01)

                    myNatives.setAnimPercent(Player.Character, animSetFlight.Name, animFlightIdle, 0.1) 'Jump easing

                    While Player.Character.Animation.isPlaying(animSetFlight, animFlightIdle) AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetFlight, animFlightIdle) < 0.5)
                        Wait(10)

                        If Player.Character.Position.DistanceTo(liftedCarVehTargetSet.Position) > 3 Then
                            If (Not bFlying) Then
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position))
                                Player.Character.ApplyForce(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position) * liftedCarVehTargetSet.Position.DistanceTo(Player.Character.Position))
                            Else
                                flightAux.ApplyForce(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position) * liftedCarVehTargetSet.Position.DistanceTo(Player.Character.Position))
                                flightAux.Rotation = Helper.DirectionToRotation(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position), 0)
                            End If

                            liftedCarVehTargetSet.Speed = 0
                        Else
                            Exit While
                        End If
                    End While

                    liftedCarVehTargetSet.Speed = 0

                    If Not bFlying Then
                        Player.Character.Velocity = Vector3.Zero
                    Else
                        flightAux.Speed = 0
                        flightAux.Rotation = Game.CurrentCamera.Rotation

                        mySpeed = 0
                    End If

                    If (Not bFlying) Then
                        Player.Character.ApplyForce(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position) * 5)
                    Else
                        flightAux.ApplyForce(Vector3.Normalize(liftedCarVehTargetSet.Position - Player.Character.Position) * 5)
                    End If

                    Wait(100)
                    liftedCarVehTargetSet.Speed = 0

                    tmpList.Add(liftedCarVehTargetSet)

                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as any vehicle within 10 passes the same reach test used to collect
    ''' melee vehicle targets.
    ''' </summary>
    Private Function meleeAgainstVehicle() As Boolean
        Dim tmpPos As Vector3
        Dim tmpDist, tmpQX, tmpQY As Double

        tmpPos = Player.Character.Position + Player.Character.Direction
        tmpDist = 1

        For Each tmpVeh In World.GetVehicles(Player.Character.Position, 10)
            If Exists(tmpVeh) AndAlso tmpVeh <> flightAux Then
                If (Not tmpVeh.Model.isCar) AndAlso (Not tmpVeh.Model.isBike) Then
                    tmpDist = 3
                Else
                    tmpDist = 1
                End If

                tmpQX = tmpVeh.Model.GetDimensions.X * 0.5
                tmpQY = tmpVeh.Model.GetDimensions.Y * 0.5

                If (Not Player.Character.isTouching(tmpVeh)) AndAlso (tmpVeh.Position.DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeLeft * tmpQX).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeRight * tmpQX).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeFront * tmpQY).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeBack * tmpQY).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeFront * (tmpQY * 0.5)).DistanceTo(tmpPos) >= tmpDist) AndAlso (tmpVeh.GetOffsetPosition(Vector3.RelativeBack * (tmpQY * 0.5)).DistanceTo(tmpPos) >= tmpDist) Then
                    Continue For
                Else
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Arms the 200 ms crowd reaction only when it is not already counting, so repeated calls do
    ''' not postpone it.
    ''' </summary>
    Private Sub scarePeds()
        If timeScarePeds <= 0 Then
            timeScarePeds = 200
        End If
    End Sub

    ''' <summary>
    ''' When the countdown crosses zero, reacts among living peds within 35. The first cop found
    ''' raises the wanted level once; other peds on foot flee, and drivers drive off at speed 80.
    ''' </summary>
    Private Sub scarePedsTick()
        If timeScarePeds > 0 Then
            timeScarePeds -= Me.Interval

            If timeScarePeds <= 0 Then
                Dim notIncrease As Boolean = True

                For Each tmpPed In World.GetPeds(Player.Character.Position, 35)
                    If Exists(tmpPed) AndAlso tmpPed.Health > 0 AndAlso tmpPed <> Player.Character Then
                        If tmpPed.PedType = PedType.Cop Then
                            If notIncrease Then
                                notIncrease = False

                                ' Raises the wanted level to 2 without letting it drop, and
                                ' applies the change immediately.
                                GTA.Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, 2)
                                GTA.Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)

                                wantedLevelIncreaseCount += 1

                                ' Every sixth round that found a cop raises the level to one above
                                ' the current level.
                                If wantedLevelIncreaseCount > 5 Then
                                    wantedLevelIncreaseCount = 0

                                    GTA.Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, myNatives.getWantedLevel() + 1)
                                    GTA.Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                                End If
                            End If
                        Else
                            If Not Exists(tmpPed.CurrentVehicle) Then
                                tmpPed.Task.FleeFromChar(Player.Character)
                            ElseIf tmpPed.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = tmpPed Then
                                tmpPed.Task.CruiseWithVehicle(tmpPed.CurrentVehicle, 80, False)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hits each listed ped: a blood effect at the head, a body impact sound, a bullet fired from 2
    ''' above down to 2 below with damage 100, a 1 s ragdoll and the given force.
    ''' </summary>
    Private Sub affectPeds(ByVal dir As Vector3, ByVal rot As Vector3, ByVal peds As List(Of Ped))
        Dim tmpPos, tmpVec2 As Vector3, pFinal, pIni As Vector3
        Dim tmpPed As Ped

        For Each tmpPed In peds
            If Exists(tmpPed) AndAlso tmpPed <> Player.Character Then
                tmpPos = tmpPed.Position + Vector3.WorldUp * 0.5

                ' The character turns toward each ped in turn and ends facing the last one in the
                ' list.
                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(tmpPed.Position - Player.Character.Position))

                myNatives.triggerPTFXOnPedBone("blood_shotgun_exit", tmpPed, Bone.Head, Vector3.Zero, Vector3.Zero, 2)
                myNatives.playSoundFromPos("ped_collisions_body_collision", tmpPos, -1)

                pFinal = tmpPed.Position + (Vector3.WorldUp * 2)
                pIni = tmpPed.Position + (Vector3.WorldDown * 2)
                GTA.Native.Function.Call("fire_single_bullet", pFinal.X, pFinal.Y, pFinal.Z, pIni.X, pIni.Y, pIni.Z, 100)

                tmpPed.ForceRagdoll(1000, True)
                tmpPed.ApplyForce(dir, rot)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hits each listed vehicle: doors on the sides nearest the player break, helicopters get an
    ''' explosion and a weaker push, and other vehicles take the full force.
    ''' </summary>
    Private Sub affectVehicles(ByVal dir As Vector3, ByVal rot As Vector3, ByVal vehs As List(Of Vehicle))
        Dim tmpPos, tmpVec2 As Vector3

        Dim tmpQX, tmpQY As Double

        tmpPos = Player.Character.Position + Player.Character.Direction

        For Each tmpVeh In vehs
            If Exists(tmpVeh) AndAlso tmpVeh <> flightAux Then
                tmpQX = tmpVeh.Model.GetDimensions.X * 0.5
                tmpQY = tmpVeh.Model.GetDimensions.Y * 0.5

                'target
                tmpVec2 = Player.Character.Position

                ' A side is near when its sample point is within 1.5 of the player. The left side
                ' breaks doors 0 and 2, the right 1 and 3, the front 4 and the back 5.
                If tmpVec2.DistanceTo(tmpVeh.GetOffsetPosition(Vector3.RelativeLeft * tmpQX)) < 1.5 Then
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 0, False)
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 2, False)
                End If
                If tmpVec2.DistanceTo(tmpVeh.GetOffsetPosition(Vector3.RelativeRight * tmpQX)) < 1.5 Then
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 1, False)
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 3, False)
                End If
                If tmpVec2.DistanceTo(tmpVeh.GetOffsetPosition(Vector3.RelativeFront * tmpQY)) < 1.5 Then
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 4, False)
                End If
                If tmpVec2.DistanceTo(tmpVeh.GetOffsetPosition(Vector3.RelativeBack * tmpQY)) < 1.5 Then
                    GTA.Native.Function.Call("break_car_door", tmpVeh, 5, False)
                End If

                ' A helicopter gets an explosion 5 above it and only a tenth of the force.
                If tmpVeh.Model.isHelicopter Then
                    World.AddExplosion(tmpVeh.Position + (Vector3.WorldUp * 5), ExplosionType.Default, 100, False, True, 0.5F)
                    tmpVeh.ApplyForce(dir * 0.1)
                Else
                    tmpVeh.ApplyForce(dir)
                End If

                ' The impact sound plays at the point 1 ahead of the player, computed once before
                ' the loop.
                GTA.Native.Function.Call("play_sound_from_position", -1, "collisions_collisions_ped_car_body_collision_6", tmpPos.X, tmpPos.Y, tmpPos.Z)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Console command handler: "superman" opens or closes the menu and prints which state it is
    ''' in.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        If Not bModOK Then
            Exit Sub
        End If

        If e.Command = "superman" Then
            If (mMenu.bMenuON) Then
                mMenu.Hide()

                Game.Console.Print("Superman menu OFF...")
            Else
                mMenu.Show()

                Game.Console.Print("Superman menu ON, close the console window to see it :)")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits until at least time milliseconds of wall-clock time have passed, in 10 ms steps. Short
    ''' limits the wait to 32767 ms.
    ''' </summary>
    Private Sub waitEx(ByVal time As Short)
        Dim startTime As DateTime = Now
        Dim elapsed As TimeSpan = Now.Subtract(startTime)

        While elapsed.TotalMilliseconds < time
            Wait(10)
            elapsed = Now.Subtract(startTime)
        End While
    End Sub

    ''' <summary>
    ''' Each graphics frame advances and draws the message slot, then the menu.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        DisplayMessage.Tick(e)

        mMenu.Tick(e.Graphics)
    End Sub

    ''' <summary>
    ''' Draws a translucent black band behind the text, then the text twice: offset by 2 in blue as
    ''' a shadow, then in white. Coordinates are scaled by the resolution coefficients.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(ByVal e As GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(840 * height_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))

        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Blue)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.White)
    End Sub

    ''' <summary>
    ''' Car held by the player. While it exists, melee is disabled, attack throws it, and several
    ''' loops keep its rotation fixed.
    ''' </summary>
    Dim liftedCar As Vehicle
    ''' <summary>
    ''' Pole the player holds; it is set to lampPoleAux when a pole is grabbed.
    ''' </summary>
    Dim grabbedPole As GTA.Object
    ''' <summary>
    ''' Helper object attached to the player's spine (for cars) or left hand (for poles) that
    ''' carried objects hang from on foot.
    ''' </summary>
    Dim liftCar_AttachPoint As GTA.Object
    Dim bShouldExistsLiftedCar As Boolean
    ''' <summary>
    ''' Rotation reapplied to the held car every tick. Its Z follows the player's facing minus
    ''' liftedCarZRotDif, so the car turns with the player.
    ''' </summary>
    Dim liftedCarOriginalRotation As Vector3
    Dim liftedCarZRotDif As Double
    Dim liftedCarDimensions As Vector3
    ''' <summary>
    ''' Aim camera distance adjustment for the held car's size, set on pickup as length * -0.2.
    ''' </summary>
    Dim liftedCarAimAux As Double

    ''' <summary>
    ''' Edge flag for the grab key; GrabTick explains how it resets.
    ''' </summary>
    Dim bGrabButtonUp As Boolean

    Dim lampPoles As List(Of GTA.Object)
    ''' <summary>
    ''' lampPoleAux is what the hand holds; the real pole (grabbedPoleOld) hangs 1.7 below it.
    ''' </summary>
    Dim lampPoleAux As GTA.Object
    Dim grabbedPoleOld As GTA.Object
    ''' <summary>
    ''' Selects the next pole swing: 1 right, 2 left, 3 ground.
    ''' </summary>
    Dim lampPoleAttackCounter As Short
    ''' <summary>
    ''' Object flung through the swing to knock things over during a pole attack.
    ''' </summary>
    Dim grabbedpoleHitObject As GTA.Object
    ''' <summary>
    ''' Set on a pole grab; checkGrabbedPoleAux consumes it the next time flight starts with the
    ''' pole.
    ''' </summary>
    Dim grabbedPoleRestoreFlightObj As Boolean

    Dim animSetLiftCars_lift As AnimationSet
    Dim animSetLiftCars_loop As AnimationSet
    Dim animSetLiftCars_throw As AnimationSet
    Dim animSetBaseball As AnimationSet
    Dim animSetThrow As AnimationSet

    Dim animLiftCar_Pick, animLiftCar_Loop, animLiftCar_throw As String
    Dim animBaseballHitLeft, animBaseballHitRight, animBaseballHitGround As String
    Dim animThrowLong As String

    ''' <summary>
    ''' Candidates within 100, refreshed every 100 ms while aiming. The chosen targets are stored in
    ''' the two Set fields below.
    ''' </summary>
    Dim liftedCarPedTargets As List(Of Ped)
    Dim liftedCarVehTargets As List(Of Vehicle)
    Dim timeWaitSearchLiftCarTargets As Double
    Dim liftedCarPedTargetSet As Ped
    Dim liftedCarVehTargetSet As Vehicle

    ''' <summary>
    ''' Throws the held car: it re-attaches the car to the attach point, plays the throw clip from
    ''' 30 to 44 percent while holding the camera and the car's rotation, then detaches it and
    ''' launches it at the aimed target or along the camera.
    ''' </summary>
    Private Sub liftedCarAttack()
        camAttached = False

        ' The scripted camera is detached and placed behind the player (5 back, 0.5 up when
        ' flying) for the throw.
        If Exists(game_camera()) Then
            GTA.Native.Function.Call("unATTACH_CAM", myCam)

            If bFlying Then
                myCam.Position = Player.Character.Position - (game_camera.Direction * 5) + Vector3.WorldUp * 0.5
            Else
                myCam.Position = game_camera.Position
            End If

            myCam.Direction = game_camera.Direction

            myCam.Activate()
        End If

        setRestoreEntityMissionReq(Player.Character, 10)

        ' In flight the car moves from flightAux back to the attach point; on foot the player is
        ' frozen with collision off during the throw.
        If bFlying Then
            GTA.Native.Function.Call("detach_car", liftedCar)

            Wait(10)

            GTA.Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCar, liftCar_AttachPoint, False, 0, liftedCarDimensions.Z * -0.28, 0.5, 0, 0, 0, 0, 0, 0) 'liftedCar, object, BOOL bCollision, float xOffset, float yOffset, float zOffset, float xRot, float yRot, float zRot, BOOL bFixedRot, BOOL isRelative, BOOL ignoreInitOffset

            Wait(10)

            liftedCar.Rotation = liftedCarOriginalRotation

            myNatives.setCarCollision(flightAux, False)
        Else
            Player.Character.FreezePosition = True
            GTA.Native.Function.Call("set_char_collision", Player.Character, False)
        End If

        myNatives.securePlayAnim(Player.Character, animSetThrow, animThrowLong, 8, AnimationFlags.Unknown01)

        GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, 0.3)

        Dim tmpTime As Double
        tmpTime = Player.Character.Animation.GetCurrentAnimationTime(animSetThrow, animThrowLong)

        ' A read of 0 means the clip did not start. It is treated as finished so the loop is
        ' skipped.
        If tmpTime = 0 Then tmpTime = 1

        While (tmpTime < 0.44) AndAlso (Player.Character.Animation.isPlaying(animSetThrow, animThrowLong))
            tmpTime = Player.Character.Animation.GetCurrentAnimationTime(animSetThrow, animThrowLong)

            Wait(10)

            If Exists(game_camera()) Then
                If bFlying Then
                    myCam.Position = Player.Character.Position - (game_camera.Direction * 5) + Vector3.WorldUp * 0.5
                Else
                    myCam.Position = game_camera.Position
                End If

                myCam.Direction = game_camera.Direction
            End If

            If Exists(liftedCar) Then
                liftedCar.Rotation = liftedCarOriginalRotation
            End If

            If bFlying Then
                flightAux.Speed = mySpeed
                flightAux.Rotation = Game.CurrentCamera.Rotation
            End If
        End While

        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)

        If Exists(liftedCar) Then
            GTA.Native.Function.Call("detach_car", liftedCar)
            ' An upward nudge and a 50 ms delay come before collision is restored, so the car
            ' clears the player first.
            liftedCar.ApplyForce(Vector3.WorldUp * 5)

            Wait(50)
            myNatives.setCarCollision(liftedCar, True)

            If (Not Exists(liftedCarPedTargetSet)) AndAlso (Not Exists(liftedCarVehTargetSet)) Then
                ' With no target, aiming gives a drained tank and force 100 along the camera.
                ' Otherwise the force is 20 plus current speed, e.g. 35 when moving at 15.
                If (bAimDown) Then
                    liftedCar.PetrolTankHealth = -1

                    liftedCar.ApplyForce(Game.CurrentCamera.Direction * 100, Vector3.WorldNorth * 0.2 + Vector3.WorldEast * 0.2)
                Else
                    liftedCar.ApplyForce(Game.CurrentCamera.Direction * (20 + myRealSpeed), Vector3.WorldNorth * 0.2 + Vector3.WorldEast * 0.2)
                End If
            Else
                liftedCar.PetrolTankHealth = -1
                liftedCar.Speed = 0

                Wait(10)

                If Exists(liftedCarVehTargetSet) Then
                    ' Vehicles are led by half their velocity and aimed 1.5 above; peds are led by
                    ' a tenth of their velocity.
                    liftedCar.ApplyForce(Vector3.Normalize(liftedCarVehTargetSet.Position + (liftedCarVehTargetSet.Velocity * 0.5) + Vector3.WorldUp * 1.5 - liftedCar.Position) * 100)
                ElseIf Exists(liftedCarPedTargetSet) Then
                    liftedCar.ApplyForce(Vector3.Normalize(liftedCarPedTargetSet.Position + (liftedCarPedTargetSet.Velocity * 0.1) - liftedCar.Position) * 100)
                End If
            End If
        End If

        ' Cleared before the cleanup so other routines stop treating a car as held.
        liftedCar = Nothing

        OH.hideObject(liftCar_AttachPoint)

        Wait(50)

        GTA.Native.Function.Call("set_char_collision", Player.Character, True)
        Player.Character.FreezePosition = False
        If bFlying Then
            myNatives.setCarCollision(flightAux, True)

            flightAux.FreezePosition = False
        End If

        myCam.Deactivate()

        ' Blocks melee for 500 ms so the throwing press does not also punch.
        timeIgnoreMelee = 500

        timeIgnoreSpeed = 100

        scarePeds()
    End Sub

    ''' <summary>
    ''' Pole swing for attacker. It positions and flings the hit object, plays the swing for
    ''' lampPoleAttackCounter, and on the first pass past 50 percent hits peds and vehicles near a
    ''' point ahead.
    ''' </summary>
    Private Sub grabbedPoleAttack(ByVal attacker As Ped)
        Dim tmpRot As Vector3
        Dim tmpSpeed As Double

        Dim tmpTime As Double = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitRight)
        Dim tmpTimeLeft As Double = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitLeft)
        Dim tmpTimeGround As Double = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitGround)

        ' A read of 0 means that clip is not playing. Any swing between start and 80 percent
        ' blocks a new one.
        If tmpTime <> 0 AndAlso tmpTime <= 0.8 Then
            Exit Sub
        End If
        If tmpTimeLeft <> 0 AndAlso tmpTimeLeft <= 0.8 Then
            Exit Sub
        End If
        If tmpTimeGround <> 0 AndAlso tmpTimeGround <= 0.8 Then
            Exit Sub
        End If


        setRestoreEntityMissionReq(Player.Character, 10)

        OH.releaseObject(grabbedpoleHitObject, True, False)

        Dim playerFlight As Boolean = False

        ' For the player in flight, speed and rotation are saved and reapplied every wait, and the
        ' pole moves onto lampPoleAux for the swing.
        If attacker = Player.Character Then
            attacker.Heading = Game.CurrentCamera.Heading

            If bFlying Then
                playerFlight = True
                tmpSpeed = flightAux.Speed
                tmpRot = flightAux.Rotation

                grabbedPoleOld.Detach()
                GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", grabbedPoleOld, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)

            End If
        End If

        grabbedpoleHitObject.FreezePosition = False
        ' Hit object placement: 5 up and 4 ahead, moved 3 to the right for swing 1 or 3 to the
        ' left for swing 2.
        grabbedpoleHitObject.Position = attacker.Position + (Vector3.WorldUp * 5) + (attacker.Direction * 4)

        Wait(10)

        If playerFlight Then
            flightAux.Rotation = tmpRot
            flightAux.Speed = tmpSpeed
        End If

        Dim tmpDir As Vector3
        tmpDir = attacker.Direction()

        Dim tmpPoleRot As Vector3 = Helper.DirectionToRotation(attacker.Direction(), 0)
        ' Pitch 90 and roll 110 lay the hit object across the swing, with yaw taken from the
        ' attacker's direction.
        tmpPoleRot.Y = 110
        tmpPoleRot.X = 90
        grabbedpoleHitObject.Rotation = tmpPoleRot

        Dim tmpAnim As String

        If lampPoleAttackCounter = 1 Then
            tmpAnim = animBaseballHitRight
            grabbedpoleHitObject.Position = attacker.GetOffsetPosition(Vector3.RelativeRight * 3) + (Vector3.WorldUp * 5) + (attacker.Direction * 4)
        ElseIf lampPoleAttackCounter = 2 Then
            tmpAnim = animBaseballHitLeft
            grabbedpoleHitObject.Position = attacker.GetOffsetPosition(Vector3.RelativeLeft * 3) + (Vector3.WorldUp * 5) + (attacker.Direction * 4)
        Else
            tmpAnim = animBaseballHitGround
        End If

        ' If the swing clip cannot play, the hit object is put away and nothing else happens.
        If Not myNatives.securePlayAnim(attacker, animSetBaseball, tmpAnim, 8, AnimationFlags.Unknown01) Then
            OH.hideObject(grabbedpoleHitObject)

            Exit Sub
        End If


        Wait(10)
        If playerFlight Then
            flightAux.Rotation = tmpRot
            flightAux.Speed = tmpSpeed
        End If


        tmpTime = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, tmpAnim)

        ' The left swing runs at 1.5 speed and the others at 1.2. The wind-up lasts to 30 percent,
        ' or 50 percent for the ground swing.
        If lampPoleAttackCounter = 2 Then
            GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", attacker, animSetBaseball.Name, tmpAnim, 1.5)
        Else
            GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", attacker, animSetBaseball.Name, tmpAnim, 1.2)
        End If

        While (lampPoleAttackCounter <> 3 AndAlso tmpTime < 0.3) OrElse (lampPoleAttackCounter = 3 AndAlso tmpTime < 0.5)
            If attacker.Animation.isPlaying(animSetBaseball, tmpAnim) Then
            Else
                Exit While
            End If

            tmpTime = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, tmpAnim)


            Wait(10)
            If playerFlight Then
                flightAux.Rotation = tmpRot
                flightAux.Speed = tmpSpeed * 0.9
            End If
        End While


        Dim tmpPos As Vector3
        Dim tmpVel As Vector3

        ' The strike point is 4 ahead on foot. In flight it is 4 plus 0.7 of horizontal speed,
        ' e.g. 18 at speed 20.
        If Not bFlying Then
            tmpPos = attacker.GetOffsetPosition(Vector3.RelativeFront * 4)
        Else
            tmpVel = flightAux.Velocity
            tmpVel.Z = 0

            tmpPos = attacker.GetOffsetPosition(Vector3.RelativeFront * (4 + (tmpVel.Length * 0.7)))
        End If

        ' The attacker is frozen through the strike and released after the clip is sped up at the
        ' end.
        attacker.FreezePosition = True

        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", attacker)


        grabbedpoleHitObject.ApplyForce(Vector3.Normalize(tmpPos - grabbedpoleHitObject.Position) * 50)

        Dim isFirstTick As Boolean = True

        ' The strike phase ends at 80 percent of the clip, or 70 percent for the left swing.
        Dim maxTime As Double = 0.8
        If lampPoleAttackCounter = 2 Then maxTime = 0.7

        Dim tmpList As List(Of Ped)
        Dim tmpVehList As List(Of Vehicle)

        tmpList = New List(Of Ped)
        tmpVehList = New List(Of Vehicle)


        Dim tmpTarget As Ped
        While (tmpTime > 0) AndAlso (tmpTime < maxTime) AndAlso (attacker.Animation.isPlaying(animSetBaseball, tmpAnim))
            tmpTime = attacker.Animation.GetCurrentAnimationTime(animSetBaseball, tmpAnim)

            ' Hits are gathered once, on the first pass past 50 percent. Half of maxTime is 0.4 or
            ' 0.35, so the side force below always applies on that pass.
            If (tmpTime > 0.5) AndAlso (isFirstTick) Then
                isFirstTick = False

                For Each tmpTarget In World.GetPeds(tmpPos, 5)
                    If Exists(tmpTarget) AndAlso tmpTarget <> attacker AndAlso (Not tmpTarget.isInVehicle) AndAlso (Not tmpList.Contains(tmpTarget)) Then
                        ' Peds within 5 of the strike point on foot, within 3 in height and not
                        ' yet hit are ragdolled for 1 s and pushed. The right swing pushes left,
                        ' the left swing right, and the ground swing forward and down.
                        If Math.Abs(tmpTarget.Position.Z - attacker.Position.Z) < 3 Then
                            tmpList.Add(tmpTarget)

                            tmpTarget.ForceRagdoll(1000, True)

                            If tmpTime > maxTime * 0.5 Then
                                If tmpAnim = animBaseballHitRight Then
                                    tmpTarget.ApplyForce(attacker.GetOffsetPosition(Vector3.RelativeLeft * 5) - attacker.Position)
                                ElseIf tmpAnim = animBaseballHitLeft Then
                                    tmpTarget.ApplyForce(attacker.GetOffsetPosition(Vector3.RelativeRight * 5) - attacker.Position)
                                Else
                                    tmpTarget.ApplyForce((attacker.Direction * 5) + (Vector3.WorldDown * 20))
                                End If
                            End If


                            Dim tmpVec2 As Vector3, pFinal, pIni As Vector3

                            pFinal = tmpTarget.Position + (Vector3.WorldUp * 2)
                            pIni = tmpTarget.Position + (Vector3.WorldDown * 2)
                            GTA.Native.Function.Call("fire_single_bullet", pFinal.X, pFinal.Y, pFinal.Z, pIni.X, pIni.Y, pIni.Z, 100)

                            ' When another ped swings and the target is the player, a second
                            ' bullet with damage 200 is fired.
                            If tmpTarget = Player.Character Then
                                pFinal = tmpTarget.Position + (Vector3.WorldUp * 2)
                                pIni = tmpTarget.Position + (Vector3.WorldDown * 2)
                                GTA.Native.Function.Call("fire_single_bullet", pFinal.X, pFinal.Y, pFinal.Z, pIni.X, pIni.Y, pIni.Z, 200)
                            End If
                        End If
                    End If
                Next

                Dim tmpTargetVeh As Vehicle

                For Each tmpTargetVeh In World.GetVehicles(tmpPos, 10)
                    If Exists(tmpTargetVeh) AndAlso (Not tmpVehList.Contains(tmpTargetVeh)) Then
                        ' Non-helicopters must be within 4 in height and 5 from the attacker.
                        ' Helicopters within 10 of the strike point are always hit.
                        If (Math.Abs(tmpTargetVeh.Position.Z - attacker.Position.Z) < 4) AndAlso (Not tmpTargetVeh.Model.isHelicopter) AndAlso (tmpTargetVeh.Position.DistanceTo(attacker.Position) <= 5) Then
                        ElseIf Not tmpTargetVeh.Model.isHelicopter Then
                            Continue For
                        End If


                        tmpVehList.Add(tmpTargetVeh)

                        tmpTargetVeh.ApplyForce(Vector3.WorldDown * 15 + (tmpDir * 6))
                        If (tmpTime > maxTime * 0.5) Then
                            If tmpAnim = animBaseballHitRight Then
                                tmpTargetVeh.ApplyForce(attacker.GetOffsetPosition(Vector3.RelativeLeft * 5) - attacker.Position)
                            ElseIf tmpAnim = animBaseballHitLeft Then
                                tmpTargetVeh.ApplyForce(attacker.GetOffsetPosition(Vector3.RelativeRight * 5) - attacker.Position)
                            Else
                                tmpTargetVeh.ApplyForce((attacker.Direction * 5) + (Vector3.WorldDown * 20))
                            End If
                        End If

                        If tmpTargetVeh.Model.isHelicopter Then
                            ' A helicopter hit halves its speed and gets a rocket explosion on its
                            ' left side.
                            tmpTargetVeh.Speed *= 0.5

                            World.AddExplosion(tmpTargetVeh.GetOffsetPosition(Vector3.RelativeLeft * tmpTargetVeh.Model.GetDimensions.X * 0.25), ExplosionType.Rocket, 100, False, True, 0)
                        End If
                    End If
                Next
            End If

            Wait(10)
            If playerFlight Then
                flightAux.Rotation = tmpRot
                flightAux.Speed = tmpSpeed * 0.9
            End If
        End While

        ' Running the clip at speed 15 ends the swing almost at once.
        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", attacker, animSetBaseball.Name, tmpAnim, 15.0)

        OH.hideObject(grabbedpoleHitObject)

        attacker.FreezePosition = False

        ' Cycles 1, 2, 3, then back to 1.
        lampPoleAttackCounter += 1

        If lampPoleAttackCounter > 3 Then lampPoleAttackCounter = 1

        ' In flight the pole goes back onto flightAux and the vehicle is unfrozen.
        If (playerFlight) Then
            flightAux.FreezePosition = False

            grabbedPoleOld.Detach()
            GTA.Native.Function.Call("ATTACH_OBJECT_TO_car", grabbedPoleOld, flightAux, False, 0.25, -0.4, 0.1, Helper.DegreeToRadian(-75), 0, 0)
        End If

        scarePeds()
    End Sub

    ''' <summary>
    ''' Each tick: maintains a held car or pole (drop on ragdoll or death, attack on the attack
    ''' input), then uses the grab key to pick up a car or pole, or to drop what is held.
    ''' </summary>
    Private Sub GrabTick()
        If Exists(liftedCar) Then
            If (Player.Character.Weapons.Current <> Weapon.Unarmed) Then
                Player.Character.Weapons.Unarmed.Select()

                GTA.Native.Function.Call("HIDE_CHAR_WEAPON_FOR_SCRIPTED_CUTSCENE", Player.Character, 1)
            End If

            ' A ragdolled or dead player drops the car: it is detached with collision restored and
            ' cleared.
            If (Player.Character.isRagdoll) OrElse (Player.Character.Health <= 0) Then
                GTA.Native.Function.Call("detach_car", liftedCar)
                myNatives.setCarCollision(liftedCar, True)

                liftedCar = Nothing

                OH.hideObject(liftCar_AttachPoint)

                Exit Sub
            End If

            ' The stored rotation is applied first, then its yaw is updated for the next tick from
            ' the current facing.
            liftedCar.Rotation = liftedCarOriginalRotation

            liftedCarOriginalRotation.Z = Helper.DirectionToRotation(Player.Character.Direction, 0).Z - liftedCarZRotDif

            If Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) Then
                If bFlying Then
                    myNatives.securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown05)
                Else
                    myNatives.securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown05)
                End If
            End If

            ' The raw attack input throws the car, even though bAttackDown is suppressed while
            ' holding.
            If (bAttackDown2) Then
                'lancia auto
                liftedCarAttack()
            End If
        ElseIf Exists(grabbedPole) Then
            ' A ragdolled or dead player lets go of the pole, which is pushed toward the player's
            ' right.
            If (Player.Character.isRagdoll) OrElse (Player.Character.Health <= 0) Then
                grabbedPole.Detach()

                grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)

                grabbedPole = Nothing
            End If
        End If

        If Exists(grabbedPole) Then
            If (Player.Character.Weapons.Current <> Weapon.Unarmed) Then
                Player.Character.Weapons.Unarmed.Select()

                GTA.Native.Function.Call("HIDE_CHAR_WEAPON_FOR_SCRIPTED_CUTSCENE", Player.Character, 1)
            End If

            If (bAttackDown2) Then
                grabbedPoleAttack(Player.Character)
            End If
        End If


        ' Grab uses edge detection: bGrabButtonUp must be true before a press can grab or drop,
        ' and it is only restored at the end of the tick while something is held or the key is up.
        Dim bGrabDown As Boolean = (Game.isKeyPressed(hkGrab)) OrElse (XControl.isButtonDown(XControl.BUTTON_B, 0))

        If bGrabButtonUp Then
            If bGrabDown Then
                ' A press with empty hands first tries a vehicle, then (on foot, if none was
                ' taken) a pole.
                If Not Exists(liftedCar) AndAlso Not Exists(grabbedPole) Then
                    Player.Character.FreezePosition = False

                    OH.hideObject(liftCar_AttachPoint)

                    liftedCar = Nothing
                    grabbedPole = Nothing

                    Dim carHitDist As Double = 10

                    Dim tmpDir As Vector3

                    tmpDir = Game.CurrentCamera.Direction
                    tmpDir.Z = 0

                    Dim fartherPositions As Boolean = False

                    Dim tmpPos As Vector3

                    ' In flight the rotation of flightAux is saved in tmpPos and restored during
                    ' the lift, so the pickup does not turn the vehicle.
                    If bFlying Then
                        fartherPositions = True

                        tmpPos = flightAux.Rotation
                    End If


                    If (Not Player.Character.isRagdoll) AndAlso (Player.Character.Health > 0) Then
                        ' Candidates are vehicles within 5 of the point 2 ahead, touching the
                        ' player or flightAux.
                        For Each tmpVeh In World.GetVehicles(Player.Character.Position + Player.Character.Direction * 2, 5)
                            If (Exists(tmpVeh) AndAlso tmpVeh <> flightAux AndAlso Player.Character.isTouching(tmpVeh)) OrElse flightAux.isTouching(tmpVeh) Then
                                bShouldExistsLiftedCar = True
                                bGrabButtonUp = False

                                liftedCar = tmpVeh


                                ' The held car stays mission-required; unlike the timed flags,
                                ' nothing in the shown code clears it.
                                liftedCar.isRequiredForMission = True

                                liftedCarOriginalRotation = tmpVeh.Rotation
                                tmpVeh.Speed = 0

                                If bFlying Then
                                    flightAux.FreezePosition = True
                                    ' In flight, flightAux is moved beside the car when it is more
                                    ' than 3 away.
                                    If (flightAux.Position.DistanceTo(tmpVeh.Position) > 3) Then flightAux.Position = tmpVeh.GetOffsetPosition(Vector3.RelativeRight)
                                End If

                                Player.Character.FreezePosition = True

                                OH.releaseObject(liftCar_AttachPoint, True, False)
                                liftCar_AttachPoint.AttachToPed(Player.Character, Bone.Spine2, New Vector3(1.5, 0, 0), Vector3.Zero)

                                ' Yaw offset between the car and the camera, so the car keeps its
                                ' relative angle while carried.
                                liftedCarZRotDif = tmpVeh.Rotation.Z - Game.CurrentCamera.Rotation.Z

                                myNatives.securePlayAnim(Player.Character, animSetLiftCars_lift, animLiftCar_Pick, 20, AnimationFlags.None)
                                Wait(100)

                                If fartherPositions Then
                                    flightAux.Rotation = tmpPos
                                End If

                                Dim tmpTime As Double = 0
                                Dim tmpB As Boolean = True

                                Dim tmpX, tmpY As Double

                                ' Per-tick levelling steps are 2 percent of the car's original
                                ' pitch and roll. A car pitched 30 degrees loses 0.6 degrees per
                                ' tick.
                                tmpX = Math.Abs(liftedCarOriginalRotation.X) * 0.02
                                tmpY = Math.Abs(liftedCarOriginalRotation.Y) * 0.02

                                While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                    ' The pick clip runs at 2.5 speed; the car is held still until
                                    ' the clip reaches 85 percent.
                                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)

                                    tmpTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)
                                    liftedCar.Speed = 0

                                    ' Past 60 percent, collision is turned off once with a landing
                                    ' sound. Pitch above 10 and roll above 5 are levelled, and the
                                    ' car is pulled toward 3 above the player.
                                    If tmpTime > 0.85 Then
                                        Exit While
                                    ElseIf tmpTime > 0.6 Then
                                        If tmpB Then
                                            tmpB = False
                                            myNatives.setCarCollision(liftedCar, False)

                                            GTA.Native.Function.Call("play_sound_from_ped", -1, "vehicle_jump_land", Player.Character)
                                        End If


                                        If liftedCarOriginalRotation.X > 10 Then
                                            liftedCarOriginalRotation.X = liftedCarOriginalRotation.X - tmpX

                                            If liftedCarOriginalRotation.X < 0 Then liftedCarOriginalRotation.X = 0
                                        End If
                                        If liftedCarOriginalRotation.X < -10 Then
                                            liftedCarOriginalRotation.X = liftedCarOriginalRotation.X + tmpX

                                            If liftedCarOriginalRotation.X > 0 Then liftedCarOriginalRotation.X = 0
                                        End If
                                        If liftedCarOriginalRotation.Y > 5 Then
                                            liftedCarOriginalRotation.Y = liftedCarOriginalRotation.Y - tmpY

                                            If liftedCarOriginalRotation.Y < 0 Then liftedCarOriginalRotation.Y = 0
                                        End If
                                        If liftedCarOriginalRotation.Y < -5 Then
                                            liftedCarOriginalRotation.Y = liftedCarOriginalRotation.Y + tmpY

                                            If liftedCarOriginalRotation.Y > 0 Then liftedCarOriginalRotation.Y = 0
                                        End If

                                        liftedCar.Rotation = liftedCarOriginalRotation


                                        liftedCar.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - liftedCar.Position) * 4)
                                    End If


                                    Wait(10)

                                    If fartherPositions Then
                                        flightAux.Rotation = tmpPos
                                    End If
                                End While

                                ' Pitch and roll are zeroed after the lift, so the car is carried
                                ' level.
                                liftedCarOriginalRotation.X = 0
                                liftedCarOriginalRotation.Y = 0

                                ' The car is attached only if the clip passed 60 percent;
                                ' otherwise nothing holds it.
                                If tmpTime > 0.6 Then
                                    myNatives.securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown05)

                                    myNatives.setCarCollision(liftedCar, False)

                                    ' If dimensions cannot be read, 2 straight up is used, giving
                                    ' liftedCarAimAux of -0.4.
                                    Try
                                        liftedCarDimensions = liftedCar.Model.GetDimensions
                                    Catch
                                        liftedCarDimensions = Vector3.WorldUp * 2
                                    End Try

                                    liftedCarAimAux = liftedCarDimensions.Length * -0.2

                                    If Not bFlying Then
                                        ' On foot the car hangs from the spine attach point; in
                                        ' flight it sits 1.22 above flightAux.
                                        GTA.Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCar, liftCar_AttachPoint, False, 0, liftedCarDimensions.Z * -0.28, 0.5, 0, 0, 0, 0, 0, 0) 'liftedCar, object, BOOL bCollision, float xOffset, float yOffset, float zOffset, float xRot, float yRot, float zRot, BOOL bFixedRot, BOOL isRelative, BOOL ignoreInitOffset
                                    Else
                                        GTA.Native.Function.Call("ATTACH_CAR_TO_CAR", liftedCar, flightAux, False, 0, 0, 1.22, Helper.DegreeToRadian(liftedCarOriginalRotation.X), Helper.DegreeToRadian(liftedCarOriginalRotation.Y), Helper.DegreeToRadian(liftedCarOriginalRotation.Z))
                                    End If

                                    Wait(50)

                                    myNatives.setCarCollision(liftedCar, False)

                                    If fartherPositions Then
                                        flightAux.Rotation = tmpPos
                                    End If
                                End If

                                Player.Character.FreezePosition = False
                                If (bFlying) Then flightAux.FreezePosition = False


                                Exit For
                            End If
                        Next

                        ' Pole pickup works only on foot and only if no car was taken. The pole
                        ' list is rebuilt from nearby objects first.
                        If (Not bFlying) AndAlso (Not Exists(liftedCar)) Then
                            SearchForObjectsAsWeapons()

                            For Each tmpLP In lampPoles
                                If Exists(tmpLP) Then
                                    ' Damaged poles are skipped.
                                    If Not GTA.Native.Function.Call(Of Boolean)("HAS_OBJECT_BEEN_DAMAGED", tmpLP) Then
                                        ' A pole qualifies when the player touches it, or when
                                        ' lampPoleAux is within 1.75 of it and the player touches
                                        ' lampPoleAux.
                                        If (Not Player.Character.isTouching(tmpLP)) AndAlso ((tmpLP.Position.DistanceTo(lampPoleAux.Position) >= 1.75) OrElse (Not Player.Character.isTouching(lampPoleAux))) Then
                                            Continue For
                                        End If

                                        ' A previously held real pole is detached before the new
                                        ' one is used.
                                        If Exists(grabbedPoleOld) Then
                                            grabbedPoleOld.Detach()
                                            grabbedPoleOld = Nothing
                                        End If

                                        ' lampPoleAux is added to the list, so the next search can
                                        ' match it through its nearness to the real pole.
                                        If (Not lampPoles.Contains(lampPoleAux)) Then lampPoles.Add(lampPoleAux)

                                        grabbedPoleRestoreFlightObj = True

                                        grabbedPoleOld = tmpLP

                                        grabbedPole = lampPoleAux

                                        bGrabButtonUp = False

                                        OH.releaseObject(liftCar_AttachPoint, True, False)
                                        ' The attach point moves from the spine to the left hand
                                        ' for pole holding.
                                        liftCar_AttachPoint.AttachToPed(Player.Character, Bone.LeftHand, Vector3.Zero, Vector3.Zero)

                                        myNatives.securePlayAnim(Player.Character, animSetLiftCars_lift, animLiftCar_Pick, 20, AnimationFlags.None)
                                        Wait(100)

                                        Dim tmpTime2 As Double = 0
                                        Dim tmpB2 As Boolean = True

                                        Player.Character.FreezePosition = True

                                        While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                            GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)

                                            tmpTime2 = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)
                                            grabbedPole.Velocity = Vector3.Zero

                                            If tmpTime2 > 0.85 Then
                                                Exit While
                                            ElseIf tmpTime2 > 0.6 Then
                                                ' Once past 60 percent: the pole's health is set to
                                                ' 999 and its lights are turned off. lampPoleAux is
                                                ' attached to the hand point, and the real pole is
                                                ' hung 1.7 below it.
                                                If tmpB2 Then
                                                    tmpB2 = False

                                                    GTA.Native.Function.Call("SET_OBJECT_HEALTH", tmpLP, 999.0)
                                                    GTA.Native.Function.Call("play_sound_from_ped", -1, "jump_landing_metal_multi_rand_03", Player.Character)

                                                    OH.releaseObject(lampPoleAux, True, False)

                                                    GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", lampPoleAux, liftCar_AttachPoint, False, 0.1, 0.15, 0.8, 0, 0, 0)

                                                    GTA.Native.Function.Call("SET_OBJECT_LIGHTS", tmpLP, 0)

                                                    tmpLP.Detach()

                                                    GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", tmpLP, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)
                                                End If

                                                grabbedPole.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - grabbedPole.Position) * 4)
                                            End If

                                            Wait(10)
                                        End While

                                        Player.Character.FreezePosition = False

                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' A press while holding a car drops it: collision back on, a light push, the
                    ' throw clip, and a stronger forward push 200 ms later.
                    If Exists(liftedCar) Then
                        GTA.Native.Function.Call("detach_car", liftedCar)
                        myNatives.setCarCollision(liftedCar, True)
                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction)

                        myNatives.securePlayAnim(Player.Character, animSetLiftCars_throw, animLiftCar_throw, 8, AnimationFlags.Unknown01)

                        Wait(200)
                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction * 6)

                        liftedCar = Nothing
                    ElseIf Exists(grabbedPole) Then
                        If bFlying Then
                            grabbedPoleOld.Detach()
                            GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", grabbedPoleOld, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)
                        End If

                        grabbedPole.Detach()
                        grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)
                        grabbedPole = Nothing

                        ' Blocks for 500 ms after the drop while keeping flight speed and heading.
                        Dim tmpTime As Double = 500

                        While tmpTime > 0
                            tmpTime -= Me.Interval

                            Wait(Me.Interval)

                            If bFlying Then
                                flightAux.Speed = mySpeed
                                flightAux.Rotation = Game.CurrentCamera.Rotation
                            End If
                        End While
                    End If

                    ' The attach point is put away, and bGrabButtonUp stays False until the key is
                    ' released.
                    OH.hideObject(liftCar_AttachPoint)
                    bGrabButtonUp = False
                End If
            End If
        End If


        ' While holding, and after a drop, bGrabButtonUp becomes true only after the key is
        ' released, so one press grabs and a later press drops.
        If Exists(liftedCar) OrElse Exists(grabbedPole) OrElse Not bGrabDown Then
            bGrabButtonUp = Not bGrabDown
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds lampPoles from objects of the listed model names within 50 of the player.
    ''' </summary>
    Private Sub SearchForObjectsAsWeapons()
        lampPoles.Clear()

        searchForObjects("bm_nylamp1", lampPoles)
        searchForObjects("bm_nylamp1a", lampPoles)
        searchForObjects("bm_nylamp1c", lampPoles)
        searchForObjects("bm_nylamp2a", lampPoles)
        searchForObjects("bm_nylamp2b", lampPoles)
        searchForObjects("bm_nylamp3", lampPoles)
        searchForObjects("bm_nylamp4", lampPoles)
        searchForObjects("bm_nylamp5", lampPoles)
        searchForObjects("bm_nylamp6", lampPoles)
        searchForObjects("bm_nylamp6a", lampPoles)
        searchForObjects("bm_nylamp6c", lampPoles)
        searchForObjects("bm_nylamp7", lampPoles)
        searchForObjects("bm_nylamp7_b", lampPoles)
        searchForObjects("bm_nylamp7_c", lampPoles)
        searchForObjects("bm_nylamp8a", lampPoles)
        searchForObjects("bm_nylamp9", lampPoles)
        searchForObjects("bm_nylamp10", lampPoles)
        searchForObjects("bm_nylamp110b", lampPoles)
        searchForObjects("bm_nylamp12", lampPoles)
        searchForObjects("bm_nylamp1_italy", lampPoles)
        searchForObjects("cj_nylamp1", lampPoles)
        searchForObjects("cj_nylamp2", lampPoles)
        searchForObjects("cj_nylamp2b", lampPoles)
        searchForObjects("bm_nytraflite2b", lampPoles)
        searchForObjects("bm_nytraflite3a", lampPoles)
        searchForObjects("bm_nytraflite3b", lampPoles)
        searchForObjects("bm_nytraflite3c", lampPoles)
        searchForObjects("bm_nytraflite6c", lampPoles)
        searchForObjects("bm_nytraflite6c2", lampPoles)
        searchForObjects("bm_nytraflite6d", lampPoles)
        searchForObjects("bm_nytraflite6d2", lampPoles)
        searchForObjects("bm_nytraflite8", lampPoles)
        searchForObjects("bm_nypedcross1", lampPoles)
        searchForObjects("bm_nypedcross2", lampPoles)
    End Sub

    ''' <summary>
    ''' Adds every existing object with the given model name that lies within 50 of the player to
    ''' anList.
    ''' </summary>
    Private Sub searchForObjects(ByVal name As String, ByRef anList As List(Of GTA.Object))
        For Each tempObj In World.GetAllObjects(name)
            If Exists(tempObj) Then
                If tempObj.Position.DistanceTo(Player.Character.Position) < 50 Then
                    anList.Add(tempObj)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Entry built by setRestoreEntityMissionReq and added to restorePedMissionReq.
    ''' </summary>
    Dim tmpRestoreEntityMIssionReq As TrestoreMissionReq
    Dim restorePedMissionReq As List(Of TrestoreMissionReq)

    ''' <summary>
    ''' Queue entry for one ped or one vehicle, never both, with 500 ms left before its mission flag
    ''' is cleared.
    ''' </summary>
    Private Class TrestoreMissionReq
        Public v As Vehicle
        Public p As Ped
        Public time As Double

        Public Sub New()
            v = Nothing
            p = Nothing

            time = 500
        End Sub
    End Class

    ''' <summary>
    ''' Counts down each entry by the interval. At zero it clears the flag on its ped or vehicle and
    ''' removes the entry, iterating backward so RemoveAt does not skip an entry.
    ''' </summary>
    Private Sub restoreEntityMissionReqTick()
        If restorePedMissionReq.Count > 0 Then
            Dim i As Short

            For i = (restorePedMissionReq.Count() - 1) To 0 Step -1
                If restorePedMissionReq(i).time > 0 Then
                    restorePedMissionReq(i).time -= Me.Interval

                    If restorePedMissionReq(i).time <= 0 Then
                        ' Errors from entities that vanished are swallowed, and the entry is
                        ' removed either way.
                        Try
                            If Exists(restorePedMissionReq(i).p) Then
                                restorePedMissionReq(i).p.isRequiredForMission = False
                            End If

                            If Exists(restorePedMissionReq(i).v) Then
                                restorePedMissionReq(i).v.isRequiredForMission = False
                            End If
                        Catch
                        End Try

                        restorePedMissionReq.RemoveAt(i)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Flags peds and vehicles within dist of the player as mission-required for 500 ms. The caller
    ''' and the player's current vehicle are excluded.
    ''' </summary>
    Private Sub setRestoreEntityMissionReq(ByVal caller As Ped, ByVal dist As Double)
        Dim notInList As Boolean
        Dim ptmp As TrestoreMissionReq

        For Each tmpPed In World.GetPeds(Player.Character.Position, dist)
            ' Entities already mission-required are skipped, so flags set elsewhere are never
            ' cleared by the tick.
            If Exists(tmpPed) AndAlso (tmpPed <> caller) AndAlso (Not tmpPed.isRequiredForMission) Then
                notInList = False

                ' notInList becomes True when the ped is already queued; only peds without a match
                ' get a new entry.
                For Each ptmp In restorePedMissionReq
                    If ptmp.p = tmpPed Then
                        notInList = True

                        Exit For
                    End If
                Next

                If Not notInList Then
                    tmpRestoreEntityMIssionReq = New TrestoreMissionReq
                    tmpRestoreEntityMIssionReq.p = tmpPed

                    Try
                        tmpPed.isRequiredForMission = True
                    Catch
                    End Try

                    restorePedMissionReq.Add(tmpRestoreEntityMIssionReq)
                End If
            End If
        Next

        Dim vtmp As TrestoreMissionReq

        ' Vehicles follow the same rule as peds, matched on v instead of p.
        For Each tmpVeh In World.GetVehicles(Player.Character.Position, dist)
            If Exists(tmpVeh) AndAlso tmpVeh <> Player.Character.CurrentVehicle AndAlso (Not tmpVeh.isRequiredForMission) Then
                notInList = False

                For Each vtmp In restorePedMissionReq
                    If vtmp.v = tmpVeh Then
                        notInList = True

                        Exit For
                    End If
                Next

                If Not notInList Then
                    tmpRestoreEntityMIssionReq = New TrestoreMissionReq
                    tmpRestoreEntityMIssionReq.v = tmpVeh

                    Try
                        tmpVeh.isRequiredForMission = True
                    Catch
                    End Try

                    restorePedMissionReq.Add(tmpRestoreEntityMIssionReq)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Entry built by heliTick and added to shootingHeliList.
    ''' </summary>
    Dim tmpShootingHeli As TShootingHeli
    Dim shootingHeliList As List(Of TShootingHeli)
    Dim timeSearchForHeli As Double

    ''' <summary>
    ''' Wrapper that makes a helicopter fire at a position when the target lies roughly along its
    ''' heading.
    ''' </summary>
    Private Class TShootingHeli
        Public heli As Vehicle = Nothing
        ''' <summary>
        ''' Alternates between 2 and -2 on every call, starting at 2, so shots come from the right
        ''' and left side in turn.
        ''' </summary>
        Private shootSide As Short = -2
        Private timeWait As Double = 0

        Public Sub New(ByVal h As Vehicle)
            heli = h
        End Sub

        ''' <summary>
        ''' Fires one bullet with tracer and muzzle effects when pos is close to the point straight
        ''' ahead of the helicopter at the target's distance.
        ''' </summary>
        Public Sub shootAtPos(ByVal pos As Vector3)
            If heli Is Nothing Then Exit Sub

            Dim tmpDist As Double
            Dim tmpPos2 As Vector3

            shootSide *= -1

            tmpDist = pos.DistanceTo(heli.Position)
            tmpPos2 = heli.Position + (heli.Direction * tmpDist)

            Dim tmpLimit As Double

            tmpLimit = tmpDist

            ' Aim tolerance is 20 percent of a limit: the distance itself up to 20 (e.g. 15 gives
            ' 3), 50 from 20 to 50 (10), 70 from 50 to 100 (14), and 200 beyond (40).
            If tmpDist > 100 Then
                tmpLimit = 200
            ElseIf tmpDist > 50 Then
                tmpLimit = 70
            ElseIf tmpDist > 20 Then
                tmpLimit = 50
            End If

            If pos.DistanceTo(tmpPos2) < (tmpLimit * 0.2) Then
                ' Muzzle 2 to the side, 2 ahead and 0.2 up; the tracer direction aims 5 past a
                ' point within 0.2 of the target.
                Dim tmpPos As Vector3 = heli.GetOffsetPosition(Vector3.RelativeRight * shootSide + Vector3.RelativeFront * 2 + Vector3.RelativeTop * 0.2)
                Dim tmpDir As Vector3
                Dim tmpDir2 As Vector3

                tmpDir = Vector3.Normalize(pos - tmpPos)

                tmpDir2 = Vector3.Normalize(pos.Around(0.2) + (tmpDir * 5) - tmpPos)

                Dim tmpRot As Vector3 = Helper.DirectionToRotation(tmpDir2, 0)
                Dim tmpPos3 As Vector3

                tmpPos3 = tmpPos + (tmpDir2 * tmpDist)

                GTA.Native.Function.Call("TRIGGER_PTFX", "wpn_bullet_trace", tmpPos.X, tmpPos.Y, tmpPos.Z, -90.0 + tmpRot.X, 0, tmpRot.Z, 3.0)
                GTA.Native.Function.Call("TRIGGER_PTFX", "muz_minigun", tmpPos.X, tmpPos.Y, tmpPos.Z, tmpRot.X, 0, tmpRot.Z, 1.0)
                tmpPos += (heli.Direction * 2)
                ' The bullet starts 2 further ahead and ends at the target's distance along the
                ' jittered direction, with damage 50.
                GTA.Native.Function.Call("FIRE_SINGLE_BULLET", tmpPos.X, tmpPos.Y, tmpPos.Z, tmpPos3.X, tmpPos3.Y, tmpPos3.Z, 50)

                GTA.Native.Function.Call("play_sound_from_position", -1, "heli_minigun_shot", tmpPos.X, tmpPos.Y, tmpPos.Z)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' While the player is wanted, every 500 ms it adds nearby helicopters of the named model
    ''' within 200 to the list without duplicates. Every tick each listed one that is alive and is
    ''' not the player's vehicle fires; the others are removed.
    ''' </summary>
    Private Sub heliTick()
        Try
            If timeSearchForHeli <= 0 Then
                timeSearchForHeli = 500

                If myNatives.getWantedLevel() > 0 Then
                    Dim tmpPlayer, tmpCoplayer As Ped

                    tmpPlayer = Nothing
                    tmpCoplayer = Nothing

                    For Each tmpHeli In World.GetVehicles(Player.Character.Position, 200, "annihilator")
                        If Exists(tmpHeli) Then
                            Dim flag As Boolean = False

                            'check list duplicate
                            For Each existingHeli As TShootingHeli In shootingHeliList
                                If existingHeli.heli = tmpHeli Then
                                    flag = True

                                    Exit For
                                End If
                            Next

                            If Not flag Then
                                tmpShootingHeli = New TShootingHeli(tmpHeli)
                                shootingHeliList.Add(tmpShootingHeli)
                            End If
                        End If
                    Next
                End If
            Else
                timeSearchForHeli -= Me.Interval
            End If

            ' Walks backward so RemoveAt does not skip entries; the surrounding Try swallows any
            ' error for the whole tick.
            For i As Short = (shootingHeliList.Count() - 1) To 0 Step -1
                If Exists(shootingHeliList(i).heli) AndAlso (shootingHeliList(i).heli.Health > 0) AndAlso (shootingHeliList(i).heli <> Player.Character.CurrentVehicle) Then
                    shootingHeliList(i).shootAtPos(Player.Character.Position)
                Else
                    shootingHeliList.RemoveAt(i)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One on-screen message with a lifetime measured in frames: Display sets it and Tick draws it
    ''' on each graphics event until timeCount reaches time.
    ''' </summary>
    Private Class TDisplayMsg
        Private sMsg As String
        Private time As Double
        Private timeCount As Double
        Private bDisplay As Boolean
        Private x As Short

        Public Sub New()
            sMsg = ""
            time = 3000
            timeCount = 0

            bDisplay = False
        End Sub

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False

            time = display_time
            timeCount = 0

            ' Four spaces are appended, and Trim is used for the blank check and centring. An
            ' all-blank message is not shown.
            sMsg = sMessage & "    "

            bDisplay = sMsg.Trim.Length > 0
            ' Centres the text assuming 10 units per character around 840. "Superman powers ON..."
            ' has 21 characters, so x = 840 - 105 = 735.
            x = 840 - (sMsg.Trim.Length / 2 * 10)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If (bDisplay) AndAlso (sMsg.Length > 0) AndAlso (timeCount < time) Then
                ' Each drawn frame adds 20, so 2000 means 100 frames regardless of the real frame
                ' time.
                timeCount += 20

                ' Draws at a fixed y of 950, with x scaled by height_Coef.
                drawTextWithEffect(e, sMsg, x * height_Coef, 950)
            End If
        End Sub
    End Class
End Class
