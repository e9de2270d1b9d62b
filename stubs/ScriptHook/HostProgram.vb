' Stand-in for the game's script hook: the host's part. It loads the script DLL, constructs each Script
' subclass as the hook does and drives them from commands typed on standard input, one a line.
Imports System.IO
Imports System.Reflection

Namespace GTA

    Public NotInheritable Class HostProgram
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ''' <summary>Constructs every Script subclass of the assembly and registers it for its events; one whose
        ''' constructor throws is reported and left out, as the hook does.</summary>
        Public Shared Sub LoadScripts(ByVal asm As Assembly)
            For Each t As Type In asm.GetTypes
                If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                    Try
                        HostWorld.Scripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                        HostWorld.Print("script " & t.Name & " loaded")
                    Catch ex As TargetInvocationException
                        HostWorld.Print("error: script " & t.Name & " failed to start: " & ex.InnerException.Message)
                    End Try
                End If
            Next
        End Sub

        Public Shared Sub Run(ByVal input As TextReader)
            Dim line As String = input.ReadLine
            Do While line IsNot Nothing AndAlso Execute(line)
                line = input.ReadLine
            Loop
        End Sub

        Private Shared Function N(ByVal s As String) As Single
            Return Single.Parse(s, Inv)
        End Function

        Private Shared Function P(ByVal a() As String, ByVal i As Integer) As Vector3
            Return New Vector3(N(a(i)), N(a(i + 1)), N(a(i + 2)))
        End Function

        Private Shared Sub TickFor(ByVal count As Integer, ByVal ms As Integer)
            Dim interval As Integer = If(HostWorld.Scripts.Count = 0, 100, HostWorld.Scripts.Min(Function(s) s.Interval))
            Dim start As Date = Now
            Dim i As Integer = 0
            Do While i < count OrElse Now.Subtract(start).TotalMilliseconds < ms
                Threading.Thread.Sleep(interval)
                HostWorld.Tick()
                i += 1
            Loop
        End Sub

        ''' <summary>Carries out one command line; False once it says quit.</summary>
        Public Shared Function Execute(ByVal line As String) As Boolean
            Dim a() As String = line.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If a.Length = 0 Then Return True
            Dim character As Ped = HostWorld.LocalPlayer.Character
            Try
                Select Case a(0).ToLowerInvariant
                    Case "player"
                        character.Seat(Nothing)
                        character.Position = P(a, 1)
                    Case "vehicle"
                        HostWorld.AddVehicle(a(1), P(a, 2), If(a.Length > 5, N(a(5)), 0))
                    Case "ped"
                        HostWorld.AddPed(P(a, 1), If(a.Length > 4 AndAlso a(4) = "cop", PedType.Cop, PedType.CivMale))
                    Case "driver"
                        Dim v As Vehicle = HostWorld.Vehicles(CInt(a(1)) - 1)
                        HostWorld.AddPed(v.Position, PedType.CivMale).Seat(v)
                    Case "enter"
                        character.Seat(HostWorld.Vehicles(CInt(a(1)) - 1))
                    Case "speed"
                        Dim v As Vehicle = character.CurrentVehicle
                        v.Velocity = v.Direction * N(a(1))
                    Case "key"
                        Dim k As Keys = CType([Enum].Parse(GetType(Keys), a(1), True), Keys)
                        If a(2) = "down" Then HostWorld.KeysHeld.Add(k) Else HostWorld.KeysHeld.Remove(k)
                        For Each s As Script In HostWorld.Scripts.ToArray
                            s.DoKey(a(2) = "down", k)
                        Next
                    Case "game"
                        Dim k As GameKey = CType([Enum].Parse(GetType(GameKey), a(1), True), GameKey)
                        If a(2) = "down" Then HostWorld.GameKeysHeld.Add(k) Else HostWorld.GameKeysHeld.Remove(k)
                    Case "pad"
                        HostWorld.UsingController = (a(1) = "on")
                    Case "button"
                        Dim b As Integer = CInt(a(1))
                        If a(2) = "down" Then
                            If HostWorld.ButtonsHeld.Add(b) Then HostWorld.ButtonsJustPressed.Add(b)
                        Else
                            HostWorld.ButtonsHeld.Remove(b)
                        End If
                    Case "stick"
                        HostWorld.Sticks(0) = CInt(a(1))
                        HostWorld.Sticks(1) = CInt(a(2))
                    Case "cam"
                        HostWorld.CamSubMode = CInt(a(1))
                    Case "health"
                        If a(1) = "vehicle" Then HostWorld.Vehicles(CInt(a(2)) - 1).Health = CInt(a(3)) Else If a(2) = "0" Then character.Health = CInt(a(3)) Else HostWorld.Peds(CInt(a(2)) - 1).Health = CInt(a(3))
                    Case "episode"
                        HostWorld.Episode = CType([Enum].Parse(GetType(GameEpisode), a(1), True), GameEpisode)
                    Case "tick"
                        TickFor(If(a.Length > 1, CInt(a(1)), 1), 0)
                    Case "wait"
                        TickFor(0, CInt(a(1)))
                    Case "state"
                        PrintState()
                    Case "frame"
                        HostWorld.Print("frame: " & HostWorld.LastFrame.Count & " draw calls")
                        For Each d As String In HostWorld.LastFrame
                            HostWorld.Print("  " & d)
                        Next
                    Case "console"
                        For Each s As Script In HostWorld.Scripts.ToArray
                            s.DoConsole(line.Trim.Substring(8).Trim)
                        Next
                    Case "quit"
                        Return False
                    Case Else
                        HostWorld.Print("unknown command " & a(0))
                End Select
            Catch ex As Exception
                HostWorld.Print("error: " & ex.Message)
            End Try
            Return True
        End Function

        Private Shared Function F(ByVal v As Single) As String
            Return v.ToString("0.##", Inv)
        End Function

        Public Shared Sub PrintState()
            Dim pl As Ped = HostWorld.LocalPlayer.Character
            HostWorld.Print("player at " & pl.Position.ToString & " health " & pl.Health & " velocity " & pl.Velocity.ToString & If(pl.CurrentVehicle IsNot Nothing, " in vehicle " & pl.CurrentVehicle.Number, " on foot") & If(pl.Weapons(Weapon.TBOGT_Parachute).Ammo > 0, " parachute", "") & If(pl.Ragdoll, " ragdoll", "") & If(pl.Proof, " proof", ""))
            For Each v As Vehicle In HostWorld.Vehicles.Where(Function(x) Not x.Deleted)
                Dim doors As String = String.Join(" ", Enumerable.Range(0, 6).Where(Function(d) v.DoorAngles(d) <> 0 OrElse v.DoorsBroken(d)).Select(Function(d) d & ":" & If(v.DoorsBroken(d), "broken", F(CSng(v.DoorAngles(d) * 180 / Math.PI)))))
                HostWorld.Print("vehicle " & v.Number & " " & v.Model.Name & " at " & v.Position.ToString & " heading " & F(v.Heading) & " speed " & F(v.Speed) & " health " & v.Health & " engine " & If(v.EngineRunning, "on", "off") & " doors " & If(doors = "", "-", doors) & If(v.Driver IsNot Nothing, " driver ped " & v.Driver.Number, "") & If(v.Released, " released", "") & If(v.isRequiredForMission, " mission", "") & If(v.Livery >= 0, " livery " & v.Livery, ""))
                For Each force As String In v.Forces
                    HostWorld.Print("  " & force)
                Next
            Next
            For Each p As Ped In HostWorld.Peds.Where(Function(x) Not x.Deleted)
                HostWorld.Print("ped " & p.Number & " at " & p.Position.ToString & " health " & p.Health & If(p.Fleeing, " fleeing", "") & If(p.Ragdoll, " ragdoll", "") & If(p.CurrentVehicle IsNot Nothing, " in vehicle " & p.CurrentVehicle.Number, ""))
            Next
            For Each o As [Object] In HostWorld.Objects.Where(Function(x) Not x.Deleted)
                HostWorld.Print("object " & o.Number & " " & o.Name & " at " & o.Position.ToString & If(o.AttachedTo IsNot Nothing, " attached to vehicle " & o.AttachedTo.Number, " velocity " & o.Velocity.ToString) & If(o.Visible, " visible", " hidden"))
            Next
            For Each l As Light In HostWorld.Lights
                HostWorld.Print("light at " & l.Position.ToString & If(l.Enabled, " on", " off") & " intensity " & F(l.Intensity) & " range " & F(l.Range))
            Next
            For Each c As Camera In HostWorld.Cameras
                HostWorld.Print("camera " & c.Number & If(c.isActive, " active", " inactive") & " at " & c.Position.ToString)
            Next
            HostWorld.Print("wanted level " & HostWorld.LocalPlayer.WantedLevel & ", camera submode " & HostWorld.CamSubMode)
        End Sub
    End Class

End Namespace
