' Runs device block transfers as a state machine kept in m_JobCtrl, moved on by replies from the
' communication object and by a one-shot timer. Read jobs write 1 to an update parameter, poll it
' until it leaves 1 and 2, then read a run of data parameters one by one into a single string. The
' write job splits a string across data parameters, polls until the update parameter reads 0,
' writes them one by one and then writes 3 to it. Init must come before any job, and jobs end by
' raising JobFinished. GetAD and GetES decode fetched hex text.
Option Strict On
Imports System.Timers
Imports IKS.DTM.PrivateFunctions

''' <summary>
''' While a job runs, the control shows progress in ProgBar and a caption in lblInfo.
''' </summary>
Friend Class CFFBlockTransfer
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        With Me.ProgBar
            ' The bar's background takes the control's BackColor once, at construction.
            .PB_BackColor = BackColor
            .PB_ForeColor = Color.Blue
            .lblPercent.ForeColor = Color.Black
            .Panel1.BorderStyle = BorderStyle.Fixed3D
        End With
    End Sub

    ''' <summary>
    ''' Raises the three reply events handled below; it comes from the environment in Init and is
    ''' released in Close.
    ''' </summary>
    Private WithEvents m_Comm As ICommunication
    ''' <summary>
    ''' One-shot timer that spaces out the polls of the update parameter; Timeout sets its interval
    ''' for each wait.
    ''' </summary>
    Private WithEvents m_Timer As System.Timers.Timer


    ''' <summary>
    ''' Hex text converter used by GetAD and GetES.
    ''' </summary>
    Private m_RC As New CRawConv

    ''' <summary>
    ''' Set when the data phase of a job starts, after the update parameter stops reporting busy;
    ''' exposed as ActionStartTime.
    ''' </summary>
    Private m_TimeStamp As DateTime

    ''' <summary>
    ''' Number of data parameters still to be read or written; the next index is always DataEndParam
    ''' - m_ParameterCounter + 1.
    ''' </summary>
    Private m_ParameterCounter As Integer
    ''' <summary>
    ''' All per-job state; being a Structure, it is changed in place through this field.
    ''' </summary>
    Private m_JobCtrl As T_TASK_CONTROL
    ''' <summary>
    ''' Device parameters addressed by index; each job uses a block of them starting at the offset
    ''' it is given.
    ''' </summary>
    Private m_FunArgs() As IFunctionArgument
    Private m_AppEnv As IAppEnvironment
    '************************************************************************
#Region " Empty Spectrum Structures "
    ''' <summary>
    ''' Decoded header of an empty spectrum; GetES fills it from the first 24 bytes (48 hex
    ''' characters) of the fetched text.
    ''' </summary>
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

    Friend Structure T_EmptySpectrum
        Public Header As T_EmptySpectrumHeader
        ''' <summary>
        ''' One entry per two bytes of spectrum data, so SpectrumSize \ 2 entries.
        ''' </summary>
        Public ES_Data() As Integer
    End Structure
#End Region
    '************************************************************************
