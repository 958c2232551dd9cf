' Runs the thrown-lightning projectile from impact to release, draws the electric ray effects on
' the bolt, the player's hand and struck peds, and maps controller buttons to attacks.
' lightningObjectImpact halts lightningProp, damages everything within 7 m, fills lightningVictims
' and stamps lightningStartTime. handleLightningHit then, on each call, draws the bolt and arcs to
' those victims until the timeout passes, then calls releaseLightningObject. drawLightningBolt
' reads lightningProp, lightningDirection and lightningTrail. All drawing shares rayColorR/G/B,
' and bDisableSmallRayFX switches off the small rays. The hand and ped rays are timed from
' timeLastHit and timeLastPedHit.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports THelper
Imports GTA.Math
Imports GTA.Native
Imports System
Imports System.IO.Directory
Imports NAudio.Codecs
Imports NAudio.Wave

Partial Public Class TFlash
    Inherits Script

    Private Sub lightningObjectImpact()
        Dim frontHitPos As Vector3
        ' Velocity is zeroed and rotation fixed before the sparks are attached, so the effects
        ' stay where the prop struck.
        lightningProp.Velocity = Vector3.Zero
        lightningProp.Rotation = directionToRotation(lightningDirection, 0)
        ptfx_triggerOnEntity(lightningProp, "scr_fbi3_elec_sparks", "scr_fbi3", frontHitPos, frontHitPos, 5)
        ptfx_triggerOnEntity(lightningProp, "bul_carmetal", "scr_fbi5a", frontHitPos, New Vector3(90, 0, 0), 5)
        World.DrawLightWithRange(lightningProp.Position, Color.FromArgb(50, rayColorR, rayColorG, rayColorB), 5, 1)
        lightningHasHit = True
        ' This starts the impact timer that handleLightningHit measures.
        lightningStartTime = Now()
        stopAllRays()
        stopWooshSound()
        ' Time scale is reset here, so slow motion ends at impact.
        Game.TimeScale = 1
        bLightningInFlight = False
        ' Peds, vehicles and props within 7 m of the prop are gathered into one list, so a single
        ' loop can apply the per-type effects.
        Dim vics As New List(Of Entity)
        For Each Ped As Ped In World.GetNearbyPeds(lightningProp.Position, 7)
            vics.Add(Ped)
        Next
        For Each Veh As Vehicle In World.GetNearbyVehicles(lightningProp.Position, 7)
            vics.Add(Veh)
        Next
        For Each Prop As Prop In World.GetNearbyProps(lightningProp.Position, 7)
            vics.Add(Prop)
        Next
        For Each v As Entity In vics
            ' An exception skips only the rest of the current entity; the remaining entities are
            ' still processed.
            Try
                ' The player and the projectile itself are excluded from the blast.
                If Exists(v) AndAlso v.Handle <> Game.Player.Character.Handle AndAlso v.Handle <> lightningProp.Handle Then
                    ' Each entity is pushed straight away from the impact point at speed 5.
                    Dim victimsFound As New TVictim(v) With {.flightDir = Vector3.Normalize(v.Position - lightningProp.Position), .desiredSpeed = 5, .timeKeepForce = 50, .bSpawnBlood = False, .bPlayPedMeshSound = False}
                    meleeAttacksVictims.Add(victimsFound)
                    ' A prop counts as a victim only while lightningVictims is still empty;
                    ' vehicles and peds always count. With no earlier victims, the first prop
                    ' found is kept and later props are not.
                    Dim bSuccess As Boolean = lightningVictims.Count = 0
                    If isVehicle(v) Then
                        bSuccess = True
                        Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, v, 0, 0)
                        ' Each of windows 0–3 breaks independently with 35% chance, and each of
                        ' doors 0–7 with 25%.
                        For i As Short = 0 To 3
                            If rnd.NextDouble() < 0.35 Then CType(v, Vehicle).SmashWindow(i)
                        Next
                        For i As Short = 0 To 7
                            If rnd.NextDouble() < 0.25 Then CType(v, Vehicle).BreakDoor(i)
                        Next
                        ' These checks read health left by earlier strikes. The first strike sets
                        ' engine health to -100. A second strike then sees a negative engine and
                        ' sets the petrol tank to -100. A third strike sees a negative tank and
                        ' starts a fire, unless something else has restored these values in
                        ' between.
                        If CType(v, Vehicle).PetrolTankHealth < 0 Then Native.Function.Call(Hash.START_ENTITY_FIRE, v)
                        If CType(v, Vehicle).EngineHealth < 0 Then Native.Function.Call(Hash.SET_VEHICLE_PETROL_TANK_HEALTH, v, -100.0)
                        Native.Function.Call(Hash.SET_VEHICLE_ENGINE_HEALTH, v, -100.0)
                    ElseIf isPed(v) Then
                        bSuccess = True
                        ' The fire check reads health before damagePed runs, so only peds already
                        ' below 10 health catch fire.
                        If v.Health < 10 Then Native.Function.Call(Hash.START_ENTITY_FIRE, v)
                        damagePed(v, 150, 1)
                        setPedToRagdoll(v, 1000, 1000, 0, True, True, False)
                        playPainSound(v, TPainType.pain_force)
                    End If
                    ' lightningVictims is never cleared here and stops growing at 10, which caps
                    ' the arcs handleLightningHit draws.
                    If bSuccess AndAlso lightningVictims.Count < 10 Then lightningVictims.Add(v)
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub handleLightningHit()
        Dim timeElapsed As Date = Now()
        Dim timeOut As TimeSpan = timeElapsed.Subtract(lightningStartTime)
        ' The impact effect ends once 500 × lightningTimeFactor() ms have passed since lightningObjectImpact set lightningStartTime.
        If timeOut.TotalMilliseconds > 500 * lightningTimeFactor() Then
            releaseLightningObject()
        Else
            ' Once the throw animation passes 0.2135 of its length, it is cut short so the player
            ' recovers during the impact.
            If anim_isPlayingPedAnim(animProjectile.dict, "throw_m_fb_stand", 1) Then If anim_getAnimTime(animProjectile.dict, "throw_m_fb_stand") > 0.2135 Then anim_stopPedAnim(animProjectile.dict, "throw_m_fb_stand", 2)
            drawLightningBolt()
            If Not bDisableSmallRayFX Then
                For Each vic As Entity In lightningVictims
                    ' Distance is a tenth of the gap to the victim, so the 11 steps below reach
                    ' just past it. For a victim 6 m away, each step is about 0.6 m and the arc
                    ' ends near 6.6 m.
                    Dim Distance As Double = vic.Position.DistanceTo(lightningProp.Position) / 10, l1 As New Vector3, forceDir As Vector3 = Vector3.Normalize(vic.Position - lightningProp.Position), l2 As New Vector3
                    Dim initLines As Integer = 10
                    l1 = lightningProp.Position
                    ' Each step is jittered sideways by Around and vertically by up to ±0.15 m,
                    ' which gives the arc its zig-zag.
                    l2 = l1 + ((forceDir * Distance).Around(0.1) + Vector3.WorldUp * (0.5 - rnd.NextDouble) * 0.3)
                    For s1 As Short = 0 To 10
                        For i As Short = 1 To initLines
                            If System.Math.Abs(i / initLines - 0.5) < 0.1 Then draw3dLine(l1 + Vector3.WorldUp * 0.002 * i, l2 + Vector3.WorldUp * 0.002 * i, 255, 255, 255, 200) Else draw3dLine(l1 + Vector3.WorldUp * 0.002 * i, l2 + Vector3.WorldUp * 0.002 * i, rayColorR, rayColorG, rayColorB, 200)
                        Next
                        World.DrawLightWithRange(l1, Color.FromArgb(50, rayColorR, rayColorG, rayColorB), 1, 50)
                        l1 = l2
                        l2 = l2 + ((forceDir * Distance).Around(0.1) + Vector3.WorldUp * (0.5 - rnd.NextDouble) * 0.3)
                        ' The stack thins by one line per step from 10 down to 1, then stays at 2
                        ' for the final step, so the arc tapers toward the victim.
                        initLines -= 1
                        If initLines < 1 Then initLines = 2
                    Next
                Next
            End If
        End If
    End Sub

    Private Sub drawLightningBolt()
        ' dist drives every alpha below through 1 - dist/150. At 75 m the white core is drawn at
        ' alpha 50 and the coloured lines at 25.
        Dim dist As Double = (lightningProp.Position.DistanceTo(GameplayCamera.Position)), l1 As New Vector3, l2 As Vector3, initLines As Integer = 10
        If Not bDisableSmallRayFX Then
            ' Next(5, 11) returns 5 to 10, so each frame draws 6 to 11 streaks trailing back from
            ' lightningProp against lightningDirection.
            For x As Integer = 0 To rnd.Next(5, 11)
                l2 = lightningProp.Position.Around(0.1)
                l1 = lightningProp.Position
                initLines = 10
                ' Each streak has 11 segments. Every step moves back by half of
                ' lightningDirection, plus small sideways and vertical jitter.
                For s1 As Short = 0 To 10
                    l2 = l1
                    ' l1 is moved back first and l2 keeps the previous point, so each segment
                    ' joins consecutive points along the streak.
                    l1 -= (lightningDirection * 0.5).Around(0.035) + Vector3.WorldUp * (0.5 - rnd.NextDouble) * 0.1
                    For i As Short = 1 To initLines
                        If System.Math.Abs(i / initLines - 0.5) < 0.1 Then
                            draw3dLine(l2 + Vector3.WorldUp * 0.002 * i, l1 + Vector3.WorldUp * 0.002 * i, 255, 255, 255, (100 * (1 - (dist / 150))))
                        Else
                            draw3dLine(l2 + Vector3.WorldUp * 0.002 * i, l1 + Vector3.WorldUp * 0.002 * i, rayColorR, rayColorG, rayColorB, (50 * (1 - (dist / 150))))
                        End If
                    Next
                    ' A light sits at each joint, its range fading with camera distance like the
                    ' line alpha.
                    World.DrawLightWithRange(l2, Color.FromArgb(50, rayColorR, rayColorG, rayColorB), 1, 50 * (1 - (dist / 150)))
                    initLines -= 1
                    If initLines < 1 Then initLines = 2
                Next
            Next
        End If

        ' Trail points are recorded only while lightningProp is not attached. At most 20 are kept, each
        ' more than 1 m from the previous one.
        If Not lightningProp.IsAttached AndAlso lightningTrail.Count < 20 AndAlso
            If(lightningTrail.Count = 0, True, lightningProp.Position.DistanceTo(lightningTrail(lightningTrail.Count - 1)) > 1) Then lightningTrail.Add(lightningProp.Position.Around(0.015) + Vector3.WorldUp * (0.5 - rnd.NextDouble) * 0.05)

        ' This is a 5 cm sideways offset, perpendicular to the heading of lightningDirection. It makes the trail
        ' draw as three parallel strands for d = -1, 0 and 1.
        Dim strandOffset As Vector3 = (HeadingToDirection(directionToHeading(lightningDirection) + 90) + Vector3.WorldUp * (0.5 - rnd.NextDouble) * 0.01) * 0.05, d1, d2 As Vector3
        If Not bDisableSmallRayFX Then
            For d As Integer = -1 To 1
                ' With fewer than two trail points this range is empty, which keeps lightningTrail(f1 + 1)
                ' inside the list.
                Dim fDist As Double = lightningTrail.Count - 2
                For f1 As Short = 0 To fDist
                    ' d shifts the whole strand by -1, 0 or +1 times strandOffset, so the three
                    ' strands run parallel between the same trail points.
                    d1 = lightningTrail(f1) + strandOffset * d
                    d2 = lightningTrail(f1 + 1) + strandOffset * d
                    initLines = 10
                    For i As Short = 1 To initLines
                        If System.Math.Abs(i / initLines - 0.5) < 0.1 Then
                            draw3dLine(d1 + Vector3.WorldUp * 0.002 * i, d2 + Vector3.WorldUp * 0.002 * i, 255, 255, 255, (100 * (1 - (dist / 150))))
                        Else
                            draw3dLine(d1 + Vector3.WorldUp * 0.002 * i, d2 + Vector3.WorldUp * 0.002 * i, rayColorR, rayColorG, rayColorB, (50 * (1 - (dist / 150))))
                        End If
                    Next
                    initLines -= 1
                    If initLines < 1 Then initLines = 2
                    ' Only the centre strand sprouts the 4 to 6 short forks, bent along lightningDirection.
                    If d = 0 Then
                        ' forkDir is chosen once per trail segment, and each fork step jitters it
                        ' again.
                        Dim forkDir As Vector3 = lightningDirection.Around(0.1)
                        For i2 As Integer = 0 To rnd.Next(3, 6)
                            ' Forks start at the end of the trail segment and grow 0.1 m per step.
                            ' d1 follows d2, so the steps form one connected branch.
                            d2 += forkDir.Around(0.2) * 0.1
                            initLines = 5
                            For s As Short = 1 To initLines
                                If System.Math.Abs(s / initLines - 0.5) < 0.1 Then
                                    draw3dLine(d1 + Vector3.WorldUp * 0.002 * s, d2 + Vector3.WorldUp * 0.002 * s, 255, 255, 255, (100 * (1 - (dist / 150))))
                                Else
                                    draw3dLine(d1 + Vector3.WorldUp * 0.002 * s, d2 + Vector3.WorldUp * 0.002 * s, rayColorR, rayColorG, rayColorB, (50 * (1 - (dist / 150))))
                                End If
                            Next
                            d1 = d2
                            initLines -= 1
                            If initLines < 1 Then initLines = 2
                        Next
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub controllerInput()
        ' Nothing here runs unless bUsingController is set.
        If bUsingController Then
            toggleControl(controls.INPUT_COVER, False)
            toggleControl(controls.INPUT_SELECT_WEAPON, False)
            ' If the player still starts entering cover or is in cover, all tasks are cleared
            ' immediately.
            If Native.Function.Call(Of Boolean)(Hash.IS_PED_GOING_INTO_COVER, Game.Player.Character) OrElse Native.Function.Call(Of Boolean)(Hash.IS_PED_IN_COVER, Game.Player.Character, 0) Then Game.Player.Character.Task.ClearAllImmediately()
            If isButtonJustPressed(controls.INPUT_DIVE) Then startAttack(0)
            If isButtonJustPressed(controls.INPUT_PICKUP) Then
                ' Pressing pickup advances the attack mode and wraps past thrown_light back to
                ' super_melee. It also switches the player to unarmed.
                mAttackType += 1
                If mAttackType > TAttackType.thrown_light Then mAttackType = TAttackType.super_melee
                Game.Player.Character.Weapons.Select(Game.Player.Character.Weapons(WeaponHash.Unarmed))
                showAttackMode()
            End If
        End If
    End Sub

    Private Sub showAttackMode()
        ' Any mode other than these four shows no subtitle.
        If mAttackType = TAttackType.super_melee Then
            GTA.UI.ShowSubtitle("Attack mode: Supersonic Punch")
        ElseIf mAttackType = TAttackType.tornado Then
            GTA.UI.ShowSubtitle("Attack mode: Tornado")
        ElseIf mAttackType = TAttackType.heart_attack Then
            GTA.UI.ShowSubtitle("Attack mode: ""Heart attack""")
        ElseIf mAttackType = TAttackType.thrown_light Then
            GTA.UI.ShowSubtitle("Attack mode: Thrown Lightning")
        End If
    End Sub

    Private Sub drawHandRays()
        Dim rayTime As Short = 500
        If bAimPressed Then rayTime = 1500
        Dim timeElapsed As Date = Now()
        Dim timeOut As TimeSpan = timeElapsed.Subtract(timeLastHit)
        ' Rays last 500 ms after timeLastHit, or 1500 ms when bAimPressed is set.
        If timeOut.TotalMilliseconds < rayTime Then
            ' forceDir points from the forearm roll bone toward the hand, so the rays follow the
            ' arm's direction.
            Dim hand As Vector3 = Game.Player.Character.GetBoneCoord(Bone.SKEL_R_Hand), fwd As Vector3 = Game.Player.Character.GetBoneCoord(Bone.RB_R_ForeArmRoll), forceDir As Vector3 = Vector3.Normalize(hand - fwd)
            For i As Short = 0 To 6
                ' Seven calls per frame thicken the effect. Rays start 20 cm past the hand and
                ' reach back along the forearm, further as handRayLength grows.
                drawRays(hand + (forceDir * 0.2), fwd - (forceDir * 0.5 * handRayLength), 10, 0.04, False, rayColorR, rayColorG, rayColorB, 200, 0.1)
            Next
        End If
    End Sub

    Private Sub drawHitPedRays()
        Dim rayTime As Short = 1000
        If bAimPressed Then rayTime = 5000
        Dim timeElapsed As Date = Now()
        Dim timeOut As TimeSpan = timeElapsed.Subtract(timeLastPedHit)
        ' Rays last 1000 ms after timeLastPedHit, or 5000 ms when bAimPressed is set.
        If timeOut.TotalMilliseconds < rayTime Then
            ' All peds in hitPeds share the single timeLastPedHit timer, so a new hit extends the
            ' rays on every listed ped.
            For Each Ped As Ped In hitPeds
                ' A ped that throws is skipped silently and the rest are still drawn.
                Try
                    If Exists(Ped) Then
                        Dim rayWidth As Double = 0.01, p1 As Vector3, p2 As Vector3
                        ' The nine bone-to-bone rays (spine, both legs and both arms) are drawn
                        ' three times per call to thicken them.
                        For i As Short = 0 To 2
                            p1 = Ped.GetBoneCoord(Bone.SKEL_ROOT) : p2 = Ped.GetBoneCoord(Bone.SKEL_Head)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_R_Calf) : p2 = Ped.GetBoneCoord(Bone.SKEL_R_Foot)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_R_Calf) : p2 = Ped.GetBoneCoord(Bone.SKEL_ROOT)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_R_UpperArm) : p2 = Ped.GetBoneCoord(Bone.RB_R_ArmRoll)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.RB_R_ArmRoll) : p2 = Ped.GetBoneCoord(Bone.SKEL_R_Hand)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_L_Calf) : p2 = Ped.GetBoneCoord(Bone.SKEL_L_Foot)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_L_Calf) : p2 = Ped.GetBoneCoord(Bone.SKEL_ROOT)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.SKEL_L_UpperArm) : p2 = Ped.GetBoneCoord(Bone.RB_L_ArmRoll)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                            p1 = Ped.GetBoneCoord(Bone.RB_L_ArmRoll) : p2 = Ped.GetBoneCoord(Bone.SKEL_L_Hand)
                            drawRays(p1, p2, 6, 0.03, True, rayColorR, rayColorG, rayColorB, 200, rayWidth)
                        Next
                    End If
                Catch
                End Try
            Next
        End If
    End Sub

End Class
