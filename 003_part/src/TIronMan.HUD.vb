' Draws the suit HUD each frame, after first reacting to any damage taken since the previous call.
' Health and armor are compared with values stored on the last call; a drop starts flash timers
' that tint the HUD red, sets a front or back damage indicator from the attacker's direction
' relative to the camera, and plays impact particles and sounds on the damaged bone. Drawing then
' follows one of two layouts: first person uses native game sprites, and the other mode uses
' full-screen PNG overlays from the scripts folder, with text drawn through TMenu.drawText in
' both. Timers, counters and smoothed values such as FlashHealthHudT, icFront, icBack, icTotal,
' JDiagT, heightT and rotThrusters persist in fields. Each call moves them by a fixed step, so
' fades and easing are counted in calls and not in time.
Imports System.Math

Imports GTA
Imports GTA.Math
Imports GTA.Native

Imports System.Drawing
Imports System.Windows.Forms

Imports NAudio
Imports NAudio.Wave


Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Private Sub drawHUD()
            ' Without a controlled player nothing runs, including the damage bookkeeping, so
            ' previousHealth and previousArmor are not refreshed while bPlayer is false.
            If bPlayer = False Then Exit Sub

            ' noCenter is never assigned, so it stays the zero vector. It is passed as the origin
            ' for overlays drawn from position (0,0) at size (1,1).
            Dim noCenter As Vector2
            Dim hd_i As Integer

            ' Both scale factors stay at 1 in this method, so every sprite and text position below
            ' is used exactly as written.
            Dim sizeMult As Double = 1
            Dim sizeMultT As Double = 1
            Dim drawCharGlob As Boolean = False

            ' Holds the current health, which is also reused later for the health bar.
            Dim t1MaxHP As Integer = user.Health
            ' A drop of more than 1 point since the previous call counts as a hit, while a 1-point
            ' change is ignored. Restarting the timer at -0.5 holds the tint below at its reddest
            ' for 30 calls ((0.25 + 0.5) / 0.025), and it then fades back to white over the next
            ' 30.
            If previousHealth - t1MaxHP > 1 Then
                FlashHealthHudT = -0.5
                drawCharGlob = True
            End If
            previousHealth = t1MaxHP
            ' The timer climbs 0.025 per call until it reaches 1, where the tint derived from it
            ' is plain white.
            If FlashHealthHudT < 1 Then FlashHealthHudT += 0.025

            Dim newAr As Integer = user.Armor
            ' The same hit test is applied to armor, driving the separate flash used only for the
            ' armor block.
            If previousArmor - newAr > 1 Then
                FlashArmorHudT = -0.5
                drawCharGlob = True
            End If
            previousArmor = newAr
            If FlashArmorHudT < 1 Then FlashArmorHudT += 0.025


            ' A hit on either health or armor in this call triggers the direction indicators and
            ' the impact effects.
            If drawCharGlob Then

                Dim hd_test As New OutputArgument

                ' This is the bone used for the particle effect when the game reports no last
                ' damaged bone.
                Dim hd_i_test As Integer = 31086

                Dim hd_x As Double
                ' The heading from the player toward hostilePed is compared with the camera yaw. A
                ' positive headingDiff lights the front indicator, otherwise the back one lights.
                ' hostilePed is then cleared, so one attacker reference drives only one hit.
                If THelper.Exists(hostilePed) Then
                    hd_x = THelper.directionToHeading(Vector3.Normalize(hostilePed.Position - user.Position))
                    If THelper.headingDiff(hd_x, GameplayCamera.Rotation.Z) > 0 Then
                        icFront = 1
                    Else
                        icBack = 1
                    End If
                    hostilePed = Nothing
                End If
                ' icTotal counts hits so the effects alternate. Hits 1 to 5 play metal sounds and
                ' debris, and the 6th plays sparks and resets the count to 0.
                icTotal += 1


                ' When the game reports a last damaged bone, it replaces the fallback and is
                ' cleared, so the next query reflects only later damage.
                If Native.Function.Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, user, hd_test) Then
                    hd_i_test = hd_test.GetResult(Of Integer)()
                    Native.Function.Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, user)
                End If


                If icTotal > 5 Then
                    icTotal = 0

                    ' The spark scale is random in the range 0.5 to 1.0.
                    If armor.metalFX Then THelper.ptfx_triggerOnPedBone(user, hd_i_test, "scr_fbi3_elec_sparks", "scr_fbi3", New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.5 + (randDart.NextDouble * 0.5))

                Else

                    ' A non-sixth hit with metalFX plays three entity sounds plus a metal debris
                    ' effect at scale 1.2 on the damaged bone.
                    If armor.metalFX Then
                        THelper.playSoundFromEntity(-1, "Lock_Damage", user, "JWL_PREP_2A_SOUNDS")
                        THelper.ptfx_triggerOnPedBone(user, hd_i_test, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.2)
                        THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", user, "")
                        THelper.playSoundFromEntity(-1, "CRASH", user, "PAPARAZZO_03A")
                    End If

                End If

            End If


            If bPlayer Then
                ' The HUD is drawn only when bShowHUD is set and the radar is visible. The damage
                ' effects above still play when it is hidden.
                If Not (bShowHUD AndAlso Not Native.Function.Call(Of Boolean)(Hash.IS_RADAR_HIDDEN)) Then Exit Sub


                ' saFull is the shared HUD tint: red stays 255 while green and blue follow the
                ' health flash, floored at 0.25. Right after a hit the timer is -0.5, so G and B
                ' are CInt(63.75) = 64, giving (255, 64, 64). At a timer of 1 the tint is white.
                Dim t1sBlue As Double = Max(0.25, FlashHealthHudT)
                Dim saFull As Color = Color.FromArgb(255, 255, CInt(255 * t1sBlue), CInt(255 * t1sBlue))

                ' Below a quarter of max health, the flash timer restarts each time it passes 0.9.
                ' This makes the tint and the warning overlay pulse continuously, about 56 calls
                ' per pulse. The warning alpha of 200 * t1sBlue swings between 50 and about 180.
                If user.Health < armor.maxHealth * 0.25 Then

                    If FlashHealthHudT > 0.9 Then
                        FlashHealthHudT = -0.5
                    End If
                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(200 * t1sBlue, 255, 255, 255), 100, 0, 0, 1, noCenter)
                End If

                ' In this layout, full-screen PNG overlays are drawn from the HUD folder, and the
                ' numbers are drawn as text.
                If Not bFirstPerson Then

                    If bShowFirstPersonExtraElements Then THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\first_person_extra.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, -999, 1, noCenter)
                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\background.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, -999, 1, noCenter)

                    'TARGET
                    If bAim Then
                        ' While aiming, the target indicator is brighter (alpha 150 instead of 50)
                        ' and shows the rounded distance to getTarget().
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\target_ind.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        TMenu.drawText(Round(getTarget().Position.DistanceTo(user.Position), 0), 0.197, 0.961, Color.White, False, True, 0.409, 2)
                    Else
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\target_ind.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(50, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    End If

                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\heading.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    ' While bComunicActivation is set, the same bright treatment applies, showing
                    ' the rounded distance to comunicPosition.
                    If bComunicActivation Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\comunic.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        TMenu.drawText(Round(comunicPosition.DistanceTo(user.Position), 0), 0.387, 0.961, Color.White, False, True, 0.409, 2)
                    Else
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\comunic.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(50, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    End If

                    ' Within 3 seconds of lastMapNotification the diag overlay blinks. JDiagT
                    ' jumps to 1, drops 0.1 per call, is floored at 0.25, and jumps back to 1 once
                    ' it is below 0.3. Outside that window it settles at 0.25, which gives alpha
                    ' 50.
                    If Now.Subtract(lastMapNotification).TotalMilliseconds < 3000 Then
                        If JDiagT < 0.3 Then
                            JDiagT = 1
                        End If
                    End If
                    ' The alpha is 200 * JDiagT, and the RGB comes from saFull, so this overlay
                    ' also reddens after a health hit.
                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\diag.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(200 * JDiagT, saFull.R, saFull.G, saFull.B), 100, 0, 0, 1, noCenter)
                    If JDiagT > 0.25 Then
                        JDiagT -= 0.1
                        If JDiagT < 0.25 Then JDiagT = 0.25
                    End If

                    ' A dim flight-mode layer is always drawn. Flying adds a brighter layer on
                    ' top, using the speed variant when bHighSpeedAttach is set.
                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(25, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    If bFlying Then
                        If bHighSpeedAttach Then
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_speed.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        Else
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        End If
                    Else
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(25, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    End If

                    'DAMAGE 2
                    If icFront > 0 Then
                        ' icFront is set to 1 by a front hit, and both overlay alphas scale with
                        ' it. It is lowered by 0.1 per call, and jarvisSpeech(1) is called on
                        ' every call while it stays positive. Only this layout lowers icFront and
                        ' icBack.
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\damage2.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(100 * icFront, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(200 * icFront, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        icFront -= 0.1
                        jarvisSpeech(1)
                    End If

                    'DAMAGE
                    If icBack > 0 Then
                        ' The back-hit counterpart uses icBack with the same alpha scaling,
                        ' decrement and speech call.
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\damage.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(100 * icBack, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(200 * icBack, 255, 255, 255), 100, 0, 0, 1, noCenter)
                        icBack -= 0.1
                        jarvisSpeech(1)
                    End If
                End If

                ' The crosshair is hidden while getbLookingBehind reports the player looking
                ' behind.
                If bShowCrossHair AndAlso Not getbLookingBehind(Me) Then

                    ' In first person, native sprites are drawn at vCrosshairPosition with the
                    ' shared tint, and a red medal is added while aiming.
                    If bFirstPerson Then
                        'crosshairs
                        Native.Function.Call(Hash.DRAW_SPRITE, "darts", "dart_reticules", vCrosshairPosition.X, vCrosshairPosition.Y, 0.02, 0.035, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                        If bAim Then Native.Function.Call(Hash.DRAW_SPRITE, "commonmenu", "common_medal", vCrosshairPosition.X, vCrosshairPosition.Y, 0.015, 0.03, 0, 255, 0, 0, 100)
                    Else
                        If bAim Then
                            ' The PNG crosshair is centred on vCrosshairPosition through the (0.5,
                            ' 0.5) origin. Aiming raises the base alpha from 75 to 150 and adds a
                            ' second full-opacity layer.
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5, 0.5), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, New Vector2(0.5, 0.5))
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair_ts.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5, 0.5), 0, Color.FromArgb(255, 255, 255, 255), 100, 0, 0, 1, New Vector2(0.5, 0.5))
                        Else
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5, 0.5), 0, Color.FromArgb(75, 255, 255, 255), 100, 0, 0, 1, New Vector2(0.5, 0.5))
                        End If
                    End If
                End If

                If bFirstPerson Then
                    'upper bar
                    Native.Function.Call(Hash.DRAW_SPRITE, "heisthud", "main_gradient", 0.5, 0.965 * sizeMultT, 0.3, 0.15, 180.0, saFull.R, saFull.G, saFull.B, saFull.A)
                    Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_horiz", 0.5, 0.97 * sizeMultT, 0.3, 0.05, 0, saFull.R, saFull.G, saFull.B, saFull.A)

                    'COMPASS
                    Dim compassRot As Double = THelper.directionToHeading(THelper.RotationToDirection(user.Rotation))
                    ' The arrow's x is 0.50025 + 0.13875 * heading / 180. A heading of 90 gives
                    ' 0.50025 + 0.069375 = 0.569625.
                    Dim compassMaxRot As Double = compassRot / 180
                    Dim compassMaxDrawSpace As Double = 0.13875
                    Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hudarrow", 0.50025 + compassMaxDrawSpace * compassMaxRot, 0.955 * sizeMultT, 0.01, 0.03, 180.0, saFull.R, saFull.G, saFull.B, saFull.A)
                End If

                Dim t2value As Double
                If Not bHideHeight Then
                    ' t2value lifts the whole vertical gauge, and the speed readout above it, by
                    ' 0.05 screen units.
                    t2value = 0.05
                    If bFirstPerson Then
                        Native.Function.Call(Hash.DRAW_SPRITE, "heisthud", "main_gradient", 0.021 * sizeMult, 0.478 - t2value, 0.09, 0.52, -90.0, saFull.R, saFull.G, saFull.B, saFull.A)
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_vert", 0.02 * sizeMult, 0.5 - t2value, 0.03, 0.4, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hudarrow", 0.012 * sizeMult, 0.29 - t2value, 0.02, 0.035, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hudarrow", 0.012 * sizeMult, 0.71 - t2value, 0.02, 0.035, 180.0, saFull.R, saFull.G, saFull.B, saFull.A)
                    End If

                    'HEIGHT
                    Dim t1height As Double
                    Dim t3maxHeight As Single = 0
                    ' The ground is sampled from 2 units above the camera, and Max against
                    ' t3maxHeight keeps the height from going negative.
                    Dim t1groundPos As Vector3 = THelper.getGroundPos(GameplayCamera.Position + Vector3.WorldUp * 2)
                    Dim t1myHeight As Single = user.Position.Z
                    t1height = Max(t3maxHeight, t1myHeight - t1groundPos.Z)
                    ' heightT eases 10% of the remaining gap per call. Rising from 0 toward 100,
                    ' it reads 10, 19, 27.1, and so on.
                    heightT += (t1height - heightT) * 0.1
                    If bFirstPerson Then
                        ' Below 400, the marker rises in proportion to the height. At heightT 200,
                        ' p is 0.5 and the arrow y is 0.687 - 0.1985 - 0.05 = 0.4385. The Max
                        ' clamps pin it at the top near the end of the range, and from 400 upward
                        ' the fixed top positions are used.
                        If heightT < 400 Then
                            Dim h3Prop As Double = heightT / 400
                            Dim t1startY As Double = 0.397
                            Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hudarrow", 0.005 * sizeMult, Max(0.31, (0.687 - (t1startY * h3Prop))) - t2value, 0.012, 0.02, 90.0, saFull.R, saFull.G, saFull.B, saFull.A)
                            TMenu.drawText("_______", 0.0058 * sizeMult, Max(0.29, (0.666 - (t1startY * h3Prop))) - t2value, saFull, False, True, 0.35, 4)
                            TMenu.drawText(Round(heightT, 0), 0.034 * sizeMult, Max(0.3, (0.673 - (t1startY * h3Prop))) - t2value, saFull, False, True, 0.35, 4)
                        Else
                            Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hudarrow", 0.005 * sizeMult, 0.31 - t2value, 0.012, 0.02, 90.0, saFull.R, saFull.G, saFull.B, saFull.A)
                            TMenu.drawText("_______", 0.0058 * sizeMult, 0.29 - t2value, saFull, False, True, 0.35, 4)
                            TMenu.drawText(Round(heightT, 0), 0.034 * sizeMult, 0.3 - t2value, saFull, False, True, 0.35, 4)
                        End If


                        ' rotThrusters spins the speed icon by 45 * speed / maxSpeed degrees per
                        ' call, so at half the max speed it turns 22.5 degrees per call. Mod wraps
                        ' the angle once it passes 360. It advances only in first person with the
                        ' height gauge shown.
                        Dim speedlenght As Double = speed.Length
                        Dim speedProportion As Double = speedlenght / armor.maxSpeed
                        rotThrusters += (45 * speedProportion)
                        If rotThrusters > 360 Then rotThrusters = rotThrusters Mod 360

                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", 0.012 * sizeMult, 0.24 - t2value, 0.019, 0.031, rotThrusters, saFull.R, saFull.G, saFull.B, saFull.A)
                        TMenu.drawText(Round(speedlenght, 0), 0.0199 * sizeMult, 0.229 - t2value, saFull, False, True, 0.35, 4)
                    Else
                        ' This height scale is a row of 10 dim ticks 0.005 apart. Bright ticks
                        ' follow every 20 units of height, each 0.0025 apart, so 400 ends at an
                        ' offset of 0.05.
                        TMenu.drawText("height " & Round(heightT, 0), 0.9349, 0.53, Color.White, False, True, 0.409, 2)

                        Dim t1eachSpace As Double = 0.0005
                        Dim t1eachSpace2 As Double = 0.000125

                        For hd_i = 1 To 100 Step 10
                            TMenu.drawText("|", 0.9349 + ((hd_i - 1) * t1eachSpace), 0.553, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                        Next

                        ' Assigning to Integer rounds heightT, and the 400 cap limits the bright
                        ' ticks to 21. At heightT 100, six ticks are drawn, at 0 to 100, reaching
                        ' an offset of 0.0125.
                        Dim t1precedHeigt As Integer = Min(400, heightT)
                        For hd_i = 0 To t1precedHeigt Step 20
                            TMenu.drawText("|", 0.9349 + (hd_i * t1eachSpace2), 0.553, Color.White, False, True, 0.55, 0)
                        Next

                    End If
                End If

                If bFirstPerson Then
                    'LEFT BOX
                    Native.Function.Call(Hash.DRAW_SPRITE, "heisthud", "main_gradient", 0.196 * sizeMult, 0.924 * sizeMultT, 0.2, 0.2, -90.0, saFull.R, saFull.G, saFull.B, saFull.A)

                    'BOTTOM HAND RIGHT
                    If gunMode = TGunMode.machineGun Then
                        ' The weapon icon follows gunMode. handRep and handRep2x share one sprite,
                        ' and any other mode falls to the final branch.
                        Native.Function.Call(Hash.DRAW_SPRITE, "commonmenu", "shop_ammo_icon_a", 0.16 * sizeMult, 0.8525 * sizeMultT, 0.038, 0.073, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                    ElseIf gunMode = TGunMode.darts Then
                        Native.Function.Call(Hash.DRAW_SPRITE, "commonmenu", "mp_specitem_heroin", 0.16 * sizeMult, 0.85 * sizeMultT, 0.02, 0.038, 45.0, saFull.R, saFull.G, saFull.B, saFull.A)
                    ElseIf gunMode = TGunMode.missiles Then
                        Native.Function.Call(Hash.DRAW_SPRITE, "timerbars", "rockets", 0.16 * sizeMult, 0.855 * sizeMultT, 0.028, 0.059, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                    ElseIf gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x Then
                        Native.Function.Call(Hash.DRAW_SPRITE, "mpinventory", "mp_specitem_safe", 0.16 * sizeMult, 0.852 * sizeMultT, 0.027, 0.053, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                    Else
                        Native.Function.Call(Hash.DRAW_SPRITE, "mpcarhud", "schyster", 0.16 * sizeMult, 0.852 * sizeMultT, 0.027, 0.0525, 0, saFull.R, saFull.G, saFull.B, saFull.A)
                    End If
                    TMenu.drawText(getGunModeStr(), 0.175 * sizeMult, 0.841 * sizeMultT, saFull, False, True, 0.4, 4)
                    ' The "x2" badge appears only on foot in handRep2x mode.
                    If bFlying = False AndAlso gunMode = TGunMode.handRep2x Then
                        TMenu.drawText("x2", 0.16 * sizeMult, 0.844 * sizeMultT, saFull, False, True, 0.45, 4)
                    End If
                Else
                    ' In this layout handRep and handRep2x get distinct PNGs, and the final branch
                    ' covers every remaining mode.
                    TMenu.drawText(getGunModeStr(), 0.932, 0.5939, Color.White, False, True, 0.2879, 2)
                    If gunMode = TGunMode.machineGun Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\machinegun.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    ElseIf gunMode = TGunMode.darts Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\darts.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    ElseIf gunMode = TGunMode.missiles Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\rockets.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    ElseIf gunMode = TGunMode.handRep Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\hrep.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    ElseIf gunMode = TGunMode.handRep2x Then
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\threp.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    Else
                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crep.png", New Vector2(0.894, 0.586), New Vector2(0.1429, 0.1429), 0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1, noCenter)
                    End If
                End If


                'LEFT BOX DATA 1
                If bFirstPerson Then
                    ' The armor block uses its own tint from the armor flash, so armor hits redden
                    ' only this block and health hits leave it unchanged.
                    Dim t1sBlueAr As Double = Max(0.25, FlashArmorHudT)
                    Dim saFullAr As Color = Color.FromArgb(255, 255, CInt(255 * t1sBlueAr), CInt(255 * t1sBlueAr))
                    TMenu.drawText("Armor", 0.175 * sizeMult, 0.883 * sizeMultT, saFullAr, False, True, 0.295, 4)

                    Native.Function.Call(Hash.DRAW_SPRITE, "commonmenu", "shop_armour_icon_a", 0.16 * sizeMult, 0.9125 * sizeMultT, 0.04, 0.07, 0, saFullAr.R, saFullAr.G, saFullAr.B, saFullAr.A)

                    ' The bar shows armor as a percentage of maxArmor, with one tick per started
                    ' 10 points. The loop runs from 1 to CInt(percent) in steps of 10, so 35%
                    ' draws ticks at 1, 11, 21 and 31 (4 ticks), 0% draws none and 100% draws 10.
                    ' Each tick is drawn in two stacked rows.
                    Dim maxArSpace As Short = CShort(armor.maxArmor)
                    Dim currArSpace As Double = (CDbl(newAr) / maxArSpace) * 100
                    For hd_i = 1 To CInt(currArSpace) Step 10
                        TMenu.drawText("|", 0.175 * sizeMult + ((hd_i - 1) * 0.0005), 0.897 * sizeMultT, saFullAr, False, True, 0.4, 7)
                        TMenu.drawText("|", 0.175 * sizeMult + ((hd_i - 1) * 0.0005), 0.907 * sizeMultT, saFullAr, False, True, 0.4, 7)
                    Next
                Else
                    ' Here 10 dim ticks mark the full scale, and bright ticks for the current
                    ' percentage are drawn over them.
                    TMenu.drawText("armor", 0.9469, 0.32, Color.White, True, True, 0.409, 2)

                    Dim maxArSpace As Short = CShort(armor.maxArmor)
                    Dim currArSpace As Double = (CDbl(newAr) / maxArSpace) * 100
                    For hd_i = 1 To 100 Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.347, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                    Next
                    For hd_i = 1 To CInt(currArSpace) Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.347, Color.White, False, True, 0.55, 0)
                    Next
                End If


                'LEFT BOX DATA 2
                If bFirstPerson Then

                    Dim displayReadColor As Color = saFull
                    ' While bUnderAttack is set, the health readout turns red, keeping saFull's
                    ' alpha, and a red target-lost icon is added.
                    If bUnderAttack Then
                        displayReadColor = Color.FromArgb(saFull.A, 255, 0, 0)
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "targetlost", 0.235 * sizeMult, 0.975 * sizeMultT, 0.017, 0.029, 0, 255, 0, 0, 255)
                    End If

                    TMenu.drawText("Health", 0.175 * sizeMult, 0.943 * sizeMultT, displayReadColor, False, True, 0.295, 4)
                    Native.Function.Call(Hash.DRAW_SPRITE, "commonmenu", "shop_health_icon_a", 0.16 * sizeMult, 0.9725 * sizeMultT, 0.04, 0.07, 0, displayReadColor.R, displayReadColor.G, displayReadColor.B, displayReadColor.A)

                    ' Health uses the same tick rule against maxHealth, based on the health read
                    ' at the start of the call.
                    Dim maxArSpace = CShort(armor.maxHealth)
                    Dim currArSpace As Double = (CDbl(t1MaxHP) / maxArSpace) * 100

                    For hd_i = 1 To CInt(currArSpace) Step 10
                        TMenu.drawText("|", 0.175 * sizeMult + ((hd_i - 1) * 0.0005), 0.9725 * sizeMultT - (0.0155), displayReadColor, False, True, 0.4, 7)
                        TMenu.drawText("|", 0.175 * sizeMult + ((hd_i - 1) * 0.0005), 0.9725 * sizeMultT - (0.0055), displayReadColor, False, True, 0.4, 7)
                    Next
                Else
                    TMenu.drawText("health", 0.9469, 0.393, Color.White, True, True, 0.409, 2)

                    Dim maxArSpace As Short = CShort(armor.maxHealth)
                    Dim currArSpace As Double = (CDbl(t1MaxHP) / maxArSpace) * 100

                    For hd_i = 1 To 100 Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.416, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                    Next
                    For hd_i = 1 To CInt(currArSpace) Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.416, Color.White, False, True, 0.55, 0)
                    Next
                End If


                'SPEED TEXT
                If Not bFirstPerson Then
                    ' The speed bar compares kmhSpeed with maxSpeed, whereas the first-person
                    ' readout uses speed.Length.
                    TMenu.drawText("speed " & Round(kmhSpeed, 0), 0.9349, 0.4639, Color.White, False, True, 0.409, 2)

                    Dim maxArSpace As Short = CShort(armor.maxSpeed)
                    Dim currArSpace As Double = (kmhSpeed / maxArSpace) * 100
                    For hd_i = 1 To 100 Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.486, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                    Next
                    For hd_i = 1 To CInt(currArSpace) Step 10
                        TMenu.drawText("|", 0.9349 + ((hd_i - 1) * 0.0005), 0.486, Color.White, False, True, 0.55, 0)
                    Next
                End If


                ' The armor's own HUD icon is drawn last, over everything else, at alpha 200 with
                ' the saFull tint. It is skipped when sHUDIcon is empty.
                If armor.sHUDIcon <> "" Then THelper.drawTextureAux(".\scripts\IronmanV Files\armors\" & armor.sHUDIcon, New Vector2(0, 0), New Vector2(1, 1), 0, Color.FromArgb(200, saFull.R, saFull.G, saFull.B), 100, 0, -999, 1, noCenter)

            End If

        End Sub


    End Class

End Class
