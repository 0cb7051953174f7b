Imports KROHNE.GUI

''' <summary>
''' Holds the dictionary file names, the image folder and the code enums shared by the plug-in.
''' </summary>
Friend Class CLibTypes

    'This dictionary file will contain all the strings that will be translated.
    'It will be in the project folder and have this name but with the XML extension.
    'It will also appear in the Solution Explorer after it is added to the project.
    Friend Const DATA_MODEL_DICTIONARY_FILE_NAME As String = "DTMDataModel"
    ''' <summary>
    ''' FrameMessage loads this dictionary for every "$"-prefixed message or caption.
    ''' </summary>
    Friend Const PRIVATE_DICTIONARY_FILE_NAME As String = "PrFunc_ff45d001"

    'In order to keep track of the images for the private DTM we are going to save it inside a specific folder. 
    'For this reason we are going to use the following relative path to the photos that we need to access. 
    'We will define it in a constant and use it when setting the image in the DTM button.
    Friend Const IMAGE_FILES_DIRECTORY As String = "\Resources\PrivateImages\"

    Public Enum eMeasuringMode
        DIRECT
        PARTIAL_TBF
        TBF
    End Enum

    Friend Enum eSpectrumType
        Maximum
        Average
    End Enum

    ''' <summary>
    ''' Only 0 and 2 are named; keep the explicit values when adding members.
    ''' </summary>
    Friend Enum eSpectrumTankStatus
        Empty = 0
        [Partial] = 2
    End Enum

    Friend Enum eCorrectionType
        AbsoluteValues = 1
        ComplexValues = 2
    End Enum

    Public Enum eES_RecordingMode
        MAXI_FULL
        AVERAGE_FULL
        MAXI_PARTIAL
        AVERAGE_PARTIAL
    End Enum

    Friend Enum eAntennaType
        V96Horn
        V96WaveStick
        Horn
        WaveStick
    End Enum

    Friend Enum eAccessControlWhenImporting
        DirSensor
    End Enum

    ''' <summary>
    ''' Index 2 has no member; the data block spans indices 3 to 12.
    ''' </summary>
    Friend Enum eEMPTY_SPECTRUM
        '----------------------------------------------------
        '   The below definitions must comply with the MU
        '---------------------------------------------------------
        START_UPDATE = 0                'MITFORDWORD
        STATUS = 1
        DATA_BEGIN = 3                  'HEX DATA
        DATA_END = 12
        ''' <summary>
        ''' 12 - 3 + 1 = 10 data items.
        ''' </summary>
        DATA_COUNT = DATA_END - DATA_BEGIN + 1
        ES_COMPLETEDATA = 13            'MITFORDWORD ; DWORD ; DWORD ; DWORD ; DWORD ; DWORD ; DWORD ; DWORD ; DWORD ; DWORD ; HEX_DATA
        UPDATE_TIMEOUT = 14             'DWORD
        REPEAT_TIMEOUT = 15             'DWORD
        NUM = 16

        DATAITEM_LEN = 111
        '---------------------------------------------------------
    End Enum

    Friend Enum eANALYSIS_DATA
        '----------------------------------------------------
        '   The below definitions must comply with the MU
        '---------------------------------------------------------
        START_UPDATE = 0                'MITFORDWORD
        DATA_BEGIN = 1                  'HEX DATA
        DATA_END = 11
        ''' <summary>
        ''' 11 - 1 + 1 = 11 data items.
        ''' </summary>
        DATA_COUNT = DATA_END - DATA_BEGIN + 1
        UPDATE_TIMEOUT = 12             'DWORD
        REPEAT_TIMEOUT = 13             'DWORD
        NUM = 14
        '---------------------------------------------------------
    End Enum

    Friend Enum eMethodUpdateInfo
        StandardUpdate = 0                          'Set start update to ready to read it
        TerminateFinish = 2                         'Intermediate function performed and storage is OK - set start update to close
        TerminateCancel = 3                         'Clear start update to close
        TerminateError = 4                          'Signal error to close
    End Enum

    Friend Enum eEmptySpectrumStart
        DataToUpdate
        StartUpdateRead
        UpdateInProgress
        StartUpdateWrite                    'Set StartUpdateRead to InProgress when read command is sent - The MU returns data
    End Enum

    Friend Enum eEmptySpectrumStatus
        ''' <summary>
        ''' InProgress is -1 so it never coincides with the values 0 to 2.
        ''' </summary>
        InProgress = -1             'used as temporary control.
        Ready = 0
        Bad = 1
        Cancelled = 2
    End Enum

    Friend Enum eAnalysisDataUpdate
        DataToUpdate
        StartUpdate
        UpdateInProgress
    End Enum

    Friend Enum eEmptySpectrumAction
        UpdateStatus = 156
        Cancel = 157
        Store = 158
    End Enum

    ''' <summary>
    ''' Only LengthUnit is set; each later member counts on by one, ending at BlockingDistance = 20,
    ''' so inserting a member renumbers every one after it.
    ''' </summary>
    Friend Enum eEmptySpectrumSetupPrms
        LengthUnit = 1
        TankStatus
        TankStatusTable
        RecordingMode
        RecordingModeTable
        CorrectionType
        CorrectionTypeTable
        PartialDistance
        MeasuredDistance
        MeasuredDistanceUnit
        MeasuredDistanceFormat
        EmptySpectrumOnOff
        DisplayFormat
        TankHeight
        PipeOnOff
        PipeHeight
        PipeDiameter
        AntennaType
        AntennaExtension
        BlockingDistance
    End Enum

End Class
