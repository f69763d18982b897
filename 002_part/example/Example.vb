Imports System.Windows.Forms
Imports GTA

' A TMenu driven by the keys: F5 opens it, Insert adds the next item of the list, L turns looping on or off.
Public Class Example
    Inherits Script

    Private menu As New TMenu("Example menu")
    Private names As String() = {"one", "two", "close"}
    Private added As Integer = 0

    Public Sub New()
        AddHandler Tick, Sub(sender, e) menu.menuTick()
        AddHandler KeyDown, AddressOf OnKeyDown
    End Sub

    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F5 Then
            menu.showMenu()
        ElseIf e.KeyCode = Keys.Insert Then
            Dim name As String = names(added Mod names.Length)
            added += 1
            If menu.addItem(name, "Item " & name & " #", added) Is Nothing Then UI.ShowSubtitle(name & " is already in the menu")
        ElseIf e.KeyCode = Keys.L Then
            menu.bLoopList = Not menu.bLoopList
            UI.ShowSubtitle("Looping " & menu.bLoopList)
        ElseIf menu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            UI.ShowSubtitle("Chose " & menu.selectedItem().getCaption())
        End If
    End Sub
End Class
