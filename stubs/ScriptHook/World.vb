' Stand-in for the game's script hook: World, Game and the plain world they live in (flat ground at Z 0, water below Z -1).
Imports System.IO

Namespace GTA

    ''' <summary>The stand-in's world: flat ground at Z = 0, water below Z = -1, no physics beyond velocity.</summary>
    Public NotInheritable Class HostWorld
        Public Shared Out As TextWriter = Console.Out
        Public Shared ReadOnly Random As New Random
        Public Shared Vehicles As New List(Of Vehicle)
        Public Shared Peds As New List(Of Ped)
        Public Shared Objects As New List(Of [Object])
        Public Shared Lights As New List(Of Light)
        Public Shared Cameras As New List(Of Camera)
        Public Shared Scripts As New List(Of Script)
        Public Shared LocalPlayer As Player
        Public Shared GameCamera As Camera
        Public Shared ActiveCamera As Camera
        Public Shared Episode As GameEpisode = GameEpisode.GTAIV
        Public Shared CamSubMode As Integer = 1
        Public Shared UsingController As Boolean
        Public Shared ButtonsHeld As New HashSet(Of Integer)
        Public Shared ButtonsJustPressed As New HashSet(Of Integer)
        Public Shared Sticks(3) As Integer
        Public Shared KeysHeld As New HashSet(Of Keys)
        Public Shared GameKeysHeld As New HashSet(Of GameKey)
        Public Shared Frame As New List(Of String)
        Public Shared LastFrame As New List(Of String)
        Public Shared Recorded As New List(Of String)
        Public Shared NextId As Integer
        Private Shared lastStep As Date = Now

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>An empty world with the player on foot at the origin.</summary>
        Public Shared Sub Reset()
            Vehicles.Clear() : Peds.Clear() : Objects.Clear() : Lights.Clear() : Cameras.Clear() : Scripts.Clear()
            ButtonsHeld.Clear() : ButtonsJustPressed.Clear() : KeysHeld.Clear() : GameKeysHeld.Clear()
            Frame.Clear() : LastFrame.Clear() : Recorded.Clear()
            Sticks = New Integer(3) {}
            Episode = GameEpisode.GTAIV : CamSubMode = 1 : UsingController = False : ActiveCamera = Nothing
            LocalPlayer = New Player(New Ped(0, Vector3.Zero, 200))
            GameCamera = New Camera(True)
            lastStep = Now
        End Sub

        Public Shared Sub Print(ByVal text As String)
            Out.WriteLine(text)
        End Sub

        Public Shared Function AddVehicle(ByVal model As String, ByVal pos As Vector3, ByVal heading As Single) As Vehicle
            Dim v As New Vehicle(Vehicles.Count + 1, New Model(model), pos, heading)
            Vehicles.Add(v)
            Print("vehicle " & v.Number & " " & v.Model.Name & " created at " & pos.ToString)
            Return v
        End Function

        Public Shared Function AddPed(ByVal pos As Vector3, ByVal type As PedType) As Ped
            Dim p As New Ped(Peds.Count + 1, pos, 100) With {.PedType = type}
            Peds.Add(p)
            Print("ped " & p.Number & " created at " & pos.ToString)
            Return p
        End Function

        Public Shared Function AllPeds() As IEnumerable(Of Ped)
            Return Peds.Where(Function(p) Not p.Deleted).Concat({LocalPlayer.Character})
        End Function

        ''' <summary>Height above ground of a ped, or of its vehicle.</summary>
        Public Shared Function HeightAboveGround(ByVal p As Ped) As Single
            Return p.Position.Z
        End Function

        ''' <summary>Within 60 degrees of the camera's direction.</summary>
        Public Shared Function IsVisible(ByVal cam As Camera, ByVal pos As Vector3) As Boolean
            Dim d As Vector3 = pos - cam.Position
            If d.Length = 0 Then Return True
            Return Vector3.Dot(Vector3.Normalize(d), cam.Direction) >= Math.Cos(Math.PI / 3)
        End Function

        ''' <summary>Moves vehicles and free objects by their velocity over the time since the last step;
        ''' a vehicle that comes down from at or above the ground stops on it.</summary>
        Public Shared Sub Advance()
            Dim seconds As Single = CSng(Now.Subtract(lastStep).TotalSeconds)
            lastStep = Now
            For Each v As Vehicle In Vehicles
                If v.Deleted Then Continue For
                Dim wasAbove As Boolean = v.Position.Z >= 0
                v.Position += v.Velocity * seconds
                If wasAbove AndAlso v.Position.Z < 0 Then
                    v.PlaceOnGroundProperly()
                    v.Velocity = New Vector3(v.Velocity.X, v.Velocity.Y, 0)
                End If
            Next
            For Each o As [Object] In Objects
                If o.Deleted Then Continue For
                If o.AttachedTo Is Nothing AndAlso Not o.FreezePosition Then o.Position += o.Velocity * seconds
                If o.RecordsCollisions AndAlso Touches(o) Then o.Collided = True
            Next
        End Sub

        ''' <summary>At or below ground, or within 3 m of a ped or a vehicle.</summary>
        Public Shared Function Touches(ByVal o As [Object]) As Boolean
            Dim pos As Vector3 = o.Position
            If pos.Z <= 0 Then Return True
            If AllPeds.Any(Function(p) p.Position.DistanceTo(pos) <= 3) Then Return True
            Return Vehicles.Any(Function(v) Not v.Deleted AndAlso v.Position.DistanceTo(pos) <= 3)
        End Function

        ''' <summary>One tick: the world moves, then each script's Tick and PerFrameDrawing are raised.</summary>
        Public Shared Sub Tick()
            Advance()
            For Each v As Vehicle In Vehicles
                v.Forces.Clear()
            Next
            Frame = New List(Of String)
            For Each s As Script In Scripts.ToArray
                s.DoTick()
            Next
            For Each s As Script In Scripts.ToArray
                s.DoDraw(New Graphics)
            Next
            LastFrame = Frame
            ButtonsJustPressed.Clear()
        End Sub
    End Class

    Public NotInheritable Class World
        Public Shared Function CreateObject(ByVal name As String, ByVal pos As Vector3) As [Object]
            Dim o As New [Object](HostWorld.Objects.Count + 1, name, pos)
            HostWorld.Objects.Add(o)
            HostWorld.Print("object " & o.Number & " " & name & " created")
            Return o
        End Function

        Public Shared Function CreateVehicle(ByVal model As Model, ByVal pos As Vector3) As Vehicle
            Return HostWorld.AddVehicle(model.Name, pos, 0)
        End Function

        Public Shared Function GetPeds(ByVal pos As Vector3, ByVal radius As Single) As Ped()
            Return HostWorld.AllPeds.Where(Function(p) p.Position.DistanceTo(pos) <= radius).ToArray
        End Function

        Public Shared Function GetVehicles(ByVal pos As Vector3, ByVal radius As Single, Optional ByVal model As Model = Nothing) As Vehicle()
            Return HostWorld.Vehicles.Where(Function(v) Not v.Deleted AndAlso v.Position.DistanceTo(pos) <= radius AndAlso (model Is Nothing OrElse v.Model.Hash = model.Hash)).ToArray
        End Function

        Public Shared Function GetAllObjects(ByVal name As String) As [Object]()
            Return HostWorld.Objects.Where(Function(o) Not o.Deleted AndAlso o.Name = name).ToArray
        End Function

        ''' <summary>Kills every ped within 10 m and takes 1000 health off every vehicle within 10 m.</summary>
        Public Shared Sub AddExplosion(ByVal pos As Vector3, ByVal type As ExplosionType, ByVal power As Single, Optional ByVal playSound As Boolean = True, Optional ByVal noVisual As Boolean = False, Optional ByVal camShake As Single = 1)
            HostWorld.Print("explosion at " & pos.ToString)
            For Each p As Ped In GetPeds(pos, 10)
                If p.Health >= 0 Then p.Health = -1
            Next
            For Each v As Vehicle In GetVehicles(pos, 10)
                v.Health -= 1000
            Next
        End Sub
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return HostWorld.LocalPlayer
            End Get
        End Property

        Public Shared ReadOnly Property CurrentEpisode As GameEpisode
            Get
                Return HostWorld.Episode
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(HostWorld.ActiveCamera, HostWorld.GameCamera)
            End Get
        End Property

        Public Shared ReadOnly Property Resolution As Size
            Get
                ' This is a fixed size whatever the screen, where the real property reports the
                ' game's current resolution.
                Return New Size(1280, 720)
            End Get
        End Property

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return HostWorld.GameKeysHeld.Contains(key)
        End Function

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return HostWorld.KeysHeld.Contains(key)
        End Function
    End Class

End Namespace
