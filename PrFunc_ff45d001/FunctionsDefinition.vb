''' <summary>
''' Argument indexes of the conversion setup method. 0 to 11 are the table header, the table
''' points follow at 12 to 71 and arguments 105 to 119 are converted with the level unit, so the
''' own arguments of the method lie between them. A combo takes its value list from the table
''' named by the next argument, so TankType is followed by the name of its table (73).
''' </summary>
Friend Class FunctionsDefinition

    Friend Enum eFunctionArgument
        LengthUnit = 0
        DisplayLevelFormat = 3
        VolumeUnit = 4
        DisplayVolumeFormat = 7
        TableSize = 8
        TankHeightShape = 11
        TankType = 72
        ErrorCode = 74
        ' Flow page
        H_Zu = 75
        H_Ab = 76
        L_Durchfluss = 77
        B_Tank = 78
        H_TankFill = 79
        H_LowerTankRound = 80
        D_TankFill = 81
        D_ZeroReference = 82
        ' Tank page
        a_h_ = 83
        a_b_ = 84
        m_a = 85
        m_b = 86
        a_a = 87
        b_a = 88
        m_h_ = 89
        m_m = 90
    End Enum

End Class
