' Runs the armored ped's per-tick flight behaviour: engine sounds, heat haze and arm trails, crash
' detection on hard impacts, choice of parachute or free-fall body animation, and creation of an
' attached laser prop. The methods share state fields with the rest of the class, such as bFlying,
' bHighSpeedAttach, bHSA_paused, bCrashed, lastSpeed, fwdSpeed and the stored sound and particle
' IDs. Several one-shot flags (bFxPlayed, bHSA_deploy, bActionAnimPlayed) make effects start once
' and stop once, so each flag must stay in step with the effects it guards. manageCHUTEANIMATIONS
' moves the high speed attach into bHSA_paused, and manageBackEngine reads that flag when it
' drives the engine effects.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        ''' <summary>
        ''' Clip name chosen by manageCHUTEANIMATIONS; its previous value is read before it is
        ''' replaced, to pick the blend speed.
        ''' </summary>
        Private flightAnim As String

        ''' <summary>
        ''' Starts the flight effects when the user is flying with armor equipped and tears them
        ''' down once when that stops, ticking the armor's engine effects and placing flightObj2
        ''' behind the user each call in between.
        ''' </summary>
        Private Sub manageBackEngine()

            'Parameters
            Dim bEngineNeeded As Boolean = bFlying AndAlso bArmorEquipped


            If bEngineNeeded Then

                'Flags
                If Not bFxPlayed Then
                    ' bFxPlayed is set first so that the sounds and heat haze start only once per flight.
                    ' The else branch only stops them when bFxPlayed is set.
                    bFxPlayed = True

                    ' Both sounds play from flightObj2, so no sound starts when it is missing,
                    ' though the heat haze still does.
                    If THelper.Exists(flightObj2) Then

                        'Start SFX
                        If tempSoundID1 = -1 Then
                            ' An ID of -1 means none is held yet; the IDs are kept after
                            ' STOP_SOUND, so later flights reuse them.
                            tempSoundID1 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If

                        If tempSoundID2 = -1 Then
                            tempSoundID2 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If

                        ' Only a non-negative ID is played.
                        If tempSoundID1 > -1 Then
                            THelper.playSoundFromEntity(tempSoundID1, "Woosh_01", flightObj2, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        End If

                        If tempSoundID2 > -1 Then
                            THelper.playSoundFromEntity(tempSoundID2, "Woosh_02", flightObj2, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        End If

                    End If

                    ' Offset of 0.8 back along the bone's X axis, turned 90 degrees about Z, at
                    ' scale 0.25.
                    Dim vP = New GTA.Math.Vector3(-0.8F, 0.0F, 0.0F)
                    Dim vA = New GTA.Math.Vector3(0.0F, 0.0F, 90.0F)

                    ' ptfxID1 is stopped only when flight ends, not when the high speed attach
                    ' turns off.
                    ptfxID1 = THelper.ptfx_startOnPedBone(user, 57597, "scr_trev4_747_engine_heathaze", "scr_solomon3", vP, vA, 0.25)

                End If

                'HIGH SPEED ATTACH for Chute
                If bHighSpeedAttach Then

                    ' bHSA_deploy is true while the arm trails are off, so they start once when
                    ' bHighSpeedAttach turns on and stop once when it turns off.
                    If bHSA_deploy Then

                        ' Cleared before the trails start so they are created only once while
                        ' bHighSpeedAttach stays on.
                        bHSA_deploy = False

                        ' Four trails on four bones; the first two use scale 0.15 and the last two
                        ' 0.1. Their IDs are kept so the else branch and the end of flight can
                        ' stop them.
                        ptfxID3 = THelper.ptfx_startOnPedBone(user, 24806,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)

                        ptfxID2 = THelper.ptfx_startOnPedBone(user, 57717,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)

                        ptfxID5 = THelper.ptfx_startOnPedBone(user, 57005,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)

                        ptfxID4 = THelper.ptfx_startOnPedBone(user, 18905,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)

                    End If

                Else

                    If Not bHSA_deploy Then
                        bHSA_deploy = True

                        ' Only positive IDs are passed to ptfx_stop.
                        If ptfxID2 > 0 Then
                            THelper.ptfx_stop(ptfxID2)
                        End If
                        If ptfxID3 > 0 Then
                            THelper.ptfx_stop(ptfxID3)
                        End If
                        If ptfxID5 > 0 Then
                            THelper.ptfx_stop(ptfxID5)
                        End If
                        If ptfxID4 > 0 Then
                            THelper.ptfx_stop(ptfxID4)
                        End If

                    End If

                End If

                ' Effect size follows forward speed, clamped to 0.8..1.5: speed 5 gives 0.5 and is
                ' raised to 0.8, speed 12 gives 1.2, speed 20 gives 2.0 and is cut to 1.5.
                fEngineFxSize = System.Math.Min(1.5, System.Math.Max(0.8, fwdSpeed.Length() * 0.1))

                ' Applied after the clamp, so the first dash stage can reach 2.25.
                If bDashAttack AndAlso iDashStage = 1 Then
                    fEngineFxSize *= 1.5
                End If

                'Manage engine ptfx
                For Each engineFX As IronmanV.TArmor.TEngineFX In armor.engineFXList

                    ' user is set on each effect before its tick, so the effects follow whichever
                    ' ped is flying; they stay active unless the high speed attach is paused.
                    engineFX.user = user

                    engineFX.tick(Not bHSA_paused, bDashAttack OrElse bAttackInProgress, bLaserBeamInProgress, fEngineFxSize)

                Next

                'Update FX Position
                If THelper.Exists(flightObj2) Then
                    If bPlayer Then
                        ' For the player the object trails by 25 minus forward speed, at least 1:
                        ' speed 10 puts it 15 behind, speed 30 puts it 1 behind. Other peds get it
                        ' at their origin. It stays invisible and serves as the sound source.
                        flightObj2.AttachTo(user, 0, New GTA.Math.Vector3(System.Math.Max(1.0F, 25.0F - fwdSpeed.Length()) * -1.0F, 0.0F, 0.0F), Vector3.Zero)
                    Else
                        flightObj2.AttachTo(user, 0, Vector3.Zero, Vector3.Zero)
                    End If
                    flightObj2.IsVisible = False
                End If

            Else

                ' bFxPlayed makes this teardown run once per flight end.
                If bFxPlayed Then
                    bFxPlayed = False

                    'Stop SFX
                    If tempSoundID1 > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, tempSoundID1)
                    End If

                    If tempSoundID2 > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, tempSoundID2)
                    End If

                    If ptfxID1 > 0 Then
                        THelper.ptfx_stop(ptfxID1)
                    End If
                    If ptfxID2 > 0 Then
                        THelper.ptfx_stop(ptfxID2)
                    End If
                    If ptfxID3 > 0 Then
                        THelper.ptfx_stop(ptfxID3)
                    End If
                    If ptfxID4 > 0 Then
                        THelper.ptfx_stop(ptfxID4)
                    End If
                    If ptfxID5 > 0 Then
                        THelper.ptfx_stop(ptfxID5)
                    End If

                    ' Detached, hidden, with collision turned off and position frozen, so it stays
                    ' put until the next flight attaches it again.
                    If THelper.Exists(flightObj2) Then
                        flightObj2.Detach()
                        flightObj2.IsVisible = False
                        THelper.setCollision(flightObj2, False, True)
                        flightObj2.FreezePosition = True
                    End If

                End If

            End If

        End Sub
        ''' <summary>
        ''' Adds incrementValue to val and clamps at maxVal in the direction of travel; AndAlso
        ''' binds tighter than OrElse, which gives that grouping. Example: 0.995 plus 0.01 with max
        ''' 1 gives 1.0. With a negative step maxVal is a floor: 0.005 minus 0.01 with max 0 gives
        ''' 0. A zero step leaves val unchanged.
        ''' </summary>
        Private Sub incrementVal(ByRef val As Double, Optional ByVal incrementValue As Double = 0.01, Optional ByVal maxVal As Double = 1.0)
            val += incrementValue
            If incrementValue > 0 AndAlso val > maxVal OrElse incrementValue < 0 AndAlso val < maxVal Then
                val = maxVal
            End If
        End Sub

        ''' <summary>
        ''' Turns a hard stop during flight into a crash with ragdoll, pain, push and damage, then
        ''' holds bCrashed until the ragdoll time runs out. It does nothing while crash collision is
        ''' off.
        ''' </summary>
        Private Sub manageFreeFall()

            'Free fall Texture speed coef
            If Not IronmanV.bCrashCollision Then
                ' Clearing bCrashed here means a landing still in progress does not carry over when the
                ' feature is turned back on.
                bCrashed = False
                Return
            End If

            ' Crashes are checked only in normal flight, not during a dash or while an earlier
            ' crash is still running.
            If Not bCrashed AndAlso bFlying AndAlso Not bDashAttack Then
                Dim dif As Double = lastSpeed - fwdSpeed.Length()
                Dim vel_test As Boolean = Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, flightObj)
                If vel_test Then
                    ' Recording is turned off and on again right after a hit is read, so the same
                    ' hit is not read again on later ticks.
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, False)
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, True)
                End If

                ' dif is how far fwdSpeed has dropped below lastSpeed. With lastSpeed at 40 and a speed of
                ' 15, dif is 25, which gives 375 ms of ragdoll and 125 damage.
                If dif > 20 AndAlso vel_test Then
                    ' A crash needs both a speed drop of more than 20 and a recorded collision; a
                    ' collision at steady speed does not count.
                    toggleFlight(True)
                    bCrashed = True
                    crashTime = Now
                    crashRagdollTime = dif * 15
                    ' Both ragdoll times are cast to Short.
                    THelper.setPedToRagdoll(user, CShort(crashRagdollTime), CShort(crashRagdollTime), 3, True, True, False)
                    Native.Function.Call(Hash.PLAY_PAIN, user, 13, 0, 0)

                    ' The push goes along flightDirection, scaled by half the pre-crash speed and
                    ' the FPS coefficient.
                    user.ApplyForce(flightDirection * CSng(lastSpeed) * 0.5F * CSng(THelper.getFPSCoef()))
                    THelper.damagePed(user, CInt(dif * 5), 1)
                    ' Speeds are reset so the next drop is measured from zero.
                    lastSpeed = 0
                    displaySpeed = 0

                    ' Metal impact sounds and particles play only for armor with metalFX set.
                    If armor.metalFX Then
                        THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", user, "")
                        THelper.playSoundFromEntity(-1, "CRASH", user, "PAPARAZZO_03A")
                        THelper.ptfx_startOnPedBone(user, 39317, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)
                    End If

                End If
            End If

            If bCrashed Then
                ' bCrashed blocks new landings until the ragdoll time, scaled by the time coefficient,
                ' has passed.
                bCrashed = (Now.Subtract(crashTime).TotalMilliseconds < crashRagdollTime * THelper.getTimeCoef())
            End If

        End Sub

        ''' <summary>
        ''' Chooses between the parachute idle pose and the free-fall forward, left or right clips,
        ''' moves the high speed attach into and out of its paused state, and plays the body clip
        ''' and upper-body action clip at most once every 100 ms. During dash stages below 2 it
        ''' leaves animation alone.
        ''' </summary>
        Private Sub manageCHUTEANIMATIONS()

            If bDashAttack AndAlso iDashStage < 2 Then
                Return
            End If

            bFlightAnimStarted = True

            ' The idle chute pose is used while attacking, when lastSpeed is below 35, or when speed
            ' has stayed under 30 for more than 500 ms since lastBoostTime.
            If bAttackInProgress _
                    OrElse lastSpeed < 35 _
                    OrElse (speed.Length() < 30 AndAlso Now.Subtract(lastBoostTime).TotalMilliseconds > 500) Then

                actionAnim = "idle"
                flightAnim = "chute_idle"
                flightDict = IronmanV.animDictParachute
                flightAnimSpeed = 3

                ' The high speed attach is parked in bHSA_paused while idle and restored when free fall
                ' resumes.
                If bHighSpeedAttach Then
                    bHighSpeedAttach = False
                    bHSA_paused = True
                End If

            Else

                actionAnim = ""
                ' flightAnimSpeed is read from the previous flightAnim before flightAnim is overwritten. Leaving a turn blends
                ' in 2, otherwise 3.
                flightAnimSpeed = If((flightAnim = "free_left" OrElse flightAnim = "free_right"), 2, 3)

                ' Left or right input within the last 50 ms replaces the forward clip; right is
                ' checked last, so it wins when both are recent.
                flightAnim = "free_forward"

                If Now.Subtract(lastLeftTime).TotalMilliseconds < 50 Then
                    flightAnim = "free_left"
                    flightAnimSpeed = 2
                End If

                If Now.Subtract(lastRightTime).TotalMilliseconds < 50 Then
                    flightAnim = "free_right"
                    flightAnimSpeed = 2
                End If

                flightDict = IronmanV.animDictFreefall

                ' Restoring the attach also raises fSpeed by 5.
                If bHSA_paused Then
                    fSpeed += 5
                    bHSA_paused = False
                    bHighSpeedAttach = True
                End If

            End If


            'Play anim
            If Not THelper.anim_isPlayingPedAnim(user, flightDict.dict, flightAnim, 1) Then

                ' Restarts are held back until 100 ms after the last clip started, so the clip is
                ' not restarted every tick.
                If THelper.timeSinceLastAnimPlay() > 100 Then

                    THelper.disablePedAmbAnims(user)

                    Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)

                    THelper.anim_playPedAnim(user, flightDict.dict, flightAnim, flightAnimSpeed, THelper.animFlags.repeat, False)

                End If

            Else

                If bHighSpeedAttach Then
                    ' Clip speed is forward speed times 0.0035, clamped to 0.1..0.65: speed 100
                    ' gives 0.35, speed 200 gives 0.7 and is cut to 0.65.
                    THelper.anim_setAnimSpeed(user, flightDict.dict, flightAnim, System.Math.Max(0.1, System.Math.Min(0.65, fwdSpeed.Length() * 0.0035)))
                End If

            End If

            If actionAnim <> "" Then

                ' The upper-body clip keeps player control and is not started during an attack.
                If Not bAttackInProgress AndAlso Not THelper.anim_isPlayingPedAnim(user, IronmanV.animDictAction.dict, actionAnim, 1) Then

                    If THelper.timeSinceLastAnimPlay() > 100 Then

                        THelper.disablePedAmbAnims(user)

                        Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)

                        THelper.anim_playPedAnim(user, IronmanV.animDictAction.dict, actionAnim, flightAnimSpeed, THelper.animFlags.onlyAnimateUpperBody_enablePlayerControl, False)
                        bActionAnimPlayed = True

                    End If

                End If

            Else
                ' bActionAnimPlayed marks that the upper-body animation was started, so the tasks are cleared
                ' only once after actionAnim becomes empty.
                If bActionAnimPlayed Then
                    bActionAnimPlayed = False
                    ' This also stops the flight clip, which restarts on a later call once the 100
                    ' ms wait has passed.
                    user.Task.ClearAllImmediately()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Creates the laser prop lc only when it does not exist: it clears nearby props of the
        ''' same model within 2 of the user, then creates one, attaches it to the user's bone, turns
        ''' collision on and sets its physics parameters to 1000 followed by -1 for the rest.
        ''' </summary>
        Private Sub manageLaser()

            If Not THelper.Exists(lc) Then

                'Attach laser FX
                THelper.clearObjects(-1096777189, user.Position, 2, Nothing)

                Dim laserModelGR As New GTA.Model(-1096777189)
                laserModelGR.Request()

                lc = World.CreateProp(laserModelGR, THelper.getCreationPos(15, 15), False, False)

                lc.AttachTo(user, THelper.getPedBoneIndex(user, 0), New Vector3(0, 0.3F, -0.8F), New Vector3(0, 0, 0))

                THelper.setCollision(lc, True, True)

                Native.Function.Call(Hash.SET_OBJECT_PHYSICS_PARAMS, lc, 1000.0, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F)

            End If

        End Sub

    End Class

End Class
