' Runs the player's armor controls on every call of armorTick and declares the per-character state
' of an armored ped. armorTick returns at once unless armor is equipped and cd reports loaded. It
' then reads inputs and refreshes nearby entities and targets at intervals set by iTickCounter.
' Next it turns a melee press into a pickup or an attack, eases the aim point, toggles flight on a
' held jump and, in darts or missiles mode, builds a lock-on list. That list,
' playerAttackingTargets, is shared: TMissileTarget adds to it, removeInvalidTargets prunes it
' through isValidTarget, and the draw loop marks each entry on screen.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class IronmanV : Inherits Script

    Private Shared cd As moddingMethods



    ''' <summary>
    ''' Chooses the lock marker style. True draws one sprite tinted by iLockMarkerGreen and
    ''' iLockMarkerAlpha. False draws crossing rects and a texture that fades in over the first 300
    ''' ms of a lock.
    ''' </summary>
    Private Shared bUseOldHUD As Boolean




    ''' <summary>
    ''' Work gated by iTickCounter Mod N runs only on calls where the counter is a multiple of N
    ''' (1000, 250, 200 or 100). Step order matters: the entity lookups use the previous call's
    ''' vAimDirection, while the fire branch at the end uses vAimPosition as eased in this call.
    ''' </summary>
    Private Sub armorTick()
        ' c holds whether the fire input is down in this call, and e whether jump is down.
        Dim c As Boolean
        Dim e As Boolean

        If armorEquipped.bArmorEquipped = False Then Return
        ' Both guards return before any input is read, so this method does not refresh timers such
        ' as timerJumpPress or timerMeleePress while armor is off.
        If cd Is Nothing OrElse Not cd.bloaded Then Return

        draw_gps_direction()
        radar_loop()


        If isButtonJustPressed(controls.INPUT_DETONATE) Then
            nextGunMode()
        End If

        ' INPUT_AIM without INPUT_SCRIPT_LT sets bAimDown, and so does INPUT_SCRIPT_LB on its own.
        bAimDown = (isButtonPressed(controls.INPUT_AIM) AndAlso Not isButtonPressed(controls.INPUT_SCRIPT_LT)) OrElse
            isButtonPressed(controls.INPUT_SCRIPT_LB)

        bLookBehind = isButtonPressed(controls.INPUT_LOOK_BEHIND)
        If bLookBehind Then
            timerLookBehind = Now
        Else
            ' Keeps bLookBehind true for 500 ms after look-behind is released, so the aim point stays
            ' frozen through that window as well (see the check on bLookBehind below).
            bLookBehind = Now.Subtract(timerLookBehind).TotalMilliseconds < 500
        End If

        ' Time runs at half speed only while key rSlowMotionKey is held.
        If _iskeyPressed(rSlowMotionKey) Then
            changeTimeScale(0.5)
        Else
            restoreTimeScale()
        End If


        ' Reloads around the player with 35 before the 1000- and 100-tick scans below read
        ' getEntitiesAround.
        reloadEntitiesAround(Game.Player.Character, 35, True, True)

        If iTickCounter Mod 1000 = 0 Then
            For Each ent As Entity In getEntitiesAround()
                ' Each entity gets its own Try, so an exception on one entity is swallowed and the
                ' loop goes on to the next.
                Try
                    ' Peds within 25 m are made untargetable. This runs only on ticks where iTickCounter is
                    ' a multiple of 1000.
                    If Exists(ent) AndAlso isPed(ent) AndAlso ent.Position.DistanceTo(Game.Player.Character.Position) < 25 Then
                        Native.Function.Call(Hash.SET_PED_CAN_BE_TARGETTED, ent, False)
                    End If
                Catch ex As Exception
                End Try

            Next

        End If

        If iTickCounter Mod 100 = 0 Then
            For Each ent As Entity In getEntitiesAround()
                Try
                    ' On every 100th tick, for each entity where the first native returns true for
                    ' the player and that entity, the second native runs on the player and the
                    ' entity is stored in lastAttacker. With several matches, the last one in the
                    ' list wins.
                    If Exists(ent) AndAlso Native.Function.Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), Game.Player.Character, ent) Then
                        Native.Function.Call(CType(&HA72CD9CA74A5ECBAUL, Hash), Game.Player.Character)
                        lastAttacker = ent
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        ' While not high-speed attached, lastTargetEntity is refreshed every tick. Otherwise it is refreshed
        ' only on every 100th tick, and only when not flying.
        If (iTickCounter Mod 100 = 0 AndAlso Not armorEquipped.bFlying) OrElse Not armorEquipped.bHighSpeedAttach Then
            lastTargetEntity = getTargetedEntity(Nothing, 2, True, True, False)
        End If

        ' timerMeleePress is refreshed only while the punch input is up, so it ends up holding the moment the
        ' current press began.
        If Not bMeleeKeyDown Then
            timerMeleePress = Now
        End If

        bMeleeKeyDown = _iskeyPressed(rMeleeHotkey) OrElse isButtonPressed(controls.INPUT_MELEE_ATTACK_LIGHT)
        ' Because timerMeleePress holds the start of the press, this passes only during the first
        ' 250 ms of a hold. Held 400 ms: frames up to 250 ms set bMeleePressPending, the first
        ' frame past 250 ms picks up and clears it, and later frames fail this check, so nothing
        ' repeats.
        If bMeleeKeyDown AndAlso Now.Subtract(timerMeleePress).TotalMilliseconds <= 250 Then
            ' bMeleePressPending is still false only on the first frame of a press, so the lamp pole is
            ' detached once per press and not on every held frame.
            If armorEquipped.isUsingLampPole() AndAlso Not bMeleePressPending Then
                armorEquipped.detachLampPole()
            End If
            bMeleePressPending = True
        End If

        ' entityInFront is looked up again on every 200th tick and on every frame the melee input
        ' is down, so the press and hold logic below sees a fresh target.
        If (iTickCounter Mod 200 = 0) OrElse bMeleeKeyDown Then
            ' Flying with high-speed attach leaves entityInFront unchanged.
            If armorEquipped.bFlying AndAlso armorEquipped.bHighSpeedAttach Then
            ElseIf Not armorEquipped.bFlying Then
                ' On foot, an entity 4 in front of the player is tried first. If none is found, a
                ' search runs from the camera to a point past the player along vAimDirection. With
                ' the camera 5 m from the player, the end is 20 units along vAimDirection. The
                ' player is passed as the last argument.
                entityInFront = getEntInFrontOff(Game.Player.Character, 4)
                If Not Exists(entityInFront) Then
                    entityInFront = getTargetedDistEntity(GameplayCamera.Position, GameplayCamera.Position + vAimDirection * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position) + (vAimDirection * 15), 15, Game.Player.Character)
                End If
            Else
                ' While flying without high-speed attach, the search starts 0.2 beyond the
                ' camera-to-player distance. With the camera 6 m back, it starts 6.2 units along
                ' vAimDirection and ends 50 units past vAimPosition.
                entityInFront = getTargetedDistEntity(GameplayCamera.Position + ((GameplayCamera.Position.DistanceTo(Game.Player.Character.Position) + 0.2) * vAimDirection), vAimPosition + (vAimDirection * 50), 50, Game.Player.Character)
            End If
        End If

        ' Melee needs either entityInFront, or lastTargetEntity within 15 m or touching the player.
        bTargetInReach = Exists(entityInFront) OrElse (Exists(lastTargetEntity) AndAlso (lastTargetEntity.Position.DistanceTo(Game.Player.Character.Position) < 15 OrElse lastTargetEntity.IsTouching(Game.Player.Character)))

        ' A press held longer than 250 ms picks the entity up. A release before that melee-attacks
        ' instead. Clearing bMeleePressPending in both branches makes each press fire only one of these
        ' actions.
        If bMeleePressPending AndAlso Now.Subtract(timerMeleePress).TotalMilliseconds > 250 Then
            bMeleePressPending = False
            If Exists(entityInFront) Then
                ' Pickup falls back to lastTargetEntity without the bTargetInReach check that the
                ' release branch applies.
                armorEquipped.pickupEntity(entityInFront)
            ElseIf Exists(lastTargetEntity) Then
                armorEquipped.pickupEntity(lastTargetEntity)
            End If
        ElseIf Not bMeleeKeyDown AndAlso bMeleePressPending Then
            bMeleePressPending = False
            If Exists(entityInFront) Then
                armorEquipped.meleeAttack(entityInFront, 1, False)
            ElseIf Exists(lastTargetEntity) AndAlso bTargetInReach Then
                armorEquipped.meleeAttack(lastTargetEntity, 1, False)
            End If
        End If


        ' vAimDirection is computed after the lookups above, so those lookups use the previous tick's
        ' direction. Adding 0.13 to Z tilts it upward, so it is no longer unit length.
        vAimDirection = RotationToDirection(GameplayCamera.Rotation)
        vAimDirection.Z += 0.13

        ' bSnapAimPoint is a one-shot flag that snaps vAimPosition and vCrosshairPosition to 35 m ahead instead of easing.
        If bSnapAimPoint Then
            bSnapAimPoint = False
            vAimPosition = GameplayCamera.Position + (vAimDirection * 35)
            vCrosshairPosition = convert3dTo2d(vAimPosition)
        End If

        ' l is the goal the aim point eases toward: 35 units along the tilted direction, or the
        ' aim-down target's position when one exists. h is the easing factor: 1 normally, 0.5 with
        ' a target.
        Dim l As Vector3 = GameplayCamera.Position + (vAimDirection * 35)
        Dim h As Double
        h = 1

        If Exists(getAimDownTarget()) Then
            If isPed(getAimDownTarget()) Then
                ' Peds are aimed at a bone position read through GET_PED_BONE_COORDS, and other
                ' entities at their Position.
                l = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, getAimDownTarget(), 31086, 0, 0, 0)
            Else
                l = getAimDownTarget().Position
            End If
            h = 0.5
        End If

        If Not bLookBehind Then
            ' Eases vAimPosition 70% of the way toward l each tick, or 35% while getAimDownTarget exists. For a gap of
            ' 10 m that is a 7 m step, or a 3.5 m step with a target. vCrosshairPosition follows the screen
            ' projection at 50% per tick.
            vAimPosition += (l - vAimPosition) * 0.7 * h
            vCrosshairPosition += (convert3dTo2d(vAimPosition) - vCrosshairPosition) * 0.5
        End If



        e = isButtonPressed(controls.INPUT_JUMP)
        If Not e Then
            timerJumpPress = Now
        End If

        ' Jump has to be held without a break for over 150 ms, because timerJumpPress is reset on every frame
        ' it is up. Flight then toggles at most once per 1000 ms.
        If (e AndAlso Now.Subtract(timerJumpPress).TotalMilliseconds > 150) AndAlso (Now.Subtract(timerFlightToggle).TotalMilliseconds > 1000) Then
            timerFlightToggle = Now
            armorEquipped.toggleFlight(False)
        End If

        ' Each held direction input stamps its armorEquipped timer with Now. This method only
        ' writes these timers and never reads them back.
        If isButtonPressed(controls.INPUT_MOVE_UP_ONLY) Then armorEquipped.timerMovingFwd = Now
        If isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY) Then armorEquipped.timerMovingBwd = Now
        If isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY) Then armorEquipped.timerMovingLeft = Now
        If isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY) Then armorEquipped.timerMovingRight = Now
        If _iskeyPressed(rFlyUpHotkey) OrElse isButtonPressed(controls.INPUT_SCRIPTED_FLY_ZDOWN) Then armorEquipped.timerMovingUp = Now
        If _iskeyPressed(rFlyDownHotkey) OrElse isButtonPressed(controls.INPUT_SCRIPTED_FLY_ZUP) Then armorEquipped.timerMovingDown = Now

        ' Fire is the rattack key or INPUT_SCRIPT_RB. On foot, INPUT_SCRIPTED_FLY_ZDOWN also
        ' fires. In flight, that input only stamps timerMovingUp above.
        c = (_iskeyPressed(rattack) OrElse isButtonPressed(controls.INPUT_SCRIPT_RB)) OrElse (Not armorEquipped.bFlying AndAlso isButtonPressed(controls.INPUT_SCRIPTED_FLY_ZDOWN))

        ' Lock-on runs only in darts or missiles mode, with no lamp pole in hand and canLiftEnt
        ' true. Otherwise the fire input just shoots at vAimPosition.
        If Not armorEquipped.isUsingLampPole() AndAlso armorEquipped.canLiftEnt() AndAlso (armorEquipped.getGunModeID() = TGunMode.darts OrElse armorEquipped.getGunModeID() = TGunMode.missiles) AndAlso Not armorEquipped.armor.bHaveHammerDroneGun Then
            ' The target search runs on every 250th tick only. The marker drawing and pulse below
            ' run on every call that takes this branch.
            If iTickCounter Mod 250 = 0 Then

                Dim p1, p2 As Vector3
                ' The search segment runs from 2 to 100 units along vAimDirection from the camera,
                ' so it starts 2 units out rather than at the camera itself.
                p1 = GameplayCamera.Position + (vAimDirection * 2)
                p2 = GameplayCamera.Position + (vAimDirection * 100)

                ' Unlike the melee searches, this passes Nothing rather than the player as the
                ' last argument.
                Dim missileTarget As Entity = getTargetedDistEntity(p1, p2, 100, Nothing)

                ' Pruning happens before a new target can be added, so the count checked against
                ' 10 below holds only entries that are still valid.
                removeInvalidTargets()

                ' First filter: in darts mode only peds qualify, and dead peds are dropped in both
                ' modes.
                If Exists(missileTarget) AndAlso ((Not isPed(missileTarget) AndAlso armorEquipped.getGunModeID() = TGunMode.darts) OrElse (isPed(missileTarget) AndAlso missileTarget.IsDead)) Then
                    missileTarget = Nothing
                End If
                If Not Exists(missileTarget) Then
                    ' Reloads with 100, not the 35 used earlier in this call, before the broader
                    ' getTargetedEntity search.
                    reloadEntitiesAround(Game.Player.Character, 100, True, True)
                    missileTarget = getTargetedEntity(Nothing, 4, True, True, True)
                End If
                ' The second search's result is filtered again. Darts keeps only peds, other modes
                ' keep peds and vehicles, and anything failing isValidTarget is dropped.
                If Exists(missileTarget) AndAlso Not isPed(missileTarget) AndAlso armorEquipped.getGunModeID() = TGunMode.darts Then
                    missileTarget = Nothing
                End If
                If Exists(missileTarget) AndAlso Not isPed(missileTarget) AndAlso Not isVehicle(missileTarget) Then
                    missileTarget = Nothing
                End If
                If Exists(missileTarget) AndAlso Not isValidTarget(missileTarget) Then
                    missileTarget = Nothing
                End If
                ' These fallbacks to lastTargetEntity and entityInFront skip the ped, vehicle and validity filters above.
                If Not Exists(missileTarget) AndAlso Exists(lastTargetEntity) Then
                    missileTarget = lastTargetEntity
                End If
                If Not Exists(missileTarget) AndAlso Exists(entityInFront) Then
                    missileTarget = entityInFront
                End If

                ' With 10 or more entries no lock is added, though drawing and firing below still
                ' go on. A target already in the list is not locked again, and neither is the user
                ' ped of a non-enemy TIronMan AI.
                If Exists(missileTarget) AndAlso playerAttackingTargets.Count < 10 Then
                    Dim i As Boolean
                    i = False
                    ' List entries are matched by reference with Is, while the AI check below
                    ' compares Handle values.
                    For Each target In playerAttackingTargets
                        If target.target Is missileTarget Then
                            i = True
                            Exit For
                        End If
                    Next
                    If Not i Then
                        For Each ironMan As TIronMan In listOfIronmanAIs
                            ' An exception from one AI entry is swallowed, so the remaining
                            ' entries are still checked.
                            Try
                                If Not ironMan.ai_enemy AndAlso THelper.Exists(ironMan.user) AndAlso ironMan.user.Handle = missileTarget.Handle Then
                                    i = True
                                    Exit For
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                    If Not i Then
                        ' The constructor appends itself to playerAttackingTargets, so creating it registers the lock.
                        Dim newTarget As New TMissileTarget(missileTarget)
                        ' addMissile receives the same entity. removeInvalidTargets later calls
                        ' removeMissileTarget for any lock it drops, keeping armorEquipped in step
                        ' with the list.
                        armorEquipped.addMissile(missileTarget)
                    End If
                End If
            End If

            For Each j In playerAttackingTargets
                Try
                    If Exists(j.target) Then
                        ' k is the entry's index, passed to drawTextureAux. IndexOf scans the list
                        ' again for every entry.
                        Dim k As Integer = playerAttackingTargets.IndexOf(j)
                        Dim targetPos As Vector2

                        If isPed(j.target) Then
                            targetPos = convert3dTo2d(Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, j.target, 31086, 0, 0, 0))
                        Else
                            targetPos = convert3dTo2d(j.target.Position)
                        End If


                        If bUseOldHUD Then
                            Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_lock", targetPos.X, targetPos.Y, 0.04, 0.07, 0, 255, CInt(iLockMarkerGreen), 0, CInt(iLockMarkerAlpha))
                        Else
                            Dim m As Int32, n As Double
                            m = 300
                            ' n is the lock's age in ms. During the first m = 300 ms the fade-in
                            ' style is drawn, and after that the settled style.
                            n = Now.Subtract(j.timerTargetSet).TotalMilliseconds
                            If n < m Then
                                ' p is n/m floored at 0.8, so it rises only between 240 and 300
                                ' ms. At n=150, p is 0.8, giving alpha 40 for the thin rects and
                                ' 120 for the thick ones. At n=270, p is 0.9.
                                Dim p As Double = System.Math.Max(0.8, (n / m))

                                ' Each pair draws a long horizontal and a long vertical bar
                                ' through the target. The horizontal bar's thickness is multiplied
                                ' by width over height, e.g. 0.0018*16/9 = 0.0032. In pixels this
                                ' matches the vertical bar's 0.0018 of screen width.
                                TMenu.drawRect(targetPos.X, targetPos.Y, 5, 0.0018 * (Game.ScreenResolution.Width / Game.ScreenResolution.Height), Color.FromArgb(50 * p, 255, 255, 255))
                                TMenu.drawRect(targetPos.X, targetPos.Y, 0.0018, 5, Color.FromArgb(50 * p, 255, 0, 0))

                                TMenu.drawRect(targetPos.X, targetPos.Y, 5, 0.0017 * (Game.ScreenResolution.Width / Game.ScreenResolution.Height), Color.FromArgb(150 * p, 150, 0, 0))
                                TMenu.drawRect(targetPos.X, targetPos.Y, 0.0017, 5, Color.FromArgb(150 * p, 255, 0, 0))

                                drawTextureAux(".\scripts\IronmanV Files\HUD\TargetHUD_step_1.png", targetPos, New Vector2(0.054 * p, 0.094 * p), 0, Color.FromArgb(50 * p, 255, 0, 0), 100, k, 0, 1, New Vector2(0.5, 0.5))
                            Else
                                ' Past 300 ms the marker stays at a fixed 0.9 scale and alpha 100,
                                ' tinted white instead of red.
                                Dim p As Double = 0.9
                                drawTextureAux(".\scripts\IronmanV Files\HUD\TargetHUD_step_1.png", targetPos, New Vector2(0.054 * p, 0.094 * p), 0, Color.FromArgb(100, 255, 255, 255), 100, k, 0, 1, New Vector2(0.5, 0.5))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' Moves iLockMarkerAlpha back and forth between about 50 and 255, and iLockMarkerGreen between 0 and 225. These
            ' drive the pulsing colour of the lock sprite.
            iLockMarkerAlpha += iLockMarkerAlphaStep
            If iLockMarkerAlpha < 50 OrElse iLockMarkerAlpha > 255 Then
                iLockMarkerAlphaStep *= -1
            End If

            iLockMarkerGreen += iLockMarkerGreenStep
            If iLockMarkerGreen < 0 OrElse iLockMarkerGreen > 225 Then
                iLockMarkerGreenStep *= -1
            End If

            ' Firing in this branch prunes invalid locks first and then fires at vAimPosition.
            If c Then
                removeInvalidTargets()
                armorEquipped.attackWithGuns(vAimPosition)
            End If
        Else
            If c Then
                armorEquipped.attackWithGuns(vAimPosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A target passes only when it is on screen, is not a ped with negative health, lies between 2
    ''' and 105 from the player, and is near the aim ray. The ray point is taken at the
    ''' camera-to-target distance e along vAimDirection, and it may miss by up to max(1, e). At
    ''' e=20, a miss of up to 20 is accepted.
    ''' </summary>
    Private Function isValidTarget(ent As Entity) As Boolean
        Dim target As Entity = ent
        Dim c As Vector3
        Dim e As Double

        e = target.Position.DistanceTo(GameplayCamera.Position)

        c = GameplayCamera.Position + (vAimDirection * e)
        If Not target.IsOnScreen OrElse (isPed(target) AndAlso target.Health < 0) OrElse c.DistanceTo(target.Position) > System.Math.Max(1, e) OrElse target.Position.DistanceTo(Game.Player.Character.Position) > 105 OrElse target.Position.DistanceTo(Game.Player.Character.Position) < 2 Then
            Return False
        End If

        Return True
    End Function

    Private Sub removeInvalidTargets()
        ' Walks from the end so RemoveAt never shifts entries not yet visited.
        For x As Int16 = playerAttackingTargets.Count - 1 To 0 Step -1
            Try
                Dim w As Entity = playerAttackingTargets(x).target
                If Not isValidTarget(w) Then
                    ' The entity is removed from armorEquipped as well as from the list, so both
                    ' drop the lock together.
                    armorEquipped.removeMissileTarget(w)
                    playerAttackingTargets.RemoveAt(x)
                End If
            Catch ex As Exception
                ' An entry that throws, such as one whose target is Nothing, is dropped without
                ' calling removeMissileTarget.
                playerAttackingTargets.RemoveAt(x)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A lock entry. timerTargetSet is stamped at construction and drives the 300 ms fade-in of its
    ''' marker in armorTick.
    ''' </summary>
    Private Class TMissileTarget
        Public target As Entity = Nothing
        Public timerTargetSet As DateTime

        Public Sub New(ByVal e As Entity)
            target = e
            timerTargetSet = Now
            playerAttackingTargets.Add(Me)
        End Sub
    End Class

    Partial Public Class TIronMan
        ''' <summary>
        ''' bPlayer limits the error subtitle in createFlightObjects to the player's instance.
        ''' </summary>
        Public user As Ped
        Public bPlayer As Boolean

        ''' <summary>
        ''' flightObj is an invisible, frozen prop made by createFlightObjects. flightEntity is
        ''' pointed at it when it is created.
        ''' </summary>
        Public flightObj As Prop
        Public flightEntity As Entity
        Public bArmorEquipped As Boolean
        Public armor As TArmor
        ''' <summary>
        ''' setGunModeID writes this only when the armor has the matching weapon and no laser beam
        ''' is in progress.
        ''' </summary>
        Private gunMode As TGunMode
        Private helmetProp As Prop
        Public bEnemy As Boolean
        Public mainTarget As Entity
        Private targetBlip As Blip
        Private go As Boolean
        Private lampPole As Prop
        Private liftedEntity As Entity
        Private bPickupAnim As Boolean
        Private bLiftAnim, bThrowWindUp As Boolean
        Private bThrowAnimActive As Boolean
        Private timerThrowStart As DateTime
        Private bThrowPush As Boolean

        Private throwDirection As Vector3
        Private timerThrowRelease As DateTime
        Private gx As Entity
        Private throwTargetPos, liftAttachOffset As Vector3
        Private bRestoreAfterThrow As Boolean
        Private liftAnimDict As TAnimDict
        Private liftAnimName As String
        Private pickupAnimEnd, liftAnimEnd, liftAnimSpeed As Double
        Private iLiftStage As Int16
        Private timerLiftStart As DateTime
        Private liftApproachPoint As Vector3
        Private bCamInsideHead As Boolean
        Private iNightVisionMode As Int16

        Private timerMinigunTrigger As DateTime
        Private minigunSpinAngle As Double
        Private minigunTargetPos As Vector3
        Private bMinigunSpinUpArmed As Boolean
        Private bMinigunSpinLoopOff, bMinigunFireLoopOff As Boolean
        Private timerMinigunSpinUp As DateTime
        Private minigunPitch As Double
        Private timerLastAttack As DateTime


        Public bAttackInProgress As Boolean
        Private bDashAttack As Boolean
        Private dashTarget As Entity
        Private dashDirection, dashAimPos As Vector3
        Private iDashStage As Int16
        Private timerDashStage As DateTime
        Private dashHeading As Double
        Private dashTargetSize As Vector3
        Private bDashMelee As Boolean
        Private dashStartDistance As Double

        Public meleeAttacksRandomList As List(Of TMeleeAttack)
        Public meleeAttacks As List(Of TMeleeAttack)

        Private timerMissilesLaunched, timerMissileBullet, timerMissileArmed As DateTime
        Public bPrepareMissileLaunch As Boolean
        Private missileTargetPos As Vector3
        Private bStatsSaved As Boolean
        Private savedHealth, savedMaxHealth, savedArmor As Double
        Private savedModel As Model
        Private timerAliveGrace As DateTime
        Private bAliveGrace As Boolean
        Public bFlying As Boolean
        Private bFlightAnimStarted As Boolean
        Public speed, fwdSpeed As Vector3
        Private actionAnim As String, flightAnim As String
        Private flightDict As TAnimDict
        Public timerMovingFwd, timerMovingBwd, timerMovingLeft, timerMovingRight, timerMovingUp, timerMovingDown As DateTime
        Private bGoForward, bGoBack, bGoLeft, bGoRight As Boolean
        Private bGoUp As Boolean
        Private bGoDown As Boolean
        Private flightDirection As Vector3
        Private iGoForward, iGoBack, iGoUp As Double
        Private iGoDown, iGoLeft, iGoRight As Double
        Private fSpeed As Double
        Private fTargetHeight As Double
        Private curForce As Vector3

        Private tempSoundID1, tempSoundID2, ptfxID2, ptfxID3, ptfxID4, ptfxID5, ptfxID1 As Int32
        Private bFxPlayed As Boolean
        Private flightObj2 As Prop
        Private fEngineFxSize As Double
        Private bHSA_deploy, bActionAnimPlayed As Boolean
        Private lastSpeed, displaySpeed As Double
        Private bCrashed As Boolean
        Private crashTime As DateTime
        Private crashRagdollTime, flightAnimSpeed As Double
        Private lastLeftTime, lastRightTime, lastLevelTime, lastBoostTime As DateTime
        Private bParachuteRemoved, bLandingCleanupDone As Boolean
        Private bHSA_paused As Boolean
        Public bHighSpeedAttach As Boolean
        Private tickCounter As Int32
        Private smoothedHeading, smoothedTurnRate As Double
        Private bUserAlive As Boolean
        Private armorRegenAccum As Double
        Private BFAAA, bLowHealth As Boolean
        Private bLowHealthSound As Boolean
        Private lowHealthSoundID As Int32
        Private bRightStepReady, bLeftStepReady As Boolean
        Private kj As Prop
        Private lastFlightRotation As Vector3
        Private displayHeight, sprintMultiplier As Double
        Private bSprintBoostSet As Boolean
        Private healthFlashLevel As Double
        Private armorFlashLevel As Double
        Private hitCount As Int16
        Private speedDialAngle, damage2Alpha, damageAlpha, diagAlpha, attackYawOffset As Double

        Private nearbyEntities As List(Of Entity)
        Private timerNearbyRefresh As DateTime
        Private timerLastShot As DateTime
        Private timerGunPoseStart As DateTime
        Public timeBetweenMGShots As Int32
        Public bClearAttackAnims
        Public bLaserBeamInProgress As Boolean
        Private timerLaserBeamStart As DateTime
        Private laserBeamDuration As Int32
        Public laserBeamType As Int16
        Public laserBeamTarget As Vector3


        Private timerLaserPoseStart, timerLastBeamExplosion As DateTime
        Private bLaserLoopPending As Boolean

        Private poseAnimDict As TAnimDict
        Private poseAnimName As String 'anim name
        Private bLaserStartFx As Boolean 'prepare mode on
        Private poseAnimTime, poseHeadingOffset, beamPower As Double 'anim precision factor vars
        Private bBothHandsPose As Boolean


        ''' <summary>
        ''' These Shared fields are common to every TIronMan instance, so all characters share the
        ''' same lastHealth, lastArmor, victim list and missile list.
        ''' </summary>
        Private Shared lastHealth As Int32 = 0
        Private Shared lastArmor As Int32 = 0
        Private Shared timerNoRagdoll As DateTime = Now
        Private Shared victimList As New List(Of TVictim)
        Private Shared missileList As New List(Of TMissile)

        Public Function getGunModeID() As TGunMode
            Return gunMode
        End Function

        ''' <summary>
        ''' Returns False only when the armor lacks the weapon. While a laser beam is in progress,
        ''' the mode stays unchanged but True is returned. machineGun is accepted with only a
        ''' grenade gun, and missiles with only a hammer drone gun.
        ''' </summary>
        Public Function setGunModeID(ByVal id As TGunMode) As Boolean
            If bLaserBeamInProgress = False Then
                If id = TGunMode.chestRep AndAlso armor.bHaveChestRepGun = False Then Return False
                If id = TGunMode.handRep AndAlso armor.bHaveHandRepGun = False Then Return False
                If id = TGunMode.handRep2x AndAlso armor.bHave2xHandRepGun = False Then Return False
                If id = TGunMode.machineGun AndAlso armor.bHaveMachineGun = False AndAlso armor.bHaveGrenadeGun = False Then Return False
                If id = TGunMode.darts AndAlso armor.bHaveDartsGun = False Then Return False
                If id = TGunMode.missiles AndAlso armor.bHaveMissileGun = False AndAlso armor.bHaveHammerDroneGun = False Then Return False
                gunMode = id
            End If
            Return True
        End Function

        ''' <summary>
        ''' Needs mainTarget to be set. The colour follows bEnemy: Blue when true, Red when false,
        ''' and IsFriendly is its negation. The blip is kept in targetBlip for removeBlip.
        ''' </summary>
        Public Sub attachBlip()
            targetBlip = mainTarget.AddBlip
            targetBlip.IsFriendly = Not bEnemy
            If bEnemy Then targetBlip.Color = BlipColor.Blue Else targetBlip.Color = BlipColor.Red
        End Sub

        Public Sub removeBlip()
            If Not targetBlip Is Nothing Then targetBlip.Remove()
        End Sub

        ''' <summary>
        ''' handRep2x gets the single-hand label while flying, and any mode not matched falls
        ''' through to the chest label.
        ''' </summary>
        Public Function getGunModeStr() As String
            If gunMode = TGunMode.machineGun Then
                Return "Machine gun"
            ElseIf gunMode = TGunMode.darts Then
                Return "Darts"
            ElseIf gunMode = TGunMode.missiles Then
                Return "Missiles"
            ElseIf gunMode = TGunMode.handRep OrElse (bFlying AndAlso gunMode = TGunMode.handRep2x) Then
                Return "Hand Repulsor Beam"
            ElseIf gunMode = TGunMode.handRep2x Then
                Return "Two Hands Repulsor Beam"
            End If

            Return "Chest Repulsor Beam"
        End Function

        ''' <summary>
        ''' Returns False only when flightObj cannot be created; a failed flightObj2 is tolerated.
        ''' Props that already exist are reused, so a repeated call creates nothing new. Before
        ''' flightObj is made, the user is detached and clearObjects runs on the same model within
        ''' 1.5 of the user.
        ''' </summary>
        Private Function createFlightObjects() As Boolean
            If Not Exists(flightObj) Then
                user.Detach()

                clearObjects(modelFlightObj.Hash, user.Position, 1.5)

                flightObj = World.CreateProp(modelFlightObj, getCreationPos(15, 15), False, False)
                If Exists(flightObj) Then
                    flightObj.IsVisible = False
                    setCollision(flightObj, False, True)
                    flightObj.FreezePosition = True
                    flightEntity = flightObj
                Else
                    If bPlayer Then UI.ShowSubtitle("Ironman V - Error creating required objects...", 5000)
                    Return False
                End If
            End If

            If Not Exists(flightObj2) Then
                flightObj2 = World.CreateProp(modelFlightObj, getCreationPos(15, 15), False, False)
                If Exists(flightObj2) Then
                    flightObj2.IsVisible = False
                    setCollision(flightObj2, False, True)
                    flightObj2.FreezePosition = True
                End If
            End If

            Return Exists(flightObj)
        End Function

        Public Sub lampPoleTick()
            If Exists(lampPole) Then
            End If
        End Sub

        Public Sub lampPoleAttack()

        End Sub

        ''' <summary>
        ''' armorTick uses this to skip lock-on and, on the first frame of a melee press, to detach
        ''' the pole.
        ''' </summary>
        Public Function isUsingLampPole() As Boolean
            Return Exists(lampPole)
        End Function

    End Class

End Class
