''' <summary>
''' Constants of the error (flag) trend that IErrorTrend describes.
''' </summary>
Public Module MConst

    ''' <summary>
    ''' Kind of status flag shown as one Boolean row of an error trend.
    ''' </summary>
    Public Enum eFlagType
        [Error]
        Warning
        Information
    End Enum

    ''' <summary>
    ''' What the X axis of an error trend shows.
    ''' </summary>
    Public Enum eAxisMode
        TimeStamps
        SampleNumbers
    End Enum

End Module
