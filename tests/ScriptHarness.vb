Imports System.IO
Imports SHVDN

''' <summary>
''' Starts the script in the stand-in host, as the runner does, in a copy of the shipped data folder,
''' and drives it with the runner's commands.
''' </summary>
Public MustInherit Class ScriptHarness
    Protected dataFolder As String

    <SetUp>
    Public Sub StartScript()
        Dim source As String = Path.Combine(Path.GetDirectoryName(thisFile()), "..", "src", "scripts")
        dataFolder = Path.Combine(Path.GetTempPath(), "superman-test-" & Guid.NewGuid().ToString("N"))
        copyFolder(source, Path.Combine(dataFolder, "scripts"))
        Environment.CurrentDirectory = dataFolder
        Restart()
    End Sub

    ''' <summary>A new start of the game: a new world and a new script, on the same data folder.</summary>
    Protected Sub Restart()
        ' The game loads a fresh copy of the script; here the Shared list of heroes would outlive it.
        DirectCast(GetType(Superman).GetField("listSuper", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), IList).Clear()
        Host.Reset()
        Host.LoadScripts(GetType(Superman).Assembly)
        Run("wait 700")
    End Sub

    Protected Function DataFile(relative As String) As String
        Return Path.Combine(dataFolder, "scripts", relative)
    End Function

    <TearDown>
    Public Sub StopScript()
        Run("key LControlKey+N", "wait 50")
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(dataFolder, True)
    End Sub

    Private Shared Function thisFile(<Runtime.CompilerServices.CallerFilePath> Optional file As String = "") As String
        Return file
    End Function

    Private Shared Sub copyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            copyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>Runs the commands and answers the lines they printed.</summary>
    Protected Function Run(ParamArray commands As String()) As List(Of String)
        Dim first As Integer = Host.Output.Count
        For Each c As String In commands
            Host.RunCommand(c)
        Next
        Return Host.Output.Skip(first).ToList()
    End Function

    ''' <summary>Opens the main menu the way a user does: through the shared menu file.</summary>
    Protected Function OpenMenu() As List(Of String)
        File.WriteAllText(Path.Combine(dataFolder, "scripts", "menu.ini"), "[menu]" & vbLf & "display=Superman" & vbLf)
        Return Run("wait 1200")
    End Function

    ''' <summary>Moves down the open menu to the item whose text contains the words, and selects it.</summary>
    Protected Function SelectItem(words As String) As List(Of String)
        For i As Integer = 0 To 20
            If LastScreen().Split("|"c).Any(Function(l) l.Contains(">") AndAlso l.Contains(words)) Then Return Run("key Return", "wait 300")
            Run("key Down", "wait 30")
        Next
        Assert.Fail("no menu item " & words & " in " & LastScreen())
        Return Nothing
    End Function

    Protected Function LastScreen() As String
        Dim l As String = Host.Output.LastOrDefault(Function(s) s.StartsWith("screen:"))
        Return If(l, "")
    End Function

    Protected Function AllPeds() As GTA.Ped()
        Return GTA.World.GetNearbyPeds(GTA.Math.Vector3.Zero, 100000)
    End Function

    ''' <summary>Spawns with the runner's command ("ped a_m_y_hipster_01 0 3 0") and answers the new entity.</summary>
    Protected Function Spawn(what As String) As GTA.Entity
        Return Host.FindEntity(Integer.Parse(Run("spawn " & what).First(Function(l) l.StartsWith("created")).Split(" "c)(2)))
    End Function

    Protected Function Spawn(kind As String, model As String, x As Single, y As Single) As GTA.Entity
        Dim e As GTA.Entity = Spawn(FormattableString.Invariant($"{kind} {model} {x} {y} 0"))
        Run("wait 50")
        Return e
    End Function

    ''' <summary>Lets the ticks run until the condition holds, for at most ms.</summary>
    Protected Function WaitFor(condition As Func(Of Boolean), ms As Integer) As Boolean
        For i As Integer = 0 To ms \ 20
            If condition() Then Return True
            Run("wait 20")
        Next
        Return condition()
    End Function

    Protected ReadOnly Property Player As GTA.Ped
        Get
            Return GTA.Game.Player.Character
        End Get
    End Property
End Class
