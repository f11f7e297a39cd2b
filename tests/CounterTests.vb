Imports Xunit

''' <summary>
''' xUnit builds a new instance per test, so each test opens card 0 fresh and Dispose releases the
''' counter before the device.
''' </summary>
Public Class CounterTests
    Implements IDisposable

    Private ReadOnly card As IntPtr = OpenCard()

    Private Sub Init(mode As Integer, clock As Integer, Optional enableBuffer As Integer = 0)
        Dim para As New PCI8606_PARA_CNT With {.FunctionMode = mode, .ClockSource = clock, .GateMode = PCI8606_GATEMODE_UNUSE_0,
                                               .bEnableBuffer = enableBuffer}
        Assert.Equal(1, PCI8606_InitDeviceCNT(card, para))
    End Sub

    ''' <summary>
    ''' The order is overflow, refresh, lost, so Flags()(0) is the overflow flag.
    ''' </summary>
    Private Function Flags() As Boolean()
        Dim overflow, refresh, lost As Boolean
        Assert.Equal(1, PCI8606_GetDevStatusCNT(card, overflow, refresh, lost))
        Return {overflow, refresh, lost}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PCI8606_ReleaseDeviceCNT(card)
        PCI8606_ReleaseDevice(card)
    End Sub

    <Fact>
    Sub TimerCountsDownOnTheLocalClock()
        Init(PCI8606_FUNCMODE_TIMER, PCI8606_CLOCKSRC_LOCAL_CLK)
        Assert.Equal(1UI, PCI8606_SetLCLKFreqCNT(card, 1000))
        ' Loads 1000000 as the count and 50 as the width; in timer mode the count then falls from
        ' the loaded value.
        Assert.Equal(1, PCI8606_SetDeviceCNT(card, 1000000UI, 50UI))
        Dim count, width As UInteger
        Assert.Equal(1UI, PCI8606_GetDeviceCNT(card, count, width))
        Dim first = count
        Assert.True(WaitUntil(Function() PCI8606_GetDeviceCNT(card, count, width) = 1UI AndAlso count < first))
        ' Only checks that the count moved down a little from 1000000 while the width stays as
        ' loaded.
        Assert.True(count > 900000UI)
        Assert.Equal(50UI, width)
        Assert.Equal(1, PCI8606_ReleaseDeviceCNT(card))
    End Sub

    <Fact>
    Sub CountFromTheClockInputStaysAsLoadedAboveTheIntegerRange()
        Init(PCI8606_FUNCMODE_COUNTER, PCI8606_CLOCKSRC_CLOCK_IN)
        ' Both values exceed Integer.MaxValue, so this checks that all 32 unsigned bits survive
        ' the load and read back unchanged.
        Assert.Equal(1, PCI8606_SetDeviceCNT(card, &HFFFFFFF0UI, &HFFFFFFFEUI))
        Dim count, width As UInteger
        Assert.Equal(1UI, PCI8606_GetDeviceCNT(card, count, width))
        Assert.Equal(&HFFFFFFF0UI, count)
        Assert.Equal(&HFFFFFFFEUI, width)
    End Sub

    <Fact>
    Sub CounterWrapsIntoOverflowUntilCleared()
        Init(PCI8606_FUNCMODE_COUNTER, PCI8606_CLOCKSRC_LOCAL_CLK)
        Assert.Equal(1UI, PCI8606_SetLCLKFreqCNT(card, 1000000))
        ' Starting 16 steps below the top with a local clock of 1000000, the count soon wraps,
        ' which sets the overflow flag and leaves a smaller count.
        Assert.Equal(1, PCI8606_SetDeviceCNT(card, &HFFFFFFF0UI, 0UI))
        Assert.True(WaitUntil(Function() Flags()(0)))
        Dim count, width As UInteger
        PCI8606_GetDeviceCNT(card, count, width)
        Assert.True(count < &HFFFFFFF0UI)
        Assert.Equal(1, PCI8606_ClrDevStatusCNT(card, True, False, False))
        Assert.False(Flags()(0))
    End Sub

    <Fact>
    Sub BufferedLoadsRefreshThenLose()
        Init(PCI8606_FUNCMODE_COUNTER, PCI8606_CLOCKSRC_CLOCK_IN, enableBuffer:=1)
        Assert.Equal(1, PCI8606_SetDeviceCNT(card, 10UI, 0UI))
        Assert.Equal({False, True, False}, Flags())
        ' With buffering on, the first load sets refresh; a second load while refresh is still set
        ' also sets lost.
        Assert.Equal(1, PCI8606_SetDeviceCNT(card, 20UI, 0UI))
        Assert.Equal({False, True, True}, Flags())
        Assert.Equal(1, PCI8606_ClrDevStatusCNT(card, False, True, True))
        Assert.Equal({False, False, False}, Flags())
    End Sub

    <Fact>
    Sub RefusesGateMode9AndZeroFrequency()
        ' Every other field stays zero, so gate mode 9 alone is expected to fail, with the reason
        ' naming gate 9.
        Dim para As New PCI8606_PARA_CNT With {.GateMode = 9}
        Assert.Equal(0, PCI8606_InitDeviceCNT(card, para))
        Assert.Contains("gate 9", LastErrorMessage("PCI8606_InitDeviceCNT"))
        ' A local clock frequency of 0 is refused with a 0 return.
        Assert.Equal(0UI, PCI8606_SetLCLKFreqCNT(card, 0))
    End Sub
End Class
