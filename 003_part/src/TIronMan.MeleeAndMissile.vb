' Runs a timed, animation-driven melee strike for a ped, plus two small helpers for tracked
' entities and missile props. attack starts the animation and records the target, its position and
' a starting flight direction. tick runs each frame: it slows playback around the charge and hold
' points, pulls and turns the attacker toward the target, and, in a window around hitTime, strikes
' the target, peds just in front and the first vehicle a short ray sweep finds. Each struck entity
' goes into getIM.victims with the accumulated flightDir, and interruption, timeout or any
' exception ends the attack through one shared teardown. decPart entries expire from decPartList
' after their lifetime, and TMissile attaches a hidden prop to its user and reattaches or disposes
' it on reset.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan
        Partial Public Class TMeleeAttack
            ''' <summary>
            ''' The owning TIronMan; strikes add victims to its victims list and write its
            ''' timerIgnoreExplosions.
            ''' </summary>
            Public getIM As TIronMan
            Public user As Ped
            ''' <summary>
            ''' Animation name, always used together with nm.dict for play, query, speed and clear
            ''' calls.
            ''' </summary>
            Public anim As String

            Dim nm As THelper.TAnimDict
            Public target As Entity
            ''' <summary>
            ''' Cached target position, refreshed at start and each tick while the target exists, so
            ''' the pulling and turning always aim at the last known point.
            ''' </summary>
            Dim v3TargetPos As Vector3
            ''' <summary>
            ''' Makes the teardown run once per attack; attack sets it back to False.
            ''' </summary>
            Dim bStopped As Boolean
            ''' <summary>
            ''' Playback multiplier: lowered toward 0.05 at the charge pose and 0.01 at the hold
            ''' pose, raised back toward 1 elsewhere.
            ''' </summary>
            Dim playSpeedCoef As Double
            Dim timerAttackStart As Date
            ''' <summary>
            ''' Offset in the user's local frame; the hit helpers turn it into a world direction by
            ''' subtracting the user's own world origin.
            ''' </summary>
            Public hitDir As Vector3
            ''' <summary>
            ''' Handles already struck in the current attack; attack and every teardown clear it.
            ''' </summary>
            Dim hitHandles As List(Of Integer)
            ''' <summary>
            ''' Set to additionalDir by attack, then each hit adds one unit direction. Two hits
            ''' along the same direction d give additionalDir + 2d, and that sum is copied into the
            ''' second victim.
            ''' </summary>
            Public flightDir As Vector3

            ''' <summary>
            ''' The checks run in a fixed order: interruption, then timeout, then a 100 ms start
            ''' delay, and only then the per-frame animation work.
            ''' </summary>
            Public Sub tick() ' main loop
                Try
                    If Not bPerformingMeleeAttack Then
                        Return
                    End If
                    ' While the user is ragdolled, getting up, entering or in a vehicle, or dead,
                    ' ragdoll is re-allowed every tick. The teardown itself runs only once.
                    If user.IsRagdoll OrElse user.IsGettingUp OrElse user.IsGettingIntoAVehicle OrElse user.IsDead OrElse user.IsInVehicle() Then
                        THelper.allowRagdoll(user)
                        If Not bStopped Then
                            bStopped = True
                            bPerformingMeleeAttack = False
                            hitHandles.Clear()
                            user.Task.ClearAnimation(nm.dict, anim)
                            THelper.enablePedAmbAnims(user)
                        End If
                        Return
                    End If
                    ' Whether the strike animation is still playing, queried with 1; the later
                    ' query passes endTime instead.
                    Dim bPlayingAnim As Boolean = THelper.anim_isPlayingPedAnim(user, nm.dict, anim, 1)
                    Dim timeSinceMelee As Double = Now.Subtract(timerAttackStart).TotalMilliseconds
                    ' Timeout after 10000 ms scaled by getTimeCoef, or after 1000 ms once the
                    ' animation has stopped. For example, a time coefficient of 0.5 ends the
                    ' attack after 5000 ms.
                    If timeSinceMelee > 10000 * THelper.getTimeCoef() OrElse ((timeSinceMelee > 1000 AndAlso Not bPlayingAnim)) Then
                        bPerformingMeleeAttack = False
                        bStopped = True
                        hitHandles.Clear()
                        user.Task.ClearAnimation(nm.dict, anim)
                        THelper.enablePedAmbAnims(user)
                        Return
                    End If
                    ' Skips the first 100 ms, when the animation may not yet report playing, and
                    ' any tick where it does not.
                    If timeSinceMelee < 100 OrElse bPlayingAnim = False Then
                        Return
                    End If
                    ' When this endTime query fails, the Else branch below ends the attack.
                    If THelper.anim_isPlayingPedAnim(user, nm.dict, anim, endTime) Then
                        THelper.avoidRagdoll(user, 5000, False)
                        If THelper.Exists(target) Then
                            v3TargetPos = target.Position
                        End If
                        ' Kept one second in the past on every active tick; hitProp sets it to the
                        ' current time when it makes its explosion.
                        getIM.timerIgnoreExplosions = Now.Subtract(New TimeSpan(0, 0, 1))
                        ' The effective speed is playSpeed * playSpeedCoef * speedCoef. playSpeedCoef eases by 0.1 per
                        ' tick, so going from 1 down to the 0.05 floor takes about ten ticks,
                        ' which gives the slow charge-up pose.
                        THelper.anim_setAnimSpeed(user, nm.dict, anim, playSpeed * playSpeedCoef * speedCoef)
                        Dim animTime As Double
                        ' animTime is compared with chargeTime, holdTime and hitTime, so all three
                        ' must use the same scale as the animation time.
                        animTime = THelper.anim_getAnimTime(user, nm.dict, anim)
                        ' A chargeTime or holdTime of -1 or less turns that phase off.
                        If chargeTime > -1 Then ' rampup fist attack
                            ' The window of 0.017 around chargeTime counts as "at the charge
                            ' pose". Outside it and the hold window, playSpeedCoef climbs back toward 1 at 0.1 per tick.
                            If Math.Abs(animTime - chargeTime) < 0.017 Then
                                ' From 0.1 the subtraction gives about 0, below the floor, and the
                                ' next tick clamps it to 0.05.
                                If playSpeedCoef > 0.05 Then
                                    playSpeedCoef -= 0.1
                                Else
                                    playSpeedCoef = 0.05
                                End If
                            Else
                                ' Near holdTime the hold check below lowers playSpeedCoef, so it is not raised here.
                                If holdTime <= -1 OrElse Math.Abs(animTime - holdTime) >= 0.017 Then
                                    If playSpeedCoef < 1 Then
                                        playSpeedCoef += 0.1
                                    Else
                                        playSpeedCoef = 1
                                    End If
                                End If
                                ' Only in the charge path and before hitTime, and only while more
                                ' than 0.5 m away. The force is the raw offset times the FPS
                                ' coefficient, so 4 m away pushes four times harder than 1 m. A
                                ' ped target's velocity is halved on each such tick.
                                If animTime < hitTime AndAlso THelper.Exists(target) AndAlso v3TargetPos.DistanceTo(user.Position) > 0.5 Then
                                    user.ApplyForce((v3TargetPos - user.Position) * CSng(THelper.getFPSCoef()))
                                    If THelper.isPed(target) Then
                                        With target
                                            .Velocity *= 0.5F
                                        End With
                                    End If
                                End If
                            End If
                        End If
                        ' Turns a quarter of the way toward the target each tick. With a facing of
                        ' (1,0,0) and a target along (0,1,0), the blended vector is (0.75,0.25,0)
                        ' before it becomes a heading.
                        If animTime < hitTime AndAlso THelper.Exists(target) Then
                            Dim dirToGo As Vector3 = Vector3.Normalize(v3TargetPos - user.Position)
                            Dim dir As Vector3 = THelper.RotationToDirection(user.Rotation)
                            dir += (dirToGo - dir) * 0.25F
                            user.Heading = CSng(THelper.directionToHeading(dir))
                        End If
                        If holdTime > -1 Then
                            If Math.Abs(animTime - holdTime) < 0.017 Then
                                ' As with the charge floor, one step can take the value below 0.01
                                ' before the next tick clamps it.
                                If playSpeedCoef > 0.01 Then
                                    playSpeedCoef -= 0.1
                                Else
                                    playSpeedCoef = 0.01
                                End If
                            ElseIf chargeTime <= -1 Then
                                ' With a charge point, the charge check above raises playSpeedCoef instead.
                                If playSpeedCoef < 1 Then
                                    playSpeedCoef += 0.1
                                Else
                                    playSpeedCoef = 1
                                End If
                            End If
                        End If
                        ' A window of ±0.05 around hitTime spans several ticks. hitHandles keeps the
                        ' handles already struck, so each entity is hit at most once per attack.
                        If Math.Abs(animTime - hitTime) < 0.05 Then
                            ' A bullet from 1 m to 2 m above the user, fired with bulletWeaponHash
                            ' and owned by the user, on every tick inside the hit window.
                            Dim v1 As Vector3 = user.Position + Vector3.WorldUp
                            Dim v2 As Vector3 = user.Position + Vector3.WorldUp * 2.0F

                            Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, v1.X, v1.Y, v1.Z, v2.X, v2.Y, v2.Z, 1, 1, bulletWeaponHash, user, 1, 1, 100.0)

                            ' The target is dispatched by type, and any entity that is neither
                            ' vehicle nor ped is cast to Prop. Screen effect strength depends on
                            ' type: 0.8 for vehicles, 0.4 for peds, 0.5 for props.
                            If THelper.Exists(target) Then
                                If Not hitHandles.Contains(target.Handle) Then
                                    hitHandles.Add(target.Handle)
                                    If THelper.isVehicle(target) Then
                                        vehicleSide(DirectCast(target, Vehicle))
                                        If user.Handle = Game.Player.Character.Handle Then
                                            IronmanV.screenFX(0.8)
                                        End If
                                    ElseIf THelper.isPed(target) Then
                                        hitPed(DirectCast(target, Ped))
                                        If user.Handle = Game.Player.Character.Handle Then
                                            IronmanV.screenFX(0.4)
                                        End If
                                    Else
                                        target.Detach()
                                        hitProp(DirectCast(target, Prop))
                                        If user.Handle = Game.Player.Character.Handle Then
                                            IronmanV.screenFX(0.5)
                                        End If
                                    End If
                                End If

                                ' The shake and the extra quarter turn run on every window tick
                                ' while the target exists, not only on the first hit.
                                If user.Handle = Game.Player.Character.Handle Then
                                    GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02F)
                                End If
                                Dim dodirToGo As Vector3 = Vector3.Normalize(v3TargetPos - user.Position)
                                Dim dodir As Vector3 = THelper.RotationToDirection(user.Rotation)
                                dodir += (dodirToGo - dodir) * 0.25F
                                user.Heading = CSng(THelper.directionToHeading(dodir))
                            End If
                            ' frontPos lies 1 m ahead of the user. Only peds within 2 m of the
                            ' user and within 1 m of that point are struck.
                            Dim frontPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 1, 0)
                            For Each entity As Ped In World.GetNearbyPeds(user, 2.0F)
                                Try
                                    If THelper.Exists(entity) AndAlso Not hitHandles.Contains(entity.Handle) AndAlso entity.Position.DistanceTo(frontPos) < 1.0F Then
                                        hitHandles.Add(entity.Handle)
                                        hitPed(entity)
                                        If user.Handle = Game.Player.Character.Handle Then
                                            IronmanV.screenFX(0.4)
                                        End If
                                        If user.Handle = Game.Player.Character.Handle Then
                                            GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02F)
                                        End If
                                    End If
                                Catch
                                End Try
                            Next
                            ' The sweep casts rays from 0.2 m behind the user, 1 m up, to 1.5 m
                            ' ahead, with end heights raised by offsets from -0.3 to 0.4. The
                            ' first vehicle any ray finds stops the sweep, even if that vehicle
                            ' was already struck.
                            Dim fist As Vector3 = user.Position
                            Dim pedDirReal As Vector3 = THelper.RotationToDirection(user.Rotation)
                            Dim pedDir As Vector3 = fist + pedDirReal * 1.5F
                            For dist As Double = -0.3 To 0.4 Step 0.1 ' end when a vehicle has been found
                                Dim ent As Entity = THelper.getTargetedDistEntity(fist - pedDirReal * 0.2F + Vector3.WorldUp, pedDir + Vector3.WorldUp * CSng(dist), 2.5, user, 0.2)
                                If THelper.Exists(ent) Then
                                    If THelper.isVehicle(ent) Then
                                        Dim veh As Vehicle = DirectCast(ent, Vehicle)
                                        If THelper.Exists(veh) AndAlso Not hitHandles.Contains(veh.Handle) Then
                                            hitHandles.Add(veh.Handle)
                                            vehicleSide(veh)
                                            If user.Handle = Game.Player.Character.Handle Then
                                                IronmanV.screenFX(0.8)
                                            End If
                                            If user.Handle = Game.Player.Character.Handle Then
                                                GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02F)
                                            End If
                                        End If
                                        Exit For
                                    End If
                                End If
                            Next
                            ' An extra forward push along the user's facing, scaled by the FPS
                            ' coefficient, applied on every tick inside the hit window.
                            If Not extraAttackerPush = 0.0 Then
                                user.ApplyForce(THelper.RotationToDirection(user.Rotation) * CSng(extraAttackerPush) * CSng(THelper.getFPSCoef()))
                            End If
                        End If
                    Else
                        ' The endTime check failed, so the attack ends through the same teardown.
                        THelper.allowRagdoll(user)
                        If Not bStopped Then
                            bStopped = True
                            bPerformingMeleeAttack = False
                            hitHandles.Clear()
                            user.Task.ClearAnimation(nm.dict, anim)
                            THelper.enablePedAmbAnims(user)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception during the tick also ends the attack, so a failing entity call
                    ' cannot leave bPerformingMeleeAttack set.
                    THelper.allowRagdoll(user)
                    If Not bStopped Then
                        bStopped = True
                        bPerformingMeleeAttack = False
                        hitHandles.Clear()
                        user.Task.ClearAnimation(nm.dict, anim)
                        THelper.enablePedAmbAnims(user)
                    End If
                End Try
            End Sub
            Private Sub hitPed(ByVal ped As Ped)
                THelper.applyPedBloogDamage(ped, "BigRunOverByVehicle")
                ' rand.Next(-10, 11) gives -10 to 10 inclusive, so a damage of 50 deals 40 to 60.
                Dim force As Integer = damage + rand.Next(-10, 11)
                THelper.damagePed(ped, force, 1)
                ' stunTime is converted to Short for both ragdoll durations, so it must fit that
                ' range.
                THelper.setPedToRagdoll(ped, CShort(stunTime), CShort(stunTime), 0, True, True, False)

                Native.Function.Call(CType(&HBC9AE166038A5CECUL, Hash), user)
                Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim hitForwardVec As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                ' With hitDir (0,1,0) this is the user's forward direction in world space, and it
                ' is added to flightDir.
                Dim dirToGo As Vector3 = Vector3.Normalize(hitPos - hitForwardVec)
                flightDir += dirToGo

                Dim vic As New THelper.TVictim(ped)
                vic.flightDir = flightDir
                vic.hitForceCoef = hitForceCoef
                getIM.victims.Add(vic)

                ' If the struck ped is in a vehicle, every ped within 15 m of it in that vehicle
                ' is told to leave and ragdolled for 3000 ms.
                Dim veh As Vehicle = ped.CurrentVehicle
                If THelper.Exists(veh) Then
                    For Each entity As Ped In World.GetNearbyPeds(ped, 15.0F)
                        Try
                            If THelper.Exists(entity) AndAlso entity.CurrentVehicle = veh Then
                                Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, entity, veh, 4096)
                                entity.CanRagdoll = True
                                Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, entity, 3000, 3000, 0, 0, 0)
                            End If
                        Catch
                        End Try
                    Next
                End If
            End Sub
            ''' <summary>
            ''' Adds the hit direction to flightDir, gives each door index 0 to 7 a one-in-two
            ''' chance to break, smashes the four side windows and queues the vehicle as a victim.
            ''' It then plays an effect on fxBone and ejects occupants found within 15 m of the
            ''' user.
            ''' </summary>
            Private Sub vehicleSide(ByVal veh As Vehicle)
                Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim hitForwardVec As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                Dim dirToGo As Vector3 = Vector3.Normalize(hitPos - hitForwardVec)
                flightDir += dirToGo
                For i As Short = 0 To 7
                    If rand.NextDouble() < 0.5 Then ' selected to get a destroyed door
                        veh.BreakDoor(CType(i, VehicleDoor))
                    End If
                Next
                veh.SmashWindow(VehicleWindow.BackLeftWindow)
                veh.SmashWindow(VehicleWindow.BackRightWindow)
                veh.SmashWindow(VehicleWindow.FrontLeftWindow)
                veh.SmashWindow(VehicleWindow.FrontRightWindow)
                Dim vic As New THelper.TVictim(veh)
                vic.flightDir = flightDir
                vic.hitForceCoef = hitForceCoef
                getIM.victims.Add(vic)

                THelper.ptfx_triggerOnPedBone(user, CInt(fxBone), "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)
                For Each entity As Ped In World.GetNearbyPeds(user, 15.0F)
                    Try
                        If THelper.Exists(entity) AndAlso entity.CurrentVehicle = veh Then
                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, entity, veh, 4096)
                            entity.CanRagdoll = True
                            Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, entity, 3000, 3000, 0, 0, 0)
                        End If
                    Catch
                    End Try
                Next
            End Sub
            ''' <summary>
            ''' Frees the prop by detaching and unfreezing it, then makes an explosion owned by the
            ''' user at its position. It queues the prop as a victim with the accumulated flightDir
            ''' and plays the same effect as a vehicle hit.
            ''' </summary>
            Private Sub hitProp(ByVal obj As Prop)
                Native.Function.Call(CType(&H406137F8EF90EAF5UL, Hash), obj, 1)
                obj.Detach()
                obj.FreezePosition = False
                Dim objPos As Vector3 = obj.Position
                Native.Function.Call(CType(&H7503F7948F491A7UL, Hash), objPos.X, objPos.Y, objPos.Z)
                Native.Function.Call(CType(&HC9156DC11411A9EAUL, Hash), objPos.X, objPos.Y, objPos.Z)
                Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, objPos.X, objPos.Y, objPos.Z, 10, 0.3, 0, 1, 0)
                getIM.timerIgnoreExplosions = Now
                Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
                Dim hitForwardVec As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0)
                Dim dirToGo As Vector3 = Vector3.Normalize(hitPos - hitForwardVec)
                flightDir += dirToGo
                Dim vic As New THelper.TVictim(obj)
                vic.flightDir = flightDir
                vic.hitForceCoef = hitForceCoef
                getIM.victims.Add(vic)
                THelper.ptfx_triggerOnPedBone(user, CInt(fxBone), "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)
            End Sub
            ''' <summary>
            ''' Sets up a strike: resets the stop flag, start time and hit list, clears the user's
            ''' tasks, then plays the animation. It also sets the user's velocity to the raw offset
            ''' toward the target, so a target 10 m away gives 10 m/s. A target that no longer
            ''' exists is replaced by Nothing.
            ''' </summary>
            Public Sub attack(ByVal eTarget As Entity, ByVal additionalDir As Vector3)
                target = eTarget
                bStopped = False
                bPerformingMeleeAttack = True
                timerAttackStart = Now
                hitHandles.Clear()

                THelper.avoidRagdoll(user, 5000, False)
                user.Task.ClearAllImmediately()

                THelper.disablePedAmbAnims(user)

                THelper.anim_playPedAnim(user, nm.dict, anim, 8, CType(flags, THelper.animFlags), False)
                If THelper.Exists(target) Then
                    v3TargetPos = target.Position
                End If
                If THelper.Exists(target) Then
                    user.Velocity = target.Position - user.Position
                Else
                    target = Nothing
                End If
                ' flightDir starts each attack from additionalDir and is added to by each hit.
                flightDir = additionalDir
            End Sub
        End Class
        ''' <summary>
        ''' This tracks an entity in decPartList for a limited lifetime, 1000 ms by default.
        ''' </summary>
        Private Class decPart
            Public ent As Entity = Nothing
            Dim timer As Date

            ''' <summary>
            ''' Lifetime in milliseconds, compared against the time since construction.
            ''' </summary>
            Dim lifeTime As Integer

            Public Sub New(ByVal pEnt As Entity, Optional ByVal pTimeOfLife As Integer = 1000)
                ' An entity already in decPartList is not added again. The early exit leaves this instance
                ' unregistered, with ent set to Nothing.
                For Each part As decPart In decPartList
                    ' Matches by reference with Is, so only the same Entity object counts as a
                    ' duplicate.
                    If part.ent Is pEnt Then
                        Exit Sub
                    End If
                Next
                ent = pEnt
                timer = Now
                lifeTime = pTimeOfLife
                decPartList.Add(Me)
            End Sub
            Public Sub tick()
                ' The instance removes itself from decPartList once its lifetime has passed.
                If Now.Subtract(timer).TotalMilliseconds > lifeTime Then
                    decPartList.Remove(Me)
                End If
            End Sub
        End Class
        Partial Public Class TMissile
            ''' <summary>
            ''' Owner whose missilesList receives this missile once its prop exists.
            ''' </summary>
            Private IM As TIronMan = Nothing
            Dim bPlayedSoundFX As Boolean = False
            Public targetVec As Vector3 = Vector3.Zero
            Public bLaunched As Boolean = False
            Dim launchTime As Date
            Dim bInitialLaunchFrame As Boolean = True
            Dim terminalVelocity As Double = 55
            Dim missileType As TMissileType = TMissileType.dart
            Dim srcPos As Vector3
            Dim tarPos As Vector3
            Dim boneFromIdx As Integer = -1
            Dim boneToIdx As Integer = -1
            Dim additionalFrames As Integer = 0
            Dim setInitialDmg As Double = 0
            ''' <summary>
            ''' pType is cast to TMissileType and pUser to Ped, so the user must be a Ped.
            ''' Attaching, registration in missilesList and the sound, played only for the player
            ''' character, all happen only if the prop was created.
            ''' </summary>
            Public Sub New(ByVal pType As Short, ByVal pUser As Entity, ByVal pIM As TIronMan)
                missileType = CType(pType, TMissileType)
                user = CType(pUser, Ped)
                IM = pIM
                missile = World.CreateProp(modelMissile, THelper.getCreationPos(15, 15), False, False)
                If THelper.Exists(missile) Then
                    attachMissile()
                    IM.missilesList.Add(Me)

                    If user.Handle = Game.Player.Character.Handle Then
                        THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")
                        bPlayedSoundFX = True
                    End If
                End If
            End Sub
            ''' <summary>
            ''' Does nothing to a launched missile. Otherwise it clears the target, picks the type
            ''' from the gun mode (other modes keep the current type) and reattaches the prop
            ''' hidden.
            ''' </summary>
            Public Sub reset(ByVal tmpGunMode As TGunMode, Optional ByVal bDelete As Boolean = False)
                If bLaunched Then
                    Exit Sub
                End If
                If Not bDelete Then ' 'reactivated
                    Dim indx As Integer = -1
                    ' Only the first entry in playerAttackingTargets whose target matches is removed.
                    For Each dec In playerAttackingTargets
                        If dec.target = target Then
                            indx = playerAttackingTargets.IndexOf(dec)
                            Exit For
                        End If
                    Next
                    If indx > -1 Then
                        playerAttackingTargets.RemoveAt(indx)
                    End If
                End If
                target = Nothing
                If tmpGunMode = TGunMode.darts Then
                    missileType = TMissileType.dart
                ElseIf tmpGunMode = TGunMode.missiles Then
                    missileType = TMissileType.missile
                End If
                bLaunched = False
                missile.Detach()
                attachMissile()
                ' Deleting detaches, hides, releases and moves the prop to the origin, then drops
                ' the reference, so the missile must not be used afterwards.
                If bDelete Then
                    Try
                        missile.Detach()
                        missile.IsVisible = False
                        missile.MarkAsNoLongerNeeded()
                        missile.Position = Vector3.Zero
                    Catch
                    End Try
                    missile = Nothing
                End If
            End Sub
            ''' <summary>
            ''' Attaches the prop at zero offset and rotation to the bone index getPedBoneIndex
            ''' returns for &amp;HDEAD and keeps it hidden; does nothing once launched.
            ''' </summary>
            Public Sub attachMissile()
                If Not bLaunched Then
                    missile.AttachTo(user, THelper.getPedBoneIndex(user, &HDEAD), New Vector3(0, 0, 0), New Vector3(0, 0, 0))
                    missile.IsVisible = False
                End If
            End Sub
            ''' <summary>
            ''' Hides the prop unless it has been launched.
            ''' </summary>
            Public Sub hideMissile()
                If Not bLaunched Then
                    missile.IsVisible = False
                End If
            End Sub
        End Class
    End Class
End Class
