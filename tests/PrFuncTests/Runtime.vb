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
End Module
