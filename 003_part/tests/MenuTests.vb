Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

' IronmanV starts, refuses its licence, and its menu opens, moves, toggles and closes.
Public Class MenuTests
    Inherits Game

    ''' <summary>
    ''' Five ticks carry the script through start-up. The refusal is looked for in IronmanV.log,
    ''' while the host output must never report the script as stopped.
    ''' </summary>
    <Fact>
    Public Sub StartsAndTheLicenceCheckRefuses()
        Run("tick 5")
        Dim text As String = Output.ToString()
        Assert.Contains(" Error activating: ", Ini("IronmanV.log"))
        Assert.DoesNotContain("stopped", text)
    End Sub

    <Fact>
    Public Sub AKeyBeforeTheFirstTickRunsTheStartUpFirst()
        ' Reset then Load leaves a script that has not ticked yet, so the A key is the first event
        ' it receives. The only check is that nothing stopped.
        Host.Reset()
        Host.Load(GetType(IronmanV).Assembly.Location)
        Run("key A", "tick")
        Assert.DoesNotContain("stopped", Output.ToString())
    End Sub

    ''' <summary>
    ''' A screen lists the unselected entries in order, then the selected entry and the title, each
    ''' in brackets, so EndsWith reads the current selection.
    ''' </summary>
    <Fact>
    Public Sub TheMenuOpensOnRequestClearsItAndCtrlNClosesIt()
        OpenMenu()
        Assert.EndsWith("| [Unequip armor] | [Ironman V v1.5.1]", LastScreen())
        ' Once the menu is open, App.ini holds only an empty menu= under [display], so the request
        ' has been cleared.
        Assert.Equal("[display]|menu=", String.Join("|", File.ReadAllLines("scripts/App.ini")))
        Dim shown As Integer = Screens().Length
        ' Left Ctrl held around N closes the menu: the next tick draws no new screen, so the count
        ' taken before stays the same.
        Run("down LControlKey", "key N", "up LControlKey", "tick")
        Assert.Equal(shown, Screens().Length)
    End Sub

    <Fact>
    Public Sub NavigationWrapsAtBothEndsAndNumPad0Closes()
        OpenMenu()
        ' PageUp on the first entry wraps to the last, Mark II. NumPad2 then moves down from there
        ' and wraps back to Unequip armor.
        Run("key PageUp")
        Assert.EndsWith("| [Mark II] | [Ironman V v1.5.1]", LastScreen())
        Run("key NumPad2")
        Assert.EndsWith("| [Unequip armor] | [Ironman V v1.5.1]", LastScreen())
        ' Down then NumPad8 comes back to the first entry, which shows that NumPad8 moves up. Up
        ' then wraps to Mark II.
        Run("key Down", "key NumPad8", "key Up")
        Assert.EndsWith("| [Mark II] | [Ironman V v1.5.1]", LastScreen())
        Dim shown As Integer = Screens().Length
        ' NumPad0 closes the menu as Ctrl+N does, judged by the same unchanged screen count.
        Run("key NumPad0", "tick")
        Assert.Equal(shown, Screens().Length)
    End Sub

    ' TMenu's rules for lists longer than the 25 rows it shows: the window scrolls and the
    ' selection stops at the ends instead of wrapping; "close" hides the menu.
    <Fact>
    Public Sub LongListsScrollAndStopAtTheEnds()
        Dim menu As Object = Activator.CreateInstance(GetType(IronmanV).Assembly.GetType("TMenu"), "Long")
        menu.userInputTimer = Date.MinValue
        ' The 29 items plus close make 30 entries, indices 0 to 29, which is more than the 25 rows
        ' shown.
        For i = 1 To 29
            menu.addItem("i" & i, "Item " & i)
        Next
        menu.addItem("close", "Close")
        menu.showMenu()
        ' Up on index 0 stays at 0 because a long list does not wrap.
        menu.keyDown(Keys.Up)
        Assert.Equal(0S, menu.index)
        ' Thirty-five PageDown presses overshoot, yet the index stops at 29, the close entry.
        For i = 1 To 35
            menu.keyDown(Keys.Next)
        Next
        Assert.Equal(29S, menu.index)
        menu.menuTick()
        ' NumPad5 on the close entry returns selectItem and turns bMenuOn off.
        Assert.Equal(CObj(TMenu_selectItem(menu)), CObj(menu.keyDown(Keys.NumPad5)))
        Assert.False(menu.bMenuOn)
    End Sub

    ' A list one row short of the screen still wraps from its last entry; Enter on an empty menu chooses nothing.
    <Fact>
    Public Sub AListOneShortOfTheScreenWrapsAndAnEmptyMenuChoosesNothing()
        Dim menu As Object = Activator.CreateInstance(GetType(IronmanV).Assembly.GetType("TMenu"), "Short")
        menu.userInputTimer = Date.MinValue
        menu.showMenu()
        ' Enter before any item is added returns menuResult.none.
        Assert.Equal(CObj([Enum].Parse(menu.GetType().GetNestedType("menuResult"), "none")), CObj(menu.keyDown(Keys.Enter)))
        ' 24 items are one fewer than the 25 rows, so the short-list rules apply.
        For i = 1 To 24
            menu.addItem("i" & i, "Item " & i)
        Next
        ' The index can return to 0 only if PageUp wraps from the first entry to the last and
        ' PageDown wraps back.
        menu.keyDown(Keys.PageUp)
        menu.keyDown(Keys.PageDown)
        Assert.Equal(0S, menu.index)
    End Sub

    ''' <summary>
    ''' Looks up the nested menuResult enum by name, because TMenu is reached only through
    ''' reflection, so keyDown's result can be compared with a boxed value.
    ''' </summary>
    Private Shared Function TMenu_selectItem(menu As Object) As Object
        Return [Enum].Parse(menu.GetType().GetNestedType("menuResult"), "selectItem")
    End Function

    <Fact>
    Public Sub TogglesFlipAreWrittenShownAndReadBackAfterARestart()
        OpenMenu()
        ' From Unequip armor, two Downs reach Draw crosshair and each Return flips the selected
        ' setting. Four more Down-and-Return pairs flip Show waypoint, Draw HUD, Use old HUD and
        ' Crash collision.
        Run("key Down", "key Down", "key Return", "key Down", "key Return", "key Down", "key Return", "key Down", "key Return", "key Down", "key Return")
        Dim screen As String = LastScreen()
        ' Crash collision is missing from the list because the selected entry appears only at the
        ' end. Four of the settings start True and Use old HUD starts False.
        Assert.Contains("Draw crosshair: False | Show waypoint: False | Draw HUD: False | Use old HUD: True | Create enemy", screen)
        Assert.EndsWith("| [Crash collision: False] | [Ironman V v1.5.1]", screen)
        Dim settings As String = Ini("IronmanV Files/IronmanV.ini")
        ' The settings are written to IronmanV.ini as 0 or 1, in menu order.
        Assert.Contains("bDrawCrosshair=0" & vbLf & "bShowWaypoint=0" & vbLf & "bDrawHUD=0" & vbLf & "bUseOldHUD=1" & vbLf & "bCrashCollision=0", settings)
        ' Start reloads the script, so the values now come from the file. Nothing is selected on
        ' the crash entry, so Crash collision appears in its place.
        Start()
        OpenMenu()
        Assert.Contains("Draw crosshair: False | Show waypoint: False | Draw HUD: False | Use old HUD: True | Crash collision: False", LastScreen())
    End Sub

    <Fact>
    Public Sub UnequipAndHelmetWithNoSuitSaySo()
        OpenMenu()
        ' Return on the first entry tries to unequip and Return on the second needs a suit. With
        ' none worn, each prints its own subtitle, one after the other.
        Run("key Return", "key Down", "key Return")
        Assert.Contains("[subtitle] No armor to unequip..." & Environment.NewLine & "[subtitle] You need to equip a armor first...", Output.ToString())
    End Sub
End Class
