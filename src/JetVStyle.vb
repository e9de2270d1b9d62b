' Turns one configured vehicle model into a flyable jet, adding custom flight forces, engine
' sounds, engine fire effects, a chase or cockpit camera, homing rockets and twin miniguns, plus a
' jet that spawns by itself, ejection and crash explosions. The constructor reads the settings and
' loads every sound and texture; bModOK gates the tick, key and console handlers. Each 50 ms tick,
' general_tick spots the player entering a jet and resets its state, jetBehaviorTick turns input
' into forces and sound changes, and SecondaryTick runs the camera, targeting and weapons and then
' ticks every live TRocket. PerFrameDrawing only draws what the ticks left behind: crossHairPos2D,
' crossHairState, gunMode and the gun-icon flag. groundDist is written while the player sits in
' the jet, and the gear toggle, the no-gear effect and the crash check read it.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Media
Imports System.Windows.Forms

Public Class JetVStyle
    Inherits Script

#Region "MAIN VARIABLES"
    ''' <summary>
    ''' Seeded from the current millisecond, so the seed is between 0 and 999. It drives the flicker
    ''' of the light range, the fire offset and tilt, the corona sizes and the radius used to move
    ''' cars away.
    ''' </summary>
    Private Shared TRandom As New Random(Now.Millisecond)
    ''' <summary>
    ''' Shared, like myControl, the rocket sound players, SoundID, timeWaitPlaySound and rocketList,
    ''' because the nested TRocket uses them and has no JetVStyle instance to reach instance members
    ''' through.
    ''' </summary>
    Private Shared myNative As New SomeNativeCalls
    ''' <summary>
    ''' Set only after every sound and texture has loaded. The tick, key and console handlers return
    ''' at once while it is False. The drawing handler does not check it, which lets the
    ''' load-failure message still appear.
    ''' </summary>
    Private bModOK As Boolean


    Private minigunCrosshair As Texture
    Private minigunCrosshair2Center As Texture
    Private minigunCrosshair2Fixed As Texture
    Private minigunIcon As Texture
    Private rocketsIcon As Texture
    Private bUseTextures As Boolean

#End Region

#Region "OBJECTS"
    Private Shared OH As ObjectsHandler
    Private Shared myControl As XControls
#End Region

#Region "Graphics"
    Private bUseCustomRes As Boolean
    ''' <summary>
    ''' Read from the settings and used in place of the game resolution only when bUseCustomRes is
    ''' set.
    ''' </summary>
    Private custom_height, custom_width As Short
    ''' <summary>
    ''' Ratios of the screen to the 1680 x 1050 layout. Shared because the shared drawTextWithEffect
    ''' scales with them.
    ''' </summary>
    Private Shared width_Coef, height_Coef As Double

    Private jet_fire_Light As GTA.Light
    Private coronaFXAmountRed As Short
    Private coronaFXAmountGreen As Short
    Private coronaFXAmountBlue As Short
    Private coronaFXDiameter As Double
    ''' <summary>
    ''' 0 selects rockets with lock-on and 1 selects the miniguns. switchGunMode cycles between them
    ''' and the HUD icon follows.
    ''' </summary>
    Private gunMode As Short

#End Region

#Region "Player Input"
    Private hkShoot As Keys
    Private hkGunMode As Keys
    Private bPlayerWasInJet As Boolean
    Private lastJet As Vehicle

#End Region

#Region "Fixed Camera"
    ''' <summary>
    ''' 0 means off and 1 means on. It also multiplies the chase-camera offset in checkCameraTick.
    ''' </summary>
    Private iFixedCameraOn As Short
    Private lastCamSubMode As Short
#End Region

#Region "Jet Weapons"

    ''' <summary>
    ''' Point 300 units straight ahead of the jet, recomputed each tick by crossHairTick. The
    ''' targeting radius and the minigun aim are measured from it.
    ''' </summary>
    Private aimingPos As Vector3
    ''' <summary>
    ''' Either aimingPos or the locked target's position. crossHairPos2D eases toward its screen
    ''' projection.
    ''' </summary>
    Private crossHairPos As Vector3
    Private crossHairPos2D As Vector2
    ''' <summary>
    ''' -1 means hidden, 0 means searching, 1 means target picked, 2 means locking (orange) and 3
    ''' means locked (red). findTargetsTick advances it and GraphicsEventHandler picks the drawing
    ''' from it.
    ''' </summary>
    Private crossHairState As Short
    Private crossHairVisible As Boolean

#Region "Rocket"
    Private bRocketMode As Boolean
    ''' <summary>
    ''' Starts at Date.MinValue, so the first press of the shoot key fires at once.
    ''' </summary>
    Private lastRocketLaunch As Date
    ''' <summary>
    ''' Flips between 1 and -1 on every launch. Negative uses rocket1 and otherwise rocket2 is used.
    ''' </summary>
    Private launchStep As Short

    Private Shared soundLaunch As SomeNativeCalls.NIBSoundPlayer
    Private Shared soundLocking As SomeNativeCalls.NIBSoundPlayer
    Private Shared soundLocked As SoundPlayer

    ''' <summary>
    ''' A single launcher slot that owns one rocket object for its whole life. The rocket stays
    ''' hidden and attached to the jet at offSet until release; tick then flies it, straight or
    ''' homing, until it hits something or 5 s pass. After the explosion it is hidden and
    ''' re-attached 200 ms later for reuse. If anything throws, the slot takes itself out of
    ''' rocketList.
    ''' </summary>
    Private Class TRocket
        Public rocket As GTA.Object
        Public PTFXID As Integer
        Public target As Ped
        Private dir As Vector3
        Private launched As Boolean
        Public offSet As Vector3
        Private timeLaunched As Date
        Private reset As Boolean
        Private timeOut As Date
        Private veh As Vehicle
        Private waitReAttach As Boolean
        Private timeWaitReattach As Date
        Private coefTarget As Double
        ''' <summary>
        ''' Nothing but this initializer assigns the field, so release refuses to fire only during
        ''' the first 4000 ms after the slot is built.
        ''' </summary>
        Private timeWaitLaunchAgain As Date = Now
        Private lightFX As GTA.Light

        Public Sub New(ByVal pVeh As Vehicle, ByVal pOffset As Vector3)
            rocket = Nothing
            PTFXID = -1
            target = Nothing
            launched = False
            reset = True
            waitReAttach = False
            coefTarget = 0
            ' The object is made 50 units below the player, out of sight, and then attached hidden
            ' to the jet.
            rocket = World.CreateObject("cj_rpg_rocket", Game.LocalPlayer.Character.Position + Vector3.WorldDown * 50)
            veh = pVeh
            offSet = pOffset
            If rocket IsNot Nothing Then
                rocket.AttachToVehicle(veh, offSet, Helper.DirectionToRotation(dir, 0))
                rocket.Visible = False
            End If
            launched = False
        End Sub

        ''' <summary>
        ''' Moves the idle rocket onto a new jet, or puts it back on the jet when it has come loose.
        ''' SecondaryTick calls it every tick while the player flies.
        ''' </summary>
        Sub checkAttach(ByVal car As Vehicle)
            Try
                ' Skips a rocket in flight and one that is in its 200 ms wait before re-attaching.
                ' Otherwise detaching and re-attaching would pull it back to the jet too early.
                If Not launched AndAlso (car <> veh OrElse Not rocket.isAttachedSomewhere) AndAlso Not waitReAttach Then
                    veh = car
                    rocket.Detach()
                    rocket.AttachToVehicle(veh, offSet, Helper.DirectionToRotation(dir, 0))
                    rocket.Visible = False
                End If
            Catch
                ' If the object is gone, the access throws. The slot then drops the object and
                ' leaves the shared list.
                rocket = Nothing
                rocketList.Remove(Me)
            End Try
        End Sub


        ''' <summary>
        ''' Fires the rocket along pDir and homes on pTarget when one is given. It does nothing
        ''' while a launch is in flight or during the start-up wait.
        ''' </summary>
        Sub release(ByVal pDir As Vector3, ByVal pTarget As Ped)
            If launched Then Exit Sub
            If Now.Subtract(timeWaitLaunchAgain).TotalMilliseconds < 4000 Then Exit Sub

            dir = pDir
            target = pTarget

            Try
                ' The pad rumble is used only when a controller is the active input.
                If myControl.usingController Then [Function].Call("SHAKE_PAD", 0, 5, 64)
                If lightFX Is Nothing Then
                    lightFX = New GTA.Light
                    lightFX.Color = Color.FromArgb(255, 255, 255, 150)
                    lightFX.Range = 5
                    lightFX.Intensity = 15
                Else
                    lightFX.Enabled = True
                End If

                timeWaitPlaySound = Now
                myNative.triggerPTFXOnVehicle("muz_rocket", veh, New Vector3(offSet.X, -0.5, -0.35), New Vector3(0, 0, 90), 0.2)

                soundLaunch.play(True)

                ' Collision recording is turned off at launch and tick turns it back on 200 ms
                ' later. That way the rocket touching the jet as it leaves does not count as a hit
                ' for has_object_collided_with_anything.
                rocket.Collision = True
                rocket.Detach()
                rocket.Visible = True

                [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, False)
                ' One sound ID is shared by all rockets and fetched only once, the first time any
                ' rocket fires.
                If SoundID = -1 Then SoundID = myNative.getSoundID
                myNative.playSoundFromObject("GENERAL_WEAPONS_ROCKET_LOOP", rocket, SoundID)
                PTFXID = myNative.startPTFXOnObject("weap_rocket_player", rocket, Vector3.Zero, Vector3.Zero, 1)
                ' Resetting coefTarget makes every homing launch start by flying along pDir and
                ' turn toward the target bit by bit.
                coefTarget = 0
                timeOut = Now
                timeLaunched = Now
                launched = True
                reset = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Runs once per script tick for each slot in rocketList. In flight it steers and checks
        ''' for impact or timeout. After an explosion it waits 200 ms and then re-attaches the
        ''' rocket hidden.
        ''' </summary>
        Sub tick()
            If launched Then
                Try
                    If lightFX Is Nothing Then
                        lightFX = New GTA.Light
                        lightFX.Color = Color.FromArgb(255, 255, 255, 150)
                        lightFX.Range = 5
                        lightFX.Intensity = 15
                    Else
                        lightFX.Enabled = True
                        lightFX.Position = rocket.Position
                    End If

                    ' After 200 ms the rocket records collisions again, so impacts from then on
                    ' end the flight.
                    If reset AndAlso Now.Subtract(timeLaunched).TotalMilliseconds > 200 Then
                        reset = False
                        [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, True)
                    End If

                    rocket.Rotation = Helper.DirectionToRotation(dir, 0)
                    If target IsNot Nothing Then
                        ' Blends the launch direction with the bearing to the target. With
                        ' coefTarget 0.25 the result is 0.75 of dir plus 0.25 of the unit vector
                        ' toward the target. The sum is not normalized.
                        Dim newDir As Vector3 = dir * (1 - coefTarget) + Vector3.Normalize(target.Position - rocket.Position) * coefTarget

                        'HOMING
                        If rocket.Position.DistanceTo(veh.Position) < 20 Then
                            ' Within 20 units of the jet the velocity is set outright: the jet's
                            ' speed, raised to at least 20, times 1.5. A jet at 10 therefore gives
                            ' 20 × 1.5 = 30 along newDir. This keeps the rocket clear of the jet
                            ' at low speed.
                            Dim speed As Double = veh.Speed
                            If speed < 20 Then speed = 20
                            speed = speed * 1.5
                            [Function].Call("SET_OBJECT_INITIAL_VELOCITY", rocket, newDir.X * speed, newDir.Y * speed, newDir.Z * speed)
                        Else
                            ' Farther out, homing is done with forces instead: 100 split between
                            ' the launch direction and the target bearing by coefTarget.
                            rocket.ApplyForce(dir * 100 * (1 - coefTarget))
                            rocket.ApplyForce(Vector3.Normalize(target.Position - rocket.Position) * 100 * coefTarget)
                        End If

                        ' The step is 0.05 per tick, so homing reaches full weight after about 20
                        ' ticks, roughly one second at the 50 ms interval.
                        If coefTarget < 1 Then
                            coefTarget = coefTarget + 0.05
                        End If

                        ' Within 10 units the rocket stops homing and keeps straight on along its
                        ' last bearing to the target.
                        If target.Position.DistanceTo(rocket.Position) < 10 Then
                            dir = Vector3.Normalize(target.Position - rocket.Position)
                            target = Nothing
                        End If
                    Else
                        ' NO TARGET
                        Dim speed As Double = veh.Speed
                        ' Without a target the velocity is the jet speed, floored at 20, times
                        ' 2.5. A jet at 40 gives 100.
                        If speed < 20 Then speed = 20
                        speed = speed * 2.5
                        [Function].Call("SET_OBJECT_INITIAL_VELOCITY", rocket, dir.X * speed, dir.Y * speed, dir.Z * speed)
                    End If
                    ' The flight ends after 5 s or on any recorded collision.
                    If Now.Subtract(timeOut).TotalSeconds > 5 OrElse [Function].Call(Of Boolean)("has_object_collided_with_anything", rocket) Then
                        If [Function].Call(Of Boolean)("has_object_collided_with_anything", rocket) Then
                            ' A collision within 10 units of the jet is thrown away. The record
                            ' flag is toggled to clear it and the rocket keeps flying.
                            If rocket.Position.DistanceTo(veh.Position) < 10 Then
                                [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, False)
                                [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, True)
                                Exit Sub
                            End If
                        End If
                        Dim pos As Vector3 = rocket.Position
                        myNative.stopPTFX(PTFXID)
                        myNative.stopSound(SoundID)
                        launched = False
                        rocket.Visible = False
                        ' Starts the 200 ms pause that tick waits out before the hidden rocket is
                        ' put back on the jet.
                        waitReAttach = True
                        timeWaitReattach = Now

                        ' Takes a snapshot of the living peds near the blast before the explosion.
                        ' The call with False after the blast schedules checkDeadPedsTick to count
                        ' the kills 500 ms later.
                        checkDeadPeds(pos, True)
                        World.AddExplosion(pos, ExplosionType.Rocket, 100, True, False, 1)
                        myNative.triggerPTFX("exp_fireball", pos, Vector3.Zero, 1)
                        myNative.scarePeds(pos, 200, 3)
                        checkDeadPeds(pos, False)

                        If lightFX IsNot Nothing Then
                            lightFX.Enabled = False
                        End If
                    End If
                Catch sEx As Exception
                    ' Any failure in flight ends this slot for good: effects stop, the object is
                    ' dropped and the slot leaves rocketList.
                    If lightFX IsNot Nothing Then
                        lightFX.Enabled = False
                    End If

                    myNative.stopPTFX(PTFXID)
                    myNative.stopSound(SoundID)
                    launched = False
                    rocket = Nothing
                    waitReAttach = False
                    rocketList.Remove(Me)
                End Try
            ElseIf waitReAttach Then
                ' Re-attaches the hidden rocket 200 ms after the explosion. If the jet or the
                ' object is gone, the slot is removed in the same way.
                If Now.Subtract(timeWaitReattach).TotalMilliseconds > 200 Then
                    Try
                        waitReAttach = False
                        rocket.AttachToVehicle(veh, offSet, Helper.DirectionToRotation(dir, 0))
                        rocket.Visible = False
                    Catch sEx As Exception
                        If lightFX IsNot Nothing Then
                            lightFX.Enabled = False
                        End If
                        launched = False
                        rocket = Nothing
                        waitReAttach = False
                        rocketList.Remove(Me)
                    End Try
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Every slot that SecondaryTick ticks. It is walked backwards there because a slot can remove
    ''' itself during its own tick.
    ''' </summary>
    Private Shared rocketList As New List(Of TRocket)
    ''' <summary>
    ''' The two launcher slots, at offsets +4 and -4 on the x axis. shootRocketTick fires them in
    ''' turn.
    ''' </summary>
    Private rocket1, rocket2 As TRocket
#End Region

#Region "Minigun"
    ''' <summary>
    ''' Rebuilt at most once a second by findTargetsTick. fixedTarget is chosen from this list.
    ''' </summary>
    Private possibleTargets As List(Of Ped)
    Private timeSearchTargets As Date
    Private fixedTarget As Ped
    ''' <summary>
    ''' Set when a target is picked. The elapsed time since then drives crossHairState 1, 2 and 3.
    ''' </summary>
    Private timeLockingTarget As Date
    Private timeWaitFindTargetAgain As Date
    ''' <summary>
    ''' True while the looping "locked" sound plays. checkStopSoundLocked stops it and clears the
    ''' flag.
    ''' </summary>
    Private bPauseSoundLocked As Boolean
    Private bSoundLockingPlaying As Boolean

    Private soundMinigun As SomeNativeCalls.NIBSoundPlayer

    Private bStartMinigunSound As Boolean
    Private bMinigunSoundPlaying As Boolean
    ''' <summary>
    ''' True from the first minigun sound until the sound is stopped. While it is True,
    ''' SecondaryTick calls shootMinigun every tick.
    ''' </summary>
    Private bMinigunSoundMustStop As Boolean

    Private bFixedCam As Boolean
    Private camAux As Camera
    Private timeCheckCamera As DateTime

    ''' <summary>
    ''' Counts explosions that killed someone, capped at 100. checkDeadPedsTick raises the wanted
    ''' level from this count.
    ''' </summary>
    Private targetsKilled As Short
    ''' <summary>
    ''' Shared, together with the frag-flash fields, because the shared checkDeadPeds fills them
    ''' when a rocket explodes.
    ''' </summary>
    Private Shared possibleDeadPedsList As New List(Of Ped)
    Private Shared screenFragEffect As Short = 0
    Private Shared timeCheckForFrag As Date = Now
    Private Shared bCheckForFrag As Boolean = False

    Private minigunLeft As SomeNativeCalls.TMinigun
    Private minigunRight As SomeNativeCalls.TMinigun
#End Region

#End Region

#Region "TIMERS"
    ''' <summary>
    ''' Throttles the camera-submode poll in SecondaryTick to once every 300 ms.
    ''' </summary>
    Private timer300ms As Date
