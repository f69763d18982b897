' Runs the per-frame logic of the armored-suit script: gameTick drives input, both menus, the
' custom camera, reactions to wanted level, heavy vehicle dispatch, the armored NPC units and the
' player unit, in that order, on every tick. Camera state sits in shared fields (actualCam,
' bCameraActive, bFreeFly), which cameraTick reads and deactivateCam resets, so any caller can
' switch the camera off. Armored NPCs live in eArmor: createEnemy and createFriendlyArmored add to
' it, and eachArmorTick updates it. Screen effects are requested through screenFX and then faded
' out by frameFX over later calls.
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms
Imports GTA
Imports System.Drawing

Partial Public Class IronmanV
    Inherits GTA.Script

    Private Shared rand As Random
    Private mHeavyCarModel As Model
    ''' <summary>
    ''' Advanced by nNoCarToTarget on every tick and reset to 0 once it passes 1000, then handed to
    ''' copsWithRPGTick.
    ''' </summary>
    Private nTargetCheck As Short
    Private Shared nNoCarToTarget As Short
    Private Shared tdTarget As Entity
    Private Shared bCarTargetHack As Boolean
    Private Shared bFreeFly As Boolean
    Private eArmor As List(Of TUnit)
    ''' <summary>
    ''' Together with maxTimeBetwCarDisp, this spaces out dispatch rounds by at least Math.Max(1000,
    ''' maxTimeBetwCarDisp) milliseconds.
    ''' </summary>
    Private lastWantedIncrease As DateTime
    Private nHeavyCarsPerSec As Short
    Private WantedCount As Object
    Private maxTimeBetwCarDisp As Integer
    Private Shared currentWanted As Integer
    Private Shared actualCam As GTA.Camera
    Private Shared bCameraActive As Boolean
    ''' <summary>
    ''' The follow-cam view mode from the previous tick; -1 means none is recorded, so the first
    ''' tick after equipping only stores the mode and does not react to it.
    ''' </summary>
    Private Shared iLastViewMode As Integer
    Private bInitialization As Boolean
    Private Shared bTargetOk As Boolean
    Private Shared vMouseMovedDebug As Vector3
    ''' <summary>
    ''' Effect strength set by screenFX and faded by frameFX; bSto marks that the effect still needs
    ''' clearing.
    ''' </summary>
    Private Shared fSto As Double
    Private Shared bSto As Boolean
    ''' <summary>
    ''' getTarget prefers this over tdTarget for as long as it exists.
    ''' </summary>
    Private Shared origTargetWorld As Entity
    Private vN As Vector3
    Private pPlayer As TUnit
    Private Shared iTypeFactory As List(Of TUnitFactory)

    ''' <summary>
    ''' Cycles the gun mode by one step and skips handRep2x while flying; any ID above 5 wraps to
    ''' machineGun. Example: from 5 the ID becomes 6, and then machineGun.
    ''' </summary>
    Private Sub nextGunMode()
        pPlayer.setGunModeID(pPlayer.getGunModeID() + 1)
        If pPlayer.bFlying AndAlso pPlayer.getGunModeID() = TGunMode.handRep2x Then
            pPlayer.setGunModeID(pPlayer.getGunModeID() + 1)
        End If
        If pPlayer.getGunModeID() > 5 Then
            pPlayer.setGunModeID(TGunMode.machineGun)
        End If
        updateGunModeHud()
    End Sub

    ''' <summary>
    ''' Returns tdTarget only while bCarTargetHack is set, and Nothing otherwise.
    ''' </summary>
    Private Function getCarTarget() As Entity
        If bCarTargetHack Then
            Return tdTarget
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function getTarget() As Entity
        If THelper.Exists(origTargetWorld) Then
            Return origTargetWorld
        Else
            Return tdTarget
        End If
    End Function

    ''' <summary>
    ''' Probes ahead of ent from one unit above its position, at distances from 0.5 to maxDistCheck
    ''' with step (maxDistCheck - 0.5) * 0.5. With the default of 2 the step is 0.75, which gives
    ''' distances 0.5, 1.25 and 2.0. At each distance it tries heights of -1.5, -0.8 and -0.1 around
    ''' a point jittered by up to 0.35, and returns the first entity hit, or Nothing. Because of the
    ''' jitter, repeated calls can return different results.
    ''' </summary>
    Public Shared Function getEntInFrontOff(ByVal ent As Entity, Optional ByVal maxDistCheck As Double = 2) As Entity
        Dim entPos As Vector3 = ent.Position + Vector3.WorldUp
        Dim dirFromRot As Vector3 = THelper.RotationToDirection(ent.Rotation)
        Dim boxEnt As Entity = Nothing
        Const cSideWidth = 0.5
        Const distEnlarge = 0.5
        Dim maxIteratSide As Double = (maxDistCheck - cSideWidth) * distEnlarge
        For lost = cSideWidth To maxDistCheck Step maxIteratSide
            Dim tmpPos As Vector3 = entPos + dirFromRot * lost
            For n = -1.5 To 0 Step 0.7
                Dim dispPos As Vector3 = tmpPos.Around(0.35) + Vector3.WorldUp * n
                Dim ohho As Entity = getTargetedDistEntity(entPos, dispPos, 15, ent)
                If THelper.Exists(ohho) Then
                    boxEnt = ohho
                    Exit For
                End If
            Next
            If THelper.Exists(boxEnt) Then Exit For
        Next
        Return boxEnt
    End Function

    Private Sub eachArmorTick()
        ' Walks backwards so that RemoveAt does not shift units not yet visited; any unit whose
        ' tick throws is dropped from the list.
        For i = eArmor.Count - 1 To 0 Step -1
            Try
                eArmor(i).tick()
            Catch ex As Exception
                eArmor.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Spawns a ped of mHeavyCarModel through getCreationPos(15, 15) and wraps it as a hostile
    ''' TUnit aimed at the player. The factory defaults to the first entry of iTypeFactory. If the
    ''' spawn fails, nothing is added.
    ''' </summary>
    Private Sub createEnemy(Optional tAssignedTypeFactory As TUnitFactory = Nothing)
        Dim tmpEnemy As Ped = World.CreatePed(mHeavyCarModel, getCreationPos(15, 15))
        If THelper.Exists(tmpEnemy) Then
            If tAssignedTypeFactory Is Nothing Then
                tAssignedTypeFactory = iTypeFactory(0)
            End If
            Dim newArm As TUnit = New TUnit(tmpEnemy, tAssignedTypeFactory)
            newArm.bEnemy = True
            newArm.mainTarget = Game.Player.Character
            eArmor.Add(newArm)
        End If
    End Sub

    ''' <summary>
    ''' Same as createEnemy, except that bEnemy is False.
    ''' </summary>
    Private Sub createFriendlyArmored(Optional tAssignedTypeFactory As TUnitFactory = Nothing)
        Dim tmpFriendly As Ped = World.CreatePed(mHeavyCarModel, getCreationPos(15, 15))
        If THelper.Exists(tmpFriendly) Then
            If tAssignedTypeFactory Is Nothing Then
                tAssignedTypeFactory = iTypeFactory(0)
            End If
            Dim newArm As TUnit = New TUnit(tmpFriendly, tAssignedTypeFactory)
            newArm.bEnemy = False
            newArm.mainTarget = Game.Player.Character
            eArmor.Add(newArm)
        End If
    End Sub

    ''' <summary>
    ''' Destroys the camera and restores the default render camera only if the camera exists and is
    ''' active; the mode flag is cleared in every case.
    ''' </summary>
    Public Shared Sub deactivateCam()
        If actualCam?.IsActive Then
            World.RenderingCamera = Nothing
            actualCam.Destroy()
            actualCam = Nothing
        End If
        bCameraActive = False
    End Sub

    ''' <summary>
    ''' Runs only while camera mode or free fly is on, the armor is equipped and the player is
    ''' alive; otherwise it tears the camera down. The camera is created lazily, at the gameplay
    ''' camera's pose and with the armor's FOV, and the attach argument depends on the mode.
    ''' </summary>
    Private Sub cameraTick()
        If Not (bCameraActive OrElse bFreeFly) OrElse Not pPlayer.bArmorEquipped OrElse Not Game.Player.Character.IsAlive Then
            deactivateCam()
            Return
        End If

        If actualCam Is Nothing Then
            actualCam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, pPlayer.armor.camFOV)
            If Not (actualCam Is Nothing) Then
                [Function].Call(CType(&HF33AB75780BA57DEUL, Hash), actualCam.Handle)

                If bCameraActive Then
                    actualCam.AttachTo(Game.Player.Character, 31086, pPlayer.armor.camAttachOffset)
                Else
                    actualCam.AttachTo(Game.Player.Character, 0, pPlayer.armor.camAttachOffset)
                End If
                World.RenderingCamera = actualCam
            End If
        End If
        If actualCam?.IsActive Then
            ' Unit vector from the player toward the gameplay camera in the player's local space;
            ' in free fly the camera is reattached 3 units out along it, so it orbits as the
            ' gameplay camera turns.
            Dim tmpChacRot = Vector3.Normalize(Game.Player.Character.GetOffsetFromWorldCoords(GameplayCamera.Position))
            If bCameraActive Then
                actualCam.Rotation = GameplayCamera.Rotation
            Else
                actualCam.PointAt(Game.Player.Character)
            End If

            ' In on-foot camera mode the ped's heading follows the camera yaw, but not while it is
            ' getting up or ragdolling.
            If Not pPlayer.bFlying AndAlso bCameraActive AndAlso Not bFreeFly AndAlso Not Game.Player.Character.IsGettingUp AndAlso Not Game.Player.Character.IsRagdoll Then
                Game.Player.Character.Heading = GameplayCamera.Rotation.Z
            End If

            If bFreeFly AndAlso Not bCameraActive Then
                Dim tmpMod = tmpChacRot * 3
                actualCam.AttachTo(Game.Player.Character, 0, tmpMod)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Only sets the flag; the actual camera is built on the next cameraTick.
    ''' </summary>
    Private Sub initializeCamera()
        bCameraActive = True
    End Sub

    ''' <summary>
    ''' Uses the first armor part object when the armor has parts, and the player ped otherwise;
    ''' this is the target passed to dispatchHeavyCar.
    ''' </summary>
    Private Function getTargetPlayer() As Entity
        If pPlayer.armor.armorParts.Count = 0 Then
            Return Game.Player.Character
        Else
            Return pPlayer.armor.armorParts(0).objPart
        End If
    End Function

    ''' <summary>
    ''' Returns early when shouldTickOrDraw says no. cameraTick runs before the view-mode check, so
    ''' a mode switch made here takes effect on the next frame.
    ''' </summary>
    Private Sub gameTick(sender As Object, e As EventArgs) Handles Me.Tick
        If Not shouldTickOrDraw() Then Return
        keyboardTick()
        mMenu.menuTick()
        mArmorEdit.menuTick()
        If mArmorEdit.bMenuOn Then
            ' Shows help text that matches the editor row currently selected.
            If mArmorEdit.selectedItem().name = "actualpart" Then
                GTA.UI.ShowSubtitle("Press Enter/Numpad5 to switch between actual armor parts", 100)
            ElseIf mArmorEdit.selectedItem().name = "offset_x" OrElse mArmorEdit.selectedItem().name = "offset_y" OrElse mArmorEdit.selectedItem().name = "offset_z" OrElse
                        mArmorEdit.selectedItem().name = "rotation_x" OrElse mArmorEdit.selectedItem().name = "rotation_y" OrElse mArmorEdit.selectedItem().name = "rotation_z" Then
                GTA.UI.ShowSubtitle("Press Left/Right Numpad4/6 to change values, hold shift to change more", 100)
            End If
            drawArmorEditor()
        End If

        nTargetCheck += nNoCarToTarget
        If nTargetCheck > 1000 Then nTargetCheck = 0
        cameraTick()

        If pPlayer.bArmorEquipped Then
            Dim viewMode As Integer = [Function].Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            ' On a change to view mode 0, an active custom camera is switched off; otherwise
            ' camera mode is turned on and the view mode is forced to 2, which is recorded below
            ' so that this change is not treated as a new one.
            If iLastViewMode <> -1 AndAlso viewMode <> iLastViewMode Then
                If viewMode = 0 Then
                    If bCameraActive Then
                        deactivateCam()
                    ElseIf viewMode = 0 Then
                        initializeCamera()
                        [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 2)
                        viewMode = 2
                    End If
                End If
            End If
            iLastViewMode = viewMode

            ' Reacts only to transitions: dropping to 0 plays speech 0 and clears heavy enemies,
            ' and rising from 0 plays speech 2.
            Dim wW As Integer = Game.Player.WantedLevel
            If wW = 0 AndAlso currentWanted > 0 Then
                jarvisSpeech(0)
                clearHeavyEnemy()
            ElseIf wW > 0 AndAlso currentWanted = 0 Then
                jarvisSpeech(2)
            End If
            currentWanted = wW

            copsWithRPGTick(nTargetCheck, 4, 5)

            ' Attack throws the held entity when canLiftEnt is False, and otherwise swings the
            ' lamp pole if one is in use.
            If pPlayer.canLiftEnt() = False Then
                If isButtonJustPressed(controls.INPUT_ATTACK) Then pPlayer.throwPickupEnt(vN)
            ElseIf pPlayer.isUsingLampPole() Then
                If isButtonJustPressed(controls.INPUT_ATTACK) Then pPlayer.lampPoleAttack()
            End If

            ' Runs only while the user's alpha is above 0, so hiding happens once until something
            ' restores the alpha.
            If pPlayer.armor.bHidePlayerChar = True Then
                If [Function].Call(Of Integer)(Hash.GET_ENTITY_ALPHA, pPlayer.user) > 0 Then
                    pPlayer.user.IsVisible = False
                    [Function].Call(Hash.SET_ENTITY_ALPHA, pPlayer.user, 0, 0)
                    pPlayer.armor.keepPartsVisisble()
                End If
            End If


            ' Each round needs the wanted level to be at least WantedCount, enough elapsed time,
            ' and fewer heavy cars than nHeavyCarsPerSec. It always sends one insurgent plus a
            ' second vehicle chosen by randNumb. Example: above WantedCount, 0.5 picks valkyrie;
            ' at exactly WantedCount, 0.7 picks buzzard.
            If Game.Player.WantedLevel >= WantedCount Then
                Dim tsTemp As TimeSpan = Now.Subtract(lastWantedIncrease)
                If tsTemp.TotalMilliseconds > Math.Max(1000, maxTimeBetwCarDisp) Then
                    lastWantedIncrease = Now
                    If getHeavyCarsList().Count < nHeavyCarsPerSec Then
                        Dim randNumb As Double = rand.NextDouble()
                        dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.insurgent)
                        If Game.Player.WantedLevel > WantedCount Then
                            If randNumb < 0.3 Then
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.tank)
                            ElseIf randNumb < 0.63 Then
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.valkyrie)
                            Else
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.savage)
                            End If
                        Else
                            If randNumb < 0.3 Then
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.insurgent)
                            ElseIf randNumb < 0.63 Then
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.valkyrie)
                            Else
                                dispatchHeavyCar(Game.Player.Character, getTargetPlayer(), HeavyCarType.buzzard)
                            End If
                        End If
                    End If
                End If
            End If
        End If


        heavyCarsTick(nNoCarToTarget)
        eachArmorTick()

        ' Without control, a flying player has toggleFlight(True) called, and the normal player
        ' update is skipped.
        If Game.Player.CanControlCharacter = False Then
            If pPlayer.bFlying Then pPlayer.toggleFlight(True)
        Else
            resetTimeOut()
            normalModeTick()
            If pPlayer.bLaserBeamInProgress Then
                pPlayer.laserBeamTarget = vN
            End If
            pPlayer.tick()
        End If
    End Sub

    ''' <summary>
    ''' Draws a distance marker for every blip with sprite ID 8. Each blip is dropped onto the
    ''' ground by probing from 500 units above, raised 1 unit, then projected through a point 100
    ''' units from the camera along that direction. Only the first blip's position is stored in
    ''' vMouseMovedDebug. bTargetOk ends True when at least one blip was found.
    ''' </summary>
    Private Sub getTargetNearestGround()
        bTargetOk = False
        If Not bInitialization Then Return
        Dim handNear As Integer = [Function].Call(Of Integer)(Hash.GET_FIRST_BLIP_INFO_ID, 8)
        If handNear = 0 Then Return
        Dim outerPosText As Vector3 = [Function].Call(Of Vector3)(Hash.GET_BLIP_INFO_ID_COORD, handNear)
        outerPosText = getGroundPos(outerPosText + Vector3.WorldUp * 500)

        outerPosText += Vector3.WorldUp

        Dim outerPosWore As Vector3 = outerPosText
        Dim normalizeDirection = Vector3.Normalize(outerPosText - GameplayCamera.Position)

        Dim vP As Vector3 = GameplayCamera.Position
        vP = vP + normalizeDirection * 100
        Dim dispPos As Vector2 = Convert3dTo2d(vP)

        Dim tarDisToPlayer As Double = Math.Round(outerPosWore.DistanceTo(Game.Player.Character.Position), 0)
        TMenu.drawRect(dispPos.X - 0.005, dispPos.Y + 0.0105, 0.03, 0.018, Color.FromArgb(200, 0, 0, 0))
        [Function].Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", dispPos.X - 0.014, dispPos.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
        TMenu.drawText(tarDisToPlayer, dispPos.X, dispPos.Y, Color.FromArgb(200, 150, 225, 255), True, True, 0.3, 2)
        vMouseMovedDebug = outerPosText
        bTargetOk = True

        handNear = [Function].Call(Of Integer)(Hash.GET_NEXT_BLIP_INFO_ID, 8)

        Do Until handNear = 0
            outerPosText = [Function].Call(Of Vector3)(Hash.GET_BLIP_INFO_ID_COORD, handNear)
            outerPosText = getGroundPos(outerPosText + Vector3.WorldUp * 500)

            outerPosText += Vector3.WorldUp

            outerPosWore = outerPosText
            normalizeDirection = Vector3.Normalize(outerPosText - GameplayCamera.Position)

            vP = GameplayCamera.Position
            vP = vP + normalizeDirection * 100
            dispPos = Convert3dTo2d(vP)

            tarDisToPlayer = Math.Round(outerPosWore.DistanceTo(Game.Player.Character.Position), 0)
            TMenu.drawRect(dispPos.X - 0.005, dispPos.Y + 0.0105, 0.03, 0.018, Color.FromArgb(200, 0, 0, 0))
            [Function].Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", dispPos.X - 0.014, dispPos.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
            TMenu.drawText(tarDisToPlayer, dispPos.X, dispPos.Y, Color.FromArgb(200, 150, 225, 255), True, True, 0.3, 2)

            handNear = [Function].Call(Of Integer)(Hash.GET_NEXT_BLIP_INFO_ID, 8)
        Loop
    End Sub

    ''' <summary>
    ''' Only records the request; frameFX applies it and fades it out.
    ''' </summary>
    Public Shared Sub screenFX(ByVal force As Double)
        fSto = force
        bSto = True
    End Sub

    ''' <summary>
    ''' Lowers the strength by 0.03 per call, so a force of 0.3 fades over about 10 calls, and
    ''' clears the timecycle once after the fade ends.
    ''' </summary>
    Private Sub frameFX()
        If fSto > 0 Then
            fSto -= 0.03
            changeTimeCycle("spectator3", fSto)
        ElseIf bSto Then
            bSto = False
            clearTimeCycle()
        End If
    End Sub
End Class
