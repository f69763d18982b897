' Runs the suit's lift, carry and throw sequence for a single entity, the damage that entity deals
' once thrown, an invisible hand anchor, a night-vision mode cycle and a helmet prop.
' updateLiftedEntity is a state machine over liftedEntity. Its stage is held in iLiftStage,
' bPickupAnim, bLiftAnim, bThrowWindUp and bThrowPush, and its timing in several timestamps that
' are compared with Now on each call. When a throw pushes the entity away, it is copied into
' thrownEntity, and handleThrownEntityDamage then damages peds and vehicles it touches.
' checkHandObject supplies the armor.handObject anchor used for carried peds, applyNightVision
' reapplies the mode chosen by toggleNightVision, and toggleHelmet picks enableHelmet or
' removeHelmet from whether helmetProp exists.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        ''' <summary>
        ''' Advances the lift, carry and throw of liftedEntity by one step per call. Most branches return
        ''' early, so each call handles a single stage.
        ''' </summary>
        Private Sub updateLiftedEntity()
            ' Leaves without touching any stage flag, so a lift already in progress resumes
            ' unchanged once lifting is allowed again.
            If Not armor.bCanLiftEntities Then Exit Sub

            ' Any exception below lands in the final Catch, which clears all four stage flags,
            ' detaches liftedEntity and unfreezes the user with collision back on.
            Try

                If THelper.Exists(liftedEntity) Then

                    ' Stamped on every call while something is lifted, and again when the throw
                    ' animation ends further down.
                    timerIgnoreExplosions = Now

                    ' Stage 0 is the approach: the user, or flightEntity while flying, is pushed
                    ' toward liftedEntity until contact sets stage 1.
                    If iLiftStage = 0 Then

                        ' The approach gives up 2000 ms after timerLiftStart, releasing liftedEntity and ending flight.
                        If Now.Subtract(timerLiftStart).TotalMilliseconds > 2000 Then
                            liftedEntity = Nothing
                            If bFlying Then toggleFlight(True)
                            Exit Sub
                        End If

                        ' For vehicles, tolerance is 30% of the model's dimension length;
                        ' dimensions (2, 5, 1.5) give a length of about 5.59 and a tolerance of
                        ' about 1.68.
                        Dim tolerance As Double = 1.0

                        If THelper.isVehicle(liftedEntity) Then
                            tolerance = liftedEntity.Model.GetDimensions.Length * 0.3
                        End If

                        ' Not normalized, so the push applied below grows with distance to the
                        ' entity.
                        Dim direction As Vector3 = liftedEntity.Position - user.Position

                        If liftedEntity.Position.DistanceTo(user.Position) > 2.0 Then
                            ' With the user at (0,0,0) and the entity at (10,0,0) this gives
                            ' (10.5,0,0), half a unit past the entity on the far side.
                            liftApproachPoint = liftedEntity.Position + Vector3.Normalize(liftedEntity.Position - user.Position) * 0.5F
                        End If

                        ' Contact counts when within tolerance, when touching, or when the user
                        ' has passed liftApproachPoint. liftApproachPoint sits 0.5 beyond liftedEntity and is refreshed only while farther
                        ' than 2.0, so being nearer to liftApproachPoint than to liftedEntity means the user overshot.
                        If (liftedEntity.Position.DistanceTo(user.Position) < tolerance OrElse liftApproachPoint.DistanceTo(user.Position) < liftedEntity.Position.DistanceTo(user.Position)) OrElse user.IsTouching(liftedEntity) Then
                            ' All three velocities are zeroed so the grab begins from rest and the
                            ' approach push does not carry over.
                            iLiftStage = 1
                            flightEntity.Velocity = Vector3.Zero
                            user.Velocity = Vector3.Zero
                            liftedEntity.Velocity = Vector3.Zero

                            ' The pickup clip starts only if bPickupAnim is already set at
                            ' contact; flight is toggled first when active so the clip plays on
                            ' the ped.
                            If bPickupAnim Then
                                If bFlying Then toggleFlight(True)

                                user.Task.ClearAllImmediately()

                                ' Peds and props use the short takedown clip with near-equal
                                ' thresholds 0.15 and 0.152, vehicles the pickup clip with 0.617
                                ' and 0.94; these thresholds are the values passed to
                                ' anim_isPlayingPedAnim below to end each phase.
                                If THelper.isPed(liftedEntity) OrElse THelper.isObject(liftedEntity) Then

                                    liftAnimDict = animDictTakedown
                                    liftAnimName = "plyr_knife_rear_takedown"
                                    pickupAnimEnd = 0.15
                                    liftAnimEnd = 0.152
                                    liftAnimSpeed = 2.0

                                Else

                                    liftAnimDict = animDictPickup
                                    liftAnimName = "pickup"
                                    pickupAnimEnd = 0.617
                                    liftAnimEnd = 0.94
                                    liftAnimSpeed = 1.5

                                End If

                                THelper.anim_playPedAnim(user, liftAnimDict.dict, liftAnimName, 8.0, THelper.animFlags.normal, False)

                            End If

                        Else

                            ' Farther than 5.0 while on foot switches to flight; nearer, the
                            ' approach continues on foot.
                            If Not bFlying AndAlso liftedEntity.Position.DistanceTo(user.Position) > 5.0 Then
                                toggleFlight(True)
                            End If

                            ' Keeps a ped from ragdolling while it is being approached;
                            ' handleThrownEntityDamage turns this back on when a ped is hit.
                            If THelper.isPed(liftedEntity) Then CType(liftedEntity, Ped).CanRagdoll = False

                            ' While flying only the yaw of lastFlightRotation follows direction;
                            ' on foot the user's whole rotation is set from it.
                            If bFlying Then
                                flightEntity.ApplyForce(direction)
                                lastFlightRotation.Z = THelper.directionToRotation(direction, 0).Z
                            Else
                                user.ApplyForce(direction)
                                user.Rotation = THelper.directionToRotation(direction, 0)
                            End If

                            ' Nothing past the approach runs until contact is made.
                            Exit Sub

                        End If

                    End If

                    If bPickupAnim OrElse bLiftAnim Then
                        ' Any lift stage still unfinished 4000 ms after timerLiftStart is abandoned the same
                        ' way.
                        If Now.Subtract(timerLiftStart).TotalMilliseconds > 4000 Then
                            liftedEntity = Nothing
                            If bFlying Then toggleFlight(True)
                            Exit Sub
                        End If
                    End If

                    ' While the lift clip plays its speed is reapplied on every call, and the
                    ' pickup and lift sub-phases below are judged against their thresholds.
                    If THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, 1.0) Then

                        THelper.anim_setAnimSpeed(user, liftAnimDict.dict, liftAnimName, liftAnimSpeed)

                        If bPickupAnim Then

                            ' Once the check against pickupAnimEnd fails, the pickup phase ends
                            ' and, unless the entity is out of reach, the lift phase begins.
                            If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, pickupAnimEnd) Then
                                bPickupAnim = False

                                ' The reach limit is half the squared dimension length: dimensions
                                ' (1, 1, 2) give 6 × 0.5 = 3.0. Past it the entity is dropped but
                                ' flight is left as it is.
                                If liftedEntity.Position.DistanceTo(user.Position) > liftedEntity.Model.GetDimensions.LengthSquared * 0.5 Then
                                    liftedEntity = Nothing : Exit Sub
                                End If

                                ' Vehicles and props get the metal sound and a particle effect on
                                ' user bone 57005, with a second one on 18905 for vehicles; peds
                                ' get the fall sound and the blood effect on their own bone 39317.
                                If THelper.isVehicle(liftedEntity) OrElse THelper.isObject(liftedEntity) Then

                                    THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", liftedEntity, "")
                                    THelper.ptfx_triggerOnPedBone(user, 57005, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)

                                    If THelper.isVehicle(liftedEntity) Then
                                        THelper.ptfx_triggerOnPedBone(user, 18905, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)
                                    End If

                                Else

                                    THelper.playSoundFromEntity(-1, "Architect_Fall", liftedEntity, "FBI_HEIST_SOUNDSET")
                                    THelper.ptfx_triggerOnPedBone(liftedEntity, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1.0)

                                End If

                                liftAttachOffset = Vector3.Zero
                                ' A small upward push lifts the entity while the lift phase plays.
                                liftedEntity.ApplyForce(Vector3.WorldUp)
                                bLiftAnim = True

                            End If

                        ElseIf bLiftAnim Then

                            ' When the check against liftAnimEnd fails, the clip is cleared and
                            ' the entity is attached according to its type.
                            If Not THelper.anim_isPlayingPedAnim(user, liftAnimDict.dict, liftAnimName, liftAnimEnd) Then
                                bLiftAnim = False
                                user.Task.ClearAnimation(liftAnimDict.dict, liftAnimName)

                                ' Fallback dimensions if GetDimensions throws; their Z of 0 would
                                ' put a ped's attach offset at zero.
                                Dim [dim] As New Vector3(0.5, 0, 0)

                                Try
                                    [dim] = liftedEntity.Model.GetDimensions
                                Catch
                                End Try

                                If THelper.isVehicle(liftedEntity) Then

                                    liftedEntity.Detach()
                                    liftedEntity.ResetAlpha()
                                    ' Rotation is zeroed before the bone heights are measured, so
                                    ' the difference below is taken with the vehicle level.
                                    liftedEntity.Rotation = Vector3.Zero

                                    ' Height of bone 0 minus the height of the rear-left wheel
                                    ' bone.
                                    Dim heightdiff As Single = Native.Function.Call(Of Vector3)(Native.Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, liftedEntity, 0).Z - Native.Function.Call(Of Vector3)(Native.Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, liftedEntity, Native.Function.Call(Of Integer)(Native.Hash.GET_ENTITY_BONE_INDEX_BY_NAME, liftedEntity, "wheel_lr")).Z
                                    Dim heightoffset As Double = System.Math.Abs(heightdiff)
                                    ' The absolute height difference adds to the 0.95 offset: bone
                                    ' 0 at Z 10.4 and the wheel at 10.0 give 0.95 + 0.4 = 1.35
                                    ' along the user bone's X axis, with the vehicle turned 90
                                    ' degrees about Y.
                                    THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, 24818), New Vector3(0.95 + heightoffset, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)

                                    THelper.setCollision(liftedEntity, False, True)

                                ElseIf THelper.isPed(liftedEntity) Then
                                    ' Creates armor.handObject if it is missing, so the check
                                    ' below can find it.
                                    checkHandObject(False)

                                    CType(liftedEntity, Ped).Task.ClearAllImmediately()

                                    liftedEntity.Detach()
                                    liftedEntity.ResetAlpha()
                                    If THelper.Exists(armor.handObject) Then
                                        ' The ped is ragdolled first, and the 10 ms wait yields
                                        ' before it is attached physically by its bone 39317 to
                                        ' the hand object.
                                        THelper.setPedToRagdoll(CType(liftedEntity, Ped), -1, -1, 0, True, True, False)
                                        Script.Wait(10)
                                        THelper.attachEntToEntPhysically(liftedEntity, armor.handObject, THelper.getPedBoneIndex(CType(liftedEntity, Ped), 39317), 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0.0, False, False, False, 0)

                                    Else
                                        ' liftAttachOffset was zeroed when the lift began, so this offset is
                                        ' half the ped's height.
                                        THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, 24818), New Vector3(liftAttachOffset.Z + [dim].Z * 0.5, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)
                                        THelper.setCollision(liftedEntity, False, True)
                                    End If

                                    ' If neither attach held, the lift is abandoned and flight is
                                    ' toggled off.
                                    If Not liftedEntity.IsAttached Then
                                        liftedEntity = Nothing
                                        If bFlying Then toggleFlight(True)
                                        Exit Sub
                                    End If
                                Else
                                    ' Only props whose model hash is in listIgnoredHandles are
                                    ' held; any other prop is simply let go.
                                    If listIgnoredHandles.Contains(liftedEntity.Model.Hash) Then

                                        liftedEntity.Detach()
                                        liftedEntity.ResetAlpha()
                                        Script.Wait(10)

                                        ' A prop still attached after detaching and waiting is
                                        ' deleted and recreated from the same model at the same
                                        ' spot, giving a free copy to attach.
                                        If liftedEntity.IsAttached Then
                                            Dim m As Model = liftedEntity.Model
                                            Dim p As Vector3 = liftedEntity.Position
                                            liftedEntity.Delete()
                                            liftedEntity = World.CreateProp(m, p, False, False)
                                        End If

                                        If THelper.Exists(liftedEntity) Then
                                            ' Held from user bone 28252, one unit down on the
                                            ' bone's Z axis, with collision kept on for it.
                                            THelper.attachEntToEnt(liftedEntity, user, 0, THelper.getPedBoneIndex(user, 28252), New Vector3(0, 0, -1), New Vector3(0, 0, 0), False, False, False, False, True)
                                            THelper.setCollision(liftedEntity, True, True)
                                            heldLampPole = CType(liftedEntity, Prop)
                                        End If

                                    End If

                                    ' Props end up in heldLampPole, and liftedEntity is cleared whether or not the
                                    ' model was in listIgnoredHandles.
                                    liftedEntity = Nothing
                                    Exit Sub
                                End If

                                If THelper.isVehicle(liftedEntity) Then
                                    ' The vehicle is drawn partly transparent and a looping
                                    ' upper-body hands-up clip starts; the carry branch below
                                    ' drops the vehicle once this clip stops.
                                    liftedEntity.Alpha = 175
                                    THelper.anim_playPedAnim(user, animDictHandsUp.dict, "handsup_standing_base", 8, THelper.animFlags.loopAndUpperbodyOnly, False)
                                End If

                                ' timerCarryStart starts the 200 ms grace period before a carried vehicle can
                                ' be dropped.
                                timerCarryStart = Now
                            ElseIf THelper.Exists(liftedEntity) Then
                                Dim direction As Vector3 = THelper.RotationToDirection(user.Rotation) 'set velocity of ent to follow user
                                ' Velocity is set to the gap to a point 1.9 ahead of the right
                                ' hand and 2.2 up, so at that speed the gap would close in about
                                ' one second.
                                liftedEntity.Velocity = user.GetBoneCoord(Bone.SKEL_R_Hand) + direction * 1.9F + Vector3.WorldUp * 2.2F - liftedEntity.Position

                            End If

                        End If

                    ElseIf bThrowWindUp Then

                        ' During the wind-up the user's velocity is cut to 10% on each call, and
                        ' the user is frozen with collision turned off.
                        CType(user, Entity).Velocity *= 0.1F
                        user.FreezePosition = True
                        THelper.setCollision(user, False, True)


                        ' Release waits at least 100 ms after timerThrowStart and for the throw
                        ' clip check at 0.185 to fail; it then starts the push and schedules the
                        ' restore of freeze and collision.
                        If Now.Subtract(timerThrowStart).TotalMilliseconds > 100.0 AndAlso Not THelper.anim_isPlayingPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 0.185) Then

                            bThrowWindUp = False
                            bThrowPush = True 'throw state
                            timerThrowRelease = Now
                            bRestoreAfterThrow = True

                            If THelper.Exists(liftedEntity) Then
                                liftedEntity.Detach()
                                liftedEntity.ResetAlpha()
                                liftedEntity.IsVisible = True

                                ' throwDirection is fixed at release and is not recomputed while the throw
                                ' force is applied.
                                throwDirection = Vector3.Normalize(throwTargetPos - liftedEntity.Position)

                                THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", liftedEntity, "")
                            End If
                        Else
                            Dim animtime As Double = THelper.anim_getAnimTime(user, animDictThrow.dict, "throw_m_fb_left")
                            ' Within 0.012 of clip time 0.07, that is 0.058 to 0.082, the throw
                            ' clip slows to 0.35 speed; everywhere else it runs at 1.0.
                            If System.Math.Abs(animtime - 0.07) < 0.012 Then
                                THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 0.35)

                                If THelper.isPed(liftedEntity) Then
                                    ' Peds are pushed toward a point 2 back, 2 right and 0.5 down
                                    ' from the user, with a force of 10 along the unit direction.
                                    Dim hitdir As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeBack * 2 + Vector3.RelativeRight * 2 + Vector3.RelativeTop * -0.5F)
                                    liftedEntity.ApplyForce(Vector3.Normalize(hitdir - user.Position) * 10)
                                End If
                            Else
                                THelper.anim_setAnimSpeed(user, animDictThrow.dict, "throw_m_fb_left", 1.0)
                            End If
                        End If

                    ElseIf bThrowPush Then 'throwing

                        ' The user is damped to 10% velocity throughout the push.
                        CType(user, Entity).Velocity *= 0.1F

                        If THelper.Exists(liftedEntity) Then
                            Dim maxdist As Double = 50.0
                            Dim isped As Boolean = THelper.isPed(liftedEntity)
                            If isped Then
                                maxdist = 100
                            End If
                            ' maxdist is compared with elapsed milliseconds. Force is applied for
                            ' 50 ms on vehicles and props, or 100 ms on peds, after timerThrowRelease.
                            If Now.Subtract(timerThrowRelease).TotalMilliseconds < maxdist Then
                                If isped Then
                                    liftedEntity.ApplyForce(throwDirection * 25.0F)
                                Else
                                    ' Non-peds get 50 scaled by getMassCoef, with north plus east
                                    ' passed as the second vector.
                                    liftedEntity.ApplyForce(throwDirection * 50.0F * CSng(THelper.getMassCoef(liftedEntity)), Vector3.WorldNorth + Vector3.WorldEast)
                                End If
                                liftedEntity.IsVisible = True
                                ' thrownEntity hands the thrown entity over to handleThrownEntityDamage for hit damage.
                                thrownEntity = liftedEntity
                            Else
                                ' After the window the lift state is cleared, but thrownEntity
                                ' still refers to the entity for hit damage.
                                liftedEntity = Nothing
                                throwTargetPos = Vector3.Zero
                                bThrowPush = False
                            End If
                        Else
                            ' An entity that vanished mid-push ends the throw the same way.
                            liftedEntity = Nothing
                            throwTargetPos = Vector3.Zero
                            bThrowPush = False
                        End If

                    Else

                        ' In the plain carry state, once more than 1000 ms have passed since
                        ' timerThrowRelease, a carried ped is put back into ragdoll on every call.
                        If Not bPickupAnim AndAlso Now.Subtract(timerThrowRelease).TotalMilliseconds > 1000.0 Then

                            If THelper.isPed(liftedEntity) Then
                                Dim targetPed As Ped = CType(liftedEntity, Ped)
                                THelper.setPedToRagdoll(targetPed, -1, -1, 0, True, True, False)
                            End If

                        End If

                        If Not bPickupAnim AndAlso Not bLiftAnim Then
                            ' After the 200 ms grace, a carried vehicle is released as soon as the
                            ' hands-up clip stops playing.
                            If Now.Subtract(timerCarryStart).TotalMilliseconds > 200.0 AndAlso THelper.isVehicle(liftedEntity) Then
                                If Not THelper.anim_isPlayingPedAnim(user, animDictHandsUp.dict, "handsup_standing_base", 1.0) Then
                                    liftedEntity.Detach()
                                    liftedEntity.ResetAlpha()
                                    liftedEntity = Nothing
                                    user.Task.ClearAnimation(animDictHandsUp.dict, "handsup_standing_base")

                                    Exit Sub
                                End If
                            End If
                        End If

                    End If

                End If

                If bRestoreAfterThrow Then
                    ' Freeze and collision on the user are restored 1000 ms after timerThrowStart.
                    If Now.Subtract(timerThrowStart).TotalMilliseconds > 1000.0 Then bRestoreAfterThrow = False : user.FreezePosition = False : THelper.setCollision(user, True, True)
                End If

                If bThrowAnimActive Then
                    ' The throw clip is cleared once 100 ms have passed and its check at 0.45
                    ' fails; the user keeps a quarter of their velocity.
                    If Now.Subtract(timerThrowStart).TotalMilliseconds > 100 AndAlso Not THelper.anim_isPlayingPedAnim(user, animDictThrow.dict, "throw_m_fb_left", 0.45) Then
                        bThrowAnimActive = False
                        user.Task.ClearAnimation(animDictThrow.dict, "throw_m_fb_left")

                        CType(user, Entity).Velocity *= 0.25F
                        timerIgnoreExplosions = Now

                    End If
                End If

            Catch ex As Exception
                ' Every stage flag is cleared, so the next call starts from the approach or the
                ' carry branch.
                bPickupAnim = False
                bLiftAnim = False
                bThrowWindUp = False
                bThrowPush = False
                Try
                    If THelper.Exists(liftedEntity) Then
                        liftedEntity.Detach()
                        liftedEntity.ResetAlpha()
                    End If
                Catch
                End Try
                user.FreezePosition = False
                THelper.setCollision(user, True, True)
            End Try

        End Sub

        ''' <summary>
        ''' Hit detection only runs while thrownEntity is detached and moving faster than 4.0.
        ''' </summary>
        Private Sub handleThrownEntityDamage()
            'Damage done by a thrown entity

            If (THelper.Exists(thrownEntity) AndAlso Not thrownEntity.IsAttached) AndAlso thrownEntity.Velocity.Length > 4.0 Then 'make sure thing being thrown is actually flying

                ' Peds within 10.0 of the thrown entity are checked; each one is counted at most
                ' once through thrownHitHandles.
                For Each targetPed As Ped In World.GetNearbyPeds(thrownEntity.Position, 10.0)

                    ' thrownHitHandles stops the same ped or vehicle from being hit twice. It is emptied only
                    ' when thrownEntity is dropped after 5000 ms from timerThrownEntity.
                    If THelper.Exists(targetPed) AndAlso Not thrownHitHandles.Contains(targetPed.Handle) Then

                        If targetPed.Handle <> user.Handle Then

                            ' Ragdolled peds, peds in vehicles and the user are skipped, and
                            ' touching in either direction counts as a hit.
                            If Not targetPed.IsRagdoll AndAlso (targetPed.IsTouching(thrownEntity) OrElse thrownEntity.IsTouching(targetPed)) AndAlso Not targetPed.IsInVehicle Then
                                thrownHitHandles.Add(targetPed.Handle)
                                If targetPed.IsAttached Then targetPed.Detach()
                                ' Damage is 100 to 199, since the upper bound of Random.Next is
                                ' exclusive, times targetDamCoef. CanRagdoll is turned back on
                                ' before the 2000 ms ragdoll, undoing the approach setting.
                                THelper.damagePed(targetPed, rand.Next(100, 200) * THelper.targetDamCoef(targetPed), 1) : targetPed.CanRagdoll = True : THelper.setPedToRagdoll(targetPed, 2000, 2000, 0, True, True, False)
                            End If

                        End If

                    End If

                Next

                ' Vehicles use a wider 15.0 radius than peds.
                For Each veh As Vehicle In World.GetNearbyVehicles(thrownEntity.Position, 15.0)

                    If THelper.Exists(veh) AndAlso Not thrownHitHandles.Contains(veh.Handle) Then

                        If veh.IsTouching(thrownEntity) OrElse thrownEntity.IsTouching(veh) Then

                            thrownHitHandles.Add(veh.Handle)
                            ' The impact point is converted to the vehicle's local coordinates,
                            ' which SET_VEHICLE_DAMAGE takes along with 1000 damage and 1000
                            ' radius.
                            Dim offset As Vector3 = veh.GetOffsetFromWorldCoords(thrownEntity.Position)

                            Native.Function.Call(Native.Hash.SET_VEHICLE_DAMAGE, veh, offset.X, offset.Y, offset.Z, 1000.0, 1000.0, 1)

                        End If

                    End If

                Next

                If Now.Subtract(timerThrownEntity).TotalMilliseconds > 5000.0 Then

                    thrownEntity = Nothing
                    thrownHitHandles.Clear()

                End If

            End If

        End Sub

        ''' <summary>
        ''' armor.handObject is an invisible vehicle held on user bone 57005. With False it is
        ''' created when missing; with True an existing one is reattached and liftedEntity is made
        ''' visible again.
        ''' </summary>
        Public Sub checkHandObject(ByVal bJustReAttach As Boolean)
            If Not THelper.Exists(armor.handObject) Then
                If Not bJustReAttach Then
                    Dim charMod As New Model("bmx")
                    charMod.Request()
                    ' Spawned at a position from getCreationPos, then hidden and attached, so it
                    ' is never seen where it was created.
                    armor.handObject = World.CreateVehicle(charMod, THelper.getCreationPos(15.0, 15.0))
                    If THelper.Exists(armor.handObject) Then
                        armor.handObject.IsVisible = False
                        armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, 57005), New Vector3(0.18, 0, 0.35), Vector3.Zero)
                        ' Yields 100 ms after attaching, before the caller goes on to use the hand
                        ' object.
                        Script.Wait(100)
                    End If
                End If
            Else
                If bJustReAttach Then
                    armor.handObject.IsVisible = False
                    If THelper.Exists(liftedEntity) Then liftedEntity.IsVisible = True
                    ' Reattachment uses a Z offset of 0.37, while creation uses 0.35.
                    armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, 57005), New Vector3(0.18, 0, 0.37), Vector3.Zero)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Player-only. Without armor the mode goes to 0; with armor it cycles 0, 1, 2 and back to
        ''' 0.
        ''' </summary>
        Public Sub toggleNightVision()

            If Not bPlayer Then Exit Sub

            THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")

            If Not bArmorEquipped Then
                iNightVisionMode = 0
            Else
                iNightVisionMode += 1S
                If iNightVisionMode > 2 Then iNightVisionMode = 0
            End If

            ' Both effects are switched off before the forced apply, so only the selected one
            ' comes back on, and mode 0 leaves both off.
            Native.Function.Call(Native.Hash.SET_NIGHTVISION, 0)
            Native.Function.Call(Native.Hash.SET_SEETHROUGH, 0)
            applyNightVision(True)
        End Sub

        ''' <summary>
        ''' Mode 1 sets night vision and mode 2 sets see-through. An unforced call at tickCounter
        ''' 1000 reapplies the mode; at 1001 it does nothing.
        ''' </summary>
        Private Sub applyNightVision(bForce As Boolean)
            If Not bPlayer Then Exit Sub

            ' Unforced calls reapply the mode only when tickCounter is a multiple of 500.
            If Not bForce AndAlso tickCounter Mod 500 <> 0 Then Exit Sub

            If iNightVisionMode = 1 Then
                Native.Function.Call(Native.Hash.SET_NIGHTVISION, 1)
            ElseIf iNightVisionMode = 2 Then
                Native.Function.Call(Native.Hash.SET_SEETHROUGH, 1)
            End If
        End Sub

        Public Sub toggleHelmet()
            ' An existing helmetProp means the helmet is on, so this call removes it.
            If THelper.Exists(helmetProp) Then
                removeHelmet()
                Exit Sub
            End If
            enableHelmet()
        End Sub


        Public Sub enableHelmet()
            Dim weldingModel As New Model("prop_welding_mask_01")

            ' Clears any previous prop first, so only one helmet is ever tracked in helmetProp.
            removeHelmet()

            ' Passes the mask model hash, the user's position and radius 1.0 to clearObjects
            ' before a new mask is spawned.
            THelper.clearObjects(weldingModel.Hash, user.Position, 1.0, Nothing)

            weldingModel.Request()
            ' Created one unit in front of the user along their facing, then attached to user bone
            ' 31086 with a fixed offset and rotation.
            helmetProp = World.CreateProp(weldingModel, CType(user, Entity).Position + THelper.RotationToDirection(CType(user, Entity).Rotation), False, False)
            If THelper.Exists(helmetProp) Then
                helmetProp.AttachTo(user, THelper.getPedBoneIndex(user, 31086), New Vector3(0.115, 0.015, 0), New Vector3(180, 90, 0))
            End If

            ' Also removes any helmet the ped itself is wearing.
            Native.Function.Call(Native.Hash.REMOVE_PED_HELMET, user, 1)

        End Sub
        Public Sub removeHelmet()

            If THelper.Exists(helmetProp) Then
                helmetProp.Detach()
                ' The prop is released to the game and moved to the world origin rather than
                ' deleted.
                helmetProp.MarkAsNoLongerNeeded()
                helmetProp.Position = Vector3.Zero
            End If

            ' helmetProp is cleared even if the prop was already gone, so the next toggle puts the helmet
            ' on.
            helmetProp = Nothing

        End Sub

    End Class


End Class
