' Stand-in for the game's script hook: the natives the script calls, answered by name without regard to case.
Namespace GTA.Native

    Public Class Pointer
        Public ReadOnly Type As Type
        Private ownValue As Object

        Public Sub New(ByVal type As Type)
            Me.Type = type
            If type.IsValueType Then ownValue = Activator.CreateInstance(type)
        End Sub

        Public Property Value As Object
            Get
                Return ownValue
            End Get
            Set(ByVal v As Object)
                ownValue = If(Type.IsValueType, Convert.ChangeType(v, Type), v)
            End Set
        End Property
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As Object)
            Invoke(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
            Dim result As Object = Invoke(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(result, GetType(T)), T)
        End Function

        Private Shared Function V(ByVal args() As Object, ByVal i As Integer) As Vector3
            Return New Vector3(CSng(args(i)), CSng(args(i + 1)), CSng(args(i + 2)))
        End Function

        ''' <summary>The native's name and its arguments, an entity as its kind and number.</summary>
        Private Shared Function Describe(ByVal name As String, ByVal args() As Object) As String
            Return name & " " & String.Join(" ", args.Select(Function(a) If(TypeOf a Is HandleObject, a.GetType.Name.ToLower & " " & DirectCast(a, HandleObject).Number, Convert.ToString(a, Globalization.CultureInfo.InvariantCulture))))
        End Function

        Private Shared Sub Record(ByVal name As String, ByVal args() As Object, Optional ByVal print As Boolean = False)
            Dim line As String = Describe(name, args)
            HostWorld.Recorded.Add(line)
            If print Then HostWorld.Print(line)
        End Sub

        Private Shared Function Invoke(ByVal name As String, ByVal args() As Object) As Object
            Dim localPlayer = HostWorld.LocalPlayer
            Select Case name.ToUpperInvariant
                Case "GET_CHAR_HEIGHT_ABOVE_GROUND"
                    DirectCast(args(1), Pointer).Value = HostWorld.HeightAboveGround(DirectCast(args(0), Ped))
                Case "IS_VEH_DRIVEABLE"
                    Dim veh As Vehicle = DirectCast(args(0), Vehicle)
                    Return Script.Exists(veh) AndAlso veh.Health > 0
                Case "CONTROL_CAR_DOOR"
                    DirectCast(args(0), Vehicle).DoorAngles(CInt(args(1))) = CSng(args(3))
                Case "BREAK_CAR_DOOR"
                    DirectCast(args(0), Vehicle).DoorsBroken(CInt(args(1))) = True
                Case "SET_CAR_LIVERY"
                    DirectCast(args(0), Vehicle).Livery = CInt(args(1))
                Case "DAMAGE_CHAR"
                    Dim p As Ped = DirectCast(args(0), Ped)
                    p.Health -= CInt(args(1))
                Case "WARP_CHAR_FROM_CAR_TO_COORD"
                    Dim p As Ped = DirectCast(args(0), Ped)
                    p.Seat(Nothing)
                    p.Position = V(args, 1)
                Case "GET_FOLLOW_VEHICLE_CAM_SUBMODE"
                    DirectCast(args(0), Pointer).Value = HostWorld.CamSubMode
                Case "SET_FOLLOW_VEHICLE_CAM_SUBMODE"
                    HostWorld.CamSubMode = CInt(args(0))
                Case "ATTACH_CAM_TO_PED"
                    DirectCast(args(0), Camera).AttachedPed = DirectCast(args(1), Ped)
                Case "SET_CAM_ATTACH_OFFSET"
                    DirectCast(args(0), Camera).AttachOffset = V(args, 1)
                Case "SET_CAM_ATTACH_OFFSET_IS_RELATIVE"
                    DirectCast(args(0), Camera).OffsetRelative = CBool(args(1))
                Case "GET_GAME_CAM"
                    DirectCast(args(0), Pointer).Value = HostWorld.GameCamera
                Case "CAM_IS_SPHERE_VISIBLE"
                    Return HostWorld.IsVisible(DirectCast(args(0), Camera), V(args, 1))
                ' args(3), the viewport, is ignored here, and the projection uses a fixed tan 60
                ' degrees scale rather than the camera's own field of view.
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Dim cam As Camera = Game.CurrentCamera
                    Dim d As Vector3 = V(args, 0) - cam.Position
                    Dim front As Vector3 = cam.Direction
                    Dim right As Vector3 = Helper.RotateOffset(cam.Rotation, Vector3.RelativeRight)
                    Dim up As Vector3 = Helper.RotateOffset(cam.Rotation, Vector3.RelativeTop)
                    Dim depth As Single = Math.Max(Vector3.Dot(d, front), 0.001F)
                    Dim scale As Double = Math.Tan(Math.PI / 3)
                    DirectCast(args(4), Pointer).Value = 0.5 + Vector3.Dot(d, right) / depth / scale / 2
                    DirectCast(args(5), Pointer).Value = 0.5 - Vector3.Dot(d, up) / depth / scale / 2
                Case "HAS_CHAR_SPOTTED_CHAR"
                    Return DirectCast(args(0), Ped).Position.DistanceTo(DirectCast(args(1), Ped).Position) <= 300
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    Dim o As [Object] = DirectCast(args(0), [Object])
                    o.RecordsCollisions = CBool(args(1))
                    If o.RecordsCollisions Then o.Collided = False
                Case "SET_OBJECT_INITIAL_VELOCITY"
                    DirectCast(args(0), [Object]).Velocity = V(args, 1)
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Dim o As [Object] = DirectCast(args(0), [Object])
                    If o.RecordsCollisions AndAlso HostWorld.Touches(o) Then o.Collided = True
                    Return o.Collided
                Case "FIRE_SINGLE_BULLET"
                    Dim a As Vector3 = V(args, 0), b As Vector3 = V(args, 3)
                    Dim seg As Vector3 = b - a
                    For Each p As Ped In HostWorld.AllPeds
                        Dim t As Single = Math.Max(0, Math.Min(1, Vector3.Dot(p.Position - a, seg) / Math.Max(Vector3.Dot(seg, seg), 0.0001F)))
                        If (a + seg * t).DistanceTo(p.Position) <= 2 Then
                            p.Health -= CInt(args(6))
                            Exit For
                        End If
                    Next
                Case "TASK_SMART_FLEE_POINT"
                    DirectCast(args(0), Ped).Fleeing = True
                Case "STORE_WANTED_LEVEL"
                    DirectCast(args(1), Pointer).Value = localPlayer.WantedLevel
                Case "ALTER_WANTED_LEVEL"
                    localPlayer.WantedLevel = CInt(args(1))
                    HostWorld.Print("wanted level " & localPlayer.WantedLevel)
                Case "IS_USING_CONTROLLER"
                    Return HostWorld.UsingController
                Case "IS_BUTTON_PRESSED"
                    Return HostWorld.ButtonsHeld.Contains(CInt(args(1)))
                Case "IS_BUTTON_JUST_PRESSED"
                    Return HostWorld.ButtonsJustPressed.Contains(CInt(args(1)))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    For i As Integer = 0 To 3
                        DirectCast(args(i + 1), Pointer).Value = HostWorld.Sticks(i)
                    Next
                Case "GET_SOUND_ID"
                    HostWorld.NextId += 1
                    Return HostWorld.NextId
                Case "START_PTFX_ON_OBJ"
                    HostWorld.NextId += 1
                    Record(name, args, True)
                    Return HostWorld.NextId
                ' Sound, particle and pad natives only add a line to HostWorld.Recorded, and some
                ' also print it; nothing is heard, shown or felt, and the ids handed out come from
                ' one shared counter rather than from the game.
                Case "PLAY_SOUND_FROM_OBJECT", "TRIGGER_PTFX", "TRIGGER_PTFX_ON_VEH"
                    Record(name, args, True)
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW", "STOP_SOUND", "STOP_PTFX", "SHAKE_PAD", "SET_CHAR_ALL_ANIMS_SPEED"
                    Record(name, args)
                ' These draw nothing on screen, unlike the game; each call is only described into
                ' the current frame's list.
                Case "DRAW_RECT", "DRAW_CORONA"
                    HostWorld.Frame.Add(Describe(name, args))
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    HostWorld.Print("message: " & CStr(args(1)))
                ' A native not named above is never run: the stub prints a notice and returns
                ' Nothing, so Call(Of T) gives T's default, where the real hook would invoke the
                ' game's native.
                Case Else
                    HostWorld.Print("unhandled native " & name)
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
