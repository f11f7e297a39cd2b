Imports Xunit

''' <summary>
''' Each test gets its own instance and card handle; Dispose also unsets PCI8606_AI_MV so one test's
''' voltages do not carry into the next.
''' </summary>
Public Class ProAdTests
    Implements IDisposable

    Private ReadOnly card As IntPtr = OpenCard()

    ''' <summary>
    ''' Soft trigger and a 50000 timeout for the point reads; ADMode and other unset fields keep
    ''' their zero defaults.
    ''' </summary>
    Private Shared Function Para(first As Integer, last As Integer, range As Integer, Optional frequency As Integer = 1000) As PCI8606_PARA_AD
        Return New PCI8606_PARA_AD With {.FirstChannel = first, .LastChannel = last, .Frequency = frequency,
                                         .InputRange = range, .TriggerMode = PCI8606_TRIGMODE_SOFT, .TimeoutForNpt = 50000}
    End Function

    Private Function Status() As PCI8606_STATUS_AD
        Dim s As New PCI8606_STATUS_AD
        Assert.Equal(1, PCI8606_GetDevStatusProAD(card, s))
        Return s
    End Function

    ''' <summary>
    ''' Samples channel 0 once and returns the first word, stopping the run before returning.
    ''' </summary>
    Private Function ReadOneCode(range As Integer) As Integer
        Dim p = Para(0, 0, range)
        Assert.Equal(1, PCI8606_InitDeviceProAD(card, p))
        Assert.Equal(1, PCI8606_StartDeviceProAD(card))
        Dim buffer(0) As Short, got As Integer
        Assert.Equal(1, PCI8606_ReadDeviceProAD_Npt(card, buffer(0), 1, got))
        PCI8606_StopDeviceProAD(card)
        Return buffer(0)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PCI8606_ReleaseDeviceProAD(card)
        PCI8606_ReleaseDevice(card)
        Environment.SetEnvironmentVariable("PCI8606_AI_MV", Nothing)
    End Sub

    <Fact>
    Sub SamplesFourChannelsInScanOrder()
        ' One millivolt value per channel, consumed in scan order from FirstChannel.
        Environment.SetEnvironmentVariable("PCI8606_AI_MV", "1000,-2000,3000,-4000")
        Dim p = Para(0, 3, PCI8606_INPUT_N5000_P5000mV)
        Assert.Equal(1, PCI8606_InitDeviceProAD(card, p))
        Assert.Equal(1, PCI8606_StartDeviceProAD(card))
        ' 8 words are two scans of four channels.
        Assert.True(WaitUntil(Function() Status().nRemainWords >= 8))
        Dim s = Status()
        Assert.Equal({1, 1, 1}, {s.bNotEmpty, s.bConverting, s.bTriggerFlag})

        Dim buffer(7) As Short, got As Integer
        Assert.Equal(1, PCI8606_ReadDeviceProAD_Npt(card, buffer(0), 8, got))
        ' Results are truncated: 1000 mV gives 6000 * 4096 / 10000 = 2457.6, stored as 2457; the
        ' second scan repeats the first.
        Assert.Equal(8, got)
        ' (mV + 5000) * 4096 / 10000 for 1000, -2000, 3000 and -4000 mV
        Assert.Equal(New Short() {2457, 1228, 3276, 409, 2457, 1228, 3276, 409}, buffer)
        Assert.Equal(1, PCI8606_StopDeviceProAD(card))
        Assert.Equal(0, Status().bConverting)
    End Sub

    <Fact>
    Sub OneVoltageReadsByTheRange()
        Environment.SetEnvironmentVariable("PCI8606_AI_MV", "2500")
        ' 2500 mV in the -5000 to +5000 range is 7500 * 4096 / 10000 = 3072; in the 0 to 5000
        ' range it is 2500 * 4096 / 5000 = 2048.
        Assert.Equal(3072, ReadOneCode(PCI8606_INPUT_N5000_P5000mV))
        Assert.Equal(2048, ReadOneCode(PCI8606_INPUT_0_P5000mV))
    End Sub

    <Fact>
    Sub InitRefusesBadChannelsAndRange()
        ' First channel 3 after last channel 2 is refused, as is range 8.
        Dim p = Para(3, 2, PCI8606_INPUT_N5000_P5000mV)
        Assert.Equal(0, PCI8606_InitDeviceProAD(card, p))
        Assert.Contains("channels", LastErrorMessage("PCI8606_InitDeviceProAD"))
        p = Para(0, 3, 8)
        Assert.Equal(0, PCI8606_InitDeviceProAD(card, p))
        Assert.Contains("InputRange", LastErrorMessage("PCI8606_InitDeviceProAD"))
    End Sub

    <Fact>
    Sub ReadBeforeStartOrWithoutTriggerGivesNothing()
        Dim p = Para(0, 3, PCI8606_INPUT_N5000_P5000mV)
        ' Post trigger with nothing to trigger it and a 100 timeout, so reads end without data.
        p.TriggerMode = PCI8606_TRIGMODE_POST
        p.TimeoutForNpt = 100
        Assert.Equal(1, PCI8606_InitDeviceProAD(card, p))
        Dim buffer(7) As Short, got As Integer
        ' Reading before StartDeviceProAD fails.
        Assert.Equal(0, PCI8606_ReadDeviceProAD_Npt(card, buffer(0), 8, got))

        Assert.Equal(1, PCI8606_StartDeviceProAD(card))
        Assert.Equal(0, PCI8606_ReadDeviceProAD_Npt(card, buffer(0), 8, got))
        Assert.Equal(0, got)
        Dim s = Status()
        ' After start without a trigger, the flag stays 0 and nothing is buffered.
        Assert.Equal({0, 0}, {s.bTriggerFlag, s.nRemainWords})
    End Sub

    <Fact>
    Sub HalfFullFifoReadsThenOverflowsWhenLeftAlone()
        ' Eight channels at 100000 fill the FIFO fast enough to reach half full and then overflow
        ' within the wait.
        Dim p = Para(0, 7, PCI8606_INPUT_N10000_P10000mV, 100000)
        Assert.Equal(1, PCI8606_InitDeviceProAD(card, p))
        Assert.Equal(1, PCI8606_StartDeviceProAD(card))
        Assert.True(WaitUntil(Function() Status().bHalf = 1))
        Dim buffer(2047) As Short, got As Integer
        ' A half-full read returns exactly 2048 words.
        Assert.Equal(1, PCI8606_ReadDeviceProAD_Half(card, buffer(0), 2048, got))
        Assert.Equal(2048, got)

        ' With no further reads the FIFO overflows, setting both flags; stopping clears the static
        ' one.
        Assert.True(WaitUntil(Function() Status().bDynamic_Overflow = 1))
        Assert.Equal(1, Status().bStatic_Overflow)
        Assert.Equal(1, PCI8606_StopDeviceProAD(card))
        Assert.Equal(0, Status().bStatic_Overflow)
    End Sub
End Class
