Imports SHVDN

''' <summary>Jobs 8, 9 and 15: flight, super sprint, death; and the flight state machine (jump acts on release).</summary>
<TestFixture>
Public Class FlightTests
    Inherits ScriptHarness

    Private ReadOnly Property Pos As GTA.Math.Vector3
        Get
            Return Player.Position
        End Get
    End Property

    <Test>
    Public Sub FlightKeysMoveTheFlyingPlayerAndATapLands()
        Run("key F9", "wait 100", "cam -10", "tap INPUT_JUMP", "wait 400")
        Assert.That(Pos.Z, [Is].GreaterThan(1.5), "a tap takes off, the camera pitched down")
        Run("cam 0", "hold INPUT_MOVE_UP_ONLY", "wait 400", "release INPUT_MOVE_UP_ONLY")
        Assert.That(Player.Velocity.Y, [Is].GreaterThan(3), "forward")
        Run("hold INPUT_MOVE_LEFT_ONLY", "wait 400", "release INPUT_MOVE_LEFT_ONLY")
        Assert.That(Player.Velocity.X, [Is].LessThan(-1), "left")
        Run("wait 600", "hold INPUT_MOVE_RIGHT_ONLY", "wait 400", "release INPUT_MOVE_RIGHT_ONLY")
        Assert.That(Player.Velocity.X, [Is].GreaterThan(1), "right")
        Run("hold INPUT_SPRINT", "wait 400", "release INPUT_SPRINT")
        Assert.That(Player.Velocity.Z, [Is].GreaterThan(1), "sprint goes up")
        Run("wait 400", "hold INPUT_DUCK", "wait 400", "release INPUT_DUCK")
        Assert.That(Player.Velocity.Z, [Is].LessThan(-1), "duck goes down")
        Run("hold INPUT_MOVE_DOWN_ONLY", "wait 800", "release INPUT_MOVE_DOWN_ONLY")
        Assert.That(Player.Velocity.Y, [Is].LessThan(0), "back brakes, then flies backwards")
        ' High up a tap cannot land (no ground within reach): the hero keeps hovering.
        Run("teleport player 0 0 20", "tap INPUT_JUMP", "wait 400")
        Assert.That(Pos.Z, [Is].GreaterThan(19.5), "still flying")
        ' Near the ground a tap lands: the player drops to the ground and forward no longer flies.
        Run("teleport player 0 0 2", "tap INPUT_JUMP", "wait 600")
        Dim p As GTA.Math.Vector3 = Pos
        Run("hold INPUT_MOVE_UP_ONLY", "wait 300", "release INPUT_MOVE_UP_ONLY")
        Assert.That(p.Z, [Is].EqualTo(1))
        Assert.That(Pos.DistanceTo(p), [Is].LessThan(1))
        CollectionAssert.IsEmpty(Host.Exceptions)
    End Sub

    <Test>
    Public Sub JumpHeldOnTheGroundChargesAndHeldInFlightGoesSupersonic()
        ' Held on the ground until the charge is full (1.5 s): the hero takes off before the release.
        Dim shown As List(Of String) = Run("key F9", "wait 100", "hold INPUT_JUMP")
        For i As Integer = 1 To 50
            shown = Run("wait 100")
            If shown.Any(Function(l) l.Contains("flightCharge2.mp3")) Then Exit For
        Next
        Assert.That(shown.Any(Function(l) l.Contains("flightCharge2.mp3")), "the charged take-off")
        Run("release INPUT_JUMP", "wait 300")
        Assert.That(Pos.Z, [Is].GreaterThan(6), "a charged take-off launches fast (a tap rises 2 m/s)")
        ' Held past 0.2 s while flying: supersonic speed, and the release does not toggle.
        shown = Run("hold INPUT_JUMP", "wait 600", "release INPUT_JUMP", "wait 100")
        Assert.That(shown.Any(Function(l) l.Contains("supersonicStart.mp3")), "supersonic start")
        Assert.That(Player.Velocity.Length(), [Is].GreaterThan(150))
        ' The first tap near the ground lands (the full-charge take-off must not swallow it).
        Run("teleport player 0 0 2", "tap INPUT_JUMP", "wait 600")
        Assert.That(Pos.Z, [Is].EqualTo(1))
        Assert.That(Player.Velocity.Length(), [Is].LessThan(20))
    End Sub

    <Test>
    Public Sub SprintKeyStepsTheSprintSpeedUp()
        ' Sprint pressed while backing up steps nothing: forward stays a walk.
        Run("key F9", "wait 100", "hold INPUT_MOVE_DOWN_ONLY", "tap INPUT_SPRINT", "wait 100", "release INPUT_MOVE_DOWN_ONLY")
        Run("hold INPUT_MOVE_UP_ONLY", "wait 300")
        Assert.That(Pos.Y, [Is].LessThan(1))
        Dim speeds As New List(Of Single)
        For i As Integer = 1 To 3
            Run("tap INPUT_SPRINT", "wait 300")
            speeds.Add(Player.Velocity.Length())
        Next
        Assert.That(speeds(0), [Is].GreaterThan(5))
        Assert.That(speeds(1), [Is].GreaterThan(speeds(0) + 10))
        Assert.That(speeds(2), [Is].GreaterThan(speeds(1) + 10))
        Run("release INPUT_MOVE_UP_ONLY", "wait 300")
        Assert.That(Player.Velocity.Length(), [Is].LessThan(5), "the boost ends with the forward key")
    End Sub

    <Test>
    Public Sub DeathStripsThePowersAndTheRevivedPlayerGetsThemBack()
        Dim ownModel As Integer = Player.Model.Hash
        Dim suitModel As Integer = New GTA.Model("u_m_y_imporage").Hash
        Run("key F9", "wait 100", "health player 0", "wait 50")
        Assert.That(Player.Model.Hash, [Is].EqualTo(ownModel), "powers and suit off on death")
        For i As Integer = 1 To 100
            If Run("wait 100").Contains("player revived") Then Exit For
        Next
        Run("wait 100")
        Assert.That(Player.Model.Hash, [Is].EqualTo(suitModel), "suit back once alive")
        Run("tap INPUT_JUMP", "wait 400")
        Assert.That(Pos.Z, [Is].GreaterThan(1.5), "and the powers: a tap flies")
    End Sub
End Class
