Imports IKS.DTM.Runtime
Imports JALDETO.GUI.Controls

''' <summary>
''' The parameter protection screen, opened by the runtime, against the device stand-in.
''' </summary>
Public Class ParameterProtectionTests
    Private Shared Function Texts(ByVal a_screen As Control) As String
        Return String.Join("|", a_screen.Controls.OfType(Of Label).Select(Function(l) l.Text))
    End Function

    <Fact>
    Public Sub LockAndUnlockWriteTheCommandAndKeepTheOtherBitsOfTheProtectionWord()
        Dim l_Rt As CRTContext = Runtime.Start().RTContext
        Dim l_Device As CDevice = CType(l_Rt.Environment.Communication, CDevice)
        l_Device.Items("PROTECTION_STATUS") = CStr(&H45)
        Dim l_Args As FunctionArgument() = Nothing
        Dim l_Screen As Control = l_Rt.CreateScreen("ParameterProtection", l_Args)
        ' Reading Handle makes WinForms create the screen's window without showing it.
        Dim l_Handle As IntPtr = l_Screen.Handle
        ' First throws if no button carries that exact text, so a renamed caption fails here.
        Dim l_Button As Func(Of String, CJaldetoButton) = Function(t) l_Screen.Controls.OfType(Of CJaldetoButton).First(Function(b) b.Text = t)
        ' The test relies on CreateScreen having filled l_Args; 69 is the decimal form of &H45, so
        ' this waits until the device's protection word reaches the screen.
        Assert.True(WaitFor(Function() l_Args(1).Value = "69"))
        Assert.Equal("Parameter protection|The device parameters are not write-protected.", Texts(l_Screen))
        Assert.False(l_Button("Unlock").Enabled)

        l_Button("Lock").PerformClick()
        ' Lock writes "2" to WRITE_LOCK and raises the word from &H45 (69) to &HC5 (197): only bit
        ' &H80 is added, and the bits of &H45 stay as they were.
        Assert.True(WaitFor(Function() l_Device.Items("WRITE_LOCK") = "2" AndAlso l_Device.Items("PROTECTION_STATUS") = CStr(&HC5)))
        Assert.Equal({"2", CStr(&HC5)}, {l_Rt.Parameters("WRITE_LOCK").Value, l_Rt.Parameters("PROTECTION_STATUS").Value})
        Assert.Equal("Parameter protection|The device parameters are write-protected: writing is impossible.", Texts(l_Screen))

        l_Button("Unlock").PerformClick()
        ' Unlock writes "1" and clears bit &H80 again, giving back exactly &H45.
        Assert.True(WaitFor(Function() l_Device.Items("WRITE_LOCK") = "1" AndAlso l_Device.Items("PROTECTION_STATUS") = CStr(&H45)))
        Assert.Equal({"1", CStr(&H45)}, {l_Rt.Parameters("WRITE_LOCK").Value, l_Rt.Parameters("PROTECTION_STATUS").Value})
        Assert.True(l_Button("Lock").Enabled)
        l_Screen.Dispose()
    End Sub

    <Fact>
    Public Sub WithoutDeviceItemsTheScreenSaysTheDeviceIsNotConnected()
        Dim l_Rt As CRTContext = Runtime.Start().RTContext
        ' No device items are set, and Start has cleared Messages, so the only message expected
        ' comes from this call.
        Dim l_Screen As Control = l_Rt.CallFunction("ParameterProtection", {New FunctionArgument("", "1"), New FunctionArgument("", "0")})
        Assert.Equal({"Parameter protection: The device is not connected."}, Messages)
        Assert.False(l_Screen.Enabled)
    End Sub
End Class
