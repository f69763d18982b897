Imports System.IO
Imports System.Reflection
Imports GTA
Imports Xunit

' The rules the suit jobs rest on: what saveCfg writes loads back the same, and the editor's
' nudge steps and part wrap.
Public Class SuitRuleTests
    Inherits Game

    ''' <summary>
    ''' Reads the private vStoredArmorSets list of the first loaded script by reflection, which is
    ''' how these tests reach the loaded suits.
    ''' </summary>
    Private Function Suits() As IList
        Return CType(GetType(IronmanV).GetField("vStoredArmorSets", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Host.Scripts(0)), IList)
    End Function

    <Fact>
    Public Sub WhatSaveWritesLoadsBackTheSame()
        ' Writes mark1.ini with one [general], one [parts_1] and one [fx_1] section, using
        ' negative, fractional and boolean values. The trailing empty string ends the file with a
        ' line feed.
        File.WriteAllText("scripts/IronmanV Files/armors/mark1.ini", String.Join(vbLf, "[general]", "model=mp_m_freemode_01", "name=Test", "hotkey=F9",
            "bCanLiftEntities=0", "bStepSounds=0", "hand_R_Offset_x=0.125", "hand_R_Offset_y=-1.5", "hand_R_Offset_z=2", "bHidePlayerChar=1", "bCanBeEnemy=0", "bCanBeAlly=1",
            "[parts_1]", "name=Arm", "model=prop_arm", "boneID=57005", "pos_offset_x=0.001", "pos_offset_y=-0.2", "pos_offset_z=3", "rot_offset_x=45.5", "rot_offset_y=-90", "rot_offset_z=1",
            "bMGBase=1", "bMGBarrel=0", "bHammerDroneGun=1", "mgFXOffset_x=0.5", "mgFXOffset_y=0", "mgFXOffset_z=-0.5", "mgFXRotOffset_x=10", "mgFXRotOffset_y=20", "mgFXRotOffset_z=30",
            "[fx_1]", "name=Boot", "bEnabled=1", "boneID=14201", "fxSizeCoef=0.5", "fxName=muz_boot", "fxAsset=core", "bDisabledForHandBeam=1", "bDisabledForMeleeAttack=0",
            "pos_offset_x=0.1", "pos_offset_y=0", "pos_offset_z=-0.2", "rot_offset_x=0", "rot_offset_y=90", "rot_offset_z=0",
            "pos_offset_x_hs=0", "pos_offset_y_hs=0.3", "pos_offset_z_hs=0", "rot_offset_x_hs=15", "rot_offset_y_hs=0", "rot_offset_z_hs=0", ""))
        ' This Start loads the hand-written file. saveCfg then writes that suit back and the
        ' second Start loads what was written, so before and after are separated by exactly one
        ' save-and-load round.
        Start()
        Dim before As Object = Suits()(0)
        before.saveCfg()
        Start()
        Dim after As Object = Suits()(0)
        ' Each listed field is read by name on both objects, and vector fields compare by value.
        For Each name In {"sModel", "displayName", "hotkey", "bCanLiftEntities", "bStepSounds", "hand_R_Offset", "bHidePlayerChar", "bCanBeEnemy", "bCanBeAlly"}
            Assert.Equal(before.GetType().GetField(name).GetValue(before), after.GetType().GetField(name).GetValue(after))
        Next
        Dim p1 As Object = before.armorParts(0), p2 As Object = after.armorParts(0)
        For Each name In {"sName", "sModel", "destBoneId", "posOffset", "rotOffset", "bMGBase", "bMGBarrel", "bHammerDroneGun", "mgFXOffset", "mgFXRotOffset"}
            Assert.Equal(p1.GetType().GetField(name).GetValue(p1), p2.GetType().GetField(name).GetValue(p2))
        Next
        Dim f1 As Object = before.engineFXList(0), f2 As Object = after.engineFXList(0)
        For Each name In {"name", "bEnabled", "boneID", "fxSizeCoef", "fxName", "fxAsset", "bDisabledForHandBeam", "bDisabledForMeleeAttack", "offset", "rotation", "offsetHighSpeed", "rotationHighSpeed"}
            Assert.Equal(f1.GetType().GetField(name).GetValue(f1), f2.GetType().GetField(name).GetValue(f2))
        Next
        ' These spot checks tie the loaded values to the file. If a key were ignored, before and
        ' after would hold the same default and the loops alone would still pass.
        Assert.Equal(0.3F, f2.offsetHighSpeed.Y)
        Assert.Equal("Test", after.displayName)
        Assert.Equal(0.125F, after.hand_R_Offset.X)
        Assert.Equal(45.5F, p2.rotOffset.X)
        Assert.True(p2.bHammerDroneGun)
    End Sub

    <Fact>
    Public Sub NudgesStepByTwoThousandthsShiftDoublesCtrlHalvesRotationsTimesAHundredAndPartsWrap()
        OpenMenu()
        Run("key PageUp", "key PageUp", "down LControlKey", "key E", "up LControlKey", "key Down", "key Left")
        Assert.Contains("[Part: Chest (2)]", LastScreen())
        ' Two more Lefts go round to the same part. Return steps forward instead, wrapping from 2
        ' to 1.
        Run("key Left", "key Left")
        Assert.Contains("[Part: Chest (2)]", LastScreen())
        Run("key Return")
        Assert.Contains("[Part: Helmet (1)]", LastScreen())
        ' The helmet's Offset X starts at 0.05. Right adds 0.002, Shift doubles the step to 0.004
        ' and Ctrl halves it to 0.001 on NumPad4, giving 0.05 + 0.002 + 0.004 − 0.001 = 0.055.
        Run("key Down", "key Right", "down LShiftKey", "key NumPad6", "up LShiftKey", "down LControlKey", "key NumPad4", "up LControlKey")
        Assert.Contains("[Offset X: 0.055]", LastScreen())
        ' Three Downs reach Rotation X, which starts at 0. Rotations step 100 times more, so Left
        ' gives −0.2 and Shift+Left −0.4, −0.6 in all.
        Run("key Down", "key Down", "key Down", "key Left", "down LShiftKey", "key Left", "up LShiftKey")
        Assert.Contains("[Rotation X: -0.6]", LastScreen())
    End Sub
End Class
