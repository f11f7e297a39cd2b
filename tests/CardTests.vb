Imports Xunit

Public Class CardTests
    <Fact>
    Sub OpensListsAndReleasesTwoCards()
        ' With PCI8606_DEVICES at 2, IDs 0 and 1 open; Finally clears it even after a failed
        ' assert, since MissingCardRecordsAnErrorUntilRemoved expects ID 1 to be absent.
        Environment.SetEnvironmentVariable("PCI8606_DEVICES", "2")
        Try
            Dim first As IntPtr = PCI8606_CreateDevice(New IntPtr(0))
            Dim second As IntPtr = PCI8606_CreateDevice(New IntPtr(1))
            ' Opening by physical ID 1 reaches the same card as logical ID 1, as the ID checks
            ' below show.
            Dim byPhysical As IntPtr = PCI8606_CreateDeviceEx(1)
            Assert.True(first.ToInt32() > 0 AndAlso second.ToInt32() > 0 AndAlso byPhysical.ToInt32() > 0)
            Assert.Equal(2, PCI8606_GetDeviceCount(first))

            Dim lgc, phys As Integer
            Assert.Equal(1, PCI8606_GetDeviceCurrentID(first, lgc, phys))
            Assert.Equal({0, 0}, {lgc, phys})
            Assert.Equal(1, PCI8606_GetDeviceCurrentID(second, lgc, phys))
            Assert.Equal({1, 1}, {lgc, phys})
            Assert.Equal(1, PCI8606_GetDeviceCurrentID(byPhysical, lgc, phys))
            Assert.Equal({1, 1}, {lgc, phys})

            Assert.Equal(1, PCI8606_ListDeviceDlg(first))
            For Each h In {first, second, byPhysical}
                Assert.Equal(1, PCI8606_ReleaseDevice(h))
            Next
            ' Asked through a handle already released, the count is expected to fall to 0 once all
            ' three handles are closed.
            Assert.Equal(0, PCI8606_GetDeviceCount(first))
        Finally
            Environment.SetEnvironmentVariable("PCI8606_DEVICES", Nothing)
        End Try
    End Sub

    <Fact>
    Sub MissingCardRecordsAnErrorUntilRemoved()
        Assert.Equal(New IntPtr(-1), PCI8606_CreateDevice(New IntPtr(1)))
        Dim msg As String = Space(256)
        ' Errors are filed by function name: a nonzero return means one is recorded, and after
        ' RemoveLastErrorEx the same name reports none.
        Assert.NotEqual(0UI, PCI8606_GetLastErrorEx("PCI8606_CreateDevice", msg))
        Assert.Contains("no card has ID 1", LastErrorMessage("PCI8606_CreateDevice"))

        Assert.Equal(1, PCI8606_RemoveLastErrorEx("PCI8606_CreateDevice"))
        Assert.Equal(0UI, PCI8606_GetLastErrorEx("PCI8606_CreateDevice", msg))
    End Sub
End Class
