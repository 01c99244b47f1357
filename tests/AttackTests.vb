Imports GTA
Imports SHVDN

''' <summary>Jobs 11 and 14: special attacks (the player's and the NPC heroes'), vision, slow motion and the
''' target marker (the player stands at the origin and faces +Y).</summary>
<TestFixture>
Public Class AttackTests
    Inherits ScriptHarness

    Private Function Burnt(victim As Entity) As Boolean
        Return Host.Calls.Any(Function(c) c.StartsWith("APPLY_PED_DAMAGE_PACK(ped:" & victim.Handle & ", ""Burnt"))
    End Function

    ' An NPC hero picks its attack at random from a list its rules build; every roll of the script's
    ' Random is fixed here, so the pick is the list's entry at roll * count.
    Private Class FixedRoll
        Inherits Random
        Private ReadOnly roll As Double
        Public Sub New(roll As Double)
            Me.roll = roll
        End Sub
        Protected Overrides Function Sample() As Double
            Return roll
        End Function
    End Class

    Private Sub FixRoll(roll As Double)
        GetType(Superman).GetField("rndGen", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New FixedRoll(roll))
    End Sub

    ' Killers spawn far off and hunt the player alone; each is brought to its spot when the test wants it.
    Private Function SpawnKillers(count As Integer) As List(Of Ped)
        OpenMenu()
        For i As Integer = 1 To count
            SelectItem("Spawn killer")
        Next
        Run("key LControlKey+N", "wait 50")
        Return AllPeds().Where(Function(p) p.CurrentBlip IsNot Nothing AndAlso p.CurrentBlip.Name = "Super Enemy").ToList()
    End Function

    <Test>
    Public Sub ContextCyclesTheAttackModeAndHeldAttackFiresTheSelectedOne()
        Assert.That(Run("tap INPUT_CONTEXT", "wait 100").Any(Function(l) l.Contains("Special Attack")), [Is].False, "no powers, no modes")
        Run("key F9", "wait 300")
        ' A melee attack leaves the mode on melee; the cycle goes on to wind, and past the blast back to wind.
        Run("tap INPUT_MELEE_ATTACK_LIGHT", "wait 100")
        Dim shown As New List(Of String)
        For i As Integer = 1 To 5
            shown.AddRange(Run("tap INPUT_CONTEXT", "wait 50").Where(Function(l) l.StartsWith("subtitle: Special Attack mode: ")).Select(Function(l) l.Substring(31)))
        Next
        CollectionAssert.AreEqual({"Wind blow", "Freeze wind", "Heat vision", "Heat vision blast", "Wind blow"}, shown)
        ' Wind blow is selected: the held attack blows the ped away instead of burning it.
        Dim victim As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 8)
        Run("wait 200", "hold INPUT_ATTACK", "wait 300", "release INPUT_ATTACK")
        Dim blown As Boolean = WaitFor(Function() victim.Position.Y > 20, 1500)
        Assert.That(blown, "wind blows the ped away: " & victim.Position.ToString())
        Assert.That(Burnt(victim), [Is].False)
        Assert.That(Run("tap INPUT_CONTEXT", "wait 50"), Has.Member("subtitle: Special Attack mode: Freeze wind"))
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub VisionKeyTogglesTheFilterAimSlowsTimeAndTheTargetIsMarked()
        Run("key F9", "wait 300", "tap INPUT_VEH_DUCK", "wait 100")
        Assert.That(Host.TimecycleModifier, [Is].EqualTo("MichaelColorCode"))
        Run("tap INPUT_VEH_DUCK", "wait 100")
        Assert.That(Host.TimecycleModifier, [Is].Empty)
        ' On a controller the key is detonate.
        Run("controller on", "tap INPUT_VEH_DUCK", "wait 100")
        Assert.That(Host.TimecycleModifier, [Is].Empty)
        Run("tap INPUT_DETONATE", "wait 100", "controller off")
        Assert.That(Host.TimecycleModifier, [Is].EqualTo("MichaelColorCode"))
        Run("hold INPUT_AIM", "wait 100")
        Assert.That(Game.TimeScale, [Is].EqualTo(0.2F))
        Run("release INPUT_AIM", "wait 100")
        Assert.That(Game.TimeScale, [Is].EqualTo(1.0F))
        Spawn("ped", "a_m_y_hipster_01", 0, 8)
        Assert.That(WaitFor(Function() LastScreen().Contains("marker 0 at 0 8 2"), 1500), "marked: " & LastScreen())
        ' While a vehicle is being picked up, aiming does not slow time; once it is held, it does.
        Spawn("vehicle", "adder", 0, 4)
        Run("wait 200", "hold INPUT_REPLAY_TOOLS", "wait 50", "hold INPUT_AIM", "wait 50")
        Assert.That(Game.TimeScale, [Is].EqualTo(1.0F))
        Assert.That(WaitFor(Function() Game.TimeScale < 0.5F, 3000), "slow motion with the vehicle held")
        ' Taking the suit off ends the slow motion.
        Run("key F9", "wait 100")
        Assert.That(Game.TimeScale, [Is].EqualTo(1.0F))
    End Sub

    <Test>
    Public Sub EnemyHeroBlowsPedsAndCarsAwayWithItsWindBreath()
        Dim ped As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 3)
        Dim car As Entity = Spawn("vehicle", "adder", 0, 6)
        Dim hero As Ped = SpawnKillers(1).Single()
        ' 10 m from the unpowered player: heat vision, its blast, wind, melee.
        FixRoll(0.6)
        Run("teleport " & hero.Handle & " 0 10 0")
        Dim blown As Boolean = WaitFor(Function() ped.Position.DistanceTo(New Math.Vector3(0, 3, 1)) > 5 AndAlso car.Position.DistanceTo(New Math.Vector3(0, 6, 0)) > 5, 3000)
        Assert.That(blown, "blown away: " & ped.Position.ToString() & " " & car.Position.ToString())
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub EnemyHeroFreezesAPedThatShattersLater()
        Run("health player 150")
        Dim ped As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 1.4F)
        Dim hero As Ped = SpawnKillers(1).Single()
        ' Within 3 m of a hurt player: heat vision, freeze, the blast, wind, melee (and no lift: that roll is under 0.2).
        FixRoll(0.3)
        Run("teleport " & hero.Handle & " 0 2.8 0")
        Assert.That(WaitFor(Function() Native.Function.Call(Of Boolean)(Native.Hash.IS_ENTITY_PLAYING_ANIM, ped, "ragdoll@human", "electrocute", 3), 1500), "frozen")
        Assert.That(ped.IsAlive, "the ped stands frozen")
        Assert.That(WaitFor(Function() Not ped.Exists(), 3500), "the ice shatters")
        CollectionAssert.Contains(Host.Output, "deleted ped " & ped.Handle & " a_m_y_hipster_01")
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub EnemyHeroesBurnWithHeatVisionAndKnockDownWithItsBlast()
        Dim south As Entity = Spawn("ped", "a_m_y_hipster_01", 0, -4)
        Dim north As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 4)
        Dim heroes As List(Of Ped) = SpawnKillers(2)
        ' 10 m from the unpowered player: heat vision, its blast, wind, melee.
        FixRoll(0.1)
        Run("teleport " & heroes(0).Handle & " 0 -10 0", "wait 50")
        FixRoll(0.3)
        Run("teleport " & heroes(1).Handle & " 0 10 0")
        Dim knockedDown As Boolean = False
        Dim hurt As Boolean = WaitFor(Function()
                                          knockedDown = knockedDown OrElse CType(north, Ped).IsRagdoll
                                          Return knockedDown AndAlso south.Health < 200 AndAlso north.Health < 200
                                      End Function, 2500)
        Assert.That(hurt, "hurt: " & south.Health & " " & north.Health & ", blast knocks down: " & knockedDown)
        Assert.That(Burnt(south) AndAlso Burnt(north))
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub
End Class
