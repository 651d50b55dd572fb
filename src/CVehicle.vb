''' <summary>
''' Offsets and values inside a vehicle instance that the tick and CHandlingData read.
''' </summary>
Public Class CVehicle

    ''' <summary>
    ''' The byte values of the ground under a wheel, read at 3028, 3032, 3036 and 3040 of the
    ''' vehicle. 0 is none of them.
    ''' </summary>
    Public Enum WheelSurface As Byte
        Grass = 5
        Mud = 6
        Sand = 7
    End Enum

    ''' <summary>
    ''' Where the vehicle instance keeps the pointer to its handling block: one offset for cars,
    ''' one for boats and one for bikes.
    ''' </summary>
    Public Enum EntityOffset
        CHandlingStruct = &H8A8
        CBoatStruct = &H1500
        CBikeHandlingStruct = &H1520
    End Enum
End Class
