' Wraps the game's particle-effect natives. The shared Trigger methods fire one-shot effects,
' while each VisualEffect instance keeps the handle returned by one of its Start methods so that
' Evolve and Delete can later address that running effect. A handle of -1 means no running effect:
' the Start methods replace it only when the native returns another value, and Delete resets it.
' DeleteAllActiveEffects stops every effect in the shared MISSION_EFFECTS collection that has a
' handle, then empties the collection.
Imports GTA
Imports GTA.Native
Imports System.Collections.ObjectModel
Public Module GtaVisuals
    ''' <summary>
    ''' Shared list that DeleteAllActiveEffects walks; an effect must be in this collection for that
    ''' method to stop it.
    ''' </summary>
    Public MISSION_EFFECTS As New Collection(Of VisualEffect)
End Module

Public Class VisualEffect

    ''' <summary>
    ''' -1 marks an instance with no running effect; Delete and Evolve skip their native calls while
    ''' it holds -1.
    ''' </summary>
    Public Property Handle As Integer = -1

    Public Shared Sub DeleteAllActiveEffects()
        For Each ef In GtaVisuals.MISSION_EFFECTS
            If ef.Handle <> -1 Then
                Native.Function.Call("STOP_PTFX", ef.Handle)
            End If
        Next
        ' Cleared only after the loop finishes, so the collection is not changed while it is being
        ' enumerated; entries holding -1 are dropped without a native call.
        GtaVisuals.MISSION_EFFECTS.Clear()
    End Sub

    Public Shared Sub Trigger(ByVal EffectName As String, ByVal Position As Vector3, Optional ByVal Size As Single = 1, Optional ByVal RotX As Single = 0.0F, Optional ByVal RotY As Single = 0.0F, Optional ByVal RotZ As Single = 0.0F)
        ' The native's return value is discarded, so an effect fired here cannot be evolved or
        ' stopped through this class afterwards.
        Native.Function.Call(Of Integer)("TRIGGER_PTFX", EffectName, Position.X, Position.Y, Position.Z, RotX, RotY, RotZ, Size)
    End Sub

    Public Shared Sub TriggerOnVehicle(ByVal veh As Vehicle, ByVal EffectName As String, ByVal Position As Vector3, Optional ByVal Size As Single = 1, Optional ByVal RotX As Single = 0.0F, Optional ByVal RotY As Single = 0.0F, Optional ByVal RotZ As Single = 0.0F)
        Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_VEH", EffectName, veh, Position.X, Position.Y, Position.Z, RotX, RotY, RotZ, Size)
    End Sub



    Public Sub StartOnPedBone(ByVal EffectName As String, ByVal TargetPed As Ped, ByVal Bone As Bone, Optional ByVal Offset As Vector3 = Nothing, Optional ByVal Size As Single = 1, Optional ByVal Rotation As Vector3 = Nothing)
        Dim val As Integer
        ' A Nothing Rotation arrives as the zero vector, so the default case passes a fixed
        ' rotation triple instead of zeros; a Nothing Offset likewise becomes zero.
        If (Rotation = New Vector3) Then
            val = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", EffectName, TargetPed, Offset.X, Offset.Y, Offset.Z, 0, 1000.0F, 0, CInt(Bone), Size)
        Else
            val = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", EffectName, TargetPed, Offset.X, Offset.Y, Offset.Z, Rotation.X, Rotation.Y, Rotation.Z, CInt(Bone), Size)
        End If
        ' A failed start leaves any earlier Handle in place instead of overwriting it with -1.
        If (val <> -1) Then
            Handle = val
        End If
    End Sub
    Public Sub Start(ByVal EffectName As String, ByVal Position As Vector3)
        Dim val As Integer = Native.Function.Call(Of Integer)("START_PTFX", EffectName, Position.X, Position.Y, Position.Z, 1.0F, 1.0F, 1.0F, 1.0F)
        If (val <> -1) Then
            Handle = val
        End If
    End Sub

    Public Sub StartOnVehicle(ByVal EffectName As String, ByVal TargetVehicle As Vehicle, Optional ByVal Offset As Vector3 = Nothing, Optional ByVal Size As Single = 1, Optional ByVal RotX As Single = 0.0F, Optional ByVal RotY As Single = 0F, Optional ByVal RotZ As Single = 0.0F)
        Dim val As Integer = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", EffectName, TargetVehicle, Offset.X, Offset.Y, Offset.Z, RotX, RotY, RotZ, Size)
        If (val <> -1) Then
            Handle = val
        End If
    End Sub

    Public Sub StartOnObject(ByVal EffectName As String, ByVal ObjectName As GTA.Object, Optional ByVal Offset As Vector3 = Nothing, Optional ByVal EffectSize As Single = 1.0F)
        Dim val As Integer = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", EffectName, ObjectName, Offset.X, Offset.Y, Offset.Z, 0.0F, 0.0F, 0.0F, EffectSize)
        If (val <> -1) Then
            Handle = val
        End If
    End Sub

    Public Sub Restart()
    End Sub

    Public Sub Delete()
        If (Handle <> -1) Then
            Native.Function.Call("STOP_PTFX", Handle)
        End If
        ' Handle is reset unconditionally, so a second Delete call issues no further stop.
        Handle = -1
    End Sub

    Public Sub Evolve(Optional ByVal Message As String = "fade", Optional ByVal val As Single = 0.0F)
        If (Handle <> -1) Then
            Native.Function.Call("EVOLVE_PTFX", Handle, Message, val)
        End If
    End Sub

End Class
