Imports System.Threading

''' <summary>What the tests share: opening card 0, waiting on a condition, reading an error.</summary>
Module Helpers
    Function OpenCard() As IntPtr
        Dim h As IntPtr = PCI8606_CreateDevice(IntPtr.Zero)
        If h.ToInt64() <= 0 Then Throw New InvalidOperationException(LastErrorMessage("PCI8606_CreateDevice"))
        Return h
    End Function

    ''' <summary>Waits up to ten seconds for the condition; never on exact timing.</summary>
    Function WaitUntil(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        While Not condition()
            If DateTime.UtcNow > deadline Then Return False
            Thread.Sleep(5)
        End While
        Return True
    End Function

    Function LastErrorMessage(funcName As String) As String
        Dim msg As String = Space(256)
        If PCI8606_GetLastErrorEx(funcName, msg) = 0 Then Return ""
        Return msg.Substring(0, msg.IndexOf(ChrW(0)))
    End Function
End Module
