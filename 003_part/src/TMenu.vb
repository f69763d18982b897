' Builds and drives a scrolling list menu drawn on screen with game natives. Callers fill it
' through addItem, pass key presses to keyDown, and call menuTick every frame so it draws itself
' while bMenuOn is set. keyDown and menuTick share index, the absolute position of the selected
' item in itens, and firstIndexToShow, the first item of a visible window of maxItensOnScreen
' rows; isItem filters itens by that window when drawing. While the menu is open each tick turns
' controls off through THelper, and the first tick after closing turns them back on once.
Imports GTA.Math
Imports GTA
Imports GTA.Native
Imports GTA.UI
Imports System
Imports System.Drawing
Imports System.Windows.Forms

Public Class TMenu

    'items
    Public Class TMenuItem
        ''' <summary>
        ''' Lookup key for findItem and for the duplicate check in addItem; the name "close" makes
        ''' Enter close the menu.
        ''' </summary>
        Public name As String
        Public caption As String
        Public value As String
        Public description As New List(Of String)

        ''' <summary>
        ''' Returned by keyDown when this item is confirmed with Enter, so a caller can tell a
        ''' selection apart from plain navigation.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem

        Public obj As Object

        Public latestItemCreated As TMenuItem = Nothing

        Public Sub New(ByVal sName As String, ByVal sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' The value is appended with no separator, so caption "Speed: " and value "5" show as
        ''' "Speed: 5"; an empty value shows the caption alone.
        ''' </summary>
        Public Function getCaption() As String
            If value <> "" Then
                Return caption & value
            Else
                Return caption
            End If

        End Function
    End Class

    Public Enum menuResult
        navigate
        selectItem
        none
    End Enum

    Public itens As New List(Of TMenuItem)
    Public title As String

    ''' <summary>
    ''' Absolute position of the selected item in itens, not its row on screen; menuTick subtracts
    ''' firstIndexToShow to find the row.
    ''' </summary>
    Public index As Short = 0

    Public menuDescription As New List(Of String)

    ''' <summary>
    ''' Width of every row as a fraction of screen width.
    ''' </summary>
    Public width As Double = 0.2

    Public bLoopList As Boolean = True

    ''' <summary>
    ''' keyDown ignores all keys until 500 ms have passed since this moment.
    ''' </summary>
    Public userInputTimer As Date = Now
    Private bCanSwapSelection As Boolean = True

    Public bMenuOn As Boolean = False

    Private menuTimer As Date = Now

    ''' <summary>
    ''' Set while the menu is drawn so the closed branch of menuTick turns controls back on once,
    ''' not on every frame.
    ''' </summary>
    Private isTickTrough As Boolean = False 'Need this flag otherwise disable control code on other menu will break

    Public maxItensOnScreen As Integer = 25 'Max amount to show on screen

    ''' <summary>
    ''' Index in itens of the top visible row; it moves only when the selection scrolls past the
    ''' window.
    ''' </summary>
    Private firstIndexToShow As Integer = 0

    Public latestItemCreated As TMenuItem = Nothing

    Public Sub New(ByVal sTitle As String)
        title = sTitle
    End Sub

    Public Function findItem(ByVal sName As String) As TMenuItem
        For Each oItem As TMenuItem In itens
            If oItem.name = sName Then
                Return oItem
            End If
        Next
        Return Nothing
    End Function

    Public Function userInputInProgress() As Boolean
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 500
    End Function

    ''' <summary>
    ''' Returns navigate on a move, the item's answerMode on Enter, and none otherwise, including
    ''' while the menu is off or input is locked.
    ''' </summary>
    Public Function keyDown(ByVal e As Keys) As menuResult
        If userInputInProgress() Then Return menuResult.none
        If bMenuOn Then

            ' Page Up and NumPad8 always move up; the Up arrow moves only while bCanSwapSelection
            ' is true.
            If e = Keys.Prior OrElse e = Keys.NumPad8 OrElse (e = Keys.Up AndAlso bCanSwapSelection) Then
                index = index - 1

                ' Scrolls the window back one item once the selection climbs into the top part.
                ' With 30 items and the window at 5, moving from 6 to 5 sets firstIndexToShow to
                ' 4.
                If index <= itens.Count - maxItensOnScreen AndAlso firstIndexToShow > 0 Then
                    firstIndexToShow = firstIndexToShow - 1
                ElseIf firstIndexToShow = itens.Count - maxItensOnScreen Then
                    'Nothing to do, I think
                End If

                If index < 0 Then
                    ' With looping on and fewer items than rows, moving up from the first item
                    ' wraps to the last; otherwise the selection stays at 0.
                    If bLoopList AndAlso itens.Count < maxItensOnScreen Then ' No need to move it all if itens < maxItensOnScreen
                        index = itens.Count - 1
                    Else
                        If firstIndexToShow > 0 Then
                            firstIndexToShow = firstIndexToShow - 1
                        End If
                        index = 0
                    End If
                End If

                Return menuResult.navigate

            ElseIf e = Keys.Next OrElse e = Keys.NumPad2 OrElse (e = Keys.Down AndAlso bCanSwapSelection) Then
                index = index + 1

                ' With 30 items and 25 rows, going from 24 to 25 shifts the window to start at 1,
                ' so the selection stays on the bottom row; at 29 another step clamps
                ' firstIndexToShow to 5 and pulls index back to 29.
                If index > System.Math.Min(itens.Count - 1, maxItensOnScreen - 1) Then
                    ' With looping on and fewer items than rows, stepping past the last item wraps
                    ' to 0, so with 10 items index goes from 9 to 0.
                    If bLoopList AndAlso itens.Count < maxItensOnScreen Then ' No need to move it all if itens < maxItensOnScreen
                        index = 0
                    Else
                        firstIndexToShow = firstIndexToShow + 1
                        If firstIndexToShow > itens.Count - maxItensOnScreen Then
                            firstIndexToShow = itens.Count - maxItensOnScreen
                            If index > itens.Count - 1 Then
                                index = index - 1
                            End If
                        End If
                    End If
                End If

                Return menuResult.navigate
            ElseIf e = Keys.Enter OrElse e = Keys.NumPad5 Then
                If selectedItem() Is Nothing Then Return menuResult.none
                ' The item named "close" closes the menu but still returns its answerMode.
                If selectedItem().name = "close" Then closeMenu()
                Return itens(index).answerMode
            ElseIf e = Keys.NumPad0 Then
                closeMenu()
            End If
        End If
        Return menuResult.none

    End Function

    ''' <summary>
    ''' Returns Nothing and shows a subtitle when the list is empty; an out-of-range index is reset
    ''' to 0 here, so reading the selection can change it.
    ''' </summary>
    Public Function selectedItem() As TMenuItem

        If itens.Count = 0 Then
            GTA.UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If

        If index < 0 OrElse index > itens.Count - 1 Then index = 0
        Return itens(index)
    End Function

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    ''' <summary>
    ''' DRAW_RECT takes the rectangle's centre and size as screen fractions plus an RGBA colour; an
    ''' empty Color falls back to black.
    ''' </summary>
    Public Shared Sub drawRect(ByVal xPerc As Double, ByVal yPerc As Double, ByVal wPerc As Double, ByVal hPerc As Double, ByVal col As Color)

        If col = Nothing Then col = Color.Black

        Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
    End Sub

    ''' <summary>
    ''' The font, scale, colour, centring, shadow and edge settings must come before the entry and
    ''' draw calls because they apply to the next text drawn. An empty Color falls back to white.
    ''' </summary>
    Public Shared Sub drawText(ByVal sText As String, ByVal xPerc As Double, ByVal yPerc As Double, Optional ByVal col As Color = Nothing, Optional ByVal centered As Boolean = False, Optional ByVal dropShadow As Boolean = True, Optional ByVal sizeCoef As Double = 0.3, Optional ByVal font As Short = 0)

        If col = Nothing Then col = Color.White

        Native.Function.Call(Hash.SET_TEXT_FONT, font)
        Native.Function.Call(Hash.SET_TEXT_SCALE, 0.0, sizeCoef)
        Native.Function.Call(Hash.SET_TEXT_COLOUR, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
        Native.Function.Call(Hash.SET_TEXT_CENTRE, centered)

        If dropShadow Then
            Native.Function.Call(Hash.SET_TEXT_DROPSHADOW, 1, 1, 1, 1, 1)
        Else
            Native.Function.Call(Hash.SET_TEXT_DROPSHADOW, 0, 0, 0, 0, 0)
        End If

        Native.Function.Call(Hash.SET_TEXT_EDGE, 0, 0, 0, 0, 0)
        Native.Function.Call(Hash._SET_TEXT_ENTRY, "STRING")
        Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, sText)
        Native.Function.Call(Hash._DRAW_TEXT, xPerc, yPerc)
    End Sub

    ''' <summary>
    ''' Must run every frame. It draws unselected rows first, then the item description, the menu
    ''' description, the highlighted row and finally the title, so later shapes cover earlier ones.
    ''' </summary>
    Public Sub menuTick()
        Try
            If bMenuOn Then
                Call THelper.toggleMenuControl(False)
                isTickTrough = True

                If Now.Subtract(menuTimer).TotalMilliseconds > 100 Then menuTimer = Now

                Dim vX As Double = 0.015
                Dim vWidth As Double
                Dim vHeight As Double = 0.028
                Dim vRectHeight As Double

                Dim rowY = 0.025

                vWidth = width
                vRectHeight = 0.027

                ' midPoint turns the left edge vX into the centre x that DRAW_RECT needs, 0.015 +
                ' 0.097 = 0.112 for width 0.2; midLine does the same vertically.
                Dim midPoint = (vWidth * 0.5) - 0.003

                Dim midLine = (vRectHeight * 0.5) - 0.002

                Dim selectedRowY = rowY, titleY = rowY, titleX = vX

                ' A title pushes the first row down by one and a half row heights, from 0.025 to
                ' 0.067.
                If title <> "" Then rowY = rowY + (vHeight * 1.5)

                Dim oSelectedItem As TMenuItem = Nothing

                Dim oListToShow As New List(Of TMenuItem)
                ' Only items inside the visible window are drawn, so ind is a row number on
                ' screen.
                oListToShow.AddRange(itens.FindAll(AddressOf isItem))

                For ind As Short = 0 To oListToShow.Count - 1
                    Dim oItem As TMenuItem = oListToShow(ind)

                    ' The selected row is only remembered here, not drawn, so its larger highlight
                    ' can be drawn last over the rows next to it.
                    If (index - firstIndexToShow) <> ind Then
                        drawRect(vX + midPoint, rowY + midLine, vWidth, vRectHeight, Color.FromArgb(150, 0, 0, 0))
                        drawText(oItem.getCaption(), vX, rowY, Nothing, False, True, 0.3)
                    Else
                        oSelectedItem = oListToShow(ind)
                        selectedRowY = rowY
                    End If

                    'add caption
                    rowY = rowY + vHeight
                Next

                'draw description:
                If oSelectedItem IsNot Nothing AndAlso oSelectedItem.description.Count > 0 Then
                    ' Description lines of the selected item follow the last row, with smaller
                    ' text and shorter boxes.
                    For Each sDesc In oSelectedItem.description
                        drawRect(vX + midPoint, rowY + midLine, vWidth, vRectHeight * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(sDesc, vX, rowY, Color.White, False, True, 0.21)
                        rowY = rowY + vHeight
                    Next
                End If

                If menuDescription.Count > 0 Then
                    For Each sDesc In menuDescription
                        drawRect(vX + midPoint, rowY + midLine, vWidth, vRectHeight * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(sDesc, vX, rowY, Color.White, False, True, 0.21)
                        rowY = rowY + vHeight
                    Next
                End If

                'draw selected:
                If oSelectedItem IsNot Nothing Then
                    rowY = selectedRowY
                    ' Four nested rectangles, with extra height shrinking from 0.017 to 0, give
                    ' the selected row a black, cyan and black border around a white fill.
                    drawRect(vX + midPoint, rowY + midLine, vWidth + (0.017 * 0.5), vRectHeight + 0.017, Color.FromArgb(200, 0, 0, 0))
                    drawRect(vX + midPoint, rowY + midLine, vWidth + (0.01 * 0.5), vRectHeight + 0.01, Color.FromArgb(200, 25, 200, 255))
                    drawRect(vX + midPoint, rowY + midLine, vWidth + (0.005 * 0.5), vRectHeight + 0.005, Color.FromArgb(200, 0, 0, 0))
                    drawRect(vX + midPoint, rowY + midLine, vWidth, vRectHeight, Color.FromArgb(200, 255, 255, 255))
                    drawText(selectedItem().getCaption(), vX, rowY, Color.Black, False, True, 0.3)
                End If

                'Draw TITLE
                If title <> "" Then
                    ' A black box slightly larger than a row, with a white box inside it, frames
                    ' the title above the first row.
                    drawRect(vX + midPoint, titleY + midLine, vWidth * 1.045, vRectHeight * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(vX + midPoint, titleY + midLine, vWidth * 1.015, vRectHeight * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(title, titleX - midPoint * 0.02, titleY - midLine * 0.3, Color.Black, False, True, 0.4)
                End If

            Else
                ' Runs only on the first tick after the menu closes, turning controls back on
                ' once.
                If isTickTrough Then
                    isTickTrough = False
                    Call THelper.toggleMenuControl(True)
                End If
            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Filter for FindAll that keeps items whose position in itens lies from firstIndexToShow up to
    ''' but not including firstIndexToShow + maxItensOnScreen, so 5 through 29 for a window at 5.
    ''' </summary>
    Private Function isItem(ByVal oItem As TMenuItem) As Boolean

        Dim iII As Integer = itens.IndexOf(oItem)
        Return iII >= firstIndexToShow AndAlso iII < firstIndexToShow + maxItensOnScreen

    End Function

    ''' <summary>
    ''' The index parameter is an insert position, not the selection; -1 appends. A non-empty name
    ''' already in use returns Nothing and leaves latestItemCreated Nothing, while empty names may
    ''' repeat.
    ''' </summary>
    Public Function addItem(ByVal sName As String, ByVal sCaption As String, Optional ByVal sValue As String = "", Optional index As Integer = -1) As TMenuItem

        latestItemCreated = Nothing
        If sName <> "" Then
            For Each oItem As TMenuItem In itens
                If oItem.name = sName Then
                    Return Nothing
                End If
            Next
        End If

        Dim oNewItem = New TMenuItem(sName, sCaption)
        If index < 0 Then
            itens.Add(oNewItem)
        Else
            itens.Insert(index, oNewItem)
        End If

        latestItemCreated = oNewItem
        oNewItem.value = sValue
        Return latestItemCreated
    End Function

End Class
