''' <summary>
''' Holds integer codes for percent, length units and volume-flow units as a constant and two enums.
''' </summary>
Friend Module UNITS
    Friend Const Percent As Integer = 1342

    Friend Enum Length As Integer
        mm = 1013
        inch = 1019
    End Enum

    Friend Enum VolumeFlow As Integer
        m3_sec = 1347
        m3_hour = 1349
        liter_sec = 1351
    End Enum

End Module
