''' <summary>
''' Shows the newest measurement of a tank device as five chart bars with translated labels: level,
''' distance, volume, ullage and reflection. The host supplies texts through SetLanguage and data
''' through SetTrendContainer, and UpdateControl then reads the last sample, the last configuration
''' entry and the conversion table from that container. Each raw value is formatted for its label in
''' the configured display unit by the Get...ValueString helpers. The Get...ValueIn... helpers bring
''' the tank limits into millimeters or liters so each value can be scaled to a percent of its
''' range. Bars are never drawn below MIN_VALUE, so small or empty readings still show.
''' </summary>
Public Class CMeasurementValues
    Inherits System.Windows.Forms.UserControl
    Implements IDeviceTrendControl


    ''' <summary>
    ''' Unit code handled alongside the numeric codes in the conversion helpers; it is scaled by
    ''' 0.001 toward meters and by 1000 toward millimeters or liters.
    ''' </summary>
    Const METER_UNIT_CODE As Integer = &H3F2 'M
    ''' <summary>
    ''' Lowest percentage written to any bar; anything smaller, including negative or NaN results,
    ''' is replaced by this value.
    ''' </summary>
    Const MIN_VALUE As Double = 0.2



    ''' <summary>
    ''' Set only in SetLanguage and returned by both Caption and MenuEntry, so it stays Nothing
    ''' until a translator has been applied.
    ''' </summary>
    Private m_Caption As String
    Private m_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator
    Private m_TrendContainer As IDeviceTrendContainer

    ''' <summary>
    ''' These label templates contain a "{$VALUE}" placeholder that UpdateControl replaces with the
    ''' bracketed formatted value; they must be loaded before UpdateControl runs, or Replace is
    ''' called on Nothing.
    ''' </summary>
    Private m_LevelTranslation As String
    Private m_DistanceTranslation As String
    Private m_VolumeTranslation As String
    Private m_UllageTranslation As String
    Private m_ReflectionTranslation As String

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run first because MyInitialize works on the chart it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyInitialize()
    End Sub

#End Region

    Const MY_NAME As String = "MeasurementValues"


