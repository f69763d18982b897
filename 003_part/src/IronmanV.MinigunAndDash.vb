' Drives two of the suit's attacks once per tick: the arm minigun and a dash that ends in a ground
' slam or a melee hit. handleMinigun reads timers and flags kept on TIronMan (timerMinigunTrigger,
' timerGunPoseStart, bAimDown) to decide whether to spin, aim and fire. It re-attaches the base
' and barrel armor parts with new rotation offsets and switches looping sounds through flags that
' resetMinigunSound rearms. startDashAttack sets bDashAttack, dashTarget and iDashStage 0, and
' dashAttackTick then moves iDashStage through 0 to 3 on later ticks until it clears bDashAttack.
' Both attacks share state such as user, flightEntity, bFlying and victimList.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script


    Partial Public Class TIronMan

        ''' <summary>
        ''' Spins and aims the arm minigun each tick while bUserAlive is set and the gun is firing or bAimDown
        ''' holds, and fires it at most once per 50 ms. Otherwise it winds the gun sound down and
        ''' eases the gun back to rest.
        ''' </summary>
        Private Sub handleMinigun()
            ' Without minigun armor nothing here runs, not even the wind-down, so the gun parts
            ' keep their last pose.
            If armor.bHaveMinigunGun Then
                ' Counts as firing only while timerMinigunTrigger was set in the last 200 ms, so the trigger
                ' must keep refreshing it.
                Dim firing = Now.Subtract(timerMinigunTrigger).TotalMilliseconds < 200
                If bUserAlive AndAlso (firing OrElse bAimDown) Then
                    ' The spin advances 35 degrees per tick. The wrap below keeps it small: 350 +
                    ' 35 = 385 becomes 25. Exactly 360 is kept, because the test is strictly
                    ' greater.
                    minigunSpinAngle += 35
                    ' While only aiming, the player's target is a point 25 units along the
                    ' camera's view direction. While firing, minigunTargetPos is left unchanged
                    ' here.
                    If Not firing AndAlso bPlayer Then minigunTargetPos = GameplayCamera.Position + THelper.RotationToDirection(GameplayCamera.Rotation) * 25
                    If minigunSpinAngle > 360 Then minigunSpinAngle = minigunSpinAngle Mod 360

                    ' Pitch is the sign-flipped X of the rotation that points from the user to the
                    ' target.
                    Dim pitch As Double = THelper.directionToRotation(Vector3.Normalize(minigunTargetPos - user.Position), 0).X * -1
                    ' In flight, the flight entity's own pitch is added so the gun stays on target
                    ' while the body tilts.
                    If bFlying Then pitch += flightEntity.Rotation.X
                    ' Eases 20% of the remaining gap per tick. Going from -35 toward 10, the gap
                    ' is 45, so the first step moves the pitch by 9 to -26.
                    minigunPitch += (pitch - minigunPitch) * 0.2

                    ' Base parts get only the pitch, in the Z of their rotation offset. Barrels
                    ' also get the spin angle in Y.
                    Dim adjust = New Vector3(0, 0, minigunPitch)
                    ' pitched collects the existing base parts. These same parts are the muzzle
                    ' origins when a shot is fired.
                    Dim pitched As New List(Of TArmor.TArmorPart)
                    For Each armorPart As TArmor.TArmorPart In armor.armorParts
                        If armorPart.bMGBase AndAlso THelper.Exists(armorPart.objPart) Then
                            ' Re-attaching every tick is how the new rotation is applied. It is
                            ' always built from the part's stored rotOffset, so changes do not
                            ' build up from tick to tick.
                            THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                            pitched.Add(armorPart)
                        End If
                    Next
                    adjust = New Vector3(0, minigunSpinAngle, minigunPitch)
                    For Each armorPart As TArmor.TArmorPart In armor.armorParts
                        If armorPart.bMGBarrel AndAlso THelper.Exists(armorPart.objPart) Then THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                    Next

                    ' drawFire records that a volley went off this tick. The sound switch further
                    ' down reads it.
                    Dim drawFire = False
                    If firing Then
                        ' Needs more than 300 ms since timerGunPoseStart and 50 ms since the last shot, both
                        ' scaled by the time coefficient.
                        If Now.Subtract(timerGunPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() AndAlso
                           Now.Subtract(timerLastShot).TotalMilliseconds > 50 * THelper.getTimeCoef() Then
                            ' The timestamp is taken once before the loop, so every base part
                            ' fires in the same volley for each interval.
                            timerLastShot = Now
                            drawFire = True
                            For Each tArmorPart As TArmor.TArmorPart In pitched
                                ' Any exception for one part is swallowed, so a failing part does
                                ' not stop the other muzzles from firing.
                                Try
                                    ' The muzzle is the base part's mgFXOffset converted to world
                                    ' space, so it follows the pitch set above.
                                    Dim muzzlePos = tArmorPart.objPart.GetOffsetInWorldCoords(tArmorPart.mgFXOffset)
                                    ' The shot ends 100 units from the muzzle toward minigunTargetPos, whatever
                                    ' the distance to minigunTargetPos.
                                    Dim targetPos = muzzlePos + Vector3.Normalize(minigunTargetPos - muzzlePos) * 100
                                    THelper.ptfx_triggerOnEntity(tArmorPart.objPart, "muz_assault_rifle", "scr_fbi5a", tArmorPart.mgFXOffset, tArmorPart.mgFXRotOffset, 1.0)
                                    ' The native call gets the muzzle and end points, 25,
                                    ' bulletWeaponHash, the user and 100 plus the length of speed,
                                    ' so its last argument grows with the user's speed.
                                    Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), muzzlePos.X, muzzlePos.Y, muzzlePos.Z, targetPos.X, targetPos.Y, targetPos.Z, 25, True, bulletWeaponHash, user, 1, 1, 100 + speed.Length())
                                    ' The same native is called twice at the muzzle with the same
                                    ' colour values and different last two numbers.
                                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), muzzlePos.X, muzzlePos.Y, muzzlePos.Z, 255, 225, 150, 0.75, 5.0)
                                    Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), muzzlePos.X, muzzlePos.Y, muzzlePos.Z, 255, 225, 150, 1.0, 0.5)
                                    ' The per-shot sound plays only without loop sounds. With loop
                                    ' sounds, the fire loop covers the shots.
                                    If Not bMinigunLoopSounds Then THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", user, "CAR_STEAL_2_SOUNDSET")
                                Catch
                                End Try
                            Next
                        End If
                    End If

                    If Not firing Then
                        ' bMinigunFireLoopOff makes the stop-and-loop switch run once per pause in firing, not on
                        ' every tick.
                        If Not bMinigunFireLoopOff Then
                            bMinigunFireLoopOff = True
                            minigunFireLoopAudio.Stop()
                            ' If the user is still aiming after firing stops, the spin loop takes
                            ' over from the fire loop.
                            If bAimDown Then
                                bMinigunSpinLoopOff = False
                                minigunSpinLoopAudio.PlayLooping()
                            End If
                        End If
                    End If
                    If bMinigunLoopSounds Then
                        ' bMinigunSpinUpArmed is set again only by resetMinigunSound, so minigunSpinUpAudio plays once per wind-up. After 300 ms
                        ' the minigunSpinLoopAudio loop takes over.
                        If bMinigunSpinUpArmed Then bMinigunSpinUpArmed = False : timerMinigunSpinUp = Now : bMinigunSpinLoopOff = True : minigunSpinUpAudio.Play()
                        If bMinigunSpinLoopOff AndAlso Now.Subtract(timerMinigunSpinUp).TotalMilliseconds > 300 Then
                            bMinigunSpinLoopOff = False
                            ' Setting this flag while the spin loop starts means the first shot
                            ' afterwards switches back to the fire loop.
                            bMinigunFireLoopOff = True
                            minigunSpinLoopAudio.PlayLooping()
                        End If
                        ' Switches to the minigunFireLoopAudio loop on the first shot only, because bMinigunFireLoopOff is cleared
                        ' here.
                        If drawFire AndAlso bMinigunFireLoopOff Then
                            bMinigunFireLoopOff = False
                            minigunFireLoopAudio.PlayLooping()
                        End If
                    End If
                Else
                    ' This runs on every idle tick. resetMinigunSound only stops the loops while
                    ' bMinigunSpinLoopOff is clear, so the stop happens once per idle period.
                    resetMinigunSound(False)

                    ' Brings the pitch back to -35 by 10% of the gap per tick, and stops
                    ' re-attaching once within 1 degree. From 5 the gap is 40, so the first step
                    ' moves the pitch by 4 to 1.
                    If System.Math.Abs(-35 - minigunPitch) > 1 Then
                        minigunPitch += (-35 - minigunPitch) * 0.1

                        Dim adjust = New Vector3(0, 0, minigunPitch)
                        Dim pitched As New List(Of TArmor.TArmorPart)
                        For Each armorPart As TArmor.TArmorPart In armor.armorParts
                            If armorPart.bMGBase AndAlso THelper.Exists(armorPart.objPart) Then
                                THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                                pitched.Add(armorPart)
                            End If
                        Next
                        ' The spin angle is not advanced here, so the barrels keep the angle they
                        ' had when firing stopped.
                        adjust = New Vector3(0, minigunSpinAngle, minigunPitch)
                        For Each armorPart As TArmor.TArmorPart In armor.armorParts
                            If armorPart.bMGBarrel AndAlso THelper.Exists(armorPart.objPart) Then THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' With bMinigunLoopSounds, stops both loops unless bMinigunSpinLoopOff is already set. force stops them anyway. bMinigunSpinUpArmed is
        ''' always armed so the next firing replays minigunSpinUpAudio.
        ''' </summary>
        Private Sub resetMinigunSound(Optional force As Boolean = False)
            If bMinigunLoopSounds Then
                ' Does nothing unless loop sounds are enabled, so the flags keep their state in
                ' that case.
                bMinigunSpinUpArmed = True
                bMinigunFireLoopOff = False
                ' handleMinigun passes False. With force, the loops are stopped even when the spin
                ' loop was already marked off.
                If Not bMinigunSpinLoopOff OrElse force Then
                    bMinigunSpinLoopOff = True
                    minigunSpinLoopAudio.Stop()
                    minigunFireLoopAudio.Stop()
                    bMinigunFireLoopOff = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Dash-and-slam state machine while bDashAttack is set. iDashStage 0 is wind-up, 1 is the dash, 2 holds
        ''' the landing pose and 3 recovers. bDashMelee selects the shorter melee variant.
        ''' </summary>
        Private Sub dashAttackTick()
            If bDashAttack Then
                ' Stage 0 is the wind-up. It re-aims every tick while the target exists and
                ' otherwise keeps the last dashDirection.
                If iDashStage = 0 Then
                    If THelper.Exists(dashTarget) Then
                        ' dashTargetSize is filled only while zero, so dashStartDistance keeps the starting distance used by
                        ' the melee stop radius.
                        If dashTargetSize = Vector3.Zero Then dashTargetSize = dashTarget.Model.GetDimensions() : dashStartDistance = dashTarget.Position.DistanceTo(user.Position)
                        ' A unit vector from the user to the target. dashAimPos and dashHeading
                        ' are both derived from it.
                        dashDirection = Vector3.Normalize(dashTarget.Position - user.Position)
                        ' Aims one unit short of the target, because dashDirection has unit length.
                        dashAimPos = dashTarget.Position - dashDirection
                        dashAimPos.Z += dashTargetSize.Z * 0.5
                        ' The aim height is the ground below the target, probed from one unit
                        ' above the target's position.
                        dashAimPos.Z = THelper.getGroundPos(dashTarget.Position + Vector3.WorldUp).Z
                        dashHeading = THelper.directionToHeading(dashDirection)
                    End If
                    ' A small backward push of -0.5 along dashDirection, scaled by the FPS
                    ' coefficient, draws the user back before the dash.
                    flightEntity.ApplyForce(dashDirection * -0.5 * THelper.getFPSCoef())
                    flightEntity.Heading = dashHeading
                    ' Keeps the stored flight yaw in line with the dash direction.
                    lastFlightRotation.Z = THelper.directionToRotation(dashDirection, 0).Z
                    Dim animTime = THelper.anim_getAnimTime(user, animDictThrow.dict, "throw_m_fb_left")
                    ' The throw animation runs at half speed until time 0.08, then at 0.1, which
                    ' nearly holds the pose for the wind-up.
                    If animTime < 0.08 Then THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.5) Else THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.1)
                    timerNoRagdoll = Now
                    ' A melee dash skips the wind-up at once. Otherwise the wind-up needs 200 ms,
                    ' and then the end of the pose check at 0.091.
                    If bDashMelee OrElse (Now.Subtract(timerDashStage).TotalMilliseconds > 200 AndAlso Not THelper.anim_isPlayingPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 0.091)) Then
                        THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 1)
                        iDashStage = 1
                        If bPlayer Then
                            GameplayCamera.Shake(CameraShake.SkyDiving, 1.5)
                            ' Only a non-melee dash starts the "RaceTurbo" native call. Every path
                            ' that ends the attack calls another native with the same name.
                            If Not bDashMelee Then Native.Function.Call(CType(&H2206BF9A37B7F724UL, Hash), "RaceTurbo", 0, True)
                        End If
                    End If
                ElseIf iDashStage = 1 Then
                    ' The distance is taken before re-aiming, so the 10-unit check is measured
                    ' against the previous aim point.
                    Dim dist = user.Position.DistanceTo(dashAimPos)
                    If THelper.Exists(dashTarget) Then
                        ' The dash is re-aimed only while more than 10 units away. Closer in, it
                        ' keeps its line and can overshoot a target that moves.
                        If dist > 10 Then dashDirection = Vector3.Normalize(dashTarget.Position - user.Position)
                        dashAimPos = dashTarget.Position - dashDirection
                        ' A target in the air keeps an aim height of its own position minus
                        ' dashDirection instead of the ground.
                        If Not dashTarget.IsInAir Then dashAimPos.Z = THelper.getGroundPos(dashTarget.Position + Vector3.WorldUp).Z
                    End If
                    timerNoRagdoll = Now
                    If bDashMelee Then
                        ' The melee dash pushes with 5 per tick and the full dash with 15, both
                        ' scaled by FPS.
                        flightEntity.ApplyForce(dashDirection * 5 * THelper.getFPSCoef())
                    Else
                        flightEntity.ApplyForce(dashDirection * 15 * THelper.getFPSCoef())
                    End If
                    flightEntity.Heading = dashHeading
                    lastFlightRotation.Z = THelper.directionToRotation(dashDirection, 0).Z
                    Dim animTime = THelper.anim_getAnimTime(user, animDictThrow.dict, "throw_m_fb_left")
                    ' AndAlso binds tighter than OrElse. The throw freezes past 0.209 in every
                    ' case, and past 0.1 for melee.
                    If animTime > 0.209 OrElse bDashMelee AndAlso animTime > 0.1 Then THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.01)
                    dist = user.Position.DistanceTo(dashAimPos)
                    ' distPast measures to a point one unit beyond the aim. If the user is 0.6
                    ' past the aim, dist is 0.6 and distPast is 0.4, so the dash counts as
                    ' arrived.
                    Dim distPast = user.Position.DistanceTo(dashAimPos + dashDirection)
                    Dim timedOut = Now.Subtract(timerDashStage).TotalMilliseconds > 3000 * THelper.getTimeCoef(), minDist = 1.0
                    ' Melee stops at 4/25 of the starting distance, capped at 4. A start 10 units
                    ' away gives 1.6, and a start 50 units away gives 8, which is capped to 4.
                    If bDashMelee Then minDist = System.Math.Min(4, dashStartDistance * 4 / 25)
                    If dist < minDist OrElse distPast < dist OrElse timedOut OrElse (THelper.Exists(dashTarget) AndAlso flightEntity.IsTouching(dashTarget)) Then
                        If bFlying AndAlso user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then toggleFlight(True)
                        If bPlayer Then GameplayCamera.StopShaking()
                        ' The velocity becomes the remaining offset to dashAimPos, which carries
                        ' the user onto the aim point.
                        user.Velocity = dashAimPos - user.Position
                        user.Heading = dashHeading
                        user.CanRagdoll = True : user.CanRagdoll = False
                        user.Task.ClearAllImmediately()
                        ' A timed-out dash skips the impact: there is no screen effect, blast or
                        ' victims.
                        If Not timedOut Then
                            screenFX(0.8)
                            If Not bDashMelee Then
                                THelper.anim_playPedAnim(user, animDictDashSlam.dict, "crash_exit_roof", 10, THelper.animFlags.normal, False)
                                THelper.playSoundFromEntity(-1, "FAMILY3_REAR_END_MASTER", user, "")
                            Else
                                ' Melee ends the whole attack here and passes the target to
                                ' meleeAttack. It exits before the slam blast code.
                                iDashStage = 0
                                bDashAttack = False
                                user.IsInvincible = False
                                Native.Function.Call(CType(&H68E835A1D0DC0E3UL, Hash), "RaceTurbo")
                                meleeAttack(dashTarget, 1.3, True)
                                Exit Sub
                            End If

                            Dim blastPos = user.Position
                            ' For a helicopter or plane target, the blast is centred on the
                            ' aircraft. Below 300 health, the aircraft also gets a native call and
                            ' evadePassengers.
                            If THelper.Exists(dashTarget) AndAlso THelper.isVehicle(dashTarget) AndAlso (dashTarget.Model.IsHelicopter OrElse dashTarget.Model.IsPlane) Then
                                blastPos = dashTarget.Position
                                If dashTarget.Health < 300 Then
                                    Native.Function.Call(CType(&HF19D095E42D430CCUL, Hash), dashTarget, 1, 1)
                                    THelper.evadePassengers(dashTarget, user, WeaponHash.AdvancedRifle)
                                End If
                            End If

                            ' A native call at blastPos with 10 and 1.0, made once per slam,
                            ' before the nearby entities are processed.
                            Native.Function.Call(CType(&H172AA1B624FA1013UL, Hash), user, blastPos.X, blastPos.Y, blastPos.Z, 10, 1.0, 1, 1, 0)
                            Dim w1Victims = 0
                            ' Peds within 10 units are ragdolled for 5000 ms, take 150 damage and
                            ' are queued in the shared victimList list. The up offset gives them an upward
                            ' launch.
                            For Each victim As Ped In World.GetNearbyPeds(user, 10)
                                Try
                                    If THelper.Exists(victim) Then
                                        THelper.setPedToRagdoll(victim, 5000, 5000, 0, False, False, False)
                                        THelper.damagePed(victim, 150, 1)
                                        Dim TVictim_ = New THelper.TVictim(victim)
                                        TVictim_.flightDir = Vector3.Normalize(victim.Position + Vector3.WorldUp - user.Position)
                                        TVictim_.hitForceCoef = 1
                                        victimList.Add(TVictim_)
                                        w1Victims += 1
                                    End If
                                Catch
                                End Try
                            Next
                            ' Vehicles within 10 units are queued with the same upward flight
                            ' direction but are neither ragdolled nor damaged. Each helicopter
                            ' gets an extra native call at its own position with 3.0.
                            For Each veh As Vehicle In World.GetNearbyVehicles(user, 10)
                                Try
                                    If THelper.Exists(veh) Then
                                        Dim TVictim_ = New THelper.TVictim(veh)
                                        TVictim_.flightDir = Vector3.Normalize(veh.Position + Vector3.WorldUp - user.Position)
                                        TVictim_.hitForceCoef = 1
                                        victimList.Add(TVictim_)
                                        If veh.Model.IsHelicopter Then
                                            Dim vehPos = veh.Position
                                            Native.Function.Call(CType(&H172AA1B624FA1013UL, Hash), user, vehPos.X, vehPos.Y, vehPos.Z, 10, 3.0, 1, 1, 0)
                                        End If
                                    End If
                                Catch
                                End Try
                            Next
                            ' Only peds are counted, so more than 3 peds hit in one slam triggers
                            ' jarvisSpeech(0).
                            If w1Victims > 3 Then jarvisSpeech(0)

                            THelper.ptfx_triggerOnEntity(user, "bul_carmetal", "scr_fbi5a", Vector3.WorldDown * 0.9, Vector3.Zero, 2.5)
                            THelper.ptfx_triggerOnEntity(user, "scr_carsteal4_tyre_spiked", "scr_carsteal3", New Vector3(0, 0, -0.5), New Vector3(0, 90, -90), 1.0)
                            If bPlayer Then GameplayCamera.Shake(CameraShake.SmallExplosion, 0.5)

                            timerNoRagdoll = Now
                        Else
                            ' On a timeout the attack ends with no landing. A player waits 500 ms
                            ' before toggleFlight(True) when not flying.
                            iDashStage = 0
                            bDashAttack = False
                            user.IsInvincible = False
                            Native.Function.Call(CType(&H68E835A1D0DC0E3UL, Hash), "RaceTurbo")
                            If Not bFlying Then
                                If bPlayer Then Script.Wait(500)
                                toggleFlight(True)
                            End If
                        End If
                        ' More than 3 units above ground ends the attack. The later state 2 then
                        ' stays inactive because bDashAttack is False, and startDashAttack resets the state.
                        If user.Position.Z - THelper.getGroundPos(user.Position).Z > 3 Then
                            iDashStage = 0
                            bDashAttack = False
                            user.IsInvincible = False
                            Native.Function.Call(CType(&H68E835A1D0DC0E3UL, Hash), "RaceTurbo")
                            If Not bFlying Then
                                If bPlayer Then Script.Wait(500)
                                toggleFlight(False)
                            End If
                        End If
                        ' timerDashStage restarts here, so the 500 ms landing hold in stage 2
                        ' counts from the impact.
                        iDashStage = 2
                        timerDashStage = Now
                    End If
                ElseIf iDashStage = 2 Then
                    ' Near the ground, a downward push of 0.2 per tick keeps the user planted. The
                    ' animation is pinned at 0.749 at speed 0.01 to hold the landing pose.
                    If user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then user.Velocity += Vector3.WorldDown * 0.2
                    user.Heading = dashHeading
                    THelper.anim_setAnimSpeed(user, animDictDashSlam.dict, "crash_exit_roof", 0.01)
                    THelper.anim_setAnimTime(user, animDictDashSlam.dict, "crash_exit_roof", 0.749)
                    flightEntity.Heading = dashHeading
                    ' After 500 ms, scaled by the time coefficient, the animation resumes at 1.5
                    ' speed and stage 3 lets it play out.
                    If Now.Subtract(timerDashStage).TotalMilliseconds > 500 * THelper.getTimeCoef() Then
                        THelper.anim_setAnimSpeed(user, animDictDashSlam.dict, "crash_exit_roof", 1.5)
                        iDashStage = 3
                    End If
                ElseIf iDashStage = 3 Then
                    If user.Position.Z - THelper.getGroundPos(user.Position).Z < 3 Then user.Velocity += Vector3.WorldDown * 0.3
                    ' The attack ends once the pose check at 0.85 fails. This also clears the
                    ' animation and invincibility.
                    If Not THelper.anim_isPlayingPedAnim(user, animDictDashSlam.dict, "crash_exit_roof", 0.85) Then
                        bDashAttack = False
                        Native.Function.Call(CType(&H68E835A1D0DC0E3UL, Hash), "RaceTurbo")
                        iDashStage = 0
                        user.Task.ClearAnimation(animDictDashSlam.dict, "crash_exit_roof")
                        user.IsInvincible = False
                        ' If the user is still more than 3 units up and not flying,
                        ' toggleFlight(False) runs, after a 500 ms wait for a player.
                        If user.Position.Z - THelper.getGroundPos(user.Position).Z > 3 Then
                            If Not bFlying Then
                                If bPlayer Then Script.Wait(500)
                                toggleFlight(False)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub startDashAttack(target As Entity, bMelee As Boolean)
            ' AndAlso binds tighter than OrElse. The dash is refused while one is already running,
            ' while flying with bHighSpeedAttach set, or when canLiftEnt returns False.
            If bDashAttack OrElse bFlying AndAlso bHighSpeedAttach OrElse Not canLiftEnt() Then Exit Sub
            bDashMelee = bMelee
            bDashAttack = True
            iDashStage = 0
            dashTarget = target
            ' Zeroing the size makes the first stage-0 tick capture the target's dimensions and
            ' the start distance that the melee stop radius uses.
            dashTargetSize = Vector3.Zero
            If Not bFlying Then toggleFlight(True)
            user.Task.ClearAllImmediately()
            THelper.anim_playPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 8, THelper.animFlags.normal, False)
            ' Starts the 200 ms wind-up that stage 0 measures.
            timerDashStage = Now
            ' An initial direction is set so that stage 0 has something to push along even if the
            ' target no longer exists on its first tick.
            dashDirection = Vector3.Normalize(dashTarget.Position - user.Position)
            bClearAttackAnims = False
            bPrepareMissileLaunch = True
        End Sub

        Private Function isPerformingMeleeAttack() As Boolean
            ' Returns True as soon as any entry is performing a melee attack. An empty
            ' meleeAttacks list gives False.
            For Each meleeAttack As TMeleeAttack In meleeAttacks
                If meleeAttack.bPerformingMeleeAttack Then Return True
            Next
            Return False
        End Function


    End Class

End Class
