' Drives one armored flier, player or computer-controlled: gun-mode selection is checked against
' the armor's unlocked weapons, and a per-tick AI routine picks a target, steers the flight entity
' toward it and fires. processAI is the hub: it rebuilds the target at most once a second, derives
' ai_targetPos and ai_desiredPos, then hands off to processAI_Movement for forces and
' processAI_Attack for shooting, with isEnemyPed and findPatrolTarget supplying target choices.
' Pacing comes from DateTime fields compared against Now, so each behavior runs on its own
' cooldown. Helpers for the hidden flight props, lamp-pole handling and lifting or throwing
' entities share the ai_ fields that track pickup and throw state.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports GTA.Control
Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        ''' <summary>
        ''' Current weapon mode; setGunModeID refuses modes the armor lacks, but processAI_Attack
        ''' assigns it directly without those checks.
        ''' </summary>
        Private _gunModeID As TGunMode
        Private _gm As Blip
        ''' <summary>
        ''' _lastAttack and _pendingAttack drive the delayed self-destruct in processAI: while
        ''' pending, the flier is pushed backward with sparks, and once more than 1000 ms have
        ''' passed since _lastAttack an explosion is added and the ped is killed.
        ''' </summary>
        Private _lastAttack As DateTime
        Private _pendingAttack As Boolean

        ''' <summary>
        ''' Start of the current firing burst; processAI only fires during the first 5000 ms after
        ''' it and restarts it after 2500 ms without shots, giving bursts separated by pauses.
        ''' </summary>
        Private ai_burstStart As DateTime
        Private ai_lastShot As DateTime
        Private ai_lastGunSwitch As DateTime
        ''' <summary>
        ''' processAI_Attack spaces lamp-pole attacks at least 25000 ms apart using this time.
        ''' </summary>
        Private ai_lastLampPoleAttack As DateTime
        Private ai_lastBooster As DateTime
        Private ai_lastFindTarget As DateTime
        Private ai_lastErrorCheck As DateTime
        Private ai_lastFindPatrolTarget As DateTime
        ''' <summary>
        ''' Wandering aim point that drifts 20% toward the target on each attack tick, so healthy
        ''' targets are not hit dead-on at once.
        ''' </summary>
        Private ai_aimPos As Vector3
        ''' <summary>
        ''' Prop held as a pole weapon; its existence alone is what isUsingLampPole reports.
        ''' </summary>
        Private ai_lampPoleObj As Prop
        ''' <summary>
        ''' Entity currently lifted; while it exists canLiftEnt returns False, so at most one entity
        ''' is held.
        ''' </summary>
        Private ai_liftingEntity As Entity
        Private ai_pickupInProgress As Boolean
        Private ai_dropInProgress As Boolean
        Private ai_throwingEntity As Boolean
        Private ai_throwingEntityPreventAnim As Boolean
        Private ai_throwingEntityStart As DateTime
        Private ai_dropAfterThrow As Boolean
        Private ai_thrownEntity As Entity
        Private ai_throwTarget As Vector3
        ''' <summary>
        ''' pickupEntity resets this to 0, and throwPickupEnt accepts a throw only once it is
        ''' non-zero.
        ''' </summary>
        Private ai_pickupStage As Short
        Private ai_pickupStart As DateTime
        Private ai_pickupPos As Vector3

        Private bActionInProgress As Boolean
        ''' <summary>
        ''' Particle effect handle that processAI stops when the AI ped dies.
        ''' </summary>
        Private ptfxHandle As Integer
        ''' <summary>
        ''' Second invisible, frozen prop with collision off, created by initVars next to flightObj;
        ''' unlike flightObj, failing to create it does not make initVars fail.
        ''' </summary>
        Private dataFlightObj2 As Prop
        ''' <summary>
        ''' Gates the spark effect in processAI, which plays when this value is a multiple of 50.
        ''' </summary>
        Private handChest As Integer
        ''' <summary>
        ''' Rotation the flier should face, recomputed by processAI_Movement toward ai_targetPos
        ''' with pitch clamped to the range -25 to 25.
        ''' </summary>
        Private flightTargetRot As Vector3
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Public Function setGunModeID(ByVal id As TGunMode) As Boolean
            ' While a laser beam is running the mode stays unchanged but True is still returned;
            ' False comes only from a missing weapon.
            If bLaserBeamInProgress = False Then
                If id = TGunMode.chestRep AndAlso armor.bHaveChestRepGun = False Then Return False
                If id = TGunMode.handRep AndAlso armor.bHaveHandRepGun = False Then Return False
                If id = TGunMode.handRep2x AndAlso armor.bHave2xHandRepGun = False Then Return False
                ' Machine-gun mode is accepted if either the machine gun or the grenade gun is
                ' owned, since both use this mode; missiles likewise accept the hammer drone gun.
                If id = TGunMode.machineGun AndAlso armor.bHaveMachineGun = False AndAlso armor.bHaveGrenadeGun = False Then Return False
                If id = TGunMode.darts AndAlso armor.bHaveDartsGun = False Then Return False
                If id = TGunMode.missiles AndAlso armor.bHaveMissileGun = False AndAlso armor.bHaveHammerDroneGun = False Then Return False
                _gunModeID = id
            End If
            Return True
        End Function

        Public Sub attachBlip()
        End Sub

        Public Sub removeBlip()
            If _gm IsNot Nothing Then _gm.Remove()
        End Sub

        Public Function getGunModeStr() As String
            ' Shared modes report whichever weapon the armor has: the grenade gun label replaces
            ' the machine gun, the hammer drone label replaces missiles.
            If _gunModeID = TGunMode.machineGun Then Return If(armor.bHaveGrenadeGun, "Grenade gun", "Machine gun")
            If _gunModeID = TGunMode.darts Then Return "Darts"
            If _gunModeID = TGunMode.missiles Then Return If(armor.bHaveHammerDroneGun, "Hammer Drone gun", "Missiles")
            ' While flying, the two-hand mode shows the single-hand label; any mode not matched
            ' here falls back to the chest beam label.
            If _gunModeID = TGunMode.handRep OrElse (bFlying AndAlso _gunModeID = TGunMode.handRep2x) Then Return "Hand Repulsor Beam"
            If _gunModeID = TGunMode.handRep2x Then Return "Two Hands Repulsor Beam"
            Return "Chest Repulsor Beam"
        End Function

        Public Sub delete()
            ' Removes the AI map blip if present, then switches the armor off through toggleArmor.
            If blipExists(aiBlip) Then aiBlip.Remove()
            toggleArmor(False, True, True)
        End Sub

        ''' <summary>
        ''' Runs each tick for computer-controlled fliers only, in a fixed order: self-destruct
        ''' handling, death check, booster cooldown, keeping airborne, target refresh, position
        ''' derivation, then movement and attack.
        ''' </summary>
        Private Sub processAI()
            If bPlayer Then Return
            If _pendingAttack Then
                Dim diff = Now.Subtract(_lastAttack)
                If diff.TotalMilliseconds > 1000 Then
                    World.AddExplosion(user.Position, ExplosionType.Boat, 1, 0.3)
                    user.Kill()
                Else
                    ' Sparks appear only when handChest is a multiple of 50, while the backward
                    ' push with a small upward lift applies on every tick until the explosion.
                    If handChest Mod 50 = 0 Then ptfx_triggerOnPedBone(user, 31086, "scr_fbi3_elec_sparks", "scr_fbi3", New Vector3(0, 0, 0), New Vector3(0, 0, 0), 1 + rnd.NextDouble() * 1.5)
                    flightEntity.ApplyForce(RotationToDirection(flightEntity.Rotation) * -1 + Vector3.WorldUp * 0.25)
                End If
            End If
            ' On death the effect and flight are stopped and an exception is thrown, so nothing
            ' below runs for a dead ped and the caller's handler takes over.
            If user.IsDead Then
                ptfx_stop(ptfxHandle)
                If bFlying Then toggleFlight(False)
                Throw New Exception("ai dead")
            End If
            ' For 1000 ms after a booster, nothing further runs, leaving the boost motion
            ' undisturbed.
            If Now.Subtract(ai_lastBooster).TotalMilliseconds < 1000 Then Return
            ' A grounded AI is put back into flight with the idle flight animation, retried at
            ' most once a second through ai_lastErrorCheck.
            If Not bFlying Then
                bAttackInProgress = False
                If Now.Subtract(ai_lastErrorCheck).TotalMilliseconds > 1000 Then
                    ai_lastErrorCheck = Now
                    Me.toggleFlight(True)
                    anim_playPedAnim(user, animFlight.dict, "idle", animSpeed, animFlags.repeat, False)
                End If
            End If
            Dim ped As Ped
            Dim heading As Vector3 = RotationToDirection(user.Rotation)
            heading.Z = 0
            'build targeting
            If Exists(ai_target) AndAlso (ai_target.IsDead OrElse (isVehicle(ai_target) AndAlso CType(ai_target, Vehicle).IsDriveable = False)) Then ai_target = Nothing
            ' Dead targets and undriveable vehicles were dropped just above. A new search runs at
            ' most once a second and never during a pending self-destruct, and only when there is
            ' no target or the target is the player, so a real opponent replaces following the
            ' player.
            If _pendingAttack = False AndAlso Now.Subtract(ai_lastFindTarget).TotalMilliseconds > 1000 Then
                ai_lastFindTarget = Now
                If Not Exists(ai_target) OrElse ai_target.Handle = Game.Player.Character.Handle Then
                    ' Scans human peds within 50 units and keeps the first that qualifies: an ally
                    ' accepts peds matched by the native check against the player or this flier,
                    ' hostile fliers, cops, SWAT or army while the player is wanted, or a
                    ' relationship value of 5 with the player either way; a hostile flier accepts
                    ' allied fliers.
                    Dim peds() As Ped = World.GetNearbyPeds(user.Position, 50)
                    For Each ped In peds
                        Try
                            If Exists(ped) AndAlso ped.IsAlive AndAlso ped.IsHuman AndAlso (ai_enemy = True OrElse ped.Handle <> Game.Player.Character.Handle) AndAlso ped.Handle <> user.Handle Then
                                If (ai_enemy = False AndAlso (Native.Function.Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), Game.Player.Character, ped) OrElse
                                                              Native.Function.Call(Of Boolean)(CType(&HC86D67D52A707CF8UL, Hash), user, ped) OrElse
                                                              isEnemyPed(ped.Handle, True))) OrElse
                                   (ai_enemy AndAlso isEnemyPed(ped.Handle, False)) OrElse
                                   (ai_enemy = False AndAlso bPlayerWantedLevel > 0 AndAlso (getPedType(ped) = pedType.Cop OrElse getPedType(ped) = pedType.SWAT OrElse getPedType(ped) = pedType.Army)) OrElse
                                   (ai_enemy = False AndAlso (Native.Function.Call(Of Integer)(Hash.GET_RELATIONSHIP_BETWEEN_PEDS, Game.Player.Character, ped) = 5 OrElse
                                                              Native.Function.Call(Of Integer)(Hash.GET_RELATIONSHIP_BETWEEN_PEDS, ped, Game.Player.Character) = 5)) Then
                                    ' A hostile flier skips peds another flier already targets,
                                    ' spreading targets out; an allied flier skips allied fliers
                                    ' even if they matched above.
                                    If ai_enemy Then
                                        Dim taken As Boolean = False
                                        For Each ironMan In ibs
                                            Try
                                                If Exists(ironMan.user) AndAlso Exists(ironMan.ai_target) AndAlso ironMan.user.Handle <> user.Handle AndAlso ironMan.ai_target.Handle = ped.Handle Then
                                                    taken = True
                                                    Exit For
                                                End If
                                            Catch
                                            End Try
                                        Next
                                        If taken Then Continue For
                                    Else
                                        If isEnemyPed(ped.Handle, False) Then Continue For
                                    End If
                                    ai_target = ped
                                    Exit For
                                End If
                            End If
                        Catch
                        End Try
                    Next
                End If
            End If
            If Exists(ai_target) Then
                ' An ally more than 30 units from the player abandons its target and heads back to
                ' the player.
                If ai_enemy = False AndAlso Game.Player.Character.Position.DistanceTo(user.Position) > 30 Then ai_target = Game.Player.Character
                Dim dir = Vector3.Normalize(ai_target.Position - user.Position)
                ' If map geometry blocks the straight line to the target, the target point moves
                ' to the next street position near it.
                Dim res = World.Raycast(user.Position + dir, ai_target.Position - dir * 2, IntersectOptions.Map, flightEntity)
                If res.DitHitAnything = False Then ai_targetPos = ai_target.Position Else ai_targetPos = World.GetNextPositionOnStreet(ai_target.Position)
                ' The hover spot is 10 units from the target on the flier's side, 0.25 above the
                ' target. Example: target (0,0,0), flier (20,0,30): the direction is about
                ' (0.555,0,0.832), giving (5.55,0,8.32), and the Z override makes it
                ' (5.55,0,0.25).
                ai_desiredPos = ai_targetPos + Vector3.Normalize(user.Position - ai_targetPos) * 10
                ai_desiredPos.Z = ai_targetPos.Z + 0.25
            Else
                ' With no target, the patrol search runs; a random point around the flier at
                ' radius 300 is snapped to a street and raised 25 whenever the flier is within 10
                ' units of its hover spot or there is no target point.
                If _pendingAttack = False Then findPatrolTarget()
                If user.Position.DistanceTo(ai_desiredPos) < 10 OrElse ai_targetPos = Vector3.Zero Then
                    ai_desiredPos = Vector3.Zero
                    ai_targetPos = Vector3.Zero
                    Dim pos As Vector3 = user.Position.Around(300) + Vector3.WorldUp * 25
                    Dim dir = Vector3.Normalize(pos - user.Position)
                    Dim res = World.Raycast(user.Position + dir, pos - dir * 2, IntersectOptions.Map, flightEntity)
                    ai_targetPos = World.GetNextPositionOnStreet(pos) + Vector3.WorldUp * 25
                    ai_desiredPos = ai_targetPos + Vector3.Normalize(user.Position - ai_targetPos) * 10
                    ai_desiredPos.Z = ai_targetPos.Z + 0.25
                End If
            End If
            ' Movement runs only when a hover spot is set.
            If ai_desiredPos <> Vector3.Zero Then processAI_Movement()
            ' Firing needs the target point within 30 units, and for an ally a target other than
            ' the player; shots happen only inside the first 5000 ms of a burst.
            If ai_targetPos.DistanceTo(user.Position) < 30 AndAlso Exists(ai_target) AndAlso (ai_enemy OrElse ai_target.Handle <> Game.Player.Character.Handle) Then
                If Now.Subtract(ai_burstStart).TotalMilliseconds < 5000 Then
                    ai_lastShot = Now
                    processAI_Attack()
                End If
            End If
            ' After 2500 ms without a shot the burst restarts so fire resumes; with the hammer
            ' drone in machine-gun mode it restarts on every tick, so firing never pauses.
            If Now.Subtract(ai_lastShot).TotalMilliseconds > 2500 OrElse (armor.bHaveHammerDroneGun AndAlso _gunModeID = TGunMode.machineGun) Then ai_burstStart = Now
        End Sub

        ''' <summary>
        ''' Returns True when handle belongs to a listed flier whose ai_enemy equals b: True looks
        ''' for hostile fliers, False for allied ones. Entries that throw during the check are
        ''' skipped.
        ''' </summary>
        Private Function isEnemyPed(ByVal handle As Integer, ByVal b As Boolean) As Boolean
            For Each ironMan In ibs
                Try
                    If Exists(ironMan.user) AndAlso ((ironMan.ai_enemy AndAlso b = True) OrElse (ironMan.ai_enemy = False AndAlso b = False)) AndAlso ironMan.user.Handle = handle Then Return True
                Catch
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' At most once a second, an ally retargets the player; a hostile flier takes the first
        ''' entry after orderListByDistance of living humans within 50 units that are not hostile
        ''' fliers and not riding a train, or clears its target if none are left.
        ''' </summary>
        Private Sub findPatrolTarget()
            If Now.Subtract(ai_lastFindPatrolTarget).TotalMilliseconds > 1000 Then
                ai_lastFindPatrolTarget = Now
                If ai_enemy = False Then
                    ai_target = Game.Player.Character
                Else
                    Try
                        Dim list As New List(Of Entity)
                        Dim peds() As Ped = World.GetNearbyPeds(user, 50)
                        For Each ped In peds
                            Try
                                If Exists(ped) AndAlso ped.Handle <> user.Handle AndAlso isEnemyPed(ped.Handle, ai_enemy) = False AndAlso ped.IsAlive AndAlso ped.IsHuman Then
                                    If Exists(ped.CurrentVehicle) AndAlso ped.CurrentVehicle.Model.IsTrain Then Continue For
                                    list.Add(ped)
                                End If
                            Catch
                            End Try
                        Next
                        If list.Count > 0 Then
                            orderListByDistance(list, user.Position, True)
                            ai_target = list(0)
                        Else
                            ai_target = Nothing
                        End If
                    Catch
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Called only during a burst with a target in range; either starts a lamp-pole attack or
        ''' aims and fires the current gun.
        ''' </summary>
        Private Sub processAI_Attack()
            ' A target moving under 10 within 15 units triggers a lamp-pole attack instead of
            ' gunfire; the 25000 ms cooldown is used up even when an ally skips it because the
            ' player stands within 5 units of the target.
            If Now.Subtract(ai_lastLampPoleAttack).TotalMilliseconds > 25000 AndAlso Exists(ai_target) AndAlso (ai_target.Velocity.Length() < 10 AndAlso ai_target.Position.DistanceTo(user.Position) < 15) Then
                ai_lastLampPoleAttack = Now
                If ai_enemy = False AndAlso ai_target.Position.DistanceTo(Game.Player.Character.Position) < 5 Then Return
                ai_lampPoleAttack(ai_target, False)
                Return
            End If
            If bActionInProgress OrElse isActionInProgress() Then Return
            Dim useMM_G As Boolean = False
            ' Within 10 units of the player, an ally forces the machine gun and marks useMM_G so
            ' the vehicle rule below keeps that mode, or holds fire entirely if it carries the
            ' hammer drone gun.
            If ai_enemy = False AndAlso ai_target.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                If armor.bHaveHammerDroneGun Then Return
                useMM_G = True
                _gunModeID = TGunMode.machineGun
            End If
            Dim _targetPos As Vector3 = ai_targetPos
            Dim v As Vehicle = Nothing
            Dim ent = ai_target
            If Exists(ai_target) AndAlso isPed(ai_target) Then
                ' Peds are aimed 0.25 above their origin by default; a ped in a vehicle makes that
                ' vehicle the line-of-sight entity and, unless useMM_G is set, selects missiles.
                _targetPos = ai_target.GetOffsetInWorldCoords(Vector3.RelativeTop * 0.25)
                v = CType(ai_target, Ped).CurrentVehicle
            End If

            If Exists(ai_target) Then
                ' Peds under 220 health are aimed at a fixed bone; otherwise ai_aimPos is reseeded
                ' within 7 units when it strays past 10, used, then moved 20% closer. Example: 8
                ' units off becomes 6.4 off.
                If ai_target.Health < 220 AndAlso isPed(ai_target) Then
                    _targetPos = getPedBonePos(ai_target, 24818, Nothing)
                Else
                    If ai_aimPos.DistanceTo(ai_target.Position) > 10 Then ai_aimPos = ai_target.Position.Around(7)
                    _targetPos = ai_aimPos
                    ai_aimPos += (ai_target.GetOffsetInWorldCoords(Vector3.Zero) - ai_aimPos) * 0.2
                End If
            End If

            ' The direction starts slightly right of and above the flier's origin, and
            ' attackWithGuns gets a point 50 units along it.
            Dim _targetDir As Vector3 = Vector3.Normalize(_targetPos - user.GetOffsetInWorldCoords(Vector3.RelativeRight * 0.2 + Vector3.RelativeTop * 0.1))

            If Exists(v) Then
                If useMM_G = False Then _gunModeID = TGunMode.missiles
                ent = v
            End If
            ' With no clear line of sight to the target or its vehicle nothing fires, and the
            ' weapon-switch timer below is skipped as well.
            If Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, user, ent, 17) = False Then Return
            attackWithGuns(user.Position + _targetDir * 50)
            ' Every 15000 ms the weapon flips at random between machine gun and missiles, and
            ' ai_burstStart moves 5 s into the future, so the burst can keep firing for up to 10
            ' s.
            If Now.Subtract(ai_lastGunSwitch).TotalMilliseconds > 15000 Then
                ai_lastGunSwitch = Now
                If rnd.NextDouble() < 0.5 Then
                    _gunModeID = TGunMode.machineGun
                Else
                    _gunModeID = TGunMode.missiles
                End If
                ai_burstStart = Now.Add(New TimeSpan(0, 0, 5))
                ai_lastShot = Now
            End If
        End Sub

        ''' <summary>
        ''' Pushes the flight entity toward ai_desiredPos with a force of distance divided by 20, so
        ''' 40 units away gives 2; three short rays steer it around obstacles.
        ''' </summary>
        Private Sub processAI_Movement()
            If bActionInProgress OrElse isActionInProgress() Then Return
            Dim dir As Vector3 = Vector3.Normalize(ai_desiredPos - user.Position)
            Dim dirOnly As Vector3 = user.Position + dir * 1
            Dim target = user.Position
            Dim distance = target.DistanceTo(ai_desiredPos)
            Dim speedFactor As Double = 1
            speedFactor = distance / 20
            setCollision(user, False, True)
            Dim topRayHit As Boolean = False
            Dim frontRayHit As Boolean = False
            Dim botRayHit As Boolean = False
            ' Rays run from 0.5 to 1.3 above and below the flight entity and from just behind it
            ' to 1 unit ahead; left and right are only the ray ends.
            Dim left = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeTop * 0.5)
            Dim right = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeTop * 1.3)
            Dim res As RaycastResult
            res = World.Raycast(left, right, IntersectOptions.Everything, flightEntity)
            topRayHit = res.DitHitAnything
            left = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeBottom * 0.5)
            right = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeBottom * 1.3)
            res = World.Raycast(left, right, IntersectOptions.Everything, flightEntity)
            botRayHit = res.DitHitAnything
            left = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeFront * -0.1)
            right = flightEntity.GetOffsetInWorldCoords(Vector3.RelativeFront)
            res = World.Raycast(left, right, IntersectOptions.Everything, flightEntity)
            frontRayHit = res.DitHitAnything
            Dim v As Vector3 = Vector3.Normalize(dirOnly - user.Position) * CType(speedFactor, Single)
            ' A hit above lowers the force's Z to -0.2 and a hit below raises it to 0.2; a hit
            ' ahead overrides both with the reverse of the facing direction, else a hit above uses
            ' the ped's facing tilted down.
            If topRayHit Then
                v.Z = -0.2
            ElseIf botRayHit Then
                v.Z = 0.2
            End If
            If frontRayHit Then
                v = RotationToDirection(flightEntity.Rotation) * -1
            ElseIf topRayHit Then
                Dim userDir = RotationToDirection(user.Rotation)
                userDir.Z = -0.2
                v = userDir
            End If
            Dim maxSpeed As Double = 45
            ' Force applies only below a speed cap: 45 without a target, otherwise the larger of
            ' twice the target's speed and half the distance clamped to 5..80. Example: 100 units
            ' away at 30 speed gives max(50, 60) = 60.
            If Exists(ai_target) Then maxSpeed = Max(Max(5, Min(80, ai_target.Position.DistanceTo(user.Position) * 0.5)), ai_target.Velocity.Length() * 2)
            If speed.Length() < maxSpeed Then flightEntity.ApplyForce(v)
            flightTargetRot = directionToRotation(Vector3.Normalize(ai_targetPos - user.Position), 0)
            flightTargetRot.X = Max(-25, Min(25, flightTargetRot.X))
        End Sub

        ''' <summary>
        ''' Makes sure the invisible, frozen flight prop with collision off exists and becomes
        ''' flightEntity; existing props are reused, and False comes only when it cannot be created,
        ''' shown to a player as a subtitle.
        ''' </summary>
        Private Function initVars() As Boolean
            If Not Exists(flightObj) Then
                ' Before creating it, the user is detached and props of the same model within 1.5
                ' units are cleared.
                user.Detach()
                clearObjects(OBJ_PARACHUTES.Hash, user.Position, 1.5, user)

                flightObj = World.CreateProp(OBJ_PARACHUTES, getCreationPos(15, 15), False, False)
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
            If Not Exists(dataFlightObj2) Then
                dataFlightObj2 = World.CreateProp(OBJ_PARACHUTES, getCreationPos(15, 15), False, False)
                If Exists(dataFlightObj2) Then
                    dataFlightObj2.IsVisible = False
                    setCollision(dataFlightObj2, False, True)
                    dataFlightObj2.FreezePosition = True
                End If
            End If
            Return Exists(flightObj)
        End Function

        Public Sub lampPoleTick()
            If Exists(ai_lampPoleObj) = False Then Return
        End Sub

        Public Sub lampPoleAttack()

        End Sub

        Public Function isUsingLampPole() As Boolean
            Return Exists(ai_lampPoleObj)
        End Function

        ''' <summary>
        ''' A held prop that is not the pole model is attached to a new invisible pole prop set to
        ''' its position and rotation, and that carrier is the one pushed down and released; if
        ''' creation fails the prop itself is pushed.
        ''' </summary>
        Public Sub detachLampPole()
            If isUsingLampPole() = False Then Return
            ai_lampPoleObj.Detach()
            If ai_lampPoleObj.Model.Hash <> -1063472968 Then
                Dim poleModel As New Model(-1063472968)
                Dim o = World.CreateProp(poleModel, getCreationPos(15, 15), False, False)
                If Exists(o) Then
                    Dim pos = ai_lampPoleObj.Position
                    Dim rot = ai_lampPoleObj.Rotation
                    ai_lampPoleObj.AttachTo(o, 0)
                    o.IsVisible = False
                    o.Position = pos
                    o.Rotation = rot
                    ai_lampPoleObj.IsVisible = True
                    ai_lampPoleObj = o
                End If
            End If
            ' The reference is cleared afterwards, so isUsingLampPole then reports False.
            ai_lampPoleObj.ApplyForce(Vector3.WorldDown)
            ai_lampPoleObj = Nothing
        End Sub

        Public Function canLiftEnt() As Boolean
            Return Not Exists(ai_liftingEntity)
        End Function

        ''' <summary>
        ''' Lifting needs lifting armor, being on foot and nothing held; objects must be in
        ''' Data_liftAllowed, and a held pole is dropped first even if the pickup is then refused.
        ''' </summary>
        Public Sub pickupEntity(ByVal ent As Entity)
            If armor.bCanLiftEntities = False Then Return
            detachLampPole()
            If bFlying = True Then Return
            If canLiftEnt() = False Then Return
            If isPed(ent) AndAlso ent.Health < 0 Then Return
            If isObject(ent) AndAlso Data_liftAllowed.Contains(ent.Model.Hash) = False Then Return
            ai_liftingEntity = ent
            ai_pickupInProgress = Exists(ent)
            ai_pickupStage = 0
            ai_pickupStart = Now
            ' The pickup point sits 0.5 beyond the entity on the line from the user. Example: user
            ' at origin, entity at (2,0,0) gives (2.5,0,0).
            ai_pickupPos = ai_liftingEntity.Position + Vector3.Normalize(ai_liftingEntity.Position - user.Position) * 0.5
        End Sub

        ''' <summary>
        ''' Ignored while picking up, dropping, already throwing, waiting to drop after a throw, or
        ''' before the pickup stage advances; with no held entity it clears the throw target,
        ''' otherwise it stops tasks, plays the throw animation, records its start and turns the
        ''' user toward the target.
        ''' </summary>
        Public Sub throwPickupEnt(ByVal target As Vector3)
            If ai_pickupInProgress OrElse ai_dropInProgress OrElse ai_pickupStage = 0 OrElse ai_throwingEntity OrElse ai_dropAfterThrow Then
            Else
                If Exists(ai_liftingEntity) = False OrElse ai_pickupInProgress OrElse ai_dropInProgress Then
                    ai_thrownEntity = Nothing
                    ai_throwTarget = Vector3.Zero
                Else
                    user.Task.ClearAllImmediately()
                    ai_throwTarget = target
                    anim_playPedAnim(user, animThrow.dict, "throw_m_fb_left", 8, animFlags.normal, False)
                    ai_throwingEntity = True
                    ai_throwingEntityStart = Now
                    ai_throwingEntityPreventAnim = True
                    user.Heading = directionToHeading(Vector3.Normalize(target - user.Position))
                End If
            End If
        End Sub

    End Class

End Class