#Region " GUI Initialization "

    ''' <summary>
    ''' The header is switched on because UpdateControl writes the sample timestamp into it.
    ''' </summary>
    Private Sub MyInitialize()
        Me.C1Chart1.Header.Visible = True
    End Sub

#End Region


#Region " Private Helper Functions "

    ''' <summary>
    ''' Takes a length in millimeters (the mm case prints it unchanged) and returns it scaled and
    ''' suffixed for the requested display format; an unknown format returns an empty string.
    ''' </summary>
    Private Function GetLengthValueString(ByVal a_value As Double, ByVal a_OutputFormat As Integer) As String
        Dim _result As String = ""
        Select Case a_OutputFormat
            Case CDeviceTrendStructures.LengthFormat.l_m
                _result = (a_value * 0.001).ToString("0.###;-0.###;0.###") + " m"
            Case CDeviceTrendStructures.LengthFormat.l_cm
                _result = (a_value * 0.1).ToString("0.#;-0.#;0.#") + " cm"
            Case CDeviceTrendStructures.LengthFormat.l_mm
                _result = (a_value).ToString("0;-0;0") + " mm"
            Case CDeviceTrendStructures.LengthFormat.l_in
                _result = (a_value * (1.0 / 25.4)).ToString("0.#;-0.#;0.#") + " inch"
            Case CDeviceTrendStructures.LengthFormat.l_ft
                _result = (a_value * (1.0 / 304.8)).ToString("0.##;-0.##;0.##") + " ft"

            ' Splits the inch total into whole feet, whole inches and truncated sixteenths, e.g.
            ' 1000 mm gives 39.37 in, Mod 12 leaves 3.37 in, so 36 in = 3 ft, 3 in, and 0.37*16 =
            ' 5.92 truncates to 5, giving "3' 3'' 5/16''".
            Case CDeviceTrendStructures.LengthFormat.l_ft_2_in
                Dim _inchValue1 As Double = a_value * (1.0 / 25.4)
                Dim _inchValueFloor As Double = _inchValue1 Mod 12.0
                Dim _Decimals As Double = _inchValueFloor Mod 1.0
                Dim _inchValueOver1_16 As Double = (_Decimals * 16.0) Mod 1.0
                Dim _ftValue As Double = (_inchValue1 - _inchValueFloor) / 12.0
                Dim _inchValue As Double = _inchValueFloor - _Decimals
                Dim _inchValue_1_16 As Double = (_Decimals * 16.0) - _inchValueOver1_16
                _result = _ftValue.ToString("0;0;0") & "' " _
                & _inchValue.ToString("0;0;0") & "'' " _
                & _inchValue_1_16.ToString("0;0;0") & "/16''"

            ' Same split as the previous case but in thirty-seconds; 1000 mm gives 0.37*32 =
            ' 11.86, truncated to 11, so "3' 3'' 11/32''".
            Case CDeviceTrendStructures.LengthFormat.l_ft_2_in2
                Dim _inchValue2 As Double = a_value * (1.0 / 25.4)
                Dim _inchValueFloor As Double = _inchValue2 Mod 12.0
                Dim _Decimals As Double = _inchValueFloor Mod 1.0
                Dim _inchValueOver1_32 As Double = (_Decimals * 32.0) Mod 1.0
                Dim _ftValue As Double = (_inchValue2 - _inchValueFloor) / 12.0
                Dim _inchValue As Double = _inchValueFloor - _Decimals
                Dim _inchValue_1_32 As Double = (_Decimals * 32.0) - _inchValueOver1_32
                _result = _ftValue.ToString("0;0;0") & "' " _
                & _inchValue.ToString("0;0;0") & "'' " _
                & _inchValue_1_32.ToString("0;0;0") & "/32''"

        End Select

        Return _result

    End Function

    ''' <summary>
    ''' Takes a value in liters, or in the base unit the tank uses for mass or length (the l, kg and
    ''' mm cases print it unchanged), and scales and suffixes it for the display format; unknown
    ''' formats return an empty string.
    ''' </summary>
    Private Function GetVolumeValueString(ByVal a_value As Double, ByVal a_OutputFormat As Integer) As String
        Dim _result As String = ""
        Select Case a_OutputFormat
            ' Standard
            Case CDeviceTrendStructures.VolumeFormat.v_m3
                _result = (a_value * 0.001).ToString("0.###;0.###;0.###") + " m3"
            Case CDeviceTrendStructures.VolumeFormat.v_l
                _result = (a_value).ToString("0;0;0") + " l"
            Case CDeviceTrendStructures.VolumeFormat.v_USgal
                _result = (a_value * 0.26417205124155846).ToString("0.###;0.###;0.###") + " US Gal"
            Case CDeviceTrendStructures.VolumeFormat.v_GBgal
                _result = (a_value * 0.21996924829908776).ToString("0.###;0.###;0.###") + " GB Gal"
            Case CDeviceTrendStructures.VolumeFormat.v_ft3
                _result = (a_value * 0.03531466671151158).ToString("0.##;0.##;0.##") + " ft3"
            Case CDeviceTrendStructures.VolumeFormat.v_bbls
                _result = (a_value * 0.006292141618489835).ToString("0.##;0.##;0.##") + " bbl"
            Case CDeviceTrendStructures.VolumeFormat.v_kg
                _result = (a_value).ToString("0;0;0") + " Kg"
            Case CDeviceTrendStructures.VolumeFormat.v_t
                _result = (a_value * 0.001).ToString("0.###;0.###;0.###") + " Ton"
            Case CDeviceTrendStructures.VolumeFormat.v_sht
                _result = (a_value * 0.0011023170704821535).ToString("0.###;0.###;0.###") + " S Ton"
            Case CDeviceTrendStructures.VolumeFormat.v_lt
                _result = (a_value * 0.0009842065361352905).ToString("0.###;0.###;0.###") + " L Ton"
            Case CDeviceTrendStructures.VolumeFormat.v_m
                _result = (a_value * 0.001).ToString("0.###;0.###;0.###") + " m"
            Case CDeviceTrendStructures.VolumeFormat.v_cm
                _result = (a_value * 0.1).ToString("0.#;0.#;0.#") + " cm"
            Case CDeviceTrendStructures.VolumeFormat.v_mm
                _result = (a_value).ToString("0;0;0") + " mm"
            Case CDeviceTrendStructures.VolumeFormat.v_in
                _result = (a_value * 0.03937007874015748).ToString("0.#;0.#;0.#") + " in"
            Case CDeviceTrendStructures.VolumeFormat.v_ft
                _result = (a_value * 0.0032808398950131233).ToString("0.##;0.##;0.##") + " ft"
            'FlowUnits
            Case CDeviceTrendStructures.VolumeFormat.v_m3_p_h
                _result = (a_value * 0.001).ToString("0.###;0.###;0.###") + " m3/h"
            Case CDeviceTrendStructures.VolumeFormat.v_ft3_p_h
                _result = (a_value * 0.03531466671151158).ToString("0.###;0.###;0.###") + " ft3/h"
        End Select

        Return _result
    End Function

    ''' <summary>
    ''' Scales a length from a device unit code to meters; a code not listed leaves the result at
    ''' the Double default of 0.
    ''' </summary>
    Private Function GetLengthValueInMeters(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double
        Dim _result As Double
        Select Case CInt(a_unitCode)
            Case 1018
                _result = a_value * 0.3048
            Case METER_UNIT_CODE
                _result = a_value * 0.001
            Case 1019
                _result = a_value * 0.0254
            Case 1012
                _result = a_value * 0.1
            Case 1013
                _result = a_value
        End Select
        Return _result
    End Function

    ''' <summary>
    ''' Scales a volume from a device unit code to cubic meters; a code not listed returns 0.
    ''' </summary>
    Private Function GetVolumeValueInCubicMeters(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double
        Dim _result As Double
        Select Case CInt(a_unitCode)
            'Standard
            Case 1048
                _result = a_value * 0.001 * 0.003785411784
            Case 1038
                _result = a_value
            Case 1049
                _result = a_value * 0.001 * 0.00454609
            Case 1034
                _result = a_value * 0.001
            Case 1051
                _result = a_value * 0.001 * 0.15898284
            Case 1043
                _result = a_value * 0.001 * 0.02831684659
        End Select
        Return _result
    End Function

    ''' <summary>
    ''' Converts a configured length to millimeters, the unit the level and distance samples are
    ''' compared in; a code not listed returns 0.
    ''' </summary>
    Private Function GetLengthValueInMillimeters(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double
        Dim _result As Double
        Select Case CInt(a_unitCode)
            Case 1018
                _result = a_value * 304.8
            Case METER_UNIT_CODE
                _result = a_value * 1000
            Case 1019
                _result = a_value * 25.4
            Case 1012
                _result = a_value * 10
            Case 1013
                _result = a_value * 1
        End Select
        Return _result
    End Function

    ''' <summary>
    ''' Converts the last point of the conversion table to liters so the volume and ullage bars have
    ''' a full-scale value; the length codes reuse the millimeter factors, so a table kept in
    ''' lengths yields millimeters. An unlisted code returns 0, which makes the percentage division
    ''' in UpdateControl divide by zero.
    ''' </summary>
    Private Function GetVolumeValueInLiter(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double
        Dim _result As Double
        Select Case CInt(a_unitCode)
            'Standard
            Case 1048
                _result = a_value * 3.785411784
            Case 1038
                _result = a_value * 1.0
            Case 1049
                _result = a_value * 4.54609
            Case 1034
                _result = a_value * 1000
            Case 1051
                _result = a_value * 158.98284
            Case 1043
                _result = a_value * 28.3168466
                'Laengen
            Case 1018
                _result = a_value * 304.8
            Case METER_UNIT_CODE
                _result = a_value * 1000
            Case 1019
                _result = a_value * 25.4
            Case 1012
                _result = a_value * 10
            Case 1013
                _result = a_value * 1
            ' Further codes found in conversion tables, each mapped by its own factor.
            Case 1349
                _result = a_value * 1000
            Case 1358
                _result = a_value * 28.3168466
            Case 1088
                _result = a_value * 1.0
            Case 1092
                _result = a_value * 1000.0
            Case 1096
                _result = a_value * 1016.0469
            Case 1095
                _result = a_value * 907.18
        End Select
        Return _result
    End Function

#End Region


#Region " Implementation Of IDeviceTrendControl "

    Public ReadOnly Property Caption() As String Implements IDeviceTrendControl.Caption
        Get
            Return m_Caption
        End Get
    End Property

    Public Event ScaleChanged As IDeviceTrendControl.ScaleChangedEventHandler Implements IDeviceTrendControl.ScaleChanged

    ''' <summary>
    ''' Disposing the hosting parent also disposes this control as its child.
    ''' </summary>
    Public Sub Close() Implements IDeviceTrendControl.Close
        Me.Parent.Dispose()
    End Sub

    ''' <summary>
    ''' No configuration panel is offered.
    ''' </summary>
    Public ReadOnly Property ConfigControl() As System.Windows.Forms.UserControl Implements IDeviceTrendControl.ConfigControl
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ControlName() As String Implements IDeviceTrendControl.ControlName
        Get
            Return MY_NAME
        End Get
    End Property

    Public ReadOnly Property MenuEntry() As String Implements IDeviceTrendControl.MenuEntry
        Get
            Return m_Caption
        End Get
    End Property

    ''' <summary>
    ''' Loads all label templates and the caption, then mirrors the caption into the parent's title.
    ''' </summary>
    Public Sub SetLanguage(ByVal a_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator) Implements IDeviceTrendControl.SetLanguage
        m_Translator = a_Translator
        m_Caption = m_Translator.GetEntry("cpt_MeasuredValues")
        m_LevelTranslation = m_Translator.GetEntry("mvv_LevelValue")
        m_DistanceTranslation = m_Translator.GetEntry("mvv_DistanceValue")
        m_VolumeTranslation = m_Translator.GetEntry("mvv_VolumeValue")
        m_UllageTranslation = m_Translator.GetEntry("mvv_UllageValue")
        m_ReflectionTranslation = m_Translator.GetEntry("mvv_Reflection")
        If Not Me.Parent Is Nothing Then
            Me.Parent.Text = m_Caption
        End If

        ' Only redraws once a container is set, because UpdateControl reads its Count and throws
        ' without one.
        If Not m_TrendContainer Is Nothing Then
            UpdateControl()


        End If
    End Sub

    ''' <summary>
    ''' Must be called before UpdateControl; the container is only stored, and the next update reads
    ''' its data.
    ''' </summary>
    Public Sub SetTrendContainer(ByVal a_Container As IDeviceTrendContainer) Implements IDeviceTrendControl.SetTrendContainer
        m_TrendContainer = a_Container
    End Sub

    ''' <summary>
    ''' Fills the five labels and the five Y points of series 0 from the newest sample. Label and
    ''' point indices 0 to 4 must exist on the chart in this order: level, distance, volume, ullage,
    ''' reflection.
    ''' </summary>
    Public Sub UpdateControl() Implements IDeviceTrendControl.UpdateControl
        Dim _percentValue As Double

        ' Defaults used when the container holds no samples: every value is 0 against nonzero
        ' maxima, so each bar falls to MIN_VALUE.
        Dim _level As Double = 0.0
        Dim _FullmeasureDistance As Double = 0.0
        Dim _levelMaxMillimeter As Double = 10.0
        Dim _displayLevelLengthFormat As Integer = 0

        Dim _distance As Double = 0.0
        Dim _DistanceMaxMillimeter As Double = 10.0
        Dim _DistanceMinMillimeter As Double = 0.0
        Dim _displayDistanceLengthFormat As Integer = 0

        Dim _volume As Double = 00.0
        Dim _MinTankVolumeLiter As Double = 000.0
        Dim _MaxTankVolumeLiter As Double = 100.0

        Dim _displayVolumeFormat As Integer = 0

        Dim _ullage As Double = 00.0
        Dim _MinTankVolumeLiter2 As Double = 00.0
        Dim _MaxTankVolumeLiter2 As Double = 100.0
        Dim _displayVolumeFormat2 As Integer = 0

        Dim _reflection As Double = 00.0

        ' Only the last sample, the last configuration entry and the current conversion table are
        ' used; earlier history is ignored.
        If (m_TrendContainer.Count > 0) Then
            Dim _NumData As CDeviceTrendStructures.SNumericalData = m_TrendContainer.GetNumericalData(m_TrendContainer.Count - 1)
            Dim _Config As CDeviceTrendStructures.SConfiguration = m_TrendContainer.Configuration(m_TrendContainer.Configuration.Length - 1)
            Dim _Conversion As CDeviceTrendStructures.SConversion = m_TrendContainer.Conversion

            Dim _MaxVolume As Double
            ' A table needs at least two points to have a usable top volume; otherwise the maximum
            ' is 0.
            If (_Conversion.PointsNum > 1) Then
                _MaxVolume = _Conversion.Volume(_Conversion.PointsNum - 1)
            Else
                _MaxVolume = 0.0
            End If

            Me.C1Chart1.Header.Text() = Convert.ToString(m_TrendContainer.GetTimeStamp(m_TrendContainer.Count - 1))

            _level = _NumData.valLevel
            _FullmeasureDistance = 0.0

            ' Level is measured from the bottom, so it is scaled against the full tank height in
            ' millimeters.
            _levelMaxMillimeter = GetLengthValueInMillimeters(_Config.TankHeight, _Config.LengthUnit)
            _displayLevelLengthFormat = _Config.DisplayLengthUnit
            _distance = _NumData.valDistance
            ' Distance is scaled over the span from the blocking distance to the tank height, e.g.
            ' blocking 300 mm and height 5000 mm put a distance of 2650 mm at 2350*100/4700 = 50%.
            _DistanceMinMillimeter = GetLengthValueInMillimeters(_Config.BlockingDistance, _Config.LengthUnit)
            _DistanceMaxMillimeter = GetLengthValueInMillimeters(_Config.TankHeight, _Config.LengthUnit)
            _displayDistanceLengthFormat = _Config.DisplayLengthUnit
            _volume = _NumData.valVolume
            _MinTankVolumeLiter = 0.0
            ' Volume and ullage share the same 0..maximum range taken from the conversion table.
            _MaxTankVolumeLiter = GetVolumeValueInLiter(_MaxVolume, _Config.ConversionUnit)
            _displayVolumeFormat = _Config.DisplayVolumeUnit
            _ullage = _NumData.valUllage
            _MinTankVolumeLiter2 = 0.0
            _MaxTankVolumeLiter2 = GetVolumeValueInLiter(_MaxVolume, _Config.ConversionUnit)
            _displayVolumeFormat2 = _Config.DisplayVolumeUnit
            _reflection = _NumData.valReflection

        End If
        Me.C1Chart1.ChartLabels.LabelsCollection(0).Text = m_LevelTranslation.Replace("{$VALUE}", "[" + GetLengthValueString(_level, _displayLevelLengthFormat) + "]")

        ' The offset is always 0, so this is level*100/height, e.g. a 1250 mm level in a 5000 mm
        ' tank gives 25%.
        _percentValue = (_level - _FullmeasureDistance) * 100 / (_levelMaxMillimeter - _FullmeasureDistance)
        If _percentValue >= MIN_VALUE Then
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(0) = _percentValue
        Else
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(0) = MIN_VALUE
        End If


        Me.C1Chart1.ChartLabels.LabelsCollection(1).Text = m_DistanceTranslation.Replace("{$VALUE}", "[" + GetLengthValueString(_distance, _displayDistanceLengthFormat) + "]")

        _percentValue = (_distance - _DistanceMinMillimeter) * 100 / (_DistanceMaxMillimeter - _DistanceMinMillimeter)
        If _percentValue >= MIN_VALUE Then
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(1) = _percentValue
        Else
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(1) = MIN_VALUE
        End If


        Me.C1Chart1.ChartLabels.LabelsCollection(2).Text = m_VolumeTranslation.Replace("{$VALUE}", "[" + GetVolumeValueString(_volume, _displayVolumeFormat) + "]")

        ' For example, a table top of 20000 liters and a volume of 5000 gives 25%.
        _percentValue = (_volume - _MinTankVolumeLiter) * 100 / (_MaxTankVolumeLiter - _MinTankVolumeLiter)
        If _percentValue >= MIN_VALUE Then
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(2) = _percentValue
        Else
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(2) = MIN_VALUE
        End If


        Me.C1Chart1.ChartLabels.LabelsCollection(3).Text = m_UllageTranslation.Replace("{$VALUE}", "[" + GetVolumeValueString(_ullage, _displayVolumeFormat2) + "]")

        _percentValue = (_ullage - _MinTankVolumeLiter2) * 100 / (_MaxTankVolumeLiter2 - _MinTankVolumeLiter2)
        If _percentValue >= MIN_VALUE Then
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(3) = _percentValue
        Else
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(3) = MIN_VALUE
        End If

        ' Reflection is printed as a percentage directly, without any unit conversion.
        Me.C1Chart1.ChartLabels.LabelsCollection(4).Text = m_ReflectionTranslation.Replace("{$VALUE}", "[" + _reflection.ToString("0.###;0.###;0.###") + " %]")

        ' The reflection value is used as the bar height as it stands, with no range scaling.
        _percentValue = _reflection
        If _percentValue >= MIN_VALUE Then
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(4) = _percentValue
        Else
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(4) = MIN_VALUE
        End If

    End Sub

    ''' <summary>
    ''' Nothing to refresh here; all display state is rebuilt in UpdateControl.
    ''' </summary>
    Public Sub UpdateControlSettings() Implements IDeviceTrendControl.UpdateControlSettings
    End Sub

#End Region

End Class
