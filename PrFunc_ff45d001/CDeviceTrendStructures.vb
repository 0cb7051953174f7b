' Plain data containers with no behavior of their own, grouped under one class: a numerical
' measurement record, analog signal and spectrum buffers, device configuration, X-axis display
' settings, device identity strings, an empty-spectrum record, a level-to-volume conversion table,
' and integer codes for display units. Because these are Structures, assignment copies their
' fields. Array fields inside them copy only the reference, so two copies share one buffer. Arrays
' and Strings are Nothing in a default instance and must be assigned before use.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Public Class CDeviceTrendStructures
    ''' <summary>
    ''' One measurement record holds scaled values as Single, status bytes, UInteger time stamps,
    ''' and raw sensor diagnostics as UShort amplitude/index pairs, each within 0 to 65535.
    ''' </summary>
    Public Structure SNumericalData
        Public valLevel As Single
        Public valDistance As Single
        Public valReflection As Single
        Public valVolume As Single
        Public valUllage As Single
        Public valCurrent As Single
        Public valPercentage As Single
        Public HardwareStatus As Byte
        Public VoltageStatus As Byte
        Public PeakErrorStatus As Byte
        Public MeasureStatus As Byte
        Public AdditionalWarningStatus As Byte
        Public InfoStatus As Byte
        Public TimeStamp As UInteger
        Public MeasurementAvailableFlag As Byte
        Public ConfigurationLockedFlag As Byte
        Public OperationRequestStatus As Byte
        Public valDistanceRaw As Single
        Public valReflectionRaw As Single
        Public usSensorStatus As UShort
        Public usActualGain As UShort
        Public usThresholdUp As UShort
        Public usThresholdBottom As UShort
        Public usThresholdTBF As UShort
        Public usMaxiPeakAmplitude As UShort
        Public usMaxiPeakIndex As UShort
        Public usCorrectedPeakAmplitude As UShort
        Public usCorrectedPeakIndex As UShort
        Public usTbfMaxiPeakAmplitude As UShort
        Public usTbfMaxiPeakIndex As UShort
        Public usTbfCorrectedPeakAmplitude As UShort
        Public usTbfCorrectedPeakIndex As UShort
        Public usTbfComputedPeakAmplitude As UShort
        Public usTbfComputedPeakIndex As UShort
        ''' <summary>
        ''' The six peaks are separate numbered field pairs rather than an array, so changing the
        ''' peak count means adding or removing fields here.
        ''' </summary>
        Public usPeak_1_Amplitude As UShort
        Public usPeak_1_Index As UShort
        Public usPeak_2_Amplitude As UShort
        Public usPeak_2_Index As UShort
        Public usPeak_3_Amplitude As UShort
        Public usPeak_3_Index As UShort
        Public usPeak_4_Amplitude As UShort
        Public usPeak_4_Index As UShort
        Public usPeak_5_Amplitude As UShort
        Public usPeak_5_Index As UShort
        Public usPeak_6_Amplitude As UShort
        Public usPeak_6_Index As UShort
        ''' <summary>
        ''' Each window is a start/end index pair, and nothing here keeps the start at or below the
        ''' end.
        ''' </summary>
        Public usSearchWindowStartIndex As UShort
        Public usSearchWindowEndIndex As UShort
        Public usPlausibleWindowStartIndex As UShort
        Public usPlausibleWindowEndIndex As UShort
        Public usTankBottomAreaStartIndex As UShort
        Public usTankBottomAreaEndIndex As UShort
        Public usTBFPlausWinStartIndex As UShort
        Public usTBFPlausWinEndIndex As UShort
        Public usGoodSpectraPercent As UShort
        Public usTBFGoodSpectraPercent As UShort
        Public fSNR As Single
        Public fSpectraLinesScale As Single
        Public TimeStampLastSuccessfulMeasure As UInteger
        Public OperationStatusSensor As UShort
    End Structure

    ''' <summary>
    ''' The three signal arrays are Nothing until assigned, and their lengths are not recorded
    ''' elsewhere in the structure.
    ''' </summary>
    Public Structure SAnalogSignal
        Public nDftVal As Single
        Public spcOot As Integer
        Public sigField() As Byte
        Public sigOscilloscope() As Byte
        Public sigSnapshot() As Byte
    End Structure

    ''' <summary>
    ''' Mixes Byte flags, UShort codes and Single physical values; Tag is Nothing in a default
    ''' instance.
    ''' </summary>
    Public Structure SConfiguration
        Public Tag As String
        Public LengthUnit As UShort
        Public ConversionUnit As UShort
        Public DisplayLanguage As Byte
        Public DisplayLengthUnit As Byte
        Public DisplayVolumeUnit As Byte
        Public OutputFct As Byte
        Public OutputRange As Byte 'Device dependent (Only in smart transmitter)
        Public OutputErrorDelay As Byte 'Device dependent (Clear if smart transmitter)
        Public MeasuringMode As Byte 'Device dependent (Receive and transmit if smart transmitter)
        Public TankType As Byte 'Device dependent (Only in smart transmitter)
        Public AntennaType As Byte 'Device dependent (Only in smart transmitter)
        Public PipeEnable As Byte
        Public OverfillDetectionEnable As Byte
        Public MultipleReflectionEnable As Byte
        Public EmptySpectrumEnable As Byte 'Device dependent (Fixed value in receiver) send spectrum clear in receiver
        Public PeakLostAlarm As Byte
        Public TemperatureAlarm As Byte 'Device dependent (Only in smart transmitter)
        Public OverfillAlarm As Byte
        Public MiniAmplitudeRequired As Byte
        Public MaxiAmplitudeRequired As Byte
        ''' <summary>
        ''' Unlike the two amplitude limits above it, this limit is a UShort, so it can exceed 255.
        ''' </summary>
        Public MiniPeakRequired As UShort
        Public TankHeight As Single
        Public TimeConstant As Single
        Public CurrentScale_Max As Single
        Public CurrentScale_Min As Single
        Public AntennaExtension As UShort
        Public DistancePiece As UShort
        Public BlockingDistance As Single
        Public PipeDiameter As Single
        Public PipeHeight As Single
        Public TracingVelocity As Single
        Public EpsilonRProduct As Single
        Public CorrectionOffset As Single
        Public CorrectionFactor As Single
        Public OverfillDetectionThreshold As Single
        Public MiniPlausibleWindow As Single
        Public MiniSweepFrequency As Single
        Public MaxiSweepFrequency As Single
        Public MaxiTankHeight As Single
        Public MiniStillwell As Single
        Public MaxiStillwell As Single
    End Structure

    ''' <summary>
    ''' HMI specific
    ''' Holds the value of X axis configutation
    ''' </summary>
    Public Structure SXAxisConfigData
        ''' <summary>
        ''' Scale and position are Double, while the device values in the other structures are
        ''' Single.
        ''' </summary>
        Public XScale As Double
        Public XPos As Double
        Public ShowTimeStamps As Boolean
        Public ShowLengthValues As Boolean
        Public ShowShapes As Boolean
    End Structure

    Public Structure SDeviceID
        Public FirmwareVersionConverter As String
        Public FirmwareVersionSensor As String
        Public FirmwareVersionHMI As String
        Public ConvertSerNum As String
    End Structure

    ''' <summary>
    ''' TotalSize, NoOfPoints and SizeOfSpectrum are stored apart from EmptySpectrumData, and
    ''' nothing here keeps them in step with the array's actual length.
    ''' </summary>
    Public Structure SEmptySpectrum
        Public TotalSize As UShort
        Public Source As Byte
        Public TypeOfEmptySpectrum As Byte
        Public Recording As Byte
        Public Gain As Byte
        Public SpectraOptions As Byte
        Public Range As Single
        Public DistanceZero As Single
        Public DistanceMax As Single
        Public NoOfPoints As UShort
        Public SizeOfSpectrum As UShort
        Public EmptySpectrumData() As Byte
    End Structure

    ''' <summary>
    ''' Has the same two UShort fields as SSpectrumLine but is a distinct type, so values of one
    ''' cannot be assigned to the other without copying field by field.
    ''' </summary>
    Public Structure SSpectraLine
        Public Index As UShort
        Public Amplitude As UShort
    End Structure

    ''' <summary>
    ''' PointsNum is a Byte, so a table counts at most 255 points; Level and Volume are separate
    ''' arrays whose lengths are not checked against it or against each other.
    ''' </summary>
    Public Structure SConversion
        Public PointsNum As Byte
        Public LengthUnit As UShort
        Public VolumeUnit As UShort
        Public Level() As Single
        Public Volume() As Single
    End Structure
    ''' <summary>
    ''' Sequential layout fixes the memory order as index then amp, two UShorts, four bytes per
    ''' line.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure SSpectrumLine
        Public index As UShort
        Public amp As UShort
    End Structure

    ''' <summary>
    ''' nLineVal is stored beside spec, but nothing here ties it to the array's length.
    ''' </summary>
    Public Structure SSpectra
        Public spcCounter As UShort
        Public nLineVal As UShort
        Public spec As SSpectrumLine()
    End Structure

    ''' <summary>
    ''' Display-unit codes of lengths (SConfiguration.DisplayLengthUnit), as the device numbers them.
    ''' </summary>
    Public Enum LengthFormat
        ''' <summary>
        ''' No explicit values, so codes run from 0 in declared order: l_m is 0, l_in is 3,
        ''' l_ft_2_in2 is 6; inserting a member renumbers every later one.
        ''' </summary>
        l_m
        l_cm
        l_mm
        l_in
        l_ft
        l_ft_2_in
        l_ft_2_in2
    End Enum

    ''' <summary>
    ''' Display-unit codes of volumes, masses, lengths and flows (SConfiguration.DisplayVolumeUnit).
    ''' </summary>
    Public Enum VolumeFormat
        ''' <summary>
        ''' Codes again count from 0: v_m3 is 0, v_kg is 6, v_m is 10, v_ft3_p_h is 16; volume,
        ''' mass, length and flow units share this one sequence.
        ''' </summary>
        v_m3
        v_l
        v_USgal
        v_GBgal
        v_ft3
        v_bbls
        v_kg
        v_t
        v_sht
        v_lt
        v_m
        v_cm
        v_mm
        v_in
        v_ft
        v_m3_p_h
        v_ft3_p_h
    End Enum

End Class
