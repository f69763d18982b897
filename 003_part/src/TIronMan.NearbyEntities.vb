' Runs the per-tick update for an armoured character, which may be the player or another ped, and
' samples the entities just in front of it. imtick advances a wrapping counter that gates periodic
' work (regeneration, proofs, visibility, parachute removal) to counter multiples of 100, 200 or
' 500. It then runs the subsystem ticks, handles death and arrest, reacts to nearby explosions
' and, while flying, steers the flight entity's rotation from a smoothed heading and tilt. Many
' timer fields are compared against Now to turn recent events into short-lived flags, so whatever
' sets those timers drives these flags. collectNearbyEntities rebuilds nearbyEntities from scratch
' on each call.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper
Imports NativeFunction = GTA.Native.Function

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Private helmetProp As Prop
        Private timerExplosionKnockdown As DateTime
        ''' <summary>
        ''' Counts qualifying explosions near a flying non-player user; the fourth one knocks it out
        ''' of flight and the count restarts.
        ''' </summary>
        Private ctr_ExplosionBumpIntoPed As Short

        Private handObj As Entity
        Private bLockRotation As Boolean
        Private bFirstPersonCam As Boolean
        Private timerAttack As DateTime
        Private bLockAim As Boolean

        Private timerLaserBeamShot As DateTime

        ''' <summary>
        ''' Start of the window after death during which imtick still treats the user as alive while
        ''' bDeathGrace is set.
        ''' </summary>
        Private timerDeathGrace As DateTime

        Private bDeathGrace As Boolean

        Public timerSprinting As DateTime
        Private bMovingFwd As Boolean
        Private bMovingBwd As Boolean
        Private bMovingLeft As Boolean
        Private bMovingRight As Boolean
        Private bMovingUp As Boolean
        Private bMovingDown As Boolean
        Private bSprinting As Boolean
        Private camTargetLocation As Vector3
        Private handlebars As Prop
        ''' <summary>
        ''' Exponential moving averages of speed.Length, each moving 10% of the way to the current
        ''' value per tick.
        ''' </summary>
        Private smoothPlayerSpeed As Double
        Private smoothVerticalSpeed As Double
        Private bCustomMovement As Boolean
        Private timerNoFlightBobDelay As DateTime
        Private timerNoFlightBobDelayNeg As DateTime
        Private timerHighSpeedPosDiff As DateTime
        Private bChuteDeploying As Boolean
        Private bLandingPose As Boolean
        Private bSuperSpeed As Boolean
        ''' <summary>
        ''' Wraps to 0 once it passes 1000, so the Mod checks fire only on ticks where the counter
        ''' lands exactly on a multiple. For example, with a step of 50 it goes 950, 1000, then 0,
        ''' and both 1000 and 0 count as multiples of 500.
        ''' </summary>
        Private tickCounter As Integer
        Private smoothFlightHeading As Double
        Private smoothFlightTilt As Double
        Private bUserAlive As Boolean
        Public previousArmor As Integer
        Public timerIgnoreExplosions As DateTime
        Public victims As List(Of TVictim)
        ''' <summary>
        ''' Fractional armour regeneration carried between checks until it reaches at least one
        ''' whole point.
        ''' </summary>
        Private smoothArmorValue As Double
        Private bLowHealth As Boolean
        Private bLowHealthSoundPlaying As Boolean
        ''' <summary>
        ''' Stays -1 until a sound ID is first requested; the warning plays only while this ID is
        ''' positive.
        ''' </summary>
        Private lowHealthSoundID As Integer
        Private timerAvoidExplosion As DateTime
        ''' <summary>
        ''' Filled by collectNearbyEntities; the same entity may appear several times because hits
        ''' are not de-duplicated.
        ''' </summary>
        Private nearbyEntities As List(Of Entity)
        ''' <summary>
        ''' Last rotation accepted from getNepElements, reused whenever rotation is frozen.
        ''' </summary>
        Private lastFlightRot As Vector3
        ''' <summary>
        ''' Extra yaw offset applied to the flight rotation while attacking, kept between -15 and 0.
        ''' </summary>
        Private verticalHoverDiff As Double
        Public missilesList As List(Of TMissile)
        Private timerBulletImpact As DateTime
        ''' <summary>
        ''' Added to 1000 ms to give how long explosion reactions stay suppressed after a bullet
        ''' impact.
        ''' </summary>
        Private lastBulletImpactDistance As Integer

        ''' <summary>
        ''' Runs only while no armour is equipped or the user passes isUserValid. The arrest branch
        ''' returns early, which skips speed smoothing, animations and flight rotation for that
        ''' tick.
        ''' </summary>
        Public Sub imtick()
            tickCounter += tickInterval
            If tickCounter > 1000 Then tickCounter = 0
            If Not bArmorEquipped OrElse isUserValid() Then

                If bPlayer AndAlso bArmorEquipped Then
                    NativeFunction.Call(CType(&HDE2EF5DA284CC8DFUL, Hash))
                End If

                tickGlobals()
                tickRansomDelivery()
                tickWeapons()
                tickLaserBeams()

                If tickCounter Mod 500 = 0 Then
                    If Exists(armor.handObject) Then
                        armor.handObject.IsVisible = False
                        If Exists(handObj) Then handObj.IsVisible = True
                    End If
                End If

                For Each meleeatt In meleeAttacks
                    meleeatt.tick()
                Next

                ' Iterates backwards so RemoveAt on finished victims does not shift indices that
                ' have not been visited yet.
                For a As Short = victims.Count - 1 To 0 Step -1
                    victims(a).tick()
                    If victims(a).bDone Then
                        victims.RemoveAt(a)
                    End If
                Next

                For a As Short = 0 To missilesList.Count - 1 Step 1
                    ' An exception in one missile's tick is swallowed so the remaining missiles
                    ' still tick.
                    Try
                        missilesList(a).tick()
                    Catch

                    End Try
                Next

                stopPlayer_sub_ShootingComponent(False)

                ' If the player's character has been swapped, the state is rebound to the new ped,
                ' and flight and armour are dropped for it.
                If bPlayer AndAlso user <> Game.Player.Character Then
                    resetUser(Game.Player.Character)
                    If bFlying Then toggleFlight(True)
                    If bArmorEquipped Then
                        toggleArmor(False, True, False)
                        toggleNightVision()

                    End If
                    bSuperSpeed = False
                    bHighSpeedAttach = False

                End If

                ' Reads the previous bDeathGrace before it is refreshed below, so the grace window
                ' can extend aliveness by one more tick after it expires.
                Dim bAlive As Boolean = user.IsAlive OrElse user.Health > 0 OrElse bDeathGrace

                If bDeathGrace Then
                    ' The grace lasts 1000 ms scaled by getTimeCoef from timerDeathGrace, then the
                    ' flag clears for good until something sets it again.
                    bDeathGrace = (Now.Subtract(timerDeathGrace).TotalMilliseconds < 1000 * getTimeCoef)
                End If

                If Not bAlive OrElse NativeFunction.Call(Of Boolean)(CType(&H90A09F3A45FED688UL, Hash), user) Then
                    If bArmorEquipped Then
                        If bPlayer Then toggleArmor(False, True, False)
                        bSuperSpeed = False
                        bHighSpeedAttach = False
                        toggleNightVision()
                        If bPlayer Then
                            Game.Player.Character.Kill()
                        Else
                            If Exists(user) Then
                                user.Kill()
                            End If
                        End If

                    End If
                    If bPlayer Then deactivateCam()
                End If

                bUserAlive = bAlive
                If Not bUserAlive Then
                    If bFlying Then toggleFlight(True)
                End If

                ' A running laser beam, or one fired within 600 ms, keeps refreshing timerAttack.
                ' This makes bAttackInProgress stay true until 250 ms after the beam ends.
                If bLaserBeamInProgress OrElse Now.Subtract(timerLaserBeamShot).TotalMilliseconds < 600 * getTimeCoef Then
                    timerAttack = Now
                End If
                bAttackInProgress = (Now.Subtract(timerAttack).TotalMilliseconds < 250 * getTimeCoef)

                If bAttackInProgress AndAlso bLaserBeamInProgress Then
                    If Not bFlying Then
                        ' On foot, the user is turned to face the laser target each tick while the
                        ' beam fires.
                        Dim deg As Double = directionToHeading(Vector3.Normalize(laserBeamTarget - user.Position))
                        setUserHeading(deg)
                    End If
                End If

                tickChronoSickle()

                If bClearAttackAnims AndAlso (Not bAttackInProgress) Then
                    bClearAttackAnims = False
                    clearAttackAnims()
                End If

                If bArmorEquipped Then
                    If bPlayer Then
                        tickFullControl()
                        tickHotkeys()
                    End If

                    tickPhone()
                    tickPedEnvirons()
                    lampPoleTick()

                    ' Low health means below 30% of armor.maxHealth; for example, with a maximum
                    ' of 1000 the warning starts below 300.
                    bLowHealth = user.Health < armor.maxHealth * 0.3

                    If bLowHealth Then
                        If bPlayer AndAlso Not bLowHealthSoundPlaying Then
                            ' The ID is requested once and kept, so later warnings reuse it.
                            If lowHealthSoundID = -1 Then lowHealthSoundID = getSoundID(lowHealthSoundID)
                            bLowHealthSoundPlaying = lowHealthSoundID > 0

                            If lowHealthSoundID > 0 Then playSoundFromEntity(lowHealthSoundID, "Missile_Warning_Sound", user, "EXILE_2_SOUNDS")
                        End If
                    Else
                        ' The warning sound is stopped as soon as health climbs back to 30% or
                        ' more.
                        If bLowHealthSoundPlaying Then
                            bLowHealthSoundPlaying = False
                            NativeFunction.Call(Hash.STOP_SOUND, lowHealthSoundID)
                        End If
                    End If

                    If (Not bCustomMovement) AndAlso (Not bFlying) Then NativeFunction.Call(CType(&HB8BEC0CA6F0EDB0FUL, Hash), user)

                    ' Any armour part that has become detached is reattached to the user every
                    ' tick.
                    For Each armorPart In armor.armorParts
                        If Not armorPart.objPart.IsAttached() Then armorPart.attach(user)
                    Next
                End If

                If bArmorEquipped AndAlso bUserAlive Then
                    If bPlayer AndAlso NativeFunction.Call(Of Boolean)(Hash.IS_PLAYER_BEING_ARRESTED, Game.Player) Then
                        toggleArmor(False, True, False)
                        toggleNightVision()
                        clearHeavyEnemy(user)
                        Return
                    End If

                    tickParachute()
                    Try
                        tickTrails()
                    Catch

                    End Try

                    ' First person is inferred when the gameplay camera sits within 1 unit of the
                    ' user, both in 3D and in the horizontal plane.
                    bFirstPersonCam = bPlayer AndAlso GameplayCamera.Position.DistanceTo(user.Position) < 1 AndAlso getDistance2D(GameplayCamera.Position, user.Position) < 1

                    If tickCounter Mod 100 = 0 Then
                        ' Regeneration runs only below 90% of maxHealth. Non-player users regain a
                        ' quarter of health_increase per check.
                        If user.Health < armor.maxHealth * 0.9 Then
                            If bPlayer Then
                                user.Health += health_increase
                            Else
                                user.Health += health_increase * 0.25
                            End If
                        End If
                    End If
                    If tickCounter Mod 200 = 0 Then
                        If Not armor.ignoreWater AndAlso bFlying AndAlso flightEntity.IsInWater Then toggleFlight(True)

                        If user.Armor < 100 Then
                            ' A drop of more than 1 armour point since previousArmor applies 25
                            ' extra damage. previousArmor is not updated here.
                            If previousArmor - user.Armor > 1 Then damagePed(user, 25, 1)

                            ' Each check adds at least 0.1 × armor_increase, more when armour is
                            ' higher. For example, with armour 50 and armor_increase 1, two checks
                            ' accumulate 1.0, which is then added as one point.
                            smoothArmorValue += System.Math.Max(0.1, (user.Armor / 100)) * armor_increase

                            If smoothArmorValue >= 1 Then
                                user.Armor = user.Armor + smoothArmorValue
                                smoothArmorValue = 0
                            End If
                        End If
                    End If
                    If armor.bResetCompVariation Then
                        If tickCounter Mod 100 = 0 Then
                            ' Component index a receives drawable compVarList(a), with texture 0
                            ' and palette 1.
                            For a As Short = 0 To armor.compVarList.Count - 1 Step 1
                                NativeFunction.Call(Hash.SET_PED_COMPONENT_VARIATION, user, a, armor.compVarList(a), 0, 1)
                            Next
                        End If
                    End If

                    tickMask()

                    If tickCounter Mod 500 = 0 Then
                        If armor.isArmorParts() AndAlso armor.MustChangeModel() Then
                            NativeFunction.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, movementClipset.dict, 1.0)
                        End If
                        ' Forces the unarmed weapon back in hand every 500-count check.
                        If Not user.Weapons.Current.Hash = WeaponHash.Unarmed Then user.Weapons.Select(user.Weapons(WeaponHash.Unarmed))

                        If bPlayer Then
                            If bAttackInProgress Then
                                NativeFunction.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 0)
                            Else
                                NativeFunction.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                            End If

                            NativeFunction.Call(Hash.SET_PLAYER_CAN_USE_COVER, Game.Player, False)
                        End If

                        ' For 2000 ms after timerIgnoreExplosions the user always avoids ragdoll.
                        ' After that, only users with bCanLiftEntities keep avoiding it.
                        If Now.Subtract(timerIgnoreExplosions).TotalMilliseconds > 2000 Then
                            If armor.bCanLiftEntities Then
                                avoidRagdoll(user, 5000, False)

                            Else
                                allowRagdoll(user)

                            End If
                        Else
                            avoidRagdoll(user, 5000, False)
                        End If

                        setEntityProofs(user, False, True, True, armor.bCanLiftEntities, True, False, False, False)
                        NativeFunction.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), user)
                        NativeFunction.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), flightEntity)
                        NativeFunction.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), handlebars)
                        If Exists(helmetProp) Then NativeFunction.Call(CType(&H7F0DD2EBBB651AFFUL, Hash), helmetProp)
                        If Exists(helmetProp) Then helmetProp.IsVisible = (Not bFirstPersonCam)
                        If armor.metalFX Then NativeFunction.Call(Hash.CLEAR_PED_BLOOD_DAMAGE, user)
                    End If

                    Dim msSinceImpact As Double = Now.Subtract(timerBulletImpact).TotalMilliseconds
                    Dim bIgnoringExplosions As Boolean = Now.Subtract(timerIgnoreExplosions).TotalMilliseconds < 2000 * getTimeCoef
                    ' Reaction needs a real explosion within 8 units, no recent
                    ' timerIgnoreExplosions, and enough time since the last bullet impact. For
                    ' example, a lastBulletImpactDistance of 20 requires more than 1020 ms ×
                    ' getTimeCoef.
                    If Not bIgnoringExplosions AndAlso realExplosionInArea(user.Position, 8) AndAlso
                        msSinceImpact > (lastBulletImpactDistance + 1000) * getTimeCoef Then

                        ' Throttles explosion reactions to at most one per second.
                        If Now.Subtract(timerAvoidExplosion).TotalMilliseconds > 1000 Then
                            timerAvoidExplosion = Now
                            ' Only a flying non-player user accumulates knockdowns. The player, or
                            ' a user on foot, resets the counter on each reaction.
                            If Not bPlayer AndAlso bFlying Then
                                ctr_ExplosionBumpIntoPed += 1
                                If ctr_ExplosionBumpIntoPed > 3 Then
                                    ctr_ExplosionBumpIntoPed = 0
                                    timerExplosionKnockdown = Now
                                    toggleFlight(True)
                                    setPedToRagdoll(user, 1500, 1500, 3, True, True, False)
                                End If
                            Else
                                ctr_ExplosionBumpIntoPed = 0
                            End If

                            ' Users on foot who cannot lift entities get a 500 ms ragdoll unless
                            ' they are already ragdolling.
                            If (Not armor.bCanLiftEntities) AndAlso (Not bFlying) Then
                                If Not (user.IsRagdoll) Then
                                    setPedToRagdoll(user, 500, 500, 3, True, True, False)
                                End If
                            End If

                            ' Every accepted reaction pushes the user and deals 100 damage,
                            ' whether flying or not.
                            user.ApplyForce(Vector3.WorldUp * 2, (Vector3.WorldNorth * 5) + (Vector3.WorldEast * 5) * CSng(getFPSCoef))
                            damagePed(user, 100, 1)
                        End If
                    End If

                End If

                If bUserAlive Then
                    ' While the user is dead, speed is not reassigned and keeps its last value.
                    If bFlying AndAlso Exists(flightEntity) Then
                        speed = flightEntity.Velocity
                        fwdSpeed = speed
                        ' Horizontal-only forward speed is used unless bHighSpeedAttach is set.
                        If Not bHighSpeedAttach Then
                            fwdSpeed.Z = 0
                        End If
                        Dim rot As Vector3 = flightEntity.Rotation
                        If bPlayer Then
                            rot = GameplayCamera.Rotation
                        End If
                        ' The camera target direction is frozen while looking behind. It follows
                        ' the gameplay camera for the player and the flight entity otherwise.
                        If Not getbLookingBehind(Me) Then
                            camTargetLocation = RotationToDirection(rot)
                        End If
                    Else
                        speed = user.Velocity
                    End If

                End If
                ' For example, starting from 0 at a constant speed of 10, the average reads 1,
                ' then 1.9, then 2.71.
                smoothPlayerSpeed += ((speed.Length - smoothPlayerSpeed) * 0.1)

                smoothVerticalSpeed += ((speed.Length - smoothVerticalSpeed) * 0.1)

                tickAnims()
                tickChute()

                If bFlying Then
                    ' Flight is dropped and tasks are cleared once the user is no longer attached
                    ' to the flight entity.
                    If Not user.IsAttached() Then
                        toggleFlight(False)
                        user.Task.ClearAllImmediately()
                    End If

                    If bLandingPose Then bLandingPose = False

                    If tickCounter Mod 500 = 0 Then
                        ' Any parachute found while flying is taken away and bChuteDeploying is
                        ' set.
                        Dim bHasParachute As Boolean = NativeFunction.Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, user, parachuteHash())
                        If bHasParachute Then
                            bChuteDeploying = True
                            NativeFunction.Call(Hash.REMOVE_WEAPON_FROM_PED, user, parachuteHash())
                        End If
                        ' Shake amplitude is speed.Length × 0.01, capped at 1.5, which is reached
                        ' at 150 units per second.
                        If bPlayer Then GameplayCamera.Shake(CameraShake.SkyDiving, CSng(System.Math.Min((speed.Length * 0.01), 1.5)))
                        NativeFunction.Call(Hash.SET_ENTITY_HAS_GRAVITY, flightEntity, False)
                        NativeFunction.Call(Hash.SET_ENTITY_MAX_SPEED, flightEntity, armor.maxSpeed)
                        If Exists(flightObj) Then
                            flightObj.IsVisible = False
                            user.IsVisible = True
                            ' keepPartsVisisble runs here and again just after, so armour parts
                            ' stay visible even when the character is hidden.
                            If armor.bHidePlayerChar Then
                                user.IsVisible = False
                                NativeFunction.Call(Hash.SET_ENTITY_ALPHA, user, 0, 0)
                                armor.keepPartsVisisble()
                            End If
                            armor.keepPartsVisisble()
                            hideMissiles()
                            If Exists(helmetProp) Then helmetProp.IsVisible = (Not bFirstPersonCam)
                            If Exists(handlebars) Then handlebars.IsVisible = False
                            If Exists(armor.handObject) Then
                                armor.handObject.IsVisible = False
                                If Exists(handObj) Then handObj.IsVisible = True
                            End If
                        End If
                    End If

                    Dim posFinal As Vector3 = getNepElements()
                    ' Rotation is held at lastFlightRot for non-player users, while looking
                    ' behind, and while aim or rotation is locked.
                    If getbLookingBehind(Me) OrElse Not bPlayer OrElse bLockAim OrElse bLockRotation Then
                        posFinal = lastFlightRot
                    Else
                        lastFlightRot = posFinal
                    End If

                    If bPlayer Then
                        ' During a high-speed attach the player's flight pitch is raised by 20
                        ' degrees.
                        If bHighSpeedAttach Then posFinal.X = posFinal.X + 20
                    End If
                    ' Super speed lowers X by 0.75 × forward speed; for example, 40 units per
                    ' second lowers it by 30 degrees.
                    If bSuperSpeed Then posFinal.X = posFinal.X - (fwdSpeed.Length * 0.75)
                    If bSuperSpeed Then
                        timerHighSpeedPosDiff = Now
                    Else
                        ' Moves the roll 90% of the way toward smoothFlightTilt.
                        posFinal.Y = posFinal.Y + ((smoothFlightTilt - posFinal.Y) * 0.9)

                        ' timerHighSpeedPosDiff marks the last moment the roll was near level. A
                        ' tilt beyond ±10 held for over 100 ms refreshes the bob-delay timer for
                        ' that direction.
                        If posFinal.Y < -10 AndAlso System.Math.Abs(smoothFlightTilt) > 10 Then
                            If Now.Subtract(timerHighSpeedPosDiff).TotalMilliseconds > 100 Then timerNoFlightBobDelay = Now
                        ElseIf posFinal.Y > 10 AndAlso System.Math.Abs(smoothFlightTilt) > 10 Then
                            If Now.Subtract(timerHighSpeedPosDiff).TotalMilliseconds > 100 Then timerNoFlightBobDelayNeg = Now
                        Else
                            timerHighSpeedPosDiff = Now
                        End If
                    End If

                    ' Unless a minigun or hammer drone gun is fitted, attacking lowers the yaw
                    ' offset by 0.5 per tick down to -15. Otherwise it recovers by 0.5 per tick
                    ' and is clamped at 0.
                    If Not armor.bHaveMinigunGun AndAlso Not armor.bHaveHammerDroneGun AndAlso bAttackInProgress Then
                        If verticalHoverDiff > -15 Then
                            verticalHoverDiff -= 0.5
                        End If
                    ElseIf verticalHoverDiff < 0 Then
                        verticalHoverDiff += 0.5
                        If verticalHoverDiff > 0 Then
                            verticalHoverDiff = 0
                        End If
                    End If
                    posFinal.Z = posFinal.Z + verticalHoverDiff

                    ' Applies the composed rotation, as pitch, roll and yaw, to the flight entity
                    ' before velocity and force ticks read it.
                    NativeFunction.Call(Hash.SET_ENTITY_ROTATION, flightEntity, posFinal.X, posFinal.Y, posFinal.Z, CInt(0), CInt(1))

                    tickVels()
                    tickSetPlayerForce()
                Else
                    ' On the ground, any leftover chute idle animation is stopped.
                    If anim_isPlayingPedAnim(user, chuteAnim.dict, "chute_idle", 1) Then
                        anim_stopPedAnim(user, chuteAnim.dict, "chute_idle", 2)
                    End If
                End If

                If bArmorEquipped Then
                    Dim heading As Double
                    If bFlying Then
                        heading = flightEntity.Rotation.Z
                    Else
                        heading = user.Rotation.Z
                    End If

                    ' The heading change per tick feeds the tilt, which sets the flight roll
                    ' above.
                    Dim headingDelta As Double = headingDiff(smoothFlightHeading, heading)

                    ' A raw gap over 35 degrees, such as a wrap from 359 to 1, holds the tilt
                    ' input at its current value. It also lets the smoothed heading close the gap
                    ' faster, by 20% and then 10%, in the same tick.
                    If System.Math.Abs(smoothFlightHeading - heading) > 35 Then
                        headingDelta = smoothFlightTilt
                        smoothFlightHeading += ((heading - smoothFlightHeading) * 0.2)
                    End If

                    smoothFlightTilt += ((headingDelta - smoothFlightTilt) * 0.1)

                    smoothFlightHeading += ((heading - smoothFlightHeading) * 0.1)

                    ' Each movement flag stays true for 200 ms after its timer was last set.
                    bSprinting = Now.Subtract(timerSprinting).TotalMilliseconds < 200

                    ' The forward window scales with speed at 10 ms per unit, clamped between 200
                    ' and 1500 ms; for example, speed 50 gives 500 ms.
                    bMovingFwd = Now.Subtract(timerMovingFwd).TotalMilliseconds < System.Math.Min(System.Math.Max(200.0F, (speed.Length * 10.0F)), 1500.0F)
                    bMovingBwd = Now.Subtract(timerMovingBwd).TotalMilliseconds < 200
                    bMovingLeft = Now.Subtract(timerMovingLeft).TotalMilliseconds < 200
                    bMovingRight = Now.Subtract(timerMovingRight).TotalMilliseconds < 200
                    bMovingUp = Now.Subtract(timerMovingUp).TotalMilliseconds < 200
                    bMovingDown = Now.Subtract(timerMovingDown).TotalMilliseconds < 200

                End If
            End If
        End Sub

        ''' <summary>
        ''' Probes from the user's position toward a grid of points 0.5 ahead of it and collects
        ''' whatever each probe returns.
        ''' </summary>
        Private Sub collectNearbyEntities()

            nearbyEntities.Clear()

            ' Despite its name, vecForward holds the user's own world position, since the offset
            ' is zero.
            Dim vecForward As Vector3 = user.GetOffsetInWorldCoords(Vector3.Zero)

            Dim fwdOffset As Double = 0.5
            ' Vertical offsets run -0.45, 0 and 0.45, and lateral offsets run from -0.5 toward 0.5
            ' in steps of 0.2.
            For c As Double = -0.45 To 0.45 Step 0.45
                For b As Double = -0.5 To 0.5 Step 0.2

                    Dim vecTarget As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(fwdOffset) + Vector3.RelativeLeft * CSng(b) + Vector3.RelativeTop * CSng(c))
                    Dim hitEntity As Entity = getTargetedDistEntity(vecForward, vecTarget, 3, user, 0)
                    ' Probes that return no existing entity are skipped; the others are added even
                    ' if already listed.
                    If Not Exists(hitEntity) Then Continue For
                    nearbyEntities.Add(hitEntity)
                Next
            Next

        End Sub

    End Class

End Class