#End Region

#Region "JETSOUNDS AND MECA"
    Private cameraSubMode As Short
    Private bStartup As Boolean
    Private startupTimeOut As Date
    Private bEngineRunning As Boolean

    Private bStartAccelerating As Boolean
    Private bStartDecelerating As Boolean
    Private bIdleOnGround As Boolean
    Private bIdleOnAir As Boolean

    Private bUsingMainSoundPlayer As Boolean
    Private bUsingMainSoundPlayerGround As Boolean

    Private bIdleAccelerated As Boolean

    Private bStartTurnSound As Boolean
    Private bStopTurnSound As Boolean
    Private timeTurning As Date

    Private soundJet As SomeNativeCalls.TSmoothSoundChange
    Private soundJetIdleGround As SomeNativeCalls.TSmoothSoundChange
    Private soundJetTurn As SomeNativeCalls.TSmoothSoundChange

    Private soundJetStartup As SomeNativeCalls.NIBSoundPlayer

    Private soundEject As SomeNativeCalls.NIBSoundPlayer

    ''' <summary>
    ''' Height above the ground written by a native call in jetBehaviorTick, and only while the
    ''' player sits in the jet. Below 2 counts as on the ground. Below -1 is treated as under the
    ''' map, which destroys the jet.
    ''' </summary>
    Private groundDist As Native.Pointer

    Private playerCar As Vehicle
    Private bStopSounds As Boolean

    Private Shared DisplayMessage As New TDisplayMsg

    Private jetModel As Model
    Private autoCreatedJet As Vehicle
    Private timeCheckAutoCreatedJet As Date
    Private timeWaitCheckAutoCreatedJet As Date

    Private timeCleanStreets As Date
    Private cleanStreetsTime As Short
    Private protectedVehiclesList As List(Of Vehicle)
    Private cleanStreetsMaxDist As Double

    ''' <summary>
    ''' True from the start-up sound until the engine is running and the idle loop has begun.
    ''' </summary>
    Private bWaitStartup As Boolean

    Private jetFireEffect As GTA.Object

    Private bHideJetFireEffect As Boolean
    ''' <summary>
    ''' Current fore-aft offset of the fire object. 0 means retracted. While accelerating it moves
    ''' toward hideJetFireMaxValue, 2 units per tick.
    ''' </summary>
    Private hideJetFireStep As Double
    ''' <summary>
    ''' Starts at -5 and creeps to -5.6 by 0.01 per tick while thrust is held, which takes 60 ticks.
    ''' Retracting the fire resets it to -5.
    ''' </summary>
    Private hideJetFireMaxValue As Double

    Private timePushPeds As Date

    Private bAccelerateDown As Boolean
    Private bDecelerateDown As Boolean
    Private bRollLeftDown As Boolean
    Private bRollRightDown As Boolean
    Private bTurnLeftDown As Boolean
    Private bTurnRightDown As Boolean
    Private bGoUpDown As Boolean
    Private bGoDownDown As Boolean

    Private hkRollLeft As Keys
    Private hkRollRight As Keys
    Private hkTurnLeft As Keys
    Private hkTurnRight As Keys

    Private hkGoUp As Keys
    Private hkGoDown As Keys
    Private hkToggleGearInOut As Keys

    Private jetSpeed As Double
    ''' <summary>
    ''' Each ramps from 0 toward 1 by 0.05 per tick while its input is held and drops to 0 on
    ''' release. Steering forces scale with them, so turns start gently.
    ''' </summary>
    Private easeTurnLeft, easeTurnRight, easeGoUp, easeGoDown, easeRollLeft, easeRollRight As Double

    Private bGearsOut As Boolean
    ''' <summary>
    ''' Goes False once a landing with the gear up has broken doors 5 and 1. It goes back to True
    ''' only when the player enters a jet again.
    ''' </summary>
    Private bGearsOk As Boolean

    Private lastPlayerJet As Vehicle
    Private timeSlowSpeed As Date
    Private timeKeepPushDown As Date
    ''' <summary>
    ''' Health at the last tick. The sentinel -48465465 stands for "no reading yet" and skips the
    ''' sudden-loss check for one tick.
    ''' </summary>
    Private lastJetHealth As Double
    Private lastJetExploded As Vehicle

    Private JetHealth As Double
    Private timeTakeOffProtection As Date
    Private timeNoGearsEffect As Date

    Private timeEjectDown As Date
    Private timeSinceLastEject As Date
    ''' <summary>
    ''' Milliseconds spent in the current jet, capped at 500. Ejection needs the full 500, which is
    ''' 10 ticks.
    ''' </summary>
    Private timeInJet As Short

    Private animSetShoot As AnimationSet
    ''' <summary>
    ''' Latched while the player holds decelerate at low speed in the air. It caps jetSpeed at 40 in
    ''' the stall logic until the key is released or the jet lands.
    ''' </summary>
    Private bKeepHighSpeedFalling As Boolean

#End Region

#Region "Sights"
    Private squareWidth As Short
    Private widthCoef As Double
    Private screenCenterX, screenCenterY As Short
#End Region

#Region "FX"
    Private bDrawGunIcon As Boolean
    Private timerDrawGunIcon As Date
