Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan
        Public ai_enemy As Boolean
        Public ai_target As Entity

        Dim lr As DateTime
        Dim ls As DateTime

        Private Sub handleMinigun()
            If armor.bHaveMinigunGun = False AndAlso armor.bHaveHammerDroneGun = False Then
                Exit Sub
            End If

            ' Aiming counts as active for 200 ms after ih was last set, so a brief gap between
            ' updates keeps the barrels spinning and firing.
            Dim bIsAiming As Boolean = (Now.Subtract(ih).TotalMilliseconds < 200)
            ' Spin and pitch run only while kw is set and the wearer is either actively aiming or
            ' getAimDown holds; otherwise the barrels pitch back down.
            If kw = True AndAlso (bIsAiming = True OrElse getAimDown(Me) = True) Then
                'When aiming, rotate barrels
                ii += 35

                ' With getAimDown but no active aim, the player's target point is 25 units ahead
                ' of the gameplay camera, along the direction from nc().
                If bIsAiming = False AndAlso bPlayer = True Then
                    'sync head with camera
                    BBAAA = GameplayCamera.Position + THelper.RotationToDirection(nc()) * 25
                End If

                ' Wraps the spin angle once it passes 360: 350 + 35 = 385 becomes 25. Exactly 360
                ' is kept.
                If ii > 360 Then ii = ii Mod 360

                Dim pitch As Double = 0
                ' Pitch is the negated X rotation of the direction from the wearer to the target
                ' point.
                pitch = THelper.directionToRotation(Vector3.Normalize((BBAAA - user.Position)), 0).X * (-1)

                'fix independent upside down roll bug
                If bFlying = True Then pitch += flightEntity.Rotation.X

                'smooth the barrels' pitch movement
                im += (pitch - im) * 0.2

                Dim rot_CBAA0 As New Vector3(0, 0, CSng(im))
                ' Collects the base and drone parts so muzzle effects, bullets and lights come
                ' only from them, never from the barrels.
                Dim armorPartsDEFAULTHACK As New List(Of TArmor.TArmorPart)
                'Organize parts
                For Each ap In (armor.armorParts)
                    If (ap.bMGBase = True OrElse ap.bHammerDroneGun = True) AndAlso THelper.Exists(ap.objPart) Then
                        THelper.attachEntToEnt(ap.objPart, user, 0, THelper.getPedBoneIndex(user, ap.destBoneId), ap.posOffset, ap.rotOffset + rot_CBAA0, False, False, False, False, True)
                        armorPartsDEFAULTHACK.Add(ap)
                    End If
                Next

                ' Barrels get the spin angle on Y on top of the same pitch on Z that the bases
                ' get.
                rot_CBAA0 = New Vector3(0, CSng(ii), CSng(im))
                For Each ap In (armor.armorParts)
                    If ap.bMGBarrel = True AndAlso THelper.Exists(ap.objPart) Then
                        THelper.attachEntToEnt(ap.objPart, user, 0, THelper.getPedBoneIndex(user, ap.destBoneId), ap.posOffset, ap.rotOffset + rot_CBAA0, False, False, False, False, True)
                    End If
                Next

                Dim bShoot As Boolean = False

                Dim fireRateInterval As Integer = 50
                If armor.bHaveHammerDroneGun = True Then
                    fireRateInterval = 200
                End If

                If bIsAiming = True AndAlso bPlayer = True Then
                    Native.Function.Call(CType(&HA87E00932DB4D85DUL, Hash), 0.0)
                End If

                ' Shots need 300 ms since ls and the fire interval since the last shot, both
                ' scaled by getTimeCoef.
                If bIsAiming = True AndAlso Now.Subtract(ls).TotalMilliseconds > 300 * THelper.getTimeCoef() AndAlso Now.Subtract(lr).TotalMilliseconds > fireRateInterval * THelper.getTimeCoef() Then
                    lr = Now
                    bShoot = True

                    For Each ap In (armorPartsDEFAULTHACK)
                        ' An exception from one part skips that part's remaining effects; the
                        ' other parts still fire.
                        Try
                            Dim start As Vector3 = ap.objPart.GetOffsetInWorldCoords(ap.mgFXOffset)
                            ' The bullet ends 100 units from the muzzle, toward the target point.
                            Dim ending As Vector3 = start + Vector3.Normalize(BBAAA - start) * 100

                            If armor.bHaveHammerDroneGun = False Then
                                THelper.ptfx_triggerOnEntity(ap.objPart, "muz_assault_rifle", "scr_fbi5a", ap.mgFXOffset, ap.mgFXRotOffset, 1)
                            Else
                                THelper.ptfx_triggerOnEntity(ap.objPart, "muz_assault_rifle", "scr_fbi5a", ap.mgFXOffset, ap.mgFXRotOffset, 2)
                            End If

                            If armor.bHaveHammerDroneGun = False Then
                                ' The last argument grows with the wearer's speed.
                                Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 25, 1, ct, user, 1, 1, 100.0 + Me.speed.Length())
                            Else
                                ' Against the player the call passes 10 instead of 25 and passes
                                ' user; otherwise the start moves along the user's facing and 0 is
                                ' passed instead of user.
                                If ai_enemy = True AndAlso THelper.Exists(ai_target) AndAlso ai_target.Handle = Game.Player.Character.Handle Then
                                    Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 10, 0, ct, user, 1, 1, 100.0)
                                Else
                                    start += THelper.RotationToDirection(user.Rotation)

                                    Native.Function.Call(CType(&H867654CBC7606F2CUL, Hash), start.X, start.Y, start.Z, ending.X, ending.Y, ending.Z, 25, 0, B40AA, 0, 1, 1, 100.0)
                                End If
                            End If

                            'add muzzle light
                            Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), start.X, start.Y, start.Z, 255, 225, 150, 0.75, 5.0)
                            Native.Function.Call(CType(&HF2A1B2771A01DBD4UL, Hash), start.X, start.Y, start.Z, 255, 225, 150, 1.0, 0.5)

                            If armor.bHaveHammerDroneGun = False Then
                                If cq = False Then
                                    THelper.playSoundFromEntity(-1, "Pimp_Gunshot_Mic", user, "CAR_STEAL_2_SOUNDSET")
                                End If
                            Else
                                THelper.addExplosion(user.Position + Vector3.WorldDown * 10, THelper.TExplosionType.Bullet, 0.01, 0, False, True, Nothing)
                            End If

                        Catch
                        End Try
                    Next
                End If

                ' ik True means the firing loop cp is not playing; ij True means the start sound
                ' cm is playing and the spin loop cn has not started.
                If armor.bHaveHammerDroneGun = False Then
                    If bIsAiming = False Then
                        If ik = False Then
                            ik = True
                            cp.Stop()

                            If getAimDown(Me) = True Then
                                ij = False
                                cn.PlayLooping()
                            End If
                        End If
                    End If

                    ' With cq set, looping sounds replace the per-shot gunshot sound.
                    If cq = True Then
                        If CBAA0 = True Then
                            CBAA0 = False
                            il = Now
                            ij = True
                            cm.Play()
                        End If

                        ' The spin loop starts 300 ms after the start sound.
                        If ij = True AndAlso Now.Subtract(il).TotalMilliseconds > 300 Then
                            ij = False
                            ik = True
                            cn.PlayLooping()
                        End If

                        If bShoot = True AndAlso ik = True Then
                            ik = False
                            cp.PlayLooping()
                        End If
                    End If

                End If
            Else
                ' Runs on every call while not aiming.
                resetMinigunSound(False)
                'handle pitching down when not aiming
                If Abs(-35 - im) > 1 Then
                    ' Eases pitch toward -35 by 10% of the gap per call, stopping within 1 degree:
                    ' 0 becomes -3.5, then -6.65.
                    im += (-35 - im) * 0.1

                    Dim rot_CBAA0 As New Vector3(0, 0, CSng(im))
                    Dim armorPartsDEFAULTHACK As New List(Of TArmor.TArmorPart)
                    'Organize parts
                    For Each ap In (armor.armorParts)
                        If (ap.bMGBase = True OrElse ap.bHammerDroneGun = True) AndAlso THelper.Exists(ap.objPart) Then
                            THelper.attachEntToEnt(ap.objPart, user, 0, THelper.getPedBoneIndex(user, ap.destBoneId), ap.posOffset, ap.rotOffset + rot_CBAA0, False, False, False, False, True)
                            armorPartsDEFAULTHACK.Add(ap)
                        End If
                    Next

                    rot_CBAA0 = New Vector3(0, CSng(ii), CSng(im))
                    For Each ap In (armor.armorParts)
                        If ap.bMGBarrel = True AndAlso THelper.Exists(ap.objPart) Then
                            THelper.attachEntToEnt(ap.objPart, user, 0, THelper.getPedBoneIndex(user, ap.destBoneId), ap.posOffset, ap.rotOffset + rot_CBAA0, False, False, False, False, True)
                        End If
                    Next

                End If 'autopitch
            End If
        End Sub

        ''' <summary>
        ''' Re-arms the start sound for the next aim. Loops are stopped only when no start sound is
        ''' pending or bMute is set.
        ''' </summary>
        Private Sub resetMinigunSound(Optional ByVal bMute As Boolean = False)
            If cq = True Then
                'start playing the minigun start sound of this barrel
                CBAA0 = True
                'make barrel start looping also
                ik = False

                If ij = False OrElse bMute = True Then
                    ij = True
                    cn.Stop()
                    cp.Stop()
                    ik = True
                End If
            End If
        End Sub

    End Class

End Class
