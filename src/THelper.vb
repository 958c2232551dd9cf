Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports NAudio.Wave

' The script's own helper library: animation, effects, sound, input, entities, logging and melee.
Public Module THelper

#Region "Types"
    ''' <summary>
    ''' Holds only the dictionary name. Because this is a value type, checkAnimSetLoaded takes it
    ''' ByRef so that the caller's own copy gets the name.
    ''' </summary>
    Public Structure TAnimDict
        Public dict As String
    End Structure

    ' TASK_PLAY_ANIM flags; unkN is GTA's Nth flag bit (2^(N-1)).
    <Flags> Public Enum animFlags
        ''' <summary>
        ''' The Flags attribute lets the values be combined with Or. anim_playPedAnim passes the
        ''' combined value to the game as one integer.
        ''' </summary>
        normal = 0
        [loop] = 1
        unk2_air = 2 'hold the last frame
        unk3 = 4 'reposition when finished
        upperBodyOnly = 16
        ''' <summary>
        ''' 48 is 16 + 32, so this value already includes the upperBodyOnly bit.
        ''' </summary>
        SecondaryNoInterruption = 48 'upper body + secondary
        CancelableWithMovement = 128
        ''' <summary>
        ''' 129 is 128 + 1, so this is CancelableWithMovement and loop together.
        ''' </summary>
        cancelable = 129 'loop, ends on movement
    End Enum

    ''' <summary>
    ''' Each value is the game's control index. The input helpers pass it as an integer, always with
    ''' control group 0.
    ''' </summary>
    Public Enum controls
        INPUT_LOOK_LR = 1
        INPUT_LOOK_UD = 2
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ENTER = 23
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_MOVE_LR = 30
        INPUT_MOVE_UD = 31
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DUCK = 36
        INPUT_SELECT_WEAPON = 37
        INPUT_PICKUP = 38
        INPUT_COVER = 44
        INPUT_RELOAD = 45
        INPUT_CONTEXT = 51
        INPUT_DIVE = 55
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_SELECT_WEAPON_UNARMED = 157
        INPUT_SELECT_WEAPON_MELEE = 158
        INPUT_SELECT_WEAPON_SHOTGUN = 160
        INPUT_SELECT_WEAPON_HEAVY = 164
    End Enum

    ' PLAY_PAIN ids
    Public Enum TPainType
        pain_stomach = 6 'short scream
        pain_force = 7 'scared scream
    End Enum
#End Region

    ''' <summary>
    ''' The path is relative to the process's working folder. logMsg creates the folder before it
    ''' appends log.txt.
    ''' </summary>
    Private Const scriptDir As String = ".\scripts\The Flash Files\"
    ''' <summary>
    ''' Every anim_playPedAnim call sets this, for any ped. timeSinceLastAnimPlay reads it.
    ''' </summary>
    Private lastAnimPlay As Date
    ''' <summary>
    ''' One start time for the whole module. Every resetTimeOut/timedOut caller shares it, so a
    ''' second reset restarts the first caller's timeout too.
    ''' </summary>
    Private timeOutStart As Date
    ''' <summary>
    ''' Every dictionary that went through loadAnimDict, kept even when its load timed out, so that
    ''' avoidEternalLoading can request it again.
    ''' </summary>
    Private ReadOnly animDicts As New List(Of String)
    ''' <summary>
    ''' Every asset that went through ptfx_requestAsset, which is re-requested later by
    ''' avoidEternalLoading.
    ''' </summary>
    Private ReadOnly ptfxAssets As New List(Of String)
    ''' <summary>
    ''' Sound ids created by playSoundFromEntity for id -1. They are released only during a later
    ''' playSoundFromEntity call, once the game reports them finished.
    ''' </summary>
    Private ReadOnly oneShotSounds As New List(Of Integer)
    ''' <summary>
    ''' avoidRagdollTick drops expired entries. allowRagdoll drops an entry at once.
    ''' </summary>
    Private ReadOnly noRagdollUntil As New Dictionary(Of Integer, Date) 'ped handle -> until
    ''' <summary>
    ''' A snapshot filled by reloadEntitiesAround and read by getTargetedEntity. It keeps the same
    ''' entities until the next reload.
    ''' </summary>
    Private ReadOnly entsAround As New List(Of Entity)
    ''' <summary>
    ''' Serialises file appends, because watchSound can call logMsg from a worker thread while the
    ''' script thread logs too.
    ''' </summary>
    Private ReadOnly logLock As New Object

    ''' <summary>
    ''' Passes the arguments in order to the native call and discards any result.
    ''' </summary>
    Private Sub nat(h As Hash, ParamArray a As InputArgument())
        [Function].Call(h, a)
    End Sub

    ''' <summary>
    ''' The same wrapper, returning the native's result converted to T.
    ''' </summary>
    Private Function nat(Of T)(h As Hash, ParamArray a As InputArgument()) As T
        Return [Function].Call(Of T)(h, a)
    End Function

