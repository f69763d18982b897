' Drives one ped wearing the armor: it picks, plays and freezes attack animations, caches nearby
' peds and vehicles, assigns missile targets, fires the machine gun and times the laser beam.
' laserBeamAttack starts a beam by setting its start time and duration and posing the ped.
' updateLaserBeam then re-checks the elapsed time on each call, keeping the pose held and calling
' laserBeam until the beam ends. playAttackAnim picks the clip, holdAttackAnim pins it at
' attackAnimTime, and releaseAttackAnim lets it run and clears it. The missiles list is Shared, so
' every user's calls act on the same list. All delays are multiplied by THelper.getTimeCoef().
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script

    Partial Private Class TArmorUser

        Public user As Ped
        Public bPlayer, bArmorEquipped As Boolean
        Public armor As TArmor
        Private gunMode As TGunMode
        ''' <summary>
        ''' Set by machineGunAttack when the armor has a minigun; in that case the shot is not fired
        ''' here, and only the aim time and target are recorded.
        ''' </summary>
        Private minigunAimTime As DateTime
        Private minigunAimTarget As Vector3
        Public bFlying, bHighSpeedAttach As Boolean
        Public speed As Vector3
        ''' <summary>
        ''' Used with Mod in updateLaserBeam to spread out periodic work, such as re-applying the
        ''' clipset when tickCount is a multiple of 500.
        ''' </summary>
        Private tickCount As Integer
        ''' <summary>
        ''' Rebuilt from scratch by refreshNearbyEntities, which calls Clear first, so the list must
        ''' already exist.
        ''' </summary>
        Private nearbyEntities As List(Of Entity)
        Private lastNearbyRefresh As DateTime
        ''' <summary>
        ''' Minimum gap between machine-gun shots in milliseconds, scaled by the time coefficient.
        ''' </summary>
        Public timeBetweenMGShots As Integer
        Public bClearAttackAnims
        Private lastShotTime As DateTime
        Private attackAnimStart As DateTime
        Public bLaserBeamInProgress As Boolean
        Private laserBeamStart As DateTime
        ''' <summary>
        ''' Milliseconds, set to 1000 when a beam starts; a new beam is allowed only after 1.2 times
        ''' this has passed, e.g. 1200 ms with a coefficient of 1.
        ''' </summary>
        Private laserBeamDuration As Integer
        ''' <summary>
        ''' 0 selects the stop or shove clip, and on the ground also layers the laser idle_a clip;
        ''' any other value selects the fly idle or taunt clip.
        ''' </summary>
        Public laserBeamType As Short
        Public laserBeamTarget As Vector3
        Private laserBeamAnimStart As DateTime
        Private bLaserSoundPending As Boolean
        Private attackAnimDict As THelper.TAnimDict
        Private attackAnimName As String
        Private bLaserSoundPlaying As Boolean
        ''' <summary>
        ''' playAttackAnim resets these four for each clip it chooses; attackAnimTime is the point
        ''' at which holdAttackAnim pins that clip.
        ''' </summary>
        Private attackAnimTime As Double
        Private attackAnimHeading As Double
        Private attackAnimFactor As Double
        Private bAttackAnimPush As Boolean
        ''' <summary>
        ''' Shared across all instances, so setTarget and removeMissileTarget act on missiles no
        ''' matter which user owns them.
        ''' </summary>
        Private Shared missiles As List(Of TMissile)

        ''' <summary>
        ''' Stops every parachute, free-fall and fly-idle clip the ped might be in, each with a
        ''' blend value of 1000.
        ''' </summary>
        Private Sub stopFlightAnims()
            THelper.anim_stopPedAnim(user, IronmanV.animParachute.dict, "chute_idle_alt", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animFreeFall.dict, "free_right", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animFreeFall.dict, "free_left", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animFreeFall.dict, "free_back", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animFreeFall.dict, "free_forward", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animFlyIdle.dict, "idle", 1000.0)
            THelper.anim_stopPedAnim(user, IronmanV.animParachute.dict, "chute_idle", 1000.0)
        End Sub

        ''' <summary>
        ''' Only picks a new clip if forced, if none was chosen yet, or if the chosen one is no
        ''' longer playing, so repeated calls do not restart a running clip.
        ''' </summary>
        Private Sub playAttackAnim(bForce As Boolean)
            If bForce OrElse attackAnimDict Is Nothing OrElse attackAnimName = "" OrElse Not THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, attackAnimName, 1.0) Then
                attackAnimTime = 0.34
                attackAnimHeading = 0
                attackAnimFactor = 1
                bAttackAnimPush = False
                ' A laser beam takes priority over the gun-mode clips; type 0 uses stop when
                ' flying or in handRep mode, otherwise shove with an earlier hold point and push
                ' flag.
                If bLaserBeamInProgress Then
                    If laserBeamType = 0 Then
                        If bFlying OrElse gunMode = IronmanV.TGunMode.handRep Then
                            attackAnimDict = IronmanV.animStop
                            attackAnimName = "stop"
                            attackAnimHeading = -20
                        Else
                            attackAnimDict = IronmanV.animShove
                            attackAnimName = "shove"
                            attackAnimTime = 0.18
                            attackAnimFactor = 1.75
                            bAttackAnimPush = True
                        End If
                    Else
                        If bFlying Then
                            attackAnimDict = IronmanV.animFlyIdle
                            attackAnimName = "idle"
                        Else
                            attackAnimDict = IronmanV.animGangTaunt
                            attackAnimName = "gang_taunt_exit_lamar"
                            attackAnimTime = 0.369
                            attackAnimHeading = 5
                        End If
                        attackAnimFactor = 1.2
                    End If
                Else
                    ' With no beam, the minigun idle clip is used only in machineGun mode with a
                    ' minigun; every other mode falls back to the stop clip.
                    If armor.bHaveMinigun AndAlso gunMode = IronmanV.TGunMode.machineGun Then
                        attackAnimDict = IronmanV.animMinigunIdle
                        attackAnimName = "idle"
                        attackAnimHeading = 0
                    Else
                        attackAnimDict = IronmanV.animStop
                        attackAnimName = "stop"
                        attackAnimHeading = -20
                    End If
                End If
                ' Secondary, queued and current tasks are all cleared at once so the new clip does
                ' not blend with leftover tasks.
                user.Task.ClearSecondary()
                user.Task.ClearAll()
                user.Task.ClearAllImmediately()
                ' Flying plays the clip as an upper-body secondary layer so the flight pose keeps
                ' running; a ground beam plays it with normal flags so it drives the whole body.
                If bFlying Then
                    THelper.anim_playPedAnim(user, attackAnimDict.dict, attackAnimName, 5.0, THelper.animFlags.upperBody Or THelper.animFlags.secondary, False)
                Else
                    If bLaserBeamInProgress AndAlso laserBeamType = 0 Then THelper.anim_playPedAnim(user, IronmanV.animLaserBeam.dict, "idle_a", 8.0, THelper.animFlags.normal, False)
                    If bLaserBeamInProgress Then
                        THelper.anim_playPedAnim(user, attackAnimDict.dict, attackAnimName, 5.0, THelper.animFlags.normal, False)
                    Else
                        THelper.anim_playPedAnim(user, attackAnimDict.dict, attackAnimName, 5.0, THelper.animFlags.upperBody Or THelper.animFlags.secondary, False)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Nearly freezes the clip (speed 0.01) and sets it to attackAnimTime on every call; it
        ''' returns whether the clip was playing when checked, and False if no clip was chosen.
        ''' </summary>
        Private Function holdAttackAnim() As Boolean
            Dim bPlaying As Boolean
            If attackAnimDict Is Nothing OrElse attackAnimName = "" Then
                Return False
            Else
                bPlaying = THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, attackAnimName, 1.0)
                THelper.anim_setAnimSpeed(user, attackAnimDict.dict, attackAnimName, 0.01)
                THelper.anim_setAnimTime(user, attackAnimDict.dict, attackAnimName, attackAnimTime)
                If bPlaying Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Expects a clip to have been chosen by playAttackAnim, since attackAnimDict is read
        ''' without a check; restores normal speed before clearing.
        ''' </summary>
        Private Sub releaseAttackAnim()
            If THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, attackAnimName, 1.0) Then
                THelper.anim_setAnimSpeed(user, attackAnimDict.dict, attackAnimName, 1.0)
                user.Task.ClearAnimation(attackAnimDict.dict, attackAnimName)
            End If
        End Sub

        ''' <summary>
        ''' Throttles rescans to at most one per second.
        ''' </summary>
        Private Sub updateNearbyEntities()
            If Now.Subtract(lastNearbyRefresh).TotalMilliseconds > 1000 Then
                refreshNearbyEntities()
                lastNearbyRefresh = Now
            End If
        End Sub

        Private Sub refreshNearbyEntities()
            nearbyEntities.Clear()
            ' While flying with bHighSpeedAttach set, the list is left empty.
            If Not (bFlying AndAlso bHighSpeedAttach) Then
                For Each p As Ped In World.GetNearbyPeds(user, 100)
                    Try
                        ' Each entity is wrapped in its own Try, so one that vanishes mid-scan is
                        ' skipped instead of stopping the scan; the user and dead peds are left
                        ' out.
                        If THelper.Exists(p) AndAlso p <> user AndAlso Not p.IsDead Then nearbyEntities.Add(p)
                    Catch ex As Exception
                    End Try
                Next
                For Each v As Vehicle In World.GetNearbyVehicles(user, 100)
                    Try
                        ' The user's own vehicle is left out so it never counts as a nearby
                        ' target.
                        If THelper.Exists(v) AndAlso v <> user.CurrentVehicle Then nearbyEntities.Add(v)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gives the entity to the first missile that has no live target; at most one missile is
        ''' changed.
        ''' </summary>
        Public Sub setTarget(pTarget As Entity)
            For Each m As TMissile In missiles
                If Not THelper.Exists(m.target) Then
                    m.target = pTarget
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unlike the entity overload, this fills every missile whose targetVec is still zero.
        ''' </summary>
        Public Sub setTarget(pTarget As Vector3)
            For Each m As TMissile In missiles
                If m.targetVec = Vector3.Zero Then m.targetVec = pTarget
            Next
        End Sub

        Public Sub removeMissileTarget(pTarget As Entity)
            ' Iterates backwards so RemoveAt does not shift unvisited items; launched missiles are
            ' never removed.
            For i As Integer = missiles.Count - 1 To 0 Step -1
                If Not missiles(i).bLaunched Then
                    Try
                        If missiles(i).target = pTarget Then
                            missiles(i).reset(gunMode, True)
                            missiles.RemoveAt(i)
                        End If
                    Catch ex As Exception
                        missiles(i).reset(gunMode, True)
                        missiles.RemoveAt(i)
                    End Try
                End If
            Next
        End Sub

        Public Sub addMissile(pTarget As Entity)
            ' Returns early if any missile already targets this entity, so it is never targeted
            ' twice.
            For Each m As TMissile In missiles
                If THelper.Exists(m.target) AndAlso m.target = pTarget Then Return
            Next
            If gunMode = IronmanV.TGunMode.darts Then
                ' In darts mode a vehicle target is replaced by its driver when one exists.
                If THelper.isVehicle(pTarget) Then
                    Try
                        Dim driver As Ped = CType(pTarget, Vehicle).GetPedOnSeat(VehicleSeat.Driver)
                        If THelper.Exists(driver) Then pTarget = driver
                    Catch ex As Exception
                    End Try
                End If
                Dim dart As New TMissile(0, user)
                dart.target = pTarget
            ElseIf gunMode = IronmanV.TGunMode.missiles Then
                Dim missile As New TMissile(1, user)
                missile.target = pTarget
            End If
        End Sub

        ''' <summary>
        ''' Expects repeated calls: the first one forces the clip and sets bClearAttackAnims, and
        ''' later calls only pin it and check whether to fire.
        ''' </summary>
        Private Sub machineGunAttack(targetPos As Vector3)
            If armor.bHaveMinigun Then attackAnimTime = 0.035
            If Not bClearAttackAnims Then
                playAttackAnim(True)
                attackAnimStart = Now
                bClearAttackAnims = True
            End If
            If holdAttackAnim() Then
                ' With a minigun the clip is pinned at 0.035, and only the aim is recorded here.
                If armor.bHaveMinigun Then
                    minigunAimTime = Now
                    minigunAimTarget = targetPos
                    Return
                End If
                ' Fires only after a 300 ms wind-up and once timeBetweenMGShots has passed since
                ' the last shot, both scaled by the time coefficient.
                If Now.Subtract(attackAnimStart).TotalMilliseconds > 300 * THelper.getTimeCoef() AndAlso Now.Subtract(lastShotTime).TotalMilliseconds > timeBetweenMGShots * THelper.getTimeCoef() Then
                    lastShotTime = Now
                    Dim handPos As Vector3 = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, user, 57005, 0.1 + armor.hand_R_Offset.X, 0.02 + armor.hand_R_Offset.Y, -0.1 + armor.hand_R_Offset.Z)
                    ' Shot end is 100 units from the hand toward the target, e.g. hand (0,0,0) and
                    ' target (3,4,0) give direction (0.6,0.8,0) and end (60,80,0).
                    Dim shotEnd As Vector3 = handPos + Vector3.Normalize(targetPos - handPos) * 100.0F
                    THelper.ptfx_triggerOnPedBone(user, 57005, "scr_carsteal5_car_muzzle_flash", "scr_carsteal4", New Vector3(0.15F, 0F, 0F) + armor.hand_R_Offset, New Vector3(0F, 55.0F, 0F), 1.0)
                    ' Damage 25, with a bullet speed of 100 plus the user's current speed.
                    [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, handPos.X, handPos.Y, handPos.Z, shotEnd.X, shotEnd.Y, shotEnd.Z, 25, 1, IronmanV.mgWeaponHash, user, 1, 1, 100.0 + speed.Length())
                    THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", user, "CAR_STEAL_2_SOUNDSET")
                End If
            End If
        End Sub

        Public Sub laserBeamAttack()
            ' Starts a beam only if none is running and 1.2 times the last duration has passed
            ' since the last start.
            If Not bLaserBeamInProgress AndAlso Not (Now.Subtract(laserBeamStart).TotalMilliseconds < laserBeamDuration * 1.2 * THelper.getTimeCoef()) Then
                If bArmorEquipped Then
                    If Now.Subtract(laserBeamStart).TotalMilliseconds < laserBeamDuration * THelper.getTimeCoef() Then
                        If Not bFlying Then user.Task.ClearAllImmediately()
                        Return
                    End If
                    ' Rescans at once, skipping the one-second throttle, then clears each nearby
                    ' entity's last damage by the user so earlier hits are no longer reported.
                    refreshNearbyEntities()
                    For Each ent As Entity In nearbyEntities
                        Try
                            If THelper.Exists(ent) Then
                                [Function].Call(Hash.SET_ENTITY_CAN_BE_DAMAGED, ent, True)
                                If [Function].Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, ent, user) Then
                                    [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, ent)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    bLaserBeamInProgress = True
                    laserBeamStart = Now
                    laserBeamDuration = 1000
                    playAttackAnim(True)
                    laserBeamAnimStart = Now
                    [Function].Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, IronmanV.animLaserBeam.dict, 1.0)
                    If IronmanV.bSoundEnabled Then IronmanV.sndLaserStart.play(True)
                    ' The loop sound waits until updateLaserBeam first fires the beam.
                    bLaserSoundPending = True
                End If
            End If
        End Sub

        Private Sub updateLaserBeam()
            If bLaserBeamInProgress Then
                ' Ends the beam once the duration has passed, e.g. at 1000 ms with a coefficient
                ' of 1.
                bLaserBeamInProgress = Now.Subtract(laserBeamStart).TotalMilliseconds < laserBeamDuration * THelper.getTimeCoef()
                If bLaserBeamInProgress Then
                    If tickCount Mod 500 = 0 Then
                        [Function].Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, IronmanV.animLaserBeam.dict, 1.0)
                    End If
                    If holdAttackAnim() Then
                        ' Beam damage and camera shake begin only after a 300 ms wind-up, and only
                        ' while the clip is held.
                        If Now.Subtract(laserBeamAnimStart).TotalMilliseconds > 300 * THelper.getTimeCoef() Then
                            If bPlayer Then
                                If tickCount Mod 200 = 0 Then GameplayCamera.Shake(CameraShake.SmallExplosion, 0.015F)
                            End If
                            laserBeam(laserBeamTarget)
                            If bLaserSoundPending Then
                                bLaserSoundPending = False
                                If IronmanV.bSoundEnabled Then IronmanV.sndLaserLoop.play(True)
                                bLaserSoundPlaying = True
                            End If
                        End If
                    End If
                Else
                    ' On the tick the beam ends, the clipset and camera are reset, the clip is
                    ' released on the ground, and laserBeam is called one last time.
                    [Function].Call(Hash.RESET_PED_MOVEMENT_CLIPSET, user, 1.0)
                    GameplayCamera.StopShaking()
                    If Not bFlying Then releaseAttackAnim()
                    laserBeam(laserBeamTarget)
                End If
            End If
        End Sub

    End Class
End Class
