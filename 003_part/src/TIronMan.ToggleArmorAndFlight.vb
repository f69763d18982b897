' Handles putting the suit on and off, switching flight on and off, and the per-tick flight forces
' and missile launch for a TIronMan user. toggleArmor saves the ped's health, max health and
' armour, and for the player also the model, clothes and weapons. It applies the suit values on
' equip and restores the saved ones on unequip, forcing flight off first through
' toggleFlight(True). On take-off, toggleFlight attaches the user to flightObj and carries over
' the user's velocity; on landing it stops the flight animations and runs a one-time cleanup.
' updateSpeed, with updateFlightPos, turns the bGo* inputs into a force on flightEntity through
' ramp values that grow while an input is held and shrink after release.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script

#Region "Classes"


    Partial Public Class TIronMan





























































        ''' <summary>
        ''' Fires the prepared missile salvo once per bPrepareMissileLaunch cycle, and only while
        ''' holdAttackAnim() reports the attack hold. Targets are chosen first, then every missile
        ''' is launched, and in missiles gun mode a bullet is also shot.
        ''' </summary>
        Private Sub launchPreparedMissiles()
            If Not bPrepareMissileLaunch AndAlso holdAttackAnim() Then
                ' The launch waits until more than 300 ms have passed since timerMissileArmed.
                If Now.Subtract(timerMissileArmed).TotalMilliseconds > 300 Then
                    timerMissilesLaunched = Now
                    ' Setting the flag here makes later calls fail the first test, so the salvo
                    ' goes out only once until something else clears bPrepareMissileLaunch.
                    bPrepareMissileLaunch = True
                    ' A player with locks targets each entry of playerAttackingTargets. The other
                    ' branch uses ai_target, or missileTargetPos when ai_target does not exist.
                    If bPlayer AndAlso IronmanV.playerAttackingTargets.Count > 0 Then
                        For Each lockedTarget In IronmanV.playerAttackingTargets
                            setTarget(lockedTarget.target)
                        Next
                    Else
                        If THelper.Exists(ai_target) Then
                            ' An AI user adds and targets ai_target only when ai_enemy is set or
                            ' the target is not the player's character. A player without locks
                            ' whose ai_target exists gets no target here.
                            If Not bPlayer AndAlso (ai_enemy OrElse ai_target.Handle <> Game.Player.Character.Handle) Then
                                addMissile(ai_target)
                                setTarget(ai_target)
                            End If
                        Else
                            ' When there is no ai_target, the missiles are given the world
                            ' position missileTargetPos.
                            setTarget(missileTargetPos)
                        End If
                    End If
                    ' Every missile in missilesList is launched, whether or not a target was set
                    ' above.
                    For Each missile As TMissile In missilesList
                        missile.launch()
                    Next
                    ' The extra bullet is limited to one per 800 ms, measured from
                    ' timerMissileBullet.
                    If gunMode = TGunMode.missiles AndAlso Now.Subtract(timerMissileBullet).TotalMilliseconds > 800 Then
                        timerMissileBullet = Now
                        Dim bTargetInFlight As Boolean = False
                        ' The bullet is skipped when any launched missile still has an existing
                        ' target.
                        For Each missile As TMissile In missilesList
                            If missile.bLaunched AndAlso THelper.Exists(missile.target) Then
                                bTargetInFlight = True
                                Exit For
                            End If
                        Next
                        If Not bTargetInFlight AndAlso bPlayer Then
                            Dim direction As Vector3
                            If bPlayer Then
                                Dim aimRot As Vector3 = getCamRotation()
                                ' The camera rotation's X is raised by 10 before it is turned into
                                ' the shot direction.
                                aimRot.X = aimRot.X + 10.0F
                                direction = THelper.RotationToDirection(aimRot)
                            Else
                                direction = THelper.RotationToDirection(user.Rotation)
                            End If
                            ' The shot starts at the right hand bone plus direction and ends 50
                            ' direction-lengths further on.
                            Dim startPos As Vector3 = user.GetBoneCoord(Bone.SKEL_R_Hand) + direction
                            Dim endPos As Vector3 = startPos + direction * 50.0F
                            Native.Function.Call(Hash.REQUEST_WEAPON_ASSET, IronmanV.missileBulletWeaponHash)
                            ' The last argument is 1500 plus the current speed length, so a user
                            ' moving at 40 shoots at 1540.
                            Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, startPos.X, startPos.Y, startPos.Z, endPos.X, endPos.Y, endPos.Z, 1, 1, IronmanV.missileBulletWeaponHash, user, 1, 1, 1500.0 + speed.Length())
                        End If
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Swaps the user between normal and suit state. bForceEquip makes the call end equipped,
        ''' bForceUnequip skips the readiness check, and bAIDeath keeps the suit parts visible
        ''' instead of hiding the armor. For the player, the swap runs behind a screen fade.
        ''' </summary>
        Public Sub toggleArmor(bForceEquip As Boolean, Optional bForceUnequip As Boolean = False, Optional bAIDeath As Boolean = False)
            ' The low-health sound is stopped before any early exit, so it stops even when nothing
            ' else changes.
            If bLowHealthSound Then
                bLowHealthSound = False
                Native.Function.Call(Hash.STOP_SOUND, lowHealthSoundID)
            End If
            ' Only a forced unequip may go ahead while userNotReady(True) is true.
            If Not bForceUnequip AndAlso userNotReady(True) Then Exit Sub

            ' Whether a helmet was on is read before removeHelmet, so equipping can put it back
            ' with enableHelmet.
            Dim bHadHelmet As Boolean = THelper.Exists(helmetProp)
            removeHelmet()
            isUserValid()
            ' Dash, high-speed attach and laser states are cleared so no attack carries across the
            ' change.
            bHSA_paused = False
            bHighSpeedAttach = False
            bDashAttack = False
            iDashStage = 0
            bLaserBeamInProgress = False
            If bPlayer Then
                ' The camera view mode and wanted level are stored on IronmanV before any model
                ' change.
                IronmanV.iLastCamViewMode = Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
                IronmanV.iLastWantedLevel = Game.Player.WantedLevel
            End If
            ' Flight is forced off before the check below, which can exit.
            If bArmorEquipped AndAlso bFlying Then toggleFlight(True)
            ' Goes on only for a valid user that is wearing the suit or alive; a dead user without
            ' the suit is left as it is.
            If Not (isUserValid() AndAlso (bArmorEquipped OrElse bUserAlive)) Then Exit Sub
            ' Clearing bStatsSaved lets a forced equip save the pre-suit health, max health and armour
            ' again, even if they were already saved.
            If bForceEquip Then bStatsSaved = False
            If bFlying Then toggleFlight(True)
            ' With bForceEquip, a toggle that turns the suit off is turned back on. For example,
            ' equipped plus force gives True, then False, then True, so the equip steps run again
            ' with bStatsSaved cleared.
            bArmorEquipped = Not bArmorEquipped
            If Not bArmorEquipped Then bArmorEquipped = bForceEquip
            iNightVisionMode = 2
            toggleNightVision()
            Try
                If bPlayer Then
                    ' The 500 ms fade and wait hide the change. The fade-in after the Try still
                    ' runs when the change throws.
                    Game.FadeScreenOut(500)
                    Script.Wait(500)
                End If
                If bArmorEquipped Then
                    ' A model that failed to load only shows a subtitle, and equipping goes on.
                    If Not armor.isModelLoaded() Then UI.ShowSubtitle("Error requesting armor model. ", 5000)
                    ' bStatsSaved makes the stats be saved once per equip and restored once per unequip, so
                    ' repeated toggles cannot overwrite the saved values with suit values.
                    If Not bStatsSaved Then
                        bStatsSaved = True
                        THelper.allowRagdoll(user)
                        savedHealth = user.Health
                        savedArmor = user.Armor
                        savedMaxHealth = user.MaxHealth
                        If savedModel <> user.Model Then savedModel = user.Model
                        If bPlayer Then
                            IronmanV.v_savedPlayerModel = Game.Player.Character.Model
                            ' The model to return to is always one of v_playerZeroModel, v_playerOneModel or v_playerTwoModel; any other
                            ' model falls back to v_playerOneModel.
                            If IronmanV.v_savedPlayerModel.Hash <> IronmanV.v_playerZeroModel.Hash AndAlso IronmanV.v_savedPlayerModel.Hash <> IronmanV.v_playerOneModel.Hash AndAlso IronmanV.v_savedPlayerModel.Hash <> IronmanV.v_playerTwoModel.Hash Then IronmanV.v_savedPlayerModel = IronmanV.v_playerOneModel
                            ' Clothes and weapons are stored under the current model hash before
                            ' SET_PLAYER_MODEL switches to the suit model. Unequip restores them
                            ' under the hash of the model set back then.
                            If armor.MustChangeModel() AndAlso bPlayer Then
                                THelper.saveUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                                THelper.saveUserWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                                Script.Wait(100)
                                Native.Function.Call(Hash.SET_PLAYER_MODEL, Game.Player, armor.getModelHash())
                                Script.Wait(50)
                                Native.Function.Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, user)
                            End If
                            resetUser(Game.Player.Character)
                        End If
                        ' Max health becomes armor.maxHealth, and health is only raised to it,
                        ' never lowered.
                        Native.Function.Call(Hash.SET_PED_MAX_HEALTH, user, armor.maxHealth)
                        If user.Health < armor.maxHealth Then user.Health = armor.maxHealth
                        ' previousHealth holds the raised health. previousArmor is read before
                        ' SET_PED_ARMOUR, so it holds the armour from before the suit.
                        previousHealth = user.Health
                        previousArmor = user.Armor
                        Native.Function.Call(Hash.SET_PED_ARMOUR, user, armor.maxArmor)
                        ' Within 2000 ms of timerIgnoreExplosions ragdoll stays off; after that it
                        ' is off only for suits with bCanLiftEntities.
                        If Now.Subtract(timerIgnoreExplosions).TotalMilliseconds > 2000 Then
                            user.CanRagdoll = Not armor.bCanLiftEntities
                        Else
                            user.CanRagdoll = False
                        End If
                        THelper.setEntityProofs(user, False, True, True, armor.bCanLiftEntities, True, False, False, False)
                        Native.Function.Call(CType(&HAA74EC0CB0AAEA2CUL, Hash), user, 1.0)
                        If bPlayer Then
                            Native.Function.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                            Native.Function.Call(Hash.SET_PLAYER_CAN_USE_COVER, Game.Player, False)
                        End If
                        ' The helmet goes back on before armor.equip runs.
                        If bHadHelmet Then enableHelmet()
                        armor.equip(user, False)
                    End If
                Else
                    ' Restoring depends on bStatsSaved, so a second unequip in a row changes no
                    ' stats.
                    If bStatsSaved Then
                        bStatsSaved = False
                        user.MaxHealth = CInt(savedMaxHealth)
                        ' Health is only lowered to savedHealth and armour only raised to
                        ' savedArmor. For example, saved 200/50 with current 350/20 gives 200/50,
                        ' while a current health of 150 stays at 150.
                        If user.Health > savedHealth Then user.Health = CInt(savedHealth)
                        If user.Armor < savedArmor Then user.Armor = CInt(savedArmor)
                        ' pedToRestore switches to Game.Player.Character after the model swap, so
                        ' the later steps act on the ped the player controls at that point.
                        Dim pedToRestore As Ped = user
                        If bPlayer Then
                            ' The wanted level is read before the swap and raised back to it
                            ' afterwards if it dropped.
                            Dim wantedLevel As Integer = Game.Player.WantedLevel
                            If armor.MustChangeModel() AndAlso bPlayer Then
                                Native.Function.Call(Hash.SET_PLAYER_MODEL, Game.Player, IronmanV.v_savedPlayerModel.Hash)
                                Script.Wait(500)
                                THelper.restoreUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                                THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                                pedToRestore = Game.Player.Character
                                resetUser(Game.Player.Character)
                            End If
                            If Game.Player.WantedLevel < wantedLevel Then Game.Player.WantedLevel = wantedLevel
                        End If
                        If THelper.Exists(pedToRestore) Then
                            THelper.setEntityProofs(pedToRestore, False, False, False, False, False, False, False, False)
                            Native.Function.Call(CType(&HAA74EC0CB0AAEA2CUL, Hash), pedToRestore, 1.0)
                            ' A user that was not alive is damaged by its health plus 100, more
                            ' than it has.
                            If Not bUserAlive Then THelper.damagePed(pedToRestore, pedToRestore.Health + 100, 1)
                        End If
                        If bPlayer Then
                            Native.Function.Call(CType(&HA01B8075D8B92DF4UL, Hash), Game.Player, 1)
                            Native.Function.Call(Hash.SET_PLAYER_CAN_USE_COVER, Game.Player, True)
                        End If
                        If THelper.Exists(pedToRestore) Then
                            pedToRestore.IsVisible = True
                            Native.Function.Call(Hash.SET_ENTITY_ALPHA, pedToRestore, 255, 0)
                        End If
                        ' A normal unequip hides the armor. On an AI death with bHidePlayerChar
                        ' set, the user is made invisible and the suit parts are kept visible
                        ' instead.
                        If Not bAIDeath Then
                            armor.hide()
                        Else
                            If armor.bHidePlayerChar Then
                                user.IsVisible = False
                                armor.keepPartsVisisble()
                            End If
                        End If
                    End If
                End If
                ' An empty subtitle also clears the model-load error shown above.
                UI.ShowSubtitle("")
            Catch ex As Exception
                ' An exception shows a 15-second subtitle; flags already changed before it stay
                ' changed.
                UI.ShowSubtitle("Error changing armor, reload a saved game...", 15000)
            End Try
            If bPlayer Then
                Script.Wait(300)
                Game.FadeScreenIn(500)
            End If
        End Sub


        ''' <summary>
        ''' Toggles flight and then sets up or tears down the flight object. bForce skips the lift,
        ''' lamp pole, attack and readiness checks, which lets toggleArmor switch flight off.
        ''' </summary>
        Public Sub toggleFlight(Optional bForce As Boolean = False)
            ' AndAlso binds tighter than OrElse, so bForce alone passes; otherwise canLiftEnt()
            ' must be true and no lamp pole may be in use.
            If Not (bForce OrElse canLiftEnt() AndAlso Not isUsingLampPole()) Then Exit Sub
            If Not isUserValid() Then Exit Sub
            If Not bForce AndAlso (bDashAttack OrElse bAttackInProgress OrElse isPerformingMeleeAttack()) Then Exit Sub
            ' Without bForce, a user that is not ready blocks the toggle unless it is getting up
            ' or ragdolling.
            If Not bForce AndAlso userNotReady(True) AndAlso Not user.IsGettingUp AndAlso Not user.IsRagdoll Then Exit Sub
            ' While bCrashed is set the flight state is not changed. Without bUserAlive, flight is always
            ' switched off.
            If Not bCrashed AndAlso bArmorEquipped Then
                If Not bUserAlive Then
                    bFlying = False
                Else
                    bFlying = Not bFlying
                End If
            End If
            ' Camera shake is stopped only when the user is the player's character.
            If user.Handle = Game.Player.Character.Handle Then GameplayCamera.StopShaking()
            THelper.setCollision(user, True, True)
            If Not bFlying Then
                ' Flight animations are stopped only if bFlightAnimStarted was set, and clearing
                ' it keeps this block from running twice.
                If bFlightAnimStarted Then
                    bFlightAnimStarted = False
                    THelper.anim_stopPedAnim(user, IronmanV.animDictParachute.dict, "chute_idle_alt", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictParachute.dict, "chute_idle", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictFreefall.dict, "free_right", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictFreefall.dict, "free_left", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictFreefall.dict, "free_back", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictFreefall.dict, "free_forward", 2.0)
                    THelper.anim_stopPedAnim(user, IronmanV.animDictAction.dict, "idle", 2.0)
                    THelper.enablePedAmbAnims(user)
                    Native.Function.Call(Hash.SET_PED_CAN_LEG_IK, user, True)
                    THelper.allowRagdoll(user)
                End If
                ' Landing cleanup runs only while bLandingCleanupDone is false and then sets it. It restores
                ' gravity, a 100 speed cap, the parachute if bParachuteRemoved was set, and detaches and deletes
                ' the flight object.
                If Not bLandingCleanupDone Then
                    bLandingCleanupDone = True
                    If bParachuteRemoved Then
                        bParachuteRemoved = False
                        Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, user, THelper.parachuteHash(), 1, 0, 0)
                    End If
                    ' Gravity and the speed cap are reset on flightEntity even when flightObj no
                    ' longer exists.
                    Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, flightEntity, True)
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, flightEntity, 100.0)
                    If THelper.Exists(flightObj) Then
                        THelper.setCollision(user, True, True)
                        user.Detach()
                        flightObj.Delete()
                        flightObj = Nothing
                    End If
                End If
            Else
                ' Take-off needs an existing flightObj; without it the method returns before
                ' checkHandObject and resetMissiles, with bFlying still true.
                If THelper.Exists(flightObj) Then
                    ' The user's velocity is read before tasks are cleared and the user is
                    ' detached, so it can be carried into flightObj.
                    Dim velocity As Vector3 = user.Velocity
                    user.Task.ClearAllImmediately()
                    user.Detach()
                    THelper.setCollision(flightObj, True, True)
                    flightObj.FreezePosition = False
                    ' An AI enemy's flight object is moved to the user's position; for other users
                    ' it is attached to the user and detached again, with 10 ms waits between the
                    ' steps.
                    If ai_enemy Then
                        flightObj.Position = user.Position
                    Else
                        flightObj.Detach()
                        Script.Wait(10)
                        flightObj.AttachTo(user, 0)
                        Script.Wait(10)
                        flightObj.Detach()
                    End If
                    Script.Wait(10)
                    Native.Function.Call(Hash.SET_OBJECT_PHYSICS_PARAMS, flightObj, 500.0, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F)
                    Script.Wait(0)
                    ' The user is attached to flightObj at -0.15 on Y with no rotation.
                    user.AttachTo(flightObj, 0, New Vector3(0.0F, -0.15F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F))
                    If THelper.Exists(flightObj2) Then flightObj2.FreezePosition = False
                    THelper.setCollision(user, True, True)
                    bHSA_paused = True
                    bHighSpeedAttach = False
                    flightObj.Velocity = velocity * 1.5F
                    lastSpeed = velocity.Length() * 1.5
                    ' fSpeed starts at the forward speed length, at least 0.25, and iGoForward
                    ' starts at half of that, capped at 1. For example, a forward speed of 1.2
                    ' gives 1.2 and 0.6.
                    fSpeed = System.Math.Max(0.25, fwdSpeed.Length())
                    iGoForward = System.Math.Min(1.0, fSpeed * 0.5)
                    bHighSpeedAttach = False
                    bHSA_paused = True
                    ' Above 30 carried speed, take-off counts as fast. For example, a velocity
                    ' length of 25 gives 37.5, which starts lastBoostTime and keeps iGoForward = min(1, fwd*0.5).
                    ' Slower take-offs get iGoForward = 0.1.
                    If lastSpeed > 30 Then
                        lastBoostTime = Now
                        fSpeed += 15
                    Else
                        fSpeed = 1
                        iGoForward = 0.1
                    End If
                    ' The player's custom camera is turned off when flight starts.
                    If bPlayer Then IronmanV.deactivateCam()
                    ' updateFall() sets fSpeed back to 0.5 and makes the current height the altitude to hold.
                    updateFall()
                    Native.Function.Call(Hash.SET_ENTITY_DYNAMIC, flightObj, False)
                    Native.Function.Call(Hash.SET_ENTITY_DYNAMIC, flightObj, True)
                Else
                    Exit Sub
                End If
            End If
            ' Both landing and a successful take-off end by calling checkHandObject and
            ' resetMissiles.
            checkHandObject(True)
            resetMissiles()
        End Sub


        ''' <summary>
        ''' Player-only height hold, run at the start of updateSpeed. It pushes flightEntity up when
        ''' it is less than 1 unit above the ground, and nudges it toward fTargetHeight with a
        ''' tighter tolerance below 2 units.
        ''' </summary>
        Private Sub updateFlightPos()
            If Not bPlayer Then Exit Sub

            Dim heightAboveGround As Double = flightEntity.Position.Z - THelper.getGroundPos(flightEntity.Position).Z
            ' The push grows with the shortfall: at 0.4 above the ground it is 0.6 times the FPS
            ' coefficient.
            If heightAboveGround < 1 Then
                flightEntity.ApplyForce(Vector3.WorldUp * CSng(1 - heightAboveGround) * CSng(THelper.getFPSCoef()))
                fTargetHeight = flightEntity.Position.Z
            Else
                fTargetHeight = flightEntity.Position.Z
            End If
            Dim tolerance As Double = 0.05
            If bPlayer AndAlso flightEntity.Position.Z - THelper.getGroundPos(flightEntity.Position).Z < 2.0F Then tolerance = 0.0025
            If System.Math.Abs(fTargetHeight - flightEntity.Position.Z) > tolerance Then
                If fTargetHeight - flightEntity.Position.Z > 0 Then
                    flightEntity.ApplyForce(Vector3.WorldUp * 0.25F * CSng(THelper.getFPSCoef()))
                Else
                    flightEntity.ApplyForce(Vector3.WorldDown * 0.25F * CSng(THelper.getFPSCoef()))
                End If
            End If
        End Sub


        ''' <summary>
        ''' Builds this tick's force from the bGo* flags and applies it to flightEntity. Each
        ''' direction has a ramp value that incrementVal moves with a positive step while its input
        ''' is held (0.03 forward, 0.02 for the others) and a step of -0.005 when released, each
        ''' with its own bound. The turbo or step increases to fSpeed happen on presses of
        ''' INPUT_MOVE_UP_ONLY.
        ''' </summary>
        Private Sub updateSpeed()
            updateFlightPos()
            Dim force As Vector3 = Vector3.Zero
            If bGoForward Then
                ' Forward thrust is the product of flightDirection, iGoForward, fSpeed and the FPS coefficient, halved.
                force = flightDirection * CSng(iGoForward) * CSng(fSpeed) * 0.5F * CSng(THelper.getFPSCoef())
                incrementVal(iGoForward, 0.03, 1.0)
                If bPlayer AndAlso (THelper.isButtonJustPressed(THelper.controls.INPUT_MOVE_UP_ONLY) OrElse (IronmanV.bFlightTurbo AndAlso fSpeed > 0.75 AndAlso THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY))) Then
                    ' Each press adds fFlightTurboSpeedIncreaseStep plus more at high speed. At speed 150 it adds fFlightTurboSpeedIncreaseStep +
                    ' fFlightTurboSpeedIncreaseStep + 2*fFlightTurboSpeedIncreaseStep = 4*fFlightTurboSpeedIncreaseStep, capped at armor.maxSpeed.
                    If IronmanV.bFlightTurbo AndAlso fSpeed > 0.75 Then
                        fSpeed += IronmanV.fFlightTurboSpeedIncreaseStep
                        If speed.Length() > 25.0F Then fSpeed += IronmanV.fFlightTurboSpeedIncreaseStep
                        If speed.Length() > 100.0F Then fSpeed += IronmanV.fFlightTurboSpeedIncreaseStep * 2.0
                        If speed.Length() > 200.0F Then fSpeed += IronmanV.fFlightTurboSpeedIncreaseStep * 4.0
                        If fSpeed > armor.maxSpeed Then fSpeed = armor.maxSpeed
                    Else
                        ' Without turbo, each press calls incrementVal on fSpeed with steps that
                        ' grow with speed, all bounded by armor.maxSpeed.
                        incrementVal(fSpeed, 0.2, armor.maxSpeed)
                        If speed.Length() > 20.0F Then incrementVal(fSpeed, 0.3, armor.maxSpeed)
                        If speed.Length() > 30.0F Then incrementVal(fSpeed, 0.5, armor.maxSpeed)
                        If speed.Length() > 60.0F Then incrementVal(fSpeed, 1.0, armor.maxSpeed)
                        If speed.Length() > 100.0F Then incrementVal(fSpeed, 3.0, armor.maxSpeed)
                    End If
                End If
            Else
                incrementVal(iGoForward, -0.005, 0.5)
                ' Without forward input, fSpeed follows the current forward speed and never drops
                ' below 0.5. For example, 40 gives 2.
                fSpeed = System.Math.Max(0.5, fwdSpeed.Length() * 0.05)
            End If
            If bGoBack Then
                ' Backward force points against flightDirection at half the ramp value.
                force += flightDirection * -0.5F * CSng(iGoBack) * CSng(THelper.getFPSCoef())
                incrementVal(iGoBack, 0.02, 0.5)
            Else
                incrementVal(iGoBack, -0.005, 0.2)
            End If
            If bGoUp Then
                force += Vector3.WorldUp * CSng(iGoUp) * 0.5F * CSng(THelper.getFPSCoef())
                incrementVal(iGoUp, 0.02, 0.5)
            Else
                incrementVal(iGoUp, -0.005, 0.2)
            End If
            If bGoDown Then
                ' Downward force has no 0.5 factor, so at an equal ramp value it is twice the
                ' upward force.
                force += Vector3.WorldDown * CSng(iGoDown) * CSng(THelper.getFPSCoef())
                incrementVal(iGoDown, 0.02, 0.5)
            Else
                incrementVal(iGoDown, -0.005, 0.2)
            End If
            If bGoLeft Then
                ' Left and right come from offsets of -1 and +1 on the user's X axis, normalized,
                ' so they follow the user's heading.
                Dim leftPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, -1.0, 0, 0)
                force += Vector3.Normalize(leftPos - user.Position) * CSng(iGoLeft) * 0.5F * CSng(THelper.getFPSCoef())
                incrementVal(iGoLeft, 0.02, 0.5)
            Else
                incrementVal(iGoLeft, -0.005, 0.2)
            End If
            If bGoRight Then
                Dim rightPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 1.0, 0, 0)
                force += Vector3.Normalize(rightPos - user.Position) * CSng(iGoRight) * 0.5F * CSng(THelper.getFPSCoef())
                incrementVal(iGoRight, 0.02, 0.5)
            Else
                incrementVal(iGoRight, -0.005, 0.2)
            End If
            If bHighSpeedAttach Then
                ' With bHighSpeedAttach, curForce moves halfway to the new force each tick, so
                ' going from 0 toward 10 gives 5; otherwise it is replaced.
                curForce += (force - curForce) * 0.5F
            Else
                curForce = force
            End If
            flightEntity.ApplyForce(curForce)
            ' The friction factor changes what carries into the next tick only under
            ' bHighSpeedAttach, because the other branch overwrites curForce.
            curForce *= CSng(IronmanV.fFlightFrictionDecrement)
            If bHighSpeedAttach Then
                ' Under bHighSpeedAttach, curForce is turned 30% toward the entity's facing,
                ' keeping its own vertical share and its length.
                Dim direction As Vector3 = THelper.RotationToDirection(flightEntity.Rotation)
                Dim normalized As Vector3 = Vector3.Normalize(curForce)
                direction.Z = normalized.Z
                direction *= curForce.Length()
                curForce += (direction - curForce) * 0.3F
            End If
        End Sub


        ''' <summary>
        ''' Called by toggleFlight on take-off. It resets fSpeed and sets fTargetHeight to the
        ''' user's current Z, which updateFlightPos replaces with flightEntity's Z on its next run.
        ''' </summary>
        Private Sub updateFall()
            fSpeed = 0.5
            fTargetHeight = user.Position.Z
        End Sub

    End Class

#End Region


End Class
