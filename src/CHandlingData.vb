Imports MemBiter

''' <summary>
''' Static helpers that follow a pointer stored in the vehicle to its handling block, then read
''' or write fields at CVehicleInfo offsets inside that block.
''' </summary>
Public Class CHandlingData

    'The integer counterpart will always be (this - 4)
    Public Enum CVehicleInfo
        HandlingName = &H0 'Ptr
        fMass = &H10
        centreOfMassX = &H20
        centreOfMassY = &H24
        centreOfMassZ = &H28
        nPercentSubmerged = &H30

        m_fGearboxPowerX = &H38
        m_fDriveInertia = &H3C
        m_nDriveGears = &H40
        m_fDriveForce = &H44
        m_fGearboxQuickness = &H48
        ''' <summary>
        ''' Reverse through Seventh are eight floats 4 bytes apart, from &amp;H54 to &amp;H70.
        ''' getGearRatio and setGearRatio compute &amp;H54 + 4 * gear, so this run must stay
        ''' contiguous and in this order.
        ''' </summary>
        m_fGearReverse = &H54
        m_fGearFirst = &H58
        m_fGearSecond = &H5C
        m_fGearThird = &H60
        m_fGearFourth = &H64
        m_fGearFifth = &H68
        m_fGearSixth = &H6C
        m_fGearSeventh = &H70

        m_fBrakeForce = &H74
        m_fTractionCurveMax = &H8C
        m_fTractionCurveMin = &H94
        m_fSuspensionForce = &HB4
        m_fSuspensionCompDamp = &HB8
        m_fSuspensionReboundDamp = &HBC
        m_fSuspensionUpperLimit = &HC0
        m_fSuspensionLowerLimit = &HC4
        m_fSuspensionRaise = &HC8
        m_fGearRatioSomething = &H4C
        m_fExtraparam = &H90
        m_fFrictionSomething = &HAC
        m_fFrictionSomething2 = &HB0
        m_BouncienessF = &HCC
        m_BouncienessR = &HD0

        m_fCollisionDamageMult = &HD4
        m_fWeaponDamageMult = &HD8
        m_fDeformationDamageMult = &HDC
        m_fEngineDamageMult = &HE0
        m_fSeatOffsetDist = &HE4
        m_nMonetaryValue = &HE8
    End Enum
    ''' <summary>
    ''' Reverse must stay 0 and the rest consecutive, because the value times 4 is added to
    ''' &amp;H54. Example: Third = 3 gives &amp;H54 + 12 = &amp;H60, which is m_fGearThird.
    ''' </summary>
    Public Enum GearRatio
        Reverse = 0
        First
        Second
        Third
        Fourth
        Fifth
        Sixth
        Seventh
    End Enum
    Shared Sub copyHandlingTo(ByVal srcHandlingID As Integer, ByVal destHandlingID As Integer)
        Dim vals = [Enum].GetValues(GetType(CVehicleInfo))
        Dim srcHandling As Integer = Functions.getAddressOfArray(srcHandlingID)
        Dim destHandling As Integer = Functions.getAddressOfArray(destHandlingID)
        Dim mid As GTA.base.iAddressableObject = GTA.Game.LocalPlayer.Character.CurrentVehicle
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)
        Dim handlingIndex As Integer = CModelInfo.readModelInfoInt(modelID, CModelInfo.ModelOffsets.HandlingIndex)
        For Each field As Integer In vals
            Functions.SetInt(field, destHandling, Functions.GetInt(field, srcHandling))
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when the vehicle no longer exists, because Nothing converts to 0 for Single. A
    ''' stored 0.0 looks the same to the caller.
    ''' </summary>
    Shared Function getModelHandlingFloat(ByVal veh As GTA.Vehicle, ByVal mhandling As CVehicleInfo) As Single
        If (Not GTA.Game.Exists(veh)) Then
            Return Nothing
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)


        ' Cars keep the handling pointer at CHandlingStruct, while boats and bikes keep it at
        ' other vehicle offsets. The bike check runs last, so a model reporting both takes the
        ' bike offset.
        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If
        ' This is two reads. The first gets the pointer stored in the vehicle, and the second
        ' reads the field at mhandling inside the block it points to.
        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Return Functions.GetFloat(mhandling, realHandling)
    End Function

    ''' <summary>
    ''' Uses the same pointer lookup as getModelHandlingFloat. Returns 0 for a missing vehicle.
    ''' </summary>
    Shared Function getModelHandlingInt(ByVal veh As GTA.Vehicle, ByVal mhandling As CVehicleInfo) As Integer
        If (Not GTA.Game.Exists(veh)) Then
            Return Nothing
        End If

        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If
        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Return Functions.GetInt(mhandling, realHandling)
    End Function

    ''' <summary>
    ''' Reads one byte at the field offset. Only the low byte of a wider field comes back.
    ''' </summary>
    Shared Function getModelHandlingByte(ByVal veh As GTA.Vehicle, ByVal mhandling As CVehicleInfo) As Byte
        If (Not GTA.Game.Exists(veh)) Then
            Return Nothing
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If

        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Return Functions.GetByte(mhandling, realHandling)
    End Function

    ''' <summary>
    ''' Writes through the vehicle's handling pointer. Nothing is written when the vehicle no
    ''' longer exists.
    ''' </summary>
    Shared Sub setModelHandlingFloat(ByVal veh As GTA.Vehicle, ByVal mhandling As CVehicleInfo, ByVal fl As Single)
        If (Not GTA.Game.Exists(veh)) Then
            Return
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If


        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Functions.SetFloat(mhandling, realHandling, fl)
    End Sub

    ''' <summary>
    ''' Writes 4 bytes at the offset. Used on a float field, it stores the integer's bits rather
    ''' than a converted number.
    ''' </summary>
    Shared Sub setModelHandlingInt(ByVal veh As GTA.Vehicle, ByVal mhandling As CVehicleInfo, ByVal value As Integer)
        If (Not GTA.Game.Exists(veh)) Then
            Return
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If


        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Functions.SetInt(mhandling, realHandling, value)
    End Sub


    ''' <summary>
    ''' Reads only the low byte of m_nDriveGears. Returns 0 for a missing vehicle.
    ''' </summary>
    Shared Function getNumberofGears(ByVal veh As GTA.Vehicle) As Integer
        If (Not GTA.Game.Exists(veh)) Then
            Return Nothing
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If
        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Return Functions.GetByte(CVehicleInfo.m_nDriveGears, realHandling)
    End Function

    ''' <summary>
    ''' Reads the handling name stored inline at the start of the handling block (HandlingName =
    ''' &amp;H0). At most 16 characters are read, and "" is returned only for a missing vehicle.
    ''' </summary>
    Shared Function getVehicleName(ByVal veh As GTA.Vehicle) As String
        If (Not GTA.Game.Exists(veh)) Then
            Return ""
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If
        Dim handlingPointer As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        ' The array has 17 slots (0 to 16) but the loop fills at most 16. Substring cuts off
        ' whatever is left unfilled.
        Dim CharArr(16) As Char
        Dim i As Integer = 0
        Dim lastLetter As Integer = -1
        While i < 16
            CharArr(i) = Convert.ToChar(Functions.GetByte(i, handlingPointer))
            ' Reading stops at the first byte that is neither a letter nor a digit. Names
            ' containing underscores or other symbols therefore end at that character.
            If (Char.IsLetter(CharArr(i)) = False And Char.IsNumber(CharArr(i)) = False) Then
                Exit While
            End If
            lastLetter = i
            i += 1
        End While
        ' Example: bytes "A", "B", "C", 0 leave lastLetter at 2 and return "ABC".
        Return New String(CharArr).Substring(0, lastLetter + 1)
    End Function

    Shared Sub setNumberofGears(ByVal veh As GTA.Vehicle, ByVal numberOfGears As Integer)
        If (Not GTA.Game.Exists(veh)) Then
            Return
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If


        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        ' CByte throws OverflowException outside 0 to 255, so numberOfGears must be in that
        ' range.
        Functions.SetByte(CVehicleInfo.m_nDriveGears, realHandling, CByte(numberOfGears))

    End Sub

    Shared Sub setGearRatio(ByVal veh As GTA.Vehicle, ByVal gear As GearRatio, ByVal Value As Single)
        If (Not GTA.Game.Exists(veh)) Then
            Return
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If


        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        ' Example: Reverse writes &H54 and Seventh writes &H70. gear is not range-checked
        ' here, so only GearRatio members keep the write inside the gear fields.
        Functions.SetFloat(CVehicleInfo.m_fGearReverse + 4 * gear, realHandling, Value)
    End Sub

    Shared Function getGearRatio(ByVal veh As GTA.Vehicle, ByVal gear As GearRatio) As Single
        If (Not GTA.Game.Exists(veh)) Then
            Return Nothing
        End If
        ' Values above 7 (Seventh) return 0 without reading, which keeps the read within the
        ' gear table.
        If (gear > GearRatio.Seventh) Then
            Return Nothing
        End If
        Dim mid As GTA.base.iAddressableObject = veh
        Dim modelID As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, mid.MemoryAddress)

        Dim offset As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If (veh.Model.isBoat()) Then
            offset = CVehicle.EntityOffset.CBoatStruct
        End If
        If (veh.Model.isBike()) Then
            offset = CVehicle.EntityOffset.CBikeHandlingStruct
        End If
        Dim realHandling As Integer = Functions.GetInt(offset, mid.MemoryAddress)
        Return Functions.GetFloat(CVehicleInfo.m_fGearReverse + 4 * gear, realHandling)
    End Function
End Class
