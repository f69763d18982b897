Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Private jj As String

        Private Sub manageBackEngine()

            'Parameters
            Dim bEngineNeeded As Boolean = bFlying AndAlso bArmorEquipped


            If bEngineNeeded Then

                'Flags
                If Not kf Then
                    ' kf is set first so that the sounds and heat haze start only once per flight.
                    ' The else branch only stops them when kf is set.
                    kf = True

                    If THelper.Exists(kg) Then

                        'Start SFX
                        If CFAA0 = -1 Then
                            ' A value of -1 means no sound ID has been taken yet. IDs are kept
                            ' after stopping and reused on the next flight.
                            CFAA0 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If

                        If jz = -1 Then
                            jz = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
                        End If

                        If CFAA0 > -1 Then
                            THelper.playSoundFromEntity(CFAA0, "Woosh_01", kg, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        End If

                        If jz > -1 Then
                            THelper.playSoundFromEntity(jz, "Woosh_02", kg, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                        End If

                    End If

                    Dim vP = New GTA.Math.Vector3(-0.8F, 0.0F, 0.0F)
                    Dim vA = New GTA.Math.Vector3(0.0F, 0.0F, 90.0F)

                    ke = THelper.ptfx_startOnPedBone(user, 57597, "scr_trev4_747_engine_heathaze", "scr_solomon3", vP, vA, 0.25)

                End If

                'HIGH SPEED ATTACH for Chute
                If bHighSpeedAttach Then

                    ' ki is true while the arm trails are off, so they start once when
                    ' bHighSpeedAttach turns on and stop once when it turns off.
                    If ki Then

                        ki = False

                        kb = THelper.ptfx_startOnPedBone(user, 24806,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)

                        ka = THelper.ptfx_startOnPedBone(user, 57717,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.15)

                        kd = THelper.ptfx_startOnPedBone(user, 57005,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)

                        kc = THelper.ptfx_startOnPedBone(user, 18905,
                                                         "proj_grenade_trail", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, 0.1)

                    End If

                Else

                    If Not ki Then
                        ki = True

                        If ka > 0 Then
                            THelper.ptfx_stop(ka)
                        End If
                        If kb > 0 Then
                            THelper.ptfx_stop(kb)
                        End If
                        If kd > 0 Then
                            THelper.ptfx_stop(kd)
                        End If
                        If kc > 0 Then
                            THelper.ptfx_stop(kc)
                        End If

                    End If

                End If

                ' Scales the engine effects with forward speed, clamped to the range 0.8 to 1.5.
                ' At a speed of 5 it gives 0.8, at 12 it gives 1.2, and at 20 or more it gives
                ' 1.5.
                kh = System.Math.Min(1.5, System.Math.Max(0.8, fwdSpeed.Length() * 0.1))

                If ip AndAlso iu = 1 Then
                    ' Combined with the clamp above, the scale can reach 2.25.
                    kh *= 1.5
                End If

                'Manage engine ptfx
                For Each engineFX As IronmanV.TArmor.TEngineFX In armor.engineFXList

                    ' user is assigned on every tick, before tick runs.
                    engineFX.user = user

                    engineFX.tick(Not CHAA0, ip OrElse bAttackInProgress, bLaserBeamInProgress, kh)

                Next

                'Update FX Position
                If THelper.Exists(kg) Then
                    If bPlayer Then
                        ' The sound prop trails behind the player by 25 minus the forward speed,
                        ' but never less than 1. At a speed of 10 it sits 15 units back, and at 30
                        ' it sits 1 unit back.
                        kg.AttachTo(user, 0, New GTA.Math.Vector3(System.Math.Max(1.0F, 25.0F - fwdSpeed.Length()) * -1.0F, 0.0F, 0.0F), Vector3.Zero)
                    Else
                        kg.AttachTo(user, 0, Vector3.Zero, Vector3.Zero)
                    End If
                    ' Hidden again after every reattach.
                    kg.IsVisible = False
                End If

            Else

                If kf Then
                    kf = False

                    'Stop SFX
                    If CFAA0 > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, CFAA0)
                    End If

                    If jz > -1 Then
                        Native.Function.Call(Hash.STOP_SOUND, jz)
                    End If

                    If ke > 0 Then
                        THelper.ptfx_stop(ke)
                    End If
                    If ka > 0 Then
                        THelper.ptfx_stop(ka)
                    End If
                    If kb > 0 Then
                        THelper.ptfx_stop(kb)
                    End If
                    If kc > 0 Then
                        THelper.ptfx_stop(kc)
                    End If
                    If kd > 0 Then
                        THelper.ptfx_stop(kd)
                    End If

                    If THelper.Exists(kg) Then
                        kg.Detach()
                        kg.IsVisible = False
                        THelper.setCollision(kg, False, True)
                        kg.FreezePosition = True
                    End If

                End If

            End If

        End Sub
        Private Sub incrementVal(ByRef val As Double, Optional ByVal incrementValue As Double = 0.01, Optional ByVal maxVal As Double = 1.0)
            val += incrementValue
            ' AndAlso binds tighter than OrElse, so maxVal acts as a ceiling for positive steps
            ' and as a floor for negative ones. For example, 0.995 plus 0.01 is clamped to 1.0.
            If incrementValue > 0 AndAlso val > maxVal OrElse incrementValue < 0 AndAlso val < maxVal Then
                val = maxVal
            End If
        End Sub

        Private Sub manageFreeFall()

            'Free fall Texture speed coef
            If Not IronmanV.ec Then
                ' Clearing kk here means a landing still in progress does not carry over when the
                ' feature is turned back on.
                kk = False
                Return
            End If

            If Not kk AndAlso bFlying AndAlso Not ip Then
                Dim dif As Double = CGAA0 - fwdSpeed.Length()
                Dim vel_test As Boolean = Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, flightObj)
                If vel_test Then
                    ' Turning collision recording off and back on clears the stored hit, so each
                    ' impact is handled only once.
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, False)
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, flightObj, True)
                End If

                ' dif is how far fwdSpeed has dropped below CGAA0. With CGAA0 at 40 and a speed of
                ' 15, dif is 25, which gives 375 ms of ragdoll and 125 damage.
                If dif > 20 AndAlso vel_test Then
                    toggleFlight(True)
                    kk = True
                    kl = Now
                    km = dif * 15
                    THelper.setPedToRagdoll(user, CShort(km), CShort(km), 3, True, True, False)
                    Native.Function.Call(Hash.PLAY_PAIN, user, 13, 0, 0)

                    user.ApplyForce(jq * CSng(CGAA0) * 0.5F * CSng(THelper.getFPSCoef()))
                    THelper.damagePed(user, CInt(dif * 5), 1)
                    ' Zeroing these stops the same speed drop from triggering a second landing.
                    CGAA0 = 0
                    kj = 0

                    If armor.metalFX Then
                        THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", user, "")
                        THelper.playSoundFromEntity(-1, "CRASH", user, "PAPARAZZO_03A")
                        THelper.ptfx_startOnPedBone(user, 39317, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)
                    End If

                End If
            End If

            If kk Then
                ' kk blocks new landings until the ragdoll time, scaled by the time coefficient,
                ' has passed.
                kk = (Now.Subtract(kl).TotalMilliseconds < km * THelper.getTimeCoef())
            End If

        End Sub

        Private Sub manageCHUTEANIMATIONS()

            If ip AndAlso iu < 2 Then
                Return
            End If

            jh = True

            ' The idle chute pose is used while attacking, when CGAA0 is below 35, or when speed
            ' has stayed under 30 for more than 500 ms since kr.
            If bAttackInProgress _
                    OrElse CGAA0 < 35 _
                    OrElse (speed.Length() < 30 AndAlso Now.Subtract(kr).TotalMilliseconds > 500) Then

                ji = "idle"
                jj = "chute_idle"
                jk = IronmanV.fn
                kn = 3

                ' The high speed attach is parked in CHAA0 while idle and restored when free fall
                ' resumes.
                If bHighSpeedAttach Then
                    bHighSpeedAttach = False
                    CHAA0 = True
                End If

            Else

                ji = ""
                ' kn is read from the previous jj before jj is overwritten. Leaving a turn blends
                ' in 2, otherwise 3.
                kn = If((jj = "free_left" OrElse jj = "free_right"), 2, 3)

                jj = "free_forward"

                If Now.Subtract(ko).TotalMilliseconds < 50 Then
                    jj = "free_left"
                    kn = 2
                End If

                ' If both turns are recent, the right turn wins because it is checked last.
                If Now.Subtract(kp).TotalMilliseconds < 50 Then
                    jj = "free_right"
                    kn = 2
                End If

                jk = IronmanV.BC0AA

                If CHAA0 Then
                    jx += 5
                    CHAA0 = False
                    bHighSpeedAttach = True
                End If

            End If


            'Play anim
            If Not THelper.anim_isPlayingPedAnim(user, jk.dict, jj, 1) Then

                ' New animation plays are held back until 100 ms have passed since the last play.
                If THelper.timeSinceLastAnimPlay() > 100 Then

                    THelper.disablePedAmbAnims(user)

                    Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)

                    THelper.anim_playPedAnim(user, jk.dict, jj, kn, THelper.animFlags.repeat, False)

                End If

            Else

                If bHighSpeedAttach Then
                    ' Animation speed is the forward speed times 0.0035, clamped to 0.1 to 0.65. A
                    ' speed of 100 gives 0.35.
                    THelper.anim_setAnimSpeed(user, jk.dict, jj, System.Math.Max(0.1, System.Math.Min(0.65, fwdSpeed.Length() * 0.0035)))
                End If

            End If

            If ji <> "" Then

                If Not bAttackInProgress AndAlso Not THelper.anim_isPlayingPedAnim(user, IronmanV.fm.dict, ji, 1) Then

                    If THelper.timeSinceLastAnimPlay() > 100 Then

                        THelper.disablePedAmbAnims(user)

                        Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)

                        THelper.anim_playPedAnim(user, IronmanV.fm.dict, ji, kn, THelper.animFlags.onlyAnimateUpperBody_enablePlayerControl, False)
                        BGAAA = True

                    End If

                End If

            Else
                ' BGAAA marks that the upper-body animation was started, so the tasks are cleared
                ' only once after ji becomes empty.
                If BGAAA Then
                    BGAAA = False
                    user.Task.ClearAllImmediately()
                End If
            End If

        End Sub

        Private Sub manageLaser()

            ' The laser prop is created only when it is missing. Leftover props of the same model
            ' within a radius of 2 are removed first.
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
