Imports GTA
Imports GTA.Native
Imports System.Media

''' <summary>
''' The natives the script calls, wrapped, with the sound players and the guns.
''' </summary>
Public Class SomeNativeCalls

    ''' <summary>
    ''' Only the vector components reach the native: offset and rotation are relative to veh and go
    ''' as six separate numbers. No effect id comes back, so the effect cannot be stopped, unlike
    ''' the one from startPTFXOnObject.
    ''' </summary>
    Public Sub triggerPTFXOnVehicle(ByVal name As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        [Function].Call("TRIGGER_PTFX_ON_VEH", name, veh, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale)
    End Sub

    ''' <summary>
    ''' The id returned here is what playSoundFromObject and stopSound take. The caller keeps it so
    ''' that it can later stop the sound it started.
    ''' </summary>
    Public Function getSoundID() As Integer
        Return [Function].Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Sub playSoundFromObject(ByVal name As String, ByVal obj As GTA.Object, ByVal soundId As Integer)
        ' The native takes the id first and the name second, the reverse of this method's
        ' parameter order.
        [Function].Call("PLAY_SOUND_FROM_OBJECT", soundId, name, obj)
    End Sub

    Public Sub stopSound(ByVal soundId As Integer)
        [Function].Call("STOP_SOUND", soundId)
    End Sub

    Public Function startPTFXOnObject(ByVal name As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double) As Integer
        ' The returned id is the only handle on the running effect. Keep it and pass it to
        ' stopPTFX, or the effect cannot be stopped from here.
        Return [Function].Call(Of Integer)("START_PTFX_ON_OBJ", name, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale)
    End Function

    Public Sub stopPTFX(ByVal id As Integer)
        [Function].Call("STOP_PTFX", id)
    End Sub

    Public Sub triggerPTFX(ByVal name As String, ByVal pos As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        ' The effect is a one-shot at a world position, with no id to keep. TMinigun uses it for
        ' the tracer of each shot.
        [Function].Call("TRIGGER_PTFX", name, pos.X, pos.Y, pos.Z, rotation.X, rotation.Y, rotation.Z, scale)
    End Sub

    ''' <summary>
    ''' The living peds within radius of pos, the player aside, flee from pos for n seconds.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Double, ByVal n As Integer)
        For Each p As Ped In World.GetPeds(pos, radius)
            ' The player's own character is excluded, and so are dead peds (health 0 or below), so
            ' only living bystanders get the flee task.
            If p IsNot Nothing AndAlso p <> Game.LocalPlayer.Character AndAlso p.Health > 0 Then
                ' radius is also the flee distance, and n is converted from seconds to
                ' milliseconds, so n = 5 gives a 5000 ms task.
                [Function].Call("TASK_SMART_FLEE_POINT", p, pos.X, pos.Y, pos.Z, radius, n * 1000)
            End If
        Next
    End Sub

    Public Function getWantedLevel() As Integer
        ' The native writes the level through this Pointer, and the value is read back from it.
        Dim level As New Pointer(GetType(Integer))
        [Function].Call("STORE_WANTED_LEVEL", Game.LocalPlayer, level)
        Return CInt(level.Value)
    End Function

    Public Sub changeWantedLevel(ByVal level As Integer, ByVal bApplyNow As Boolean)
        ' Only with bApplyNow is APPLY_WANTED_LEVEL_CHANGE_NOW called after the change.
        [Function].Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, level)
        If bApplyNow Then [Function].Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub

    Public Function isCoordVisible(ByVal pos As Vector3, ByVal radius As Double) As Boolean
        ' The sphere is tested against Game.CurrentCamera, whichever camera that is at the time of
        ' the call.
        Return [Function].Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", Game.CurrentCamera, pos.X, pos.Y, pos.Z, radius)
    End Function

    ''' <summary>
    ''' The screen position of a point, in pixels.
    ''' </summary>
    Public Function CoordToScreen(ByVal pos As Vector3) As Vector2
        Dim x As New Pointer(GetType(Single))
        Dim y As New Pointer(GetType(Single))
        ' The native writes the two coordinates through the pointers as fractions of the viewport.
        ' Multiplying by the resolution gives pixels: 0.5 and 0.25 at 1280 x 720 give (640, 180).
        [Function].Call("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, 2, x, y)
        Return New Vector2(x.Value * Game.Resolution.Width, y.Value * Game.Resolution.Height)
    End Function

    Public ReadOnly Property game_camera As Camera
        Get
            Dim cam As New Pointer(GetType(Camera))
            ' The native fills the pointer with the game camera, and that value is returned on
            ' each read of the property.
            [Function].Call("GET_GAME_CAM", cam)
            Return cam.Value
        End Get
    End Property

    Public Sub securePlayAnim(ByVal ped As Ped, ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Double, ByVal flags As AnimationFlags)
        ' Any exception from Play is swallowed, so a failed animation does nothing and the caller
        ' carries on as if it had played.
        Try
            ped.Animation.Play(animSet, name, speed, flags)
        Catch
        End Try
    End Sub

    Public Sub drawCorona(ByVal pos As Vector3, ByVal diameter As Double, ByVal r As Short, ByVal g As Short, ByVal b As Short)
        [Function].Call("DRAW_CORONA", pos.X, pos.Y, pos.Z, diameter, 0, 0, r, g, b)
    End Sub

    Public Sub setAllAnimsSpeed(ByVal ped As Ped, ByVal speed As Double)
        [Function].Call("SET_CHAR_ALL_ANIMS_SPEED", ped, speed)
    End Sub

    ''' <summary>
    ''' Plays one WAV clip and knows where it is. The position runs from where play started and
    ''' stays at length once the clip has played to its end.
    ''' </summary>
    Public Class NIBSoundPlayer
        ''' <summary>
        ''' This is the body of the file's fmt chunk. play copies it unchanged into every stream it
        ''' builds.
        ''' </summary>
        Private ReadOnly format() As Byte
        ''' <summary>
        ''' These are the raw sample bytes of the data chunk. play sends a tail of them to the
        ''' player, starting at the requested position.
        ''' </summary>
        Private ReadOnly data() As Byte
        ''' <summary>
        ''' This is the byte rate, read from offset 8 of the fmt body as the WAV format lays it out.
        ''' It converts milliseconds into byte offsets and back.
        ''' </summary>
        Private ReadOnly bytesPerSecond As Integer
        ''' <summary>
        ''' This is the size of one sample frame, at offset 12 of the fmt body. Byte offsets are
        ''' rounded down to a multiple of it so that playback never starts mid-frame.
        ''' </summary>
        Private ReadOnly blockAlign As Short
        ''' <summary>
        ''' play replaces this player on every start. stopSound stops whichever one is current.
        ''' </summary>
        Private output As New SoundPlayer
        ''' <summary>
        ''' This is the clip position in ms where the current run began, or the stored position
        ''' while the clip is not playing.
        ''' </summary>
        Private startPosition As Double
        Private timeStarted As Date
        Private bPlaying As Boolean
        ''' <summary>
        ''' This is the clip length in ms, the cap for getPosition.
        ''' </summary>
        Public ReadOnly length As Double

        Public Sub New(ByVal file As String)
            Dim bytes() As Byte = IO.File.ReadAllBytes(file)
            ' Scanning starts at 12 to skip the RIFF header: the tag, the size and the WAVE tag.
            Dim i As Integer = 12
            ' Chunks are read only while a full 8-byte chunk header still fits in the file.
            Do While i + 8 <= bytes.Length
                Dim chunkSize As Integer = BitConverter.ToInt32(bytes, i + 4)
                Select Case Text.Encoding.ASCII.GetString(bytes, i, 4)
                    Case "fmt "
                        ' Take stops at the end of the file, so a chunk whose size runs past the
                        ' end is cut short.
                        format = bytes.Skip(i + 8).Take(chunkSize).ToArray
                    Case "data"
                        data = bytes.Skip(i + 8).Take(chunkSize).ToArray
                End Select
                ' Chunks are padded to an even size. A 17-byte chunk at i moves the scan to i +
                ' 26.
                i += 8 + chunkSize + (chunkSize And 1)
            Loop
            ' A file without a fmt chunk leaves format Nothing and this line throws. A file
            ' without a data chunk throws two lines later.
            bytesPerSecond = BitConverter.ToInt32(format, 8)
            blockAlign = BitConverter.ToInt16(format, 12)
            ' The length in ms is the byte count over the byte rate: 176400 bytes at 176400 bytes
            ' per second gives 1000 ms.
            length = data.Length * 1000.0 / bytesPerSecond
        End Sub

        ''' <summary>
        ''' True plays from 0, False from the current position.
        ''' </summary>
        Public Sub play(ByVal fromStart As Boolean)
            ' getPosition is read before timeStarted is reset, so resuming while already playing
            ' continues from where the clip has got to.
            startPosition = If(fromStart, 0, getPosition())
            timeStarted = Now
            bPlaying = True

            ' The position is converted to bytes, rounded down to a whole frame and capped at the
            ' data size. For example, 10 ms at 44100 bytes per second with frames of 4 gives 441,
            ' then 440.
            Dim offset As Integer = Math.Min(CInt(startPosition * bytesPerSecond / 1000) \ blockAlign * blockAlign, data.Length)
            Dim wav As New IO.MemoryStream
            Dim w As New IO.BinaryWriter(wav)
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size is the WAVE tag (4) plus two chunk headers (16) plus the fmt body and
            ' the remaining data.
            w.Write(20 + format.Length + data.Length - offset)
            ' This writes the WAVE tag and the fmt chunk id in one go, since they follow each
            ' other directly.
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(format.Length)
            w.Write(format)
            w.Write(Text.Encoding.ASCII.GetBytes("data"))
            w.Write(data.Length - offset)
            w.Write(data, offset, data.Length - offset)
            ' The stream is rewound so that the new SoundPlayer reads the header from the start.
            wav.Position = 0
            ' bPlaying is already True here, so if playback throws and is swallowed, getPosition
            ' still advances as if the clip were playing.
            Try
                ' A new player for each start, so that the one still playing is not fed another stream.
                output.Stop()
                output = New SoundPlayer(wav)
                output.Play()
            Catch
            End Try
        End Sub

        Public Sub stopSound()
            bPlaying = False
            ' Resetting to 0 means a later play(False) starts at the beginning, not where the clip
            ' was stopped.
            startPosition = 0
            Try
                output.Stop()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' In ms: the position played from plus the time played since, at most length.
        ''' </summary>
        Public Function getPosition() As Double
            ' While stopped, the position stays where stopSound or seek left it.
            If Not bPlaying Then Return startPosition
            ' Started at 2000 ms with 1500 ms elapsed on a 3000 ms clip, the sum 3500 is capped to
            ' 3000.
            Return Math.Min(startPosition + Now.Subtract(timeStarted).TotalMilliseconds, length)
        End Function

        Public Sub seek(ByVal ms As Double)
            ' Only the clock moves: the audio goes on from where it was until the next play(False)
            ' rebuilds the stream at this position. The value is not clamped.
            startPosition = ms
            timeStarted = Now
        End Sub
    End Class

    ''' <summary>
    ''' Two players of one clip, so that a jump in the clip starts on a fresh player while the old
    ''' one plays on.
    ''' </summary>
    Public Class TSmoothSoundChange
        Public actualPlayer As NIBSoundPlayer
        Public oldPlayer As NIBSoundPlayer

        Public Sub New(ByVal file As String)
            ' Each player reads and parses the file on its own, so the file is loaded twice.
            actualPlayer = New NIBSoundPlayer(file)
            oldPlayer = New NIBSoundPlayer(file)
        End Sub

        Public Sub switchPlayer()
            ' Neither player is stopped by the swap, so the one moved to oldPlayer keeps sounding
            ' until the caller stops it.
            Dim tmpPlayer As NIBSoundPlayer = actualPlayer
            actualPlayer = oldPlayer
            oldPlayer = tmpPlayer
        End Sub

        Public Sub stopAll()
            ' Both players are stopped and both positions reset to 0.
            actualPlayer.stopSound()
            oldPlayer.stopSound()
        End Sub
    End Class

    ''' <summary>
    ''' One gun on veh: a bullet from shootOffset to the target, with the muzzle flash and the
    ''' tracer as effects.
    ''' </summary>
    Public Class TMinigun
        ''' <summary>
        ''' One shared instance serves every gun.
        ''' </summary>
        Private Shared ReadOnly natives As New SomeNativeCalls
        Public veh As Vehicle
        ''' <summary>
        ''' FXOffset places the muzzle flash relative to veh. The bullet and the tracer start from
        ''' shootOffset instead, so the two can differ.
        ''' </summary>
        Public FXOffset As Vector3
        Public shootOffset As Vector3
        Public muzSize As Double
        Public traceSize As Double
        Public damage As Integer

        Public Sub shoot(ByVal target As Vector3)
            ' veh must be set before shoot is called. The muzzle is shootOffset turned into world
            ' coordinates from veh.
            Dim muzzle As Vector3 = veh.GetOffsetPosition(shootOffset)
            [Function].Call("FIRE_SINGLE_BULLET", muzzle.X, muzzle.Y, muzzle.Z, target.X, target.Y, target.Z, damage)
            ' The flash always has the fixed rotation (0, 0, 90) relative to the vehicle, whatever
            ' the target.
            natives.triggerPTFXOnVehicle("muz_machine", veh, FXOffset, New Vector3(0, 0, 90), muzSize)
            ' The tracer starts at the muzzle and is turned along the vector from the muzzle to
            ' the target.
            natives.triggerPTFX("weap_tracer", muzzle, Helper.DirectionToRotation(target - muzzle, 0), traceSize)
        End Sub
    End Class

End Class
