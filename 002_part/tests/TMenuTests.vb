Imports Xunit

Public Class TMenuTests
    Inherits Game

    ''' <summary>
    ''' Example is loaded before each test, after Game has set up its fresh folder.
    ''' </summary>
    Public Sub New()
        Start(GetType(Example))
    End Sub

    <Fact>
    Public Sub KeysMoveWithWrapAroundOrStopAtTheEndsAndChooseOrClose()
        ' Three Inserts add one, two and close, in that order. The PageDown before the sleep is
        ' ignored. With wrapping, PageUp goes from one to close, three NumPad8 presses return to
        ' close, and PageDown plus NumPad2 reach two.
        Run("key F5", "key Insert", "key Insert", "key Insert", "key PageDown", "tick", "sleep 600",
            "key PageUp", "tick", "key NumPad8", "key NumPad8", "key NumPad8", "tick", "key PageDown", "key NumPad2", "tick",
            "key L", "key PageDown", "tick", "key NumPad2", "key NumPad2", "key PageUp", "key PageUp", "key PageUp", "tick",
            "key Return", "key NumPad2", "key NumPad5", "tick", "key NumPad2", "key NumPad5", "tick", "key F5", "tick", "key NumPad0", "tick")
        ' After L turns looping off, steps stop at close and at one. Only eight ticks draw
        ' screens: the ones after F5 and NumPad0 draw nothing.
        Assert.Equal({"[Item one #1]", "[Item close #3]", "[Item close #3]", "[Item two #2]", "[Item close #3]", "[Item one #1]", "[Item two #2]", "[Item close #3]"}, Highlighted())
        Assert.Equal({"[subtitle] Chose Item one #1", "[subtitle] Chose Item two #2", "[subtitle] Chose Item close #3"}, Output.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[subtitle] Chose")))
    End Sub

    <Fact>
    Public Sub AddItemKeepsTheValueInTheCaptionAndRefusesARepeatedName()
        Dim menu As New TMenu("Other")
        Assert.NotNull(menu.addItem("one", "Other one"))
        ' The fourth Insert reuses name one and is refused. The menu local to this test keeps its
        ' own names apart.
        Run("key Insert", "key Insert", "key Insert", "key Insert", "key F5", "tick")
        Assert.Contains("[subtitle] one is already in the menu", Output.ToString())
        Assert.Equal("[screen] Item two #2 | Item close #3 | [Item one #1] | [Example menu]", Screens().Single())
        Assert.Null(menu.findItem("two"))
    End Sub

    <Fact>
    Public Sub AnOpenMenuWithNoItemsSaysSoAndDrawsNothing()
        ' Opening with no items gives a subtitle and no screen. Return on the empty menu must not
        ' leave stopped in the output.
        Run("key F5", "tick", "sleep 600", "key Return")
        Assert.Contains("[subtitle] No itens to show.", Output.ToString())
        Assert.DoesNotContain("stopped", Output.ToString())
        Assert.Empty(Screens())
        Assert.Null(New TMenu("Other").selectedItem())
    End Sub
End Class
