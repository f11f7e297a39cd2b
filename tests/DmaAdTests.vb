Imports System.Runtime.InteropServices
Imports Xunit

''' <summary>
''' Samples stays pinned for the whole instance so the card can fill it at a fixed address; Dispose
''' unpins it last, after the DMA part, the event and the device are released.
''' </summary>
Public Class DmaAdTests
    Implements IDisposable

    Private ReadOnly card As IntPtr = OpenCard()
    Private dmaEvent As IntPtr = PCI8606_CreateSystemEvent()
    Private ReadOnly samples(1023) As Short
    Private ReadOnly pinned As GCHandle = GCHandle.Alloc(samples, GCHandleType.Pinned)
    ''' <summary>
    ''' InputRange is left at 0, the range that the code check in SegmentsFillAndAreCleared assumes.
    ''' </summary>
    Private para As New PCI8606_PARA_AD With {.FirstChannel = 0, .LastChannel = 3, .Frequency = 100000,
                                              .TriggerMode = PCI8606_TRIGMODE_SOFT}

    Private Function Status() As PCI8606_STATUS_DMA
        Dim s As New PCI8606_STATUS_DMA
        Assert.Equal(1, PCI8606_GetDevStatusDmaAD(card, s))
        Return s
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PCI8606_ReleaseDeviceDmaAD(card)
        PCI8606_ReleaseSystemEvent(dmaEvent)
        PCI8606_ReleaseDevice(card)
        pinned.Free()
    End Sub

    <Fact>
    Sub SegmentsFillAndAreCleared()
        Assert.NotEqual(IntPtr.Zero, dmaEvent)
        ' 1024 words split into 4 segments of 256, so each segment flag covers a quarter of
        ' samples.
        Assert.Equal(1, PCI8606_InitDeviceDmaAD(card, dmaEvent, pinned.AddrOfPinnedObject(), 1024, 4, 256, para))
        Assert.Equal(1, PCI8606_StartDeviceDmaAD(card))
        Assert.True(WaitUntil(Function()
                                  Dim s = Status()
                                  Return s.bSegmentSts0 = 1 AndAlso s.bSegmentSts1 = 1 AndAlso s.bSegmentSts2 = 1 AndAlso s.bSegmentSts3 = 1
                              End Function))
        Assert.Equal(1, PCI8606_StopDeviceDmaAD(card))
        Assert.Equal(1, PCI8606_SetDevStatusDmaAD(card, 2))
        Dim after = Status()
        ' Only segment 2 is cleared; every sample should then hold (0 + 10000) * 4096 / 20000 =
        ' 2048, the mid-scale code.
        Assert.Equal({1, 1, 0, 1}, {after.bSegmentSts0, after.bSegmentSts1, after.bSegmentSts2, after.bSegmentSts3})
        ' 0 mV in the -10000 to +10000 mV range on every channel
        Assert.All(samples, Sub(code) Assert.Equal(2048S, code))
        Assert.Equal(1, PCI8606_ReleaseDeviceDmaAD(card))
        Assert.Equal(1, PCI8606_ReleaseSystemEvent(dmaEvent))
        ' Releasing the same event a second time is expected to return 0.
        Assert.Equal(0, PCI8606_ReleaseSystemEvent(dmaEvent))
    End Sub

    <Fact>
    Sub InitRefusesSegmentCountOutOfRange()
        Assert.Equal(0, PCI8606_InitDeviceDmaAD(card, dmaEvent, pinned.AddrOfPinnedObject(), 1024, 0, 256, para))
        Assert.Contains("nSegmentCount 0", LastErrorMessage("PCI8606_InitDeviceDmaAD"))
        ' The message names 65, so PCI8606_MAX_SEGMENT_COUNT is 64; both 0 and 65 are refused.
        Assert.Equal(0, PCI8606_InitDeviceDmaAD(card, dmaEvent, pinned.AddrOfPinnedObject(), 1024, PCI8606_MAX_SEGMENT_COUNT + 1, 256, para))
        Assert.Contains("nSegmentCount 65", LastErrorMessage("PCI8606_InitDeviceDmaAD"))
    End Sub

    <Fact>
    Sub LastSegmentAndOverflowArriveAtTheirOffsets()
        Assert.Equal(1, PCI8606_InitDeviceDmaAD(card, dmaEvent, pinned.AddrOfPinnedObject(), 1024, PCI8606_MAX_SEGMENT_COUNT, 256, para))
        Assert.Equal(1, PCI8606_StartDeviceDmaAD(card))
        ' Index 63 is the last of 64 segments; with no segment cleared, the buffer is then
        ' expected to overflow.
        Assert.True(WaitUntil(Function() Status().bSegmentSts63 = 1))
        Assert.True(WaitUntil(Function() Status().bBufferOverflow = 1))
        ' Indexes 64 and -1 lie outside the 64 segments and are refused.
        Assert.Equal(0, PCI8606_SetDevStatusDmaAD(card, PCI8606_MAX_SEGMENT_COUNT))
        Assert.Equal(0, PCI8606_SetDevStatusDmaAD(card, -1))
    End Sub
End Class
