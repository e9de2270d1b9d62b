' Stand-in for the game's script hook: the entities of the plain world and the small types the script calls.
Namespace GTA

    Public Enum GameEpisode
        GTAIV
        TLAD
        TBOGT
    End Enum
    Public Enum Weapon
        TBOGT_Parachute
    End Enum
    Public Enum ExplosionType
        Rocket
    End Enum
    Public Enum PedType
        CivMale
        Cop
    End Enum
    Public Enum VehicleSeat
        Driver = -1
    End Enum
    Public Enum AnimationFlags
        None = 0
    End Enum
    Public Enum GameKey
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
        Sprint
        Crouch
        EnterCar
    End Enum

    ''' <summary>A world entity: it exists until deleted; = and &lt;&gt; compare identity.</summary>
    Public MustInherit Class HandleObject
        Public ReadOnly Number As Integer
        Public Deleted As Boolean

        Protected Sub New(ByVal number As Integer)
            Me.Number = number
        End Sub

        Public Shared Operator =(ByVal a As HandleObject, ByVal b As HandleObject) As Boolean
            Return ReferenceEquals(a, b)
        End Operator
        Public Shared Operator <>(ByVal a As HandleObject, ByVal b As HandleObject) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
    End Class

    Public Class Model
        Public ReadOnly Name As String
        Public ReadOnly Hash As Integer

        Public Sub New(ByVal name As String)
            Me.Name = name.ToLowerInvariant
            Dim h As UInteger = 2166136261UI
            For Each c As Char In Me.Name
                h = CUInt((CULng(h Xor AscW(c)) * 16777619UL) And &HFFFFFFFFUL)
            Next
            Hash = CInt(CLng(h) - If(h > Integer.MaxValue, 4294967296L, 0L))
        End Sub

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return {"annihilator", "buzzard", "maverick", "polmav", "tourmav"}.Contains(Name)
            End Get
        End Property

        Public ReadOnly Property isPlane As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class Vehicle
        Inherits HandleObject
        Public ReadOnly Property Model As Model
        Public Property Position As Vector3
        Public Property Velocity As Vector3
        Public Property Rotation As Vector3
        Public Property Health As Integer = 1000
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property EngineRunning As Boolean
        Public Property isRequiredForMission As Boolean
        Public Property CanBeDamaged As Boolean = True
        Public Property CanBeVisiblyDamaged As Boolean = True
        Public Driver As Ped
        Public DoorAngles(5) As Single
        Public DoorsBroken(5) As Boolean
        Public Livery As Integer = -1
        Public Released As Boolean
        Public Proof As Boolean
        Public Forces As New List(Of String)

        Friend Sub New(ByVal number As Integer, ByVal model As Model, ByVal position As Vector3, ByVal heading As Single)
            MyBase.New(number)
            Me.Model = model
            Me.Position = position
            Rotation = New Vector3(0, 0, heading)
        End Sub

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(ByVal value As Single)
                Rotation = New Vector3(Rotation.X, Rotation.Y, value)
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        Public ReadOnly Property Speed As Single
            Get
                Return Velocity.Length
            End Get
        End Property

        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return Position + Helper.RotateOffset(Rotation, offset)
        End Function

        Public Function GetPedOnSeat(ByVal seat As VehicleSeat) As Ped
            ' The seat argument is ignored and Driver is returned for every seat, unlike the game,
            ' which returns the ped on the requested seat.
            Return Driver
        End Function

        Public Sub ApplyForce(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            ' The force is added straight to Velocity and rotation is only logged, whereas the
            ' game applies it as a physical force.
            Velocity += direction
            Forces.Add("ApplyForce " & direction.ToString & " " & rotation.ToString)
        End Sub

        Public Sub ApplyForceRelative(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            Velocity += Helper.RotateOffset(Me.Rotation, direction)
            Forces.Add("ApplyForceRelative " & direction.ToString & " " & rotation.ToString)
        End Sub

        Public Sub PlaceOnGroundProperly()
            ' Z is set to 0 here, unlike the game, which moves the vehicle down to the actual
            ' ground height.
            Position = New Vector3(Position.X, Position.Y, 0)
        End Sub

        Public Sub NoLongerNeeded()
            Released = True
        End Sub

        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal collisions As Boolean, ByVal melee As Boolean)
            ' The five kinds of proofing collapse into one flag here, whereas the game keeps each
            ' kind separately.
            Proof = bullets OrElse fire OrElse explosions OrElse collisions OrElse melee
        End Sub
    End Class

    Public Class Ped
        Inherits HandleObject
        Private ownPosition As Vector3
        Private ownHealth As Integer
        Public Property Heading As Single
        Public Property Velocity As Vector3
        Public Property PedType As PedType
        Public Property PreventRagdoll As Boolean = True
        Public ReadOnly Property Task As New PedTasks(Me)
        Public ReadOnly Property Animation As New PedAnimation
        Public ReadOnly Property Weapons As New WeaponCollection
        Public Vehicle As Vehicle
        Public Fleeing As Boolean
        Public Ragdoll As Boolean
        Public Proof As Boolean

        Friend Sub New(ByVal number As Integer, ByVal position As Vector3, ByVal health As Integer)
            MyBase.New(number)
            ownPosition = position
            ownHealth = health
        End Sub

        Public Property Position As Vector3
            Get
                If Vehicle IsNot Nothing Then Return Vehicle.Position
                Return ownPosition
            End Get
            Set(ByVal value As Vector3)
                ownPosition = value
            End Set
        End Property

        ''' <summary>Setting it below 0 from above prints the death.</summary>
        Public Property Health As Integer
            Get
                Return ownHealth
            End Get
            Set(ByVal value As Integer)
                If ownHealth >= 0 AndAlso value < 0 Then HostWorld.Print("ped " & Number & " died")
                ownHealth = value
            End Set
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Vehicle
            End Get
        End Property

        Public ReadOnly Property isSittingInVehicle As Boolean
            Get
                Return Vehicle IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property isOnScreen As Boolean
            Get
                Return HostWorld.IsVisible(Game.CurrentCamera, Position)
            End Get
        End Property

        Public Sub ForceRagdoll(ByVal duration As Integer, ByVal force As Boolean)
            ' duration and force are ignored and Ragdoll is never cleared, whereas in the game the
            ' ragdoll ends after duration.
            If Not PreventRagdoll Then Ragdoll = True
        End Sub

        Public Sub ApplyForce(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            Velocity += direction
        End Sub

        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal collisions As Boolean, ByVal melee As Boolean)
            Proof = bullets OrElse fire OrElse explosions OrElse collisions OrElse melee
        End Sub

        ''' <summary>Seats the ped as the driver of the vehicle, or takes it out when Nothing.</summary>
        Public Sub Seat(ByVal v As Vehicle)
            If Vehicle IsNot Nothing Then
                ownPosition = Vehicle.Position
                If Vehicle.Driver Is Me Then Vehicle.Driver = Nothing
            End If
            Vehicle = v
            If v IsNot Nothing Then
                If v.Driver IsNot Nothing Then v.Driver.Seat(Nothing)
                v.Driver = Me
            End If
        End Sub
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Friend Sub New(ByVal ped As Ped)
            Me.ped = ped
        End Sub
        Public Sub WarpIntoVehicle(ByVal v As Vehicle, ByVal seat As VehicleSeat)
            ' The seat is ignored and the ped always becomes the driver, pushing out any existing
            ' driver, unlike the game, which warps it onto the given seat.
            ped.Seat(v)
        End Sub
    End Class

    Public Class PedAnimation
        Public Playing As String = ""
        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal name As String) As Boolean
            Return Playing = animSet.Name & "/" & name
        End Function
        Public Sub Play(ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            ' speed and flags are ignored and the name stays set, so isPlaying remains true
            ' indefinitely, whereas in the game a non-looping animation ends.
            Playing = animSet.Name & "/" & name
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly slots As New Dictionary(Of Weapon, WeaponSlot)
        Default Public ReadOnly Property Item(ByVal w As Weapon) As WeaponSlot
            Get
                If Not slots.ContainsKey(w) Then slots(w) = New WeaponSlot
                Return slots(w)
            End Get
        End Property
    End Class

    Public Class WeaponSlot
        Public Property Ammo As Integer
    End Class

    Public Class [Object]
        Inherits HandleObject
        Public ReadOnly Name As String
        Private ownPosition As Vector3
        Public Property Velocity As Vector3
        Public Property Rotation As Vector3
        Public Property Visible As Boolean = True
        Public Property Collision As Boolean = True
        Public Property FreezePosition As Boolean
        Public AttachedTo As Vehicle
        Public AttachOffset As Vector3
        Public RecordsCollisions As Boolean
        Public Collided As Boolean

        Friend Sub New(ByVal number As Integer, ByVal name As String, ByVal position As Vector3)
            MyBase.New(number)
            Me.Name = name
            ownPosition = position
        End Sub

        Public Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return ownPosition
            End Get
            Set(ByVal value As Vector3)
                ownPosition = value
            End Set
        End Property

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property

        Public Sub AttachToVehicle(ByVal v As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachedTo = v
            AttachOffset = offset
            Me.Rotation = rotation
            Velocity = Vector3.Zero
        End Sub

        Public Sub Detach()
            ownPosition = Position
            AttachedTo = Nothing
        End Sub

        Public Sub ApplyForce(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            Velocity += direction
        End Sub
    End Class

    Public Class Camera
        Inherits HandleObject
        Private ownRotation As Vector3
        Public AttachedPed As Ped
        Public AttachOffset As Vector3
        Public OffsetRelative As Boolean

        Public Sub New()
            MyBase.New(HostWorld.Cameras.Count + 1)
            HostWorld.Cameras.Add(Me)
        End Sub

        Friend Sub New(ByVal gameCamera As Boolean)
            MyBase.New(0)
        End Sub

        Private ReadOnly Property Anchor As Vector3
            Get
                Dim p As Ped = If(AttachedPed, Game.LocalPlayer.Character)
                If p.CurrentVehicle IsNot Nothing Then Return p.CurrentVehicle.Position
                Return p.Position
            End Get
        End Property

        Public ReadOnly Property Position As Vector3
            Get
                If Number = 0 OrElse AttachedPed Is Nothing Then Return Anchor
                If OffsetRelative Then Return Anchor + Helper.RotateOffset(Rotation, AttachOffset)
                Return Anchor + AttachOffset
            End Get
        End Property

        ''' <summary>The game camera looks along the player's vehicle, or the player; a script camera along its own rotation.</summary>
        Public Property Rotation As Vector3
            Get
                If Number <> 0 Then Return ownRotation
                Dim p As Ped = Game.LocalPlayer.Character
                If p.CurrentVehicle IsNot Nothing Then Return p.CurrentVehicle.Rotation
                Return New Vector3(0, 0, p.Heading)
            End Get
            Set(ByVal value As Vector3)
                ownRotation = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return HostWorld.ActiveCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            HostWorld.ActiveCamera = Me
            HostWorld.Print("camera " & Number & " activated")
        End Sub

        Public Sub Deactivate()
            If isActive Then HostWorld.ActiveCamera = Nothing : HostWorld.Print("camera " & Number & " deactivated")
        End Sub
    End Class

    Public Class Light
        Public Property Color As Color
        Public Property Range As Single
        Public Property Intensity As Single
        Public Property Enabled As Boolean = True
        Public Property Position As Vector3

        Public Sub New()
            HostWorld.Lights.Add(Me)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public WantedLevel As Integer

        Friend Sub New(ByVal character As Ped)
            Me.Character = character
        End Sub
    End Class

    Public Class Texture
        ''' <summary>
        ''' The image data is ignored here, so nothing is loaded, unlike the game, which builds a
        ''' texture from it.
        ''' </summary>
        Public Sub New(ByVal data As Byte())
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ObjectCollection
    End Class

End Namespace
