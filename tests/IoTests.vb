Imports Xunit

Public Class IoTests
    Implements IDisposable

    Private ReadOnly card As IntPtr = OpenCard()

    Public Sub Dispose() Implements IDisposable.Dispose
        PCI8606_ReleaseDevice(card)
    End Sub

    <Fact>
    Sub DigitalOutputIsReadBackAndOnTheInputs()
        ' Presetting FF means a 0 afterwards proves RetDeviceDO wrote the value: a fresh card's
        ' outputs read as 0.
        Dim lines As Byte = &HFF
        Assert.Equal(1, PCI8606_RetDeviceDO(card, lines))
        Assert.Equal(0, lines)
        lines = &HA5
        Assert.Equal(1, PCI8606_SetDeviceDO(card, lines))
        Dim back, inputs As Byte
        Assert.Equal(1, PCI8606_RetDeviceDO(card, back))
        Assert.Equal(1, PCI8606_GetDeviceDI(card, inputs))
        ' The inputs are expected to read back what the outputs drive, here A5.
        Assert.Equal({&HA5, &HA5}, {back, inputs})
    End Sub

    <Fact>
    Sub RegistersKeepWhatIsWritten()
        Dim bar, linear, physical As Integer
        Assert.Equal(1, PCI8606_GetDeviceBar(card, bar))
        Assert.Equal(1, PCI8606_GetDeviceAddr(card, linear, physical, 0))
        Assert.NotEqual(0, bar)
        Assert.NotEqual(0, linear)
        Assert.NotEqual(0, physical)

        Assert.Equal(1, PCI8606_WriteRegisterUInt32(card, linear, 8, &H80000000))
        ' Values read back signed: the top bit alone is -2147483648, and all 32 bits set is -1.
        Assert.Equal(-2147483648, PCI8606_ReadRegisterUInt32(card, linear, 8))
        Assert.Equal(1, PCI8606_WriteRegisterUInt32(card, linear, 8, &HFFFFFFFF))
        Assert.Equal(-1, PCI8606_ReadRegisterUInt32(card, linear, 8))
        Assert.Equal(1, PCI8606_WriteRegisterUInt32(card, linear, 8, &H12345678))
        ' Bytes are little-endian: &H12345678 at offset 8 puts 78 at offset 8 and 12 at offset 11.
        Assert.Equal(New Byte() {&H78, &H56, &H34, &H12},
                     {PCI8606_ReadRegisterByte(card, linear, 8), PCI8606_ReadRegisterByte(card, linear, 9),
                      PCI8606_ReadRegisterByte(card, linear, 10), PCI8606_ReadRegisterByte(card, linear, 11)})
        ' &H1FEDC does not fit in 16 bits; only the low word FEDC is kept.
        Assert.Equal(1, PCI8606_WriteRegisterWord(card, linear, 16, &H1FEDC))
        Assert.Equal(&HFEDC, PCI8606_ReadRegisterWord(card, linear, 16))
    End Sub

    <Fact>
    Sub RegisterAccessOutsideTheBlocksFails()
        Dim linear, physical As Integer
        ' Block index 6 is refused while block 0 is available.
        Assert.Equal(0, PCI8606_GetDeviceAddr(card, linear, physical, 6))
        Assert.Equal(1, PCI8606_GetDeviceAddr(card, linear, physical, 0))
        ' A 4-byte write at 4094 would reach offset 4097, and a byte read at 4096 is refused, so
        ' block 0 is expected to end at offset 4095.
        Assert.Equal(0, PCI8606_WriteRegisterUInt32(card, linear, 4094, 1))
        Assert.Contains("outside", LastErrorMessage("PCI8606_WriteRegisterUInt32"))
        Assert.Equal(0, PCI8606_ReadRegisterByte(card, linear, 4096))
        Assert.Contains("outside", LastErrorMessage("PCI8606_ReadRegisterByte"))
    End Sub

    <Fact>
    Sub PortsReadBackThroughEveryWidth()
        ' Ports also store little-endian: port 300 holds 44, and the word at 302 is 1122.
        Assert.Equal(1, PCI8606_WritePortUInt32(card, &H300, &H11223344))
        Assert.Equal(&H44, PCI8606_ReadPortByte(card, &H300))
        Assert.Equal(&H1122, PCI8606_ReadPortWord(card, &H302))
        ' Changing byte 301 to FF gives 1122FF44; then the word ABCD at 302 gives ABCDFF44, so
        ' narrow writes touch only their own bytes.
        Assert.Equal(1, PCI8606_WritePortByte(card, &H301, &HFF))
        Assert.Equal(&H1122FF44, PCI8606_ReadPortUInt32(card, &H300))
        Assert.Equal(1, PCI8606_WritePortWord(card, &H302, &HABCD))
        Assert.Equal(&HABCDFF44, PCI8606_ReadPortUInt32(card, &H300))
    End Sub
End Class
