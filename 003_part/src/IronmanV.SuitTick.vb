Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Public Sub tick()
            ' tickCounter wraps after passing 1000, and the "tickCounter Mod N = 0" checks below fire only on ticks
            ' where tickCounter lands exactly on a multiple, so how often they run depends on the step delayDefault.
            tickCounter += delayDefault
            If tickCounter > 1000 Then tickCounter = 0
            ' While armor is equipped and isUserValid() returns False, the whole tick is skipped.
            If bArmorEquipped AndAlso Not isUserValid() Then
            Else
                If bPlayer AndAlso bArmorEquipped Then Native.Function.Call(CType(&HDE2EF5DA284CC8DFUL, Hash))
                dashAttackTick()
                handleMinigun()
                If tickCounter Mod 500 = 0 Then
                    If THelper.Exists(armor.handObject) Then
                        armor.handObject.IsVisible = False
                        If THelper.Exists(liftedEntity) Then liftedEntity.IsVisible = True
                    End If
                End If
                For Each v In meleeAttacks
                    v.tick()
                Next
                ' This runs backwards so that RemoveAt does not shift an unvisited entry into the
                ' current index.
                For i As Short = victimList.Count - 1 To 0 Step -1
                    victimList(i).tick()
                    If victimList(i).bDone Then victimList.RemoveAt(i)
                Next
                ' An exception from one missile is swallowed so the remaining missiles still tick
                ' this frame.
                For i As Short = 0 To missileList.Count - 1
                    Try
                        missileList(i).tick()
                    Catch
                    End Try
                Next
                applyNightVision(False)
                ' If the player character was swapped, rebind to the new ped and tear down flight
                ' and armor so no state carries over from the old ped.
                If bPlayer AndAlso user <> Game.Player.Character Then
                    resetUser(Game.Player.Character)
                    If bFlying Then toggleFlight(True)
                    If bArmorEquipped Then
                        toggleArmor(False, True)
                        toggleNightVision()
                    End If
                    bHSA_paused = False
                    bHighSpeedAttach = False
                End If
                ' bAliveGrace keeps the user counted as alive for a grace period. With getTimeCoef() = 1 it
                ' ends 1000 ms after timerAliveGrace.
                Dim flag As Boolean = user.IsAlive OrElse user.Health > 0 OrElse bAliveGrace
                If bAliveGrace Then bAliveGrace = Now.Subtract(timerAliveGrace).TotalMilliseconds < 1000 * THelper.getTimeCoef()
                If Not flag OrElse Native.Function.Call(Of Boolean)(CType(&H90A09F3A45FED688UL, Hash), user) Then
                    If bArmorEquipped Then
                        toggleArmor(False, True)
                        bHSA_paused = False
                        bHighSpeedAttach = False
                        toggleNightVision()
                        If bPlayer Then
                            Game.Player.Character.Kill()
                        Else
                            If THelper.Exists(user) Then user.Kill()
                        End If
                    End If
                    If bPlayer Then deactivateCam()
                End If
                bUserAlive = flag
                If Not bUserAlive AndAlso bFlying Then toggleFlight(True)
                ' Refreshing timerLastAttack here keeps bAttackInProgress true for the whole beam, and for up
                ' to 600 + 250 = 850 ms after timerMissileArmed when the time coefficient is 1.
                If bLaserBeamInProgress OrElse Now.Subtract(timerMissileArmed).TotalMilliseconds < 600 * THelper.getTimeCoef() Then
                    timerLastAttack = Now
                End If
                bAttackInProgress = Now.Subtract(timerLastAttack).TotalMilliseconds < 250 * THelper.getTimeCoef()
                If bAttackInProgress AndAlso bLaserBeamInProgress AndAlso Not bFlying Then
                    ' On the ground the user is turned to face the beam target. In flight the
                    ' rotation code below sets the heading.
                    Dim heading As Double = THelper.directionToHeading(Vector3.Normalize(laserBeamTarget - user.Position))
                    setUserHeading(heading)
                End If
                launchPreparedMissiles()
                ' bClearAttackAnims is an Object. CBool turns Nothing into False.
                If CBool(bClearAttackAnims) AndAlso (Not bAttackInProgress) Then
                    bClearAttackAnims = False
                    releaseAttackAnim()
                End If
                If bArmorEquipped Then
                    updateLiftedEntity()
                    lampPoleTick()
                    updateStepSounds()
                    pushTouchingVehicles()
                    ' Low health means below 30% of maxHealth, for example below 300 when
                    ' maxHealth is 1000.
                    bLowHealth = user.Health < armor.maxHealth * 0.3R
                    If bLowHealth Then
                        If Not bLowHealthSound Then
                            ' lowHealthSoundID = -1 means no sound ID yet. bLowHealthSound is set only when an ID above 0 was
                            ' obtained, so a failed attempt is retried on the next tick.
                            If lowHealthSoundID = -1 Then lowHealthSoundID = THelper.getSoundID(lowHealthSoundID)
                            bLowHealthSound = lowHealthSoundID > 0
                            If lowHealthSoundID > 0 Then THelper.playSoundFromEntity(lowHealthSoundID, "Missile_Warning_Sound", user, "EXILE_2_SOUNDS")
                        End If
                    ElseIf bLowHealthSound Then
                        ' This runs only once per low-health episode, when health rises back over
                        ' the threshold.
                        bLowHealthSound = False
                        Native.Function.Call(CType(&HA3B0C41BA5CC0BB5UL, Hash), lowHealthSoundID)
                    End If
                    If Not bCrashed AndAlso Not bFlying Then Native.Function.Call(CType(&HB8BEC0CA6F0EDB0FUL, Hash), user)
                End If
                If bArmorEquipped AndAlso bUserAlive Then
                    If bPlayer AndAlso Native.Function.Call(Of Boolean)(CType(&H388A47C51ABDAC8EUL, Hash), Game.Player) Then
                        toggleArmor(False, True)
                        toggleNightVision()
                        THelper.clearHeavyEnemy()
                        Return
                    End If
                    boostSprint()
                    Try
                        drawHUD()
                    Catch
                    End Try
                    bCamInsideHead = (bPlayer AndAlso GameplayCamera.Position.DistanceTo(user.Position) < 1.0F AndAlso THelper.getDistance2D(GameplayCamera.Position, user.Position) < 1.0R)
                    ' Health regenerates by healthRegenAmount per trigger, but only while below 90% of
                    ' maxHealth.
                    If tickCounter Mod 100 = 0 AndAlso user.Health < armor.maxHealth * 0.9R Then user.Health += healthRegenAmount
                    If tickCounter Mod 200 = 0 Then
                        If Not armor.ignoreWater AndAlso bFlying AndAlso flightEntity.IsInWater Then toggleFlight(True)
                        If user.Armor < 100 Then
                            ' When Armor sits more than 1 below lastArmor, the ped takes 25 damage on
                            ' each 200-step trigger.
                            If lastArmor - user.Armor > 1 Then THelper.damagePed(user, 25, 1)
                            ' Regeneration scales with the current armor, with a floor of 0.1.
                            ' Example: Armor 50 and armorRegenCoef = 1 add 0.5 per trigger, so 1 point is
                            ' added every second trigger. Once armorRegenAccum reaches 1 it is rounded into
                            ' Armor and any fraction is dropped.
                            armorRegenAccum += System.Math.Max(0.1R, CDbl(user.Armor) / 100) * armorRegenCoef
                            If armorRegenAccum >= 1.0R Then
                                user.Armor = CInt(user.Armor + armorRegenAccum)
                                armorRegenAccum = 0.0R
                            End If
                        End If
                    End If
                    If armor.bResetCompVariation AndAlso tickCounter Mod 100 = 0 Then
                        For compID As Short = 0 To armor.compVarList.Count - 1
                            Native.Function.Call(CType(&H262B14F48D29DE80UL, Hash), user, CInt(compID), armor.compVarList.Item(compID), 0, 1)
                        Next
                    End If
                    updateLaserBeam()
                    If tickCounter Mod 500 = 0 Then
                        If armor.isArmorParts() AndAlso armor.MustChangeModel() Then Native.Function.Call(CType(&HAF8A94EDE7712BEFUL, Hash), user, animDictTakeOff.dict, 1.0R)
                        If user.Weapons.Current.Hash <> WeaponHash.Unarmed Then user.Weapons.Select(user.Weapons(WeaponHash.Unarmed))
                        If bAttackInProgress Then
                            Native.Function.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 0)
                        Else
                            Native.Function.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                        End If
                        If bPlayer Then Native.Function.Call(CType(&HD465A8599DFF6814UL, Hash), Game.Player, False)
                        ' For 2000 ms after timerNoRagdoll the user cannot ragdoll. This window is not scaled
                        ' by getTimeCoef().
                        If Now.Subtract(timerNoRagdoll).TotalMilliseconds > 2000.0R Then
                            user.CanRagdoll = Not armor.bCanLiftEntities
                        Else
                            user.CanRagdoll = False
                        End If
                        THelper.setEntityProofs(user, False, True, True, armor.bCanLiftEntities, True, False, False, False)
                        Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), user)
                        Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), flightEntity)
                        Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), flightObj2)
                        If THelper.Exists(helmetProp) Then Native.Function.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), helmetProp)
                        If THelper.Exists(helmetProp) Then helmetProp.IsVisible = (Not bCamInsideHead)
                        If armor.metalFX Then Native.Function.Call(CType(&H8FE22675A5A45817UL, Hash), user)
                    End If
                    Dim msSinceExplosion As Double = Now.Subtract(timerLaserBeamStart).TotalMilliseconds
                    ' A knockdown needs three things: at least 2000 ms (time-scaled) since timerNoRagdoll, a
                    ' real explosion within 10 units, and more than laserBeamDuration + 1000 ms since timerLaserBeamStart.
                    ' An already ragdolled user is not knocked down again.
                    If Now.Subtract(timerNoRagdoll).TotalMilliseconds >= 2000.0R * THelper.getTimeCoef() AndAlso THelper.realExplosionInArea(user.Position, 10.0R) AndAlso msSinceExplosion > (laserBeamDuration + 1000) * THelper.getTimeCoef() AndAlso Not user.IsRagdoll Then
                        If bFlying Then toggleFlight(True)
                        If Not user.IsRagdoll Then THelper.setPedToRagdoll(user, 500, 500, 3, False, False, False)
                        ' By operator precedence, only the east component is multiplied by the FPS
                        ' coefficient.
                        user.ApplyForce(Vector3.WorldUp * 2.0F, Vector3.WorldNorth * 5.0F + Vector3.WorldEast * 5.0F * CSng(THelper.getFPSCoef()))
                        THelper.damagePed(user, 100, 1)
                    End If
                End If
                If bUserAlive Then
                    If bFlying AndAlso THelper.Exists(flightEntity) Then
                        speed = flightEntity.Velocity
                        fwdSpeed = speed
                        ' Unless bHighSpeedAttach is set, fwdSpeed is horizontal only.
                        If Not bHighSpeedAttach Then fwdSpeed.Z = 0.0F
                        Dim vector As Vector3 = flightEntity.Rotation
                        If bPlayer Then vector = GameplayCamera.Rotation
                        If Not bLookBehind Then flightDirection = THelper.RotationToDirection(vector)
                    Else
                        speed = user.Velocity
                    End If
                End If
                ' These are exponential smoothing steps closing 10% of the gap each tick. Example:
                ' from 0 at speed 20, the values go to 2 and then 3.8.
                lastSpeed += (speed.Length() - lastSpeed) * 0.1R
                displaySpeed += (speed.Length() - displaySpeed) * 0.1R
                toggleFx()
                checkCrash()
                If bFlying Then
                    If bLandingCleanupDone Then bLandingCleanupDone = False
                    If tickCounter Mod 500 = 0 Then
                        If Native.Function.Call(Of Boolean)(CType(&H8DECB02F88F428BCUL, Hash), user, THelper.parachuteHash()) Then
                            bParachuteRemoved = True
                            Native.Function.Call(CType(&H4899CB088EDF59B8UL, Hash), user, THelper.parachuteHash())
                        End If
                        ' Shake amplitude is 1% of speed, capped at 1.5. Speed 100 gives 1.0, and
                        ' speed 200 or more gives 1.5.
                        GameplayCamera.Shake(CameraShake.SkyDiving, CSng(System.Math.Min(speed.Length() * 0.01R, 1.5R)))
                        Native.Function.Call(CType(&H4A4722448F18EEF5UL, Hash), flightEntity, False)
                        Native.Function.Call(CType(&HE46A3FCBDE2A1B1UL, Hash), flightEntity, armor.maxSpeed)
                        If THelper.Exists(flightObj) Then
                            flightObj.IsVisible = False
                            user.IsVisible = True
                            If armor.bHidePlayerChar Then
                                user.IsVisible = False
                                Native.Function.Call(CType(&H44A0870B7E92D7C0UL, Hash), user, 0, 0)
                                armor.keepPartsVisisble()
                            End If
                            armor.keepPartsVisisble()
                            hideMissiles()
                            If THelper.Exists(helmetProp) Then helmetProp.IsVisible = (Not bCamInsideHead)
                            If THelper.Exists(flightObj2) Then flightObj2.IsVisible = False
                            If THelper.Exists(armor.handObject) Then
                                armor.handObject.IsVisible = False
                                If THelper.Exists(liftedEntity) Then liftedEntity.IsVisible = True
                            End If
                        End If
                    End If
                    Dim vector2 As Vector3 = GameplayCamera.Rotation
                    ' When the camera must not drive the suit, the last cached rotation lastFlightRotation is
                    ' reused. Otherwise the cache is refreshed from the camera.
                    If bLookBehind OrElse Not bPlayer OrElse bDashAttack OrElse bPickupAnim Then
                        vector2 = lastFlightRotation
                    Else
                        lastFlightRotation = vector2
                    End If
                    If bPlayer AndAlso bHighSpeedAttach Then vector2.X += 20.0F
                    ' Pitch drops 0.75 per unit of forward speed. Example: speed 20 lowers X by
                    ' 15.
                    If bHSA_paused Then vector2.X = CSng(vector2.X - fwdSpeed.Length() * 0.75R)
                    If bHSA_paused Then
                        lastLevelTime = Now
                    Else
                        ' Roll moves 90% of the way toward smoothedTurnRate each tick.
                        vector2.Y = CSng(vector2.Y + (smoothedTurnRate - vector2.Y) * 0.9R)
                        ' lastLeftTime or lastRightTime is stamped only after the bank has exceeded 10 degrees for over
                        ' 100 ms, because lastLevelTime is reset whenever the roll is near level.
                        If vector2.Y < -10.0F AndAlso System.Math.Abs(smoothedTurnRate) > 10.0R Then
                            If Now.Subtract(lastLevelTime).TotalMilliseconds > 100.0R Then lastLeftTime = Now
                        ElseIf vector2.Y > 10.0F AndAlso System.Math.Abs(smoothedTurnRate) > 10.0R Then
                            If Now.Subtract(lastLevelTime).TotalMilliseconds > 100.0R Then lastRightTime = Now
                        Else
                            lastLevelTime = Now
                        End If
                    End If
                    ' The offset attackYawOffset eases to -15 at 0.5 per tick during an attack without a
                    ' minigun, which takes 30 ticks, and eases back to 0 otherwise.
                    If armor.bHaveMinigunGun OrElse (Not bAttackInProgress) Then
                        If attackYawOffset < 0.0R Then
                            attackYawOffset += 0.5R
                            If attackYawOffset > 0.0R Then attackYawOffset = 0.0R
                        End If
                    ElseIf attackYawOffset > -15.0R Then
                        attackYawOffset -= 0.5R
                    End If
                    vector2.Z = CSng(vector2.Z + attackYawOffset)
                    Native.Function.Call(CType(&H8524A8B0171D5E07UL, Hash), flightEntity, vector2.X, vector2.Y, vector2.Z, 0, 1)
                    updateSpeed()
                    updateFlightAnim()
                End If
                If bArmorEquipped Then
                    Dim rotZ As Double
                    If bFlying Then
                        rotZ = flightEntity.Rotation.Z
                    Else
                        rotZ = user.Rotation.Z
                    End If
                    ' smoothedHeading is a smoothed heading and smoothedTurnRate is a smoothed turn rate. The raw difference
                    ' is not wrapped, so a jump such as smoothedHeading 179 against rotZ -179 (358) exceeds 35.
                    ' In that case the previous smoothedTurnRate is kept instead of a spike, and smoothedHeading catches up
                    ' 20% faster.
                    Dim diff As Double = THelper.headingDiff(smoothedHeading, rotZ)
                    If System.Math.Abs(smoothedHeading - rotZ) > 35.0R Then
                        diff = smoothedTurnRate
                        smoothedHeading += (rotZ - smoothedHeading) * 0.2R
                    End If
                    smoothedTurnRate += (diff - smoothedTurnRate) * 0.1R
                    smoothedHeading += (rotZ - smoothedHeading) * 0.1R
                    ' The forward window grows by 10 ms per unit of speed, clamped to 200–1500 ms.
                    ' Speed 50 gives 500 ms.
                    bGoForward = Now.Subtract(timerMovingFwd).TotalMilliseconds < System.Math.Min(System.Math.Max(200.0F, speed.Length() * 10.0F), 1500.0F)
                    bGoBack = Now.Subtract(timerMovingBwd).TotalMilliseconds < 200.0R
                    bGoLeft = Now.Subtract(timerMovingLeft).TotalMilliseconds < 200.0R
                    bGoRight = Now.Subtract(timerMovingRight).TotalMilliseconds < 200.0R
                    bGoUp = Now.Subtract(timerMovingUp).TotalMilliseconds < 200.0R
                    bGoDown = Now.Subtract(timerMovingDown).TotalMilliseconds < 200.0R
                End If
            End If
        End Sub

        Private Sub boostSprint()
            ' Only the player gets the sprint boost.
            If Not bPlayer Then
            ElseIf bFlying OrElse bAttackInProgress OrElse (Not bGoForward) OrElse isPerformingMeleeAttack() OrElse user.IsRagdoll Then
                ' The bSprintBoostSet latch makes the reset run once: sprintMultiplier returns to 0.5 and the multiplier to
                ' 1.0.
                If bSprintBoostSet Then
                    bSprintBoostSet = False
                    sprintMultiplier = 0.5R
                    Native.Function.Call(CType(&H6DB47AA77FD94E09UL, Hash), Game.Player, 1.0R)
                End If
            Else
                Dim length As Double = user.Velocity.Length()
                If bGoUp AndAlso length > 4.0R Then
                    incrementVal(sprintMultiplier, 0.0015, 1.4)
                Else
                    incrementVal(sprintMultiplier, -0.1R, 0.5R)
                End If
                ' Whatever value sprintMultiplier holds, the multiplier passed here stays within 1.0–1.2.
                Native.Function.Call(CType(&H6DB47AA77FD94E09UL, Hash), Game.Player, System.Math.Max(1.0R, System.Math.Min(1.2R, sprintMultiplier)))
                ' The push applies only between speeds 3 and 15. It is scaled by sprintMultiplier / 1.4 and
                ' fades as |smoothedTurnRate| grows, reaching zero at 20. Example: smoothedTurnRate 10 halves it.
                If length > 3.0R AndAlso length < 15.0R Then
                    user.Velocity += (THelper.RotationToDirection(user.Rotation) + THelper.RotationToDirection(GameplayCamera.Rotation)) * CSng(sprintMultiplier / 1.4R) * 0.5F * CSng(System.Math.Max(0.0R, (20.0R - System.Math.Abs(smoothedTurnRate)) / 20.0R))
                End If
                bSprintBoostSet = True
            End If
        End Sub
    End Class
End Class
