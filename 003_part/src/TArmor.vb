' Holds one armor's settings and the props attached to its wearer, and writes those settings back
' to an INI file. Parts are first described by addArmorPart; their props are later kept visible by
' keepPartsVisisble and removed by hide. Both loops guard each part with its own Try, so one
' failing prop does not stop the rest. getModelHash, isModelLoaded and MustChangeModel all branch
' on whether sModel is empty, and fakeHash stands in for a model hash in that case. TEngineFX
' draws one engine effect per tick on a bone of its user, using either normal or high-speed
' placement. saveCfg writes the general keys, then one parts_N section per part and one fx_N
' section per effect, numbered from 1.
Imports GTA
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TArmor

        ''' <summary>
        ''' Read only when sModel is non-empty; its Hash and IsLoaded then stand for the armor's
        ''' model.
        ''' </summary>
        Private mmodel As Model
        Public sModel As String
        ''' <summary>
        ''' Returned by getModelHash in place of a real model hash when sModel is empty.
        ''' </summary>
        Public fakeHash As Integer

        Public displayName As String
        Public maxSpeed As Double
        Public maxHeight As Double
        ''' <summary>
        ''' Saved by saveCfg as the Keys enum name, so Keys.F5 is written as "F5".
        ''' </summary>
        Public hotkey As Keys
        Public maxHealth As Integer
        Public maxArmor As Integer
        Public bResetCompVariation As Boolean

        Public compVarList As List(Of Integer)
        Public metalFX As Boolean
        Public user As Ped
        Public handObject As Vehicle

        Public sHUDIcon As String
        Public camAttachOffset As Vector3
        Public camFOV As Single

        Public ignoreWater As Boolean

        ''' <summary>
        ''' Each entry is written to its own fx_N section by saveCfg.
        ''' </summary>
        Public engineFXList As List(Of TEngineFX)
        Public repulsorObject As Entity

        ''' <summary>
        ''' Saved as three separate keys, hand_R_Offset_x, _y and _z, in the general section.
        ''' </summary>
        Public hand_R_Offset As Vector3
        '-----
        Public armorParts As List(Of TArmorPart)

        '------------------------
        Public bHaveMachineGun As Boolean
        Public bHaveMinigunGun As Boolean
        Public bHaveHandRepGun As Boolean
        Public bHave2xHandRepGun As Boolean
        Public bHaveDartsGun As Boolean
        Public bHaveMissileGun As Boolean
        Public bHaveGrenadeGun As Boolean
        Public bHaveChestRepGun As Boolean
        Public bHaveHammerDroneGun As Boolean

        Public bCanBeEnemy As Boolean
        Public bCanBeAlly As Boolean

        Public bStepSounds As Boolean
        Public bCanLiftEntities As Boolean
        Public bHidePlayerChar As Boolean

        Public id As Integer
        Public fileName As String

        ''' <summary>
        ''' True when at least one part is listed; armorParts must already be created, because Count
        ''' is read directly.
        ''' </summary>
        Public Function isArmorParts() As Boolean
            Return (armorParts.Count > 0)
        End Function

        ''' <summary>
        ''' Only records where the prop should go: the model name, target bone, and position and
        ''' rotation offsets. No prop is created here, and objPart and sName are left unset.
        ''' </summary>
        Public Sub addArmorPart(pModel As String, idBone As Integer, pOffset As Vector3, rOffset As Vector3)
            Dim o As New TArmorPart
            o.sModel = pModel
            o.destBoneId = idBone
            o.posOffset = pOffset
            o.rotOffset = rOffset
            armorParts.Add(o)
        End Sub

        ''' <summary>
        ''' Removes every part prop that exists: it is detached from its bone first, then hidden,
        ''' then deleted. An exception for one part is swallowed so the loop goes on to the next,
        ''' and the objPart references stay in the list.
        ''' </summary>
        Public Sub hide()
            For Each ap In armorParts
                Try
                    If Exists(ap.objPart) Then
                        ap.objPart.Detach()
                        ap.objPart.IsVisible = False
                        ap.objPart.Delete()
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' An empty sModel (or Nothing, which VB compares equal to "") means the armor has no model
        ''' of its own, so fakeHash is returned instead of mmodel's hash.
        ''' </summary>
        Function getModelHash() As Integer
            If sModel = "" Then
                Return fakeHash
            Else
                Return mmodel.Hash
            End If
        End Function

        ''' <summary>
        ''' Counts as loaded at once when there is no model to load; otherwise it defers to
        ''' mmodel.IsLoaded. OrElse keeps mmodel from being read in the empty case.
        ''' </summary>
        Function isModelLoaded() As Boolean
            Return sModel = "" OrElse mmodel.IsLoaded
        End Function

        ''' <summary>
        ''' True exactly when a model name is set, the same test the two methods above use the other
        ''' way round.
        ''' </summary>
        Function MustChangeModel() As Boolean
            Return sModel <> ""
        End Function

        ''' <summary>
        ''' Forces each existing part prop visible and passes it, with False, to a native. Per-part
        ''' exceptions are swallowed as in hide, and parts whose prop does not exist are skipped
        ''' rather than recreated.
        ''' </summary>
        Public Sub keepPartsVisisble()
            For Each ap In armorParts
                Try
                    If Exists(ap.objPart) Then
                        ap.objPart.IsVisible = True
                        Native.Function.Call(&H295D82A8559F9150L, ap.objPart, False)
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Writes through CustomIniFile to fileName, so fileName must be set first. Booleans go
        ''' through WriteINIBool, while numbers and strings use WriteINI.
        ''' </summary>
        Sub saveCfg()
            Dim cmn As New CustomIniFile(fileName)
            cmn.WriteINI("model", "general", sModel)
            cmn.WriteINI("name", "general", displayName)
            cmn.WriteINI("hotkey", "general", hotkey.ToString)

            cmn.WriteINIBool("bCanLiftEntities", "general", bCanLiftEntities)

            cmn.WriteINIBool("bStepSounds", "general", bStepSounds)

            cmn.WriteINI("hand_R_Offset_x", "general", hand_R_Offset.X)
            cmn.WriteINI("hand_R_Offset_y", "general", hand_R_Offset.Y)
            cmn.WriteINI("hand_R_Offset_z", "general", hand_R_Offset.Z)

            '--
            For Each ap In armorParts
                ' The section number is the part's 1-based position found by IndexOf, so the third
                ' part in the list is written to parts_3.
                cmn.WriteINI("name", "parts_" & (armorParts.IndexOf(ap) + 1), ap.sName)
                cmn.WriteINI("model", "parts_" & (armorParts.IndexOf(ap) + 1), ap.sModel)
                cmn.WriteINI("boneID", "parts_" & (armorParts.IndexOf(ap) + 1), ap.destBoneId)
                cmn.WriteINI("pos_offset_x", "parts_" & (armorParts.IndexOf(ap) + 1), ap.posOffset.X)
                cmn.WriteINI("pos_offset_y", "parts_" & (armorParts.IndexOf(ap) + 1), ap.posOffset.Y)
                cmn.WriteINI("pos_offset_z", "parts_" & (armorParts.IndexOf(ap) + 1), ap.posOffset.Z)
                cmn.WriteINI("rot_offset_x", "parts_" & (armorParts.IndexOf(ap) + 1), ap.rotOffset.X)
                cmn.WriteINI("rot_offset_y", "parts_" & (armorParts.IndexOf(ap) + 1), ap.rotOffset.Y)
                cmn.WriteINI("rot_offset_z", "parts_" & (armorParts.IndexOf(ap) + 1), ap.rotOffset.Z)
                ' The per-part gun flags and the muzzle effect placement are stored in the same
                ' section as the mount data.
                cmn.WriteINIBool("bMGBase", "parts_" & (armorParts.IndexOf(ap) + 1), ap.bMGBase)
                cmn.WriteINIBool("bMGBarrel", "parts_" & (armorParts.IndexOf(ap) + 1), ap.bMGBarrel)
                cmn.WriteINIBool("bHammerDroneGun", "parts_" & (armorParts.IndexOf(ap) + 1), ap.bHammerDroneGun)

                cmn.WriteINI("mgFXOffset_x", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXOffset.X)
                cmn.WriteINI("mgFXOffset_y", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXOffset.Y)
                cmn.WriteINI("mgFXOffset_z", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXOffset.Z)
                cmn.WriteINI("mgFXRotOffset_x", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXRotOffset.X)
                cmn.WriteINI("mgFXRotOffset_y", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXRotOffset.Y)
                cmn.WriteINI("mgFXRotOffset_z", "parts_" & (armorParts.IndexOf(ap) + 1), ap.mgFXRotOffset.Z)
            Next

            cmn.WriteINIBool("bHidePlayerChar", "general", bHidePlayerChar)
            cmn.WriteINIBool("bCanBeEnemy", "general", bCanBeEnemy)
            cmn.WriteINIBool("bCanBeAlly", "general", bCanBeAlly)

            '------ FX effects----
            For Each efx In engineFXList
                ' Effects are numbered the same way as parts, from fx_1 upward, in engineFXList
                ' order.
                cmn.WriteINI("name", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.name)
                cmn.WriteINIBool("bEnabled", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.bEnabled)
                cmn.WriteINI("boneID", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.boneID)
                cmn.WriteINI("fxSizeCoef", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.fxSizeCoef)
                cmn.WriteINI("fxName", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.fxName)
                cmn.WriteINI("fxAsset", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.fxAsset)
                cmn.WriteINIBool("bDisabledForHandBeam", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.bDisabledForHandBeam)
                cmn.WriteINIBool("bDisabledForMeleeAttack", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.bDisabledForMeleeAttack)

                ' offset and rotation are saved under pos_offset and rot_offset keys, the same
                ' names used for parts; the high-speed pair adds an _hs suffix.
                cmn.WriteINI("pos_offset_x", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offset.X)
                cmn.WriteINI("pos_offset_y", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offset.Y)
                cmn.WriteINI("pos_offset_z", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offset.Z)
                cmn.WriteINI("rot_offset_x", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotation.X)
                cmn.WriteINI("rot_offset_y", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotation.Y)
                cmn.WriteINI("rot_offset_z", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotation.Z)

                cmn.WriteINI("pos_offset_x_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offsetHighSpeed.X)
                cmn.WriteINI("pos_offset_y_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offsetHighSpeed.Y)
                cmn.WriteINI("pos_offset_z_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.offsetHighSpeed.Z)
                cmn.WriteINI("rot_offset_x_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotationHighSpeed.X)
                cmn.WriteINI("rot_offset_y_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotationHighSpeed.Y)
                cmn.WriteINI("rot_offset_z_hs", "fx_" & (engineFXList.IndexOf(efx) + 1), efx.rotationHighSpeed.Z)
            Next
            '------------------------
        End Sub

        ''' <summary>
        ''' One engine effect bound to a ped bone; fxName and fxAsset keep the shown default names
        ''' until they are changed.
        ''' </summary>
        Public Class TEngineFX

            Public name As String = ""

            Public bEnabled As Boolean = False
            Public boneID As Integer = 0
            Public fxSizeCoef As Double = 1.0
            Public fxName As String = "muz_assault_rifle"
            Public fxAsset As String = "scr_fbi5a"
            Public offset As Vector3
            Public rotation As Vector3
            Public offsetHighSpeed As Vector3
            Public rotationHighSpeed As Vector3
            Public user As Ped = Nothing
            Public bDisabledForHandBeam As Boolean = False
            Public bDisabledForMeleeAttack As Boolean = False

            ''' <summary>
            ''' Only user and name are set here; every other field keeps its declared default until
            ''' it is configured.
            ''' </summary>
            Public Sub New(pUser As Ped, pName As String)
                user = pUser
                name = pName
            End Sub

            ''' <summary>
            ''' Does nothing when the effect is disabled for melee while a melee attack runs, or
            ''' disabled for the hand beam while a hand beam runs; the same test guards both speed
            ''' branches. Any exception is swallowed, so the caller's per-tick loop goes on.
            ''' </summary>
            Public Sub tick(pHighSpeed As Boolean, pMeleeAttackInProgress As Boolean, pHandRepInProgress As Boolean, pSize As Double)
                Try
                    If Not pHighSpeed Then
                        If (bDisabledForMeleeAttack AndAlso pMeleeAttackInProgress) OrElse (bDisabledForHandBeam AndAlso pHandRepInProgress) Then
                            '--------do nothing----------
                        Else
                            ' The particle scale multiplies the effect's own coefficient by the
                            ' caller's size, so fxSizeCoef 1.5 and pSize 2 give 3.0.
                            ptfx_triggerOnPedBone(user, boneID, fxName, fxAsset, offset, rotation, fxSizeCoef * pSize)
                            ' A second native is called at the bone position plus offset. Its last
                            ' two arguments scale with fxSizeCoef alone, so the same 1.5 gives 0.3
                            ' and 15.0 whatever pSize is.
                            Dim loc = user.GetBoneCoord(boneID, offset)
                            Native.Function.Call(&HF2A1B2771A01DBD4L, loc.X, loc.Y, loc.Z, 255, 225, 200, 0.2 * fxSizeCoef, 10.0R * fxSizeCoef)
                        End If
                    Else
                        If (bDisabledForMeleeAttack AndAlso pMeleeAttackInProgress) OrElse (bDisabledForHandBeam AndAlso pHandRepInProgress) Then
                            '--------do nothing----------
                        Else
                            ' At high speed the alternative offset and rotation are used, and the
                            ' second native call is not made.
                            ptfx_triggerOnPedBone(user, boneID, fxName, fxAsset, offsetHighSpeed, rotationHighSpeed, fxSizeCoef * pSize)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End Sub

        End Class

        Partial Public Class TArmorPart
            ''' <summary>
            ''' Saved by saveCfg, but addArmorPart does not set it.
            ''' </summary>
            Public sName As String
            Public sModel As String
            Public mModel As Model
            ''' <summary>
            ''' Prop created from mModel; hide and keepPartsVisisble act on it only while it exists.
            ''' </summary>
            Public objPart As Prop
            Public posOffset As Vector3
            Public rotOffset As Vector3
            Public destBoneId As Integer
            Public user As Ped

            ''' <summary>
            ''' These flags and the two mgFX vectors are saved per part in its parts_N section.
            ''' </summary>
            Public bMGBase As Boolean
            Public bMGBarrel As Boolean
            Public bHammerDroneGun As Boolean
            Public mgFXOffset As Vector3
            Public mgFXRotOffset As Vector3
        End Class

    End Class

End Class
