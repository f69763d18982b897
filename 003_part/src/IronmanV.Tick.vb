' Runs the per-tick loop of the script and the helpers it calls. onTick first needs runStartUp to
' succeed, then drives the menus, the camera, the wanted-level reactions, heavy vehicle dispatch,
' the AI suits and finally the player's own armor tick, in that order. The two spawners build
' TIronMan AI suits and add them to listOfIronmanAIs, and aiTick updates and prunes that list each
' tick. Camera state lives in shared fields (flightCam, bHeadCamActive, bLookBehind,
' dCamSideOffset, vFlightVelocity), which camTick, getCamOffset and deactivateCam all read and
' write.
Imports GTA
Imports System.Drawing
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script


    ''' <summary>
    ''' Copies the equipped armor's name and the currently edited part's offsets into the edit menu
    ''' as strings. tArmorActualEditingPart must be a valid index into armorParts.
    ''' </summary>
    Private Sub updateArmorEditMenu()
        mArmorEdit.findItem("name").value = armorEquipped.armor.displayName

        ' The name is still refreshed for an armor with no parts, but the part fields keep their
        ' old values.
        If armorEquipped.armor.armorParts.Count = 0 Then Return
        ' The label shows a 1-based position, so index 0 is shown as "(1)".
        mArmorEdit.findItem("actualpart").value = armorEquipped.armor.armorParts(tArmorActualEditingPart).sName & " (" & (tArmorActualEditingPart + 1) & ")"
        mArmorEdit.findItem("offset_x").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.X)
        mArmorEdit.findItem("offset_y").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Y)
        mArmorEdit.findItem("offset_z").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Z)
        mArmorEdit.findItem("rotation_x").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.X)
        mArmorEdit.findItem("rotation_y").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Y)
        mArmorEdit.findItem("rotation_z").value = CStr(armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Z)
    End Sub

    Private Sub drawSelectedPartIndicator()
        ' Only the part whose list index equals tArmorActualEditingPart gets a red indicator, so
        ' the player can see which part the offset and rotation items change.
        For Each part As TArmor.TArmorPart In armorEquipped.armor.armorParts
            If armorEquipped.armor.armorParts.IndexOf(part) = tArmorActualEditingPart Then
                THelper.drawTargetIndicator(part.objPart, False, Color.Red, Vector3.Zero, 0.3)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the armor whose id matches the selected menu item's name, read as a number, and
    ''' swaps it onto the player. The edited part index is reset to 0 because the new armor may have
    ''' fewer parts.
    ''' </summary>
    Private Sub selectArmorFromMenu()
        tArmorActualEditingPart = 0
        myArmor = Nothing
        For Each armor As TArmor In vStoredArmorSets
            ' CDbl throws if the selected item's name is not numeric.
            If armor.id = CDbl(mMenu.selectedItem().name) Then
                myArmor = armor
                Exit For
            End If
        Next

        If Not myArmor Is Nothing Then
            Dim wasEquipped As Boolean = False
            ' An equipped suit is taken off before the armor is replaced, and wasEquipped then
            ' puts the new suit back on. An unequipped player only has the armor set.
            If armorEquipped.bArmorEquipped Then
                armorEquipped.toggleArmor(False, True, False)
                wasEquipped = True
            End If
            bSnapAimPoint = True
            armorEquipped.armor = myArmor
            armorEquipped.toggleArmor(wasEquipped, False, False)
            cd.message(scriptname)
        End If
    End Sub

    Public Sub keyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
    End Sub

    ''' <summary>
    ''' Moves to the next gun mode that setGunModeID accepts, wrapping from 5 back to 0. Example:
    ''' from mode 5 it tries 0, then 1, and so on. It stops once a mode is accepted or the loop
    ''' comes back to the current mode.
    ''' </summary>
    Private Sub nextGunMode()
        Dim modeId As Integer = CInt(armorEquipped.getGunModeID()) + 1
        If modeId > 5 Then
            modeId = 0
        End If

        Do Until armorEquipped.setGunModeID(CType(modeId, TGunMode))
            modeId += 1
            If modeId > 5 Then
                modeId = 0
            End If
            If modeId = CInt(armorEquipped.getGunModeID()) Then
                Exit Do
            End If
        Loop

        ' While flying, handRep2x is skipped by moving one mode further. If that passes 5, the
        ' check below sets machineGun.
        If armorEquipped.bFlying AndAlso (armorEquipped.getGunModeID() = TGunMode.handRep2x) Then
            armorEquipped.setGunModeID(CType(CInt(armorEquipped.getGunModeID()) + 1, TGunMode))
        End If
        If CInt(armorEquipped.getGunModeID()) > 5 Then
            armorEquipped.setGunModeID(TGunMode.machineGun)
        End If

        ' Listeners are notified even when the mode ended up unchanged.
        onGunModeChanged()
    End Sub

    ''' <summary>
    ''' The shared aim-down flag only applies to the player's suit, so AI suits calling this always
    ''' get False.
    ''' </summary>
    Public Shared Function getAimDown(caller As TIronMan) As Boolean
        Return caller.bPlayer AndAlso bAimDown
    End Function

    Public Shared Function getbLookingBehind(caller As TIronMan) As Boolean
        Return caller.bPlayer AndAlso bLookBehind
    End Function

    Private Function getAimDownTarget() As Entity
        ' lastTargetEntity is only reported while aim-down is active.
        If bAimDown Then Return lastTargetEntity
        Return Nothing
    End Function

    ''' <summary>
    ''' entityInFront takes priority while it exists. Otherwise lastTargetEntity is returned, which may itself be Nothing.
    ''' </summary>
    Public Shared Function getTarget() As Entity
        If THelper.Exists(entityInFront) Then Return entityInFront
        Return lastTargetEntity
    End Function

    ''' <summary>
    ''' Searches for an entity in front of ent. It casts from one unit above its position, at three
    ''' distances and three heights. With the default maxDistCheck of 2, the step is (2 - 0.5) * 0.5
    ''' = 0.75, so the distances are 0.5, 1.25 and 2.0.
    ''' </summary>
    Public Shared Function getEntInFrontOff(ent As Entity, Optional maxDistCheck As Double = 2) As Entity
        Dim OrigernCamPos As Vector3 = ent.Position + Vector3.WorldUp
        Dim dirFromRot As Vector3 = THelper.RotationToDirection(ent.Rotation)
        Dim Ent2 As Entity = Nothing
        Dim cnt As Double = (maxDistCheck - 0.5) * 0.5
        For dist As Double = 0.5 To maxDistCheck Step cnt
            Dim checkPos As Vector3 = OrigernCamPos + dirFromRot * CSng(dist)
            ' Heights of -1.5, -0.8 and -0.1 relative to the cast point. Each target is jittered
            ' by up to 0.35 units through Around, and the first entity found ends both loops.
            For offsetz As Double = -1.5 To 0 Step 0.7
                Dim Ent3 As Entity = THelper.getTargetedDistEntity(OrigernCamPos, checkPos.Around(0.35F) + (Vector3.WorldUp * CSng(offsetz)), 15, ent, 0.25)
                If THelper.Exists(Ent3) Then
                    Ent2 = Ent3
                    Exit For
                End If
            Next
            If THelper.Exists(Ent2) Then Exit For
        Next
        Return Ent2
    End Function

    Private Sub aiTick()
        ' Runs backwards so that RemoveAt does not shift items that are still to be visited.
        For i As Integer = listOfIronmanAIs.Count - 1 To 0 Step -1
            Try
                ' Suits flagged for destruction are deleted and dropped before they get another
                ' tick.
                If listOfIronmanAIs.Item(i).bDestructionScheduled Then
                    listOfIronmanAIs.Item(i).delete()
                    listOfIronmanAIs.RemoveAt(i)
                    Continue For
                End If
                listOfIronmanAIs.Item(i).tick()
            Catch exc As Exception
                listOfIronmanAIs.Item(i).delete()
                listOfIronmanAIs.RemoveAt(i)
            End Try
        Next
    End Sub

    Private Sub setupArmor(ai_armor As TArmor)
    End Sub

    ''' <summary>
    ''' Spawns an enemy suit. Vector3.Zero means "pick for me": a random point within 200 units of
    ''' the street position nearest the player, raised 200 units.
    ''' </summary>
    Private Sub makeEnemyAI(spawnPos As Vector3, Optional ai_armor As TArmor = Nothing)
        If spawnPos = Vector3.Zero Then
            Dim lookopos As Vector3 = World.GetNextPositionOnStreet(Game.Player.Character.Position)
            spawnPos = lookopos.Around(200.0F) + Vector3.WorldUp * 200.0F
        End If
        Dim ped_enemy As Ped = World.CreatePed(modelAiPed, spawnPos)
        If THelper.Exists(ped_enemy) Then
            If ai_armor Is Nothing Then
                ' Each enemy-flagged armor becomes the candidate, with a 0.25 chance to stop
                ' there. Example with three flagged armors A, B, C in order: A 0.25, B 0.75 * 0.25
                ' = 0.1875, C the remaining 0.5625.
                For Each av As TArmor In vStoredArmorSets
                    If av.bCanBeEnemy Then
                        ai_armor = av
                        If rand.NextDouble() < 0.25 OrElse vStoredArmorSets.IndexOf(av) = vStoredArmorSets.Count - 1 Then Exit For
                    End If
                Next
                ' Falls back to the first armor when none is flagged as an enemy, so vStoredArmorSets must not
                ' be empty.
                If ai_armor Is Nothing Then ai_armor = vStoredArmorSets(0)
            End If
            ' The new suit is marked as an enemy and equipped, then given a red map blip. The blip
            ' is only styled if it exists.
            Dim piv2 As TIronMan = New TIronMan(ped_enemy, ai_armor)
            piv2.ai_enemy = True
            piv2.toggleArmor(True, False, False)
            piv2.aiBlip = ped_enemy.AddBlip()
            If THelper.blipExists(piv2.aiBlip) Then
                piv2.aiBlip.Color = BlipColor.Red
                piv2.aiBlip.Scale = 0.8F
            End If
            listOfIronmanAIs.Add(piv2)
            ' These native calls make the ped harder to kill and keep it from diving, ragdolling
            ' from player impact and dying in water or when injured.
            [Function].Call(Hash.SET_PED_SUFFERS_CRITICAL_HITS, ped_enemy, False)
            [Function].Call(Hash.SET_PED_CAN_EVASIVE_DIVE, ped_enemy, False)
            [Function].Call(CType(17340250254854485143UL, Hash), ped_enemy, False)
            [Function].Call(Hash.SET_PED_DIES_IN_WATER, ped_enemy, False)
            [Function].Call(Hash.SET_PED_DIES_INSTANTLY_IN_WATER, ped_enemy, False)
            [Function].Call(Hash.SET_PED_DIES_WHEN_INJURED, ped_enemy, False)
            [Function].Call(Hash.SET_PED_GENERATES_DEAD_BODY_EVENTS, ped_enemy, False)
            [Function].Call(Hash.SET_PED_CAN_RAGDOLL_FROM_PLAYER_IMPACT, ped_enemy, False)
            [Function].Call(Hash.SET_PED_COMBAT_MOVEMENT, ped_enemy, 4)
            [Function].Call(Hash.SET_PED_COMBAT_ATTRIBUTES, ped_enemy, 46, True)
            [Function].Call(Hash.SET_PED_COMBAT_ABILITY, ped_enemy, 2)
            piv2.ai_target = Nothing
            ' The initial target is a ground point within 200 units of the player, 25 units up.
            ' The desired position starts equal to it.
            piv2.ai_targetPos = THelper.getGroundPos(Game.Player.Character.Position).Around(200.0F) + Vector3.WorldUp * 25.0F
            piv2.ai_desiredPos = piv2.ai_targetPos
            UI.ShowSubtitle("Enemy created!")
            ' The spoken line only plays when the player is wearing a suit.
            If armorEquipped IsNot Nothing AndAlso armorEquipped.bArmorEquipped Then
                jarvisSpeech(2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Spawns an ally suit, using the same position rule as makeEnemyAI. The armor choice has three
    ''' tiers: ally-flagged armors that have parts, then any ally-flagged armor, then the first
    ''' stored armor.
    ''' </summary>
    Private Sub makeAllyAI(spawnPos As Vector3, Optional ai_armor As TArmor = Nothing)
        If spawnPos = Vector3.Zero Then
            Dim lookopos As Vector3 = World.GetNextPositionOnStreet(Game.Player.Character.Position)
            spawnPos = lookopos.Around(200.0F) + Vector3.WorldUp * 200.0F
        End If
        Dim ped_ally As Ped = World.CreatePed(modelAiPed, spawnPos)
        If THelper.Exists(ped_ally) Then
            If ai_armor Is Nothing Then
                For Each av As TArmor In vStoredArmorSets
                    ' This uses the same 0.25 early-stop draw as the enemy picker, limited to
                    ' armors that have at least one part.
                    If av.bCanBeAlly AndAlso av.armorParts.Count > 0 Then
                        ai_armor = av
                        If rand.NextDouble() < 0.25 OrElse vStoredArmorSets.IndexOf(av) = vStoredArmorSets.Count - 1 Then Exit For
                    End If
                Next
                If ai_armor Is Nothing Then
                    For Each av As TArmor In vStoredArmorSets
                        If av.bCanBeAlly Then
                            ai_armor = av
                            If rand.NextDouble() < 0.25 OrElse vStoredArmorSets.IndexOf(av) = vStoredArmorSets.Count - 1 Then Exit For
                        End If
                    Next
                    If ai_armor Is Nothing Then ai_armor = vStoredArmorSets(0)
                End If
            End If
            ' Allies get a green blip and the same native combat and survival settings as enemies.
            ' They are added to listOfIronmanAIs before the blip is made.
            Dim piv2 As TIronMan = New TIronMan(ped_ally, ai_armor)
            piv2.ai_enemy = False
            piv2.toggleArmor(True, False, False)
            listOfIronmanAIs.Add(piv2)
            piv2.aiBlip = ped_ally.AddBlip()
            If THelper.blipExists(piv2.aiBlip) Then
                piv2.aiBlip.Color = BlipColor.Green
                piv2.aiBlip.Scale = 0.8F
            End If

            [Function].Call(Hash.SET_PED_SUFFERS_CRITICAL_HITS, ped_ally, False)
            [Function].Call(Hash.SET_PED_CAN_EVASIVE_DIVE, ped_ally, False)
            [Function].Call(CType(17340250254854485143UL, Hash), ped_ally, False)
            [Function].Call(Hash.SET_PED_DIES_IN_WATER, ped_ally, False)
            [Function].Call(Hash.SET_PED_DIES_INSTANTLY_IN_WATER, ped_ally, False)
            [Function].Call(Hash.SET_PED_DIES_WHEN_INJURED, ped_ally, False)
            [Function].Call(Hash.SET_PED_GENERATES_DEAD_BODY_EVENTS, ped_ally, False)
            [Function].Call(Hash.SET_PED_CAN_RAGDOLL_FROM_PLAYER_IMPACT, ped_ally, False)
            [Function].Call(Hash.SET_PED_COMBAT_MOVEMENT, ped_ally, 4)
            [Function].Call(Hash.SET_PED_COMBAT_ATTRIBUTES, ped_ally, 46, True)
            [Function].Call(Hash.SET_PED_COMBAT_ABILITY, ped_ally, 2)
            UI.ShowSubtitle("Ally created!")
        End If
    End Sub

    Public Shared Sub deactivateCam()
        ' bHeadCamActive is cleared even when no active camera exists.
        If Not flightCam Is Nothing AndAlso flightCam.IsActive Then
            World.RenderingCamera = Nothing
            flightCam.Destroy()
            flightCam = Nothing
        End If
        bHeadCamActive = False
    End Sub

    Private Function getCamOffset() As Vector3
        ' Shifts the gameplay camera position sideways along the flight entity's right axis by dCamSideOffset
        ' units. The result is then turned into an offset local to that entity.
        Dim offset As Vector3 = armorEquipped.flightEntity.GetOffsetFromWorldCoords(GameplayCamera.Position + Vector3.Normalize(armorEquipped.flightEntity.GetOffsetInWorldCoords(Vector3.RelativeRight) - armorEquipped.flightEntity.GetOffsetInWorldCoords(Vector3.Zero)) * CSng(dCamSideOffset))
        ' dCamSideOffset eases toward 1 when not attached at high speed, and toward 0 when attached. At 0.02
        ' per call, a full change takes 50 calls.
        If Not armorEquipped.bHighSpeedAttach Then
            If dCamSideOffset < 1 Then
                dCamSideOffset += 0.02
                If dCamSideOffset > 1 Then dCamSideOffset = 1
            End If
        Else
            If dCamSideOffset > 0 Then
                dCamSideOffset -= 0.02
                If dCamSideOffset < 0 Then dCamSideOffset = 0
            End If
        End If
        vFlightVelocity += (offset - vFlightVelocity) * 0.25F
        Return vFlightVelocity
    End Function

    ''' <summary>
    ''' Keeps a scripted camera while head cam or look-behind is on, the suit is equipped and the
    ''' player is alive. Otherwise it tears the camera down through deactivateCam.
    ''' </summary>
    Private Sub camTick()
        If (bHeadCamActive OrElse bLookBehind) AndAlso armorEquipped.bArmorEquipped AndAlso Game.Player.Character.IsAlive Then
            Dim objRotPos As Vector3
            ' The camera is created only once, starting from the gameplay camera's pose and the
            ' armor's camFOV, and it becomes the rendering camera.
            If flightCam Is Nothing Then
                flightCam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, armorEquipped.armor.camFOV)
                If Not flightCam Is Nothing Then
                    [Function].Call(CType(17526522486315440094UL, Hash), flightCam.Handle)
                    If bHeadCamActive Then
                        flightCam.AttachTo(Game.Player.Character, 31086, armorEquipped.armor.camAttachOffset)
                    ElseIf bLookBehind Then
                        flightCam.AttachTo(Game.Player.Character, 0, armorEquipped.armor.camAttachOffset)
                    Else
                        ' This branch cannot run inside the outer condition. The per-tick update
                        ' below repositions the camera anyway.
                        flightCam.AttachTo(Game.Player.Character, 0, getCamOffset())
                    End If
                    World.RenderingCamera = flightCam
                End If
            End If
            If Not flightCam Is Nothing AndAlso flightCam.IsActive Then
                ' Unit vector from the player toward the gameplay camera, in the player's own frame.
                ' The look-behind branch below places the camera 3 units on the opposite side.
                objRotPos = Vector3.Normalize(Game.Player.Character.GetOffsetFromWorldCoords(GameplayCamera.Position))
                ' Head cam copies the gameplay camera's rotation, and look-behind aims the camera
                ' at the player.
                If bHeadCamActive Then
                    flightCam.Rotation = GameplayCamera.Rotation
                ElseIf bLookBehind Then
                    flightCam.PointAt(Game.Player.Character)
                Else
                    flightCam.Rotation = GameplayCamera.Rotation
                End If

                ' On foot with head cam, the player turns to the camera's yaw. This is skipped
                ' while getting up or ragdolling.
                If Not armorEquipped.bFlying AndAlso bHeadCamActive AndAlso Not bLookBehind AndAlso Not Game.Player.Character.IsGettingUp AndAlso Not Game.Player.Character.IsRagdoll Then
                    Game.Player.Character.Heading = GameplayCamera.Rotation.Z
                End If

                ' The camera is re-attached on every tick. Look-behind puts it 3 units opposite
                ' the gameplay camera; head cam re-attaches at camAttachOffset.
                If bLookBehind AndAlso Not bHeadCamActive Then
                    flightCam.AttachTo(Game.Player.Character, 0, (objRotPos * -3.0F))
                ElseIf Not (bHeadCamActive OrElse bLookBehind) Then
                    Dim vec As Vector3 = getCamOffset()
                    [Function].Call(Hash.ATTACH_CAM_TO_ENTITY, flightCam, Game.Player.Character, vec.X, vec.Y, vec.Z, True)
                Else
                    flightCam.AttachTo(Game.Player.Character, 31086, armorEquipped.armor.camAttachOffset)
                End If
            End If
        Else
            deactivateCam()
        End If
    End Sub

    Private Sub enableHeadCam()
        bHeadCamActive = True
    End Sub

    ''' <summary>
    ''' Returns the first armor part, or the player when the armor has no parts. Dispatched heavy
    ''' vehicles use it as their second entity.
    ''' </summary>
    Private Function getArmorEntity() As Entity
        If armorEquipped.armor.armorParts.Count = 0 Then Return Game.Player.Character
        Return armorEquipped.armor.armorParts.Item(0).objPart
    End Function

    ''' <summary>
    ''' Per-tick driver. The order matters: menus first, then the camera, then the wanted-level and
    ''' dispatch logic, then AI, then the player's armor tick.
    ''' </summary>
    Private Sub onTick(sender As Object, e As EventArgs) Handles Me.Tick
        ' When runStartUp fails, nothing below runs this tick: no menus, no AI and no player tick.
        If Not runStartUp() Then
            Exit Sub
        Else
            checkMenuDisplay()
        End If
        mMenu.menuTick()

        mArmorEdit.menuTick()
        If mArmorEdit.bMenuOn Then
            ' While the edit menu is open, the subtitle tells the player which keys work for the
            ' selected item, and the selected part is highlighted.
            If mArmorEdit.selectedItem().name = "actualpart" Then
                UI.ShowSubtitle("Press Enter/Numpad5 to switch between actual armor parts", 100)
            ElseIf mArmorEdit.selectedItem().name = "offset_x" OrElse mArmorEdit.selectedItem().name = "offset_y" OrElse mArmorEdit.selectedItem().name = "offset_z" OrElse mArmorEdit.selectedItem().name = "rotation_x" OrElse mArmorEdit.selectedItem().name = "rotation_y" OrElse mArmorEdit.selectedItem().name = "rotation_z" Then
                UI.ShowSubtitle("Press Left/Right Numpad4/6 to change values, hold shift to change more", 100)
            End If
            drawSelectedPartIndicator()
        End If

        ' iTickCounter builds up delayDefault each tick and resets after passing 1000. delayDefault must stay well below the
        ' Short limit of 32767.
        iTickCounter += delayDefault
        Dim isevery_sec As Boolean = iTickCounter > 1000
        If isevery_sec Then iTickCounter = 0

        THelper.avoidRagdollTick()

        ' camTick runs before the view-mode check, so a head cam enabled below is first shown on
        ' the next tick.
        camTick()
        If armorEquipped.bArmorEquipped Then
            Dim camViewMode As Integer = [Function].Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            ' iLastCamViewMode of -1 means no earlier reading. A change is only acted on when the
            ' new mode is 0.
            If Not (iLastCamViewMode = -1 OrElse camViewMode = iLastCamViewMode) Then
                If camViewMode = 0 Then
                    ' A switch to mode 0 turns the head cam off when it is on. When it is off, the
                    ' head cam is turned on and the game is forced to mode 2.
                    If bHeadCamActive Then
                        deactivateCam()
                    ElseIf camViewMode = 0 Then
                        enableHeadCam()
                        [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 2)
                        ' Storing 2 as the current mode stops the next tick from seeing the forced
                        ' switch as a new change.
                        camViewMode = 2
                    End If
                End If
            End If
            iLastCamViewMode = camViewMode

            Dim nwl_current As Integer = Game.Player.WantedLevel
            If nwl_current = 0 AndAlso iLastWantedLevel > 0 Then
                jarvisSpeech(0)
                THelper.clearHeavyEnemy(Game.Player.Character)
            ElseIf nwl_current > 0 AndAlso iLastWantedLevel = 0 Then
                jarvisSpeech(2)
            End If
            iLastWantedLevel = nwl_current

            THelper.copsWithRPGTick(iTickCounter, 4, 5)

            'handle attack button
            If Not armorEquipped.canLiftEnt() Then
                If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) Then armorEquipped.throwPickupEnt(vAimPosition)
            ElseIf armorEquipped.isUsingLampPole() Then
                If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) Then armorEquipped.lampPoleAttack()
            End If

            If (armorEquipped.armor.bHidePlayerChar) Then
                ' Runs only while the user is still visible. It hides the user and sets alpha to
                ' 0, then keepPartsVisisble restores the armor parts.
                If ([Function].Call(Of Integer)(Hash.GET_ENTITY_ALPHA, armorEquipped.user) > 0) Then
                    armorEquipped.user.IsVisible = False
                    [Function].Call(Hash.SET_ENTITY_ALPHA, armorEquipped.user, 0, 0)
                    armorEquipped.armor.keepPartsVisisble()
                End If
            End If

            ' Heavy dispatch starts at heavyDispatchWantedLevel stars. It runs at most once per max(1000, heavyDispatchDelay) ms, and
            ' only while fewer than heavyDispatchMaxCars heavy cars exist.
            If Game.Player.WantedLevel >= heavyDispatchWantedLevel Then
                If Now.Subtract(timerHeavyDispatch).TotalMilliseconds > System.Math.Max(1000, heavyDispatchDelay) Then
                    timerHeavyDispatch = Now
                    If THelper.getHeavyCarsList(Nothing).Count < heavyDispatchMaxCars Then
                        ' One roll picks the extra vehicle. Above heavyDispatchWantedLevel stars: under 0.3 tank, under
                        ' 0.63 valkyrie, otherwise savage. At exactly heavyDispatchWantedLevel stars: insurgent,
                        ' valkyrie or buzzard on the same bands. An insurgent is always sent as
                        ' well.
                        Dim tmp As Double = rand.NextDouble()
                        THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.insurgent, 100, 3000, 3000)
                        If Game.Player.WantedLevel > heavyDispatchWantedLevel Then
                            If tmp < 0.3 Then
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.tank, 100, -1, 5000)
                            ElseIf tmp < 0.63 Then
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.valkyrie, 3000, 3000, 5000)
                            Else
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.savage, 100, -1, 5000)
                            End If
                        Else
                            If tmp < 0.3 Then
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.insurgent, 3000, 3000, 5000)
                            ElseIf tmp < 0.63 Then
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.valkyrie, 3000, 3000, 5000)
                            Else
                                THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.buzzard, 100, -1, 5000)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Heavy vehicles and AI suits are updated every tick, even when no suit is worn.
        THelper.heavyCarsTick(delayDefault)
        aiTick()

        ' While the player has lost control, a flying suit gets toggleFlight(True), and armorTick
        ' and the suit tick are skipped.
        If Not Game.Player.CanControlCharacter Then
            If armorEquipped.bFlying Then armorEquipped.toggleFlight(True)
        Else
            THelper.resetTimeOut()
            armorTick()

            ' The laser target is refreshed from vAimPosition before tick uses it.
            If armorEquipped.bLaserBeamInProgress Then armorEquipped.laserBeamTarget = vAimPosition
            armorEquipped.tick()
        End If
    End Sub
End Class
