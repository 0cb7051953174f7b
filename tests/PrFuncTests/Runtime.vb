Imports IKS.DTM.Runtime

''' <summary>
''' Starts the DTM as the frame does and answers its message boxes in place of a user.
''' </summary>
Friend Module Runtime
    ''' <summary>Messages shown since the last Start, as "caption: text".</summary>
    Friend Messages As New List(Of String)

    ''' <summary>The answer given to each message box.</summary>
    Friend Answer As DialogResult = DialogResult.OK

    Friend Function Start() As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF
        Messages.Clear()
        Answer = DialogResult.OK
        CAppEnvironment.MessageHandler = Function(text, caption, buttons)
                                             Messages.Add(caption & ": " & text)
                                             Return Answer
                                         End Function
        Return FdtFrame.Program.CreateDtm()
    End Function

    ''' <summary>Sets the dataset values ("NAME=value") and opens a screen as the frame does, filling the DTM window in a_host, shown.</summary>
    Friend Function Show(ByVal a_dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF, ByVal a_screen As String, ByVal a_host As Form,
                         ByVal ParamArray a_values() As String) As Control
        FdtFrame.Program.SetValues(a_dtm, a_values)
        Dim l_args As FunctionArgument() = Nothing
        Dim l_screen As Control = a_dtm.RTContext.CreateScreen(a_screen, l_args)
        Dim l_gui As Control = FdtFrame.Program.CreateGUIControl(a_dtm)
        l_screen.Dock = DockStyle.Fill
        l_gui.Controls.Add(l_screen)
        a_host.ClientSize = l_gui.Size
        l_gui.Dock = DockStyle.Fill
        a_host.Controls.Add(l_gui)
        a_host.Show()
        Return l_screen
    End Function

    ''' <summary>Pumps the UI thread (device replies, timers) until a_done holds; False after a_seconds.</summary>
    Friend Function WaitFor(ByVal a_done As Func(Of Boolean), Optional ByVal a_seconds As Double = 10) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(a_seconds)
        While Not a_done() AndAlso Date.Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return a_done()
    End Function
End Module
