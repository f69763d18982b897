' Runs the suit's combat actions and its armor and flight switches for one ped. meleeAttack plays
' close takedowns from a reshuffled set and sends far or airborne targets to startDashAttack.
' attackWithGuns routes each attack by gunMode; the missile modes only arm a launch through
' attackWithMissiles, and launchPreparedMissiles fires once the attack animation is held and 300
' ms have passed, with bPrepareMissileLaunch and timerMissileArmed shared between the two.
' toggleArmor saves the ped's health, armor and model when equipping and restores them when
' unequipping, and calls resetUser so every melee attack and missile points at the current ped.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

#Region "app"
#End Region

#Region "hands attach fields"


#End Region

#Region "melee attacks fields"


#End Region

#Region "missile launch fields"


#End Region

#Region "high speed"

        Private jj As Prop

#End Region

#Region "guns attach"
#End Region


        ''' <summary>
        ''' Far targets, or any target while flying, go to startDashAttack instead; bGACall skips the 6.5
        ''' distance limit so a close takedown can be forced.
        ''' </summary>
        Public Sub meleeAttack(eTarget As Entity, Optional dSpeedCoef As Double = 1.0, Optional bGACall As Boolean = False)
            Dim camRot As Vector3
            Dim newAttack As TMeleeAttack
            Dim index As Short

            ' Every melee path, dash attacks included, is refused when canLiftEnt() is false.
            If Not canLiftEnt() Then Return

            ' A grounded target 8 units away, with bGACall false, goes to startDashAttack(eTarget,
            ' True). While flying, any target goes there with False as the second argument.
            If bFlying OrElse (eTarget.Position.DistanceTo(user.Position) > 6.5 AndAlso Not bGACall) Then
                startDashAttack(eTarget, Not bFlying)
            Else
                If bFlying AndAlso bHighSpeedAttach Then Return
                ' A new takedown never starts while another is still playing.
                If isPerformingMeleeAttack() Then Return

                ' The attack set is built once, on the first close takedown, and then reused. Its
                ' five entries differ in animation, hit timing, extra push and, for the kick, a
                ' flatter hitDir and a foot effect bone.
                If meleeAttacks.Count = 0 Then
                    newAttack = New TMeleeAttack(user)
                    newAttack.anim = "plyr_takedown_front_uppercut"
                    newAttack.setAnimSet("melee@unarmed@streamed_core")
                    newAttack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                    newAttack.playSpeed = 1.5
                    newAttack.hitTime = 0.234
                    newAttack.endTime = 0.529
                    meleeAttacks.Add(newAttack)

                    newAttack = New TMeleeAttack(user)
                    newAttack.anim = "plyr_psycho_front_takedown"
                    newAttack.setAnimSet("melee@unarmed@streamed_core_psycho")
                    newAttack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                    newAttack.playSpeed = 1.5
                    newAttack.extraAttackerPush = 1.1
                    newAttack.hitTime = 0.185
                    newAttack.endTime = 0.307
                    meleeAttacks.Add(newAttack)

                    newAttack = New TMeleeAttack(user)
                    newAttack.anim = "plyr_psycho_front_takedown_b"
                    newAttack.setAnimSet("melee@unarmed@streamed_core_psycho")
                    newAttack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                    newAttack.playSpeed = 1.5
                    newAttack.extraAttackerPush = 1.2
                    newAttack.hitTime = 0.267
                    newAttack.endTime = 0.442
                    meleeAttacks.Add(newAttack)

                    newAttack = New TMeleeAttack(user)
                    newAttack.anim = "plyr_takedown_rear_lefthook"
                    newAttack.setAnimSet("melee@unarmed@streamed_variations")
                    newAttack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                    newAttack.hitTime += 0.02
                    newAttack.playSpeed = 1.5
                    newAttack.hitTime = 0.31
                    newAttack.endTime = 0.57
                    meleeAttacks.Add(newAttack)

                    newAttack = New TMeleeAttack(user)
                    newAttack.anim = "kick_close_a"
                    newAttack.setAnimSet("melee@small_wpn@streamed_core")
                    ' The kick pushes the target mostly forward: 0.5 up against 2.0 for the other
                    ' four.
                    newAttack.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 0.5F
                    newAttack.playSpeed = 1.5
                    newAttack.fxBone = Bone.SKEL_R_Foot
                    newAttack.hitTime = 0.224
                    newAttack.endTime = 0.52
                    meleeAttacks.Add(newAttack)
                End If

                ' The shuffled queue is refilled only when it is empty. Random indexes are drawn
                ' and repeats skipped until it holds all five attacks, so each attack plays once
                ' before any plays again.
                If meleeAttacksRandomList.Count = 0 Then
                    Do While meleeAttacksRandomList.Count < meleeAttacks.Count
                        index = IronmanV.rand.Next(0, meleeAttacks.Count)
                        If Not meleeAttacksRandomList.Contains(meleeAttacks(index)) Then meleeAttacksRandomList.Add(meleeAttacks(index))
                    Loop
                End If

                If IronmanV.bJarvisEnabled Then IronmanV.rNvHotkeySound.play(True)
                ' The hit direction is the camera rotation with its X component raised by 35, so a
                ' camera at -10 gives 25 before it becomes a direction.
                camRot = GameplayCamera.Rotation
                camRot.X += 35.0F
                ' Attack objects are reused, so speedCoef is set again on every call rather than
                ' once at build time.
                meleeAttacksRandomList(0).speedCoef = dSpeedCoef
                meleeAttacksRandomList(0).attack(eTarget, THelper.RotationToDirection(camRot))
                ' Dropping the head of the queue lets the next call take the next attack. The
                ' queue is refilled after the fifth call.
                meleeAttacksRandomList.RemoveAt(0)
            End If
        End Sub

        ''' <summary>
        ''' Melee attacks and missiles each keep their own user reference. Call this whenever the
        ''' suit's ped changes, as toggleArmor does after a player model swap, or they keep acting
        ''' on the old ped.
        ''' </summary>
        Public Sub resetUser(pUser As Ped)
            user = pUser
            For Each meleeItem As TMeleeAttack In meleeAttacks
                meleeItem.user = user
            Next
            For Each missile As TMissile In missileList
                missile.user = user
            Next
        End Sub

        ''' <summary>
        ''' poseHeadingOffset is added before the heading is set, so 90 with an offset of 10 sets
        ''' the ped to 100.
        ''' </summary>
        Public Sub setUserHeading(heading As Double)
            heading += poseHeadingOffset
            user.Heading = CSng(heading)
        End Sub

        ''' <summary>
        ''' With bIgnoreFall true, a ragdolling ped that is still in the air counts as ready and one
        ''' on the ground does not. With it false, any ragdoll blocks. Getting up, entering or
        ''' sitting in a vehicle, and death block in both cases.
        ''' </summary>
        Public Function userNotReady(bIgnoreFall As Boolean) As Boolean
            Return (user.IsRagdoll AndAlso Not user.IsInAir AndAlso bIgnoreFall) OrElse
                (user.IsRagdoll AndAlso Not bIgnoreFall) OrElse
                user.IsGettingUp OrElse
                user.IsGettingIntoAVehicle OrElse
                user.IsDead OrElse
                user.IsInVehicle()
        End Function

        Public Sub attackWithGuns(tmpTarget As Vector3)
            Dim heading As Double

            If Not canLiftEnt() Then Return

            ' Guns never fire during a dash, a melee takedown or a high-speed attach while flying.
            If userNotReady(False) OrElse bDashAttack OrElse isPerformingMeleeAttack() OrElse (bFlying AndAlso bHighSpeedAttach) Then Return

            ' On foot the ped is turned to face the target first. In flight the heading is left
            ' alone.
            If Not bFlying Then
                heading = THelper.directionToHeading(Vector3.Normalize(tmpTarget - user.Position))
                setUserHeading(heading)
            Else
                ' While flying with bHighSpeedAttach set, the hand and chest beam modes return
                ' here. The machine gun and missile modes go on.
                If bHighSpeedAttach AndAlso (gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x OrElse gunMode = TGunMode.chestRep) Then Return
            End If

            ' timerLastAttack is stamped for every mode before dispatch, including when the
            ' missile path only arms or returns.
            timerLastAttack = Now
            If gunMode = TGunMode.machineGun Then
                machineGunAttack(tmpTarget)
            ElseIf gunMode = TGunMode.darts Then
                ' Darts and missiles take the same arming path. launchPreparedMissiles and
                ' missile.reset read gunMode to tell them apart.
                attackWithMissiles(tmpTarget)
            ElseIf gunMode = TGunMode.missiles Then
                attackWithMissiles(tmpTarget)
            ElseIf gunMode = TGunMode.handRep OrElse gunMode = TGunMode.handRep2x Then
                ' laserBeamType is 0 for both hand modes and 1 for the chest mode, and
                ' laserBeamTarget is set before laserBeamAttack reads it.
                laserBeamTarget = tmpTarget
                laserBeamType = 0
                laserBeamAttack()
            ElseIf gunMode = TGunMode.chestRep Then
                laserBeamTarget = tmpTarget
                laserBeamType = 1
                laserBeamAttack()
            End If
        End Sub

        Public Sub resetMissiles()
            For Each missile As TMissile In missileList
                ' Each missile is reset for the current gunMode. toggleFlight calls this on every
                ' switch.
                missile.reset(gunMode, False)
            Next
        End Sub

        Public Sub hideMissiles()
            For Each missile As TMissile In missileList
                missile.hideMissile()
            Next
        End Sub

        ''' <summary>
        ''' Only arms a launch; launchPreparedMissiles does the firing. Nothing new is armed while any missile is still
        ''' in flight.
        ''' </summary>
        Private Sub attackWithMissiles(target As Vector3)
            Dim bAnyLaunched As Boolean = False
            For Each missile As TMissile In missileList
                If missile.bLaunched Then
                    bAnyLaunched = True
                    Exit For
                End If
            Next

            ' One launched missile is enough to block arming. The aim point is not updated either.
            If bAnyLaunched Then Return

            ' Only the first call after a launch clears the flag, starts the attack animation and
            ' stamps the arm time. Later calls before firing only refresh the aim point.
            If bPrepareMissileLaunch Then
                bPrepareMissileLaunch = False
                If Not bClearAttackAnims Then
                    playAttackAnim(True)
                    bClearAttackAnims = True
                End If
                ' launchPreparedMissiles waits at least 300 ms after this time before it launches.
                timerMissileArmed = Now
            End If
            ' The aim point is overwritten on every accepted call, so the launch uses the most
            ' recent one.
            missileTargetPos = target
        End Sub

        ''' <summary>
        ''' Fires when bPrepareMissileLaunch is clear, holdAttackAnim() is true and more than 300 ms
        ''' have passed since arming. It then sets the flag again, assigns targets and launches
        ''' every missile.
        ''' </summary>
        Private Sub launchPreparedMissiles()
            Dim bHasTarget As Boolean
            Dim direction As Vector3
            Dim source As Vector3
            Dim dest As Vector3
            Dim camRot As Vector3

            ' Fires only after attackWithMissiles has cleared bPrepareMissileLaunch. Setting the flag again here
            ' lets the next attackWithMissiles call arm another launch.
            If Not bPrepareMissileLaunch AndAlso holdAttackAnim() Then
                ' Armed at time t, a call at t+250 ms does nothing and a call at t+310 ms
                ' launches.
                If Now.Subtract(timerMissileArmed).TotalMilliseconds > 300 Then
                    timerMissilesLaunched = Now
                    bPrepareMissileLaunch = True
                    ' Locked targets take priority over the aim point, and setTarget is called
                    ' once for each one. With no locks, the point stored by attackWithMissiles is
                    ' used.
                    If IronmanV.playerAttackingTargets.Count > 0 Then
                        For Each lockedTarget As TMissileTarget In IronmanV.playerAttackingTargets
                            setTarget(lockedTarget.target)
                        Next
                    Else
                        setTarget(missileTargetPos)
                    End If

                    For Each missile As TMissile In missileList
                        missile.launch()
                    Next

                    ' Only in missiles mode, and at most once every 800 ms, a single bullet is
                    ' fired as well when no launched missile has an existing target.
                    If gunMode = TGunMode.missiles AndAlso Now.Subtract(timerMissileBullet).TotalMilliseconds > 800 Then
                        timerMissileBullet = Now
                        bHasTarget = False
                        For Each missile As TMissile In missileList
                            If missile.bLaunched AndAlso THelper.Exists(missile.target) Then
                                bHasTarget = True
                                Exit For
                            End If
                        Next

                        ' The player aims along the camera with its X rotation raised by 10. Any
                        ' other user aims along its own rotation.
                        If Not bHasTarget Then
                            If bPlayer Then
                                camRot = GameplayCamera.Rotation
                                camRot.X += 10.0F
                                direction = THelper.RotationToDirection(camRot)
                            Else
                                direction = THelper.RotationToDirection(user.Rotation)
                            End If
                            ' The shot starts one unit out from the right hand and ends 50 units
                            ' further along the same direction.
                            source = user.GetBoneCoord(Bone.SKEL_R_Hand) + direction
                            dest = source + direction * 50.0F
                            ' The weapon asset is requested before each shot. The last argument of
                            ' the shot adds the suit's speed to 1500, so a speed of 20 gives 1520.
                            [Function].Call(Hash.REQUEST_WEAPON_ASSET, IronmanV.missileBulletWeaponHash)
                            [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, source.X, source.Y, source.Z, dest.X, dest.Y, dest.Z, 1, 1, IronmanV.missileBulletWeaponHash, user, 1, 1, 1500.0 + speed.Length())
                        End If
                    End If
                End If
            End If
        End Sub

        Public Sub toggleArmor(bForceEquip As Boolean, Optional bForceUnequip As Boolean = False, Optional bAIDeath As Boolean = False)
            Dim bHelmetOn As Boolean
            Dim restorePed As Ped
            Dim wantedLevel As Integer

            ' The low-health sound is stopped first, even when the checks below return early.
            If bLowHealthSound Then
                bLowHealthSound = False
                [Function].Call(Hash.STOP_SOUND, lowHealthSoundID)
            End If

            ' bForceUnequip skips the readiness check, so the suit can be switched off while the
            ' ped is ragdolled, dead or in a vehicle.
            If Not bForceUnequip AndAlso userNotReady(True) Then Return

            ' Whether a helmet existed is recorded before removeHelmet, so the equip branch can
            ' put it back.
            bHelmetOn = THelper.Exists(helmetProp)
            removeHelmet()
            isUserValid()
            ' Flight attach, dash and beam states are all cleared before the switch so none carry
            ' over into the new state.
            bHSA_paused = False
            bHighSpeedAttach = False
            bDashAttack = False
            iDashStage = 0
            bLaserBeamInProgress = False
            If bPlayer Then
                IronmanV.iLastCamViewMode = [Function].Call(Of Integer)(CType(&H8D4D46230B2C353AUL, Hash))
                IronmanV.iLastWantedLevel = Game.Player.WantedLevel
            End If

            ' isUserValid() runs again here, and the switch only goes ahead when it returns true and either
            ' the armor is on or bUserAlive is set.
            If Not (isUserValid() AndAlso (bArmorEquipped OrElse bUserAlive)) Then Return

            ' Clearing bStatsSaved makes the equip branch save stats and set up the ped again, even if they
            ' were set up before.
            If bForceEquip Then bStatsSaved = False
            If bFlying Then toggleFlight(True)
            ' An unequipped suit becomes equipped. An equipped suit becomes unequipped unless
            ' bForceEquip is set, which keeps it on and reruns equip setup because bStatsSaved was
            ' cleared.
            bArmorEquipped = Not bArmorEquipped
            If Not bArmorEquipped Then bArmorEquipped = bForceEquip
            iNightVisionMode = 2
            toggleNightVision()

            Try
                ' The swap happens behind a 500 ms fade-out. The fade-in after the Try block runs
                ' whether or not the swap throws.
                Game.FadeScreenOut(500)
                Script.Wait(500)
                If bArmorEquipped Then
                    If Not armor.isModelLoaded() Then UI.ShowSubtitle("Error requesting armor model. ", 5000)
                    ' bStatsSaved keeps the saved values from being overwritten by armor values. They are
                    ' the health, armor and max health that unequip restores.
                    If Not bStatsSaved Then
                        ' Setting the flag first means a repeated equip cannot overwrite the saved
                        ' values with armor values.
                        bStatsSaved = True
                        user.CanRagdoll = True
                        savedHealth = user.Health
                        savedArmor = user.Armor
                        savedMaxHealth = user.MaxHealth
                        If savedModel <> user.Model Then savedModel = user.Model
                        If bPlayer Then
                            IronmanV.v_savedPlayerModel = Game.Player.Character.Model
                            ' Only three models are accepted as the model to restore. Any other
                            ' model falls back to IronmanV.v_playerOneModel.
                            If Not (IronmanV.v_savedPlayerModel.Hash = IronmanV.v_playerZeroModel.Hash OrElse IronmanV.v_savedPlayerModel.Hash = IronmanV.v_playerOneModel.Hash OrElse IronmanV.v_savedPlayerModel.Hash = IronmanV.v_playerTwoModel.Hash) Then IronmanV.v_savedPlayerModel = IronmanV.v_playerOneModel
                            ' Clothes and weapons are saved under the current model's hash before
                            ' the model changes, so unequip can restore them by the same hash. The
                            ' waits give the model change time to complete.
                            If armor.MustChangeModel() Then
                                THelper.saveUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                                THelper.saveUserWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                                Script.Wait(100)
                                [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, armor.getModelHash())
                                Script.Wait(50)
                                [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, user)
                            End If
                            ' The player ped is fetched again because it may have changed with the
                            ' model, and resetUser passes it to every attack and missile.
                            resetUser(Game.Player.Character)
                        End If
                        [Function].Call(Hash.SET_PED_MAX_HEALTH, user, armor.maxHealth)
                        ' Health is raised to the armor maximum when it is below it and never
                        ' lowered here.
                        If user.Health < armor.maxHealth Then user.Health = armor.maxHealth
                        ' lastHealth and lastArmor are taken before the armor value is set to
                        ' armor.maxArmor.
                        lastHealth = user.Health
                        lastArmor = user.Armor
                        [Function].Call(Hash.SET_PED_ARMOUR, user, armor.maxArmor)
                        ' Within 2000 ms of timerNoRagdoll ragdoll stays off, whatever the armor setting.
                        If Now.Subtract(timerNoRagdoll).TotalMilliseconds > 2000 Then
                            user.CanRagdoll = Not armor.bCanLiftEntities
                        Else
                            user.CanRagdoll = False
                        End If
                        THelper.setEntityProofs(user, False, True, True, armor.bCanLiftEntities, True, False, False, False)
                        [Function].Call(CType(&HAA74EC0CB0AAEA2CUL, Hash), user, 1.0)
                        If bPlayer Then
                            [Function].Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                            [Function].Call(CType(&HD465A8599DFF6814UL, Hash), Game.Player, False)
                        End If
                        If bHelmetOn Then enableHelmet()
                        armor.equip(user, False)
                    End If
                Else
                    ' Restoration runs only if the equip branch saved stats, and clearing the flag
                    ' stops it from running twice.
                    If bStatsSaved Then
                        bStatsSaved = False
                        user.MaxHealth = CInt(savedMaxHealth)
                        ' Health is only capped down and armor only raised. With a saved health of
                        ' 200 and 800 current, health drops to 200. With a saved armor of 50 and 0
                        ' current, armor goes up to 50.
                        If user.Health > savedHealth Then user.Health = CInt(savedHealth)
                        If user.Armor < savedArmor Then user.Armor = CInt(savedArmor)
                        restorePed = user
                        If bPlayer Then
                            ' The wanted level is read before the model swap and put back
                            ' afterwards if it dropped during the swap.
                            wantedLevel = Game.Player.WantedLevel
                            If armor.MustChangeModel() Then
                                ' IronmanV.v_savedPlayerModel is the model checked at equip time, so the player returns to
                                ' one of the three accepted models.
                                [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, IronmanV.v_savedPlayerModel.Hash)
                                ' The 500 ms wait comes before clothes and weapons are restored
                                ' under the new player model's hash.
                                Script.Wait(500)
                                THelper.restoreUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                                THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                                restorePed = Game.Player.Character
                                resetUser(Game.Player.Character)
                            End If
                            If Game.Player.WantedLevel < wantedLevel Then Game.Player.WantedLevel = wantedLevel
                        End If
                        ' restorePed is either the original user or the new player ped after a
                        ' model swap, and it is checked again before each use.
                        If THelper.Exists(restorePed) Then
                            THelper.setEntityProofs(restorePed, False, False, False, False, False, False, False, False)
                            [Function].Call(CType(&HAA74EC0CB0AAEA2CUL, Hash), restorePed, 1.0)
                            ' Without bUserAlive the restored ped takes damage greater than its current
                            ' health.
                            If Not bUserAlive Then THelper.damagePed(restorePed, restorePed.Health + 100, 1)
                        End If
                        If bPlayer Then
                            [Function].Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                            [Function].Call(CType(&HD465A8599DFF6814UL, Hash), Game.Player, True)
                        End If
                        armor.hide()
                        If THelper.Exists(restorePed) Then
                            restorePed.IsVisible = True
                            [Function].Call(Hash.SET_ENTITY_ALPHA, restorePed, 255, 0)
                        End If
                    End If
                End If
                UI.ShowSubtitle("")
            Catch ex As Exception
                UI.ShowSubtitle("Error changing armor, reload a saved game...", 15000)
            End Try
            Script.Wait(300)
            Game.FadeScreenIn(500)
        End Sub

        Public Sub toggleFlight(Optional bForce As Boolean = False)
            Dim velocity As Vector3

            ' bForce skips the lift and lamp-pole checks and the attack and readiness checks
            ' below. toggleArmor uses it to end flight before a swap.
            If Not (bForce OrElse (canLiftEnt() AndAlso Not isUsingLampPole())) Then Return

            isUserValid()
            If Not bForce AndAlso (bDashAttack OrElse bAttackInProgress OrElse isPerformingMeleeAttack()) Then Return
            If Not bForce AndAlso userNotReady(True) Then Return

            ' bFlying only changes when bCrashed is clear and the armor is on. Without bUserAlive it is always
            ' switched off.
            If Not bCrashed AndAlso bArmorEquipped Then
                If Not bUserAlive Then
                    bFlying = False
                Else
                    bFlying = Not bFlying
                End If
            End If

            GameplayCamera.StopShaking()
            If Not bFlying Then
                ' Flight animations are cleared and ragdoll turned back on only if bFlightAnimStarted was set.
                If bFlightAnimStarted Then
                    bFlightAnimStarted = False
                    user.Task.ClearAnimation(IronmanV.animDictParachute.dict, "chute_idle_alt")
                    user.Task.ClearAnimation(IronmanV.animDictParachute.dict, "chute_idle")
                    user.Task.ClearAnimation(IronmanV.animDictFreefall.dict, "free_right")
                    user.Task.ClearAnimation(IronmanV.animDictFreefall.dict, "free_left")
                    user.Task.ClearAnimation(IronmanV.animDictFreefall.dict, "free_back")
                    user.Task.ClearAnimation(IronmanV.animDictFreefall.dict, "free_forward")
                    user.Task.ClearAnimation(IronmanV.animDictAction.dict, "idle")
                    THelper.enablePedAmbAnims(user)
                    [Function].Call(CType(&H73518ECE2485412BUL, Hash), user, True)
                    user.CanRagdoll = True
                End If
                ' Landing cleanup runs only while bLandingCleanupDone is clear, and it sets the
                ' flag so it is not repeated.
                If Not bLandingCleanupDone Then
                    bLandingCleanupDone = True
                    If bParachuteRemoved Then
                        bParachuteRemoved = False
                        ' Gives back the parachute when bParachuteRemoved is set.
                        [Function].Call(Hash.GIVE_WEAPON_TO_PED, user, THelper.parachuteHash(), 1, 0, 0)
                    End If
                    [Function].Call(CType(&H4A4722448F18EEF5UL, Hash), flightEntity, True)
                    [Function].Call(Hash.SET_ENTITY_MAX_SPEED, flightEntity, 100.0)
                    ' Collision is restored and the ped detached before the flight object is
                    ' deleted, so the ped is not left attached to a removed object.
                    If THelper.Exists(flightObj) Then
                        THelper.setCollision(user, True, True)
                        user.Detach()
                        flightObj.Delete()
                        flightObj = Nothing
                    End If
                End If
            Else
                ' The velocity is read before ClearAllImmediately and Detach so the take-off speed
                ' can be carried into flight.
                velocity = user.Velocity
                user.Task.ClearAllImmediately()
                user.Detach()
                ' The object is attached to the user and then detached, which places it at the
                ' user's position. The user is then attached to it 0.15 units back on Y, with its
                ' own collision turned off.
                If THelper.Exists(flightObj) Then
                    flightObj.FreezePosition = False
                    flightObj.AttachTo(user, 0)
                    Script.Wait(10)
                    flightObj.Detach()
                    [Function].Call(Hash.SET_OBJECT_PHYSICS_PARAMS, flightObj, 500.0, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F)
                    user.AttachTo(flightObj, 0, New Vector3(0.0F, -0.15F, 0.0F), Vector3.Zero)
                    If THelper.Exists(flightObj2) Then flightObj2.FreezePosition = False
                    THelper.setCollision(user, False, True)
                    bHSA_paused = True
                    bHighSpeedAttach = False
                    ' Speed carried into flight is 1.5 times the take-off speed. For example, 20
                    ' gives lastSpeed = 30.
                    flightObj.Velocity = velocity * 1.5F
                    ' Speed carried into flight is 1.5 times the take-off speed, so 20 gives
                    ' lastSpeed = 30.
                    lastSpeed = velocity.Length() * 1.5
                    ' fSpeed is at least 0.25 and iGoForward is half of fSpeed, capped at 1. A
                    ' forward speed of 1.2 gives 1.2 and 0.6.
                    fSpeed = System.Math.Max(0.25, CDbl(fwdSpeed.Length()))
                    iGoForward = System.Math.Min(1.0, fSpeed * 0.5)
                    bHighSpeedAttach = False
                    bHSA_paused = True
                    ' Above 30, for example when taking off at 25 (lastSpeed = 37.5), lastBoostTime is stamped and
                    ' fSpeed gets 15 more. Otherwise fSpeed drops to 1 and iGoForward to 0.1.
                    If lastSpeed > 30 Then
                        lastBoostTime = Now
                        fSpeed += 15
                    Else
                        fSpeed = 1
                        iGoForward = 0.1
                    End If
                End If
                ' updateFall runs on every switch into flight, whether or not a flight object
                ' exists.
                updateFall()
                [Function].Call(CType(&HA50A1EEDAD01E65UL, Hash), flightObj, False)
                [Function].Call(CType(&HA50A1EEDAD01E65UL, Hash), flightObj, True)
            End If
            ' Both branches end by checking the hand object and resetting the missiles for the
            ' current gunMode.
            checkHandObject(True)
            resetMissiles()
        End Sub

    End Class
End Class
