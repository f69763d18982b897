' Provides two helpers for a script running inside GTA. CustomIniFile reads and writes typed
' settings in an INI file and writes a missing setting back with its default. TMenu keeps a list
' of TMenuItem entries and a selected index: keyDown moves the selection and reports what
' happened, and menuTick, called on every tick while bMenuOn is set, draws the list through native
' calls. The two classes share no state.
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

''' <summary>
''' Settings are looked up with the marker "-66 6.666.666" passed as the default read value, so
''' getting that marker back means the key is absent.
''' </summary>
Public Class CustomIniFile

    ''' <summary>
    ''' Set once by the constructor and used by every read and write.
    ''' </summary>
    Private iniFile As String

    ''' <summary>
    ''' Builds a path under .\Scripts\ named after the running assembly. If getting the location
    ''' throws, it returns a fixed fallback name instead.
    ''' </summary>
    Private Function getMainIniFile() As String
        Try
            Dim iniName As String = IO.Path.GetFileName(Assembly.GetExecutingAssembly().Location)
            ' Drops the last four characters, the ".dll". "Menu.dll" becomes "Menu", then "Menu.ini".
            If iniName.Length > 4 Then
                iniName = iniName.Substring(0, iniName.Length - 4)
            End If
            iniName &= ".ini"
            Return ".\Scripts\" & iniName
        Catch ex As Exception
        End Try
        Return ".\Scripts\NIBModErrorFileCreation"
    End Function

    ''' <summary>
    ''' A missing key returns sDefault and writes it when bWriteDefault is True. When bWriteDefault
    ''' is False, the marker string itself comes back. A stored value equal to the marker also
    ''' counts as missing.
    ''' </summary>
    Public Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String, Optional ByVal bWriteDefault As Boolean = True) As String
        Dim val As String = ReadINI(sOption, sCategory, "-666.666.666")
        If bWriteDefault AndAlso val = "-666.666.666" Then
            WriteINI(sOption, sCategory, sDefault)
            Return sDefault
        End If
        Return val
    End Function

    ''' <summary>
    ''' Parsing is case-sensitive (ignoreCase False). An unknown or empty name, or the marker read
    ''' back when bWriteDefault is False, makes Enum.Parse throw, so kDefault is returned.
    ''' </summary>
    Public Function settingsGetKey(ByVal sOption As String, ByVal sCategory As String, ByVal kDefault As Keys, Optional ByVal bWriteDefault As Boolean = True) As Keys
        Dim val As String = ReadINI(sOption, sCategory, "-666.666.666")
        If bWriteDefault AndAlso val = "-666.666.666" Then
            WriteINI(sOption, sCategory, kDefault.ToString)
            Return kDefault
        End If
        Try
            Return [Enum].Parse(GetType(Keys), val, False)
        Catch ex As Exception
        End Try
        Return kDefault
    End Function

    ''' <summary>
    ''' The value is parsed up to three times with the current culture, so files written under
    ''' another decimal separator still load. Example: in a culture that uses "." as the separator,
    ''' "1,5" fails the first parse and is unchanged by the first replace. The second replace turns
    ''' it into "1.5", which gives 1.5.
    ''' </summary>
    Public Function settingsGetDouble(ByVal sOption As String, ByVal sCategory As String, ByVal dDefault As Double, Optional ByVal bWriteDefault As Boolean = True) As Double
        Dim val As String = ReadINI(sOption, sCategory, "-666.666.666")
        If bWriteDefault AndAlso val = "-666.666.666" Then
            WriteINI(sOption, sCategory, dDefault)
            Return dDefault
        End If
        Dim ret As Double
        If Double.TryParse(val, Globalization.NumberStyles.Float, Nothing, ret) Then
            Return ret
        End If
        ' In a culture with a comma separator, "1.5" fails under NumberStyles.Float because group
        ' separators are not allowed. This replace turns it into "1,5".
        val = val.Replace(".", ",")
        If Double.TryParse(val, Globalization.NumberStyles.Float, Nothing, ret) Then
            Return ret
        End If
        ' The previous step turned every dot into a comma, so this replace leaves the string with
        ' dots only.
        val = val.Replace(",", ".")
        If Double.TryParse(val, Globalization.NumberStyles.Float, Nothing, ret) Then
            Return ret
        End If
        ' Reached when all three parses fail, for example on the marker with its two dots.
        Return dDefault
    End Function

    ''' <summary>
    ''' Unlike the other getters, this one has no early return after writing the default. The marker
    ''' it read then fails Integer.TryParse, and the Catch returns iDefault. Any text that is not a
    ''' plain integer also gives iDefault.
    ''' </summary>
    Public Function settingsGetInt32(ByVal sOption As String, ByVal sCategory As String, ByVal iDefault As Integer, Optional ByVal bWriteDefault As Boolean = True) As Integer
        Dim val As String = ReadINI(sOption, sCategory, "-666.666.666")
        If bWriteDefault AndAlso val = "-666.666.666" Then
            WriteINI(sOption, sCategory, iDefault)
        End If
        Dim ret As Double
        Try
            If Not Integer.TryParse(val, ret) Then
                Throw New Exception("error")
            End If
        Catch ex As Exception
            ret = iDefault
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' An empty sFile selects the assembly-named file. The constructor throws if the file is still
    ''' absent after trying to create it, so a built object always points at an existing file.
    ''' </summary>
    Public Sub New(Optional ByVal sFile As String = "")
        If (sFile <> "") Then
            iniFile = sFile
        Else
            iniFile = getMainIniFile()
        End If
        iniFile = Kernel32.MapPath(iniFile)
        If Not checkIniExists() Then Throw New Exception("Can't create the .ini file: " & iniFile)
    End Sub

    ''' <summary>
    ''' The 500 passed as the buffer size limits how much of a stored value comes back. A missing
    ''' key yields default_value.
    ''' </summary>
    Public Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim tmpStr As New StringBuilder(500)
        tmpStr.Clear()
        GetPrivateProfileString(section_name, key_name, default_value, tmpStr, 500, iniFile)
        Return tmpStr.ToString
    End Function

    Public Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    ''' <summary>
    ''' Stores True as "1" and False as "0". No getter in this class reads these back as Boolean.
    ''' </summary>
    Public Sub WriteINIBool(ByVal key_name As String, ByVal section_name As String, ByVal value As Boolean)
        If value Then
            WritePrivateProfileString(section_name, key_name, "1", iniFile)
        Else
            WritePrivateProfileString(section_name, key_name, "0", iniFile)
        End If
    End Sub

    ''' <summary>
    ''' Creates an empty file when none exists and disposes the writer at once, so the file is not
    ''' left open. It then reports whether the file exists.
    ''' </summary>
    Private Function checkIniExists() As Boolean
        If Not File.Exists(iniFile) Then
            File.CreateText(iniFile).Dispose()
        End If
        Return File.Exists(iniFile)
    End Function

