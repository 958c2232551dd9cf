' Tracks peds that fight the player and draws lightning trails on the player's bones. A
' TTrackedPed is built for a ped. If the ped exists, is in combat with the player and is not the
' player, its existing entry is re-tasked, or else the ped is slowed, tasked and added to the
' shared trackedPeds list. remove gives the ped back a fight task against the player. A TBoneTrail
' registers itself in boneTrails and is driven by repeated tick calls, which draw faded line
' segments and keep up to four looped particle effects, while stopRay ends them and restarts the
' delay for the second pair.
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class TFlash
    Inherits Script

    Partial Private Class TTrackedPed

        ''' <summary>
        ''' Three early exits leave the ped untracked: the ped does not exist, it is not in combat
        ''' against the player, or it is the player. weapon is read before these checks, and ammo
        ''' only after them.
        ''' </summary>
        Sub New(ByVal pPed As Ped)
            ped = pPed
            If Not THelper.Exists(ped) Then Exit Sub
            weapon = ped.Weapons.Current
            If ped.IsInCombatAgainst(Game.Player.Character) Then
                If ped.Handle = Game.Player.Character.Handle Then Exit Sub
                ' A ped that is already tracked is only re-tasked and returns early, so it is
                ' never added to trackedPeds twice.
                For Each o As TTrackedPed In trackedPeds
                    Try
                        If THelper.Exists(o.ped) AndAlso o.ped.Handle = ped.Handle Then
                            o.taskIt()
                            Exit Sub
                        End If
                    Catch
                    End Try
                Next
                ' Ammo is recorded only for a newly tracked ped, not when an existing entry is
                ' re-tasked.
                ammo = weapon.Ammo
                taskIt()
                ' The move rate override of 0.25 is applied only on first tracking, so a re-tasked
                ' ped keeps whatever rate it already has.
                Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, ped, 0.25)
            Else
                Exit Sub
            End If
            ' This is reached only from the combat branch, after the duplicate search found no
            ' entry for this handle.
            trackedPeds.Add(Me)
        End Sub

        ''' <summary>
        ''' AlwaysKeepTask is cleared first, so a non-cop ped ends with it off. A cop aims for 2000
        ''' ms at a point 100 units along its facing direction and is only then told to keep the
        ''' task.
        ''' </summary>
        Public Sub taskIt()
            ped.AlwaysKeepTask = False
            If THelper.isCop(ped) Then
                Dim aimPoint As Vector3 = ped.Position + THelper.RotationToDirection(ped.Rotation) * 100
                Native.Function.Call(Hash.TASK_AIM_GUN_AT_COORD, ped, aimPoint.X, aimPoint.Y, aimPoint.Z, 2000, 0, 0)
                ped.AlwaysKeepTask = True
            End If
        End Sub

        ''' <summary>
        ''' Always takes the entry out of trackedPeds, even when restoring the fight task fails.
        ''' </summary>
        Public Sub remove()
            Try
                ped.Task.ClearAll()
                ped.Task.FightAgainst(Game.Player.Character)
            Catch
            End Try
            trackedPeds.Remove(Me)
        End Sub
    End Class

    ''' <summary>
    ''' One lightning trail attached to a player bone. Each instance adds itself to boneTrails.
    ''' </summary>
    Private Class TBoneTrail
        Public offsets As New List(Of Vector3)
        Public timerAlive As Date
        Public boneID As Integer
        Public boneOffset As Vector3 = Vector3.Zero
        ''' <summary>
        ''' These three initial values are replaced on construction, because resetTrail sets
        ''' lifeSpan, segmentCount and lineCount to 100, 5 and 5.
        ''' </summary>
        Dim lifeSpan As Int16 = 80
        Dim segmentCount As Int16 = 10
        Dim lineCount As Int16 = 10
        ''' <summary>
        ''' Each effect handle is -1 while no effect runs. tick starts an effect only from -1, and
        ''' stopRay sets the handle back to -1.
        ''' </summary>
        Dim fxTrail As Integer = -1
        Dim fxCore As Integer = -1
        Dim fxTrailDelayed As Integer = -1
        Dim fxCoreDelayed As Integer = -1
        ''' <summary>
        ''' Set at creation and by each stopRay, this is the start of the wait before the delayed
        ''' effects may begin.
        ''' </summary>
        Dim lastStopTime As Date

        Sub New(ByVal pBone As Integer, Optional pOffset As Vector3 = Nothing)
            offsets.Clear()
            timerAlive = Now
            boneID = pBone
            boneOffset = pOffset
            resetTrail()
            lastStopTime = Now()
            boneTrails.Add(Me)
        End Sub

        ''' <summary>
        ''' A path is used for at most lifeSpan ms (100). After that, resetTrail builds a new random
        ''' path, so no lines are drawn on that tick.
        ''' </summary>
        Public Sub tick()
            Dim thisLifeSpan As Double = Now.Subtract(timerAlive).TotalMilliseconds
            If thisLifeSpan > lifeSpan Then
                resetTrail()
            Else
                If Not bDisableSmallRayFX AndAlso Game.Player.Character.Velocity.Length > 5.0F Then
                    Dim Bpos As Vector3 = Game.Player.Character.GetBoneCoord(boneID, boneOffset)
                    Dim Epos As Vector3 = Game.Player.Character.GetOffsetInWorldCoords(offsets(0))
                    ' Alpha fades linearly with age. At 50 ms of a 100 ms life it is 150 × 0.5 =
                    ' 75, and it reaches 0 at the end of the life span.
                    Dim lineAlpha As Double = 150.0 * (1 - (thisLifeSpan / lifeSpan))
                    Dim k As Integer = lineCount
                    For i As Int16 = 0 To offsets.Count - 2
                        Bpos = Game.Player.Character.GetOffsetInWorldCoords(offsets(i))
                        Epos = Game.Player.Character.GetOffsetInWorldCoords(offsets(i + 1))
                        ' The value also falls along the path. With six offsets the divisor is 4,
                        ' so at lineAlpha 75 the values are 75, 56.25, 37.5, 18.75 and 0. This needs at
                        ' least three offsets.
                        Dim segmentAlpha As Double = lineAlpha * (1 - i / (offsets.Count - 2))
                        For j As Int16 = 1 To k
                            If Ceiling(lineCount / 2) = j Then
                                THelper.draw3dLine(Bpos + Vector3.WorldUp * 0.002F * j, Epos + Vector3.WorldUp * 0.002F * j, 255, 255, 255, segmentAlpha)
                            Else
                                THelper.draw3dLine(Bpos + Vector3.WorldUp * 0.002F * j, Epos + Vector3.WorldUp * 0.002F * j, rayColorR, rayColorG, rayColorB, segmentAlpha)
                            End If
                        Next
                        ' A dim light with alpha 50 and range 0.75 is placed at the start of each
                        ' segment.
                        World.DrawLightWithRange(Bpos, Color.FromArgb(50, rayColorR, rayColorG, rayColorB), 0.75, 1)
                    Next
                    k -= 1
                    If k < 1 Then k = 2
                End If
            End If
            If mRayMode <> TRayMode.disabled Then
                Dim coreBoost As Double = 2.0
                ' The main trail starts once and keeps running while its handle is set. Its colour
                ' channels are the ray colour mapped from 0–255 to 0–1.
                If fxTrail = -1 Then
                    fxTrail = THelper.ptfx_startOnPedBone(Game.Player.Character, boneID, "scr_tennis_ball_trail", "scr_minigametennis", boneOffset, Vector3.Zero, 1.5)
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, fxTrail, rayColorR / 255, rayColorG / 255, rayColorB / 255)
                End If
                If Not mRayMode = TRayMode.no_core AndAlso Not bTrickActive Then
                    If fxCore = -1 Then
                        fxCore = THelper.ptfx_startOnPedBone(Game.Player.Character, boneID, "scr_tennis_ball_trail", "scr_minigametennis", boneOffset, Vector3.Zero, 0.25)
                        ' Core colour channels are doubled by coreBoost, so they can go above 1.
                        Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, fxCore, rayColorR / 255 * coreBoost, rayColorG / 255 * coreBoost, rayColorB / 255 * coreBoost)
                    End If
                End If
                Dim delayMs As Double = 5000
                If bTrickActive Then delayMs = 1000
                ' This check overrides the bTrickActive value. Any speedAmountCoef other than 1 gives 250 ms.
                If Not speedAmountCoef = 1 Then delayMs = 250
                ' The delayed pair starts only once delayMs ms have passed since the last stopRay.
                If fxTrailDelayed = -1 AndAlso Now.Subtract(lastStopTime).TotalMilliseconds > delayMs Then
                    If fxTrailDelayed = -1 Then
                        fxTrailDelayed = THelper.ptfx_startOnPedBone(Game.Player.Character, boneID, "scr_tennis_ball_trail", "scr_minigametennis", boneOffset, Vector3.Zero, 1.5)
                        Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, fxTrailDelayed, rayColorR / 255, rayColorG / 255, rayColorB / 255)
                    End If
                    If Not mRayMode = TRayMode.no_core AndAlso Not bTrickActive Then
                        If fxCoreDelayed = -1 Then
                            fxCoreDelayed = THelper.ptfx_startOnPedBone(Game.Player.Character, boneID, "scr_tennis_ball_trail", "scr_minigametennis", boneOffset, Vector3.Zero, 0.25)
                            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, fxCoreDelayed, rayColorR / 255 * coreBoost, rayColorG / 255 * coreBoost, rayColorB / 255 * coreBoost)
                        End If
                    End If
                End If
                ' Speed divided by 1000 is clamped to 0.85..1, so any speed below 850 gives 0.85.
                ' For example, speed 20 gives 0.02, which is clamped to 0.85, and the core effects
                ' then get scale 0.85 / 6 ≈ 0.14.
                Dim velocityFactor As Double = 1 * Min(1, Max(0.85, CSng(Game.Player.Character.Velocity.Length / 1000)))
                If fxTrail <> -1 Then
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, fxTrail, velocityFactor)
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, fxTrail, velocityFactor)
                End If
                If fxCore <> -1 Then
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, fxCore, velocityFactor / 6)
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, fxCore, velocityFactor)
                End If
                If fxTrailDelayed <> -1 Then
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, fxTrailDelayed, velocityFactor)
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, fxTrailDelayed, velocityFactor)
                End If
                If fxCoreDelayed <> -1 Then
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, fxCoreDelayed, velocityFactor / 6)
                    Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, fxCoreDelayed, velocityFactor)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stops every running effect and resets its handle. The next tick restarts the main trail
        ''' at once, but the delayed pair only after delayMs has passed since this call.
        ''' </summary>
        Public Sub stopRay()
            If fxTrail <> -1 Then
                THelper.ptfx_stop(fxTrail)
                fxTrail = -1
            End If
            If fxTrailDelayed <> -1 Then
                THelper.ptfx_stop(fxTrailDelayed)
                fxTrailDelayed = -1
            End If
            If fxCore <> -1 Then
                THelper.ptfx_stop(fxCore)
                fxCore = -1
            End If
            If fxCoreDelayed <> -1 Then
                THelper.ptfx_stop(fxCoreDelayed)
                fxCoreDelayed = -1
            End If
            lastStopTime = Now
        End Sub

        ''' <summary>
        ''' Builds six points: the bone position, then five steps backwards along the reversed,
        ''' normalised velocity. Each step adds a jittered direction plus two random vertical terms
        ''' that together lie between -0.25 and +0.25, scaled by a length clamped to 0.1..0.3.
        ''' Points are stored as offsets from the player, so tick draws them moving with the
        ''' character.
        ''' </summary>
        Private Sub resetTrail()
            timerAlive = Now
            offsets.Clear()
            segmentCount = 5
            lifeSpan = 100
            lineCount = 5
            Dim screenPositions As Vector3 = Game.Player.Character.GetBoneCoord(boneID, boneOffset)
            Dim Vel As Vector3 = Vector3.Normalize(Game.Player.Character.Velocity) * -1.0F
            offsets.Add(Game.Player.Character.GetOffsetFromWorldCoords(screenPositions))
            Dim pos As Vector3 = screenPositions + (Vel.Around(1 / 10) + Vector3.WorldUp * rnd.NextDouble * (25 / 100) + Vector3.WorldUp * rnd.NextDouble * (-25 / 100)) * Max(10 / 100, Min(30 / 100, rnd.NextDouble))
            For i As Int16 = 1 To segmentCount
                offsets.Add(Game.Player.Character.GetOffsetFromWorldCoords(pos))
                pos += (Vel.Around(1 / 10) + Vector3.WorldUp * rnd.NextDouble * (25 / 100) + Vector3.WorldUp * rnd.NextDouble * (-25 / 100)) * Max(10 / 100, Min(30 / 100, rnd.NextDouble))
            Next
        End Sub
    End Class

    Public Enum TSpeedMode
        none = 0
        low = 1
        med = 2
        high = 3
    End Enum

    ''' <summary>
    ''' disabled is 0. tick treats no_core as trail only, and any other non-disabled value as trail
    ''' plus core, unless a trick is active.
    ''' </summary>
    Private Enum TRayMode
        full = 1
        no_core = 2
        disabled = 0
    End Enum

    Private Enum TAttackType
        super_melee = 1
        tornado = 2
        heart_attack = 3
        thrown_light = 4
    End Enum

End Class
