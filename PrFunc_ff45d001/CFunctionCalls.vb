' Entry points taking an argument array and environment: one builds a trend container, the other
' copies one argument's value into another.
Option Strict On
Option Explicit On

Imports IKS.DTM.PrivateFunctions

Public Class CFunctionCalls
    Shared Function DeviceTrend(ByVal a_args As IFunctionArgument(), ByVal a_env As IAppEnvironment) As IExternGUIControl
        Return New CTrendContainer(a_args, a_env)
    End Function

    Shared Function SetResetSupressFrameMessages(ByVal a_args As IFunctionArgument(), ByVal a_env As IAppEnvironment) As Boolean
        ' Needs at least two arguments; fewer throws IndexOutOfRangeException.
        a_args(0).Value = a_args(1).Value
        Return True
    End Function
End Class
