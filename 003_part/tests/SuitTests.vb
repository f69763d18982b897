Imports System.IO
Imports System.Reflection
Imports GTA
Imports Xunit

' Suits are loaded, worn, swapped, edited and saved; the keys that work while one is worn.
Public Class SuitTests
    Inherits Game

    <Fact>
    Public Sub ChoosingASuitWearsItSwapsItAndTakesItOff()
        OpenMenu()
        ' Two PageUps from the top wrap to Mark I. Return wears it, and the tick attaches its
        ' helmet and chest at their bones.
        Run("key PageUp", "key PageUp", "key Return", "tick")
        Dim text As String = Output.ToString()
        Assert.Contains("(prop_mk1_helmet) attached to ped #1 (player_zero) at bone 31086 offset (0.05, 0, 0) rotation (0, 90, 180)", text)
        Assert.Contains("(prop_mk1_chest) attached to ped #1 (player_zero) at bone 24818 offset (0, 0.02, 0) rotation (0, 0, 0)", text)
        ' Wearing still goes ahead with the licence refused; a notification is the only sign of
        ' it.
        Assert.Contains("[notification] Ironman V v1.5.1 mod is not activated, use link from readme.txt to do it...", text)
        Assert.True(Suit().bArmorEquipped)
        ' The next entry, Mark II, replaces the worn suit: Mark I's chest is deleted and Mark II's
        ' helmet is attached.
        Run("key Down", "key Return", "tick")
        Assert.Contains("(prop_mk1_chest) deleted", Output.ToString())
        Assert.Contains("(prop_mk2_helmet) attached to ped #1 (player_zero) at bone 31086", Output.ToString())
        ' PageDown from Mark II wraps to Unequip armor, and NumPad2 moves to the second entry,
        ' whose Return attaches the welding mask.
        Run("key PageDown", "key NumPad2", "key Return", "tick")
        Assert.Contains("(prop_welding_mask_01) attached to ped #1 (player_zero) at bone 31086", Output.ToString())
        ' Up returns to Unequip armor, whose Return removes the Mark II helmet and clears
        ' bArmorEquipped.
        Run("key Up", "key Return", "tick")
        Assert.Contains("(prop_mk2_helmet) deleted", Output.ToString())
        Assert.False(Suit().bArmorEquipped)
    End Sub

    <Fact>
    Public Sub TheSuitHotkeyWithCtrlWearsThatSuit()
        ' After the 550 ms wait a bare F7 leaves the suit off, while Wear("F7") puts on Mark II.
        Run("sleep 550", "key F7", "tick")
        Assert.False(Suit().bArmorEquipped)
        Wear("F7")
        Assert.True(Suit().bArmorEquipped)
        Assert.Equal("Mark II", Suit().armor.displayName)
    End Sub

    <Fact>
    Public Sub TheEditorChangesNameAndPartOffsetsAndSaveKeepsThemAfterARestart()
        OpenMenu()
        Run("key PageUp", "key PageUp", "down LControlKey", "key E", "up LControlKey")
        ' The editor screen ends with the selected name entry, the editor title and the marker
        ' placed at the helmet's offset.
        Assert.EndsWith("| [Name: Mark I] | [Armor editor] | marker at (0.05, 0, 0)", LastScreen())
        ' Two names are entered, a blank one and then Mark One, with 550 ms between inputs. After
        ' the restart the saved name is Mark One.
        Run("input   ", "key Return", "sleep 550", "input Mark One", "key Return", "sleep 550", "key Down", "key Return")
        Assert.Contains("[Part: Chest (2)]", LastScreen())
        ' The comma-and-letter entry is followed by 0.25, after which the chest is reattached with
        ' 0.25 as its X offset.
        Run("key Down", "input 0,25x", "key Return", "sleep 550", "input 0.25", "key Return", "sleep 550")
        Assert.Contains("[Offset X: 0.25]", LastScreen())
        Assert.Contains("(prop_mk1_chest) attached to ped #1 (player_zero) at bone 24818 offset (0.25, 0.02, 0)", Output.ToString())
        ' Three Ups from Offset X reach the entry whose Return saves. The restart and reopening
        ' show that the name and offset were written to the file.
        Run("key Up", "key Up", "key Up", "key Return", "tick")
        Start()
        OpenMenu()
        Run("key PageUp", "key PageUp", "down LControlKey", "key E", "up LControlKey", "key Down", "key Return")
        Assert.Contains("Name: Mark One | Offset X: 0.25 | Offset Y: 0.02", LastScreen())
    End Sub

    <Fact>
    Public Sub ASuitWithoutPartsCannotBeEdited()
        ' mark0.ini holds only a name, so Bare has no parts; it sits three PageUps from the top.
        File.WriteAllText("scripts/IronmanV Files/armors/mark0.ini", "[general]" & vbLf & "name=Bare" & vbLf)
        Start()
        OpenMenu()
        ' Return and Right on the part line each give the same subtitle, two in all, and the
        ' script keeps running.
        Run("key PageUp", "key PageUp", "key PageUp", "down LControlKey", "key E", "up LControlKey", "key Down", "key Return", "key Right", "tick")
        Assert.Contains("[subtitle] This armor don't have parts to be edited." & Environment.NewLine & "[subtitle] This armor don't have parts to be edited.", Output.ToString())
        Assert.DoesNotContain("stopped", Output.ToString())
    End Sub

    <Fact>
    Public Sub GunModeNightVisionAndLaserPowerKeysWorkWhileSuited()
        Wear("F6")
        Run("key D2", "tick")
        Assert.Equal(1, CInt(Suit().getGunModeID()))
        Run("key D3", "key I", "key E", "tick")
        Assert.Equal(2, CInt(Suit().getGunModeID()))
        Assert.Contains("[native] SET_NIGHTVISION(1)", Output.ToString())
        ' The suit's tick applies the mode again, not only the key.
        Run("tick 100")
        Assert.True(Host.Natives.Where(Function(n) n = "SET_NIGHTVISION(1)").Count() > 1)
        ' E steps the beam power that the beam reads: its lights (DRAW_LIGHT_WITH_RANGE) reach 10
        ' times the power. The beam is started behind the licence gate, so it is drawn here directly.
        Suit().laserBeam(New GTA.Math.Vector3(0, 10, 0))
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("0xF2A1B2771A01DBD4(") AndAlso n.EndsWith(", 1.2, 12)"))
        ' One E press raises the power from 1.2 to 1.75, a step of 0.55, and the light range
        ' follows as 17.5.
        Run("key E")
        Suit().laserBeam(New GTA.Math.Vector3(0, 10, 0))
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("0xF2A1B2771A01DBD4(") AndAlso n.EndsWith(", 1.75, 17.5)"))
    End Sub
End Class