#End Region

    ''' <summary>
    ''' Reads the settings, writing defaults for any missing key, sets up the HUD scale, hooks the
    ''' events and loads every sound and texture from the JetVStyle folder.
    ''' </summary>
    Public Sub New()
        ' All per-tick rates below assume 50 ms ticks. For example, the ease ramps reach 1 in
        ' about one second.
        Interval = 50

        ' Enum.Parse ignores case, but an unknown key name throws here, outside the Try, and the
        ' script fails to construct.
        hkShoot = [Enum].Parse(GetType(Keys), settingsGetString("hkShoot", "KEYS", "Space"), True)
        hkGunMode = [Enum].Parse(GetType(Keys), settingsGetString("hkGunMode", "KEYS", "Tab"), True)
        hkToggleGearInOut = [Enum].Parse(GetType(Keys), settingsGetString("hkToggleGearInOut", "KEYS", "G"), True)
        hkRollLeft = [Enum].Parse(GetType(Keys), settingsGetString("hkRollLeft", "KEYS", "NumPad4"), True)
        hkRollRight = [Enum].Parse(GetType(Keys), settingsGetString("hkRollRight", "KEYS", "NumPad6"), True)
        hkTurnLeft = [Enum].Parse(GetType(Keys), settingsGetString("hkTurnLeft", "KEYS", "Q"), True)
        hkTurnRight = [Enum].Parse(GetType(Keys), settingsGetString("hkTurnRight", "KEYS", "E"), True)
        hkGoUp = [Enum].Parse(GetType(Keys), settingsGetString("hkGoUp", "KEYS", "NumPad8"), True)
        hkGoDown = [Enum].Parse(GetType(Keys), settingsGetString("hkGoDown", "KEYS", "NumPad2"), True)

        jetModel = New Model(settingsGetString("jetModel", "JET", "buzzard"))
        ' The string is turned into a Short when it is passed in, and then clamped: "300" becomes
        ' 254 and "-5" becomes 0. Text that is not a number throws.
        coronaFXAmountRed = controlColorValue(settingsGetString("coronaFXAmountRed", "GRAPHICS", "255"))
        coronaFXAmountGreen = controlColorValue(settingsGetString("coronaFXAmountGreen", "GRAPHICS", "150"))
        coronaFXAmountBlue = controlColorValue(settingsGetString("coronaFXAmountBlue", "GRAPHICS", "50"))
        ' These settings come back as strings and are converted by implicit conversion. For
        ' example "True" becomes a Boolean and "10000" becomes a Short.
        coronaFXDiameter = settingsGetString("coronaFXDiameter", "GRAPHICS", "3")
        bUseTextures = settingsGetString("bUseTextures", "GRAPHICS", "True")
        bUseCustomRes = settingsGetString("bUseCustomRes", "GRAPHICS", "False")
        custom_width = settingsGetString("custom_width", "GRAPHICS", "1680")
        custom_height = settingsGetString("custom_height", "GRAPHICS", "1050")
        cleanStreetsTime = settingsGetString("cleanStreetsTime", "JET", "10000")
        cleanStreetsMaxDist = settingsGetString("cleanStreetsMaxDist", "JET", "300")
        ' Saves the defaults that settingsGetString wrote for any missing keys, so the file lists
        ' every option.
        Settings.Save()

        ' The HUD is laid out for 1680 x 1050 and scaled to the screen.
        Dim res As Size = If(bUseCustomRes, New Size(custom_width, custom_height), Game.Resolution)
        ' On 1920 x 1080 this gives width_Coef ≈ 1.143 and height_Coef ≈ 1.029. The center is then
        ' (960, 540), and squareWidth is 25 × 1.029 ≈ 25.7, which rounds to 26 when stored in a
        ' Short.
        width_Coef = res.Width / 1680
        height_Coef = res.Height / 1050
        screenCenterX = res.Width / 2
        screenCenterY = res.Height / 2
        squareWidth = 25 * height_Coef
        widthCoef = 0.6

        myControl = New XControls
        groundDist = New Native.Pointer(GetType(Single))
        possibleTargets = New List(Of Ped)
        protectedVehiclesList = New List(Of Vehicle)
        animSetShoot = New AnimationSet("veh@std")
        ' Starting at 1 makes the first launch use rocket2.
        launchStep = 1
        hideJetFireMaxValue = -5

        ' The handlers are hooked before the assets load. If loading fails, bModOK stays False and
        ' they return early.
        AddHandler MyBase.Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler MyBase.PerFrameDrawing, AddressOf GraphicsEventHandler
        AddHandler MyBase.ConsoleCommand, AddressOf console_CMD

        ' Sounds and textures sit in the folder JetVStyle beside the script's DLL.
        Dim dir As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(JetVStyle).Assembly.Location), "JetVStyle")
        ' Any missing or unreadable file jumps to the Catch. The remaining assets are left
        ' unloaded, bModOK stays False, and the failure message shows for 10000.
        Try
            soundJet = New SomeNativeCalls.TSmoothSoundChange(IO.Path.Combine(dir, "jet.wav"))
            soundJetIdleGround = New SomeNativeCalls.TSmoothSoundChange(IO.Path.Combine(dir, "jet_idle_ground.wav"))
            soundJetTurn = New SomeNativeCalls.TSmoothSoundChange(IO.Path.Combine(dir, "jet_turn.wav"))
            soundJetStartup = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(dir, "jet_startup.wav"))
            soundEject = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(dir, "eject.wav"))
            soundMinigun = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(dir, "minigun.wav"))
            soundLaunch = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(dir, "launch.wav"))
            soundLocking = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(dir, "locking.wav"))
            soundLocked = New SoundPlayer(IO.Path.Combine(dir, "locked.wav"))
            ' Loads the locked sound right away rather than on its first play.
            soundLocked.Load()

            minigunCrosshair = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(dir, "minigun_crosshair.png")))
            minigunCrosshair2Center = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(dir, "minigun_crosshair2_center.png")))
            minigunCrosshair2Fixed = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(dir, "minigun_crosshair2_fixed.png")))
            minigunIcon = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(dir, "minigun_icon.png")))
            rocketsIcon = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(dir, "rockets_icon.png")))

            bModOK = True
        Catch ex As Exception
            msg("JetVStyle is off: " & ex.Message, 10000)
        End Try
    End Sub

