Imports Xunit

Public Class TMenuTests
    Inherits Game

    <Fact>
    Public Sub KeysAreIgnoredForHalfASecondAndTheOpenMenuIsDrawn()
        Start(GetType(Example))
        ' The first tick comes before the menu opens and draws nothing. The Down right after F5 is
        ' ignored. After the sleep, Down moves from Chosen to Item one. Rows are drawn in list
        ' order with the highlighted one skipped and drawn last.
        Run("tick", "key F5", "key Down", "tick", "sleep 600", "key Down", "tick")
        Assert.Equal({"[screen] Item one | Loop: True | Close | [Chosen: 0] | [Example menu]",
                      "[screen] Chosen: 0 | Loop: True | Close | [Item one] | [Example menu]"}, Screens())
    End Sub

    <Fact>
    Public Sub UpAndDownKeysMoveWithWrapAround()
        Start(GetType(Example))
        ' From Chosen (index 0), PageUp wraps to Close. NumPad8 goes to Loop, Up to Item one.
        ' PageDown and NumPad2 before one tick make two steps, reaching Close. Down wraps back to
        ' Chosen.
        Run("key F5", "sleep 600", "key PageUp", "tick", "key NumPad8", "tick", "key Up", "tick", "key PageDown", "key NumPad2", "tick", "key Down", "tick")
        Assert.Equal({"[Close]", "[Loop: True]", "[Item one]", "[Close]", "[Chosen: 0]"}, Highlighted())
    End Sub

    <Fact>
    Public Sub MovesStopAtTheEndsWhenLoopingIsOff()
        Ini("App.ini", "[Example]" & vbLf & "LoopList=0" & vbLf)
        Start(GetType(Example))
        ' Up at the top stays on Chosen. Three Downs reach Close, and one more stays there.
        Run("key F5", "sleep 600", "key Up", "tick", "key Down", "key Down", "key Down", "tick", "key Down", "tick")
        Assert.Equal({"[Chosen: 0]", "[Close]", "[Close]"}, Highlighted())
    End Sub

    <Fact>
    Public Sub EnterAndNumPad5ChooseWhileCloseAndNumPad0CloseTheMenu()
        Start(GetType(Example))
        ' Return picks Item one (count 1). NumPad5 picks Loop, turning looping off (count 2), then
        ' Return picks Close (count 3). Of the four ticks, only two draw screens.
        Run("key F5", "sleep 600", "key Down", "key Return", "key Down", "key NumPad5", "tick", "key Down", "key Return", "tick", "key F5", "tick", "key NumPad0", "tick")
        Assert.Equal({"[subtitle] Chose one", "[subtitle] Chose loop", "[subtitle] Chose close"}, Output.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[subtitle] Chose")))
        Assert.Equal({"[screen] Chosen: 2 | Item one | Close | [Loop: False] | [Example menu]",
                      "[screen] Chosen: 3 | Item one | Loop: False | [Close] | [Example menu]"}, Screens())
        Assert.Contains("Count=3", IniText("App.ini"))
        Assert.Contains("LoopList=0", IniText("App.ini"))
    End Sub

    <Fact>
    Public Sub AddItemRefusesARepeatedNameAndInsertsAtAnIndex()
        Dim menu As New TMenu("Title")
        menu.addItem("a", "A")
        ' A refused name also clears latestItemCreated.
        Assert.Null(menu.addItem("a", "Again"))
        Assert.Null(menu.latestItemCreated)
        ' Empty names may repeat.
        menu.addItem("", "X")
        menu.addItem("", "Y")
        ' The caption joins text and value, giving B1, and index 0 inserts ahead of A.
        menu.addItem("b", "B", "1", 0)
        Assert.Equal({"B1", "A", "X", "Y"}, menu.itens.Select(Function(i) i.getCaption()))
        ' The timer is set a second back, so the opening delay has already passed when Return is
        ' pressed.
        Dim empty As New TMenu("Empty") With {.userInputTimer = Now.AddSeconds(-1)}
        empty.showMenu()
        Assert.Equal(TMenu.menuResult.none, empty.keyDown(Windows.Forms.Keys.Return))
    End Sub
End Class
