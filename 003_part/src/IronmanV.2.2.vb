Imports GTA
Imports System.Drawing
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Private Shared C20A0 As Random
    Private Shared cr As Model
    Private C60A0 As Integer
    Private Shared du As Entity
    Private Shared dv As Boolean
    Private Shared dw As Boolean
    Private Shared ed As List(Of TIronMan)
    Private ee As Date
    Private ef As Short
    Private eg As Object
    Private eh As Integer
    Private Shared ep As Integer
    Private Shared eq As Camera
    Private Shared er As Boolean
    Private et As Double
    Private Shared B90AA As Integer
    Private ex As Boolean
    Private fh As Vector3
    Private fj As TIronMan
    Private fx As List(Of TArmor)

    Private Sub updateArmorEditMenu()
        mArmorEdit.findItem("name").value = fj.armor.displayName
        ' The part index is shown 1-based.
        mArmorEdit.findItem("actualpart").value = fj.armor.armorParts(C60A0).sName & " (" & (C60A0 + 1) & ")"
        mArmorEdit.findItem("offset_x").value = CStr(fj.armor.armorParts(C60A0).posOffset.X)
        mArmorEdit.findItem("offset_y").value = CStr(fj.armor.armorParts(C60A0).posOffset.Y)
        mArmorEdit.findItem("offset_z").value = CStr(fj.armor.armorParts(C60A0).posOffset.Z)
        mArmorEdit.findItem("rotation_x").value = CStr(fj.armor.armorParts(C60A0).rotOffset.X)
        mArmorEdit.findItem("rotation_y").value = CStr(fj.armor.armorParts(C60A0).rotOffset.Y)
        mArmorEdit.findItem("rotation_z").value = CStr(fj.armor.armorParts(C60A0).rotOffset.Z)
    End Sub

    Private Sub drawSelectedPartIndicator()
        For Each part As TArmor.TArmorPart In fj.armor.armorParts
            If fj.armor.armorParts.IndexOf(part) = C60A0 Then
                THelper.drawTargetIndicator(part.objPart, False, Color.Red, New Vector3(), 0.3)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The menu item name is read as a number and matched to an armor id, so a non-numeric name
    ''' throws. The part index resets to 0 for the new armor.
    ''' </summary>
    Private Sub selectArmorFromMenu()
        C60A0 = 0
        db = Nothing
        For Each armor As TArmor In fx
            If armor.id = CDbl(mMenu.selectedItem().name) Then
                db = armor
                Exit For
            End If
        Next

        If Not db Is Nothing Then
            Dim wasEquipped As Boolean = False
            ' An equipped armor is taken off before the swap. The new one is put on only if the
            ' old one was worn.
            If fj.bArmorEquipped Then
                fj.toggleArmor(False, True, False)
                wasEquipped = True
            End If
            ex = True
            fj.armor = db
            fj.toggleArmor(wasEquipped, False, False)
        End If
    End Sub

    Public Sub keyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
    End Sub

    Private Sub nextGunMode()
        Dim modeId As Integer = CInt(fj.getGunModeID()) + 1
        If modeId > 5 Then
            modeId = 0
        End If

        ' Tries each following mode until setGunModeID accepts one, wrapping from 5 back to 0. If
        ' the loop comes back round to the current mode, the mode stays as it was.
        Do Until fj.setGunModeID(CType(modeId, TGunMode))
            modeId += 1
            If modeId > 5 Then
                modeId = 0
            End If
            If modeId = CInt(fj.getGunModeID()) Then
                Exit Do
            End If
        Loop

        ' While flying, handRep2x is skipped by stepping one id further. If that step goes past 5,
        ' the next check falls back to machineGun.
        If fj.bFlying AndAlso (fj.getGunModeID() = TGunMode.handRep2x) Then
            fj.setGunModeID(CType(CInt(fj.getGunModeID()) + 1, TGunMode))
        End If
        If CInt(fj.getGunModeID()) > 5 Then
            fj.setGunModeID(TGunMode.machineGun)
        End If

        ga()
    End Sub

    ''' <summary>
    ''' Aim-down and look-behind apply only to the player instance. AI instances always get False.
    ''' </summary>
    Public Shared Function getAimDown(caller As TIronMan) As Boolean
        Return caller.bPlayer AndAlso dv
    End Function

    Public Shared Function getbLookingBehind(caller As TIronMan) As Boolean
        Return caller.bPlayer AndAlso dw
    End Function

    Private Function getAimDownTarget() As Entity
        If dv Then Return du
        Return Nothing
    End Function

    ''' <summary>
    ''' fb takes priority while it exists. Otherwise du is returned, which may itself be Nothing.
    ''' </summary>
    Public Shared Function getTarget() As Entity
        If THelper.Exists(fb) Then Return fb
        Return du
    End Function

    Public Shared Function getEntInFrontOff(ent As Entity, Optional maxDistCheck As Double = 2) As Entity
        Dim OrigernCamPos As Vector3 = ent.Position + Vector3.WorldUp
        Dim dirFromRot As Vector3 = THelper.RotationToDirection(ent.Rotation)
        Dim Ent2 As Entity = Nothing
        ' The step splits the range into two equal parts. With the default 2 this gives 0.75, so
        ' the checks run at 0.5, 1.25 and 2.0. maxDistCheck must be greater than 0.5, or the step
        ' is zero or negative.
        Dim cnt As Double = (maxDistCheck - 0.5) * 0.5
        For dist As Double = 0.5 To maxDistCheck Step cnt
            Dim checkPos As Vector3 = OrigernCamPos + dirFromRot * CSng(dist)
            ' Probes three heights below the start point, at -1.5, -0.8 and about -0.1.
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
        ' Walks backwards so RemoveAt does not shift entries that are still to be visited. Any
        ' exception from an AI's tick deletes that AI and drops it from the list, so one failing
        ' AI cannot stop the others.
        For i As Integer = ed.Count - 1 To 0 Step -1
            Try
                ed.Item(i).imtick()
            Catch exc As Exception
                ed.Item(i).delete()
                ed.RemoveAt(i)
            End Try
        Next
    End Sub

    Private Sub setupArmor(ai_armor As TArmor)
    End Sub

    Private Sub makeEnemyAI(spawnPos As Vector3, Optional ai_armor As TArmor = Nothing)
        ' Vector3.Zero means no position was given. The spawn point is then placed within 200
        ' units of the nearest street to the player and 200 units up.
        If spawnPos = Vector3.Zero Then
            Dim lookopos As Vector3 = World.GetNextPositionOnStreet(Game.Player.Character.Position)
            spawnPos = lookopos.Around(200.0F) + Vector3.WorldUp * 200.0F
        End If
        Dim ped_enemy As Ped = World.CreatePed(cr, spawnPos)
        If THelper.Exists(ped_enemy) Then
            If ai_armor Is Nothing Then
                For Each av As TArmor In fx
                    If av.bCanBeEnemy Then
                        ai_armor = av
                        ' Each eligible armor becomes the pick and then ends the search with a 25%
                        ' chance. Reaching the last armor in the list also ends it. If no draw
                        ' hits, the last eligible armor seen is kept.
                        If C20A0.NextDouble() < 0.25 OrElse fx.IndexOf(av) = fx.Count - 1 Then Exit For
                    End If
                Next
                ' Falls back to the first armor when none is flagged as an enemy, so fx must not
                ' be empty.
                If ai_armor Is Nothing Then ai_armor = fx(0)
            End If
            Dim piv2 As TIronMan = New TIronMan(ped_enemy, ai_armor)
            piv2.ai_enemy = True
            piv2.toggleArmor(True, False, False)
            piv2.aiBlip = ped_enemy.AddBlip()
            If THelper.blipExists(piv2.aiBlip) Then
                piv2.aiBlip.Color = BlipColor.Red
                piv2.aiBlip.Scale = 0.8F
            End If
            ed.Add(piv2)
            ' These calls match the ally setup in makeAllyAI. Keep the two lists in step.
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
            ' Gives the new enemy an initial goal within 200 units of the ground under the player,
            ' 25 units above it.
            piv2.ai_targetPos = THelper.getGroundPos(Game.Player.Character.Position).Around(200.0F) + Vector3.WorldUp * 25.0F
            piv2.ai_desiredPos = piv2.ai_targetPos
            UI.ShowSubtitle("Enemy created!")
            If fj IsNot Nothing AndAlso fj.bArmorEquipped Then
                jarvisSpeech(2)
            End If
        End If
    End Sub

    Private Sub makeAllyAI(spawnPos As Vector3, Optional ai_armor As TArmor = Nothing)
        If spawnPos = Vector3.Zero Then
            Dim lookopos As Vector3 = World.GetNextPositionOnStreet(Game.Player.Character.Position)
            spawnPos = lookopos.Around(200.0F) + Vector3.WorldUp * 200.0F
        End If
        Dim ped_ally As Ped = World.CreatePed(cr, spawnPos)
        If THelper.Exists(ped_ally) Then
            If ai_armor Is Nothing Then
                For Each av As TArmor In fx
                    ' The first pass only accepts ally armors that have parts. The second pass
                    ' accepts any ally armor.
                    If av.bCanBeAlly AndAlso av.armorParts.Count > 0 Then
                        ai_armor = av
                        If C20A0.NextDouble() < 0.25 OrElse fx.IndexOf(av) = fx.Count - 1 Then Exit For
                    End If
                Next
                If ai_armor Is Nothing Then
                    For Each av As TArmor In fx
                        If av.bCanBeAlly Then
                            ai_armor = av
                            If C20A0.NextDouble() < 0.25 OrElse fx.IndexOf(av) = fx.Count - 1 Then Exit For
                        End If
                    Next
                    If ai_armor Is Nothing Then ai_armor = fx(0)
                End If
            End If
            Dim piv2 As TIronMan = New TIronMan(ped_ally, ai_armor)
            piv2.ai_enemy = False
            piv2.toggleArmor(True, False, False)
            ed.Add(piv2)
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
        ' er is cleared even when no active camera exists.
        If Not eq Is Nothing AndAlso eq.IsActive Then
            World.RenderingCamera = Nothing
            eq.Destroy()
            eq = Nothing
        End If
        er = False
    End Sub

    Private Function getCamOffset() As Vector3
        ' Shifts the gameplay camera position sideways along the flight entity's right axis by et
        ' units. The result is then turned into an offset local to that entity.
        Dim offset As Vector3 = fj.flightEntity.GetOffsetFromWorldCoords(GameplayCamera.Position + Vector3.Normalize(fj.flightEntity.GetOffsetInWorldCoords(Vector3.RelativeRight) - fj.flightEntity.GetOffsetInWorldCoords(Vector3.Zero)) * CSng(et))
        ' et eases toward 1 when not attached at high speed, and toward 0 when attached. At 0.02
        ' per call, a full change takes 50 calls.
        If Not fj.bHighSpeedAttach Then
            If et < 1 Then
                et += 0.02
                If et > 1 Then et = 1
            End If
        Else
            If et > 0 Then
                et -= 0.02
                If et < 0 Then et = 0
            End If
        End If
        ' Moves the stored offset a quarter of the remaining distance on each call, which smooths
        ' the camera.
        es += (offset - es) * 0.25F
        Return es
    End Function

    Private Sub camTick()
        ' The scripted camera is kept only while head cam or look-behind is on, the armor is
        ' equipped and the player is alive. In every other case it is destroyed.
        If (er OrElse dw) AndAlso fj.bArmorEquipped AndAlso Game.Player.Character.IsAlive Then
            Dim objRotPos As Vector3
            If eq Is Nothing Then
                eq = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, fj.armor.camFOV)
                If Not eq Is Nothing Then
                    [Function].Call(CType(17526522486315440094UL, Hash), eq.Handle)
                    If er Then
                        eq.AttachTo(Game.Player.Character, 31086, fj.armor.camAttachOffset)
                    ElseIf dw Then
                        eq.AttachTo(Game.Player.Character, 0, fj.armor.camAttachOffset)
                    Else
                        eq.AttachTo(Game.Player.Character, 0, getCamOffset())
                    End If
                    World.RenderingCamera = eq
                End If
            End If
            If Not eq Is Nothing AndAlso eq.IsActive Then
                ' Unit vector from the player toward the gameplay camera. The look-behind branch
                ' below places the camera 3 units on the opposite side.
                objRotPos = Vector3.Normalize(GameplayCamera.Position - Game.Player.Character.Position)
                If er Then
                    eq.Rotation = GameplayCamera.Rotation
                ElseIf dw Then
                    eq.PointAt(Game.Player.Character)
                Else
                    eq.Rotation = GameplayCamera.Rotation
                End If

                ' In head cam on foot, the player's heading follows the camera yaw. This is
                ' skipped while getting up or ragdolling, so those animations are not overridden.
                If Not fj.bFlying AndAlso er AndAlso Not dw AndAlso Not Game.Player.Character.IsGettingUp AndAlso Not Game.Player.Character.IsRagdoll Then
                    Game.Player.Character.Heading = GameplayCamera.Rotation.Z
                End If

                If dw AndAlso Not er Then
                    eq.AttachTo(Game.Player.Character, 0, (objRotPos * -3.0F))
                ElseIf Not (er OrElse dw) Then
                    Dim vec As Vector3 = getCamOffset()
                    [Function].Call(Hash.ATTACH_CAM_TO_ENTITY, eq, Game.Player.Character, vec.X, vec.Y, vec.Z, True)
                Else
                    eq.AttachTo(Game.Player.Character, 31086, fj.armor.camAttachOffset)
                End If
            End If
        Else
            deactivateCam()
        End If
    End Sub

    Private Sub enableHeadCam()
        er = True
    End Sub

    Private Function getArmorEntity() As Entity
        ' With no armor parts, the player character is the entity that dispatched vehicles are
        ' aimed at.
        If fj.armor.armorParts.Count = 0 Then Return Game.Player.Character
        Return fj.armor.armorParts.Item(0).objPart
    End Function

    Private Sub onTick(sender As Object, e As EventArgs) Handles Me.Tick
        ' When fz fails, nothing below runs this tick: no menus, no AI and no player tick.
        If Not fz() Then
            Exit Sub
        Else
            fy()
        End If
        mMenu.menuTick()

        mArmorEdit.menuTick()
        If mArmorEdit.bMenuOn Then
            If mArmorEdit.selectedItem().name = "actualpart" Then
                UI.ShowSubtitle("Press Enter/Numpad5 to switch between actual armor parts", 100)
            ElseIf mArmorEdit.selectedItem().name = "offset_x" OrElse mArmorEdit.selectedItem().name = "offset_y" OrElse mArmorEdit.selectedItem().name = "offset_z" OrElse mArmorEdit.selectedItem().name = "rotation_x" OrElse mArmorEdit.selectedItem().name = "rotation_y" OrElse mArmorEdit.selectedItem().name = "rotation_z" Then
                UI.ShowSubtitle("Press Left/Right Numpad4/6 to change values, hold shift to change more", 100)
            End If
            drawSelectedPartIndicator()
        End If

        ' dq builds up dr each tick and resets after passing 1000. dr must stay well below the
        ' Short limit of 32767.
        dq += dr
        Dim isevery_sec As Boolean = dq > 1000
        If isevery_sec Then dq = 0

        THelper.avoidRagdollTick()

        camTick()
        If fj.bArmorEquipped Then
            Dim camViewMode As Integer = [Function].Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            ' Acts only when the view mode changes from the last recorded one. -1 means nothing
            ' has been recorded yet.
            If Not (B90AA = -1 OrElse camViewMode = B90AA) Then
                ' Switching to view mode 0 turns head cam off if it is on. Otherwise it turns head
                ' cam on and forces mode 2. Mode 2 is then recorded, so the forced change is not
                ' read as a new switch next tick.
                If camViewMode = 0 Then
                    If er Then
                        deactivateCam()
                    ElseIf camViewMode = 0 Then
                        enableHeadCam()
                        [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 2)
                        camViewMode = 2
                    End If
                End If
            End If
            B90AA = camViewMode

            Dim nwl_current As Integer = Game.Player.WantedLevel
            ' Reacts only to the edges of the wanted level. Losing it plays speech 0 and clears
            ' heavy enemies. Gaining it plays speech 2.
            If nwl_current = 0 AndAlso ep > 0 Then
                jarvisSpeech(0)
                THelper.clearHeavyEnemy(Game.Player.Character)
            ElseIf nwl_current > 0 AndAlso ep = 0 Then
                jarvisSpeech(2)
            End If
            ep = nwl_current

            THelper.copsWithRPGTick(dq, 4, 5)

            'handle attack button
            If Not fj.canLiftEnt() Then
                If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) Then fj.throwPickupEnt(fh)
            ElseIf fj.isUsingLampPole() Then
                If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) Then fj.lampPoleAttack()
            End If

            If (fj.armor.bHidePlayerChar) Then
                ' The alpha check makes the hiding run only while the character is still visible,
                ' not on every tick.
                If ([Function].Call(Of Integer)(Hash.GET_ENTITY_ALPHA, fj.user) > 0) Then
                    fj.user.IsVisible = False
                    [Function].Call(Hash.SET_ENTITY_ALPHA, fj.user, 0, 0)
                    fj.armor.keepPartsVisisble()
                End If
            End If

            ' Heavy dispatch starts at eg stars. It runs at most once per max(1000, eh) ms, and
            ' only while fewer than ef heavy cars exist.
            If Game.Player.WantedLevel >= eg Then
                If Now.Subtract(ee).TotalMilliseconds > System.Math.Max(1000, eh) Then
                    ee = Now
                    If THelper.getHeavyCarsList(Nothing).Count < ef Then
                        ' One roll picks the extra vehicle. Above eg stars: under 0.3 tank, under
                        ' 0.63 valkyrie, otherwise savage. At exactly eg stars: insurgent,
                        ' valkyrie or buzzard on the same bands. An insurgent is always sent as
                        ' well.
                        Dim tmp As Double = C20A0.NextDouble()
                        THelper.dispatchHeavyCar(Game.Player.Character, getArmorEntity(), THelper.HeavyCarType.insurgent, 100, 3000, 3000)
                        If Game.Player.WantedLevel > eg Then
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

        THelper.heavyCarsTick(dr)
        aiTick()

        ' The player's own tick runs only while the character can be controlled. If control is
        ' lost mid-flight, toggleFlight is called instead.
        If Not Game.Player.CanControlCharacter Then
            If fj.bFlying Then fj.toggleFlight(True)
        Else
            THelper.resetTimeOut()
            C4AA0()

            ' The laser target is refreshed from fh before imtick uses it.
            If fj.bLaserBeamInProgress Then fj.laserBeamTarget = fh
            fj.imtick()
        End If
    End Sub
End Class
