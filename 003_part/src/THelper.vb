Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The project's helper module that IronmanV calls: entity tests, bones and attachment, drawing,
''' sounds, animations and the heavy-vehicle dispatch. Game work goes through the natives.
''' </summary>
Public Module THelper

    ''' <summary>
    ''' Each member's value is sent as the control ID, with control group 0, by isButtonPressed and
    ''' isButtonJustPressed.
    ''' </summary>
    Public Enum controls
        INPUT_SCRIPTED_FLY_ZUP = 10
        INPUT_SCRIPTED_FLY_ZDOWN = 11
        INPUT_JUMP = 22
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DETONATE = 47
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_SCRIPT_LB = 226
        INPUT_SCRIPT_RB = 227
        INPUT_SCRIPT_LT = 207
    End Enum

    ''' <summary>
    ''' These values become the flags argument of TASK_PLAY_ANIM in anim_playPedAnim. upperBody and
    ''' upper_body are both 16, and secondary and enablePlayerControl are both 32, so either name in
    ''' a pair gives the same flag. Flags can be combined with Or: repeat Or upperBody gives 17.
    ''' </summary>
    Public Enum animFlags
        normal = 0
        [repeat] = 1
        upperBody = 16
        upper_body = 16
        secondary = 32
        enablePlayerControl = 32
    End Enum

    ''' <summary>
    ''' dispatchHeavyCar builds the vehicle model from each member's name through ToString, so each
    ''' name has to be a model name. valkyrie, savage and buzzard are also spawned 100 units higher.
    ''' </summary>
    Public Enum HeavyCarType
        insurgent
        tank
        valkyrie
        savage
        buzzard
    End Enum

    ''' <summary>
    ''' request asks the game to load the dictionary and returns without waiting for the load to
    ''' finish.
    ''' </summary>
    Public Class TAnimDict
        Public dict As String
        Public Sub New(sDict As String)
            dict = sDict
        End Sub
        Public Sub request()
            Native.Function.Call(Hash.REQUEST_ANIM_DICT, dict)
        End Sub
    End Class

    ''' <summary>
    ''' A sound file under the script's folder, played on request.
    ''' </summary>
    Public Class NIBSoundPlayer
        Public file As String
        Private player As System.Media.SoundPlayer
        Public Sub New(sFile As String)
            file = sFile
            ' The player is built once here, so each instance stays bound to the file it was
            ' given.
            player = New System.Media.SoundPlayer(Kernel32.MapPath(file))
        End Sub
        ''' <summary>
        ''' When bRestart is true, any current playback is stopped before Play starts the sound
        ''' again.
        ''' </summary>
        Public Sub play(bRestart As Boolean)
            If bRestart Then player.Stop()
            player.Play()
        End Sub
    End Class

    ''' <summary>
    ''' An entity struck or thrown: each tick pushes it along flightDir until it has flown its course.
    ''' </summary>
    Public Class TVictim
        Public ent As Entity
        Public flightDir As Vector3
        ''' <summary>
        ''' hitForceCoef and desiredSpeed multiply into the force applied on each tick. With the
        ''' defaults of 1 and 20, each tick pushes with flightDir times 2.
        ''' </summary>
        Public hitForceCoef As Double = 1
        Public desiredSpeed As Double = 20
        Public bPlayVehCrashSound As Boolean
        Public bDone As Boolean
        ''' <summary>
        ''' ticks runs from 0 to 10 while force is applied, so the entity gets 11 pushes. The
        ''' twelfth call sets bDone instead.
        ''' </summary>
        Private ticks As Integer
        Public Sub New(pEnt As Entity)
            ent = pEnt
        End Sub
        Public Sub tick()
            If Not Exists(ent) OrElse ticks > 10 Then
                bDone = True
                Return
            End If
            ' flightDir is not normalized here, so its length scales the push as well.
            ent.ApplyForce(flightDir * CSng(hitForceCoef * desiredSpeed / 10))
            ticks += 1
        End Sub
    End Class

    ''' <summary>
    ''' Holds the last value sent to SET_TIME_SCALE. changeTimeScale uses it to skip repeat calls,
    ''' and getTimeCoef inverts it.
    ''' </summary>
    Private timeScale As Double = 1
    ''' <summary>
    ''' Only reloadEntitiesAround fills this list, and getEntitiesAround hands out the same
    ''' instance. A caller that keeps it will see the contents of the next reload.
    ''' </summary>
    Private entitiesAround As New List(Of Entity)
    ''' <summary>
    ''' dispatchHeavyCar adds vehicles here. heavyCarsTick removes wrecked or deleted ones, and
    ''' clearHeavyEnemy deletes them all.
    ''' </summary>
    Private heavyCars As New List(Of Vehicle)

    ''' <summary>
    ''' This is true on every frame the control is held. isButtonJustPressed is true only on the
    ''' frame it goes down.
    ''' </summary>
    Public Function isButtonPressed(c As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(c))
    End Function

    Public Function isButtonJustPressed(c As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function

    ''' <summary>
    ''' Pitch (X) and heading (Z), both in degrees, become a unit vector, and roll is ignored. A
    ''' rotation of (0,0,90) gives (-1,0,0). A pitch of 90 gives (0,0,1), because cos of the pitch
    ''' scales X and Y to zero.
    ''' </summary>
    Public Function RotationToDirection(rot As Vector3) As Vector3
        Dim z As Double = rot.Z * System.Math.PI / 180, x As Double = rot.X * System.Math.PI / 180
        Dim num As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * num), CSng(System.Math.Cos(z) * num), CSng(System.Math.Sin(x)))
    End Function

    ''' <summary>
    ''' Works in the opposite direction to RotationToDirection. Pitch comes from the asin of the
    ''' normalized Z, heading comes from directionToHeading, and roll is passed through unchanged.
    ''' </summary>
    Public Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        dir = Vector3.Normalize(dir)
        Return New Vector3(CSng(System.Math.Asin(dir.Z) * 180 / System.Math.PI), CSng(roll), CSng(directionToHeading(dir)))
    End Function

    ''' <summary>
    ''' atan2(-X, Y) gives a heading in degrees between -180 and 180, with 0 along +Y. The direction
    ''' (-1,0,0) gives 90, which matches RotationToDirection.
    ''' </summary>
    Public Function directionToHeading(dir As Vector3) As Double
        Return System.Math.Atan2(-dir.X, dir.Y) * 180 / System.Math.PI
    End Function

    ''' <summary>
    ''' In VB, Mod keeps the sign of the dividend, so d starts between -360 and 360 and the two
    ''' checks fold it into -180 to 180. From 350 to 10, d is -340 and then becomes +20. From 10 to
    ''' 350, d is 340 and then becomes -20.
    ''' </summary>
    Public Function headingDiff(h1 As Double, h2 As Double) As Double
        Dim d As Double = (h2 - h1) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function

    ''' <summary>
    ''' The native writes the ground height into z, and X and Y are kept from pos.
    ''' </summary>
    Public Function getGroundPos(pos As Vector3) As Vector3
        Dim z As New OutputArgument()
        Native.Function.Call(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, z, False)
        Return New Vector3(pos.X, pos.Y, z.GetResult(Of Single)())
    End Function

    ''' <summary>
    ''' The point is offset by a on X and b on Y, and 50 units below the player. manageLaser spawns
    ''' its prop at getCreationPos(15, 15) before attaching it.
    ''' </summary>
    Public Function getCreationPos(a As Double, b As Double) As Vector3
        Return Game.Player.Character.Position + New Vector3(CSng(a), CSng(b), -50)
    End Function

    ''' <summary>
    ''' The distance ignores height: from (0,0,0) to (3,4,100) it is 5.
    ''' </summary>
    Public Function getDistance2D(a As Vector3, b As Vector3) As Double
        Return New Vector3(a.X - b.X, a.Y - b.Y, 0).Length()
    End Function

    ''' <summary>
    ''' This is the inverse of the current time scale, so a scale of 0.5 gives 2. manageFreeFall
    ''' multiplies its ragdoll window by it, so the wait stretches to match slow motion.
    ''' </summary>
    Public Function getTimeCoef() As Double
        Return 1 / timeScale
    End Function

    ''' <summary>
    ''' This always returns 1, so a force multiplied by it, as in manageFreeFall, is unchanged.
    ''' </summary>
    Public Function getFPSCoef() As Double
        Return 1
    End Function

    ''' <summary>
    ''' The native is called only when the scale changes, but the field is written in every case.
    ''' </summary>
    Public Sub changeTimeScale(scale As Double)
        If scale <> timeScale Then Native.Function.Call(Hash.SET_TIME_SCALE, scale)
        timeScale = scale
    End Sub

    Public Sub restoreTimeScale()
        changeTimeScale(1.0)
    End Sub

    ''' <summary>
    ''' The modifier is set before its strength, because the strength applies to whichever modifier
    ''' is active.
    ''' </summary>
    Public Sub changeTimeCycle(name As String, strength As Double)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER, name)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH, strength)
    End Sub

    Public Sub clearTimeCycle()
        Native.Function.Call(Hash.CLEAR_TIMECYCLE_MODIFIER)
    End Sub

    ''' <summary>
    ''' The idle camera is not modelled in the stand-in world, so there is no timer to reset.
    ''' </summary>
    Public Sub resetTimeOut()
    End Sub

    ''' <summary>
    ''' The native writes the screen coordinates into x and y, and its Boolean result is not read.
    ''' </summary>
    Public Function Convert3dTo2d(pos As Vector3) As Vector2
        Dim x As New OutputArgument(), y As New OutputArgument()
        Native.Function.Call(Hash._WORLD3D_TO_SCREEN2D, pos.X, pos.Y, pos.Z, x, y)
        Return New Vector2(x.GetResult(Of Single)(), y.GetResult(Of Single)())
    End Function

    ''' <summary>
    ''' DRAW_SPRITE draws for the current frame only, so this has to be called every tick for the
    ''' sprite to stay visible. The colour channels are sent as integers.
    ''' </summary>
    Public Sub drawTextureAux(file As String, pos As Vector2, size As Vector2, rotation As Double, col As Color, time As Integer, index As Integer, level As Integer, aspect As Double, Optional center As Vector2 = Nothing)
        Native.Function.Call(Hash.DRAW_SPRITE, file, "", pos.X, pos.Y, size.X, size.Y, rotation, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
    End Sub

    ''' <summary>
    ''' A capsule is cast from fromPos to toPos with a radius of at least 0.5, so a radius of 0
    ''' becomes 0.5, and ignore is skipped. The hit counts only if the entity's own position, not
    ''' the hit point, lies within maxDist of fromPos.
    ''' </summary>
    Public Function getTargetedDistEntity(fromPos As Vector3, toPos As Vector3, maxDist As Double, ignore As Entity, Optional radius As Double = 0) As Entity
        Dim ray As RaycastResult = World.RaycastCapsule(fromPos, toPos, CSng(System.Math.Max(radius, 0.5)), IntersectOptions.Everything, ignore)
        If ray.DitHitEntity AndAlso ray.HitEntity.Position.DistanceTo(fromPos) <= maxDist Then Return ray.HitEntity
        Return Nothing
    End Function

    Public Function getTargetedEntity(ignore As Entity, n As Double, bPeds As Boolean, bVehicles As Boolean, bObjects As Boolean, Optional x As Object = Nothing) As Entity
        Dim from As Vector3 = GameplayCamera.Position
        ' The cast runs 200 units along the gameplay camera's aim. When ignore is Nothing, the
        ' player's ped is skipped instead, and n is the capsule radius.
        Dim ent As Entity = getTargetedDistEntity(from, from + RotationToDirection(GameplayCamera.Rotation) * 200, 200, If(ignore, Game.Player.Character), n)
        ' A hit is returned only when its kind is enabled. isPed, isVehicle and isObject are also
        ' False for Nothing or a deleted entity, so a miss returns Nothing.
        If (bPeds AndAlso isPed(ent)) OrElse (bVehicles AndAlso isVehicle(ent)) OrElse (bObjects AndAlso isObject(ent)) Then Return ent
        Return Nothing
    End Function

    ''' <summary>
    ''' The list is cleared first, so if both flags are false it ends up empty. center is cast to
    ''' Ped, so it has to be a ped for the nearby queries.
    ''' </summary>
    Public Sub reloadEntitiesAround(center As Entity, radius As Double, bPeds As Boolean, bVehicles As Boolean)
        entitiesAround.Clear()
        If bPeds Then entitiesAround.AddRange(World.GetNearbyPeds(CType(center, Ped), CSng(radius)))
        If bVehicles Then entitiesAround.AddRange(World.GetNearbyVehicles(CType(center, Ped), CSng(radius)))
    End Sub

    Public Function getEntitiesAround() As List(Of Entity)
        Return entitiesAround
    End Function

    ''' <summary>
    ''' Vehicles count as 3, and everything else, including Nothing, counts as 1.
    ''' </summary>
    Public Function getMassCoef(ent As Entity) As Double
        If isVehicle(ent) Then Return 3
        Return 1
    End Function

    Public Sub setCollision(ent As Entity, toggle As Boolean, keepPhysics As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_COLLISION, ent, toggle, keepPhysics)
    End Sub

    Public Sub setEntityProofs(ent As Entity, bullet As Boolean, fire As Boolean, explosion As Boolean, collision As Boolean, melee As Boolean, p6 As Boolean, p7 As Boolean, drown As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_PROOFS, ent, bullet, fire, explosion, collision, melee, p6, p7, drown)
    End Sub

    Public Sub setPedToRagdoll(ped As Entity, time1 As Integer, time2 As Integer, ragdollType As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, ragdollType, b1, b2, b3)
    End Sub

    Public Sub avoidRagdollTick()
    End Sub

    ''' <summary>
    ''' Health is lowered directly by the amount converted with CInt, so 12.6 takes away 13. A
    ''' missing ped is skipped.
    ''' </summary>
    Public Sub damagePed(ped As Entity, amount As Double, p As Integer)
        If Exists(ped) Then ped.Health -= CInt(amount)
    End Sub

    Public Sub applyPedBloogDamage(ped As Ped, pack As String)
        Native.Function.Call(Hash.APPLY_PED_DAMAGE_PACK, ped, pack, 0.0, 1.0)
    End Sub

    Public Sub attachEntToEntPhysically(ent As Entity, target As Entity, bone1 As Integer, bone2 As Integer, pos1 As Vector3, pos2 As Vector3, rot As Vector3, breakForce As Double, fixedRot As Boolean, p15 As Boolean, collision As Boolean, teleport As Boolean, p18 As Integer)
        ent.AttachTo(target, bone2, pos2, rot)
    End Sub

    ''' <summary>
    ''' Props are matched by model hash, checked again against the exact radius, and kept if they
    ''' are except. manageLaser uses a radius of 2 to remove old laser props before it creates a new
    ''' one.
    ''' </summary>
    Public Sub clearObjects(modelHash As Integer, pos As Vector3, radius As Double, Optional except As Entity = Nothing)
        For Each e As Entity In World.GetNearbyProps(pos, CSng(radius))
            If e.Model.Hash = modelHash AndAlso e.Position.DistanceTo(pos) <= radius AndAlso e <> except Then e.Delete()
        Next
    End Sub

    Public Sub evadePassengers(veh As Entity, attacker As Ped, weapon As WeaponHash)
        If isVehicle(veh) Then Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, CType(veh, Vehicle).GetPedOnSeat(VehicleSeat.Driver), veh, 4160)
    End Sub

    Public Function parachuteHash() As Integer
        Return -72657034
    End Function

    Public Sub saveUserClothes(ped As Ped, modelHash As Integer)
    End Sub

    Public Sub restoreUserClothes(ped As Ped, modelHash As Integer)
    End Sub

    Public Sub saveUserWeapons(ped As Ped, modelHash As Integer)
    End Sub

    Public Sub restorePedWeapons(ped As Ped, modelHash As Integer)
    End Sub

    Public Function realExplosionInArea(pos As Vector3, radius As Double) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, radius)
    End Function

    ''' <summary>
    ''' The new sound ID comes back as the return value, and the ByRef id is left as it was.
    ''' </summary>
    Public Function getSoundID(ByRef id As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
    End Function

    ''' <summary>
    ''' The effect is one-shot, and no handle comes back to stop it.
    ''' </summary>
    Public Sub ptfx_triggerOnPedBone(ped As Entity, boneId As Integer, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double)
        Native.Function.Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, boneId, scale, False, False, False)
    End Sub

    Public Sub ptfx_triggerOnEntity(ent As Entity, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double)
        Native.Function.Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fx, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Sub

    Public Sub anim_playPedAnim(ped As Ped, dict As String, name As String, speed As Double, flags As animFlags, b As Boolean)
        ' speed is the blend-in value. The blend-out is fixed at -8, and a duration of -1 leaves
        ' the length to the clip and the flags.
        Native.Function.Call(Hash.TASK_PLAY_ANIM, ped, dict, name, speed, -8.0, -1, CInt(flags), 0, False, False, False)
    End Sub

    ''' <summary>
    ''' This is true only while the clip is playing and its current time, a fraction from 0 to 1, is
    ''' below maxTime. With the value of 1 used in manageCHUTEANIMATIONS, a clip that has reached
    ''' its end counts as not playing and gets replayed.
    ''' </summary>
    Public Function anim_isPlayingPedAnim(ped As Ped, dict As String, name As String, maxTime As Double) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, name, 3) AndAlso anim_getAnimTime(ped, dict, name) < maxTime
    End Function

    Public Sub anim_setAnimSpeed(ped As Ped, dict As String, name As String, speed As Double)
        Native.Function.Call(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, name, speed)
    End Sub

    Public Sub anim_setAnimTime(ped As Ped, dict As String, name As String, time As Double)
        Native.Function.Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name, time)
    End Sub

    ''' <summary>
    ''' The result is the clip's progress as a fraction from 0 to 1, which anim_isPlayingPedAnim
    ''' compares against maxTime.
    ''' </summary>
    Public Function anim_getAnimTime(ped As Ped, dict As String, name As String) As Double
        Return Native.Function.Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name)
    End Function

    Public Sub enablePedAmbAnims(ped As Ped)
        Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, ped, True)
    End Sub

    Public Sub disablePedAmbAnims(ped As Ped)
        Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, ped, False)
    End Sub

    ''' <summary>
    ''' Sends a crewed military vehicle of the given kind after the target; it stays in the list that
    ''' getHeavyCarsList returns until it is wrecked or clearHeavyEnemy removes it.
    ''' </summary>
    Public Sub dispatchHeavyCar(targetPed As Ped, targetEnt As Entity, type As HeavyCarType, Optional p1 As Integer = 100, Optional p2 As Integer = -1, Optional p3 As Integer = 5000)
        ' The spawn point is the street position nearest to a random point 150 units around the
        ' target. Air types are raised 100 units above it.
        Dim pos As Vector3 = World.GetNextPositionOnStreet(targetPed.Position.Around(150))
        If type = HeavyCarType.valkyrie OrElse type = HeavyCarType.savage OrElse type = HeavyCarType.buzzard Then pos += Vector3.WorldUp * 100
        Dim v As Vehicle = World.CreateVehicle(New Model(type.ToString()), pos)
        ' The crew spawns at the same point and is warped into the driver seat before being given
        ' a goal.
        Dim crew As Ped = World.CreatePed(New Model("s_m_y_marine_01"), pos)
        crew.Task.WarpIntoVehicle(v, VehicleSeat.Driver)
        ' The goal is targetEnt's position at the time of dispatch, and it is not updated
        ' afterward.
        crew.Task.GoTo(targetEnt.Position)
        heavyCars.Add(v)
    End Sub

    ''' <summary>
    ''' This returns the module's own list, so callers see pruning by heavyCarsTick and clearing by
    ''' clearHeavyEnemy.
    ''' </summary>
    Public Function getHeavyCarsList(Optional filter As Object = Nothing) As List(Of Vehicle)
        Return heavyCars
    End Function

    Public Sub heavyCarsTick(tickStep As Integer)
        ' A vehicle leaves the list when it no longer exists or is dead.
        heavyCars.RemoveAll(Function(v) Not Exists(v) OrElse v.IsDead)
    End Sub

    ''' <summary>
    ''' Each vehicle is deleted together with its driver, and then the list is emptied. Only the ped
    ''' in the driver seat is deleted along with the vehicle.
    ''' </summary>
    Public Sub clearHeavyEnemy(Optional ped As Ped = Nothing)
        For Each v In heavyCars
            If Exists(v) Then
                Dim crew As Ped = v.GetPedOnSeat(VehicleSeat.Driver)
                If Exists(crew) Then crew.Delete()
                v.Delete()
            End If
        Next
        heavyCars.Clear()
    End Sub

    Public Sub copsWithRPGTick(counter As Integer, a As Integer, b As Integer)
    End Sub

    ''' <summary>
    ''' This is a null-safe existence check, and the other type tests build on it. A deleted handle
    ''' counts as missing.
    ''' </summary>
    Public Function Exists(ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso ent.Exists()
    End Function

    ''' <summary>
    ''' The type test runs after Exists, so a missing entity gives False whatever its type.
    ''' </summary>
    Public Function isPed(ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Ped
    End Function

    Public Function isVehicle(ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Vehicle
    End Function

    Public Function isObject(ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Prop
    End Function

    Public Function blipExists(b As Blip) As Boolean
        Return b IsNot Nothing
    End Function

    Public Function _iskeyPressed(key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function

    ''' <summary>
    ''' This is the name of the running assembly, and logMsg uses it as the log file name.
    ''' </summary>
    Public Function getScriptname() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Sub logMsg(msg As String, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        ' Each call appends one line made of the timestamp, a space, the message and CRLF.
        ' AppendAllText creates the file on the first write.
        IO.File.AppendAllText(Kernel32.MapPath(".\scripts\" & getScriptname() & ".log"), Now.ToString() & " " & msg & vbCrLf)
    End Sub

    Public Sub toggleMenuControl(bEnable As Boolean)
        ' Disabling lasts only for the current frame, so it has to be repeated every tick. Passing
        ' true does nothing.
        If Not bEnable Then Native.Function.Call(Hash.DISABLE_ALL_CONTROL_ACTIONS, 0)
    End Sub

    ''' <summary>
    ''' This turns a bone ID into the ped's bone index, which is the form attachEntToEnt and
    ''' AttachTo expect.
    ''' </summary>
    Public Function getPedBoneIndex(ped As Ped, boneId As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    Public Sub attachEntToEnt(ent As Entity, target As Entity, v As Integer, boneIndex As Integer, pos As Vector3, rot As Vector3, p9 As Boolean, softPinning As Boolean, collision As Boolean, bIsPed As Boolean, fixedRot As Boolean)
        ' The parameters are reordered for the native: boneIndex follows target, and v is sent
        ' second to last, just before fixedRot.
        Native.Function.Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent, target, boneIndex, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, p9, softPinning, collision, bIsPed, v, fixedRot)
    End Sub

    Public Sub playSoundFromEntity(soundId As Integer, name As String, ent As Entity, soundSet As String)
        Native.Function.Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, name, ent, soundSet, 0, 0)
    End Sub

    Public Sub drawTargetIndicator(ent As Entity, b As Boolean, col As Color, offset As Vector3, size As Double)
        If Not Exists(ent) Then Return
        Dim p As Vector3 = ent.Position + offset
        ' A type 0 marker is drawn at the entity's position plus offset for one frame only, at the
        ' same size on all three axes and in the given RGBA colour.
        Native.Function.Call(Hash.DRAW_MARKER, 0, p.X, p.Y, p.Z, 0, 0, 0, 0, 0, 0, size, size, size, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A), False, False, 2, False, 0, 0, False)
    End Sub

End Module
