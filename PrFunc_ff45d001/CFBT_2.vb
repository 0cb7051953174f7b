''' <summary>
''' Runs asynchronous data-transfer jobs against a device over an ICommunication connection as a
''' state machine, and decodes the hex strings it extracts. Init must run first: it supplies the
''' argument array, the environment and the connection that every job indexes into. A public job
''' method resets the control block through InitJob, sets parameter indices and timeouts, sets a
''' start state and sends the first request. ReadAsyncEvent, WriteAsyncEvent, ErrorAsyncEvent and
''' the one-shot timer then advance m_JobCtrl.State, sending one request per step until JobFinished
''' is raised. GetAD and the GetES overloads turn extracted hex text into bytes or a checked
''' spectrum structure.
''' </summary>
Friend Class CFBT_2
#Region " Interface "

#Region " Job Finished Event "
    ''' <summary>
    ''' Raised with Success or a failure reason when a job ends, from CancelJob or from the event
    ''' handlers; the timer path reaches it on a System.Timers.Timer callback.
    ''' </summary>
    Friend Event JobFinished(ByVal a_Reason As eJobFinishedReason)
#End Region ' Job Finished Event

#Region " Communication Primitives "
    ''' <summary>
    ''' Declared WithEvents so its read, write and error events drive the state machine; set in Init
    ''' and cleared in Close.
    ''' </summary>
    Private WithEvents m_Comm As IKS.DTM.PrivateFunctions.ICommunication
    ''' <summary>
    ''' Runs one wait between polls of the update parameter; its Elapsed event moves a *Timeout
    ''' state to the matching *InProgress state.
    ''' </summary>
    Private WithEvents m_Timer As System.Timers.Timer
#End Region ' Communication Primitives

#Region " Read Only Properties "

    Public ReadOnly Property ExtractedData() As String
        Get
            ' Filled by appending each data item's value in index order during AnalysisDataRead or
            ' EmptySpectrumRead, and cleared by InitJob.
            Return m_JobCtrl.DataString
        End Get
    End Property

    Public ReadOnly Property IsInProgress() As Boolean
        Get
            ' CancelJob sets TaskFailed but leaves State unchanged, so after a cancelled job this
            ' stays True until the next InitJob.
            Return (m_JobCtrl.State <> eStates.NoAction)
        End Get
    End Property

    Public ReadOnly Property ActionStartTime() As System.DateTime
        Get
            ' Set to Date.Now when the data read or write phase begins, after the device has
            ' reported the update finished.
            Return m_TimeStamp
        End Get
    End Property

    Public ReadOnly Property IFA() As IKS.DTM.PrivateFunctions.IFunctionArgument()
        Get
            ' Items are addressed by offset from the job methods; a complete upload stores the
            ' values it reads back into these items.
            Return m_FunArgs
        End Get
    End Property