#Region "Animation"
    ' Requests a dictionary and waits for it at most ms.
    Private Sub loadAnimDict(dict As String, ms As Integer)
        ' The name is recorded before the load finishes, so it stays in the list even if the wait
        ' below gives up.
        If Not animDicts.Contains(dict) Then animDicts.Add(dict)
        nat(Hash.REQUEST_ANIM_DICT, dict)
        Dim t As Date = Now
        ' Polls once per game frame until the dictionary is loaded or ms have passed. On timeout
        ' it returns without an error, so the following play may find the dictionary not yet
        ' ready.
        While Not nat(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) AndAlso Now.Subtract(t).TotalMilliseconds < ms
            ' Yields one frame to the game, which is how the load can progress while this loop
            ' waits. It must therefore run on the script thread.
            Script.Wait(0)
        End While
    End Sub

    ''' <summary>
    ''' Stores the name in the caller's structure and waits up to 1000 ms for the dictionary.
    ''' </summary>
    Public Sub checkAnimSetLoaded(ByRef d As TAnimDict, name As String)
        d.dict = name
        loadAnimDict(name, 1000)
    End Sub

    Public Sub anim_playPedAnim(ped As Ped, dict As String, name As String, blend As Double, flags As animFlags, Optional lockPos As Boolean = False)
        lastAnimPlay = Now
        ' The blend value is used for blending in and, negated, for blending out. For example,
        ' blend 8 gives 8 and -8. Duration is -1, and lockPos is passed to all three lock
        ' arguments.
        nat(Hash.TASK_PLAY_ANIM, ped, dict, name, blend, -blend, -1, CInt(flags), 0.0, lockPos, lockPos, lockPos)
    End Sub

    ''' <summary>
    ''' The same call for the player character.
    ''' </summary>
    Public Sub anim_playPedAnim(dict As String, name As String, blend As Double, flags As animFlags, Optional lockPos As Boolean = False)
        anim_playPedAnim(Game.Player.Character, dict, name, blend, flags, lockPos)
    End Sub

    ''' <summary>
    ''' Waits up to 500 ms for the dictionary before starting the task. TMeleeAttack.attack uses
    ''' this path.
    ''' </summary>
    Public Sub anim_playPedAnimSecure(ped As Ped, dict As String, name As String, blend As Double, flags As animFlags, Optional lockPos As Boolean = False)
        loadAnimDict(dict, 500)
        anim_playPedAnim(ped, dict, name, blend, flags, lockPos)
    End Sub

    Public Sub anim_stopPedAnim(ped As Ped, dict As String, name As String, blend As Double)
        ' blend sets how fast the clip fades out as it stops.
        nat(Hash.STOP_ANIM_TASK, ped, dict, name, blend)
    End Sub

    Public Sub anim_stopPedAnim(dict As String, name As String, blend As Double)
        anim_stopPedAnim(Game.Player.Character, dict, name, blend)
    End Sub

    ' Playing, and not past the phase maxTime (1 = anywhere).
    Public Function anim_isPlayingPedAnim(ped As Ped, dict As String, name As String, maxTime As Double) As Boolean
        ' Both conditions must hold. For example, with maxTime 0.4 a clip at phase 0.6 returns
        ' False even though it is playing.
        Return nat(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, name, 3) AndAlso anim_getAnimTime(ped, dict, name) <= maxTime
    End Function

    Public Function anim_isPlayingPedAnim(dict As String, name As String, maxTime As Double) As Boolean
        Return anim_isPlayingPedAnim(Game.Player.Character, dict, name, maxTime)
    End Function

    Public Function anim_getAnimTime(ped As Ped, dict As String, name As String) As Double
        ' The game returns a Single phase, which is widened to Double.
        Return nat(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name)
    End Function

    Public Function anim_getAnimTime(dict As String, name As String) As Double
        Return anim_getAnimTime(Game.Player.Character, dict, name)
    End Function

    Public Sub anim_setAnimTime(ped As Ped, dict As String, name As String, time As Double)
        ' Jumps the clip to a phase. TMeleeAttack uses this to start a move partway through its
        ' clip.
        nat(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name, time)
    End Sub

    Public Sub anim_setAnimTime(dict As String, name As String, time As Double)
        anim_setAnimTime(Game.Player.Character, dict, name, time)
    End Sub

    Public Sub anim_setAnimSpeed(ped As Ped, dict As String, name As String, speed As Double)
        ' Changes the playback rate of a clip that is already playing.
        nat(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, name, speed)
    End Sub

    Public Sub anim_setAnimSpeed(dict As String, name As String, speed As Double)
        anim_setAnimSpeed(Game.Player.Character, dict, name, speed)
    End Sub

    ''' <summary>
    ''' Milliseconds since the last play on any ped. Before the first play, lastAnimPlay holds the
    ''' Date default, so the result is very large.
    ''' </summary>
    Public Function timeSinceLastAnimPlay() As Double
        Return Now.Subtract(lastAnimPlay).TotalMilliseconds
    End Function
#End Region