#Region " JobStartParameters "
    ''' <summary>
    ''' Success is raised directly by the reply handlers; StartUpdateFailed, WaitUpdateFailed and
    ''' TranfserError come from ErrorAsyncEvent according to the state.
    ''' </summary>
    Friend Enum eJobFinishedReason As Integer
        Success = 0
        StartUpdateFailed
        WaitUpdateFailed
        TranfserError
        UserRequest
        ConnectionBroken
    End Enum

    ''' <summary>
    ''' Result of the structure overload of GetES, which checks in this order: string length,
    ''' TotalSize, PointsNum, Type, SpectrumSize, data length, then zero points.
    ''' </summary>
    Friend Enum eESDataTest As Integer
        ES_Correct = 0
        ES_NotExist
        ES_WrongPointsNum
        ES_WrongSpectrumSize
        ES_WrongDataSize
        ES_WrongLengthOfString
        ES_WrongSpectrumType
    End Enum

    ''' <summary>
    ''' NoAction is idle; StartUpdate states wait for a write confirmation, Timeout states for the
    ''' timer, InProgress states for a poll of the update parameter, and the data states for each
    ''' data parameter reply.
    ''' </summary>
    Private Enum eStates As Integer
        NoAction = 0
        AnalysisStartUpdate
        AnalysisTimeout
        AnalysisUpdateInProgress
        AnalysisDataRead
        EmptySpectrumStartUpdateRead
        EmptySpectrumReadTimeout
        EmptySpectrumUpdateInProgress
        EmptySpectrumRead
        EmptySpectrumActionInProgress
        EmptySpectrumActionTimeout
        EmptySpectrumWrite
        EmptySpectrumStartUpdateWrite
        CompleteUpload
        RaiseJobFinishEvent
    End Enum

    Private Structure T_TASK_CONTROL

        ''' <summary>
        ''' Cleared again by InitJob and by CancelJob.
        ''' </summary>
        Public CancelJob As Boolean
        Public TaskFailed As Boolean
        Public FinishReason As eJobFinishedReason
        Public State As eStates
        Public DataString As String

        ''' <summary>
        ''' Indices into m_FunArgs: the update parameter and the inclusive range of data parameters.
        ''' </summary>
        Public UpdateParam As Integer
        Public DataBeginParam As Integer
        Public DataEndParam As Integer
        ''' <summary>
        ''' Timer intervals in milliseconds: UpdateTimeout is the first wait after a start command,
        ''' RepeatTimeout each wait after a busy poll.
        ''' </summary>
        Public UpdateTimeout As Double
        Public RepeatTimeout As Double
    End Structure

#End Region
    Friend Event JobFinished(ByVal a_Reason As eJobFinishedReason)
    '************************************************************************
#Region " Public Properties "
    ''' <summary>
    ''' Values of the data parameters from the last read job, joined in parameter order; InitJob
    ''' empties it.
    ''' </summary>
    Public ReadOnly Property ExtractedData() As String
        Get
            Return m_JobCtrl.DataString
        End Get
    End Property

    ''' <summary>
    ''' Becomes False once a job ends by success or through CancelJob, which is why the start
    ''' methods return it.
    ''' </summary>
    Public ReadOnly Property IsInProgress() As Boolean
        Get
            Return (m_JobCtrl.State <> eStates.NoAction)
        End Get
    End Property

    Public ReadOnly Property ActionStartTime() As DateTime
        Get
            Return m_TimeStamp
        End Get
    End Property

    Public ReadOnly Property IFA() As IFunctionArgument()
        Get
            Return Me.m_FunArgs
        End Get
    End Property

    Public Property TransferText() As String
        Get
            Return Me.lblInfo.Text
        End Get
        Set(ByVal aTransferText As String)
            Me.lblInfo.Text = aTransferText
        End Set
    End Property

#End Region
    '************************************************************************
    Friend Function Close() As Boolean

        ' Cancelling raises JobFinished(UserRequest) before the connection is closed.
        If (m_JobCtrl.State <> eStates.NoAction) Then
            CancelJob(eJobFinishedReason.UserRequest)
        End If

        If Not (m_Comm Is Nothing) Then
            m_Comm.closeConnection()
        End If

        ' After this, Init is needed again before another job.
        Me.m_FunArgs = Nothing
        Me.m_AppEnv = Nothing
        Me.m_Comm = Nothing
        Me.m_Timer = Nothing
        Close = True

    End Function
    ''' <summary>
    ''' Returns False if the environment's communication object cannot be reached or the session
    ''' cannot be opened; fields already assigned keep their values.
    ''' </summary>
    Friend Function Init(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        Try
            Me.m_FunArgs = a_args
            Me.m_AppEnv = a_env
            Me.m_Comm = a_env.Communication
            Me.m_Timer = New System.Timers.Timer
            ' One-shot: each wait restarts the timer through Timeout, and TimeElapsed disables it
            ' on every tick.
            Me.m_Timer.AutoReset = False
            ' Elapsed comes on the control's thread, as the replies do, so JobFinished always does.
            Me.m_Timer.SynchronizingObject = Me
            Me.m_Comm.openConnection(TValidateType.vtSession)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '************************************************************************
#Region " Read Empty Spectrum "
    ''' <summary>
    ''' Empty-spectrum block from aEmptySpectrumOffset: +0 update parameter, +3 to +12 ten data
    ''' parameters, +14 and +15 the two timeouts. For offset 40 the data comes from indices 43 to
    ''' 52.
    ''' </summary>
    Public Function ReadEmptySpectrum(ByVal aEmptySpectrumOffset As Integer) As Boolean
        ' InitJob checks that the update parameter has a communication item and resets the job
        ' state.
        If Not InitJob(aEmptySpectrumOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aEmptySpectrumOffset + 0
        m_JobCtrl.DataBeginParam = aEmptySpectrumOffset + 3
        m_JobCtrl.DataEndParam = aEmptySpectrumOffset + 12
        m_JobCtrl.UpdateTimeout = m_FunArgs(aEmptySpectrumOffset + 14).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aEmptySpectrumOffset + 15).DoubleValue

        m_JobCtrl.State = eStates.EmptySpectrumStartUpdateRead
        ' Writing 1 to the update parameter starts the job, and its write confirmation starts the
        ' first wait. A request that fails at once has ended the job already.
        WriteParameter(m_JobCtrl.UpdateParam, 1.ToString)
        Return IsInProgress
    End Function
    ''' <summary>
    ''' Uses the same block layout as ReadEmptySpectrum; aESData is split over the ten data
    ''' parameters before anything is sent.
    ''' </summary>
    Public Function WriteEmptySpectrum(ByVal aEmptySpectrumOffset As Integer, ByVal aESData As String) As Boolean
        Dim lTempString As String

        If Not InitJob(aEmptySpectrumOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aEmptySpectrumOffset + 0
        m_JobCtrl.DataBeginParam = aEmptySpectrumOffset + 3
        m_JobCtrl.DataEndParam = aEmptySpectrumOffset + 12
        m_JobCtrl.UpdateTimeout = m_FunArgs(aEmptySpectrumOffset + 14).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aEmptySpectrumOffset + 15).DoubleValue

        ' Example: 500 characters give pieces of 222, 222 and 56 for the first three parameters
        ' and empty strings for the other seven; text past 2220 characters (10 × 222) is not
        ' stored.
        For n As Integer = m_JobCtrl.DataBeginParam To m_JobCtrl.DataEndParam
            If (aESData.Length >= 222) Then
                lTempString = aESData.Substring(0, 222)
                aESData = aESData.Remove(0, 222)
            Else
                lTempString = aESData
                aESData = String.Empty
            End If
            Me.m_FunArgs(n).Value = lTempString
        Next

        ' Unlike the read jobs, nothing is written first: the update parameter is polled at once
        ' and must read 0 before the data is written.
        m_JobCtrl.State = eStates.EmptySpectrumActionInProgress
        ReadParameter(m_JobCtrl.UpdateParam)
        ' False here means the first poll request failed and CancelJob has already ended the job.
        Return IsInProgress
    End Function
