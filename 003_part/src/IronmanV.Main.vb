' Handles keyboard input and shared state for a script that equips and edits armour sets on the
' player and spawns allied or enemy AI suits. keyDown runs on every key press and works through
' several stages in order: startup, the close-menu hotkey, AI spawn hotkeys, and gun-mode and
' night-vision hotkeys, which are only read while an armour is equipped. It then returns early
' during text entry, and otherwise goes on to stored-set hotkeys, main-menu selections,
' armour-edit selections and arrow-key nudging. armorEquipped, vStoredArmorSets, mMenu, mArmorEdit
' and tArmorActualEditingPart are the state these stages share. jarvisSpeech throttles voice lines
' with a shared random cooldown, and checkMenuDisplay polls an INI entry at most once per second.
Imports GTA, GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports THelper
Imports System.Media

Partial Public Class IronmanV
    Inherits GTA.Script
    Dim scriptname As String = "Ironman V v1.5.1"
    Dim scrFolder As String = "IronmanV"
    Dim scrFilesFolder As String = "xxxxxxxxxx"
    ''' <summary>
    ''' The path is relative, so it resolves against the process's current working directory, not
    ''' against this assembly's location.
    ''' </summary>
    Dim dirPath As String = ".\scripts\IronmanV Files\"
    ''' <summary>
    ''' Shared by all instances; jarvisSpeech draws both its cooldown and its line index from it.
    ''' </summary>
    Shared rand As New Random

    ''' <summary>
    ''' Read by checkMenuDisplay; an entry equal to getScriptname() is treated as a one-shot request
    ''' to reopen mMenu.
    ''' </summary>
    Dim menuDisplayIni As CustomIniFile
    Public mMenu As TMenu
    Public mArmorEdit As TMenu
    ''' <summary>
    ''' Flipped and written to the INI under "general" by the "bCrashCollision" main-menu item.
    ''' </summary>
    Private Shared bCrashCollision As Boolean

    'input
    Dim timerButtonCheck As DateTime = Now
    ''' <summary>
    ''' Defaults to Ctrl+N; keyDown closes both mArmorEdit and mMenu when it is pressed.
    ''' </summary>
    Dim rCloseMenuHotkey As Keys = Keys.N
    Dim rCloseMenuModifier As Keys = Keys.LControlKey
    Dim Menuini As CustomIniFile
    Dim cFirstRun As Boolean = True
    Dim timerStartUp As Date

    ''' <summary>
    ''' Jarvis state is Shared, so the one cooldown pair below throttles speech across every caller,
    ''' whatever the speech type.
    ''' </summary>
    Shared bJarvisEnabled As Boolean
    Shared listJarvisDammageSpeeches As List(Of NIBSoundPlayer)
    Shared listJarvisActionSpeeches As List(Of NIBSoundPlayer)
    Shared listjarvisDeathSpeeches As List(Of NIBSoundPlayer)
    Shared timerSpeechJarvis As Date = Now
    ''' <summary>
    ''' Starting at 0 lets the first jarvisSpeech call play right away; each later call sets it to a
    ''' fresh value in [10000, 20000) milliseconds.
    ''' </summary>
    Shared delaySpeechJarvis As Integer = 0

    Shared minigunSpinUpAudio As SoundPlayer
    Shared minigunSpinLoopAudio As SoundPlayer

    Shared jarvisRepairAudio As SoundPlayer
    Shared jarvisScanAudio As SoundPlayer

    Shared bPlayerWasInVehicle As Boolean = False
    Shared modelAiPed As Model
    Shared iNextCollisionDamage As Integer = 100
    Shared bulletWeaponHash As Integer = 0
    Shared missileBulletWeaponHash As Integer = 0
    Shared tHidedHelmet As Integer = 1000
    Shared iHidedHelmetState As Integer
    Shared rNvHotkeySound As NIBSoundPlayer
    Shared rDisableNvHotkeySound As NIBSoundPlayer
    Shared v_savedPlayerModel As Model
    Shared v_playerZeroModel As Model
    Shared v_playerOneModel As Model
    Shared v_playerTwoModel As Model
    Dim myArmor As TArmor

    'armors
    Dim rLaserPowerHotkey As Keys = Keys.E
    Dim rMeleeHotkey As Keys = Keys.Q
    Dim rattack As Keys = Keys.LButton
    Dim rFlyDownHotkey As Keys = Keys.ControlKey
    Dim rFlyUpHotkey As Keys = Keys.ShiftKey
    Dim rSlowMotionKey As Keys = Keys.RButton
    ''' <summary>
    ''' In keyDown, D1 to D6 select machineGun, darts, missiles, handRep, chestRep and handRep2x in
    ''' that order, and each goes through onGunModeChanged.
    ''' </summary>
    Dim rattackGunMode1 As Keys = Keys.D1
    Dim rattackGunMode2 As Keys = Keys.D2
    Dim rattackGunMode3 As Keys = Keys.D3
    Dim rattackGunMode4 As Keys = Keys.D4
    Dim rattackGunMode5 As Keys = Keys.D5
    Dim rattackGunMode6 As Keys = Keys.D6
    ''' <summary>
    ''' ControlKey is also rFlyDownHotkey, so holding it for armour-set hotkeys presses that key as
    ''' well.
    ''' </summary>
    Dim rArmorHotkeyModifier As Keys = Keys.ControlKey
    Dim rNvHotkey As Keys = Keys.I
    ''' <summary>
    ''' Both spawn hotkeys default to Keys.None. keyDown tests the ally key first, so if both are
    ''' set to the same key only an ally is created.
    ''' </summary>
    Dim rCreateEnemyHotkey As Keys = Keys.None
    Dim rCreateAllyHotkey As Keys = Keys.None
    ''' <summary>
    ''' Index into armorEquipped.armor.armorParts for the part being edited. keyDown wraps it into
    ''' [0, Count-1], both on Enter over "actualpart" and on arrow presses.
    ''' </summary>
    Dim tArmorActualEditingPart As Integer = 0

    'all
    Dim iTickCounter As Short = 0
    ''' <summary>
    ''' The constructor copies this into Interval, so it has to hold its value before a script
    ''' instance is constructed.
    ''' </summary>
    Shared delayDefault As Short
    Dim timerFlightToggle As Date
    Dim timerJumpPress As Date
    Shared lastTargetEntity As Entity
    Shared bAimDown As Boolean = False
    Shared bLookBehind As Boolean = False

    Dim timerLookBehind As Date = Now
    Dim bMeleeKeyDown As Boolean = False
    Dim bMeleePressPending As Boolean = False
    Dim timerMeleePress As Date = Now
    Shared bDrawCrosshair As Boolean = True
    Shared bDrawHUDCustomScript As Boolean
    Shared listOfIronmanAIs As List(Of TIronMan)

    Dim timerHeavyDispatch As Date
    Dim heavyDispatchMaxCars As Short = 2
    Dim heavyDispatchWantedLevel As Object = 4
    Dim heavyDispatchDelay As Integer = 60000
    Shared iCameraMode As Integer
    Shared dCameraDistance As Double
    Shared dCameraHeading As Double
    Shared dCameraPitch As Double
    Dim vLastPosition As Vector3
    Shared vScreenCenter As Vector2
    Shared dFlightSpeed As Double
    Shared iLastWantedLevel As Integer
    Shared flightCam As Camera
    Shared bHeadCamActive As Boolean
    Dim vFlightVelocity As Vector3
    Dim dCamSideOffset As Double = 0
    Shared iLastCamViewMode As Integer

    Dim bDrawWaypoint As Boolean = True
    Shared bHovering As Boolean
    Shared vHoverPosition As Vector3
    Dim vAimDirection As Vector3
    Dim bSnapAimPoint As Boolean = True
    Shared dBoostPower As Double
    Shared bBoosting As Boolean
    Shared bTargetInReach As Boolean
    Shared entityInFront As Entity
    Shared listIgnoredHandles As List(Of Integer)
    Shared lastAttacker As Entity
    Dim iLockMarkerAlpha As Short = 50
    Dim iLockMarkerAlphaStep As Short = 10
    Dim iLockMarkerGreen As Short = 0
    Dim iLockMarkerGreenStep As Short = 10
    ''' <summary>
    ''' Emptied by onGunModeChanged, so targets gathered under one gun mode do not carry over to the
    ''' next.
    ''' </summary>
    Shared playerAttackingTargets As List(Of TMissileTarget)
    Dim vAimPosition As Vector3
    Shared vCrosshairPosition As Vector2
    ''' <summary>
    ''' keyDown reads armorEquipped.bArmorEquipped on every key press, so this must be assigned
    ''' before key events arrive.
    ''' </summary>
    Dim armorEquipped As TIronMan

    Shared animDictAction As TAnimDict
    Shared animDictParachute As TAnimDict
    Shared animDictFreefall As TAnimDict
    Shared animDictThrow As TAnimDict
    Shared animDictPickup As TAnimDict
    Shared animDictHandsUp As TAnimDict
    Shared animDictTakedown As TAnimDict
    Shared animDictTakeOff As TAnimDict
    Shared animDictDashSlam As TAnimDict
    Shared animDictAttackChest As TAnimDict
    Shared animDictAttackBoth As TAnimDict
    Shared animDictMissiles As TAnimDict
    Shared animDictHandPose As TAnimDict
    Shared modelMissile As Model
    Shared modelFlightObj As Model
    ''' <summary>
    ''' Each stored set may carry a hotkey; keyDown scans the whole list on every key press while
    ''' the armour modifier is held.
    ''' </summary>
    Dim vStoredArmorSets As New List(Of TArmor)

    ''' <summary>
    ''' The 1000 ms gate keeps the INI read out of most calls. When the entry matches, it is cleared
    ''' before the menu reopens, so one request produces one reopen; closeMenu followed by showMenu
    ''' redisplays mMenu from a closed state.
    ''' </summary>
    Private Sub checkMenuDisplay()
        If (Now - timerButtonCheck).TotalMilliseconds > 1000 Then
            timerButtonCheck = Now
            If menuDisplayIni.settingsGetString("menu", "display", "", True) = getScriptname() Then
                menuDisplayIni.WriteINI("menu", "display", "")
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only sets the tick interval and the first-run markers; all other setup is left to
    ''' runStartUp, which keyDown calls on each key press.
    ''' </summary>
    Public Sub New()
        Interval = delayDefault
        cFirstRun = True
        timerStartUp = Now
    End Sub

    ''' <summary>
    ''' type 0 plays a damage line, 1 an action line and 2 a death line. The cooldown is restarted
    ''' before the type or list is checked, so an unknown type or an empty list still uses up the
    ''' cooldown without any sound. Example: a call made once delaySpeechJarvis has elapsed plays a
    ''' random line from the matching list and sets delaySpeechJarvis to something like 14000; every
    ''' call within the next 14000 ms is then ignored.
    ''' </summary>
    Public Shared Sub jarvisSpeech(type As Integer)
        If (Now - timerSpeechJarvis).TotalMilliseconds > delaySpeechJarvis Then
            timerSpeechJarvis = Now
            delaySpeechJarvis = rand.Next(10000, 20000)
            If type = 0 Then
                If listJarvisDammageSpeeches.Count > 0 Then
                    ' rand.Next(0, Count) returns 0 to Count-1, so the index is always inside the
                    ' list once Count > 0 has been checked.
                    listJarvisDammageSpeeches(rand.Next(0, listJarvisDammageSpeeches.Count)).Play(True)
                End If
            ElseIf type = 1 Then
                If listJarvisActionSpeeches.Count > 0 Then
                    listJarvisActionSpeeches(rand.Next(0, listJarvisActionSpeeches.Count)).Play(True)
                End If
            ElseIf type = 2 Then
                If listjarvisDeathSpeeches.Count > 0 Then
                    listjarvisDeathSpeeches(rand.Next(0, listjarvisDeathSpeeches.Count)).Play(True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called after every gun-mode hotkey. It plays a feedback sound on the player, resets
    ''' laserBeamType to 0, resets missiles, drops current targets and sets the missile-launch and
    ''' attack-animation flags for the new mode.
    ''' </summary>
    Private Sub onGunModeChanged()
        playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_ON", GTA.Game.Player.Character, "")
        armorEquipped.laserBeamType = 0
        armorEquipped.resetMissiles()
        playerAttackingTargets.Clear()
        armorEquipped.bClearAttackAnims = False
        armorEquipped.bPrepareMissileLaunch = True
    End Sub

    Public Sub keyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        runStartUp()
        ' The key acts alone when rCloseMenuModifier is Keys.None; otherwise the modifier must be
        ' held.
        If e.KeyCode = rCloseMenuHotkey Then
            If rCloseMenuModifier = Keys.None OrElse _iskeyPressed(rCloseMenuModifier) Then
                mArmorEdit.closeMenu()
                mMenu.closeMenu()
            End If
        End If

        ' These run before the text-input guard below, so a spawn hotkey still fires while a menu
        ' is waiting for typed input.
        If e.KeyCode = rCreateAllyHotkey Then
            makeAllyAI(Vector3.Zero, Nothing)
        ElseIf e.KeyCode = rCreateEnemyHotkey Then
            makeEnemyAI(Vector3.Zero, Nothing)
        End If

        ' Gun-mode, night-vision and laser-power hotkeys are also checked ahead of the text-input
        ' guard. If a mode key has the same code as rLaserPowerHotkey, both actions run.
        If armorEquipped.bArmorEquipped Then
            If e.KeyCode = rNvHotkey Then
                armorEquipped.toggleNightVision()
            ElseIf e.KeyCode = rattackGunMode1 Then
                armorEquipped.setGunModeID(TGunMode.machineGun)
                onGunModeChanged()
            ElseIf e.KeyCode = rattackGunMode2 Then
                armorEquipped.setGunModeID(TGunMode.darts)
                onGunModeChanged()
            ElseIf e.KeyCode = rattackGunMode3 Then
                armorEquipped.setGunModeID(TGunMode.missiles)
                onGunModeChanged()
            ElseIf e.KeyCode = rattackGunMode4 Then
                armorEquipped.setGunModeID(TGunMode.handRep)
                onGunModeChanged()
            ElseIf e.KeyCode = rattackGunMode5 Then
                armorEquipped.setGunModeID(TGunMode.chestRep)
                onGunModeChanged()
            ElseIf e.KeyCode = rattackGunMode6 Then
                armorEquipped.setGunModeID(TGunMode.handRep2x)
                onGunModeChanged()
            End If

            If e.KeyCode = rLaserPowerHotkey Then
                stepLaserPower()
            End If
        End If

        ' From here on nothing runs while either menu has text input in progress, which keeps
        ' typed characters from triggering set hotkeys or menu navigation.
        If mMenu.userInputInProgress OrElse mArmorEdit.userInputInProgress Then
            Exit Sub
        End If

        ' Armour-set hotkeys need the rArmorHotkeyModifier modifier held, unless it is Keys.None. The loop
        ' does not stop at a match, so if two stored sets share a hotkey, each is equipped in turn
        ' and the last one wins.
        If vStoredArmorSets.Count > 0 AndAlso (rArmorHotkeyModifier = Keys.None OrElse _iskeyPressed(rArmorHotkeyModifier)) Then
            For Each a In vStoredArmorSets
                If Not a.hotkey = Keys.None AndAlso a.hotkey = e.KeyCode Then
                    ' If an armour is on, it is first toggled with the second argument True, and
                    ' True is then passed as the first argument when the new set is equipped; with
                    ' no armour on, both calls get False.
                    Dim lastWasCloaked As Boolean = False
                    If armorEquipped.bArmorEquipped Then
                        armorEquipped.toggleArmor(False, True, False)
                        lastWasCloaked = True
                    End If
                    ' The aim point is snapped again after every armour change, here and when
                    ' unequipping from the menu.
                    bSnapAimPoint = True
                    armorEquipped.armor = a
                    armorEquipped.toggleArmor(lastWasCloaked, False, False)
                    cd.message(scriptname)
                End If
            Next
        End If

        ' mArmorEdit.keyDown is only reached through ElseIf, so it gets no key on which
        ' mMenu.keyDown has already returned selectItem.
        If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            If mMenu.selectedItem.name = "unequip" Then
                If armorEquipped.bArmorEquipped Then
                    bSnapAimPoint = True
                    armorEquipped.toggleArmor(False, False, False)
                    cd.message(scriptname)
                Else
                    UI.ShowSubtitle("No armor to unequip...")
                End If
            ElseIf mMenu.selectedItem.name = "createEnemy" Then
                makeEnemyAI(Vector3.Zero, Nothing)
            ElseIf mMenu.selectedItem.name = "createAlly" Then
                makeAllyAI(Vector3.Zero, Nothing)
            ElseIf mMenu.selectedItem.name = "clearEnemy" Then
                ' Walking from the end keeps the remaining indexes valid if scheduleDestruction
                ' shrinks the list. The empty Catch means one failing entry does not stop the
                ' others from being processed.
                For i = listOfIronmanAIs.Count - 1 To 0 Step -1
                    Try
                        If listOfIronmanAIs(i).ai_enemy Then
                            listOfIronmanAIs(i).scheduleDestruction()
                        End If
                    Catch
                    End Try
                Next
            ElseIf mMenu.selectedItem.name = "clearAlly" Then
                For i = listOfIronmanAIs.Count - 1 To 0 Step -1
                    Try
                        If Not listOfIronmanAIs(i).ai_enemy Then
                            listOfIronmanAIs(i).scheduleDestruction()
                        End If
                    Catch
                    End Try
                Next
            ElseIf mMenu.selectedItem.name = "toggleHelmet" Then
                If armorEquipped.bArmorEquipped Then
                    armorEquipped.toggleHelmet()
                Else
                    UI.ShowSubtitle("You need to equip a armor first...", 5000)
                End If
            ElseIf mMenu.selectedItem.name = "bDrawCrosshair" Then
                ' Each settings toggle follows the same three steps: flip the field, persist it
                ' with WriteINIBool under "general", and mirror it into the menu item's value.
                bDrawCrosshair = Not bDrawCrosshair
                Menuini.WriteINIBool("bDrawCrosshair", "general", bDrawCrosshair)
                mMenu.selectedItem.value = bDrawCrosshair
            ElseIf mMenu.selectedItem.name = "bShowWaypoint" Then
                bDrawWaypoint = Not bDrawWaypoint
                Menuini.WriteINIBool("bShowWaypoint", "general", bDrawWaypoint)
                mMenu.selectedItem.value = bDrawWaypoint
            ElseIf mMenu.selectedItem.name = "bDrawHUD" Then
                bDrawHUDCustomScript = Not bDrawHUDCustomScript
                Menuini.WriteINIBool("bDrawHUD", "general", bDrawHUDCustomScript)
                mMenu.selectedItem.value = bDrawHUDCustomScript
            ElseIf mMenu.selectedItem.name = "bUseOldHUD" Then
                bUseOldHUD = Not bUseOldHUD
                Menuini.WriteINIBool("bUseOldHUD", "general", bUseOldHUD)
                mMenu.selectedItem.value = bUseOldHUD
            ElseIf mMenu.selectedItem.name = "bCrashCollision" Then
                bCrashCollision = Not bCrashCollision
                Menuini.WriteINIBool("bCrashCollision", "general", bCrashCollision)
                mMenu.selectedItem.value = bCrashCollision
            ElseIf mMenu.selectedItem.name <> "close" Then
                selectArmorFromMenu()
            End If
        ElseIf mArmorEdit.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            If mArmorEdit.selectedItem.name = "name" Then
                mArmorEdit.userInputTimer = Now
                ' Up to 32 characters are accepted. Blank or whitespace-only input leaves both the
                ' menu value and displayName as they were.
                Dim result As String = Game.GetUserInput(32)
                If result.Trim <> "" Then
                    mArmorEdit.selectedItem.value = result
                    armorEquipped.armor.displayName = result
                End If
                mArmorEdit.userInputTimer = Now
            ElseIf mArmorEdit.selectedItem.name = "actualpart" Then
                If armorEquipped.armor.armorParts.Count = 0 Then
                    UI.ShowSubtitle("This armor don't have parts to be edited.")
                    Exit Sub
                End If

                ' Enter always moves forward. With 3 parts, index 2 becomes 3, wraps to 0, and is
                ' shown as "sName (1)" because the label is one-based.
                tArmorActualEditingPart += 1

                If tArmorActualEditingPart > armorEquipped.armor.armorParts.Count - 1 Then
                    tArmorActualEditingPart = 0
                End If
                mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).sName + " (" + CStr(tArmorActualEditingPart + 1) + ")"
                updateArmorEditMenu()
            ElseIf mArmorEdit.selectedItem.name = "save" Then
                ' After saving, every main-menu item whose name parses as an integer is removed,
                ' and loadArmorConfigsFromFiles rebuilds the list; those numeric names are what
                ' mark armour entries. Removal walks backwards so RemoveAt does not shift items
                ' that are still to be checked.
                armorEquipped.armor.saveCfg()
                For i As Short = mMenu.itens.Count - 1 To 0 Step -1
                    Dim a As Integer = -1
                    If Integer.TryParse(mMenu.itens(i).name, a) Then
                        mMenu.itens.RemoveAt(i)
                    End If
                Next
                loadArmorConfigsFromFiles()
                mArmorEdit.closeMenu()
                mMenu.showMenu()
            ElseIf armorEquipped.armor.armorParts.Count > 0 Then
                If mArmorEdit.selectedItem.name = "offset_x" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.X = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.X
                    End If
                    mArmorEdit.userInputTimer = Now

                    ' Reattaching to the player after each change is what makes the new offset
                    ' visible in game.
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                ElseIf mArmorEdit.selectedItem.name = "offset_y" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Y = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Y
                    End If
                    mArmorEdit.userInputTimer = Now
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                ElseIf mArmorEdit.selectedItem.name = "offset_z" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Z = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Z
                    End If
                    mArmorEdit.userInputTimer = Now
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                ElseIf mArmorEdit.selectedItem.name = "rotation_x" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.X = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.X
                    End If
                    mArmorEdit.userInputTimer = Now
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                ElseIf mArmorEdit.selectedItem.name = "rotation_y" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Y = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Y
                    End If
                    mArmorEdit.userInputTimer = Now
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                ElseIf mArmorEdit.selectedItem.name = "rotation_z" Then
                    Dim s As String = Game.GetUserInput(10)
                    Dim parsedValue As Double = -1
                    If Double.TryParse(s, parsedValue) Then
                        armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Z = parsedValue
                        mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Z
                    End If
                    mArmorEdit.userInputTimer = Now
                    armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
                    updateArmorEditMenu()
                End If
            End If
        ElseIf (mMenu.bMenuOn AndAlso e.KeyCode = Keys.E) AndAlso _iskeyPressed(Keys.LControlKey) Then
            If isArmorItemSelected() Then
                If armorEquipped.bArmorEquipped Then
                    armorEquipped.toggleArmor(False, True, False)
                End If
                selectArmorFromMenu()
                mMenu.closeMenu()
                updateArmorEditMenu()
                mArmorEdit.showMenu()
            End If
        End If

        ' Arrow nudging applies only while the edit menu is open, and only to Left, Right, NumPad4
        ' and NumPad6.
        If Not mArmorEdit.bMenuOn OrElse Not (e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.NumPad4 OrElse e.KeyCode = Keys.NumPad6) Then
            Exit Sub
        End If

        If armorEquipped.armor.armorParts.Count = 0 Then
            UI.ShowSubtitle("This armor don't have parts to be edited.")
            Exit Sub
        End If

        ' The base step is 0.002; LShift doubles it to 0.004, or else LControl halves it to 0.001,
        ' and Left or NumPad4 makes it negative. Rotations use 100 times that step, so a plain
        ' Right press adds 0.2.
        Dim value As Double = 0.002
        If _iskeyPressed(Keys.LShiftKey) Then
            value *= 2
        ElseIf _iskeyPressed(Keys.LControlKey) Then
            value *= 0.5
        End If
        If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.NumPad4 Then
            value *= -1
        End If
        If mArmorEdit.selectedItem.name = "offset_x" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .posOffset.X += value
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.X
        ElseIf mArmorEdit.selectedItem.name = "offset_y" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .posOffset.Y += value
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Y
        ElseIf mArmorEdit.selectedItem.name = "offset_z" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .posOffset.Z += value
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).posOffset.Z
        ElseIf mArmorEdit.selectedItem.name = "rotation_x" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .rotOffset.X += value * 100
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.X
        ElseIf mArmorEdit.selectedItem.name = "rotation_y" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .rotOffset.Y += value * 100
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Y
        ElseIf mArmorEdit.selectedItem.name = "rotation_z" Then
            With armorEquipped.armor.armorParts(tArmorActualEditingPart)
                .rotOffset.Z += value * 100
            End With
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).rotOffset.Z
        ElseIf mArmorEdit.selectedItem.name = "actualpart" Then
            If armorEquipped.armor.armorParts.Count = 0 Then
                UI.ShowSubtitle("This armor don't have parts to be edited.")
                Exit Sub
            End If

            ' Only the sign of value matters here. With 3 parts, Left at index 0 gives -1, which
            ' wraps to 2, and Right at index 2 wraps to 0.
            If value > 0 Then
                tArmorActualEditingPart += 1
            Else
                tArmorActualEditingPart -= 1
            End If

            If tArmorActualEditingPart > armorEquipped.armor.armorParts.Count - 1 Then
                tArmorActualEditingPart = 0
            ElseIf tArmorActualEditingPart < 0 Then
                tArmorActualEditingPart = armorEquipped.armor.armorParts.Count - 1
            End If
            mArmorEdit.selectedItem.value = armorEquipped.armor.armorParts(tArmorActualEditingPart).sName + " (" + CStr(tArmorActualEditingPart + 1) + ")"
            updateArmorEditMenu()
        End If
        ' Runs after every arrow press that gets this far, including on items that changed
        ' nothing, so the current part is always reattached and the menu redrawn.
        armorEquipped.armor.armorParts(tArmorActualEditingPart).attach(GTA.Game.Player.Character)
        updateArmorEditMenu()
    End Sub

    ''' <summary>
    ''' The fixed names here have to match the ones keyDown handles. A new fixed main-menu item left
    ''' out of this list would count as an armour entry for Ctrl+E.
    ''' </summary>
    Private Function isArmorItemSelected() As Boolean
        ' Returns False when the menu is closed or a fixed item is selected. Any other item counts
        ' as an armour entry.
        If Not mMenu.bMenuOn OrElse mMenu.selectedItem.name = "unequip" OrElse mMenu.selectedItem.name = "toggleHelmet" OrElse mMenu.selectedItem.name = "bDrawCrosshair" OrElse mMenu.selectedItem.name = "bShowWaypoint" OrElse mMenu.selectedItem.name = "bDrawHUD" OrElse mMenu.selectedItem.name = "bUseOldHUD" OrElse mMenu.selectedItem.name = "bCrashCollision" OrElse mMenu.selectedItem.name = "close" OrElse mMenu.selectedItem.name = "createEnemy" OrElse mMenu.selectedItem.name = "createAlly" OrElse mMenu.selectedItem.name = "clearEnemy" OrElse mMenu.selectedItem.name = "clearAlly" Then
            Return False
        End If
        Return True
    End Function
End Class
