Imports IKS.DTM.PrivateFunctions

''' <summary>
''' Measured-values screen: the device's analysis records, read as the device trend reads them, in
''' the CMeasurementValues view alone. Same argument layout as CTrendContainer.
''' </summary>
Public Class CFFMeasurement
    Inherits CTrendContainer

    Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        MyBase.New(a_args, a_env, New IDeviceTrendControl() {New CMeasurementValues})
    End Sub

End Class
