Imports GTA
Imports SHVDN

''' <summary>Job 16: NPC heroes (allies, enemies, killers) and the cops' laser shots (the player stands at
''' the origin and faces +Y).</summary>
<TestFixture>
Public Class NpcTests
    Inherits ScriptHarness

    Private Function Hero(blipName As String) As Ped
        Return AllPeds().Single(Function(p) p.CurrentBlip IsNot Nothing AndAlso p.CurrentBlip.Name = blipName)
    End Function

    <Test>
    Public Sub CopsLaserHurtsThePlayerAndTheAllyComesToFightTheCop()
        Run("key F9", "wait 300")
        Dim cop As Ped = CType(Spawn("ped s_m_y_cop_01 3 -11 0"), Ped)
        ' Below three stars a cop's shots stay ordinary.
        Run("wanted 2", "wait 300", "shoot " & cop.Handle, "wait 100")
        Assert.That(cop.Weapons.Current.Hash, [Is].EqualTo(WeaponHash.Unarmed))
        ' From three stars a shooting cop gets the railgun, and its next shot is a laser that costs the hero a tenth of his health.
        Run("wanted 3", "wait 300", "shoot " & cop.Handle, "wait 100")
        Assert.That(cop.Weapons.Current.Hash, [Is].EqualTo(WeaponHash.Railgun))
        Assert.That(Player.Health, [Is].EqualTo(5000))
        Dim seen As Integer = Host.Output.Count
        Run("verbose on", "shoot " & cop.Handle)
        Assert.That(WaitFor(Function() Player.Health <= 4600, 500), "the laser hurts the player: " & Player.Health)
        ' The hit's impact effect plays once, not again every frame after it.
        Run("wait 1000", "verbose off")
        Assert.That(Host.Output.Skip(seen).Count(Function(l) l.Contains("_concrete") AndAlso l.Contains(", ped:" & Player.Handle & ",")), [Is].EqualTo(1))
        ' An ally spawned far off comes to the player and turns on the one who hurt him.
        OpenMenu()
        SelectItem("Spawn ally")
        Dim ally As Ped = Hero("Super Ally")
        Dim copPos As Math.Vector3 = cop.Position
        Dim farOff As Single = ally.Position.DistanceTo(Player.Position)
        Assert.That(WaitFor(Function() cop.Health < 200 OrElse cop.Position.DistanceTo(copPos) > 2, 5000), "the ally attacks the cop")
        Assert.That(ally.Position.DistanceTo(Player.Position), [Is].LessThan(farOff - 10), "the ally came")
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub KillerHuntsThePlayerAndEnemyAttacksABystander()
        OpenMenu()
        SelectItem("Spawn killer")
        Run("teleport " & Hero("Super Enemy").Handle & " 0 12 0")
        Assert.That(WaitFor(Function() Player.Health < 200 OrElse Player.Position.DistanceTo(New Math.Vector3(0, 0, 1)) > 2, 3000), "the killer attacks the player")
        SelectItem("Remove killers")
        ' An enemy goes for the nearest ped that is not the player.
        Dim bystander As Ped = CType(Spawn("ped a_m_y_skater_01 102 0 0"), Ped)
        SelectItem("Spawn enemy")
        Run("teleport " & Hero("Super Enemy").Handle & " 100 0 0")
        Assert.That(WaitFor(Function() bystander.Health < 200 OrElse bystander.Position.DistanceTo(New Math.Vector3(102, 0, 1)) > 2, 5000), "the enemy attacks the bystander")
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub RemovedAndDeadHeroesLeaveNoHelperPropsBehind()
        OpenMenu()
        SelectItem("Spawn enemy")
        SelectItem("Spawn ally")
        Dim heroes As Ped() = {Hero("Super Enemy"), Hero("Super Ally")}
        ' Each hero carries two invisible helper props at its head.
        Dim props As List(Of Prop) = heroes.SelectMany(Function(h) World.GetNearbyProps(h.Position, 3).Where(Function(p) p.Model = New Model("w_pi_pistol"))).ToList()
        Assert.That(props.Count, [Is].EqualTo(4))
        SelectItem("Remove enemies")
        Run("health " & heroes(1).Handle & " 0", "wait 200")
        Assert.That(heroes(1).CurrentBlip.Exists(), [Is].False, "a dead ally loses its blip")
        Assert.That(props.Where(Function(p) p.Exists()), [Is].Empty)
    End Sub
End Class
