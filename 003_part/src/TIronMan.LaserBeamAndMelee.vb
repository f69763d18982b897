' Draws a laser beam from the user toward a target point on each call to laserBeam, and applies
' damage, knockback, fire, explosions, decals and lights where the beam lands. laserBeam picks a
' muzzle position by laserBeamType. It looks for a hit entity first among nearby entities the user
' has damaged, then by a targeted search, and turns each new hit into a TVictim in the shared
' victims list. tickCounter gates the costly work: hit detection runs every 100 ticks, and the
' bullet and decals run every 50. The visible beam is a chain of 101 markers drawn step by step
' from the muzzle along the aim direction. TMeleeAttack holds the timing, damage and push settings
' of a melee attack, plus an animation dictionary that setAnimSet requests.
Imports GTA.Math
Imports System.Drawing
Imports GTA
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan
        ''' <summary>
        ''' Time of the last beam explosion, used to allow at most one explosion per 100 *
        ''' getTimeCoef() milliseconds. It starts at the default Date value, so the first qualifying
        ''' hit explodes at once.
        ''' </summary>
        Dim timerLastBeamExplosion As Date

        ''' <summary>
        ''' targetPos is only an aim point: lDir is the unit vector from the muzzle toward it, and
        ''' every later step, search and force uses lDir.
        ''' </summary>
        Public Sub laserBeam(targetPos As Vector3)
            Dim posFire As Vector3
            Dim fireDir As Vector3
            ' With type 0, an existing repulsorObject wins over bone 57005 plus
            ' armor.hand_R_Offset, and bBothHandsPose changes only the Y offset (0.1 versus 0.02).
            ' Any other type fires from bone 24817, with X offset -0.15 in alt-mode flight and
            ' 0.05 otherwise.
            If laserBeamType = 0 Then
                If Exists(armor.repulsorObject) Then
                    posFire = armor.repulsorObject.Position
                ElseIf bBothHandsPose Then
                    posFire = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 57005, 0.1 + armor.hand_R_Offset.X, 0.1 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                Else
                    posFire = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 57005, 0.1 + armor.hand_R_Offset.X, 0.02 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                End If
            Else
                If bAltMode AndAlso bFlying Then
                    posFire = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 24817, -0.15, 0, 0)
                Else
                    posFire = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 24817, 0.05, 0, 0)
                End If
            End If
            fireDir = targetPos
            Dim sWidth, density, zdiff As Double
            sWidth = 0.17
            density = 0.00015

            Dim curPos As Vector3 = posFire
            Dim lDir As Vector3 = Vector3.Normalize(fireDir - posFire)
            ' For type 1, drawing starts ahead of the muzzle by the speed length clamped to [0.2,
            ' 1]. A speed of 3 gives 1 unit and a speed of 0.1 gives 0.2.
            If laserBeamType = 1 Then
                curPos += lDir * Math.Max(0.2, Math.Min(1, speed.Length()))
            End If
            ' Type 0 draws a thinner beam: width 0.1 that shrinks 0.0001 per step, instead of 0.17
            ' that shrinks 0.00015.
            If laserBeamType = 0 Then
                sWidth = 0.1
                density = 0.0001
            End If
            If bLaserStartFx Then
                ' bLaserStartFx is cleared before the effect fires, so the muzzle burst plays once until bLaserStartFx
                ' is set again.
                bLaserStartFx = False
                If laserBeamType = 1 Then
                    ptfx_triggerOnPedBone(user, 24818, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.25, 0.3, 0), New Vector3(190, 0, 0), 0.55)

                ElseIf laserBeamType = 0 Then
                    ptfx_triggerOnPedBone(user, 57005, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.2, 0, 0), New Vector3(95, 0, 0), 0.35)
                End If
            End If

            Dim hitEnt As Entity = Nothing
            ' Hit detection, victim creation and the raycast run only when tickCounter is a multiple of
            ' 100, including 0.
            If tickCounter Mod 100 = 0 Then
                ' Only an entity the user has damaged counts, and its last-damage record is
                ' cleared so that the same damage is not found again next time. The scan stops at
                ' the first such visible entity, and an exception from one entity is swallowed so
                ' the scan continues with the next.
                For Each vEnt As Entity In nearbyEntities
                    Try
                        If Exists(vEnt) Then
                            Native.Function.Call(Hash.SET_ENTITY_CAN_BE_DAMAGED, vEnt, True)
                            If Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, vEnt, user) Then
                                Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, vEnt)
                                If Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_VISIBLE, vEnt) Then
                                    hitEnt = vEnt
                                    If Not victimExists(victims, vEnt) Then
                                        Dim oVic As New TVictim(vEnt)
                                        If isPed(vEnt) Then
                                            setPedToRagdoll(vEnt, 2000, 2000, 0, True, True, False)
                                            damagePed(vEnt, 25 * beamPower, 1)
                                        End If
                                        oVic.flightDir = lDir
                                        oVic.bPlayVehCrashSound = False
                                        oVic.desiredSpeed = beamPower * 4
                                        victims.Add(oVic)
                                    End If
                                    Exit For
                                End If
                            End If
                        End If
                    Catch

                    End Try

                Next
                ' Fallback search starts 1 unit along the beam with range 200, and passes
                ' flightEntity instead of user while flying.
                If Not Exists(hitEnt) Then
                    Dim vehCheck As Entity = user
                    If bFlying Then vehCheck = flightEntity
                    hitEnt = getTargetedDistEntity(posFire + lDir, fireDir, 200, vehCheck, 0.25)

                End If


                ' victimExists keeps an entity from being added twice. Each new victim flies along
                ' the beam at 4 * beamPower.
                If Exists(hitEnt) AndAlso Not victimExists(victims, hitEnt) Then
                    Dim oVic As New TVictim(hitEnt)
                    If isPed(hitEnt) Then
                        setPedToRagdoll(hitEnt, 2000, 2000, 0, True, True, False)
                        damagePed(hitEnt, 25 * beamPower, 1)
                    End If
                    oVic.flightDir = lDir
                    oVic.bPlayVehCrashSound = False
                    oVic.desiredSpeed = beamPower * 4
                    victims.Add(oVic)
                End If
            End If
            Dim ins1 As Vector3 = posFire + lDir
            Dim ins2 As Vector3 = posFire + lDir * 50

            ' The bullet spans from 1 to 50 units along the beam and fires only when tickCounter is a
            ' multiple of 50.
            If tickCounter Mod 50 = 0 Then
                ' The bullet of bulletWeaponHash is owned by user, so damage it causes is
                ' attributed to the user.
                Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, ins1.X, ins1.Y, ins1.Z, ins2.X, ins2.Y, ins2.Z, 1, 1, bulletWeaponHash, user, 1, 1, 100.0)
            End If

            Dim hitPos As Vector3
            ' hitEnt is set only on ticks that are multiples of 100, so on other ticks hit effects
            ' are skipped and hitPos comes from getTargetedCoord.
            If Exists(hitEnt) Then
                hitPos = hitEnt.Position
                If Not isVehicle(hitEnt) Then
                    ' Pushes the entity along the beam, scaled by getFPSCoef(), at an offset of
                    ' WorldNorth + WorldEast from its origin.
                    hitEnt.ApplyForce(lDir * getFPSCoef(), Vector3.WorldNorth + Vector3.WorldEast)

                Else
                    ' Vehicles get doors 0 to 6 latched and their four side windows smashed, and
                    ' any failure here is swallowed.
                    Try
                        Dim oVeh As Vehicle = hitEnt
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 2)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 3)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 0)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 1)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 4)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 5)
                        Native.Function.Call(Hash.SET_VEHICLE_DOOR_LATCHED, oVeh, 6)
                        oVeh.SmashWindow(VehicleWindow.BackLeftWindow)
                        oVeh.SmashWindow(VehicleWindow.BackRightWindow)
                        oVeh.SmashWindow(VehicleWindow.FrontLeftWindow)
                        oVeh.SmashWindow(VehicleWindow.FrontRightWindow)
                    Catch

                    End Try
                End If
                ' Only type 1 adds lingering smoke and sets the entity on fire, and only when it
                ' is not already burning.
                If laserBeamType = 1 Then
                    ptfx_triggerOnCoord(hitPos, "scr_agency3b_linger_smoke", "scr_agencyheistb", Nothing, Nothing, 1.0)
                    If Not hitEnt.IsOnFire Then
                        Native.Function.Call(Hash.START_ENTITY_FIRE, hitEnt)
                    End If
                End If
                ptfx_triggerOnCoord(hitPos, "scr_fam1_blood_headshot", "scr_family1", Nothing, Nothing, 1.0)
            Else
                ' Without an entity, the impact point comes from a coordinate search of range 200.
                ' A result of Vector3.Zero is treated below as no impact.
                hitPos = getTargetedCoord(posFire + lDir, fireDir, 200)
            End If
            Dim lMultiplier, scaleCoef As Double
            lMultiplier = 1
            scaleCoef = 1
            ' Type 1 enlarges the explosion (1.5) and the lights (1.3), and then beamPower scales
            ' the lights. For example, beamPower 2 with type 1 gives scaleCoef 2.6.
            If laserBeamType = 1 Then
                lMultiplier = 1.5
                scaleCoef = 1.3
            End If
            scaleCoef *= beamPower
            ' Default colour: alpha 10–15, red 255, green 25–75, blue 25–50. Type 1 uses red
            ' 125–150, green 200–225 and blue 255. The Double values are converted to Integer when
            ' passed.
            Dim fxCol As Color = Color.FromArgb(10 + 5 * rand.NextDouble(), 255, 25 + 50 * rand.NextDouble(), 25 + 25 * rand.NextDouble())
            If laserBeamType = 1 Then
                fxCol = Color.FromArgb(10 + 5 * rand.NextDouble(), 125 + 25 * rand.NextDouble(), 200 + 25 * rand.NextDouble(), 255)
            End If
            ' A zero hitPos means neither search found anything, so no explosion, decal or impact
            ' light is produced.
            If hitPos <> Vector3.Zero Then
                ' An explosion needs type 1, or beamPower above 1.5, or a hit entity that is an
                ' object.
                If (laserBeamType = 1 OrElse beamPower > 1.5) OrElse (Exists(hitEnt) AndAlso isObject(hitEnt)) Then
                    If Now.Subtract(timerLastBeamExplosion).TotalMilliseconds > 100 * getTimeCoef() Then
                        timerLastBeamExplosion = Now
                        If Exists(hitEnt) Then
                            ' Explosion type 10 is owned by user, placed 0.1 above the impact,
                            ' with scale 0.1 * lMultiplier. Both branches pass the same arguments.
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, hitPos.X, hitPos.Y, hitPos.Z + 0.1, 10, 0.1 * lMultiplier, 0, 1, 0)
                        Else
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, hitPos.X, hitPos.Y, hitPos.Z + 0.1, 10, 0.1 * lMultiplier, 0, 1, 0)
                        End If
                        ' Stamps timerIgnoreExplosions with the moment of this explosion.
                        timerIgnoreExplosions = Now

                    End If
                End If
                ' Decal sizes are random within 0.5–0.7 for the burn and 0.6–0.8 for the impact
                ' mark, and type 1 adds 0.2 to both. They are placed only on ticks that are
                ' multiples of 50.
                Dim bscale As Double = 0.5
                Dim msscale As Double = 0.6
                If laserBeamType = 1 Then
                    bscale += 0.2
                    msscale += 0.2
                End If
                If tickCounter Mod 50 = 0 Then
                    addDecal(hitPos, TDecalTypes.burn2, bscale + 0.2 * rand.NextDouble, bscale + 0.2 * rand.NextDouble, 20, 0.5, 0.1, 0.1, 0.1)
                    addDecal(hitPos, TDecalTypes.bang_concrete_bang, msscale + 0.2 * rand.NextDouble, msscale + 0.2 * rand.NextDouble, 20, 0.5, 0, 0, 0)
                End If
                ' Impact lights sit 0.25 back along the beam from the hit point, toward the
                ' muzzle.
                Dim repPos As Vector3 = hitPos - lDir * 0.25

                If Exists(hitEnt) Then
                    ' An entity hit gets the same ranges but much higher intensities (500 and 100
                    ' times scaleCoef) than an empty impact (10 and 1).
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, repPos.X, repPos.Y, repPos.Z, fxCol.R, fxCol.G, fxCol.B, 0.35 * scaleCoef, 500 * scaleCoef)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, repPos.X, repPos.Y, repPos.Z, fxCol.R, fxCol.G, fxCol.B, 1 * scaleCoef, 100 * scaleCoef)
                Else
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, repPos.X, repPos.Y, repPos.Z, fxCol.R, fxCol.G, fxCol.B, 0.35 * scaleCoef, 10 * scaleCoef)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, repPos.X, repPos.Y, repPos.Z, fxCol.R, fxCol.G, fxCol.B, 1 * scaleCoef, 1.0 * scaleCoef)

                End If
            End If
            Dim stepSize, stepIncreaseFactor As Double
            stepSize = 0.01
            stepIncreaseFactor = 0.5
            ' zdiff goes to incrementVal together with stepSize on every beam step.
            zdiff = 0.01
            ' Finer steps are used when bAltMode is set. Looking behind overrides both with 0.0035.
            If bAltMode Then
                stepSize = 0.005
                zdiff = 0.005
            End If
            ' Only the player checks for looking behind. With type 1 this pulls the start back by
            ' the speed length clamped to [0.1, 0.9], and narrows the beam by 20%.
            Dim bLookingBehind As Boolean = bPlayer AndAlso getbLookingBehind(Me)
            If bLookingBehind Then
                stepSize = 0.0035
                zdiff = 0.0035
                If laserBeamType = 1 Then
                    curPos -= lDir * Math.Max(0.1, Math.Min(0.9, speed.Length()))
                    sWidth *= 0.8
                End If
            End If
            Dim i As Integer = 0
            Dim alpha As Integer
            Dim alpha2 As Integer
            Dim ssWidth, sw2 As Double
            ' Runs 101 steps (i from 0 to 100). Each step draws a white core marker, and draws a
            ' coloured outer marker every third step, or every step when looking behind. Widths
            ' get up to 0.03 of random jitter and are scaled by beamPower.
            Do Until i > 100
                ssWidth = (sWidth + 0.03 * rand.NextDouble()) * beamPower
                sw2 = (sWidth * 0.5 + 0.03 * rand.NextDouble()) * beamPower
                ' With fxCol.A at 10–15 and a factor of 0.5, the outer alpha is 30–32 and the core
                ' alpha starts at 100.
                alpha = Math.Min(255, fxCol.A + 50) * stepIncreaseFactor
                alpha2 = 200 * stepIncreaseFactor
                If bLookingBehind OrElse i Mod 3 = 0 Then
                    Native.Function.Call(Hash.DRAW_MARKER, 28, curPos.X, curPos.Y, curPos.Z, 0, 0, 0, 0, 0, 0, ssWidth, ssWidth, ssWidth, fxCol.R, fxCol.G, fxCol.B, alpha, 0, 0, 2, 0, 0, 0, 0)
                End If
                Native.Function.Call(Hash.DRAW_MARKER, 28, curPos.X, curPos.Y, curPos.Z, 0, 0, 0, 0, 0, 0, sw2, sw2, sw2, 255, 255, 255, alpha2, 0, 0, 2, 0, 0, 0, 0)
                ' This fires at i = 5, 10, …, 100, which is 20 times, adding two lights each time
                ' and lowering the factor by 0.01. The factor ends near 0.3, so the core alpha
                ' fades to about 60.
                If i > 1 AndAlso i Mod 5 = 0 Then
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, curPos.X, curPos.Y, curPos.Z, fxCol.R, fxCol.G, fxCol.B, 1 * scaleCoef, 10 * scaleCoef)
                    Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, curPos.X, curPos.Y, curPos.Z, fxCol.R, fxCol.G, fxCol.B, 2.5 * scaleCoef, 2 * scaleCoef)
                    If stepIncreaseFactor > 0.01 Then stepIncreaseFactor -= 0.01
                End If
                ' The width shrinks linearly. For example, type 0 goes from 0.1 to about 0.0899
                ' over 101 steps, before jitter and beamPower.
                sWidth -= density
                curPos += lDir * stepSize

                ' incrementVal receives stepSize and zdiff on every step.
                incrementVal(stepSize, zdiff, 0.3)

                i += 1
            Loop
        End Sub


        Partial Public Class TMeleeAttack
            ''' <summary>
            ''' The times are plain Doubles in increasing order: charge 0.15, hit 0.25, hold 0.255,
            ''' end 0.6.
            ''' </summary>
            Public bPerformingMeleeAttack As Boolean = False
            Dim animDict As TAnimDict
            Public startTime As Double = 0
            Public chargeTime As Double = 0.15
            Public hitTime As Double = 0.25
            Public holdTime As Double = 0.255
            Public endTime As Double = 0.6
            Dim startTargetDist As Vector3

            Public startSpeed As Double = 8
            Public playSpeed As Double = 1.1
            Public flags As Integer = 0
            Dim canHit As Boolean = False
            Dim playAnimSpeed As Double = 1
            Dim lastHit As Date = Now

            Public hitForceCoef As Double = 1
            ''' <summary>
            ''' Holds Integer values, not Entity references.
            ''' </summary>
            Dim hittedEntities As New List(Of Integer)
            Public stunTime As Integer = 3000
            Public damage As Integer = 150
            Public extraAttackerPush As Double = 0
            Public fxBone As Bone = Bone.SKEL_R_Hand
            Public speedCoef As Double = 1

            ''' <summary>
            ''' Keeps the ped and the owning TIronMan. animDict stays Nothing until setAnimSet is
            ''' called.
            ''' </summary>
            Public Sub New(pUser As Ped, pIM As TIronMan)
                user = pUser
                getIM = pIM
                If Not Exists(user) Then
                    Return
                End If
            End Sub
            ''' <summary>
            ''' Each call replaces animDict with a new TAnimDict and requests it.
            ''' </summary>
            Public Sub setAnimSet(sDict As String)
                animDict = New TAnimDict(sDict)
                animDict.request()
            End Sub
        End Class
    End Class
End Class
