' Draws screen markers for map blips and for each tracked user, and fades a screen time-cycle
' effect over successive calls. draw_gps_direction projects each blip of kind 8 onto the screen
' with a distance label. It also publishes the first blip's position through radar_gps and
' radar_waypoint_coord. draw_enemy_target shows a labelled marker for distant users and a health
' bar for near ones. screenFX sets a strength that radar_loop lowers on each call until it clears
' the effect.
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class IronmanV
    Inherits Script

#Region "GLOBAL VARIABLES"
    ''' <summary>
    ''' Read by draw_enemy_target on every call, so it must be assigned before that runs; entries
    ''' whose user fails THelper.Exists are skipped.
    ''' </summary>
    Private Shared users As List(Of TIronMan)
  #Region "RADAR FUNCTIONS"
    ''' <summary>
    ''' When False, draw_gps_direction draws nothing and leaves radar_gps False.
    ''' </summary>
    Private target_active As Boolean
    ''' <summary>
    ''' True only after a call that found a first blip, because each call resets it first.
    ''' </summary>
    Private Shared radar_gps As Boolean
    ''' <summary>
    ''' Keeps its last value when no blip is found, so readers should check radar_gps first.
    ''' </summary>
    Private Shared radar_waypoint_coord As Vector3
  #End Region
  #Region "FX SETTINGS"
    ''' <summary>
    ''' Remaining effect strength; radar_loop lowers it by 0.03 per call.
    ''' </summary>
    Private Shared fx_force As Double
    ''' <summary>
    ''' Lets radar_loop call clearTimeCycle once after the fade rather than on every call.
    ''' </summary>
    Private Shared fx_enabled As Boolean
  #End Region
#End Region

    '----------------------------------------------------
    'WAYPOINT DIRECTION HUD
    '----------------------------------------------------
    Private Sub draw_gps_direction()
        ' Cleared first so a call that finds no blip reports no GPS target.
        radar_gps = False

        If target_active Then
            Dim handle As Integer
            'CUSTOM WAYPOINT
            handle = Native.Function.Call(Of Integer)(Hash.GET_FIRST_BLIP_INFO_ID, 8)
            ' A handle of 0 means no blip of kind 8 exists.
            If handle <> 0 Then
                Dim waypoint_coord As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_BLIP_INFO_ID_COORD, handle)
                ' The coordinate is lifted 500 units before THelper.getGroundPos, and one unit is
                ' added to the result.
                waypoint_coord = THelper.getGroundPos(waypoint_coord + Vector3.WorldUp * 500) + Vector3.WorldUp
                Dim final_waypoint_coord_dir = Vector3.Normalize(waypoint_coord - GameplayCamera.Position)
                ' The marker sits 100 units from the camera along the line to the blip, not at the
                ' blip itself, so a blip 2000 units away still projects to the same screen spot.
                Dim final_waypoint_coord = GameplayCamera.Position + final_waypoint_coord_dir * 100
                Dim final_waypoint_coord_2d = THelper.Convert3dTo2d(final_waypoint_coord)
                ' The label shows the whole-unit distance from the player character, not from the
                ' camera.
                Dim distance As Double = System.Math.Round(waypoint_coord.DistanceTo(Game.Player.Character.Position), 0)

                TMenu.drawRect(final_waypoint_coord_2d.X - 0.005, final_waypoint_coord_2d.Y + 0.0105, 0.03, 0.018, Color.FromArgb(200, 0, 0, 0))
                Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", final_waypoint_coord_2d.X - 0.014, final_waypoint_coord_2d.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
                TMenu.drawText(CStr(distance), final_waypoint_coord_2d.X, final_waypoint_coord_2d.Y, Color.FromArgb(200, 150, 225, 255), True, True, 0.3, 2)

                radar_waypoint_coord = waypoint_coord
                radar_gps = True

                'draw blips
                Dim blip_handle As Integer = Native.Function.Call(Of Integer)(Hash.GET_NEXT_BLIP_INFO_ID, 8)
                ' Walks the remaining blips of kind 8 until the native returns 0, drawing each the
                ' same way as the first.
                While blip_handle <> 0
                    Dim blip_coord As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_BLIP_INFO_ID_COORD, blip_handle)
                    blip_coord = THelper.getGroundPos(blip_coord + Vector3.WorldUp * 500) + Vector3.WorldUp
                    Dim final_blip_coord_dir = Vector3.Normalize(blip_coord - GameplayCamera.Position)
                    Dim final_blip_coord = GameplayCamera.Position + final_blip_coord_dir * 100
                    Dim final_blip_coord_2d = THelper.Convert3dTo2d(final_blip_coord)
                    Dim blip_distance As Double = System.Math.Round(blip_coord.DistanceTo(Game.Player.Character.Position), 0)

                    TMenu.drawRect(final_blip_coord_2d.X - 0.005, final_blip_coord_2d.Y + 0.0105, 0.03, 0.018, Color.FromArgb(200, 0, 0, 0))
                    Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", final_blip_coord_2d.X - 0.014, final_blip_coord_2d.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
                    TMenu.drawText(CStr(blip_distance), final_blip_coord_2d.X, final_blip_coord_2d.Y, Color.FromArgb(200, 150, 225, 255), True, True, 0.3, 2)

                    blip_handle = Native.Function.Call(Of Integer)(Hash.GET_NEXT_BLIP_INFO_ID, 8)
                End While
            End If
        End If
    End Sub

    '----------------------------------------------------
    'USER DIRECTION HUD
    '----------------------------------------------------
    Private Sub draw_enemy_target()
        'ALL USERS
        For Each iron In users
            If THelper.Exists(iron.user) Then
                Dim pos = iron.user.Position
                Dim distance As Double = System.Math.Round(pos.DistanceTo(Game.Player.Character.Position), 0)
                ' Beyond 50 units a labelled marker is drawn 3 units above the head. Otherwise a
                ' health bar is drawn 0.7 units above it.
                If distance > 50 Then
                    Dim pos_2d = THelper.Convert3dTo2d(iron.user.GetBoneCoord(Bone.SKEL_Head) + Vector3.WorldUp * 3)
                    If iron.ai_enemy Then
                        TMenu.drawRect(pos_2d.X - 0.005, pos_2d.Y + 0.0105, 0.055, 0.018, Color.FromArgb(200, 0, 0, 0))
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", pos_2d.X - 0.026, pos_2d.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
                        ' A distance of 120 gives the text "Enemy (120)".
                        TMenu.drawText("Enemy (" & distance & ")", pos_2d.X, pos_2d.Y, Color.FromArgb(200, 200, 25, 0), True, True, 0.3, 4)
                    Else
                        TMenu.drawRect(pos_2d.X - 0.005, pos_2d.Y + 0.0105, 0.055, 0.018, Color.FromArgb(200, 0, 0, 0))
                        Native.Function.Call(Hash.DRAW_SPRITE, "helicopterhud", "hud_dest", pos_2d.X - 0.023, pos_2d.Y + 0.01, 0.012, 0.021, 0, 255, 255, 255, 255)
                        TMenu.drawText("Ally (" & distance & ")", pos_2d.X, pos_2d.Y, Color.FromArgb(200, 0, 200, 25), True, True, 0.3, 0)
                    End If
                Else
                    Dim pos_2d = THelper.Convert3dTo2d(iron.user.GetBoneCoord(Bone.SKEL_Head) + Vector3.WorldUp * 0.7F)
                    ' Dividing with / gives a Double ratio. At half health the fill width is 0.034
                    ' * 0.5 = 0.017 inside the 0.035-wide background bar.
                    Dim health As Double = (iron.user.Health / iron.user.MaxHealth)
                    If Not iron.ai_enemy Then
                        TMenu.drawRect(pos_2d.X - 0.0035, pos_2d.Y + 0.0105, 0.035, 0.006, Color.FromArgb(200, 0, 50, 75))
                        TMenu.drawRect(pos_2d.X - 0.0035, pos_2d.Y + 0.0105, 0.034 * health, 0.005, Color.FromArgb(200, 25, 150, 255))
                    Else
                        TMenu.drawRect(pos_2d.X - 0.0035, pos_2d.Y + 0.0105, 0.035, 0.006, Color.FromArgb(200, 50, 25, 0))
                        TMenu.drawRect(pos_2d.X - 0.0035, pos_2d.Y + 0.0105, 0.034 * health, 0.005, Color.FromArgb(200, 255, 0, 0))
                    End If
                End If
            End If
        Next
    End Sub

    '----------------------------------------------------
    'RADAR LOOP
    '----------------------------------------------------
    Public Shared Sub screenFX(force As Double)
        ' The fade then lasts about force / 0.03 calls to radar_loop, so a force of 0.6 takes
        ' about 20 calls.
        fx_force = force
        fx_enabled = True
    End Sub

    Private Sub radar_loop()
        ' The effect is reapplied at the lowered strength on each call while fx_force stays above
        ' zero.
        If fx_force > 0 Then
            fx_force -= 0.03
            THelper.changeTimeCycle("spectator3", fx_force)
        ElseIf fx_enabled Then
            ' Reached only once after the fade ends, because fx_enabled is cleared here.
            fx_enabled = False
            THelper.clearTimeCycle()
        End If
    End Sub
End Class
