' Part of the stand-in of the game's scripting host (not the real host): the plain engine.
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Namespace SHVDN

    Friend Class AnimState
        Public Phase As Single
        Public Speed As Single = 1
        Public Flags As Integer
        Public DurationMs As Single = -1
        Public ElapsedMs As Single
    End Class

    Partial Public Module Host
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private ReadOnly Lock As New Object

        Public ReadOnly Output As New List(Of String)
        Public ReadOnly Calls As New List(Of String)
        Public ReadOnly Exceptions As New List(Of Exception)
        Public Verbose As Boolean
        Public Random As New Random(1)

        Friend Entities As New List(Of Entity)
        Private nextHandleValue As Integer
        Public PlayerPed As Ped
        Public Wanted As Integer
        Public TimeScale As Single = 1
        Public GameTime As Long
        Public ReadOnly Scripts As New List(Of Script)
        Friend ModelNames As New Dictionary(Of Integer, String)
        Friend RenderCam As Camera
        Friend CamHeading As Single           ' the gameplay camera's world heading

        ' Input state: keys held by the runner, controls held/tapped, controls disabled this frame.
        Friend HeldKeys As New HashSet(Of Keys)
        Friend HeldControls As New Dictionary(Of Integer, Single)
        Friend TappedControls As New Dictionary(Of Integer, Single)
        Friend CurControls As New Dictionary(Of Integer, Single)
        Friend PrevControls As New Dictionary(Of Integer, Single)
        Friend DisabledControls As New HashSet(Of Integer)
        Public Controller As Boolean

        ' Screen: text drawn this frame, the timecycle modifier, sounds.
        Friend Drawn As New List(Of String)
        Private lastDrawn As String = ""
        Private pendingText As String = ""
        Public TimecycleModifier As String = ""
        Private nextId As Integer
        Friend GameSounds As New Dictionary(Of Integer, Boolean)   ' id -> finished
        Private ReadOnly fileSounds As New Dictionary(Of Integer, Tuple(Of String, Boolean, DateTime))

        Private ReadOnly clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Private lastFrameMs As Long = -1
        Private deadSince As Long = -1
        Private ReadOnly deadShown As New HashSet(Of Integer)
        Private lastException As String
        Private lastExceptionTime As Long

        Sub New()
            Reset()
        End Sub

        '---------------------------------------------------------------- output

        ' The runner prints every line; tests read them from Output.
        Public Echo As Boolean = False

        Public Sub Log(line As String)
            SyncLock Lock
                If Echo Then Console.WriteLine(line) : Console.Out.Flush()
                Output.Add(line)
            End SyncLock
        End Sub

        Friend Sub Record(line As String)
            If Calls.Count > 20000 Then Calls.RemoveRange(0, 10000)
            Calls.Add(line)
            If Verbose Then Log("call " & line)
        End Sub

        Public Function Fmt(v As Single) As String
            Return System.Math.Round(v, 1).ToString("0.0", Inv)
        End Function

        Public Function Show(v As Object) As String
            If v Is Nothing Then Return "null"
            If TypeOf v Is Vector3 Then
                Dim p As Vector3 = DirectCast(v, Vector3)
                Return Fmt(p.X) & " " & Fmt(p.Y) & " " & Fmt(p.Z)
            End If
            If TypeOf v Is Entity Then Return DirectCast(v, Entity).Kind & ":" & DirectCast(v, Entity).Handle
            If TypeOf v Is Player Then Return "player"
            If TypeOf v Is Single OrElse TypeOf v Is Double Then Return CDbl(v).ToString("0.###", Inv)
            If TypeOf v Is String Then Return """" & CStr(v) & """"
            Return Convert.ToString(v, Inv)
        End Function

        Private Function Describe(e As Entity) As String
            Return e.Kind & " " & e.Handle & " " & e.Model.ToString()
        End Function

        '---------------------------------------------------------------- world

        Public Sub Reset()
            SyncLock Lock
                ' Entities of an earlier world are gone for good, and their handles are not given again.
                For Each e As Entity In Entities : e.Deleted = True : Next
                Entities.Clear() : Scripts.Clear()
                Output.Clear() : Calls.Clear() : Exceptions.Clear()
                nextId = 0
                Wanted = 0 : TimeScale = 1 : GameTime = 0
                RenderCam = Nothing
                HeldKeys.Clear() : HeldControls.Clear() : TappedControls.Clear()
                CurControls.Clear() : PrevControls.Clear() : DisabledControls.Clear()
                Controller = False : Drawn.Clear() : lastDrawn = "" : pendingText = ""
                TimecycleModifier = ""
                GameSounds.Clear() : fileSounds.Clear() : deadShown.Clear()
                deadSince = -1 : lastFrameMs = -1 : lastException = Nothing
                CamHeading = 0 : GameplayCamera.RelativePitch = 0
                Random = New Random(1)
                PlayerPed = New Ped(New Model("player_zero"), New Vector3(0, 0, PedRoot)) With {.PedType = 0}
                Entities.Add(PlayerPed)
            End SyncLock
        End Sub

        Friend Function NewHandle() As Integer
            nextHandleValue += 1
            Return nextHandleValue
        End Function

        Friend Function Live() As List(Of Entity)
            Return Entities.Where(Function(e) Not e.Deleted).ToList()
        End Function

        Public Function FindEntity(handle As Integer) As Entity
            Return Entities.FirstOrDefault(Function(e) e.Handle = handle AndAlso Not e.Deleted)
        End Function

        Friend Function CreateEntity(kind As String, m As Model, pos As Vector3, heading As Single) As Entity
            If m Is Nothing Then Return Nothing
            Dim e As Entity
            Select Case kind
                Case "ped"
                    Dim p As New Ped(m, pos)
                    p.Heading = heading
                    If IsCopModel(m) Then p.PedType = 6
                    If ModelKind(m) = "prop" Then spawnedKinds(m.Hash) = "ped"
                    e = p
                Case "vehicle"
                    If ModelKind(m) = "prop" Then spawnedKinds(m.Hash) = "car"
                    e = New Vehicle(m, pos, heading)
                Case Else
                    e = New Prop(m, pos)
            End Select
            Entities.Add(e)
            Log("created " & Describe(e) & " at " & Show(pos))
            Return e
        End Function

        Friend Sub DeleteEntity(e As Entity)
            If e Is Nothing OrElse e.Deleted OrElse e Is PlayerPed Then Exit Sub
            e.Deleted = True
            Entities.Remove(e)
            For Each c As Entity In Entities
                If c.Parent Is e Then c.Parent = Nothing
                If TypeOf c Is Ped AndAlso DirectCast(c, Ped).Vehicle Is e Then DirectCast(c, Ped).Vehicle = Nothing
            Next
            Log("deleted " & Describe(e))
        End Sub

        Friend Function Nearby(Of T As Entity)(pos As Vector3, radius As Single) As T()
            Return Live().OfType(Of T)().Where(Function(e) e.Pos.DistanceTo(pos) <= radius).
                OrderBy(Function(e) e.Pos.DistanceTo(pos)).ToArray()
        End Function

        Friend Function PedInSeat(v As Vehicle, seat As Integer) As Ped
            Return Live().OfType(Of Ped)().FirstOrDefault(Function(p) p.Vehicle Is v AndAlso p.Seat = seat)
        End Function

        ' Model kinds by name: a small table; an unknown name is a prop (or a car once spawned as a vehicle).
        Private ReadOnly kindTable As New Dictionary(Of String, String) From {
            {"adder", "car"}, {"blista", "car"}, {"police", "car"}, {"police2", "car"}, {"sultan", "car"},
            {"taxi", "car"}, {"buffalo", "car"}, {"futo", "car"}, {"mule", "car"}, {"bus", "car"}, {"tanker", "car"},
            {"bmx", "bicycle"}, {"scorcher", "bicycle"}, {"cruiser", "bicycle"},
            {"bati", "bike"}, {"akuma", "bike"}, {"sanchez", "bike"}, {"faggio", "bike"}, {"policeb", "bike"},
            {"blazer", "quad"}, {"blazer2", "quad"},
            {"buzzard", "heli"}, {"maverick", "heli"}, {"polmav", "heli"}, {"frogger", "heli"},
            {"lazer", "plane"}, {"luxor", "plane"}, {"cuban800", "plane"}, {"jet", "plane"},
            {"jetmax", "boat"}, {"dinghy", "boat"}, {"predator", "boat"},
            {"freight", "train"}, {"metrotrain", "train"}, {"freightcar", "train"},
            {"s_m_y_cop_01", "cop"}, {"s_f_y_cop_01", "cop"}, {"s_m_y_sheriff_01", "cop"}, {"s_m_y_swat_01", "cop"},
            {"csb_cop", "cop"}, {"s_m_y_hwaycop_01", "cop"},
            {"player_zero", "ped"}, {"player_one", "ped"}, {"player_two", "ped"}, {"mp_m_freemode_01", "ped"},
            {"mp_f_freemode_01", "ped"}, {"a_m_y_skater_01", "ped"}, {"a_f_y_tourist_01", "ped"}}
        Private ReadOnly spawnedKinds As New Dictionary(Of Integer, String)

        Friend Function ModelKind(m As Model) As String
            Dim k As String = Nothing
            If m.Name IsNot Nothing AndAlso kindTable.TryGetValue(m.Name, k) Then Return If(k = "cop", "ped", k)
            If spawnedKinds.TryGetValue(m.Hash, k) Then Return k
            If m.Name IsNot Nothing AndAlso (m.Name.StartsWith("a_") OrElse m.Name.StartsWith("s_") OrElse m.Name.StartsWith("u_") OrElse
                m.Name.StartsWith("g_") OrElse m.Name.StartsWith("cs_") AndAlso Not m.Name.StartsWith("cs_remote") OrElse
                m.Name.StartsWith("ig_") OrElse m.Name.StartsWith("mp_")) Then Return "ped"
            Return "prop"
        End Function
        Friend Function IsCopModel(m As Model) As Boolean
            Return m.Name IsNot Nothing AndAlso kindTable.ContainsKey(m.Name) AndAlso kindTable(m.Name) = "cop"
        End Function

        ' The game's text hash (one-at-a-time) of a lower-case name.
        Public Function HashKey(text As String) As Integer
            Dim h As UInteger = 0
            For Each ch As Char In If(text, "").ToLowerInvariant()
                h = CUInt((CULng(h) + CULng(AscW(ch))) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            If Not String.IsNullOrEmpty(text) Then ModelNames(ToInt32(h)) = text.ToLowerInvariant()
            Return ToInt32(h)
        End Function

        Public Function ToInt32(v As Long) As Integer
            v = v And &HFFFFFFFFL
            Return CInt(If(v > Integer.MaxValue, v - 4294967296L, v))
        End Function

        '---------------------------------------------------------------- geometry

        Friend Function Wrap360(a As Single) As Single
            a = CSng(a Mod 360.0)
            If a < 0 Then a += 360
            Return a
        End Function

        Private Function Rad(d As Double) As Double
            Return d * System.Math.PI / 180
        End Function

        ' Heading 0 faces north (+Y) and grows counter-clockwise.
        Friend Function HeadingForward(h As Single) As Vector3
            Return New Vector3(CSng(-System.Math.Sin(Rad(h))), CSng(System.Math.Cos(Rad(h))), 0)
        End Function
        Friend Function HeadingRight(h As Single) As Vector3
            Return New Vector3(CSng(System.Math.Cos(Rad(h))), CSng(System.Math.Sin(Rad(h))), 0)
        End Function
        Friend Function RotationToDirection(r As Vector3) As Vector3
            Dim c As Double = System.Math.Cos(Rad(r.X))
            Return New Vector3(CSng(-System.Math.Sin(Rad(r.Z)) * c), CSng(System.Math.Cos(Rad(r.Z)) * c), CSng(System.Math.Sin(Rad(r.X))))
        End Function
        Friend Function DirectionToRotation(d As Vector3) As Vector3
            d = Vector3.Normalize(d)
            Dim pitch As Double = System.Math.Asin(System.Math.Max(-1, System.Math.Min(1, d.Z))) * 180 / System.Math.PI
            Dim yaw As Double = System.Math.Atan2(-d.X, d.Y) * 180 / System.Math.PI
            Return New Vector3(CSng(pitch), 0, Wrap360(CSng(yaw)))
        End Function
        Friend Function OffsetToWorld(pos As Vector3, heading As Single, o As Vector3) As Vector3
            Return pos + HeadingRight(heading) * o.X + HeadingForward(heading) * o.Y + New Vector3(0, 0, o.Z)
        End Function
        Friend Function WorldToOffset(pos As Vector3, heading As Single, w As Vector3) As Vector3
            Dim d As Vector3 = w - pos
            Return New Vector3(Vector3.Dot(d, HeadingRight(heading)), Vector3.Dot(d, HeadingForward(heading)), d.Z)
        End Function

        ' A ped's position is its root, as in the game: PedRoot above the ground it stands on.
        Friend Const PedRoot As Single = 1.0F
        ''' <summary>
        ''' The ground is flat everywhere at height 0: a ped rests with its position PedRoot above
        ''' it, and anything else rests at 0. The game has terrain, buildings and water.
        ''' </summary>
        Friend Function GroundZ(e As Entity) As Single
            Return If(e.Kind = "ped", PedRoot, 0)
        End Function

        ' Height of a ped's bone above the ped's feet (PedRoot below its position).
        Friend Function BoneHeight(boneId As Integer) As Single
            Select Case boneId
                Case 31086, 39317, 24818, 45509, 61163, 18905, 40269, 28252, 57005
                    Return 1.0F
                Case 0, 11816, 23553, 58271, 51826
                    Return 0.6F
                Case 63931, 36864, 16335
                    Return 0.3F
                Case Else
                    Return 0
            End Select
        End Function
        Friend Function BoneCoord(e As Entity, boneId As Integer, offset As Vector3) As Vector3
            Dim h As Single = If(TypeOf e Is Ped, BoneHeight(boneId) - PedRoot, 0)
            Return e.GetOffsetInWorldCoords(offset) + New Vector3(0, 0, h)
        End Function

        ''' <summary>
        ''' Every entity collides as one sphere whose size depends only on its kind, whatever its
        ''' model; the game uses each model's own collision shape.
        ''' </summary>
        Friend Function SphereRadius(e As Entity) As Single
            Return If(e.Kind = "vehicle", 2.0F, If(e.Kind = "ped", 0.8F, 0.5F))
        End Function
        Friend Function SphereCentre(e As Entity) As Vector3
            Return e.Pos + New Vector3(0, 0, If(e.Kind = "ped", 0.5F - PedRoot, If(e.Kind = "vehicle", 0.5F, 0.25F)))
        End Function

        Friend Sub FollowParent(e As Entity)
            Dim p As Entity = e.Parent
            If p Is Nothing Then Exit Sub
            If p.Deleted Then e.Parent = Nothing : Exit Sub
            e.Pos = p.GetOffsetInWorldCoords(e.AttachOffset) + New Vector3(0, 0, If(TypeOf p Is Ped, BoneHeight(e.AttachBone) - PedRoot, 0))
            e.Rot = New Vector3(p.Rot.X + e.AttachRotation.X, p.Rot.Y + e.AttachRotation.Y, Wrap360(p.Rot.Z + e.AttachRotation.Z))
            e.Vel = p.Vel
        End Sub

        '---------------------------------------------------------------- cameras

        Friend Function GameplayCamRotation() As Vector3
            Return New Vector3(GameplayCamera.RelativePitch, 0, CamHeading)
        End Function
        ''' <summary>
        ''' The camera is always 4 m back along its viewing direction from a point 1.5 m above the
        ''' player's feet; in the game the camera distance depends on the view mode.
        ''' </summary>
        Friend Function GameplayCamPosition() As Vector3
            Return PlayerPed.Pos + New Vector3(0, 0, 1.5F - PedRoot) - RotationToDirection(GameplayCamRotation()) * 4
        End Function
        Friend Function CameraPosition() As Vector3
            If RenderCam IsNot Nothing Then Return RenderCam.Position
            Return GameplayCamPosition()
        End Function

        '---------------------------------------------------------------- damage

        ' kind: "bullet", "explosion", "melee", "collision", "fire" or "" (any).
        Friend Sub Damage(e As Entity, amount As Integer, source As Entity, force As Boolean, Optional kind As String = "")
            If e Is Nothing OrElse e.Deleted OrElse e.HP <= 0 Then Exit Sub
            If Not force Then
                If kind = "bullet" AndAlso e.IsBulletProof Then Exit Sub
                If kind = "explosion" AndAlso e.IsExplosionProof Then Exit Sub
                If kind = "melee" AndAlso e.IsMeleeProof Then Exit Sub
                If kind = "collision" AndAlso e.IsCollisionProof Then Exit Sub
                If kind = "fire" AndAlso e.IsFireProof Then Exit Sub
            End If
            e.HP = System.Math.Max(0, e.HP - amount)
            If source IsNot Nothing Then e.LastDamager = source
            e.HasDamageBone = True
        End Sub

        ''' <summary>
        ''' Every explosion reaches 5 m whatever its type, and its damage and push fall linearly to
        ''' nothing at that distance; the type is only logged. In the game the reach and strength
        ''' depend on the explosion type.
        ''' </summary>
        Friend Sub Explosion(owner As Entity, pos As Vector3, type As Integer, scale As Single)
            Log("explosion " & type & " at " & Show(pos))
            If scale <= 0 Then scale = 1
            For Each e As Entity In Live()
                Dim d As Single = SphereCentre(e).DistanceTo(pos)
                If d > 5 Then Continue For
                Dim f As Single = 1 - d / 5
                Damage(e, CInt(If(e.Kind = "ped", 400, 1000) * f * scale), owner, False, "explosion")
                If e.IsExplosionProof OrElse e.Parent IsNot Nothing OrElse e.FreezePosition Then Continue For
                e.Vel += Vector3.Normalize(SphereCentre(e) - pos + New Vector3(0, 0, 0.5F)) * (15 * f)
                If TypeOf e Is Ped AndAlso DirectCast(e, Ped).CanRagdoll Then DirectCast(e, Ped).RagdollUntil = GameTime + 2000
            Next
        End Sub

        ''' <summary>
        ''' The bullet hits the ped or vehicle nearest its end point if that one is within 2 m,
        ''' whatever lies between, and it never hits props; in the game the bullet travels along the
        ''' line and hits the first thing in its path.
        ''' </summary>
        Friend Sub ShootBullet(from As Vector3, [to] As Vector3, damageAmount As Integer, owner As Entity)
            Dim target As Entity = Live().Where(Function(e) (e.Kind = "ped" OrElse e.Kind = "vehicle") AndAlso e IsNot owner AndAlso
                SphereCentre(e).DistanceTo([to]) <= 2).OrderBy(Function(e) SphereCentre(e).DistanceTo([to])).FirstOrDefault()
            If TypeOf owner Is Ped Then DirectCast(owner, Ped).LastImpact = [to]
            If target IsNot Nothing Then Damage(target, damageAmount, owner, False, "bullet")
        End Sub

        '---------------------------------------------------------------- raycasts

        Friend Function Raycast(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
            Dim r As New RaycastResult With {.HitCoords = Vector3.Zero}
            Dim dir As Vector3 = target - source
            Dim len As Single = dir.Length()
            If len <= 0 Then Return r
            dir = dir / len
            Dim best As Single = Single.MaxValue
            Dim opts As Integer = CInt(options)
            ' The map is only the flat ground at height 0, raised by the radius for a capsule; the
            ' game tests against the real world geometry.
            If (opts And 1) <> 0 AndAlso dir.Z < 0 AndAlso source.Z >= radius Then
                Dim t As Single = (source.Z - radius) / -dir.Z
                If t <= len Then best = t : r.DitHitAnything = True
            End If
            ' Any options other than the map alone test every entity kind as a sphere; in the game
            ' each option flag selects its own kind of object.
            If opts <> 1 Then
                For Each e As Entity In Live()
                    If e Is ignore OrElse Not e.Collision OrElse (ignore IsNot Nothing AndAlso e.Parent Is ignore) Then Continue For
                    If TypeOf e Is Ped AndAlso ignore IsNot Nothing AndAlso DirectCast(e, Ped).Vehicle Is ignore Then Continue For
                    Dim c As Vector3 = SphereCentre(e)
                    Dim rr As Single = SphereRadius(e) + radius
                    Dim m As Vector3 = source - c
                    Dim b As Single = Vector3.Dot(m, dir)
                    Dim cc As Single = Vector3.Dot(m, m) - rr * rr
                    Dim disc As Single = b * b - cc
                    If disc < 0 Then Continue For
                    ' As in the game, a ray or capsule that starts inside a shape does not hit it.
                    If cc <= 0 Then Continue For
                    Dim t As Single = CSng(-b - System.Math.Sqrt(disc))
                    If t < 0 OrElse t > len OrElse t >= best Then Continue For
                    best = t : r.DitHitAnything = True : r.DitHitEntity = True : r.HitEntity = e
                Next
            End If
            If r.DitHitAnything Then r.HitCoords = source + dir * best
            If r.DitHitAnything AndAlso Not r.DitHitEntity Then r.HitEntity = Nothing
            Return r
        End Function

        ''' <summary>
        ''' Only contact with the ground or with another entity's sphere counts here; the game
        ''' reports real physics collisions.
        ''' </summary>
        Friend Function CollidedWithAnything(e As Entity) As Boolean
            If e.Pos.Z <= GroundZ(e) + 0.05 AndAlso e.Vel.Z <= 0 Then Return True
            For Each o As Entity In Live()
                If o Is e OrElse o.Parent Is e OrElse e.Parent Is o OrElse Not o.Collision Then Continue For
                If SphereCentre(o).DistanceTo(SphereCentre(e)) <= SphereRadius(o) + SphereRadius(e) Then Return True
            Next
            Return False
        End Function

        '---------------------------------------------------------------- screen and sound output

        Public Sub DrawText(text As String)
            Drawn.Add(text)
        End Sub

        Friend Sub DrawMarker(type As Integer, pos As Vector3)
            DrawText("marker " & type & " at " & System.Math.Round(pos.X).ToString(Inv) & " " & System.Math.Round(pos.Y).ToString(Inv) & " " & System.Math.Round(pos.Z).ToString(Inv))
        End Sub

        Public Function PlaySound(file As String, looped As Boolean, volume As Single) As Integer
            nextId += 1
            fileSounds(nextId) = Tuple.Create(file, looped, DateTime.Now)
            Log("sound play " & file & " loop=" & looped & " volume=" & volume.ToString("0.##", Inv))
            Return nextId
        End Function
        Public Sub SetSoundVolume(id As Integer, volume As Single)
        End Sub
        Public Sub StopSound(id As Integer)
            If fileSounds.ContainsKey(id) Then
                Log("sound stop " & fileSounds(id).Item1)
                fileSounds.Remove(id)
            End If
        End Sub
        ' A looped file plays until stopped; a single play counts as playing for 3 seconds.
        Public Function IsSoundPlaying(id As Integer) As Boolean
            If Not fileSounds.ContainsKey(id) Then Return False
            Dim s As Tuple(Of String, Boolean, DateTime) = fileSounds(id)
            Return s.Item2 OrElse (DateTime.Now - s.Item3).TotalSeconds < 3
        End Function

        '---------------------------------------------------------------- input

        Public Function IsKeyDown(k As Keys) As Boolean
            If HeldKeys.Contains(k) Then Return True
            Select Case k
                Case Keys.ControlKey : Return HeldKeys.Contains(Keys.LControlKey) OrElse HeldKeys.Contains(Keys.RControlKey)
                Case Keys.ShiftKey : Return HeldKeys.Contains(Keys.LShiftKey) OrElse HeldKeys.Contains(Keys.RShiftKey)
                Case Keys.Menu : Return HeldKeys.Contains(Keys.LMenu) OrElse HeldKeys.Contains(Keys.RMenu)
            End Select
            Return False
        End Function

        Friend Function ControlValue(states As Dictionary(Of Integer, Single), c As Integer) As Single
            Dim v As Single
            If states.TryGetValue(c, v) Then Return v
            If c = 30 Then Return ControlValue(states, 35) - ControlValue(states, 34)   ' INPUT_MOVE_LR from right/left
            If c = 31 Then Return ControlValue(states, 33) - ControlValue(states, 32)   ' INPUT_MOVE_UD from down/up
            Return 0
        End Function
        Friend Function Pressed(states As Dictionary(Of Integer, Single), c As Integer) As Boolean
            Return ControlValue(states, c) <> 0
        End Function

        '---------------------------------------------------------------- frames

        ' Runs one host frame: due scripts tick, then the world moves.
        Public Sub Tick()
            Dim nowMs As Long = clock.ElapsedMilliseconds
            Dim dtMs As Long = If(lastFrameMs < 0, 0, nowMs - lastFrameMs)
            lastFrameMs = nowMs
            GameTime += dtMs

            Dim due As List(Of Script) = Scripts.Where(Function(s) nowMs >= s.HostNextTick).ToList()
            If due.Count > 0 Then
                PrevControls = CurControls
                CurControls = New Dictionary(Of Integer, Single)(HeldControls)
                For Each kv In TappedControls
                    CurControls(kv.Key) = kv.Value
                Next
                TappedControls.Clear()
                DisabledControls.Clear()
                Drawn.Clear()
                For Each s As Script In due
                    s.HostNextTick = nowMs + System.Math.Max(0, s.Interval)
                    Try
                        s.HostRaiseTick()
                    Catch ex As Exception
                        ReportException("tick", ex)
                    End Try
                Next
                Dim joined As String = String.Join(" | ", Drawn)
                If joined <> lastDrawn Then Log("screen: " & If(joined = "", "(empty)", joined))
                lastDrawn = joined
                For Each p As Ped In Entities.OfType(Of Ped)()
                    If p.ShootTicks > 0 Then p.ShootTicks -= 1
                Next
            End If

            Dim dt As Single = dtMs / 1000.0F * TimeScale
            While dt > 0
                Dim stepS As Single = System.Math.Min(dt, 0.02F)
                Physics(stepS)
                dt -= stepS
            End While
            If dtMs = 0 Then Physics(0)
            CheckDeaths()
        End Sub

        Friend Sub ReportException(where As String, ex As Exception)
            Exceptions.Add(ex)
            Dim first As String = If(ex.StackTrace, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).FirstOrDefault()
            If first IsNot Nothing AndAlso first.StartsWith("at ") Then first = first.Substring(3)
            Dim line As String = "exception in " & where & ": " & ex.GetType().FullName & ": " & ex.Message & " at " & first
            ' The same exception again within a second is counted in Exceptions but not printed again.
            If line = lastException AndAlso GameTime - lastExceptionTime < 1000 Then Exit Sub
            lastException = line : lastExceptionTime = GameTime
            Log(line)
        End Sub

        Private Sub Physics(dt As Single)
            Dim all As List(Of Entity) = Live()
            For Each e As Entity In all
                For Each a As AnimState In e.Anims.Values
                    a.Phase += dt * a.Speed
                    a.ElapsedMs += dt * 1000
                Next
                For Each k As String In e.Anims.Keys.ToList()
                    Dim a As AnimState = e.Anims(k)
                    If (a.Flags And 1) <> 0 Then
                        a.Phase = a.Phase Mod 1.0F
                    ElseIf a.Phase >= 1 Then
                        a.Phase = 1
                        If (a.Flags And 2) = 0 Then e.Anims.Remove(k) : Continue For
                    End If
                    If a.DurationMs > 0 AndAlso a.ElapsedMs >= a.DurationMs Then e.Anims.Remove(k)
                Next
                If e.Parent IsNot Nothing OrElse e.FreezePosition Then Continue For
                Dim p As Ped = TryCast(e, Ped)
                If p IsNot Nothing AndAlso p.Vehicle IsNot Nothing Then Continue For
                ' A running ped goes in a straight line at a fixed 5 m/s, and only vehicles block
                ' it; in the game the ped follows paths around obstacles.
                If p IsNot Nothing AndAlso p.RunTarget.HasValue AndAlso p.IsAlive AndAlso Not p.IsRagdoll Then
                    Dim d As Vector3 = p.RunTarget.Value - p.Pos
                    d.Z = 0
                    If d.Length() < 1 Then
                        p.RunTarget = Nothing : p.Vel = New Vector3(0, 0, p.Vel.Z)
                    Else
                        d = Vector3.Normalize(d)
                        p.Vel = New Vector3(d.X * 5, d.Y * 5, p.Vel.Z)
                        p.Rot.Z = DirectionToRotation(d).Z
                    End If
                End If
                If e.Pos.Z > GroundZ(e) OrElse e.Vel.Z > 0 Then e.Vel.Z -= 9.81F * dt
                Dim was As Vector3 = e.Pos
                e.Pos += e.Vel * dt
                ' A ped on its feet is stopped by a vehicle's body: a step deeper into a vehicle's sphere is undone.
                If p IsNot Nothing AndAlso Not p.IsRagdoll AndAlso all.Any(Function(v) v.Kind = "vehicle" AndAlso v.Collision AndAlso v.Parent Is Nothing AndAlso
                        SphereCentre(v).DistanceTo(SphereCentre(e)) < SphereRadius(v) + SphereRadius(e) AndAlso v.Pos.DistanceTo(e.Pos) < v.Pos.DistanceTo(was)) Then
                    e.Pos = was : e.Vel = Vector3.Zero
                End If
                If e.Pos.Z <= GroundZ(e) Then
                    e.Pos.Z = GroundZ(e)
                    If e.Vel.Z < 0 Then e.Vel.Z = 0
                    Dim keep As Single = System.Math.Max(0, 1 - If(e.Kind = "vehicle", 1.5F, 6) * dt)
                    If p Is Nothing OrElse Not p.RunTarget.HasValue Then e.Vel = New Vector3(e.Vel.X * keep, e.Vel.Y * keep, e.Vel.Z)
                End If
            Next
            For pass As Integer = 1 To 3
                For Each e As Entity In all
                    If e.Parent IsNot Nothing Then FollowParent(e)
                    Dim p As Ped = TryCast(e, Ped)
                    If p IsNot Nothing AndAlso p.Vehicle IsNot Nothing Then p.Pos = p.Vehicle.Pos : p.Vel = p.Vehicle.Vel
                Next
            Next
        End Sub

        Private Sub CheckDeaths()
            For Each e As Entity In Live()
                If e.HP <= 0 AndAlso e.Kind <> "prop" AndAlso deadShown.Add(e.Handle) Then Log("dead " & Describe(e))
                If e.HP > 0 Then deadShown.Remove(e.Handle)
            Next
            ' The dead player comes back with full health where it lies after 3 s of game time,
            ' and the wanted level is cleared; in the game the player is respawned at a hospital.
            If PlayerPed.HP <= 0 Then
                If deadSince < 0 Then deadSince = GameTime
                If GameTime - deadSince >= 3000 Then
                    PlayerPed.HP = PlayerPed.MaxHP : PlayerPed.Vel = Vector3.Zero : PlayerPed.RagdollUntil = 0
                    Wanted = 0 : deadSince = -1
                    Log("player revived")
                End If
            Else
                deadSince = -1
            End If
        End Sub

        '---------------------------------------------------------------- scripts

        Public Function LoadScripts(asm As Reflection.Assembly) As List(Of Script)
            Dim made As New List(Of Script)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                If t.IsEnum AndAlso [Enum].GetNames(t).Any(Function(n) n.StartsWith("INPUT_")) Then
                    For Each n As String In [Enum].GetNames(t)
                        ControlNames(n) = Convert.ToInt32([Enum].Parse(t, n))
                    Next
                End If
            Next
            For Each t As Type In types
                If Not GetType(Script).IsAssignableFrom(t) OrElse t.IsAbstract OrElse t.ContainsGenericParameters Then Continue For
                Try
                    Dim s As Script = DirectCast(Activator.CreateInstance(t, True), Script)
                    Scripts.Add(s) : made.Add(s)
                    Log("script " & t.FullName & " started")
                Catch ex As Exception
                    ReportException("constructor of " & t.FullName, If(TryCast(ex, Reflection.TargetInvocationException)?.InnerException, ex))
                End Try
            Next
            Return made
        End Function

    End Module

End Namespace
