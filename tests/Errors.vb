''' <summary>Reads the last error that the card's library recorded for a function.</summary>
Module Errors
    Function LastErrorMessage(funcName As String) As String
        Dim msg As String = Space(256)
        If PCI8606_GetLastErrorEx(funcName, msg) = 0 Then Return ""
        Return msg.Substring(0, msg.IndexOf(ChrW(0)))
    End Function
End Module
