' Builds and drives a vertical on-screen menu of named items for a script. The caller adds items
' with addItem, sends key presses to keyDown, and calls menuTick each frame to draw the menu while
' bMenuOn is set. keyDown and menuTick share index, which selectedItem resets to 0 when it is out
' of range. keyDown ignores keys until 500 ms after userInputTimer, which starts at construction
' time.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Native
Imports GTA
Imports GTA.UI
Imports GTA.Math

Public Class TMenu

    Enum menuResult
        navigate = 0
        selectItem = 1
        none = 2
    End Enum

    Public Class TMenuItem

        Public name As String
        Public caption As String
        Public value As String
        Public description As New List(Of String)
        ''' <summary>
        ''' keyDown returns this value when Enter or NumPad5 picks the item, so an item can report
        ''' navigate or none instead of a selection.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem
        Public obj As Object

        Public Sub New(sName As String, sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        Public Function getCaption() As String
            ' The value is appended with no separator, so caption "Speed: " with value "5" gives
            ' "Speed: 5".
            If value <> "" Then Return caption & value

            Return caption
        End Function

    End Class

    Public title As String
    Public index As Short = 0
    Private itens As New List(Of TMenuItem)
    Public bLoopList As Boolean = True
    Public userInputTimer As Date = Now
    Public bMenuOn As Boolean = False
    Public latestItemCreated As TMenuItem = Nothing

    Sub New(sTitle As String)
        title = sTitle
    End Sub

    Public Function findItem(sName As String) As TMenuItem

        For Each m As TMenuItem In itens
            If m.name = sName Then Return m
        Next

        Return Nothing
    End Function

    Public Function userInputInProgress() As Boolean
        ' Compares against the 500 ms window since userInputTimer; while it holds, keyDown returns
        ' none and changes nothing.
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 500
    End Function

    Public Function keyDown(e As Keys) As menuResult
        If userInputInProgress() Then Return menuResult.none

        If bMenuOn Then
            Select Case e
                Case Keys.Prior, Keys.NumPad8
                    index -= 1
                    ' The Else belongs to the inner If. With 3 items, moving up from index 0 gives
                    ' 2 when bLoopList is set and stays at 0 otherwise.
                    If index < 0 Then If bLoopList Then index = itens.Count - 1 Else index = 0

                    Return menuResult.navigate
                Case Keys.Next, Keys.NumPad2
                    index += 1
                    If index > itens.Count - 1 Then If bLoopList Then index = 0 Else index = itens.Count - 1

                    Return menuResult.navigate
                Case Keys.Enter, Keys.NumPad5
                    ' selectedItem returns Nothing for an empty list, so Enter reports none
                    ' instead of indexing an empty list.
                    If selectedItem() Is Nothing Then Return menuResult.none
                    If selectedItem().name = "close" Then closeMenu()
                    ' If the item is named "close", the menu is already off here, but its
                    ' answerMode is still returned.
                    Return itens(index).answerMode
                Case Keys.NumPad0
                    closeMenu()
            End Select
        End If

        Return menuResult.none
    End Function

    Public Function selectedItem() As TMenuItem

        If itens.Count = 0 Then ShowSubtitle("No itens to show.") : Return Nothing
        ' An out-of-range index is written back as 0, so callers afterwards see the first item
        ' selected.
        If index < 0 OrElse index > itens.Count - 1 Then index = 0
        Return itens(index)
    End Function

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    Public Shared Sub drawRect(xPerc As Double, yPerc As Double, wPerc As Double, hPerc As Double, col As Color)

        ' An unset Color equals Nothing, so callers can omit the colour and get black, as drawText
        ' does with white.
        If col = Nothing Then col = Color.Black
        Native.Function.Call(CType(4206795403398567152UL, Hash), xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub

    Public Shared Sub drawText(sText As String, xPerc As Double, yPerc As Double, Optional col As Color = Nothing, Optional centered As Boolean = False, Optional dropShadow As Boolean = True, Optional sizeCoef As Double = 0.3, Optional font As Short = 0)
        If col = Nothing Then col = Color.White

        ' Font, scale, colour, centering and shadow settings go through separate native calls
        ' before the text and its position.
        Native.Function.Call(CType(7412968334783068634UL, Hash), font)
        Native.Function.Call(CType(560759698880214217UL, Hash), 0.0, sizeCoef)
        Native.Function.Call(CType(13721100270610396226UL, Hash), col.R, col.G, col.B, col.A)
        Native.Function.Call(CType(13848372864960272523UL, Hash), centered)
        If dropShadow Then
            Native.Function.Call(CType(5070073224473199441UL, Hash), 1, 1, 1, 1, 1)
        Else
            Native.Function.Call(CType(5070073224473199441UL, Hash), 0, 0, 0, 0, 0)
        End If
        Native.Function.Call(CType(4906112297440653222UL, Hash), 0, 0, 0, 0, 0)
        Native.Function.Call(CType(2736978246810207435UL, Hash), "STRING")
        Native.Function.Call(CType(7789129354908300458UL, Hash), sText)
        Native.Function.Call(CType(14772192000654010967UL, Hash), xPerc, yPerc)
    End Sub

    Public Sub menuTick()

        Try
            If bMenuOn Then
                Dim xP As Double = 0.015
                Dim lineHeight As Double = 0.028
                Dim yBase As Double = 0.025
                Dim ySave As Double = yBase
                Dim w As Double = 0.2
                Dim h As Double = 0.027
                ' xOff and yOff come to 0.2*0.5-0.003 = 0.097 and 0.027*0.5-0.002 = 0.0115,
                ' offsets that line each box up with the text drawn at xP and yBase.
                Dim xOff As Double = w * 0.5 - 0.003
                Dim yOff As Double = h * 0.5 - 0.002
                Dim yTitle As Double = yBase
                Dim xTitle As Double = xP
                Dim m As TMenuItem

                'title
                If title <> "" Then
                    ' With a title, rows start 0.042 lower. For example, with index 1, row 0 is at
                    ' 0.067, row 1 is saved at 0.095 and row 2 is at 0.123.
                    yBase += lineHeight * 1.5
                End If

                'itens
                For n As Short = 0 To itens.Count - 1
                    m = itens(n)

                    If index <> n Then
                        drawRect(xP + xOff, yBase + yOff, w, h, Color.FromArgb(150, 0, 0, 0))
                        drawText(m.getCaption(), xP, yBase)
                    Else
                        ' The selected row is only remembered here and drawn after the loop, so
                        ' its larger highlight boxes lie over the neighbouring rows.
                        ySave = yBase
                    End If

                    yBase += lineHeight
                Next

                yBase = ySave

                ' Four stacked boxes, each smaller than the last, give black, cyan and black
                ' borders around a white row.
                drawRect(xP + xOff, yBase + yOff, w + 0.0085, h + 0.017, Color.FromArgb(200, 0, 0, 0))
                drawRect(xP + xOff, yBase + yOff, w + 0.005, h + 0.01, Color.FromArgb(200, 25, 200, 255))
                drawRect(xP + xOff, yBase + yOff, w + 0.0025, h + 0.005, Color.FromArgb(200, 0, 0, 0))
                drawRect(xP + xOff, yBase + yOff, w, h, Color.FromArgb(200, 255, 255, 255))
                ' With no items, selectedItem returns Nothing, this call raises, and the empty
                ' Catch ends the tick before the title is drawn.
                drawText(selectedItem().getCaption(), xP, yBase, Color.Black)

                If title <> "" Then
                    drawRect(xP + xOff, yTitle + yOff, w * 1.045, h * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(xP + xOff, yTitle + yOff, w * 1.015, h * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(title, xTitle - xOff * 0.02, yTitle - yOff * 0.3, Color.Black, False, True, 0.4)
                End If
            End If

        Catch
        End Try
    End Sub

#Region "itens"

    'item
    Public Function addItem(sName As String, sCaption As String, Optional sValue As String = "") As TMenuItem

        ' latestItemCreated is cleared first, so a rejected duplicate leaves it Nothing rather
        ' than pointing at an older item.
        latestItemCreated = Nothing

        ' Only non-empty names are checked for duplicates, so several items may share an empty
        ' name.
        If sName <> "" Then
            For Each m As TMenuItem In itens
                If m.name = sName Then Return Nothing
            Next
        End If

        latestItemCreated = New TMenuItem(sName, sCaption)
        itens.Add(latestItemCreated)
        latestItemCreated.value = sValue
        Return latestItemCreated
    End Function

#End Region

End Class
