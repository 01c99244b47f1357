Imports System.IO
Imports SHVDN

''' <summary>Jobs 1 to 7: start, menus, suits, spawned heroes and options.</summary>
<TestFixture>
Public Class MenuAndSuitTests
    Inherits ScriptHarness

    <Test>
    Public Sub StartReadsTheSettingsAndBuildsTheMenus()
        ' The file is rewritten with only bDontShakeCamera=True, and Restart makes the script read
        ' it again, so the options menu shows that toggle as On while the wanted level, absent
        ' from the file, shows its default Off.
        File.WriteAllText(DataFile("superman files/settings.ini"), "[general]" & vbLf & "bDontShakeCamera=True" & vbLf)
        Restart()
        OpenMenu()
        StringAssert.Contains("Impotent Rage", LastScreen())
        SelectItem("Options")
        StringAssert.Contains("camera: On", LastScreen())
        StringAssert.Contains("wanted level: Off", LastScreen())
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub MenuOpensFromTheMenuFileMovesAndCloses()
        ' Before OpenMenu no menu is drawn, so the screen has no Close item at all.
        Assert.That(LastScreen(), Does.Not.Contain("Close"))
        OpenMenu()
        StringAssert.Contains("> Close", LastScreen())
        ' The cursor, marked by >, starts on Close and moves one item per Down or Up key; Impotent
        ' Rage sits directly below Close.
        Run("key Down", "wait 50")
        StringAssert.Contains("> Impotent Rage", LastScreen())
        Run("key Up", "wait 50")
        StringAssert.Contains("> Close", LastScreen())
        ' Once the menu is open, menu.ini no longer holds the request word, so the same request is
        ' not acted on again in a later tick.
        Assert.That(File.ReadAllText(DataFile("menu.ini")), Does.Not.Contain("Superman"), "the request is handled once")
        ' Backspace in the options menu goes back to the main menu.
        SelectItem("Options")
        StringAssert.Contains("options", LastScreen())
        Run("key Back", "wait 50")
        StringAssert.Contains("> Close", LastScreen())
        ' Ctrl+N closes every menu.
        Run("key LControlKey+N", "wait 50")
        Assert.That(LastScreen(), Does.Not.Contain("Close"))
    End Sub

    <Test>
    Public Sub SuitItemsToggleAndSwapThePlayersSuit()
        ' The player's own model is kept so each step can check that taking a suit off returns to
        ' it.
        Dim ownModel As Integer = Player.Model.Hash
        OpenMenu()
        SelectItem("Impotent Rage")
        Assert.That(Player.Model.Hash, [Is].EqualTo(New GTA.Model("u_m_y_imporage").Hash))
        ' The same item again takes it off.
        SelectItem("Impotent Rage")
        Assert.That(Player.Model.Hash, [Is].EqualTo(ownModel))
        ' Another suit swaps.
        SelectItem("Impotent Rage")
        ' Choosing Space Ranger while Impotent Rage is worn replaces one suit with the other,
        ' without passing through the own model.
        SelectItem("Space Ranger")
        Assert.That(Player.Model.Hash, [Is].EqualTo(New GTA.Model("u_m_y_rsranger_01").Hash))
        SelectItem("Powers off")
        Assert.That(Player.Model.Hash, [Is].EqualTo(ownModel))
    End Sub

    <Test>
    Public Sub PowersCannotBeToggledInAVehicle()
        ' The created line reads "created vehicle <handle> ...", so the third space-separated word
        ' is the handle the enter command needs.
        Dim created As String = Run("spawn vehicle adder 3 0 0").Single(Function(l) l.StartsWith("created vehicle"))
        Run("enter player " & created.Split(" "c)(2), "wait 50")
        Dim shown As List(Of String) = Run("key F9", "wait 100")
        CollectionAssert.Contains(shown, "subtitle: Can't toggle powers while in a vehicle...")
        ' Inside the vehicle F9 only shows the subtitle; the model must stay off the suit.
        Assert.That(Player.Model.Hash, [Is].Not.EqualTo(New GTA.Model("u_m_y_imporage").Hash))
    End Sub

    <Test>
    Public Sub SuitHotkeyTogglesLikeTheMenu()
        Dim ownModel As Integer = Player.Model.Hash
        Run("key F9", "wait 100")
        Assert.That(Player.Model.Hash, [Is].EqualTo(New GTA.Model("u_m_y_imporage").Hash))
        ' F11 swaps from Impotent Rage to Space Ranger, and pressing it again on Space Ranger
        ' takes the suit off, as selecting the same menu item twice does.
        Run("key F11", "wait 100")
        Assert.That(Player.Model.Hash, [Is].EqualTo(New GTA.Model("u_m_y_rsranger_01").Hash))
        Run("key F11", "wait 100")
        Assert.That(Player.Model.Hash, [Is].EqualTo(ownModel))
    End Sub

    <Test>
    Public Sub SpawnedHeroesHaveTheirBlipsAndAreRemovedByGroup()
        OpenMenu()
        SelectItem("Spawn ally")
        SelectItem("Spawn enemy")
        SelectItem("Spawn killer")
        ' Only the spawned heroes carry named blips here; the killer shares the enemy's red "Super
        ' Enemy" blip, which is why two enemies are counted.
        Dim heroes = AllPeds().Where(Function(p) p.CurrentBlip IsNot Nothing AndAlso p.CurrentBlip.Name IsNot Nothing).ToList()
        Assert.That(heroes.Where(Function(p) p.CurrentBlip.Name = "Super Ally" AndAlso p.CurrentBlip.Color = GTA.BlipColor.Blue).Count(), [Is].EqualTo(1))
        Assert.That(heroes.Where(Function(p) p.CurrentBlip.Name = "Super Enemy" AndAlso p.CurrentBlip.Color = GTA.BlipColor.Red).Count(), [Is].EqualTo(2))
        ' Remove killers takes the killer alone, then remove enemies the enemy, then the ally.
        SelectItem("Remove killers")
        ' Of the three heroes only the killer goes, leaving the ally and the enemy.
        Assert.That(livingHeroes().Count, [Is].EqualTo(2))
        SelectItem("Remove enemies")
        CollectionAssert.AreEqual({"Super Ally"}, livingHeroes().Select(Function(p) p.CurrentBlip.Name).ToList())
        SelectItem("Remove allies")
        CollectionAssert.IsEmpty(livingHeroes())
    End Sub

    Private Function livingHeroes() As List(Of GTA.Ped)
        ' Both "Super Ally" and "Super Enemy" start with "Super"; the null check runs first, so
        ' unnamed blips are skipped before StartsWith is called.
        Return AllPeds().Where(Function(p) p.CurrentBlip IsNot Nothing AndAlso p.CurrentBlip.Name IsNot Nothing AndAlso p.CurrentBlip.Name.StartsWith("Super")).ToList()
    End Function

    <Test>
    Public Sub PerSuitMenuSpawnsThatSuitAndOpensOnlyOnASuit()
        OpenMenu()
        ' On "Close" (no suit) Ctrl+O does nothing.
        Run("key LControlKey+O", "wait 50")
        StringAssert.Contains("> Close", LastScreen())
        ' Two Down presses move from Close past Impotent Rage to the Space Ranger item, where
        ' Ctrl+O opens that suit's own menu.
        Run("key Down", "wait 50", "key Down", "wait 50", "key LControlKey+O", "wait 50")
        StringAssert.Contains("Spawn as ally", LastScreen())
        SelectItem("Spawn as enemy")
        Dim spawned = AllPeds().Where(Function(p) p.CurrentBlip IsNot Nothing AndAlso p.CurrentBlip.Name = "Super Enemy").ToList()
        Assert.That(spawned.Count, [Is].EqualTo(1))
        ' The enemy spawned from the per-suit menu wears that suit's model rather than the
        ' player's.
        Assert.That(spawned(0).Model.Hash, [Is].EqualTo(New GTA.Model("u_m_y_rsranger_01").Hash))
    End Sub

    <Test>
    Public Sub OptionsToggleAreSavedAndReadBackAtTheNextStart()
        OpenMenu()
        SelectItem("Options")
        SelectItem("screen effects")
        StringAssert.Contains("screen effects: On", LastScreen())
        ' The toggle is written to settings.ini at once, before any restart.
        StringAssert.Contains("bDontUseScreenEffects=True", File.ReadAllText(DataFile("superman files/settings.ini")))
        Restart()
        OpenMenu()
        SelectItem("Options")
        ' After Restart the value is read back from the file, so the option still shows On.
        StringAssert.Contains("screen effects: On", LastScreen())
    End Sub
End Class