#End Region
    '************************************************************************
#Region " Read Analysis Data "
    ''' <summary>
    ''' Analysis block from aAnalysisDataOffset: +0 update parameter, +1 to +11 eleven data
    ''' parameters, +12 and +13 the two timeouts.
    ''' </summary>
    Public Function ReadAnalysisData(ByVal aAnalysisDataOffset As Integer) As Boolean

        If Not InitJob(aAnalysisDataOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aAnalysisDataOffset + 0
        m_JobCtrl.DataBeginParam = aAnalysisDataOffset + 1
        m_JobCtrl.DataEndParam = aAnalysisDataOffset + 11
        m_JobCtrl.UpdateTimeout = m_FunArgs(aAnalysisDataOffset + 12).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aAnalysisDataOffset + 13).DoubleValue

        m_JobCtrl.State = eStates.AnalysisStartUpdate
        WriteParameter(m_JobCtrl.UpdateParam, 1.ToString)

        Return IsInProgress

    End Function
#End Region
    '************************************************************************
#Region " Get AD from String "
    ''' <summary>
    ''' Turns the hex text into bytes in a_ArrB, one byte per two characters, then reverses the byte
    ''' order of each fixed 2- and 4-byte field in the first 226 bytes. Returns False on Nothing, on
    ''' text shorter than 452 characters (226 bytes), or when FromHex fails, leaving a_ArrB partly
    ''' filled.
    ''' </summary>
    Public Function GetAD(ByRef a_ArrB() As Byte, ByVal a_Src As String) As Boolean
        Dim size As Integer
        Dim i As Integer 'deklaracja: i
        Dim ind As UInt16 'deklaracja: ind
        Dim i_ind As Integer 'deklaracja: i_ind
        Dim blocksize As Integer 'deklaracja: blocksize

        If a_Src Is Nothing OrElse a_Src.Length < 452 Then
            Return False
        End If

        ' An odd trailing character is dropped by the integer division.
        size = a_Src.Length \ 2

        ReDim a_ArrB(size - 1)

        For i = 0 To size - 1
            If Not m_RC.FromHex(a_ArrB(i), a_Src, i * 2) Then
                Return False
            End If
        Next i

        'LogicalCalibration
        For i = 0 To 5
            ' Six words at bytes 0-11, then a 4-byte value at 12; the loops below go on through
            ' bytes 16-29 and 32-225, leaving bytes 30 and 31 as received.
            Array.Reverse(a_ArrB, 2 * i, 2)
        Next i
        'PhysicalCalibration
        Array.Reverse(a_ArrB, 12, 4)
        'BlockVersion
        For i = 0 To 6
            Array.Reverse(a_ArrB, 16 + 2 * i, 2)
        Next i

        'PsiSetup
        For i = 0 To 27
            Array.Reverse(a_ArrB, 32 + 2 * i, 2)
        Next i

        'PsiSetup[n].PsiLevel
        For i = 0 To 18
            Array.Reverse(a_ArrB, 88 + 4 * i, 4)
        Next i

        'T00
        For i = 0 To 9
            Array.Reverse(a_ArrB, 164 + 2 * i, 2)
        Next i

        'DriftAlarm
        For i = 0 To 2
            Array.Reverse(a_ArrB, 184 + 4 * i, 4)
        Next i

        'BypassAlarm
        Array.Reverse(a_ArrB, 196, 2)
        Array.Reverse(a_ArrB, 198, 4)

        'PhysicalFunction[n].Shift
        For i = 0 To 3
            Array.Reverse(a_ArrB, 202 + 2 * i, 2)
        Next i
        'PhysicalFunction[n].Scale
        For i = 0 To 3
            Array.Reverse(a_ArrB, 210 + 4 * i, 4)
        Next i

        ' Reads the word at bytes 2-3 after its swap; BitConverter uses the machine's byte order.
        ind = BitConverter.ToUInt16(a_ArrB, 2)
        ' Widens the unsigned word to Integer through its decimal text, giving 0 to 65535.
        i_ind = Integer.Parse(ind.ToString)

        ' 65535 means there is no extra block; otherwise four more words at that byte offset are
        ' swapped if they fit. Example: i_ind 300 needs size at least 308 and swaps bytes 300-307.
        If i_ind <> 65535 AndAlso size >= i_ind + 8 Then
            For i = 0 To 3
                Array.Reverse(a_ArrB, i_ind + 2 * i, 2)
            Next i
        End If

        Return True

    End Function
