''' <summary>
''' Every implementing class must provide all members, so adding or changing one breaks existing
''' implementations.
''' </summary>
Public Interface IDeviceTrendContainer
#Region " Do Not Delete These Functions "

    ' Following functions are used only by
    ' DiagnosisTrends Control Sequence do not
    ' change these function definitions!

#Region " Common Trend Container "
    ReadOnly Property Configuration() As CDeviceTrendStructures.SConfiguration()
    ReadOnly Property EmptySpectrum() As CDeviceTrendStructures.SEmptySpectrum
    Function GetNumericalData(ByVal a_Index As Integer) As CDeviceTrendStructures.SNumericalData
    ReadOnly Property Conversion() As CDeviceTrendStructures.SConversion
#End Region ' Common Trend Container

#Region " Signal Specific Trend Container "
    Function GetAnalogSignal(ByVal a_Index As Integer) As CDeviceTrendStructures.SAnalogSignal
    Function GetTimeStamp(ByVal a_Index As Integer) As System.DateTime
    ReadOnly Property Count() As Integer
#End Region ' Signal Specific Trend Container

#End Region ' Do Not Delete These Functions
    ''' <summary>
    ''' These members lie outside the protected region, but changing them still breaks every
    ''' implementation.
    ''' </summary>
    Sub OnControlClosed(ByVal a_Name As String)
    Property XAxisSettings() As CDeviceTrendStructures.SXAxisConfigData
    ReadOnly Property CursorPosition() As Integer
    Function GetApplicationPath() As String
End Interface
