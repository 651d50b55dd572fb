' Stand-in for MemBiter, the library that reads and writes the game's memory. The memory here is
' simulated: little-endian bytes, in which a byte that was never written reads 0.
Namespace MemBiter
    ''' <summary>
    ''' Every read and write goes to offset + address, so callers may pass the two in either order.
    ''' </summary>
    Public NotInheritable Class Functions
        Private Shared ReadOnly Memory As New Dictionary(Of Integer, Byte)

        ''' <summary>
        ''' Where handling entry 0 lies and how many bytes each entry takes, for getAddressOfArray.
        ''' </summary>
        Public Shared Property HandlingArrayAddress As Integer
        Public Shared Property HandlingEntrySize As Integer

        Public Shared Function GetByte(ByVal offset As Integer, ByVal address As Integer) As Byte
            Dim value As Byte
            Memory.TryGetValue(offset + address, value)
            Return value
        End Function

        Public Shared Function GetInt(ByVal offset As Integer, ByVal address As Integer) As Integer
            Return BitConverter.ToInt32(GetBytes(offset + address), 0)
        End Function

        Public Shared Function GetFloat(ByVal offset As Integer, ByVal address As Integer) As Single
            Return BitConverter.ToSingle(GetBytes(offset + address), 0)
        End Function

        Public Shared Sub SetByte(ByVal offset As Integer, ByVal address As Integer, ByVal value As Byte)
            Memory(offset + address) = value
        End Sub

        Public Shared Sub SetInt(ByVal offset As Integer, ByVal address As Integer, ByVal value As Integer)
            SetBytes(offset + address, BitConverter.GetBytes(value))
        End Sub

        Public Shared Sub SetFloat(ByVal offset As Integer, ByVal address As Integer, ByVal value As Single)
            SetBytes(offset + address, BitConverter.GetBytes(value))
        End Sub

        ''' <summary>
        ''' poolAddress holds the address of the pool, which holds the address of its first item at
        ''' +0 and the size of one item at +12. The item's index is the handle shifted right by 8.
        ''' </summary>
        Public Shared Function GetAddressOfItemInPool(ByVal poolAddress As Integer, ByVal handle As Integer) As Integer
            Dim pool As Integer = GetInt(0, poolAddress)
            Return GetInt(0, pool) + (handle >> 8) * GetInt(12, pool)
        End Function

        Public Shared Function getModelInfoInt(ByVal modelID As Integer, ByVal tableAddress As Integer, ByVal offset As Integer) As Integer
            Return GetInt(offset, ModelInfoAddress(modelID, tableAddress))
        End Function

        Public Shared Function getModelInfoFloat(ByVal modelID As Integer, ByVal tableAddress As Integer, ByVal offset As Integer) As Single
            Return GetFloat(offset, ModelInfoAddress(modelID, tableAddress))
        End Function

        Public Shared Sub setModelInfoInt(ByVal modelID As Integer, ByVal tableAddress As Integer, ByVal offset As Integer, ByVal value As Integer)
            SetInt(offset, ModelInfoAddress(modelID, tableAddress), value)
        End Sub

        Public Shared Sub setModelInfoFloat(ByVal modelID As Integer, ByVal tableAddress As Integer, ByVal offset As Integer, ByVal value As Single)
            SetFloat(offset, ModelInfoAddress(modelID, tableAddress), value)
        End Sub

        Public Shared Function getAddressOfArray(ByVal index As Integer) As Integer
            Return HandlingArrayAddress + index * HandlingEntrySize
        End Function

        ''' <summary>
        ''' Entry modelID of the table is 4 bytes that hold the address of that model's info.
        ''' </summary>
        Private Shared Function ModelInfoAddress(ByVal modelID As Integer, ByVal tableAddress As Integer) As Integer
            Return GetInt(modelID * 4, tableAddress)
        End Function

        Private Shared Function GetBytes(ByVal location As Integer) As Byte()
            Dim bytes(3) As Byte
            For i As Integer = 0 To 3
                bytes(i) = GetByte(i, location)
            Next
            Return bytes
        End Function

        Private Shared Sub SetBytes(ByVal location As Integer, ByVal bytes As Byte())
            For i As Integer = 0 To bytes.Length - 1
                Memory(location + i) = bytes(i)
            Next
        End Sub
    End Class
End Namespace