#Region "My Methods"
    Private Shared SoundID As Integer = -1
    Private Shared timeWaitPlaySound As Date = Now

    ''' <summary>
    ''' Asks for the key with a marker default. Getting the marker back means the key is missing, so
    ''' the real default is written first. The second read therefore always finds a stored value.
    ''' </summary>
    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    ''' <summary>
    ''' Clamps a colour channel to the range 0 to 254, so the default 255 becomes 254.
    ''' </summary>
    Private Function controlColorValue(ByVal pValue As Short) As Short
        If pValue > 254 Then
            pValue = 254
        ElseIf pValue < 0 Then
            pValue = 0
        End If
        Return pValue
    End Function

    ''' <summary>
    ''' Runs when the polled camera submode changes. Cycling the game camera back to a lower submode
    ''' turns the fixed chase camera on. The next change while it is on forces submode 1 and turns
    ''' it off again.
    ''' </summary>
    Private Sub toggleFixedCamera()

        If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Model.Hash = jetModel.Hash Then

            ' The turn-on test needs the submode to have gone down, as when the game's camera
            ' cycle wraps, and the fixed camera to be off.
            If cameraSubMode < lastCamSubMode AndAlso iFixedCameraOn = 0 Then

                iFixedCameraOn = 1

            ElseIf iFixedCameraOn = 1 Then

                ' Forcing submode 1 and storing it as both current and last keeps the next poll
                ' from seeing a change and toggling again at once.
                [Function].Call("SET_FOLLOW_VEHICLE_CAM_SUBMODE", 1)

                cameraSubMode = 1
                lastCamSubMode = 1
                iFixedCameraOn = 0

            End If

            ' Deactivates the helper camera so that checkCameraTick re-attaches it with the chase
            ' offset on its next tick.
            If iFixedCameraOn > 0 Then
                If Not Exists(camAux) Then camAux = New Camera
                If camAux.isActive Then
                    camAux.Deactivate()
                End If
            End If
        End If
        ' The submode is recorded even outside a jet, so the next poll compares against it.
        lastCamSubMode = cameraSubMode
    End Sub


    ''' <summary>
    ''' Cycles gunMode between 0 and 1 when the player is in a jet, or always when bForce is set. It
    ''' then clears the minigun sound state and any lock, and shows the new weapon icon for 3 s.
    ''' </summary>
    Private Sub switchGunMode(Optional ByVal bForce As Boolean = False)
        If bForce OrElse (Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Model.Hash = jetModel.Hash) Then
            gunMode = gunMode + 1

            If gunMode > 1 Then
                gunMode = 0
            End If

            timerDrawGunIcon = Date.Now
            bDrawGunIcon = True

            soundMinigun.stopSound()
            bStartMinigunSound = True
            bMinigunSoundPlaying = False
            fixedTarget = Nothing
            crossHairState = 0
            crossHairVisible = False
            ' The lock state is reset so that the new mode starts with no target and a silent lock
            ' sound.
            soundLocked.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Two-phase kill counting. With clear True it stores the peds alive within radius of pos. With
    ''' clear False it only schedules checkDeadPedsTick to test them 500 ms later.
    ''' </summary>
    Public Shared Sub checkDeadPeds(ByVal pos As Vector3, ByVal clear As Boolean, Optional radius As Double = 30)
        Try
            If clear Then
                possibleDeadPedsList.Clear()
                Dim peds() As Ped = World.GetPeds(pos, radius)
                For Each p As Ped In peds
                    Try
                        ' Reading the health of a ped that has vanished can throw. Such peds are
                        ' skipped instead of ending the scan.
                        If p IsNot Nothing AndAlso p.Health > 0 Then possibleDeadPedsList.Add(p)
                    Catch
                    End Try
                Next
            Else
                bCheckForFrag = True
                timeCheckForFrag = Now
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Runs every secondary tick. It checks the stored peds 500 ms after an explosion, then updates
    ''' targetsKilled, the wanted level and a white screen flash that fades.
    ''' </summary>
    Private Sub checkDeadPedsTick()
        If bCheckForFrag Then
            If Now.Subtract(timeCheckForFrag).TotalMilliseconds > 500 Then
                bCheckForFrag = False

                Dim wantedLevel As Short = myNative.getWantedLevel
                For Each dPed As Ped In possibleDeadPedsList
                    Try
                        ' A stored ped that no longer exists or has negative health counts as a
                        ' kill.
                        If Not Exists(dPed) OrElse dPed.Health < 0 Then
                            If targetsKilled < 100 Then targetsKilled = targetsKilled + 1

                            If wantedLevel < 3 Then
                                myNative.changeWantedLevel(3, True)
                            End If
                            screenFragEffect = 100
                            ' Exit For makes each explosion add at most one to targetsKilled,
                            ' however many died.
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                ' Only the first matching branch runs, so the level climbs one step per check.
                ' With wanted level 3 and 30 kills the first test fails (3 is not below 3) and the
                ' second sets 4. wantedLevel was read before the loop, so this step does not see a
                ' raise the loop made.
                If wantedLevel < 3 AndAlso targetsKilled >= 10 Then
                    myNative.changeWantedLevel(3, True)
                ElseIf wantedLevel < 4 AndAlso targetsKilled >= 30 Then
                    myNative.changeWantedLevel(4, True)
                ElseIf wantedLevel < 5 AndAlso targetsKilled >= 60 Then
                    myNative.changeWantedLevel(5, True)
                ElseIf wantedLevel < 6 AndAlso targetsKilled >= 100 Then
                    myNative.changeWantedLevel(6, True)
                End If

            End If
        End If
        ' The flash starts at 100 and drops 10 per tick. It is drawn at alpha 90, 80 and so on
        ' down to 10, nine ticks in all, and the value 0 is not drawn.
        If screenFragEffect > 0 Then
            screenFragEffect = screenFragEffect - 10
            If screenFragEffect > 0 Then
                [Function].Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, 255, 255, 255, CInt(screenFragEffect))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the rocket targeting running. Once a second it collects candidates within 290 of
    ''' aimingPos. Then it either picks the candidate nearest the aim line or, with a target held,
    ''' steps the lock through states 1 to 3 and drops the target when it is lost.
    ''' </summary>
    Private Sub findTargetsTick(ByVal car As Vehicle)
        Try
            If Now.Subtract(timeSearchTargets).TotalMilliseconds > 1000 Then
                timeSearchTargets = Now
                possibleTargets.Clear()
                ' Cops are candidates only while the player is wanted. Peds flying helicopters or
                ' planes with an unbroken fuel tank are candidates always.
                Dim alarmed As Boolean = myNative.getWantedLevel > 0
                For Each p As Ped In World.GetPeds(aimingPos, 290)
                    Try
                        ' The player, dead peds and anyone within 15 units of the jet are skipped.
                        If Not Exists(p) OrElse p = Player.Character OrElse p.Health <= 0 OrElse p.Position.DistanceTo(car.Position) <= 15 Then Continue For
                        If alarmed AndAlso p.PedType = PedType.Cop Then possibleTargets.Add(p) : Continue For
                        If Exists(p.CurrentVehicle) AndAlso (p.CurrentVehicle.Model.isHelicopter OrElse p.CurrentVehicle.Model.isPlane) AndAlso p.CurrentVehicle.PetrolTankHealth > 0 Then possibleTargets.Add(p) : Continue For
                    Catch
                    End Try
                Next
            End If

            If Not Exists(fixedTarget) Then
                crossHairState = 0
                checkStopSoundLocked()
                fixedTarget = Nothing
                ' After a target is picked or lost, a new one is searched for only once 2000 ms
                ' have passed since the last pick.
                If Now.Subtract(timeWaitFindTargetAgain).TotalMilliseconds > 2000 Then
                    If Not Exists(playerCar) Then Exit Sub
                    Dim nearDist As Double = 10000
                    Dim nearTarget As Ped = Nothing
                    Dim nearPos As Vector3
                    Dim targetDist As Double
                    ' Scores each candidate by its distance from the point on the aim ray that
                    ' lies as far from the jet as the candidate does. A ped 100 units away and 12
                    ' units off that point scores 12, and the lowest score wins.
                    Dim dir As Vector3 = Vector3.Normalize(aimingPos - playerCar.Position)
                    For Each p As Ped In possibleTargets
                        Try
                            If Exists(p) AndAlso [Function].Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR", Player.Character, p) Then
                                targetDist = p.Position.DistanceTo(playerCar.Position)
                                nearPos = playerCar.Position + dir * targetDist
                                If p.Position.DistanceTo(nearPos) < nearDist AndAlso p.Position.DistanceTo(aimingPos) < 280 Then
                                    nearDist = p.Position.DistanceTo(nearPos)
                                    nearTarget = p
                                End If
                            End If
                        Catch
                        End Try
                    Next
                    If Exists(nearTarget) Then
                        fixedTarget = nearTarget
                        timeLockingTarget = Now
                        timeWaitFindTargetAgain = Now
                    End If
                End If
            Else
                'have a target, try locking... EXCEPT IF MG
                If Now.Subtract(timeLockingTarget).TotalMilliseconds < 1000 Then
                    crossHairState = 1
                    checkStopSoundLocked()
                    bSoundLockingPlaying = False
                Else
                    If Now.Subtract(timeLockingTarget).TotalMilliseconds < 1500 Then
                        crossHairState = 2
                        If Not bSoundLockingPlaying Then
                            bSoundLockingPlaying = True
                            soundLocking.play(True)
                        End If
                        checkStopSoundLocked()
                    Else
                        ' The looping locked sound starts only on the change from state 2 to state
                        ' 3, so it is not restarted every tick.
                        If crossHairState = 2 Then

                            soundLocked.PlayLooping()
                            bPauseSoundLocked = True
                        End If
                        crossHairState = 3
                    End If
                End If

                Try
                    ' The target is dropped when it dies, leaves the screen, is no longer seen by
                    ' the player or drifts more than 280 from aimingPos. Any exception on the way
                    ' also drops it.
                    If fixedTarget.Health < 0 OrElse Not fixedTarget.isOnScreen OrElse Not [Function].Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR", Player.Character, fixedTarget) OrElse fixedTarget.Position.DistanceTo(aimingPos) > 280 Then
                        fixedTarget = Nothing
                    End If
                Catch
                    fixedTarget = Nothing
                End Try

            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stops the looping locked sound only if it was started, using bPauseSoundLocked as the guard.
    ''' </summary>
    Private Sub checkStopSoundLocked()
        If bPauseSoundLocked Then
            bPauseSoundLocked = False
            soundLocked.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Places the helper camera. With the fixed camera on, it follows 20 behind and 2 above, times
    ''' iFixedCameraOn. In game submode 4 it sits at the cockpit offset (0, 1, 0.7) and sets
    ''' bFixedCam. In every other case it is deactivated.
    ''' </summary>
    Private Sub checkCameraTick(ByVal car As Vehicle, ByVal bBuzzardHeli As Boolean)
        If iFixedCameraOn > 0 AndAlso bBuzzardHeli Then
            If Not Exists(camAux) Then camAux = New Camera
            If Not camAux.isActive Then
                [Function].Call("ATTACH_CAM_TO_PED", camAux, Player.Character)
                ' The relative offset is attached once, at activation. Later ticks only copy the
                ' jet's rotation.
                [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, 0, -20.0 * iFixedCameraOn, 2.0 * iFixedCameraOn)
                [Function].Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
                camAux.Activate()
            Else
                If Exists(car) Then
                    camAux.Rotation = car.Rotation
                Else
                    ' If the jet has gone, the fixed camera is switched off.
                    iFixedCameraOn = 0
                End If
            End If
        ElseIf bBuzzardHeli AndAlso Exists(car) Then
            ' Cockpit camera handling is polled every 100 ms.
            If Now.Subtract(timeCheckCamera).TotalMilliseconds > 100 Then
                Dim cam As Camera = myNative.game_camera
                timeCheckCamera = Date.Now

                If cameraSubMode = 4 Then
                    If Game.CurrentCamera <> camAux Then
                        ' When the camera does not exist yet, it is only created here. It is
                        ' attached and activated on the next poll, 100 ms later.
                        If Not Exists(camAux) Then
                            camAux = New Camera
                        Else
                            [Function].Call("ATTACH_CAM_TO_PED", camAux, Player.Character)
                            [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, 0, 1.0, 0.7)
                            [Function].Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
                            camAux.Activate()
                            bFixedCam = True
                        End If
                    End If

                Else
                    If Exists(camAux) AndAlso camAux.isActive Then
                        camAux.Deactivate()
                        bFixedCam = False
                    End If
                End If
            End If
            ' The camera's rotation follows the jet on every tick, not only on the 100 ms polls.
            If Exists(camAux) Then camAux.Rotation = car.Rotation
        Else

            If Exists(camAux) AndAlso camAux.isActive Then
                camAux.Deactivate()
                bFixedCam = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Projects the aim or target point to the screen and eases the 2D crosshair toward it. It
    ''' hides the crosshair when the point is not visible.
    ''' </summary>
    Private Sub crossHairTick(ByVal car As Vehicle)
        aimingPos = car.GetOffsetPosition(Vector3.RelativeFront * 300)
        If Not Exists(fixedTarget) Then
            crossHairPos = aimingPos
        Else
            crossHairPos = fixedTarget.Position
        End If
        If myNative.isCoordVisible(crossHairPos, 1) Then
            ' Camera submode 5 hides the crosshair even when the point is visible.
            crossHairVisible = cameraSubMode <> 5
            Dim cPos2D As Vector2 = myNative.CoordToScreen(crossHairPos)
            ' Moves a quarter of the remaining gap per tick while searching or picking, and half
            ' of it once locking. From x = 800 toward 900 the next x is 825 or 850.
            If crossHairState < 2 Then
                crossHairPos2D.X = crossHairPos2D.X + (cPos2D.X - crossHairPos2D.X) * 0.25
                crossHairPos2D.Y = crossHairPos2D.Y + (cPos2D.Y - crossHairPos2D.Y) * 0.25
            Else
                crossHairPos2D.X = crossHairPos2D.X + (cPos2D.X - crossHairPos2D.X) * 0.5
                crossHairPos2D.Y = crossHairPos2D.Y + (cPos2D.Y - crossHairPos2D.Y) * 0.5
            End If
        Else
            crossHairVisible = False
            ' Setting -1 here means findTargetsTick must re-enter states 1 to 3 from elapsed time
            ' before a coloured sight shows again.
            crossHairState = -1
        End If
    End Sub

    ''' <summary>
    ''' While the shoot key is held in rocket mode, fires at most once every 1000 ms and alternates
    ''' the two slots. Then it adds each slot whose object still exists to rocketList.
    ''' </summary>
    Private Sub shootRocketTick(ByVal car As Vehicle)
        If Now.Subtract(lastRocketLaunch).TotalMilliseconds > 1000 Then
            lastRocketLaunch = Date.Now
            ' Without a target the launch follows crossHairPos, which is then the same as
            ' aimingPos. With a target it launches straight ahead and homing turns it.
            If Not Exists(fixedTarget) Then
                If launchStep < 0 Then
                    rocket1.release(Vector3.Normalize(crossHairPos - car.Position), fixedTarget)
                Else
                    rocket2.release(Vector3.Normalize(crossHairPos - car.Position), fixedTarget)
                End If
            Else
                If launchStep < 0 Then
                    rocket1.release(Vector3.Normalize(aimingPos - car.Position), fixedTarget)
                Else
                    rocket2.release(Vector3.Normalize(aimingPos - car.Position), fixedTarget)
                End If
            End If
            launchStep = launchStep * -1

            ' A slot whose object is gone is set to Nothing, so SecondaryTick builds a fresh one
            ' on its next tick.
            If Not Exists(rocket1.rocket) Then
                rocket1 = Nothing
            Else
                If Not rocketList.Contains(rocket1) Then rocketList.Add(rocket1)
            End If

            If Not Exists(rocket2.rocket) Then
                rocket2 = Nothing
            Else
                If Not rocketList.Contains(rocket2) Then rocketList.Add(rocket2)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps the minigun sound looping while firing. It plays the sound from the start once, then
    ''' whenever the sound is within 50 of its end it jumps back to 200 and scares peds near the jet
    ''' and near the aim point.
    ''' </summary>
    Private Sub shootMinigunTick(ByVal car As Vehicle)
        If Not Exists(car) Then Return
        If bStartMinigunSound Then
            If Not bMinigunSoundPlaying Then
                bMinigunSoundPlaying = True
                soundMinigun.play(True)
                bMinigunSoundMustStop = True
            End If
            ' Once the sound is past 200, the start-up part is over and only the loop handling
            ' runs.
            If soundMinigun.getPosition > 200 Then
                bStartMinigunSound = False
            End If
        Else
            If soundMinigun.getPosition > soundMinigun.length - 50 Then
                soundMinigun.seek(200)
                soundMinigun.play(False)
                myNative.scarePeds(car.Position, 200, 3)
                myNative.scarePeds(aimingPos, 200, 3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires both guns at a point 5 units above aimingPos. Each gun is built on its first call and
    ''' starts shooting from the next call.
    ''' </summary>
    Private Sub shootMinigun(ByVal car As Vehicle)
        If Exists(car) AndAlso gunMode = 1 Then
            If Not Exists(minigunLeft) Then
                minigunLeft = New SomeNativeCalls.TMinigun
                ' The two guns mirror each other 0.72 to the left and right. The effects appear
                ' 3.4 ahead and the shots start 8 ahead.
                minigunLeft.FXOffset = Vector3.RelativeLeft * 0.72 + Vector3.RelativeTop * 0.58 + Vector3.RelativeFront * 3.4
                minigunLeft.shootOffset = Vector3.RelativeLeft * 0.72 + Vector3.RelativeTop * 0.58 + Vector3.RelativeFront * 8
                minigunLeft.muzSize = 0.25
                minigunLeft.traceSize = 1.5
                minigunLeft.damage = 25
            Else
                minigunLeft.veh = car
                minigunLeft.shoot(aimingPos + Vector3.WorldUp * 5)
            End If


            If Not Exists(minigunRight) Then
                minigunRight = New SomeNativeCalls.TMinigun
                minigunRight.FXOffset = Vector3.RelativeRight * 0.72 + Vector3.RelativeTop * 0.58 + Vector3.RelativeFront * 3.4
                minigunRight.shootOffset = Vector3.RelativeRight * 0.72 + Vector3.RelativeTop * 0.58 + Vector3.RelativeFront * 8
                minigunRight.muzSize = 0.25
                minigunRight.traceSize = 1.5
                minigunRight.damage = 25
            Else
                minigunRight.veh = car
                minigunRight.shoot(aimingPos + Vector3.WorldUp * 5)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the game's follow-camera submode through a native pointer. It returns -1 when the call
    ''' fails, and the next poll then sees that as a change whenever the stored value was different.
    ''' </summary>
    Private Function getCamSubMode() As Short
        Try
            Dim tmpSubMode As New Native.Pointer(GetType(Integer))
            [Function].Call("GET_FOLLOW_VEHICLE_CAM_SUBMODE", tmpSubMode)
            Return tmpSubMode.Value
        Catch
        End Try
        Return -1
    End Function

    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)

    End Sub

    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)

    End Sub

    ''' <summary>
    ''' Queues the text on the shared TDisplayMsg, which draws it each frame until the time runs
    ''' out.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        [Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    ''' <summary>
    ''' Handles the keyboard keys for switching weapons and moving the gear. The controller
    ''' equivalents are read in the ticks.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then Exit Sub

        If e.Key = hkGunMode Then
            switchGunMode()
        End If
        If e.Key = hkToggleGearInOut Then
            toggleGearsOut()
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then Exit Sub

    End Sub

    ''' <summary>
    ''' The gear can only be moved while more than 2 above the ground, so it cannot be raised on the
    ''' runway.
    ''' </summary>
    Private Sub toggleGearsOut()
        If Exists(playerCar) AndAlso groundDist.Value > 2 Then
            bGearsOut = Not bGearsOut
        End If
    End Sub

    ''' <summary>
    ''' Every cleanStreetsTime ms, takes jets of the configured model that have a driver and are
    ''' within cleanStreetsMaxDist of the player and moves them away. The player's current, last and
    ''' auto-spawned jets, protected vehicles and mission vehicles are spared. A value of 0 or less
    ''' turns this off.
    ''' </summary>
    Private Sub cleanStreetsTick()
        If cleanStreetsTime > 0 Then
            If Now.Subtract(timeCleanStreets).TotalMilliseconds > cleanStreetsTime Then
                timeCleanStreets = Date.Now
                Try
                    For Each tAuto As Vehicle In World.GetVehicles(Player.Character.Position, cleanStreetsMaxDist, jetModel)
                        If Exists(tAuto) AndAlso tAuto <> lastPlayerJet AndAlso tAuto <> playerCar AndAlso tAuto <> autoCreatedJet AndAlso Not protectedVehiclesList.Contains(tAuto) AndAlso tAuto <> Player.Character.CurrentVehicle AndAlso Exists(tAuto.GetPedOnSeat(VehicleSeat.Driver)) AndAlso Not tAuto.isRequiredForMission Then
                            Try
                                ' Next(10, 100) gives 10 to 99, so the radius passed to Around is
                                ' 110 to 199 around the world origin. The vehicle is then
                                ' released.
                                tAuto.Position = Vector3.Zero.Around(100 + TRandom.Next(10, 100))
                                tAuto.NoLongerNeeded()
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Main tick. It spawns the parked jet when due, notices the player entering a driveable jet,
    ''' runs flight, then weapons and camera, then clean-up, in that order.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not bModOK Then Exit Sub

        checkAutoSpawnTick()

        Dim car As Vehicle = Player.Character.CurrentVehicle
        ' Entry is detected only while no jet is tracked. Any other vehicle, or one that is
        ' wrecked, leaves playerCar as Nothing.
        If Not Exists(playerCar) AndAlso Exists(car) Then
            If [Function].Call(Of Boolean)("is_veh_driveable", car) AndAlso car.Health > 0 Then
                If car.Model.Hash = jetModel.Hash AndAlso car.Health > 0 AndAlso car.EngineHealth > 0 AndAlso car.PetrolTankHealth > 0 Then
                    bStartup = True
                    startupTimeOut = Now
                    bGearsOut = True
                    bGearsOk = True
                    bKeepHighSpeedFalling = False
                    bEngineRunning = False
                    timeInJet = 0
                    bStartAccelerating = False
                    bStartDecelerating = False

                    ' Outside the base episode, a player with no parachute gets one.
                    If Not Game.CurrentEpisode = GameEpisode.GTAIV Then
                        If Player.Character.Weapons(Weapon.TBOGT_Parachute).Ammo = 0 Then
                            Player.Character.Weapons(Weapon.TBOGT_Parachute).Ammo = 1
                        End If
                    End If

                    soundJet.stopAll()
                    soundJetIdleGround.stopAll()
                    soundJetTurn.stopAll()

                    soundJetStartup.stopSound()

                    ' Health is floored at 400 on entry. checkJetExplodeTick keeps it there, so
                    ' only a large loss in one tick destroys the jet.
                    If car.Health < 400 Then car.Health = 400
                    lastJetHealth = car.Health

                    ' Sends a "give_parachute" command to another script, identified by that ID.
                    SendScriptCommand("10e852a1-7405-4b87-b818-18752a71907b", "give_parachute")

                    cameraSubMode = getCamSubMode()
                    lastCamSubMode = cameraSubMode

                    ' Entering the jet that spawned by itself raises the wanted level to at least
                    ' 4.
                    If car = autoCreatedJet AndAlso myNative.getWantedLevel < 4 Then myNative.changeWantedLevel(4, True)
                    If Not Player.Character.isSittingInVehicle Then
                        Player.Character.Task.WarpIntoVehicle(car, VehicleSeat.Driver)
                    End If
                Else
                    car = Nothing
                End If
            Else
                car = Nothing
            End If
        End If

        ' Once a jet is tracked, the current vehicle is taken without checks, including Nothing.
        ' jetBehaviorTick and SecondaryTick check the model again themselves.
        playerCar = car

        jetBehaviorTick(playerCar)

        SecondaryTick(playerCar)
        cleanStreetsTick()

    End Sub

    ''' <summary>
    ''' Checks once a second and respawns the parked jet when the player is within 200 (2D) of its
    ''' spot. It waits 4 minutes after the last spawn, and the old jet must be missing, wrecked,
    ''' undriveable or moved more than 200 away. Since the timer starts at Date.MinValue, the first
    ''' check has no wait.
    ''' </summary>
    Private Sub checkAutoSpawnTick()
        If Now.Subtract(timeCheckAutoCreatedJet).TotalMilliseconds > 1000 Then
            timeCheckAutoCreatedJet = Now
            If Now.Subtract(timeWaitCheckAutoCreatedJet).TotalSeconds > 60 * 4 Then
                Dim autoSpawnJetPos As Vector3 = New Vector3(2189, 735, 5.89)
                If Player.Character.Position.DistanceTo2D(autoSpawnJetPos) < 200 AndAlso (Not Exists(autoCreatedJet) OrElse autoCreatedJet.Health <= 0 OrElse Not [Function].Call(Of Boolean)("is_veh_driveable", autoCreatedJet) OrElse autoCreatedJet.Position.DistanceTo2D(autoSpawnJetPos) > 200) Then
                    If Exists(autoCreatedJet) Then
                        ' The old jet is released to the game before it is replaced.
                        autoCreatedJet.NoLongerNeeded()
                    End If
                    Dim canCreateNewJet As Boolean = True
                    ' Any vehicle within 10 of the spot stops the spawn, so one is never placed on
                    ' top of another.
                    For Each v As Vehicle In World.GetVehicles(autoSpawnJetPos, 10)
                        If Exists(v) Then
                            canCreateNewJet = False
                            Exit For
                        End If
                    Next
                    If canCreateNewJet Then
                        autoCreatedJet = World.CreateVehicle(jetModel, autoSpawnJetPos)
                        If Exists(autoCreatedJet) Then
                            autoCreatedJet.PlaceOnGroundProperly()
                            autoCreatedJet.Heading = 317.58
                            [Function].Call("SET_CAR_LIVERY", autoCreatedJet, 0)
                            timeWaitCheckAutoCreatedJet = Now

                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flight model for the tracked jet. It reads the keyboard or controller, moves the flap and
    ''' gear doors, applies the pull-down, stall, steering and pitch forces, runs the engine effects
    ''' and sounds, and fades the sounds out once when the player is no longer flying.
    ''' </summary>
    Private Sub jetBehaviorTick(ByVal playerCar As Vehicle)
        checkJetExplodeTick()

        If Exists(playerCar) AndAlso playerCar.Model.Hash = jetModel.Hash AndAlso Player.Character.Health > 0 AndAlso playerCar.Position.Z > -1 Then
            jetSpeed = playerCar.Speed
            ' timeInJet gains one Interval per tick up to 500, which gates ejection.
            If timeInJet < 500 Then timeInJet += Interval

            checkEjectTick()

            ' IN JET
            If (groundDist.Value < 2 OrElse Now.Subtract(timeNoGearsEffect).TotalMilliseconds < 1000) AndAlso Not bGearsOut Then
                ' With the gear up, touching the ground, or having touched it within the last 1000
                ' ms, pushes slow jets down. The first such contact breaks doors 5 and 1, which
                ' turns off ground steering until the next entry.
                If groundDist.Value < 2 Then
                    timeNoGearsEffect = Date.Now
                End If
                If jetSpeed < 30 Then
                    playerCar.ApplyForce(Vector3.WorldDown * 3)
                End If

                If bGearsOk Then
                    bGearsOk = False
                    [Function].Call("break_car_door", playerCar, 5, False)
                    [Function].Call("break_car_door", playerCar, 1, False)
                End If

            End If
            ' A new jet gets the sentinel health, so the first health reading is not compared with
            ' the old jet's.
            If Exists(playerCar) AndAlso lastPlayerJet <> playerCar Then lastPlayerJet = playerCar : lastJetHealth = -48465465

            Dim controlUsing As Boolean = myControl.usingController
            If controlUsing Then
                myControl.UpdateAnalogueSticksData(0)
                If myControl.isButtonJustPressed(myControl.BUTTON_STICK_LEFT, 0) Then toggleGearsOut()
            End If

            'IDLE - ACCELERATE - DECELERATE

            If (Not controlUsing AndAlso Game.isGameKeyPressed(GameKey.MoveForward)) OrElse (controlUsing AndAlso myControl.isButtonDown(myControl.BUTTON_TRIGGER_RIGHT, 0)) Then
                ' Keyboard: forward and back are thrust and brake, left and right (or the roll
                ' keys) roll, Crouch or hkGoUp is up and Sprint or hkGoDown is down. Controller:
                ' the triggers are thrust and brake, the bumpers turn, and the left stick rolls
                ' and pitches.
                bAccelerateDown = True
            Else
                bAccelerateDown = False
            End If
            If (Not controlUsing AndAlso Game.isGameKeyPressed(GameKey.MoveBackward)) OrElse (controlUsing AndAlso myControl.isButtonDown(myControl.BUTTON_TRIGGER_LEFT, 0)) Then
                bDecelerateDown = True
            Else
                bDecelerateDown = False
            End If

            '====key input
            If Game.isGameKeyPressed(GameKey.MoveLeft) OrElse Game.isKeyPressed(hkRollLeft) OrElse (controlUsing AndAlso myControl.leftStick_x.Value < 0) Then
                bRollLeftDown = True
            Else
                bRollLeftDown = False
            End If

            If Game.isGameKeyPressed(GameKey.MoveRight) OrElse Game.isKeyPressed(hkRollRight) OrElse (controlUsing AndAlso myControl.leftStick_x.Value > 0) Then
                bRollRightDown = True
            Else
                bRollRightDown = False
            End If

            If Game.isKeyPressed(hkTurnLeft) OrElse (controlUsing AndAlso myControl.isButtonDown(myControl.BUTTON_BUMPER_LEFT, 0)) Then
                bTurnLeftDown = True
            Else
                bTurnLeftDown = False
            End If
            If Game.isKeyPressed(hkTurnRight) OrElse (controlUsing AndAlso myControl.isButtonDown(myControl.BUTTON_BUMPER_RIGHT, 0)) Then
                bTurnRightDown = True
            Else
                bTurnRightDown = False
            End If

            If (Not controlUsing AndAlso Game.isGameKeyPressed(GameKey.Crouch)) OrElse Game.isKeyPressed(hkGoUp) OrElse (controlUsing AndAlso myControl.leftStick_y.Value > 0) Then
                bGoUpDown = True
            Else
                bGoUpDown = False
            End If
            If (Not controlUsing AndAlso Game.isGameKeyPressed(GameKey.Sprint)) OrElse Game.isKeyPressed(hkGoDown) OrElse (controlUsing AndAlso myControl.leftStick_y.Value < 0) Then
                bGoDownDown = True
            Else
                bGoDownDown = False
            End If


            ' On a controller, holding turn-left plays a seated animation.
            If controlUsing AndAlso bTurnLeftDown Then
                If Not Player.Character.Animation.isPlaying(animSetShoot, "sit_pass") Then
                    myNative.securePlayAnim(Player.Character, animSetShoot, "sit_pass", 8.0, AnimationFlags.None)
                End If
            End If

            If bRollLeftDown Then
                If easeRollLeft < 1 Then easeRollLeft += 0.05
            Else
                easeRollLeft = 0
            End If
            If bRollRightDown Then
                If easeRollRight < 1 Then easeRollRight += 0.05
            Else
                easeRollRight = 0
            End If


            If bTurnLeftDown Then
                If easeTurnLeft < 1 Then easeTurnLeft += 0.05
            Else
                easeTurnLeft = 0
            End If
            If bTurnRightDown Then
                If easeTurnRight < 1 Then easeTurnRight += 0.05
            Else
                easeTurnRight = 0
            End If

            If bGoUpDown Then
                If easeGoUp < 1 Then easeGoUp += 0.05
            Else
                easeGoUp = 0
            End If
            If bGoDownDown Then
                If easeGoDown < 1 Then easeGoDown += 0.05
            Else
                easeGoDown = 0
            End If

            ' Doors 3 and 4 open to 15° while going up, 40° while going down and 31° otherwise.
            If bGoUpDown Then
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 3, True, Helper.DegreeToRadian(15))
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 4, True, Helper.DegreeToRadian(15))
            ElseIf bGoDownDown Then
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 3, True, Helper.DegreeToRadian(40))
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 4, True, Helper.DegreeToRadian(40))
            Else
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 3, True, Helper.DegreeToRadian(31))
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 4, True, Helper.DegreeToRadian(31))
            End If

            ' Doors 5 and 1 follow bGearsOut: -30° when out and 120° when in.
            If bGearsOut Then
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 5, True, Helper.DegreeToRadian(-30))
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 1, True, Helper.DegreeToRadian(-30))
            Else
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 5, True, Helper.DegreeToRadian(120))
                [Function].Call("CONTROL_CAR_DOOR", playerCar, 1, True, Helper.DegreeToRadian(120))
            End If

            If jetSpeed > 40 Then

                ' The turn sound is driven by pitch and roll input, not by the turn keys, and only
                ' above speed 40.
                If (bGoUpDown OrElse bGoDownDown) OrElse (bRollLeftDown OrElse bRollRightDown) Then
                    ' The turn sound starts only after 500 ms of continuous input, because
                    ' timeTurning is reset on every tick without input.
                    If Now.Subtract(timeTurning).TotalMilliseconds > 500 Then
                        If bStartTurnSound Then
                            bStartTurnSound = False
                            soundJetTurn.actualPlayer.play(True)
                        End If
                        ' Loops the turn sound by handing over to the other player at 3000 once
                        ' past 9000.
                        If soundJetTurn.actualPlayer.getPosition > 9000 Then
                            soundJetTurn.switchPlayer()
                            soundJetTurn.actualPlayer.seek(3000)
                            soundJetTurn.actualPlayer.play(False)
                        End If
                        bStopTurnSound = True
                    End If
                Else
                    bStartTurnSound = True
                    If bStopTurnSound Then
                        bStopTurnSound = False
                        ' On release, a sound still before 8500 jumps to its tail at 8500, so it
                        ' ends instead of being cut off.
                        If soundJetTurn.actualPlayer.getPosition < 8500 Then
                            soundJetTurn.switchPlayer()
                            soundJetTurn.actualPlayer.seek(8500)
                            soundJetTurn.actualPlayer.play(False)
                            soundJetTurn.oldPlayer.stopSound()
                        End If
                    End If
                    timeTurning = Now
                End If

            End If

            ' Set on every flying tick so that the fade-out branch runs exactly once after the
            ' player stops flying.
            bStopSounds = True
            If Player.Character.isSittingInVehicle Then

                ' The first seated tick after entry starts the start-up sound. The engine is held
                ' off until that sound passes 1500 or 2000 ms go by, and only then does the ground
                ' idle loop begin.
                If bStartup Then
                    bStartup = False
                    startupTimeOut = Now
                    soundJetStartup.play(True)
                    bWaitStartup = True

                Else
                    If bWaitStartup Then
                        If soundJetStartup.getPosition < 1500 AndAlso Now.Subtract(startupTimeOut).TotalMilliseconds <= 2000 Then
                            playerCar.EngineRunning = False
                            bEngineRunning = False
                        Else
                            playerCar.EngineRunning = True
                            bEngineRunning = True
                        End If
                        If Exists(jet_fire_Light) Then
                            jet_fire_Light.Position = playerCar.GetOffsetPosition(New Vector3(0, -4.8, 0.39))
                            jet_fire_Light.Enabled = True
                            jet_fire_Light.Range = 0.8 + TRandom.NextDouble * 0.05
                            ' The exhaust light brightens by only 0.5 per tick during start-up,
                            ' against 10 per tick in EngineVisualFXTick.
                            If jet_fire_Light.Intensity < 200 Then jet_fire_Light.Intensity = jet_fire_Light.Intensity + 0.5
                        End If

                        If soundJetStartup.getPosition > 1500 OrElse Now.Subtract(startupTimeOut).TotalMilliseconds >= 2000 Then
                            bWaitStartup = False
                            soundJetIdleGround.actualPlayer.play(True)
                        End If

                        bIdleOnGround = True
                        bStartAccelerating = True
                    End If

                    ' groundDist is refreshed here only, so it keeps its last value while the
                    ' player is not seated.
                    [Function].Call("GET_CHAR_HEIGHT_ABOVE_GROUND", Player.Character, groundDist)

                    bIdleOnGround = (groundDist.Value < 2)
                    bIdleOnAir = Not bIdleOnGround

                    Dim turnSmooth As Double = 1
                    Dim turnSmoothCoef As Double = 1

                    Dim carRotation As Vector3 = playerCar.Rotation

                    'CALCULATE DOWN PULL SPEED AND SMOOTH DIRECTION
                    turnSmooth = Math.Abs(carRotation.Y) * 0.0005
                    ' Pull-down grows with bank and with low speed. Rotation Y of 30 at speed 60
                    ' gives 0.015 + 0.03 = 0.045. At speed 100 the speed term is -0.03, and the
                    ' result is clamped to 0.
                    turnSmooth += (80 - jetSpeed) * 0.0015
                    If turnSmooth < 0 Then turnSmooth = 0

                    ' Steering strength scales with speed: 0.6 at 60 and 1.0 at 100.
                    turnSmoothCoef = jetSpeed * 0.01

                    ' Take-off protection is renewed while below 15 units and slower than 40. The
                    ' stall logic waits 5000 ms after the last renewal.
                    If groundDist.Value < 15 AndAlso jetSpeed < 40 Then timeTakeOffProtection = Now

                    If groundDist.Value > 2 Then

                        ' The latch is set only when the player starts braking below 45. Braking
                        ' that begins at higher speed does not set it.
                        If Not bKeepHighSpeedFalling Then bKeepHighSpeedFalling = bDecelerateDown AndAlso jetSpeed < 45

                        ' While latched and braking, speed is treated as 40, which keeps the stall
                        ' push in force even above 45.
                        If bDecelerateDown AndAlso bKeepHighSpeedFalling AndAlso jetSpeed >= 45 Then
                            jetSpeed = 40
                            If controlUsing AndAlso bGoUpDown Then playerCar.ApplyForce(Vector3.WorldDown * ((80 - jetSpeed) * 0.01), Vector3.WorldNorth * 2)
                        End If

                        If Not bDecelerateDown Then bKeepHighSpeedFalling = False

                        playerCar.ApplyForce(Vector3.WorldDown * turnSmooth, Vector3.WorldNorth)

                        ' Stall: once the protection has run out, speed below 45 (and for 2000 ms
                        ' after the last time below 45) adds a down push of (80 - speed) × 0.01,
                        ' which is 0.5 at speed 30. Steering is cut to 15 percent.
                        If (Now.Subtract(timeTakeOffProtection).TotalMilliseconds > 5000 AndAlso jetSpeed < 45) OrElse Now.Subtract(timeKeepPushDown).TotalMilliseconds < 2000 Then
                            If jetSpeed < 45 Then timeKeepPushDown = Now
                            playerCar.ApplyForce(Vector3.WorldDown * ((80 - jetSpeed) * 0.01), Vector3.WorldNorth)
                            turnSmoothCoef = turnSmoothCoef * 0.15

                            ' During a stall, climbing is refused while rotation X is positive,
                            ' and also below 45 unless rotation X is under -4.
                            If carRotation.X > 0 Then
                                bGoUpDown = False
                            End If
                            If bGoUpDown AndAlso jetSpeed < 45 AndAlso carRotation.X > -4 Then
                                bGoUpDown = False
                            End If
                        End If
                    Else
                        bKeepHighSpeedFalling = False
                    End If

                    ' On the ground, steering needs the gear out and intact. The controller uses
                    ' the turn buttons and the keyboard uses the roll keys. Keyboard braking
                    ' pushes back with 0.1, doubled below speed 30.
                    If groundDist.Value < 2 Then
                        If bGearsOut AndAlso bGearsOk Then
                            If controlUsing Then
                                If bTurnLeftDown Then
                                    playerCar.ApplyForce(playerCar.Direction * 0.025, Vector3.WorldEast * 30 * easeTurnLeft)
                                ElseIf bTurnRightDown Then
                                    playerCar.ApplyForce(playerCar.Direction * 0.025, Vector3.WorldEast * -30 * easeTurnRight)
                                End If
                            Else
                                If bRollLeftDown Then
                                    playerCar.ApplyForce(playerCar.Direction * 0.025, Vector3.WorldEast * 30 * easeRollLeft)
                                ElseIf bRollRightDown Then
                                    playerCar.ApplyForce(playerCar.Direction * 0.025, Vector3.WorldEast * -30 * easeRollRight)
                                ElseIf bDecelerateDown AndAlso Not bAccelerateDown Then
                                    playerCar.ApplyForce(playerCar.Direction * -0.1)
                                    If jetSpeed < 30 Then
                                        playerCar.ApplyForce(playerCar.Direction * -0.1)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' In the air, turning is a sideways force of 50 and rolling a force of 7.
                        ' Both are scaled by turnSmoothCoef, and turning also by its ease ramp.
                        If bTurnLeftDown Then
                            playerCar.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldEast * 50 * turnSmoothCoef * easeTurnLeft)
                        ElseIf bTurnRightDown Then
                            playerCar.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldWest * 50 * turnSmoothCoef * easeTurnRight)
                        End If

                        If bRollLeftDown Then
                            playerCar.ApplyForceRelative(Vector3.WorldUp / 10, Vector3.WorldEast * 7 * turnSmoothCoef)
                        ElseIf bRollRightDown Then
                            playerCar.ApplyForceRelative(Vector3.WorldUp / 10, Vector3.WorldWest * 7 * turnSmoothCoef)
                        End If
                    End If

                    ' Pitch forces act on a point in front of the jet and work only above speed
                    ' 25. Down pushes it up and up pushes it down, both scaled by 100 ×
                    ' turnSmoothCoef × ease.
                    If jetSpeed > 25 Then
                        If bGoDownDown Then
                            playerCar.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldUp * 100 * turnSmoothCoef * easeGoDown)
                        ElseIf bGoUpDown Then
                            playerCar.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldDown * 100 * turnSmoothCoef * easeGoUp)
                        End If
                    End If

                    EngineVisualFXTick()
                    engineMainSoundTick()
                End If
            End If
        ElseIf bStopSounds Then
            ' Runs once after the player stops flying: jet and turn sounds stop at once.
            bStopSounds = False
            soundJet.stopAll()
            soundJetTurn.stopAll()
            If bIdleOnGround Then
                ' If the player left on the ground, the idle sound plays its tail from 5500. This
                ' loop blocks the script in 10 ms waits until the tail ends.
                If soundJetIdleGround.actualPlayer.getPosition < 5800 Then
                    soundJetIdleGround.switchPlayer()
                    soundJetIdleGround.actualPlayer.seek(5500)
                    soundJetIdleGround.actualPlayer.play(False)
                    soundJetIdleGround.oldPlayer.stopSound()
                    Do While soundJetIdleGround.actualPlayer.getPosition < soundJetIdleGround.actualPlayer.length
                        Wait(10)
                    Loop
                End If
            Else
                soundJetIdleGround.stopAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drives the exhaust light and the fire object. Each tick while thrust is held, the fire
    ''' slides back, coronas are drawn behind it and peds are pushed. On release the fire retracts
    ''' by 2 per tick and is then hidden.
    ''' </summary>
    Private Sub EngineVisualFXTick()
        ' The light brightens by 10 per tick, up to 200, on the ground or when not braking.
        ' Braking in the air dims it by 10 per tick until it goes below 0 and is disabled.
        If bIdleOnGround OrElse Not bDecelerateDown Then
            If Exists(jet_fire_Light) Then
                jet_fire_Light.Position = playerCar.GetOffsetPosition(New Vector3(0, -4.8, 0.39))
                jet_fire_Light.Enabled = True
                jet_fire_Light.Range = 0.8 + TRandom.NextDouble * 0.05
                If jet_fire_Light.Intensity < 200 Then jet_fire_Light.Intensity = jet_fire_Light.Intensity + 10
            End If
        ElseIf Exists(jet_fire_Light) AndAlso jet_fire_Light.Enabled Then
            jet_fire_Light.Position = playerCar.GetOffsetPosition(New Vector3(0, -4.8, 0.39))
            If jet_fire_Light.Intensity > 0 Then jet_fire_Light.Intensity = jet_fire_Light.Intensity - 10
            If jet_fire_Light.Intensity < 0 Then jet_fire_Light.Enabled = False
        End If

        ' The fire follows thrust only once the jet sound is past 500.
        If Exists(jetFireEffect) AndAlso soundJet.actualPlayer.getPosition > 500 Then
            If bAccelerateDown Then
                If bEngineRunning AndAlso soundJet.actualPlayer.getPosition > 50 Then
                    bHideJetFireEffect = True
                    jetFireEffect.Collision = True
                    ' Re-attached every tick with a small random fore-aft shift and a random tilt
                    ' of 0 to 9°, which makes it flicker.
                    jetFireEffect.AttachToVehicle(playerCar, New Vector3(0, hideJetFireStep + TRandom.NextDouble * 0.1, 0.39), New Vector3(Helper.DegreeToRadian(180), Helper.DegreeToRadian(TRandom.Next(0, 10)), 0))
                    jetFireEffect.Visible = True
                    ' Slides 2 per tick toward the limit and is clamped there: 0, -2, -4, then -5.
                    If hideJetFireStep > hideJetFireMaxValue Then
                        hideJetFireStep -= 2
                        If hideJetFireStep < hideJetFireMaxValue Then hideJetFireStep = hideJetFireMaxValue
                    End If
                    Dim newPos As Double = -5.6 + TRandom.NextDouble * 0.1
                    If coronaFXDiameter > 0 Then
                        ' Thirty-five coronas step back 0.07 each from about -5.6. Each is 0.95
                        ' the size of the one before, so the last is about 0.17 of the first, plus
                        ' random size noise.
                        Dim diameter As Double = coronaFXDiameter + TRandom.NextDouble * 5
                        Dim diameterStep As Double = 0.07
                        For i As Short = 1 To 35
                            newPos -= diameterStep
                            myNative.drawCorona(playerCar.GetOffsetPosition(New Vector3(0, newPos, 0.39)), diameter + TRandom.NextDouble * 3, coronaFXAmountRed, coronaFXAmountGreen, coronaFXAmountBlue)
                            diameter *= 0.95
                        Next
                    End If
                    ' The limit creeps from -5 to -5.6 by 0.01 per tick while thrust is held.
                    If hideJetFireMaxValue > -5.6 Then
                        hideJetFireMaxValue = hideJetFireMaxValue - 0.01
                        If hideJetFireMaxValue < -5.6 Then hideJetFireMaxValue = -5.6
                    End If
                    EnginePushPedsTick(newPos)
                Else
                    ' Retracting needs bHideJetFireEffect, which is set only while thrust shows
                    ' the fire, so an already hidden fire is not touched.
                    If bHideJetFireEffect Then
                        If hideJetFireStep < 0 Then
                            hideJetFireStep += 2
                            If hideJetFireStep > 0 Then hideJetFireStep = 0
                            jetFireEffect.Collision = True
                            jetFireEffect.AttachToVehicle(playerCar, New Vector3(0, hideJetFireStep + TRandom.NextDouble * 0.1, 0.39), New Vector3(Helper.DegreeToRadian(180), Helper.DegreeToRadian(TRandom.Next(0, 10)), 0))
                        Else
                            jetFireEffect.Visible = False
                            bHideJetFireEffect = False
                            hideJetFireMaxValue = -5
                        End If
                    End If
                End If
            Else
                If bHideJetFireEffect Then
                    If hideJetFireStep < 0 Then
                        hideJetFireStep += 2
                        If hideJetFireStep > 0 Then hideJetFireStep = 0
                        jetFireEffect.Collision = True
                        jetFireEffect.AttachToVehicle(playerCar, New Vector3(0, hideJetFireStep + TRandom.NextDouble * 0.1, 0.39), New Vector3(Helper.DegreeToRadian(180), Helper.DegreeToRadian(TRandom.Next(0, 10)), 0))
                    Else
                        jetFireEffect.Visible = False
                        bHideJetFireEffect = False
                        hideJetFireMaxValue = -5
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While thrust is held below speed 10, every 500 ms it checks three zones behind the jet, at
    ''' -6.5, -8.0 and -9.5. Peds on foot within 1.5 ragdoll for 3 s and are pushed back. Vehicles
    ''' within 4, except the player's last jet, are pushed too.
    ''' </summary>
    Private Sub EnginePushPedsTick(ByVal pCoronaPos As Double)
        If bAccelerateDown AndAlso jetSpeed < 10 AndAlso Now.Subtract(timePushPeds).TotalMilliseconds > 500 Then
            timePushPeds = Now
            Dim zonePos As Vector3 = playerCar.GetOffsetPosition(New Vector3(0, pCoronaPos, 0.39))
            Dim newPos As Double = -6.5
            For i As Short = 1 To 3

                zonePos = playerCar.GetOffsetPosition(New Vector3(0, newPos, 0.39))
                newPos -= 1.5

                For Each p As Ped In World.GetPeds(zonePos, 1.5)
                    If Exists(p) AndAlso Not Exists(p.CurrentVehicle) Then
                        p.PreventRagdoll = False
                        p.ForceRagdoll(3000, True)
                        ' The push falls off by zone as 3 - i: peds get 8, 4 and then 0, and
                        ' vehicles 2, 1 and then 0. Peds in the third zone still ragdoll.
                        p.ApplyForce(playerCar.Direction * -4 * (3 - i))
                    End If
                Next
                For Each v As Vehicle In World.GetVehicles(zonePos, 4)
                    If Exists(v) AndAlso v <> lastPlayerJet Then
                        v.ApplyForce(playerCar.Direction * -1 * (3 - i), Vector3.WorldEast)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Drives the looping jet sound from ground and thrust state, using two players per sound so a
    ''' jump in position happens on a fresh player. Positions in the rising part and the falling
    ''' part of the sound are mapped onto each other when thrust changes.
    ''' </summary>
    Private Sub engineMainSoundTick()
        ' The flag of the tick before, so the ground-to-air change is seen on the tick it happens.
        Static bTempIdleOnGround As Boolean

        ' On the ground the idle loops back to 100 before its tail at 5800. In the air the tail
        ' plays out.
        If bIdleOnGround AndAlso soundJetIdleGround.actualPlayer.getPosition > 5800 Then
            soundJetIdleGround.switchPlayer()
            soundJetIdleGround.actualPlayer.seek(100)
            soundJetIdleGround.actualPlayer.play(False)
        End If

        If Not bIdleOnGround Then
            If bTempIdleOnGround Then
                soundJetIdleGround.switchPlayer()
                soundJetIdleGround.actualPlayer.seek(5900)
                soundJetIdleGround.actualPlayer.play(False)
                soundJetIdleGround.oldPlayer.stopSound()
                ' The jet sound is started when leaving the ground if it has never played.
                If soundJet.actualPlayer.getPosition = 0 Then soundJet.actualPlayer.play(True)

            End If

            ' In the air the jet sound loops back from 19500 to 17120.
            If soundJet.actualPlayer.getPosition >= 19500 Then
                soundJet.switchPlayer()
                soundJet.actualPlayer.seek(17120)
                soundJet.actualPlayer.play(False)
            End If

        End If
        bTempIdleOnGround = bIdleOnGround
        If bAccelerateDown Then
            ' Pressing thrust maps the current position into the rising part. From 17120 and up it
            ' goes to 1800. Above 10500 the distance past 10500 is taken from 8000, so 12000 gives
            ' 6500, never below 1800.
            If bStartAccelerating AndAlso bEngineRunning Then
                bStartAccelerating = False
                bStartDecelerating = True

                Dim gtaPosFix As Short
                gtaPosFix = soundJet.actualPlayer.getPosition
                If gtaPosFix >= 17120 Then
                    gtaPosFix = 1800
                ElseIf gtaPosFix > 10500 Then
                    gtaPosFix = 8000 - (gtaPosFix - 10500)
                    If gtaPosFix < 1800 Then gtaPosFix = 1800
                End If
                soundJet.switchPlayer()
                soundJet.actualPlayer.seek(gtaPosFix)
                soundJet.actualPlayer.play(False)
                soundJet.oldPlayer.stopSound()


            End If
            ' While thrust is held the sound loops back from 10500 to 8000.
            If soundJet.actualPlayer.getPosition > 10500 Then
                soundJet.switchPlayer()
                soundJet.actualPlayer.seek(8000)
                soundJet.actualPlayer.play(False)
                soundJet.oldPlayer.stopSound()
            End If


        Else
            ' Releasing thrust maps back: below 3000 goes to 19266, and below 8000 it mirrors past
            ' 10500, so 5000 gives 10500 + 3000 = 13500.
            bStartAccelerating = True
            If bStartDecelerating Then
                Dim gtaPosFix As Short

                bStartDecelerating = False

                gtaPosFix = soundJet.actualPlayer.getPosition

                If gtaPosFix < 3000 Then
                    gtaPosFix = 19266
                ElseIf gtaPosFix < 8000 Then
                    gtaPosFix = 10500 + (8000 - gtaPosFix)
                End If

                soundJet.switchPlayer()
                soundJet.actualPlayer.seek(gtaPosFix)
                soundJet.actualPlayer.play(False)
                soundJet.oldPlayer.stopSound()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ejection. It needs 500 ms in the jet, speed above 3 and the enter key (or Y) held for more
    ''' than 200 ms. The whole sequence blocks the script: sound and frozen animation, a warp above
    ''' the jet, a fling by the jet's speed, 1500 ms of waiting, then the jet is released.
    ''' </summary>
    Private Sub checkEjectTick()
        If timeInJet >= 500 AndAlso (Game.isGameKeyPressed(GameKey.EnterCar) OrElse (myControl.usingController AndAlso myControl.isButtonDown(myControl.BUTTON_Y, 0))) Then
            ' timeEjectDown is reset on every tick without the key, so a tap shorter than 200 ms
            ' does nothing.
            If jetSpeed > 3 AndAlso Now.Subtract(timeEjectDown).TotalMilliseconds > 200 Then
                Dim targetDirection As Vector3
                Dim targetRotation As Vector3
                Dim playerCarPos, tmpPos As Vector3
                If Exists(lastPlayerJet) Then
                    targetRotation = lastPlayerJet.Rotation
                    targetDirection = lastPlayerJet.Direction
                End If

                If Exists(jetFireEffect) Then
                    jetFireEffect.Visible = False
                    jetFireEffect.Collision = False
                End If

                timeSinceLastEject = Now

                If Exists(camAux) AndAlso camAux.isActive Then
                    iFixedCameraOn = 0
                    camAux.Deactivate()
                End If

                Dim lastEjectionTime As Date = Now
                soundEject.play(True)

                ' Waits until the eject sound reaches 700 or 1000 ms pass. Animations stay frozen
                ' meanwhile, and the jet's explosion check keeps running.
                Do While soundEject.getPosition < 700 AndAlso Now.Subtract(lastEjectionTime).TotalMilliseconds < 1000
                    Wait(10)
                    myNative.setAllAnimsSpeed(Player.Character, 0)
                    checkJetExplodeTick()
                Loop

                'warp out
                If Player.Character.Health < 0 Then
                    ' If the player died while waiting, animation speed is restored and the
                    ' ejection stops.
                    myNative.setAllAnimsSpeed(Player.Character, 1)
                    Exit Sub
                End If

                Dim jumpVect As Vector3 = Vector3.WorldUp

                ' The player is proof to all damage from the warp until the end of the 1500 ms
                ' wait.
                Player.Character.MakeProofTo(True, True, True, True, True)

                'ABSOLUTE COORD
                Try
                    ' The player is warped to 2 above and 3 ahead of the jet. The launch push goes
                    ' from 4.5 ahead toward that point.
                    playerCarPos = lastPlayerJet.GetOffsetPosition(Vector3.RelativeFront * 4.5)
                    tmpPos = lastPlayerJet.GetOffsetPosition(Vector3.RelativeTop * 2 + Vector3.RelativeFront * 3)
                    jumpVect = Vector3.Normalize(tmpPos - playerCarPos)
                    lastPlayerJet.isRequiredForMission = True
                    [Function].Call("WARP_CHAR_FROM_CAR_TO_COORD", Player.Character, tmpPos.X, tmpPos.Y, tmpPos.Z)
                Catch
                End Try

                myNative.setAllAnimsSpeed(Player.Character, 1)

                Player.Character.PreventRagdoll = False
                Player.Character.ForceRagdoll(3000, True)

                Try
                    ' The player carries on with the jet's momentum only while its rotation X is
                    ' within ±25. At speed 60 that gives velocity 27 along the jet's heading.
                    If Math.Abs(targetRotation.X) < 25 AndAlso Exists(lastPlayerJet) Then
                        Player.Character.Velocity = targetDirection * jetSpeed * 0.45
                    End If
                Catch
                End Try
                Player.Character.ApplyForce(jumpVect * 10)

                Try
                    ' The abandoned jet's health is floored at 400 again and recorded, so the
                    ' explosion check does not fire on the step change.
                    If lastPlayerJet.Health < 400 Then lastPlayerJet.Health = 400
                    lastJetHealth = lastPlayerJet.Health
                Catch
                End Try

                waitEx(1500)

                If Exists(jetFireEffect) Then
                    jetFireEffect.Detach()
                    jetFireEffect.Visible = False
                    jetFireEffect.FreezePosition = True
                End If

                ' The empty jet is released. checkJetExplodeTick keeps pushing it down while it is
                ' still lastPlayerJet and not the player's car.
                lastPlayerJet.NoLongerNeeded()

                Player.Character.MakeProofTo(False, False, False, False, False)
            End If
        Else
            ' Not pressing the key, or being in the jet less than 500 ms, restarts the 200 ms hold
            ' timer.
            timeEjectDown = Now
        End If
    End Sub

    ''' <summary>
    ''' Keeps the last flown jet's health at 400 or more while it is alive. It destroys the jet when
    ''' health drops by more than 300 within one tick or it sinks below the ground. An abandoned jet
    ''' is pushed down and rolled so it falls.
    ''' </summary>
    Private Sub checkJetExplodeTick()
        If Exists(lastPlayerJet) Then
            ' With health floored at 400, a hit leaving 50 is a loss of 350 and explodes the jet.
            ' A hit leaving 150 is a loss of 250, and the next tick lifts the health back to 400.
            If lastPlayerJet.Health < 400 AndAlso lastPlayerJet.Health > 0 Then
                lastPlayerJet.Health = 400
                lastJetHealth = lastPlayerJet.Health
            End If
            ' Below -1 above ground means under the map. Health is set to 0, and the early exit
            ' just after skips the explosion.
            If groundDist.Value < -1 Then
                lastPlayerJet.Health = 0
                lastJetHealth = 0
            End If
            JetHealth = lastPlayerJet.Health

            ' A jet that has already exploded is not processed again.
            If (JetHealth <= 0 AndAlso lastJetExploded = lastPlayerJet) OrElse groundDist.Value < -1 Then Exit Sub

            If lastJetHealth <> -48465465 Then
                If lastJetHealth - JetHealth > 300 OrElse lastJetHealth < 0 Then
                    lastPlayerJet.MakeProofTo(False, False, False, False, False)
                    lastPlayerJet.CanBeDamaged = True
                    lastPlayerJet.CanBeVisiblyDamaged = True
                    World.AddExplosion(lastPlayerJet.Position, ExplosionType.Rocket, 200)
                    ' A player still inside dies with the jet.
                    If Player.Character.CurrentVehicle = lastPlayerJet Then
                        [Function].Call("damage_char", Player.Character, 1000)
                    End If
                    lastJetExploded = lastPlayerJet

                    soundJetStartup.stopSound()
                    soundJet.stopAll()
                    soundJetIdleGround.stopAll()
                    soundJetTurn.stopAll()

                    lastJetHealth = JetHealth

                    If Exists(jetFireEffect) Then jetFireEffect.Visible = False

                    ' Health -1 with engine and fuel tank at full, and the jet is forgotten, so
                    ' general_tick will not take it up again as a jet.
                    lastPlayerJet.Health = -1
                    lastPlayerJet.EngineHealth = 1000
                    lastPlayerJet.PetrolTankHealth = 1000
                    lastPlayerJet = Nothing
                    Exit Sub
                End If
            End If

            lastJetHealth = JetHealth

            ' An abandoned jet gets a small down push and a roll force every tick, so it does not
            ' keep gliding.
            If lastPlayerJet <> playerCar Then
                lastPlayerJet.ApplyForce(Vector3.WorldDown * 0.25, Vector3.WorldNorth * 0.05)
                lastPlayerJet.ApplyForceRelative(Vector3.WorldUp / 10, Vector3.WorldEast * 2)
            End If
        End If
    End Sub
#End Region

#Region "Secondary Tick"

    ''' <summary>
    ''' Runs the camera poll, weapon switching, kill counting, and, while flying, the lights, fire
    ''' object, rocket slots, crosshair, targeting and firing. It cleans up after the player stops
    ''' flying, and it always ticks rocketList last. It is skipped once the current jet has
    ''' exploded.
    ''' </summary>
    Private Sub SecondaryTick(ByVal tmpPlayerCar As Vehicle)
        If JetHealth <= 0 AndAlso lastJetExploded = playerCar Then Exit Sub

        ' TOGGLE FIXED CAM
        ' The camera submode is polled every 300 ms; a change drives toggleFixedCamera.
        If Now.Subtract(timer300ms).TotalMilliseconds > 300 Then
            timer300ms = Now
            cameraSubMode = getCamSubMode()
            If lastCamSubMode <> cameraSubMode Then
                toggleFixedCamera()
            End If
        End If

        ' The controller's X button switches weapons here. The keyboard switch is in keyDown.
        If myControl.usingController AndAlso myControl.isButtonJustPressed(myControl.BUTTON_X, 0) Then
            switchGunMode()
        End If


        ' The weapon icon stays up for 3000 ms after a switch.
        If bDrawGunIcon Then
            If Now.Subtract(timerDrawGunIcon).TotalMilliseconds > 3000 Then
                bDrawGunIcon = False
            End If
        End If

        checkDeadPedsTick()

        ' Flying means being seated in a live jet of the configured model.
        If Exists(tmpPlayerCar) AndAlso tmpPlayerCar.Model.Hash = jetModel.Hash AndAlso Player.Character.isSittingInVehicle AndAlso Player.Character.Health > 0 Then

            checkCameraTick(tmpPlayerCar, True)

            ' CREATE Light
            If Not Exists(jet_fire_Light) Then
                ' The exhaust light starts dark and disabled. The engine ticks turn it up.
                jet_fire_Light = New Light
                jet_fire_Light.Color = Color.FromArgb(255, 255, 200, 100)
                jet_fire_Light.Range = 0.5
                jet_fire_Light.Intensity = 0
                jet_fire_Light.Enabled = False
            End If

            ' An existing jet_fire object in the world is reused before a new one is made, so
            ' repeated entries do not add more. It is attached hidden 5 behind the jet and flipped
            ' 180°.
            If Not Exists(jetFireEffect) Then

                For Each o As GTA.Object In World.GetAllObjects("jet_fire")
                    If Exists(o) Then
                        jetFireEffect = o
                        o.Detach()
                        Exit For
                    End If
                Next

                If Not Exists(jetFireEffect) Then jetFireEffect = World.CreateObject("jet_fire", Player.Character.Position - Game.CurrentCamera.Direction * 50)
                If Exists(jetFireEffect) Then
                    jetFireEffect.FreezePosition = False
                    jetFireEffect.Collision = True
                    jetFireEffect.AttachToVehicle(tmpPlayerCar, New Vector3(0, -5.0, 0.39), New Vector3(Helper.DegreeToRadian(180), 0, 0))
                    jetFireEffect.Visible = False
                End If
            End If

            ' Missing slots are rebuilt for the current jet. checkAttach then moves idle rockets
            ' onto it each tick.
            If Not Exists(rocket1) Then rocket1 = New TRocket(tmpPlayerCar, New Vector3(4, 1.5, 0))
            If Not Exists(rocket2) Then rocket2 = New TRocket(tmpPlayerCar, New Vector3(-4, 1.5, 0))

            rocket1.checkAttach(tmpPlayerCar)
            rocket2.checkAttach(tmpPlayerCar)

            crossHairTick(tmpPlayerCar)

            ' Targets are searched only in rocket mode. The minigun fires at aimingPos only.
            If gunMode = 0 Then findTargetsTick(tmpPlayerCar)

            If Game.isKeyPressed(hkShoot) OrElse (myControl.usingController AndAlso myControl.isButtonDown(myControl.BUTTON_A, 0)) Then
                If gunMode = 1 Then
                    shootMinigunTick(tmpPlayerCar)
                Else
                    shootRocketTick(tmpPlayerCar)
                End If
            Else
                ' Releasing the shoot key re-arms the minigun start-up. The sound is stopped only
                ' once it is past 200, and until then bMinigunSoundMustStop keeps the guns firing.
                bMinigunSoundPlaying = False
                bStartMinigunSound = True
                If bMinigunSoundMustStop Then
                    If soundMinigun.getPosition > 200 Then
                        bMinigunSoundMustStop = False
                        soundMinigun.stopSound()
                    End If
                End If
            End If

            If bMinigunSoundMustStop Then shootMinigun(tmpPlayerCar)


        Else

            ' Not flying: camera released, crosshair hidden, lock sound stopped, fire detached and
            ' frozen, light faded.
            checkCameraTick(tmpPlayerCar, False)
            crossHairVisible = False
            crossHairState = -1
            If bMinigunSoundMustStop Then
                If soundMinigun.getPosition > 200 Then
                    bMinigunSoundMustStop = False
                    soundMinigun.stopSound()
                End If
            End If

            checkStopSoundLocked()

            ' Outside the jet, rocket mode is switched to minigun mode, so the next flight starts
            ' with the miniguns.
            If gunMode = 0 Then switchGunMode(True)
            bDrawGunIcon = False

            If Exists(jetFireEffect) Then
                jetFireEffect.Collision = False
                jetFireEffect.Detach()
                jetFireEffect.Visible = False
                jetFireEffect.FreezePosition = True
            End If

            If Exists(jet_fire_Light) AndAlso jet_fire_Light.Enabled Then
                If Exists(playerCar) Then
                    jet_fire_Light.Position = playerCar.GetOffsetPosition(New Vector3(0, -4.8, 0.39))
                End If
                If jet_fire_Light.Intensity > 0 Then jet_fire_Light.Intensity = jet_fire_Light.Intensity - 10
                If jet_fire_Light.Intensity < 0 Then jet_fire_Light.Enabled = False
            End If
        End If

        ' Walked from the end because a slot's tick can remove it from rocketList, and that would
        ' shift the later indices in a forward loop.
        Dim rIndex As Short = rocketList.Count - 1
        Do While rIndex >= 0
            rocketList(rIndex).tick()
            rIndex -= 1
        Loop
    End Sub

#End Region

    ''' <summary>
    ''' Only the command "jet" is checked for, and it just returns.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs)
        If Not bModOK Then Exit Sub

        If e.Command = "jet" Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Waits about time ms in 10 ms Wait steps, which lets the game keep running during the eject
    ''' sequence.
    ''' </summary>
    Private Sub waitEx(ByVal time As Short)
        Dim dStart As Date = Date.Now
        Do While Now.Subtract(dStart).TotalMilliseconds < time
            Wait(10)
        Loop
    End Sub

    ''' <summary>
    ''' Draws the rocket sight as four corner brackets around crossHairPos2D, squareWidth out from
    ''' it. Each segment is drawn first as a dark translucent shadow at widthShadow and then in
    ''' pColor at width on top.
    ''' </summary>
    Private Sub drawCrossHair(ByVal g As GTA.Graphics, ByVal pColor As Color, ByVal width As Short, ByVal widthShadow As Short)
        ' Half the line width extends the horizontal segments so the corners meet. Width 3 gives
        ' 1.5, which is stored as 2 in the Short.
        Dim halfWidth As Short = width / 2

        g.DrawLine(crossHairPos2D.X - squareWidth - halfWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X - squareWidth * widthCoef, crossHairPos2D.Y - squareWidth, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X - squareWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X - squareWidth, crossHairPos2D.Y - squareWidth * widthCoef, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X - squareWidth - halfWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X - squareWidth * widthCoef, crossHairPos2D.Y + squareWidth, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X - squareWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X - squareWidth, crossHairPos2D.Y + squareWidth * widthCoef, widthShadow, Color.FromArgb(150, 0, 0, 0))

        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth, crossHairPos2D.Y + squareWidth * widthCoef, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth - halfWidth, crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth * widthCoef, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X + squareWidth * widthCoef, crossHairPos2D.Y - squareWidth, widthShadow, Color.FromArgb(150, 0, 0, 0))
        g.DrawLine(crossHairPos2D.X + squareWidth + halfWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth * widthCoef - halfWidth, crossHairPos2D.Y + squareWidth, widthShadow, Color.FromArgb(150, 0, 0, 0))

        g.DrawLine(crossHairPos2D.X - squareWidth - halfWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X - squareWidth * widthCoef, crossHairPos2D.Y - squareWidth, width, pColor)
        g.DrawLine(crossHairPos2D.X - squareWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X - squareWidth, crossHairPos2D.Y - squareWidth * widthCoef, width, pColor)
        g.DrawLine(crossHairPos2D.X - squareWidth - halfWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X - squareWidth * widthCoef, crossHairPos2D.Y + squareWidth, width, pColor)
        g.DrawLine(crossHairPos2D.X - squareWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X - squareWidth, crossHairPos2D.Y + squareWidth * widthCoef, width, pColor)

        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth, crossHairPos2D.Y + squareWidth * widthCoef, width, pColor)
        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth - halfWidth, crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth * widthCoef, width, pColor)
        g.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X + squareWidth * widthCoef, crossHairPos2D.Y - squareWidth, width, pColor)
        g.DrawLine(crossHairPos2D.X + squareWidth + halfWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth * widthCoef - halfWidth, crossHairPos2D.Y + squareWidth, width, pColor)

    End Sub

    ''' <summary>
    ''' Runs every frame. It draws the pending message, the weapon icon after a switch, and the
    ''' sight for the current mode and lock state.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs)

        DisplayMessage.Tick(e)

        If bDrawGunIcon Then
            If gunMode = 0 Then
                ' The icon is centered horizontally, about 300 layout pixels above the screen
                ' center.
                e.Graphics.DrawSprite(rocketsIcon, screenCenterX, screenCenterY - 303 * height_Coef, 150 * height_Coef, 150 * height_Coef, 0)
            Else
                e.Graphics.DrawSprite(minigunIcon, screenCenterX, screenCenterY - 300 * height_Coef, 116 * height_Coef, 156 * height_Coef, 0)
            End If
        End If

        If crossHairVisible Then
            If gunMode = 1 Then
                If bUseTextures Then
                    ' In cockpit view (bFixedCam) the minigun shows a large fixed frame at the
                    ' screen center plus a moving center mark. Otherwise a single moving texture
                    ' is drawn.
                    If bFixedCam Then
                        e.Graphics.DrawSprite(minigunCrosshair2Fixed, screenCenterX, screenCenterY, 450 * height_Coef, 450 * height_Coef, 0)
                        e.Graphics.DrawSprite(minigunCrosshair2Center, crossHairPos2D.X, crossHairPos2D.Y, 300 * height_Coef, 300 * height_Coef, 0)
                    Else
                        e.Graphics.DrawSprite(minigunCrosshair, crossHairPos2D.X, crossHairPos2D.Y, 125 * height_Coef, 125 * height_Coef, 0)
                    End If
                Else
                    e.Graphics.DrawRectangle(crossHairPos2D.X, crossHairPos2D.Y, 2, 2, Color.White)
                End If
            Else
                ' The rocket sight goes white while searching, green when picked and orange while
                ' locking, each with corner brackets. When locked it becomes a full red square.
                If crossHairState = 0 Then
                    drawCrossHair(e.Graphics, Color.White, 2, 4)
                ElseIf crossHairState = 1 Then
                    drawCrossHair(e.Graphics, Color.FromArgb(255, 0, 255, 50), 3, 6)
                ElseIf crossHairState = 2 Then
                    drawCrossHair(e.Graphics, Color.Orange, 3, 6)
                ElseIf crossHairState = 3 Then
                    e.Graphics.DrawLine(crossHairPos2D.X - squareWidth - 2, crossHairPos2D.Y - squareWidth, crossHairPos2D.X + squareWidth + 2, crossHairPos2D.Y - squareWidth, 4, Color.Red)
                    e.Graphics.DrawLine(crossHairPos2D.X - squareWidth, crossHairPos2D.Y - squareWidth, crossHairPos2D.X - squareWidth, crossHairPos2D.Y + squareWidth, 4, Color.Red)
                    e.Graphics.DrawLine(crossHairPos2D.X - squareWidth - 2, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth + 2, crossHairPos2D.Y + squareWidth, 4, Color.Red)
                    e.Graphics.DrawLine(crossHairPos2D.X + squareWidth, crossHairPos2D.Y + squareWidth, crossHairPos2D.X + squareWidth, crossHairPos2D.Y - squareWidth, 4, Color.Red)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws text with a dark band behind it and a black copy offset by 2, all laid out in 1680 x
    ''' 1050 units and scaled by the shared ratios.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Black)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.FromArgb(255, 200, 200, 200))
    End Sub

    ''' <summary>
    ''' Holds a single message at a time. Display replaces it, and Tick draws it near the bottom of
    ''' the screen until the counted time is used up.
    ''' </summary>
    Private Class TDisplayMsg
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            sMsg = sMessage & "    "

            ' Four spaces are appended, but visibility is judged on the trimmed text, so an empty
            ' message is not shown.
            bDisplay = sMsg.Trim.Length > 0

            ' Centers on layout x 840 at about 10 units per character. A 2-character message
            ' starts at 840 - 10 = 830.
            x = 840 - sMsg.Trim.Length / 2 * 10
        End Sub

        Public Sub Tick(ByVal e As GTA.GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                ' The time counts 20 per drawn frame, not real time. The default 3000 lasts 150
                ' frames.
                timeCount += 20
                JetVStyle.drawTextWithEffect(e, sMsg, x, 950)
            End If
        End Sub

    End Class

End Class
