' Applies the armored character's per-tick physical effects: shoving and hurting nearby peds and
' objects while boosting, pushing and denting vehicles it touches, heavy footstep effects, and
' extra sprint speed on foot. processArmorPhysics ticks the shared detect list, then handles the
' detectEnt candidates that are not already in it. processFriction collects touching and nearby
' vehicles for processFrictionOnEntity, which pushes them and calls crushVehicle. lastCrush
' throttles crash sounds, while boostCoef and alreadyRagdoll carry sprint state between
' boostFlight calls. Empty Catch blocks swallow per-entity failures, so one bad handle does not
' end a loop.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

#Region "TIronman"
    Partial Public Class TIronMan
        ''' <summary>
        ''' When set, processFrictionOnEntity still stops an oncoming vehicle but applies no forces
        ''' to it.
        ''' </summary>
        Private machinegunTarget As Boolean

        ''' <summary>
        ''' The boost push in processArmorPhysics needs both bEngineStarted and bBoost; boostFlight
        ''' also resets when the engine is off.
        ''' </summary>
        Private bEngineStarted As Boolean
        ''' <summary>
        ''' Only while this is set, and speed is above 4, does boostFlight ramp boostCoef upward.
        ''' </summary>
        Private bBoostWasPressed As Boolean
        Private bBoost As Boolean

        ''' <summary>
        ''' In boostFlight its absolute value scales the extra velocity down: 0 gives the full
        ''' amount, 10 gives half, 20 or more gives none.
        ''' </summary>
        Private boost As Double
        Private detectEnt As List(Of Entity)

        ''' <summary>
        ''' Starts at the DateTime default, so the first crush always plays its sounds.
        ''' </summary>
        Private lastCrush As DateTime
        ''' <summary>
        ''' Sprint factor kept between boostFlight calls; it is ramped toward 1.4 or 0.5 and reset
        ''' to 0.5.
        ''' </summary>
        Private boostCoef As Double
        ''' <summary>
        ''' True after the boost branch of boostFlight has run, so the reset branch restores
        ''' defaults only once.
        ''' </summary>
        Private alreadyRagdoll As Boolean
        ''' <summary>
        ''' Shared by every TIronMan instance, so all of them see the same detected entities.
        ''' </summary>
        Private Shared detect As List(Of TDetect)

        Private Sub processArmorPhysics()
            ' Walks by index from the end, so an entry that leaves the list during tick does not
            ' cause a later one to be skipped.
            Dim i As Integer = detect.Count - 1
            While (i >= 0)
                Try
                    detect(i).tick()
                Catch
                End Try
                i -= 1
            End While

            ' speed must exceed 1, so a boost while standing still pushes nothing.
            If (bEngineStarted AndAlso bBoost AndAlso speed.Length > 1.0F) Then
                Call processPushobjects()

                Dim vPush As Vector3
                ' A 2-unit vector along the user's facing; with the later factor of 5, the applied
                ' force has magnitude 10.
                vPush = Vector3.Normalize(THelper.RotationToDirection(user.Rotation)) * 2.0F
                For Each e As Entity In detectEnt
                    Try
                        If ((THelper.Exists(e)) AndAlso (Not isAlreadyDetected(e)) AndAlso (Not THelper.isVehicle(e))) Then

                            ' Peds for which this native returns true are left alone and not
                            ' recorded.
                            If ((THelper.isPed(e)) AndAlso ([Function].Call(Of Boolean)(CType(-6634283806480418341L, Hash), e))) Then
                                Continue For
                            End If

                            Dim model As GTA.Model = e.Model
                            Dim [dim] As Vector3 = model.GetDimensions
                            ' Models whose dimension vector is 1 unit or shorter are not pushed,
                            ' but they still reach the TDetect line below.
                            If ([dim].Length > 1.0F) Then
                                If (THelper.isObject(e)) Then
                                    e.Detach()
                                    e.ApplyForce(vPush * 5.0F, Vector3.WorldNorth + Vector3.WorldEast)
                                ElseIf (THelper.isPed(e)) Then

                                    ' power is 0.1 times the speed, with a floor of 0.3. At speed
                                    ' 10 it is 1.0, giving a ragdoll value of 2000. At speed 2 it
                                    ' is 0.3, giving 600. Above a speed of about 163, the Short
                                    ' conversion overflows and the Catch skips that ped.
                                    Dim power As Double = Math.Max(3.0F, speed.Length) * 0.1
                                    ' Attached peds skip everything below, including the TDetect
                                    ' line.
                                    If (e.IsAttached) Then Continue For
                                    THelper.setPedToRagdoll(e, CShort(power * 2000), 2000, CShort(power), True, True, False)
                                    e.ApplyForce(vPush * 5.0F, Vector3.WorldNorth + Vector3.WorldEast)

                                    [Function].Call(CType(-5134454549476615409L, Hash), e)
                                    [Function].Call(CType(-4856321419903345428L, Hash), e,
                                              13,
                                              0,
                                              0)

                                    THelper.playSoundFromEntity(-1, "Architect_Fall", e, "FBI_HEIST_SOUNDSET")
                                    THelper.ptfx_triggerOnPedBone(e, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 0.5)
                                    ' Base damage is 25, scaled per target by targetDamCoef.
                                    THelper.damagePed(e, 25 * THelper.targetDamCoef(e), 1)
                                End If
                            End If
                            Dim x As New TIronMan.TDetect(e, 1000)
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Compares handles, not object references, so two wrappers of the same game entity match;
        ''' the scan is linear in the list size.
        ''' </summary>
        Private Function isAlreadyDetected(ent As Entity) As Boolean
            For Each d In detect
                If (d.ent.Handle = ent.Handle) Then Return True
            Next
            Return False
        End Function

        Private Sub processFriction()
            ' Start and end are the same point, so the capsule cast acts as an overlap test of
            ' radius 1, half a unit above the user.
            Dim from_ As Vector3 = user.Position + Vector3.WorldUp * 0.5F
            Dim ray As RaycastResult = World.RaycastCapsule(from_, from_, 1.0F, IntersectOptions.Everything, user)

            If ray.DitHitEntity Then
                processFrictionOnEntity(ray.HitEntity)
            End If

            ' A vehicle found by the capsule can also be within 10 units, so it may be handled
            ' twice in one call.
            For Each veh As Vehicle In World.GetNearbyVehicles(user, 10.0F)
                Try
                    processFrictionOnEntity(veh)
                Catch
                End Try
            Next
        End Sub

        Private Sub processFrictionOnEntity(ent As Entity)
            ' In battle mode, vehicles are neither pushed nor crushed.
            If (isBattleMode()) Then Exit Sub
            Dim lastVeh As Vehicle = user.CurrentVehicle
            ' Only vehicles count, and never the one the user is currently in.
            If (THelper.Exists(ent)) AndAlso (THelper.isVehicle(ent)) AndAlso (Not (THelper.Exists(lastVeh) AndAlso lastVeh.Handle = ent.Handle)) Then
                Dim veh As Vehicle = CType(ent, Vehicle)
                Dim isTouchingEntity As Boolean = user.IsTouching(veh)
                Dim isTouchedByEntity As Boolean = veh.IsTouching(user)
                ' Pushing needs the user to touch the vehicle with it in front; crushing below
                ' only needs contact in either direction.
                If (isTouchingEntity) AndAlso (isEntityInFront(veh)) Then
                    THelper.avoidRagdoll(user, 5000, False)

                    Dim srcPos As Vector3 = user.Position
                    Dim distVec As Vector3 = srcPos - veh.Position

                    Dim forceCoef As Double = 1.0

                    ' Every path overwrites the initial 1.0: 0.45 without lifting ability, 0.75
                    ' with it.
                    If (Not armor.bCanLiftEntities) Then
                        forceCoef = 0.45
                    Else
                        forceCoef = 0.75
                    End If

                    ' Points from the user toward the vehicle. At speed 8 with lifting ability,
                    ' its length is 8 × 0.75 = 6; below speed 1, it is floored at 1 × the
                    ' coefficient.
                    Dim vForce As Vector3 = Math.Max(1.0F, speed.Length) * Vector3.Normalize(veh.Position - srcPos) * CSng(forceCoef)

                    Dim vecEntityOld As Vector3 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, srcPos.X, srcPos.Y, srcPos.Z)

                    Dim vecEntityVelocity As Vector3 = veh.Velocity
                    ' A vehicle moving faster than 10 whose heading differs from the push
                    ' direction by more than 90 degrees is stopped dead. A car driving straight at
                    ' the user differs by 180.
                    If ((vecEntityVelocity.Length > 10.0F) AndAlso
                            (Math.Abs(THelper.headingDiff(THelper.directionToHeading(vecEntityVelocity),
                        THelper.directionToHeading(Vector3.Normalize(vForce)))) > 90.0)) Then
                        veh.Velocity = Vector3.Zero
                        If (Not machinegunTarget) Then veh.ApplyForce(Vector3.WorldUp, Vector3.WorldNorth * -20.0F)
                    End If
                    ' Force is added only while the vehicle is slower than the push length, so
                    ' repeated ticks stop accelerating it. The mass coefficient scales the force
                    ' per vehicle.
                    If ((veh.Velocity.Length < vForce.Length) AndAlso (Not machinegunTarget)) Then
                        veh.ApplyForce(vForce * CSng(THelper.getMassCoef(veh)), Vector3.WorldEast + Vector3.WorldNorth)
                    End If
                End If
                If (isTouchingEntity OrElse isTouchedByEntity) Then
                    crushVehicle(veh)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Casts a grid of 2-unit rays from the user's origin toward points one unit ahead. The
        ''' points are shifted up or down by 0.45 and left or right in 0.2 steps from -0.5 to 0.5.
        ''' The first ray that hits the target returns true.
        ''' </summary>
        Private Function isEntityInFront(target As Entity) As Boolean
            Dim src As Vector3 = user.GetOffsetInWorldCoords(Vector3.Zero)
            For z As Double = -0.45 To 0.45 Step 0.45
                For x As Double = -0.5 To 0.5 Step 0.2
                    Dim dest As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeLeft * CSng(x) + Vector3.RelativeTop * CSng(z))
                    Dim ent As Entity = THelper.getTargetedDistEntity(src, dest, 2.0, user, 0.0)
                    If (THelper.Exists(ent)) AndAlso (ent.Handle = target.Handle) Then Return True
                Next
            Next

            ' A ped inside a vehicle also counts when its vehicle is in front; the recursion ends
            ' because a vehicle is not a ped.
            If (THelper.isPed(target)) AndAlso (THelper.Exists(CType(target, Ped).CurrentVehicle)) Then
                Return isEntityInFront(CType(target, Ped).CurrentVehicle)
            End If
            Return False
        End Function

        Private Sub crushVehicle(veh As Vehicle)
            ' Needs either the vehicle or the user to move faster than 1.
            If (veh.Velocity.Length > 1.0F OrElse speed.Length > 1.0F) Then
                ' Sounds play at most once per 500 ms, but damage is applied on every call.
                Dim bCrash As Boolean = DateAndTime.Now.Subtract(lastCrush).TotalMilliseconds > 500
                If (bCrash) Then
                    THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", veh, "")
                    THelper.playSoundFromEntity(-1, "CRASH", veh, "PAPARAZZO_03A")
                    lastCrush = DateAndTime.Now
                End If
                Dim vecUser As Vector3 = user.Position
                Dim hitC As RaycastResult = World.RaycastCapsule(user.Position, user.Position, 1.0F, IntersectOptions.Everything, user)
                If hitC.DitHitEntity Then vecUser = hitC.HitCoords
                ' The contact point, or the user's position when the capsule finds nothing, is
                ' converted to the vehicle's local offset for the damage native.
                Dim vecEntity As Vector3 =
                    [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, vecUser.X, vecUser.Y, vecUser.Z)

                Dim liftCoef As Double = 1.0
                If (hitC.DitHitEntity) Then
                    Dim limit As Double = hitC.HitCoords.Z - user.Position.Z
                    ' A hit more than 0.8 below the user's position halves the damage.
                    If (limit < -0.8) Then liftCoef = 0.5
                End If

                ' Example: liftCoef 1 with lifting ability gives 0.5, so damage and radius are
                ' 100. A low hit without it gives 0.5 × 0.35, so both are 35.
                If (Not armor.bCanLiftEntities) Then liftCoef *= 0.35 Else liftCoef *= 0.5

                [Function].Call(Hash.SET_VEHICLE_DAMAGE, veh,
                              vecEntity.X,
                              vecEntity.Y,
                              vecEntity.Z, 200.0 * liftCoef, 200.0 * liftCoef, 1)
            End If
        End Sub


        ''' <summary>
        ''' Returns a rotation, not a direction vector. The priority is the player camera, then the
        ''' AI target entity, then a non-zero AI target position, then the flight entity, then the
        ''' user.
        ''' </summary>
        Private Function getShootDir() As Vector3
            If (bPlayer) Then
                Return GameplayCamera.Rotation
            ElseIf (THelper.Exists(ai_target)) Then

                Return THelper.directionToRotation(
                        Vector3.Normalize(
                        ai_target.Position -
                        user.Position), 0.0)
            ElseIf (ai_targetPos <> Vector3.Zero) Then
                Return THelper.directionToRotation(
                        Vector3.Normalize(
                         ai_targetPos -
                        user.Position), 0.0)
            ElseIf (bFlying) Then
                Return flightEntity.Rotation
            Else
                Return user.Rotation
            End If
        End Function

        Private Sub createSfx()
            ' Runs only when step sounds are enabled and the user is not flying.
            If (Not (armor.bStepSounds) OrElse (bFlying)) Then Exit Sub
            Dim coef As Double = 1.0
            Dim pushDistance As Double = 35.0
            Dim fwdDisp As Vector3 = Vector3.Zero

            Dim rightKneeCoord As Vector3 = user.GetBoneCoord(Bone.SKEL_R_Foot)
            Dim leftKneeCoord As Vector3 = user.GetBoneCoord(Bone.SKEL_L_Foot)
            Dim groundPos As Vector3 = THelper.getGroundPos(user.GetOffsetInWorldCoords(Vector3.RelativeFront))

            Dim pushJump As Double = 150.0
            ' Works out to velocity divided by 40: a speed of 8 gives 0.2, which grows the
            ' particle scale from 0.25 to 0.35. Without lifting ability it is 0.
            Dim jumpPower As Double = user.Velocity.Length * 100 / 40.0F * 0.01


            If Not armor.bCanLiftEntities Then
                jumpPower = 0.0
            End If

            ' Above speed 10, coef is 1.5; above 4, it is 1.25; otherwise it stays 1. The decal
            ' becomes 0.75 × coef wide and 0.75 / coef long, so it stretches at speed.
            If (fwdSpeed.Length > 10.0F) Then
                coef = 1.5
                pushDistance = 25.0
            ElseIf (fwdSpeed.Length > 4.0F) Then
                coef = 1.25
                pushDistance = 30.0
            End If

            ' Moves decals forward along the facing by up to 1 unit; fwdSpeed 2 gives 0.7.
            If (fwdSpeed.Length > 0.15) Then fwdDisp =
                    THelper.RotationToDirection(user.Rotation) * CSng(Math.Min(1.0, fwdSpeed.Length * 0.35))

            ' Unit vector to the user's left; each decal is offset 0.15 outward from its foot.
            Dim perpendicular As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeLeft) -
                                                    user.Position)

            If THelper.pedStep(user, True) Then
                Dim possoSpingerla As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeLeft * 1.3F) +
                    Vector3.WorldDown * CSng(pushJump) + Vector3.WorldUp * CSng(pushJump) * CSng(jumpPower)

                If (armor.bCanLiftEntities) Then
                    'Do rage explosions
                    THelper.ptfx_triggerOnPedBone(user, 14201, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, New Vector3(90, 0, 0), 0.25 + 0.5 * jumpPower)
                    THelper.addExplosion(user.Position + Vector3.WorldDown * 35.0F, THelper.TExplosionType.Bullet, 0.1, 0.0, False, True, Nothing)
                    THelper.addDecal(user.GetBoneCoord(Bone.SKEL_L_Foot) + fwdDisp + perpendicular * 0.15F, THelper.TDecalTypes.bang_concrete_bang, 0.75 * coef, 0.75 / coef, 20.0, 1.0, 0.1, 0.1, 0.1)
                End If

            End If

            If THelper.pedStep(user, False) Then
                Dim possoSpingerla As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeRight * 1.3F) +
                    Vector3.WorldDown * CSng(pushJump) + Vector3.WorldUp * CSng(pushJump) * CSng(jumpPower)


                If (armor.bCanLiftEntities) Then
                    'Do rage explosions
                    THelper.ptfx_triggerOnPedBone(user, 52301, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, New Vector3(90, 0, 0), 0.25 + 0.5 * jumpPower)
                    THelper.addExplosion(user.Position + Vector3.WorldDown * 35.0F, THelper.TExplosionType.Bullet, 0.1, 0.0, False, True, Nothing)
                    THelper.addDecal(user.GetBoneCoord(Bone.SKEL_R_Foot) + fwdDisp + perpendicular * -0.15F, THelper.TDecalTypes.bang_concrete_bang, 0.75 * coef, 0.75 / coef, 20.0, 1.0, 0.1, 0.1, 0.1)

                End If
            End If

        End Sub

        Private Sub boostFlight()

            ' Only the player gets sprint boosting.
            If (Not bPlayer) Then Exit Sub

            ' Flying, attacking, engine off, battle mode or ragdoll all end the boost.
            If (bFlying OrElse bAttackInProgress OrElse (Not bEngineStarted) OrElse (isBattleMode()) OrElse user.IsRagdoll) Then
                If (alreadyRagdoll) Then
                    alreadyRagdoll = False
                    boostCoef = 0.5
                    [Function].Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)
                End If
            Else
                Dim vel As Vector3 = user.Velocity
                Dim speed As Double = vel.Length
                If (bBoostWasPressed AndAlso (speed > 4.0)) Then
                    RAMP(boostCoef, 0.0055, 1.4)
                Else
                    RAMP(boostCoef, -0.1, 0.5)
                End If

                ' The sprint multiplier is clamped to 1.0–1.2, so the reset value 0.5 yields 1.0.
                [Function].Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, Math.Max(1.0, System.Math.Min(1.2, boostCoef)))

                If (speed > 3.0) AndAlso (speed < 15.0) Then
                    ' Example: with boostCoef 1.4, boost 0, and facing matching the shoot
                    ' direction, the sum of the two unit directions is scaled by 0.5, adding 1
                    ' along the facing per call. The speed window is 3 to 15.
                    user.Velocity += (THelper.RotationToDirection(user.Rotation) + THelper.RotationToDirection(getShootDir())) * CSng(boostCoef / 1.4) * 0.5F * CSng(Math.Max(0.0, ((20.0 - Math.Abs(boost)) / 20.0)))
                End If
                ' Marks that the reset branch must restore defaults on the next stop.
                alreadyRagdoll = True
            End If


        End Sub

    End Class
#End Region


End Class
