' Runs a scripted melee strike for a ped and manages hand-held missile props. In TMeleeAttack,
' attack() arms the state, starts the animation and seeds the shared victimFlightDir. Each tick()
' call then advances the strike: it stops on ragdoll, vehicle, death or timeout, slows or speeds
' the animation around the charge and hold points, and pulls the user toward the target. Near
' hitTime it strikes the target, nearby peds and probed vehicles, each at most once per attack
' through hitHandles. Every hit queues a TVictim carrying the accumulated flight direction on
' TIronMan.victimList. TMissile creates a hidden prop attached to its user, registers it in
' missileList, and reset() reattaches it, releases its target lock or deletes it.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Imports NAudio
Imports NAudio.Dsp
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Imports Un4seen.Bass
Imports Un4seen.Bass.AddOn
Imports Un4seen.Bass.AddOn.Fx

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Partial Public Class TMeleeAttack

            ''' <summary>
            ''' True from attack() until any stop path clears it; tick() returns at once while it is
            ''' False.
            ''' </summary>
            Public bPerformingMeleeAttack As Boolean
            Public user As Ped
            Public anim As String

            ''' <summary>
            ''' The dictionary half of every play, query, speed and clear call, paired with anim.
            ''' </summary>
            Dim animDict As THelper.TAnimDict

            ''' <summary>
            ''' chargeTime, hitTime, holdTime and endTime are compared with the value from
            ''' anim_getAnimTime. A chargeTime or holdTime of -1 or lower switches that phase off,
            ''' because the checks test "&gt; -1".
            ''' </summary>
            Public chargeTime As Double
            Public hitTime As Double
            Public holdTime As Double
            Public endTime As Double

            Public target As Entity
            ''' <summary>
            ''' Last known target position, refreshed on every active tick while the target exists;
            ''' pulling and turning use it.
            ''' </summary>
            Dim v3TargetPos As Vector3

            Public playSpeed As Double
            Public flags As Int32

            ''' <summary>
            ''' Makes the stop cleanup (clear animation, re-enable ambient anims) run once per
            ''' attack, whichever path stops it first.
            ''' </summary>
            Dim bStopped As Boolean
            ''' <summary>
            ''' Ramp multiplier on play speed, stepped by 0.1 per tick; it is clamped to 1 at the
            ''' top and to 0.05 or 0.01 at the bottom.
            ''' </summary>
            Dim playSpeedCoef As Double

            Dim timerAttackStart As DateTime
            ''' <summary>
            ''' Offset in the user's local space; the hit handlers turn it into a normalized world
            ''' direction.
            ''' </summary>
            Public hitDir As Vector3

            ''' <summary>
            ''' Handles already struck in this attack. The hit window spans several ticks and three
            ''' hit paths, so without this list one entity would be hit repeatedly.
            ''' </summary>
            Dim hitHandles As List(Of Int32)

            Public stunTime As Int32
            Public damage As Int32

            ''' <summary>
            ''' Shared by all instances: attack() resets it to additionalDir and every hit adds one
            ''' unit vector, so hits within one attack build on each other.
            ''' </summary>
            Shared victimFlightDir As Vector3

            ''' <summary>
            ''' Force along the user's facing, applied on every tick inside the hit window; zero
            ''' skips it.
            ''' </summary>
            Public extraAttackerPush As Double
            Public fxBone As Bone

            Public speedCoef As Double

            ''' <summary>
            ''' Shared by all instances and copied into each queued victim's hitForceCoef.
            ''' </summary>
            Shared victimForceCoef As Double

            ''' <summary>
            ''' Advances the attack by one step, using elapsed wall time and the animation's current
            ''' time.
            ''' </summary>
            Public Sub tick()

                Try

                    If bPerformingMeleeAttack = False Then Return

                    ' Any of these states means the animation can no longer run, so the attack
                    ' ends and ragdoll is allowed again.
                    If (user.IsRagdoll OrElse user.IsGettingUp) OrElse user.IsGettingIntoAVehicle OrElse user.IsDead OrElse user.IsInVehicle Then

                        user.CanRagdoll = True

                        If bStopped = False Then

                            bStopped = True
                            bPerformingMeleeAttack = False
                            hitHandles.Clear()
                            user.Task.ClearAnimation(animDict.dict, anim)
                            THelper.enablePedAmbAnims(user)

                        End If

                        Return

                    End If

                    Dim bIsAnimPlaying As Boolean = THelper.anim_isPlayingPedAnim(user, animDict.dict, anim, 1)
                    Dim elapsedTime As Double = Now.Subtract(timerAttackStart).TotalMilliseconds

                    ' Two timeouts apply. One is a hard cap of 10 s scaled by getTimeCoef (a
                    ' coefficient of 0.5 gives 5000 ms). The other fires once more than 1 s has
                    ' passed without the animation playing, which leaves it time to start.
                    If elapsedTime > 10 * 1000 * THelper.getTimeCoef OrElse (elapsedTime > 1000 AndAlso bIsAnimPlaying = False) Then

                        bPerformingMeleeAttack = False
                        bStopped = True
                        hitHandles.Clear()
                        user.Task.ClearAnimation(animDict.dict, anim)
                        THelper.enablePedAmbAnims(user)
                        Return

                    End If

                    ' Skips the first 100 ms and any tick where the animation is not playing yet,
                    ' so speed and hit logic never act on a missing animation.
                    If elapsedTime < 100 OrElse bIsAnimPlaying = False Then Return

                    ' Passes endTime as the last argument; when this check fails, the Else branch
                    ' below ends the attack.
                    If THelper.anim_isPlayingPedAnim(user, animDict.dict, anim, endTime) Then

                        user.CanRagdoll = False

                        If THelper.Exists(target) Then v3TargetPos = target.Position
                        TIronMan.timerNoRagdoll = (Now.Subtract(New TimeSpan(0, 0, 1)))

                        ' Example: with playSpeed 1, speedCoef 1 and playSpeedCoef at 0.05, the animation
                        ' runs at 5% speed.
                        THelper.anim_setAnimSpeed(user, animDict.dict, anim, playSpeed * playSpeedCoef * speedCoef)

                        ' Every phase window below compares against this value.
                        Dim aniTime As Double = THelper.anim_getAnimTime(user, animDict.dict, anim)

                        If chargeTime > -1 Then

                            ' A window of ±0.017 around chargeTime holds the wind-up pose. playSpeedCoef
                            ' falls by 0.1 per tick.
                            If System.Math.Abs(aniTime - chargeTime) < 0.017 Then

                                ' From 1 the coefficient drops to about 0.1 after nine ticks and
                                ' then settles at 0.05. At that rate aniTime creeps through the
                                ' window, so the wind-up pose is held.
                                If playSpeedCoef > 0.05 Then playSpeedCoef -= 0.1 Else playSpeedCoef = 0.05

                            Else

                                ' Near holdTime the hold check below lowers playSpeedCoef, so it is not raised here.
                                If holdTime <= -1 OrElse System.Math.Abs(aniTime - holdTime) >= 0.017 Then
                                    ' Outside the charge window the coefficient climbs back by 0.1
                                    ' per tick, so full speed returns over about ten ticks.
                                    If playSpeedCoef < 1 Then playSpeedCoef += 0.1 Else playSpeedCoef = 1
                                End If

                                ' The pull force is the raw offset to the target scaled by
                                ' getFPSCoef, so it grows with distance: at 4 m with a coefficient
                                ' of 1 the force has length 4. Within 0.5 m no pull is applied.
                                If aniTime < hitTime AndAlso THelper.Exists(target) AndAlso v3TargetPos.DistanceTo(user.Position) > 0.5 Then

                                    user.ApplyForce((v3TargetPos - user.Position) * THelper.getFPSCoef)
                                    ' Halving a ped target's velocity on each pull tick keeps it
                                    ' from moving away while the user closes in.
                                    If THelper.isPed(target) Then
                                        target.Velocity *= 0.5
                                    End If

                                End If

                            End If

                        End If

                        ' Turns the user a quarter of the way toward the target per tick: facing
                        ' (1,0,0) with the target along (0,1,0) gives (0.75,0.25,0), about 18° of
                        ' turn.
                        If aniTime < hitTime AndAlso THelper.Exists(target) Then

                            Dim effectiveTVec = Vector3.Normalize(v3TargetPos - user.Position)
                            Dim effectiveHeading As Vector3 = THelper.RotationToDirection(user.Rotation)
                            effectiveHeading += (effectiveTVec - effectiveHeading) * 0.25
                            user.Heading = THelper.directionToHeading(effectiveHeading)

                        End If

                        If holdTime > -1 Then

                            If System.Math.Abs(aniTime - holdTime) < 0.017 Then

                                ' The hold point uses a lower floor of 0.01, so it freezes the
                                ' pose harder than the charge point.
                                If playSpeedCoef > 0.01 Then playSpeedCoef -= 0.1 Else playSpeedCoef = 0.01

                            ElseIf chargeTime <= -1 Then

                                ' With a charge point, the charge check above raises playSpeedCoef instead.
                                If playSpeedCoef < 1 Then playSpeedCoef += 0.1 Else playSpeedCoef = 1

                            End If

                        End If

                        ' The ±0.05 window lasts several ticks. Damage is limited to one hit per
                        ' entity, but the camera shake, turn and extra push repeat on each of
                        ' those ticks.
                        If System.Math.Abs(aniTime - hitTime) < 0.05 Then

                            Dim s As Vector3 = user.Position + Vector3.WorldUp
                            Dim e As Vector3 = user.Position + Vector3.WorldUp * 2
                            ' Fires one bullet owned by the user, from 1 m to 2 m straight above
                            ' the user's position.
                            Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, s.X, s.Y, s.Z, e.X, e.Y, e.Z, 1, 1, IronmanV.bulletWeaponHash, user, 1, 1, 100.0)

                            If THelper.Exists(target) Then

                                If hitHandles.Contains(target.Handle) = False Then

                                    hitHandles.Add(target.Handle)

                                    ' Vehicles, peds and everything else take separate handlers;
                                    ' anything that is neither a vehicle nor a ped is treated as a
                                    ' prop.
                                    If (THelper.isVehicle(target)) Then

                                        victimProcessMeleeHitHandler(target)
                                        IronmanV.screenFX(0.8)

                                    ElseIf (THelper.isPed(target)) Then

                                        applyPedHit(target)
                                        IronmanV.screenFX(0.4)

                                    Else

                                        target.Detach()
                                        applyPropHit(target)
                                        IronmanV.screenFX(0.5)

                                    End If

                                End If

                                GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02)

                                Dim effectiveTVec = Vector3.Normalize(v3TargetPos - user.Position)
                                Dim effectiveHeading As Vector3 = THelper.RotationToDirection(user.Rotation)
                                effectiveHeading += (effectiveTVec - effectiveHeading) * 0.25
                                user.Heading = THelper.directionToHeading(effectiveHeading)

                            End If

                            ' A point 1 m along the user's local Y offset. Peds within 2 m of the
                            ' user are struck only if they are also within 1 m of this point.
                            Dim vWep As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 1, 0)

                            For Each p In World.GetNearbyPeds(user, 2)
                                ' An error on one ped is swallowed so the remaining peds are still
                                ' checked.
                                Try
                                    If THelper.Exists(p) Then
                                        If hitHandles.Contains(p.Handle) = False Then

                                            If p.Position.DistanceTo(vWep) < 1 Then

                                                hitHandles.Add(p.Handle)

                                                applyPedHit(p)
                                                IronmanV.screenFX(0.4)
                                                GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02)

                                            End If

                                        End If
                                    End If

                                Catch

                                End Try
                            Next

                            Dim vPos As Vector3 = user.Position
                            Dim heading As Vector3 = THelper.RotationToDirection(user.Rotation)

                            Dim vTarget As Vector3 = vPos + heading * 1.5
                            Dim voffseti As Double = -0.3

                            Dim probedEnt As Entity

                            ' Probes from 0.2 m behind and 1 m above the user to 1.5 m ahead,
                            ' raising the end height in 0.1 steps from -0.3 toward 0.4. The first
                            ' vehicle found ends the loop; other entities do not stop it.
                            Do

                                probedEnt = THelper.getTargetedDistEntity(vPos - (heading * 0.2) + Vector3.WorldUp, vTarget + Vector3.WorldUp * voffseti, 2.5, Game.Player.Character)
                                If THelper.Exists(probedEnt) Then

                                    If (THelper.isVehicle(probedEnt)) Then

                                        Dim veh As Vehicle = probedEnt
                                        If THelper.Exists(veh) Then

                                            If (hitHandles.Contains(veh.Handle) = False) Then

                                                hitHandles.Add(veh.Handle)

                                                victimProcessMeleeHitHandler(veh)
                                                IronmanV.screenFX(0.8)
                                                GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02)

                                            End If

                                        End If

                                        Exit Do

                                    End If

                                End If

                                voffseti += 0.1

                            Loop While voffseti <= 0.4

                            ' Keeps pushing the user forward through the hit window.
                            If extraAttackerPush <> 0 Then user.ApplyForce(THelper.RotationToDirection(user.Rotation) * extraAttackerPush * THelper.getFPSCoef)

                        End If

                    Else

                        ' Reached once the check against endTime fails; the attack ends with the
                        ' same cleanup as the other stop paths.
                        user.CanRagdoll = True

                        If bStopped = False Then

                            bStopped = True
                            bPerformingMeleeAttack = False
                            hitHandles.Clear()
                            user.Task.ClearAnimation(animDict.dict, anim)
                            THelper.enablePedAmbAnims(user)

                        End If

                    End If

                Catch ex As Exception

                    ' Any exception ends the attack with the same cleanup, so the user is not left
                    ' unable to ragdoll with the animation stuck.
                    user.CanRagdoll = True

                    If bStopped = False Then

                        bStopped = True
                        bPerformingMeleeAttack = False
                        hitHandles.Clear()
                        user.Task.ClearAnimation(animDict.dict, anim)
                        THelper.enablePedAmbAnims(user)

                    End If

                End Try

            End Sub

            ''' <summary>
            ''' Bleeds, damages and ragdolls a struck ped, queues it as a victim, and pulls every
            ''' ped sharing its vehicle out of it.
            ''' </summary>
            Private Sub applyPedHit(p As Ped)

                THelper.applyPedBloogDamage(p, "BigRunOverByVehicle")
                ' Next(-10, 11) returns -10 to 10, so a damage of 50 yields 40 to 60.
                Dim nDmg As Int32 = damage + IronmanV.rand.Next(-10, 11)

                THelper.damagePed(p, nDmg, 1)
                ' stunTime is passed as both ragdoll time arguments.
                THelper.setPedToRagdoll(p, stunTime, stunTime, 0, False, False, False)

                Dim hp As Vector3

                Native.Function.Call(CType(&HBC9AE166038A5CECUL, Hash), user)

                ' Subtracting the user's world origin from the world point at hitDir rotates
                ' hitDir into world space. If hitDir is (0,1,0), the result is the user's forward
                ' direction whatever the heading.
                hp = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim tmp As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                hp = Vector3.Normalize(hp - tmp)

                ' Not renormalized, so the vector keeps growing: with a zero additionalDir, two
                ' forward hits leave it at length 2.
                victimFlightDir += hp

                Dim victim As New THelper.TVictim(p)
                victim.flightDir = victimFlightDir
                victim.hitForceCoef = victimForceCoef

                TIronMan.victimList.Add(victim)

                Dim veh As Vehicle = p.CurrentVehicle
                If THelper.Exists(veh) Then

                    ' Peds within 15 m of the victim that share its vehicle are ordered out with
                    ' flag 4096 and ragdolled for 3000.
                    For Each p2 In World.GetNearbyPeds(p, 15)

                        Try

                            If THelper.Exists(p2) AndAlso p2.CurrentVehicle = veh Then

                                Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, p2, veh, 4096)
                                p2.CanRagdoll = True
                                Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, p2, 3000, 3000, 0, 0, 0)

                            End If

                        Catch

                        End Try

                    Next

                End If

            End Sub

            ''' <summary>
            ''' Vehicle counterpart of applyPedHit: it adds to the flight direction, wrecks doors
            ''' and windows, queues the vehicle, plays an impact effect at fxBone and throws out the
            ''' occupants.
            ''' </summary>
            Private Sub victimProcessMeleeHitHandler(v As Vehicle)

                Dim hp As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim tmp As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                hp = Vector3.Normalize(hp - tmp)

                victimFlightDir += hp

                ' Door indices 0 to 7 each break independently with a 50% chance.
                For v1 As Int16 = 0 To 7

                    If IronmanV.rand.NextDouble < 0.5 Then v.BreakDoor(CType(v1, VehicleDoor))

                Next

                v.SmashWindow(VehicleWindow.BackLeftWindow)
                v.SmashWindow(VehicleWindow.BackRightWindow)
                v.SmashWindow(VehicleWindow.FrontLeftWindow)
                v.SmashWindow(VehicleWindow.FrontRightWindow)

                Dim victim As New THelper.TVictim(v)
                victim.flightDir = victimFlightDir
                victim.hitForceCoef = victimForceCoef

                TIronMan.victimList.Add(victim)

                THelper.ptfx_triggerOnPedBone(user, fxBone, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)

                ' Occupants are searched within 15 m of the user, not of the vehicle.
                For Each p In World.GetNearbyPeds(user, 15)

                    Try

                        If THelper.Exists(p) AndAlso p.CurrentVehicle = v Then

                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, p, v, 4096)
                            p.CanRagdoll = True
                            Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, p, 3000, 3000, 0, 0, 0)

                        End If

                    Catch

                    End Try

                Next

            End Sub

            ''' <summary>
            ''' Frees a struck prop, sets off an owned explosion at its position credited to the
            ''' user, and queues it as a victim with the shared flight direction.
            ''' </summary>
            Private Sub applyPropHit(p As Prop)

                Native.Function.Call(CType(&H406137F8EF90EAF5UL, Hash), p, 1)
                p.Detach()
                ' Detaching and unfreezing let the explosion and the later victim processing move
                ' the prop.
                p.FreezePosition = False

                Dim targetPos As Vector3 = p.Position
                Native.Function.Call(CType(&H7503F7948F491A7UL, Hash), targetPos.X, targetPos.Y, targetPos.Z)
                Native.Function.Call(CType(&HC9156DC11411A9EAUL, Hash), targetPos.X, targetPos.Y, targetPos.Z)
                Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, targetPos.X, targetPos.Y, targetPos.Z, 10, 0.3, 0, 1, 0)

                ' Sets the timer to now, whereas tick() sets it one second earlier.
                TIronMan.timerNoRagdoll = Now

                Dim hp As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim tmp As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                hp = Vector3.Normalize(hp - tmp)

                victimFlightDir += hp

                Dim victim As New THelper.TVictim(p)
                victim.flightDir = victimFlightDir
                victim.hitForceCoef = victimForceCoef

                TIronMan.victimList.Add(victim)

                THelper.ptfx_triggerOnPedBone(user, fxBone, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)

            End Sub

            ''' <summary>
            ''' Arms the attack. Tasks are cleared before the animation starts, and hitHandles is
            ''' emptied so entities struck by an earlier attack can be hit again.
            ''' </summary>
            Public Sub attack(eTarget As Entity, additionalDir As Vector3)

                target = eTarget

                bStopped = False
                bPerformingMeleeAttack = True
                timerAttackStart = Now
                hitHandles.Clear()
                user.CanRagdoll = False
                user.Task.ClearAllImmediately()

                THelper.disablePedAmbAnims(user)
                THelper.anim_playPedAnim(user, animDict.dict, anim, 8, flags, False)

                If THelper.Exists(target) Then v3TargetPos = target.Position

                If THelper.Exists(target) Then
                    ' Velocity is set to the raw offset, so a target 6 m away gives 6 m/s toward
                    ' it.
                    user.Velocity = target.Position - user.Position
                Else
                    ' Leaves target as Nothing when it does not exist, so every later
                    ' Exists(target) check fails the same way.
                    target = Nothing
                End If

                ' Because the field is shared, starting any attack resets the accumulated
                ' direction for all instances.
                victimFlightDir = additionalDir

            End Sub

        End Class

        Partial Public Class TMissile

            Public missile As Prop = Nothing
            Public user As Ped = Nothing
            Public target As Entity = Nothing

            Public targetVec As Vector3 = Vector3.Zero
            ''' <summary>
            ''' Only an unlaunched missile (False) is reattached, hidden or reset by the methods
            ''' below.
            ''' </summary>
            Public bLaunched As Boolean = False

            Private launchTime As DateTime
            Private bResetCollisionRecords As Boolean = True

            Dim missileSpeed As Double = 55

            Private missileType As TMissileType = TMissileType.dart

            Private currentDirection As Vector3
            Private targetDir As Vector3

            Private fxHandle As Int32 = -1
            Private flightSoundID As Int32 = -1
            Private flightTimeCounter As Int32 = 0

            Dim steering As Double = 0

            ''' <summary>
            ''' pType maps onto TMissileType by value (0 dart, 1 missile). Attaching and registering
            ''' in missileList happen only if the prop was actually created.
            ''' </summary>
            Public Sub New(pType As Int16, pUser As Entity)

                missileType = pType
                user = pUser

                missile = World.CreateProp(IronmanV.modelMissile, THelper.getCreationPos(15, 15), False, False)

                If THelper.Exists(missile) Then

                    attachMissile()

                    TIronMan.missileList.Add(Me)

                    ' The sound plays only for the player's own character.
                    If user = Game.Player.Character Then THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")

                End If

            End Sub

            ''' <summary>
            ''' Does nothing once the missile is launched. Otherwise it clears the target, picks the
            ''' type from the gun mode and reattaches the prop; with bDelete it also removes the
            ''' prop and drops the reference.
            ''' </summary>
            Public Sub reset(tmpGunMode As TGunMode, Optional bDelete As Boolean = False)

                If bLaunched = False Then

                    If bDelete = False Then

                        Dim ind As Int32 = -1
                        ' Removes the first lock entry for this missile's target; this is skipped
                        ' when deleting.
                        For Each lockEntry As TMissileTarget In playerAttackingTargets
                            If lockEntry.target = target Then
                                ind = playerAttackingTargets.IndexOf(lockEntry)
                                Exit For
                            End If
                        Next

                        If ind > -1 Then playerAttackingTargets.RemoveAt(ind)

                    End If

                    target = Nothing

                    ' Gun modes other than darts and missiles leave the type unchanged.
                    If tmpGunMode = TGunMode.darts Then
                        missileType = TMissileType.dart
                    ElseIf tmpGunMode = TGunMode.missiles Then
                        missileType = TMissileType.missile
                    End If

                    bLaunched = False
                    ' Detaches first, so attachMissile binds the prop afresh to the user's current
                    ' bone.
                    missile.Detach()
                    attachMissile()

                    If bDelete Then

                        ' Errors are ignored here so that the reference is always dropped
                        ' afterwards.
                        Try

                            missile.Detach()
                            missile.IsVisible = False
                            missile.MarkAsNoLongerNeeded()
                            missile.Position = Vector3.Zero

                        Catch

                        End Try

                        missile = Nothing

                    End If

                End If

            End Sub

            ''' <summary>
            ''' Attaches the prop at the bone index getPedBoneIndex returns for 57005, with zero
            ''' offset and rotation, and keeps it invisible while carried.
            ''' </summary>
            Public Sub attachMissile()

                If bLaunched = False Then

                    missile.AttachTo(user, THelper.getPedBoneIndex(user, 57005), Vector3.Zero, Vector3.Zero)
                    missile.IsVisible = False

                End If

            End Sub

            Public Sub hideMissile()
                If bLaunched = False Then missile.IsVisible = False
            End Sub

            ''' <summary>
            ''' reset maps TGunMode.darts to dart and TGunMode.missiles to missile.
            ''' </summary>
            Public Enum TMissileType
                dart
                missile
            End Enum

        End Class

    End Class

End Class
