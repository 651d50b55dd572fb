Imports GTA
Imports MemBiter
Imports Xunit

''' <summary>
''' The tests write into one shared simulated memory through Functions, and the assembly turns off
''' parallel test runs. Each test therefore places its blocks in its own address range, for example
''' &amp;H33000000, &amp;H33001000 and &amp;H33003000.
''' </summary>
Public Class MemoryTests
    <Fact>
    Public Sub AnEntityReadsItsFieldsAtTheAddressFromThePool()
        ' These three writes set up a pointer chain. The int at 22812592 points to &H30100000,
        ' which holds a base of &H31000000 at offset 0 and a stride of &H1000 at offset 12.
        Functions.SetInt(0, 22812592, &H30100000)
        Functions.SetInt(0, &H30100000, &H31000000)
        Functions.SetInt(12, &H30100000, &H1000)
        ' The handle is 2 << 8, which is 512. The asserted address equals the base plus 2 times
        ' the stride: &H31000000 + 2 * &H1000 = &H31002000.
        Dim entity As New CEntity(2 << 8)
        Const address As Integer = &H31002000
        Assert.Equal(address, entity.Address)
        ' Setting Health must land as a float at offset &H1F0 of the resolved address, which the
        ' next line checks through raw memory.
        entity.Health = 250
        Assert.Equal(250, Functions.GetFloat(&H1F0, address))
        ' The raw fields are planted directly so the typed properties and the generic getEntity
        ' readers can be checked against the same bytes.
        Functions.SetByte(&H28, address, &H9D)
        Functions.SetInt(&H154, address, 11)
        Functions.SetInt(&H1E4, address, 12)
        Functions.SetInt(&H1EC, address, 13)
        Functions.SetFloat(&H190, address, 1.5F)
        Functions.SetFloat(&H194, address, 2.5F)
        Functions.SetFloat(&H198, address, -3.5F)
        Assert.Equal(CEntity.EntityType.Vehicle, entity.ClassType)
        Assert.Equal(11, entity.CollidedEntity)
        Assert.Equal(12, entity.DamagedEntity)
        Assert.Equal(13, CInt(entity.DamagedWeapon))
        Assert.Equal(New Vector3(1.5F, 2.5F, -3.5F), entity.CollisionVector)
        Assert.Equal(&H9D, entity.getEntityByte(CEntity.EntityOffset.EntityType))
        Assert.Equal(11, entity.getEntityInt(CEntity.EntityOffset.LastCollidedEntity))
        Assert.Equal(250, entity.getEntityFloat(CEntity.EntityOffset.EntityHealth))

        ' This constructor takes the address directly and does not go through the pool, yet it
        ' reads the same Health.
        Dim byAddress As New CEntity(0, address)
        Assert.Equal(250, byAddress.Health)
    End Sub

    <Fact>
    Public Sub ModelInfoIsReachedThroughTheModelTable()
        ' Slot 5 of the table at 23032752 is at byte 5 * 4 and points to the model block
        ' &H32000000.
        Functions.SetInt(5 * 4, 23032752, &H32000000)
        ' A four-byte pattern is planted at &H3C so the byte write below can be seen to change
        ' only the low byte.
        Functions.SetInt(&H3C, &H32000000, &H7060504)
        CModelInfo.writeModelInfoInt(5, CModelInfo.ModelOffsets.HandlingIndex, 42)
        CModelInfo.writeModelInfoFloat(5, CModelInfo.ModelOffsets.CameraZ, 2.5F)
        CModelInfo.writeModelInfoByte(5, CModelInfo.ModelOffsets.Hash, 3)
        Assert.Equal(42, Functions.GetInt(&H8C, &H32000000))
        Assert.Equal(42, CModelInfo.readModelInfoInt(5, CModelInfo.ModelOffsets.HandlingIndex))
        Assert.Equal(2.5F, CModelInfo.readModelInfoFloat(5, CModelInfo.ModelOffsets.CameraZ))
        ' Writing the Hash byte as 3 turns &H7060504 into &H7060503, so the three higher bytes are
        ' left as they were.
        Assert.Equal(&H7060503, Functions.GetInt(&H3C, &H32000000))
    End Sub

    ''' <summary>
    ''' A vehicle of the kind whose handling pointer points at block.
    ''' </summary>
    Private Function WithHandling(ByVal kind As String, ByVal offset As CVehicle.EntityOffset, ByVal block As Integer) As Vehicle
        Dim v As New Vehicle(kind)
        ' Each vehicle kind keeps its handling pointer at a different offset, so the helper stores
        ' the block address at the offset the caller passes in.
        Functions.SetInt(offset, v.MemoryAddress, block)
        Return v
    End Function

    <Fact>
    Public Sub HandlingIsReadAndWrittenThroughTheVehiclesPointer()
        Dim car As Vehicle = WithHandling("car", CVehicle.EntityOffset.CHandlingStruct, &H33000000)
        Dim bike As Vehicle = WithHandling("bike", CVehicle.EntityOffset.CBikeHandlingStruct, &H33001000)
        Dim boat As Vehicle = WithHandling("boat", CVehicle.EntityOffset.CBoatStruct, &H33002000)
        CHandlingData.setModelHandlingFloat(car, CHandlingData.CVehicleInfo.fMass, 1500)
        CHandlingData.setModelHandlingInt(bike, CHandlingData.CVehicleInfo.m_nMonetaryValue, 9000)
        ' The boat field is planted raw at &H30 and then only read back through the handling
        ' accessor.
        Functions.SetByte(&H30, &H33002000, 85)
        Assert.Equal(1500, Functions.GetFloat(&H10, &H33000000))
        Assert.Equal(1500, CHandlingData.getModelHandlingFloat(car, CHandlingData.CVehicleInfo.fMass))
        Assert.Equal(9000, Functions.GetInt(&HE8, &H33001000))
        Assert.Equal(9000, CHandlingData.getModelHandlingInt(bike, CHandlingData.CVehicleInfo.m_nMonetaryValue))
        Assert.Equal(85, CHandlingData.getModelHandlingByte(boat, CHandlingData.CVehicleInfo.nPercentSubmerged))

        CHandlingData.setNumberofGears(car, 6)
        CHandlingData.setGearRatio(car, CHandlingData.GearRatio.Third, 1.25F)
        ' A float of 9 is planted at &H74 so the out-of-range gear check below shows that this
        ' value does not come back.
        Functions.SetFloat(&H74, &H33000000, 9)
        Assert.Equal(6, Functions.GetByte(&H40, &H33000000))
        Assert.Equal(6, CHandlingData.getNumberofGears(car))
        Assert.Equal(1.25F, Functions.GetFloat(&H60, &H33000000))
        Assert.Equal(1.25F, CHandlingData.getGearRatio(car, CHandlingData.GearRatio.Third))
        ' Gear 8 is cast from a plain number and is expected to read as 0.
        Assert.Equal(0, CHandlingData.getGearRatio(car, CType(8, CHandlingData.GearRatio)))

        For i As Integer = 0 To 4
            ' The name bytes are "AB1_C", and the expected result "AB1" stops at the underscore.
            Functions.SetByte(i, &H33000000, AscW("AB1_C"(i)))
        Next
        Assert.Equal("AB1", CHandlingData.getVehicleName(car))
    End Sub

    <Fact>
    Public Sub AVehicleThatIsGoneGivesNothingAndIsNotWritten()
        Dim car As Vehicle = WithHandling("car", CVehicle.EntityOffset.CHandlingStruct, &H33003000)
        Functions.SetFloat(&H10, &H33003000, 1500)
        Functions.SetByte(0, &H33003000, AscW("A"))
        ' After Delete, every handling write below must leave memory unchanged, and every read
        ' must give 0 or "", even though the block still holds 1500 and "A".
        car.Delete()
        CHandlingData.setModelHandlingFloat(car, CHandlingData.CVehicleInfo.fMass, 1)
        CHandlingData.setNumberofGears(car, 6)
        Assert.Equal(1500, Functions.GetFloat(&H10, &H33003000))
        Assert.Equal(0, Functions.GetByte(&H40, &H33003000))
        Assert.Equal(0, CHandlingData.getModelHandlingFloat(car, CHandlingData.CVehicleInfo.fMass))
        Assert.Equal("", CHandlingData.getVehicleName(car))
    End Sub

    <Fact>
    Public Sub CopyHandlingCopiesEveryFieldOfTheEntry()
        Game.LocalPlayer.Character.CurrentVehicle = New Vehicle()
        Functions.HandlingArrayAddress = &H34000000
        Functions.HandlingEntrySize = &H100
        ' With entries of &H100 bytes from &H34000000, entry 2 starts at &H34000200 and entry 3 at
        ' &H34000300.
        Functions.SetFloat(&H10, &H34000200, 1200)
        Functions.SetFloat(&H70, &H34000200, 0.9F)
        Functions.SetInt(&HE8, &H34000200, 5000)
        CHandlingData.copyHandlingTo(2, 3)
        Assert.Equal(1200, Functions.GetFloat(&H10, &H34000300))
        Assert.Equal(0.9F, Functions.GetFloat(&H70, &H34000300))
        Assert.Equal(5000, Functions.GetInt(&HE8, &H34000300))
    End Sub

    <Fact>
    Public Sub AnEffectKeepsItsHandleUntilDeleted()
        Dim effect As New VisualEffect
        Native.Function.Calls.Clear()
        ' Neither Evolve nor Delete makes a native call before the effect has started.
        effect.Evolve()
        effect.Delete()
        Assert.Empty(Native.Function.Calls)

        effect.Start("fire", New Vector3(1, 2, 3))
        Dim started As Integer = effect.Handle
        Assert.NotEqual(-1, started)
        effect.Evolve("fade", 0.5F)
        Assert.Equal({started, "fade", 0.5F}, Native.Function.Calls.Last().Arguments)
        effect.StartOnVehicle("smoke", New Vehicle())
        effect.StartOnObject("spark", New GTA.Object())
        effect.StartOnPedBone("blood", New Ped(), Bone.Head, New Vector3(1, 2, 3))
        ' The offset of a bone effect is passed as arguments 2 to 4, and the rotation, when given,
        ' follows as arguments 5 to 7.
        Assert.Equal({1.0F, 2.0F, 3.0F}, Native.Function.Calls.Last().Arguments.Skip(2).Take(3).Cast(Of Single))
        effect.StartOnPedBone("blood", New Ped(), Bone.Head, New Vector3(1, 2, 3), 1, New Vector3(4, 5, 6))
        Assert.Equal({1.0F, 2.0F, 3.0F, 4.0F, 5.0F, 6.0F}, Native.Function.Calls.Last().Arguments.Skip(2).Take(6).Cast(Of Single))
        ' The four starts after the first each move the handle up by one in this setup, giving
        ' started + 4.
        Assert.Equal(started + 4, effect.Handle)
        VisualEffect.Trigger("sparks", New Vector3())
        VisualEffect.TriggerOnVehicle(New Vehicle(), "sparks", New Vector3())
        ' One-shot triggers do not touch the handle of the effect.
        Assert.Equal(started + 4, effect.Handle)
        effect.Delete()
        Assert.Equal(-1, effect.Handle)
        ' Delete sends the old handle and then resets Handle to -1.
        Assert.Equal({started + 4}, Native.Function.Calls.Last().Arguments)

        Dim held As New VisualEffect
        held.Start("fire", New Vector3())
        MISSION_EFFECTS.Add(held)
        MISSION_EFFECTS.Add(New VisualEffect)
        Native.Function.Calls.Clear()
        VisualEffect.DeleteAllActiveEffects()
        ' Only the started effect produces STOP_PTFX, while the effect that was never started adds
        ' no call, and the list is emptied afterwards.
        Assert.Equal({"STOP_PTFX"}, Native.Function.Calls.Select(Function(c) c.Name))
        Assert.Equal({held.Handle}, Native.Function.Calls(0).Arguments)
        Assert.Empty(MISSION_EFFECTS)
    End Sub
End Class
