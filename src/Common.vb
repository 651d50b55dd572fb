Imports System.Collections.ObjectModel
Imports GTA
Imports MemBiter

Module Common
    Public infoCol As New Collection(Of infoColData)
    Public INFO_TITLE As String = "IVMB Gearbox"
    Public codeSwitchArray As New Collection(Of codeSwitch)
    Public showStr As String = ""
    ''' <summary>
    ''' True targets the vehicle instance in the console commands, and False targets handling data.
    ''' </summary>
    Public writeToVehicle As Boolean = True
    ''' <summary>
    ''' Offset used by the tri, tr and trB console commands.
    ''' </summary>
    Public searchOffset As Integer = &H0
    Public FloatValue As Single = 0
    Public IntValue As Integer = 0
    Enum switchType
        swFloat
        swByte
        swInt
    End Enum

    Public Structure infoColData
        Public Sub New(vAddress As Integer, vType As infodataType, vName As String, swValuetype As switchType, Optional vSuffix As String = "")
            name = vName
            addr = vAddress
            type = vType
            swtype = swValuetype
            ' An empty suffix leaves the field as Nothing rather than "".
            If Not vSuffix = "" Then suffix = vSuffix
        End Sub
        Public name As String
        Public addr As Integer
        Public type As infodataType
        Public swtype As switchType
        Public suffix As String
    End Structure

    Enum infodataType
        Handling
        Vehicle
    End Enum

    ''' <summary>
    ''' One value to write at one offset of either the vehicle instance or its handling data. Only
    ''' the value fields that match swtype are read.
    ''' </summary>
    Public Class codeSwitch
        Public id, swaddr, swValueI, interval, swFadeValueI, swStepByI, lastSwitch As Integer
        Public swValueF, swFadeValueF, swStepByF As Single
        Public swValueB, swFadeValueB, swStepByB As Byte
        Public swtype As switchType
        Public swdest As infodataType
        Public swRelativeValue As Boolean
        Public swOffsetArray As New Collection(Of Integer)
        Public swText As String
        Public swForce, enabled As Boolean
        Public Sub setSwitch(val As Integer)
            lastSwitch = val
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(swAddress As Integer, swValue As Single, swType As switchType, swDestination As infodataType, Optional swinterval As Integer = -1, Optional swFadeValue As Single = 0)
            swaddr = swAddress
            Me.swtype = swType
            swValueF = swValue
            swdest = swDestination
            interval = swinterval
            swFadeValueF = swFadeValue
        End Sub
        Public Sub New(swAddress As Integer, swValue As Integer, swType As switchType, swDestination As infodataType, Optional swinterval As Integer = -1, Optional swFadeValue As Integer = 0)
            swaddr = swAddress
            Me.swtype = swType
            swValueI = swValue
            swdest = swDestination
            interval = swinterval
            swFadeValueI = swFadeValue
        End Sub
        Public Sub New(swAddress As Integer, swValue As Byte, swType As switchType, swDestination As infodataType, Optional swinterval As Integer = -1, Optional swFadeValue As Byte = 0)
            swaddr = swAddress
            Me.swtype = swType
            swValueB = swValue
            swdest = swDestination
            interval = swinterval
            swFadeValueB = swFadeValue
        End Sub
        ''' <summary>
        ''' Reloads the stored value from the current vehicle's memory so the next step starts from
        ''' the live number. It runs only when swFadeValueF is nonzero, even for int and byte
        ''' switches, and only while the player sits in a vehicle.
        ''' </summary>
        Public Sub reinitMemory()
            If Not swFadeValueF = 0 AndAlso Game.LocalPlayer.Character.isSittingInVehicle = True Then
                Dim Car As base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                If swtype = switchType.swFloat Then
                    ' The float is rounded to as many decimals as swStepByF shows in its text. A
                    ' step of 0.05 gives 2 digits. A step with no "." in its text keeps 1 digit.
                    Dim digits As Integer = 1
                    If swStepByF.ToString.Contains(".") Then digits = swStepByF.ToString.Split("."c)(1).Length
                    If swdest = infodataType.Vehicle Then swValueF = Math.Round(Functions.GetFloat(swaddr, Car.MemoryAddress), digits)
                    If swdest = infodataType.Handling Then swValueF = Math.Round(getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, swaddr), digits)
                ElseIf swtype = switchType.swInt Then
                    If swdest = infodataType.Vehicle Then swValueI = Functions.GetInt(swaddr, Car.MemoryAddress)
                    If swdest = infodataType.Handling Then swValueI = getModelHandlingInt(Game.LocalPlayer.Character.CurrentVehicle, swaddr)
                ElseIf swtype = switchType.swByte Then
                    If swdest = infodataType.Vehicle Then swValueB = Functions.GetByte(swaddr, Car.MemoryAddress)
                    If swdest = infodataType.Handling Then swValueB = getModelHandlingByte(Game.LocalPlayer.Character.CurrentVehicle, swaddr)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Applies switch id to the player's current vehicle. An id outside the collection, or a
        ''' player on foot, leaves memory untouched.
        ''' </summary>
        Public Shared Sub eval(id As Integer, Optional toggleEnable As Boolean = False)
            If codeSwitchArray.Count > id And id >= 0 Then
                If Game.LocalPlayer.Character.isSittingInVehicle = False Then Exit Sub
                Dim Car As base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                Dim modelId As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, Car.MemoryAddress)
                Dim codeSwitchAction As codeSwitch = codeSwitchArray(id)
                ' An interval of zero or more makes the switch a toggle. An interval of -1, the
                ' constructors' default, ignores toggleEnable and writes on every call.
                If codeSwitchAction.interval >= 0 And toggleEnable = True Then codeSwitchAction.enabled = Not codeSwitchAction.enabled
                If codeSwitchAction.enabled = False And codeSwitchAction.interval >= 0 Then Exit Sub
                If codeSwitchAction.swdest = infodataType.Handling Then
                    ' Handling writes at offsets up to &HF are dropped without a message.
                    If codeSwitchAction.swaddr <= &HF Then Exit Sub
                    ' Int and byte handling values both go through the int setter. swOffsetArray
                    ' is not used for int switches.
                    If codeSwitchAction.swtype = switchType.swInt Then setModelHandlingInt(Game.LocalPlayer.Character.CurrentVehicle, codeSwitchAction.swaddr, codeSwitchAction.swValueI)
                    If codeSwitchAction.swtype = switchType.swByte Then setModelHandlingInt(Game.LocalPlayer.Character.CurrentVehicle, codeSwitchAction.swaddr, codeSwitchAction.swValueB)
                    If codeSwitchAction.swtype = switchType.swFloat Then

                        ' When swOffsetArray has entries, the value goes to each of those offsets
                        ' and swaddr is ignored.
                        If codeSwitchAction.swOffsetArray.Count > 0 Then
                            For Each offSet In codeSwitchAction.swOffsetArray
                                setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, offSet, codeSwitchAction.swValueF)
                            Next
                        Else
                            setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, codeSwitchAction.swaddr, codeSwitchAction.swValueF)
                        End If
                    End If
                Else
                    If codeSwitchAction.swtype = switchType.swInt Then Functions.SetInt(codeSwitchAction.swaddr, Car.MemoryAddress, codeSwitchAction.swValueI)
                    If codeSwitchAction.swtype = switchType.swByte Then
                        If codeSwitchAction.swOffsetArray.Count > 0 Then
                            For Each offSet In codeSwitchAction.swOffsetArray
                                Functions.SetByte(offSet, Car.MemoryAddress, codeSwitchAction.swValueB)
                            Next
                        Else
                            Functions.SetByte(codeSwitchAction.swaddr, Car.MemoryAddress, codeSwitchAction.swValueB)
                        End If
                    End If
                    If codeSwitchAction.swtype = switchType.swFloat Then
                        If codeSwitchAction.swOffsetArray.Count > 0 Then
                            For Each offSet In codeSwitchAction.swOffsetArray
                                Functions.SetFloat(offSet, Car.MemoryAddress, codeSwitchAction.swValueF)
                            Next
                        Else
                            Functions.SetFloat(codeSwitchAction.swaddr, Car.MemoryAddress, codeSwitchAction.swValueF)
                        End If
                    End If
                End If
            End If
        End Sub
    End Class

    Function getTimerA() As Integer
        Return Native.Function.Call(Of Integer)("TIMERA")
    End Function
    Sub setTimeOfDay(ByVal Hour As Integer, ByVal Minute As Integer)
        Native.Function.Call("SET_TIME_OF_DAY", Hour, Minute)
    End Sub
    Sub setWeather(ByVal newWeather As Weather)
        Native.Function.Call("FORCE_WEATHER_NOW", CInt(newWeather))
    End Sub
    ''' <summary>
    ''' The wheel delta comes back through the pointer, not as the call's return value.
    ''' </summary>
    Function getMouseWheel() As Integer
        Dim Scroll As New Native.Pointer(GetType(Integer))
        Native.Function.Call(Of Integer)("GET_MOUSE_WHEEL", Scroll)
        Return Scroll.Value
    End Function
    Function getMousePosition() As Vector2
        Dim x As New Native.Pointer(GetType(Single)), y As New Native.Pointer(GetType(Single))
        Native.Function.Call(Of Integer)("GET_MOUSE_POSITION", x, y)
        Return New Vector2(x.Value, y.Value)
    End Function
    ''' <summary>
    ''' The pointer is preloaded with Low, so Low comes back if the call leaves it unwritten.
    ''' </summary>
    Public Function getRandomIntegerInRange(Low As Integer, High As Integer) As Integer
        Dim pVal As New Native.Pointer(GetType(Integer))
        pVal.SetValue(Low)
        Native.Function.Call("GENERATE_RANDOM_INT_IN_RANGE", Low, High, pVal)
        Return pVal.Value
    End Function
    ''' <summary>
    ''' The model comes back through ModelID. The native's own return value is ignored.
    ''' </summary>
    Public Function getDefaultCopModel() As Model
        Dim ModelID As New Native.Pointer(GetType(Model))
        Native.Function.Call(Of Integer)("GET_CURRENT_BASIC_COP_MODEL", ModelID)
        Return CType(ModelID.Value, Model)
    End Function
    Public Function getCurrentCopModel() As Model
        Dim ModelID As New Native.Pointer(GetType(Model))
        Native.Function.Call(Of Integer)("GET_CURRENT_COP_MODEL", ModelID)
        Return CType(ModelID.Value, Model)
    End Function
    Public Sub GiveDelayedWeaponToChar(ByVal Character As Ped, ByVal weapID As Weapon, ByVal Ammo As Integer)
        Native.Function.Call("GIVE_DELAYED_WEAPON_TO_CHAR", Character, CInt(weapID), Ammo, 1)
    End Sub
    ''' <summary>
    ''' Criteria only take effect between BEGIN and END, and they must be closed before
    ''' GET_CLOSEST_CHAR runs. Each flag in iPedFlag adds one criterion, and an empty array adds
    ''' none. The result may not refer to an existing ped.
    ''' </summary>
    Public Function getRandomPedWithFlag(x As Single, y As Single, z As Single, radius As Single, ByVal iPedFlag() As PedFlag) As Ped
        Dim handle As Native.Pointer = New Native.Pointer(GetType(Ped))

        Native.Function.Call("BEGIN_CHAR_SEARCH_CRITERIA")
        Native.Function.Call("ALLOW_SCENARIO_PEDS_TO_BE_RETURNED_BY_NEXT_COMMAND", 1)
        Dim j As PedFlag
        For Each j In iPedFlag
            Native.Function.Call("SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_TRUE", CInt(j))
        Next
        Native.Function.Call("END_CHAR_SEARCH_CRITERIA")
        Native.Function.Call("GET_CLOSEST_CHAR", x, y, z, radius, 1, 0, handle)
        getRandomPedWithFlag = CType(handle.Value, Ped)
        Game.Exists(getRandomPedWithFlag)
    End Function
    ''' <summary>
    ''' Same search as getRandomPedWithFlag, but each flag is required to be false.
    ''' </summary>
    Public Function getRandomPedWithoutFlag(x As Single, y As Single, z As Single, radius As Single, ByVal iPedFlag() As PedFlag) As Ped
        Dim handle As Native.Pointer = New Native.Pointer(GetType(Ped))

        Native.Function.Call("BEGIN_CHAR_SEARCH_CRITERIA")
        Native.Function.Call("ALLOW_SCENARIO_PEDS_TO_BE_RETURNED_BY_NEXT_COMMAND", 1)
        Dim j As PedFlag
        For Each j In iPedFlag
            Native.Function.Call("SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_FALSE", CInt(j))
        Next
        Native.Function.Call("END_CHAR_SEARCH_CRITERIA")
        Native.Function.Call("GET_CLOSEST_CHAR", x, y, z, radius, 1, 0, handle)
        getRandomPedWithoutFlag = CType(handle.Value, Ped)
        Game.Exists(getRandomPedWithoutFlag)
    End Function
    Public Function getCarHandle(Car As Vehicle) As Integer
        Dim handleObject As base.iHandleObject = Car
        Return handleObject.Handle
    End Function

    ''' <summary>
    ''' Each wheel's block is 368 bytes apart, with X, Y and Z at &amp;H15B0, &amp;H15B4 and
    ''' &amp;H15B8 of the vehicle at add. For wheelID 2 the offset is 736, so X is read at
    ''' &amp;H15B0 + 736 = &amp;H1890. A wheelID of zero or below reads wheel 0.
    ''' </summary>
    Public Function getWheelPos(add As Integer, wheelID As Integer) As Vector3
        Dim f As Single
        Dim wheelOffset As Integer = 0
        If wheelID > 0 Then wheelOffset = wheelID * 368
        f = Functions.GetFloat(&H15B0 + wheelOffset, add)
        Dim f2 As Single = Functions.GetFloat(&H15B4 + wheelOffset, add)
        Dim f3 As Single = Functions.GetFloat(&H15B8 + wheelOffset, add)
        Return New Vector3(f, f2, f3)
    End Function

    ''' <summary>
    ''' Console command that writes an integer at searchOffset. When writeToVehicle is set it goes
    ''' into the vehicle instance, otherwise into handling data. The player must be in a vehicle.
    ''' </summary>
    Public Sub tri(e As GTA.ParameterCollection)
        If e.Count >= 1 Then
            If IsNumeric(e.Item(0)) Then
                Dim Car As base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                ' The vehicle's ModelID byte is used as the model index for the model-info lookups.
                Dim modelId As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, Car.MemoryAddress)
                Dim handlingId As Integer = readModelInfoInt(modelId, ModelOffsets.HandlingIndex)
                If writeToVehicle Then
                    Functions.SetInt(searchOffset, Car.MemoryAddress, Integer.Parse(e.Item(0)))
                Else
                    setModelHandlingInt(Game.LocalPlayer.Character.CurrentVehicle, searchOffset, Integer.Parse(e.Item(0)))
                End If
                Game.Console.Print("good " & e.Item(0) & " : id " & handlingId)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Console command that writes a float at searchOffset. A positive second argument is used as
    ''' the base address in place of the current vehicle. A third argument also writes the value
    ''' into the model info for the car's model index.
    ''' </summary>
    Public Sub tr(e As GTA.ParameterCollection)
        If e.Count >= 1 Then
            If IsNumeric(e.Item(0)) Then
                Dim Car As base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                Dim modelId As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, Car.MemoryAddress)
                Dim handlingId As Integer = readModelInfoInt(modelId, ModelOffsets.HandlingIndex)
                If writeToVehicle Then
                    If e.Count >= 2 Then
                        Game.Console.Print("goody")
                        If Integer.Parse(e.Item(1)) > 0 Then
                            Functions.SetFloat(searchOffset, Integer.Parse(e.Item(1)), Single.Parse(e.Item(0)))
                        Else
                            Functions.SetFloat(searchOffset, Car.MemoryAddress, Single.Parse(e.Item(0)))
                        End If
                    Else
                        Functions.SetFloat(searchOffset, Car.MemoryAddress, Single.Parse(e.Item(0)))
                    End If
                    If e.Count = 3 Then
                        Game.Console.Print("goody cmodelinfo")
                        writeModelInfoFloat(modelId, searchOffset, Single.Parse(e.Item(0)))
                    End If
                Else
                    setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, searchOffset, Single.Parse(e.Item(0)))
                End If
                Game.Console.Print("good " & e.Item(0) & " :  : id: " & handlingId)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Byte version of tr. In handling mode the value is written through the int setter.
    ''' </summary>
    Public Sub trB(e As GTA.ParameterCollection)
        If e.Count >= 1 Then
            If IsNumeric(e.Item(0)) Then
                Dim Car As base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                Dim modelId As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, Car.MemoryAddress)
                If writeToVehicle Then
                    If e.Count = 2 Then
                        Game.Console.Print("goody")
                        If Integer.Parse(e.Item(1)) > 0 Then
                            Functions.SetByte(searchOffset, Integer.Parse(e.Item(1)), Byte.Parse(e.Item(0)))
                        Else
                            Functions.SetByte(searchOffset, Car.MemoryAddress, Byte.Parse(e.Item(0)))
                        End If
                    Else
                        Functions.SetByte(searchOffset, Car.MemoryAddress, Byte.Parse(e.Item(0)))
                    End If
                Else
                    setModelHandlingInt(Game.LocalPlayer.Character.CurrentVehicle, searchOffset, Single.Parse(e.Item(0)))
                End If
            End If
        End If
    End Sub
End Module
