''' <summary>
''' Exercises Start against three keys described by the LTPKAPI_KEYS environment variable, which the
''' shared constructor sets before any test runs. Each entry joins a GUID, a hex field and two
''' numbers with colons. BoxText captures message-box results, closing each box from a timer so the
''' call under test can return.
''' </summary>
Public Class Tests

    Shared Sub New()
        Environment.SetEnvironmentVariable("LTPKAPI_KEYS", "10000000-0000-0000-0000-000000000001:00000000:11:22 " &
            "20000000-0000-0000-0000-000000000002:12345678:33:44 30000000-0000-0000-0000-000000000003:87654321:55:66")
    End Sub

    ''' <summary>
    ''' Starts a 100 ms timer, then runs the action; while a box is open, a tick reads the form's
    ''' private msgbox_text field by reflection and closes it. Returns Nothing if no form opened.
    ''' </summary>
    Private Shared Function BoxText(ByVal action As Action) As String
        Dim text As String = Nothing
        Dim timer As New Timer()
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   If (Application.OpenForms.Count > 0) Then
                                       Dim box As Form = Application.OpenForms(0)
                                       text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                       box.Close()
                                   End If
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return text
    End Function

    <Fact>
    Sub ListsKeysInOrder()
        EnumKeys()
        Assert.Equal(3, found)
        Assert.Equal(New Guid("20000000-0000-0000-0000-000000000002"), PKGuid(1))
        Assert.Equal(New Guid("30000000-0000-0000-0000-000000000003"), PKGuid(2))
    End Sub

    <Fact>
    Sub ReadsAndWritesUserData()
        Dim key As Guid = New Guid("20000000-0000-0000-0000-000000000002")
        ' For this key only 33 and 44 succeed; changing the first number fails the read and
        ' changing the second fails the write.
        Assert.Equal("success", BoxText(Sub() SKReadWrite(key, 33, 44)))
        Assert.Equal("SKAPIGetUserData error", BoxText(Sub() SKReadWrite(key, 34, 44)))
        Assert.Equal("SKAPISetUserData error", BoxText(Sub() SKReadWrite(key, 33, 45)))
    End Sub

    <Fact>
    Sub WritesControlDataFromInput()
        Dim newKey As Guid = New Guid("40000000-0000-0000-0000-000000000004")
        Assert.Equal("write ok", BoxText(Sub() Main(New String() {"control", newKey.ToString(), "77", "88", "0123456789ABCDEFGH"})))
        ' The 18-character argument is cut to 16 bytes.
        Assert.Equal("0123456789ABCDEF", Text.Encoding.ASCII.GetString(pcd.byEncryptKey))
        Assert.Equal("success", BoxText(Sub() Main(New String() {"readwrite", "77", "88"})))
        ' After the control write, the first key found carries the GUID passed in.
        Assert.Equal(newKey, PKGuid(0))
        Assert.Equal("write error", BoxText(Sub() SKControlReadWrite(New Guid("30000000-0000-0000-0000-000000000003"))))
    End Sub

    <Fact>
    Sub ChangesAdminPassword()
        Assert.Equal("Change Password ok", BoxText(Sub() SKChangeAdminPassword(New Guid("20000000-0000-0000-0000-000000000002"))))
        Assert.Equal("Change Password Error", BoxText(Sub() Main(New String() {"password"})))
    End Sub

End Class
