' Per-frame flight behaviour for a TIronMan: height holding and thrust, engine sounds and effects,
' crash handling, flight animation, pushing touched vehicles and footstep effects. updateSpeed
' calls updateFlightPos first, then sums one force from the bGo flags and their ramp values. It
' either replaces curForce with that force or, while bHighSpeedAttach is set, blends into it. The
' methods share instance state rather than passing values: updateFlightAnim swaps bHighSpeedAttach
' and bHSA_paused, which toggleFx and updateSpeed read, and checkCrash compares lastSpeed with
' fwdSpeed. Latches such as bFxPlayed, bHSA_deploy, bCrashed and the step-ready flags make
' one-shot effects fire once per change.
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The suit's tick steps, joined from TFlyer (IronmanV.TFlyer.vb) under its readable names, which tick
''' (IronmanV.SuitTick.vb) and toggleFlight (IronmanV.SuitActions.vb) call: updateStepSounds, pushTouchingVehicles, toggleFx,
''' checkCrash, updateSpeed (with updateFlightPos), updateFlightAnim and updateFall; increaseSpeed
''' is the built incrementVal. TFlyer's fields keep its names where the suit uses them the same
''' way; the others are named for their use here: bHoverEquipped and iHoverMode are bDashAttack
''' and iDashStage, bParachuteDeploy is bFlightAnimStarted, bMoving and iSpeed are bGoForward and
''' iGoForward, direction is flightDirection, flightObjJet is flightObj2, tempSpeed is displaySpeed
''' and bSound1, bSound2 are bRightStepReady, bLeftStepReady. bFlightCrashRagdoll is the menu's
''' bCrashCollision.
''' </summary>
Partial Public Class IronmanV
    Inherits Script

    ' No file gives these their values, so they keep their type's default: no turbo, and no force
    ' carried from one frame to the next.
    Shared bFlightTurbo As Boolean
    ''' <summary>
    ''' Read only by updateSpeed: the step sizes each turbo increment of fSpeed, and the decrement
    ''' multiplies curForce after it is applied, which is what the high-speed blend starts from on
    ''' the next frame.
    ''' </summary>
    Shared fFlightTurboSpeedIncreaseStep, fFlightFrictionDecrement As Double

    Partial Public Class TIronMan

        ''' <summary>
        ''' Pushes the flight entity up when it is within 1 unit of the ground, with a force
        ''' proportional to the shortfall, then nudges it by a fixed amount toward fTargetHeight
        ''' when the gap exceeds a tolerance.
        ''' </summary>
        Private Sub updateFlightPos()

            ' Height above the ground under the entity. It is negative when the entity is below
            ' the ground position, which makes the push larger than 1 × getFPSCoef. Example: 0.4
            ' above ground gives an upward force of 0.6 × getFPSCoef.
            Dim groundDistance As Double = flightEntity.Position.Z - getGroundPos(flightEntity.Position).Z
            If groundDistance < 1 Then
                flightEntity.ApplyForce(Vector3.WorldUp * (1 - groundDistance) * getFPSCoef())
                fTargetHeight = flightEntity.Position.Z
            Else
                fTargetHeight = flightEntity.Position.Z
            End If
            ' Tolerance for the height correction: 0.05 units normally, tightened to 0.0025 for
            ' the player within 2 units of the ground.
            Dim eps As Double = 5 / 100
            If bPlayer AndAlso flightEntity.Position.Z - getGroundPos(flightEntity.Position).Z < 2 Then
                eps = 0.25 / 100
            End If
            ' The correction is a fixed 0.25 × getFPSCoef push up or down, whatever the size of
            ' the gap, so a large gap closes over several frames.
            If System.Math.Abs(fTargetHeight - flightEntity.Position.Z) > eps Then
                If fTargetHeight - flightEntity.Position.Z > 0 Then
                    flightEntity.ApplyForce(Vector3.WorldUp * 0.25 * getFPSCoef())
                Else
                    flightEntity.ApplyForce(Vector3.WorldDown * 0.25 * getFPSCoef())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds this frame's force from the direction flags. Each direction has a ramp value that
        ''' grows while its flag is set and shrinks otherwise, so thrust builds up and fades instead
        ''' of switching on and off. Forward thrust also scales by fSpeed, which input raises and
        ''' which falls back to a value based on fwdSpeed when forward is released.
        ''' </summary>
        Private Sub updateSpeed()

            updateFlightPos()

            Dim curFrameForce = Vector3.Zero
            ' Forward thrust is flightDirection × iGoForward × fSpeed × 0.5 × getFPSCoef. Example:
            ' a unit direction with iGoForward 1, fSpeed 2 and a coefficient of 1 gives a force of
            ' length 1.
            If bGoForward Then

                'main speed
                curFrameForce = (flightDirection * iGoForward * fSpeed * 0.5 * getFPSCoef)

                ' Grows by 0.03 per frame; unlike the other ramp calls here, it passes no limit
                ' argument.
                incrementVal(iGoForward, 0.03)

                ' speed turbo
                If bPlayer AndAlso
                    (isButtonJustPressed(controls.INPUT_MOVE_UP_ONLY) OrElse
                    (bFlightTurbo AndAlso (fSpeed > 0.75 AndAlso isButtonPressed(controls.INPUT_MOVE_UP_ONLY)))) Then
                    ' Turbo path, taken only with bFlightTurbo and fSpeed above 0.75. It adds one
                    ' step, plus more as speed.Length passes 25, 100 and 200, since the checks add
                    ' up. Example: speed 150 gives 1 + 1 + 2 = 4 steps, and speed 250 gives 8.
                    ' fSpeed is then clamped to armor.maxSpeed.
                    If bFlightTurbo AndAlso (fSpeed > 0.75) Then
                        fSpeed += fFlightTurboSpeedIncreaseStep
                        If speed.Length > 25 Then fSpeed += fFlightTurboSpeedIncreaseStep
                        If speed.Length > 100 Then fSpeed += (fFlightTurboSpeedIncreaseStep * 2)
                        If speed.Length > 200 Then fSpeed += (fFlightTurboSpeedIncreaseStep * 4)
                        If fSpeed > armor.maxSpeed Then fSpeed = armor.maxSpeed
                    Else
                        ' Normal boost, reached only on the frame the up-move control is first
                        ' pressed. It adds 0.2, plus 0.3 above speed 20, 0.5 above 30, 1 above 60
                        ' and 3 above 100, each call passing armor.maxSpeed as its limit. Example:
                        ' at speed 45 the increments are 0.2 + 0.3 + 0.5 = 1.0.
                        incrementVal(fSpeed, 0.2, armor.maxSpeed)
                        If speed.Length > 20 Then incrementVal(fSpeed, 0.3, armor.maxSpeed)
                        If speed.Length > 30 Then incrementVal(fSpeed, 0.5, armor.maxSpeed)
                        If speed.Length > 60 Then incrementVal(fSpeed, 1, armor.maxSpeed)
                        If speed.Length > 100 Then incrementVal(fSpeed, 3, armor.maxSpeed)
                    End If
                End If
            Else
                ' With forward released, iGoForward falls by 0.005 per frame with 0.5 as its
                ' limit. fSpeed is set to 5% of the forward speed, but not below 0.5. Example:
                ' fwdSpeed 30 gives fSpeed 1.5, and fwdSpeed 6 gives 0.5.
                incrementVal(iGoForward, -0.005, 0.5)
                fSpeed = System.Math.Max(0.5, (fwdSpeed.Length * 0.05))
            End If

            ' Back, up, left and right use the same pattern. The force is half strength times the
            ' ramp value. While held, the ramp grows 0.02 per frame with limit 0.5; when released,
            ' it falls 0.005 per frame with limit 0.2.
            If bGoBack Then
                curFrameForce += flightDirection * -0.5 * iGoBack * getFPSCoef()
                incrementVal(iGoBack, 0.02, 0.5)
            Else
                incrementVal(iGoBack, -0.005, 0.2)
            End If

            If bGoUp Then
                curFrameForce += Vector3.WorldUp * iGoUp * 0.5 * getFPSCoef()
                incrementVal(iGoUp, 0.02, 0.5)
            Else
                incrementVal(iGoUp, -0.005, 0.2)
            End If

            ' Down has no 0.5 factor, so at the same ramp value it pushes twice as hard as up.
            If bGoDown Then
                curFrameForce += Vector3.WorldDown * iGoDown * getFPSCoef()
                incrementVal(iGoDown, 0.02, 0.5)
            Else
                incrementVal(iGoDown, -0.005, 0.2)
            End If

            ' The sideways direction comes from the point 1 unit along the user's own X axis,
            ' normalised from the user's position. Strafing therefore follows the user's side axis
            ' rather than flightDirection; the right branch mirrors it with +1.
            If bGoLeft Then
                Dim newTmpCamPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, -1.0, 0, 0)
                curFrameForce += Vector3.Normalize(newTmpCamPos - user.Position) * iGoLeft * 0.5 * getFPSCoef()
                incrementVal(iGoLeft, 0.02, 0.5)
            Else
                incrementVal(iGoLeft, -0.005, 0.2)
            End If

            If bGoRight Then
                Dim newTmpCamPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 1.0, 0, 0)
                curFrameForce += Vector3.Normalize(newTmpCamPos - user.Position) * iGoRight * 0.5 * getFPSCoef()
                incrementVal(iGoRight, 0.02, 0.5)
            Else
                incrementVal(iGoRight, -0.005, 0.2)
            End If

            ' Under high-speed attach, curForce moves halfway toward this frame's force: an old
            ' force of 10 and a new one of 20 give 15. Otherwise the new force replaces it
            ' outright.
            If bHighSpeedAttach Then
                curForce += (curFrameForce - curForce) * 0.5
            Else
                curForce = curFrameForce
            End If
            flightEntity.ApplyForce(curForce)
            curForce *= fFlightFrictionDecrement

            ' Bends the remaining force 30% of the way toward a vector that has the entity's
            ' facing, the force's own vertical component of direction, and the force's length.
            ' High-speed flight therefore drifts toward the heading.
            If bHighSpeedAttach Then
                Dim curFwd = RotationToDirection(flightEntity.Rotation)
                Dim curForceNorm = Vector3.Normalize(curForce)
                curFwd.Z = curForceNorm.Z
                curFwd = curFwd * curForce.Length
                curForce += (curFwd - curForce) * 0.3
            End If

        End Sub

        Private Sub updateFall()

            fSpeed = 0.5

            fTargetHeight = user.Position.Z
        End Sub

        ''' <summary>
        ''' Starts and stops flight effects when the state changes. While flying with armor
        ''' equipped, bFxPlayed latches the start, so the whoosh sounds and heat haze begin once.
        ''' The trails follow bHighSpeedAttach through bHSA_deploy, and the engine effects and
        ''' flightObj2 are refreshed each frame. When either condition ends, everything started here
        ''' is stopped once.
        ''' </summary>
        Private Sub toggleFx()

            If bFlying AndAlso bArmorEquipped Then

                If Not bFxPlayed Then
                    bFxPlayed = True
                    If exists(flightObj2) Then
                        ' Sound IDs are requested only while still -1 and are not reset when the
                        ' effects stop, so later flights reuse the same IDs. A sound plays only if
                        ' an ID was obtained.
                        If tempSoundID1 = -1 Then
                            tempSoundID1 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If
                        If tempSoundID2 = -1 Then
                            tempSoundID2 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If
                        If tempSoundID1 > -1 Then playSoundFromEntity(tempSoundID1, "Woosh_01", flightObj2, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        If tempSoundID2 > -1 Then playSoundFromEntity(tempSoundID2, "Woosh_02", flightObj2, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                    End If
                    ptfxID1 = ptfx_startOnPedBone(user, 57597, "scr_trev4_747_engine_heathaze", "scr_solomon3", New Vector3(-0.8, 0, 0), New Vector3(0, 0, 90), 0.25)
                End If

                ' bHSA_deploy is True while no trails are running, so each change of
                ' bHighSpeedAttach starts or stops the four trail effects exactly once.
                If bHighSpeedAttach Then
                    'attach trails
                    If bHSA_deploy Then
                        bHSA_deploy = False
                        ptfxID3 = ptfx_startOnPedBone(user, 24806, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)
                        ptfxID2 = ptfx_startOnPedBone(user, 57717, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)
                        ptfxID5 = ptfx_startOnPedBone(user, 57005, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)
                        ptfxID4 = ptfx_startOnPedBone(user, 18905, "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)
                    End If
                Else
                    'remove trails
                    If Not bHSA_deploy Then
                        bHSA_deploy = True
                        If ptfxID2 > 0 Then ptfx_stop(ptfxID2)
                        If ptfxID3 > 0 Then ptfx_stop(ptfxID3)
                        If ptfxID5 > 0 Then ptfx_stop(ptfxID5)
                        If ptfxID4 > 0 Then ptfx_stop(ptfxID4)
                    End If
                End If

                ' Engine effect size follows forward speed within 0.8 to 1.5: speed 12 gives 1.2.
                ' Dash stage 1 raises the top to 2.25.
                fEngineFxSize = System.Math.Min(1.5, System.Math.Max(0.8, (fwdSpeed.Length * 0.1)))
                If bDashAttack AndAlso iDashStage = 1 Then
                    fEngineFxSize *= 1.5
                End If

                For Each engine In armor.engineFXList
                    engine.user = user
                    engine.tick(Not bHSA_paused, bDashAttack OrElse bAttackInProgress, bLaserBeamInProgress, fEngineFxSize)
                Next

                ' flightObj2 trails hidden behind the user by 25 minus the forward speed, but at
                ' least 1 unit. Speed 10 puts it 15 units back; speed 30 puts it 1 unit back.
                If exists(flightObj2) Then
                    flightObj2.AttachTo(user, 0, New Vector3(System.Math.Max(1, 25 - fwdSpeed.Length) * -1, 0, 0), Vector3.Zero)
                    flightObj2.IsVisible = False
                End If
            Else
                ' Teardown once per flight: both sounds and all five effects are stopped.
                ' flightObj2 is detached, hidden, left without collision and frozen until a later
                ' flight attaches it again.
                If bFxPlayed Then
                    bFxPlayed = False
                    If tempSoundID1 > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, tempSoundID1)
                    End If
                    If tempSoundID2 > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, tempSoundID2)
                    End If
                    If ptfxID1 > 0 Then ptfx_stop(ptfxID1)
                    If ptfxID2 > 0 Then ptfx_stop(ptfxID2)
                    If ptfxID3 > 0 Then ptfx_stop(ptfxID3)
                    If ptfxID4 > 0 Then ptfx_stop(ptfxID4)
                    If ptfxID5 > 0 Then ptfx_stop(ptfxID5)
                    If exists(flightObj2) Then
                        flightObj2.Detach()
                        flightObj2.IsVisible = False
                        setCollision(flightObj2, False, True)
                        flightObj2.FreezePosition = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Crash detection, skipped entirely when bCrashCollision is off. A crash needs flight
        ''' without a dash, no crash already running, a recorded collision on flightObj, and a drop
        ''' of more than 20 from lastSpeed to the forward speed. Example: lastSpeed 50 and fwdSpeed
        ''' 25 give a loss of 25, a 375 ms ragdoll, 125 damage and a push of 25 × getFPSCoef along
        ''' the flight direction.
        ''' </summary>
        Private Sub checkCrash()
            Dim bCollided As Boolean
            Dim speedLoss As Double

            If Not bCrashCollision Then
                bCrashed = False
            Else
                If Not bCrashed AndAlso bFlying AndAlso Not bDashAttack Then
                    speedLoss = lastSpeed - fwdSpeed.Length
                    bCollided = Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, flightObj)
                    If bCollided Then
                        ' Recording is switched off and back on after each detected contact. This
                        ' restarts it, so a later check is not answered by the same contact.
                        Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, False)
                        Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, True)
                    End If
                    If speedLoss > 20 AndAlso bCollided Then
                        toggleFlight(True)
                        bCrashed = True
                        crashTime = Now
                        ' 15 ms of ragdoll per unit of speed lost. CShort throws OverflowException
                        ' once this passes 32767, which is a loss above about 2184.
                        crashRagdollTime = speedLoss * 15
                        setPedToRagdoll(user, CShort(crashRagdollTime), CShort(crashRagdollTime), 3, False, False, False)
                        Native.Function.Call(Hash.PLAY_PAIN, user, 13, 0, 0)
                        user.ApplyForce(flightDirection * lastSpeed * 0.5 * getFPSCoef())
                        damagePed(user, CInt(speedLoss * 5), 1)
                        lastSpeed = 0
                        displaySpeed = 0
                        If armor.metalFX Then
                            playSoundFromEntity(-1, "CAR_DROP_WRAP", user, "")
                            playSoundFromEntity(-1, "CRASH", user, "PAPARAZZO_03A")
                            ptfx_startOnPedBone(user, 39317, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1)
                        End If
                    End If
                End If
                If bCrashed Then
                    ' bCrashed stays True until crashRagdollTime × getTimeCoef ms have passed,
                    ' which blocks a second crash during the ragdoll. With the 375 ms example and
                    ' a coefficient of 1, it clears after 375 ms.
                    bCrashed = Now.Subtract(crashTime).TotalMilliseconds < crashRagdollTime * getTimeCoef()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Chooses between the hover and freefall poses. Hover plays the parachute idle with the
        ''' upper-body action idle, and pauses high-speed attach into bHSA_paused. Freefall plays
        ''' the forward, left or right freefall animation and, coming back from a pause, restores
        ''' attach with 5 added to fSpeed.
        ''' </summary>
        Private Sub updateFlightAnim()
            ' Dash stages 0 and 1 are excluded from flight animation.
            If Not (bDashAttack AndAlso iDashStage < 2) Then
                bFlightAnimStarted = True

                ' Hover is chosen when attacking, when lastSpeed is under 35, or when speed is
                ' under 30 and the last boost was more than 500 ms ago. A fast flight shortly
                ' after a boost stays in freefall.
                If bAttackInProgress OrElse lastSpeed < 35 OrElse
                    (speed.Length < 30 AndAlso Now.Subtract(lastBoostTime).TotalMilliseconds > 500) Then
                    actionAnim = "idle"
                    flightAnim = "chute_idle"
                    flightDict = animDictParachute
                    flightAnimSpeed = 3
                    If bHighSpeedAttach Then
                        bHighSpeedAttach = False
                        bHSA_paused = True
                    End If
                Else
                    actionAnim = ""
                    ' Turns play at speed 2, and leaving a turn keeps speed 2 for free_forward on
                    ' that frame; otherwise the speed is 3. A left or right input within the last
                    ' 50 ms overrides this, and right wins when both are recent.
                    If flightAnim = "free_left" OrElse flightAnim = "free_right" Then
                        flightAnimSpeed = 2
                    Else
                        flightAnimSpeed = 3
                    End If
                    flightAnim = "free_forward"
                    If Now.Subtract(lastLeftTime).TotalMilliseconds < 50 Then
                        flightAnim = "free_left"
                        flightAnimSpeed = 2
                    End If
                    If Now.Subtract(lastRightTime).TotalMilliseconds < 50 Then
                        flightAnim = "free_right"
                        flightAnimSpeed = 2
                    End If
                    flightDict = animDictFreefall
                    If bHSA_paused Then
                        fSpeed += 5
                        bHSA_paused = False
                        bHighSpeedAttach = True
                    End If
                End If

                ' The animation is restarted only when it is not playing. While it plays under
                ' high-speed attach, its speed follows forward speed × 0.0035 within 0.1 to 0.65,
                ' so fwdSpeed 100 gives 0.35.
                If Not anim_isPlayingPedAnim(user, flightDict.dict, flightAnim, 1) Then
                    disablePedAmbAnims(user)
                    Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)
                    anim_playPedAnim(user, flightDict.dict, flightAnim, flightAnimSpeed, animFlags.repeat, False)
                Else
                    If bHighSpeedAttach Then anim_setAnimSpeed(user, flightDict.dict, flightAnim, System.Math.Max(0.1, System.Math.Min(0.65, fwdSpeed.Length * 0.0035)))
                End If

                ' The upper-body action animation plays only in hover. bActionAnimPlayed makes the
                ' switch back to freefall clear the user's tasks once.
                If Not actionAnim = "" Then
                    If Not bAttackInProgress AndAlso Not anim_isPlayingPedAnim(user, animDictAction.dict, actionAnim, 1) Then
                        disablePedAmbAnims(user)
                        Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)
                        anim_playPedAnim(user, animDictAction.dict, actionAnim, flightAnimSpeed, animFlags.repeat Or animFlags.upperBody Or animFlags.enablePlayerControl, False)
                        bActionAnimPlayed = True
                    End If
                Else
                    If bActionAnimPlayed Then
                        bActionAnimPlayed = False
                        user.Task.ClearAllImmediately()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Needs armor that can lift entities and a user who is not already ragdolling; the user is
        ''' then made unable to ragdoll. Each vehicle within 10 units that touches the user, checked
        ''' both ways, is pushed away and downward. The force is max(1, 0.3 × the summed speeds) ×
        ''' getMassCoef, capped at 5. Example: speeds 10 and 5 give 4.5 × the mass coefficient. An
        ''' exception on one vehicle is swallowed, so the rest are still checked.
        ''' </summary>
        Private Sub pushTouchingVehicles()
            Dim pushForce As Double

            If Not armor.bCanLiftEntities Then
            Else
                If Not user.IsRagdoll Then
                    user.CanRagdoll = False
                    For Each veh As Vehicle In World.GetNearbyVehicles(user, 10)
                        Try
                            If exists(veh) AndAlso (veh.IsTouching(user) OrElse user.IsTouching(veh)) Then
                                pushForce = System.Math.Min(5, System.Math.Max(1, (veh.Velocity.Length + user.Velocity.Length) * 0.3) * getMassCoef(veh))
                                veh.ApplyForce(Vector3.Normalize(veh.Position - user.Position) * pushForce + Vector3.WorldDown * pushForce, Vector3.WorldNorth + Vector3.WorldEast)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Footstep effects for armor with bStepSounds. A foot within 0.15 of the ground height 1
        ''' unit in front of the user fires one sound and one effect, and the foot must lift before
        ''' it fires again. speedCoef is velocity / 40, so velocity 20 gives 0.5. That makes the
        ''' effect scale 0.5 and puts the sound 1.3 units to that side and 150 − 75 = 75 units down.
        ''' </summary>
        Private Sub updateStepSounds()
            Dim groundPos, leftFootPos, rightFootPos As Vector3
            Dim soundOffset, speedCoef As Double
            Dim soundPos As Vector3

            If Not armor.bStepSounds Then
            Else
                rightFootPos = user.GetBoneCoord(Bone.SKEL_R_Foot)
                leftFootPos = user.GetBoneCoord(Bone.SKEL_L_Foot)
                groundPos = getGroundPos(user.GetOffsetInWorldCoords(Vector3.RelativeFront))
                soundOffset = 150
                speedCoef = user.Velocity.Length * 100 / 40 * 0.01

                If rightFootPos.Z - groundPos.Z < 0.15 Then
                    If bRightStepReady Then
                        bRightStepReady = False
                        soundPos = user.GetOffsetInWorldCoords(Vector3.RelativeRight * 1.3) + Vector3.WorldDown * soundOffset + Vector3.WorldUp * soundOffset * speedCoef
                        playSoundFromCoord(-1, "Release_Crate", soundPos, "FBI_05_SOUNDS")
                        ptfx_triggerOnPedBone(user, 52301, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, New Vector3(90, 0, 0), 0.25 + 0.5 * speedCoef)
                    End If
                Else
                    bRightStepReady = True
                End If

                If leftFootPos.Z - groundPos.Z < 0.15 Then
                    If bLeftStepReady Then
                        bLeftStepReady = False
                        playSoundFromCoord(-1, "Release_Crate", user.GetOffsetInWorldCoords(Vector3.RelativeLeft * 1.3) + Vector3.WorldDown * soundOffset + Vector3.WorldUp * soundOffset * speedCoef, "FBI_05_SOUNDS")
                        ptfx_triggerOnPedBone(user, 14201, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, New Vector3(90, 0, 0), 0.25 + 0.5 * speedCoef)
                    End If
                Else
                    bLeftStepReady = True
                End If
            End If
        End Sub
    End Class

End Class
