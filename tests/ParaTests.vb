Imports System.IO
Imports Xunit

Public Class ParaTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random folder per test keeps values saved by one test out of another.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private card As IntPtr

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Set before OpenCard runs; Dispose unsets it and deletes the folder with everything in
        ' it.
        Environment.SetEnvironmentVariable("PCI8606_PARA_DIR", folder)
        card = OpenCard()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        PCI8606_ReleaseDevice(card)
        Environment.SetEnvironmentVariable("PCI8606_PARA_DIR", Nothing)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Sub SavesLoadsAndResetsAdParameters()
        ' Each field gets a different number, so a swapped or dropped field fails the comparison;
        ' nothing here initializes the card with them.
        Dim saved As New PCI8606_PARA_AD With {
            .ADMode = 1, .FirstChannel = 2, .LastChannel = 3, .Frequency = 4, .GroupInterval = 5, .LoopsOfGroup = 6,
            .InputRange = 7, .TriggerMode = 8, .TriggerType = 9, .TriggerDir = 10, .ClockSource = 11,
            .bClockOutput = 12, .TimeoutForNpt = 13}
        Assert.Equal(1, PCI8606_SaveParaAD(card, saved))
        Dim loaded As New PCI8606_PARA_AD
        Assert.Equal(1, PCI8606_LoadParaAD(card, loaded))
        Assert.Equal(saved, loaded)

        Dim defaults As New PCI8606_PARA_AD
        ' ResetParaAD fills defaults that differ from an all-zero struct and also stores them,
        ' since the next load returns the same values.
        Assert.Equal(1, PCI8606_ResetParaAD(card, defaults))
        Assert.NotEqual(New PCI8606_PARA_AD, defaults)
        Assert.Equal(1, PCI8606_LoadParaAD(card, loaded))
        Assert.Equal(defaults, loaded)
        Assert.Equal(1, PCI8606_InitDeviceProAD(card, defaults))
        PCI8606_ReleaseDeviceProAD(card)
    End Sub

    <Fact>
    Sub NamedValuesOutlastTheHandleAndDefaultWhenUnsaved()
        Dim text As String = Space(64)
        ' Unsaved names give back the default passed in: -7 for the integer and none for the
        ' string.
        Assert.Equal(-7, PCI8606_LoadParaInt(card, "Gain", -7))
        Assert.Equal(1, PCI8606_LoadParaString(card, "Label", text, "none"))
        Assert.Equal("none", text.Split(ChrW(0))(0))

        Assert.Equal(1, PCI8606_SaveParaInt(card, "Gain", 42))
        Assert.Equal(1, PCI8606_SaveParaString(card, "Label", "bench 3"))
        ' Releasing and reopening the card shows that the saved values outlast the handle.
        Assert.Equal(1, PCI8606_ReleaseDevice(card))
        card = OpenCard()
        text = Space(64)
        Assert.Equal(42, PCI8606_LoadParaInt(card, "Gain", -7))
        Assert.Equal(1, PCI8606_LoadParaString(card, "Label", text, "none"))
        Assert.Equal("bench 3", text.Split(ChrW(0))(0))
    End Sub
End Class
