' Renders one frame of an energy beam fired by a suit wearer toward a target point, and holds the
' settings for a melee attack. laserBeam picks a start point on the wearer, and every 100th frame
' it finds a victim. That victim is either a nearby entity the wearer has damaged or whatever lies
' along the beam, and it is queued once in the shared victims list with a direction and speed.
' Each frame it also pushes the victim, places throttled explosions, decals and lights at the
' impact point, and draws a chain of markers. frameCounter, beamPower, laserBeamType and
' bBeamStartFx are read from the instance and decide how much of this work runs on a given frame.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.Control

Imports THelper
Imports NAudio.Wave

Partial Public Class IronmanV
    Inherits Script

    Partial Private Class TSuitUser
        Public user As Ped
        Public bPlayer As Boolean
        Public armor As TArmor
        ''' <summary>
        ''' Selects the alternate start offset when laserBeamType is non-zero and the wearer is
        ''' flying, and halves the marker spacing in the beam chain.
        ''' </summary>
        Private bAltMode As Boolean
        Public bFlying As Boolean
        Public speed As Vector3
        ''' <summary>
        ''' Only read here, as a modulo gate: victim search runs on multiples of 100, and bullets
        ''' and decals on multiples of 50.
        ''' </summary>
        Private frameCounter As Integer
        Private nearbyEntities As List(Of Entity)
        ''' <summary>
        ''' 0 starts the beam from the repulsor object or a hand bone offset, and any other value
        ''' starts it from bone &amp;H60F1; start effects exist only for 0 and 1.
        ''' </summary>
        Public laserBeamType As Short
        Private lastExplosionTime As Date
        ''' <summary>
        ''' One-shot flag: the next laserBeam call plays the start effect and clears it.
        ''' </summary>
        Private bBeamStartFx As Boolean
        ''' <summary>
        ''' Scales ped damage, victim push speed, marker size and light strength, and above 1.5 it
        ''' enables impact explosions.
        ''' </summary>
        Private beamPower As Double
        Private bAltHandOffset As Boolean
        Private Shared lastBeamExplosionTime As Date
        ''' <summary>
        ''' Shared by every suit user, so victimExists also rejects entities already queued by
        ''' another wearer.
        ''' </summary>
        Private Shared victims As List(Of TVictim)

        Public Sub laserBeam(targetPos As Vector3)
            Dim v3Null As Vector3
            Dim v3Start As Vector3
            If laserBeamType = 0 Then
                If Exists(armor.repulsorObject) Then
                    v3Start = armor.repulsorObject.Position
                ElseIf bAltHandOffset Then
                    ' The two hand branches differ only in the Y offset, 0.1 here against 0.02
                    ' below, and both add armor.hand_R_Offset.
                    v3Start = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, &HDEAD, 0.1 + armor.hand_R_Offset.X, 0.1 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                Else
                    v3Start = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, &HDEAD, 0.1 + armor.hand_R_Offset.X, 0.02 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                End If
            Else
                If bAltMode AndAlso bFlying Then
                    v3Start = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, &H60F1, -0.15, 0, 0)
                Else
                    v3Start = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, &H60F1, 0.05, 0, 0)
                End If
            End If

            Dim v3End As Vector3 = targetPos
            Dim distorRadius As Double = 0.17
            Dim distorRadiusDecr As Double = 0.00015
            Dim v3Pos2 As Vector3 = v3Start
            Dim flightDir As Vector3 = Vector3.Normalize(v3End - v3Start)

            ' For type 1 the first marker is pushed ahead by the wearer's speed clamped to
            ' 0.2..1.0: a speed of 0.5 moves it 0.5, a speed of 3 moves it 1.0.
            If laserBeamType = 1 Then v3Pos2 += flightDir * Max(0.2, Min(1.0, speed.Length))
            If laserBeamType = 0 Then
                distorRadius = 0.1
                distorRadiusDecr = 0.0001
            End If
            If bBeamStartFx Then
                bBeamStartFx = False
                If laserBeamType = 1 Then
                    ptfx_triggerOnPedBone(user, &H60F2, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.25, 0.3, 0.0), New Vector3(190, 0, 0), 0.55)
                ElseIf laserBeamType = 0 Then
                    ptfx_triggerOnPedBone(user, &HDEAD, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.2, 0.0, 0.0), New Vector3(95, 0, 0), 0.35)
                End If
            End If

            Dim eVictim As Entity = Nothing
            Dim eEnt As Entity
            Dim v3VictimPos As Vector3
            ' eVictim stays Nothing on every frame not divisible by 100, so those frames take the
            ' getTargetedCoord path and no force is applied.
            If frameCounter Mod 100 = 0 Then
                For Each eEnt In nearbyEntities
                    Try
                        If Exists(eEnt) Then
                            Native.Function.Call(Hash.SET_ENTITY_CAN_BE_DAMAGED, eEnt, True)
                            ' Clearing the last-damage record right after a positive check keeps
                            ' the same hit from being detected again on the next search.
                            If Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, eEnt, user) Then
                                Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, eEnt)
                                If Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_VISIBLE, eEnt) Then
                                    eVictim = eEnt
                                    ' The duplicate check stops an entity from being queued twice,
                                    ' but it still becomes eVictim and is pushed and lit this
                                    ' frame.
                                    If Not victimExists(victims, eEnt) Then
                                        Dim victim As New TVictim(eEnt)
                                        If isPed(eEnt) Then
                                            setPedToRagdoll(eEnt, 2000, 2000, 0, False, False, False)
                                            ' Damage grows with power: beamPower 2 gives 50.
                                            damagePed(eEnt, 25 * beamPower, 1)
                                        End If
                                        victim.flightDir = flightDir
                                        victim.bPlayVehCrashSound = False
                                        ' Push speed is beamPower times 4, so 1.5 gives 6.
                                        victim.desiredSpeed = beamPower * 4
                                        victims.Add(victim)
                                    End If
                                    ' Only the first visible entity that the wearer damaged is
                                    ' taken; exceptions from despawned entities are swallowed per
                                    ' entity.
                                    Exit For
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next

                ' Falls back to an entity along the beam, searched from one unit past the start
                ' toward the target within 200 units.
                If Not Exists(eVictim) Then eVictim = getTargetedDistEntity(v3Start + flightDir, v3End, 200.0, Nothing)

                If Exists(eVictim) Then
                    If Not victimExists(victims, eVictim) Then
                        Dim victim As New TVictim(eVictim)

                        If isPed(eVictim) Then
                            setPedToRagdoll(eVictim, 2000, 2000, 0, False, False, False)
                            damagePed(eVictim, 25 * beamPower, 1)
                        End If
                        victim.flightDir = flightDir
                        victim.bPlayVehCrashSound = False
                        victim.desiredSpeed = beamPower * 4
                        victims.Add(victim)
                    End If
                End If
            End If

            Dim v3Src As Vector3 = v3Start + flightDir
            Dim v3Dst As Vector3 = v3Start + flightDir * 50.0
            ' Every 50th frame, fires a bullet owned by the wearer from 1 to 50 units along the
            ' beam direction.
            If frameCounter Mod 50 = 0 Then Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, v3Src.X, v3Src.Y, v3Src.Z, v3Dst.X, v3Dst.Y, v3Dst.Z, 1, 1, laserWeapon, user, 1, 1, 100.0)

            If Exists(eVictim) Then
                v3VictimPos = eVictim.Position
                If Not isVehicle(eVictim) Then
                    ' The push follows the beam direction and is scaled by getFPSCoef.
                    eVictim.ApplyForce(flightDir * getFPSCoef(), Vector3.WorldNorth + Vector3.WorldEast)
                Else
                    Try
                        Dim vVictim As Vehicle = eVictim
                        ' Vehicles are not pushed; instead door indices 0 to 6 are latched and the
                        ' four side windows smashed, with any failure ignored.
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 2)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 3)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 0)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 1)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 4)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 5)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, vVictim, 6)
                        vVictim.SmashWindow(VehicleWindow.BackLeftWindow)
                        vVictim.SmashWindow(VehicleWindow.BackRightWindow)
                        vVictim.SmashWindow(VehicleWindow.FrontLeftWindow)
                        vVictim.SmashWindow(VehicleWindow.FrontRightWindow)
                    Catch
                    End Try
                End If
                If laserBeamType = 1 Then
                    ' Only type 1 adds lingering smoke and sets the victim on fire, and the fire
                    ' is started only if the victim is not already burning.
                    ptfx_triggerOnCoord(v3VictimPos, "scr_agency3b_linger_smoke", "scr_agencyheistb", v3Null, v3Null, 1.0)
                    If Not eVictim.IsOnFire Then Native.Function.Call(Hash.START_ENTITY_FIRE, eVictim)
                End If
                ptfx_triggerOnCoord(v3VictimPos, "scr_fam1_blood_headshot", "scr_family1", v3Null, v3Null, 1.0)
            Else
                ' With no victim the impact point comes from the beam line; a result of
                ' Vector3.Zero skips all impact effects below.
                v3VictimPos = getTargetedCoord(v3Start + flightDir, v3End, 200.0)
            End If

            Dim coefOpacity As Double = 1.0
            Dim coefOpacity2 As Double = 1.0
            If laserBeamType = 1 Then
                coefOpacity = 1.5
                coefOpacity2 = 1.3
            End If
            ' coefOpacity sizes explosions, while coefOpacity2 sets light strength and grows with
            ' power: type 1 at beamPower 2 gives 1.3 times 2 = 2.6.
            coefOpacity2 *= beamPower

            ' Default colour: alpha 10 to 15, red 255, green 25 to 75 and blue 25 to 50; type 1
            ' gives red 125 to 150, green 200 to 225 and blue 255.
            Dim color As Color = Color.FromArgb(10.0 + 5 * rnd.NextDouble(), 255, 25.0 + 50 * rnd.NextDouble(), 25.0 + 25 * rnd.NextDouble())
            If laserBeamType = 1 Then color = Color.FromArgb(10.0 + 5 * rnd.NextDouble(), 125.0 + 25 * rnd.NextDouble(), 200.0 + 25 * rnd.NextDouble(), 255)
            If v3VictimPos <> Vector3.Zero Then
                If laserBeamType = 1 OrElse beamPower > 1.5 OrElse (Exists(eVictim) AndAlso isObject(eVictim)) Then
                    ' Explosions are throttled per user to one per 100 times getTimeCoef
                    ' milliseconds; the shared timestamp is updated at the same moment.
                    If (Now - lastExplosionTime).TotalMilliseconds > (100 * getTimeCoef()) Then
                        lastExplosionTime = Now
                        If Exists(eVictim) Then
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, v3VictimPos.X, v3VictimPos.Y, v3VictimPos.Z + 0.1, 10, 0.1 * coefOpacity, 0, 1, 0)
                        Else
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, v3VictimPos.X, v3VictimPos.Y, v3VictimPos.Z + 0.1, 10, 0.1 * coefOpacity, 0, 1, 0)
                        End If
                        lastBeamExplosionTime = Now
                    End If
                End If
                Dim decalRadius As Double = 0.5
                Dim decalRadius2 As Double = 0.6
                If laserBeamType = 1 Then
                    decalRadius += 0.2
                    decalRadius2 += 0.2
                End If
                If frameCounter Mod 50 = 0 Then
                    ' Decal radii fall between 0.5 and 0.7, and 0.6 and 0.8 for the second decal,
                    ' with 0.2 more for type 1; they are placed only every 50th frame.
                    addDecal(v3VictimPos, TDecalTypes.burn2, decalRadius + 0.2 * rnd.NextDouble(), decalRadius + 0.2 * rnd.NextDouble(), 20.0, 0.5, 0.1, 0.1, 0.1)
                    addDecal(v3VictimPos, TDecalTypes.bang_concrete_bang, decalRadius2 + 0.2 * rnd.NextDouble(), decalRadius2 + 0.2 * rnd.NextDouble(), 20.0, 0.5, 0, 0, 0)
                End If
                ' Moves 0.25 back toward the source so the lights sit in front of the hit surface.
                Dim v3ImpactPoint As Vector3 = v3VictimPos - flightDir * 0.25

                If Exists(eVictim) Then
                    ' A real victim gets far-reaching lights (ranges 500 and 100 times
                    ' coefOpacity2), while a bare surface hit gets short ones (10 and 1).
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 0.35 * coefOpacity2, 500.0 * coefOpacity2)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 100.0 * coefOpacity2)
                Else
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 0.35 * coefOpacity2, 10.0 * coefOpacity2)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 1.0 * coefOpacity2)
                End If
            End If

            Dim initSize As Double = 0.01
            Dim initAlpha As Double = 0.5
            Dim initSizeIncr As Double = 0.01
            If bAltMode Then
                initSize = 0.005
                initSizeIncr = 0.005
            End If
            ' In first person the player's own beam uses finer spacing, and for type 1 the chain
            ' is pulled back toward the wearer with a slimmer radius.
            Dim bVisibleToPlayer As Boolean = bPlayer AndAlso bFirstPerson
            If bVisibleToPlayer Then
                initSize = 0.0035
                initSizeIncr = 0.0035
                If laserBeamType = 1 Then
                    v3Pos2 -= flightDir * Max(0.1, Min(0.9, speed.Length))
                    distorRadius *= 0.8
                End If
            End If

            ' Draws 101 steps, each advanced by initSize along the beam, and initSize is passed to
            ' Modify with initSizeIncr and a limit of 0.3 after each step.
            For k As Integer = 0 To 100
                Dim size As Double = (distorRadius + 0.03 * rnd.NextDouble()) * beamPower
                Dim size2 As Double = (distorRadius * 0.5 + 0.03 * rnd.NextDouble()) * beamPower
                ' Alpha starts near (12 + 50) times 0.5, about 31, and the white core at 100; both
                ' fade as initAlpha drops.
                Dim alpha As Integer = Min(255, color.A + 50) * initAlpha
                Dim alpha2 As Integer = 200 * initAlpha
                ' The coloured halo is drawn on every third step unless seen in first person, and
                ' the white core is drawn on every step.
                If bVisibleToPlayer OrElse k Mod 3 = 0 Then
                    Native.Function.Call(Hash.DRAW_MARKER, 28, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, 0, 0, 0, 0, 0, 0, size, size, size, color.R, color.G, color.B, alpha, 0, 0, 2, 0, 0, 0, 0)
                End If
                Native.Function.Call(Hash.DRAW_MARKER, 28, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, 0, 0, 0, 0, 0, 0, size2, size2, size2, 255, 255, 255, alpha2, 0, 0, 2, 0, 0, 0, 0)
                If k > 1 AndAlso k Mod 5 = 0 Then
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 10.0 * coefOpacity2)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, color.R, color.G, color.B, 2.5 * coefOpacity2, 2.0 * coefOpacity2)
                    ' On steps 5, 10 and so on up to 100, two lights are added and initAlpha falls
                    ' by 0.01, which is 20 times, from 0.5 to 0.3.
                    If initAlpha > 0.01 Then initAlpha -= 0.01
                End If
                ' The radius shrinks every step: 0.17 ends near 0.155, and type 0's 0.1 ends near
                ' 0.09.
                distorRadius -= distorRadiusDecr
                v3Pos2 += flightDir * initSize
                Modify(initSize, initSizeIncr, 0.3)
            Next
        End Sub

        Partial Public Class TMeleeAttack
            Public bPerformingMeleeAttack As Boolean = False
            Public user As Ped
            Public anim As String

            Private animPack As TAnimDict
            Public startTime As Double = 0.0
            Public chargeTime As Double = 0.15
            ''' <summary>
            ''' The timing values rise in order: charge 0.15, hit 0.25, hold 0.255, end 0.6.
            ''' </summary>
            Public hitTime As Double = 0.25
            Public holdTime As Double = 0.255
            Public endTime As Double = 0.6
            Public target As Entity = Nothing
            Private v3HitPos As Vector3
            Public startSpeed As Double = 8.0
            Public playSpeed As Double = 1.1
            Public flags As Integer = 0
            Private stopped As Boolean = False

            Private flashStart As Double = 1.0
            Private lastFrameTime As Date = Now
            Public hitDir As Vector3
            ''' <summary>
            ''' Integer list created empty with each instance.
            ''' </summary>
            Private hitListDones As List(Of Integer) = New List(Of Integer)
            Public stunTime As Integer = 3000
            Public damage As Integer = 150
            Private Shared v3Null As Vector3
            Public extraAttackerPush As Double = 0.0
            Public fxBone As Bone = Bone.SKEL_R_Hand
            Public speedCoef As Double = 1.0
            Private Shared flashStartBaseVal As Double = 1.0

            Public Sub New(pUser As Ped)
                user = pUser

                If Not Exists(user) Then Exit Sub
            End Sub

            ''' <summary>
            ''' Replaces any held animation dictionary with a new TAnimDict and requests it at once.
            ''' </summary>
            Public Sub setAnimSet(sDict As String)
                animPack = New TAnimDict(sDict)
                animPack.request()
            End Sub
        End Class
    End Class
End Class
