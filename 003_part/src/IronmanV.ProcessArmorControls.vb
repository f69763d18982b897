' Reads the player's controls on each tick while the armor is equipped and turns them into actions
' on the shared TIronMan instance guyStatic: time scale, melee or pickup, flight toggling,
' movement timestamps and gun fire. A tick counter, iCountTimer, spaces out the costly entity
' scans through its modulo checks, while timestamps such as tickGrenadeLauncherPressed tell taps
' apart from holds. In dart or missile gun mode it also keeps up to ten missile locks in the
' shared missileTargets list: it adds them by ray cast and proximity search, prunes them through
' isValidMissileTarget and draws a lock marker on each one. The smoothed aim point
' vecStartCam_target carries from tick to tick and is the point every gun attack fires at.
Imports System.Math
Imports Bass.Net
Imports NAudio.Wave
Imports GTA
Imports GTA.Math
Imports System.Windows.Forms
Imports GTA.Native
Imports System.Drawing

Public Partial Class IronmanV
    Inherits Script

    Dim toggleQuietKey As Keys
    Dim detonateKey As Keys
    Dim toggleHelisAccuracyPlus As Keys
    Dim changeCam_Key As Keys
    Dim toggleHeliVisor_key As Keys

    ''' <summary>
    ''' Tick counter that serves as a scheduler: each block below runs only when its value is a
    ''' multiple of 100, 200, 250 or 1000.
    ''' </summary>
    Dim iCountTimer As Short
    Dim tickStartup As DateTime
    Dim tickStartup2 As DateTime

    ''' <summary>
    ''' Entity returned by THelper.getTargetedEntity. It is the fallback target for pickup, melee
    ''' and missile lock when ent_targetArmor is empty.
    ''' </summary>
    Private Shared lockCFS As Entity
    Private Shared bFiring As Boolean
    Private Shared bLookBehind As Boolean

    Dim tickLookBehind As DateTime
    Dim iGrenadeLauncherInUse As Boolean
    Dim bMeleeHeld As Boolean
    Dim tickGrenadeLauncherPressed As DateTime
    ''' <summary>
    ''' TIronMan instances that are checked when a lock is added, so that no lock goes on the user
    ''' of a non-enemy TIronMan.
    ''' </summary>
    Private Shared Blist_Iron_Man As List(Of TIronMan)

    Shared bBossUsingTIronMan As Boolean

    Private Shared bTargetInReach As Boolean
    Shared ent_targetArmor As Entity
    Private Shared lastAttacker As Entity
    Dim vecStartCam As Vector3
    Dim bGonnaUpdateStartPos As Boolean

    ''' <summary>
    ''' Ping-pong counters for the colour and alpha of the native lock sprite, stepped once per tick
    ''' in lock-on mode.
    ''' </summary>
    Dim iT_targetColor As Short
    Dim iT_targetIncrement As Short
    Dim iT_targetAlpha As Short
    Dim iT_targetIncrement_ As Short
    ''' <summary>
    ''' Current missile locks, capped at ten. Entries add themselves in the TMissileTarget
    ''' constructor and leave only through cleanupMissileTargets.
    ''' </summary>
    Private Shared missileTargets As List(Of TMissileTarget)
    ''' <summary>
    ''' Smoothed 3D aim point, eased toward the current aim on every tick. Every gun attack in this
    ''' file fires at this point.
    ''' </summary>
    Dim vecStartCam_target As Vector3
    ''' <summary>
    ''' Screen-space copy of vecStartCam_target, eased separately at half the distance per tick.
    ''' </summary>
    Private Shared vec2_target As Vector2
    Dim guyStatic As TIronMan

    ''' <summary>
    ''' Entry point for all armor input handling. It does nothing unless guyStatic.bArmorEquipped is
    ''' set, and it relies on the order of its steps: target detection first, then melee/pickup
    ''' resolution, then aim smoothing, then missile locking and firing.
    ''' </summary>
    Private Sub processArmorControls()
        Dim bShoot, bJumpPressed As Boolean
        Dim aimFactor As Double
        Dim aimPoint As Vector3
        Dim ignoreEnt As Entity
        Dim rayStart, rayEnd As Vector3
        Dim rayIgnore As Entity
        Dim newTarget As Entity
        Dim bAlreadyTargeted As Boolean
        Dim newLock As TMissileTarget
        Dim targetIndex As Integer
        Dim screenPos As Vector2
        Dim elapsed As Double
        Dim lockAnimTime As Integer
        Dim scale, scaleIdle As Double

        If guyStatic.bArmorEquipped Then
            updateArmorState()
            updateArmorEffects()
            updateArmorHud()
            If THelper.isButtonJustPressed(THelper.controls.INPUT_DETONATE) Then detonate()

            ' Firing means aim held without LT, or LB held on its own.
            bFiring = (THelper.isButtonPressed(THelper.controls.INPUT_AIM) AndAlso Not THelper.isButtonPressed(THelper.controls.INPUT_SCRIPT_LT)) OrElse THelper.isButtonPressed(THelper.controls.INPUT_SCRIPT_LB)

            bLookBehind = THelper.isButtonPressed(THelper.controls.INPUT_LOOK_BEHIND)
            ' Holding look-behind stamps the time, and the flag then stays true for 500 ms after
            ' release, so aim smoothing stays frozen briefly after the camera swings back.
            If bLookBehind Then
                tickLookBehind = Now
            Else
                bLookBehind = Now.Subtract(tickLookBehind).TotalMilliseconds < 500
            End If

            ' changeTimeScale(0.5) is called on every tick the key is held, and restoreTimeScale
            ' on every tick it is not.
            If THelper._iskeyPressed(toggleHeliVisor_key) Then
                THelper.changeTimeScale(0.5)
            Else
                THelper.restoreTimeScale()
            End If

            ' Refreshes the entity cache within 35 units of the player on each tick, before the
            ' periodic loops below iterate getEntitiesAround.
            THelper.reloadEntitiesAround(Game.Player.Character, 35, True, True)

            ' Every 1000 ticks, calls a native on each ped within 25 units. Each entity has its
            ' own Try, so one failure does not stop the loop.
            If iCountTimer Mod 1000 = 0 Then
                For Each nearEnt As Entity In THelper.getEntitiesAround()
                    Try
                        If THelper.Exists(nearEnt) AndAlso THelper.isPed(nearEnt) AndAlso nearEnt.Position.DistanceTo(Game.Player.Character.Position) < 25 Then
                            [Function].Call(CType(&H63F58F7C80513AADUL, Hash), nearEnt, False)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            ' Every 100 ticks, tests each nearby entity against the player with a native. On each
            ' match it calls a second native on the player and records the entity, so when several
            ' match, the last one in the loop ends up in lastAttacker.
            If iCountTimer Mod 100 = 0 Then
                For Each nearEnt As Entity In THelper.getEntitiesAround()
                    Try
                        If THelper.Exists(nearEnt) AndAlso [Function].Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), Game.Player.Character, nearEnt) Then
                            [Function].Call(CType(&HA72CD9CA74A5ECBAUL, Hash), Game.Player.Character)
                            lastAttacker = nearEnt
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            ' Precedence is (multiple of 100 AndAlso not flying) OrElse not high-speed attached.
            ' The lock is therefore refreshed on every tick unless bHighSpeedAttach is set, and in
            ' that case only every 100 ticks while grounded.
            If (iCountTimer Mod 100 = 0 AndAlso Not guyStatic.bFlying) OrElse Not guyStatic.bHighSpeedAttach Then lockCFS = THelper.getTargetedEntity(Nothing, 2, True, True, False, Nothing)

            ' While the input is up, the stamp keeps moving forward, so once it goes down the
            ' stamp marks the moment of the press.
            If Not iGrenadeLauncherInUse Then tickGrenadeLauncherPressed = Now
            iGrenadeLauncherInUse = THelper._iskeyPressed(toggleQuietKey) OrElse THelper.isButtonPressed(THelper.controls.INPUT_MELEE_ATTACK_LIGHT)
            ' During the first 250 ms of a press, bMeleeHeld latches. The lamp pole is detached
            ' only on the tick before the latch is set, so a single press detaches it at most
            ' once.
            If iGrenadeLauncherInUse AndAlso Now.Subtract(tickGrenadeLauncherPressed).TotalMilliseconds <= 250 Then
                If guyStatic.isUsingLampPole() AndAlso Not bMeleeHeld Then guyStatic.detachLampPole()
                bMeleeHeld = True
            End If

            ' Target search runs every 200 ticks, or on every tick while the melee input is held,
            ' but never while flying with a high-speed attach. It uses vecStartCam from the
            ' previous tick, because that value is recomputed further down.
            If (iCountTimer Mod 200 = 0 OrElse iGrenadeLauncherInUse) AndAlso Not (guyStatic.bFlying AndAlso guyStatic.bHighSpeedAttach) Then
                ignoreEnt = Game.Player.Character
                If guyStatic.bFlying Then ignoreEnt = guyStatic.flightEntity
                If Not guyStatic.bFlying Then
                    ' On foot, an entity up to 4 units in front wins. Otherwise a ray from the
                    ' camera reaches past the player's distance plus 15 units.
                    ent_targetArmor = getEntInFrontOff(Game.Player.Character, 4)
                    If Not THelper.Exists(ent_targetArmor) Then
                        ent_targetArmor = THelper.getTargetedDistEntity(GameplayCamera.Position, GameplayCamera.Position + vecStartCam * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position) + vecStartCam * 15, 15, ignoreEnt, 0.2)
                    End If
                Else
                    ' In flight, the ray starts just beyond the player (camera-to-player distance
                    ' + 0.2 along the view) and ends 50 units past the smoothed aim point.
                    ent_targetArmor = THelper.getTargetedDistEntity(GameplayCamera.Position + CSng(GameplayCamera.Position.DistanceTo(Game.Player.Character.Position) + 0.2) * vecStartCam, vecStartCam_target + vecStartCam * 50, 50, ignoreEnt, 0.2)
                End If
            End If

            ' In reach means there is a detected armor target, or else lockCFS is within 15 units
            ' or touching the player.
            bTargetInReach = THelper.Exists(ent_targetArmor) OrElse (THelper.Exists(lockCFS) AndAlso (lockCFS.Position.DistanceTo(Game.Player.Character.Position) < 15 OrElse lockCFS.IsTouching(Game.Player.Character)))

            ' Hold versus tap. Still latched more than 250 ms after the press, the input picks up
            ' the target. Released before then, it gives a melee hit. For example, hold 300 ms and
            ' the pickup fires at about 250 ms, and the latch clears so the release does nothing;
            ' release at 100 ms and you get meleeAttack.
            If bMeleeHeld AndAlso Now.Subtract(tickGrenadeLauncherPressed).TotalMilliseconds > 250 Then
                bMeleeHeld = False
                If THelper.Exists(ent_targetArmor) Then
                    guyStatic.pickupEntity(ent_targetArmor)
                ElseIf THelper.Exists(lockCFS) Then
                    guyStatic.pickupEntity(lockCFS)
                End If
            ElseIf Not iGrenadeLauncherInUse Then
                If bMeleeHeld Then
                    bMeleeHeld = False
                    If THelper.Exists(ent_targetArmor) Then
                        guyStatic.meleeAttack(ent_targetArmor, 1, False)
                    ElseIf THelper.Exists(lockCFS) AndAlso bTargetInReach Then
                        guyStatic.meleeAttack(lockCFS, 1, False)
                    End If
                End If
            End If

            ' Camera view direction with Z raised by 0.13 and not renormalised, so every ray and
            ' aim point built from it tilts slightly upward.
            vecStartCam = THelper.RotationToDirection(GameplayCamera.Rotation)
            vecStartCam.Z = CSng(vecStartCam.Z + 0.13)
            ' One-shot reset: when the flag is set, the smoothed aim point jumps to 35 units ahead
            ' and its screen position is recomputed, with no easing.
            If bGonnaUpdateStartPos Then
                bGonnaUpdateStartPos = False
                vecStartCam_target = GameplayCamera.Position + vecStartCam * 35
                vec2_target = THelper.Convert3dTo2d(vecStartCam_target)
            End If

            ' With no aim target, the goal is 35 units along the view. With one, the goal is bone
            ' 31086 for peds or the entity position otherwise, and the easing factor halves.
            aimPoint = GameplayCamera.Position + vecStartCam * 35
            aimFactor = 1
            If THelper.Exists(getAimTarget()) Then
                If THelper.isPed(getAimTarget()) Then
                    aimPoint = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, getAimTarget(), 31086, 0, 0, 0)
                Else
                    aimPoint = getAimTarget().Position
                End If
                aimFactor = 0.5
            End If
            If Not bLookBehind Then
                ' Exponential easing: each tick covers 70% of the remaining gap, or 35% with a
                ' target. For example, a 10-unit gap with a target shrinks by 3.5 units. The
                ' screen point covers half its gap.
                vecStartCam_target += (aimPoint - vecStartCam_target) * 0.7F * CSng(aimFactor)
                vec2_target += (THelper.Convert3dTo2d(vecStartCam_target) - vec2_target) * 0.5F
            End If

            ' Jump must be held for more than 150 ms without a break, since any release restamps
            ' tickStartup2. Flight then toggles at most once every 1000 ms.
            bJumpPressed = THelper.isButtonPressed(THelper.controls.INPUT_JUMP)
            If Not bJumpPressed Then tickStartup2 = Now
            If bJumpPressed AndAlso Now.Subtract(tickStartup2).TotalMilliseconds > 150 Then
                If Now.Subtract(tickStartup).TotalMilliseconds > 1000 Then
                    tickStartup = Now
                    guyStatic.toggleFlight(False)
                End If
            End If

            ' Stamps the last time each movement input was held, on guyStatic. changeCam_Key or
            ' fly-down stamps timerMovingUp, and toggleHelisAccuracyPlus or fly-up stamps
            ' timerMovingDown.
            If THelper.isButtonPressed(THelper.controls.INPUT_SPRINT) Then guyStatic.timerSprinting = Now
            If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY) Then guyStatic.timerMovingFwd = Now
            If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY) Then guyStatic.timerMovingBwd = Now
            If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY) Then guyStatic.timerMovingLeft = Now
            If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY) Then guyStatic.timerMovingRight = Now
            If THelper._iskeyPressed(changeCam_Key) OrElse THelper.isButtonPressed(THelper.controls.INPUT_SCRIPTED_FLY_ZDOWN) Then guyStatic.timerMovingUp = Now
            If THelper._iskeyPressed(toggleHelisAccuracyPlus) OrElse THelper.isButtonPressed(THelper.controls.INPUT_SCRIPTED_FLY_ZUP) Then guyStatic.timerMovingDown = Now

            ' Fly-down counts as shoot only on foot. While flying, the same input stamps a
            ' movement timer above instead.
            bShoot = THelper._iskeyPressed(detonateKey) OrElse THelper.isButtonPressed(THelper.controls.INPUT_SCRIPT_RB) OrElse (Not guyStatic.bFlying AndAlso THelper.isButtonPressed(THelper.controls.INPUT_SCRIPTED_FLY_ZDOWN))

            ' Lock-on mode needs dart or missile gun mode, no lamp pole in use, canLiftEnt true
            ' and no hammer drone gun. Every other case falls through to a plain attack at the
            ' smoothed aim point.
            If Not guyStatic.isUsingLampPole() AndAlso guyStatic.canLiftEnt() AndAlso (guyStatic.getGunModeID() = TGunMode.darts OrElse guyStatic.getGunModeID() = TGunMode.missiles) AndAlso Not guyStatic.armor.bHaveHammerDroneGun Then
                ' Every 250 ticks, tries to add one new lock: first a ray from 2 to 100 units
                ' along the view, then a proximity search within 100 units if the ray finds
                ' nothing usable.
                If iCountTimer Mod 250 = 0 Then
                    rayStart = GameplayCamera.Position + vecStartCam * 2
                    rayEnd = GameplayCamera.Position + vecStartCam * 100
                    rayIgnore = Game.Player.Character
                    If guyStatic.bFlying Then rayIgnore = guyStatic.flightEntity
                    newTarget = THelper.getTargetedDistEntity(rayStart, rayEnd, 100, rayIgnore, 0.2)
                    ' Invalid locks are pruned before the new one is chosen, which frees room
                    ' under the cap of ten.
                    cleanupMissileTargets()
                    ' The ray result is discarded if it is a non-ped in dart mode or a dead ped.
                    If THelper.Exists(newTarget) AndAlso ((Not THelper.isPed(newTarget) AndAlso guyStatic.getGunModeID() = TGunMode.darts) OrElse (THelper.isPed(newTarget) AndAlso newTarget.IsDead)) Then newTarget = Nothing
                    If Not THelper.Exists(newTarget) Then
                        THelper.reloadEntitiesAround(Game.Player.Character, 100, True, True)
                        newTarget = THelper.getTargetedEntity(Nothing, 4, True, True, True, Nothing)
                    End If
                    ' Dart mode accepts only peds, the other mode only peds or vehicles, and the
                    ' candidate must then pass isValidMissileTarget.
                    If THelper.Exists(newTarget) AndAlso Not THelper.isPed(newTarget) AndAlso guyStatic.getGunModeID() = TGunMode.darts Then newTarget = Nothing
                    If THelper.Exists(newTarget) AndAlso Not THelper.isPed(newTarget) AndAlso Not THelper.isVehicle(newTarget) Then newTarget = Nothing
                    If THelper.Exists(newTarget) AndAlso Not isValidMissileTarget(newTarget) Then newTarget = Nothing
                    ' The fallbacks lockCFS and then ent_targetArmor are taken as they are,
                    ' without the ped, vehicle or validity filters above.
                    If Not THelper.Exists(newTarget) AndAlso THelper.Exists(lockCFS) Then newTarget = lockCFS
                    If Not THelper.Exists(newTarget) AndAlso THelper.Exists(ent_targetArmor) Then newTarget = ent_targetArmor
                    ' A new lock is taken only while fewer than ten exist, and never for an entity
                    ' whose handle is already locked.
                    If THelper.Exists(newTarget) AndAlso missileTargets.Count < 10 Then
                        bAlreadyTargeted = False
                        For Each lockedTarget As TMissileTarget In missileTargets
                            If THelper.Exists(lockedTarget.target) AndAlso lockedTarget.target.Handle = newTarget.Handle Then
                                bAlreadyTargeted = True
                                Exit For
                            End If
                        Next
                        If Not bAlreadyTargeted Then
                            For Each ironMan As TIronMan In Blist_Iron_Man
                                Try
                                    ' Skips the user of any non-enemy TIronMan. Each entry has its
                                    ' own Try, so a broken entry cannot abort the scan.
                                    If Not ironMan.ai_enemy AndAlso THelper.Exists(ironMan.user) AndAlso ironMan.user.Handle = newTarget.Handle Then
                                        bAlreadyTargeted = True
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                        If Not bAlreadyTargeted Then
                            ' The constructor appends the lock to missileTargets itself, so the
                            ' returned object is not needed afterward.
                            newLock = New TMissileTarget(newTarget)
                            guyStatic.addMissile(newTarget)
                        End If
                    End If
                End If

                ' Draws a marker for each lock, at bone 31086 for peds and at the entity position
                ' otherwise. targetIndex is the lock's position in the list.
                For Each lockedTarget As TMissileTarget In missileTargets
                    Try
                        If THelper.Exists(lockedTarget.target) Then
                            targetIndex = missileTargets.IndexOf(lockedTarget)
                            If THelper.isPed(lockedTarget.target) Then
                                screenPos = THelper.Convert3dTo2d([Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, lockedTarget.target, 31086, 0, 0, 0))
                            Else
                                screenPos = THelper.Convert3dTo2d(lockedTarget.target.Position)
                            End If
                            ' When bBossUsingTIronMan is set, the native sprite uses the pulsing
                            ' alpha and colour counters. Otherwise a 300 ms lock-in animation
                            ' plays.
                            If bBossUsingTIronMan Then
                                [Function].Call(CType(&HE7FFAE5EBF23D890UL, Hash), "helicopterhud", "hud_lock", screenPos.X, screenPos.Y, 0.04, 0.07, 0, 255, CInt(iT_targetAlpha), 0, CInt(iT_targetColor))
                            Else
                                lockAnimTime = 300
                                elapsed = Now.Subtract(lockedTarget.timerTargetSet).TotalMilliseconds
                                If elapsed < lockAnimTime Then
                                    ' Scale grows with elapsed time but never drops below 0.8. At
                                    ' 150 ms, 150/300 = 0.5 clamps to 0.8, so the alpha is 50 ×
                                    ' 0.8 = 40. At 270 ms the scale is 0.9.
                                    scale = Max(0.8, elapsed / lockAnimTime)
                                    ' The thin dimension is multiplied by the aspect ratio so
                                    ' lines look equally thick both ways. At 1920×1080, 0.0018 ×
                                    ' 1.78 ≈ 0.0032.
                                    TMenu.drawRect(screenPos.X, screenPos.Y, 5, 0.0018 * (Game.ScreenResolution.Width / Game.ScreenResolution.Height), Color.FromArgb(CInt(50 * scale), 255, 255, 255))
                                    TMenu.drawRect(screenPos.X, screenPos.Y, 0.0018, 5, Color.FromArgb(CInt(50 * scale), 255, 0, 0))
                                    TMenu.drawRect(screenPos.X, screenPos.Y, 5, 0.0017 * (Game.ScreenResolution.Width / Game.ScreenResolution.Height), Color.FromArgb(CInt(150 * scale), 150, 0, 0))
                                    TMenu.drawRect(screenPos.X, screenPos.Y, 0.0017, 5, Color.FromArgb(CInt(150 * scale), 255, 0, 0))
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\TargetHUD_step_1.png", screenPos, New Vector2(CSng(0.054 * scale), CSng(0.094 * scale)), 0, Color.FromArgb(CInt(50 * scale), 255, 0, 0), 100, CShort(targetIndex), 0, 1, New Vector2(0.5F, 0.5F))
                                Else
                                    ' After the animation, each marker is drawn at a fixed 0.9
                                    ' scale in translucent white.
                                    scaleIdle = 0.9
                                    THelper.drawTextureAux(".\scripts\IronmanV Files\HUD\TargetHUD_step_1.png", screenPos, New Vector2(CSng(0.054 * scaleIdle), CSng(0.094 * scaleIdle)), 0, Color.FromArgb(100, 255, 255, 255), 100, CShort(targetIndex), 0, 1, New Vector2(0.5F, 0.5F))
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

                iT_targetColor += iT_targetIncrement
                ' Bounce: once the value leaves 50–255 (alpha 0–225), the step's sign flips, so
                ' the value goes one step past the bound before it heads back.
                If iT_targetColor < 50 OrElse iT_targetColor > 255 Then iT_targetIncrement = CShort(iT_targetIncrement * -1)
                iT_targetAlpha += iT_targetIncrement_
                If iT_targetAlpha < 0 OrElse iT_targetAlpha > 225 Then iT_targetIncrement_ = CShort(iT_targetIncrement_ * -1)
                ' Pruning stale locks right before firing keeps gone or out-of-view targets out of
                ' the shot.
                If bShoot Then
                    cleanupMissileTargets()
                    guyStatic.attackWithGuns(vecStartCam_target)
                End If
            Else
                If bShoot Then guyStatic.attackWithGuns(vecStartCam_target)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps a target only if it is on screen, is not a ped with negative health, is 2–105 units
    ''' from the player and lies near the view ray. The allowed miss equals the camera distance with
    ''' a floor of 1: an entity 30 units away may sit up to 30 units from the point 30 units along
    ''' the view, while one 0.5 units away gets a tolerance of 1.
    ''' </summary>
    Private Function isValidMissileTarget(ByVal ent As Entity) As Boolean
        Dim aimPos As Vector3
        Dim camDist As Double
        camDist = ent.Position.DistanceTo(GameplayCamera.Position)
        aimPos = GameplayCamera.Position + vecStartCam * CSng(camDist)
        If Not ent.IsOnScreen OrElse (THelper.isPed(ent) AndAlso ent.Health < 0) OrElse aimPos.DistanceTo(ent.Position) > Max(1, camDist * 1) OrElse ent.Position.DistanceTo(Game.Player.Character.Position) > 105 OrElse ent.Position.DistanceTo(Game.Player.Character.Position) < 2 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Walks the list backwards so that RemoveAt never shifts an index still to be visited. An
    ''' empty list skips the loop.
    ''' </summary>
    Private Sub cleanupMissileTargets()
        Dim i As Short
        Dim target As Entity
        For i = CShort(missileTargets.Count - 1) To 0 Step -1
            Try
                target = missileTargets(i).target
                ' Invalid locks are released on guyStatic as well as removed from the list, so
                ' both stay in step.
                If Not isValidMissileTarget(target) Then
                    guyStatic.removeMissileTarget(target)
                    missileTargets.RemoveAt(i)
                End If
            Catch ex As Exception
                ' Any exception, for example from a target that no longer exists, drops the entry
                ' without calling removeMissileTarget.
                missileTargets.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' One missile lock. Creating it registers it in the shared missileTargets, and timerTargetSet
    ''' drives the 300 ms lock-in animation.
    ''' </summary>
    Private Class TMissileTarget
        Public target As Entity = Nothing
        Public timerTargetSet As DateTime

        Public Sub New(ByVal e As Entity)
            target = e
            timerTargetSet = Now
            missileTargets.Add(Me)
        End Sub
    End Class

    Partial Public Class TIronMan
        Private attachedProp As Prop
        Private userBlip As Blip
        Private timerDestruction As DateTime
        Private bDestructionScheduled As Boolean
        Public ai_targetPos As Vector3
        Public ai_desiredPos As Vector3
        Private aiTimerDecision As DateTime
        Private aiTimerMove As DateTime
        Private aiTimerAttack As DateTime
        Private aiTimerShoot As DateTime
        Public aiBlip As Blip
        Private timerLastHit As DateTime
        Private timerLastDamage As DateTime
        Private hitCount As Short
        Private timerLastRecharge As DateTime
        Private timerLanding As DateTime
        Private timerTakeOff As DateTime
        Private landingPos As Vector3
        Private bLanding As Boolean
        Private liftedEntity As Entity
        Private bLifting As Boolean
        Private bThrowing As Boolean
        Private bHolding As Boolean
        Private bDropping As Boolean
        Private timerLift As DateTime
        Private bLiftInProgress As Boolean
        Private liftOffset As Vector3
        Private timerThrow As DateTime
        Private thrownEntity As Entity
        Private throwStartPos As Vector3
        Private throwDirection As Vector3
        Private bAnimPlaying As Boolean
        Private currentAnimDict As THelper.TAnimDict
        Private currentAnimName As String
        Private animSpeed As Double
        Private animBlendIn As Double
        Private animBlendOut As Double
        Private animFlags As Short
        Private timerAnimStarted As DateTime
        Private meleeTargetPos As Vector3
        Private timerMelee As DateTime
        Private meleeTarget As Entity
        Private timerMeleeHit As DateTime
        Private hitHandles As List(Of Integer)
        Private bMeleeHit As Boolean
        Private meleeComboStep As Short
        Private timerCombo As DateTime
        Private meleeForce As Double
        Private meleeDirection As Vector3
        Private bMeleeInProgress As Boolean
        Private bMeleeRandom As Boolean
        Private bMeleeFinished As Boolean
        Private timerAttackStarted As DateTime
        Private attackDuration As Double
        Private timerAttackEnded As DateTime
        Private bChargeAttack As Boolean
        Private chargeTarget As Entity
        Private chargeStartPos As Vector3
        Private chargeTargetPos As Vector3
        Private chargeStep As Short
        Private timerCharge As DateTime
        Private chargeSpeed As Double
        Private groundSlamPos As Vector3
        Private bGroundSlam As Boolean
        Private groundSlamForce As Double
        Private timerMissilePrepare As DateTime
        Private timerMissileLaunch As DateTime
        Private timerMissileReload As DateTime
        Private missileLaunchPos As Vector3
        Private bMissilesLaunched As Boolean
        Private flightPitch As Double
        Private flightRoll As Double
        Private flightYaw As Double
        Private flightModel As Model
        Private timerFlightToggle As DateTime
        Private bTakingOff As Boolean
        Private bHovering As Boolean
        Private flightAnimName As String
        Private flightAnimPrevious As String
        Private flightAnimDict As THelper.TAnimDict
        Private flightVelocity As Vector3
        Private speedFwd As Double
        Private speedSide As Double
        Private speedUp As Double
        Private accelFwd As Double
        Private accelSide As Double
        Private accelUp As Double
        Private maxSpeed As Double
        Private hoverHeight As Double
        Private flightRotation As Vector3
        Private soundFlight As Integer
        Private soundBoost As Integer
        Private soundHover As Integer
        Private soundLanding As Integer
        Private soundTakeOff As Integer
        Private soundWind As Integer
        Private soundRepulsor As Integer
        Private bThrusterFx As Boolean
        Private thrusterProp As Prop
        Private thrusterScale As Double
        Private bBoosting As Boolean
        Private bBoostStarted As Boolean
        Private boostSpeed As Double
        Private boostAccel As Double
        Private bSuperHeroLanding As Boolean
        Private timerSuperHeroLanding As DateTime
        Private landingSpeed As Double
        Private landingHeight As Double
        Private timerThrusterFx As DateTime
        Private timerBoostSound As DateTime
        Private timerWindSound As DateTime
        Private timerRepulsorSound As DateTime
        Private bHighSpeed As Boolean
        Private bHighSpeedStarted As Boolean
        Private bHighSpeedAttachStarted As Boolean
        Private highSpeedAttachHandle As Integer
        Private highSpeedAttachDist As Double
        Private highSpeedAttachHeight As Double
        Private bDamageProof As Boolean
        Public previousHealth As Integer
        Private damageMultiplier As Double
        Private bDying As Boolean
        Private bDead As Boolean
        Private bRespawning As Boolean
        Private deathSound As Integer
        Private wreckProp As Prop
        Private timerDeath As DateTime
        Private damagedEntities As List(Of Entity)
        Private timerVictims As DateTime
        Private lastPosition As Vector3
        Private travelledDistance As Double
        Private lastSpeed As Double
        Private bCollided As Boolean
        Private collisionForce As Double
        Private collisionSpeed As Double
        Private collisionCount As Short
        Private gunRange As Double
        Private gunDamage As Double
        Private gunSpread As Double
        Private gunRecoil As Double
        Private gunForce As Double
        Private gunTargets As List(Of Entity)
        Private timerGunShot As DateTime
        Private timerMGShot As DateTime
        Private timerGrenadeShot As DateTime
        Public timeBetweenGrenadeShots As Integer
        Private timerLaserBeam As DateTime
        Private laserBeamDuration As Integer
        Private timerLaserSound As DateTime
        Private timerLaserFx As DateTime
        Private bAttackAnimPlaying As Boolean
        Private attackAnimDict As THelper.TAnimDict
        Private attackAnimName As String
        Private bAimAnim As Boolean
        Private aimPitch As Double
        Private aimHeading As Double
        Private aimBlend As Double
        Private bAimAnimStarted As Boolean
        ''' <summary>
        ''' Shared across every TIronMan instance, not kept per instance.
        ''' </summary>
        Private Shared trackedEffects As List(Of TEffect) = New List(Of TEffect)

        ''' <summary>
        ''' Sets the destruction flag and stamps the time when it was requested. Calling it again
        ''' restarts the stamp.
        ''' </summary>
        Public Sub scheduleDestruction()
            bDestructionScheduled = True
            timerDestruction = Now
        End Sub

        ''' <summary>
        ''' Returns the current gunMode. processArmorControls compares it against darts and missiles
        ''' to decide whether lock-on targeting runs.
        ''' </summary>
        Public Function getGunModeID() As TGunMode
            Return gunMode
        End Function
    End Class

End Class
