Imports IKS.DTM.PrivateFunctions
Imports JALDETO.GUI.Controls

''' <summary>
''' Parameter protection screen: shows whether the device's parameters are write-protected (bit &amp;H80 of the
''' protection word, argument 1) and locks or unlocks them by writing the write-lock command (argument 0: 2 lock,
''' 1 unlock) to the device. Arguments as PostWrite_WriteLock takes them.
''' </summary>
Public Class CFFParameterProtection
    Inherits JALDETO.GUI.CJaldetoAuxPrivateGUIComm

    Private Const ARG_WRITE_LOCK As Integer = 0
    Private Const ARG_PROTECTION As Integer = 1

    Private ReadOnly lblHeader As New Label
    Private ReadOnly lblState As New Label
    Private WithEvents btnLock As New CJaldetoButton
    Private WithEvents btnUnlock As New CJaldetoButton
    Private WithEvents m_Comm As ICommunication

    Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        MyBase.New(a_args, a_env)
        Translator.AddDictionaryFile(CLibTypes.PRIVATE_DICTIONARY_FILE_NAME)
        lblHeader.SetBounds(8, 8, 480, 24)
        lblHeader.Font = New Font(Font, FontStyle.Bold)
        lblState.SetBounds(8, 48, 480, 40)
        btnLock.SetBounds(8, 96, 112, 28)
        btnLock.TranslatorKey = "btn_Lock"
        btnUnlock.SetBounds(128, 96, 112, 28)
        btnUnlock.TranslatorKey = "btn_Unlock"
        Controls.AddRange(New Control() {lblHeader, lblState, btnLock, btnUnlock})
        SetLanguage(a_env.Language)
        ' As the other communicating screens: without a device item there is no connection.
        If a_args(ARG_WRITE_LOCK).CommunicationItem = "" Then
            a_env.ShowMessage(Translator.GetEntry("msg_DeviceIsNotConnected"), lblHeader.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Enabled = False
        Else
            ' The state shown is the device's: the protection word is read when the screen opens.
            m_Comm = a_env.Communication
            m_Comm.openConnection(TValidateType.vtSession)
            m_Comm.readAsync(a_args(ARG_PROTECTION).CommunicationItem)
        End If
    End Sub

    Public Overrides Sub SetLanguage(ByVal a_lng As String)
        MyBase.SetLanguage(a_lng)
        lblHeader.Text = Translator.GetEntry("cap_ParameterProtection")
        ShowState()
    End Sub

    Private Sub ShowState()
        Dim l_Locked As Boolean = (FunctionArguments(ARG_PROTECTION).IntValue And &H80) <> 0
        lblState.Text = Translator.GetEntry(IIf(l_Locked, "msg_WritingIsImpossible", "msg_WritingIsPossible"))
        btnLock.Enabled = Not l_Locked
        btnUnlock.Enabled = l_Locked
    End Sub

    Private Sub m_Comm_ReadAsyncEvent(ByVal a_args As IReadItemEventArgs) Handles m_Comm.ReadAsyncEvent
        If a_args.Item = FunctionArguments(ARG_PROTECTION).CommunicationItem Then
            FunctionArguments(ARG_PROTECTION).Value = a_args.Value
            ShowState()
        End If
    End Sub

    Private Sub btnLock_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLock.Click, btnUnlock.Click
        FunctionArguments(ARG_WRITE_LOCK).IntValue = IIf(sender Is btnLock, 2, 1)
        WriteToDevice(New IFunctionArgument() {FunctionArguments(ARG_WRITE_LOCK)})
    End Sub

    ' The command is written: the protection word follows it, and the runtime takes both.
    Private Sub CFFParameterProtection_CommTransactionsFinished() Handles Me.CommTransactionsFinished
        GeneralUse.CFunctionCalls.PostWrite_WriteLock(FunctionArguments, AppEnvironment)
        RaiseUpdateDataEvent()
        ShowState()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_Comm = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
