' One test a job: the script constructed by the host, driven by the host's commands, the world or the frame read back.
Public Class JobTests
    ''' <summary>
    ''' Turns a door angle in radians into whole degrees, so 0.2618 gives 15 and 2.0944 gives 120;
    ''' Math.Round picks the even neighbour at exactly .5.
    ''' </summary>
    Private Shared Function Deg(ByVal v As Single) As Double
        Return Math.Round(v * 180 / Math.PI)
    End Function

    <Fact>
    Public Sub TakingTheJetStartsItsEngineAfterTheStartupClip()
        Dim out = Start(Nothing, "episode TBOGT", "vehicle buzzard 0 0 0", "health vehicle 1 300", "enter 1", "tick 5")
        Assert.False(Jet.EngineRunning)
        Assert.Equal(400, Jet.Health)
        Assert.Equal(1, HostWorld.LocalPlayer.Character.Weapons(Weapon.TBOGT_Parachute).Ammo)
        Assert.Contains("give_parachute", out.ToString)
        Run("wait 2100")
        Assert.True(Jet.EngineRunning)
    End Sub

    <Fact>
    Public Sub KeysBecomeForcesAndFlaps()
        Start(Nothing, "vehicle buzzard 0 0 100", "enter 1", "wait 2200", "speed 60", "key Q down", "key NumPad8 down", "tick 3")
        Assert.Equal(15, Deg(Jet.DoorAngles(3)))
        Assert.Equal(15, Deg(Jet.DoorAngles(4)))
        ' HostWorld.Tick clears each vehicle's Forces before the scripts tick, so only the last
        ' tick's forces are searched; the strings are Vector3.ToString output, with "0.##"
        ' trimming trailing zeros.
        Assert.Contains(Jet.Forces, Function(f) f.StartsWith("ApplyForceRelative (0, 0.03, 0) (0, 0, -"))
        Assert.Contains(Jet.Forces, Function(f) f.StartsWith("ApplyForceRelative (0, 0.03, 0) (") AndAlso f.EndsWith(", 0, 0)"))
    End Sub

    <Fact>
    Public Sub GearKeyFoldsTheGearAboveTwoMetres()
        Start(Nothing, "vehicle buzzard 0 0 50", "enter 1", "tick 2", "key G down", "key G up", "tick")
        Assert.Equal(120, Deg(Jet.DoorAngles(1)))
        Assert.Equal(120, Deg(Jet.DoorAngles(5)))
    End Sub

    <Fact>
    Public Sub ThrottleLightsTheExhaustAndBlastsWhatStandsBehind()
        Start(Nothing, "vehicle buzzard 0 0 0", "ped 0 -8 0", "vehicle infernus 0 -9 0", "enter 1", "wait 2200", "game MoveForward down", "wait 1200")
        ' The ped 8 m and the car 9 m behind the jet stand in the exhaust: the ped must ragdoll,
        ' the car must end up farther back than Y -9, and the flame must hang from the jet more
        ' than 4.9 m behind it.
        Assert.Equal(200, HostWorld.Lights(0).Intensity)
        Dim flame = HostWorld.Objects.First(Function(o) o.Name = "jet_fire")
        Assert.True(flame.Visible AndAlso flame.AttachedTo Is Jet AndAlso flame.AttachOffset.Y < -4.9)
        ' LastFrame holds only the draws of the newest tick, so this counts the coronas of one
        ' frame.
        Assert.Equal(35, HostWorld.LastFrame.Where(Function(d) d.StartsWith("DRAW_CORONA")).Count)
        Assert.True(HostWorld.Peds(0).Ragdoll)
        Assert.True(HostWorld.Vehicles(1).Position.Y < -9)
    End Sub

    <Fact>
    Public Sub GunModeKeySwitchesAndShowsTheIconForThreeSeconds()
        Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "tick 2", "key Tab down", "key Tab up", "tick")
        ' Graphics logs singles rounded with "0.##", and the x of 640 equals half the 1280 width
        ' Game.Resolution gives in the stub.
        Assert.Contains("sprite 640 154.29 79.54 106.97 0", HostWorld.LastFrame)
        Run("wait 3100")
        Assert.DoesNotContain("sprite 640 154.29 79.54 106.97 0", HostWorld.LastFrame)
    End Sub

    <Fact>
    Public Sub TargetAheadIsFoundLockingAndLocked()
        Start(Nothing, "vehicle buzzard 0 0 100", "vehicle maverick 0 200 100", "driver 2", "enter 1", "tick 5")
        ' Color.Name gives a known colour's name such as Orange or Red and a hex ARGB string
        ' otherwise, so each check matches the colour a draw call ends with; the maverick sits 200
        ' m due north, inside the 300 m the stub's HAS_CHAR_SPOTTED_CHAR accepts.
        Assert.Contains(HostWorld.LastFrame, Function(d) d.EndsWith("ff00ff32"))
        Run("wait 1050")
        Assert.Contains(HostWorld.LastFrame, Function(d) d.EndsWith("Orange"))
        Run("wait 700")
        Assert.Equal(4, HostWorld.LastFrame.Where(Function(d) d.EndsWith("4 Red")).Count)
    End Sub

    <Fact>
    Public Sub RocketKillRaisesTheWantedLevelWithTheFlash()
        Start(Nothing, "vehicle buzzard 0 0 0", "ped -3 18 0", "enter 1", "wait 4200", "key Space down", "tick 3", "key Space up", "wait 600")
        Assert.True(HostWorld.Peds(0).Health < 0)
        Assert.Equal(3, HostWorld.LocalPlayer.WantedLevel)
        ' Function.Describe puts the arguments after the name: centre 0.5, 0.5, size 1 by 1, then
        ' the colour 255 255 255.
        Assert.Contains(HostWorld.LastFrame, Function(d) d.StartsWith("DRAW_RECT 0.5 0.5 1 1 255 255 255"))
    End Sub

    <Fact>
    Public Sub GunsHitThePedAtTheAimPointAndScareOthers()
        Start(Nothing, "vehicle buzzard 0 0 0", "ped 0 300 5", "ped 30 30 0", "enter 1", "tick 2", "key Tab down", "key Tab up", "key Space down", "wait 800")
        ' FIRE_SINGLE_BULLET damages only the first ped within 2 m of the shot's segment, so the
        ' ped 300 m ahead is hit while the one at (30, 30) is only expected to flee; the muzzle
        ' records carry mirrored offsets of -0.72 and 0.72.
        Assert.True(HostWorld.Peds(0).Health < 0)
        Assert.True(HostWorld.Peds(1).Fleeing)
        Assert.Contains(HostWorld.Recorded, Function(r) r.StartsWith("TRIGGER_PTFX_ON_VEH muz_machine vehicle 1 -0.72"))
        Assert.Contains(HostWorld.Recorded, Function(r) r.StartsWith("TRIGGER_PTFX_ON_VEH muz_machine vehicle 1 0.72"))
    End Sub

    <Fact>
    Public Sub CameraSubmodeDropTogglesTheChaseCamera()
        Start(Nothing, "vehicle buzzard 0 0 100", "enter 1", "cam 3", "wait 400", "cam 2", "wait 500")
        Dim cam = HostWorld.Cameras(0)
        Assert.True(cam.isActive)
        ' The chase camera is expected on after the submode drops from 3 to 2, with offset Y -20;
        ' a later 3 turns it off and leaves CamSubMode at 1, and 4 brings it back with offset Z
        ' 0.7.
        Assert.Equal(-20, cam.AttachOffset.Y)
        Run("cam 3", "wait 700")
        Assert.False(cam.isActive)
        Assert.Equal(1, HostWorld.CamSubMode)
        Run("cam 4", "wait 700")
        Assert.True(cam.isActive)
        Assert.Equal(0.7F, cam.AttachOffset.Z)
    End Sub

    <Fact>
    Public Sub HoldingEnterEjectsThePilotAboveTheJet()
        Start(Nothing, "vehicle buzzard 0 0 100", "enter 1", "wait 2200", "speed 60", "game EnterCar down", "wait 600")
        Dim pilot = HostWorld.LocalPlayer.Character
        Assert.False(pilot.isSittingInVehicle)
        Assert.True(pilot.Position.Z > Jet.Position.Z + 1)
        Assert.True(pilot.Velocity.Y > 10 AndAlso pilot.Velocity.Z > 0)
        Assert.False(pilot.Proof)
        Assert.True(Jet.Released)
    End Sub

    <Fact>
    Public Sub SuddenLossBlowsUpTheJetWithItsPilot()
        Dim out = Start(Nothing, "vehicle buzzard 0 0 0", "enter 1", "wait 600", "health vehicle 1 -50", "tick")
        Assert.Contains("explosion at (0, 0, 0)", out.ToString)
        ' The stub's AddExplosion sets every ped within 10 m to -1 health, which is how the
        ' pilot's health ends below zero.
        Assert.True(HostWorld.LocalPlayer.Character.Health < 0)
        Assert.Equal(-1, Jet.Health)
    End Sub

    <Fact>
    Public Sub AirfieldJetIsMadeNearTheAirfieldAndRaisesTheWantedLevel()
        Start(Nothing, "player 2100 700 0", "tick 2")
        ' Only the player was placed, so the single vehicle must come from the script, with
        ' heading 317.58 and livery 0.
        Assert.Equal(1, HostWorld.Vehicles.Count)
        Assert.Equal(317.58F, Jet.Heading)
        Assert.Equal(0, Jet.Livery)
        Run("enter 1", "tick 2")
        Assert.Equal(4, HostWorld.LocalPlayer.WantedLevel)
    End Sub

    <Fact>
    Public Sub CleanStreetsMovesOtherDrivenJetsAway()
        Start("[JET]" & vbLf & "cleanStreetsTime=300", "vehicle buzzard 20 0 0", "driver 1", "vehicle buzzard 60 0 0", "vehicle buzzard 0 0 0", "enter 3", "wait 500")
        ' With cleanStreetsTime=300 only the driven jet at X 20 is moved over 100 m from the
        ' origin; the undriven jet at X 60 and the player's jet stay put.
        Assert.True(HostWorld.Vehicles(0).Position.DistanceTo(Vector3.Zero) > 100)
        Assert.Equal(60, HostWorld.Vehicles(1).Position.X)
        Assert.Equal(0, HostWorld.Vehicles(2).Position.X)
    End Sub

    <Fact>
    Public Sub MessageShowsForOneHundredFiftyFramesOnADarkBand()
        Start(Nothing)
        JetVStyle.msg("hello", 3000)
        For i As Integer = 1 To 150
            HostWorld.Tick()
        Next
        ' Each Tick starts a fresh Frame and keeps it as LastFrame, so the band and padded text
        ' are present after the 150th tick and gone after the 151st.
        Assert.Contains(HostWorld.LastFrame, Function(d) d.StartsWith("rectangle") AndAlso d.EndsWith("64000000"))
        Assert.Contains(HostWorld.LastFrame, Function(d) d.Contains("""hello    """))
        HostWorld.Tick()
        Assert.Empty(HostWorld.LastFrame)
    End Sub
End Class
