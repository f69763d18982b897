Imports System.IO
Imports System.Reflection
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

' What each tick does, the licence gate before the armour controls, allies and enemies,
' and the wanted level.
Public Class TickTests
    Inherits Game

    <Fact>
    Public Sub ManyTicksWithASuitRunWithoutAnException()
        ' Six hundred ticks in the F6 suit must leave the script running and the suit still worn.
        Wear("F6")
        Run("tick 600")
        Assert.DoesNotContain("stopped", Output.ToString())
        Assert.True(Suit().bArmorEquipped)
    End Sub

    <Fact>
    Public Sub TheViewModeSwitchTogglesTheHeadCamera()
        Wear("F6")
        ' Setting the view mode and ticking twice fixes a camera to the player's head bone. Doing
        ' it again destroys that camera, so the switch toggles.
        [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 0)
        Run("tick 2")
        Assert.Contains("[camera] #1 attached to ped #1 (player_zero) at bone 31086", Output.ToString())
        [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 0)
        Run("tick 2")
        Assert.Contains("[camera] #1 destroyed", Output.ToString())
        ' bLookBehind is a shared static field, so it is set back to False straight after two
        ' ticks to keep later tests from inheriting it. The new camera #2 sits at bone 0 with an X
        ' offset starting at 2.91.
        Run("player 0 0 0 90")
        Dim lookBehind As FieldInfo = GetType(IronmanV).GetField("bLookBehind", BindingFlags.Static Or BindingFlags.NonPublic)
        lookBehind.SetValue(Nothing, True)
        Run("tick 2")
        lookBehind.SetValue(Nothing, False)
        Assert.Contains("[camera] #2 attached to ped #1 (player_zero) at bone 0 offset (2.91", Output.ToString())
    End Sub

    <Fact>
    Public Sub AMeleeAttackSlowsAtItsChargePointAndHitsThePed()
        Wear("F6")
        ' A hipster ped one unit away is the target, and meleeAttack is called directly rather
        ' than through keys.
        Run("ped a_m_y_hipster_01 1 0 0")
        Suit().meleeAttack(Host.Entities.OfType(Of Ped)().Last())
        ' The 150 ms sleep and 60 ticks let the attack land, ragdolling ped #6 for 3000.
        Run("sleep 150", "tick 60")
        Assert.Contains("SET_PED_TO_RAGDOLL(ped #6 (a_m_y_hipster_01), 3000", Output.ToString())
        ' Collects the last argument of each SET_ENTITY_ANIM_SPEED call on the player, parsed with
        ' the invariant culture so the dot reads as the decimal separator.
        Dim speeds = Host.Natives.Where(Function(n) n.StartsWith("SET_ENTITY_ANIM_SPEED(ped #1")).Select(Function(n) Double.Parse(n.Split(","c).Last().TrimEnd(")"c), Globalization.CultureInfo.InvariantCulture))
        ' The animation starts at 1.5 and must later drop below 1.3, which is the slowing at the
        ' charge point.
        Assert.Equal(1.5, speeds.First())
        Assert.True(speeds.Min() < 1.3)
    End Sub

    ' An unlocked missile flies on instead of exploding in the hand.
    <Fact>
    Public Sub AMissileWithNoTargetFliesOn()
        Wear("F6")
        Dim suitType As Type = GetType(IronmanV).GetNestedType("TIronMan", BindingFlags.NonPublic Or BindingFlags.Public)
        ' The missile is built on the nested TMissile type with 1S and the player's character as
        ' constructor arguments.
        Dim missile As Object = Activator.CreateInstance(suitType.GetNestedType("TMissile"), 1S, GTA.Game.Player.Character)
        missile.launch()
        Run("tick 3")
        Assert.DoesNotContain("explosion", Output.ToString())
        ' missileList is static and outlives this test, so it is cleared to keep the missile out
        ' of later tests.
        suitType.GetField("missileList", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing).Clear()
    End Sub

    <Fact>
    Public Sub TheAttackButtonThrowsTheCarriedEntity()
        Wear("F6")
        Run("ped a_m_y_hipster_01 0.5 0 0")
        Dim carried As Ped = Host.Entities.OfType(Of Ped)().Last()
        ' pickupEntity is called directly. Then 200 ticks pass before a left button held for one
        ' tick throws the ped, which plays a task and pushes it.
        Suit().pickupEntity(carried)
        Run("tick 200", "down LButton", "tick", "up LButton", "tick 100")
        Assert.Contains("task play", Output.ToString())
        Assert.Contains("(a_m_y_hipster_01) pushed by", Output.ToString())
    End Sub

    <Fact>
    Public Sub ASuitThatHidesThePlayerKeepsItsPartsVisible()
        ' F7 wears Mark II, which leaves the player invisible while its helmet prop must stay
        ' visible.
        Wear("F7")
        Run("tick 3")
        Assert.False(GTA.Game.Player.Character.IsVisible)
        Assert.True(Host.Entities.OfType(Of Prop)().First(Function(p) p.Model.ToString() = "prop_mk2_helmet").IsVisible)
    End Sub

    <Fact>
    Public Sub LosingControlWhileFlyingEndsTheFlight()
        Wear("F6")
        ' Flight is started directly, and taking away control for a single tick is enough to end
        ' it.
        Suit().toggleFlight()
        Assert.True(Suit().bFlying)
        GTA.Game.Player.CanControlCharacter = False
        Run("tick")
        Assert.False(Suit().bFlying)
    End Sub

    ' The armour controls sit behind the licence gate in armorTick: holding the slow-motion key or
    ' jump changes nothing while the licence is refused.
    <Fact>
    Public Sub TheArmourControlsStopAtTheLicenceGate()
        Wear("F6")
        ' Right button and Space are held for 30 ticks, yet with the licence refused no time scale
        ' is set and no flight begins.
        Run("down RButton", "down Space", "tick 30", "up Space", "up RButton", "tick")
        Assert.DoesNotContain("SET_TIME_SCALE", Output.ToString())
        Assert.False(Suit().bFlying)
    End Sub

    ' On foot the suit pushes a touching vehicle and sounds a step when a foot comes down,
    ' each only as the suit's file says.
    <Fact>
    Public Sub OnFootTheSuitPushesTouchingVehiclesAndSoundsStepsAsItsFileSays()
        ' Each run puts an adder 0.5 away, lifts the player to height 1 and drops it back to 0
        ' over two ticks; that drop is the footfall.
        Dim steps As String() = {"vehicle adder 0.5 0 0", "player 0 0 1", "tick", "player 0 0 0", "tick"}
        Wear("F6")
        Run(steps)
        ' Both effects occur while mark1.ini's two flags are 1, with its suit worn by F6.
        Assert.Contains("(adder) pushed by (3, 0, -3)", Output.ToString())
        Assert.Contains("PLAY_SOUND_FROM_COORD(-1, ""Release_Crate""", Output.ToString())
        Dim file As String = "scripts/IronmanV Files/armors/mark1.ini"
        ' Both flags are set to 0 and the script is restarted. Only output after this point is
        ' checked, so the first run's lines do not count.
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("bCanLiftEntities=1", "bCanLiftEntities=0").Replace("bStepSounds=1", "bStepSounds=0"))
        Start()
        Dim before As Integer = Output.ToString().Length
        Wear("F6")
        Run(steps)
        Assert.DoesNotContain("pushed by", Output.ToString().Substring(before))
        Assert.DoesNotContain("Release_Crate", Output.ToString().Substring(before))
    End Sub

    ' In flight the engine effects and sounds run until the flight ends, forward movement
    ' thrusts the flight entity, and a hit that loses more than 20 of speed ends the flight and
    ' ragdolls the user only while crash collision is on.
    <Fact>
    Public Sub InFlightTheEffectsRunThrustMovesAndAHitCrashesOnlyWithCrashCollision()
        Dim crashCollision As FieldInfo = GetType(IronmanV).GetField("bCrashCollision", BindingFlags.Static Or BindingFlags.NonPublic)
        ' Crash collision starts off, set on the static field directly rather than through the
        ' menu.
        crashCollision.SetValue(Nothing, False)
        Wear("F6")
        GTA.Game.Player.Character.Velocity = New Vector3(0, 30, 0)
        Suit().toggleFlight()
        Run("tick")
        ' One tick starts the engine sound on prop #3, the heat-haze effect and the skydive
        ' animation.
        Assert.Contains("""Woosh_01"", prop #3", Output.ToString())
        Assert.Contains("START_PARTICLE_FX_LOOPED_ON_PED_BONE(""scr_trev4_747_engine_heathaze""", Output.ToString())
        Assert.Contains("task play skydive@base free_forward", Output.ToString())
        Dim flight As Entity = Suit().flightEntity
        Dim coasting As Single = flight.Velocity.Y
        ' Setting timerMovingFwd to now counts as recent forward movement, so two ticks raise the
        ' flight entity's forward speed above the coasting value.
        Suit().timerMovingFwd = Now
        Run("tick", "tick")
        Assert.True(flight.Velocity.Y > coasting)
        ' An adder at the flight entity's position plus a zeroed velocity make a hit that loses
        ' far more than 20 of speed. With crash collision off, the flight goes on.
        Dim wall As New Vehicle(New Model("adder"), flight.Position)
        flight.Velocity = Vector3.Zero
        Run("tick")
        Assert.True(Suit().bFlying)
        ' With crash collision on, the same hit ends the flight, ragdolls the player and stops the
        ' looped sound and effect.
        crashCollision.SetValue(Nothing, True)
        flight.Velocity = Vector3.Zero
        Run("tick", "tick")
        Assert.False(Suit().bFlying)
        Assert.True(GTA.Game.Player.Character.IsRagdoll)
        Assert.Contains("STOP_SOUND(", Output.ToString())
        Assert.Contains("STOP_PARTICLE_FX_LOOPED(", Output.ToString())
    End Sub

    <Fact>
    Public Sub EnemiesAndAlliesAreCreatedTickedAndClearedByKind()
        OpenMenu()
        ' Seven PageDowns from the top reach Create enemy, and the entry below it creates an ally.
        ' Three ticks give each of them a blip.
        Run("key PageDown", "key PageDown", "key PageDown", "key PageDown", "key PageDown", "key PageDown", "key PageDown", "key Return", "key Down", "key Return", "tick 3")
        Dim text As String = Output.ToString()
        ' The blip colour tells the two s_m_y_blackops_01 peds apart: red for the enemy, green for
        ' the ally.
        Dim enemy As String = System.Text.RegularExpressions.Regex.Match(text, "\[blip\] on (ped #\d+) \(s_m_y_blackops_01\) colour Red").Groups(1).Value
        Dim ally As String = System.Text.RegularExpressions.Regex.Match(text, "\[blip\] on (ped #\d+) \(s_m_y_blackops_01\) colour Green").Groups(1).Value
        Assert.NotEqual("", enemy)
        Assert.NotEqual("", ally)
        Assert.Contains("[subtitle] Enemy created!", text)
        Assert.Contains("[subtitle] Ally created!", text)
        ' Both AIs are held in the static listOfIronmanAIs.
        Assert.Equal(2, CType(GetType(IronmanV).GetField("listOfIronmanAIs", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), IList).Count)
        ' The next entry removes only the enemy's blip. The one after it removes the ally's,
        ' leaving the list empty.
        Run("key Down", "key Return", "tick")
        Assert.Contains("[blip] on " & enemy & " (s_m_y_blackops_01) removed", Output.ToString())
        Assert.DoesNotContain("[blip] on " & ally & " (s_m_y_blackops_01) removed", Output.ToString())
        Run("key Down", "key Return", "tick")
        Assert.Contains("[blip] on " & ally & " (s_m_y_blackops_01) removed", Output.ToString())
        Assert.Equal(0, CType(GetType(IronmanV).GetField("listOfIronmanAIs", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), IList).Count)
    End Sub

    <Fact>
    Public Sub TheWantedLevelDispatchesHeavyVehiclesJarvisSpeaksAndTheyAreClearedAtZero()
        Dim spoke As FieldInfo = GetType(IronmanV).GetField("timerSpeechJarvis", BindingFlags.Static Or BindingFlags.NonPublic)
        ' The Jarvis speech timer is static, and setting it to Date.MinValue lets the first wanted
        ' level speak.
        spoke.SetValue(Nothing, Date.MinValue)
        Wear("F6")
        ' The first tick at wanted level 4 speaks and stamps the timer.
        Run("wanted 4", "tick")
        Dim firstSpeech As Date = spoke.GetValue(Nothing)
        Assert.NotEqual(Date.MinValue, firstSpeech)
        ' Level 5, then 0, then 4 again. Two vehicles are created in all, the insurgents are
        ' deleted at 0, and the unchanged timer shows Jarvis did not speak again.
        Run("wanted 5", "tick", "wanted 0", "tick", "wanted 4", "tick")
        Dim text As String = Output.ToString()
        Assert.Contains("(insurgent) at", text)
        Assert.Equal(2, text.Split({"created vehicle"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("(insurgent) deleted", text)
        Assert.Equal(firstSpeech, spoke.GetValue(Nothing))
    End Sub

    ' Dispatch limits: nothing below the threshold, a round (two vehicles) only while fewer than the
    ' configured count exist, and no second round within the configured delay.
    <Fact>
    Public Sub DispatchKeepsToTheThresholdTheCountAndTheDelay()
        ' Replaces IronmanV.ini whole, with a threshold of 3, a delay of 1000 ms and a count of 3.
        File.WriteAllText("scripts/IronmanV Files/IronmanV.ini", "[wanted]" & vbLf & "heavyWantedLevel=3" & vbLf & "heavyDelay=1000" & vbLf & "heavyCount=3" & vbLf)
        Start()
        Wear("F6")
        ' Level 2 is below the threshold of 3, so five ticks dispatch nothing.
        Run("wanted 2", "tick 5")
        Assert.DoesNotContain("created vehicle", Output.ToString())
        ' At 3 one round of two vehicles arrives, and the remaining ticks within the delay add
        ' none.
        Run("wanted 3", "tick 5")
        Assert.Equal(2, Output.ToString().Split({"created vehicle"}, StringSplitOptions.None).Length - 1)
        ' After 1050 ms, past the 1000 ms delay, 2 is fewer than 3, so a second round brings the
        ' total to 4.
        Run("sleep 1050", "tick")
        Assert.Equal(4, Output.ToString().Split({"created vehicle"}, StringSplitOptions.None).Length - 1)
        ' Another wait brings nothing more, because 4 vehicles already reach the count of 3.
        Run("sleep 1050", "tick")
        Assert.Equal(4, Output.ToString().Split({"created vehicle"}, StringSplitOptions.None).Length - 1)
    End Sub
End Class
