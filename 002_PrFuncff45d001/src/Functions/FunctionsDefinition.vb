Namespace Functions

    ''' <summary>
    ''' Argument indexes of the conversion setup method. 0 to 11 are the table header, the table
    ''' points follow at 12 to 71 and arguments 105 to 119 are converted with the level unit, so the
    ''' own arguments of the method lie between them.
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
            ErrorCode = 73
            ' Flow page
            H_Zu = 74
            H_Ab = 75
            L_Durchfluss = 76
            B_Tank = 77
            H_TankFill = 78
            H_LowerTankRound = 79
            D_TankFill = 80
            D_ZeroReference = 81
            ' Tank page
            a_h_ = 82
            a_b_ = 83
            m_a = 84
            m_b = 85
            a_a = 86
            b_a = 87
            m_h_ = 88
            m_m = 89
        End Enum

    End Class

End Namespace
