' Stand-in for the game's script hook: vectors and the Helper the script calls.
Namespace GTA

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly WorldNorth As New Vector3(0, 1, 0)
        Public Shared ReadOnly WorldEast As New Vector3(1, 0, 0)
        Public Shared ReadOnly WorldWest As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeFront As New Vector3(0, 1, 0)
        Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)

        Public ReadOnly Property Length As Single
            Get
                Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = v.Length
            If l = 0 Then Return Zero
            Return v / l
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length
        End Function

        Public Function DistanceTo2D(ByVal v As Vector3) As Single
            Return New Vector3(v.X - X, v.Y - Y, 0).Length
        End Function

        ''' <summary>A point at the given distance from this one, in a random direction on the ground plane.</summary>
        Public Function Around(ByVal distance As Single) As Vector3
            Dim a As Double = HostWorld.Random.NextDouble * 2 * Math.PI
            Return New Vector3(CSng(X + Math.Cos(a) * distance), CSng(Y + Math.Sin(a) * distance), Z)
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator /(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X / f, a.Y / f, a.Z / f)
        End Operator

        Public Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(ByVal degree As Double) As Single
            Return CSng(degree * Math.PI / 180)
        End Function

        ''' <summary>Pitch (X), roll (Y) and heading (Z) in degrees; heading 0 looks north, 90 west.</summary>
        Public Shared Function DirectionToRotation(ByVal dir As Vector3, ByVal roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Dim pitch As Double = Math.Asin(Math.Max(-1, Math.Min(1, dir.Z))) * 180 / Math.PI
            Dim heading As Double = Math.Atan2(-dir.X, dir.Y) * 180 / Math.PI
            Return New Vector3(CSng(pitch), roll, CSng(heading))
        End Function

        ''' <summary>The unit direction of a rotation made by DirectionToRotation.</summary>
        Public Shared Function RotationToDirection(ByVal rot As Vector3) As Vector3
            Dim p As Double = rot.X * Math.PI / 180, h As Double = rot.Z * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function

        ''' <summary>An offset in the frame of a rotation (X right, Y front, Z up) turned into world axes.</summary>
        Public Shared Function RotateOffset(ByVal rot As Vector3, ByVal offset As Vector3) As Vector3
            Dim front As Vector3 = RotationToDirection(rot)
            Dim h As Double = rot.Z * Math.PI / 180
            Dim right As New Vector3(CSng(Math.Cos(h)), CSng(Math.Sin(h)), 0)
            Dim up As New Vector3(right.Y * front.Z - right.Z * front.Y, right.Z * front.X - right.X * front.Z, right.X * front.Y - right.Y * front.X)
            Return right * offset.X + front * offset.Y + up * offset.Z
        End Function
    End Class

End Namespace
