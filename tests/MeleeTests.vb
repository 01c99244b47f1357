Imports GTA
Imports GTA.Native
Imports SHVDN

''' <summary>Jobs 10, 12 and 13: melee punch, ground smash, lift and throw (the player faces +Y).</summary>
<TestFixture>
Public Class MeleeTests
    Inherits ScriptHarness

    <SetUp>
    Public Sub PutOnTheSuit()
        Run("key F9", "wait 300")
    End Sub

    ' Lets the ticks run until the script targets the entity (draws its marker over it) and lists it
    ' among the candidates it refreshes every 500 ticks: until then each retarget drops the target,
    ' and a press in the tick after one finds none.
    Private Sub WaitTargeted(e As Entity)
        Dim at As String = $"marker 0 at {CInt(e.Position.X)} {CInt(e.Position.Y)} "
        Dim script As Superman = Host.Scripts.OfType(Of Superman)().Single()
        Dim candidates As List(Of Entity) = DirectCast(GetType(Superman).GetField("nearbyEntities", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(script), List(Of Entity))
        Assert.That(WaitFor(Function() LastScreen().Contains(at) AndAlso candidates.Any(Function(c) c.Handle = e.Handle), 3000), "targeted")
    End Sub

    ' Lets the ticks run until the condition holds (at most ms); answers whether it held.
    Private Function Playing(dict As String, anim As String) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Player, dict, anim, 3)
    End Function

    <Test>
    Public Sub PunchFlingsTheTargetedPedAndVehicle()
        Dim victim As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 3)
        WaitTargeted(victim)
        Run("tap INPUT_MELEE_ATTACK_LIGHT")
        Assert.That(WaitFor(Function() victim.Position.Y > 15, 1500), "ped flung: " & victim.Position.ToString())
        Assert.That(victim.Health, [Is].LessThan(200))
        Run("wait 1500")
        Dim car As Entity = Spawn("vehicle", "adder", 0, CInt(Player.Position.Y) + 4)
        WaitTargeted(car)
        Run("tap INPUT_MELEE_ATTACK_LIGHT")
        Assert.That(WaitFor(Function() car.Position.Y > 20, 1500), "car flung: " & car.Position.ToString())
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub HoldingMeleeChargesInSlowMotion()
        ' With nothing targeted the key does nothing.
        Run("tap INPUT_MELEE_ATTACK_LIGHT", "wait 300")
        Assert.That(Player.Position.DistanceTo(New Math.Vector3(0, 0, 1)), [Is].LessThan(0.5))
        Assert.That(Game.TimeScale, [Is].EqualTo(1))
        ' Each of the five attacks (three punches, two animated) plays once a round: every one charges
        ' while the key is held and hits once.
        For i As Integer = 1 To 5
            WaitTargeted(Spawn("ped", "a_m_y_hipster_01", 0, CInt(Player.Position.Y) + 3))
            Dim first As Integer = Host.Output.Count
            Run("hold INPUT_MELEE_ATTACK_LIGHT")
            Assert.That(WaitFor(Function() Game.TimeScale < 0.5F, 100), "slow motion while attack " & i & " charges with the key held")
            Dim lines As List(Of String) = Host.Output.Skip(first).ToList()
            lines.AddRange(Run("release INPUT_MELEE_ATTACK_LIGHT", "wait 1500"))
            Assert.That(Game.TimeScale, [Is].EqualTo(1))
            Assert.That(lines.Where(Function(l) l.StartsWith("explosion ")).Count(), [Is].EqualTo(1), "attack " & i & " hits once")
        Next
    End Sub

    <Test>
    Public Sub GroundSmashOnFootThrowsNearbyPedsAndVehicles()
        Dim victim As Entity = Spawn("ped", "a_m_y_hipster_01", 3, 3)
        Dim car As Entity = Spawn("vehicle", "adder", -4, 3)
        Run("tap INPUT_COVER")
        Assert.That(WaitFor(Function() Player.Position.Z > 3, 1000), "the hero leaps before the slam")
        Assert.That(WaitFor(Function() victim.Position.X > 5 AndAlso car.Position.X < -10, 2000),
                    "thrown: " & victim.Position.ToString() & " " & car.Position.ToString())
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub GroundSmashFromFlightDashesToWhereTheHeroLooks()
        Run("tap INPUT_JUMP", "wait 500", "hold INPUT_SPRINT", "wait 800", "release INPUT_SPRINT", "wait 300")
        Assert.That(Player.Position.Z, [Is].GreaterThan(5), "flying")
        ' Looking at the sky there is nothing to smash: the key does nothing.
        Run("cam 30", "wait 200", "tap INPUT_COVER", "wait 500")
        Assert.That(Player.Position.Z, [Is].GreaterThan(5))
        Assert.That(Host.Output, Has.None.StartsWith("explosion"))
        Dim car As Entity = Spawn("vehicle", "adder", -3, 20)
        Run("cam -30", "wait 200", "tap INPUT_COVER")
        Assert.That(WaitFor(Function() car.Position.X < -8, 2000), "car thrown: " & car.Position.ToString())
        Assert.That(Player.Position.Y, [Is].GreaterThan(12), "the hero dashed down to the smash")
        Assert.That(Player.Position.Z, [Is].LessThan(2))
    End Sub

    <Test>
    Public Sub GrabAndLiftShowTheHintHoldReleaseAndThrow()
        Dim victim As Entity = Spawn("ped", "a_m_y_hipster_01", 0, 3)
        Assert.That(WaitFor(Function() LastScreen().Contains("Press T to grab this person"), 1000), LastScreen())
        Run("hold INPUT_REPLAY_TOOLS")
        Assert.That(WaitFor(Function() victim.IsAttached(), 1500), "grabbed")
        ' A press that lasts a few frames drops the person and does not grab again; the next press does.
        Run("release INPUT_REPLAY_TOOLS", "wait 300", "hold INPUT_REPLAY_TOOLS", "wait 150", "release INPUT_REPLAY_TOOLS", "wait 300")
        Assert.That(victim.IsAttached(), [Is].False, "dropped")
        Run("hold INPUT_REPLAY_TOOLS")
        Assert.That(WaitFor(Function() victim.IsAttached(), 1500), "grabbed again")
        Run("release INPUT_REPLAY_TOOLS", "wait 100", "tap INPUT_MELEE_ATTACK_LIGHT")
        Assert.That(WaitFor(Function() victim.Position.Y > Player.Position.Y + 20, 1500), "ped thrown ahead: " & victim.Position.ToString())
        Run("wait 1000")
        Dim car As Entity = Spawn("vehicle", "adder", 0, CInt(Player.Position.Y) + 4)
        Assert.That(WaitFor(Function() LastScreen().Contains("Press T to lift this vehicle"), 1000), LastScreen())
        Run("hold INPUT_REPLAY_TOOLS")
        Assert.That(WaitFor(Function() car.IsAttachedTo(Player), 1500), "lifted")
        Run("release INPUT_REPLAY_TOOLS", "wait 300")
        Assert.That(car.IsAttachedTo(Player), "holding on after T is let go")
        Run("tap INPUT_REPLAY_TOOLS", "wait 100")
        Assert.That(car.IsAttached(), [Is].False, "the second press drops it")
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub LiftAndThrowStepThroughTheHero()
        Const throwDict As String = "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str"
        Dim car As Entity = Spawn("vehicle", "adder", 0, 4)
        Dim seen As New List(Of String)
        Dim note As Action(Of String, Boolean) = Sub(what, yes) If yes AndAlso Not seen.Contains(what) Then seen.Add(what)
        Run("hold INPUT_REPLAY_TOOLS")
        WaitFor(Function()
                    note("pickup", Playing("veh@aligns@bike@ds", "pickup"))
                    note("held", car.IsAttachedTo(Player) AndAlso Playing("ladders", "slide_get_off_bottom"))
                    Return seen.Contains("held")
                End Function, 1500)
        ' The pull toward the car stops at its body: the hero still faces it.
        Assert.That(Player.Position.Y, [Is].LessThan(car.Position.Y + 1))
        Run("release INPUT_REPLAY_TOOLS", "wait 100", "tap INPUT_MELEE_ATTACK_LIGHT")
        WaitFor(Function()
                    note("throw", Playing(throwDict, "throw_m_fb_forward"))
                    note("let go", seen.Contains("throw") AndAlso Not car.IsAttached())
                    Return seen.Contains("let go") AndAlso Not Playing(throwDict, "throw_m_fb_forward")
                End Function, 2000)
        Assert.That(seen, [Is].EqualTo({"pickup", "held", "throw", "let go"}))
        Assert.That(car.Position.Y, [Is].GreaterThan(Player.Position.Y + 20), "thrown ahead")
        ' The hold is over: T lifts the next car.
        Dim other As Entity = Spawn("vehicle", "adder", 0, CInt(Player.Position.Y) + 4)
        Run("hold INPUT_REPLAY_TOOLS")
        Assert.That(WaitFor(Function() other.IsAttachedTo(Player), 1500), "lifts again")
    End Sub

    <Test>
    Public Sub TheHintNamesWhatIsInReach()
        ' Too far away: no hint, and T does nothing.
        Dim car As Entity = Spawn("vehicle", "adder", 0, 8)
        Assert.That(LastScreen(), Does.Not.Contain("Press T"))
        Run("hold INPUT_REPLAY_TOOLS", "wait 600", "release INPUT_REPLAY_TOOLS")
        Assert.That(car.IsAttached(), [Is].False)
        ' A car in reach with a person further along the aim: the hint is about the car.
        Run("teleport " & car.Handle & " 0 4 0")
        Spawn("ped", "a_m_y_hipster_01", 0, 20)
        Dim shown As List(Of String) = Run("wait 500")
        Assert.That(shown, Has.None.Contains("grab this person"))
        Assert.That(WaitFor(Function() LastScreen().Contains("Press T to lift this vehicle"), 1000), LastScreen())
    End Sub
End Class
