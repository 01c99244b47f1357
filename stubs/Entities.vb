' Part of the stand-in of the game's scripting host (not the real host): entities kept in memory.
Imports GTA.Math
Imports SHVDN

Namespace GTA

    Partial Public Class Entity
        Private ReadOnly _handle As Integer
        Friend Kind As String                 ' "ped", "vehicle" or "prop"
        Friend Pos As Vector3
        Friend Vel As Vector3
        Friend Rot As Vector3
        Friend HP As Integer
        Friend MaxHP As Integer
        Friend Deleted As Boolean
        Friend TheBlip As Blip
        Friend Parent As Entity
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3
        Friend AttachBone As Integer
        Friend Collision As Boolean = True
        Friend LastDamager As Entity
        Friend HasDamageBone As Boolean   ' the stand-in knows no hit bones: every hit is on the pelvis
        Friend Anims As New Dictionary(Of String, AnimState)
        Private _model As Model

        Friend Sub New(kind As String, m As Model, pos As Vector3, maxHealth As Integer)
            _handle = Host.NewHandle()
            Me.Kind = kind : _model = m : Me.Pos = pos : MaxHP = maxHealth : HP = maxHealth
        End Sub

        Public ReadOnly Property Handle As Integer
            Get
                Return _handle
            End Get
        End Property
        Public Property Model As Model
            Get
                Return _model
            End Get
            Friend Set(value As Model)
                _model = value
            End Set
        End Property
        Public Function Exists() As Boolean
            Return Not Deleted
        End Function

        Public Property Position As Vector3
            Get
                Return Pos
            End Get
            Set(value As Vector3)
                Pos = value
            End Set
        End Property
        Public Property Velocity As Vector3
            Get
                Return Vel
            End Get
            Set(value As Vector3)
                Vel = value
            End Set
        End Property
        Public Property Rotation As Vector3
            Get
                Return Rot
            End Get
            Set(value As Vector3)
                Rot = value
                Rot.Z = Host.Wrap360(Rot.Z)
            End Set
        End Property
        Public Property Heading As Single
            Get
                Return Host.Wrap360(Rot.Z)
            End Get
            Set(value As Single)
                Rot.Z = Host.Wrap360(value)
            End Set
        End Property
        Public ReadOnly Property ForwardVector As Vector3
            Get
                Return Host.RotationToDirection(Rot)
            End Get
        End Property

        Public Property Health As Integer
            Get
                Return HP
            End Get
            Set(value As Integer)
                ' As in the game, health given to a dead ped does not bring it back.
                If HP > 0 OrElse Kind <> "ped" Then HP = value
            End Set
        End Property
        Public Property MaxHealth As Integer
            Get
                Return MaxHP
            End Get
            Set(value As Integer)
                MaxHP = value
            End Set
        End Property
        Public ReadOnly Property IsDead As Boolean
            Get
                Return HP <= 0
            End Get
        End Property
        Public ReadOnly Property IsAlive As Boolean
            Get
                Return HP > 0
            End Get
        End Property
        Public Property IsBulletProof As Boolean
        Public Property IsFireProof As Boolean
        Public Property IsExplosionProof As Boolean
        Public Property IsCollisionProof As Boolean
        Public Property IsMeleeProof As Boolean
        Public Property IsVisible As Boolean = True
        Public Property Alpha As Integer = 255
        Public Sub ResetAlpha()
            Alpha = 255
        End Sub
        Public Property FreezePosition As Boolean
        ''' <summary>
        ''' Any entity within 150 m of the camera counts as on screen here, whichever way the camera
        ''' faces; in the game an entity behind the camera or out of view is not on screen.
        ''' </summary>
        Public ReadOnly Property IsOnScreen As Boolean
            Get
                Return Not Deleted AndAlso Pos.DistanceTo(Host.CameraPosition()) <= 150
            End Get
        End Property

        Public Function AddBlip() As Blip
            TheBlip = New Blip(Me)
            Return TheBlip
        End Function
        Public ReadOnly Property CurrentBlip As Blip
            Get
                If TheBlip Is Nothing Then Return New Blip(Nothing)
                Return TheBlip
            End Get
        End Property

        Public Sub AttachTo(e As Entity, boneIndex As Integer)
            AttachTo(e, boneIndex, Vector3.Zero, Vector3.Zero)
        End Sub
        Public Sub AttachTo(e As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            If e Is Nothing OrElse e Is Me Then Exit Sub
            Parent = e : AttachBone = boneIndex : AttachOffset = position : AttachRotation = rotation
            Host.FollowParent(Me)
        End Sub
        ' As in the game, a detached entity has its collision back.
        Public Sub Detach()
            Parent = Nothing
            Collision = True
        End Sub
        Public Function IsAttached() As Boolean
            Return Parent IsNot Nothing
        End Function
        Public Function IsAttachedTo(e As Entity) As Boolean
            Return e IsNot Nothing AndAlso Parent Is e
        End Function

        Public Sub Delete()
            Host.DeleteEntity(Me)
        End Sub
        ''' <summary>
        ''' Does nothing here, so the entity stays until it is deleted; in the game a marked entity
        ''' is left for the game to remove later.
        ''' </summary>
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        Public Sub ApplyForce(direction As Vector3)
            ApplyForce(direction, Vector3.Zero)
        End Sub
        ''' <summary>
        ''' Adds the force straight to the velocity, whatever the entity's mass, and ignores the
        ''' rotation; in the game both act on the entity's physics.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            If FreezePosition Then Exit Sub
            Vel += direction
        End Sub

        ''' <summary>
        ''' Turns the offset by the heading alone, ignoring pitch and roll; the game uses the
        ''' entity's full rotation.
        ''' </summary>
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Return Host.OffsetToWorld(Pos, Rot.Z, offset)
        End Function
        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Return Host.WorldToOffset(Pos, Rot.Z, worldCoords)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Entity AndAlso DirectCast(obj, Entity).Handle = Handle
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
    End Class

    Partial Public Class Ped
        Inherits Entity
        Friend ShootTicks As Integer
        Friend Vehicle As Vehicle
        Friend Seat As Integer
        Friend RagdollUntil As Long
        Friend RunTarget As Vector3?
        Friend PedType As Integer = 4
        Friend Components As New Dictionary(Of Integer, Integer())
        Friend LastImpact As Vector3
        Private ReadOnly _task As Tasks
        Private ReadOnly _weapons As WeaponCollection

        Friend Sub New(m As Model, pos As Vector3)
            MyBase.New("ped", m, pos, 200)
            _task = New Tasks(Me) : _weapons = New WeaponCollection(Me)
        End Sub

        Public ReadOnly Property Task As Tasks
            Get
                Return _task
            End Get
        End Property
        Public ReadOnly Property Weapons As WeaponCollection
            Get
                Return _weapons
            End Get
        End Property
        Public ReadOnly Property IsShooting As Boolean
            Get
                Return ShootTicks > 0
            End Get
        End Property
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Vehicle
            End Get
        End Property
        ''' <summary>
        ''' Always False here, and GetVehicleIsTryingToEnter always gives Nothing; in the game a ped
        ''' that is entering a vehicle is reported.
        ''' </summary>
        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function GetVehicleIsTryingToEnter() As Vehicle
            Return Nothing
        End Function
        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return RagdollUntil > Host.GameTime
            End Get
        End Property
        Public Property CanRagdoll As Boolean = True
        Public Property AlwaysKeepTask As Boolean
        Public Property BlockPermanentEvents As Boolean
        Public Property CanSufferCriticalHits As Boolean = True
        Public Sub Kill()
            Host.Damage(Me, HP + 1000, Nothing, True)
        End Sub
        Public Sub ClearBloodDamage()
        End Sub
        ''' <summary>
        ''' Returns the bone id itself; in the game a ped's bone index is a different number from
        ''' the bone id.
        ''' </summary>
        Public Function GetBoneIndex(b As Bone) As Integer
            Return CInt(b)
        End Function
        Public Function GetBoneCoord(b As Bone) As Vector3
            Return GetBoneCoord(b, Vector3.Zero)
        End Function
        Public Function GetBoneCoord(b As Bone, offset As Vector3) As Vector3
            Return Host.BoneCoord(Me, CInt(b), offset)
        End Function
        Public Function GetLastWeaponImpactCoords() As Vector3
            Return LastImpact
        End Function
    End Class

    Partial Public Class Vehicle
        Inherits Entity
        Friend BurstTires As New HashSet(Of Integer)

        Friend Sub New(m As Model, pos As Vector3, heading As Single)
            MyBase.New("vehicle", m, pos, 1000)
            Rot.Z = Host.Wrap360(heading)
        End Sub

        Public Property CanTiresBurst As Boolean = True
        Public Property Speed As Single
            Get
                Return Vel.Length()
            End Get
            Set(value As Single)
                Vel = ForwardVector * value
            End Set
        End Property
        Public Sub BreakDoor(d As VehicleDoor)
        End Sub
        Public Sub SmashWindow(w As VehicleWindow)
        End Sub
        Public Sub BurstTire(wheel As Integer)
            If CanTiresBurst Then BurstTires.Add(wheel)
        End Sub
        Public Function IsTireBurst(wheel As Integer) As Boolean
            Return BurstTires.Contains(wheel)
        End Function
        ''' <summary>
        ''' Any non-empty name gives 1 here; in the game a bone that the vehicle's model lacks gives
        ''' -1.
        ''' </summary>
        Public Function GetBoneIndex(name As String) As Integer
            Return If(String.IsNullOrEmpty(name), -1, 1)
        End Function
        ''' <summary>
        ''' Ignores the index: every bone is 0.5 m above the vehicle's position, while the game
        ''' gives each bone's own place.
        ''' </summary>
        Public Function GetBoneCoord(boneIndex As Integer) As Vector3
            Return Pos + New Vector3(0, 0, 0.5)
        End Function
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Return Host.PedInSeat(Me, CInt(seat))
        End Function
    End Class

    Partial Public Class Prop
        Inherits Entity
        Friend Sub New(m As Model, pos As Vector3)
            MyBase.New("prop", m, pos, 1000)
        End Sub
    End Class

    Partial Public Class Blip
        Friend Owner As Entity
        Friend Sub New(owner As Entity)
            Me.Owner = owner
        End Sub
        Public Property Sprite As Integer = 1
        Public Property Color As BlipColor = BlipColor.White
        Public Property Name As String = ""
        Public Property Scale As Single = 1
        Public Sub Remove()
            If Owner IsNot Nothing AndAlso Owner.TheBlip Is Me Then Owner.TheBlip = Nothing
            Owner = Nothing
        End Sub
        Public Function Exists() As Boolean
            Return Owner IsNot Nothing
        End Function
    End Class

    Partial Public Class Tasks
        Private ReadOnly ped As Ped
        Friend Sub New(p As Ped)
            ped = p
        End Sub
        Public Sub ClearAll()
            ped.RunTarget = Nothing
        End Sub
        Public Sub ClearAllImmediately()
            ClearAll()
            ped.Anims.Clear()
        End Sub
        ''' <summary>
        ''' Does nothing here; in the game the ped turns its head toward the position.
        ''' </summary>
        Public Sub LookAt(position As Vector3, duration As Integer)
        End Sub
        Public Sub RunTo(position As Vector3)
            ped.RunTarget = position
        End Sub
    End Class

    Partial Public Class Weapon
        Public Property Hash As WeaponHash = WeaponHash.Unarmed
        Public Property Ammo As Integer
        ''' <summary>
        ''' Uses the weapon hash as the model hash; in the game a weapon's model hash differs from
        ''' the weapon's hash.
        ''' </summary>
        Public ReadOnly Property Model As Model
            Get
                Return New Model(Host.ToInt32(CLng(Hash)))
            End Get
        End Property
    End Class

    Partial Public Class WeaponCollection
        Private ReadOnly ped As Ped
        Friend Owned As New Dictionary(Of WeaponHash, Weapon)
        Private _current As New Weapon
        Friend Sub New(p As Ped)
            ped = p
            Owned(WeaponHash.Unarmed) = _current
        End Sub
        Public ReadOnly Property Current As Weapon
            Get
                Return _current
            End Get
        End Property
        Public Function Give(h As WeaponHash, ammo As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Weapon
            Dim w As Weapon = Nothing
            If Not Owned.TryGetValue(h, w) Then
                w = New Weapon With {.Hash = h}
                Owned(h) = w
            End If
            w.Ammo += ammo
            If equipNow Then Hold(w)
            Return w
        End Function
        ' As in the game, the weapon in hand is an object of the weapon's model attached to the ped: held in
        ' the right hand at hip height (0.6 m up), its barrel (the object's right axis) along the ped's
        ' forward. No collision; a new current weapon replaces it, unarmed removes it.
        Friend WeaponProp As Prop
        Private Sub Hold(w As Weapon)
            If w Is _current Then Exit Sub
            _current = w
            If WeaponProp IsNot Nothing Then WeaponProp.Delete() : WeaponProp = Nothing
            If w.Hash = WeaponHash.Unarmed Then Exit Sub
            WeaponProp = DirectCast(Host.CreateEntity("prop", w.Model, ped.Pos, 0), Prop)
            WeaponProp.Collision = False
            WeaponProp.AttachTo(ped, 57005, New Vector3(0.2F, 0.3F, -0.4F), New Vector3(0, 0, 90))
        End Sub
    End Class

End Namespace
