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
        Public Property Interval As Integer

        Public Shared Sub Wait(ms As Integer)
            ' Only sleeps the calling thread, and does nothing for zero or less, unlike the
            ' library, where Wait hands control back to the game so it runs on for at least a
            ' frame.
            If ms > 0 Then Threading.Thread.Sleep(ms)
        End Sub
        Friend Sub HostRaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub HostRaiseKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
    End Class

    Partial Public Class Player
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
        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Host.IsKeyDown(key)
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
        Public Shared Operator =(a As Model, b As Model) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return Not a = b
        End Operator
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
        ''' <summary>
        ''' Empty here; in the library, Request asks the game to load the model.
        ''' </summary>
        Public Sub Request()
        End Sub
        Friend ReadOnly Property Kind As String
            Get
                Return Host.ModelKind(Me)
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
        Public ReadOnly Property IsTrain As Boolean
            Get
                Return Kind = "train"
            End Get
        End Property
        ''' <summary>
        ''' Fixed sizes chosen by model kind, unlike the library, which reads the model's bounds
        ''' from the game.
        ''' </summary>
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
    End Structure

    Partial Public Class Camera
        Friend Pos As Vector3
        Friend Rot As Vector3
        Friend Sub New(pos As Vector3, rot As Vector3)
            Me.Pos = pos : Me.Rot = rot
        End Sub
        Public Property IsShaking As Boolean
        Public Property Position As Vector3
            Get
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
                Rot = value
            End Set
        End Property
        Public ReadOnly Property Direction As Vector3
            Get
                Return Host.RotationToDirection(Rot)
            End Get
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
        ''' <summary>
        ''' Only sets the flag here, and the shake type and amplitude are ignored; in the library,
        ''' the camera actually shakes.
        ''' </summary>
        Public Sub Shake(t As CameraShake, amplitude As Single)
            IsShaking = True
        End Sub
        Public Sub StopShaking()
            IsShaking = False
        End Sub
        ''' <summary>
        ''' Only stops this camera rendering; in the library, Delete destroys the camera in the
        ''' game.
        ''' </summary>
        Public Sub Delete()
            If Host.RenderCam Is Me Then Host.RenderCam = Nothing
        End Sub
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
        ''' <summary>
        ''' Does nothing here, unlike the library, which stops any gameplay camera shake.
        ''' </summary>
        Public Shared Sub StopShaking()
        End Sub
        ' As in the game, the camera keeps its own world heading: the relative heading is read and set
        ' against the player's heading at that moment.
        Public Shared Property RelativeHeading As Single
            Get
                Return Host.Wrap360(Host.CamHeading - Host.PlayerPed.Heading)
            End Get
            Set(value As Single)
                Host.CamHeading = Host.Wrap360(Host.PlayerPed.Heading + value)
            End Set
        End Property
        Public Shared Property RelativePitch As Single
    End Class

    Partial Public NotInheritable Class World
        Public Shared Function CreatePed(m As Model, pos As Vector3) As Ped
            Return DirectCast(Host.CreateEntity("ped", m, pos, 0), Ped)
        End Function
        Public Shared Function CreateVehicle(m As Model, pos As Vector3) As Vehicle
            Return DirectCast(Host.CreateEntity("vehicle", m, pos, 0), Vehicle)
        End Function
        Public Shared Function CreateProp(m As Model, pos As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            ' Placing on the ground only sets Z to 0 here, and dynamic is ignored; the library
            ' uses the ground height the game reports.
            If placeOnGround Then pos.Z = 0
            Return DirectCast(Host.CreateEntity("prop", m, pos, 0), Prop)
        End Function

        Public Shared Function GetNearbyEntities(pos As Vector3, radius As Single) As Entity()
            Return Host.Nearby(Of Entity)(pos, radius)
        End Function
        Public Shared Function GetNearbyPeds(pos As Vector3, radius As Single) As Ped()
            Return Host.Nearby(Of Ped)(pos, radius)
        End Function
        Public Shared Function GetNearbyVehicles(pos As Vector3, radius As Single) As Vehicle()
            Return Host.Nearby(Of Vehicle)(pos, radius)
        End Function
        Public Shared Function GetNearbyProps(pos As Vector3, radius As Single) As Prop()
            Return Host.Nearby(Of Prop)(pos, radius)
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignore As Entity) As RaycastResult
            Return Host.Raycast(source, target, 0, options, ignore)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
            Return Host.Raycast(source, target, radius, options, ignore)
        End Function

        ''' <summary>
        ''' Only records a text line here; colour, range and intensity are ignored and no light is
        ''' drawn, unlike the library.
        ''' </summary>
        Public Shared Sub DrawLightWithRange(pos As Vector3, c As System.Drawing.Color, range As Single, intensity As Single)
            Host.Record("light at " & Host.Show(pos))
        End Sub
        ''' <summary>
        ''' As with the light above, only a text line is recorded and every other argument is
        ''' ignored.
        ''' </summary>
        Public Shared Sub DrawSpotLight(pos As Vector3, dir As Vector3, c As System.Drawing.Color, distance As Single, brightness As Single, roundness As Single, radius As Single, fadeout As Single)
            Host.Record("spotlight at " & Host.Show(pos))
        End Sub

        ''' <summary>
        ''' The field of view is ignored here.
        ''' </summary>
        Public Shared Function CreateCamera(pos As Vector3, rot As Vector3, fov As Single) As Camera
            Return New Camera(pos, rot)
        End Function
        Public Shared Property RenderingCamera As Camera
            Get
                Return Host.RenderCam
            End Get
            Set(value As Camera)
                Host.RenderCam = value
            End Set
        End Property
    End Class

End Namespace

Namespace GTA.UI
    Partial Public Module UIModule
        Public Sub ShowSubtitle(message As String)
            Host.Log("subtitle: " & message)
        End Sub
        ''' <summary>
        ''' The duration is ignored, and the text goes to the log instead of the screen.
        ''' </summary>
        Public Sub ShowSubtitle(message As String, duration As Integer)
            Host.Log("subtitle: " & message)
        End Sub
        Public Function Notify(message As String) As Integer
            Host.Log("notification: " & message)
            ' Always 1 here, unlike the library, where Notify returns the handle of the
            ' notification it shows.
            Return 1
        End Function
    End Module
End Namespace
