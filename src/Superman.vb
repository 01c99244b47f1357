' Runs a superhero script: each tick it checks readiness, polls a shared menu request, maps
' controller buttons to menu actions, ticks the three menus and helper routines, then ticks each
' spawned hero and frozen ped before handling the player's powers, melee attacks and damagable
' objects. Keyboard input goes through key_down, which offers each key to the main, options and
' suit-options menus in turn and falls back to suit hotkeys. Spawned allies, enemies and killers
' share listSuper, which the tick loop and the remove routines shrink by walking it backwards.
' Option toggles flip shared flags and are written to the INI file at once.
#Region "Imports"

Imports GTA, GTA.Math, GTA.Native
Imports System.Windows.Forms

#End Region

Partial Public Class Superman : Inherits Script
#Region "Variables"

    Private sScriptName As String = "Superman"
    Private sScriptfile As String = "Superman"
    Private sKey As String = "xxxxxxxxxx"
    Private Shared sFilesPath As String = ".\scripts\superman files\"
    ''' <summary>
    ''' Declared without an instance, so it must be assigned before spawnAlly or spawnEnemy is
    ''' called with Nothing and has to pick a random suit.
    ''' </summary>
    Private Shared rndGen As Random

    Public mMenu As TMenu = Nothing
    Public mOptMenu As TMenu = Nothing
    Public mSuitsOptMenu As TMenu = Nothing
    Private tempMenu_lastSelectedSuit As TSuitClass.TSuit = Nothing

    Private menuIniFile As CustomIniFile
    ''' <summary>
    ''' Time of the last menu-display poll; since it starts at construction, the first poll happens
    ''' about one second after the script is created.
    ''' </summary>
    Private dCheckMenu As Date = Now
    ''' <summary>
    ''' Pressing this key, with kModKey held unless kModKey is Keys.None, makes key_down call
    ''' closeMenus and ignore the key otherwise.
    ''' </summary>
    Private kKeyToOpen As Keys = Keys.N
    Private kModKey As Keys = Keys.LControlKey
    Private iniFile As CustomIniFile

    ''' <summary>
    ''' Serves both as the tick interval in milliseconds and as the step added to iTickCounter each
    ''' tick.
    ''' </summary>
    Private iTimeToLive As Short = 5
    Private bLoadedPlayerPos As Boolean = True
    Private dLoadPlayerPos As Date

    Private Shared bDontUseScreenEffects As Boolean = False
    Private Shared bDontShakeCamera As Boolean = False
    Private Shared bDontIncreaseWantedLvl As Boolean = False
    ''' <summary>
    ''' Grows by iTimeToLive each tick and resets once past 1000; with a step of 5 it reaches 1000,
    ''' then 1005, then drops back to 0.
    ''' </summary>
    Private Shared iTickCounter As Short = 0

    ''' <summary>
    ''' Each entry is ticked every frame; an entry that throws stays in the list, unlike heroes and
    ''' frozen peds.
    ''' </summary>
    Private Shared listDamagableObj As New List(Of sDamagableObj)
    Private Shared listPlayerSuits As New List(Of Prop)

    Private bUsingController As Boolean = False
    Private dLastControllerInput As Date

    Private bFirstTick As Boolean = True
    Private bPlayerFlying As Boolean = False
    Private bPlayerHovering As Boolean = False
    Private bPlayerLanding As Boolean = False
    Private dLastLanding As Date
    Private bPlayerCharging As Boolean = False
    Private Shared dLastShake As Date
    Private bGrabbing As Boolean = False
    Private listTargetPeds As New List(Of Ped)
    Private listGrabbedPeds As New List(Of Ped)
    Private bLaserOn As Boolean = False
    Private bFreezeBreath As Boolean = False
    Private listThrownEntities As New List(Of Entity)
    Private bThrowing As Boolean = False
    Private bPulling As Boolean = False
    Private dLastThrow As Date
    Private eHeldEntity As Entity = Nothing
    Private vHeldOffset As Vector3
    Private dLastGrab As Date

    Private Shared fLaserRange As Double = 5000

    Private suitClass As TSuitClass = Nothing
    Private mPlayerModel As Model = Nothing

    ''' <summary>
    ''' Holds every spawned ally, enemy and killer; the bAlly, bEnemy and bKiller flags decide which
    ''' remove routine can take an entry out.
    ''' </summary>
    Private Shared listSuper As New List(Of THero)
    Private Shared hashPlayerBullet As Integer
    ''' <summary>
    ''' Entries that throw while ticking are dropped from the list by onTick.
    ''' </summary>
    Private Shared listTickObjects As New List(Of TFrozenPed)
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Interval is set from iTimeToLive, so the Tick handler fires about every 5 ms.
    ''' </summary>
    Public Sub New()
        Me.Interval = iTimeToLive
        Me.bLoadedPlayerPos = True
        Me.dLoadPlayerPos = Now
    End Sub

