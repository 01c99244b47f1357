' Part of the stand-in of the game's scripting host (not the real host): the runner and its commands.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Namespace SHVDN

    Partial Public Module Host
        ' INPUT_* names for hold/release/tap (the game's numbering); enums with INPUT_ names in a loaded
        ' script assembly are added to it.
        Public ReadOnly ControlNames As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"INPUT_NEXT_CAMERA", 0}, {"INPUT_LOOK_LR", 1}, {"INPUT_LOOK_UD", 2}, {"INPUT_WEAPON_WHEEL_NEXT", 14},
            {"INPUT_WEAPON_WHEEL_PREV", 15}, {"INPUT_SPRINT", 21}, {"INPUT_JUMP", 22}, {"INPUT_ENTER", 23},
            {"INPUT_ATTACK", 24}, {"INPUT_AIM", 25}, {"INPUT_LOOK_BEHIND", 26}, {"INPUT_PHONE", 27},
            {"INPUT_MOVE_LR", 30}, {"INPUT_MOVE_UD", 31}, {"INPUT_MOVE_UP_ONLY", 32}, {"INPUT_MOVE_DOWN_ONLY", 33},
            {"INPUT_MOVE_LEFT_ONLY", 34}, {"INPUT_MOVE_RIGHT_ONLY", 35}, {"INPUT_DUCK", 36}, {"INPUT_SELECT_WEAPON", 37},
            {"INPUT_PICKUP", 38}, {"INPUT_COVER", 44}, {"INPUT_RELOAD", 45}, {"INPUT_TALK", 46}, {"INPUT_DETONATE", 47},
            {"INPUT_CONTEXT", 51}, {"INPUT_DIVE", 55}, {"INPUT_VEH_DUCK", 73}, {"INPUT_MELEE_ATTACK_LIGHT", 140},
            {"INPUT_MELEE_ATTACK_HEAVY", 141}, {"INPUT_MELEE_ATTACK_ALTERNATE", 142}, {"INPUT_MELEE_BLOCK", 143},
            {"INPUT_CELLPHONE_UP", 172}, {"INPUT_CELLPHONE_DOWN", 173}, {"INPUT_CELLPHONE_LEFT", 174},
            {"INPUT_CELLPHONE_RIGHT", 175}, {"INPUT_FRONTEND_ACCEPT", 201}, {"INPUT_FRONTEND_CANCEL", 202},
            {"INPUT_REPLAY_TOOLS", 309}}

        Private Function ParseControl(name As String) As Integer
            Dim c As Integer
            If Integer.TryParse(name, c) Then Return c
            If ControlNames.TryGetValue(name, c) Then Return c
            Throw New ArgumentException("unknown control " & name)
        End Function

        Private Function ParseKey(name As String) As Keys
            Return DirectCast([Enum].Parse(GetType(Keys), name.Trim(), True), Keys)
        End Function

        ' Runs one command of the runner (also usable from tests). Returns False for quit.
        Public Function RunCommand(line As String) As Boolean
            Dim w As String() = If(line, "").Trim().Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 OrElse w(0).StartsWith("#") Then Return True
            Dim f As Func(Of Integer, Single) = Function(i) Single.Parse(w(i), CultureInfo.InvariantCulture)
            Try
                Select Case w(0).ToLowerInvariant()
                    Case "key"
                        PressKeys(w(1).Split("+"c).Select(AddressOf ParseKey).ToList())
                    Case "hold"
                        HeldControls(ParseControl(w(1))) = If(w.Length > 2, f(2), 1)
                    Case "release"
                        HeldControls.Remove(ParseControl(w(1)))
                    Case "tap"
                        TappedControls(ParseControl(w(1))) = If(w.Length > 2, f(2), 1)
                    Case "controller"
                        Controller = w(1).ToLowerInvariant() = "on"
                    Case "wait"
                        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                        Dim ms As Integer = Integer.Parse(w(1))
                        Do
                            Tick()
                            If sw.ElapsedMilliseconds >= ms Then Exit Do
                            Threading.Thread.Sleep(2)
                        Loop
                    Case "spawn"
                        If Not {"ped", "vehicle", "prop"}.Contains(w(1)) Then Throw New ArgumentException("kind must be ped, vehicle or prop")
                        CreateEntity(w(1), New Model(w(2)), New Vector3(f(3), f(4), f(5)), 0)
                    Case "enter"
                        Dim p As Ped = DirectCast(If(w(1) = "player", PlayerPed, FindEntity(Integer.Parse(w(1)))), Ped)
                        p.Vehicle = If(w(2) = "none", Nothing, DirectCast(FindEntity(Integer.Parse(w(2))), Vehicle))
                        p.Seat = If(w.Length > 3, Integer.Parse(w(3)), -1)
                    Case "wanted"
                        Game.Player.WantedLevel = Integer.Parse(w(1))
                    Case "health"
                        Dim e As Entity = If(w(1) = "player", PlayerPed, FindEntity(Integer.Parse(w(1))))
                        e.HP = Integer.Parse(w(2))
                        CheckDeaths()
                    Case "shoot"
                        DirectCast(FindEntity(Integer.Parse(w(1))), Ped).ShootTicks = 1
                    Case "cam"
                        GameplayCamera.RelativePitch = f(1)
                        If w.Length > 2 Then GameplayCamera.RelativeHeading = f(2)
                    Case "teleport"
                        Dim e As Entity = If(w(1) = "player", PlayerPed, FindEntity(Integer.Parse(w(1))))
                        e.Pos = New Vector3(f(2), f(3), f(4)) : e.Vel = Vector3.Zero
                    Case "verbose"
                        Verbose = w(1).ToLowerInvariant() = "on"
                    Case "world"
                        PrintWorld()
                    Case "quit"
                        Return False
                    Case Else
                        Log("unknown command: " & line)
                End Select
            Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                Log("bad command: " & line & " (" & ex.Message & ")")
            End Try
            Return True
        End Function

        Private Sub PressKeys(ks As List(Of Keys))
            Dim last As Keys = ks.Last()
            Dim added As New List(Of Keys)
            For Each k As Keys In ks
                If HeldKeys.Add(k) Then added.Add(k)
            Next
            Dim data As Keys = last
            If IsKeyDown(Keys.ControlKey) AndAlso last <> Keys.ControlKey Then data = data Or Keys.Control
            If IsKeyDown(Keys.ShiftKey) AndAlso last <> Keys.ShiftKey Then data = data Or Keys.Shift
            If IsKeyDown(Keys.Menu) AndAlso last <> Keys.Menu Then data = data Or Keys.Alt
            ' Only KeyDown is raised, and the keys added above are dropped from HeldKeys again
            ' without any KeyUp event. Scripts' KeyUp handlers therefore never run here, unlike
            ' the game host, which raises KeyUp when a key is released.
            For Each s As Script In Scripts.ToList()
                ' A script whose KeyDown handler throws is only reported and goes on getting
                ' events, unlike the game host, where an unhandled exception in a script aborts
                ' that script.
                Try
                    s.HostRaiseKeyDown(New KeyEventArgs(data))
                Catch ex As Exception
                    ReportException("keydown", ex)
                End Try
            Next
            For Each k As Keys In added
                HeldKeys.Remove(k)
            Next
        End Sub

        Public Sub PrintWorld()
            For Each e As Entity In Live()
                Dim line As String = If(e Is PlayerPed, "player ", "") & e.Kind & " " & e.Handle & " " & e.Model.ToString() &
                    " at " & Show(e.Pos) & " health " & e.HP
                If e.TheBlip IsNot Nothing Then line &= " blip " & e.TheBlip.Color.ToString() & " """ & e.TheBlip.Name & """"
                If e.Parent IsNot Nothing Then line &= " attached to " & e.Parent.Handle
                If TypeOf e Is Ped AndAlso DirectCast(e, Ped).Vehicle IsNot Nothing Then line &= " in vehicle " & DirectCast(e, Ped).Vehicle.Handle
                Log(line)
            Next
            Log("wanted " & Wanted & " timescale " & TimeScale.ToString("0.##", CultureInfo.InvariantCulture))
        End Sub
    End Module

    ' Runner: ScriptHost.exe <script assembly> ; commands from standard input, one a line.
    Public Class ScriptHost
        Public Shared Function Main(args As String()) As Integer
            If args.Length < 1 Then
                Console.Error.WriteLine("usage: mono ScriptHost.exe <Script assembly .dll>   (commands on standard input)")
                Return 2
            End If
            Dim self As Reflection.Assembly = GetType(ScriptHost).Assembly
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(s, e) If(New Reflection.AssemblyName(e.Name).Name = self.GetName().Name, self, Nothing)
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
            Host.Echo = True
            Host.LoadScripts(asm)

            Dim queue As New ConcurrentQueue(Of String)
            Dim reader As New Threading.Thread(
                Sub()
                    Dim line As String = Console.ReadLine()
                    While line IsNot Nothing
                        queue.Enqueue(line)
                        line = Console.ReadLine()
                    End While
                    queue.Enqueue("quit")
                End Sub) With {.IsBackground = True}
            reader.Start()

            Dim running As Boolean = True
            While running
                Host.Tick()
                Dim cmd As String = Nothing
                If queue.TryDequeue(cmd) Then
                    running = Host.RunCommand(cmd)
                Else
                    Threading.Thread.Sleep(2)
                End If
            End While
            Console.Out.Flush()
            Environment.Exit(0)
            Return 0
        End Function
    End Class

End Namespace