End Class

''' <summary>
''' The menu is drawn only while bMenuOn is True. The caller must run menuTick every frame and pass
''' key presses to keyDown.
''' </summary>
Public Class TMenu

    Public itens As New List(Of TMenuItem)
    Public title As String
    ''' <summary>
    ''' May fall outside the list after navigation on an empty list. selectedItem resets any
    ''' out-of-range value to 0.
    ''' </summary>
    Public index As Short = 0
    Public width As Double = 0.2
    Public bLoopList As Boolean = True
    ''' <summary>
    ''' Starts at construction time, so every key returns none for the first 500 ms. keyDown only
    ''' reads this field and never sets it.
    ''' </summary>
    Public userInputTimer As DateTime = Now
    Private bUpDownSupport As Boolean = True
    Public bMenuOn As Boolean = False

    ''' <summary>
    ''' Script names that closeMenu queues and menuTick polls until a native check reports true.
    ''' </summary>
    Private sCheckScriptLoaded As New List(Of String)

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
        Public answerMode As menuResult = menuResult.selectItem
        Public obj As Object
        Public latestItemCreated As TMenuItem = Nothing

        Public Sub New(ByVal sName As String, ByVal sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' Appends value directly after caption with no separator. For example, caption "Speed: "
        ''' with value "5" shows "Speed: 5".
        ''' </summary>
        Public Function getCaption() As String
            If value <> "" Then
                Return caption & value
            End If
            Return caption
        End Function
    End Class

    Public Sub New(ByVal sTitle As String)
        title = sTitle
    End Sub

    ''' <summary>
    ''' Returns the first item with that name, or Nothing. addItem refuses duplicate non-empty
    ''' names, so such a match is unique.
    ''' </summary>
    Public Function findItem(ByVal sName As String) As TMenuItem
        For Each it As TMenuItem In itens
            If it.name = sName Then
                Return it
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For example, with userInputTimer set 300 ms ago this returns True and keyDown ignores input.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 500
    End Function

    Public Function keyDown(ByVal e As Windows.Forms.Keys) As menuResult
        If userInputInProgress() Then Return menuResult.none
        If bMenuOn Then
            ' AndAlso binds tighter than OrElse, so bUpDownSupport gates only Keys.Up. PageUp and
            ' NumPad8 always move. With 3 items at index 0, bLoopList wraps to 2; otherwise the
            ' index stays 0.
            If e = Keys.Prior OrElse e = Keys.NumPad8 OrElse e = Keys.Up AndAlso bUpDownSupport Then
                index -= 1
                If index < 0 Then
                    If bLoopList Then
                        index = itens.Count - 1
                    Else
                        index = 0
                    End If
                End If
                Return menuResult.navigate
            End If
            If e = Keys.Next OrElse e = Keys.NumPad2 OrElse e = Keys.Down AndAlso bUpDownSupport Then
                index += 1
                ' On an empty list without looping, this sets index to -1, which selectedItem
                ' later resets.
                If index > itens.Count - 1 Then
                    If bLoopList Then
                        index = 0
                    Else
                        index = itens.Count - 1
                    End If
                End If
                Return menuResult.navigate
            End If
            ' An item named "close" hides the menu but still returns its answerMode, so the caller
            ' sees the selection too.
            If e = Keys.Return OrElse e = Keys.NumPad5 Then
                If selectedItem() Is Nothing Then Return menuResult.none
                If selectedItem.name = "close" Then
                    closeMenu()
                End If
                Return itens(index).answerMode
            End If
            If e = Keys.NumPad0 Then
                closeMenu()
            End If
        End If
        Return menuResult.none
    End Function

    ''' <summary>
    ''' With an empty list it shows a subtitle and returns Nothing. Both keyDown and menuTick call
    ''' it each time, so the subtitle repeats.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If (itens.Count = 0) Then
            GTA.UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If
        If index < 0 OrElse index > itens.Count - 1 Then index = 0
        Return itens(index)
    End Function

    Private timerAux As DateTime = Now
    ''' <summary>
    ''' Set by menuTick when its player check fires and cleared here, so the native call below runs
    ''' once per such event.
    ''' </summary>
    Private bRestorePhone As Boolean = False
    ''' <summary>
    ''' The name is queued only if it is not already present, so repeated closes never add a second
    ''' entry.
    ''' </summary>
    Public Sub closeMenu()
        bMenuOn = False
        If bRestorePhone Then
            bRestorePhone = False
            Native.Function.Call(&H6EB5F71AA68F2E8E, "cellphone_controller")
            If Not sCheckScriptLoaded.Contains("cellphone_controller") Then
                sCheckScriptLoaded.Add("cellphone_controller")
                GTA.UI.ShowSubtitle("request")
            End If
        End If
    End Sub

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    ''' <summary>
    ''' An uninitialized Color equals Nothing and is drawn black. The colour channels are passed as
    ''' R, G, B, A.
    ''' </summary>
    Public Shared Sub drawRect(ByVal xPerc As Double, ByVal yPerc As Double, ByVal wPerc As Double, ByVal hPerc As Double, ByVal col As Color)
        If col = Nothing Then
            col = System.Drawing.Color.Black
        End If
        Native.Function.Call(&H3A618A217E5154F0, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub


    ''' <summary>
    ''' The styling calls pass font, size, colour, centering and shadow flags in turn, before the
    ''' final call that takes the position. Any of them left out would let the previous draw's
    ''' setting carry over.
    ''' </summary>
    Public Shared Sub drawText(ByVal sText As String, ByVal xPerc As Double, ByVal yPerc As Double, Optional ByVal col As Color = Nothing, Optional ByVal centered As Boolean = False, Optional ByVal dropShadow As Boolean = True, Optional ByVal sizeCoef As Double = 0.3, Optional ByVal font As Short = 0)
        If col = Nothing Then
            col = System.Drawing.Color.White
        End If
        Native.Function.Call(&H66E0276CC5F6B9DA, font)
        Native.Function.Call(&H7C837F9A01C34C9, 0.0#, sizeCoef)
        Native.Function.Call(&HBE6B23FFA53FB442, col.R, col.G, col.B, col.A)
        Native.Function.Call(&HC02F4DBFB51D988B, centered)
        If (dropShadow) Then
            Native.Function.Call(&H465C84BC39F1C351, 1, 1, 1, 1, 1)
        Else
            Native.Function.Call(&H465C84BC39F1C351, 0, 0, 0, 0, 0)
        End If
        Native.Function.Call(&H441603240D202FA6, 0, 0, 0, 0, 0)
        Native.Function.Call(&H25FBB336DF1804CB, "STRING")
        Native.Function.Call(&H6C188BE134E074AA, sText)
        Native.Function.Call(-3674552073055540649, xPerc, yPerc)
    End Sub

    Public latestItemCreated As TMenuItem = Nothing
    ''' <summary>
    ''' Runs in two independent Try blocks, so a failure in polling the queued scripts does not stop
    ''' the menu from drawing.
    ''' </summary>
    Public Sub menuTick()
        Try
            ' A queued name is removed once the check returns true and its two calls have run.
            For i As Integer = sCheckScriptLoaded.Count - 1 To 0 Step -1
                ' Walking the list from the end lets RemoveAt drop the current entry without
                ' shifting any entry still to be visited.
                Dim name = sCheckScriptLoaded(i)
                If (Native.Function.Call(Of Boolean)(-1815901471284420879, name)) Then
                    Native.Function.Call(&HE81651AD79516E48, name)
                    Native.Function.Call(&HC90D2DCACD56184C, name)
                    sCheckScriptLoaded.RemoveAt(i)
                End If
            Next
        Catch ex As Exception
            GTA.UI.ShowSubtitle(ex.Message)
        End Try

        Try
            If bMenuOn Then
                ' The player check runs at most every 100 ms, not every frame. When it returns
                ' true, it makes its native calls and arms bRestorePhone for the next closeMenu.
                If Now.Subtract(timerAux).TotalMilliseconds > 100 Then
                    timerAux = Now
                    If (Native.Function.Call(Of Boolean)(&H2AFE52F782F25775, GTA.Game.Player.Character)) Then
                        Native.Function.Call(&H3BC861DF703E5097)
                        Native.Function.Call(&H9DC711BC69C548DF, "cellphone_flashhand")
                        Native.Function.Call(&H9DC711BC69C548DF, "cellphone_controller")
                        bRestorePhone = True
                    End If
                End If
                ' Never assigned, so drawText receives an empty Color and draws unselected
                ' captions in white.
                Dim col As Color
                'vanilla Fonts: 0 = chalet london, 4 = house script, 7 = Chalet comprimed

                Dim menuPadding As Double = 0.015
                Dim lineHeight As Double = 0.028
                Dim x, y, w, h, xOff, yOff, tempYPointer, titleX, titleY As Double
                x = menuPadding
                y = 0.025
                w = width
                h = 0.027

                ' Rectangles are placed at x + xOff and y + yOff while text uses x and y. With the
                ' default width 0.2, xOff = 0.097 and yOff = 0.0115, so boxes sit nearly half
                ' their size right of and below the text origin.
                xOff = w * 0.5 - 0.003
                yOff = h * 0.5 - 0.002
                tempYPointer = y
                titleY = y
                titleX = x

                ' A title moves the first row down by 1.5 × 0.028 = 0.042, from 0.025 to 0.067,
                ' leaving the first slot for the title bar.
                If title <> "" Then
                    y += lineHeight * 1.5
                End If
                For i As Short = 0 To itens.Count - 1
                    Dim item = itens(i)
                    ' The selected row is skipped here and only its y is remembered. It is drawn
                    ' afterwards so its larger highlight overlaps its neighbours.
                    If index <> i Then
                        drawRect(x + xOff, y + yOff, w, h, Color.FromArgb(150, 0, 0, 0))
                        drawText(item.getCaption, x, y, col,, , 0.3, 0)
                    Else
                        tempYPointer = y
                    End If
                    y += lineHeight
                Next

                'selected item
                y = tempYPointer
                ' Four boxes shrink from w + 0.0085 down to w, producing black, blue, black and
                ' white rings, with black text on the innermost white box.
                drawRect(x + xOff, y + yOff, w + 0.0085, h + 0.017, Color.FromArgb(200, 0, 0, 0))
                drawRect(x + xOff, y + yOff, w + 0.005, h + 0.01, Color.FromArgb(200, 25, 200, 255))
                drawRect(x + xOff, y + yOff, w + 0.0025, h + 0.005, Color.FromArgb(200, 0, 0, 0))
                drawRect(x + xOff, y + yOff, w, h, Color.FromArgb(200, 255, 255, 255))
                ' With no items, selectedItem returns Nothing and getCaption throws. The outer
                ' Catch then ends the tick, so the title is not drawn.
                drawText(selectedItem.getCaption, x, y, Color.Black,,, 0.3, 0)

                'title
                If title <> "" Then
                    ' The title is drawn last, over the row area it reserved at titleY, using
                    ' larger text (0.4) than the rows (0.3).
                    drawRect(x + xOff, titleY + yOff, w * 1.045, h * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + xOff, titleY + yOff, w * 1.015, h * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(title, titleX - (xOff * 0.02), titleY - (yOff * 0.3), Color.Black,,, 0.4, 0)
                End If
            End If
        Catch
            'no need
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing and leaves latestItemCreated as Nothing when a non-empty name already
    ''' exists. Empty names are never checked, so they can repeat. The index parameter hides the
    ''' field of the same name, so adding an item never changes the selection. An index greater than
    ''' the count makes List.Insert throw.
    ''' </summary>
    Public Function addItem(ByVal sName As String, ByVal sCaption As String, Optional ByVal sValue As String = "", Optional ByVal index As Integer = -1) As TMenuItem
        latestItemCreated = Nothing
        If sName <> "" Then
            For Each it In itens
                If it.name = sName Then
                    Return Nothing
                End If
            Next
        End If
        Dim newItem As New TMenuItem(sName, sCaption)
        If index < 0 Then
            itens.Add(newItem)
        Else
            itens.Insert(index, newItem)
        End If
        latestItemCreated = newItem
        latestItemCreated.value = sValue
        Return latestItemCreated
    End Function

End Class