#End Region

#Region "Sub/Inits"

    ''' <summary>
    ''' Polls at most once per second, as the date check keeps cheaper ticks from reading the INI
    ''' file.
    ''' </summary>
    Private Sub checkMenuDisplay()
        If Now.Subtract(dCheckMenu).TotalMilliseconds > 1000 Then
            dCheckMenu = Now
            ' When the shared menu entry names this script, the entry is cleared first so the
            ' request is handled once, then the options menu is closed and the main menu is closed
            ' and reopened.
            If menuIniFile.settingsGetString("menu", "display", "", True) = THelper.getScriptname() Then
                menuIniFile.WriteINI("menu", "display", "")
                If mOptMenu IsNot Nothing Then mOptMenu.closeMenu()
                If mMenu IsNot Nothing Then
                    mMenu.closeMenu()
                    mMenu.showMenu()
                End If
            End If
        End If
    End Sub

    Private Sub initAnimDict()
        THelper.anim_requestDict("skydive@parachute@first_person", True, False)
        THelper.anim_requestDict("amb@world_human_muscle_flex@arms_at_side@idle_a", True, False)
        THelper.anim_requestDict("random@car_thief@victimpoints_ig_3", True, False)
        THelper.anim_requestDict("move_m@generic", True, False)
        THelper.anim_requestDict("rcmbarry", True, False)
        THelper.anim_requestDict("move_stealth@generic@core", True, False)
        THelper.anim_requestDict("facials@p_m_one@variations@elkcall", True, False)
        THelper.anim_requestDict("ragdoll@human", True, False)
        THelper.anim_requestDict("move_fall", True, False)
        THelper.anim_requestDict("veh@van@exit_skydive", True, False)
        THelper.anim_requestDict("rcmfanatic1", True, False)
        THelper.anim_requestDict("weapons@first_person@aim_rng@generic@projectile@grenade_str", True, False)
        THelper.anim_requestDict("skydive@freefall", True, False)
        THelper.anim_requestDict("swimming@scuba", True, False)
        THelper.anim_requestDict("melee@unarmed@streamed_core", True, False)
        THelper.anim_requestDict("melee@large_wpn@streamed_core", True, False)
        THelper.anim_requestDict("melee@small_wpn@streamed_core", True, False)
        THelper.anim_requestDict("melee@unarmed@streamed_core", True, False)
        THelper.anim_requestDict("ladders", True, False)
        THelper.anim_requestDict("veh@aligns@bike@ds", True, False)
        THelper.anim_requestDict("weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", True, False)
    End Sub

    Private Sub initPtfxs()
        THelper.ptfx_requestAsset("des_fib_floor")
        THelper.ptfx_requestAsset("scr_portoflsheist")
        THelper.ptfx_requestAsset("core")
        THelper.ptfx_requestAsset("scr_family1")
        THelper.ptfx_requestAsset("cut_jh_trev")
        THelper.ptfx_requestAsset("des_shipwreck")
        THelper.ptfx_requestAsset("scr_prologue")
        THelper.ptfx_requestAsset("des_pro_tree_crash")
        THelper.ptfx_requestAsset("des_train_crash")
        THelper.ptfx_requestAsset("scr_oddjobtraffickingair")
        THelper.ptfx_requestAsset("scr_minigamepilot")
        THelper.ptfx_requestAsset("scr_reconstructionaccident")
        THelper.ptfx_requestAsset("scr_agencyheistb")
        THelper.ptfx_requestAsset("scr_minigametennis")
        THelper.ptfx_requestAsset("scr_trevor2")
    End Sub

    ''' <summary>
    ''' None of the three menus is null-checked here, so all of them must exist before this runs.
    ''' </summary>
    Private Sub closeMenus()
        mOptMenu.closeMenu()
        mSuitsOptMenu.closeMenu()
        mMenu.closeMenu()
    End Sub

    Private Sub spawnAlly(ByVal tSuit As TSuitClass.TSuit)
        ' Next(0, Count) returns an index from 0 to Count - 1, so any suit in suitList can be
        ' chosen.
        If tSuit Is Nothing Then tSuit = TSuitClass.suitList(rndGen.Next(0, TSuitClass.suitList.Count))
        tSuit.mModel.Request()
        Script.Wait(10)

        ' Takes a point about 50 units from the player, lifts it 100 units so the ground search
        ' starts above it, and reads the ground height there.
        Dim vGround As Vector3 = THelper.getGroundPos(Game.Player.Character.Position.Around(50) + Vector3.WorldUp * 100)
        ' Keeps the spawn from ending up below the player, e.g. ground found at Z 10 with the
        ' player at Z 40 becomes Z 40.
        If vGround.Z < Game.Player.Character.Position.Z Then vGround.Z = Game.Player.Character.Position.Z

        ' The ally appears 25 units above the chosen point.
        Dim newPed As Ped = World.CreatePed(tSuit.mModel, vGround + Vector3.WorldUp * 25)
        Script.Wait(100)
        ' Creation can fail after the 100 ms wait; in that case nothing is added to listSuper and
        ' only a subtitle is shown.
        If THelper.Exists(newPed) Then
            tSuit.equip(newPed, False, False, False)
            Dim nSuper As New THero(newPed, tSuit)
            ' The player is set as the ally's AI_VIP, and bAlly marks it for removeAllies.
            nSuper.AI_VIP = Game.Player.Character
            nSuper.user.CurrentBlip.Sprite = 293
            nSuper.user.CurrentBlip.Color = BlipColor.Blue
            nSuper.user.CurrentBlip.Name = "Super Ally"
            nSuper.user.CurrentBlip.Scale = 0.5
            nSuper.bAlly = True
            listSuper.Add(nSuper)
        Else
            UI.ShowSubtitle("Error creating the Ally, try again...")
        End If
    End Sub

    ''' <summary>
    ''' bCheckPlayerWanted picks the kind of foe: True yields an entry flagged bEnemy, False one
    ''' flagged bKiller, and exactly one of the two flags is set.
    ''' </summary>
    Private Sub spawnEnemy(ByVal tSuit As TSuitClass.TSuit, ByVal bCheckPlayerWanted As Boolean)
        If tSuit Is Nothing Then tSuit = TSuitClass.suitList(rndGen.Next(0, TSuitClass.suitList.Count))
        tSuit.mModel.Request()
        Script.Wait(10)

        ' Unlike spawnAlly, the ground is searched straight above the player and the random offset
        ' of about 200 units is applied afterwards, with a 100-unit drop.
        Dim vGround As Vector3 = THelper.getGroundPos(Game.Player.Character.Position + Vector3.WorldUp * 100)
        If vGround.Z < Game.Player.Character.Position.Z Then vGround.Z = Game.Player.Character.Position.Z

        Dim newPed As Ped = World.CreatePed(tSuit.mModel, vGround.Around(200) + Vector3.WorldUp * 100)
        Script.Wait(100)
        If THelper.Exists(newPed) Then
            tSuit.equip(newPed, False, False, False)
            Dim nSuper As New THero(newPed, tSuit)
            nSuper.AI_Target = Game.Player.Character
            nSuper.user.CurrentBlip.Sprite = 293
            nSuper.user.CurrentBlip.Color = BlipColor.Red
            nSuper.user.CurrentBlip.Name = "Super Enemy"
            nSuper.user.CurrentBlip.Scale = 0.5
            nSuper.bEnemy = bCheckPlayerWanted
            nSuper.bKiller = Not bCheckPlayerWanted
            listSuper.Add(nSuper)
        Else
            UI.ShowSubtitle("Error creating the Enemy, try again...")
        End If
    End Sub

    ''' <summary>
    ''' Removes only entries flagged bEnemy, or only those flagged bKiller when
    ''' bRemoveKillersInstead is True; each hero is removed from the world before it leaves the
    ''' list.
    ''' </summary>
    Private Sub removeEnemies(ByVal bRemoveKillersInstead As Boolean)
        ' Walking from the end keeps RemoveAt from shifting entries that have not been checked
        ' yet.
        For i As Integer = listSuper.Count - 1 To 0 Step -1
            If bRemoveKillersInstead = False Then
                If listSuper(i).bEnemy = True Then
                    listSuper(i).remove(True)
                    listSuper.RemoveAt(i)
                End If
            Else
                If listSuper(i).bKiller = True Then
                    listSuper(i).remove(True)
                    listSuper.RemoveAt(i)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same backward walk as removeEnemies, limited to entries flagged bAlly.
    ''' </summary>
    Private Sub removeAllies()
        For i As Integer = listSuper.Count - 1 To 0 Step -1
            If listSuper(i).bAlly = True Then
                listSuper(i).remove(True)
                listSuper.RemoveAt(i)
            End If
        Next
    End Sub

    Private Shared Sub shootEntityWithBullet(ByVal eTarget As Entity, ByVal eAttacker As Entity)
        ' These native checks on hashPlayerBullet run before any bullet is fired, so the weapon
        ' hash is prepared on each call.
        If Not [Function].Call(Of Boolean)(CType(3955096325251305710, Hash), hashPlayerBullet) Then
            [Function].Call(CType(6071771004139350467, Hash), hashPlayerBullet, 31, 0)
            [Function].Call(CType(6071771004139350467, Hash), hashPlayerBullet, 31, 1)
        End If

        ' With bDontIncreaseWantedLvl on, a shot made by the player is fired with no owner instead
        ' of the player; shots from other attackers always name their attacker.
        If bDontIncreaseWantedLvl AndAlso eAttacker.Handle = Game.Player.Character.Handle Then
            ' The bullet starts at a point about 0.5 units around the target and aims at its
            ' origin, so it travels only a short distance.
            THelper.fireSingleBullet(eTarget.Position.Around(0.5), eTarget.GetOffsetInWorldCoords(Vector3.Zero), Nothing, 1, 1000, hashPlayerBullet, True, True, True, True)
        Else
            THelper.fireSingleBullet(eTarget.Position.Around(0.5), eTarget.GetOffsetInWorldCoords(Vector3.Zero), eAttacker, 1, 1000, hashPlayerBullet, True, True, True, True)
        End If
    End Sub

#End Region

#Region "Console Events"

    Private Sub onTick(sender As Object, e As EventArgs) Handles Me.Tick
        ' Nothing below runs until isScriptReady reports True, including menu ticks and hero
        ' updates.
        If Not isScriptReady() Then Exit Sub

        Dim vPlayerVector As Vector3 = [Function].Call(Of Vector3)(CType(&HE465D4AB7CA6AE72UL, Hash), Game.Player.Character)
        checkMenuDisplay()

        ' Controller use is read anew each tick, so the button mappings follow whichever device
        ' was used last.
        bUsingController = THelper.usingController()
        If bUsingController Then
            ' Holding the select-weapon button while dive is just pressed closes all menus.
            If THelper.isButtonPressed(THelper.controls.INPUT_SELECT_WEAPON) AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_DIVE, False) Then
                closeMenus()
            ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_WEAPON_WHEEL_NEXT, False) Then
                key_down(Keys.Return)
            End If
        End If

        mMenu.menuTick()
        mOptMenu.menuTick()
        mSuitsOptMenu.menuTick()
        THelper.update3DSoundPos()
        THelper.helper_tick()
        THelper.avoidRagdollTick()

        iTickCounter += iTimeToLive
        If iTickCounter > 1000 Then iTickCounter = 0

        ' Each hero ticks inside its own Try; a hero that throws is removed from listSuper and the
        ' rest still tick.
        For i As Short = CShort(listSuper.Count - 1) To 0 Step -1
            Try
                listSuper(i).tick()
            Catch ex As Exception
                listSuper.RemoveAt(i)
            End Try
        Next

        For i As Integer = listTickObjects.Count - 1 To 0 Step -1
            Try
                listTickObjects(i).tick()
            Catch ex As Exception
                listTickObjects.RemoveAt(i)
            End Try
        Next

        handlePlayerPowers()
        THelper.meleeAttacksTick()

        ' Exceptions from damagable objects are swallowed without removing the entry, so a failing
        ' object is tried again next tick.
        For i As Integer = listDamagableObj.Count - 1 To 0 Step -1
            Try
                listDamagableObj(i).tick()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Sub onKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        key_down(e.KeyCode)
    End Sub

    Private Sub key_down(kKey As Keys)
        ' Keys.None carries no key and is ignored.
        If kKey = Keys.None Then Exit Sub
        If kKey = kKeyToOpen Then
            If kModKey = Keys.None OrElse THelper._iskeyPressed(kModKey) Then
                closeMenus()
                Exit Sub
            End If
        End If

        ' While either menu is taking typed input, no key reaches the menus or the suit hotkeys.
        If mMenu.userInputInProgress OrElse mOptMenu.userInputInProgress Then
            Exit Sub
        ElseIf kKey = Keys.Back Then
            If mOptMenu.bMenuOn Then
                mOptMenu.closeMenu()
                mSuitsOptMenu.closeMenu()
                mMenu.showMenu()
                Exit Sub
            End If
        End If

        If mMenu.bMenuOn Then
            ' Ctrl+O stores the highlighted main-menu suit and opens the suit-options menu only if
            ' that suit has a non-empty sModel; the spawn items there use the stored suit.
            If kKey = Keys.O AndAlso THelper._iskeyPressed(Keys.ControlKey) Then
                tempMenu_lastSelectedSuit = mMenu.selectedItem.obj
                If tempMenu_lastSelectedSuit IsNot Nothing AndAlso tempMenu_lastSelectedSuit.sModel <> "" Then mMenu.closeMenu() : mSuitsOptMenu.showMenu()
                Exit Sub
            End If
        End If

        ' Menus are asked in order: mOptMenu sees the key only when mMenu did not select an item,
        ' and mSuitsOptMenu only when neither did.
        If mMenu.keyDown(kKey) = TMenu.menuResult.selectItem Then
            If mMenu.selectedItem.name = "close" Then
                Exit Sub
            ElseIf mMenu.selectedItem.name.StartsWith("suit_") Then
                If playerHero IsNot Nothing Then
                    ' suit is read before setPlayerSuit(Nothing) runs. Choosing the equipped
                    ' suit again only unequips it, while a different suit is equipped after the
                    ' old one is removed.
                    Dim temp As TSuitClass.TSuit = suit

                    setPlayerSuit(Nothing)
                    If temp Is mMenu.selectedItem.obj Then Exit Sub
                End If

                setPlayerSuit(mMenu.selectedItem.obj)
            ElseIf mMenu.selectedItem.name = "powersOff" Then
                If playerHero IsNot Nothing Then setPlayerSuit(Nothing)
            ElseIf mMenu.selectedItem.name = "spawnAlly" Then
                spawnAlly(Nothing)
            ElseIf mMenu.selectedItem.name = "spawnEnemy" Then
                spawnEnemy(Nothing, True)
            ElseIf mMenu.selectedItem.name = "spawnKiller" Then
                spawnEnemy(Nothing, False)
            ElseIf mMenu.selectedItem.name = "removeAllies" Then
                removeAllies()
            ElseIf mMenu.selectedItem.name = "removeEnemies" Then
                removeEnemies(False)
            ElseIf mMenu.selectedItem.name = "removeKillers" Then
                removeEnemies(True)
            ElseIf mMenu.selectedItem.name = "options" Then
                mMenu.closeMenu()
                mOptMenu.showMenu()
            End If
        ElseIf mOptMenu.keyDown(kKey) = TMenu.menuResult.selectItem Then
            If mOptMenu.selectedItem.name = "close" Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
            ElseIf mOptMenu.selectedItem.name = "bDontIncreaseWantedLvl" Then
                ' Each option flips its shared flag, writes it to the general section of the INI
                ' file and updates the item's value so the menu shows the new state.
                bDontIncreaseWantedLvl = Not bDontIncreaseWantedLvl
                iniFile.WriteINIBool("bDontIncreaseWantedLvl", "general", bDontIncreaseWantedLvl)
                mOptMenu.selectedItem.value = bDontIncreaseWantedLvl
            ElseIf mOptMenu.selectedItem.name = "bDontUseScreenEffects" Then
                bDontUseScreenEffects = Not bDontUseScreenEffects
                iniFile.WriteINIBool("bDontUseScreenEffects", "general", bDontUseScreenEffects)
                mOptMenu.selectedItem.value = bDontUseScreenEffects
            ElseIf mOptMenu.selectedItem.name = "bDontShakeCamera" Then
                bDontShakeCamera = Not bDontShakeCamera
                iniFile.WriteINIBool("bDontShakeCamera", "general", bDontShakeCamera)
                mOptMenu.selectedItem.value = bDontShakeCamera
            End If
        ElseIf mSuitsOptMenu.keyDown(kKey) = TMenu.menuResult.selectItem Then
            If mSuitsOptMenu.selectedItem.name = "close" Then
                mSuitsOptMenu.closeMenu()
                mMenu.showMenu()
            ElseIf mSuitsOptMenu.selectedItem.name = "spawnAlly" Then
                spawnAlly(tempMenu_lastSelectedSuit)
            ElseIf mSuitsOptMenu.selectedItem.name = "spawnEnemy" Then
                spawnEnemy(tempMenu_lastSelectedSuit, True)
            ElseIf mSuitsOptMenu.selectedItem.name = "spawnKiller" Then
                spawnEnemy(tempMenu_lastSelectedSuit, False)
            End If
        Else
            ' Reached when no menu selected an item, so suit hotkeys work whether a menu is open
            ' or not.
            Dim tSuit As TSuitClass.TSuit = suitClass.getSuitForHotkey(kKey)
            If tSuit IsNot Nothing Then
                If playerHero IsNot Nothing Then
                    ' Same toggle rule as the suit menu items: pressing the hotkey of the equipped
                    ' suit only unequips it, while another suit replaces the current one.
                    Dim temp As TSuitClass.TSuit = suit

                    setPlayerSuit(Nothing)
                    If temp Is tSuit Then Exit Sub
                End If

                setPlayerSuit(tSuit)
            End If
        End If
    End Sub

#End Region

End Class
