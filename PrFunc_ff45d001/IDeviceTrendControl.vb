''' <summary>
''' Interface for a trend view hosted in a container: SetTrendContainer hands in the container, the
''' control exposes its names, caption and a configuration UserControl, and raises ScaleChanged with
''' X-axis settings.
''' </summary>
Public Interface IDeviceTrendControl


    Event ScaleChanged(ByVal a_ScaleInfo As CDeviceTrendStructures.SXAxisConfigData)

    ReadOnly Property ControlName() As String

    ReadOnly Property Caption() As String

    ReadOnly Property MenuEntry() As String

    ReadOnly Property ConfigControl() As System.Windows.Forms.UserControl

    Sub SetTrendContainer(ByVal a_Container As IDeviceTrendContainer)

    Sub UpdateControl()

    Sub Close()

    Sub SetLanguage(ByVal a_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator)

    Sub UpdateControlSettings()

End Interface
