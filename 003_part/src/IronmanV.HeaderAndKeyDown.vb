' Turns keyboard input into actions for a game script: weapon-mode hotkeys while armor is worn,
' hotkeys that swap the active armor, and two menus. The main menu holds setting toggles and armor
' entries, and the armor editor adjusts each part's position and rotation offsets. Each key goes
' to mMenu first, and mArmorEdit sees it only if mMenu did not report a selection. Both paths
' change the shared ActiveArmor, lstArmorBuilder and iArmorPartIndex. checkMenu polls an ini value
' once a second so the menu can be reopened on request, and jarvisSpeech plays a random clip with
' a random pause between clips.
Imports GTA
Imports GTA.Math
Imports System.Media

Partial Public Class IronmanV
    Inherits Script
    ''' <summary>
    ''' Passed to _moddingMethods.message each time the active armor is changed or unequipped.
    ''' </summary>
    Private scriptName As String = "Ironman V v1.3.5"
    Private iniFileName As String = "IronmanV"
    Private licenseKey As String = "xxxxxxxxxx"
    ''' <summary>
    ''' A relative path, so it resolves against the process's current directory.
    ''' </summary>
    Private sAudioPath As String = ".\scripts\IronmanV Files\"

    ''' <summary>
    ''' Declared without New; jarvisSpeech calls rnd.Next, so rnd must be assigned before the first
    ''' speech call.
    ''' </summary>
    Private Shared rnd As Random

    Public mMenu As TMenu
    Public mArmorEdit As TMenu
    Private iniFile As CustomIniFile

    ''' <summary>
    ''' Time of the last ini poll in checkMenu, which limits polling to once per second.
    ''' </summary>
    Private dtLastCheckMenu As DateTime = Now

    Private Shared _moddingMethods As moddingMethods

    ''' <summary>
    ''' Opens the editor shortcut together with controlKey; setting controlKey to Keys.None removes
    ''' the need for a modifier.
    ''' </summary>
    Private armorEditKey As Keys = Keys.N
    Private controlKey As Keys = Keys.LControlKey

    Private iniSettings As CustomIniFile
    Private bFirstTick As Boolean = True
    Private dtStartTime As DateTime

    Private Shared updated As Boolean

    ''' <summary>
    ''' The three clip pools for jarvisSpeech types 0, 1 and 2; each pool needs at least one entry
    ''' before it is used.
    ''' </summary>
    Private Shared jarvisStartUp As List(Of THelper.NIBSoundPlayer)
    Private Shared jarvisOnFoot As List(Of THelper.NIBSoundPlayer)
    Private Shared jarvisFiles As List(Of THelper.NIBSoundPlayer)
    Private Shared dtLastJarvisSay As DateTime
    ''' <summary>
    ''' The pause in milliseconds that must pass after dtLastJarvisSay before another clip may play.
    ''' </summary>
    Private Shared dtJarvisNextTalk As Integer
    Private Shared sndArmorAttented As SoundPlayer
    Private Shared sndArmorBootSuit As SoundPlayer
    Private Shared sndArmorTakedown As SoundPlayer
    Private Shared sndEMP As SoundPlayer
    Private Shared bFirstStart As Boolean
    Private mdlEMPDevice As Model
    Private Shared intEMP As Integer
    Private Shared sndArmorInflightNextVoice As Integer
    Private Shared sndShieldRegenNextVoice As Integer
    Private Shared sndArmorInflightMsg As THelper.NIBSoundPlayer
    Private Shared sndArmorShieldRegen As THelper.NIBSoundPlayer

    Private Shared mdlTitanium As Model
    Private Shared mdlGold As Model
    Private Shared mdlBronze As Model
    Private Shared mdlBleFin As Model

    Private selectedArmor As TArmor

    ''' <summary>
    ''' Default bindings for the armor's actions; hotkeyWeaponConfig is the modifier that must be
    ''' held for the per-armor hotkeys in keyDown.
    ''' </summary>
    Private hotkeyLaserBeam As Keys = Keys.E
    Private hotkeyShield As Keys = Keys.Q
    Private hotkeyRepulsor As Keys = Keys.LButton
    Private hotkeyNear As Keys = Keys.ControlKey
    Private hotkeyFar As Keys = Keys.ShiftKey
    Private hotkeyRepulsorBeam As Keys = Keys.RButton
    Private hotkeyWeapon1 As Keys = Keys.D1
    Private hotkeyWeapon2 As Keys = Keys.D2
    Private hotkeyWeapon3 As Keys = Keys.D3
    Private hotkeyWeapon4 As Keys = Keys.D4
    Private hotkeyWeapon5 As Keys = Keys.D5
    Private hotkeyWeapon6 As Keys = Keys.D6
    Private hotkeyWeaponConfig As Keys = Keys.ControlKey
    Private hotkeyWeaponNightVision As Keys = Keys.I

    ''' <summary>
    ''' Index into ActiveArmor.armor.armorParts of the part being edited; keyDown wraps it to stay
    ''' within 0..Count-1, and closeArmorList resets it to 0.
    ''' </summary>
    Private iArmorPartIndex As Integer = 0

    Private shrMovementDirection As Short = 0
    Private Shared scriptInterval As Short

    Private dtMessageShown As DateTime
    Private dtTargetIndicator As DateTime
    Private Shared lastEntSelected As Entity
    Private Shared bToggleCamera As Boolean
    Private Shared bFirstPersonLock As Boolean
    Private dtToggleCamera As DateTime = Now

    Private bKeypadPressed As Boolean = False
    Private bKeypadModifier As Boolean = False

    Private dtKeyDownCheck As DateTime = Now

    Private Shared bDrawCrosshair As Boolean
    Private Shared bDrawHUD As Boolean
    Private Shared bUseOldHUD As Boolean
    Private Shared bCrashCollision As Boolean

    Private lsMenuEasyFXs As New List(Of TActiveArmor)

    Private dtDelayEasyFXBuffering As DateTime
    Private timeDelayEasyFXBuffering As Short = 2
    Private randomizeAnimations As Object = 4
    Private numOfAnimationRepetition As Integer = 60000

    Private Shared gameBodyPartDensity As Integer
    Private Shared gameBodyPartBasedDamage As Double
    Private Shared bBloodyOverlay As Boolean

    Private Shared iFreeCameraControlZoom As Double
    Private Shared iFreeCameraControlZoomSpeed As Double

    Private freeCamOffsetPos As Vector3

    Private bToggleFreeCameraAimedAtPlayer As Boolean = True
    Private Shared vctFreeCamMouseDelta As Vector2
    Private Shared dblFreeCamSpeed As Double
    Private Shared iFreeCamMode As Integer
    Private Shared GameCamera As Camera
    Private Shared bFreeCamera As Boolean
    Private Shared iFreeCamTimer As Integer
    Private bShowWaypoint As Boolean = True
    Private Shared bFreeCamera_Selfie As Boolean

    Private Shared vctClockCur As Vector3
    Private vctFreeCamWorldDrag As Vector3
    Private bToggleArmor As Boolean = True
    Private Shared dblHeadingOffset As Double

    Private Shared bGhostMode As Boolean

    Private Shared bForceFly As Boolean

    Private Shared lastEntCloned As Entity
    Private Shared lstMenuCloneList As List(Of Integer)

    Private Shared lastEntSelectedEdit As Entity

    Private shrWeaponSelected As Short = 50
    Private shrWeaponSelectedPrev As Short = 10
    Private shrWeaponSelectedLast As Short = 0
    Private shrPreviousWeaponSelected As Short = 10
    Private Shared lstWeapon As List(Of TWeapon)
    Private vctArmorBuilderOffset As Vector3
    Private Shared vctMenuOffset As Vector2
    Private ActiveArmor As TActiveArmor

    Private Shared _animFist As THelper.TAnimDict
    Private Shared _animRSwipe1 As THelper.TAnimDict
    Private Shared _animMeleeDis As THelper.TAnimDict
    Private Shared _animMeleeCloseRange As THelper.TAnimDict
    Private Shared _animIRaiseEleShock As THelper.TAnimDict
    Private Shared _animIRaiseEleShockLigh As THelper.TAnimDict
    Private Shared _animIRaiseEleShockIntense As THelper.TAnimDict
    Private Shared _animExtra1 As THelper.TAnimDict
    Private Shared _animExtra2 As THelper.TAnimDict
    Private Shared _animExtra3 As THelper.TAnimDict
    Private Shared _animExtra4 As THelper.TAnimDict
    Private Shared _animExtra5 As THelper.TAnimDict
    Private Shared _animExtra6 As THelper.TAnimDict

    Private Shared mdlRepulsor As Model
    Private Shared mdlParaDrop As Model

    ''' <summary>
    ''' Armors that can be chosen either through menu entries named by their numeric id or through
    ''' each armor's own hotkey.
    ''' </summary>
    Private Shared lstArmorBuilder As List(Of TArmor)

    ''' <summary>
    ''' Called repeatedly, this does work at most once every 1000 ms. For example, a call 300 ms
    ''' after the last check returns at once.
    ''' </summary>
    Private Sub checkMenu()
        Dim nowTime As DateTime = Now
        Dim dtDiff As TimeSpan = nowTime.Subtract(dtLastCheckMenu)

        If dtDiff.TotalMilliseconds > 1000 Then
            dtLastCheckMenu = Now

            ' A request is made by writing the script name under menu/display; blanking the value
            ' consumes it, so the next poll does not reopen the menu again.
            If iniFile.settingsGetString("menu", "display", "", True) = THelper.getScriptname Then
                iniFile.WriteINI("menu", "display", "")

                ' Closing before showing makes the menu reappear even if it was already open.
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Takes the tick interval from the shared scriptInterval as it stands at construction, and
    ''' records the start time with the first-tick flag set.
    ''' </summary>
    Sub New()
        Interval = scriptInterval
        bFirstTick = True
        dtStartTime = Now
    End Sub
    ''' <summary>
    ''' Type 0, 1 or 2 chooses the clip pool; any other type restarts the pause but plays nothing.
    ''' While dtLastJarvisSay still holds its default DateTime value, the elapsed time is huge, so
    ''' the first call plays.
    ''' </summary>
    Public Shared Sub jarvisSpeech(type As Integer)
        Dim nowTime As DateTime = Now
        Dim dtDiff As TimeSpan = nowTime.Subtract(dtLastJarvisSay)

        If dtDiff.TotalMilliseconds > dtJarvisNextTalk Then
            dtLastJarvisSay = Now
            ' rnd.Next's upper bound is exclusive, so the next pause is 10000–19999 ms. For
            ' example, with 15000 drawn, a call 12 s later is skipped and one 16 s later plays.
            dtJarvisNextTalk = rnd.Next(10000, 20000)

            If type = 0 Then
                ' Next(0, Count) gives an index from 0 to Count-1; an empty pool gives 0, and
                ' indexing it throws after the timer has already been reset.
                jarvisStartUp(rnd.Next(0, jarvisStartUp.Count)).play(True)
            ElseIf type = 1 Then
                jarvisOnFoot(rnd.Next(0, jarvisOnFoot.Count)).play(True)
            ElseIf type = 2 Then
                jarvisFiles(rnd.Next(0, jarvisFiles.Count)).play(True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs after every weapon-mode hotkey. It plays a sound on the player, puts the laser back to
    ''' Standard, resets the missiles, empties the shared weapon list and sets the two attack flags.
    ''' </summary>
    Private Sub disableEMP()
        THelper.playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_ON", Game.Player.Character, "")
        ActiveArmor.laserBeamType = TLaserType.Standard
        ActiveArmor.resetMissiles()
        ' lstWeapon is Shared, so clearing it affects every instance of the class.
        lstWeapon.Clear()
        ActiveArmor.bClearAttackAnims = False
        ActiveArmor.bPrepareMissileLaunch = True
    End Sub
    ''' <summary>
    ''' Handles each key press in this order: editor shortcut, weapon keys, armor hotkeys, main
    ''' menu, editor menu, Ctrl+E, then arrow nudging.
    ''' </summary>
    Public Sub keyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        ' The shortcut closes both menus; it does not open either one.
        If e.KeyCode = armorEditKey Then
            If (controlKey = Keys.None OrElse THelper._iskeyPressed(controlKey)) Then
                mArmorEdit.closeMenu()
                mMenu.closeMenu()
            End If
        End If

        ' Weapon keys count only while armor is equipped; the ElseIf chain applies at most one
        ' mode per key.
        If ActiveArmor.bArmorEquipped Then
            If e.KeyCode = hotkeyWeaponNightVision Then
                ActiveArmor.toggleNightVision()
            ElseIf e.KeyCode = hotkeyWeapon1 Then 'Machine Gun
                ActiveArmor.setGunModeID(TGunMode.machineGun)
                disableEMP()
            ElseIf e.KeyCode = hotkeyWeapon2 Then 'Darts
                ActiveArmor.setGunModeID(TGunMode.darts)
                disableEMP()
            ElseIf e.KeyCode = hotkeyWeapon3 Then 'Missiles
                ActiveArmor.setGunModeID(TGunMode.missiles)
                disableEMP()
            ElseIf e.KeyCode = hotkeyWeapon4 Then 'Repulsor Blast
                ActiveArmor.setGunModeID(TGunMode.handRep)
                disableEMP()
            ElseIf e.KeyCode = hotkeyWeapon5 Then 'Repulsor beam
                ActiveArmor.setGunModeID(TGunMode.chestRep)
                disableEMP()
            ElseIf e.KeyCode = hotkeyWeapon6 Then 'Repulsor beam 2x
                ActiveArmor.setGunModeID(TGunMode.handRep2x)
                disableEMP()
            End If

            ' Checked outside the chain, so a key bound to both a weapon and the laser beam
            ' triggers both.
            If e.KeyCode = hotkeyLaserBeam Then 'switchLaserBeamPower
                cycleLaserBeamPower()
            End If
        End If

        ' While either menu is waiting for typed input, all hotkey and menu handling is skipped,
        ' so the typed characters are not treated as commands.
        If Not (mMenu.userInputInProgress OrElse mArmorEdit.userInputInProgress) Then
            ' By default Ctrl plus the armor's hotkey selects it; with hotkeyWeaponConfig set to
            ' Keys.None, the bare key is enough.
            If lstArmorBuilder.Count > 0 AndAlso (hotkeyWeaponConfig = Keys.None OrElse THelper._iskeyPressed(hotkeyWeaponConfig)) Then
                For Each o In lstArmorBuilder
                    ' The loop does not exit on a match. If several armors share one key, each is
                    ' applied in turn and the last one stays active.
                    If o.hotkey <> Keys.None AndAlso o.hotkey = e.KeyCode Then
                        Dim bArmorEquipped As Boolean = False

                        ' The equipped state is remembered and passed to the new armor's
                        ' toggleArmor call, so the new armor is equipped only if the previous one
                        ' was worn.
                        If ActiveArmor.bArmorEquipped Then
                            ActiveArmor.toggleArmor(False, True)
                            bArmorEquipped = True
                        End If

                        bToggleArmor = True

                        ActiveArmor.armor = o

                        ActiveArmor.toggleArmor(bArmorEquipped, False)

                        _moddingMethods.message(scriptName)
                    End If
                Next
            End If

            ' mMenu.keyDown runs for every key; mArmorEdit.keyDown is reached only when mMenu did
            ' not report selectItem.
            If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
                If mMenu.selectedItem.name = "unequip" Then
                    If ActiveArmor.bArmorEquipped Then
                        bToggleArmor = True
                        ActiveArmor.toggleArmor(False, False)
                        _moddingMethods.message(scriptName)
                    Else
                        UI.ShowSubtitle("No armor to unequip...")
                    End If
                ElseIf mMenu.selectedItem.name = "toggleHelmet" Then
                    If ActiveArmor.bArmorEquipped Then
                        ActiveArmor.toggleHelmet()
                    Else
                        UI.ShowSubtitle("You need to equip a armor first...", 5000)
                    End If
                ElseIf mMenu.selectedItem.name = "bDrawCrosshair" Then
                    ' Each setting below follows the same steps: flip the Shared flag, save it
                    ' under "general" in iniSettings, and show the new value, which CStr renders
                    ' as "True" or "False".
                    bDrawCrosshair = Not bDrawCrosshair
                    iniSettings.WriteINIBool("bDrawCrosshair", "general", bDrawCrosshair)
                    mMenu.selectedItem.value = CStr(bDrawCrosshair)
                ElseIf mMenu.selectedItem.name = "bShowWaypoint" Then
                    bShowWaypoint = Not bShowWaypoint
                    iniSettings.WriteINIBool("bShowWaypoint", "general", bShowWaypoint)
                    mMenu.selectedItem.value = CStr(bShowWaypoint)
                ElseIf mMenu.selectedItem.name = "bDrawHUD" Then
                    bDrawHUD = Not bDrawHUD
                    iniSettings.WriteINIBool("bDrawHUD", "general", bDrawHUD)
                    mMenu.selectedItem.value = CStr(bDrawHUD)
                ElseIf mMenu.selectedItem.name = "bUseOldHUD" Then
                    bUseOldHUD = Not bUseOldHUD
                    iniSettings.WriteINIBool("bUseOldHUD", "general", bUseOldHUD)
                    mMenu.selectedItem.value = CStr(bUseOldHUD)
                ElseIf mMenu.selectedItem.name = "bCrashCollision" Then
                    bCrashCollision = Not bCrashCollision
                    iniSettings.WriteINIBool("bCrashCollision", "general", bCrashCollision)
                    mMenu.selectedItem.value = CStr(bCrashCollision)
                ElseIf mMenu.selectedItem.name = "close" Then
                Else
                    ' Any other item is treated as an armor entry; closeArmorList reads its name
                    ' as a numeric armor id.
                    closeArmorList()
                End If
            ElseIf mArmorEdit.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
                ' The prompt accepts up to 32 characters, and userInputTimer is stamped both
                ' before and after the blocking GetUserInput call.
                If mArmorEdit.selectedItem.name = "name" Then
                    mArmorEdit.userInputTimer = Now

                    Dim str As String = Game.GetUserInput(32)

                    ' Blank or whitespace-only input keeps the current name.
                    If str.Trim <> "" Then
                        mArmorEdit.selectedItem.value = str
                        ActiveArmor.armor.displayName = str
                    End If

                    mArmorEdit.userInputTimer = Now
                ElseIf mArmorEdit.selectedItem.name = "actualpart" Then
                    ' This Return also skips the arrow-key handling at the end of the method.
                    If ActiveArmor.armor.armorParts.Count = 0 Then
                        UI.ShowSubtitle("This armor don't have parts to be edited.")

                        Return
                    End If

                    ' Moves to the next part and wraps; with 3 parts, index 2 becomes 3 and then
                    ' 0. The label shows the number 1-based, for example "name (1)".
                    iArmorPartIndex += 1

                    If iArmorPartIndex > ActiveArmor.armor.armorParts.Count - 1 Then iArmorPartIndex = 0

                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).sName & " (" & iArmorPartIndex + 1 & ")"

                    refreshArmorEditSelectedItem()
                ElseIf mArmorEdit.selectedItem.name = "save" Then
                    ' After saving, the integer-named armor entries are removed from mMenu and
                    ' rebuilt by fillArmorData, then the view switches back to the main menu.
                    ActiveArmor.armor.saveCfg()

                    ' The loop walks backwards, so RemoveAt does not shift items that have not yet
                    ' been checked.
                    For i As Short = CShort(mMenu.itens.Count - 1) To 0 Step -1
                        Dim iTranslate As Integer = -1

                        If Integer.TryParse(mMenu.itens(i).name, iTranslate) Then
                            mMenu.itens.RemoveAt(i)
                        End If
                    Next

                    fillArmorData()

                    mArmorEdit.closeMenu()
                    mMenu.showMenu()
                ElseIf ActiveArmor.armor.armorParts.Count > 0 Then
                    If mArmorEdit.selectedItem.name = "offset_x" Then
                        ' Input of up to 10 characters is parsed with the current culture. Text
                        ' that does not parse leaves the value unchanged, but the part is still
                        ' re-attached and the editor refreshed.
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double

                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.X = dblVal

                            mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.X
                        End If

                        mArmorEdit.userInputTimer = Now

                        ' Re-attaching the part to the player makes the new offset visible right
                        ' away.
                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    ElseIf mArmorEdit.selectedItem.name = "offset_y" Then
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double
                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Y = dblVal

                            mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Y
                        End If
                        mArmorEdit.userInputTimer = Now

                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    ElseIf mArmorEdit.selectedItem.name = "offset_z" Then
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double
                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Z = dblVal

                            mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Z
                        End If
                        mArmorEdit.userInputTimer = Now

                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    ElseIf mArmorEdit.selectedItem.name = "rotation_x" Then
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double
                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.X = dblVal

                            mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.X
                        End If
                        mArmorEdit.userInputTimer = Now

                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    ElseIf mArmorEdit.selectedItem.name = "rotation_y" Then
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double
                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Y = dblVal

                            mArmorEdit.selectedItem.value =
                                ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Y
                        End If
                        mArmorEdit.userInputTimer = Now

                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    ElseIf mArmorEdit.selectedItem.name = "rotation_z" Then
                        Dim str As String = Game.GetUserInput(10)
                        Dim dblVal As Double
                        If Double.TryParse(str, dblVal) Then
                            ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Z = dblVal

                            mArmorEdit.selectedItem.value =
                                ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Z
                        End If
                        mArmorEdit.userInputTimer = Now

                        ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                        refreshArmorEditSelectedItem()
                    End If
                End If
            ElseIf mMenu.bMenuOn AndAlso e.KeyCode = Keys.E AndAlso THelper._iskeyPressed(Keys.LControlKey) Then
                ' The same eight fixed item names that canOpenEasyFXDialog excludes.
                If Not (mMenu.selectedItem.name = "unequip" OrElse
                    mMenu.selectedItem.name = "toggleHelmet" OrElse
                    mMenu.selectedItem.name = "bDrawCrosshair" OrElse
                    mMenu.selectedItem.name = "bShowWaypoint" OrElse
                    mMenu.selectedItem.name = "bDrawHUD" OrElse
                    mMenu.selectedItem.name = "bUseOldHUD" OrElse
                    mMenu.selectedItem.name = "bCrashCollision" OrElse
                    mMenu.selectedItem.name = "close") Then
                    If ActiveArmor.bArmorEquipped Then ActiveArmor.toggleArmor(False, True)

                    closeArmorList()

                    mMenu.closeMenu()

                    refreshArmorEditSelectedItem()

                    mArmorEdit.showMenu()
                End If
            End If

            ' Arrow keys nudge the selected field by 0.002; Shift doubles the step, Ctrl halves it
            ' and Left negates it. Rotations move 100 times the step, so Shift+Right adds 0.004 to
            ' an offset and 0.4 to a rotation.
            If mArmorEdit.bMenuOn AndAlso (e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.NumPad4 OrElse e.KeyCode = Keys.NumPad6) Then
                ' Editing needs at least one part, because armorParts(iArmorPartIndex) is used
                ' below.
                If ActiveArmor.armor.armorParts.Count = 0 Then
                    UI.ShowSubtitle("This armor don't have parts to be edited.")

                    Return
                End If

                Dim iIncDec As Double = 0.002

                If THelper._iskeyPressed(Keys.LShiftKey) Then
                    iIncDec = iIncDec * 2
                ElseIf THelper._iskeyPressed(Keys.LControlKey) Then
                    iIncDec *= 0.5
                End If

                If (e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.NumPad4) Then iIncDec *= -1

                If mArmorEdit.selectedItem.name = "offset_x" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.X += iIncDec
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.X
                ElseIf mArmorEdit.selectedItem.name = "offset_y" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Y += iIncDec
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Y
                ElseIf mArmorEdit.selectedItem.name = "offset_z" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Z += iIncDec
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Z
                ElseIf mArmorEdit.selectedItem.name = "rotation_x" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.X += iIncDec * 100
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.X
                ElseIf mArmorEdit.selectedItem.name = "rotation_y" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Y += iIncDec * 100
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Y
                ElseIf mArmorEdit.selectedItem.name = "rotation_z" Then
                    ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Z += iIncDec * 100
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Z
                ElseIf mArmorEdit.selectedItem.name = "actualpart" Then
                    If ActiveArmor.armor.armorParts.Count = 0 Then
                        UI.ShowSubtitle("This armor don't have parts to be edited.")

                        Return
                    End If

                    ' Steps through the parts in both directions with wraparound; with 3 parts,
                    ' Left from index 0 gives -1, which wraps to 2.
                    If iIncDec > 0 Then
                        iArmorPartIndex += 1
                    Else
                        iArmorPartIndex -= 1
                    End If

                    If iArmorPartIndex > ActiveArmor.armor.armorParts.Count - 1 Then
                        iArmorPartIndex = 0
                    ElseIf iArmorPartIndex < 0 Then
                        iArmorPartIndex = ActiveArmor.armor.armorParts.Count - 1
                    End If

                    ' refreshArmorEditSelectedItem then rewrites the "actualpart" label in its
                    ' 1-based form.
                    mArmorEdit.selectedItem.value = ActiveArmor.armor.armorParts(iArmorPartIndex).sName & " (" & iArmorPartIndex & ")"

                    refreshArmorEditSelectedItem()
                End If

                ' Runs after every arrow press in the editor, even when the selected item is none
                ' of the fields above.
                ActiveArmor.armor.armorParts(iArmorPartIndex).attach(Game.Player.Character)

                refreshArmorEditSelectedItem()
            End If
        End If
    End Sub
    ''' <summary>
    ''' True only while the main menu is open and the selected item is an armor entry rather than
    ''' one of the fixed setting or action items.
    ''' </summary>
    Private Function canOpenEasyFXDialog() As Boolean
        Return mMenu.bMenuOn AndAlso Not _
                  (mMenu.selectedItem.name = "unequip" OrElse
                   mMenu.selectedItem.name = "toggleHelmet" OrElse
                   mMenu.selectedItem.name = "bDrawCrosshair" OrElse
                   mMenu.selectedItem.name = "bShowWaypoint" OrElse
                   mMenu.selectedItem.name = "bDrawHUD" OrElse
                   mMenu.selectedItem.name = "bUseOldHUD" OrElse
                   mMenu.selectedItem.name = "bCrashCollision" OrElse
                   mMenu.selectedItem.name = "close")
    End Function
    ''' <summary>
    ''' Always refreshes the name. The part fields are filled only when parts exist, and
    ''' iArmorPartIndex must already be within range.
    ''' </summary>
    Private Sub refreshArmorEditSelectedItem()
        mArmorEdit.findItem("name").value = ActiveArmor.armor.displayName

        If ActiveArmor.armor.armorParts.Count = 0 Then Return

        mArmorEdit.findItem("actualpart").value =
            ActiveArmor.armor.armorParts(iArmorPartIndex).sName & " (" & iArmorPartIndex + 1 & ")"
        mArmorEdit.findItem("offset_x").value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.X
        mArmorEdit.findItem("offset_y").value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Y
        mArmorEdit.findItem("offset_z").value = ActiveArmor.armor.armorParts(iArmorPartIndex).posOffset.Z
        mArmorEdit.findItem("rotation_x").value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.X
        mArmorEdit.findItem("rotation_y").value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Y
        mArmorEdit.findItem("rotation_z").value = ActiveArmor.armor.armorParts(iArmorPartIndex).rotOffset.Z
    End Sub
    ''' <summary>
    ''' Draws a red indicator on the part at iArmorPartIndex only. IndexOf returns the first equal
    ''' element, and an empty part list draws nothing.
    ''' </summary>
    Private Sub showTargetIndicators()
        ' Left at its default zero vector, so no offset is applied to the indicator.
        Dim vctOffset As Vector3

        For Each p In ActiveArmor.armor.armorParts
            If ActiveArmor.armor.armorParts.IndexOf(p) = iArmorPartIndex Then
                THelper.drawTargetIndicator(p.objPart, False, Color.Red, vctOffset, 0.3)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies the armor whose id equals the selected menu item's name; for example, an item named
    ''' "3" picks the armor with id 3. The part index is reset even when no armor matches.
    ''' </summary>
    Private Sub closeArmorList()
        iArmorPartIndex = 0

        selectedArmor = Nothing

        For Each o In lstArmorBuilder
            ' CDbl throws InvalidCastException for a name that is not numeric, so only armor
            ' entries may reach this method.
            If o.id = CDbl(mMenu.selectedItem.name) Then
                selectedArmor = o

                Exit For
            End If
        Next

        ' When no id matches, the active armor is left unchanged.
        If Not selectedArmor Is Nothing Then
            Dim bArmorEquipped As Boolean = False

            If ActiveArmor.bArmorEquipped Then
                ActiveArmor.toggleArmor(False, True)
                bArmorEquipped = True
            End If

            bToggleArmor = True
            ActiveArmor.armor = selectedArmor

            ActiveArmor.toggleArmor(bArmorEquipped, False)

            _moddingMethods.message(scriptName)
        End If
    End Sub
    ''' <summary>
    ''' Key releases are subscribed to, but the handler does nothing.
    ''' </summary>
    Public Sub keyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp

    End Sub

End Class
