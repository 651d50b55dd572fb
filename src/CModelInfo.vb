Imports MemBiter

''' <summary>
''' Static access to a model info entry by model ID. Every call passes the same fixed base value
''' to MemBiter's model info functions.
''' </summary>
Public Class CModelInfo
    Public Enum ModelOffsets
        MassData = &H4
        ''' <summary>
        ''' This offset can be used to change the models collision data. This will work on peds, cars, objects 
        ''' and anything you load into your game.
        ''' </summary>
        CollisionData = &H8
        ''' <summary>
        ''' This offset is interesting because it's a ray from the player to the nearest object?
        ''' </summary>
        CameraZ = &H38
        ''' <summary>
        ''' Not sure exactly what this is. It's like an ID but not a model hash or model id.
        ''' </summary>
        ''' <remarks>It is likely just a 16 bit hash.</remarks>
        Hash = &H3C
        ''' <summary>
        ''' If you use uprade 1 as a wheel upgrade, this pointer will equal that wheel upgrade 1.
        ''' </summary>
        ShadowOrWheel = &H74
        ''' <summary>
        ''' copyHandlingTo and getModelInfoFloat read this with the model ID taken from the
        ''' vehicle's ModelID byte.
        ''' </summary>
        HandlingIndex = &H8C
    End Enum
    ''' <summary>
    ''' mOffsets is relative to the model info entry that MemBiter resolves from modelID.
    ''' </summary>
    Shared Function readModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Integer
        Return Functions.getModelInfoInt(modelID, 23032752, mOffsets)
    End Function

    Shared Function readModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Single
        Return Functions.getModelInfoFloat(modelID, 23032752, mOffsets)
    End Function

    ''' <summary>
    ''' This writes the low byte of value into the field's first byte; the three bytes after it keep
    ''' their values.
    ''' </summary>
    Shared Sub writeModelInfoByte(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Integer)
        writeModelInfoInt(modelID, mOffsets, (readModelInfoInt(modelID, mOffsets) And &HFFFFFF00) Or (value And &HFF))
    End Sub

    ''' <summary>
    ''' Writes 4 bytes. The value is stored as an integer even when the offset holds a pointer,
    ''' such as CollisionData.
    ''' </summary>
    Shared Sub writeModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Integer)
        Functions.setModelInfoInt(modelID, 23032752, mOffsets, value)
    End Sub

    Shared Sub writeModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Single)
        Functions.setModelInfoFloat(modelID, 23032752, mOffsets, value)
    End Sub


    Public Enum MassData
        ModelMass = &H1C
    End Enum

    Shared Function getModelInfoFloat(ByVal mdoelId As Integer) As Single
        Dim mid As GTA.base.iAddressableObject = GTA.Game.LocalPlayer.Character.CurrentVehicle
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)
        Dim handlingIndex As Integer = readModelInfoInt(modelID, CModelInfo.ModelOffsets.HandlingIndex)
        GTA.Game.Console.Print(handlingIndex)
        Dim mhandling As Integer = Functions.getAddressOfArray(handlingIndex)
        Return 0
    End Function


End Class
