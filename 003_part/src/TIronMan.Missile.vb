' Flies one homing dart or missile prop toward a target entity and ends the flight with a hit.
' launch must run first: it detaches and shows the prop, starts its sound and trail, resets the
' homing accuracy and sets the initial heading from the user's facing. Until then, tick only
' re-hides the prop. After launch, each tick recomputes the aim point, blends the flown heading
' toward it and sets rotation and velocity. It then checks for a crossing, a timeout, a
' native-reported state or a capsule hit, and each of these calls doHit and throws. The Catch in
' tick then tears the missile down, so every flight ends there.
Imports GTA
Imports GTA.Math

Partial Public Class IronmanV
    Inherits Script

    Partial Public Class TIronMan

        Partial Public Class TMissile

            ''' <summary>
            ''' Owner whose missilesList this missile removes itself from when its flight ends.
            ''' </summary>
            Dim ironMan As TIronMan
            Public missile As Prop
            Public user As Ped

            Dim bAnimLoaded As Boolean
            Public target As Entity

            Dim launchTimer As DateTime
            Dim bFxTailStopped As Boolean

            Dim currentSpeed As Double

            Dim mtype As TMissileType
            ''' <summary>
            ''' The heading actually flown. It trails currentDirection by the homing blend and is
            ''' not kept at unit length.
            ''' </summary>
            Dim baseDirectionToTarget As Vector3
            ''' <summary>
            ''' Unit vector from the missile to the current aim point, recomputed each tick.
            ''' </summary>
            Dim currentDirection As Vector3

            Dim fxTrail As Integer
            Dim soundID_flight As Integer
            Dim tickTimer As Integer

            ''' <summary>
            ''' Starts at 0 on launch and grows by 0.025 per tick toward 1, so homing tightens over
            ''' the flight.
            ''' </summary>
            Dim currentHomingAccuracy As Double

            ''' <summary>
            ''' The thrown exceptions ("dart_ahead", "timeout", "done") and any unexpected error all
            ''' end up in the Catch. It removes the missile from missilesList, releases its sound,
            ''' stops the trail, parks the prop and drops the first playerAttackingTargets entry with the same target
            ''' handle.
            ''' </summary>
            Public Sub tick()
                ' tickTimer steps by delayDefault and wraps to 0 once it passes 1000; it only
                ' paces the hiding of an unlaunched missile below.
                tickTimer = tickTimer + delayDefault
                If tickTimer > 1000 Then tickTimer = 0
                If bLaunched Then
                    Try
                        If Exists(target) Then
                            If isPed(target) Then
                                If mtype = TMissileType.dart Then
                                    ' For peds, the aim is a bone coordinate from a native at zero
                                    ' offset; darts aim at one bone and missiles at another.
                                    targetVec = Native.Function.Call(Of Vector3)(&H17C07FC640E86B4EL, target, 31086, 0, 0, 0)
                                Else
                                    targetVec = Native.Function.Call(Of Vector3)(&H17C07FC640E86B4EL, target, 24818, 0, 0, 0)
                                End If
                            Else
                                targetVec = target.Position
                            End If
                        Else
                            ' With no target, the aim point is one unit ahead along the missile's
                            ' own facing. Subtracting 90 on Z undoes the 90 added when the
                            ' rotation is set, so the missile keeps its course.
                            Dim missileRot = missile.Rotation
                            missileRot.Z = missileRot.Z - 90.0F
                            targetVec = missile.Position + RotationToDirection(missileRot)
                        End If

                        ' The two distances are measured to points 0.25 behind and 0.25 beyond the
                        ' aim point along the flown heading.
                        Dim dStart = missile.Position.DistanceTo(targetVec - baseDirectionToTarget * 0.25F)
                        Dim dEnd = missile.Position.DistanceTo(targetVec + baseDirectionToTarget * 0.25F)

                        ' With a target, a hit counts when the missile is closer to the point 0.25 past the aim
                        ' than to the point 0.25 before it, meaning it has crossed the target
                        ' plane, or when it is within 1.5 units. Without bAnimLoaded nothing
                        ' explodes here: the target and its playerAttackingTargets entry are dropped and the missile flies straight on
                        ' until timeout or collision.
                        If Exists(target) AndAlso (dStart > dEnd OrElse (mtype = TMissileType.dart AndAlso dStart < 0.5) OrElse dStart < 1.5) Then
                            '-------oooooo----------------
                            '--------------oooooo--------
                            '---------------we are moving away maybe---
                            If bAnimLoaded Then
                                doHit(missile.Position, currentDirection)
                                Throw New Exception("dart_ahead")
                            End If
                            '--------------------------------
                            playerAttackingTargets.Remove(playerAttackingTargets.Find(Function(t) t.target.Handle = target.Handle))
                            ' Clearing target also makes the Catch skip its playerAttackingTargets
                            ' cleanup for this missile.
                            target = Nothing
                        End If

                        currentDirection = Vector3.Normalize(targetVec - missile.Position)

                        If mtype = TMissileType.dart Then
                            ' The heading is blended toward the true direction and not
                            ' renormalised. With accuracy 0.5, base (1,0,0) and current (0,1,0),
                            ' it becomes (0.5,0.5,0), so speed dips while turning. Darts blend
                            ' twice as fast, at most the whole way.
                            baseDirectionToTarget = baseDirectionToTarget + (currentDirection - baseDirectionToTarget) * System.Math.Min(1.0, currentHomingAccuracy * 2.0)
                        Else
                            ' Missiles blend at the plain accuracy, or at a quarter of it without
                            ' bAnimLoaded; for example, accuracy 0.4 then turns 0.1 of the
                            ' remaining gap per tick.
                            If bAnimLoaded Then
                                baseDirectionToTarget = baseDirectionToTarget + (currentDirection - baseDirectionToTarget) * currentHomingAccuracy
                            Else
                                baseDirectionToTarget = baseDirectionToTarget + (currentDirection - baseDirectionToTarget) * currentHomingAccuracy * 0.25
                            End If
                        End If

                        ' Starting from 0, accuracy needs 40 ticks to reach 1. Darts use double
                        ' the value, capped at 1, so they reach the full blend after 20 ticks.
                        If currentHomingAccuracy < 1 Then currentHomingAccuracy += 0.025

                        ' The heading is turned into a rotation and 90 degrees are added on Z; the
                        ' no-target branch subtracts the same 90 to recover the facing.
                        Dim rot1 = directionToRotation(baseDirectionToTarget, 0.0)
                        rot1.Z = rot1.Z + 90.0F
                        missile.Rotation = rot1
                        ' Speed scales with the heading's length, which drops below 1 mid-turn.
                        ' Without bAnimLoaded it is also cut to 85%, so a speed of 40 becomes 34
                        ' on a straight course.
                        If bAnimLoaded Then
                            missile.Velocity = baseDirectionToTarget * currentSpeed
                        Else
                            missile.Velocity = baseDirectionToTarget * currentSpeed * 0.85
                        End If

                        ' No end checks run until 200 ms have passed since launch (50 ms without
                        ' bAnimLoaded), so a hit at the launch point itself is not detected.
                        Dim elapsed = DateAndTime.Now.Subtract(launchTimer).TotalMilliseconds
                        Dim intervalMs = 200
                        If Not bAnimLoaded Then intervalMs = 50
                        If elapsed > intervalMs Then
                            ' The timeout scales with getTimeCoef(), so a coefficient of 0.5 gives
                            ' 1000 ms. It counts as an instant hit: a dart does no damage, while a
                            ' missile still explodes.
                            If elapsed > 2000.0R * getTimeCoef() Then
                                doHit(missile.Position, baseDirectionToTarget, True)
                                Throw New Exception("timeout")
                            End If

                            ' The trail native is called with False and then True, and the flag is
                            ' cleared so this runs only until bFxTailStopped is set again.
                            If bFxTailStopped Then
                                bFxTailStopped = False
                                Native.Function.Call(&HA50A1EEDAD01E65L, missile, False)
                                Native.Function.Call(&HA50A1EEDAD01E65L, missile, True)
                            End If

                            If Native.Function.Call(Of Boolean)(&H8BAD02F0368D9E14L, missile) Then
                                doHit(missile.Position, baseDirectionToTarget)
                                Throw New Exception("done")
                            End If

                            ' A zero-length capsule of radius 0.05 at the missile's position tests
                            ' for overlap with anything except the user.
                            Dim hres = World.RaycastCapsule(missile.Position, missile.Position, 0.05F, IntersectOptions.Everything, user)
                            If hres.DitHitAnything Then
                                doHit(missile.Position, baseDirectionToTarget)
                                Throw New Exception("done")
                            End If
                        End If
                    Catch ex As Exception
                        ' Clearing bLaunched first sends any later call of tick to the unlaunched
                        ' branch.
                        bLaunched = False
                        ironMan.missilesList.Remove(Me)
                        releaseSoundID(soundID_flight, True)
                        If fxTrail > -1 Then ptfx_stop(fxTrail)
                        ' Prop teardown has its own Try, so a failure there does not stop the
                        ' target cleanup that follows.
                        Try
                            missile.IsVisible = False
                            missile.Detach()
                            missile.MarkAsNoLongerNeeded()
                            missile.Position = Vector3.Zero
                        Catch

                        End Try
                        If target IsNot Nothing Then
                            ' Walks the list from its end and removes only one matching entry
                            ' before exiting.
                            For i As Int16 = playerAttackingTargets.Count - 1 To 0 Step -1
                                If playerAttackingTargets(i).target.Handle = target.Handle Then
                                    playerAttackingTargets.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        End If
                    End Try
                Else
                    ' The prop is hidden again only when tickTimer lands on a multiple of 100.
                    ' With a step of 30, that happens at 0, 300, 600 and 900.
                    If tickTimer Mod 100 = 0 Then
                        missile.IsVisible = False
                    End If
                End If
            End Sub

            ''' <summary>
            ''' For a dart, a non-instant hit moves the impact onto a bone of a ped target. It fires
            ''' a bullet as user with bulletWeaponHash, from one heading length before that point to
            ''' one after it, then plays a sound and calls damagePed on the target. An instant dart
            ''' hit does nothing. A missile explodes at pPos, owned by user, whether or not the hit
            ''' is instant.
            ''' </summary>
            Private Sub doHit(pPos As Vector3, direction As Vector3, Optional instant As Boolean = False)
                Dim loc = pPos

                If mtype = TMissileType.dart Then
                    If Not instant Then
                        Try
                            If Exists(target) AndAlso isPed(target) Then
                                loc = DirectCast(target, Ped).GetBoneCoord(31086)
                            End If
                        Catch
                        End Try
                        Dim fromPos = loc - direction
                        Dim toPos = loc + direction
                        Native.Function.Call(&H867654CBC7606F2CL, fromPos.X, fromPos.Y, fromPos.Z, toPos.X, toPos.Y, toPos.Z, 150, 1, bulletWeaponHash, user, 1, 1, 100.0R)
                        If Exists(target) Then
                            playSoundFromEntity(-1, "Architect_Fall", target, "FBI_HEIST_SOUNDSET")
                            damagePed(target, 100, 1)
                        End If
                    End If
                Else
                    World.AddOwnedExplosion(user, loc, ExplosionType.Car, 5, 0.1)
                End If

            End Sub

            ''' <summary>
            ''' Must be called before tick does any flying, and the missile prop must already exist.
            ''' </summary>
            Public Sub launch()
                ' Stamps the owner's timerIgnoreExplosions with the launch time.
                ironMan.timerIgnoreExplosions = DateAndTime.Now

                bLaunched = True
                missile.Detach()
                Native.Function.Call(&H4A4722448F18EEF5L, missile, False)
                setCollision(missile, True, True)
                missile.IsVisible = True
                launchTimer = DateAndTime.Now
                ' Resetting the accuracy makes every flight start with weak homing.
                currentHomingAccuracy = 0.0

                playSoundFromEntity(-1, "ARM_WRESTLING_ARM_IMPACT_MASTER", missile, "")
                ' A missile gets a flight sound held in soundID_flight, which is released on
                ' teardown; a dart plays only a one-shot sound. Both store their trail handle in
                ' fxTrail, so the Catch can stop it.
                If mtype = TMissileType.missile Then
                    playSoundFromEntity(getSoundID(soundID_flight), "SPL_RPG_DIST_FLIGHT_MASTER", missile, "")
                    fxTrail = ptfx_startOnEntity(missile, "scr_ex2_rpg_trail", "scr_exile2", New Vector3(0.56F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, -90.0F), 0.85)
                Else
                    playSoundFromEntity(-1, "Ride_Stop", missile, "DLC_IND_ROLLERCOASTER_SOUNDS")
                    fxTrail = ptfx_startOnEntity(missile, "scr_bio_cutter_flame", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 3.0)
                End If

                ' The starting heading is the user's yaw turned by 15 degrees. The player's pitch
                ' follows the gameplay camera at 70%, so 20 degrees gives 14, while other users
                ' start level.
                Dim rot = user.Rotation
                rot.Z = rot.Z + 15.0F
                If user.Handle = Game.Player.Character.Handle Then
                    rot.X = GameplayCamera.Rotation.X * 0.7
                Else
                    rot.X = 0.0F
                End If

                baseDirectionToTarget = RotationToDirection(rot)
            End Sub

            ''' <summary>
            ''' dart aims at a different bone, homes twice as fast and hits with a bullet and
            ''' damage; missile explodes.
            ''' </summary>
            Public Enum TMissileType
                dart
                missile
            End Enum

        End Class

    End Class

End Class
