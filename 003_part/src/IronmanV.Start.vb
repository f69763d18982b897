Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

''' <summary>
''' What no version holds: the first-tick start-up (runStartUp), the suit loader, the laser-power key and
''' the suit object's constructor, written from their callers.
''' </summary>
Partial Public Class IronmanV
    Inherits GTA.Script

    ''' <summary>
    ''' Runs the start-up on the first tick; nothing below the call in onTick runs until it is done.
    ''' </summary>
    Private Function runStartUp() As Boolean
        ' Clearing the flag before any work means every later call returns True at once, and even
        ' if something below throws, start-up is not attempted again on the next tick.
        If Not cFirstRun Then Return True
        cFirstRun = False

        ' menuDisplayIni is created without a path, while Menuini reads the script's own settings
        ' file at dirPath & scrFolder & ".ini".
        menuDisplayIni = New CustomIniFile()
        Menuini = New CustomIniFile(dirPath & scrFolder & ".ini")
        ' Each switch is on only when its stored text is exactly "1", so a value such as "true"
        ' reads as off. A missing key takes the given default: "1" for most switches and "0" for
        ' bUseOldHUD.
        bDrawCrosshair = Menuini.settingsGetString("bDrawCrosshair", "general", "1") = "1"
        bDrawWaypoint = Menuini.settingsGetString("bShowWaypoint", "general", "1") = "1"
        bDrawHUDCustomScript = Menuini.settingsGetString("bDrawHUD", "general", "1") = "1"
        bUseOldHUD = Menuini.settingsGetString("bUseOldHUD", "general", "0") = "1"
        bCrashCollision = Menuini.settingsGetString("bCrashCollision", "general", "1") = "1"
        ' The tick interval defaults to 10 when the key is absent. It is kept in delayDefault and
        ' also applied right away to the script's Interval.
        delayDefault = Menuini.settingsGetInt32("tickInterval", "general", 10)
        Interval = delayDefault
        ' Each hotkey passes its current field value as the default, so a key missing from the
        ' file keeps whatever the field already held. heavyDelay and heavyCount work the same way,
        ' while heavyWantedLevel falls back to a fixed 4.
        rCloseMenuHotkey = Menuini.settingsGetKey("closeMenuKey", "hotkeys", rCloseMenuHotkey)
        rCloseMenuModifier = Menuini.settingsGetKey("closeMenuModifier", "hotkeys", rCloseMenuModifier)
        rArmorHotkeyModifier = Menuini.settingsGetKey("armorHotkeyModifier", "hotkeys", rArmorHotkeyModifier)
        rNvHotkey = Menuini.settingsGetKey("nightVision", "hotkeys", rNvHotkey)
        rLaserPowerHotkey = Menuini.settingsGetKey("laserPower", "hotkeys", rLaserPowerHotkey)
        rCreateEnemyHotkey = Menuini.settingsGetKey("createEnemy", "hotkeys", rCreateEnemyHotkey)
        rCreateAllyHotkey = Menuini.settingsGetKey("createAlly", "hotkeys", rCreateAllyHotkey)
        heavyDispatchWantedLevel = Menuini.settingsGetInt32("heavyWantedLevel", "wanted", 4)
        heavyDispatchDelay = Menuini.settingsGetInt32("heavyDelay", "wanted", heavyDispatchDelay)
        heavyDispatchMaxCars = Menuini.settingsGetInt32("heavyCount", "wanted", heavyDispatchMaxCars)

        cd = New moddingMethods(scrFilesFolder)

        bJarvisEnabled = True
        ' Each speech list starts with a single sound file loaded from dirPath.
        listJarvisDammageSpeeches = New List(Of NIBSoundPlayer) From {New NIBSoundPlayer(dirPath & "jarvis_0.wav")}
        listJarvisActionSpeeches = New List(Of NIBSoundPlayer) From {New NIBSoundPlayer(dirPath & "jarvis_1.wav")}
        listjarvisDeathSpeeches = New List(Of NIBSoundPlayer) From {New NIBSoundPlayer(dirPath & "jarvis_2.wav")}
        rNvHotkeySound = New NIBSoundPlayer(dirPath & "nightvision.wav")
        ' The disable sound is the same NIBSoundPlayer instance as the enable sound, so both
        ' actions play nightvision.wav.
        rDisableNvHotkeySound = rNvHotkeySound
        listOfIronmanAIs = New List(Of TIronMan)
        playerAttackingTargets = New List(Of TMissileTarget)
        listIgnoredHandles = New List(Of Integer)
        modelAiPed = New Model("s_m_y_blackops_01")
        v_playerZeroModel = New Model("player_zero")
        v_playerOneModel = New Model("player_one")
        v_playerTwoModel = New Model("player_two")
        modelMissile = New Model("w_lr_rpg_rocket")
        modelFlightObj = New Model("prop_ld_test_01")
        animDictAction = New TAnimDict("move_m@generic")
        animDictParachute = New TAnimDict("skydive@parachute@")
        animDictFreefall = New TAnimDict("skydive@base")
        animDictThrow = New TAnimDict("melee@unarmed@streamed_variations")
        animDictPickup = New TAnimDict("skydive@base")
        animDictHandsUp = New TAnimDict("mp_am_hold_up")
        animDictTakedown = New TAnimDict("skydive@parachute@")
        animDictTakeOff = New TAnimDict("move_m@generic")
        animDictDashSlam = New TAnimDict("veh@std@ds@base")
        animDictAttackChest = New TAnimDict("mini@strip_club@lap_dance@ld_girl_a_approach")
        animDictAttackBoth = New TAnimDict("melee@unarmed@streamed_core")
        animDictMissiles = New TAnimDict("anim@heists@humane_labs@finale@keycards")
        animDictHandPose = New TAnimDict("mp_player_int_upperrock")
        iLastCamViewMode = -1

        ' The three switch items get the values just read, so the menu opens showing the file's
        ' state. The item keys match the ini key names ("bShowWaypoint", "bDrawHUD"), not the
        ' field names.
        mMenu = New TMenu(scriptname)
        mMenu.addItem("unequip", "Unequip armor")
        mMenu.addItem("toggleHelmet", "Toggle helmet")
        mMenu.addItem("bDrawCrosshair", "Draw crosshair: ", bDrawCrosshair)
        mMenu.addItem("bShowWaypoint", "Show waypoint: ", bDrawWaypoint)
        mMenu.addItem("bDrawHUD", "Draw HUD: ", bDrawHUDCustomScript)
        mMenu.addItem("bUseOldHUD", "Use old HUD: ", bUseOldHUD)
        mMenu.addItem("bCrashCollision", "Crash collision: ", bCrashCollision)
        mMenu.addItem("createEnemy", "Create enemy")
        mMenu.addItem("createAlly", "Create ally")
        mMenu.addItem("clearEnemy", "Clear enemies")
        mMenu.addItem("clearAlly", "Clear allies")
        mMenu.addItem("close", "Close")
        mArmorEdit = New TMenu("Armor editor")
        mArmorEdit.addItem("name", "Name: ")
        mArmorEdit.addItem("actualpart", "Part: ")
        mArmorEdit.addItem("offset_x", "Offset X: ")
        mArmorEdit.addItem("offset_y", "Offset Y: ")
        mArmorEdit.addItem("offset_z", "Offset Z: ")
        mArmorEdit.addItem("rotation_x", "Rotation X: ")
        mArmorEdit.addItem("rotation_y", "Rotation Y: ")
        mArmorEdit.addItem("rotation_z", "Rotation Z: ")
        mArmorEdit.addItem("save", "Save")

        ' This call must come after mMenu is built, because it appends one menu item per suit
        ' after "Close". armorEquipped must be set after it, because it reads vStoredArmorSets.
        loadArmorConfigsFromFiles()
        ' With no suit files, a blank TArmor is used, so armorEquipped is set either way. The
        ' TIronMan is built around the player character, so its bPlayer becomes True.
        armorEquipped = New TIronMan(Game.Player.Character, If(vStoredArmorSets.Count > 0, vStoredArmorSets(0), New TArmor))
        Return True
    End Function

    ''' <summary>
    ''' The inverse of TArmor.saveCfg: one suit per .ini under the suits folder, each with an id and
    ''' a menu entry named by that id.
    ''' </summary>
    Private Sub loadArmorConfigsFromFiles()
        ' The list is rebuilt from scratch on each call. It stays empty when the suits folder is
        ' missing.
        vStoredArmorSets.Clear()
        Dim folder As String = Kernel32.MapPath(dirPath & "armors")
        If Not IO.Directory.Exists(folder) Then Return
        ' Files are sorted by full path before loading, so ids follow that order. For example,
        ' a.ini gets id 1 and b.ini gets id 2.
        For Each file In IO.Directory.GetFiles(folder, "*.ini").OrderBy(Function(f) f)
            Dim ini As New CustomIniFile(file)
            Dim a As New TArmor
            a.fileName = file
            ' The id is taken before the suit is added, so ids run 1, 2, 3 with no gaps, and each
            ' equals the suit's list index plus one.
            a.id = vStoredArmorSets.Count + 1
            a.armorParts = New List(Of TArmor.TArmorPart)
            a.engineFXList = New List(Of TArmor.TEngineFX)
            a.compVarList = New List(Of Integer)
            a.sModel = ini.ReadINI("model", "general", "")
            ' Without a name key, the file name is used. For example, "mark3.ini" gives "mark3".
            a.displayName = ini.ReadINI("name", "general", IO.Path.GetFileNameWithoutExtension(file))
            a.hotkey = ini.settingsGetKey("hotkey", "general", Keys.None, False)
            a.bCanLiftEntities = ini.ReadINI("bCanLiftEntities", "general", "1") = "1"
            a.bStepSounds = ini.ReadINI("bStepSounds", "general", "1") = "1"
            a.hand_R_Offset = New Vector3(ini.settingsGetDouble("hand_R_Offset_x", "general", 0, False), ini.settingsGetDouble("hand_R_Offset_y", "general", 0, False), ini.settingsGetDouble("hand_R_Offset_z", "general", 0, False))
            a.bHidePlayerChar = ini.ReadINI("bHidePlayerChar", "general", "0") = "1"
            a.bCanBeEnemy = ini.ReadINI("bCanBeEnemy", "general", "1") = "1"
            a.bCanBeAlly = ini.ReadINI("bCanBeAlly", "general", "1") = "1"
            ' None of these limits or weapon flags come from the file. Every loaded suit gets the
            ' same values, with all six weapons enabled.
            a.maxSpeed = 60
            a.maxHeight = 500
            a.maxHealth = 1000
            a.maxArmor = 100
            a.camFOV = 50
            a.camAttachOffset = New Vector3(0, 0.1, 0.05)
            a.bHaveMachineGun = True
            a.bHaveHandRepGun = True
            a.bHave2xHandRepGun = True
            a.bHaveDartsGun = True
            a.bHaveMissileGun = True
            a.bHaveChestRepGun = True
            Dim i As Integer = 1
            ' Parts come from the sections parts_1, parts_2 and so on, until the first section
            ' with an empty model. A gap ends the scan: with parts_1, parts_2 and parts_4, only
            ' two parts load.
            Do While ini.ReadINI("model", "parts_" & i, "") <> ""
                Dim p As New TArmor.TArmorPart
                Dim s As String = "parts_" & i
                p.sName = ini.ReadINI("name", s, "")
                p.sModel = ini.ReadINI("model", s, "")
                p.destBoneId = ini.settingsGetInt32("boneID", s, 0, False)
                p.posOffset = New Vector3(ini.settingsGetDouble("pos_offset_x", s, 0, False), ini.settingsGetDouble("pos_offset_y", s, 0, False), ini.settingsGetDouble("pos_offset_z", s, 0, False))
                p.rotOffset = New Vector3(ini.settingsGetDouble("rot_offset_x", s, 0, False), ini.settingsGetDouble("rot_offset_y", s, 0, False), ini.settingsGetDouble("rot_offset_z", s, 0, False))
                p.bMGBase = ini.ReadINI("bMGBase", s, "0") = "1"
                p.bMGBarrel = ini.ReadINI("bMGBarrel", s, "0") = "1"
                p.bHammerDroneGun = ini.ReadINI("bHammerDroneGun", s, "0") = "1"
                p.mgFXOffset = New Vector3(ini.settingsGetDouble("mgFXOffset_x", s, 0, False), ini.settingsGetDouble("mgFXOffset_y", s, 0, False), ini.settingsGetDouble("mgFXOffset_z", s, 0, False))
                p.mgFXRotOffset = New Vector3(ini.settingsGetDouble("mgFXRotOffset_x", s, 0, False), ini.settingsGetDouble("mgFXRotOffset_y", s, 0, False), ini.settingsGetDouble("mgFXRotOffset_z", s, 0, False))
                a.armorParts.Add(p)
                i += 1
            Loop
            i = 1
            ' Engine effects use the same numbered scheme, fx_1, fx_2 and so on, stopping at the
            ' first section without an fxName.
            Do While ini.ReadINI("fxName", "fx_" & i, "") <> ""
                Dim s As String = "fx_" & i
                ' The loop condition guarantees a non-empty fxName, so that key is always read
                ' from the file. fxAsset falls back to whatever this constructor set.
                Dim fx As New TArmor.TEngineFX(Nothing, ini.ReadINI("name", s, ""))
                fx.bEnabled = ini.ReadINI("bEnabled", s, "0") = "1"
                fx.boneID = ini.settingsGetInt32("boneID", s, 0, False)
                ' fxSizeCoef defaults to 1.0 when absent, and every offset and rotation component
                ' defaults to 0.
                fx.fxSizeCoef = ini.settingsGetDouble("fxSizeCoef", s, 1.0, False)
                fx.fxName = ini.ReadINI("fxName", s, fx.fxName)
                fx.fxAsset = ini.ReadINI("fxAsset", s, fx.fxAsset)
                fx.bDisabledForHandBeam = ini.ReadINI("bDisabledForHandBeam", s, "0") = "1"
                fx.bDisabledForMeleeAttack = ini.ReadINI("bDisabledForMeleeAttack", s, "0") = "1"
                fx.offset = New Vector3(ini.settingsGetDouble("pos_offset_x", s, 0, False), ini.settingsGetDouble("pos_offset_y", s, 0, False), ini.settingsGetDouble("pos_offset_z", s, 0, False))
                fx.rotation = New Vector3(ini.settingsGetDouble("rot_offset_x", s, 0, False), ini.settingsGetDouble("rot_offset_y", s, 0, False), ini.settingsGetDouble("rot_offset_z", s, 0, False))
                ' A second pair of offset and rotation is read from keys with an "_hs" suffix and
                ' stored apart from the normal pair.
                fx.offsetHighSpeed = New Vector3(ini.settingsGetDouble("pos_offset_x_hs", s, 0, False), ini.settingsGetDouble("pos_offset_y_hs", s, 0, False), ini.settingsGetDouble("pos_offset_z_hs", s, 0, False))
                fx.rotationHighSpeed = New Vector3(ini.settingsGetDouble("rot_offset_x_hs", s, 0, False), ini.settingsGetDouble("rot_offset_y_hs", s, 0, False), ini.settingsGetDouble("rot_offset_z_hs", s, 0, False))
                a.engineFXList.Add(fx)
                i += 1
            Loop
            vStoredArmorSets.Add(a)
            ' The menu key is the id as text, for example "1" for the first suit, followed by its
            ' display name.
            mMenu.addItem(CStr(a.id), a.displayName)
        Next
    End Sub

    Private Sub stepLaserPower()
        ' armorEquipped is only assigned in runStartUp, so this works only once start-up has run.
        armorEquipped.stepBeamPower()
    End Sub

    Partial Public Class TArmor
        ''' <summary>
        ''' Creates each part's prop and attaches it to the user at its bone and offsets.
        ''' </summary>
        Public Sub equip(pUser As Ped, bHidden As Boolean)
            ' A prop is created only when the part has none, so equipping again reuses the
            ' existing props. A new prop starts at the user's position and is then attached to its
            ' bone; the hidden flag is applied afterwards to each part.
            user = pUser
            For Each ap In armorParts
                If Not Exists(ap.objPart) Then ap.objPart = World.CreateProp(New Model(ap.sModel), pUser.Position, False, False)
                ap.attach(pUser)
                ap.objPart.IsVisible = Not bHidden
            Next
        End Sub
    End Class

    Partial Public Class TIronMan
        Public ai_enemy As Boolean
        Public ai_target As Entity
        Private timerDestruction As DateTime
        Public bDestructionScheduled As Boolean
        Public ai_targetPos As Vector3
        Public ai_desiredPos As Vector3
        Public aiBlip As Blip

        Public Sub New(pUser As Ped, pArmor As TArmor)
            user = pUser
            armor = pArmor
            ' bPlayer is decided once, by comparing with the current player character. bUserAlive
            ' is False when the ped does not exist.
            bPlayer = (pUser = Game.Player.Character)
            bUserAlive = Exists(pUser) AndAlso pUser.IsAlive
            meleeAttacks = New List(Of TMeleeAttack)
            meleeAttacksRandomList = New List(Of TMeleeAttack)
            nearbyEntities = New List(Of Entity)
            ' -1 marks a sound id not yet obtained: toggleFx's two and tick's low-health warning.
            tempSoundID1 = -1 : tempSoundID2 = -1 : lowHealthSoundID = -1
        End Sub

        ''' <summary>
        ''' Calling this again restarts the destruction timer.
        ''' </summary>
        Public Sub scheduleDestruction()
            bDestructionScheduled = True
            ' Only the start time is recorded here; this method does not remove anything.
            timerDestruction = Now
        End Sub

        Public Sub delete()
            ' The blip is removed only if it still exists, and then the armor is switched off.
            If blipExists(aiBlip) Then aiBlip.Remove()
            toggleArmor(False, True, True)
        End Sub

        ''' <summary>
        ''' The user exists and its flight objects exist (they are created when missing).
        ''' </summary>
        Private Function isUserValid() As Boolean
            ' AndAlso short-circuits, so flight objects are not created when the user no longer
            ' exists.
            Return Exists(user) AndAlso createFlightObjects()
        End Function

        Private bMinigunLoopSounds As Boolean
        Private minigunFireLoopAudio As New System.Media.SoundPlayer()
        Private healthRegenAmount As Integer = 5
        Private armorRegenCoef As Double = 1

        ''' <summary>
        ''' The clamp follows the direction of the step: a positive step caps the value at maxVal,
        ''' and a negative step floors it there. For example, 0.995 + 0.01 becomes 1.0, and 0.3 with
        ''' a step of -0.5 and maxVal 0 becomes 0. A zero step never clamps.
        ''' </summary>
        Private Sub incrementVal(ByRef val As Double, Optional ByVal incrementValue As Double = 0.01, Optional ByVal maxVal As Double = 1.0)
            val += incrementValue
            ' AndAlso binds tighter than OrElse, so this reads as (step > 0 and above max) or
            ' (step < 0 and below max).
            If incrementValue > 0 AndAlso val > maxVal OrElse incrementValue < 0 AndAlso val < maxVal Then
                val = maxVal
            End If
        End Sub

        Public Sub removeMissileTarget(pTarget As Entity)
            ' The loop runs backwards so that RemoveAt does not shift entries not yet visited.
            ' Launched missiles are left untouched.
            For i As Integer = missileList.Count - 1 To 0 Step -1
                If Not missileList(i).bLaunched Then
                    Try
                        If missileList(i).target = pTarget Then
                            missileList(i).reset(gunMode, True)
                            missileList.RemoveAt(i)
                        End If
                    Catch ex As Exception
                        ' If comparing the target throws, that missile is still reset and removed,
                        ' the same as on a match.
                        missileList(i).reset(gunMode, True)
                        missileList.RemoveAt(i)
                    End Try
                End If
            Next
        End Sub

        Public Sub addMissile(pTarget As Entity)
            For Each m As TMissile In missileList
                ' A target that already has a missile with an existing target is skipped, so one
                ' target never gets two.
                If THelper.Exists(m.target) AndAlso m.target = pTarget Then Return
            Next
            If gunMode = IronmanV.TGunMode.darts Then
                ' In darts mode, a vehicle target is swapped for its driver when there is one. If
                ' the lookup fails, the exception is swallowed and the vehicle stays the target.
                If THelper.isVehicle(pTarget) Then
                    Try
                        Dim driver As Ped = CType(pTarget, Vehicle).GetPedOnSeat(VehicleSeat.Driver)
                        If THelper.Exists(driver) Then pTarget = driver
                    Catch ex As Exception
                    End Try
                End If
                ' Only the darts and missiles modes create a projectile; any other gun mode does
                ' nothing here.
                Dim dart As New TMissile(TMissile.TMissileType.dart, user)
                dart.target = pTarget
            ElseIf gunMode = IronmanV.TGunMode.missiles Then
                Dim missile As New TMissile(TMissile.TMissileType.missile, user)
                missile.target = pTarget
            End If
        End Sub

        Partial Public Class TMeleeAttack
            Public Sub New(pUser As Ped)
                user = pUser
                ' The starting values IronmanV.TSuitUser.vb's declarations give the same fields.
                chargeTime = 0.15 : hitTime = 0.25 : holdTime = 0.255 : endTime = 0.6 : playSpeed = 1.1
                playSpeedCoef = 1.0 : timerAttackStart = Now : hitHandles = New List(Of Int32) : stunTime = 3000 : damage = 150
                fxBone = Bone.SKEL_R_Hand : speedCoef = 1.0 : victimForceCoef = 1.0
            End Sub

            Public Sub setAnimSet(sDict As String)
                ' The previous dictionary is replaced, and the new one is requested right away.
                animDict = New TAnimDict(sDict)
                animDict.request()
            End Sub
        End Class

    End Class

End Class
