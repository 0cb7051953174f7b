Imports IKS.DTM.Runtime
Imports PrFunc_ff45d001

''' <summary>
''' The empty spectrum screen and the block transfer it runs against the device stand-in.
''' </summary>
Public Class EmptySpectrumTests
    Private Const ES_OFFSET As Integer = 14

    Private Shared Function Device(ByVal a_dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF) As CDevice
        Return CType(a_dtm.RTContext.Environment.Communication, CDevice)
    End Function

    ''' <summary>A block transfer on the screen's arguments (waits in ms), its finish reasons collected in a_reasons.</summary>
    Private Shared Function Transfer(ByVal a_dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF, ByVal a_wait As String,
                                     ByRef a_args As FunctionArgument(), ByVal a_reasons As List(Of CFFBlockTransfer.eJobFinishedReason)) As CFFBlockTransfer
        a_dtm.RTContext.Parameters("ES_UPDATE_TIMEOUT").Value = a_wait
        a_dtm.RTContext.Parameters("ES_REPEAT_TIMEOUT").Value = a_wait
        a_args = a_dtm.RTContext.BuildArguments("CUpDownEmptySpectrum")
        Dim Hbt As New CFFBlockTransfer
        Dim Handle As IntPtr = Hbt.Handle
        Hbt.Init(a_args, a_dtm.RTContext.Environment)
        AddHandler Hbt.JobFinished, Sub(r) a_reasons.Add(r)
        Return Hbt
    End Function

    <Fact>
    Public Sub UploadShowsProgressThenTheDevicesSpectrumAndOnYesStoresItInTheDataset()
        Dim Dtm = Runtime.Start()
        Runtime.Answer = DialogResult.Yes
        Using Host As New Form
            Dim Screen = CType(Show(Dtm, "CUpDownEmptySpectrum", Host, "ES_UPDATE_TIMEOUT=20", "ES_REPEAT_TIMEOUT=20"), CUpDownEmptySpectrum)
            Dim Stored As String = Dtm.RTContext.Parameters("ES_COMPLETEDATA").Value
            Assert.True(Screen.ctlSpectrumDisplay.Visible)
            Assert.Equal(256, Screen.ctlSpectrumDisplay.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(1).Y.Length)

            Screen.btnUpload.PerformClick()
            Assert.True(Screen.HBT_1.Visible)
            Assert.False(Screen.ctlSpectrumDisplay.Visible)
            Assert.True(Screen.btnCancel.Enabled)
            Assert.True(WaitFor(Function() Screen.btnUpload.Enabled))

            Dim Uploaded As String = Device(Dtm).Blocks(0).Data
            Assert.NotEqual(Stored, Uploaded)
            Assert.Equal({"Up/Download Empty Spectrum: The empty spectrum has been read from the device. Do you want to store it?"}, Runtime.Messages)
            Assert.Equal(Uploaded, Dtm.RTContext.Parameters("ES_COMPLETEDATA").Value)
            Assert.True(Screen.ctlSpectrumDisplay.Visible)
            Assert.True(Screen.Close())
        End Using
    End Sub

    <Fact>
    Public Sub WithoutADeviceItemForArgumentZeroTheScreenSaysTheDeviceIsNotConnected()
        Dim Dtm = Runtime.Start()
        Dim Args = Dtm.RTContext.BuildArguments("CUpDownEmptySpectrum")
        Args(0) = New FunctionArgument(Args(0).Name, Args(0).Value)
        Dim Screen As New CUpDownEmptySpectrum(Args, Dtm.RTContext.Environment)
        Assert.Equal({"  Up/Download Empty Spectrum: The device is not connected."}, Runtime.Messages)
        Assert.False(Screen.Enabled)
    End Sub

    <Fact>
    Public Sub UploadPollsWhileBusyThenReadsThePiecesAndDownloadWaitsForReadyWritesThemAndThree()
        Dim Dtm = Runtime.Start()
        Dim Args As FunctionArgument() = Nothing
        Dim Reasons As New List(Of CFFBlockTransfer.eJobFinishedReason)
        Dim Hbt = Transfer(Dtm, "20", Args, Reasons)
        Dim Wire As New List(Of String)
        AddHandler Device(Dtm).ReadAsyncEvent, Sub(a) Wire.Add("R " & a.Item & "=" & If(a.Item = "ES_START_UPDATE", a.Value, "."))
        AddHandler Device(Dtm).WriteAsyncEvent, Sub(a) Wire.Add("W " & a.Item)
        Dim Pieces As IEnumerable(Of String) = Enumerable.Range(1, 10).Select(Function(i) "ES_DATA_" & i)

        Dim Stored As String = Args(27).Value
        Hbt.WriteEmptySpectrum(ES_OFFSET, Stored)
        Assert.True(WaitFor(Function() Reasons.Count = 1))
        Assert.Equal({"R ES_START_UPDATE=0"}.Concat(Pieces.Select(Function(p) "W " & p)).Concat({"W ES_START_UPDATE"}), Wire)

        Wire.Clear()
        Hbt.ReadEmptySpectrum(ES_OFFSET)
        Assert.True(WaitFor(Function() Reasons.Count = 2))
        ' The start-update item is polled until it reads 0; then the pieces are read.
        Assert.Equal("W ES_START_UPDATE", Wire(0))
        Assert.Equal({"R ES_START_UPDATE=0"}.Concat(Pieces.Select(Function(p) "R " & p & "=.")), Wire.Skip(Wire.Count - 11))
        Assert.Equal({CFFBlockTransfer.eJobFinishedReason.Success, CFFBlockTransfer.eJobFinishedReason.Success}, Reasons.ToArray())
        Assert.Equal(Stored, Hbt.ExtractedData)
    End Sub

    <Fact>
    Public Sub CancelWhileTheJobWaitsOnItsTimerEndsItAndTheButtonsComeBack()
        Dim Dtm = Runtime.Start()
        Using Host As New Form
            Dim Screen = CType(Show(Dtm, "CUpDownEmptySpectrum", Host, "ES_UPDATE_TIMEOUT=400", "ES_REPEAT_TIMEOUT=400"), CUpDownEmptySpectrum)
            Screen.btnUpload.PerformClick()
            Screen.btnCancel.PerformClick()
            Assert.True(WaitFor(Function() Screen.btnUpload.Enabled))
            Assert.True(Screen.btnDownload.Enabled)
            Assert.False(Screen.btnCancel.Enabled)
            Assert.False(Screen.HBT_1.Visible)
            Assert.Empty(Runtime.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadFollowsTheStoredSpectrumTheRuntimeHandsIn()
        Dim Dtm = Runtime.Start()
        Using Host As New Form
            Dim Screen = CType(Show(Dtm, "CUpDownEmptySpectrum", Host, "ES_COMPLETEDATA="), CUpDownEmptySpectrum)
            Assert.False(Screen.btnDownload.Enabled)
            Dtm.RTContext.SetParameter("ES_COMPLETEDATA", Device(Dtm).Blocks(0).Data)
            Assert.True(Screen.btnDownload.Enabled)
            Dtm.RTContext.SetParameter("ES_COMPLETEDATA", "")
            Assert.False(Screen.btnDownload.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AJobWithoutTheDevicesItemOrConnectionDoesNotStart()
        Dim Dtm = Runtime.Start()
        Dim Args As FunctionArgument() = Nothing
        Dim Reasons As New List(Of CFFBlockTransfer.eJobFinishedReason)
        Dim Hbt = Transfer(Dtm, "20", Args, Reasons)
        ' No item for the update parameter: nothing is sent, nothing runs.
        Args(ES_OFFSET) = New FunctionArgument(Args(ES_OFFSET).Name, Args(ES_OFFSET).Value)
        Assert.False(Hbt.ReadEmptySpectrum(ES_OFFSET))
        Assert.False(Hbt.IsInProgress)
        Assert.False(WaitFor(Function() Reasons.Count > 0, 0.5))

        ' No connection: the request fails at once and the job ends.
        Hbt = New CFFBlockTransfer
        Dim Handle As IntPtr = Hbt.Handle
        AddHandler Hbt.JobFinished, Sub(r) Reasons.Add(r)
        Hbt.Init(Dtm.RTContext.BuildArguments("CUpDownEmptySpectrum"), New CAppEnvironment(Dtm.RTContext.DtmFolder, Nothing))
        Assert.False(Hbt.ReadEmptySpectrum(ES_OFFSET))
        Assert.Equal({CFFBlockTransfer.eJobFinishedReason.ConnectionBroken}, Reasons.ToArray())
    End Sub

    <Fact>
    Public Sub FailuresEndTheJobWithTheReasonOfTheStepThatFailed()
        Dim Cases = {
            Tuple.Create("offline", True, CFFBlockTransfer.eJobFinishedReason.ConnectionBroken),
            Tuple.Create("ES_START_UPDATE", True, CFFBlockTransfer.eJobFinishedReason.StartUpdateFailed),
            Tuple.Create("ES_START_UPDATE", False, CFFBlockTransfer.eJobFinishedReason.WaitUpdateFailed),
            Tuple.Create("ES_DATA_4", True, CFFBlockTransfer.eJobFinishedReason.TranfserError)}
        For Each c In Cases
            Dim Dtm = Runtime.Start()
            Dim Args As FunctionArgument() = Nothing
            Dim Reasons As New List(Of CFFBlockTransfer.eJobFinishedReason)
            Dim Hbt = Transfer(Dtm, "20", Args, Reasons)
            If c.Item1 = "offline" Then Device(Dtm).Online = False Else Device(Dtm).Items.Remove(c.Item1)

            If c.Item2 Then Hbt.ReadEmptySpectrum(ES_OFFSET) Else Hbt.WriteEmptySpectrum(ES_OFFSET, Args(27).Value)
            Assert.True(WaitFor(Function() Reasons.Count = 1), c.ToString())
            Assert.Equal(c.Item3, Reasons(0))
        Next
    End Sub

    <Fact>
    Public Sub TheSpectrumHeaderIsCheckedForSizesPointsAndType()
        Dim Hbt As New CFFBlockTransfer
        Dim Es As CFFBlockTransfer.T_EmptySpectrum = Nothing
        ' The stored spectrum: 256 points of type 0 (TotalSize 536, SpectrumSize 512), little-endian.
        Dim Good As String = Runtime.Start().RTContext.Parameters("ES_COMPLETEDATA").Value
        Dim Patched = Function(a_char As Integer, a_hex As String) Good.Substring(0, a_char) & a_hex & Good.Substring(a_char + a_hex.Length)
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_Correct, Hbt.GetES(Es, Good))
        Assert.Equal(256, Es.Header.PointsNum)

        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongLengthOfString, Hbt.GetES(Es, Good.Substring(0, 46)))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongLengthOfString, Hbt.GetES(Es, Patched(0, "1902")))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongPointsNum, Hbt.GetES(Es, Patched(40, "FF00")))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongSpectrumType, Hbt.GetES(Es, Patched(6, "02")))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongSpectrumSize, Hbt.GetES(Es, Patched(6, "01")))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_WrongDataSize, Hbt.GetES(Es, Good.Substring(0, Good.Length - 4)))
        Assert.Equal(CFFBlockTransfer.eESDataTest.ES_NotExist, Hbt.GetES(Es, "1800000001031300" & New String("0"c, 24) & "00000000"))
    End Sub
End Class
