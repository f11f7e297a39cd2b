''' <summary>
''' Opens card 0, samples channels 0 to 3 in the -5000 to +5000 mV range with a soft trigger,
''' reads a few scans and prints each sample's channel, code and millivolts.
''' </summary>
Module Program
    Sub Main()
        ' IntPtr.Zero selects card 0; a handle of -1 means the open failed, and the reason is kept
        ' for Report to fetch.
        Dim hDevice As IntPtr = PCI8606_CreateDevice(IntPtr.Zero)
        If hDevice = New IntPtr(-1) Then
            Report("PCI8606_CreateDevice")
            Return
        End If

        Dim para As New PCI8606_PARA_AD With {
            .ADMode = PCI8606_ADMODE_SEQUENCE, .FirstChannel = 0, .LastChannel = 3, .Frequency = 1000,
            .InputRange = PCI8606_INPUT_N5000_P5000mV, .TriggerMode = PCI8606_TRIGMODE_SOFT, .TimeoutForNpt = 10000}
        If PCI8606_InitDeviceProAD(hDevice, para) = 0 Then
            Report("PCI8606_InitDeviceProAD")
        ElseIf PCI8606_StartDeviceProAD(hDevice) = 0 Then
            Report("PCI8606_StartDeviceProAD")
        Else
            ' Twelve words hold three scans of channels 0 to 3, so sample i came from channel i
            ' Mod 4.
            Dim buffer(11) As Short, got As Integer, read As Integer
            While read < buffer.Length
                ' Each call asks only for the words still missing and fills from buffer(read) on;
                ' got says how many arrived, so a short read just loops again.
                If PCI8606_ReadDeviceProAD_Npt(hDevice, buffer(read), buffer.Length - read, got) = 0 Then
                    Report("PCI8606_ReadDeviceProAD_Npt")
                    Exit While
                End If
                read += got
            End While
            For i = 0 To read - 1
                Dim code As Integer = buffer(i) And &HFFF
                ' Mod binds tighter than +, giving FirstChannel + (i Mod 4); code 3072 gives 3072
                ' * 10000 / 4096 - 5000 = 2500 mV.
                Console.WriteLine("channel {0}  code {1,4}  {2,8:F1} mV", para.FirstChannel + i Mod 4, code, code * 10000.0 / 4096 - 5000)
            Next
            PCI8606_StopDeviceProAD(hDevice)
        End If
        ' Reached whatever init, start or reading did, so both releases run on every path.
        PCI8606_ReleaseDeviceProAD(hDevice)
        PCI8606_ReleaseDevice(hDevice)
    End Sub

    Sub Report(funcName As String)
        Dim msg As String = Space(256)
        PCI8606_GetLastErrorEx(funcName, msg)
        Console.WriteLine("{0} failed: {1}", funcName, msg.Split(ChrW(0))(0))
    End Sub
End Module