#Region "Effects and drawing"
    Public Sub ptfx_requestAsset(asset As String)
        If Not ptfxAssets.Contains(asset) Then ptfxAssets.Add(asset)
        ' The asset is requested on every call. The list only stops it from being recorded twice.
        nat(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub

    Private Sub useAsset(asset As String)
        ' Requests the asset if it is missing but does not wait for it.
        If Not nat(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, asset) Then ptfx_requestAsset(asset)
        ' This setting applies to the next particle start only, so it must come immediately before
        ' each start call below.
        nat(Hash._SET_PTFX_ASSET_NEXT_CALL, asset)
    End Sub

    Public Function ptfx_startOnEntity(ent As Entity, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double) As Integer
        useAsset(asset)
        ' The looped handle is returned so the caller can recolour, rescale or stop it. TBoneTrail
        ' treats -1 as no effect. The three False values are the axis-flip arguments.
        Return nat(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, fx, ent, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Function

    Public Function ptfx_startOnPedBone(ped As Entity, bone As Integer, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double) As Integer
        useAsset(asset)
        ' The bone value is passed through unchanged, after the rotation and before the scale.
        Return nat(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, fx, ped, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, bone, scale, False, False, False)
    End Function

    Public Sub ptfx_triggerOnEntity(ent As Entity, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double)
        useAsset(asset)
        ' A one-shot effect, so no handle is kept or returned.
        nat(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fx, ent, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Sub

    Public Sub ptfx_triggerOnPedBone(ped As Entity, bone As Integer, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double)
        useAsset(asset)
        nat(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fx, ped, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, bone, scale, False, False, False)
    End Sub

    Public Sub ptfx_setColor(handle As Integer, r As Double, g As Double, b As Double)
        ' The channels go to the game unchanged. TBoneTrail divides its 0–255 colours by 255
        ' before calling.
        nat(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, r, g, b, False)
    End Sub

    Public Sub ptfx_stop(handle As Integer)
        ' -1 is the no-effect value held by callers, so stopping an effect that was never started
        ' does nothing.
        If handle <> -1 Then nat(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
    End Sub

    Public Sub draw3dLine(a As Vector3, b As Vector3, r As Integer, g As Integer, bl As Integer, alpha As Integer)
        ' alpha is an Integer, so a Double passed by a caller is rounded on the way in.
        nat(Hash.DRAW_LINE, a.X, a.Y, a.Z, b.X, b.Y, b.Z, r, g, bl, alpha)
    End Sub

    ' A jagged ray of `segments` pieces, each inner point moved up to `jitter` at random; `width` is
    ' filled with parallel lines 0.002 apart (at most 10); whiteCore draws the middle line white.
    Public Sub drawRays(p1 As Vector3, p2 As Vector3, segments As Integer, jitter As Double, whiteCore As Boolean, r As Integer, g As Integer, b As Integer, alpha As Integer, width As Double)
        ' The array has segments + 1 points, both endpoints included.
        Dim pts(segments) As Vector3
        For i As Integer = 0 To segments
            ' Linear spacing. For example, with segments 4 the points sit at 0, 0.25, 0.5, 0.75
            ' and 1 of the way from p1 to p2.
            pts(i) = p1 + (p2 - p1) * (i / segments)
            ' Only the inner points are jittered, so the ray always starts exactly at p1 and ends
            ' exactly at p2.
            If i > 0 AndAlso i < segments Then pts(i) += New Vector3(rndOff(jitter), rndOff(jitter), rndOff(jitter))
        Next
        ' The line count is clamped to 1..10. For example, width 0.01 gives 5 lines, 0.05 gives
        ' 25, clamped to 10, and 0 gives 1.
        Dim n As Integer = System.Math.Max(1, System.Math.Min(10, CInt(width / 0.002)))
        For j As Integer = 0 To n - 1
            Dim up As Vector3 = Vector3.WorldUp * (0.002F * j)
            ' The middle line is chosen by integer division. With n 5, line j 2 is white. With n
            ' 4, line j 2 is also white.
            Dim white As Boolean = whiteCore AndAlso j = n \ 2
            For i As Integer = 0 To segments - 1
                If white Then draw3dLine(pts(i) + up, pts(i + 1) + up, 255, 255, 255, alpha) Else draw3dLine(pts(i) + up, pts(i + 1) + up, r, g, b, alpha)
            Next
        Next
    End Sub

    ''' <summary>
    ''' One shared generator for the module, so that calls made within the same instant still get
    ''' different values.
    ''' </summary>
    Private ReadOnly rnd As New Random()
    Private Function rndOff(max As Double) As Double
        ' Uniform in -max..max. For example, with max 0.1 and NextDouble 0.75, the result is 0.05.
        Return (rnd.NextDouble() * 2 - 1) * max
    End Function

    ' Text at screen x/y (0..1) on a dark box that fits it; scale sizes both.
    Public Sub drawTextWithRect(text As String, x As Double, y As Double, Optional scale As Double = 1)
        ' The width is estimated from the character count. For example, "Hello" at scale 1 gives 5
        ' × 0.0052 + 0.006 = 0.032 wide and 0.028 high.
        Dim w As Double = text.Length * 0.0052 * scale + 0.006, h As Double = 0.028 * scale
        ' DRAW_RECT takes the centre of the box, so half the width and height are added to the
        ' top-left point. Alpha 150 makes the box partly see-through.
        nat(Hash.DRAW_RECT, x + w / 2, y + h / 2, w, h, 0, 0, 0, 150, False)
        nat(Hash.SET_TEXT_FONT, 0)
        nat(Hash.SET_TEXT_SCALE, 0.0, 0.35 * scale)
        nat(Hash.SET_TEXT_COLOUR, 255, 255, 255, 255)
        ' The STRING entry with one text component is the game's way to draw arbitrary text.
        nat(Hash._SET_TEXT_ENTRY, "STRING")
        nat(Hash._ADD_TEXT_COMPONENT_STRING, text)
        ' The 0.003 inset is half of the 0.006 padding added to the box width.
        nat(Hash._DRAW_TEXT, x + 0.003, y)
    End Sub
#End Region

#Region "Math"
    Public Function DegreeToRadian(deg As Double) As Double
        Return deg * System.Math.PI / 180
    End Function

    ' Heading in degrees, 0 = north (+Y), counter-clockwise.
    Public Function HeadingToDirection(heading As Double) As Vector3
        Dim h As Double = DegreeToRadian(heading)
        ' Heading 0 gives (0, 1, 0). Heading 90 gives (-1, 0, 0), which is west, because angles
        ' turn counter-clockwise.
        Return New Vector3(-System.Math.Sin(h), System.Math.Cos(h), 0)
    End Function

    Public Function directionToHeading(dir As Vector3) As Double
        ' The inverse of HeadingToDirection. For example, (-1, 0, 0) gives 90, and (1, 0, 0) gives
        ' -90, which wraps to 270.
        Dim h As Double = -System.Math.Atan2(dir.X, dir.Y) * 180 / System.Math.PI
        If h < 0 Then h += 360
        Return h
    End Function

    ' Rotation in degrees: X pitch, Z yaw.
    Public Function RotationToDirection(rot As Vector3) As Vector3
        Dim x As Double = DegreeToRadian(rot.X), z As Double = DegreeToRadian(rot.Z)
        ' The horizontal part shrinks by the cosine of the pitch, so the result is a unit vector.
        ' For example, rotation (0, 0, 90) gives (-1, 0, 0), and pitch 90 gives (0, 0, 1).
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(-System.Math.Sin(z) * c, System.Math.Cos(z) * c, System.Math.Sin(x))
    End Function

    Public Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        ' Pitch compares the height with the horizontal length. The yaw below uses the same
        ' formula as directionToHeading but is left in -180..180, and roll goes into the Y
        ' component.
        Dim pitch As Double = System.Math.Atan2(dir.Z, System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)) * 180 / System.Math.PI
        Return New Vector3(pitch, roll, -System.Math.Atan2(dir.X, dir.Y) * 180 / System.Math.PI)
    End Function

    ' h1 - h2 in -180..180.
    Public Function headingDiff(h1 As Double, h2 As Double) As Double
        ' VB's Mod keeps the sign of h1 - h2. For example, 10 and 350 give -340, which becomes 20.
        ' With the order swapped, 340 becomes -20.
        Dim d As Double = (h1 - h2) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function
#End Region

#Region "Sound"
    Public Sub getSoundID(ByRef id As Integer)
        ' The new id is written into the caller's variable. The caller then owns it and must
        ' release it.
        id = nat(Of Integer)(Hash.GET_SOUND_ID)
    End Sub

    ' id -1 plays on a fresh id, released once finished.
    Public Sub playSoundFromEntity(id As Integer, name As String, ent As Entity, ref As String)
        ' Walks backwards so RemoveAt does not skip the next entry. The sweep only runs when this
        ' method is called.
        For i As Integer = oneShotSounds.Count - 1 To 0 Step -1
            If nat(Of Boolean)(Hash.HAS_SOUND_FINISHED, oneShotSounds(i)) Then
                nat(Hash.RELEASE_SOUND_ID, oneShotSounds(i))
                oneShotSounds.RemoveAt(i)
            End If
        Next
        ' Ids passed in by a caller are never added here, so their release stays with the caller.
        If id = -1 Then
            getSoundID(id)
            oneShotSounds.Add(id)
        End If
        nat(Hash.PLAY_SOUND_FROM_ENTITY, id, name, ent, ref, False, 0)
    End Sub

    Public Sub stopSound(id As Integer)
        ' Ignores -1, the same no-sound value used by playSoundFromEntity.
        If id <> -1 Then nat(Hash.STOP_SOUND, id)
    End Sub

    ' Plays a WAV with NAudio, its volume falling with the distance from the gameplay camera to 0 at
    ' maxDist; it stops after maxMs with a fade of fadeMs. background watches it on a worker thread.
    Public Sub play3DSound(file As String, pos As Vector3, Optional looped As Boolean = False, Optional background As Boolean = True,
                           Optional volume As Double = 1, Optional maxDist As Double = 25, Optional maxMs As Integer = 10000, Optional fadeMs As Integer = 100)
        ' The volume is computed once, from the camera position at the start. For example, volume
        ' 1 at distance 10 with maxDist 25 gives 0.6, and any distance of 25 or more gives 0.
        Dim vol As Single = volume * System.Math.Max(0, 1 - GameplayCamera.Position.DistanceTo(pos) / maxDist)
        Dim reader As AudioFileReader = Nothing, wo As WaveOutEvent
        Try
            reader = New AudioFileReader(file)
            reader.Volume = vol
            wo = New WaveOutEvent()
            wo.Init(reader)
            wo.Play()
        Catch ex As Exception
            ' On a failure the reader is disposed here and the method returns before any watcher
            ' starts.
            If reader IsNot Nothing Then reader.Dispose()
            logMsg("Error playing " & file & ": " & ex.Message, True, True, False)
            Return
        End Try
        If background Then
            ' From here on, only the watcher touches reader and wo. It logs through logMsg, whose
            ' lock covers the file.
            Threading.Tasks.Task.Run(Sub() watchSound(reader, wo, vol, looped, maxMs, fadeMs))
        Else
            ' Runs on the calling thread, blocking it with Thread.Sleep for up to maxMs plus
            ' fadeMs.
            watchSound(reader, wo, vol, looped, maxMs, fadeMs)
        End If
    End Sub

    Private Sub watchSound(reader As AudioFileReader, wo As WaveOutEvent, vol As Single, looped As Boolean, maxMs As Integer, fadeMs As Integer)
        Try
            Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            ' Polls every 10 ms. A looped sound is rewound and restarted whenever it stops. A
            ' non-looped sound ends the wait as soon as it stops.
            Do While sw.ElapsedMilliseconds < maxMs
                If wo.PlaybackState = PlaybackState.Stopped Then
                    If Not looped Then Exit Do
                    reader.Position = 0
                    wo.Play()
                End If
                Threading.Thread.Sleep(10)
            Loop
            ' Fades in 10 ms steps. For example, fadeMs 100 gives 10 steps at 1.0, 0.9 … 0.1 of
            ' vol. A fadeMs below 10 gives no steps.
            For i As Integer = fadeMs \ 10 To 1 Step -1
                ' A sound that already stopped skips the fade.
                If wo.PlaybackState <> PlaybackState.Playing Then Exit For
                reader.Volume = vol * i * 10 / fadeMs
                Threading.Thread.Sleep(10)
            Next
            ' Playback and the file reader are released only here, once waiting and fading are
            ' over.
            wo.Stop()
            wo.Dispose()
            reader.Dispose()
        Catch ex As Exception
            logMsg("Error playing sound: " & ex.Message, True, True, False)
        End Try
    End Sub

    Public Sub playPainSound(ped As Entity, pain As TPainType)
        ' The pain id goes to PLAY_PAIN as an integer. Non-ped entities are ignored.
        If isPed(ped) Then nat(Hash.PLAY_PAIN, ped, CInt(pain), 0, 0)
    End Sub

    ' PLAY_PAIN 8: the long scream (on fire).
    Public Sub playScream(ped As Entity)
        ' Peds that are not human are skipped as well as non-peds.
        If isPed(ped) AndAlso nat(Of Boolean)(Hash.IS_PED_HUMAN, ped) Then nat(Hash.PLAY_PAIN, ped, 8, 0, 0)
    End Sub
#End Region

#Region "Input"
    ' Read through a disable (the IS_DISABLED_ natives read any control).
    Public Function isButtonPressed(c As controls) As Boolean
        Return nat(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c))
    End Function

    Public Function isButtonJustPressed(c As controls) As Boolean
        ' True only on the frame the press begins, unlike isButtonPressed.
        Return nat(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function

    ' Disabling lasts for the current frame, as in the game.
    Public Sub toggleControl(c As controls, enable As Boolean)
        ' Because a disable lasts one frame, callers must repeat it on every tick they want the
        ' control off.
        If enable Then nat(Hash.ENABLE_CONTROL_ACTION, 0, CInt(c), True) Else nat(Hash.DISABLE_CONTROL_ACTION, 0, CInt(c), True)
    End Sub

    Public Sub toggleCameraControls(enable As Boolean)
        ' Turns both look axes on or off together.
        toggleControl(controls.INPUT_LOOK_LR, enable)
        toggleControl(controls.INPUT_LOOK_UD, enable)
    End Sub

    ''' <summary>
    ''' The movement controls that disableControls and enableControls switch together.
    ''' </summary>
    Private ReadOnly moveControls As controls() = {controls.INPUT_SPRINT, controls.INPUT_JUMP, controls.INPUT_MOVE_LR, controls.INPUT_MOVE_UD,
        controls.INPUT_MOVE_UP_ONLY, controls.INPUT_MOVE_DOWN_ONLY, controls.INPUT_MOVE_LEFT_ONLY, controls.INPUT_MOVE_RIGHT_ONLY}

    Public Sub disableControls()
        For Each c In moveControls
            ' Lasts one frame like any disable, so call this every tick while movement should stay
            ' locked.
            toggleControl(c, False)
        Next
    End Sub

    Public Sub enableControls()
        For Each c In moveControls
            toggleControl(c, True)
        Next
    End Sub

    Public Function usingController() As Boolean
        ' The native is queried with 2, and its answer is negated to mean controller input.
        Return Not nat(Of Boolean)(Hash._GET_LAST_INPUT_METHOD, 2)
    End Function

    ' This frame's look movement (read through a disable): mouse ×1000, stick ×100.
    Public Function getMouseChange_X(Optional controller As Boolean = False) As Double
        ' For example, a mouse reading of 0.01 becomes 10, and a stick reading of 0.5 becomes 50.
        Return nat(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, CInt(controls.INPUT_LOOK_LR)) * If(controller, 100, 1000)
    End Function

    Public Function getMouseChange_Y(Optional controller As Boolean = False) As Double
        Return nat(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, CInt(controls.INPUT_LOOK_UD)) * If(controller, 100, 1000)
    End Function

    Public Function _iskeyPressed(key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function
#End Region

#Region "Entities and world"
    Public Function Exists(ent As Entity) As Boolean
        Return Entity.Exists(ent)
    End Function

    Public Function isPed(ent As Entity) As Boolean
        ' TypeOf is False for Nothing, so a null ent returns False before Exists is reached.
        Return TypeOf ent Is Ped AndAlso Exists(ent)
    End Function

    Public Function isVehicle(ent As Entity) As Boolean
        Return TypeOf ent Is Vehicle AndAlso Exists(ent)
    End Function

    ' anyPlayer: any player ped; else only this game's player character.
    Public Function isPlayer(ent As Entity, Optional anyPlayer As Boolean = False) As Boolean
        If Not isPed(ent) Then Return False
        If anyPlayer Then Return nat(Of Boolean)(Hash.IS_PED_A_PLAYER, ent)
        ' The player check is done by comparing handles.
        Return ent.Handle = Game.Player.Character.Handle
    End Function

    Public Function isCop(ped As Entity) As Boolean
        If Not isPed(ped) Then Return False
        Dim t As Integer = nat(Of Integer)(Hash.GET_PED_TYPE, ped)
        ' Only ped types 6 and 27 count. Anything that is not a ped returns False above.
        Return t = 6 OrElse t = 27
    End Function

    ' Height of the entity's bottom above what lies below (a ped's position is 1 m above its feet).
    Private Function bottomZ(ent As Entity) As Double
        ' Vehicles and other entities use their position as it is.
        Return ent.Position.Z - If(isPed(ent), 1, 0)
    End Function

    Public Function isEntInAir(ent As Entity, Optional height As Double = 1) As Boolean
        ' For example, a ped at Z 12 over ground at 10 has its bottom at 11, and 1 is not > 1, so
        ' the result is False. With height 0.5 it is True.
        Return bottomZ(ent) - getGroundPos(ent.Position).Z > height
    End Function

    ' Water below the entity, within height of it (height < 0: any height).
    Public Function isEntOverWater(ent As Entity, Optional height As Double = -1) As Boolean
        Dim w As Single = getWaterHeight(ent.Position)
        ' -666 means no water, and water lying below the ground is ignored.
        If w = -666 OrElse w < getGroundPos(ent.Position).Z Then Return False
        ' For example, with height 2, a ped bottom 1.5 above the water is over it, while one 3
        ' above is not.
        Return height < 0 OrElse bottomZ(ent) - w < height
    End Function

    Public Function getGroundPos(pos As Vector3) As Vector3
        Dim z As New OutputArgument()
        ' The ground is looked up from the given position, and only its Z replaces pos.Z.
        nat(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, z, False, False)
        Return New Vector3(pos.X, pos.Y, z.GetResult(Of Single)())
    End Function

    ' -666 where there is no water.
    Public Function getWaterHeight(pos As Vector3) As Single
        Dim h As New OutputArgument()
        If nat(Of Boolean)(Hash.GET_WATER_HEIGHT, pos.X, pos.Y, pos.Z, h) Then Return h.GetResult(Of Single)()
        ' A sentinel that callers such as isEntOverWater compare against.
        Return -666
    End Function

    Public Function isEntAttachedToAnyPed(ent As Entity) As Boolean
        Return nat(Of Boolean)(Hash.IS_ENTITY_ATTACHED_TO_ANY_PED, ent)
    End Function

    Public Function isEntAttachedToAnyVehicle(ent As Entity) As Boolean
        Return nat(Of Boolean)(Hash.IS_ENTITY_ATTACHED_TO_ANY_VEHICLE, ent)
    End Function

    Public Function isEntAttachedToAnyObject(ent As Entity) As Boolean
        Return nat(Of Boolean)(Hash.IS_ENTITY_ATTACHED_TO_ANY_OBJECT, ent)
    End Function

    ' Attaches ent to target's bone: boneIndex if given, else the ped bone id boneId, else the root.
    Public Sub attachEntToEnt(ent As Entity, target As Entity, boneId As Integer, boneIdx As Integer, off As Vector3, rot As Vector3,
                              p9 As Boolean, softPinning As Boolean, collision As Boolean, pedFlag As Boolean, fixedRot As Boolean)
        ' A non-zero boneIdx wins. Only when it is 0 and boneId is given is the index looked up
        ' from the ped bone id.
        If boneIdx = 0 AndAlso boneId <> 0 Then boneIdx = boneIndex(target, boneId)
        ' 2 is passed as the rotation order. The flag arguments go through unchanged.
        nat(Hash.ATTACH_ENTITY_TO_ENTITY, ent, target, boneIdx, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, p9, softPinning, collision, pedFlag, 2, fixedRot, 0)
    End Sub

    Private Function boneIndex(ped As Entity, boneId As Integer) As Integer
        Return nat(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    Public Sub setCollision(ent As Entity, toggle As Boolean, keepPhysics As Boolean)
        nat(Hash.SET_ENTITY_COLLISION, ent, toggle, keepPhysics)
    End Sub

    Public Sub setEntityProofs(ent As Entity, bullet As Boolean, fire As Boolean, explosion As Boolean, collision As Boolean, melee As Boolean,
                               steam As Boolean, p7 As Boolean, water As Boolean)
        nat(Hash.SET_ENTITY_PROOFS, ent, bullet, fire, explosion, collision, melee, steam, p7, water)
    End Sub

    Public Sub setPedToRagdoll(ped As Entity, time1 As Integer, time2 As Integer, type As Integer, p4 As Boolean, p5 As Boolean, p6 As Boolean)
        nat(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, type, p4, p5, p6)
    End Sub

    ' Keeps ped from ragdolling for ms (avoidRagdollTick); clearRagdoll also stands it up now.
    Public Sub avoidRagdoll(ped As Ped, ms As Integer, Optional clearRagdoll As Boolean = False)
        ' The handle is the key, so calling again replaces the end time instead of adding one.
        noRagdollUntil(ped.Handle) = Now.AddMilliseconds(ms)
        nat(Hash.SET_PED_CAN_RAGDOLL, ped, False)
        If clearRagdoll AndAlso ped.IsRagdoll Then ped.Task.ClearAllImmediately()
    End Sub

    Public Sub avoidRagdollTick()
        ' Iterates a copy of the keys, because expired entries are removed inside the loop.
        For Each h In New List(Of Integer)(noRagdollUntil.Keys)
            Dim keep As Boolean = Now < noRagdollUntil(h)
            If Not keep Then noRagdollUntil.Remove(h)
            ' While an entry is still active, ragdolling is switched off again on every tick. On
            ' expiry it is switched back on once and the entry is gone. This needs a call every
            ' tick.
            nat(Hash.SET_PED_CAN_RAGDOLL, h, Not keep)
        Next
    End Sub

    Public Sub allowRagdoll(ped As Ped)
        ' Clears the entry first, so the next avoidRagdollTick cannot switch ragdolling off again.
        noRagdollUntil.Remove(ped.Handle)
        nat(Hash.SET_PED_CAN_RAGDOLL, ped, True)
    End Sub

    Public Sub damagePed(ped As Entity, amount As Double, Optional mult As Double = 1)
        ' The amount is converted with CInt. For example, 100 × 1.5 gives 150, and 12.5 rounds to
        ' 12. Non-peds, including vehicles, take no damage.
        If isPed(ped) Then nat(Hash.APPLY_DAMAGE_TO_PED, ped, CInt(amount * mult), False, 0, WeaponHash.Unarmed)
    End Sub

    Public Sub applyPedBloodDamage(ped As Entity, pack As String)
        If isPed(ped) Then nat(Hash.APPLY_PED_DAMAGE_PACK, ped, pack, 0.0, 1.0)
    End Sub

    ' Every occupant but except bails out, holding weapon.
    Public Sub evadePassengers(veh As Entity, Optional except As Ped = Nothing, Optional weapon As WeaponHash = WeaponHash.Unarmed)
        If Not isVehicle(veh) Then Return
        ' Seats -1 through 6 are checked, with -1 as the driver's seat.
        For seat As Integer = -1 To 6
            Dim p As Ped = CType(veh, Vehicle).GetPedOnSeat(CType(seat, VehicleSeat))
            If Exists(p) AndAlso (except Is Nothing OrElse p.Handle <> except.Handle) Then
                ' The weapon is given with 0 ammo and equipped before the leave task starts.
                p.Weapons.Give(weapon, 0, True, True)
                nat(Hash.TASK_LEAVE_VEHICLE, p, veh, 4096)
            End If
        Next
    End Sub

    ' loadAsset requests the weapon's asset when it is not loaded.
    Public Sub fireSingleBullet(from As Vector3, target As Vector3, owner As Ped, damage As Integer, speed As Double, weapon As Integer,
                                p7 As Boolean, audible As Boolean, invisible As Boolean, Optional loadAsset As Boolean = True)
        If loadAsset AndAlso Not nat(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, weapon) Then nat(Hash.REQUEST_WEAPON_ASSET, weapon, 31, 0)
        ' A Nothing owner is sent as handle 0. The weapon request above does not wait, so the
        ' asset may still be loading when the bullet fires.
        nat(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, from.X, from.Y, from.Z, target.X, target.Y, target.Z, damage, p7, weapon,
            If(owner Is Nothing, 0, owner.Handle), audible, invisible, speed)
    End Sub

    Public Function getHashKey(s As String) As Integer
        Return nat(Of Integer)(Hash.GET_HASH_KEY, s)
    End Function

    Public Function getEntityBoneIndexByName(ent As Entity, name As String) As Integer
        Return nat(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, ent, name)
    End Function

    ' Vector3.Zero for an unknown bone.
    Public Function getEntityBoneCoord(ent As Entity, index As Integer) As Vector3
        ' Guards against -1, which the by-name overload passes on when the bone name is not found.
        If index = -1 Then Return Vector3.Zero
        Return nat(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, ent, index)
    End Function

    Public Function getEntityBoneCoord(ent As Entity, boneName As String) As Vector3
        Return getEntityBoneCoord(ent, getEntityBoneIndexByName(ent, boneName))
    End Function

    ' A spawn point out of view: dist behind the camera, height up.
    Public Function getCreationPos(dist As Double, height As Double) As Vector3
        ' For example, with the camera looking north, dist 10 and height 2 give a point 10 south
        ' of the player and 2 up.
        Return Game.Player.Character.Position - GameplayCamera.Direction * dist + Vector3.WorldUp * height
    End Function

    ' Fills the list getTargetedEntity picks from.
    Public Sub reloadEntitiesAround(center As Entity, radius As Double, peds As Boolean, vehicles As Boolean)
        ' The list is emptied first, so entities from the last reload do not linger.
        entsAround.Clear()
        If peds Then entsAround.AddRange(World.GetNearbyPeds(center.Position, radius))
        If vehicles Then entsAround.AddRange(World.GetNearbyVehicles(center.Position, radius))
    End Sub

    ' The nearest entity (of those reloaded) within radius of the camera's aim line, in front.
    Public Function getTargetedEntity(Optional source As Ped = Nothing, Optional radius As Double = 2, Optional peds As Boolean = True,
                                      Optional vehicles As Boolean = True, Optional aliveOnly As Boolean = True, Optional ignore As Entity = Nothing) As Entity
        If source Is Nothing Then source = Game.Player.Character
        Dim cam As Vector3 = GameplayCamera.Position, dir As Vector3 = GameplayCamera.Direction
        Dim best As Entity = Nothing, bestDist As Double = Double.MaxValue
        For Each e In entsAround
            ' The source and the ignored entity are excluded by handle, along with anything that
            ' no longer exists.
            If Not Exists(e) OrElse e.Handle = source.Handle OrElse (ignore IsNot Nothing AndAlso e.Handle = ignore.Handle) Then Continue For
            If (isPed(e) AndAlso Not peds) OrElse (isVehicle(e) AndAlso Not vehicles) OrElse (aliveOnly AndAlso e.IsDead) Then Continue For
            Dim v As Vector3 = e.Position - cam
            ' The dot product gives the distance along the aim line, which assumes a unit camera
            ' direction. Anything at 0 or below is behind the camera.
            Dim along As Double = v.X * dir.X + v.Y * dir.Y + v.Z * dir.Z
            ' Measures how far the entity lies from its nearest point on the aim line. For
            ' example, with radius 2, an entity 3 to the side is skipped.
            If along <= 0 OrElse (cam + dir * along).DistanceTo(e.Position) > radius Then Continue For
            ' Among the entities that pass, the one nearest the source wins, not the one nearest
            ' the aim line.
            Dim d As Double = source.Position.DistanceTo(e.Position)
            If d < bestDist Then best = e : bestDist = d
        Next
        Return best
    End Function

    Public Function realExplosionInArea(pos As Vector3, radius As Double) As Boolean
        ' -1 asks about explosions of any type.
        Return nat(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, radius)
    End Function

    Public Function entityListContains(list As IEnumerable(Of Entity), handle As Integer) As Boolean
        For Each e In list
            ' Nothing entries are skipped, so they never match.
            If e IsNot Nothing AndAlso e.Handle = handle Then Return True
        Next
        Return False
    End Function

    Public Function pedListContains(list As List(Of Ped), handle As Integer) As Boolean
        ' The Ped list is passed as IEnumerable(Of Entity), which works through interface
        ' covariance.
        Return entityListContains(list, handle)
    End Function
#End Region

#Region "Script"
    ' Appends to the log in the script's folder (toFile), with the time (withTime), and/or shows it (onScreen).
    Public Sub logMsg(text As String, Optional toFile As Boolean = True, Optional withTime As Boolean = True, Optional onScreen As Boolean = False)
        If withTime Then text = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text
        If toFile Then
            Try
                ' The folder is created inside the lock before each append, so the first write
                ' succeeds without any setup.
                SyncLock logLock
                    IO.Directory.CreateDirectory(scriptDir)
                    IO.File.AppendAllText(scriptDir & "log.txt", text & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End If
        ' The notification shows the text with the timestamp when withTime is set.
        If onScreen Then UI.Notify(text)
    End Sub

    Public Function getScriptname() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    ' Requests again every anim dictionary and effect asset the game has streamed out, so later
    ' plays never wait on a load.
    Public Sub avoidEternalLoading()
        For Each d In animDicts
            ' Only what the game reports as unloaded is requested again, and nothing waits here.
            If Not nat(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, d) Then nat(Hash.REQUEST_ANIM_DICT, d)
        Next
        For Each a In ptfxAssets
            If Not nat(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, a) Then nat(Hash.REQUEST_NAMED_PTFX_ASSET, a)
        Next
    End Sub

    Public Sub resetTimeOut()
        timeOutStart = Now
    End Sub

    Public Function timedOut(ms As Integer) As Boolean
        ' For example, after resetTimeOut, timedOut(500) becomes True once more than 500 ms have
        ' passed.
        Return Now.Subtract(timeOutStart).TotalMilliseconds > ms
    End Function
#End Region

#Region "Melee"
    ''' <summary>
    ''' Callers add their attacks here. Ended attacks stay in the list and do nothing on their
    ''' ticks.
    ''' </summary>
    Public meleeAttacks As New List(Of TMeleeAttack)
    Public meleeAttacksVictims As New List(Of TVictim)

    Public Sub meleeAttacksTick()
        ' An attack's tick can add victims through hit. It does not change this list, so For Each
        ' is safe here.
        For Each a In meleeAttacks
            a.tick()
        Next
        ' Walks backwards so RemoveAt is safe. Victims added by the hits above get their first
        ' tick during this same call.
        For i As Integer = meleeAttacksVictims.Count - 1 To 0 Step -1
            If Not meleeAttacksVictims(i).tick() Then meleeAttacksVictims.RemoveAt(i)
        Next
    End Sub

    ' An entity kept flying along flightDir at desiredSpeed for timeKeepForce ms (at least one frame).
    Public Class TVictim
        Public flightDir As Vector3
        Public desiredSpeed As Double = 10
        ''' <summary>
        ''' Milliseconds counted from construction, not from the first tick.
        ''' </summary>
        Public timeKeepForce As Integer = 100
        Public bSpawnBlood As Boolean = True
        Public bPlayPedMeshSound As Boolean = True
        Public bPlayVehCrashSound As Boolean = True
        Private ReadOnly ent As Entity
        Private ReadOnly started As Date = Now
        Private bStarted As Boolean

        Public Sub New(e As Entity)
            ent = e
        End Sub

        ' False once done.
        Friend Function tick() As Boolean
            ' Before the first tick bStarted is False, so the time test cannot end a victim that
            ' has not started.
            If Not Exists(ent) OrElse (bStarted AndAlso Now.Subtract(started).TotalMilliseconds > timeKeepForce) Then Return False
            If Not bStarted Then
                bStarted = True
                If isPed(ent) Then
                    ' The ragdoll lasts 1000 ms beyond the push. The player is never ragdolled.
                    If Not isPlayer(ent) Then setPedToRagdoll(ent, 1000 + timeKeepForce, 1000 + timeKeepForce, 0, True, True, False)
                    If bSpawnBlood Then applyPedBloodDamage(ent, "BigHitByVehicle")
                    If bPlayPedMeshSound Then playPainSound(ent, TPainType.pain_force)
                ElseIf isVehicle(ent) AndAlso bPlayVehCrashSound Then
                    playSoundFromEntity(-1, "Crash", ent, "DLC_HEIST_HACKING_SNAKE_SOUNDS")
                End If
            End If
            ' The velocity is set again on every tick, so the entity keeps this speed for the
            ' whole time instead of slowing.
            ent.Velocity = flightDir.Normalized * desiredSpeed
            Return True
        End Function
    End Class

    ' A melee move of user: anim in the dictionary of setAnimSet, played from startTime at playSpeed;
    ' at hitTime everything within radius in front is hit; ends at endTime (checked after timeOut ms).
    Public Class TMeleeAttack
        Public user As Ped
        Public anim As String
        Public startTime, hitTime, endTime As Double
        Public playSpeed As Double = 1
        ''' <summary>
        ''' hit() turns these three parts into a world direction.
        ''' </summary>
        Public hitDir As Vector3 'x right, y front, z up of the user
        Public hitForceCoef As Double = 1
        Public timeOut As Integer = 100
        Public extraAttackerPush As Double
        Public radius As Double = 1.5
        ''' <summary>
        ''' Starts True, so tick does nothing until attack is called.
        ''' </summary>
        Public bEnded As Boolean = True
        Private dict As String
        Private bHit As Boolean
        Private started As Date

        Public Sub New(u As Ped)
            user = u
        End Sub

        Public Sub setAnimSet(d As String)
            dict = d
            ' Requests the dictionary without waiting. attack later waits up to 500 ms through
            ' anim_playPedAnimSecure.
            nat(Hash.REQUEST_ANIM_DICT, d)
        End Sub

        ' Turns the user to target (or along dir), plays the move and pushes him forward until the hit.
        Public Sub attack(target As Entity, dir As Vector3)
            ' A target that exists overrides dir with the direction from the user to it.
            If Exists(target) Then dir = target.Position - user.Position
            ' A zero direction leaves the heading as it was.
            If dir <> Vector3.Zero Then user.Heading = directionToHeading(dir)
            anim_playPedAnimSecure(user, dict, anim, 8, animFlags.unk2_air)
            ' Time and speed are set after the play, so they apply to the clip just started.
            anim_setAnimTime(user, dict, anim, startTime)
            anim_setAnimSpeed(user, dict, anim, playSpeed)
            bHit = False
            bEnded = False
            started = Now
        End Sub

        Friend Sub tick()
            If bEnded Then Return
            If Not Exists(user) Then bEnded = True : Return
            ' The phase is read once and used for both the hit check and the end check.
            Dim t As Double = anim_getAnimTime(user, dict, anim)
            If Not bHit Then
                Dim v As Vector3 = HeadingToDirection(user.Heading) * extraAttackerPush
                v.Z = user.Velocity.Z
                ' The horizontal velocity is replaced by the forward push while the vertical part
                ' is kept. With extraAttackerPush 0 the user stops moving sideways until the hit.
                user.Velocity = v
                ' bHit makes this fire at most once per attack.
                If t >= hitTime Then hit()
            End If
            ' Ending needs timeOut to have passed first, which gives the clip time to start before
            ' the not-playing test can end the move.
            If Now.Subtract(started).TotalMilliseconds > timeOut AndAlso (t >= endTime OrElse Not anim_isPlayingPedAnim(user, dict, anim, 1)) Then
                anim_stopPedAnim(user, dict, anim, 2)
                bEnded = True
            End If
        End Sub

        Private Sub hit()
            bHit = True
            Dim fwd As Vector3 = HeadingToDirection(user.Heading)
            ' Heading minus 90 is the user's right. For example, at heading 0, hitDir (1, 2, 0)
            ' gives (1, 2, 0), one unit east plus two north.
            Dim dir As Vector3 = HeadingToDirection(user.Heading - 90) * hitDir.X + fwd * hitDir.Y + Vector3.WorldUp * hitDir.Z
            Dim ents As New List(Of Entity)(World.GetNearbyPeds(user.Position, radius))
            ents.AddRange(World.GetNearbyVehicles(user.Position, radius))
            For Each e In ents
                Dim v As Vector3 = e.Position - user.Position
                ' Only entities in the horizontal half in front of the user are hit. The user is
                ' excluded by handle.
                If e.Handle <> user.Handle AndAlso v.X * fwd.X + v.Y * fwd.Y > 0 Then
                    ' Vehicles are collected too, but damagePed only hurts peds.
                    damagePed(e, 100 * hitForceCoef)
                    ' For example, hitForceCoef 1 gives 100 damage and a flight at 25 for 150 ms,
                    ' while 2 gives 200 damage and a flight at 50.
                    meleeAttacksVictims.Add(New TVictim(e) With {.flightDir = dir, .desiredSpeed = 25 * hitForceCoef, .timeKeepForce = 150})
                End If
            Next
        End Sub
    End Class
#End Region

End Module
