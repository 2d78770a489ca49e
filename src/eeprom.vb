''' <summary>
''' The unit's 32768-byte EEPROM image. The default property reads and writes it in 64-byte
''' blocks: block n is bytes n * 64 to n * 64 + 63. A new image is all zeros.
''' </summary>
Public Class eeprom
    Public Const BlockSize As Integer = 64

    Public Property bytes As Byte() = New Byte(32767) {}

    ''' <summary>
    ''' Get returns a copy of the block; Set copies at most 64 bytes of the array into it.
    ''' </summary>
    Default Public Property Item(ByVal block As Integer) As Byte()
        Get
            Dim arr(BlockSize - 1) As Byte
            Array.Copy(bytes, block * BlockSize, arr, 0, BlockSize)
            Return arr
        End Get
        Set(ByVal value As Byte())
            Array.Copy(value, 0, bytes, block * BlockSize, Math.Min(value.Length, BlockSize))
        End Set
    End Property
End Class
