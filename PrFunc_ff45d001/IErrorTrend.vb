''' <summary>
''' Interface for drawing boolean flag trends over time: data arrives as a whole collection through
''' DrawErrorTrends, or sample by sample through add after setTrends supplies names and flag types,
''' while ScaleChanged reports X-axis scale and value changes.
''' </summary>
Public Interface IErrorTrend

    Structure st_ErrorTrend
        Dim Type As MConst.eFlagType
        Dim Name As String
        Dim Values() As Boolean
    End Structure

    Structure st_ErrorTrendCollection
        Dim TimeStamps() As Date
        Dim ErrorTrends() As st_ErrorTrend
    End Structure

    Event ScaleChanged(ByVal a_Scale As Double, ByVal a_Value As Double)

    Sub DrawErrorTrends(ByVal a_ErrorTrendCollection As st_ErrorTrendCollection)

    Sub clear()

    Sub add(ByVal a_TimeStamp As DateTime, ByVal a_States() As Boolean)

    Sub startNewRecord()

    Sub setTrends(ByVal a_Names() As String, ByVal a_FlagTypes() As MConst.eFlagType)

    Sub setMode(ByVal a_Mode As MConst.eAxisMode)

    Property XScale() As Double

    Property XValue() As Double

End Interface
