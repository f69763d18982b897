' Flies launched darts and missiles each tick and describes a suit: its attached armor props, its
' engine effects and how the suit is saved to an INI file. launch sets the start direction, sound
' and particle trail. tick then re-aims the projectile at its target every call and ends the
' flight on a hit, a timeout or a collision. Darts finish through explode with a bullet and ped
' damage, missiles with an owned explosion. Any exception inside tick sends control to one cleanup
' path, which removes the missile from the shared missileList and its entry from lockedTargets.
' TSuit keeps ordered lists of armor parts and engine effects, which saveCfg writes as numbered
' sections.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

    Partial Private Class TWeapons

        Partial Public Class TMissile
            Public missile As Prop
            Public user As Ped
            ''' <summary>
            ''' When this no longer exists, tick aims one unit ahead of the missile's own facing, so
            ''' it flies straight on, and the hit test is skipped.
            ''' </summary>
            Public target As Entity
            ''' <summary>
            ''' Recomputed on every launched tick from a ped bone (a different bone id for darts) or
            ''' from the entity's position.
            ''' </summary>
            Public targetVec As Vector3
            ''' <summary>
            ''' Set by launch and cleared by tick's cleanup. While False, tick only hides the prop
            ''' from time to time.
            ''' </summary>
            Public bLaunched As Boolean
            Private launchTime As DateTime
            Private bResetCollisionRecords As Boolean
            ''' <summary>
            ''' Multiplies direction to give velocity. direction is not renormalised after blending,
            ''' so the real speed drops while the missile turns.
            ''' </summary>
            Private speed As Double
            Private missileType As TMissileType
            Private direction As Vector3
            Private targetDir As Vector3
            Private fxHandle As Integer
            Private soundID As Integer
            ''' <summary>
            ''' Grows by IronmanV.tickInterval on each call and goes back to 0 once it is above
            ''' 1000.
            ''' </summary>
            Private tickCounter As Integer
            ''' <summary>
            ''' Blend fraction toward targetDir. launch resets it to 0 and tick raises it by 0.025
            ''' per call until it reaches 1, which takes about 40 ticks.
            ''' </summary>
            Private steering As Double

            ''' <summary>
            ''' Runs once per script tick. The three Throw statements are exits only: each one jumps
            ''' to the Catch block, which retires the missile. Any other error from a native call
            ''' ends the flight in the same way.
            ''' </summary>
            Public Sub tick()
                ' Once the counter passes 1000 it restarts at 0, so it stays small and keeps the
                ' Mod 100 test at the bottom of this method working.
                tickCounter = tickCounter + IronmanV.tickInterval
                If tickCounter > 1000 Then tickCounter = 0

                If bLaunched Then
                    Try
                        ' Picks the aim point again on each tick so that a moving target is
                        ' followed.
                        If Exists(target) Then
                            If isPed(target) Then
                                If missileType = TMissileType.dart Then
                                    targetVec = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, target, 31086, 0, 0, 0)
                                Else
                                    targetVec = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, target, 23553, 0, 0, 0)
                                End If
                            Else
                                targetVec = target.Position
                            End If
                        Else
                            ' The mesh faces 90 degrees off its flight heading, which is why 90 is
                            ' added when rotation is set below. Taking 90 away here gets the
                            ' heading back, so the aim point is one unit straight ahead.
                            Dim missileRot As Vector3 = missile.Rotation
                            missileRot.Z = missileRot.Z - 90
                            targetVec = missile.Position + RotationToDirection(missileRot)
                        End If

                        ' Two points sit 0.25 units behind and ahead of the aim point along the
                        ' flight direction. While approaching, the point behind is nearer (1 unit
                        ' short: 0.75 against 1.25). Once the missile passes the aim point the
                        ' order flips, which counts as a hit on a live target, as does coming within 0.5 units.
                        Dim distBehind As Double = missile.Position.DistanceTo(targetVec - direction * 0.25F)
                        Dim distAhead As Double = missile.Position.DistanceTo(targetVec + direction * 0.25F)
                        ' On this path targetDir still holds the value from the previous tick,
                        ' because it is updated only below.
                        If Exists(target) AndAlso (distBehind > distAhead OrElse distBehind < 0.5) Then
                            explode(missile.Position, targetDir, False)
                            ' The message text only labels the reason. The Catch block does the
                            ' same cleanup for every exception.
                            Throw New Exception("dart_ahead")
                        End If

                        ' Unit vector from the missile to this tick's aim point.
                        targetDir = Vector3.Normalize(targetVec - missile.Position)
                        If missileType = TMissileType.dart Then
                            ' The direction moves a fraction 'steering' of the way toward the
                            ' target. Darts use double the fraction, at most the whole way to
                            ' targetDir.
                            direction += (targetDir - direction) * CSng(System.Math.Min(1.0, steering * 2.0))
                        Else
                            ' Example: with direction (1,0,0), targetDir (0,1,0) and steering 0.5,
                            ' the result is (0.5,0.5,0), whose length is about 0.71, so the
                            ' velocity below is about 71% of speed.
                            direction += (targetDir - direction) * CSng(steering)
                        End If
                        ' On the first tick after launch steering is 0, so the missile keeps its
                        ' launch direction and only then starts to turn.
                        If steering < 1 Then steering += 0.025

                        Dim newRot As Vector3 = directionToRotation(direction, 0)
                        ' Adds back the 90 degree mesh offset that the no-target branch above
                        ' takes away.
                        newRot.Z = newRot.Z + 90
                        missile.Rotation = newRot
                        missile.Velocity = direction * CSng(speed)

                        Dim elapsed As Double = Now.Subtract(launchTime).TotalMilliseconds
                        ' For the first 200 ms neither the timeout nor the collision test runs.
                        If elapsed > 200 Then
                            ' Example: if getTimeCoef returns 1, the flight ends after 2 seconds.
                            ' With bTimeout True a dart does nothing, while a missile still
                            ' explodes.
                            If elapsed > 2000 * getTimeCoef() Then
                                explode(missile.Position, direction, True)
                                Throw New Exception("timeout")
                            End If
                            If bResetCollisionRecords Then
                                bResetCollisionRecords = False
                                [Function].Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, missile, False)
                                [Function].Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, missile, True)
                            End If
                            ' A collision after the first 200 ms counts as an impact at the
                            ' missile's current position.
                            If [Function].Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, missile) Then
                                explode(missile.Position, direction, False)
                                Throw New Exception("done")
                            End If
                        End If

                    Catch ex As Exception
                        ' Reached on every exit from the block above, whether from a deliberate
                        ' Throw or from a failing call.
                        bLaunched = False
                        TWeapons.missileList.Remove(Me)
                        ' Frees the sound id that launch took for the flight loop.
                        releaseSoundID(soundID, True)
                        If fxHandle > -1 Then ptfx_stop(fxHandle)
                        ' Errors are swallowed here, so the lockedTargets cleanup below always
                        ' runs.
                        Try
                            missile.IsVisible = False
                            missile.Detach()
                            missile.MarkAsNoLongerNeeded()
                            ' After the prop is released it is also moved to the world origin, out
                            ' of sight.
                            missile.Position = Vector3.Zero
                        Catch
                        End Try
                        ' Walks backwards and removes only the last entry whose target matches.
                        ' Other entries for the same target stay in the list.
                        For i As Short = CShort(IronmanV.lockedTargets.Count - 1) To 0 Step -1
                            If IronmanV.lockedTargets(i).target = target Then
                                IronmanV.lockedTargets.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End Try
                Else
                    ' While the missile is not launched it is hidden on ticks where the counter is
                    ' a multiple of 100, including the tick where it restarts at 0.
                    If tickCounter Mod 100 = 0 Then missile.IsVisible = False
                End If
            End Sub

            ''' <summary>
            ''' Applies the effect of the hit. A dart that timed out does nothing at all. A dart
            ''' that hit fires a bullet through the target and damages it. A missile always makes an
            ''' owned explosion at pPos.
            ''' </summary>
            Private Sub explode(pPos As Vector3, pDir As Vector3, Optional bTimeout As Boolean = False)
                Dim hitPos As Vector3 = pPos
                If missileType = TMissileType.dart Then
                    If Not bTimeout Then
                        Try
                            ' If the target is a ped, the bullet goes through its head bone; if
                            ' that lookup fails, the missile's position is used.
                            If Exists(target) AndAlso isPed(target) Then
                                hitPos = DirectCast(target, Ped).GetBoneCoord(Bone.SKEL_Head)
                            End If
                        Catch
                        End Try
                        ' The bullet runs from one pDir length before hitPos to one after it, so
                        ' it crosses the aim point along the flight direction.
                        Dim fromPos As Vector3 = hitPos - pDir
                        Dim toPos As Vector3 = hitPos + pDir
                        ' Fired with 150 damage and speed 100, using the dart weapon hash and
                        ' owned by user, so the game treats user as the shooter.
                        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, fromPos.X, fromPos.Y, fromPos.Z, toPos.X, toPos.Y, toPos.Z, 150, 1, IronmanV.dartWeaponHash, user, 1, 1, 100.0)
                        If Exists(target) Then
                            playSoundFromEntity(-1, "Architect_Fall", target, "FBI_HEIST_SOUNDSET")
                            ' Extra damage applied through the script's own helper, on top of the
                            ' bullet.
                            damagePed(DirectCast(target, Ped), 100, 1)
                        End If
                    End If
                Else
                    ' Owned by user, with radius 5 and camera shake 0.1.
                    World.AddOwnedExplosion(user, hitPos, ExplosionType.Car, 5.0F, 0.1F)
                End If
            End Sub

            ''' <summary>
            ''' Must run before tick can steer, because direction and launchTime are only set here.
            ''' </summary>
            Public Sub launch()
                ' Shared across all missiles and updated on every launch.
                TWeapons.lastLaunchTime = Now
                bLaunched = True
                missile.Detach()
                ' With gravity off, the path comes only from the velocity that tick sets.
                [Function].Call(Hash.SET_ENTITY_HAS_GRAVITY, missile, False)
                setCollision(missile, True, True)
                missile.IsVisible = True
                launchTime = Now
                steering = 0
                playSoundFromEntity(-1, "ARM_WRESTLING_ARM_IMPACT_MASTER", missile, "")
                If missileType = TMissileType.missile Then
                    ' The flight loop takes a sound id so that cleanup can stop it later. The
                    ' dart's sounds below are one-shots that use id -1.
                    playSoundFromEntity(getSoundID(soundID), "SPL_RPG_DIST_FLIGHT_MASTER", missile, "")
                    fxHandle = ptfx_startOnEntity(missile, "scr_ex2_rpg_trail", "scr_exile2", New Vector3(0.56F, 0, 0), New Vector3(0, 0, -90), 0.85)
                Else
                    playSoundFromEntity(-1, "Ride_Stop", missile, "DLC_IND_ROLLERCOASTER_SOUNDS")
                    fxHandle = ptfx_startOnEntity(missile, "scr_bio_cutter_flame", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 3.0)
                End If
                ' The start heading is the user's yaw plus 15 degrees. For the player, the pitch
                ' is 0.7 times the camera pitch; for example, a camera pitch of -20 gives a launch
                ' pitch of -14.
                Dim launchRot As Vector3 = user.Rotation
                launchRot.Z = launchRot.Z + 15
                If user = Game.Player.Character Then
                    launchRot.X = CSng(GameplayCamera.Rotation.X * 0.7)
                End If
                direction = RotationToDirection(launchRot)
            End Sub

            Enum TMissileType
                dart
                missile
            End Enum
        End Class
    End Class

    ''' <summary>
    ''' Holds one suit's settings and the props and effects attached to its wearer. saveCfg writes
    ''' these fields to the file at fileName.
    ''' </summary>
    Private Class TSuit

#Region "Classes"

        ''' <summary>
        ''' A prop attached to a ped bone at fixed offsets. The prop in objPart has to exist before
        ''' attach is called.
        ''' </summary>
        Class TArmorPart
            Public sName As String = ""
            Public sModel As String
            Public mModel As Model
            Public objPart As Prop = Nothing
            Public posOffset As Vector3
            Public rotOffset As Vector3
            Public destBoneId As Integer
            Public user As Ped = Nothing
            Public bMGBase As Boolean = False
            Public bMGBarrel As Boolean = False
            Public mgFXOffset As Vector3
            Public mgFXRotOffset As Vector3

            ''' <summary>
            ''' Looks up the bone index of destBoneId on the given ped, attaches the prop there with
            ''' the stored offsets, then unfreezes it so it moves with the ped.
            ''' </summary>
            Public Sub attach(pUser As Ped)
                user = pUser
                attachEntToEnt(
                               objPart, user, 0, getPedBoneIndex(user, destBoneId),
                               New Vector3(posOffset.X, posOffset.Y, posOffset.Z), New Vector3(rotOffset.X, rotOffset.Y, rotOffset.Z), False, False, False, False, True
                              )
                [Function].Call(Hash.FREEZE_ENTITY_POSITION, objPart, False)
            End Sub
        End Class

        ''' <summary>
        ''' A particle effect on a ped bone. Its offsets and rotations for normal flight and for
        ''' high speed are stored separately.
        ''' </summary>
        Class TEngineFX
            Public name As String = ""
            Public bEnabled As Boolean = False
            Public boneID As Integer = 0
            Public fxSizeCoef As Double = 1
            Public fxName As String = "muz_assault_rifle"
            Public fxAsset As String = "scr_fbi5a"
            Public offset As Vector3
            Public rotation As Vector3
            Public offsetHighSpeed As Vector3
            Public rotationHighSpeed As Vector3
            Public user As Ped = Nothing
            Public bDisabledForHandBeam As Boolean = False
            Public bDisabledForMeleeAttack As Boolean = False

            Sub New(pUser As Ped, pName As String)
                user = pUser
                name = pName
            End Sub

            ''' <summary>
            ''' Triggers the effect once per call. At normal speed it also draws a light. Any error
            ''' is swallowed, so a bad bone or asset only skips that tick.
            ''' </summary>
            Public Sub tick(pHighSpeed As Boolean, pMeleeAttackInProgress As Boolean, pHandRepInProgress As Boolean, pSize As Double)
                Try
                    If Not pHighSpeed Then
                        ' Each disable flag counts only while its action is running. For example,
                        ' with bDisabledForMeleeAttack set, the effect is suppressed only while
                        ' pMeleeAttackInProgress is True.
                        If (Not bDisabledForMeleeAttack OrElse (bDisabledForMeleeAttack AndAlso Not pMeleeAttackInProgress)) AndAlso
                           (Not bDisabledForHandBeam OrElse (bDisabledForHandBeam AndAlso Not pHandRepInProgress)) Then
                            ptfx_triggerOnPedBone(user, boneID, fxName, fxAsset, offset, rotation, fxSizeCoef * pSize)
                            Dim fxCoord As Vector3 = user.GetBoneCoord(boneID, offset)
                            ' Both light values scale with fxSizeCoef: a coefficient of 1.5 gives
                            ' 0.3 and 15.
                            [Function].Call(Hash.DRAW_LIGHT_WITH_RANGE, fxCoord.X, fxCoord.Y, fxCoord.Z, 255, 225, 200, 0.2 * fxSizeCoef, 10.0 * fxSizeCoef)
                        End If
                    Else
                        ' The high speed branch uses the high speed offsets and draws no light.
                        If (Not bDisabledForMeleeAttack OrElse (bDisabledForMeleeAttack AndAlso Not pMeleeAttackInProgress)) AndAlso
                           (Not bDisabledForHandBeam OrElse (bDisabledForHandBeam AndAlso Not pHandRepInProgress)) Then
                            ptfx_triggerOnPedBone(user, boneID, fxName, fxAsset, offsetHighSpeed, rotationHighSpeed, fxSizeCoef * pSize)
                        End If
                    End If

                Catch

                End Try
            End Sub
        End Class

#End Region

#Region "Variables"
        Private pedModel As Model
        ''' <summary>
        ''' When empty, the suit keeps the ped's current model, and the three model methods below
        ''' depend on that.
        ''' </summary>
        Private sModelName As String = ""

#End Region

#Region "Properties"
        ''' <summary>
        ''' Returned by getModelHash when no model name is set.
        ''' </summary>
        Public fakeHash As Integer
        Public displayName As String
        Public maxSpeed As Double
        Public maxHeight As Double
        Public hotkey As Keys
        Public maxHealth As Integer
        Public maxArmor As Integer
        Public bResetCompVariation As Boolean
        Public compVarList As List(Of Integer)
        Public metalFX As Boolean
        Public user As Ped
        Public handObject As Vehicle
        Public bHaveMinigun As Boolean
        Public sHUDIcon As String
        Public camAttachOffset As Vector3
        Public camFOV As Single
        Public ignoreWater As Boolean
        Public engineFXList As List(Of TEngineFX)
        Public repulsorObject As Entity
        Public hand_R_Offset As Vector3
        Public armorParts As List(Of TArmorPart)
        Public bStepSounds As Boolean
        Public bCanLiftEntities As Boolean
        Public bHidePlayerChar As Boolean

