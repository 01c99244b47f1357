' Part of the stand-in of the game's scripting host (not the real host): script base, player, game,
' world, cameras, models and on-screen text.
Imports System.Windows.Forms
Imports GTA.Math
Imports SHVDN

Namespace GTA

    Partial Public Class Script
        Friend HostNextTick As Long
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Property Interval As Integer

        Public Shared Sub Wait(ms As Integer)
            If ms > 0 Then Threading.Thread.Sleep(ms)
        End Sub
        Public Shared Sub Yield()
        End Sub
        Friend Sub HostRaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub HostRaiseKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
        Friend Sub HostRaiseKeyUp(e As KeyEventArgs)
            RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

    Partial Public Class Player
        Public ReadOnly Property Handle As Integer
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property Character As Ped
            Get
                Return Host.PlayerPed
            End Get
        End Property
        Public Property WantedLevel As Integer
            Get
                Return Host.Wanted
            End Get
            Set(value As Integer)
                Host.Wanted = System.Math.Max(0, System.Math.Min(5, value))
            End Set
        End Property
        Public ReadOnly Property IsDead As Boolean
            Get
                Return Host.PlayerPed.IsDead
            End Get
        End Property
        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Host.PlayerPed.IsAlive
            End Get
        End Property
        Public Property IsInvincible As Boolean
            Get
                Return Host.PlayerPed.Invincible
            End Get
            Set(value As Boolean)
                Host.PlayerPed.Invincible = value
            End Set
        End Property
        Public Property CanControlCharacter As Boolean = True
    End Class

    Partial Public Class Game
        Private Shared ReadOnly _player As New Player
        Public Shared ReadOnly Property Player As Player
            Get
                Return _player
            End Get
        End Property
        Public Shared Property TimeScale As Single
            Get
                Return Host.TimeScale
            End Get
            Set(value As Single)
                Host.TimeScale = value
            End Set
        End Property
        Public Shared ReadOnly Property GameTime As Integer
            Get
                Return CInt(Host.GameTime)
            End Get
        End Property
        Public Shared ReadOnly Property LastFrameTime As Single
            Get
                Return Host.FrameSeconds
            End Get
        End Property
        Public Shared ReadOnly Property FPS As Single
            Get
                Return If(Host.FrameSeconds > 0, 1 / Host.FrameSeconds, 60)
            End Get
        End Property
        Public Shared Function GenerateHash(text As String) As Integer
            Return Host.HashKey(text)
        End Function
    End Class

    Partial Public Class Model
        Private ReadOnly _hash As Integer
        Private ReadOnly _name As String
        Public Sub New(name As String)
            _name = If(name, "").ToLowerInvariant()
            _hash = Host.HashKey(_name)
            Host.ModelNames(_hash) = _name
        End Sub
        Public Sub New(hash As Integer)
            _hash = hash
            Host.ModelNames.TryGetValue(hash, _name)
        End Sub
        Public Sub New(hash As UInteger)
            Me.New(Host.ToInt32(hash))
        End Sub
        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Model AndAlso DirectCast(obj, Model).Hash = Hash
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _hash
        End Function
        Public ReadOnly Property Hash As Integer
            Get
                Return _hash
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return If(_name, "0x" & _hash.ToString("X8"))
        End Function
        Public Sub Request()
        End Sub
        Public Function Request(timeout As Integer) As Boolean
            Return True
        End Function
        Public Sub MarkAsNoLongerNeeded()
        End Sub
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsInCdImage As Boolean
            Get
                Return True
            End Get
        End Property
        Friend ReadOnly Property Kind As String
            Get
                Return Host.ModelKind(Me)
            End Get
        End Property
        Public ReadOnly Property IsVehicle As Boolean
            Get
                Return Not {"ped", "prop"}.Contains(Kind)
            End Get
        End Property
        Public ReadOnly Property IsPed As Boolean
            Get
                Return Kind = "ped"
            End Get
        End Property
        Public ReadOnly Property IsProp As Boolean
            Get
                Return Kind = "prop"
            End Get
        End Property
        Public ReadOnly Property IsCar As Boolean
            Get
                Return Kind = "car"
            End Get
        End Property
        Public ReadOnly Property IsBike As Boolean
            Get
                Return Kind = "bike"
            End Get
        End Property
        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return Kind = "bicycle"
            End Get
        End Property
        Public ReadOnly Property IsQuadbike As Boolean
            Get
                Return Kind = "quad"
            End Get
        End Property
        Public ReadOnly Property IsHelicopter As Boolean
            Get
                Return Kind = "heli"
            End Get
        End Property
        Public ReadOnly Property IsPlane As Boolean
            Get
                Return Kind = "plane"
            End Get
        End Property
        Public ReadOnly Property IsBoat As Boolean
            Get
                Return Kind = "boat"
            End Get
        End Property
        Public ReadOnly Property IsTrain As Boolean
            Get
                Return Kind = "train"
            End Get
        End Property
        Public Function GetDimensions() As Vector3
            Select Case Kind
                Case "ped" : Return New Vector3(0.6, 0.6, 1.8)
                Case "prop" : Return New Vector3(0.5, 0.5, 0.5)
                Case "bike", "bicycle", "quad" : Return New Vector3(0.8, 2, 1.2)
                Case "heli" : Return New Vector3(3, 12, 4)
                Case "plane" : Return New Vector3(15, 15, 4)
                Case "train" : Return New Vector3(3, 20, 4)
                Case Else : Return New Vector3(2, 4.5, 1.5)
            End Select
        End Function
    End Class

    Partial Public Structure RaycastResult
        Public Property DitHitAnything As Boolean
        Public Property DitHitEntity As Boolean
        Public Property HitEntity As Entity
        Public Property HitCoords As Vector3
        Public Property SurfaceNormal As Vector3
    End Structure

    Partial Public Class Camera
        Friend Pos As Vector3
        Friend Rot As Vector3
        Friend PointTarget As Vector3?
        Friend PointEntity As Entity
        Friend AttachedTo As Entity
        Friend AttachOffset As Vector3
        Friend Deleted As Boolean
        Friend Sub New(pos As Vector3, rot As Vector3, fov As Single)
            Me.Pos = pos : Me.Rot = rot : FieldOfView = fov
        End Sub
        Public Property FieldOfView As Single
        Public Property IsShaking As Boolean
        Public Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetInWorldCoords(AttachOffset)
                Return Pos
            End Get
            Set(value As Vector3)
                Pos = value
            End Set
        End Property
        Public Property Rotation As Vector3
            Get
                Return Rot
            End Get
            Set(value As Vector3)
                Rot = value : PointTarget = Nothing : PointEntity = Nothing
            End Set
        End Property
        Public Property Direction As Vector3
            Get
                Dim t As Vector3? = PointTarget
                If PointEntity IsNot Nothing Then t = PointEntity.Position
                If t.HasValue Then Return Vector3.Normalize(t.Value - Position)
                Return Host.RotationToDirection(Rot)
            End Get
            Set(value As Vector3)
                Rotation = Host.DirectionToRotation(value)
            End Set
        End Property
        Public Property IsActive As Boolean
            Get
                Return Host.RenderCam Is Me
            End Get
            Set(value As Boolean)
                If value Then
                    Host.RenderCam = Me
                ElseIf Host.RenderCam Is Me Then
                    Host.RenderCam = Nothing
                End If
            End Set
        End Property
        Public Sub Shake(t As CameraShake, amplitude As Single)
            IsShaking = True
        End Sub
        Public Sub StopShaking()
            IsShaking = False
        End Sub
        Public Sub PointAt(target As Vector3)
            PointTarget = target : PointEntity = Nothing
        End Sub
        Public Sub PointAt(target As Entity)
            PointEntity = target : PointTarget = Nothing
        End Sub
        Public Sub PointAt(target As Entity, offset As Vector3)
            PointTarget = Nothing : PointEntity = target
        End Sub
        Public Sub StopPointing()
            PointTarget = Nothing : PointEntity = Nothing
        End Sub
        Public Sub AttachTo(e As Entity, offset As Vector3)
            AttachedTo = e : AttachOffset = offset
        End Sub
        Public Sub Detach()
            Pos = Position : AttachedTo = Nothing
        End Sub
        Public Sub Delete()
            Deleted = True
            If Host.RenderCam Is Me Then Host.RenderCam = Nothing
            Host.Cameras.Remove(Me)
        End Sub
        Public Function Exists() As Boolean
            Return Not Deleted
        End Function
    End Class

    Partial Public NotInheritable Class GameplayCamera
        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Host.GameplayCamPosition()
            End Get
        End Property
        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Host.RotationToDirection(Rotation)
            End Get
        End Property
        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return Host.GameplayCamRotation()
            End Get
        End Property
        Public Shared Property FieldOfView As Single = 50
        Public Shared ReadOnly Property IsShaking As Boolean
            Get
                Return Host.GameplayShake IsNot Nothing
            End Get
        End Property
        Public Shared Sub Shake(t As CameraShake, amplitude As Single)
            Host.GameplayShake = t.ToString()
        End Sub
        Public Shared Sub StopShaking()
            Host.GameplayShake = Nothing
        End Sub
        Public Shared Property RelativeHeading As Single
        Public Shared Property RelativePitch As Single
    End Class

    Partial Public NotInheritable Class World
        Public Shared Function CreatePed(m As Model, pos As Vector3) As Ped
            Return DirectCast(Host.CreateEntity("ped", m, pos, 0), Ped)
        End Function
        Public Shared Function CreatePed(m As Model, pos As Vector3, heading As Single) As Ped
            Return DirectCast(Host.CreateEntity("ped", m, pos, heading), Ped)
        End Function
        Public Shared Function CreateVehicle(m As Model, pos As Vector3) As Vehicle
            Return DirectCast(Host.CreateEntity("vehicle", m, pos, 0), Vehicle)
        End Function
        Public Shared Function CreateVehicle(m As Model, pos As Vector3, heading As Single) As Vehicle
            Return DirectCast(Host.CreateEntity("vehicle", m, pos, heading), Vehicle)
        End Function
        Public Shared Function CreateProp(m As Model, pos As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If placeOnGround Then pos.Z = 0
            Return DirectCast(Host.CreateEntity("prop", m, pos, 0), Prop)
        End Function
        Public Shared Function CreateProp(m As Model, pos As Vector3, rotation As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            Dim p As Prop = CreateProp(m, pos, dynamic, placeOnGround)
            If p IsNot Nothing Then p.Rotation = rotation
            Return p
        End Function

        Public Shared Function GetAllEntities() As Entity()
            Return Host.Live().ToArray()
        End Function
        Public Shared Function GetAllPeds() As Ped()
            Return Host.Live().OfType(Of Ped)().ToArray()
        End Function
        Public Shared Function GetAllVehicles() As Vehicle()
            Return Host.Live().OfType(Of Vehicle)().ToArray()
        End Function
        Public Shared Function GetAllProps() As Prop()
            Return Host.Live().OfType(Of Prop)().ToArray()
        End Function
        Public Shared Function GetNearbyEntities(pos As Vector3, radius As Single) As Entity()
            Return Host.Nearby(Of Entity)(pos, radius, Nothing)
        End Function
        Public Shared Function GetNearbyPeds(pos As Vector3, radius As Single) As Ped()
            Return Host.Nearby(Of Ped)(pos, radius, Nothing)
        End Function
        Public Shared Function GetNearbyPeds(p As Ped, radius As Single) As Ped()
            Return Host.Nearby(Of Ped)(p.Position, radius, p)
        End Function
        Public Shared Function GetNearbyVehicles(pos As Vector3, radius As Single) As Vehicle()
            Return Host.Nearby(Of Vehicle)(pos, radius, Nothing)
        End Function
        Public Shared Function GetNearbyVehicles(p As Ped, radius As Single) As Vehicle()
            Return Host.Nearby(Of Vehicle)(p.Position, radius, p)
        End Function
        Public Shared Function GetNearbyProps(pos As Vector3, radius As Single) As Prop()
            Return Host.Nearby(Of Prop)(pos, radius, Nothing)
        End Function
        Public Shared Function GetClosestPed(pos As Vector3, radius As Single) As Ped
            Return Host.Nearby(Of Ped)(pos, radius, Nothing).FirstOrDefault()
        End Function
        Public Shared Function GetClosestVehicle(pos As Vector3, radius As Single) As Vehicle
            Return Host.Nearby(Of Vehicle)(pos, radius, Nothing).FirstOrDefault()
        End Function
        Public Shared Function GetGroundHeight(pos As Vector3) As Single
            Return 0
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions) As RaycastResult
            Return Host.Raycast(source, target, 0, options, Nothing)
        End Function
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignore As Entity) As RaycastResult
            Return Host.Raycast(source, target, 0, options, ignore)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions) As RaycastResult
            Return Host.Raycast(source, target, radius, options, Nothing)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
            Return Host.Raycast(source, target, radius, options, ignore)
        End Function

        Public Shared Sub DrawLightWithRange(pos As Vector3, c As System.Drawing.Color, range As Single, intensity As Single)
            Host.Record("light at " & Host.Show(pos))
        End Sub
        Public Shared Sub DrawSpotLight(pos As Vector3, dir As Vector3, c As System.Drawing.Color, distance As Single, brightness As Single, roundness As Single, radius As Single, fadeout As Single)
            Host.Record("spotlight at " & Host.Show(pos))
        End Sub
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, c As System.Drawing.Color)
            Host.DrawMarker(CInt(type), pos)
        End Sub

        Public Shared Function CreateCamera(pos As Vector3, rot As Vector3, fov As Single) As Camera
            Dim c As New Camera(pos, rot, fov)
            Host.Cameras.Add(c)
            Return c
        End Function
        Public Shared Property RenderingCamera As Camera
            Get
                Return Host.RenderCam
            End Get
            Set(value As Camera)
                Host.RenderCam = value
            End Set
        End Property
        Public Shared Sub DestroyAllCameras()
            Host.RenderCam = Nothing
            Host.Cameras.Clear()
        End Sub
        Public Shared Sub AddExplosion(pos As Vector3, type As Integer, radius As Single, cameraShake As Single)
            Host.Explosion(Nothing, pos, type, 1)
        End Sub
        Public Shared Sub AddOwnedExplosion(owner As Ped, pos As Vector3, type As Integer, radius As Single, cameraShake As Single)
            Host.Explosion(owner, pos, type, 1)
        End Sub
    End Class

End Namespace

Namespace GTA.UI
    Partial Public Module UIModule
        Public Sub ShowSubtitle(message As String)
            Host.Log("subtitle: " & message)
        End Sub
        Public Sub ShowSubtitle(message As String, duration As Integer)
            Host.Log("subtitle: " & message)
        End Sub
        Public Function Notify(message As String) As Integer
            Host.Log("notification: " & message)
            Return 1
        End Function
        Public Sub ShowHelpMessage(message As String)
            Host.Log("help: " & message)
        End Sub
    End Module
End Namespace