#End Region '    Read Only Properties

    ''' <summary>
    ''' A running job is cancelled first, so its pending async requests are aborted and
    ''' JobFinished(UserRequest) is raised before the connection closes. Init must run again before
    ''' another job.
    ''' </summary>
    Friend Function Close() As Boolean
        If m_JobCtrl.State <> eStates.NoAction Then CancelJob(eJobFinishedReason.UserRequest)
        If m_Comm Is Nothing = False Then
            m_Comm.closeConnection()
        End If
        m_FunArgs = Nothing
        m_AppEnv = Nothing
        m_Comm = Nothing
        m_Timer = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Any exception, such as a Nothing environment or a failed open, makes this return False
    ''' instead of throwing.
    ''' </summary>
    Friend Function Init(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
        Try
            m_FunArgs = a_args
            m_AppEnv = a_env
            m_Comm = a_env.Communication
            m_Timer = New System.Timers.Timer()
            ' Each Timeout call re-enables the timer for a single Elapsed event; with AutoReset on
            ' it would keep firing and send duplicate polls.
            m_Timer.AutoReset = False
            m_Comm.openConnection(IKS.DTM.PrivateFunctions.TValidateType.VALIDATE_CONNECTION)
            Return True
        Catch E As Exception
            Return False
        End Try
    End Function
#End Region ' Interface

    ''' <summary>
    ''' The poll's reply goes to ReadAsyncEvent, which either waits again or starts the data phase.
    ''' ReadParameter returns early once TaskFailed is set, so a tick that arrives after CancelJob
    ''' sends nothing.
    ''' </summary>
    Private Sub TimeElapsed(ByVal a_Obj As Object, ByVal a_EventArgs As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        ' Stopped first so the timer stays idle until a reply calls Timeout again.
        m_Timer.Enabled = False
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

#Region " JobFinished Event "

#Region " Result Codes "
    ''' <summary>
    ''' The start-update write states map to StartUpdateFailed, the polling states to
    ''' WaitUpdateFailed, and the data states and the upload to TranfserError. Request exceptions
    ''' and IKS errors with an empty or zero response code map to ConnectionBroken.
    ''' </summary>
    Friend Enum eJobFinishedReason
        Success
        StartUpdateFailed
        WaitUpdateFailed
        TranfserError
        UserRequest
        ConnectionBroken
    End Enum
#End Region ' Result Codes

#End Region ' JobFinished Event

#Region " State Machine "
    ''' <summary>
    ''' Analysis read: AnalysisStartUpdate, then AnalysisTimeout and AnalysisUpdateInProgress
    ''' alternating, then AnalysisDataRead. Spectrum read follows the same pattern with the
    ''' EmptySpectrum read states. Spectrum write: EmptySpectrumActionInProgress and
    ''' EmptySpectrumActionTimeout alternating, then EmptySpectrumWrite, then
    ''' EmptySpectrumStartUpdateWrite. Upload uses CompleteUpload.
    ''' </summary>
    Private Enum eStates
        NoAction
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
#End Region ' State Machine

#Region " Source of Data "
#Region " Job Control Structure "
    ''' <summary>
    ''' Holds one job's control data. The three *Param fields are indices into m_FunArgs, and the
    ''' timeouts are timer intervals in milliseconds. When CancelJob is True, the next data reply
    ''' ends the job with UserRequest. When TaskFailed is True, the request helpers send nothing.
    ''' </summary>
    Private Structure T_TASK_CONTROL
        Public CancelJob As Boolean     'UI -> Internal
        Public TaskFailed As Boolean    'Internal
        Public FinishReason As eJobFinishedReason
        Public State As eStates
        Public DataString As String
        Public UpdateParam As Integer
        Public DataBeginParam As Integer
        Public DataEndParam As Integer
        Public UpdateTimeout As Double
        Public RepeatTimeout As Double
    End Structure
#End Region ' Control Block

#Region " Private Member Data "
    Private m_RC As CRawConv = New CRawConv()
    Private m_TimeStamp As Date
    Private m_JobCtrl As T_TASK_CONTROL
    ''' <summary>
    ''' Counts the data items still to transfer. The next index is DataEndParam - counter + 1; for a
    ''' range of 103..12+100, the counter starts at 10, the first reply drops it to 9, and the next
    ''' index is 112 - 9 + 1 = 104.
    ''' </summary>
    Private m_ParameterCounter As Integer
    Private m_FunArgs() As IKS.DTM.PrivateFunctions.IFunctionArgument
    Private m_AppEnv As IKS.DTM.PrivateFunctions.IAppEnvironment
#End Region '    Private Member Data

#End Region ' Source of Data

    ''' <summary>
    ''' Exceptions are shown to the user and end the job as ConnectionBroken.
    ''' </summary>
    Private Sub ReadParameter(ByVal aArgIndex As Integer)
        Try
            ' Keeps a failed or cancelled job from sending more requests, for example when the
            ' timer fires late.
            If m_JobCtrl.TaskFailed Then Exit Sub
            m_Comm.openConnection(IKS.DTM.PrivateFunctions.TValidateType.VALIDATE_CONNECTION)
            m_Comm.readAsync(m_FunArgs(aArgIndex).CommunicationItem)
        Catch e As Exception
            m_AppEnv.ShowMessage("Error reading parameter" & vbCrLf & e.Message, "Read Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    ''' <summary>
    ''' The counter is set to the group's length before the request, so CompleteUpload replies can
    ''' count down to zero. A Nothing array throws on .Length, and this catch handles it.
    ''' </summary>
    Private Sub ReadParameters(ByVal aCommItems() As String)
        Try
            If m_JobCtrl.TaskFailed Then Exit Sub
            m_ParameterCounter = aCommItems.Length
            m_Comm.openConnection(IKS.DTM.PrivateFunctions.TValidateType.VALIDATE_CONNECTION)
            m_Comm.readAsyncGroup(aCommItems)
        Catch e As Exception
            m_AppEnv.ShowMessage("Error reading parameters" & vbCrLf & e.Message, "Read Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    Private Sub WriteParameter(ByVal aArgIndex As Integer, ByVal aArgValue As String)
        Try
            If m_JobCtrl.TaskFailed Then Exit Sub
            m_Comm.openConnection(IKS.DTM.PrivateFunctions.TValidateType.VALIDATE_CONNECTION)
            m_Comm.writeAsync(m_FunArgs(aArgIndex).CommunicationItem, aArgValue)
        Catch e As Exception
            m_AppEnv.ShowMessage("Error writing parameter" & vbCrLf & e.Message, "Write Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    Private Sub WriteParameters(ByVal aCommItems() As String, ByVal aArgValues() As String)
        Try
            If m_JobCtrl.TaskFailed Then Exit Sub
            m_ParameterCounter = aCommItems.Length
            m_Comm.openConnection(IKS.DTM.PrivateFunctions.TValidateType.VALIDATE_CONNECTION)
            m_Comm.writeAsyncGroup(aCommItems, aArgValues)
        Catch e As Exception
            m_AppEnv.ShowMessage("Error writing parameters" & vbCrLf & e.Message, "Write Request", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            CancelJob(eJobFinishedReason.ConnectionBroken)
        End Try
    End Sub

    ''' <summary>
    ''' Flags, state and DataString are reset here; indices, timeouts and FinishReason are left for
    ''' the caller to set. The check uses only the communication item of the given argument.
    ''' </summary>
    Private Function InitJob(ByVal aVerificationCommItem As Integer) As Boolean
        If m_FunArgs(aVerificationCommItem).CommunicationItem = "" Then
            m_AppEnv.ShowMessage("Device is not connected", "Diagnosis Data Transfer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If
        m_JobCtrl.CancelJob = False
        m_JobCtrl.TaskFailed = False
        m_JobCtrl.State = eStates.NoAction
        m_JobCtrl.DataString = ""
        Return True
    End Function

    ''' <summary>
    ''' Public, so a caller can end a job directly. Callers that just sent their first request read
    ''' TaskFailed to learn that the request failed.
    ''' </summary>
    Public Sub CancelJob(ByVal a_reason As eJobFinishedReason)
        m_JobCtrl.TaskFailed = True
        m_JobCtrl.FinishReason = a_reason
        If m_Comm Is Nothing = False Then
            m_Comm.abortAllAsync()
        End If
        RaiseEvent JobFinished(m_JobCtrl.FinishReason)
    End Sub

    ''' <summary>
    ''' Stopping before setting the interval restarts the countdown from the full interval.
    ''' System.Timers.Timer rejects an interval of zero or less with ArgumentException, so the
    ''' timeout arguments must be positive.
    ''' </summary>
    Private Sub Timeout(ByVal aNewState As eStates, ByVal aInterval As Double)
        m_Timer.Enabled = False
        m_JobCtrl.State = aNewState
        m_Timer.Interval = aInterval
        m_Timer.Enabled = True
    End Sub

    ''' <summary>
    ''' An IKS-class error whose response code is missing, empty or starts with 0 ends the job as
    ''' ConnectionBroken in any state. Other errors are mapped by the current state. Exceptions here
    ''' are swallowed, so a failure in CancelJob or in a JobFinished handler is lost.
    ''' </summary>
    Private Sub ErrorAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs) Handles m_Comm.ErrorAsyncEvent
        Try
            If a_args.ResponseCodeClass = IKS.DTM.PrivateFunctions.TResponseCodeClass.RC_CLASS_IKS Then
                If a_args.ResponseCode Is Nothing = True Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                ElseIf a_args.ResponseCode.Length = 0 Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                ElseIf a_args.ResponseCode(0) = 0 Then
                    CancelJob(eJobFinishedReason.ConnectionBroken)
                    Exit Sub
                End If
            End If
            Select Case m_JobCtrl.State
                Case eStates.CompleteUpload
                    ' A failed item is counted down as a read one and doesn't cancel the upload,
                    ' but marks it failed: the last reply ends it with TranfserError.
                    For Each IFA As IKS.DTM.PrivateFunctions.IFunctionArgument In m_FunArgs
                        If IFA.CommunicationItem = a_args.Item Then m_ParameterCounter -= 1
                    Next
                    m_JobCtrl.TaskFailed = True
                    If m_ParameterCounter <> 0 Then Exit Sub
                    m_JobCtrl.State = eStates.NoAction
                    RaiseEvent JobFinished(eJobFinishedReason.TranfserError)
                Case eStates.RaiseJobFinishEvent
                    CancelJob(eJobFinishedReason.TranfserError)
                    Exit Sub
                ' These states are waiting on the write of the update parameter, so a failure
                ' there means the update never started.
                Case eStates.AnalysisStartUpdate, eStates.EmptySpectrumStartUpdateRead, eStates.EmptySpectrumStartUpdateWrite
                    CancelJob(eJobFinishedReason.StartUpdateFailed)
                    Exit Sub
                ' These states are polling the update parameter.
                Case eStates.AnalysisUpdateInProgress, eStates.EmptySpectrumUpdateInProgress, eStates.EmptySpectrumActionInProgress
                    CancelJob(eJobFinishedReason.WaitUpdateFailed)
                    Exit Sub
                Case eStates.AnalysisDataRead, eStates.EmptySpectrumRead, eStates.EmptySpectrumWrite
                    CancelJob(eJobFinishedReason.TranfserError)
                    Exit Sub
            End Select
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' States with no case here ignore the reply.
    ''' </summary>
    Private Sub ReadAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.IReadItemEventArgs) Handles m_Comm.ReadAsyncEvent
        Select Case m_JobCtrl.State
            ' Every argument whose item matches gets the value and decrements the counter. When
            ' the counter reaches zero, the job ends with TranfserError if any item had reported
            ' an error, otherwise with Success.
            Case eStates.CompleteUpload
                For Each IFA As IKS.DTM.PrivateFunctions.IFunctionArgument In m_FunArgs
                    If IFA.CommunicationItem = a_args.Item Then
                        IFA.Value = a_args.Value
                        m_ParameterCounter -= 1
                    End If
                Next
                If m_ParameterCounter <> 0 Then Exit Sub
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(IIf(m_JobCtrl.TaskFailed, eJobFinishedReason.TranfserError, eJobFinishedReason.Success))
            Case eStates.RaiseJobFinishEvent
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(m_JobCtrl.FinishReason)
            Case eStates.AnalysisUpdateInProgress
                ' An update value of 1 or 2 keeps polling after RepeatTimeout; any other value
                ' starts the data read.
                If (a_args.IntValue = 1) Or (a_args.IntValue = 2) Then
                    Timeout(eStates.AnalysisTimeout, m_JobCtrl.RepeatTimeout)
                    Exit Sub
                End If
                ' For ReadAnalysisData at offset 100, the range is 101..111, so the counter starts
                ' at 11.
                m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                m_TimeStamp = Date.Now
                m_JobCtrl.State = eStates.AnalysisDataRead
                ReadParameter(m_JobCtrl.DataBeginParam)
            Case eStates.EmptySpectrumUpdateInProgress
                If (a_args.IntValue = 1) Or (a_args.IntValue = 2) Then
                    Timeout(eStates.EmptySpectrumReadTimeout, m_JobCtrl.RepeatTimeout)
                    Exit Sub
                End If
                m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                m_TimeStamp = Date.Now
                m_JobCtrl.State = eStates.EmptySpectrumRead
                ReadParameter(m_JobCtrl.DataBeginParam)
            Case eStates.AnalysisDataRead, eStates.EmptySpectrumRead
                ' A cancel request takes effect only here, at a data reply, and then aborts the
                ' remaining requests.
                If m_JobCtrl.CancelJob Then
                    CancelJob(eJobFinishedReason.UserRequest)
                Else
                    For Each IFA As IKS.DTM.PrivateFunctions.IFunctionArgument In m_FunArgs
                        If IFA.CommunicationItem = a_args.Item Then
                            m_JobCtrl.DataString &= a_args.Value
                            m_ParameterCounter -= 1
                        End If
                    Next
                    ' Reads go out one at a time, each sent only after the previous reply has been
                    ' appended, which keeps DataString in index order.
                    If m_ParameterCounter > 0 Then
                        ReadParameter(m_JobCtrl.DataEndParam - m_ParameterCounter + 1)
                    Else
                        m_JobCtrl.State = eStates.NoAction
                        RaiseEvent JobFinished(eJobFinishedReason.Success)
                    End If
                End If
            Case eStates.EmptySpectrumActionInProgress
                ' Unlike the read polls, any nonzero value keeps waiting here, and only 0 starts
                ' the chunk writes.
                If a_args.IntValue <> 0 Then
                    Timeout(eStates.EmptySpectrumActionTimeout, m_JobCtrl.RepeatTimeout)
                Else
                    m_ParameterCounter = m_JobCtrl.DataEndParam - m_JobCtrl.DataBeginParam + 1
                    m_TimeStamp = Date.Now
                    m_JobCtrl.State = eStates.EmptySpectrumWrite
                    ' Writes the first chunk that WriteEmptySpectrum stored in the data arguments.
                    WriteParameter(m_JobCtrl.DataBeginParam, m_FunArgs(m_JobCtrl.DataBeginParam).Value)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Write replies in states with no case here are ignored.
    ''' </summary>
    Private Sub WriteAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs) Handles m_Comm.WriteAsyncEvent
        Select Case m_JobCtrl.State
            ' The device accepted the request to start the update, so the first wait uses
            ' UpdateTimeout and later polls use RepeatTimeout.
            Case eStates.AnalysisStartUpdate
                Timeout(eStates.AnalysisTimeout, m_JobCtrl.UpdateTimeout)
            Case eStates.EmptySpectrumStartUpdateRead
                Timeout(eStates.EmptySpectrumReadTimeout, m_JobCtrl.UpdateTimeout)
            Case eStates.EmptySpectrumStartUpdateWrite
                m_JobCtrl.State = eStates.NoAction
                RaiseEvent JobFinished(eJobFinishedReason.Success)
            Case eStates.EmptySpectrumWrite
                If m_JobCtrl.CancelJob Then
                    CancelJob(eJobFinishedReason.UserRequest)
                Else
                    For Each IFA As IKS.DTM.PrivateFunctions.IFunctionArgument In m_FunArgs
                        If IFA.CommunicationItem = a_args.Item Then
                            m_ParameterCounter -= 1
                        End If
                    Next
                    ' Uses the same index rule as the read path: with range 103..112 and the
                    ' counter at 7, the next index is 112 - 7 + 1 = 106.
                    If m_ParameterCounter > 0 Then
                        Dim NextIndex As Integer
                        NextIndex = m_JobCtrl.DataEndParam - m_ParameterCounter + 1
                        WriteParameter(NextIndex, m_FunArgs(NextIndex).Value)
                    Else
                        m_JobCtrl.State = eStates.EmptySpectrumStartUpdateWrite
                        ' After the last chunk, the value 3 is written to the update parameter;
                        ' its write reply in EmptySpectrumStartUpdateWrite ends the job with
                        ' Success.
                        WriteParameter(m_JobCtrl.UpdateParam, (3).ToString)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Layout from the offset: +0 update parameter, +3..+12 data, +14 update timeout, +15
    ''' repeat timeout. False when InitJob refuses the job or its first request fails; else the
    ''' outcome arrives through JobFinished.
    ''' </summary>
    Public Function ReadEmptySpectrum(ByVal aEmptySpectrumOffset As Integer) As Boolean
        If Not InitJob(aEmptySpectrumOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aEmptySpectrumOffset + 0
        m_JobCtrl.DataBeginParam = aEmptySpectrumOffset + 3
        m_JobCtrl.DataEndParam = aEmptySpectrumOffset + 12
        m_JobCtrl.UpdateTimeout = m_FunArgs(aEmptySpectrumOffset + 14).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aEmptySpectrumOffset + 15).DoubleValue
        m_JobCtrl.State = eStates.EmptySpectrumStartUpdateRead
        ' Writes 1 to the update parameter; WriteAsyncEvent handles the reply and starts the
        ' UpdateTimeout wait.
        WriteParameter(m_JobCtrl.UpdateParam, (1).ToString)
        ' TaskFailed is already True here only if sending the first request threw and CancelJob
        ' ran.
        Return Not m_JobCtrl.TaskFailed
    End Function

    ''' <summary>
    ''' Uses the same parameter layout as ReadEmptySpectrum. It does not write 1 to start an update;
    ''' it polls the update parameter until it reads 0 and then writes the chunks. Returns False
    ''' under the same conditions as ReadEmptySpectrum.
    ''' </summary>
    Public Function WriteEmptySpectrum(ByVal aEmptySpectrumOffset As Integer, ByVal aESData As String) As Boolean
        If Not InitJob(aEmptySpectrumOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aEmptySpectrumOffset + 0
        m_JobCtrl.DataBeginParam = aEmptySpectrumOffset + 3
        m_JobCtrl.DataEndParam = aEmptySpectrumOffset + 12
        m_JobCtrl.UpdateTimeout = m_FunArgs(aEmptySpectrumOffset + 14).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aEmptySpectrumOffset + 15).DoubleValue

        Dim substr As String
        Dim i As Integer
        ' Splits the data into ten 222-character chunks for arguments +3 to +12. A 500-character
        ' string gives 222, 222 and 56 characters, then seven empty chunks. Text beyond 2220
        ' characters is not stored.
        For i = m_JobCtrl.DataBeginParam To m_JobCtrl.DataEndParam
            If aESData.Length >= 222 Then
                substr = aESData.Substring(0, 222)
                aESData = aESData.Remove(0, 222)
            Else
                substr = aESData
                aESData = String.Empty
            End If
            m_FunArgs(i).Value = substr
        Next

        m_JobCtrl.State = eStates.EmptySpectrumActionInProgress
        ReadParameter(m_JobCtrl.UpdateParam)
        Return Not m_JobCtrl.TaskFailed
    End Function

    ''' <summary>
    ''' Layout from the offset: +0 update parameter, +1 to +11 data (11 items), +12 update timeout,
    ''' +13 repeat timeout. The flow matches ReadEmptySpectrum but uses the Analysis states.
    ''' </summary>
    Public Function ReadAnalysisData(ByVal aAnalysisDataOffset As Integer) As Boolean
        If Not InitJob(aAnalysisDataOffset + 0) Then Return False
        m_JobCtrl.UpdateParam = aAnalysisDataOffset + 0
        m_JobCtrl.DataBeginParam = aAnalysisDataOffset + 1
        m_JobCtrl.DataEndParam = aAnalysisDataOffset + 11
        m_JobCtrl.UpdateTimeout = m_FunArgs(aAnalysisDataOffset + 12).DoubleValue
        m_JobCtrl.RepeatTimeout = m_FunArgs(aAnalysisDataOffset + 13).DoubleValue
        m_JobCtrl.State = eStates.AnalysisStartUpdate
        WriteParameter(m_JobCtrl.UpdateParam, (1).ToString)
        Return Not m_JobCtrl.TaskFailed
    End Function

    Public Function GetAD(ByRef a_ArrB() As Byte, ByVal a_Src As String, ByVal a_AnalysisDataSize As Integer) As Boolean
        If a_Src Is Nothing Then Return False
        If a_Src.Length < a_AnalysisDataSize * 2 Then Return False
        Dim I As Integer
        ReDim a_ArrB(0 To a_AnalysisDataSize - 1)
        For I = 0 To a_AnalysisDataSize - 1
            If m_RC.FromHex(a_ArrB(I), a_Src, I * 2) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Requires the 24-byte header (48 characters) and skips only the first 4 bytes, so header
    ''' bytes 4 to 23 are included. A 56-character string gives 28 - 4 = 24 bytes, starting at
    ''' character 8. An odd final character is dropped by the integer division.
    ''' </summary>
    Public Function GetES(ByRef a_ArrB() As Byte, ByVal a_Src As String) As Boolean
        If a_Src Is Nothing Then Return False
        If a_Src.Length < 48 Then Return False
        Dim I As Integer
        Dim dsize As Integer = a_Src.Length \ 2 - 4
        ReDim a_ArrB(0 To dsize - 1)
        For I = 0 To dsize - 1
            If m_RC.FromHex(a_ArrB(I), a_Src, (I + 4) * 2) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Header fields sit at byte offsets times two characters. The checks run in order: total
    ''' length, TotalSize = SpectrumSize + 24, allowed PointsNum, type, SpectrumSize, then the data
    ''' length. For 128 points of type 0, SpectrumSize is 256, TotalSize is 280 and the string is
    ''' 560 characters. On any non-Correct result, a_ES_Out is left unchanged.
    ''' </summary>
    Public Function GetES(ByRef a_ES_Out As T_EmptySpectrum, ByVal a_Src As String) As eESDataTest
        Dim ES As T_EmptySpectrum
        If a_Src.Length < 48 Then Return eESDataTest.ES_WrongLengthOfString

        'Extract header
        ES.Header.TotalSize = m_RC.GetIntegerFromUint16(a_Src, 0)
        m_RC.FromHex(ES.Header.Type, a_Src, 3 * 2)
        ES.Header.PointsNum = m_RC.GetIntegerFromUint16(a_Src, 20 * 2)
        ES.Header.SpectrumSize = m_RC.GetIntegerFromUint16(a_Src, 22 * 2)
        If ES.Header.TotalSize <> ES.Header.SpectrumSize + 24 Then Return eESDataTest.ES_WrongLengthOfString
        If (ES.Header.PointsNum <> 0 And _
            ES.Header.PointsNum <> 64 And _
            ES.Header.PointsNum <> 128 And _
            ES.Header.PointsNum <> 256 And _
            ES.Header.PointsNum <> 512 And _
            ES.Header.PointsNum <> 1024) Then
            Return eESDataTest.ES_WrongPointsNum
        End If
        'Type 0 => Uint, Type 1 => Int
        Dim ExpectedSize As Integer
        Select Case ES.Header.Type
            Case 0
                ExpectedSize = ES.Header.PointsNum * 2
            Case 1
                ExpectedSize = ES.Header.PointsNum * 4
            Case Else
                Return eESDataTest.ES_WrongSpectrumType
        End Select

        If ExpectedSize <> ES.Header.SpectrumSize Then
            Return eESDataTest.ES_WrongSpectrumSize
        End If
        Dim FoundData As Integer = a_Src.Length \ 2 - 24
        If FoundData <> ES.Header.SpectrumSize Then
            Return eESDataTest.ES_WrongDataSize
        End If
        ' An empty spectrum passes the size checks only when SpectrumSize is 0 and the string is
        ' exactly 48 characters.
        If ES.Header.PointsNum = 0 Then Return eESDataTest.ES_NotExist

        m_RC.FromHex(ES.Header.Source, a_Src, 2 * 2)
        m_RC.FromHex(ES.Header.Recording, a_Src, 4 * 2)
        m_RC.FromHex(ES.Header.Gain, a_Src, 5 * 2)
        ES.Header.SpectraOptions = m_RC.GetIntegerFromUint16(a_Src, 6 * 2)
        ES.Header.Range = m_RC.GetIntegerFromUint16(a_Src, 8 * 2)
        m_RC.FromHex(ES.Header.DistanceMin, a_Src, 12 * 2, 0)
        m_RC.FromHex(ES.Header.DistanceMax, a_Src, 16 * 2, 0)

        ' Makes one entry per 2 bytes, each read from 4 characters starting at character 48. Type
        ' 0 with 128 points gives 128 entries; type 1 gives two entries per point.
        ReDim ES.ES_Data(0 To ((ES.Header.SpectrumSize \ 2) - 1))
        Dim I As Integer
        For I = 0 To ES.ES_Data.Length - 1
            Select Case ES.Header.Type
                Case 0
                    ES.ES_Data(I) = m_RC.GetIntegerFromUint16(a_Src, 24 * 2 + I * 2 * 2)
                Case 1
                    ES.ES_Data(I) = m_RC.GetIntegerFromInt16(a_Src, 24 * 2 + I * 2 * 2)
            End Select
        Next
        a_ES_Out = ES
        Return eESDataTest.ES_Correct
    End Function

    Friend Enum eESDataTest
        ES_Correct
        ES_NotExist
        ES_WrongPointsNum
        ES_WrongSpectrumSize
        ES_WrongDataSize
        ES_WrongLengthOfString
        ES_WrongSpectrumType
    End Enum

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
        Public ES_Data() As Integer
    End Structure

    ''' <summary>
    ''' aDataEndParam is used as the inclusive last index, and aDataStartParam is also the
    ''' argument InitJob checks. Items without a communication item are skipped. If none remain,
    ''' CommItems stays Nothing: ReadParameters then shows an error and ends the job.
    ''' </summary>
    Public Sub UploadConfigData(ByVal aDataStartParam As Integer, ByVal aDataEndParam As Integer)
        If Not InitJob(aDataStartParam) Then Exit Sub
        m_JobCtrl.DataBeginParam = aDataStartParam
        m_JobCtrl.DataEndParam = aDataEndParam
        Dim CommItems() As String = Nothing
        Dim idx As Integer
        idx = 0
        Dim i As Integer
        For i = m_JobCtrl.DataBeginParam To m_JobCtrl.DataEndParam
            If m_FunArgs(i).CommunicationItem <> "" Then
                ' The array grows by one for each kept item, so CommItems holds the non-empty
                ' items in index order.
                ReDim Preserve CommItems(idx)
                CommItems(idx) = m_FunArgs(i).CommunicationItem
                idx += 1
            End If
        Next
        ' The state is set before the group request so that its replies are counted down in
        ' CompleteUpload.
        m_JobCtrl.State = eStates.CompleteUpload
        ReadParameters(CommItems)
    End Sub
End Class
