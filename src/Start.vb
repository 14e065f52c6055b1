''' <summary>
''' Collects the GUIDs reported by SKAPIEnumDevices into PKGuid, then acts on them according to the
''' command-line verb. EnumKeys resets the shared counter found and brackets enumeration with
''' SKAPIInitialize and SKAPIClose, with FoundKey as the callback that stores each GUID. Main runs
''' EnumKeys first because each verb uses PKGuid(0).
''' </summary>
Module Start

    Private enumProc As EnumDeviceProc = AddressOf FoundKey
    Public found As Integer

    Function FoundKey(ByRef DevelopID As Guid, ByVal lParam As Integer) As Integer
        PKGuid(found) = DevelopID
        found = found + 1
        ' Returns 0 once the last slot is filled; with UBound 2, the third call stores index 2,
        ' makes found 3 and returns 0.
        If (found > UBound(PKGuid)) Then
            Return 0
        End If
        Return 1
    End Function

    Sub EnumKeys()
        found = 0
        SKAPIInitialize()
        SKAPIEnumDevices(enumProc, 0)
        SKAPIClose()
    End Sub

    Sub Main(ByVal args() As String)
        EnumKeys()
        If (args.Length = 0) Then
            Dim list As String = found & " keys found"
            For i As Integer = 0 To found - 1
                list = list & vbCrLf & PKGuid(i).ToString()
            Next
            MsgBox(list, 0, "VB Demo")
        ElseIf (args(0) = "readwrite") Then
            SKReadWrite(PKGuid(0), CInt(args(1)), CInt(args(2)))
        ElseIf (args(0) = "control") Then
            pcd.Initialize()
            pcd.guidDevelop = New Guid(args(1))
            pcd.dwRdPasswd = CInt(args(2))
            pcd.dwWrPasswd = CInt(args(3))
            ' Copies at most the first 16 ASCII characters of the fifth argument into
            ' byEncryptKey.
            Text.Encoding.ASCII.GetBytes(args(4), 0, Math.Min(Len(args(4)), 16), pcd.byEncryptKey, 0)
            SKControlReadWrite(PKGuid(0))
        ElseIf (args(0) = "password") Then
            SKChangeAdminPassword(PKGuid(0))
        End If
    End Sub

End Module
