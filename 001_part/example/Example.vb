Imports System.Windows.Forms
Imports GTA

' Settings kept in scripts\App.ini through CustomIniFile, and a TMenu driven by the keys.
Public Class Example
    Inherits Script

    Private ini As New CustomIniFile()
    ''' <summary>
    ''' Field initializers run in declaration order, so ini exists before these three reads. Missing
    ''' keys are written back in the order they are read (these three, then Width and LoopList in
    ''' New), as the first INI test checks.
    ''' </summary>
    Private menuKey As Keys = ini.settingsGetKey("MenuKey", "Example", Keys.F5)
    Private menu As New TMenu(ini.settingsGetString("Title", "Example", "Example menu"))
    Private count As Integer = ini.settingsGetInt32("Count", "Example", 0)

    Public Sub New()
        menu.width = ini.settingsGetDouble("Width", "Example", 0.2)
        ' Any nonzero LoopList turns looping on. WriteINIBool below stores the flag back as 1 or
        ' 0.
        menu.bLoopList = ini.settingsGetInt32("LoopList", "Example", 1) <> 0
        menu.addItem("one", "Item one")
        menu.addItem("loop", "Loop: ", menu.bLoopList)
        menu.addItem("close", "Close")
        ' Index 0 puts this item first in the list, so it is the row highlighted when the menu
        ' first opens.
        menu.addItem("count", "Chosen: ", count, 0)
        UI.ShowSubtitle("Menu key " & menuKey.ToString() & ", width " & menu.width & ", chosen " & count)
        AddHandler Tick, Sub(sender, e) menu.menuTick()
        AddHandler KeyDown, AddressOf OnKeyDown
    End Sub

    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = menuKey Then
            ' The menu key is tested first, so it never reaches keyDown.
            menu.showMenu()
        ElseIf menu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            Dim item = menu.selectedItem()
            ' Choosing the loop item flips looping, saves it and refreshes the value shown in its
            ' caption.
            If item.name = "loop" Then
                menu.bLoopList = Not menu.bLoopList
                ini.WriteINIBool("LoopList", "Example", menu.bLoopList)
                item.value = menu.bLoopList
            End If
            ' Every choice, loop and close included, raises count and saves it at once. Three
            ' choices leave Count=3 in App.ini.
            count += 1
            ini.WriteINI("Count", "Example", count)
            menu.findItem("count").value = count
            UI.ShowSubtitle("Chose " & item.name)
        End If
    End Sub
End Class
