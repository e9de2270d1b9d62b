' The rules the jobs rest on, beyond what the job tests reach.
Public Class RuleTests
    ''' <summary>
    ''' Reads a private instance field of the first loaded script by reflection, so a test can
    ''' inspect sound players the script keeps to itself; it only works after Start has loaded the
    ''' script, and it returns Object, which callers assign straight to a typed variable.
    ''' </summary>
    Private Shared Function Field(ByVal name As String) As Object
        Return GetType(JetVStyle).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(HostWorld.Scripts(0))
    End Function

    <Fact>
    Public Sub FirstStartWritesEveryKeyAndAChangedKeyIsObeyed()
        ' Start with Nothing deletes the ini first, so the script's own first run is what writes
        ' the file checked below; some keys are checked with their default value, the rest only by
        ' name.
        Start(Nothing)
        Dim ini As String = IO.File.ReadAllText(IO.Path.ChangeExtension(GetType(JetVStyle).Assembly.Location, ".ini"))
        For Each key As String In {"hkShoot=Space", "hkGunMode=Tab", "hkToggleGearInOut=G", "hkRollLeft=", "hkRollRight=", "hkTurnLeft=", "hkTurnRight=", "hkGoUp=", "hkGoDown=", "jetModel=buzzard", "coronaFXAmountRed=", "coronaFXAmountGreen=", "coronaFXAmountBlue=", "coronaFXDiameter=", "bUseTextures=", "bUseCustomRes=", "custom_width=", "custom_height=", "cleanStreetsTime=10000", "cleanStreetsMaxDist="}
            Assert.Contains(key, ini)
        Next
        ' Only hkGunMode is remapped, to F1, so the default Tab must no longer show the gun-mode
        ' sprite, while F1 does.
        Start("[KEYS]" & vbLf & "hkGunMode=F1", "vehicle buzzard 0 0 0", "enter 1", "tick 2", "key Tab down", "tick")
        Assert.DoesNotContain(HostWorld.LastFrame, Function(d) d.StartsWith("sprite"))
        Run("key F1 down", "tick")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.StartsWith("sprite"))
    End Sub

    <Fact>
    Public Sub MissingSoundLeavesTheScriptOffWithItsMessage()
        ' The script expects its sound files in a JetVStyle folder beside the assembly; the
        ' Finally block puts the file back even when an assertion fails, so later tests still find
        ' it.
        Dim file As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(JetVStyle).Assembly.Location), "JetVStyle", "eject.wav")
        IO.File.Move(file, file & ".away")
        Try
            Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick 3")
            Assert.Contains(HostWorld.LastFrame, Function(d) d.Contains("JetVStyle is off"))
            ' All door angles staying zero shows that the script, once off, moved nothing on the
            ' vehicle.
            Assert.False(HostWorld.Vehicles(0).DoorAngles.Any(Function(a) a <> 0))
        Finally
            IO.File.Move(file & ".away", file)
        End Try
    End Sub

    <Fact>
    Public Sub SoundPlayerPositionFollowsPlaySeekStopAndEnd()
        ' Builds a minimal PCM WAV: mono, 8-bit, 8000 samples per second, 2400 data bytes; 128 is
        ' the silent midpoint for unsigned 8-bit samples, and the RIFF size is the 36 header bytes
        ' plus the data.
        Dim file As String = IO.Path.GetTempFileName
        Dim w As New IO.BinaryWriter(IO.File.Create(file))
        w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + 2400) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
        w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(2400) : w.Write(Enumerable.Repeat(CByte(128), 2400).ToArray)
        w.Close()
        Dim p As New SomeNativeCalls.NIBSoundPlayer(file)
        ' Length is in milliseconds: 2400 bytes at 8000 bytes per second is 0.3 s, so 300.
        Assert.Equal(300, p.length)
        p.seek(100)
        Assert.Equal(100, p.getPosition)
        ' After seek(100), play(False) goes on from 100, so about 50 ms later the position should
        ' be near 150; the range allows for timer slack.
        p.play(False)
        Threading.Thread.Sleep(50)
        Assert.InRange(p.getPosition, 150, 250)
        ' play(True) is expected to start again from the beginning, so the position is near 0.
        p.play(True)
        Assert.InRange(p.getPosition, 0, 40)
        ' 400 ms is past the 300 ms end, where the position holds at the length until stopSound
        ' resets it to 0.
        Threading.Thread.Sleep(400)
        Assert.Equal(300, p.getPosition)
        p.stopSound()
        Assert.Equal(0, p.getPosition)
    End Sub

    <Fact>
    Public Sub AnotherModelOrAWreckIsLeftAlone()
        ' Vehicle 1 is another model and vehicle 2 a buzzard with its health set to 0; entering
        ' each in turn must bring neither a parachute nor any door movement.
        Dim out = Start(Nothing, "vehicle infernus 0 0 0", "vehicle buzzard 10 0 0", "health vehicle 2 0", "enter 1", "tick 3", "player 0 0 0", "tick", "enter 2", "tick 3")
        Assert.DoesNotContain("give_parachute", out.ToString)
        Assert.False(HostWorld.Vehicles.Any(Function(v) v.DoorAngles.Any(Function(a) a <> 0)))
    End Sub

    <Fact>
    Public Sub GroundSteeringBrakingStallAndController()
        ' On the ground, NumPad4 must give a sideways force of 0.03, and MoveBackward a force of
        ' -0.1 on Y at zero offset.
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "wait 2200", "key NumPad4 down", "tick 2")
        Assert.Contains(Jet.Forces, Function(f) f.StartsWith("ApplyForce (0, 0.03, 0) ("))
        Run("key NumPad4 up", "game MoveBackward down", "tick 2")
        Assert.Contains("ApplyForce (0, -0.1, 0) (0, 0, 0)", Jet.Forces)
        ' At height 100 and speed 20 the expected force points down, starting at -0.6.
        Start(Nothing, "vehicle buzzard 0 0 100", "enter 1", "tick 3", "speed 20", "tick")
        Assert.Contains(Jet.Forces, Function(f) f.StartsWith("ApplyForce (0, 0, -0.6"))
        ' With the pad on and the stick full left at speed 60, the force is a relative one with
        ' 0.1 on Z.
        Start(Nothing, "vehicle buzzard 0 0 100", "enter 1", "tick 3", "speed 60", "pad on", "stick -100 0", "tick 2")
        Assert.Contains(Jet.Forces, Function(f) f.StartsWith("ApplyForceRelative (0, 0, 0.1) ("))
    End Sub

    <Fact>
    Public Sub GearStaysOnTheGroundAndBreaksOnABellyLanding()
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick 2", "key G down", "tick")
        ' Door angles are in radians; pressing G on the ground must leave door 1 at -30 degrees.
        Assert.Equal(-30, Math.Round(Jet.DoorAngles(1) * 180 / Math.PI))
        ' At height 3, pressing G starts the gear change; 1500 ms later doors 1 and 5 must both be
        ' broken.
        Start(Nothing, "vehicle buzzard 0 0 3", "enter 1", "tick 2", "key G down", "key G up", "wait 1500")
        Assert.True(Jet.DoorsBroken(1) AndAlso Jet.DoorsBroken(5))
    End Sub

    <Fact>
    Public Sub EngineClipJumpsOnThrottleAndOnTakeOff()
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "wait 2200", "game MoveForward down", "wait 500", "game MoveForward up", "tick")
        Dim jet As SomeNativeCalls.TSmoothSoundChange = Field("soundJet")
        ' After 500 ms of throttle the engine clip must sit in this window, and a fresh throttle
        ' press jumps it back to 1800-1900.
        Assert.InRange(jet.actualPlayer.getPosition, 19266, 19400)
        Run("game MoveForward down", "tick")
        Assert.InRange(jet.actualPlayer.getPosition, 1800, 1900)
        ' Leaving the ground plays the ground idle's tail and starts the air sound.
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "wait 2200")
        ' Moving the vehicle straight up, with no ticks in between, stands in for leaving the
        ' ground.
        HostWorld.Vehicles(0).Position = New Vector3(0, 0, 50)
        Run("tick 2")
        Dim ground As SomeNativeCalls.TSmoothSoundChange = Field("soundJetIdleGround")
        Assert.InRange(ground.actualPlayer.getPosition, 5900, 6100)
        jet = Field("soundJet")
        Assert.True(jet.actualPlayer.getPosition > 0)
    End Sub

    <Fact>
    Public Sub LockDropsWhenTheTargetDiesAndCopsCountOnlyWhileWanted()
        ' The maverick's driver is ped 1; after 5 ticks he is killed, and the frame must end a
        ' line in White again.
        Start(Nothing, "vehicle buzzard 0 0 100", "vehicle maverick 0 200 100", "driver 2", "enter 1", "tick 5")
        Run("health ped 1 -5", "tick 2")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.EndsWith(" White"))
        ' A cop alone keeps the line White until the player is wanted and 2700 ms have passed;
        ' then it turns Red.
        Start(Nothing, "vehicle buzzard 0 0 100", "ped 0 200 100 cop", "enter 1", "tick 5")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.EndsWith(" White"))
        HostWorld.LocalPlayer.WantedLevel = 1
        Run("wait 2700")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.EndsWith(" Red"))
    End Sub

    <Fact>
    Public Sub RocketsAlternateOnceASecondHomeOnALockAndExplodeAfterFiveSeconds()
        ' Holding Space for 1300 ms at height 300 must launch from object 3, then from object 2;
        ' with no target, object 2 gets no X velocity.
        Start(Nothing, "vehicle buzzard 0 0 300", "enter 1", "tick", "speed 80", "wait 4200", "key Space down", "wait 1300", "key Space up")
        Dim launches = HostWorld.Recorded.Where(Function(r) r.StartsWith("START_PTFX_ON_OBJ")).ToList
        Assert.Equal({"object 3", "object 2"}, launches.Select(Function(r) r.Split(" "c)(2) & " " & r.Split(" "c)(3)))
        Assert.Equal(0, HostWorld.Objects(2).Velocity.X)
        ' The output is saved before the 4000 ms wait: no explosion must appear before it, and one
        ' must appear after it.
        Dim out = HostWorld.Out.ToString
        Run("wait 4000")
        Assert.DoesNotContain("explosion", out)
        Assert.Contains("explosion", HostWorld.Out.ToString)
        ' With a maverick placed 30 units to the side, the rocket must gain positive X velocity.
        Start(Nothing, "vehicle buzzard 0 0 300", "vehicle maverick 30 600 300", "driver 2", "enter 1", "tick", "speed 80", "wait 4300", "key Space down", "tick 4")
        Assert.True(HostWorld.Objects(2).Velocity.X > 0)
    End Sub

    <Fact>
    Public Sub WantedLevelRisesToThreeOnAKillAndToFourAtThirtyKills()
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick")
        ' Each round spawns a ped, passes it to checkDeadPeds with True, kills it, passes it again
        ' with False, then waits 560 ms; the wanted level must be 3 for kills 1 to 29 and 4 at the
        ' thirtieth.
        For i As Integer = 1 To 30
            Run("ped 50 0 0")
            JetVStyle.checkDeadPeds(New Vector3(50, 0, 0), True)
            HostWorld.Peds.Last.Health = -1
            JetVStyle.checkDeadPeds(New Vector3(50, 0, 0), False)
            Run("wait 560")
            Assert.Equal(If(i < 30, 3, 4), HostWorld.LocalPlayer.WantedLevel)
        Next
    End Sub

    <Fact>
    Public Sub PadXSwitchesModeAndLeavingInRocketModeSwitchesToGuns()
        ' Pressing pad button 14 must draw this exact sprite.
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick 2", "pad on", "button 14 down", "tick")
        Assert.Contains("sprite 640 154.29 79.54 106.97 0", HostWorld.LastFrame)
        ' Leaving, waiting 1200 ms and entering again must still show a sprite.
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick 2", "player 0 0 0", "tick", "wait 1200", "enter 1", "tick 3")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.StartsWith("sprite"))
    End Sub

    <Fact>
    Public Sub NoEjectionStandingStillAndLesserDamageIsFloored()
        ' Health is cut to 750, 500, then 350; holding EnterCar while standing still must leave
        ' the player seated, and health must end at 400, not 350.
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "wait 2200", "health vehicle 1 750", "tick", "health vehicle 1 500", "tick", "health vehicle 1 350", "game EnterCar down", "wait 600")
        Assert.True(HostWorld.LocalPlayer.Character.isSittingInVehicle)
        Assert.Equal(400, Jet.Health)
    End Sub

    <Fact>
    Public Sub AirfieldSpawnIsBlockedByAVehicleAndStreetsStayWhenOffOrOnMission()
        ' A vehicle parked at 2189, 735 must stop the airfield spawn, so the count stays 1.
        Start(Nothing, "vehicle infernus 2189 735 0", "player 2100 700 0", "tick 2")
        Assert.Equal(1, HostWorld.Vehicles.Count)
        ' With cleanStreetsTime 0, and later on a mission vehicle, the driven buzzard must stay at
        ' X 20.
        Start("[JET]" & vbLf & "cleanStreetsTime=0", "vehicle buzzard 20 0 0", "driver 1", "tick", "wait 500")
        Assert.Equal(20, Jet.Position.X)
        Start("[JET]" & vbLf & "cleanStreetsTime=300", "vehicle buzzard 20 0 0", "driver 1")
        Jet.isRequiredForMission = True
        Run("wait 500")
        Assert.Equal(20, Jet.Position.X)
    End Sub

    <Fact>
    Public Sub WhitespaceMessageShowsNothing()
        Start(Nothing)
        ' A message of spaces only must draw nothing after a tick.
        JetVStyle.msg("   ", 3000)
        HostWorld.Tick()
        Assert.Empty(HostWorld.LastFrame)
    End Sub
End Class
