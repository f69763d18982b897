Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        ''' <summary>
        ''' Advances the lift, carry and throw of hi by one step per call. Most branches return
        ''' early, so each call handles a single stage.
        ''' </summary>
        Private Sub mh()
            If Not armor.bCanLiftEntities Then Exit Sub

            Try

                If THelper.Exists(hi) Then

                    timerIgnoreExplosions = Now

                    If C9AA0 = 0 Then

                        ' The approach gives up 2000 ms after hx, releasing hi and ending flight.
                        If Now.Subtract(hx).TotalMilliseconds > 2000 Then
                            hi = Nothing
                            If bFlying Then toggleFlight(True)
                            Exit Sub
                        End If

                        Dim tolerance As Double = 1.0

                        If THelper.isVehicle(hi) Then
                            ' Vehicles get 30% of their bounding diagonal as tolerance, e.g. a
                            ' diagonal of 5.0 gives 1.5. Peds and props keep 1.0.
                            tolerance = hi.Model.GetDimensions.Length * 0.3
                        End If

                        Dim direction As Vector3 = hi.Position - user.Position

                        If hi.Position.DistanceTo(user.Position) > 2.0 Then
                            hy = hi.Position + Vector3.Normalize(hi.Position - user.Position) * 0.5F
                        End If

                        ' Contact counts when within tolerance, when touching, or when the user
                        ' has passed hy. hy sits 0.5 beyond hi and is refreshed only while farther
                        ' than 2.0, so being nearer to hy than to hi means the user overshot.
                        If (hi.Position.DistanceTo(user.Position) < tolerance OrElse hy.DistanceTo(user.Position) < hi.Position.DistanceTo(user.Position)) OrElse user.IsTouching(hi) Then
                            C9AA0 = 1
                            flightEntity.Velocity = Vector3.Zero
                            user.Velocity = Vector3.Zero
                            hi.Velocity = Vector3.Zero

                            If hj Then
                                If bFlying Then toggleFlight(True)

                                user.Task.ClearAllImmediately()

                                If THelper.isPed(hi) OrElse THelper.isObject(hi) Then

                                    ht = fu
                                    hu = "plyr_knife_rear_takedown"
                                    hv = 0.15
                                    hw = 0.152
                                    B9AAA = 2.0

                                Else

                                    ht = fs
                                    hu = "pickup"
                                    hv = 0.617
                                    hw = 0.94
                                    B9AAA = 1.5

                                End If

                                THelper.anim_playPedAnim(user, ht.dict, hu, 8.0, THelper.animFlags.normal, False)

                            End If

                        Else

                            If Not bFlying AndAlso hi.Position.DistanceTo(user.Position) > 5.0 Then
                                toggleFlight(True)
                            End If

                            If THelper.isPed(hi) Then CType(hi, Ped).CanRagdoll = False

                            If bFlying Then
                                ' direction is not normalized, so the pull grows with distance and
                                ' fades as the user closes in.
                                flightEntity.ApplyForce(direction)
                                lf.Z = THelper.directionToRotation(direction, 0).Z
                            Else
                                user.ApplyForce(direction)
                                user.Rotation = THelper.directionToRotation(direction, 0)
                            End If

                            ' Until contact, none of the later lift or throw steps run.
                            Exit Sub

                        End If

                    End If

                    If hj OrElse hk Then
                        ' Any lift stage still unfinished 4000 ms after hx is abandoned the same
                        ' way.
                        If Now.Subtract(hx).TotalMilliseconds > 4000 Then
                            hi = Nothing
                            If bFlying Then toggleFlight(True)
                            Exit Sub
                        End If
                    End If

                    If THelper.anim_isPlayingPedAnim(user, ht.dict, hu, 1.0) Then

                        THelper.anim_setAnimSpeed(user, ht.dict, hu, B9AAA)

                        If hj Then

                            If Not THelper.anim_isPlayingPedAnim(user, ht.dict, hu, hv) Then
                                hj = False

                                ' The distance limit uses the squared size, so for dimensions of
                                ' length 2 the grab is dropped beyond 4 * 0.5 = 2.0 units.
                                If hi.Position.DistanceTo(user.Position) > hi.Model.GetDimensions.LengthSquared * 0.5 Then
                                    hi = Nothing : Exit Sub
                                End If

                                If THelper.isVehicle(hi) OrElse THelper.isObject(hi) Then

                                    THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", hi, "")
                                    THelper.ptfx_triggerOnPedBone(user, 57005, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)

                                    If THelper.isVehicle(hi) Then
                                        THelper.ptfx_triggerOnPedBone(user, 18905, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 1.0)
                                    End If

                                Else

                                    THelper.playSoundFromEntity(-1, "Architect_Fall", hi, "FBI_HEIST_SOUNDSET")
                                    THelper.ptfx_triggerOnPedBone(hi, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1.0)

                                End If

                                hr = Vector3.Zero
                                hi.ApplyForce(Vector3.WorldUp)
                                hk = True

                            End If

                        ElseIf hk Then

                            If Not THelper.anim_isPlayingPedAnim(user, ht.dict, hu, hw) Then
                                hk = False
                                user.Task.ClearAnimation(ht.dict, hu)

                                Dim [dim] As New Vector3(0.5, 0, 0)

                                ' If the dimensions cannot be read, the 0.5 default is kept.
                                Try
                                    [dim] = hi.Model.GetDimensions
                                Catch
                                End Try

                                If THelper.isVehicle(hi) Then

                                    hi.Detach()
                                    hi.ResetAlpha()
                                    hi.Rotation = Vector3.Zero

                                    ' Height between the root bone and the rear-left wheel, added
                                    ' to the hand offset so the carried vehicle sits clear of the
                                    ' hand.
                                    Dim heightdiff As Single = Native.Function.Call(Of Vector3)(Native.Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, hi, 0).Z - Native.Function.Call(Of Vector3)(Native.Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, hi, Native.Function.Call(Of Integer)(Native.Hash.GET_ENTITY_BONE_INDEX_BY_NAME, hi, "wheel_lr")).Z
                                    Dim heightoffset As Double = System.Math.Abs(heightdiff)
                                    THelper.attachEntToEnt(hi, user, 0, THelper.getPedBoneIndex(user, 24818), New Vector3(0.95 + heightoffset, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)

                                    THelper.setCollision(hi, False, True)

                                ElseIf THelper.isPed(hi) Then
                                    checkHandObject(False)

                                    CType(hi, Ped).Task.ClearAllImmediately()

                                    hi.Detach()
                                    hi.ResetAlpha()
                                    ' With a hand object present, the ped is ragdolled and
                                    ' physically attached by its bone 39317. The 10 ms wait lets
                                    ' the ragdoll start before attaching.
                                    If THelper.Exists(armor.handObject) Then
                                        THelper.setPedToRagdoll(CType(hi, Ped), -1, -1, 0, True, True, False)
                                        Script.Wait(10)
                                        THelper.attachEntToEntPhysically(hi, armor.handObject, THelper.getPedBoneIndex(CType(hi, Ped), 39317), 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0.0, False, False, False, 0)

                                    Else
                                        ' hr was zeroed when the lift began, so this offset is
                                        ' half the ped's height.
                                        THelper.attachEntToEnt(hi, user, 0, THelper.getPedBoneIndex(user, 24818), New Vector3(hr.Z + [dim].Z * 0.5, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)
                                        THelper.setCollision(hi, False, True)
                                    End If

                                    ' If attaching failed, the lift is abandoned rather than
                                    ' carrying nothing.
                                    If Not hi.IsAttached Then
                                        hi = Nothing
                                        If bFlying Then toggleFlight(True)
                                        Exit Sub
                                    End If
                                Else
                                    If fc.Contains(hi.Model.Hash) Then

                                        hi.Detach()
                                        hi.ResetAlpha()
                                        Script.Wait(10)

                                        ' If Detach did not free the prop, it is deleted and
                                        ' recreated at the same spot with the same model.
                                        If hi.IsAttached Then
                                            Dim m As Model = hi.Model
                                            Dim p As Vector3 = hi.Position
                                            hi.Delete()
                                            hi = World.CreateProp(m, p, False, False)
                                        End If

                                        If THelper.Exists(hi) Then
                                            THelper.attachEntToEnt(hi, user, 0, THelper.getPedBoneIndex(user, 28252), New Vector3(0, 0, -1), New Vector3(0, 0, 0), False, False, False, False, True)
                                            THelper.setCollision(hi, True, True)
                                            hh = CType(hi, Prop)
                                        End If

                                    End If

                                    ' Props end up in hh, and hi is cleared whether or not the
                                    ' model was in fc.
                                    hi = Nothing
                                    Exit Sub
                                End If

                                If THelper.isVehicle(hi) Then
                                    hi.Alpha = 175
                                    THelper.anim_playPedAnim(user, ft.dict, "handsup_standing_base", 8, THelper.animFlags.loopAndUpperbodyOnly, False)
                                End If

                                ' hz starts the 200 ms grace period before a carried vehicle can
                                ' be dropped.
                                hz = Now
                            ElseIf THelper.Exists(hi) Then
                                Dim direction As Vector3 = THelper.RotationToDirection(user.Rotation) 'set velocity of ent to follow user
                                ' Velocity equals the gap to a point 1.9 ahead and 2.2 above the
                                ' right hand, so the entity closes that gap in about one second.
                                hi.Velocity = user.GetBoneCoord(Bone.SKEL_R_Hand) + direction * 1.9F + Vector3.WorldUp * 2.2F - hi.Position

                            End If

                        End If

                    ElseIf hl Then

                        ' During the wind-up the user is slowed, frozen and made non-colliding, so
                        ' the released entity does not hit the user.
                        CType(user, Entity).Velocity *= 0.1F
                        user.FreezePosition = True
                        THelper.setCollision(user, False, True)


                        If Now.Subtract(B8AAA).TotalMilliseconds > 100.0 AndAlso Not THelper.anim_isPlayingPedAnim(user, fr.dict, "throw_m_fb_left", 0.185) Then

                            hl = False
                            C8AA0 = True 'throw state
                            ho = Now
                            hs = True

                            If THelper.Exists(hi) Then
                                hi.Detach()
                                hi.ResetAlpha()
                                hi.IsVisible = True

                                ' hn is fixed at release and is not recomputed while the throw
                                ' force is applied.
                                hn = Vector3.Normalize(hq - hi.Position)

                                THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", hi, "")
                            End If
                        Else
                            Dim animtime As Double = THelper.anim_getAnimTime(user, fr.dict, "throw_m_fb_left")
                            ' Near anim time 0.07 (within 0.012) the throw slows to 0.35 speed. A
                            ' held ped is pushed 2 back, 2 right and 0.5 down from the user.
                            If System.Math.Abs(animtime - 0.07) < 0.012 Then
                                THelper.anim_setAnimSpeed(user, fr.dict, "throw_m_fb_left", 0.35)

                                If THelper.isPed(hi) Then
                                    Dim hitdir As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeBack * 2 + Vector3.RelativeRight * 2 + Vector3.RelativeTop * -0.5F)
                                    hi.ApplyForce(Vector3.Normalize(hitdir - user.Position) * 10)
                                End If
                            Else
                                THelper.anim_setAnimSpeed(user, fr.dict, "throw_m_fb_left", 1.0)
                            End If
                        End If

                    ElseIf C8AA0 Then 'throwing

                        CType(user, Entity).Velocity *= 0.1F

                        If THelper.Exists(hi) Then
                            Dim maxdist As Double = 50.0
                            Dim isped As Boolean = THelper.isPed(hi)
                            If isped Then
                                maxdist = 100
                            End If
                            ' maxdist is compared with elapsed milliseconds. Force is applied for
                            ' 50 ms on vehicles and props, or 100 ms on peds, after ho.
                            If Now.Subtract(ho).TotalMilliseconds < maxdist Then
                                If isped Then
                                    hi.ApplyForce(hn * 25.0F)
                                Else
                                    ' Force is scaled by the mass coefficient and applied at an
                                    ' offset, which also spins the entity.
                                    hi.ApplyForce(hn * 50.0F * CSng(THelper.getMassCoef(hi)), Vector3.WorldNorth + Vector3.WorldEast)
                                End If
                                hi.IsVisible = True
                                ' ia hands the thrown entity over to mi for hit damage.
                                ia = hi
                            Else
                                hi = Nothing
                                hq = Vector3.Zero
                                C8AA0 = False
                            End If
                        Else
                            hi = Nothing
                            hq = Vector3.Zero
                            C8AA0 = False
                        End If

                    Else

                        ' A ped that is no longer in the grab stage and was last released more
                        ' than 1000 ms ago is ragdolled.
                        If Not hj AndAlso Now.Subtract(ho).TotalMilliseconds > 1000.0 Then

                            If THelper.isPed(hi) Then
                                Dim targetPed As Ped = CType(hi, Ped)
                                THelper.setPedToRagdoll(targetPed, -1, -1, 0, True, True, False)
                            End If

                        End If

                        If Not hj AndAlso Not hk Then
                            If Now.Subtract(hz).TotalMilliseconds > 200.0 AndAlso THelper.isVehicle(hi) Then
                                ' Once past the grace period, a carried vehicle is released as
                                ' soon as the hands-up pose stops playing.
                                If Not THelper.anim_isPlayingPedAnim(user, ft.dict, "handsup_standing_base", 1.0) Then
                                    hi.Detach()
                                    hi.ResetAlpha()
                                    hi = Nothing
                                    user.Task.ClearAnimation(ft.dict, "handsup_standing_base")

                                    Exit Sub
                                End If
                            End If
                        End If

                    End If

                End If

                If hs Then
                    ' Freeze and collision on the user are restored 1000 ms after B8AAA.
                    If Now.Subtract(B8AAA).TotalMilliseconds > 1000.0 Then hs = False : user.FreezePosition = False : THelper.setCollision(user, True, True)
                End If

                If hm Then
                    If Now.Subtract(B8AAA).TotalMilliseconds > 100 AndAlso Not THelper.anim_isPlayingPedAnim(user, fr.dict, "throw_m_fb_left", 0.45) Then
                        hm = False
                        user.Task.ClearAnimation(fr.dict, "throw_m_fb_left")

                        CType(user, Entity).Velocity *= 0.25F
                        timerIgnoreExplosions = Now

                    End If
                End If

            Catch ex As Exception
                hj = False
                hk = False
                hl = False
                C8AA0 = False
                Try
                    If THelper.Exists(hi) Then
                        hi.Detach()
                        hi.ResetAlpha()
                    End If
                Catch
                End Try
                user.FreezePosition = False
                THelper.setCollision(user, True, True)
            End Try

        End Sub

        ''' <summary>
        ''' Hit detection only runs while ia is detached and moving faster than 4.0.
        ''' </summary>
        Private Sub mi()
            'Damage done by a thrown entity

            If (THelper.Exists(ia) AndAlso Not ia.IsAttached) AndAlso ia.Velocity.Length > 4.0 Then 'make sure thing being thrown is actually flying

                For Each targetPed As Ped In World.GetNearbyPeds(ia.Position, 10.0)

                    ' ic stops the same ped or vehicle from being hit twice. It is emptied only
                    ' when ia is dropped after 5000 ms from ib.
                    If THelper.Exists(targetPed) AndAlso Not ic.Contains(targetPed.Handle) Then

                        If targetPed.Handle <> user.Handle Then

                            ' Ragdolled peds and peds inside vehicles are skipped.
                            If Not targetPed.IsRagdoll AndAlso (targetPed.IsTouching(ia) OrElse ia.IsTouching(targetPed)) AndAlso Not targetPed.IsInVehicle Then
                                ic.Add(targetPed.Handle)
                                If targetPed.IsAttached Then targetPed.Detach()
                                ' Damage is scaled per target, and the ped is ragdolled for 2000
                                ' ms.
                                THelper.damagePed(targetPed, C20A0.Next(100, 200) * THelper.targetDamCoef(targetPed), 1) : targetPed.CanRagdoll = True : THelper.setPedToRagdoll(targetPed, 2000, 2000, 0, True, True, False)
                            End If

                        End If

                    End If

                Next

                For Each veh As Vehicle In World.GetNearbyVehicles(ia.Position, 15.0)

                    If THelper.Exists(veh) AndAlso Not ic.Contains(veh.Handle) Then

                        If veh.IsTouching(ia) OrElse ia.IsTouching(veh) Then

                            ic.Add(veh.Handle)
                            ' The hit point is converted to the vehicle's local coordinates, so
                            ' the damage lands where the contact happened.
                            Dim offset As Vector3 = veh.GetOffsetFromWorldCoords(ia.Position)

                            Native.Function.Call(Native.Hash.SET_VEHICLE_DAMAGE, veh, offset.X, offset.Y, offset.Z, 1000.0, 1000.0, 1)

                        End If

                    End If

                Next

                If Now.Subtract(ib).TotalMilliseconds > 5000.0 Then

                    ia = Nothing
                    ic.Clear()

                End If

            End If

        End Sub

        ''' <summary>
        ''' With bJustReAttach false, this only creates a hand object when none exists. With true,
        ''' it only re-attaches an existing one.
        ''' </summary>
        Public Sub checkHandObject(ByVal bJustReAttach As Boolean)
            If Not THelper.Exists(armor.handObject) Then
                If Not bJustReAttach Then
                    Dim charMod As New Model("bmx")
                    charMod.Request()
                    ' A hidden vehicle attached to bone 57005 serves as the hand anchor. The 100
                    ' ms wait gives the attachment time before use.
                    armor.handObject = World.CreateVehicle(charMod, THelper.getCreationPos(15.0, 15.0))
                    If THelper.Exists(armor.handObject) Then
                        armor.handObject.IsVisible = False
                        armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, 57005), New Vector3(0.18, 0, 0.35), Vector3.Zero)
                        Script.Wait(100)
                    End If
                End If
            Else
                If bJustReAttach Then
                    armor.handObject.IsVisible = False
                    If THelper.Exists(hi) Then hi.IsVisible = True
                    ' The re-attach offset is 0.37 up, against 0.35 at creation.
                    armor.handObject.AttachTo(user, THelper.getPedBoneIndex(user, 57005), New Vector3(0.18, 0, 0.37), Vector3.Zero)
                End If
            End If
        End Sub

        Public Sub toggleNightVision()

            If Not bPlayer Then Exit Sub

            THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")

            ' Without armor the mode always resets to 0. With armor it cycles 0, 1, 2, 0.
            If Not bArmorEquipped Then
                ig = 0
            Else
                ig += 1S
                If ig > 2 Then ig = 0
            End If

            ' Both effects are cleared first, so at most the selected one is re-enabled.
            Native.Function.Call(Native.Hash.SET_NIGHTVISION, 0)
            Native.Function.Call(Native.Hash.SET_SEETHROUGH, 0)
            mj(True)
        End Sub

        Private Sub mj(bForce As Boolean)
            If Not bPlayer Then Exit Sub

            ' Unforced calls reapply the mode only when kt is a multiple of 500.
            If Not bForce AndAlso kt Mod 500 <> 0 Then Exit Sub

            If ig = 1 Then
                Native.Function.Call(Native.Hash.SET_NIGHTVISION, 1)
            ElseIf ig = 2 Then
                Native.Function.Call(Native.Hash.SET_SEETHROUGH, 1)
            End If
        End Sub

        Public Sub toggleHelmet()
            If THelper.Exists(gt) Then
                removeHelmet()
                Exit Sub
            End If
            enableHelmet()
        End Sub


        Public Sub enableHelmet()
            Dim weldingModel As New Model("prop_welding_mask_01")

            ' Any existing mask and stray masks within 1.0 are removed first, so only one is ever
            ' worn.
            removeHelmet()

            THelper.clearObjects(weldingModel.Hash, user.Position, 1.0, Nothing)

            weldingModel.Request()
            gt = World.CreateProp(weldingModel, CType(user, Entity).Position + THelper.RotationToDirection(CType(user, Entity).Rotation), False, False)
            If THelper.Exists(gt) Then
                gt.AttachTo(user, THelper.getPedBoneIndex(user, 31086), New Vector3(0.115, 0.015, 0), New Vector3(180, 90, 0))
            End If

            Native.Function.Call(Native.Hash.REMOVE_PED_HELMET, user, 1)

        End Sub
        Public Sub removeHelmet()

            If THelper.Exists(gt) Then
                gt.Detach()
                gt.MarkAsNoLongerNeeded()
                ' The released prop is moved to the origin so it no longer shows on the user.
                gt.Position = Vector3.Zero
            End If

            ' gt is cleared even if the prop was already gone, so the next toggle puts the helmet
            ' on.
            gt = Nothing

        End Sub

    End Class


End Class
