' Handles the suit's attack poses, the list of nearby targets, missile target assignment, hand-gun
' shots and the timing of the laser beam. playAttackAnim picks and starts a pose, holdAttackAnim
' pins it to one frame on every call, and releaseAttackAnim unfreezes and clears it.
' machineGunAttack and the laser beam both start a pose, then fire only once it has been held for
' 300 × getTimeCoef() ms. laserBeamAttack arms the beam by setting bLaserBeamInProgress,
' timerLaserBeamStart and bLaserLoopPending. updateLaserBeam then reads these each tick until
' laserBeamDuration has passed. The pose fields and timers are shared by all of these routines.
Imports GTA
Imports GTA.Math

Partial Public Class IronmanV
    Inherits GTA.Script

    Partial Public Class TIronMan

        ''' <summary>
        ''' Peds and vehicles within 100 units, rebuilt from scratch by refreshNearbyEntities. It is
        ''' read by laserBeamAttack to reset damage state.
        ''' </summary>
        Dim nearbyEntities As System.Collections.Generic.List(Of GTA.Entity)
        Dim timerNearbyRefresh As Date
        Dim timerLaserBeamStart As Date
        ''' <summary>
        ''' Beam length in milliseconds, set to 1000 at each start. Before the first start it is 0
        ''' and timerLaserBeamStart holds the default Date, so the restart guard passes at once.
        ''' </summary>
        Dim laserBeamDuration As Integer
        Dim timerLaserPoseStart As Date
        ''' <summary>
        ''' Set when a beam starts and cleared on its first firing tick. This lets the loop sound
        ''' and bLaserStartFx be triggered once per beam.
        ''' </summary>
        Dim bLaserLoopPending As Boolean
        Dim poseAnimDict As THelper.TAnimDict
        Dim poseAnimName As String
        Dim bLaserStartFx As Boolean
        ''' <summary>
        ''' Filled in by playAttackAnim. poseHeadingOffset is -20, 0 or 5, and beamPower is 1, 1.2
        ''' or 1.75 depending on the chosen pose.
        ''' </summary>
        Dim poseAnimTime, poseHeadingOffset, beamPower As Double
        Dim bBothHandsPose As Boolean

        ''' <summary>
        ''' Stops seven named flight and idle clips, each with blend value 2.0.
        ''' </summary>
        Private Sub stopFlightAnims()
            THelper.anim_stopPedAnim(Me.user, animDictParachute.dict, "chute_idle_alt", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictFreefall.dict, "free_right", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictFreefall.dict, "free_left", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictFreefall.dict, "free_back", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictFreefall.dict, "free_forward", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictAction.dict, "idle", 2.0)
            THelper.anim_stopPedAnim(Me.user, animDictParachute.dict, "chute_idle", 2.0)
        End Sub

        ''' <summary>
        ''' Without pForce, a pose that is already playing is left alone. With pForce, or when no
        ''' pose is playing, it picks a new pose, clears the ped's tasks and restarts the clip. For
        ''' example, a type 0 beam on foot with a gun mode other than handRep picks "shove" at time
        ''' 0.18 with beamPower 1.75.
        ''' </summary>
        Private Sub playAttackAnim(ByVal pForce As Boolean)

            ' This branch is intentionally empty: the pose is kept as is.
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

                    ' AndAlso binds tighter than OrElse, so this reads as (minigun and machineGun)
                    ' or (hammer drone and missiles).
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
                ' Every task is cleared before the pose is played, so the new clip does not start
                ' on top of a running task.
                Me.user.Task.ClearSecondary()
                Me.user.Task.ClearAll()
                Me.user.Task.ClearAllImmediately()


                ' In flight, and for gun poses on foot, the upper_body and secondary flags limit
                ' the clip to the upper body. A beam on foot plays the pose as a normal full-body
                ' clip instead.
                If Me.bFlying Then
                    THelper.anim_playPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 5.0, THelper.animFlags.upper_body Or THelper.animFlags.secondary, False)
                Else
                    ' On the ground, the type 0 beam also plays a full-body idle from animDictTakeOff before
                    ' the beam pose.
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
        ''' Returns False when no pose has been chosen. It also returns False when the pose clip is
        ''' not playing, but the speed and time calls are still made first. Callers only fire while
        ''' this returns True.
        ''' </summary>
        Private Function holdAttackAnim() As Boolean

            If Me.poseAnimDict Is Nothing OrElse Me.poseAnimName = "" Then
                Return False

            Else
                ' The playing state is read before the speed and time are changed, and that value
                ' is the one returned.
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
        ''' Only acts if the clip is still playing. It expects poseAnimDict to have been set by an
        ''' earlier playAttackAnim call.
        ''' </summary>
        Private Sub releaseAttackAnim()
            If THelper.anim_isPlayingPedAnim(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0) Then
                ' Speed is reset to 1.0 before clearing, undoing the freeze applied in holdAttackAnim.
                THelper.anim_setAnimSpeed(Me.user, Me.poseAnimDict.dict, Me.poseAnimName, 1.0)
                Me.user.Task.ClearAnimation(Me.poseAnimDict.dict, Me.poseAnimName)
            End If

        End Sub

        ''' <summary>
        ''' Limits rebuilding to at most once per 1000 ms of wall-clock time. Calls within that
        ''' window leave the list as it is.
        ''' </summary>
        Private Sub updateNearbyEntities()
            If Date.Now.Subtract(Me.timerNearbyRefresh).TotalMilliseconds > 1000 Then
                Me.refreshNearbyEntities()
                Me.timerNearbyRefresh = Date.Now
            End If
        End Sub

        Private Sub refreshNearbyEntities()
            ' The list is emptied first. While flying with bHighSpeedAttach it therefore stays
            ' empty until a later refresh.
            Me.nearbyEntities.Clear()

            If Not (Me.bFlying AndAlso Me.bHighSpeedAttach) Then
                For Each nearbyPed As GTA.Ped In GTA.World.GetNearbyPeds(Me.user, 100.0F)
                    Try
                        ' A failing check on one ped is swallowed, so that ped is skipped and the
                        ' loop carries on.
                        If THelper.Exists(nearbyPed) AndAlso nearbyPed <> Me.user AndAlso Not nearbyPed.IsDead Then
                            Me.nearbyEntities.Add(nearbyPed)
                        End If
                    Catch
                    End Try
                Next

                For Each nearbyVehicle As GTA.Vehicle In GTA.World.GetNearbyVehicles(Me.user, 100.0F)
                    Try
                        ' The vehicle the user is sitting in is excluded. Dead vehicles are not
                        ' filtered out, unlike peds.
                        If THelper.Exists(nearbyVehicle) AndAlso nearbyVehicle <> Me.user.CurrentVehicle Then
                            Me.nearbyEntities.Add(nearbyVehicle)
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gives pTarget to the first missile whose entity target no longer exists, then stops. If
        ''' every missile has a live target, nothing changes.
        ''' </summary>
        Public Sub setTarget(ByVal pTarget As GTA.Entity)
            For Each missile As TMissile In Me.missilesList
                If Not THelper.Exists(missile.target) Then
                    missile.target = pTarget
                    Exit Sub
                End If

            Next
        End Sub

        ''' <summary>
        ''' Unlike the entity overload, this does not stop early. Every missile whose targetVec is
        ''' still Vector3.Zero receives pTarget.
        ''' </summary>
        Public Sub setTarget(ByVal pTarget As GTA.Math.Vector3)

            For Each missile As TMissile In Me.missilesList
                If missile.targetVec = Vector3.Zero Then
                    missile.targetVec = pTarget
                End If

            Next

        End Sub

        Public Sub removeMissileTarget(ByVal pTarget As GTA.Entity)

            ' The loop runs backwards so that RemoveAt does not shift indices that are still to be
            ' visited.
            For index1 As Integer = Me.missilesList.Count - 1 To 0 Step -1

                ' Missiles that have already been launched are never reset or removed here.
                If Not Me.missilesList(index1).bLaunched Then

                    Try
                        If Me.missilesList(index1).target.Handle = pTarget.Handle Then
                            Me.missilesList(index1).reset(Me.gunMode, True)
                            Me.missilesList.RemoveAt(index1)
                        End If
                    Catch ex As Exception
                        Me.missilesList(index1).reset(Me.gunMode, True)
                        Me.missilesList.RemoveAt(index1)
                    End Try

                End If

            Next

        End Sub

        ''' <summary>
        ''' Does nothing when the hammer drone gun is fitted or the target does not exist. Nothing
        ''' is created if any missile already holds an entity with the same handle.
        ''' </summary>
        Public Sub addMissile(ByVal pTarget As GTA.Entity)

            If Not Me.armor.bHaveHammerDroneGun Then
                If Not THelper.Exists(pTarget) Then
                    Exit Sub
                End If

                For Each missile As TMissile In Me.missilesList
                    If THelper.Exists(missile.target) Then
                        If missile.target.Handle = pTarget.Handle Then
                            Exit Sub
                        End If

                    End If

                Next


                If Me.gunMode = TGunMode.darts Then

                    ' In darts mode, a vehicle target is swapped for its driver when one exists.
                    ' Otherwise the vehicle itself stays the target.
                    If THelper.isVehicle(pTarget) Then
                        Try
                            Dim driver As Ped = CType(pTarget, Vehicle).GetPedOnSeat(GTA.VehicleSeat.Driver)
                            If THelper.Exists(driver) Then
                                pTarget = driver
                            End If

                        Catch

                        End Try
                    End If
                    ' Darts build a TMissile of kind 0 and missiles mode a kind 1. Any other gun
                    ' mode creates nothing.
                    Dim tmp As TMissile = New TMissile(0, Me.user, Me)
                    tmp.target = pTarget

                ElseIf Me.gunMode = TGunMode.missiles Then
                    Dim tmp As TMissile = New TMissile(1, Me.user, Me)
                    tmp.target = pTarget

                End If

            End If

        End Sub

        ''' <summary>
        ''' Called per shot request with a world target point. The pose is forced only on the first
        ''' call of a burst, when bClearAttackAnims is still False.
        ''' </summary>
        Private Sub machineGunAttack(ByVal pTarget As GTA.Math.Vector3)

            ' tAux defaults to 0 and becomes 1 only when both timing checks pass, allowing one
            ' shot this call.
            Dim tempCoef, tAux As Integer

            If Me.armor.bHaveMinigunGun Then
                Me.poseAnimTime = 0.035
            End If

            ' The first shot of a burst forces the pose and starts the warm-up timer in timerGunPoseStart.
            If Not Me.bClearAttackAnims Then
                Me.playAttackAnim(True)
                Me.timerGunPoseStart = Date.Now
                Me.bClearAttackAnims = True
            End If

            If Me.holdAttackAnim Then
                ' The minigun path only records the trigger time and target position here. No
                ' bullet is fired in this method.
                If Me.armor.bHaveMinigunGun Then
                    Me.timerMinigunTrigger = Date.Now
                    Me.minigunTargetPos = pTarget
                Else
                    tempCoef = Me.timeBetweenMGShots
                    If Me.armor.bHaveHammerDroneGun Then
                        tempCoef = Me.timeBetweenGrenadeShots
                    End If
                    ' With a coefficient of 1 and a shot gap of 100 ms, the first shot comes at
                    ' least 300 ms after the pose starts. Later shots then follow more than 100 ms
                    ' apart.
                    If Date.Now.Subtract(Me.timerGunPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() Then
                        If Date.Now.Subtract(Me.timerLastShot).TotalMilliseconds > tempCoef * THelper.getTimeCoef() Then
                            tAux = 1
                        End If
                    End If
                    If tAux = 1 Then
                        Me.timerLastShot = Date.Now
                        Dim handPos = GTA.Native.Function.Call(Of GTA.Math.Vector3)(GTA.Native.Hash.GET_PED_BONE_COORDS, New GTA.Native.InputArgument() {Me.user, 57005, 0.1 + Me.armor.hand_R_Offset.X, 0.02 + Me.armor.hand_R_Offset.Y, -0.1 + Me.armor.hand_R_Offset.Z})
                        ' This is the point 100 units from the hand toward the target, so the
                        ' bullet travels along that line whatever the target's distance.
                        Dim pos2 = handPos + Vector3.Normalize(pTarget - handPos) * 100

                        If Not Me.armor.bHaveHammerDroneGun Then
                            THelper.ptfx_triggerOnPedBone(Me.user, 57005, "scr_carsteal5_car_muzzle_flash", "scr_carsteal4", New GTA.Math.Vector3(0.15, 0, 0) + Me.armor.hand_R_Offset, New GTA.Math.Vector3(0, 55, 0), 1.0)

                            ' Fires one bullet from the hand with damage 25, owned by the user.
                            ' Its speed is 100 plus the user's current speed.
                            GTA.Native.Function.Call(GTA.Native.Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New GTA.Native.InputArgument() {handPos.X, handPos.Y, handPos.Z, pos2.X, pos2.Y, pos2.Z, 25, 1, bulletWeaponHash, Me.user, 1, 1, 100.0 + Me.speed.Length()})

                            THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", Me.user, "CAR_STEAL_2_SOUNDSET")

                        Else
                            THelper.ptfx_triggerOnPedBone(Me.user, 57005, "scr_carsteal5_car_muzzle_flash", "scr_carsteal4", New GTA.Math.Vector3(0.15, 0, 0) + Me.armor.hand_R_Offset, New GTA.Math.Vector3(0, 55, 0), 1.0)

                            ' The start point is first moved along the direction of the user's
                            ' rotation. The shot then uses damage 100 with the hammer drone weapon
                            ' hash.
                            handPos += THelper.RotationToDirection(Me.user.Rotation)
                            GTA.Native.Function.Call(GTA.Native.Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New GTA.Native.InputArgument() {handPos.X, handPos.Y, handPos.Z, pos2.X, pos2.Y, pos2.Z, 100, 1, hammerDroneWeaponHash, Me.user, 1, 1, 100.0 + Me.speed.Length()})
                            THelper.addExplosion(Me.user.Position + Vector3.WorldDown * 10, THelper.TExplosionType.Bullet, 0.01, 0.0, False, True, Nothing)
                        End If

                    End If
                End If
            End If
        End Sub

        Public Sub laserBeamAttack()
            ' The beam cannot restart while running or within 1.2 × laserBeamDuration × getTimeCoef() ms of its
            ' last start. With laserBeamDuration = 1000 and a coefficient of 1, a beam lasts 1000 ms and the next
            ' may start 1200 ms after the previous one began.
            If Not (Me.bLaserBeamInProgress OrElse Date.Now.Subtract(Me.timerLaserBeamStart).TotalMilliseconds < Me.laserBeamDuration * 1.2 * THelper.getTimeCoef()) Then
                ' Nothing happens without the armor equipped, even when the timers allow a beam.
                If Me.bArmorEquipped Then
                    If Date.Now.Subtract(Me.timerLaserBeamStart).TotalMilliseconds < Me.laserBeamDuration * THelper.getTimeCoef() Then
                        If Not Me.bFlying Then
                            Me.user.Task.ClearAllImmediately()
                        End If

                    Else

                        ' The list is refreshed directly, skipping the one-second throttle, so the
                        ' reset below covers the entities around the user right now.
                        Me.refreshNearbyEntities()
                        For Each nearbyEntity As GTA.Entity In Me.nearbyEntities
                            Try
                                If THelper.Exists(nearbyEntity) Then
                                    GTA.Native.Function.Call(GTA.Native.Hash.SET_ENTITY_CAN_BE_DAMAGED, New GTA.Native.InputArgument() {nearbyEntity, True})

                                    ' Each nearby entity is made damageable, and any earlier
                                    ' record of damage by the user is cleared. The damage flag
                                    ' therefore starts clear for this beam.
                                    If GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, New GTA.Native.InputArgument() {nearbyEntity, Me.user}) Then
                                        GTA.Native.Function.Call(GTA.Native.Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, New GTA.Native.InputArgument() {nearbyEntity})
                                    End If
                                End If
                            Catch
                            End Try
                        Next

                        ' The start time, duration and forced pose are set together.
                        ' updateLaserBeam measures from timerLaserBeamStart, and playAttackAnim
                        ' reads bLaserBeamInProgress to pick the beam pose.
                        Me.bLaserBeamInProgress = True
                        Me.timerLaserBeamStart = Date.Now
                        Me.laserBeamDuration = 1000
                        Me.playAttackAnim(True)
                        Me.timerLaserPoseStart = Date.Now
                        GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_MOVEMENT_CLIPSET, New GTA.Native.InputArgument() {Me.user, animDictTakeOff.dict, 1.0})

                        If bSoundEnabled Then
                            sndLaserStart.play(True)

                        End If
                        Me.bLaserLoopPending = True

                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Call once per tick. While the beam runs, it keeps the pose frozen and calls laserBeam
        ''' after a 300 × getTimeCoef() ms wind-up. When time runs out, it undoes the clipset,
        ''' camera shake and pose.
        ''' </summary>
        Private Sub updateLaserBeam()
            If Me.bLaserBeamInProgress Then
                ' The beam ends on the first tick after laserBeamDuration × getTimeCoef() ms have passed since it
                ' started.
                Me.bLaserBeamInProgress = Date.Now.Subtract(Me.timerLaserBeamStart).TotalMilliseconds < Me.laserBeamDuration * THelper.getTimeCoef()
                If Me.bLaserBeamInProgress Then
                    ' The movement clipset is re-applied every 500th value of tickCounter so that it stays
                    ' in force during the beam.
                    If Me.tickCounter Mod 500 = 0 Then
                        GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_MOVEMENT_CLIPSET, New GTA.Native.InputArgument() {Me.user, animDictTakeOff.dict, 1.0})
                    End If

                    If Me.holdAttackAnim Then
                        ' The beam fires only after the pose has been held for this wind-up,
                        ' measured from timerLaserPoseStart.
                        If Date.Now.Subtract(Me.timerLaserPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() Then
                            If Me.bPlayer Then
                                If Me.tickCounter Mod 200 = 0 Then
                                    GTA.GameplayCamera.Shake(GTA.CameraShake.SmallExplosion, 0.015)
                                End If
                            End If

                            ' laserBeam is called on every tick that passes the checks above.
                            laserBeam(Me.laserBeamTarget)
                            ' bLaserLoopPending is set when the beam starts and cleared here, so sndLaserLoop plays and
                            ' bLaserStartFx is set only on the first firing tick of each beam.
                            If Me.bLaserLoopPending Then
                                Me.bLaserLoopPending = False
                                If bSoundEnabled Then
                                    sndLaserLoop.play(True)
                                End If

                                Me.bLaserStartFx = True

                            End If

                        End If
                    End If

                Else
                    ' Reached on the first tick after the duration ends. The camera shake is
                    ' stopped only when the user is the current player character.
                    GTA.Native.Function.Call(GTA.Native.Hash.RESET_PED_MOVEMENT_CLIPSET, New GTA.Native.InputArgument() {Me.user, 1.0})
                    If Me.user.Handle = GTA.Game.Player.Character.Handle Then
                        GTA.GameplayCamera.StopShaking()
                    End If

                    If Not Me.bFlying Then
                        Me.releaseAttackAnim()
                    End If
                    ' laserBeam runs one more time here, with bLaserBeamInProgress now False.
                    laserBeam(Me.laserBeamTarget)
                End If
            End If
        End Sub

    End Class

End Class
