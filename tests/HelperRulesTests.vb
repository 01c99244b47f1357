Imports System.IO
Imports GTA
Imports GTA.Math
Imports SHVDN

''' <summary>The rules the jobs rest on: THelper's maths, targeting, input and 3D sound, and the INI files
''' (the player stands at the origin and faces +Y).</summary>
<TestFixture>
Public Class HelperRulesTests
    Inherits ScriptHarness

    <Test>
    Public Sub HeadingsAndRotationsFollowTheGameAndTurnsWrap()
        Dim ped As Ped = CType(Spawn("ped a_m_y_skater_01 5 5 0"), Ped)
        ' Heading 0 faces north (+Y), 90 west (-X), as the entities' own forward vector.
        For Each h As Single In {0, 45, 90, 180, 270, 359}
            ped.Heading = h
            Assert.That(THelper.HeadingToDirection(h).DistanceTo(ped.ForwardVector), [Is].LessThan(0.001), "heading " & h)
            Assert.That(THelper.directionToHeading(ped.ForwardVector), [Is].EqualTo(h).Within(0.01))
        Next
        ' A rotation (pitch, roll, heading in -180..180) and its direction turn into each other.
        For Each r As Vector3 In {New Vector3(0, 0, 0), New Vector3(30, 0, 90), New Vector3(-60, 0, -150)}
            Dim back As Vector3 = THelper.directionToRotation(THelper.RotationToDirection(r), 0)
            Assert.That(back.DistanceTo(r), [Is].LessThan(0.01), "rotation " & r.ToString())
        Next
        ' The shortest signed turn from the second heading to the first, in (-180, 180].
        Assert.That(THelper.headingDiff(10, 350), [Is].EqualTo(20).Within(0.001))
        Assert.That(THelper.headingDiff(350, 10), [Is].EqualTo(-20).Within(0.001))
        Assert.That(THelper.headingDiff(0, 180), [Is].EqualTo(180).Within(0.001))
        Assert.That(THelper.headingDiff(725, 0), [Is].EqualTo(5).Within(0.001))
        Assert.That(THelper.headingDiff(-190, 0), [Is].EqualTo(170).Within(0.001))
    End Sub

    ' Lets the ticks run (at most 3 s) until the screen shows the marker.
    Private Function Marked(marker As String) As Boolean
        For i As Integer = 0 To 150
            If LastScreen().Contains(marker) Then Return True
            Run("wait 20")
        Next
        Return False
    End Function

    <Test>
    Public Sub TheMarkedTargetIsTheOneNearestTheLineOfSightPedsFirst()
        Run("key F9", "wait 100")
        For Each spot As String In {"ped a_m_y_skater_01 2 10", "ped a_m_y_skater_01 0 25", "ped a_m_y_skater_01 0 -12", "vehicle adder 0 15", "vehicle adder -15 0"}
            Run("spawn " & spot & " 0")
        Next
        ' Ahead: the ped farther off but nearer the line, before the nearer ped and the car on the line.
        Assert.That(Marked("marker 0 at 0 25 2"), LastScreen())
        ' Behind the player until the camera turns round.
        Run("cam 0 180")
        Assert.That(Marked("marker 0 at 0 -12 2"), LastScreen())
        ' A vehicle when no ped is on the line.
        Run("cam 0 90")
        Assert.That(Marked("marker 0 at -15 0 "), LastScreen())
    End Sub

    <Test>
    Public Sub AHeldKeyActsOnceThoughTheScriptDisablesIt()
        Run("key F9", "wait 100")
        Dim shown As List(Of String) = Run("hold INPUT_CONTEXT", "wait 300", "release INPUT_CONTEXT", "wait 50", "hold INPUT_CONTEXT", "wait 300", "release INPUT_CONTEXT", "wait 50")
        CollectionAssert.AreEqual({"subtitle: Special Attack mode: Heat vision blast", "subtitle: Special Attack mode: Wind blow"},
                                  shown.Where(Function(l) l.StartsWith("subtitle: Special Attack")))
    End Sub

    <Test>
    Public Sub A3DSoundFadesWithTheDistanceFromTheCamera()
        Dim cam As Vector3 = GameplayCamera.Position ' 4 m behind and 1.5 m above the player: (0, -4, 1.5)
        Dim first As Integer = Host.Output.Count
        THelper.play3DSound("a.mp3", cam, False, 1.0, 100)
        THelper.play3DSound("b.mp3", cam + New Vector3(0, 50, 0), False, 1.0, 100)
        THelper.play3DSound("c.mp3", cam + New Vector3(0, -150, 0), False, 1.0, 100)
        CollectionAssert.AreEqual({"sound play a.mp3 loop=False volume=1", "sound play b.mp3 loop=False volume=0.5", "sound play c.mp3 loop=False volume=0"},
                                  Host.Output.Skip(first))
        ' A sound on an entity follows it, and its volume with it.
        Dim ped As Ped = CType(Spawn("ped a_m_y_skater_01 0 0 0"), Ped)
        Dim s As THelper.T3DSoundPlayer = THelper.play3DSound("d.mp3", ped, True, 0.8, 100)
        Run("teleport " & ped.Handle & " 0 71 1.5", "wait 50")
        Assert.That(s.currentVolume(), [Is].EqualTo(0.2).Within(0.01))
        s.stopPlay()
    End Sub

    <Test>
    Public Sub IniValuesRoundTripAndMissingKeysGiveTheDefault()
        ' The start writes the settings a file lacks, with their defaults, and keeps the others.
        Dim settings As String = DataFile("superman files/settings.ini")
        File.WriteAllText(settings, "[general]" & vbLf & "; the camera" & vbLf & "bDontShakeCamera=True" & vbLf)
        Restart()
        Dim written As String = File.ReadAllText(settings)
        StringAssert.Contains("bDontShakeCamera=True", written)
        StringAssert.Contains("bDontIncreaseWantedLvl=False", written)
        StringAssert.Contains("bDontUseScreenEffects=False", written)
        ' A new file in a new folder (a path with \ separators); keys and sections match in any case.
        Dim ini As New CustomIniFile(Path.Combine(dataFolder, "new") & "\test.ini")
        ini.WriteINI("general", "a", "1")
        ini.WriteINI("other", "a", "2")
        ini.WriteINIBool("flag", "general", True)
        ini.WriteINI("General", "A", "3")
        Assert.That(ini.settingsGetString("GENERAL", "a", "x", False), [Is].EqualTo("3"))
        Assert.That(ini.settingsGetString("other", "a", "x", False), [Is].EqualTo("2"))
        Assert.That(ini.settingsGetString("general", "Flag", "x", False), [Is].EqualTo("True"))
        Assert.That(File.ReadAllLines(Path.Combine(dataFolder, "new", "test.ini")).Count(Function(l) l.StartsWith("a=", StringComparison.OrdinalIgnoreCase)), [Is].EqualTo(2), "a key is replaced, not added twice")
        ' A missing key gives the default; only with bWriteDefault is it written.
        Assert.That(ini.settingsGetString("general", "missing", "def", False), [Is].EqualTo("def"))
        Assert.That(ini.ReadINI("general", "missing"), [Is].Null)
        Assert.That(ini.settingsGetString("general", "missing", "def", True), [Is].EqualTo("def"))
        Assert.That(ini.ReadINI("general", "missing"), [Is].EqualTo("def"))
        Assert.That(ini.settingsGetString("nosection", "a", "def", False), [Is].EqualTo("def"))
    End Sub
End Class
