' Implements lifting, carrying and throwing of world entities by the user as a per-tick staged
' sequence, plus a held pole, a hidden hand object for carried peds, night vision modes and a
' helmet prop. pickupEntity records the target and resets the stage fields. updateLiftedEntity
' then moves the user toward it, plays the pickup and lift animations and attaches it.
' throwPickupEnt starts a wind-up that updateLiftedEntity turns into release and push. These
' methods share liftedEntity, the bPickupAnim/bLiftAnim/bThrowWindUp/bThrowPush flags, iLiftStage,
' the timers and bFlying. Listed objects leave liftedEntity and become heldLampPole, which
' detachLampPole later drops.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan


        ''' <summary>
        ''' Set only by updateLiftedEntity, after a listed object has been attached to the user's
        ''' bone. detachLampPole clears it again.
        ''' </summary>
        Dim heldLampPole As Prop
        ''' <summary>
        ''' Drops the held pole. A pole whose model hash is not -1063472968 is attached to a new,
        ''' invisible prop of that model, and that carrier then takes the force. heldLampPole is always
        ''' Nothing on exit.
        ''' </summary>
        Public Sub detachLampPole()
            ' When no pole is reported as held, there is nothing to detach or push.
            If Not isUsingLampPole() Then
                Exit Sub
            End If
            ' The pole is detached first so that it is free before it is re-parented to the
            ' carrier or pushed.
            heldLampPole.Detach()
            If (heldLampPole.Model.Hash <> -1063472968) Then
                ' The carrier is spawned at a creation position and only afterwards moved onto the
                ' pole. Position and rotation are read before AttachTo and then copied to the
                ' carrier, so the pair stays where the pole was.
                Dim newPole As Prop = GTA.World.CreateProp(New Model(-1063472968), THelper.getCreationPos(15, 15), False, False)
                ' If the carrier cannot be created, the original pole keeps its model and receives
                ' the downward force itself.
                If THelper.Exists(newPole) Then
                    Dim polePos As Vector3 = heldLampPole.Position
                    Dim poleRot As Vector3 = heldLampPole.Rotation
                    heldLampPole.AttachTo(newPole, 0)
                    newPole.IsVisible = False
                    newPole.Position = polePos
                    newPole.Rotation = poleRot
                    heldLampPole.IsVisible = True
                    ' From here on heldLampPole refers to the invisible carrier, so the force and
                    ' the clearing below act on it while the visible pole rides along attached.
                    heldLampPole = newPole
                End If
            End If
            heldLampPole.ApplyForce(Vector3.WorldDown)
            heldLampPole = Nothing
        End Sub

        ''' <summary>
        ''' Only one entity can be held at a time. This is true once liftedEntity is Nothing or no longer
        ''' exists.
        ''' </summary>
        Public Function canLiftEnt() As Boolean
            Return Not THelper.Exists(liftedEntity)
        End Function
        ''' <summary>
        ''' Begins a pickup by recording the entity and resetting the approach stage. The actual
        ''' movement and animation happen later in updateLiftedEntity on each tick.
        ''' </summary>
        Public Sub pickupEntity(ent As Entity)
            If Not armor.bCanLiftEntities Then
                Exit Sub
            End If
            ' This runs before the flight and canLiftEnt checks, so any held pole is dropped even
            ' when the pickup is then refused.
            detachLampPole()
            If bFlying Then
                Exit Sub
            End If
            ' Refused while a previously lifted entity still exists.
            If Not canLiftEnt() Then
                Exit Sub
            End If
            ' Dead peds (Health below 0) are refused. Objects are accepted only if their hash is
            ' in listIgnoredHandles.
            If (THelper.isPed(ent) AndAlso ent.Health < 0) Then
                Exit Sub
            End If
            If (THelper.isObject(ent) AndAlso Not IronmanV.listIgnoredHandles.Contains(ent.Model.Hash)) Then
                Exit Sub
            End If
            ' Vehicles and living peds pass both checks above. liftedEntity is assigned even if
            ' ent does not exist; updateLiftedEntity checks THelper.Exists before doing anything
            ' with it.
            liftedEntity = ent
            ' bPickupAnim is set only if the entity exists. updateLiftedEntity starts the pickup animation
            ' only while bPickupAnim is set.
            bPickupAnim = THelper.Exists(ent)
            ' iLiftStage = 0 means approaching. timerLiftStart starts both the 2000 ms approach timeout and the 4000
            ' ms lift timeout.
            iLiftStage = 0
            timerLiftStart = Now
            ' liftApproachPoint is a point 0.5 m past the entity on the line from the user. With the user at the
            ' origin and the entity at (4,0,0), liftApproachPoint = (4.5,0,0).
            liftApproachPoint = liftedEntity.Position + Vector3.Normalize(liftedEntity.Position - user.Position) * 0.5F
        End Sub

        ''' <summary>
        ''' Starts a throw toward target. The guard passes only after arrival (iLiftStage not 0) and
        ''' after both lift animations have finished, with no throw already running.
        ''' </summary>
        Public Sub throwPickupEnt(target As Vector3)
            ' Ignored while picking up or lifting (bPickupAnim, bLiftAnim), before the approach ends (iLiftStage = 0),
            ' during wind-up (bThrowWindUp) or during the post-release push (bThrowPush).
            If bPickupAnim OrElse bLiftAnim OrElse iLiftStage = 0 OrElse bThrowWindUp OrElse bThrowPush Then
                Return
            End If
            ' If the held entity no longer exists, throwTargetPos is cleared and no wind-up
            ' starts.
            If (Not THelper.Exists(liftedEntity) OrElse bPickupAnim OrElse bLiftAnim) Then
                gx = Nothing
                throwTargetPos = Vector3.Zero
            Else
                ' Current tasks are cleared so the throw animation starts from its beginning;
                ' updateLiftedEntity reads its phase to time the release.
                user.Task.ClearAllImmediately()
                throwTargetPos = target
                THelper.anim_playPedAnim(user, IronmanV.animDictThrow.dict, "throw_m_fb_left", 8, THelper.animFlags.normal, False)
                bThrowWindUp = True
                timerThrowStart = Now
                ' timerThrowStart times the release at 100 ms. bThrowAnimActive later clears the throw animation.
                bThrowAnimActive = True
                ' The user is turned toward the target. The flight direction itself is computed
                ' later from the entity's own position at release.
                user.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(target - user.Position)))
            End If
        End Sub



        ''' <summary>
        ''' Runs each tick as a staged sequence: approach (iLiftStage = 0), pickup animation (bPickupAnim), lift
        ''' animation (bLiftAnim), throw wind-up (bThrowWindUp), then push (bThrowPush). Any exception resets the stages,
        ''' detaches the entity and unfreezes the user.
        ''' </summary>
        Private Sub updateLiftedEntity()
            If Not armor.bCanLiftEntities Then
                Exit Sub
            End If
            Try
                ' All stage handling needs an existing entity. The restore and throw-animation
                ' cleanup after this block run either way, so they still finish after the entity
                ' is released.
                If THelper.Exists(liftedEntity) Then
                    timerNoRagdoll = Now
                    If iLiftStage = 0 Then
                        Dim elapsed As Double = Now.Subtract(timerLiftStart).TotalMilliseconds
                        ' The approach gives up after 2000 ms: clearing liftedEntity ends the
                        ' sequence, and flight is toggled if the user is flying.
                        If elapsed > 2000 Then
                            liftedEntity = Nothing
                            If bFlying Then
                                toggleFlight(True)
                            End If
                            Exit Sub
                        End If
                        ' Peds and objects must be within 1 m. Vehicles use 30% of their
                        ' bounding-box diagonal: dimensions (2,5,1.5) give sqrt(31.25) ≈ 5.59, so
                        ' about 1.68 m.
                        Dim reachDistance As Double = 1.0
                        If THelper.isVehicle(liftedEntity) Then
                            reachDistance = liftedEntity.Model.GetDimensions().Length * 0.3
                        End If
                        Dim toEntity As Vector3 = liftedEntity.Position - user.Position
                        Dim distance As Double = liftedEntity.Position.DistanceTo(user.Position)
                        ' liftApproachPoint is re-aimed only beyond 2 m. Once it is fixed, a user closer to liftApproachPoint
                        ' than to the entity has overshot and counts as arrived.
                        If (distance > 2) Then
                            liftApproachPoint = liftedEntity.Position + Vector3.Normalize(liftedEntity.Position - user.Position) *
                                 0.5F
                        End If
                        ' Any of three tests counts as arrival. Example: entity at (4,0,0),
                        ' approach point (4.5,0,0), user at (4.4,1.2,0). The distance to the
                        ' entity is 1.265, which is above 1 m for a ped, but the distance to the
                        ' point is 1.204, so the user has arrived.
                        If (((distance < reachDistance) OrElse (liftApproachPoint.DistanceTo(user.Position) < distance)) OrElse
                            user.IsTouching(liftedEntity)) Then
                            ' On arrival the user, the flight entity and the target are all
                            ' stopped, so the animation starts from rest.
                            iLiftStage = 1
                            flightEntity.Velocity = Vector3.Zero
                            user.Velocity = Vector3.Zero
                            liftedEntity.Velocity = Vector3.Zero
                            ' Only when the entity existed at pickup time. Otherwise iLiftStage
                            ' becomes 1 without any animation, and the stages below never start.
                            If bPickupAnim Then
                                If bFlying Then
                                    toggleFlight(True)
                                End If
                                user.Task.ClearAllImmediately()
                                ' Peds and objects use a short takedown clip with end points close
                                ' together. Vehicles use the pickup clip with a longer lift phase
                                ' between 0.617 and 0.94.
                                If (THelper.isPed(liftedEntity) OrElse THelper.isObject(liftedEntity)) Then
                                    liftAnimDict = IronmanV.animDictTakedown
                                    liftAnimName = "plyr_knife_rear_takedown"
                                    pickupAnimEnd = 0.15
                                    liftAnimEnd = 0.152
                                    liftAnimSpeed = 2.0
                                Else
                                    liftAnimDict = IronmanV.animDictPickup
                                    liftAnimName = "pickup"
                                    pickupAnimEnd = 0.617
                                    liftAnimEnd = 0.94
                                    liftAnimSpeed = 1.5
                                End If
                                THelper.anim_playPedAnim(user, liftAnimDict.dict, liftAnimName, 8, THelper.animFlags.normal, False)
                            End If
                        Else
                            ' Not yet arrived. Flight is toggled only when the user is on foot and
                            ' more than 5 m away.
                            If ((Not bFlying) AndAlso
                                (liftedEntity.Position.DistanceTo(user.Position) > 5)) Then
                                toggleFlight(True)
                            End If
                            If THelper.isPed(liftedEntity) Then
                                ' The target ped is kept from ragdolling while the user closes in.
                                CType(liftedEntity, Ped).CanRagdoll = False
                            End If
                            ' toEntity is not normalized, so the force grows with distance. A
                            ' target 10 m away gets a push ten times larger than one 1 m away. The
                            ' user or the flight rotation is turned to face the target.
                            If bFlying Then
                                flightEntity.ApplyForce(toEntity)
                                lastFlightRotation.Z = THelper.directionToRotation(toEntity, 0).Z
                            Else
                                user.ApplyForce(toEntity)
                                user.Rotation = THelper.directionToRotation(toEntity, 0)
                            End If
                            ' Returning here keeps every animation stage waiting until arrival.
                            Exit Sub
                        End If
                    End If
                    If (bPickupAnim OrElse bLiftAnim) Then
                        ' This is measured from timerLiftStart, so approach time counts against the 4000 ms.
                        Dim elapsed As Double = Now.Subtract(timerLiftStart).TotalMilliseconds
                        If (elapsed > 4000) Then
                            liftedEntity = Nothing
                            If bFlying Then
                                toggleFlight(True)
                            End If
                            Exit Sub
                        End If
                    End If
                    ' The whole pickup/lift branch runs only while the lift clip is playing. The
                    ' throw branches in the Else run only when it is not.
                    If THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, 1) Then
                        ' liftAnimSpeed speeds the animation: 2.0 for peds and objects, 1.5 for vehicles.
                        THelper.anim_setAnimSpeed(user, liftAnimDict.dict, liftAnimName, liftAnimSpeed)
                        ' The pickup stage ends on the first tick the check against pickupAnimEnd fails. The
                        ' lift stage ends the same way against liftAnimEnd.
                        If bPickupAnim Then
                            If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, pickupAnimEnd) Then
                                bPickupAnim = False
                                ' The entity must still be within half its squared dimensions. A
                                ' ped of dimensions (0.6,0.6,1.8) gives 3.96 × 0.5 = 1.98 m, and
                                ' anything farther is dropped instead of lifted.
                                If ((liftedEntity.Position.DistanceTo(user.Position) > (liftedEntity.Model.GetDimensions.LengthSquared * 0.5))) Then
                                    liftedEntity = Nothing
                                    Exit Sub
                                End If
                                ' Vehicles and objects get a metal sound and particle on the
                                ' user's bone, with a second particle for vehicles. Peds get a
                                ' different sound and an effect on their own bone.
                                If (THelper.isVehicle(liftedEntity) OrElse THelper.isObject(liftedEntity)) Then
                                    THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", liftedEntity, "")
                                    THelper.ptfx_triggerOnPedBone(user, &HDEAD, "bul_carmetal", "scr_fbi5a", Nothing, Nothing,
                                                                  1.0)
                                    If THelper.isVehicle(liftedEntity) Then
                                        THelper.ptfx_triggerOnPedBone(user, 18905, "bul_carmetal", "scr_fbi5a", Nothing, Nothing,
                                                                      1.0)
                                    End If
                                Else
                                    THelper.playSoundFromEntity(-1, "Architect_Fall", liftedEntity, "FBI_HEIST_SOUNDSET")
                                    THelper.ptfx_triggerOnPedBone(liftedEntity, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero,
                                                                  1.0)
                                End If
                                ' liftAttachOffset is zeroed, so the attach offset below is half the model
                                ' height. A height of 1.6 gives 0.8.
                                liftAttachOffset = Vector3.Zero
                                ' A small upward push lifts the entity off the ground as the lift
                                ' stage begins.
                                liftedEntity.ApplyForce(Vector3.WorldUp)
                                ' From the next tick on, the lift check against liftAnimEnd
                                ' applies instead of the pickup check.
                                bLiftAnim = True
                            End If
                        Else
                            If bLiftAnim Then
                                If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, liftAnimEnd) Then
                                    bLiftAnim = False
                                    user.Task.ClearAnimation(liftAnimDict.dict, liftAnimName)
                                    ' GetDimensions may throw. The fallback has Z = 0, which makes
                                    ' the attach offset below equal to liftAttachOffset.Z alone.
                                    Dim dims As New Vector3(0.5, 0, 0)
                                    Try
                                        dims = liftedEntity.Model.GetDimensions()
                                    Catch dimsError As Exception
                                    End Try
                                    ' Vehicles are attached to the user's bone, offset along X by
                                    ' half their height and rotated 90 degrees about Y, with
                                    ' collision changed through setCollision.
                                    If THelper.isVehicle(liftedEntity) Then
                                        liftedEntity.Detach()
                                        THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, 24818),
                                                               New Vector3((liftAttachOffset.Z + (dims.Z * 0.5)), 0, 0), New Vector3(0, 90, 0),
                                                               False, False, False, False, True)
                                        THelper.setCollision(liftedEntity, False, True)
                                    ElseIf THelper.isPed(liftedEntity) Then
                                        ' For peds, checkHandObject(False) first makes sure the
                                        ' invisible hand object exists. The ped is ragdolled,
                                        ' given a 10 ms wait, then physically attached to that
                                        ' object by its own bone. If no hand object exists, it is
                                        ' attached directly to the user like a vehicle.
                                        checkHandObject(False)
                                        CType(liftedEntity, Ped).Task.ClearAllImmediately()
                                        liftedEntity.Detach()
                                        If THelper.Exists(armor.handObject) Then
                                            THelper.setPedToRagdoll(liftedEntity, -1, -1, 0, False, False, False)
                                            Script.Wait(10)
                                            THelper.attachEntToEntPhysically(liftedEntity, armor.handObject, THelper.getPedBoneIndex(CType(liftedEntity, Ped), 39317),
                                                                             0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0, False, False, False, 0)
                                        Else
                                            THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, 24818),
                                                                   New Vector3((liftAttachOffset.Z + (dims.Z * 0.5)), 0, 0), New Vector3(0, 90, 0),
                                                                   False, False, False, False, True)
                                            THelper.setCollision(liftedEntity, False, True)
                                        End If
                                        ' If none of these attachments took hold, the lift is
                                        ' abandoned rather than carrying a loose ped.
                                        If Not liftedEntity.IsAttached() Then
                                            liftedEntity = Nothing
                                            If bFlying Then
                                                toggleFlight(True)
                                            End If
                                            Exit Sub
                                        End If
                                    Else
                                        ' Listed objects are detached. If one is still attached
                                        ' after 10 ms, it is deleted and recreated as a free prop
                                        ' of the same model at the same spot.
                                        If IronmanV.listIgnoredHandles.Contains(liftedEntity.Model.Hash) Then
                                            liftedEntity.Detach()
                                            Script.Wait(10)
                                            If liftedEntity.IsAttached() Then
                                                Dim propModel As Model = liftedEntity.Model
                                                Dim propPos As Vector3 = liftedEntity.Position
                                                liftedEntity.Delete()
                                                liftedEntity = GTA.World.CreateProp(propModel, propPos, False, False)
                                            End If
                                            If THelper.Exists(liftedEntity) Then
                                                ' The free prop hangs 1 m below the user's bone with
                                                ' collision on and becomes heldLampPole, which
                                                ' detachLampPole later releases.
                                                THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, &H6E5C),
                                                                       New Vector3(0, 0, -1.0), Vector3.Zero,
                                                                       False, False, False, False, True)
                                                THelper.setCollision(liftedEntity, True, True)
                                                heldLampPole = CType(liftedEntity, Prop)
                                            End If
                                        End If
                                        ' Every object leaves liftedEntity here, so canLiftEnt is
                                        ' True again while the pole is held.
                                        liftedEntity = Nothing
                                        Exit Sub
                                    End If
                                    ' The hands-up pose holds a carried vehicle. Once it stops
                                    ' playing, the idle branch below drops the vehicle.
                                    If THelper.isVehicle(liftedEntity) Then
                                        THelper.anim_playPedAnim(user, IronmanV.animDictHandsUp.dict, "handsup_standing_base", 8, THelper.animFlags.upperBody, False)
                                    End If
                                Else
                                    ' Until liftAnimEnd is reached, velocity is set to the
                                    ' displacement toward a point 1.9 m ahead of the right hand
                                    ' and 2.2 m up. A point 3 m straight above the entity gives a
                                    ' velocity of (0,0,3).
                                    If THelper.Exists(liftedEntity) Then
                                        Dim lookDir As Vector3 = THelper.RotationToDirection(user.Rotation)
                                        liftedEntity.Velocity =
                                            ((user.GetBoneCoord(Bone.SKEL_R_Hand) + (lookDir * 1.9F)) +
                                             (Vector3.WorldUp * 2.2F)) - liftedEntity.Position
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' During wind-up the user is slowed to a tenth of the current velocity
                        ' each tick (10 m/s becomes 1), frozen and made non-colliding.
                        If bThrowWindUp Then
                            user.Velocity = (user.Velocity * 0.1F)
                            user.FreezePosition = True
                            THelper.setCollision(user, False, True)
                            Dim elapsed As Double = Now.Subtract(timerThrowStart).TotalMilliseconds
                            ' Release happens after at least 100 ms and once the check at 0.185
                            ' fails. bRestoreAfterThrow restores the user 1000 ms after timerThrowStart.
                            If ((elapsed > 100) AndAlso
                                Not THelper.anim_isPlayingPedAnim(user, IronmanV.animDictThrow.dict, "throw_m_fb_left", 0.185)) Then
                                ' Release: the entity is detached and shown, and throwDirection is
                                ' fixed from its position to the target for the whole push.
                                bThrowWindUp = False
                                bThrowPush = True
                                timerThrowRelease = Now
                                bRestoreAfterThrow = True
                                If THelper.Exists(liftedEntity) Then
                                    liftedEntity.Detach()
                                    liftedEntity.IsVisible = True
                                    throwDirection = Vector3.Normalize(throwTargetPos - liftedEntity.Position)
                                    THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", liftedEntity, "")
                                End If
                            Else
                                Dim animTime As Double = THelper.anim_getAnimTime(user, IronmanV.animDictThrow.dict, "throw_m_fb_left")
                                ' Near phase 0.07 (0.058 to 0.082) the clip plays at 0.35 speed
                                ' and a held ped is nudged back-right and down from the user. At
                                ' every other phase the speed returns to 1.
                                If (System.Math.Abs((animTime - 0.07)) < 0.012) Then
                                    THelper.anim_setAnimSpeed(user, IronmanV.animDictThrow.dict, "throw_m_fb_left", 0.35)
                                    If THelper.isPed(liftedEntity) Then
                                        Dim throwOffset As Vector3 = user.GetOffsetInWorldCoords((Vector3.RelativeBack * 2.0F) + (Vector3.RelativeRight * 2.0F) + (Vector3.RelativeTop * -0.5F))
                                        liftedEntity.ApplyForce((Vector3.Normalize(throwOffset - user.Position) * 10.0F))
                                    End If
                                Else
                                    THelper.anim_setAnimSpeed(user, IronmanV.animDictThrow.dict, "throw_m_fb_left", 1)
                                End If
                            End If
                        Else
                            ' The push lasts 50 ms, or 100 ms for peds. Non-peds have their force
                            ' scaled by getMassCoef and applied at an offset of WorldNorth plus
                            ' WorldEast.
                            If bThrowPush Then
                                user.Velocity = (user.Velocity * 0.1F)
                                If THelper.Exists(liftedEntity) Then
                                    Dim pushDuration As Double = 50.0
                                    Dim isPedEnt As Boolean = THelper.isPed(liftedEntity)
                                    If isPedEnt Then
                                        pushDuration = 100.0
                                    End If
                                    Dim elapsed As Double = Now.Subtract(timerThrowRelease).TotalMilliseconds
                                    If (elapsed < pushDuration) Then
                                        If isPedEnt Then
                                            liftedEntity.ApplyForce((throwDirection * 25.0F))
                                        Else
                                            liftedEntity.ApplyForce((throwDirection * 25.0F * CSng(THelper.getMassCoef(liftedEntity))),
                                                             (Vector3.WorldNorth + Vector3.WorldEast))
                                        End If
                                        liftedEntity.IsVisible = True
                                    Else
                                        ' When the push time has run out, the hold ends and
                                        ' another pickup is allowed.
                                        liftedEntity = Nothing
                                        throwTargetPos = Vector3.Zero
                                        bThrowPush = False
                                    End If
                                Else
                                    liftedEntity = Nothing
                                    throwTargetPos = Vector3.Zero
                                    bThrowPush = False
                                End If
                            Else
                                ' Idle carrying: more than 1000 ms after the last release, a
                                ' carried ped is kept ragdolled and a carried vehicle is turned to
                                ' match the user.
                                If ((Not bPickupAnim) AndAlso (Now.Subtract(timerThrowRelease).TotalMilliseconds > 1000)) Then
                                    If THelper.isPed(liftedEntity) Then
                                        THelper.setPedToRagdoll(liftedEntity, -1, -1, 0, False, False, False)
                                    ElseIf THelper.isVehicle(liftedEntity) Then
                                        liftedEntity.Rotation = user.Rotation
                                    End If
                                End If
                                If ((Not bPickupAnim) AndAlso (Not bLiftAnim) AndAlso THelper.isVehicle(liftedEntity) AndAlso
                                    Not THelper.anim_isPlayingPedAnim(user, IronmanV.animDictHandsUp.dict, "handsup_standing_base", 1)) Then
                                    liftedEntity.Detach()
                                    liftedEntity = Nothing
                                    user.Task.ClearAnimation(IronmanV.animDictHandsUp.dict, "handsup_standing_base")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
                ' This runs even when no entity is held, so the freeze and collision change from
                ' the wind-up are undone 1000 ms after the throw began.
                If bRestoreAfterThrow AndAlso Now.Subtract(timerThrowStart).TotalMilliseconds > 1000 Then
                    bRestoreAfterThrow = False
                    user.FreezePosition = False
                    THelper.setCollision(user, True, True)
                End If
                ' After 100 ms, once the phase check at 0.45 fails, the clip is cleared and the
                ' user's velocity is cut to a quarter.
                If (bThrowAnimActive AndAlso (Now.Subtract(timerThrowStart).TotalMilliseconds > 100) AndAlso
                    Not THelper.anim_isPlayingPedAnim(user, IronmanV.animDictThrow.dict, "throw_m_fb_left", 0.45)) Then
                    bThrowAnimActive = False
                    user.Task.ClearAnimation(IronmanV.animDictThrow.dict, "throw_m_fb_left")
                    user.Velocity = (user.Velocity * 0.25F)
                    timerNoRagdoll = Now
                End If
            Catch liftError As Exception
                ' The four stage flags are cleared, but liftedEntity and iLiftStage keep their
                ' values, so canLiftEnt stays False while the entity exists.
                bPickupAnim = False
                bLiftAnim = False
                bThrowWindUp = False
                bThrowPush = False
                ' A failing Detach is caught on its own so that the user is still unfrozen and
                ' collision is restored.
                Try
                    If THelper.Exists(liftedEntity) Then
                        liftedEntity.Detach()
                    End If
                Catch detachError As Exception
                End Try
                user.FreezePosition = False
                THelper.setCollision(user, True, True)
            End Try
        End Sub

        ''' <summary>
        ''' With False, creates the invisible hand vehicle if it is missing, attaches it to the
        ''' user's bone and waits 100 ms. With True, it only hides and re-attaches an existing one
        ''' (Z offset 0.37 rather than 0.35) and shows the lifted entity. Each other combination
        ''' does nothing.
        ''' </summary>
        Public Sub checkHandObject(bJustReAttach As Boolean)
            If Not THelper.Exists(armor.handObject) Then
                If Not bJustReAttach Then
                    Dim bikeModel As New Model("bmx")
                    ' If the vehicle cannot be created, the Exists check skips attaching it, and
                    ' armor.handObject stays without a live object.
                    bikeModel.Request()
                    armor.handObject = World.CreateVehicle(bikeModel, THelper.getCreationPos(15, 15))
                    If THelper.Exists(armor.handObject) Then
                        armor.handObject.IsVisible = False
                        armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, &HDEAD), New Vector3(0.18, 0, 0.35),
                                                  Vector3.Zero)
                        Script.Wait(100)
                    End If
                End If
            Else
                If bJustReAttach Then
                    armor.handObject.IsVisible = False
                    If THelper.Exists(liftedEntity) Then
                        liftedEntity.IsVisible = True
                    End If
                    armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, &HDEAD), New Vector3(0.18, 0, 0.37),
                                              Vector3.Zero)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Player only. With armor the mode cycles 0→1→2→0, and without armor it is forced to 0.
        ''' Both native calls first receive 0, and then applyNightVision passes 1 to the call
        ''' matching the mode, so mode 0 leaves both at 0.
        ''' </summary>
        Public Sub toggleNightVision()
            If Not bPlayer Then
                Exit Sub
            End If
            THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")
            If Not bArmorEquipped Then
                iNightVisionMode = 0
            Else
                iNightVisionMode += 1
                If (iNightVisionMode > 2) Then
                    iNightVisionMode = 0
                End If
            End If
            Native.Function.Call(CType(1798662448701634653L, Hash),
                                 New Native.InputArgument(0))
            Native.Function.Call(CType(9081669462265990368L, Hash),
                                 New Native.InputArgument(0))
            Me.applyNightVision(True)
        End Sub

        ''' <summary>
        ''' Mode 1 sends 1 to the first native and mode 2 to the second, while mode 0 sends nothing.
        ''' </summary>
        Private Sub applyNightVision(bForce As Boolean)
            If Not bPlayer Then
                Exit Sub
            End If
            ' Without bForce, the mode is reapplied only when tickCounter is a multiple of 500.
            If Not (bForce OrElse ((tickCounter Mod 500) = 0)) Then
                Exit Sub
            End If
            If iNightVisionMode = 1 Then
                Native.Function.Call(CType(1798662448701634653L, Hash),
                                     New Native.InputArgument(1))
            ElseIf iNightVisionMode = 2 Then
                Native.Function.Call(CType(9081669462265990368L, Hash),
                                     New Native.InputArgument(1))
            End If

        End Sub

        ''' <summary>
        ''' The existence of helmetProp decides the direction, so a helmet prop that has vanished
        ''' counts as off.
        ''' </summary>
        Public Sub toggleHelmet()
            If THelper.Exists(helmetProp) Then
                removeHelmet()
            Else
                enableHelmet()
            End If
        End Sub

        ''' <summary>
        ''' removeHelmet runs first so that only one helmet prop is tracked at a time. Existing
        ''' props of the same model near the user are cleared before a new one is spawned one unit
        ''' ahead of the user and attached to the head bone. The final native call runs even if the
        ''' prop could not be created.
        ''' </summary>
        Public Sub enableHelmet()
            removeHelmet()
            Dim helmetModel As New Model("prop_welding_mask_01")
            THelper.clearObjects(helmetModel.Hash, user.Position, 1)
            helmetModel.Request()
            helmetProp = World.CreateProp(helmetModel, user.Position + THelper.RotationToDirection(user.Rotation), False, False)
            If THelper.Exists(helmetProp) Then
                helmetProp.AttachTo(user, THelper.getPedBoneIndex(user, 31086), New Vector3(0.115, 0.015, 0),
                            New Vector3(180, 90, 0))
            End If
            Native.Function.Call(CType(12083797222263021272UL, Hash),
                                 New Native.InputArgument(user), New Native.InputArgument(1))
        End Sub

        ''' <summary>
        ''' Detaches the prop, releases it and moves it to the origin. If no helmet exists it only
        ''' clears the field, so helmetProp is always Nothing on exit.
        ''' </summary>
        Public Sub removeHelmet()
            If THelper.Exists(helmetProp) Then
                helmetProp.Detach()
                helmetProp.MarkAsNoLongerNeeded()
                helmetProp.Position = Vector3.Zero
            End If
            helmetProp = Nothing
        End Sub


    End Class

End Class
