' Once cd is loaded, drawHUD compares the user's health and armor with the values saved on the
' previous call to spot hits. A hit restarts the flash ramps, picks a side overlay from the
' attacker's direction and plays impact effects on the hit bone. State lives in fields (flash
' levels, fade alphas, hitCount, displayHeight, speedDialAngle), so each ramp or fade moves one
' step per call and the method expects to be called repeatedly. When bPlayer is set and the
' drawing checks pass, bUseOldHUD chooses between two layouts: game texture sprites drawn through
' DRAW_SPRITE plus text, or PNG files drawn through THelper.drawTextureAux. Both layouts are
' tinted with hudColor, which comes from the health flash, and both end with the armor's optional
' icon.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Private Sub drawHUD()
            ' Nothing runs until cd is loaded: no hit detection, no fades and no drawing.
            ' lastHealth and lastArmor keep their old values meanwhile, so the first call after
            ' loading compares against whatever they held before.
            If cd IsNot Nothing AndAlso cd.bLoaded Then
                ' scaleX and scaleY stay 1.0, so every sprite coordinate multiplied by them below
                ' is used as written.
                Dim scaleX As Double = 1.0
                Dim scaleY As Double = 1.0
                Dim tookDamage As Boolean = False
                Dim currentHealth As Integer = user.Health
                ' A hit is a drop of more than 1 between calls: 200 to 198 counts, while 200 to
                ' 199 or any rise does not.
                If lastHealth - currentHealth > 1 Then
                    healthFlashLevel = -0.5
                    tookDamage = True
                End If
                ' lastHealth and lastArmor are updated on every call, so each hit is measured against the
                ' previous call's value and not against the maximum.
                lastHealth = currentHealth
                ' After a hit, healthFlashLevel climbs from -0.5 by 0.025 per call and reaches 1.0 after 60
                ' calls. The flash colour clamps it at 0.25, so the HUD stays at its reddest for
                ' the first 30 of those calls.
                If healthFlashLevel < 1.0 Then
                    healthFlashLevel = healthFlashLevel + 0.025
                End If
                Dim currentArmor As Integer = user.Armor
                If lastArmor - currentArmor > 1 Then
                    ' An armour drop alone also sets tookDamage, so it plays the impact effects
                    ' and can set a direction overlay even when health is unchanged.
                    armorFlashLevel = -0.5
                    tookDamage = True
                End If
                lastArmor = currentArmor
                If armorFlashLevel < 1.0 Then
                    armorFlashLevel = armorFlashLevel + 0.025
                End If
                If tookDamage Then
                    Dim boneArg As OutputArgument = New OutputArgument()
                    ' 31086 is the bone used when the native below reports no damage bone;
                    ' otherwise the reported bone replaces it.
                    Dim boneIndex As Integer = 31086
                    ' The direction overlay needs a lastAttacker that exists. Without one, the hit
                    ' still counts and plays its effects, but no side overlay is set.
                    If THelper.Exists(lastAttacker) Then
                        ' The heading from the user toward the attacker comes from the normalised
                        ' difference of their positions, so the attacker's distance does not
                        ' change it.
                        Dim attackerHeading As Double = THelper.directionToHeading(Vector3.Normalize(lastAttacker.Position - user.Position))
                        ' The sign of the heading difference between the attacker and the camera
                        ' chooses which damage overlay flashes: damage2Alpha for damage2.png, damageAlpha for
                        ' damage.png.
                        If THelper.headingDiff(attackerHeading, GameplayCamera.Rotation.Z) > 0.0 Then
                            damage2Alpha = 1.0
                        Else
                            damageAlpha = 1.0
                        End If
                        ' lastAttacker is cleared so one hit's attacker sets the direction only once; a
                        ' later hit without a new lastAttacker shows no direction overlay.
                        lastAttacker = Nothing
                    End If
                    ' hitCount counts hits. On every sixth hit it resets to 0 and plays sparks in
                    ' place of the metal impact sounds and effect.
                    hitCount = hitCount + 1S
                    ' The bone is read before the effect branch so that both the spark and the
                    ' metal effects attach where the hit landed. It is cleared only after a
                    ' successful read.
                    If [Function].Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, New InputArgument() {user, boneArg}) Then
                        boneIndex = boneArg.GetResult(Of Integer)()
                        [Function].Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, New InputArgument() {user})
                    End If
                    If hitCount > 5 Then
                        hitCount = 0
                        ' metalFX gates only the effects. hitCount still advances and wraps while
                        ' it is off, so switching it on resumes the same six-hit cycle.
                        If armor.metalFX Then
                            ' The spark scale is 0.5 plus half of rand.NextDouble.
                            THelper.ptfx_triggerOnPedBone(user, boneIndex, "scr_fbi3_elec_sparks", "scr_fbi3", Vector3.Zero, Vector3.Zero, 0.5 + rand.NextDouble * 0.5)
                        End If
                    Else
                        If armor.metalFX Then
                            ' Hits 1 to 5 of each cycle play one sound, then a 1.2-scale particle
                            ' effect on the hit bone, then two more sounds, all on the user.
                            THelper.playSoundFromEntity(-1, "Lock_Damage", user, "JWL_PREP_2A_SOUNDS")
                            THelper.ptfx_triggerOnPedBone(user, boneIndex, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.2)
                            THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", user, "")
                            THelper.playSoundFromEntity(-1, "CRASH", user, "PAPARAZZO_03A")
                        End If
                    End If
                End If
                ' Everything above runs whether or not the HUD is drawn, so the flash levels,
                ' hitCount and direction alphas keep updating when bPlayer is False.
                If bPlayer Then
                    ' Drawing also needs bDrawHUDCustomScript and a False result from the native
                    ' named by the numeric hash; if either check fails, nothing is drawn this
                    ' call.
                    If bDrawHUDCustomScript AndAlso Not [Function].Call(Of Boolean)(CType(1549119181875577954L, Hash)) Then
                        ' healthFlash lies between 0.25 and 1.0. hudColor keeps red at 255 and
                        ' scales green and blue by it, so 0.25 gives (255, 64, 64) after CInt
                        ' rounds 63.75, and 1.0 gives white. Sprites and tinted images below use
                        ' this colour unless they pass their own.
                        Dim healthFlash As Double = System.Math.Max(0.25, healthFlashLevel)
                        Dim hudColor As Color = Color.FromArgb(255, 255, CInt(255.0 * healthFlash), CInt(255.0 * healthFlash))
                        ' Below a quarter of max health, healthFlashLevel is reset to -0.5 each time it passes
                        ' 0.9. The red flash and warning overlay then repeat about every 57 calls
                        ' for as long as health stays low.
                        If user.Health < armor.maxHealth * 0.25 Then
                            If healthFlashLevel > 0.9 Then
                                healthFlashLevel = -0.5
                            End If
                            ' The warning overlay's alpha is 200 times healthFlash, so it follows
                            ' the red pulse: alpha 50 at the floor, growing brighter as the ramp
                            ' climbs.
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(200.0 * healthFlash), 255, 255, 255), 100S, 0S, 0S, 1.0)
                        End If
                        ' The image layout draws full-screen PNGs from the scripts folder. Each
                        ' uses position (0, 0) and size (1, 1), so the artwork itself places each
                        ' element.
                        If Not bUseOldHUD Then
                            If bHeadCamActive Then
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\first_person_extra.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, -999S, 1.0)
                            End If
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\background.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, -999S, 1.0)
                            ' With a target in reach, the indicator is drawn at alpha 150 with the
                            ' distance beside it; otherwise it is drawn at alpha 50 with no
                            ' number.
                            If bTargetInReach Then
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\target_ind.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                ' getTarget is called only in this branch. Math.Round with 0
                                ' digits rounds halves to even, so a distance of 12.5 shows as 12.
                                Dim targetPos As Vector3 = getTarget().Position
                                TMenu.drawText(CStr(System.Math.Round(CDbl(targetPos.DistanceTo(user.Position)), 0)), 0.197, 0.961, Color.White, False, True, 0.409, 2)
                            Else
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\target_ind.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(50, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            End If
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\heading.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            If bHovering Then
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\comunic.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                ' The distance to vHoverPosition is shown only while bHovering is set.
                                TMenu.drawText(CStr(System.Math.Round(CDbl(vHoverPosition.DistanceTo(user.Position)), 0)), 0.387, 0.961, Color.White, False, True, 0.409, 2)
                            Else
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\comunic.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(50, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            End If
                            ' elapsed is measured on the system clock, so this pulse window is
                            ' wall time, unlike the other fades, which count calls.
                            Dim elapsed As TimeSpan = Now.Subtract(timerSpeechJarvis)
                            ' For 3 seconds after timerSpeechJarvis, diagAlpha is set back to 1.0 each time it fades
                            ' below 0.3. This makes the diag overlay pulse instead of fading once.
                            If elapsed.TotalMilliseconds < 3000.0 Then
                                If diagAlpha < 0.3 Then
                                    diagAlpha = 1.0
                                End If
                            End If
                            ' diag.png takes hudColor's RGB, so it reddens with the health flash,
                            ' and its alpha is 200 times diagAlpha.
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\diag.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(200.0 * diagAlpha), hudColor.R, hudColor.G, hudColor.B), 100S, 0S, 0S, 1.0)
                            ' diagAlpha loses 0.1 per call and is clamped at 0.25, so the diag overlay
                            ' never drops below alpha 50 (200 x 0.25).
                            If diagAlpha > 0.25 Then
                                ' From 1.0, diagAlpha steps through 0.9, 0.8 and so on down to
                                ' about 0.3. The next step lands near 0.2 and is clamped to 0.25.
                                ' Inside the 3-second window, the following call sees 0.25 < 0.3
                                ' and jumps back to 1.0.
                                diagAlpha = diagAlpha - 0.1
                                If diagAlpha < 0.25 Then
                                    diagAlpha = 0.25
                                End If
                            End If
                            ' A dim flight_mode image is always laid down first; the branch below
                            ' draws its own image over it.
                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(25, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            If bFlying Then
                                ' While flying, bHighSpeedAttach swaps flight_mode for
                                ' flight_speed; both are drawn at alpha 150.
                                If bHighSpeedAttach Then
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_speed.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                Else
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                End If
                            Else
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\flight_mode.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(25, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            End If
                            ' damage2Alpha and damageAlpha lose 0.1 per call, so each direction overlay lasts about
                            ' 10 calls. jarvisSpeech(1) is called on every one of those calls.
                            If damage2Alpha > 0.0 Then
                                ' The side image's alpha is 100 times the fade value and the
                                ' warning's is 200 times it, so both start at 100 and 200 and fall
                                ' together. These fades run only in this branch: while bUseOldHUD
                                ' is set or the HUD is not drawn, damageAlpha and damage2Alpha
                                ' stay where the hit left them. Hits from both sides can leave
                                ' both overlays active at once.
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\damage2.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(100.0 * damage2Alpha), 255, 255, 255), 100S, 0S, 0S, 1.0)
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(200.0 * damage2Alpha), 255, 255, 255), 100S, 0S, 0S, 1.0)
                                damage2Alpha = damage2Alpha - 0.1
                                jarvisSpeech(1)
                            End If
                            If damageAlpha > 0.0 Then
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\damage.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(100.0 * damageAlpha), 255, 255, 255), 100S, 0S, 0S, 1.0)
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\warning.png", New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(CInt(200.0 * damageAlpha), 255, 255, 255), 100S, 0S, 0S, 1.0)
                                damageAlpha = damageAlpha - 0.1
                                jarvisSpeech(1)
                            End If
                        End If
                        ' The reticle is skipped while bLookBehind is set, even when
                        ' bDrawCrosshair is on.
                        If bDrawCrosshair AndAlso Not bLookBehind Then
                            If bUseOldHUD Then
                                ' The sprite reticle is tinted with hudColor. A red medal at alpha
                                ' 100 is added on top when a target is in reach.
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"darts", "dart_reticules", vCrosshairPosition.X, vCrosshairPosition.Y, 0.02, 0.035, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                If bTargetInReach Then
                                    [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"commonmenu", "common_medal", vCrosshairPosition.X, vCrosshairPosition.Y, 0.015, 0.03, 0, 255, 0, 0, 100})
                                End If
                            Else
                                If bTargetInReach Then
                                    ' The reticle is centred on vCrosshairPosition. It is drawn brighter with a
                                    ' second overlay when there is a target, and dim (alpha 75)
                                    ' when there is not.
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5F, 0.5F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0, New Vector2(0.5F, 0.5F))
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair_ts.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5F, 0.5F), 0.0, Color.FromArgb(255, 255, 255, 255), 100S, 0S, 0S, 1.0, New Vector2(0.5F, 0.5F))
                                Else
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crosshair.png", New Vector2(vCrosshairPosition.X, vCrosshairPosition.Y), New Vector2(0.5F, 0.5F), 0.0, Color.FromArgb(75, 255, 255, 255), 100S, 0S, 0S, 1.0, New Vector2(0.5F, 0.5F))
                                End If
                            End If
                        End If
                        If bUseOldHUD Then
                            ' In the sprite layout, a gradient and a horizontal scale near the
                            ' bottom centre carry the heading arrow drawn next.
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"heisthud", "main_gradient", 0.5, 0.965 * scaleY, 0.3, 0.15, 180.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hud_horiz", 0.5, 0.97 * scaleY, 0.3, 0.05, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            Dim userHeading As Double = THelper.directionToHeading(THelper.RotationToDirection(user.Rotation))
                            ' The arrow moves 0.13875 of screen width per 180 degrees of heading,
                            ' starting from x 0.50025: a heading of 90 gives headingFrac 0.5 and x
                            ' = 0.569625.
                            Dim headingFrac As Double = userHeading / 180.0
                            Dim arrowRange As Double = 0.13875
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hudarrow", 0.50025 + arrowRange * headingFrac, 0.955 * scaleY, 0.01, 0.03, 180.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                        End If
                        ' The height and speed gauges are hidden while bDashAttack is set.
                        ' displayHeight is not updated then either, so afterwards it resumes
                        ' smoothing from its last value.
                        If Not bDashAttack Then
                            ' offsetY lifts every sprite-gauge element by 0.05 of screen height.
                            Dim offsetY As Double = 0.05
                            If bUseOldHUD Then
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"heisthud", "main_gradient", 0.021 * scaleX, 0.478 - offsetY, 0.09, 0.52, -90.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hud_vert", 0.02 * scaleX, 0.5 - offsetY, 0.03, 0.4, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hudarrow", 0.012 * scaleX, 0.29 - offsetY, 0.02, 0.035, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hudarrow", 0.012 * scaleX, 0.71 - offsetY, 0.02, 0.035, 180.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            End If
                            Dim minHeight As Single = 0.0F
                            Dim userZ As Single = user.Position.Z
                            ' The ground probe starts 2 units above the camera. Height is the
                            ' user's Z minus the ground Z found there, floored at 0: a user at 150
                            ' over ground at 30 gives 120.
                            Dim probePos As Vector3 = GameplayCamera.Position + Vector3.WorldUp * 2.0F
                            Dim heightAboveGround As Double = System.Math.Max(minHeight, userZ - THelper.getGroundPos(probePos).Z)
                            ' displayHeight moves 10% of the way toward the new height on each call. From 0
                            ' with a true height of 100 it reads 10, then 19, then 27.1, which
                            ' smooths out jumps in the ground probe.
                            displayHeight = displayHeight + (heightAboveGround - displayHeight) * 0.1
                            If bUseOldHUD Then
                                ' Below 400 the marker rises with height: 200 gives heightFrac 0.5
                                ' and an arrow y of 0.687 - 0.1985 - 0.05 = 0.4385. The Max floors
                                ' pin it to the top of the scale once heightFrac passes about
                                ' 0.95, and at 400 or more the fixed top positions are used.
                                If displayHeight < 400.0 Then
                                    Dim heightFrac As Double = displayHeight / 400.0
                                    Dim scaleRange As Double = 0.397
                                    [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hudarrow", 0.005 * scaleX, System.Math.Max(0.31, 0.687 - scaleRange * heightFrac) - offsetY, 0.012, 0.02, 90.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                    TMenu.drawText("_______", 0.0058 * scaleX, System.Math.Max(0.29, 0.666 - scaleRange * heightFrac) - offsetY, hudColor, False, True, 0.35, 4)
                                    TMenu.drawText(CStr(System.Math.Round(displayHeight, 0)), 0.034 * scaleX, System.Math.Max(0.3, 0.673 - scaleRange * heightFrac) - offsetY, hudColor, False, True, 0.35, 4)
                                Else
                                    [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hudarrow", 0.005 * scaleX, 0.31 - offsetY, 0.012, 0.02, 90.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                    TMenu.drawText("_______", 0.0058 * scaleX, 0.29 - offsetY, hudColor, False, True, 0.35, 4)
                                    TMenu.drawText(CStr(System.Math.Round(displayHeight, 0)), 0.034 * scaleX, 0.3 - offsetY, hudColor, False, True, 0.35, 4)
                                End If
                                ' The sprite speed readout uses the length of speed. The dial
                                ' turns 45 degrees per call times speed/maxSpeed, so half of
                                ' maxSpeed spins it 22.5 degrees each call and standing still
                                ' freezes it.
                                Dim currentSpeed As Double = speed.Length()
                                Dim speedFrac As Double = currentSpeed / armor.maxSpeed
                                speedDialAngle = speedDialAngle + 45.0 * speedFrac
                                ' The angle wraps only above 360, so a value of exactly 360 is
                                ' kept until the next step.
                                If speedDialAngle > 360.0 Then
                                    speedDialAngle = speedDialAngle Mod 360.0
                                End If
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "hud_dest", 0.012 * scaleX, 0.24 - offsetY, 0.019, 0.031, speedDialAngle, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                TMenu.drawText(CStr(System.Math.Round(currentSpeed, 0)), 0.0199 * scaleX, 0.229 - offsetY, hudColor, False, True, 0.35, 4)
                            Else
                                TMenu.drawText("height " & CStr(System.Math.Round(displayHeight, 0)), 0.9349, 0.53, Color.White, False, True, 0.409, 2)
                                ' Ten dim track marks at tick 1, 11, ..., 91 span x offsets 0 to
                                ' 0.045; the height marks below are drawn over the same track.
                                Dim tick As Short = 1S
                                While tick <= 100S
                                    TMenu.drawText("|", 0.9349 + CDbl(tick - 1S) * 0.0005, 0.553, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                                    tick = tick + 10S
                                End While
                                ' A mark each 20 of height, at 0.0005 per percent of 400 as on the other bars.
                                For mark As Integer = 0 To CInt(System.Math.Min(400.0, displayHeight)) Step 20
                                    ' A displayHeight of 100 gives six marks, at 0, 20, ..., 100,
                                    ' the last at offset 0.0125. At 400 or more, 21 marks reach
                                    ' offset 0.05.
                                    TMenu.drawText("|", 0.9349 + CDbl(mark) * 0.000125, 0.553, Color.White, False, True, 0.55, 0)
                                Next
                            End If
                        End If
                        If bUseOldHUD Then
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"heisthud", "main_gradient", 0.196 * scaleX, 0.924 * scaleY, 0.2, 0.2, -90.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            ' Any gunMode other than the named ones falls to the schyster sprite.
                            ' handRep and handRep2x share the safe icon here and are told apart
                            ' only by the x2 label.
                            If gunMode = TGunMode.machineGun Then
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"commonmenu", "shop_ammo_icon_a", 0.16 * scaleX, 0.8525 * scaleY, 0.038, 0.073, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            ElseIf gunMode = TGunMode.darts Then
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"commonmenu", "mp_specitem_heroin", 0.16 * scaleX, 0.85 * scaleY, 0.02, 0.038, 45.0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            ElseIf gunMode = TGunMode.missiles Then
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"timerbars", "rockets", 0.16 * scaleX, 0.855 * scaleY, 0.028, 0.059, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                            Else
                                If gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x Then
                                    [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"mpinventory", "mp_specitem_safe", 0.16 * scaleX, 0.852 * scaleY, 0.027, 0.053, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                Else
                                    [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"mpcarhud", "schyster", 0.16 * scaleX, 0.852 * scaleY, 0.027, 0.0525, 0, CInt(hudColor.R), CInt(hudColor.G), CInt(hudColor.B), CInt(hudColor.A)})
                                End If
                            End If
                            TMenu.drawText(getGunModeStr(), 0.175 * scaleX, 0.841 * scaleY, hudColor, False, True, 0.4, 4)
                            ' The x2 label appears only when not flying, so in flight handRep2x
                            ' looks the same as handRep in this layout.
                            If Not bFlying AndAlso gunMode = TGunMode.handRep2x Then
                                TMenu.drawText("x2", 0.16 * scaleX, 0.844 * scaleY, hudColor, False, True, 0.45, 4)
                            End If
                        Else
                            ' The image layout gives each tested mode its own icon at (0.894,
                            ' 0.586); any other mode falls through to crep.png.
                            TMenu.drawText(getGunModeStr(), 0.932, 0.5939, Color.White, False, True, 0.2879, 2)
                            If gunMode = TGunMode.machineGun Then
                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\machinegun.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                            Else
                                If gunMode = TGunMode.darts Then
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\darts.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                Else
                                    If gunMode = TGunMode.missiles Then
                                        THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\rockets.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                    Else
                                        If gunMode = TGunMode.handRep Then
                                            THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\hrep.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                        Else
                                            If gunMode = TGunMode.handRep2x Then
                                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\threp.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                            Else
                                                THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\crep.png", New Vector2(0.894F, 0.586F), New Vector2(0.1429F, 0.1429F), 0.0, Color.FromArgb(150, 255, 255, 255), 100S, 0S, 0S, 1.0)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If bUseOldHUD Then
                            ' The armour label and bar flash on armour hits through armorFlashLevel,
                            ' independently of the health flash that tints the rest of the HUD.
                            Dim armorFlash As Double = System.Math.Max(0.25, armorFlashLevel)
                            Dim barColor As Color = Color.FromArgb(255, 255, CInt(255.0 * armorFlash), CInt(255.0 * armorFlash))
                            TMenu.drawText("Armor", 0.175 * scaleX, 0.883 * scaleY, barColor, False, True, 0.295, 4)
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"commonmenu", "shop_armour_icon_a", 0.16 * scaleX, 0.9125 * scaleY, 0.04, 0.07, 0, CInt(barColor.R), CInt(barColor.G), CInt(barColor.B), CInt(barColor.A)})
                            Dim maxArmor As Short = armor.maxArmor
                            ' armorPercent uses currentArmor read at the start of the call. The
                            ' loop draws one mark per 10 percent: 150 of 200 is 75, so marks at 1,
                            ' 11, ..., 71 make 8. At 0.5 percent or less, CShort gives 0 and no
                            ' mark is drawn.
                            Dim armorPercent As Double = CDbl(currentArmor) / CDbl(maxArmor) * 100.0
                            For bar As Short = 1S To CShort(armorPercent) Step 10S
                                ' Each mark is drawn twice, at y 0.897 and 0.907, to form a
                                ' two-row bar.
                                TMenu.drawText("|", 0.175 * scaleX + CDbl(bar - 1S) * 0.0005, 0.897 * scaleY, barColor, False, True, 0.4, 7)
                                TMenu.drawText("|", 0.175 * scaleX + CDbl(bar - 1S) * 0.0005, 0.907 * scaleY, barColor, False, True, 0.4, 7)
                            Next
                        Else
                            TMenu.drawText("armor", 0.9469, 0.32, Color.White, True, True, 0.409, 2)
                            Dim maxArmor As Short = armor.maxArmor
                            Dim armorPercent As Double = CDbl(currentArmor) / CDbl(maxArmor) * 100.0
                            ' The image layout lays down ten dim marks first, then white marks at
                            ' the same x positions for the filled part, so the white covers the
                            ' track up to the current percentage.
                            Dim tick As Short = 1S
                            While tick <= 100S
                                TMenu.drawText("|", 0.9349 + CDbl(tick - 1S) * 0.0005, 0.347, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                                tick = tick + 10S
                            End While
                            For bar As Short = 1S To CShort(armorPercent) Step 10S
                                TMenu.drawText("|", 0.9349 + CDbl(bar - 1S) * 0.0005, 0.347, Color.White, False, True, 0.55, 0)
                            Next
                        End If
                        If bUseOldHUD Then
                            Dim barColor As Color = hudColor
                            ' bLowHealth is a separate flag from the quarter-health check above;
                            ' this branch reads only the flag.
                            If bLowHealth Then
                                ' When bLowHealth is set, the health label, icon and bars turn red,
                                ' keeping the HUD's alpha, and the targetlost icon is shown.
                                barColor = Color.FromArgb(hudColor.A, 255, 0, 0)
                                [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"helicopterhud", "targetlost", 0.235 * scaleX, 0.975 * scaleY, 0.017, 0.029, 0, 255, 0, 0, 255})
                            End If
                            TMenu.drawText("Health", 0.175 * scaleX, 0.943 * scaleY, barColor, False, True, 0.295, 4)
                            [Function].Call(Hash.DRAW_SPRITE, New InputArgument() {"commonmenu", "shop_health_icon_a", 0.16 * scaleX, 0.9725 * scaleY, 0.04, 0.07, 0, CInt(barColor.R), CInt(barColor.G), CInt(barColor.B), CInt(barColor.A)})
                            Dim maxHealth As Short = armor.maxHealth
                            ' Health follows the same mark rule as armour: 64 of 200 is 32
                            ' percent, giving marks at 1, 11, 21 and 31.
                            Dim healthPercent As Double = CDbl(currentHealth) / CDbl(maxHealth) * 100.0
                            For bar As Short = 1S To CShort(healthPercent) Step 10S
                                TMenu.drawText("|", 0.175 * scaleX + CDbl(bar - 1S) * 0.0005, 0.9725 * scaleY - 0.0155, barColor, False, True, 0.4, 7)
                                TMenu.drawText("|", 0.175 * scaleX + CDbl(bar - 1S) * 0.0005, 0.9725 * scaleY - 0.0055, barColor, False, True, 0.4, 7)
                            Next
                        Else
                            TMenu.drawText("health", 0.9469, 0.393, Color.White, True, True, 0.409, 2)
                            Dim maxHealth As Short = armor.maxHealth
                            Dim healthPercent As Double = CDbl(currentHealth) / CDbl(maxHealth) * 100.0
                            Dim tick As Short = 1S
                            While tick <= 100S
                                TMenu.drawText("|", 0.9349 + CDbl(tick - 1S) * 0.0005, 0.416, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                                tick = tick + 10S
                            End While
                            For bar As Short = 1S To CShort(healthPercent) Step 10S
                                TMenu.drawText("|", 0.9349 + CDbl(bar - 1S) * 0.0005, 0.416, Color.White, False, True, 0.55, 0)
                            Next
                        End If
                        If Not bUseOldHUD Then
                            TMenu.drawText("speed " & CStr(System.Math.Round(displaySpeed, 0)), 0.9349, 0.4639, Color.White, False, True, 0.409, 2)
                            Dim maxSpeed As Short = armor.maxSpeed
                            ' The image layout shows displaySpeed here, while the sprite layout shows the
                            ' length of speed.
                            Dim speedPercent As Double = displaySpeed / CDbl(maxSpeed) * 100.0
                            Dim tick As Short = 1S
                            While tick <= 100S
                                TMenu.drawText("|", 0.9349 + CDbl(tick - 1S) * 0.0005, 0.486, Color.FromArgb(100, 255, 255, 255), False, True, 0.55, 0)
                                tick = tick + 10S
                            End While
                            ' As on the other image bars, the fill adds one white mark per 10
                            ' percent over the dim track, so a speedPercent of 45 gives five
                            ' marks.
                            For bar As Short = 1S To CShort(speedPercent) Step 10S
                                TMenu.drawText("|", 0.9349 + CDbl(bar - 1S) * 0.0005, 0.486, Color.White, False, True, 0.55, 0)
                            Next
                        End If
                        ' If sHUDIcon names a file, the armor's icon is drawn last in both
                        ' layouts: full screen from the armors folder, tinted with hudColor's RGB
                        ' at alpha 200.
                        If armor.sHUDIcon <> "" Then
                            THelper.drawTextureAux(".\scripts\IronmanV Files\armors\" & armor.sHUDIcon, New Vector2(0F, 0F), New Vector2(1F, 1F), 0.0, Color.FromArgb(200, hudColor.R, hudColor.G, hudColor.B), 100S, 0S, -999S, 1.0)
                        End If
                    End If
                End If
            End If
        End Sub

    End Class

End Class
