Imports IKS.DTM.PrivateFunctions

''' <summary>
''' Device trend screen. While it is open it reads one analysis record after another from the device
''' through its block transfer, keeps them with their time stamps and shows the newest in its trend
''' views (spectrum and measured values). Argument layout: the analysis data group
''' (CLibTypes.eANALYSIS_DATA) at 0, the 42 configuration arguments (CRecordsDataBlock.eCfgData
''' order) at 14 and the 63 conversion table arguments (count, length unit, volume unit, 30 levels,
''' 30 volumes) at 56.
''' </summary>
Public Class CTrendContainer
    Inherits JALDETO.GUI.CJaldetoAuxPrivateGUIComm
    Implements IDeviceTrendContainer

    Private Const ANALYSEDATA_OFFSET As Integer = 0
    Private Const CFG_PRMS_OFFSET As Integer = CLibTypes.eANALYSIS_DATA.NUM
    Private Const CONVERSION_PRMS_OFFSET As Integer = CFG_PRMS_OFFSET + 42

    Private Structure T_RECORD
        Dim TimeStamp As Date
        Dim NumericalData As CDeviceTrendStructures.SNumericalData
        Dim AnalogSignal As CDeviceTrendStructures.SAnalogSignal
    End Structure

    Private WithEvents m_BlockTransfer As New CFFBlockTransfer
    Private m_Records(-1) As T_RECORD
    ''' <summary>
    ''' The open views. A view leaves the list when it is disposed (OnControlClosed).
    ''' </summary>
    Private m_Views(-1) As IDeviceTrendControl
    Private m_Configuration(0) As CDeviceTrendStructures.SConfiguration
    Private m_Conversion As CDeviceTrendStructures.SConversion
    Private m_EmptySpectrum As CDeviceTrendStructures.SEmptySpectrum
    Private m_XAxisSettings As CDeviceTrendStructures.SXAxisConfigData
    ''' <summary>
    ''' True while the next record is to be read as soon as one has arrived.
    ''' </summary>
    Private m_IsReading As Boolean = False

    Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        Me.New(a_args, a_env, New IDeviceTrendControl() {New CTimeSignal, New CMeasurementValues})
    End Sub

    ''' <summary>
    ''' Hosts the views in titled frames, the first filling the screen and the others below it, and
    ''' starts reading when the device is connected.
    ''' </summary>
    Protected Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment, ByVal a_Views() As IDeviceTrendControl)
        MyBase.New(a_args, a_env)
        Translator.AddDictionaryFile(CLibTypes.PRIVATE_DICTIONARY_FILE_NAME)

        Dim l_Block As New CRecordsDataBlock
        l_Block.Init(CRecordsDataBlock.eBlockID.ConfigurationData, Date.Now, a_args, CFG_PRMS_OFFSET)
        l_Block.GetBlockData(m_Configuration(0))
        l_Block.Init(CRecordsDataBlock.eBlockID.ConversionData, Date.Now, a_args, CONVERSION_PRMS_OFFSET)
        l_Block.GetBlockData(m_Conversion)

        ' Docking runs from the last added control to the first, so the filling frame goes first
        ' and the transfer line on top last.
        For Each l_View As Control In a_Views
            Dim l_Host As New GroupBox
            l_Host.Height = l_View.Height + 20
            l_Host.Dock = IIf(m_Views.Length = 0, DockStyle.Fill, DockStyle.Bottom)
            l_View.Dock = DockStyle.Fill
            l_Host.Controls.Add(l_View)
            Controls.Add(l_Host)
            ReDim Preserve m_Views(m_Views.Length)
            m_Views(m_Views.Length - 1) = l_View
        Next
        m_BlockTransfer.Dock = DockStyle.Top
        Controls.Add(m_BlockTransfer)

        SetLanguage(a_env.Language)
        For Each l_View As IDeviceTrendControl In m_Views
            l_View.SetTrendContainer(Me)
            l_View.UpdateControl()
        Next

        If a_args(ANALYSEDATA_OFFSET).CommunicationItem = "" Then
            a_env.ShowMessage(Translator.GetEntry("msg_DeviceIsNotConnected"), Translator.GetEntry("cpt_DeviceTrend"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf m_BlockTransfer.Init(a_args, a_env) Then
            m_IsReading = True
            m_BlockTransfer.ReadAnalysisData(ANALYSEDATA_OFFSET)
        End If
    End Sub

    Public Overrides Sub SetLanguage(ByVal a_lng As String)
        MyBase.SetLanguage(a_lng)
        m_BlockTransfer.TransferText = Translator.GetEntry("txt_ES_ReadAnalysisData")
        For Each l_View As IDeviceTrendControl In m_Views
            l_View.SetLanguage(Translator)
            CType(l_View, Control).Parent.Text = l_View.Caption
        Next
    End Sub

    ''' <summary>
    ''' Stops reading, closes the views and disposes their frames.
    ''' </summary>
    Public Overrides Function Close() As Boolean
        m_IsReading = False
        m_BlockTransfer.Close()
        For Each l_View As IDeviceTrendControl In m_Views
            l_View.Close()
            If Array.IndexOf(m_Views, l_View) >= 0 Then CType(l_View, Control).Parent.Dispose()
        Next
        Return MyBase.Close()
    End Function

    ''' <summary>
    ''' Each record read starts the next one while the screen is open. A failed read ends the
    ''' reading with a message; a cancel (UserRequest) ends it silently.
    ''' </summary>
    Private Sub m_BlockTransfer_JobFinished(ByVal a_Reason As CFFBlockTransfer.eJobFinishedReason) Handles m_BlockTransfer.JobFinished
        If a_Reason = CFFBlockTransfer.eJobFinishedReason.Success Then
            AddRecord(m_BlockTransfer.ActionStartTime, m_BlockTransfer.ExtractedData)
            If m_IsReading Then m_BlockTransfer.ReadAnalysisData(ANALYSEDATA_OFFSET)
        ElseIf a_Reason <> CFFBlockTransfer.eJobFinishedReason.UserRequest Then
            m_IsReading = False
            AppEnvironment.ShowMessage(Translator.GetEntry("msg_TrendReadFailed"), Translator.GetEntry("cpt_DeviceTrend"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Turns one analysis record (hex text) into its numerical data and spectrum, keeps it and
    ''' redraws the views. A record that does not parse is dropped; one without a spectrum is kept
    ''' with sigField Nothing.
    ''' </summary>
    Friend Sub AddRecord(ByVal a_TimeStamp As Date, ByVal a_Data As String)
        Dim l_Block As New CRecordsDataBlock
        Dim l_Record As T_RECORD

        l_Block.Init(CRecordsDataBlock.eBlockID.AnalisisData, a_TimeStamp, a_Data)
        If l_Block.IsBlockInvalid Then Exit Sub
        If Not l_Block.GetBlockData(l_Record.NumericalData) Then Exit Sub
        l_Block.GetBlockData(l_Record.AnalogSignal)
        l_Record.TimeStamp = a_TimeStamp
        ReDim Preserve m_Records(m_Records.Length)
        m_Records(m_Records.Length - 1) = l_Record

        For Each l_View As IDeviceTrendControl In m_Views
            l_View.UpdateControl()
        Next
    End Sub

#Region " Implementation Of IDeviceTrendContainer "

    Public ReadOnly Property Configuration() As CDeviceTrendStructures.SConfiguration() Implements IDeviceTrendContainer.Configuration
        Get
            Return m_Configuration
        End Get
    End Property

    Public ReadOnly Property EmptySpectrum() As CDeviceTrendStructures.SEmptySpectrum Implements IDeviceTrendContainer.EmptySpectrum
        Get
            Return m_EmptySpectrum
        End Get
    End Property

    Public ReadOnly Property Conversion() As CDeviceTrendStructures.SConversion Implements IDeviceTrendContainer.Conversion
        Get
            Return m_Conversion
        End Get
    End Property

    Public Function GetNumericalData(ByVal a_Index As Integer) As CDeviceTrendStructures.SNumericalData Implements IDeviceTrendContainer.GetNumericalData
        Return m_Records(a_Index).NumericalData
    End Function

    Public Function GetAnalogSignal(ByVal a_Index As Integer) As CDeviceTrendStructures.SAnalogSignal Implements IDeviceTrendContainer.GetAnalogSignal
        Return m_Records(a_Index).AnalogSignal
    End Function

    Public Function GetTimeStamp(ByVal a_Index As Integer) As Date Implements IDeviceTrendContainer.GetTimeStamp
        Return m_Records(a_Index).TimeStamp
    End Function

    Public ReadOnly Property Count() As Integer Implements IDeviceTrendContainer.Count
        Get
            Return m_Records.Length
        End Get
    End Property

    Public Sub OnControlClosed(ByVal a_Name As String) Implements IDeviceTrendContainer.OnControlClosed
        Dim l_Views(-1) As IDeviceTrendControl
        For Each l_View As IDeviceTrendControl In m_Views
            If l_View.ControlName <> a_Name Then
                ReDim Preserve l_Views(l_Views.Length)
                l_Views(l_Views.Length - 1) = l_View
            End If
        Next
        m_Views = l_Views
    End Sub

    Public Property XAxisSettings() As CDeviceTrendStructures.SXAxisConfigData Implements IDeviceTrendContainer.XAxisSettings
        Get
            Return m_XAxisSettings
        End Get
        Set(ByVal value As CDeviceTrendStructures.SXAxisConfigData)
            m_XAxisSettings = value
        End Set
    End Property

    ''' <summary>
    ''' The views always show the newest record.
    ''' </summary>
    Public ReadOnly Property CursorPosition() As Integer Implements IDeviceTrendContainer.CursorPosition
        Get
            Return m_Records.Length - 1
        End Get
    End Property

    Public Function GetApplicationPath() As String Implements IDeviceTrendContainer.GetApplicationPath
        Return AppEnvironment.AppPath
    End Function

#End Region

End Class
