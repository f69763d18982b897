' Drives the character's close-range and ranged attacks: a multi-stage dash-and-slam toward a
' target entity, a rotating set of melee takedowns, and gun attacks chosen by the current gun
' mode. SetliftStabilizerEntity arms the dash, and manageCustomLiftStabiliserAnims advances it one
' step per call through state 0 (wind-up), 1 (charge and impact), 2 (held landing pose) and 3
' (recovery). These stages share targetDirection, liftStabilizerPosTmp and
' liftStabilizerRotationTmp. meleeAttack chooses between that dash and an in-place takedown, and
' attackWithGuns sends gun attacks to the machine gun, missile or laser handlers; both refuse to
' act while a takedown or dash is running.
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports THelper


Partial Public Class IronmanV
    Inherits Script


    Partial Public Class TIronMan

#Region "Lift stabilizer"
        ''' <summary>
        ''' Set by attackWithMissiles only when canFireHammerDroneGun allows a shot: the time of the
        ''' shot and the point it aims at.
        ''' </summary>
        Private timerHammerDroneGunShot As DateTime
        Private hammerDroneGunTarget As Vector3

        ''' <summary>
        ''' Stamped by attackWithGuns each time a gun attack gets past its guards, before the gun
        ''' mode is checked.
        ''' </summary>
        Private timerShootStarted As DateTime

        ''' <summary>
        ''' liftStabilizerEnabled gates the whole per-frame dash routine, and liftStabilizerState
        ''' holds its stage (0 to 3), which only matters while the flag is True.
        ''' </summary>
        Private liftStabilizerEnabled As Boolean
        Private liftStabilizerEntity As Entity
        ''' <summary>
        ''' Unit vector from the user to the dash target. It is refreshed in state 0, and in state 1
        ''' only while the user is more than 10 units from the aim point, so the final approach
        ''' keeps a fixed line.
        ''' </summary>
        Private targetDirection As Vector3
        ''' <summary>
        ''' Aim point of the dash: one unit short of the target along targetDirection, with its
        ''' height snapped to the ground unless the target is in the air.
        ''' </summary>
        Private liftStabilizerPosTmp As Vector3
        Private liftStabilizerState As Short

        Private timerLiftStabilizerAnim As DateTime
        ''' <summary>
        ''' Heading derived from targetDirection in state 0 and forced onto both the user and
        ''' flightEntity on every later frame of the dash.
        ''' </summary>
        Private liftStabilizerRotationTmp As Double

        ''' <summary>
        ''' Vector3.Zero means "not yet measured". SetliftStabilizerEntity resets it, so the first
        ''' state-0 call records the target's dimensions and its starting distance exactly once per
        ''' dash.
        ''' </summary>
        Private liftStabilizerEntityDimension As Vector3
        Private bLiftStabilizerHighSpeedAttack As Boolean
        ''' <summary>
        ''' Starting distance to the target, which sets the arrival tolerance of a high-speed dash.
        ''' </summary>
        Private liftStabilizerEntityDist As Double
#End Region

#Region "Melee attack"
#End Region

#Region "Flight"

        Private missileTarget As Vector3

#End Region

#Region "Animation"
        Private targetRotation As Vector3
#End Region

#Region "Missiles"
        Private timerMissilesAnimsCleared As DateTime

        ''' <summary>
        ''' Set to 0.035 on every missile-mode call while the hammer drone gun is fitted.
        ''' </summary>
        Private hammerDroneGunCoef As Double
        ''' <summary>
        ''' Added to every heading passed through setUserHeading.
        ''' </summary>
        Private userHeadingOffset As Double

#End Region


        ''' <summary>
        ''' Runs one frame of the dash. Each state either holds the current pose or moves to the
        ''' next state, and the method returns at once unless a dash was armed by
        ''' SetliftStabilizerEntity.
        ''' </summary>
        Private Sub manageCustomLiftStabiliserAnims()
            If Not liftStabilizerEnabled Then Exit Sub

            If liftStabilizerState = 0 Then
                ' If the target has vanished, the direction, aim point and heading from earlier
                ' frames stay in use.
                If THelper.Exists(liftStabilizerEntity) Then
                    If liftStabilizerEntityDimension = Vector3.Zero Then
                        liftStabilizerEntityDimension = liftStabilizerEntity.Model.GetDimensions()
                        liftStabilizerEntityDist = liftStabilizerEntity.Position.DistanceTo(user.Position)
                    End If
                    targetDirection = Vector3.Normalize(liftStabilizerEntity.Position - user.Position)
                    liftStabilizerPosTmp = liftStabilizerEntity.Position - targetDirection
                    liftStabilizerPosTmp.Z += liftStabilizerEntityDimension.Z * 0.5
                    liftStabilizerPosTmp.Z = THelper.getGroundPos(liftStabilizerEntity.Position + Vector3.WorldUp).Z
                    liftStabilizerRotationTmp = THelper.directionToHeading(targetDirection)
                End If

                ' Small push away from the target (negative factor) during the wind-up, scaled by
                ' THelper.getFPSCoef.
                flightEntity.ApplyForce(targetDirection * -0.5F * THelper.getFPSCoef)
                flightEntity.Heading = liftStabilizerRotationTmp

                targetRotation.Z = THelper.directionToRotation(targetDirection, 0).Z

                Dim animTime As Double = THelper.anim_getAnimTime(user, animDictThrow.dict, "throw_m_fb_left")
                ' The throw clip plays at half speed until 0.08 and then creeps at 0.1, holding
                ' the wind-up pose.
                If animTime < 0.08 Then
                    THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.5)
                Else
                    THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.1)
                End If

                timerIgnoreExplosions = Now
                ' A high-speed dash leaves the wind-up at once. Otherwise it waits at least 200 ms
                ' and until the 0.091 animation check fails. The clip is then set back to full
                ' speed for the charge.
                If bLiftStabilizerHighSpeedAttack OrElse (Now.Subtract(timerLiftStabilizerAnim).TotalMilliseconds > 200 AndAlso
                   Not THelper.anim_isPlayingPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 0.091)) Then

                    THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 1)
                    liftStabilizerState = 1

                    If Me.bPlayer Then
                        GameplayCamera.Shake(CameraShake.SkyDiving, 1.5F)
                        If Not bLiftStabilizerHighSpeedAttack Then
                            ' The RaceTurbo effect starts only for the player on a normal dash,
                            ' but every exit path stops it.
                            Native.Function.Call(Hash.START_SCREEN_EFFECT, "RaceTurbo", 0, True)
                        End If
                    End If
                End If

            ElseIf liftStabilizerState = 1 Then
                ' Despite its name, "velocity" is the distance to the aim point, not a speed.
                Dim velocity As Double = user.Position.DistanceTo(liftStabilizerPosTmp)

                If THelper.Exists(liftStabilizerEntity) Then
                    If velocity > 10 Then _
                    targetDirection = Vector3.Normalize(liftStabilizerEntity.Position - user.Position)
                    liftStabilizerPosTmp = liftStabilizerEntity.Position - targetDirection
                    ' Airborne targets keep their own height, so the user follows them up instead
                    ' of aiming at the ground.
                    If Not liftStabilizerEntity.IsInAir Then _
                    liftStabilizerPosTmp.Z = THelper.getGroundPos(liftStabilizerEntity.Position + Vector3.WorldUp).Z
                End If

                timerIgnoreExplosions = Now

                ' The charge force is 5 for a high-speed dash and 15 for a normal one, applied
                ' every frame.
                If bLiftStabilizerHighSpeedAttack Then
                    flightEntity.ApplyForce(targetDirection * 5.0F * THelper.getFPSCoef)
                Else
                    flightEntity.ApplyForce(targetDirection * 15.0F * THelper.getFPSCoef)
                End If
                flightEntity.Heading = liftStabilizerRotationTmp

                targetRotation.Z = THelper.directionToRotation(targetDirection, 0).Z

                Dim animTime As Double = THelper.anim_getAnimTime(user, animDictThrow.dict, "throw_m_fb_left")
                ' Nearly freezes the throw clip (speed 0.01) once it passes 0.209, or 0.1 on a
                ' high-speed dash.
                If animTime > 0.209 OrElse (bLiftStabilizerHighSpeedAttack AndAlso animTime > 0.1) Then _
                THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.01)


                velocity = user.Position.DistanceTo(liftStabilizerPosTmp)
                ' Distance to a point one unit past the aim point. If it is smaller than the
                ' distance to the aim point, the user has gone more than half a unit beyond it:
                ' for example, at 0.6 units past, the distances are 0.4 against 0.6, so this
                ' counts as arrival.
                Dim velocityTarget As Double = user.Position.DistanceTo(liftStabilizerPosTmp + targetDirection)

                ' Timeout for the charge: 3 seconds scaled by THelper.getTimeCoef. Ending on
                ' timeout skips the impact.
                Dim waitTime As Boolean = Now.Subtract(timerLiftStabilizerAnim).TotalMilliseconds > 3000 * THelper.getTimeCoef


                Dim maxDistanceCorrection As Double = 1

                If bLiftStabilizerHighSpeedAttack Then
                    ' A high-speed dash accepts arrival within the start distance times 4/25,
                    ' capped at 4. A 10-unit start gives 1.6; 25 or more gives 4.
                    maxDistanceCorrection = System.Math.Min(4, liftStabilizerEntityDist * 4 / 25)
                End If

                ' Arrival happens on any of these: within tolerance, overshoot, timeout, or
                ' touching the target.
                If velocity < maxDistanceCorrection OrElse velocityTarget < velocity OrElse
                    waitTime OrElse (THelper.Exists(liftStabilizerEntity) AndAlso
                    flightEntity.IsTouching(liftStabilizerEntity)) Then


                    If bFlying Then
                        If user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then toggleFlight(True)
                    End If

                    If Me.bPlayer Then GameplayCamera.StopShaking()

                    ' Sets the velocity to the remaining offset so the user ends up on the aim
                    ' point instead of keeping the charge speed.
                    user.Velocity = liftStabilizerPosTmp - user.Position
                    user.Heading = liftStabilizerRotationTmp
                    user.CanRagdoll = True
                    user.CanRagdoll = False
                    THelper.avoidRagdoll(user, 5000, False)
                    user.Task.ClearAllImmediately()

                    ' A real hit rather than a timeout.
                    If Not waitTime Then
                        If Me.bPlayer Then IronmanV.screenFX(0.8)

                        If Not bLiftStabilizerHighSpeedAttack Then
                            THelper.anim_playPedAnim(user, animDictDashSlam.dict, "crash_exit_roof", 10, THelper.animFlags.normal, False)
                            THelper.playSoundFromEntity(-1, "FAMILY3_REAR_END_MASTER", user, "")
                        Else
                            ' The dash flags are cleared before chaining into meleeAttack, because
                            ' SetliftStabilizerEntity does nothing while liftStabilizerEnabled is
                            ' set. bGACall True waives meleeAttack's 6.5-unit range check. Exit
                            ' Sub skips the shockwave below.
                            liftStabilizerState = 0
                            liftStabilizerEnabled = False
                            user.IsInvincible = False
                            Native.Function.Call(Hash.STOP_SCREEN_EFFECT, "RaceTurbo")

                            'exit liftStabilizer state after melee attack
                            meleeAttack(liftStabilizerEntity, 1.3, True)
                            Exit Sub
                        End If


                        Dim pos As Vector3 = user.Position

                        ' Against a helicopter or plane, the blast is centred on the aircraft.
                        ' Below 300 health it is also sent out of control and its passengers are
                        ' passed to evadePassengers.
                        If THelper.Exists(liftStabilizerEntity) AndAlso THelper.isVehicle(liftStabilizerEntity) AndAlso
                            (liftStabilizerEntity.Model.IsHelicopter OrElse liftStabilizerEntity.Model.IsPlane) Then
                            pos = liftStabilizerEntity.Position
                            If liftStabilizerEntity.Health < 300 Then
                                Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, liftStabilizerEntity, 1, 1)
                                THelper.evadePassengers(liftStabilizerEntity, user, GTA.Native.WeaponHash.AdvancedRifle)
                            End If
                        End If

                        ' Explosion owned by the user, centred on the user or on the aircraft.
                        Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, pos.X, pos.Y, pos.Z, 10, 1.0, 1, 1, 0)

                        ' Counts the peds hit. More than 3 makes the player's character call
                        ' jarvisSpeech(0).
                        Dim robotlegsHitCount As Integer = 0

                        Dim pedsList = World.GetNearbyPeds(user, 10)

                        ' Each ped within 10 units other than the user is ragdolled, takes 150
                        ' damage and is queued as a victim thrown away from the user, tilted up by
                        ' one unit. A failure on one ped is swallowed so the loop goes on.
                        For Each ped In pedsList
                            Try
                                If THelper.Exists(ped) AndAlso ped.Handle <> user.Handle Then
                                    THelper.setPedToRagdoll(ped, 5000, 5000, 0, True, True, False)
                                    THelper.damagePed(ped, 150, 1)

                                    Dim victim As New THelper.TVictim(ped)
                                    victim.flightDir = Vector3.Normalize(ped.Position + Vector3.WorldUp - user.Position)
                                    victim.hitForceCoef = 1.0
                                    victims.Add(victim)
                                    robotlegsHitCount += 1
                                End If
                            Catch

                            End Try
                        Next

                        ' Vehicles within 10 units are queued the same way but not counted;
                        ' helicopters also get a stronger owned explosion.
                        For Each veh In World.GetNearbyVehicles(user, 10)
                            Try
                                If THelper.Exists(veh) Then
                                    Dim victim As New THelper.TVictim(veh)
                                    victim.flightDir = Vector3.Normalize(veh.Position + Vector3.WorldUp - user.Position)
                                    victim.hitForceCoef = 1.0
                                    victims.Add(victim)
                                    If veh.Model.IsHelicopter Then
                                        Dim p As Vector3 = veh.Position
                                        Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, p.X, p.Y, p.Z, 10, 3.0, 1, 1, 0)
                                    End If
                                End If

                            Catch

                            End Try
                        Next


                        If bPlayer AndAlso robotlegsHitCount > 3 Then jarvisSpeech(0)


                        THelper.ptfx_triggerOnEntity(user, "bul_carmetal", "scr_fbi5a", Vector3.WorldDown * 0.9F, Vector3.Zero, 2.5)

                        THelper.ptfx_triggerOnEntity(user, "scr_carsteal4_tyre_spiked", "scr_carsteal3", New Vector3(0, 0, -0.5), New Vector3(0, 90, -90), 1.0)
                        If bPlayer Then GameplayCamera.Shake(CameraShake.SmallExplosion, 0.5F)

                        timerIgnoreExplosions = Now

                    Else
                        ' Timeout path: the dash ends without an impact and flight is toggled,
                        ' after a 500 ms script wait for the player.
                        liftStabilizerState = 0
                        liftStabilizerEnabled = False
                        user.IsInvincible = False
                        Native.Function.Call(Hash.STOP_SCREEN_EFFECT, "RaceTurbo")

                        If Not bFlying Then
                            If bPlayer Then Script.Wait(500)
                            toggleFlight(True)
                        End If
                    End If

                    ' After either branch, a user still more than 3 units above ground ends the
                    ' dash. State 2 is set below anyway, but it only runs while
                    ' liftStabilizerEnabled is still True, which in practice means after a ground
                    ' impact.
                    If user.Position.Z - THelper.getGroundPos(user.Position).Z > 3 Then
                        liftStabilizerState = 0
                        liftStabilizerEnabled = False
                        user.IsInvincible = False
                        Native.Function.Call(Hash.STOP_SCREEN_EFFECT, "RaceTurbo")

                        If Not bFlying Then
                            If bPlayer Then Script.Wait(500)
                            toggleFlight(False)
                        End If

                    End If
                    liftStabilizerState = 2
                    timerLiftStabilizerAnim = Now

                End If

            ElseIf liftStabilizerState = 2 Then
                ' Pulls the user down while within 3 units of the ground, so the landing pose
                ' stays planted.
                If user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then user.Velocity += Vector3.WorldDown * 0.2F

                user.Heading = liftStabilizerRotationTmp
                ' Pins crash_exit_roof at 0.749 with speed 0.01 for 500 ms (time-scaled), then
                ' lets it play out at speed 1.5 in state 3.
                THelper.anim_setAnimSpeed(user, animDictDashSlam.dict, "crash_exit_roof", 0.01)
                THelper.anim_setAnimTime(user, animDictDashSlam.dict, "crash_exit_roof", 0.749)
                flightEntity.Heading = liftStabilizerRotationTmp

                If Now.Subtract(timerLiftStabilizerAnim).TotalMilliseconds > 500 * THelper.getTimeCoef Then
                    THelper.anim_setAnimSpeed(user, animDictDashSlam.dict, "crash_exit_roof", 1.5F)
                    liftStabilizerState = 3
                End If


            ElseIf liftStabilizerState = 3 Then
                If user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then user.Velocity += Vector3.WorldDown * 0.3F


                ' Once the recovery clip is past the 0.85 check, the dash ends and the clip is
                ' cleared. Flight is toggled again if the user is more than 3 units up.
                If Not THelper.anim_isPlayingPedAnim(user, animDictDashSlam.dict, "crash_exit_roof", 0.85) Then
                    liftStabilizerEnabled = False
                    Native.Function.Call(Hash.STOP_SCREEN_EFFECT, "RaceTurbo")
                    liftStabilizerState = 0
                    user.Task.ClearAnimation(animDictDashSlam.dict, "crash_exit_roof")
                    user.IsInvincible = False

                    If user.Position.Z - THelper.getGroundPos(user.Position).Z > 3 Then
                        If Not bFlying Then
                            If bPlayer Then Script.Wait(500)
                            toggleFlight(False)
                        End If
                    End If

                End If


            End If

        End Sub

        ''' <summary>
        ''' Arms the dash. Since AndAlso binds tighter than OrElse, it is ignored when a dash is
        ''' already active, when flying with bHighSpeedAttach set, or when canLiftEnt fails. Setting
        ''' bPrepareMissileLaunch and clearing bClearAttackAnims makes the next attackWithMissiles
        ''' clear the animations and restart the launch timer.
        ''' </summary>
        Private Sub SetliftStabilizerEntity(ByVal targetEntity As Entity, ByVal bHighSpeedAttack As Boolean)
            If liftStabilizerEnabled OrElse bFlying AndAlso bHighSpeedAttach Then Exit Sub

            If Not canLiftEnt() Then Exit Sub

            bLiftStabilizerHighSpeedAttack = bHighSpeedAttack

            liftStabilizerEnabled = True
            liftStabilizerState = 0
            liftStabilizerEntity = targetEntity
            liftStabilizerEntityDimension = Vector3.Zero
            If Not bFlying Then toggleFlight(True)

            user.Task.ClearAllImmediately()

            THelper.anim_playPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 8, THelper.animFlags.normal, False)
            timerLiftStabilizerAnim = Now

            targetDirection = Vector3.Normalize(liftStabilizerEntity.Position - user.Position)
            bClearAttackAnims = False
            bPrepareMissileLaunch = True
        End Sub

        ''' <summary>
        ''' True while any takedown is in progress; used as a lock by meleeAttack and
        ''' attackWithGuns.
        ''' </summary>
        Private Function preparingMeleeAttack() As Boolean
            For Each meleeAttack In meleeAttacks
                If meleeAttack.bPerformingMeleeAttack Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Flying, or a target beyond 6.5 units (unless bGACall), turns the attack into a dash. Its
        ''' high-speed flag is Not bFlying, so a ground dash at a distant target is the high-speed
        ''' kind, which calls back here with bGACall on arrival.
        ''' </summary>
        Public Sub meleeAttack(eTarget As Entity, Optional dSpeedCoef As Double = 1.0, Optional bGACall As Boolean = False)

            If Not canLiftEnt() Then Exit Sub

            If bFlying OrElse (eTarget.Position.DistanceTo(user.Position) > 6.5 AndAlso Not bGACall) Then
                SetliftStabilizerEntity(eTarget, Not bFlying)
            ElseIf bFlying AndAlso bHighSpeedAttach Then
                Exit Sub
            Else

                If preparingMeleeAttack() Then Exit Sub

                ' The five takedowns are built on first use. hitTime and endTime are positions
                ' within each clip, and all play at speed 1.5.
                If meleeAttacks.Count = 0 Then
                    Dim attack As TIronMan.TMeleeAttack

                    attack = New TIronMan.TMeleeAttack(user, Me)

                    attack.anim = "plyr_takedown_front_uppercut"
                    attack.setAnimSet("melee@unarmed@streamed_core")
                    attack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2
                    attack.playSpeed = 1.5
                    attack.hitTime = 0.234
                    attack.endTime = 0.529

                    meleeAttacks.Add(attack)

                    attack = New TIronMan.TMeleeAttack(user, Me)

                    attack.anim = "plyr_psycho_front_takedown"
                    attack.setAnimSet("melee@unarmed@streamed_core_psycho")
                    attack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2
                    attack.playSpeed = 1.5
                    attack.extraAttackerPush = 1.1
                    attack.hitTime = 0.185
                    attack.endTime = 0.307

                    meleeAttacks.Add(attack)

                    attack = New TIronMan.TMeleeAttack(user, Me)

                    attack.anim = "plyr_psycho_front_takedown_b"
                    attack.setAnimSet("melee@unarmed@streamed_core_psycho")
                    attack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2
                    attack.playSpeed = 1.5
                    attack.extraAttackerPush = 1.2
                    attack.hitTime = 0.267
                    attack.endTime = 0.442

                    meleeAttacks.Add(attack)

                    attack = New TIronMan.TMeleeAttack(user, Me)

                    attack.anim = "plyr_takedown_rear_lefthook"
                    attack.setAnimSet("melee@unarmed@streamed_variations")

                    attack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2
                    attack.hitTime += 0.02
                    attack.playSpeed = 1.5
                    attack.hitTime = 0.31
                    attack.endTime = 0.57

                    meleeAttacks.Add(attack)

                    attack = New TIronMan.TMeleeAttack(user, Me)

                    attack.anim = "kick_close_a"
                    attack.setAnimSet("melee@small_wpn@streamed_core")
                    attack.hitDir = (Vector3.RelativeFront * 3 + Vector3.RelativeTop * 0.5)
                    attack.playSpeed = 1.5

                    attack.fxBone = Bone.SkelRightFoot
                    attack.hitTime = 0.224
                    attack.endTime = 0.52

                    meleeAttacks.Add(attack)


                End If

                ' Shuffle bag: when empty it is refilled with every attack in random order by
                ' redrawing until each is added. Attacks are taken from the front, so all five
                ' play before any repeats.
                If meleeAttacksRandomList.Count = 0 Then

                    Dim meleeAttackIndex As Short
                    While meleeAttacksRandomList.Count < meleeAttacks.Count

                        meleeAttackIndex = rnd.Next(0, meleeAttacks.Count)

                        If Not meleeAttacksRandomList.Contains(meleeAttacks(meleeAttackIndex)) Then
                            meleeAttacksRandomList.Add(meleeAttacks(meleeAttackIndex))
                        End If
                    End While
                End If

                If bSoundsEnabled Then meleeSound.play(True)

                ' Hit direction is the current rotation with its X angle raised by 35 degrees.
                Dim currentHeading As Vector3 = getRotation()
                currentHeading.X += 35
                meleeAttacksRandomList(0).speedCoef = dSpeedCoef
                meleeAttacksRandomList(0).attack(eTarget, THelper.RotationToDirection(currentHeading))
                meleeAttacksRandomList.RemoveAt(0)
            End If
        End Sub

        ''' <summary>
        ''' Points the class, every takedown and every missile at the new ped so that they stay in
        ''' step.
        ''' </summary>
        Public Sub resetUser(ByVal pUser As Ped)
            user = pUser

            For Each meleeAttack In meleeAttacks
                meleeAttack.user = user
            Next


            For Each missile In missilesList
                missile.user = user
            Next
        End Sub

        Public Sub setUserHeading(ByVal heading As Double)
            heading += userHeadingOffset
            user.Heading = heading
        End Sub

        ''' <summary>
        ''' A ragdolling ped counts as not ready, except that with bIgnoreFall a ragdoll in mid-air
        ''' is tolerated. Getting up, entering or sitting in a vehicle, or being dead always count.
        ''' </summary>
        Public Function userNotReady(ByVal bIgnoreFall As Boolean) As Boolean
            Return (user.IsRagdoll AndAlso Not user.IsInAir AndAlso bIgnoreFall) OrElse (user.IsRagdoll AndAlso Not bIgnoreFall) OrElse
                user.IsGettingUp OrElse user.IsGettingIntoAVehicle OrElse user.IsDead OrElse user.IsInVehicle
        End Function

        ''' <summary>
        ''' Routes an attack at a world point to the handler for gunMode; a mode that matches no
        ''' branch does nothing.
        ''' </summary>
        Public Sub attackWithGuns(ByVal tmpTarget As Vector3)
            If Not canLiftEnt() Then Exit Sub

            Dim heading As Double

            ' No gun attack during a dash, a takedown, a not-ready state, or high-speed flight.
            If (userNotReady(False) OrElse liftStabilizerEnabled) OrElse (preparingMeleeAttack()) OrElse (bFlying AndAlso bHighSpeedAttach) Then Exit Sub



            ' On foot the user turns to face the target; in flight the heading is left alone.
            If Not bFlying Then
                heading = THelper.directionToHeading(Vector3.Normalize(tmpTarget - user.Position))
                setUserHeading(heading)
            ElseIf bHighSpeedAttach AndAlso (gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x OrElse gunMode = TGunMode.chestRep) Then
                Exit Sub
            End If


            timerShootStarted = Now

            If gunMode = TGunMode.machineGun Then
                attackWithMachineGun(tmpTarget)
            ElseIf gunMode = TGunMode.darts OrElse gunMode = TGunMode.missiles Then
                attackWithMissiles(tmpTarget)
            ElseIf gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x Then
                laserBeamTarget = tmpTarget
                ' laserBeamType 0 is used for both hand modes and 1 for the chest mode.
                laserBeamType = 0
                laserBeamAttack()
            ElseIf gunMode = TGunMode.chestRep Then
                laserBeamTarget = tmpTarget
                laserBeamType = 1
                laserBeamAttack()
            End If
        End Sub


        Public Sub resetMissiles()
            For Each missile In missilesList
                missile.reset(gunMode, False)
            Next
        End Sub

        Public Sub hideMissiles()
            For Each missile In missilesList
                missile.hideMissile()
            Next
        End Sub


        Private Sub attackWithMissiles(ByVal target As Vector3)

            ' A character that is neither the player nor ai_enemy and whose ai_target is the
            ' player's character does not fire.
            If Not (Me.bPlayer OrElse Me.ai_enemy) AndAlso Me.ai_target.Handle = GTA.Game.Player.Character.Handle Then Exit Sub

            ' With the hammer drone gun, animations are cleared once per sequence (guarded by
            ' bClearAttackAnims), and shots only happen when canFireHammerDroneGun allows.
            If armor.bHaveHammerDroneGun Then
                Me.hammerDroneGunCoef = 0.035
                If Not Me.bClearAttackAnims Then
                    Me.clearUserAnims(True)
                    Me.timerMissilesAnimsCleared = Now
                    Me.bClearAttackAnims = True
                End If
                If Me.canFireHammerDroneGun() Then
                    Me.timerHammerDroneGunShot = Now
                    Me.hammerDroneGunTarget = target
                End If
            Else
                Dim bMissileLaunched As Boolean = False

                ' No new sequence starts while any missile is still launched.
                For Each missile In missilesList
                    If missile.bLaunched Then
                        bMissileLaunched = True
                        Exit For
                    End If
                Next

                If bMissileLaunched Then Exit Sub


                ' One-shot flag: the first call after arming clears the animations and starts
                ' timerMissileLaunch, and later calls only retarget.
                If bPrepareMissileLaunch Then
                    bPrepareMissileLaunch = False
                    If Not Me.bClearAttackAnims Then
                        Me.clearUserAnims(True)
                        Me.bClearAttackAnims = True
                    End If

                    Me.timerMissileLaunch = Now

                End If

                ' The target is updated on every call, even during a sequence that is already
                ' running.
                Me.missileTarget = target
            End If
        End Sub

    End Class

End Class
