' Each call of handleMinigun animates and fires a shoulder-mounted minigun or hammer drone gun,
' whichever the armor has. While the wearer is alive and aiming, or getAimDown holds, it spins the
' barrels, eases their pitch toward minigunTargetPos and re-attaches the base and barrel parts to
' their bones with those angles. It fires volleys from each base part at a capped rate. The spin
' angle, pitch, shot timers and audio flags persist between calls and are shared with
' resetMinigunSound, which runs whenever the gun is idle so the next aim starts with a spin-up
' sound.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan
        ''' <summary>
        ''' Read only on the hammer drone path: when ai_enemy is set and ai_target is the player's
        ''' character, shots use the ped-owned argument set instead of the one that passes B40AA.
        ''' </summary>
        Public ai_enemy As Boolean
        Public ai_target As Entity

        ''' <summary>
        ''' Set when each volley fires and compared against fireRateInterval (scaled by getTimeCoef)
        ''' to space volleys.
        ''' </summary>
        Dim timerLastShot As DateTime
        ''' <summary>
        ''' Only read here: no shot fires until 300 ms, scaled by getTimeCoef, have passed since
        ''' this time.
        ''' </summary>
        Dim timerGunPoseStart As DateTime

        Private Sub handleMinigun()
            ' Nothing is animated or fired unless one of the two guns is equipped.
            If armor.bHaveMinigunGun = False AndAlso armor.bHaveHammerDroneGun = False Then
                Exit Sub
            End If

            ' Aiming counts as active for 200 ms after timerMinigunTrigger was last set, so a brief gap between
            ' updates keeps the barrels spinning and firing.
            Dim bIsAiming As Boolean = (Now.Subtract(timerMinigunTrigger).TotalMilliseconds < 200)
            ' Spin and pitch run only while bUserAlive is set and the wearer is either actively aiming or
            ' getAimDown holds; otherwise the barrels pitch back down.
            If bUserAlive = True AndAlso (bIsAiming = True OrElse getAimDown(Me) = True) Then
                'When aiming, rotate barrels
                minigunSpinAngle += 35

                ' With getAimDown but no active aim, the player's target point is 25 units ahead
                ' of the gameplay camera, along the direction from getCamRotation().
                If bIsAiming = False AndAlso bPlayer = True Then
                    'sync head with camera
                    minigunTargetPos = GameplayCamera.Position + THelper.RotationToDirection(getCamRotation()) * 25
                End If

                ' Wraps the spin angle only once it exceeds 360, e.g. 350 + 35 = 385 becomes 25,
                ' while exactly 360 is kept until the next step.
                If minigunSpinAngle > 360 Then minigunSpinAngle = minigunSpinAngle Mod 360

                Dim pitch As Double = 0
                ' The X of the rotation toward the target is negated to get the barrels' pitch.
                pitch = THelper.directionToRotation(Vector3.Normalize((minigunTargetPos - user.Position)), 0).X * (-1)

                'fix independent upside down roll bug
                If bFlying = True Then pitch += flightEntity.Rotation.X

                'smooth the barrels' pitch movement
                minigunPitch += (pitch - minigunPitch) * 0.2

                ' minigunPitch has moved a fifth of the remaining gap, e.g. from 0 toward 10 it
                ' goes to 2, then 3.6. It is applied as the Z of the rotation offset.
                Dim adjust As New Vector3(0, 0, CSng(minigunPitch))
                ' Collects the base and drone parts that exist and were re-attached this call;
                ' only these serve as muzzles when a volley fires.
                Dim armorPartsDEFAULTHACK As New List(Of TArmor.TArmorPart)
                'Organize parts
                For Each armorPart In (armor.armorParts)
                    If (armorPart.bMGBase = True OrElse armorPart.bHammerDroneGun = True) AndAlso THelper.Exists(armorPart.objPart) Then
                        THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                        armorPartsDEFAULTHACK.Add(armorPart)
                    End If
                Next

                ' Barrels get the spin on Y on top of the same pitch on Z, so they turn about
                ' their own axis while following the base's pitch.
                adjust = New Vector3(0, CSng(minigunSpinAngle), CSng(minigunPitch))
                For Each armorPart In (armor.armorParts)
                    If armorPart.bMGBarrel = True AndAlso THelper.Exists(armorPart.objPart) Then
                        THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                    End If
                Next

                Dim bShoot As Boolean = False

                ' 50 ms allows at most 20 volleys a second at a time coefficient of 1; the hammer
                ' drone's 200 ms allows 5.
                Dim fireRateInterval As Integer = 50
                If armor.bHaveHammerDroneGun = True Then
                    fireRateInterval = 200
                End If

                If bIsAiming = True AndAlso bPlayer = True Then
                    Native.Function.Call(CType(&HA87E00932DB4D85DUL, Hash), 0.0)
                End If

                ' Shots need 300 ms since timerGunPoseStart and the fire interval since the last shot, both
                ' scaled by getTimeCoef.
                If bIsAiming = True AndAlso Now.Subtract(timerGunPoseStart).TotalMilliseconds > 300 * THelper.getTimeCoef() AndAlso Now.Subtract(timerLastShot).TotalMilliseconds > fireRateInterval * THelper.getTimeCoef() Then
                    ' The timer is set before any part fires, so a part that throws still counts
                    ' toward the interval.
                    timerLastShot = Now
                    bShoot = True

                    For Each armorPart In (armorPartsDEFAULTHACK)
                        ' An exception from one part skips its remaining effects and the loop
                        ' moves on to the next part.
                        Try
                            Dim start As Vector3 = armorPart.objPart.GetOffsetInWorldCoords(armorPart.mgFXOffset)
                            ' Each shot ends 100 units from its own muzzle toward
                            ' minigunTargetPos, so shots from several parts converge on the same
                            ' point.
                            Dim ending As Vector3 = start + Vector3.Normalize(minigunTargetPos - start) * 100

                            If armor.bHaveHammerDroneGun = False Then
                                ' The minigun and hammer drone trigger the same effect and differ
                                ' only in the last argument, 1 versus 2.
                                THelper.ptfx_triggerOnEntity(armorPart.objPart, "muz_assault_rifle", "scr_fbi5a", armorPart.mgFXOffset, armorPart.mgFXRotOffset, 1)
                            Else
                                THelper.ptfx_triggerOnEntity(armorPart.objPart, "muz_assault_rifle", "scr_fbi5a", armorPart.mgFXOffset, armorPart.mgFXRotOffset, 2)
                            End If

                            If armor.bHaveHammerDroneGun = False Then
                                ' The last argument adds the length of Me.speed to 100.
                                Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 25, 1, bulletWeaponHash, user, 1, 1, 100.0 + Me.speed.Length())
                            Else
                                ' An AI enemy aiming at the player passes user as the owner and 10
                                ' instead of 25.
                                If ai_enemy = True AndAlso THelper.Exists(ai_target) AndAlso ai_target.Handle = Game.Player.Character.Handle Then
                                    Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 10, 0, bulletWeaponHash, user, 1, 1, 100.0)
                                Else
                                    ' Shifts the start one unit along the direction derived from
                                    ' the user's rotation before firing.
                                    start += THelper.RotationToDirection(user.Rotation)

                                    Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 25, 0, B40AA, 0, 1, 1, 100.0)
                                End If
                            End If

                            'add muzzle light
                            Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), start.X, start.Y, start.Z, 255, 225, 150, 0.75, 5.0)
                            ' Triggered twice at the same point with the same color but different
                            ' last two values.
                            Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), start.X, start.Y, start.Z, 255, 225, 150, 1.0, 0.5)

                            If armor.bHaveHammerDroneGun = False Then
                                If bMinigunLoopSounds = False Then
                                    THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", user, "CAR_STEAL_2_SOUNDSET")
                                End If
                            Else
                                ' The hammer drone spawns a bullet-type explosion 10 units below
                                ' the user, with a scale of 0.01, for each part fired.
                                THelper.addExplosion(user.Position + Vector3.WorldDown * 10, THelper.TExplosionType.Bullet, 0.01, 0, False, True, Nothing)
                            End If

                        Catch
                        End Try
                    Next
                End If

                ' bMinigunFireLoopOff True means the firing loop minigunFireLoopAudio is not playing; bMinigunSpinLoopOff True means the start sound
                ' minigunSpinUpAudio is playing and the spin loop minigunSpinLoopAudio has not started.
                If armor.bHaveHammerDroneGun = False Then
                    ' When firing stops but getAimDown still holds, the fire loop is stopped once
                    ' and the spin loop resumes.
                    If bIsAiming = False Then
                        If bMinigunFireLoopOff = False Then
                            bMinigunFireLoopOff = True
                            minigunFireLoopAudio.Stop()

                            If getAimDown(Me) = True Then
                                bMinigunSpinLoopOff = False
                                minigunSpinLoopAudio.PlayLooping()
                            End If
                        End If
                    End If

                    ' With bMinigunLoopSounds set, looping sounds replace the per-shot gunshot sound.
                    If bMinigunLoopSounds = True Then
                        ' bMinigunSpinUpArmed is set by resetMinigunSound, so the spin-up sound
                        ' plays once on the first aiming call after the gun was idle.
                        If bMinigunSpinUpArmed = True Then
                            bMinigunSpinUpArmed = False
                            timerMinigunSpinUp = Now
                            bMinigunSpinLoopOff = True
                            minigunSpinUpAudio.Play()
                        End If

                        ' The spin loop takes over 300 ms after the spin-up sound started; the
                        ' fire loop flag is marked off so the next shot can start it.
                        If bMinigunSpinLoopOff = True AndAlso Now.Subtract(timerMinigunSpinUp).TotalMilliseconds > 300 Then
                            bMinigunSpinLoopOff = False
                            bMinigunFireLoopOff = True
                            minigunSpinLoopAudio.PlayLooping()
                        End If

                        ' The fire loop starts on the first volley and keeps looping until aiming
                        ' ends.
                        If bShoot = True AndAlso bMinigunFireLoopOff = True Then
                            bMinigunFireLoopOff = False
                            minigunFireLoopAudio.PlayLooping()
                        End If
                    End If

                End If
            Else
                ' Called on every idle call, which keeps the spin-up sound armed for the next aim.
                resetMinigunSound(False)
                'handle pitching down when not aiming
                If Abs(-35 - minigunPitch) > 1 Then
                    ' Eases a tenth of the way to -35 per call, e.g. 15 becomes 10, then 5.5.
                    ' Within 1 degree the parts are no longer re-attached.
                    minigunPitch += (-35 - minigunPitch) * 0.1

                    Dim adjust As New Vector3(0, 0, CSng(minigunPitch))
                    Dim armorPartsDEFAULTHACK As New List(Of TArmor.TArmorPart)
                    'Organize parts
                    For Each armorPart In (armor.armorParts)
                        If (armorPart.bMGBase = True OrElse armorPart.bHammerDroneGun = True) AndAlso THelper.Exists(armorPart.objPart) Then
                            THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                            armorPartsDEFAULTHACK.Add(armorPart)
                        End If
                    Next

                    adjust = New Vector3(0, CSng(minigunSpinAngle), CSng(minigunPitch))
                    For Each armorPart In (armor.armorParts)
                        If armorPart.bMGBarrel = True AndAlso THelper.Exists(armorPart.objPart) Then
                            THelper.attachEntToEnt(armorPart.objPart, user, 0, THelper.getPedBoneIndex(user, armorPart.destBoneId), armorPart.posOffset, armorPart.rotOffset + adjust, False, False, False, False, True)
                        End If
                    Next

                End If 'autopitch
            End If
        End Sub

        ''' <summary>
        ''' Has effect only with loop sounds on. It re-arms the spin-up sound and, if the spin loop
        ''' is playing or bMute is set, stops both loops and marks both flags off.
        ''' </summary>
        Private Sub resetMinigunSound(Optional ByVal bMute As Boolean = False)
            If bMinigunLoopSounds = True Then
                'start playing the minigun start sound of this barrel
                bMinigunSpinUpArmed = True
                'make barrel start looping also
                bMinigunFireLoopOff = False

                ' With the spin loop already off and bMute False, neither loop is stopped and the
                ' fire loop flag is left False.
                If bMinigunSpinLoopOff = False OrElse bMute = True Then
                    bMinigunSpinLoopOff = True
                    minigunSpinLoopAudio.Stop()
                    minigunFireLoopAudio.Stop()
                    bMinigunFireLoopOff = True
                End If
            End If
        End Sub

    End Class

End Class