#End Region
    '************************************************************************
#Region " Get Empty Spectrum from String "
    ''' <summary>
    ''' Returns the bytes after the first four of the hex text (skipping eight characters), one byte
    ''' per two characters. Example: 48 characters give 24 bytes, of which 20 go into a_ArrB.
    ''' Returns False on Nothing, on text under 48 characters, or on a FromHex failure.
    ''' </summary>
    Public Function GetES(ByRef a_ArrB() As Byte, ByVal a_Src As String) As Boolean
        Dim size As Integer
        Dim i As Integer 'deklaracja: i

        If a_Src Is Nothing OrElse a_Src.Length < 48 Then Return False

        size = a_Src.Length \ 2 - 4
        ReDim a_ArrB(size - 1)

        For i = 0 To size - 1
            If Not m_RC.FromHex(a_ArrB(i), a_Src, (i + 4) * 2) Then
                Return False
            End If
        Next i

        Return True
    End Function

    ''' <summary>
    ''' a_ES_Out is filled only when every check passes; on any other result it keeps what the
    ''' caller passed. Header fields are read at character offsets 0, 4, 6, 8, 10, 12, 16, 24, 32,
    ''' 40 and 44, and data starts at 48.
    ''' </summary>
    Public Function GetES(ByRef a_ES_Out As T_EmptySpectrum, ByVal a_Src As String) As eESDataTest
        Dim lES As New T_EmptySpectrum
        Dim lTempLen As Integer = 0
        Dim lExpectedSize As Integer
        Dim i As Integer

        If (a_Src.Length < 48) Then Return eESDataTest.ES_WrongLengthOfString

        lES.Header.TotalSize = m_RC.GetIntegerFromUint16(a_Src, 0)
        m_RC.FromHex(lES.Header.Type, a_Src, 6)
        lES.Header.PointsNum = m_RC.GetIntegerFromUint16(a_Src, 40)
        lES.Header.SpectrumSize = m_RC.GetIntegerFromUint16(a_Src, 44)

        ' The header is 24 bytes, so TotalSize counts header plus data: for 512 data bytes it must
        ' be 536.
        If (lES.Header.TotalSize <> lES.Header.SpectrumSize + 24) Then
            GetES = eESDataTest.ES_WrongLengthOfString
            Exit Function
        End If

        ' Zero passes here; such a spectrum is reported as ES_NotExist only after the size checks
        ' below.
        If (lES.Header.PointsNum <> 0) And (lES.Header.PointsNum <> 64) And (lES.Header.PointsNum <> 128) And _
           (lES.Header.PointsNum <> 256) And (lES.Header.PointsNum <> 512) And (lES.Header.PointsNum <> 1024) _
           Then
            GetES = eESDataTest.ES_WrongPointsNum
            Exit Function
        End If

        ' Type 0 has two bytes per point and type 1 four: 256 points need a SpectrumSize of 512 or
        ' 1024.
        Select Case lES.Header.Type
            Case 0 : lExpectedSize = lES.Header.PointsNum * 2
            Case 1 : lExpectedSize = lES.Header.PointsNum * 4
            Case Else
                GetES = eESDataTest.ES_WrongSpectrumType
                Exit Function
        End Select

        If (lExpectedSize <> lES.Header.SpectrumSize) Then
            GetES = eESDataTest.ES_WrongSpectrumSize
            Exit Function
        End If

        ' Bytes present after the header; for example, 1072 characters give 536 - 24 = 512.
        lTempLen = a_Src.Length \ 2 - 24
        If (lTempLen < lES.Header.SpectrumSize) Then
            GetES = eESDataTest.ES_WrongDataSize
            Exit Function
        End If

        ' With zero points, a header that passed the checks has SpectrumSize 0 and TotalSize 24.
        If (lES.Header.PointsNum = 0) Then
            GetES = eESDataTest.ES_NotExist
            Exit Function
        End If

        ' The remaining header fields are read only after all checks have passed.
        m_RC.FromHex(lES.Header.Source, a_Src, 4)
        m_RC.FromHex(lES.Header.Recording, a_Src, 8)
        m_RC.FromHex(lES.Header.Gain, a_Src, 10)
        lES.Header.SpectraOptions = m_RC.GetIntegerFromUint16(a_Src, 12)
        lES.Header.Range = m_RC.GetIntegerFromUint16(a_Src, 16)
        m_RC.FromHex(lES.Header.DistanceMin, a_Src, 24, 0)
        m_RC.FromHex(lES.Header.DistanceMax, a_Src, 32, 0)

        ' One entry per two data bytes, read from four hex characters each from character 48 on;
        ' type 1 goes through GetIntegerFromInt16 instead. Example: type 1 with 256 points gives
        ' SpectrumSize 1024 and 512 entries.
        ReDim lES.ES_Data(lES.Header.SpectrumSize \ 2 - 1)
        For i = 0 To lES.ES_Data.Length - 1
            Select Case lES.Header.Type
                Case 0 : lES.ES_Data(i) = m_RC.GetIntegerFromUint16(a_Src, 48 + i * 4)
                Case 1 : lES.ES_Data(i) = m_RC.GetIntegerFromInt16(a_Src, 48 + i * 4)
            End Select
        Next

        a_ES_Out = lES

        Return eESDataTest.ES_Correct

    End Function

