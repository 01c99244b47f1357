Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class Superman
    Inherits Script

    ' Live laser shots of the cops (ShootObj), and the pool of their projectile props.
    Private Shared listCopShots As New List(Of ShootObj), copShotPropPool As New List(Of Prop)
    ' Max flight speed.
    Private Shared maxFlightSpeed As Double = 1000

    ''' <summary>
    ''' The script's start: the first call sets up everything the ticks use. Ticks wait until the
    ''' player's character has been in the world for 500 ms.
    ''' </summary>
    Private Function isScriptReady() As Boolean
        If bFirstTick Then
            bFirstTick = False
            rndGen = New Random()
            npcs = New List(Of Ped)
            nonConsciousNpcs = New List(Of Ped)
            nearbyEntities = New List(Of Entity)
            soundsPath = sFilesPath
            helperPropModel = New Model("w_pi_pistol")
            helperPropModel.Request()
            hashPlayerBullet = &H1B06D571 ' the pistol
            iniFile = New CustomIniFile(sFilesPath & "settings.ini")
            menuIniFile = New CustomIniFile(".\scripts\menu.ini")
            bDontIncreaseWantedLvl = CBool(iniFile.settingsGetString("general", "bDontIncreaseWantedLvl", "False", True))
            bDontUseScreenEffects = CBool(iniFile.settingsGetString("general", "bDontUseScreenEffects", "False", True))
            bDontShakeCamera = CBool(iniFile.settingsGetString("general", "bDontShakeCamera", "False", True))
            suitClass = New TSuitClass(sFilesPath)

            mMenu = New TMenu(sScriptName)
            mMenu.addItem("close", "Close")
            For Each s As TSuit In TSuitClass.suitList
                mMenu.addItem("suit_" & s.sName, s.sName, s)
            Next
            mMenu.addItem("powersOff", "Powers off")
            mMenu.addItem("spawnAlly", "Spawn ally")
            mMenu.addItem("spawnEnemy", "Spawn enemy")
            mMenu.addItem("spawnKiller", "Spawn killer")
            mMenu.addItem("removeAllies", "Remove allies")
            mMenu.addItem("removeEnemies", "Remove enemies")
            mMenu.addItem("removeKillers", "Remove killers")
            mMenu.addItem("options", "Options")
            mOptMenu = New TMenu(sScriptName & " options")
            mOptMenu.addItem("close", "Back")
            mOptMenu.addItem("bDontIncreaseWantedLvl", "Don't increase wanted level", Nothing, bDontIncreaseWantedLvl)
            mOptMenu.addItem("bDontUseScreenEffects", "Don't use screen effects", Nothing, bDontUseScreenEffects)
            mOptMenu.addItem("bDontShakeCamera", "Don't shake camera", Nothing, bDontShakeCamera)
            mSuitsOptMenu = New TMenu(sScriptName & " suit")
            mSuitsOptMenu.addItem("close", "Back")
            mSuitsOptMenu.addItem("spawnAlly", "Spawn as ally")
            mSuitsOptMenu.addItem("spawnEnemy", "Spawn as enemy")
            mSuitsOptMenu.addItem("spawnKiller", "Spawn as killer")

            initAnimDict()
            initPtfxs()
        End If

        If bLoadedPlayerPos Then
            If Not THelper.Exists(Game.Player.Character) Then dLoadPlayerPos = Now
            If Now.Subtract(dLoadPlayerPos).TotalMilliseconds < 500 Then Return False
            bLoadedPlayerPos = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The player's powers, then the cops' live laser shots (each removes itself when done).
    ''' </summary>
    Private Sub handlePlayerPowers()
        mainTick()
        For i As Integer = listCopShots.Count - 1 To 0 Step -1
            Try
                listCopShots(i).tick()
            Catch ex As Exception
                listCopShots.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' st equips st (powers must be off); Nothing takes the powers and the suit off. togglePowers
    ''' alone (on death) keeps suit, so addSuit can give it back after the respawn.
    ''' </summary>
    Private Sub setPlayerSuit(ByVal st As TSuit)
        togglePowers(st)
        If st Is Nothing Then suit = Nothing
    End Sub

    ''' <summary>
    ''' False takes the powers off, True gives the kept suit's powers back.
    ''' </summary>
    Private Sub addSuit(ByVal bAdd As Boolean)
        If Not bAdd Then
            If playerHero IsNot Nothing Then togglePowers(Nothing)
        ElseIf suit IsNot Nothing AndAlso playerHero Is Nothing Then
            togglePowers(suit)
        End If
    End Sub

    ''' <summary>
    ''' After a respawn, or when the powers go off: the slow motion of the powers ends.
    ''' </summary>
    Private Sub refreshPlayer()
        bPauseAction = False
        bChargingAttack = False
        Game.TimeScale = 1.0F
    End Sub

    ''' <summary>
    ''' The cops picked into npcs are set on the player (they get the railgun once they shoot).
    ''' </summary>
    Private Sub updateHumanCops()
        For Each n As Ped In npcs
            If Not n.IsShooting Then Native.Function.Call(Hash.TASK_COMBAT_PED, n, Game.Player.Character, 0, 16)
        Next
    End Sub

    Private MustInherit Class sDamagableObj
        Public MustOverride Sub tick()
    End Class

End Class
