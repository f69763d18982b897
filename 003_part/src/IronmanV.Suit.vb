' Attack behaviour for a TIronMan: holding an arm or chest pose while shooting, machine-gun and
' minigun fire, the laser beam, and missile and dart guidance. playAttackAnim picks the pose
' fields and beamPower, which holdAttackAnim freezes each frame and releaseAttackAnim ends. A beam
' starts in laserBeamAttack, is timed in updateLaserBeam and drawn by laserBeam, which picks
' victims from the nearbyEntities list that refreshNearbyEntities fills. Missiles share
' TIronMan.missileList: setTarget assigns their aims, launch fires one, and tick steers it until a
' hit, a timeout or an error removes it.
Imports System.Drawing
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Suit routines whose bodies stand in files left out of the build, joined here under the names
''' the built files call: playAttackAnim, holdAttackAnim, releaseAttackAnim from TIronMan.Targets.vb (nh, ni, nj); machineGunAttack, setTarget,
''' laserBeamAttack, refreshNearbyEntities and updateLaserBeam from IronmanV.TArmorUser.vb, updateLaserBeam with
''' the player check of its twin nl (TIronMan.Targets.vb); laserBeam from IronmanV.TSuitUser.vb;
''' TMissile.tick, explode and launch from IronmanV.TWeapons.vb. The field names are those
''' IronmanV.ArmorTick.vb declares.
''' </summary>
Partial Public Class IronmanV
    Inherits Script

    ''' <summary>
    ''' Gates both laser sounds; the two players are called only when it is True.
    ''' </summary>
    Shared bSoundEnabled As Boolean
    Shared sndLaserStart, sndLaserLoop As NIBSoundPlayer

    Partial Public Class TIronMan
        ' IronmanV.TSuitUser.vb:19; no version sets it, and IronmanV.ArmorTick.vb's list shows no name for it.
        Private bAltMode As Boolean

        ''' <summary>
        ''' Chooses and starts the pose for the current attack. Beam type 0 uses the hand pose in
        ''' flight or hand-rep mode (beamPower 1), and the two-handed shove on foot (beamPower 1.75,
        ''' frozen at 0.18). Other beam types use the action idle in flight or the chest pose on
        ''' foot, both at 1.2. Non-beam attacks use the missiles pose for a minigun or hammer-drone
        ''' weapon in their modes, and the hand pose otherwise.
        ''' </summary>
        Private Sub playAttackAnim(ByVal pForce As Boolean)

            ' Without pForce, an already playing pose is left running, so repeated calls do not
            ' restart it. With no pose chosen yet, the check fails and a pose is picked.
            If Not pForce AndAlso Me.poseAnimDict IsNot Nothing AndAlso Me.poseAnimName <> "" AndAlso THelper.anim_isPlayingPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0) Then
            Else
                ' poseAnimTime is the frame time the pose is frozen at by holdAttackAnim. The branches below choose the
                ' pose and override these defaults.
                Me.poseAnimTime = 0.34
                Me.poseHeadingOffset = 0
                Me.beamPower = 1
                Me.bBothHandsPose = False

                If Me.bLaserBeamInProgress Then

                    If Me.laserBeamType = 0 Then

                        If Me.bFlying OrElse Me.gunMode = TGunMode.handRep Then
                            Me.poseAnimDict = animDictHandPose
                            Me.poseAnimName = "stop"
                            Me.poseHeadingOffset = -20
                        Else
                            Me.poseAnimDict = animDictAttackBoth
                            Me.poseAnimName = "shove"
                            Me.poseAnimTime = 0.18
                            Me.beamPower = 1.75
                            Me.bBothHandsPose = True
                        End If

                    Else
                        If Me.bFlying Then
                            Me.poseAnimDict = animDictAction
                            Me.poseAnimName = "idle"
                        Else
                            Me.poseAnimDict = animDictAttackChest
                            Me.poseAnimName = "gang_taunt_exit_lamar"
                            Me.poseAnimTime = 0.369
                            Me.poseHeadingOffset = 5
                        End If

                        Me.beamPower = 1.2
                    End If

                Else

                    ' AndAlso binds tighter than OrElse, so this reads as (minigun and machine-gun
                    ' mode) or (hammer drone and missile mode).
                    If Me.armor.bHaveMinigunGun AndAlso Me.gunMode = TGunMode.machineGun OrElse Me.armor.bHaveHammerDroneGun AndAlso Me.gunMode = TGunMode.missiles Then

                        Me.poseAnimDict = animDictMissiles
                        Me.poseAnimName = "idle"
                        Me.poseHeadingOffset = 0
                    Else
                        Me.poseAnimDict = animDictHandPose
                        Me.poseAnimName = "stop"
                        Me.poseHeadingOffset = -20
                    End If

                End If
                Me.user.Task.ClearSecondary()
                Me.user.Task.ClearAll()
                Me.user.Task.ClearAllImmediately()


                ' In flight, the pose plays on the upper body as a secondary task. On foot, a beam
                ' pose takes the whole body, while a gun pose stays on the upper body.
                If Me.bFlying Then
                    THelper.anim_playPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 5.0, THelper.animFlags.upper_body Or THelper.animFlags.secondary, False)
                Else
                    ' On the ground, the type 0 beam also plays a full-body idle from
                    ' animDictTakeOff before the beam pose.
                    If Me.bLaserBeamInProgress AndAlso Me.laserBeamType = 0 Then
                        THelper.anim_playPedAnim(Me.user, animDictTakeOff.dict, "idle_a", 8.0, THelper.animFlags.normal, False)
                    End If

                    If Me.bLaserBeamInProgress Then
                        THelper.anim_playPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 5.0, THelper.animFlags.normal, False)
                    Else
                        THelper.anim_playPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 5.0, THelper.animFlags.upper_body Or THelper.animFlags.secondary, False)
                    End If
                End If

            End If

        End Sub

        ''' <summary>
        ''' Freezes the chosen pose and reports whether it is playing. The speed and time calls are
        ''' made even when the animation is not playing, but callers act only on True, so shooting
        ''' waits until the pose actually runs. With no pose chosen yet, it returns False without
        ''' any call.
        ''' </summary>
        Private Function holdAttackAnim() As Boolean

            If Me.poseAnimDict Is Nothing OrElse Me.poseAnimName = "" Then
                Return False

            Else
                Dim isPlaying As Boolean = THelper.anim_isPlayingPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0)
                ' The pose animation is frozen at speed 0.01 and pinned to time poseAnimTime, so the arm
                ' holds one frame instead of playing through.
                THelper.anim_setAnimSpeed(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 0.01)
                THelper.anim_setAnimTime(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, Me.poseAnimTime)
                If isPlaying Then
                    Return True
                Else
                    Return False
                End If
            End If

        End Function

        ''' <summary>
        ''' Acts only while the pose still plays: its speed returns to normal before the animation
        ''' is cleared.
        ''' </summary>
        Private Sub releaseAttackAnim()
            If THelper.anim_isPlayingPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0) Then
                ' Speed is reset to 1.0 before clearing, undoing the freeze applied in holdAttackAnim.
                THelper.anim_setAnimSpeed(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0)
                Me.user.Task.ClearAnimation(Me.poseAnimDict.dict, Me.poseAnimName)
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds the list from scratch on each call. It adds peds within 100 units that are not
        ''' the user and not dead, and vehicles within 100 units other than the one the user sits
        ''' in. During high-speed flight the list stays empty, so laserBeam's nearby-victim pass
        ''' then finds nothing. A failing entity is skipped without stopping the scan.
        ''' </summary>
        Private Sub refreshNearbyEntities()
            nearbyEntities.Clear()
            If Not (bFlying AndAlso bHighSpeedAttach) Then
                For Each p As Ped In World.GetNearbyPeds(user, 100)
                    Try
                        If THelper.Exists(p) AndAlso p <> user AndAlso Not p.IsDead Then nearbyEntities.Add(p)
                    Catch ex As Exception
                    End Try
                Next
                For Each v As Vehicle In World.GetNearbyVehicles(user, 100)
                    Try
                        If THelper.Exists(v) AndAlso v <> user.CurrentVehicle Then nearbyEntities.Add(v)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Hands the entity to the first missile without a live target and stops, so each call aims
        ''' at most one missile. If all missiles have targets, nothing changes.
        ''' </summary>
        Public Sub setTarget(pTarget As Entity)
            For Each m As TMissile In missileList
                If Not THelper.Exists(m.target) Then
                    m.target = pTarget
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unlike the entity overload, this aims every missile whose targetVec is still
        ''' Vector3.Zero, which the code treats as unset.
        ''' </summary>
        Public Sub setTarget(pTarget As Vector3)
            For Each m As TMissile In missileList
                If m.targetVec = Vector3.Zero Then m.targetVec = pTarget
            Next
        End Sub

        ''' <summary>
        ''' On the first call the pose is started and latched by bClearAttackAnims, and the gun
        ''' fires only once holdAttackAnim reports the pose playing. On that starting call,
        ''' playAttackAnim resets poseAnimTime to 0.34, so the minigun's 0.035 takes effect from the
        ''' next call.
        ''' </summary>
        Private Sub machineGunAttack(targetPos As Vector3)
            If armor.bHaveMinigunGun Then poseAnimTime = 0.035
            If Not bClearAttackAnims Then
                playAttackAnim(True)
                timerGunPoseStart = Now
                bClearAttackAnims = True
            End If
            ' A minigun fires nothing here; it only records the trigger time and target position
            ' in timerMinigunTrigger and minigunTargetPos.
            If holdAttackAnim() Then
                If armor.bHaveMinigunGun Then
                    timerMinigunTrigger = Now
                    minigunTargetPos = targetPos
                    Return
                End If
                ' The hand gun waits 300 ms after the pose started and timeBetweenMGShots since
                ' the last shot, both scaled by getTimeCoef. Each shot runs 100 units from the
                ' hand point toward the target, with 25 damage and a speed of 100 plus the user's
                ' speed.
                If Now.Subtract(timerGunPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() AndAlso Now.Subtract(timerLastShot).TotalMilliseconds > timeBetweenMGShots * THelper.getTimeCoef() Then
                    timerLastShot = Now
                    Dim handPos As Vector3 = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 57005, 0.1 + armor.hand_R_Offset.X, 0.02 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                    Dim shotEnd As Vector3 = handPos + Vector3.Normalize(targetPos - handPos) * 100.0F
                    THelper.ptfx_triggerOnPedBone(user, 57005, "scr_carsteal5_car_muzzle_flash", "scr_carsteal4", New Vector3(0.15F, 0F, 0F) + armor.hand_R_Offset, New Vector3(0F, 55.0F, 0F), 1.0)
                    [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, handPos.X, handPos.Y, handPos.Z, shotEnd.X, shotEnd.Y, shotEnd.Z, 25, 1, IronmanV.bulletWeaponHash, user, 1, 1, 100.0 + speed.Length())
                    THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", user, "CAR_STEAL_2_SOUNDSET")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts a beam at most once per cooldown. A new beam needs none in progress and 1.2 ×
        ''' laserBeamDuration × getTimeCoef ms since the last start. With 1000 ms and a coefficient
        ''' of 1, the next beam may begin 1200 ms after the last. The duration compared is the one
        ''' stored by the previous start, and armor must be equipped.
        ''' </summary>
        Public Sub laserBeamAttack()
            If Not bLaserBeamInProgress AndAlso Not (Now.Subtract(timerLaserBeamStart).TotalMilliseconds < laserBeamDuration * 1.2 * THelper.getTimeCoef()) Then
                If bArmorEquipped Then
                    If Now.Subtract(timerLaserBeamStart).TotalMilliseconds < laserBeamDuration * THelper.getTimeCoef() Then
                        If Not bFlying Then user.Task.ClearAllImmediately()
                        Return
                    End If
                    ' Nearby entities are refreshed first. Each gets the same three hash calls
                    ' that laserBeam repeats in its victim search, with failures swallowed per
                    ' entity.
                    refreshNearbyEntities()
                    For Each ent As Entity In nearbyEntities
                        Try
                            If THelper.Exists(ent) Then
                                [Function].Call(CType(&H1760FFA8AB074D66UL, Hash), ent, True)
                                If [Function].Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), ent, user) Then
                                    [Function].Call(CType(&HA72CD9CA74A5ECBAUL, Hash), ent)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' Beam state is set before the pose is played, so playAttackAnim sees
                    ' bLaserBeamInProgress and chooses a beam pose and its beamPower.
                    bLaserBeamInProgress = True
                    timerLaserBeamStart = Now
                    laserBeamDuration = 1000
                    playAttackAnim(True)
                    timerLaserPoseStart = Now
                    [Function].Call(CType(&HAF8A94EDE7712BEFUL, Hash), user, IronmanV.animDictTakeOff.dict, 1.0)
                    If IronmanV.bSoundEnabled Then IronmanV.sndLaserStart.play(True)
                    ' The loop sound and the start effect wait for updateLaserBeam, which fires
                    ' them once the pose has held for 300 ms.
                    bLaserLoopPending = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Per-frame beam timing. The beam lasts laserBeamDuration × getTimeCoef ms from
        ''' timerLaserBeamStart. While it lasts, drawing begins only when the pose is held and 300
        ''' ms have passed since it started, and the player gets a small camera shake on every 200th
        ''' tick.
        ''' </summary>
        Private Sub updateLaserBeam()
            If bLaserBeamInProgress Then
                bLaserBeamInProgress = Now.Subtract(timerLaserBeamStart).TotalMilliseconds < laserBeamDuration * THelper.getTimeCoef()
                If bLaserBeamInProgress Then
                    If tickCounter Mod 500 = 0 Then
                        [Function].Call(CType(&HAF8A94EDE7712BEFUL, Hash), user, IronmanV.animDictTakeOff.dict, 1.0)
                    End If
                    If holdAttackAnim() Then
                        If Now.Subtract(timerLaserPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() Then
                            If bPlayer Then
                                If tickCounter Mod 200 = 0 Then GameplayCamera.Shake(CameraShake.SmallExplosion, 0.015F)
                            End If
                            laserBeam(laserBeamTarget)
                            If bLaserLoopPending Then
                                bLaserLoopPending = False
                                If IronmanV.bSoundEnabled Then IronmanV.sndLaserLoop.play(True)
                                bLaserStartFx = True
                            End If
                        End If
                    End If
                Else
                    ' On the frame the beam ends, it makes a hash call on the user, stops the
                    ' shake for the player character, releases the pose on foot, and draws one
                    ' final beam frame.
                    [Function].Call(CType(&HAA74EC0CB0AAEA2CUL, Hash), user, 1.0)
                    If user.Handle = Game.Player.Character.Handle Then GameplayCamera.StopShaking()
                    If Not bFlying Then releaseAttackAnim()
                    laserBeam(laserBeamTarget)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Draws one frame of the beam from the hand or chest to targetPos, and on some frames also
        ''' picks, damages and pushes a victim. The frame-based steps depend on tickCounter, which this
        ''' method reads but never advances.
        ''' </summary>
        Public Sub laserBeam(targetPos As Vector3)
            ' Beam origin: type 0 starts at the repulsor object when the armor has one. Otherwise
            ' it starts at a bone point offset by armor.hand_R_Offset, with Y 0.1 for the
            ' two-handed pose instead of 0.02. Other types start at another bone, with X −0.15 in
            ' alt mode while flying and 0.05 otherwise.
            Dim v3Start As Vector3
            If laserBeamType = 0 Then
                If Exists(armor.repulsorObject) Then
                    v3Start = armor.repulsorObject.Position
                ElseIf bBothHandsPose Then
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
            ' Radius of the glow markers, which shrinks by distorRadiusDecr on each drawing step.
            ' By the last step, type 0 is at 0.09 and other types at 0.155.
            Dim distorRadius As Double = 0.17
            Dim distorRadiusDecr As Double = 0.00015
            Dim v3Pos2 As Vector3 = v3Start
            Dim flightDir As Vector3 = Vector3.Normalize(v3End - v3Start)

            ' Type 1 starts drawing ahead of the origin by the speed clamped to 0.2–1.0, so a
            ' hovering user's beam starts 0.2 out.
            If laserBeamType = 1 Then v3Pos2 += flightDir * Max(0.2, Min(1.0, speed.Length))
            If laserBeamType = 0 Then
                distorRadius = 0.1
                distorRadiusDecr = 0.0001
            End If
            ' One-shot start effect, armed by updateLaserBeam when the loop sound starts.
            If bLaserStartFx Then
                bLaserStartFx = False
                If laserBeamType = 1 Then
                    ptfx_triggerOnPedBone(user, &H60F2, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.25, 0.3, 0.0), New Vector3(190, 0, 0), 0.55)
                ElseIf laserBeamType = 0 Then
                    ptfx_triggerOnPedBone(user, &HDEAD, "scr_trev1_trailer_boosh", "scr_trevor1", New Vector3(0.2, 0.0, 0.0), New Vector3(95, 0, 0), 0.35)
                End If
            End If

            Dim eVictim As Entity = Nothing
            Dim eEnt As Entity
            Dim v3VictimPos As Vector3
            ' Victims are picked only on every 100th tick. The first nearby entity that passes the
            ' three hash checks becomes the victim, and the scan stops. It is ragdolled, damaged
            ' and queued in victimList only if victimExists does not already list it, so a held
            ' beam does not stack entries.
            If tickCounter Mod 100 = 0 Then
                For Each eEnt In nearbyEntities
                    Try
                        If Exists(eEnt) Then
                            Native.Function.Call(CType(&H1760FFA8AB074D66UL, Hash), eEnt, True)
                            If Native.Function.Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), eEnt, user) Then
                                Native.Function.Call(CType(&HA72CD9CA74A5ECBAUL, Hash), eEnt)
                                If Native.Function.Call(Of Boolean)(CType(&H47D6F43D77935C75UL, Hash), eEnt) Then
                                    eVictim = eEnt
                                    If Not victimExists(victimList, eEnt) Then
                                        Dim victim As New TVictim(eEnt)
                                        If isPed(eEnt) Then
                                            setPedToRagdoll(eEnt, 2000, 2000, 0, False, False, False)
                                            ' Damage and launch speed scale with beamPower. For example,
                                            ' an beamPower of 2 gives 50 damage and a desiredSpeed of 8.
                                            damagePed(eEnt, 25 * beamPower, 1)
                                        End If
                                        victim.flightDir = flightDir
                                        victim.bPlayVehCrashSound = False
                                        victim.desiredSpeed = beamPower * 4
                                        victimList.Add(victim)
                                    End If
                                    Exit For
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next

                ' Fallback: the entity found along the beam from 1 unit out to the target, up to
                ' 200 units. On ticks that skip the search, eVictim stays Nothing and the beam
                ' only hits a coordinate.
                If Not Exists(eVictim) Then eVictim = getTargetedDistEntity(v3Start + flightDir, v3End, 200.0, Nothing)

                If Exists(eVictim) Then
                    If Not victimExists(victimList, eVictim) Then
                        Dim victim As New TVictim(eVictim)

                        If isPed(eVictim) Then
                            setPedToRagdoll(eVictim, 2000, 2000, 0, False, False, False)
                            damagePed(eVictim, 25 * beamPower, 1)
                        End If
                        victim.flightDir = flightDir
                        victim.bPlayVehCrashSound = False
                        victim.desiredSpeed = beamPower * 4
                        victimList.Add(victim)
                    End If
                End If
            End If

            ' Every 50th tick, a 1-damage bullet runs from 1 to 50 units along the beam.
            Dim v3Src As Vector3 = v3Start + flightDir
            Dim v3Dst As Vector3 = v3Start + flightDir * 50.0
            If tickCounter Mod 50 = 0 Then Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, v3Src.X, v3Src.Y, v3Src.Z, v3Dst.X, v3Dst.Y, v3Dst.Z, 1, 1, bulletWeaponHash, user, 1, 1, 100.0)

            ' A victim that is not a vehicle is pushed along the beam each frame by getFPSCoef. A
            ' vehicle instead gets the hash call with indices 0 to 6 and its four named windows
            ' smashed, with any failure ignored.
            If Exists(eVictim) Then
                v3VictimPos = eVictim.Position
                If Not isVehicle(eVictim) Then
                    eVictim.ApplyForce(flightDir * getFPSCoef(), Vector3.WorldNorth + Vector3.WorldEast)
                Else
                    Try
                        Dim vVictim As Vehicle = eVictim
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 2)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 3)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 0)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 1)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 4)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 5)
                        Native.Function.Call(CType(&HA5A9653A8D2CAF48UL, Hash), vVictim, 6)
                        vVictim.SmashWindow(VehicleWindow.BackLeftWindow)
                        vVictim.SmashWindow(VehicleWindow.BackRightWindow)
                        vVictim.SmashWindow(VehicleWindow.FrontLeftWindow)
                        vVictim.SmashWindow(VehicleWindow.FrontRightWindow)
                    Catch
                    End Try
                End If
                ' Type 1 also leaves smoke and makes a hash call guarded by another. Every victim
                ' gets the blood effect at its position.
                If laserBeamType = 1 Then
                    ptfx_triggerOnCoord(v3VictimPos, "scr_agency3b_linger_smoke", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 1.0)
                    If Not Native.Function.Call(Of Boolean)(CType(&H28D3FED7190D3A0BUL, Hash), eVictim) Then Native.Function.Call(CType(&HF6A9D9708F6F23DFUL, Hash), eVictim)
                End If
                ptfx_triggerOnCoord(v3VictimPos, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1.0)
            Else
                ' With no victim, the impact point is whatever getTargetedCoord returns.
                ' Vector3.Zero there skips all the impact effects below.
                v3VictimPos = getTargetedCoord(v3Start + flightDir, v3End, 200.0)
            End If

            ' Type 1 raises both coefficients, and the second is then scaled by beamPower: type 1
            ' at beamPower 1.2 gives 1.3 × 1.2 = 1.56.
            Dim coefOpacity As Double = 1.0
            Dim coefOpacity2 As Double = 1.0
            If laserBeamType = 1 Then
                coefOpacity = 1.5
                coefOpacity2 = 1.3
            End If
            coefOpacity2 *= beamPower

            ' The colour is random per frame. Type 0 is red (alpha 10–15, red 255, green 25–75,
            ' blue 25–50); type 1 is blue (alpha 10–15, red 125–150, green 200–225, blue 255). The
            ' Double arguments are converted to Integer on the call.
            Dim color As Color = Color.FromArgb(10.0 + 5 * rand.NextDouble(), 255, 25.0 + 50 * rand.NextDouble(), 25.0 + 25 * rand.NextDouble())
            If laserBeamType = 1 Then color = Color.FromArgb(10.0 + 5 * rand.NextDouble(), 125.0 + 25 * rand.NextDouble(), 200.0 + 25 * rand.NextDouble(), 255)
            If v3VictimPos <> Vector3.Zero Then
                ' Explosions need type 1, a beamPower over 1.5 (the two-handed shove), or an
                ' object victim. Weaker type 0 beams only leave decals and lights.
                If laserBeamType = 1 OrElse beamPower > 1.5 OrElse (Exists(eVictim) AndAlso isObject(eVictim)) Then
                    ' Explosions are limited to one per 100 * getTimeCoef() ms for this user.
                    ' timerNoRagdoll is shared by all users.
                    If (Now - timerLastBeamExplosion).TotalMilliseconds > (100 * getTimeCoef()) Then
                        timerLastBeamExplosion = Now
                        If Exists(eVictim) Then
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, v3VictimPos.X, v3VictimPos.Y, v3VictimPos.Z + 0.1, 10, 0.1 * coefOpacity, 0, 1, 0)
                        Else
                            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, v3VictimPos.X, v3VictimPos.Y, v3VictimPos.Z + 0.1, 10, 0.1 * coefOpacity, 0, 1, 0)
                        End If
                        timerNoRagdoll = Now
                    End If
                End If
                ' Decals are placed every 50th tick with a random spread of 0.2: burn radius
                ' 0.5–0.7 and concrete mark 0.6–0.8, each 0.2 larger for type 1.
                Dim decalRadius As Double = 0.5
                Dim decalRadius2 As Double = 0.6
                If laserBeamType = 1 Then
                    decalRadius += 0.2
                    decalRadius2 += 0.2
                End If
                If tickCounter Mod 50 = 0 Then
                    addDecal(v3VictimPos, TDecalTypes.burn2, decalRadius + 0.2 * rand.NextDouble(), decalRadius + 0.2 * rand.NextDouble(), 20.0, 0.5, 0.1, 0.1, 0.1)
                    addDecal(v3VictimPos, TDecalTypes.bang_concrete_bang, decalRadius2 + 0.2 * rand.NextDouble(), decalRadius2 + 0.2 * rand.NextDouble(), 20.0, 0.5, 0, 0, 0)
                End If
                ' The lights sit 0.25 units back along the beam from the impact. With a victim,
                ' the two light calls end in 500 and 100 × coefOpacity2; without one, they end in
                ' 10 and 1 × coefOpacity2.
                Dim v3ImpactPoint As Vector3 = v3VictimPos - flightDir * 0.25

                If Exists(eVictim) Then
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 0.35 * coefOpacity2, 500.0 * coefOpacity2)
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 100.0 * coefOpacity2)
                Else
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 0.35 * coefOpacity2, 10.0 * coefOpacity2)
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3ImpactPoint.X, v3ImpactPoint.Y, v3ImpactPoint.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 1.0 * coefOpacity2)
                End If
            End If

            ' Step length along the beam starts at 0.01 and grows by 0.01 each step, with 0.3
            ' passed as the limit, so the first ten steps cover 0.55 units. Alt mode halves both
            ' values, and the player's head-camera view uses 0.0035. For type 1 in that view, the
            ' start is also pulled back toward the origin.
            Dim initSize As Double = 0.01
            Dim initAlpha As Double = 0.5
            Dim initSizeIncr As Double = 0.01
            If bAltMode Then
                initSize = 0.005
                initSizeIncr = 0.005
            End If
            Dim bVisibleToPlayer As Boolean = bPlayer AndAlso bHeadCamActive
            If bVisibleToPlayer Then
                initSize = 0.0035
                initSizeIncr = 0.0035
                If laserBeamType = 1 Then
                    v3Pos2 -= flightDir * Max(0.1, Min(0.9, speed.Length))
                    distorRadius *= 0.8
                End If
            End If

            ' 101 steps. Each step draws a white inner marker, plus a coloured outer one on every
            ' step in the player's head-camera view but only every third step otherwise. Every
            ' fifth step from 5 adds two lights and lowers initAlpha by 0.01, twenty times in all,
            ' so it ends at 0.3. The coloured alpha starts at (10–15 + 50) × 0.5, which is 30–32.
            For k As Integer = 0 To 100
                Dim size As Double = (distorRadius + 0.03 * rand.NextDouble()) * beamPower
                Dim size2 As Double = (distorRadius * 0.5 + 0.03 * rand.NextDouble()) * beamPower
                Dim alpha As Integer = Min(255, color.A + 50) * initAlpha
                Dim alpha2 As Integer = 200 * initAlpha
                If bVisibleToPlayer OrElse k Mod 3 = 0 Then
                    Native.Function.Call(Hash.DRAW_MARKER, 28, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, 0, 0, 0, 0, 0, 0, size, size, size, color.R, color.G, color.B, alpha, 0, 0, 2, 0, 0, 0, 0)
                End If
                Native.Function.Call(Hash.DRAW_MARKER, 28, v3Pos2.X, v3Pos2.Y, v3Pos2.Z, 0, 0, 0, 0, 0, 0, size2, size2, size2, 255, 255, 255, alpha2, 0, 0, 2, 0, 0, 0, 0)
                If k > 1 AndAlso k Mod 5 = 0 Then
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3Pos2.X, v3Pos2.Y, v3Pos2.Z, color.R, color.G, color.B, 1.0 * coefOpacity2, 10.0 * coefOpacity2)
                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), v3Pos2.X, v3Pos2.Y, v3Pos2.Z, color.R, color.G, color.B, 2.5 * coefOpacity2, 2.0 * coefOpacity2)
                    If initAlpha > 0.01 Then initAlpha -= 0.01
                End If
                distorRadius -= distorRadiusDecr
                v3Pos2 += flightDir * initSize
                incrementVal(initSize, initSizeIncr, 0.3)
            Next
        End Sub

        ''' <summary>
        ''' E while suited: beamPower steps to the next of the values playAttackAnim gives it for its
        ''' poses, 1, 1.2 and 1.75, and back to 1. The next beam's pose sets it again.
        ''' </summary>
        Public Sub stepBeamPower()
            ' Any value under 1.2 goes to 1.2, any value under 1.75 goes to 1.75, and anything
            ' else goes to 1. So 1 → 1.2 → 1.75 → 1, and a value such as 1.5 goes to 1.75.
            beamPower = If(beamPower < 1.2, 1.2, If(beamPower < 1.75, 1.75, 1))
        End Sub

        Partial Public Class TMissile

            ''' <summary>
            ''' Unlaunched missiles are only hidden when flightTimeCounter, which advances by
            ''' delayDefault and wraps past 1000, hits a multiple of 100. A launched missile
            ''' re-aims, steers, and ends by throwing an exception. A hit, a timeout, a true hash
            ''' check and any real failure all reach the same Catch, which does the cleanup.
            ''' </summary>
            Public Sub tick()
                flightTimeCounter = flightTimeCounter + IronmanV.delayDefault
                If flightTimeCounter > 1000 Then flightTimeCounter = 0

                If bLaunched Then
                    Try
                        ' A ped is aimed at a bone point, one bone for darts and another for other
                        ' types, and other entities at their position. With no target, the aim is
                        ' one unit ahead along the missile's own heading.
                        If Exists(target) Then
                            If isPed(target) Then
                                If missileType = TMissileType.dart Then
                                    targetVec = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, target, 31086, 0, 0, 0)
                                Else
                                    targetVec = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, target, 23553, 0, 0, 0)
                                End If
                            Else
                                targetVec = target.Position
                            End If
                        Else
                            ' Subtracting 90 here undoes the 90 added when the rotation is set
                            ' below, giving back the travel direction.
                            Dim missileRot As Vector3 = missile.Rotation
                            missileRot.Z = missileRot.Z - 90
                            targetVec = missile.Position + RotationToDirection(missileRot)
                        End If

                        ' Two points sit 0.25 units behind and ahead of the aim point along the
                        ' flight direction. While approaching, the point behind is nearer (1 unit
                        ' short: 0.75 against 1.25). Once the missile passes the aim point the
                        ' order flips, which counts as a hit on a live target, as does coming within 0.5 units.
                        Dim distBehind As Double = missile.Position.DistanceTo(targetVec - currentDirection * 0.25F)
                        Dim distAhead As Double = missile.Position.DistanceTo(targetVec + currentDirection * 0.25F)
                        ' A missile with no live target never ends here; only the timeout or the
                        ' later hash check stops it.
                        If Exists(target) AndAlso (distBehind > distAhead OrElse distBehind < 0.5) Then
                            explode(missile.Position, targetDir, False)
                            Throw New Exception("dart_ahead")
                        End If

                        targetDir = Vector3.Normalize(targetVec - missile.Position)
                        If missileType = TMissileType.dart Then
                            ' The direction moves a fraction steering of the way toward the target.
                            ' Darts use double the fraction, at most the whole way to targetDir.
                            currentDirection += (targetDir - currentDirection) * CSng(Min(1.0, steering * 2.0))
                        Else
                            currentDirection += (targetDir - currentDirection) * CSng(steering)
                        End If
                        ' steering starts at 0 on launch and grows 0.025 per tick, reaching full
                        ' tracking after about 40 ticks. The first tick keeps the launch
                        ' direction.
                        If steering < 1 Then steering += 0.025

                        ' The model's rotation is offset 90 degrees on Z from the travel
                        ' direction.
                        Dim newRot As Vector3 = directionToRotation(currentDirection, 0)
                        newRot.Z = newRot.Z + 90
                        missile.Rotation = newRot
                        ' The direction is not renormalized, so the actual speed is its length
                        ' times missileSpeed.
                        missile.Velocity = currentDirection * CSng(missileSpeed)

                        Dim elapsed As Double = Now.Subtract(launchTime).TotalMilliseconds
                        ' Nothing can end the flight in its first 200 ms. After that, a timeout of
                        ' 2000 × getTimeCoef ms explodes it with bTimeout True, which makes a dart
                        ' do nothing. bResetCollisionRecords makes one off-and-on pair of hash
                        ' calls before the ending check runs.
                        If elapsed > 200 Then
                            If elapsed > 2000 * getTimeCoef() Then
                                explode(missile.Position, currentDirection, True)
                                Throw New Exception("timeout")
                            End If
                            If bResetCollisionRecords Then
                                bResetCollisionRecords = False
                                [Function].Call(CType(&HA50A1EEDAD01E65UL, Hash), missile, False)
                                [Function].Call(CType(&HA50A1EEDAD01E65UL, Hash), missile, True)
                            End If
                            If [Function].Call(Of Boolean)(CType(&H8BAD02F0368D9E14UL, Hash), missile) Then
                                explode(missile.Position, currentDirection, False)
                                Throw New Exception("done")
                            End If
                        End If

                    Catch ex As Exception
                        ' Cleanup for every exit: the missile leaves missileList and stops
                        ' ticking, its flight sound is released and its trail stopped. The prop is
                        ' hidden, detached, released and moved to the origin, with failures there
                        ' ignored.
                        bLaunched = False
                        TIronMan.missileList.Remove(Me)
                        releaseSoundID(flightSoundID, True)
                        If fxHandle > -1 Then ptfx_stop(fxHandle)
                        Try
                            missile.IsVisible = False
                            missile.Detach()
                            missile.MarkAsNoLongerNeeded()
                            missile.Position = Vector3.Zero
                        Catch
                        End Try
                        ' Only the last entry matching this missile's target is removed, scanning
                        ' from the end.
                        For i As Short = IronmanV.playerAttackingTargets.Count - 1 To 0 Step -1
                            If IronmanV.playerAttackingTargets(i).target = target Then
                                IronmanV.playerAttackingTargets.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End Try
                Else
                    If flightTimeCounter Mod 100 = 0 Then missile.IsVisible = False
                End If
            End Sub

            ''' <summary>
            ''' A dart that did not time out shoots a 150-damage bullet through the hit point, from
            ''' one direction length before it to one after. The hit point is the head of a ped
            ''' target. It then plays a sound and applies 100 damage to a live target. DirectCast to
            ''' Ped throws for a non-ped target, and since explode is called only inside tick's Try,
            ''' that ends the missile through the same cleanup. Other types always make a car
            ''' explosion of radius 5 at the given point.
            ''' </summary>
            Private Sub explode(pPos As Vector3, pDir As Vector3, Optional bTimeout As Boolean = False)
                Dim hitPos As Vector3 = pPos
                If missileType = TMissileType.dart Then
                    If Not bTimeout Then
                        Try
                            If Exists(target) AndAlso isPed(target) Then
                                hitPos = DirectCast(target, Ped).GetBoneCoord(Bone.SKEL_Head)
                            End If
                        Catch
                        End Try
                        Dim fromPos As Vector3 = hitPos - pDir
                        Dim toPos As Vector3 = hitPos + pDir
                        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, fromPos.X, fromPos.Y, fromPos.Z, toPos.X, toPos.Y, toPos.Z, 150, 1, IronmanV.bulletWeaponHash, user, 1, 1, 100.0)
                        If Exists(target) Then
                            playSoundFromEntity(-1, "Architect_Fall", target, "FBI_HEIST_SOUNDSET")
                            damagePed(DirectCast(target, Ped), 100, 1)
                        End If
                    End If
                Else
                    World.AddOwnedExplosion(user, hitPos, ExplosionType.Car, 5.0F, 0.1F)
                End If
            End Sub

            ''' <summary>
            ''' Fires a mounted missile: sets the shared timerNoRagdoll, detaches the missile, turns
            ''' collision on, shows it, and zeroes steering. Missiles get a flight sound through
            ''' getSoundID(flightSoundID), which tick's cleanup releases, and a trail effect. Other
            ''' types get a one-shot sound and a flame effect.
            ''' </summary>
            Public Sub launch()
                TIronMan.timerNoRagdoll = Now
                bLaunched = True
                missile.Detach()
                [Function].Call(CType(&H4A4722448F18EEF5UL, Hash), missile, False)
                setCollision(missile, True, True)
                missile.IsVisible = True
                launchTime = Now
                steering = 0
                playSoundFromEntity(-1, "ARM_WRESTLING_ARM_IMPACT_MASTER", missile, "")
                If missileType = TMissileType.missile Then
                    playSoundFromEntity(getSoundID(flightSoundID), "SPL_RPG_DIST_FLIGHT_MASTER", missile, "")
                    fxHandle = ptfx_startOnEntity(missile, "scr_ex2_rpg_trail", "scr_exile2", New Vector3(0.56F, 0, 0), New Vector3(0, 0, -90), 0.85)
                Else
                    playSoundFromEntity(-1, "Ride_Stop", missile, "DLC_IND_ROLLERCOASTER_SOUNDS")
                    fxHandle = ptfx_startOnEntity(missile, "scr_bio_cutter_flame", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 3.0)
                End If
                ' The launch direction is the user's rotation turned 15 degrees on Z. For the
                ' player character, the pitch is 70% of the camera's, so a camera pitch of −20
                ' launches at −14.
                Dim launchRot As Vector3 = user.Rotation
                launchRot.Z = launchRot.Z + 15
                If user = Game.Player.Character Then
                    launchRot.X = CSng(GameplayCamera.Rotation.X * 0.7)
                End If
                currentDirection = RotationToDirection(launchRot)
            End Sub
        End Class
    End Class

End Class