#End Region
    '***************************************************************************
#Region " Parameters Read/Write "
    ''' <summary>
    ''' Requests one parameter; its value comes back later in ReadAsyncEvent or ErrorAsyncEvent.
    ''' openConnection is called before every request. A request that throws shows a message and
    ''' ends the job as ConnectionBroken, so the state is already NoAction when this returns.
    ''' </summary>
    Private Sub ReadParameter(ByVal aArgIndex As Integer)
        Try
            If (m_JobCtrl.CancelJob = True) Then Exit Sub

            m_Comm.openConnection(TValidateType.vtSession)
            m_Comm.readAsync(m_FunArgs(aArgIndex).CommunicationItem)
        Catch lEx As Exception
            m_AppEnv.ShowMessage(("Error reading parameter" + ControlChars.CrLf + lEx.Message), "Read Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    ''' <summary>
    ''' Group variant: sets m_ParameterCounter and the progress bar to the item count, then sends
    ''' one group request.
    ''' </summary>
    Private Sub ReadParameters(ByVal aCommItems() As String)
        Try
            If (m_JobCtrl.CancelJob = True) Then Exit Sub

            m_ParameterCounter = aCommItems.Length
            Me.ProgBar.SetValue(0.0#, 0.0#, CDbl(aCommItems.Length))

            m_Comm.openConnection(TValidateType.vtSession)
            m_Comm.readAsyncGroup(aCommItems)
        Catch lEx As Exception
            m_AppEnv.ShowMessage(("Error reading parameters" + ControlChars.CrLf + lEx.Message), "Read Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as ReadParameter; the confirmation comes back in WriteAsyncEvent.
    ''' </summary>
    Private Sub WriteParameter(ByVal aArgIndex As Integer, ByVal aArgValue As String)
        Try
            If (m_JobCtrl.CancelJob = True) Then Exit Sub

            m_Comm.openConnection(TValidateType.vtSession)
            m_Comm.writeAsync(m_FunArgs(aArgIndex).CommunicationItem, aArgValue)
        Catch lEx As Exception
            m_AppEnv.ShowMessage(("Error writing parameter" + ControlChars.CrLf + lEx.Message), "Write Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    Private Sub WriteParameters(ByVal aCommItems() As String, ByVal aArgValues() As String)
        Try
            If (m_JobCtrl.CancelJob = True) Then Exit Sub

            m_ParameterCounter = aCommItems.Length
            Me.ProgBar.SetValue(0.0#, 0.0#, CDbl(aCommItems.Length))

            m_Comm.openConnection(TValidateType.vtSession)
            m_Comm.writeAsyncGroup(aCommItems, aArgValues)
        Catch lEx As Exception
            m_AppEnv.ShowMessage(("Error writing parameters" + ControlChars.CrLf + lEx.Message), "Write Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub
#End Region
    '************************************************************************
#Region " Job Control "
    ''' <summary>
    ''' aVerificationCommItem is the update parameter's index; an empty communication item is
    ''' reported as no device and leaves the job state untouched.
    ''' </summary>
    Private Function InitJob(ByVal aVerificationCommItem As Integer) As Boolean
        If (m_FunArgs(aVerificationCommItem).CommunicationItem = "") Then
            m_AppEnv.ShowMessage("Device is not connected", "Diagnosis Data Transfer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If

        m_JobCtrl.CancelJob = False
        m_JobCtrl.TaskFailed = False
        ' Stays NoAction until the caller sets the first job state, just before it sends the first
        ' request.
        m_JobCtrl.State = eStates.NoAction
        m_JobCtrl.DataString = ""

        ' The bar's maximum is replaced by the data parameter count when the data phase starts.
        ProgBar.SetValue(0.0#, 0.0#, 100.0#)
        Return True
    End Function

    Public Sub TerminateJob()
        ' This only sets a flag. Each response handler and the timer turn it into
        ' CancelJob(UserRequest), and Read/WriteParameter send nothing while it is set.
        m_JobCtrl.CancelJob = True
    End Sub

    ''' <summary>
    ''' Ends the job with a_reason from any state: resets the state and the stop flag, aborts every
    ''' outstanding request and raises JobFinished synchronously. The timer is not stopped; a later
    ''' tick finds NoAction and does nothing.
    ''' </summary>
    Public Sub CancelJob(ByVal a_reason As eJobFinishedReason)
        'Current Job was Cancel
        m_JobCtrl.TaskFailed = True
        m_JobCtrl.FinishReason = a_reason
        m_JobCtrl.State = eStates.NoAction
        m_JobCtrl.CancelJob = False
        If Not (m_Comm Is Nothing) Then
            m_Comm.abortAllAsync()
        End If
        RaiseEvent JobFinished(m_JobCtrl.FinishReason)
    End Sub

    ''' <summary>
    ''' Disabling, setting and enabling restarts the countdown from now with the new interval.
    ''' Interval is in milliseconds and must be above zero, or the setter throws.
    ''' </summary>
    Private Sub Timeout(ByVal aNewState As eStates, ByVal aInterval As Double)
        m_Timer.Enabled = False
        m_JobCtrl.State = aNewState
        m_Timer.Interval = aInterval
        m_Timer.Enabled = True
    End Sub
#End Region
    '************************************************************************
#Region " Asynchronous EVENTS PROCESSORS "
    ''' <summary>
    ''' Turns a failed request into a JobFinished reason chosen by the current state. An error reply
    ''' with no response code, an empty one, or one whose first entry is 0 ends the job as
    ''' ConnectionBroken in any state.
    ''' </summary>
    Private Sub ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs) Handles m_Comm.ErrorAsyncEvent
        If (m_JobCtrl.CancelJob) Then
            CancelJob(eJobFinishedReason.UserRequest)
            Exit Sub
        End If
        Try
            If (a_args.ResponseCodeClass = TResponseCodeClass.rcc_Error) Then
                If a_args.ResponseCode Is Nothing Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                End If

                If a_args.ResponseCode.Length = 0 Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                End If

                If a_args.ResponseCode(0) = 0 Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                End If
            End If
            '******************************************************************
            Select Case m_JobCtrl.State
                ' Here an error finishes with Success only once m_ParameterCounter has reached 0;
                ' otherwise it is ignored.
                Case eStates.CompleteUpload
                    If (m_ParameterCounter = 0) Then
                        m_JobCtrl.State = eStates.NoAction
                        RaiseEvent JobFinished(eJobFinishedReason.Success)
                    End If
                    Exit Sub
                Case eStates.RaiseJobFinishEvent
                    CancelJob(eJobFinishedReason.TranfserError)
                    Exit Sub
                Case eStates.AnalysisStartUpdate, eStates.EmptySpectrumStartUpdateRead, eStates.EmptySpectrumStartUpdateWrite
                    CancelJob(eJobFinishedReason.StartUpdateFailed)
                    Exit Sub
                Case eStates.AnalysisUpdateInProgress, eStates.EmptySpectrumUpdateInProgress, eStates.EmptySpectrumActionInProgress
                    CancelJob(eJobFinishedReason.WaitUpdateFailed)
                    Exit Sub
                Case eStates.AnalysisDataRead, eStates.EmptySpectrumRead, eStates.EmptySpectrumWrite
                    CancelJob(eJobFinishedReason.TranfserError)
                    Exit Sub
            End Select
            ' In the Timeout states and NoAction an error is ignored.
            Exit Sub
        Catch ex As Exception
            ' An exception while reading the arguments is dropped and the job keeps its state.
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Moves a job on with each read reply, whether a poll of the update parameter or a data
    ''' parameter value. Replies in states not listed are ignored.
    ''' </summary>
    Private Sub ReadAsyncEvent(ByVal a_args As IReadItemEventArgs) Handles m_Comm.ReadAsyncEvent

        If (m_JobCtrl.CancelJob) Then
            CancelJob(eJobFinishedReason.UserRequest)
            Exit Sub
        End If

        '**********************************************************************
        Select Case m_JobCtrl.State
            Case eStates.RaiseJobFinishEvent
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(m_JobCtrl.FinishReason)
                Exit Sub
            Case eStates.AnalysisUpdateInProgress
                ' While the update parameter reads 1 or 2, it is polled again after RepeatTimeout;
                ' any other value starts the data phase.
                If (a_args.IntValue = 1Us) Or (a_args.IntValue = 2Us) Then
                    Timeout(eStates.AnalysisTimeout, m_JobCtrl.RepeatTimeout)
                Else
                    ' Example: DataBeginParam 1 and DataEndParam 11 give 11 parameters to read.
                    m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                    Me.ProgBar.SetValue(0.0#, 0.0#, CDbl(m_ParameterCounter))
                    m_TimeStamp = DateTime.Now
                    m_JobCtrl.State = eStates.AnalysisDataRead
                    ReadParameter(m_JobCtrl.DataBeginParam)
                End If

            Case eStates.EmptySpectrumUpdateInProgress
                If (a_args.IntValue = 1Us) Or (a_args.IntValue = 2Us) Then
                    Timeout(eStates.EmptySpectrumReadTimeout, m_JobCtrl.RepeatTimeout)
                Else
                    m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                    Me.ProgBar.SetValue(0.0#, 0.0#, CDbl(m_ParameterCounter))
                    m_TimeStamp = DateTime.Now
                    m_JobCtrl.State = eStates.EmptySpectrumRead
                    ReadParameter(m_JobCtrl.DataBeginParam)
                End If

            Case eStates.AnalysisDataRead, eStates.EmptySpectrumRead
                If (m_JobCtrl.CancelJob) Then
                    CancelJob(eJobFinishedReason.UserRequest)
                    Exit Sub
                End If

                Dim lFunArg As IFunctionArgument
                ' A reply counts once for each argument whose communication item matches it, so
                ' two arguments sharing an item lower the counter twice; replies for other items
                ' add nothing.
                For Each lFunArg In m_FunArgs
                    If lFunArg.CommunicationItem = a_args.Item Then
                        m_JobCtrl.DataString += a_args.Value
                        m_ParameterCounter -= 1
                        Me.ProgBar.SetValue(Me.ProgBar.Value + 1.0#)
                    End If
                Next

                If m_ParameterCounter > 0 Then
                    ' The next index comes from the remaining count: with DataEndParam 11 and 10
                    ' left, index 2 is read next, so parameters are fetched strictly in order.
                    ReadParameter(m_JobCtrl.DataEndParam - m_ParameterCounter + 1)
                    Exit Sub
                End If
                ' DataString now holds the values in parameter order, and ExtractedData returns
                ' it.
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(eJobFinishedReason.Success)
                Exit Sub

            Case eStates.EmptySpectrumActionInProgress
                ' The write job goes on only when the update parameter reads 0; any other value
                ' means another poll after RepeatTimeout.
                If (a_args.IntValue <> 0Us) Then
                    Timeout(eStates.EmptySpectrumActionTimeout, m_JobCtrl.RepeatTimeout)
                Else
                    m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                    Me.ProgBar.SetValue(0.0#, 0.0#, CDbl(m_ParameterCounter))
                    m_TimeStamp = DateTime.Now
                    m_JobCtrl.State = eStates.EmptySpectrumWrite
                    ' Writes the first stored piece; each confirmation in WriteAsyncEvent sends
                    ' the next one.
                    WriteParameter(m_JobCtrl.DataBeginParam, m_FunArgs(m_JobCtrl.DataBeginParam).Value)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Handles write confirmations: a read job's start command begins its first wait, each data
    ''' write sends the next piece, and the confirmation of the final 3 ends the write job with
    ''' Success.
    ''' </summary>
    Private Sub WriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs) Handles m_Comm.WriteAsyncEvent

        Select Case m_JobCtrl.State
            Case eStates.AnalysisStartUpdate
                Timeout(eStates.AnalysisTimeout, m_JobCtrl.UpdateTimeout)

            Case eStates.EmptySpectrumStartUpdateRead
                Timeout(eStates.EmptySpectrumReadTimeout, m_JobCtrl.UpdateTimeout)

            Case eStates.EmptySpectrumStartUpdateWrite
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(eJobFinishedReason.Success)

            Case eStates.EmptySpectrumWrite
                If (m_JobCtrl.CancelJob) Then
                    CancelJob(eJobFinishedReason.UserRequest)
                    Exit Sub
                End If

                Dim lFunArg As IFunctionArgument
                For Each lFunArg In m_FunArgs
                    ' Counted the same way as the data reads in ReadAsyncEvent.
                    If lFunArg.CommunicationItem = a_args.Item Then
                        m_ParameterCounter -= 1
                        Me.ProgBar.SetValue(Me.ProgBar.Value + 1.0#)
                    End If
                Next

                If (m_ParameterCounter > 0) Then
                    Dim lArgIndex As Integer
                    ' Example: DataEndParam 12 with 9 left gives index 4, the second data
                    ' parameter of an offset-0 block.
                    lArgIndex = m_JobCtrl.DataEndParam - m_ParameterCounter + 1
                    WriteParameter(lArgIndex, m_FunArgs(lArgIndex).Value)
                    Exit Sub
                End If

                ' Writing 3 to the update parameter closes the write job; its confirmation raises
                ' Success above.
                m_JobCtrl.State = eStates.EmptySpectrumStartUpdateWrite
                WriteParameter(m_JobCtrl.UpdateParam, 3.ToString)
        End Select
        '************************************************************************
    End Sub

    ''' <summary>
    ''' Elapsed is raised on the control's thread (SynchronizingObject, set in Init); one queued
    ''' before Close may arrive after it has dropped m_Timer.
    ''' </summary>
    Private Sub TimeElapsed(ByVal a_Obj As Object, ByVal a_EventArgs As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        ' Uses the sender rather than m_Timer, which Close may already have cleared.
        CType(a_Obj, System.Timers.Timer).Enabled = False
        If (m_JobCtrl.CancelJob) Then
            CancelJob(eJobFinishedReason.UserRequest)
            Exit Sub
        End If
        ' Each waiting state returns to its polling state and asks for the update parameter again,
        ' and the reply lands in ReadAsyncEvent; ticks in any other state are ignored.
        Select Case m_JobCtrl.State
            Case eStates.AnalysisTimeout
                m_JobCtrl.State = eStates.AnalysisUpdateInProgress
                ReadParameter(m_JobCtrl.UpdateParam)

            Case eStates.EmptySpectrumReadTimeout
                m_JobCtrl.State = eStates.EmptySpectrumUpdateInProgress
                ReadParameter(m_JobCtrl.UpdateParam)

            Case eStates.EmptySpectrumActionTimeout
                m_JobCtrl.State = eStates.EmptySpectrumActionInProgress
                ReadParameter(m_JobCtrl.UpdateParam)
        End Select
    End Sub
#End Region
    '************************************************************************
End Class