#End Region

        Public id As Integer
        Public fileName As String

        Public Function isArmorParts() As Boolean
            Return armorParts.Count > 0
        End Function

        ''' <summary>
        ''' Sets only the model, bone and offsets. The name stays empty, both machine gun flags stay
        ''' False, and objPart stays Nothing until it is created elsewhere.
        ''' </summary>
        Public Sub addArmorPart(pModel As String, idBone As Integer, pOffset As Vector3, rOffset As Vector3)
            Dim tmpPart As New TArmorPart
            tmpPart.sModel = pModel
            tmpPart.destBoneId = idBone
            tmpPart.posOffset = pOffset
            tmpPart.rotOffset = rOffset
            armorParts.Add(tmpPart)
        End Sub

        ''' <summary>
        ''' Detaches, hides and deletes each part that still exists. Each part has its own Try, so a
        ''' failure on one part does not stop the rest.
        ''' </summary>
        Public Sub hide()
            For Each p As TArmorPart In armorParts
                Try
                    If Exists(p.objPart) Then
                        p.objPart.Detach()
                        p.objPart.IsVisible = False
                        p.objPart.Delete()
                    End If
                Catch
                End Try
            Next
        End Sub

        Public Function getModelHash() As Integer
            If sModelName = "" Then
                Return fakeHash
            End If
            Return pedModel.Hash
        End Function

        ''' <summary>
        ''' True when no model is needed, otherwise true only once pedModel has loaded.
        ''' </summary>
        Public Function isModelLoaded() As Boolean
            Return Not (sModelName <> "" AndAlso Not pedModel.IsLoaded)
        End Function

        Public Function MustChangeModel() As Boolean
            Return sModelName <> ""
        End Function

        ''' <summary>
        ''' Makes each existing part visible again and unfreezes it.
        ''' </summary>
        Public Sub keepPartsVisisble()
            For Each p As TArmorPart In armorParts
                Try
                    If Exists(p.objPart) Then
                        p.objPart.IsVisible = True
                        [Function].Call(Hash.FREEZE_ENTITY_POSITION, p.objPart, False)
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Writes the general keys, then one section per armor part and one per engine effect,
        ''' numbered from 1 in list order.
        ''' </summary>
        Public Sub saveCfg()
            Dim f As New CustomIniFile(fileName)
            f.WriteINI("model", "general", sModelName)
            f.WriteINI("name", "general", displayName)
            f.WriteINI("hotkey", "general", hotkey.ToString)
            f.WriteINIBool("bCanLiftEntities", "general", bCanLiftEntities)
            f.WriteINIBool("bStepSounds", "general", bStepSounds)
            f.WriteINI("hand_R_Offset_x", "general", hand_R_Offset.X)
            f.WriteINI("hand_R_Offset_y", "general", hand_R_Offset.Y)
            f.WriteINI("hand_R_Offset_z", "general", hand_R_Offset.Z)

            For Each p As TArmorPart In armorParts
                ' Example: the third armor part in the list is written to section "parts_3".
                f.WriteINI("name", "parts_" & (armorParts.IndexOf(p) + 1), p.sName)
                f.WriteINI("model", "parts_" & (armorParts.IndexOf(p) + 1), p.sModel)
                f.WriteINI("boneID", "parts_" & (armorParts.IndexOf(p) + 1), p.destBoneId)
                f.WriteINI("pos_offset_x", "parts_" & (armorParts.IndexOf(p) + 1), p.posOffset.X)
                f.WriteINI("pos_offset_y", "parts_" & (armorParts.IndexOf(p) + 1), p.posOffset.Y)
                f.WriteINI("pos_offset_z", "parts_" & (armorParts.IndexOf(p) + 1), p.posOffset.Z)
                f.WriteINI("rot_offset_x", "parts_" & (armorParts.IndexOf(p) + 1), p.rotOffset.X)
                f.WriteINI("rot_offset_y", "parts_" & (armorParts.IndexOf(p) + 1), p.rotOffset.Y)
                f.WriteINI("rot_offset_z", "parts_" & (armorParts.IndexOf(p) + 1), p.rotOffset.Z)
                f.WriteINIBool("bMGBase", "parts_" & (armorParts.IndexOf(p) + 1), p.bMGBase)
                f.WriteINIBool("bMGBarrel", "parts_" & (armorParts.IndexOf(p) + 1), p.bMGBarrel)
                f.WriteINI("mgFXOffset_x", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXOffset.X)
                f.WriteINI("mgFXOffset_y", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXOffset.Y)
                f.WriteINI("mgFXOffset_z", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXOffset.Z)
                f.WriteINI("mgFXRotOffset_x", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXRotOffset.X)
                f.WriteINI("mgFXRotOffset_y", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXRotOffset.Y)
                f.WriteINI("mgFXRotOffset_z", "parts_" & (armorParts.IndexOf(p) + 1), p.mgFXRotOffset.Z)
            Next
            ' Belongs to the general section, so its place after the part loop does not change the
            ' file's layout.
            f.WriteINIBool("bHidePlayerChar", "general", bHidePlayerChar)

            For Each p As TEngineFX In engineFXList
                ' Effects use the same numbering as parts, in sections "fx_1", "fx_2" and so on.
                f.WriteINI("name", "fx_" & (engineFXList.IndexOf(p) + 1), p.name)
                f.WriteINIBool("bEnabled", "fx_" & (engineFXList.IndexOf(p) + 1), p.bEnabled)
                f.WriteINI("boneID", "fx_" & (engineFXList.IndexOf(p) + 1), p.boneID)
                f.WriteINI("fxSizeCoef", "fx_" & (engineFXList.IndexOf(p) + 1), p.fxSizeCoef)
                f.WriteINI("fxName", "fx_" & (engineFXList.IndexOf(p) + 1), p.fxName)
                f.WriteINI("fxAsset", "fx_" & (engineFXList.IndexOf(p) + 1), p.fxAsset)
                f.WriteINIBool("bDisabledForHandBeam", "fx_" & (engineFXList.IndexOf(p) + 1), p.bDisabledForHandBeam)
                f.WriteINIBool("bDisabledForMeleeAttack", "fx_" & (engineFXList.IndexOf(p) + 1), p.bDisabledForMeleeAttack)
                f.WriteINI("pos_offset_x", "fx_" & (engineFXList.IndexOf(p) + 1), p.offset.X)
                f.WriteINI("pos_offset_y", "fx_" & (engineFXList.IndexOf(p) + 1), p.offset.Y)
                f.WriteINI("pos_offset_z", "fx_" & (engineFXList.IndexOf(p) + 1), p.offset.Z)
                f.WriteINI("rot_offset_x", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotation.X)
                f.WriteINI("rot_offset_y", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotation.Y)
                f.WriteINI("rot_offset_z", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotation.Z)
                f.WriteINI("pos_offset_x_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.offsetHighSpeed.X)
                f.WriteINI("pos_offset_y_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.offsetHighSpeed.Y)
                f.WriteINI("pos_offset_z_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.offsetHighSpeed.Z)
                f.WriteINI("rot_offset_x_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotationHighSpeed.X)
                f.WriteINI("rot_offset_y_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotationHighSpeed.Y)
                f.WriteINI("rot_offset_z_hs", "fx_" & (engineFXList.IndexOf(p) + 1), p.rotationHighSpeed.Z)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Each mode has a fixed numeric value from 0 to 5, so converting to or from Integer uses these
    ''' numbers.
    ''' </summary>
    Enum TGunMode
        machineGun = 0
        darts = 1
        missiles = 2
        handRep = 3
        handRep2x = 4
        chestRep = 5
    End Enum

End Class
