Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The helpers that the suit's joined laser, missile and tick-step routines (IronmanV.Suit.vb,
''' IronmanV.Flight.vb) call and no version holds, written from those callers.
''' </summary>
Partial Public Module THelper

    ''' <summary>
    ''' The two decal kinds the laser leaves; their game ids are in no file, so none is given here.
    ''' </summary>
    Public Enum TDecalTypes
        burn2
        bang_concrete_bang
    End Enum

    Public Function victimExists(list As List(Of TVictim), ent As Entity) As Boolean
        Return list.Exists(Function(v) v.ent = ent)
    End Function

    ''' <summary>
    ''' The point the segment hits within maxDist, or Vector3.Zero when it hits nothing.
    ''' </summary>
    Public Function getTargetedCoord(fromPos As Vector3, toPos As Vector3, maxDist As Double) As Vector3
        Dim ray As RaycastResult = World.RaycastCapsule(fromPos, toPos, 0.5F, IntersectOptions.Everything, Nothing)
        If ray.DitHitEntity AndAlso ray.HitEntity.Position.DistanceTo(fromPos) <= maxDist Then Return ray.HitEntity.Position
        Return Vector3.Zero
    End Function

    Public Sub ptfx_triggerOnCoord(pos As Vector3, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double)
        Dim p As Vector3 = pos + offset
        Native.Function.Call(CType(&H25129531F77B9ED3UL, Hash), fx, p.X, p.Y, p.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Sub

    Public Function ptfx_startOnEntity(ent As Entity, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Integer
        Return Native.Function.Call(Of Integer)(CType(&H1AE42C1660FD6517UL, Hash), fx, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Function

    Public Function ptfx_startOnPedBone(ped As Ped, boneId As Integer, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Integer
        Return Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, fx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, boneId, scale, False, False, False)
    End Function

    Public Sub ptfx_stop(handle As Integer)
        Native.Function.Call(CType(&H8F75998877616996UL, Hash), handle, False)
    End Sub

    Public Sub playSoundFromCoord(soundId As Integer, name As String, pos As Vector3, soundSet As String)
        Native.Function.Call(Hash.PLAY_SOUND_FROM_COORD, soundId, name, pos.X, pos.Y, pos.Z, soundSet, False, 0, False)
    End Sub

    Public Sub releaseSoundID(id As Integer, bStop As Boolean)
        If bStop Then Native.Function.Call(Hash.STOP_SOUND, id)
        Native.Function.Call(CType(&H353FC880830B88FAUL, Hash), id)
    End Sub

    Public Sub addDecal(pos As Vector3, type As TDecalTypes, width As Double, height As Double, timeout As Double, opacity As Double, r As Double, g As Double, b As Double)
        Native.Function.Call(CType(&HB302244A1839BDADUL, Hash), CInt(type), pos.X, pos.Y, pos.Z, 0, 0, -1, 0, 1, 0, width, height, r, g, b, opacity, timeout, False, False, False)
    End Sub

End Module
