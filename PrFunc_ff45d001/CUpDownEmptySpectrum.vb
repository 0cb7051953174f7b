''' <summary>
''' Form control that reads an empty spectrum from a connected device, shows it as a chart, and
''' writes the stored spectrum back to the device. The stored spectrum is kept as a raw string in
''' function argument 27 and mirrored in m_ES_DTMRawData, which decides whether the chart is drawn
''' and whether Download is enabled. Uploads and downloads are started on HBT_1, and m_ActualState
''' records which transfer is running. When HBT_1 raises JobFinished, m_ActualState tells the
''' handler how to treat the result, and the state then returns to NoAction. SetButtonsState is
''' called after every state or data change, so the buttons always match the current state and
''' connection.
''' </summary>
Public Class CUpDownEmptySpectrum

    Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, _
                   ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        InitializeComponent()
        Translator.AddDictionaryFile("PrFunc_ff45d001")
        HBT_1.Init(a_args, a_env)
        ' Argument 27 carries the stored raw spectrum. An empty string means there is nothing to
        ' draw and nothing to download.
        m_ES_DTMRawData = a_args(27).Value
        If m_ES_DTMRawData <> "" Then
            ctlSpectrumDisplay.Visible = True
            DisplaySpectrum()
        Else
            ctlSpectrumDisplay.Visible = False
        End If
        SetLanguage(a_env.Language)
        SetButtonsState()
        ' An empty CommunicationItem on argument 0 means no device is connected. The whole control
        ' is then disabled after the message, not just the buttons.
        If a_args(0).CommunicationItem = "" Then
            a_env.ShowMessage( _
              Translator.GetEntry("msg_DeviceIsNotConnected"), _
              lblHeader.Text, _
              MessageBoxButtons.OK, _
              MessageBoxIcon.Error)
            Enabled = False
        End If
    End Sub

    ' Needed in designer
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Internal constants and members"
    ''' <summary>
    ''' These offsets are passed to HBT_1 to choose where the read or write starts. Upload and
    ''' download of the spectrum both use ES_OFFSET.
    ''' </summary>
    Private Const ANALYSEDATA_OFFSET As Integer = 0
    Private Const ES_OFFSET As Integer = 14

    Private m_RC As New CRawConv
    Private m_SpectrumHeader As T_EmptySpectrumHeader
    Private m_ES_DTMRawData As String

    ''' <summary>
    ''' Any value other than NoAction means a transfer is in progress. That blocks Upload and
    ''' Download, makes Close ask for confirmation, and selects what JobFinished does with the
    ''' result.
    ''' </summary>
    Private Enum eState
        NoAction
        Upload_ES_Absolute
        Upload_ES_Complex
        Upload_AnalysisData
        Download_ES
    End Enum
    Private m_ActualState As eState = eState.NoAction
#End Region
    Friend Structure T_EmptySpectrumHeader
        Public TotalSize As Integer
        Public Source As Byte
        Public Type As Byte
        Public Recording As Byte
        Public Gain As Byte
        Public SpectraOptions As Integer
        Public Range As Single
        Public DistanceMin As Single
        Public DistanceMax As Single
        Public PointsNum As Integer
        Public SpectrumSize As Integer
    End Structure


    Public Overrides Function Close() As Boolean
        Dim Text As String = Translator.GetEntry("UpDownES_Header")
        ' Only a running transfer needs confirmation. No is the default button, and answering No
        ' returns False so the control stays open with the job still running.
        If m_ActualState <> eState.NoAction Then
            Dim MsgText As String = Translator.GetEntry("msg_AskTerminateAction")
            Dim Result As DialogResult = AppEnvironment.ShowMessage( _
            MsgText, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
            If Result = DialogResult.No Then
                Return False
            End If
            ' The job is cancelled and pending asynchronous communication is aborted before HBT_1
            ' is closed and the control is disposed.
            Me.HBT_1.CancelJob(CFFBlockTransfer.eJobFinishedReason.UserRequest)
            AppEnvironment.Communication.abortAllAsync()
        End If
        HBT_1.Close()
        Dispose(True)
        Return MyBase.Close()
    End Function

    Public Overrides Sub SetLanguage(ByVal a_lng As String)
        Try
            MyBase.SetLanguage(a_lng)
            With Translator
                ctlSpectrumDisplay.Chart.ChartArea.AxisX.Text = .GetEntry("txt_Index")
                ctlSpectrumDisplay.Chart.ChartArea.AxisY.Text = .GetEntry("txt_Amplitude")

                ' The leading spaces are kept on the header text itself. Close and JobFinished
                ' read the same entry without the spaces for their message captions.
                Me.lblHeader.Text = "  " & .GetEntry("UpDownES_Header")
                Me.btnUpload.Text = .GetEntry("btn_UploadES")
                Me.btnDownload.Text = .GetEntry("btn_DownloadES")
                Me.btnCancel.Text = .GetEntry("btn_CancelES")
                ' Re-applies the transfer caption so a running job's text also switches language.
                SetActionText(m_ActualState)
            End With
        Catch ex As Exception

        End Try
    End Sub
    Private Sub SetActionText(ByVal a_State As eState)
        Dim Str As String
        Select Case a_State
            Case eState.Download_ES
                Str = "txt_ES_WriteSpectrum"
            Case eState.Upload_ES_Complex
                Str = "txt_ES_ReadSpectrumCmpx"
            Case eState.Upload_AnalysisData
                Str = "txt_ES_ReadAnalysisData"
            ' NoAction and Upload_ES_Absolute share the absolute-read caption, so HBT_1 always has
            ' some caption set.
            Case Else
                Str = "txt_ES_ReadSpectrumAbs"
        End Select
        With HBT_1
            .TransferText = Translator.GetEntry(Str)
        End With
    End Sub
    Private Sub SetUploadingState(ByVal a_NewState As eState)
        Dim Start As Boolean = True
        ' NoAction starts nothing and leaves Start True, so it simply resets the state. A read
        ' call that returns False leaves the state at NoAction and shows the failure message.
        Select Case a_NewState
            Case eState.NoAction
            Case eState.Upload_ES_Absolute
                Start = HBT_1.ReadEmptySpectrum(ES_OFFSET)
            Case eState.Upload_ES_Complex
                Start = HBT_1.ReadEmptySpectrum(ES_OFFSET)
            Case eState.Upload_AnalysisData
                Start = HBT_1.ReadAnalysisData(ANALYSEDATA_OFFSET)
        End Select
        If Not Start Then
            m_ActualState = eState.NoAction
            AppEnvironment.ShowMessage("Uploading failed", "Up/Down Empty Spectrum", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Else
            m_ActualState = a_NewState
            SetActionText(m_ActualState)
            HBT_1.Visible = True
        End If
        SetButtonsState()
    End Sub
    Private Sub DisplaySpectrum()
        Dim Spec As CDeviceTrendStructures.SEmptySpectrum
        Dim RecDB As New CRecordsDataBlock
        ' The raw string is wrapped in a records block tagged as empty-spectrum data, stamped with
        ' the current time, and then decoded into Spec by GetBlockData.
        RecDB.Init(CRecordsDataBlock.eBlockID.EmptySpectrumData, System.DateTime.Now, m_ES_DTMRawData)
        RecDB.GetBlockData(Spec)

        Dim Parms As CSpectrumDisplay.SSpectData
        Parms.emptyGain = Spec.Gain
        Parms.actualGain = Parms.emptyGain
        ' Each spectrum point gives two DFT values. For example, 256 points give nDftVal = 512.
        Parms.nSpcVal = Integer.Parse(Spec.NoOfPoints.ToString)
        Parms.nDftVal = Parms.nSpcVal * 2
        Dim Sig As CSpectrumDisplay.SSpectSignals

        Dim Options As Integer = Integer.Parse(Spec.SpectraOptions.ToString)
        Parms.WinFunc = Options And &HF             ' "Window Function"
        ' The low nibble of the options selects the window function. If either the &H10 or &H20
        ' bit is set, only half the DFT values are signal values. For example, Options = &H25
        ' gives WinFunc 5 and, with 256 points, nSigVal = 256; Options = &H05 gives nSigVal = 512.
        If (Options And (&H10 + &H20)) Then         ' "Complex" or "Reduced"
            Parms.nSigVal = Parms.nDftVal \ 2
        Else
            Parms.nSigVal = Parms.nDftVal
        End If
        Parms.PowerShiftOffset = &H2
        ' The byte array is read as consecutive signed 16-bit values in machine byte order. For
        ' example, 1024 bytes give 512 samples, and an odd trailing byte is ignored.
        Dim N As Integer = Spec.EmptySpectrumData.Length \ 2
        ReDim Sig.espCmplx(N - 1)
        For i As Integer = 0 To N - 1
            Sig.espCmplx(i) = BitConverter.ToInt16(Spec.EmptySpectrumData, i * 2)
        Next

        With ctlSpectrumDisplay
            .SetXAxis(CSpectrumDisplay.EnXAxis.Indices)
            .DrawSpectrum(CSpectrumDisplay.EnSpectrumType.EmptySpectrum, Parms, Sig)
            ' After drawing, the Y values of series 1 are copied to find their peak, which sets
            ' the vertical scale.
            Dim IntArray(.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(1).Y.Length - 1) As Integer
            Dim Buf As Integer
            Dim Max As Integer = 0
            .C1Chart1.ChartGroups.Group1.ChartData.SeriesList(1).Y.CopyTo(IntArray, 0)
            For Each Buf In IntArray
                If Max < Buf Then Max = Buf
            Next
            ' Adds 10% headroom by integer division. For example, a peak of 1000 gives an axis
            ' maximum of 1100, while a peak below 10 gets no headroom.
            Max = Max + Max \ 10
            ' Both Y axes and their scrollbars get the same maximum so they stay aligned.
            .C1Chart1.ChartArea.AxisY.Max = Max
            .C1Chart1.ChartArea.AxisY.ScrollBar.Max = Max
            .C1Chart1.ChartArea.AxisY2.Max = Max
            .C1Chart1.ChartArea.AxisY2.ScrollBar.Max = Max
            .C1Chart1.ChartArea.AxisY.ScrollBar.Scale = 1
            .C1Chart1.ChartArea.AxisX.ScrollBar.Scale = 1  ' To deactivate. Otherwise shows strange values
            .Visible = True
        End With
    End Sub
#Region "New and updated code"
    Private Sub btnUpload_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnUpload.Click
        ' The old chart is hidden while reading. It is shown again only if the user accepts a
        ' valid upload in JobFinished.
        ctlSpectrumDisplay.Visible = False
        btnUpload.Enabled = False
        ' HBT_1 is re-initialised from the current arguments before each transfer, so a connection
        ' change since construction is picked up.
        HBT_1.Init(FunctionArguments, AppEnvironment)
        Try
            ' Upload always reads the complex form, which is the state JobFinished handles when it
            ' stores the result.
            SetUploadingState(eState.Upload_ES_Complex)
            SetButtonsState()
        Catch ex As Exception
            AppEnvironment.ShowMessage("Exception - " & ex.Message, _
                                       "Read Empty Spectrum", _
                                       MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                       MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        Dim Text As String = Translator.GetEntry("UpDownES_Header")
        Dim MsgText As String = Translator.GetEntry("msg_ES_AreYouSure")
        Dim Start As Boolean = False
        ' No is the default button, and declining leaves every state untouched.
        If AppEnvironment.ShowMessage(MsgText, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            btnDownload.Enabled = False
            ' Without stored data no write is started, so Start stays False and the failure
            ' message is shown.
            If m_ES_DTMRawData <> "" Then
                HBT_1.Init(FunctionArguments, AppEnvironment)
                Start = HBT_1.WriteEmptySpectrum(ES_OFFSET, m_ES_DTMRawData)
            End If
            If Not Start Then
                m_ActualState = eState.NoAction
                AppEnvironment.ShowMessage("Downloading failed", _
                                           "Up/Down Empty Spectrum", _
                                           MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                           MessageBoxDefaultButton.Button1)
            Else
                m_ActualState = eState.Download_ES
                SetActionText(m_ActualState)
                HBT_1.Visible = True
            End If
            SetButtonsState()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Disabled at once so the job is not terminated twice. SetButtonsState restores it when
        ' the state changes.
        btnCancel.Enabled = False
        HBT_1.TerminateJob()
    End Sub
    Private Sub JobFinished(ByVal a_Reason As CFFBlockTransfer.eJobFinishedReason) Handles HBT_1.JobFinished
        Dim Text As String = Translator.GetEntry("UpDownES_Header")
        Dim MsgText As String = Translator.GetEntry("msg_ES_UpOrDownloadFailed")
        Dim s As String
        Dim TrendStruct As CFFBlockTransfer.T_EmptySpectrum
        ' The progress display is hidden for every outcome before the result is handled.
        HBT_1.Visible = False
        If a_Reason = CFFBlockTransfer.eJobFinishedReason.Success Then
            Select Case m_ActualState
                Case eState.NoAction
                Case eState.Download_ES
                    MsgText = Translator.GetEntry("msg_ES_Downloaded")
                    AppEnvironment.ShowMessage( _
                      MsgText, _
                      Text, _
                      MessageBoxButtons.OK, _
                      MessageBoxIcon.Information, _
                      MessageBoxDefaultButton.Button1)
                    m_ActualState = eState.NoAction
                Case eState.Upload_ES_Complex
                    s = HBT_1.ExtractedData
                    ' The uploaded string is stored only if GetES reports it as correct and the
                    ' user then answers Yes. Otherwise it is dropped and the previous spectrum
                    ' stays.
                    If HBT_1.GetES(TrendStruct, s) = CFFBlockTransfer.eESDataTest.ES_Correct Then
                        MsgText = Translator.GetEntry("msg_ES_Uploaded")
                        If AppEnvironment.ShowMessage( _
                                                MsgText, _
                                                Text, _
                                                MessageBoxButtons.YesNo, _
                                                MessageBoxIcon.Question, _
                                                MessageBoxDefaultButton.Button2 _
                                                ) = DialogResult.Yes Then
                            ' The argument is updated and the update event raised before the local
                            ' copy and chart are refreshed from the same string.
                            FunctionArguments(27).Value = s
                            RaiseUpdateDataEvent()
                            m_ES_DTMRawData = s
                            If m_ES_DTMRawData <> "" Then
                                ctlSpectrumDisplay.Visible = True
                                DisplaySpectrum()
                            End If
                        End If
                    Else
                        MsgText = Translator.GetEntry("msg_ES_UploadedBad")
                        AppEnvironment.ShowMessage(MsgText, Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    End If
                    ' The state is reset whether the data was accepted, declined or rejected.
                    m_ActualState = eState.NoAction
            End Select
        Else
            m_ActualState = eState.NoAction
            ' A cancel requested by the user finishes silently. Any other failure shows the
            ' generic up/download error, and pending communication is then aborted in both cases.
            If a_Reason <> CFFBlockTransfer.eJobFinishedReason.UserRequest Then
                AppEnvironment.ShowMessage(MsgText, Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If
            AppEnvironment.Communication.abortAllAsync()
        End If
        SetButtonsState()
    End Sub
    Private Sub SetButtonsState()
        Dim IsConnected As Boolean = Not (FunctionArguments(0).CommunicationItem = "")
        ' When idle, Upload needs only a connection, while Download also needs a stored spectrum.
        ' While a job runs, only Cancel is available.
        If m_ActualState = eState.NoAction Then
            btnUpload.Enabled = IsConnected
            btnDownload.Enabled = IsConnected And Not (m_ES_DTMRawData = "")
            btnCancel.Enabled = False
        Else
            btnUpload.Enabled = False
            btnDownload.Enabled = False
            btnCancel.Enabled = True
        End If
    End Sub
    Private Sub DataToExternalControlUpdated() Handles MyBase.UpdateDataToExternalControlFinished
        ' After data goes out to the external control, argument 27 is read again so the local copy
        ' and the Download button match it.
        m_ES_DTMRawData = FunctionArguments(27).Value
        SetButtonsState()
    End Sub
    Private Sub DataFromExternalControlUpdated() Handles MyBase.UpdateDataFromExternalControlFinished
        SetButtonsState()
    End Sub
#End Region

End Class
