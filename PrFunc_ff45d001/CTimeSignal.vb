' Draws the newest spectrum record of a trend container as a chart. It adds a threshold line, five
' alarm zones for the search, plausible, TBF, blocking and damping ranges, and two markers for the
' maximum and corrected peak positions. SetTrendContainer stores the container and calls
' UpdateControl, which fills the spectrum series, sets the scrollbar limits, then calls
' DrawChartLines and PositionLabels in that order. The Paint, PaintPlotArea and Transform handlers
' re-run PositionLabels or UpdateControl when the record count, axis maxima, chart size or
' zoom/pan change. MaxAmplitude and m_MaxYScrollValueInCurrentRecordingFile carry the zone height
' between these calls. The paint and tooltip handlers read m_TrendContainer.Count, so
' SetTrendContainer must have been called before the chart is shown.
Option Explicit On

Imports IksDtmPrivateFunctions.CRawConv
Imports TurboDataSet
Imports DtmLib
Imports CAnsiCFormatter.CAnsiCFormatter
Imports IXRIRIO.CommonTools2

''' <summary>
''' Implements IDeviceTrendControl, so the host reads the caption and menu entry and pushes the
''' language and the data container through the interface members below.
''' </summary>
Public Class CTimeSignal
    Implements IDeviceTrendControl

#Region " Window Control "


    ''' <summary>
    ''' Returned by ControlName, and used as the caption until SetLanguage replaces it with a
    ''' translated entry.
    ''' </summary>
    Private Const MY_NAME As String = "Spectrum"

    ''' <summary>
    ''' Both texts start as English defaults and are overwritten by translator entries in
    ''' SetLanguage.
    ''' </summary>
    Private m_Caption As String = MY_NAME
    Private m_MenuEntry As String = "Signal"
    ''' <summary>
    ''' Every read goes to the last record (Count - 1) and the last configuration entry, so only the
    ''' newest sample set is ever drawn.
    ''' </summary>
    Private m_TrendContainer As IDeviceTrendContainer
    Private m_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator
    Private m_RC As New CRawConv
    ''' <summary>
    ''' Set on every Transform event and consumed once by C1Chart1_PaintPlotArea, which then
    ''' rebuilds the chart through UpdateControl.
    ''' </summary>
    Private m_IsUpdateOfAlarmAreaToDo As Boolean = False
    ''' <summary>
    ''' Holds the spectrum maximum taken while the Y scrollbar scale is 1. While the user is zoomed
    ''' in, this stored value is used instead of the freshly computed maximum.
    ''' </summary>
    Private m_MaxYScrollValueInCurrentRecordingFile As Double = 0
    ''' <summary>
    ''' Sample index of the maximum peak, filled in PositionLabels and used to place the blue
    ''' marker.
    ''' </summary>
    Private m_PeakIndex As Double = 0.0R
    ''' <summary>
    ''' Corrected peak index in sample units, computed as the raw value divided by 100, for example
    ''' 12345 gives 123.45.
    ''' </summary>
    Private m_CorrectedPeakIndex As Double = 0.0R

    ''' <summary>
    ''' Shared between UpdateControl, which sets it to the series maximum, and PositionLabels, which
    ''' may replace it with the axis maximum or the stored maximum before using it as the zone
    ''' height.
    ''' </summary>
    Private MaxAmplitude As Integer
    ''' <summary>
    ''' Snapshot of the record count, plot size and axis maxima. C1Chart1_Paint compares it against
    ''' the chart to decide whether the markers must be re-placed.
    ''' </summary>
    Private m_Currentblock As Integer = 0
    Private m_CurrentWidth As Integer = 0
    Private m_CurrentHeight As Integer = 0
    Private m_CurrentYMax As Double = 0
    Private m_CurrentXMax As Double = 0


    Event ScaleChanged As IDeviceTrendControl.ScaleChangedEventHandler Implements IDeviceTrendControl.ScaleChanged

    ''' <summary>
    ''' Raised from C1Chart1_MouseMove with the pixel position and the matching data coordinates of
    ''' the spectrum group.
    ''' </summary>
    Event MouseOverChart(ByVal a_pX As Integer, ByVal a_pY As Integer, ByVal a_dX As Double, ByVal a_dY As Double)

#End Region

    ''' <summary>
    ''' English defaults for tooltip texts. SetLanguage replaces each one with the translator entry
    ''' for its key.
    ''' </summary>
    Private ttc_Level As String = "Level"
    Private ttc_Distance As String = "Distance"
    Private ttc_Conversion As String = "Conversion"
    Private ttc_UllageConversion As String = "Ullage Conversion"
    Private ttc_Reflection As String = "Reflection"
    Private ttc_4_20 As String = "4-20"
    Private ttc_4_20E22 As String = "4-20 Error 22mA"
    Private ttc_4_20E3_6 As String = "4-20 Error 3.6mA"
    Private ttc_3_8_20_5E22 As String = "3.8-20.5 Error 22mA"
    Private ttc_3_8_20_5E3_6 As String = "3.8-20.5 Error 3.6mA"
    Private ttc_Tag As String = "Tag"
    Private ttc_TankHeight As String = "Tank Height"
    Private ttc_MinimumScale As String = "Minimum Scale"
    Private ttc_MaximumScale As String = "Maximum Scale"
    Private ttsc_BlockingDistance As String = "Blocking Distance"
    Private ttsc_TimeConstant As String = "Time Constant"
    Private ttsc_TracingVelocity As String = "Tracing Velocity"
    ''' <summary>
    ''' Prefixes and headings that C1Chart1_ShowTooltip joins with Chr(10) line breaks.
    ''' </summary>
    Private tt_DeadZone As String = "-----Dead Zone-----"
    Private tt_Gain As String = "Gain = "
    Private tt_Index As String = "Index = "
    Private tt_Amplitude As String = "Amplitude = "
    Private tt_Plausible_Window As String = "------------Plausible Window------------"
    Private tt_TbfPlausibleWindow As String = "-----TBF Plausible Window-----"
    Private tt_CorrectedSpectrum As String = "---------- Corrected Spectrum ----------"
    Private tt_CorrectedLevelIndex As String = "Corrected Level Index = "
    Private tt_CorrectedDistance As String = "Corrected Distance = "
    Private tt_EmptySpecEnableFALSE As String = "Empty Spectrum Enable = FALSE "
    Private tt_EmptySpecEnableTRUE As String = "Empty Spectrum Enable = TRUE "
    Private tt_Threshold As String = "Threshold"
    Private tt_Distance As String = "Distance = "
    Private tt_CorrectedPeakPosition As String = "Corrected Peak Position"
    Private tt_MaximumPeakPosition As String = "Maximum Peak Position"

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Must follow InitializeComponent, because C1Chart1 and its axes exist only after the
        ' designer code has run.
        MyInitialize()

    End Sub

    Private Sub MyInitialize()

        Me.C1Chart1.ChartArea.AxisX.Text = "Sample Number"
        Me.C1Chart1.ChartArea.AxisY.Text = ""
        Me.C1Chart1.ChartArea.AxisY.Min = 0
        ' 65535 is the top of the UInt16 range, so any unsigned 16-bit amplitude fits without
        ' autoscaling.
        Me.C1Chart1.ChartArea.AxisY.Max = 65535
        Me.C1Chart1.ChartArea.AxisY2.Min = 0
        Me.C1Chart1.ChartArea.AxisY2.Max = 65535
        Me.C1Chart1.ChartArea.AxisX.Min = 0
        ' 0 to 511 spans the 512 sample positions of a full spectrum.
        Me.C1Chart1.ChartArea.AxisX.Max = 511
        Me.C1Chart1.ToolTip.Enabled = True
        ' Zero delays make the point tooltip appear and change immediately while the mouse moves
        ' across samples.
        Me.C1Chart1.ToolTip.InitialDelay = 0
        Me.C1Chart1.ToolTip.ReshowDelay = 0
        Me.C1Chart1.Header.Visible = True

    End Sub

    ''' <summary>
    ''' Converts each byte to a signed value and adds the DC offset. For example, byte 200 becomes
    ''' -56, and with offset 1000 the result is 944. An empty input gives ReDim(-1), which is an
    ''' empty array.
    ''' </summary>
    Private Function GetTimeSignal(ByVal a_TimeSignal() As Byte, ByVal a_Gain As Integer, ByVal a_DcOffset As UInt16) As Double()

        ' Declaration

        Dim l_XVarInt16 As Integer
        Dim l_DcOffsetValue As Integer
        Dim l_Level() As Double

        ' Runtime

        ReDim l_Level(a_TimeSignal.Length - 1)

        For l_Index As Integer = 0 To a_TimeSignal.Length - 1

            l_XVarInt16 = ConvertByteToSignedInteger(a_TimeSignal(l_Index))
            ' Parsing the string form yields the same number as widening the UInt16 directly. It
            ' is recomputed on every pass but does not change.
            l_DcOffsetValue = Integer.Parse(a_DcOffset.ToString)
            l_Level(l_Index) = l_XVarInt16 + (l_DcOffsetValue)

        Next


        Return l_Level

    End Function

    ''' <summary>
    ''' Two's-complement reading of one byte: values with bit 7 set lose 256, so 128 gives -128, 255
    ''' gives -1, and 127 stays 127.
    ''' </summary>
    Private Function ConvertByteToSignedInteger(ByVal a_Byte As Byte) As Integer


        ' Declaration

        Dim l_X As Integer

        l_X = a_Byte
        If ((a_Byte And 128) = 128) Then
            Return (l_X - 256)
        Else
            Return l_X
        End If

    End Function

    Public ReadOnly Property Caption() As String Implements IDeviceTrendControl.Caption
        Get
            Return m_Caption
        End Get
    End Property

    ''' <summary>
    ''' Nothing is released here. The chart is disposed with the control.
    ''' </summary>
    Public Sub Close() Implements IDeviceTrendControl.Close

    End Sub


    Public ReadOnly Property ConfigControl() As System.Windows.Forms.UserControl Implements IDeviceTrendControl.ConfigControl
        Get
            ' No separate settings panel is offered; the host receives Nothing.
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
            Return m_MenuEntry
        End Get
    End Property

    ''' <summary>
    ''' Stores the translator, fetches the caption, menu entry and every tooltip text by key, and
    ''' resets the axes. The X title is cleared, Y is fixed to 0–65535 with autoscaling off, the
    ''' secondary Y axis is hidden, and both markers are hidden.
    ''' </summary>
    Public Sub SetLanguage(ByVal a_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator) Implements IDeviceTrendControl.SetLanguage

        m_Translator = a_Translator
        ' Caption and menu entry are read once here, so the host must query Caption and MenuEntry
        ' after SetLanguage to see the translated texts.
        m_Caption = m_Translator.GetEntry("cpt_PowerAndCorrectedSpectrum")
        m_MenuEntry = m_Translator.GetEntry("cpt_SpectrumSignals")

        ' Axe X 

        Me.C1Chart1.ChartArea.AxisX.Text = ""

        ' Axe Y

        Me.C1Chart1.ChartArea.AxisY.Min = 0
        Me.C1Chart1.ChartArea.AxisY.Max = 65535
        Me.C1Chart1.ChartArea.AxisY.Origin = 0
        Me.C1Chart1.ChartArea.AxisX.Visible = True
        Me.C1Chart1.ChartArea.AxisY.Visible = True
        Me.C1Chart1.ChartArea.AxisX.AutoMin = True
        Me.C1Chart1.ChartArea.AxisY2.AutoMin = False
        Me.C1Chart1.ChartArea.AxisY2.Min = 0
        Me.C1Chart1.ChartArea.AxisY2.Max = 65535
        Me.C1Chart1.ChartArea.AxisY2.Origin = 0
        Me.C1Chart1.ChartArea.AxisY.AutoMin = False
        Me.C1Chart1.ChartArea.AxisY2.Visible = False
        Marker1.Visible = False
        Marker2.Visible = False

        ' Each field keeps its English default only until this point. A key the translator returns
        ' differently changes the matching tooltip line.
        ttc_Level = m_Translator.GetEntry("tt_Level")
        ttc_Distance = m_Translator.GetEntry("tt_Distance")
        ttc_Conversion = m_Translator.GetEntry("tt_Conversion")
        ttc_UllageConversion = m_Translator.GetEntry("tt_UllageConversion")
        ttc_Reflection = m_Translator.GetEntry("tt_Reflection")
        ttc_4_20 = m_Translator.GetEntry("tt_4_20")
        ttc_4_20E22 = m_Translator.GetEntry("tt_4_20E22")
        ttc_4_20E3_6 = m_Translator.GetEntry("tt_4_20E3_6")
        ttc_3_8_20_5E22 = m_Translator.GetEntry("tt_3_8_20_5E22")
        ttc_3_8_20_5E3_6 = m_Translator.GetEntry("tt_3_8_20_5E3_6")
        ttc_Tag = m_Translator.GetEntry("tt_Tag")
        ttc_TankHeight = m_Translator.GetEntry("tt_TankHeight")
        ttc_MinimumScale = m_Translator.GetEntry("tt_MinimumScale")
        ttc_MaximumScale = m_Translator.GetEntry("tt_MaximumScale")
        ttsc_BlockingDistance = m_Translator.GetEntry("tts_BlockingDistance")
        ttsc_TimeConstant = m_Translator.GetEntry("tts_TimeConstant")
        ttsc_TracingVelocity = m_Translator.GetEntry("tts_TracingVelocity")
        tt_DeadZone = m_Translator.GetEntry("tt_DeadZone")
        tt_Gain = m_Translator.GetEntry("tt_Gain")
        tt_Index = m_Translator.GetEntry("tt_Index")
        tt_Amplitude = m_Translator.GetEntry("tt_Amplitude")
        tt_Plausible_Window = m_Translator.GetEntry("tt_Plausible_Window")
        tt_TbfPlausibleWindow = m_Translator.GetEntry("tt_TbfPlausibleWindow")
        tt_CorrectedSpectrum = m_Translator.GetEntry("tt_CorrectedSpectrum")
        tt_CorrectedLevelIndex = m_Translator.GetEntry("tt_CorrectedLevelIndex")
        tt_CorrectedDistance = m_Translator.GetEntry("tt_CorrectedDistance")
        tt_EmptySpecEnableFALSE = m_Translator.GetEntry("tt_EmptySpecEnableFALSE")
        tt_EmptySpecEnableTRUE = m_Translator.GetEntry("tt_EmptySpecEnableTRUE")
        tt_Threshold = m_Translator.GetEntry("tt_Threshold")
        ' This field is read from the key "ttt_Distance", while ttc_Distance above uses
        ' "tt_Distance".
        tt_Distance = m_Translator.GetEntry("ttt_Distance")
        tt_CorrectedPeakPosition = m_Translator.GetEntry("tt_CorrectedPeakPosition")
        tt_MaximumPeakPosition = m_Translator.GetEntry("tt_MaximumPeakPosition")

    End Sub

    ''' <summary>
    ''' Storing the container triggers a full redraw at once. The argument must not be Nothing,
    ''' because UpdateControl reads its Count immediately.
    ''' </summary>
    Public Sub SetTrendContainer(ByVal a_Container As IDeviceTrendContainer) Implements IDeviceTrendControl.SetTrendContainer

        m_TrendContainer = a_Container
        UpdateControl()

    End Sub

    ''' <summary>
    ''' Rebuilds the spectrum series from the newest record, then sets the X and Y scrollbar limits,
    ''' then draws the threshold line and re-places the zones and markers. With an empty container
    ''' it only clears the spectrum series.
    ''' </summary>
    Public Sub UpdateControl() Implements IDeviceTrendControl.UpdateControl

        If m_TrendContainer.Count > 0 Then

            ' The signal, configuration and numerical data are taken from the newest entries, so
            ' the three always describe the same latest record only if the container keeps them
            ' aligned.
            Dim l_Analogsignal As CDeviceTrendStructures.SAnalogSignal = m_TrendContainer.GetAnalogSignal(m_TrendContainer.Count - 1)
            Dim l_Configuration As CDeviceTrendStructures.SConfiguration = m_TrendContainer.Configuration(m_TrendContainer.Configuration.Length - 1)
            Dim l_NumericalData As CDeviceTrendStructures.SNumericalData = m_TrendContainer.GetNumericalData(m_TrendContainer.Count - 1)

            Dim l_CurrentSpectSignals As New CSpectrumDisplay.SSpectSignals

            'Get complexe spectrum
            Dim l_sizeOfComplexSpectrum As Integer
            ' sigField holds 16-bit values as byte pairs, so 1024 bytes give 512 values. An odd
            ' trailing byte is dropped by the integer division. When sigField is Nothing the size
            ' stays 0, and ReDim(-1) creates an empty array.
            If l_Analogsignal.sigField IsNot Nothing Then l_sizeOfComplexSpectrum = l_Analogsignal.sigField.Length \ 2
            ReDim l_CurrentSpectSignals.espCmplx(l_sizeOfComplexSpectrum - 1) 'Values in range 0 - 511

            For l_Idx As Integer = 0 To l_sizeOfComplexSpectrum - 1
                ' Reads two bytes at offset 2·index in the platform's byte order. On a
                ' little-endian host, the bytes 0x10, 0x01 give 272.
                l_CurrentSpectSignals.espCmplx(l_Idx) = BitConverter.ToInt16(l_Analogsignal.sigField, l_Idx * 2)
            Next

            ' Clearing and re-adding the series makes each update replace the plot instead of
            ' appending another copy of the points.
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList.Clear()
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()

            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).FillStyle.Color1 = Color.Black
            Me.C1Chart1.ChartGroups.Group0.ShowOutline = False
            'Change symbol for each point

            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None


            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Label = "Corrected Spectrum"

            ' The header shows the record timestamp. The header is also a tooltip target that
            ' shows the configuration summary.
            Me.C1Chart1.Header.Text = Convert.ToString(m_TrendContainer.GetTimeStamp(m_TrendContainer.Count - 1))

            Dim l_Amplitude As Integer

            ' Without signal data the method stops here with an empty series. The scroll limits,
            ' threshold line, zones and markers from the previous call stay as they were.
            If l_Analogsignal.sigField Is Nothing Then Exit Sub

            Dim l_Index As Integer


            'Populate the chart

            MaxAmplitude = 0

            For l_Index = 0 To l_CurrentSpectSignals.espCmplx.Length - 1

                ' X values are the plain indices 0..n-1. The tooltip handler relies on this to map
                ' a point back to its sample index.
                Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).X.Add(l_Index)
                l_Amplitude = l_CurrentSpectSignals.espCmplx(l_Index)

                If l_Amplitude > MaxAmplitude Then
                    MaxAmplitude = l_Amplitude
                End If

                Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y.Add(l_Amplitude)

            Next

            ' Converts the tank height to a sample index: (height mm · 2 / CorrectionFactor +
            ' offset mm) / line scale. For example, 10 m (unit 1010) gives 10000 mm. With factor 1
            ' and offset 0 that becomes 20000, and with scale 50 the limit is 400. An unknown unit
            ' code gives 0 mm.
            Me.C1Chart1.ChartArea.AxisX.ScrollBar.Max = (GetLengthValueInMillimeters(l_Configuration.TankHeight, l_Configuration.LengthUnit) * 2 / l_Configuration.CorrectionFactor + GetLengthValueInMillimeters(l_Configuration.CorrectionOffset, l_Configuration.LengthUnit)) / l_NumericalData.fSpectraLinesScale
            ' Caps the limit at 512, the length of the spectrum. A positive infinity from a zero
            ' divisor is also reduced to 512.
            If (Me.C1Chart1.ChartArea.AxisX.ScrollBar.Max > 512) Then Me.C1Chart1.ChartArea.AxisX.ScrollBar.Max = 512

            Me.C1Chart1.ChartArea.AxisX.ScrollBar.Min = 0
            Me.C1Chart1.ChartArea.AxisX.AutoMajor = True

            ' Set the Y axis
            Me.C1Chart1.ChartArea.AxisY.ScrollBar.Min = 0
            ' A scale of 1 means the Y axis is not zoomed, so the new maximum is stored. While
            ' zoomed, the stored maximum is reused so the scroll range stays that of the full
            ' data.
            If Me.C1Chart1.ChartArea.AxisY.ScrollBar.Scale = 1 Then
                m_MaxYScrollValueInCurrentRecordingFile = MaxAmplitude
            Else
                MaxAmplitude = m_MaxYScrollValueInCurrentRecordingFile
            End If
            Me.C1Chart1.ChartArea.AxisY.ScrollBar.Max = MaxAmplitude
            Me.C1Chart1.ChartArea.AxisY.AutoMajor = True


            ' The secondary Y scrollbar mirrors the primary range. C1Chart1_PaintPlotArea also
            ' copies its scale.
            Me.C1Chart1.ChartArea.AxisY2.ScrollBar.Min = 0
            Me.C1Chart1.ChartArea.AxisY2.ScrollBar.Max = MaxAmplitude
            Me.C1Chart1.ChartArea.AxisY.AutoMajor = True
            Me.C1Chart1.ChartArea.AxisY.ScrollBar.Visible = True
            Me.C1Chart1.ChartArea.AxisY2.ScrollBar.Visible = True
            Me.C1Chart1.ChartArea.AxisX.ScrollBar.Visible = True

            ' The threshold line goes into Group1 before the markers are placed. PositionLabels
            ' converts data to pixels with the axis layout as it now stands.
            DrawChartLines()

            PositionLabels()


        Else
            ' With no records only the spectrum disappears. The zones, markers and threshold line
            ' remain until new data arrives.
            Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList.Clear()
        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the five alarm zones and the two peak markers from the newest numerical data. It
    ''' also runs from C1Chart1_Paint whenever the record count, an axis maximum or the plot size
    ''' changes, because the marker pixel positions depend on all of them.
    ''' </summary>
    Private Sub PositionLabels()

        If Not Me.C1Chart1 Is Nothing Then

            If Not m_TrendContainer Is Nothing Then

                If m_TrendContainer.Count > 0 Then

                    Dim l_IsConverted As Boolean

                    Dim x As Single
                    Dim y As Single
                    Dim l_Lab As C1.Win.C1Chart.Label

                    Dim l_Configuration As CDeviceTrendStructures.SConfiguration = m_TrendContainer.Configuration(m_TrendContainer.Configuration.Length - 1)

                    ' When the visible Y maximum, rounded to an integer, lies below the scrollbar
                    ' maximum, the view is zoomed in, so the zones use the visible top instead.
                    If Convert.ToInt32(Me.C1Chart1.ChartArea.AxisY.Max) < Me.C1Chart1.ChartArea.AxisY.ScrollBar.Max Then
                        MaxAmplitude = Me.C1Chart1.ChartArea.AxisY.Max
                    End If

                    ' Get Current Vessel

                    Dim l_NumericalData As CDeviceTrendStructures.SNumericalData = m_TrendContainer.GetNumericalData(m_TrendContainer.Count - 1)


                    ' draw the detection zone

                    If Me.C1Chart1.ChartArea.AxisY.ScrollBar.Scale = 1 Then
                        ' Unzoomed views use the stored file maximum, which overrides the value
                        ' set just above.
                        MaxAmplitude = m_MaxYScrollValueInCurrentRecordingFile
                    End If

                    ' Searchwindow 
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.Clear()
                    ' Zones are cleared and re-added in a fixed order: 0 search window, 1
                    ' plausible, 2 TBF, 3 blocking, 4 damping. Later lines address them by these
                    ' positions, so the order must stay.
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.AddNewZone()
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).BackColor = Color.Transparent
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).ForeColor = Color.Blue
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).LowerExtent = 0
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).Shape = C1.Win.C1Chart.AlarmZoneShapeEnum.Rectangle
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).PatternVisible = False
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).UpperExtent = MaxAmplitude
                    ' Extents are sample indices, because the X axis counts samples, not
                    ' millimetres.
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).NearExtent = Convert.ToInt32(l_NumericalData.usSearchWindowStartIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).FarExtent = Convert.ToInt32(l_NumericalData.usSearchWindowEndIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(0).Visible = True

                    'Plausible Window
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.AddNewZone()
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).BackColor = Color.Transparent
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).ForeColor = Color.Orange
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).LowerExtent = 0
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).Shape = C1.Win.C1Chart.AlarmZoneShapeEnum.Rectangle
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).PatternStyle = Drawing.Drawing2D.HatchStyle.Percent20
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).PatternVisible = True
                    ' The hatched windows reach 0.2 below the top used by the search, blocking and
                    ' damping zones.
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).UpperExtent = MaxAmplitude - 0.2
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).NearExtent = Convert.ToInt32(l_NumericalData.usPlausibleWindowStartIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).FarExtent = Convert.ToInt32(l_NumericalData.usPlausibleWindowEndIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).Visible = True
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(1).Name = "Plausible Window"

                    ' TBF plausible window
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.AddNewZone()
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).BackColor = Color.Transparent
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).ForeColor = Color.Green
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).LowerExtent = 0
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).Shape = C1.Win.C1Chart.AlarmZoneShapeEnum.Rectangle
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).PatternStyle = Drawing.Drawing2D.HatchStyle.Percent20
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).PatternVisible = True
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).UpperExtent = MaxAmplitude - 0.2
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).NearExtent = Convert.ToInt32(l_NumericalData.usTBFPlausWinStartIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).FarExtent = Convert.ToInt32(l_NumericalData.usTBFPlausWinEndIndex)

                    ' The TBF window is shown only for measuring modes 1 and 2. It is still
                    ' created in every mode so that zone indices 3 and 4 stay fixed.
                    If l_Configuration.MeasuringMode = 1 Or l_Configuration.MeasuringMode = 2 Then
                        Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).Visible = True
                    Else
                        Me.C1Chart1.ChartArea.PlotArea.AlarmZones(2).Visible = False
                    End If

                    ' blocking distance
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.AddNewZone()
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).BackColor = Color.Transparent
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).ForeColor = Color.Gray
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).LowerExtent = 0
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).Shape = C1.Win.C1Chart.AlarmZoneShapeEnum.Rectangle
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).PatternStyle = Drawing.Drawing2D.HatchStyle.BackwardDiagonal
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).PatternVisible = True
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).UpperExtent = MaxAmplitude
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).NearExtent = 0
                    ' The blocking zone covers indices from 0 up to the start of the search
                    ' window.
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).FarExtent = Convert.ToInt32(l_NumericalData.usSearchWindowStartIndex)
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(3).Visible = True

                    ' TV/GWR Damping
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones.AddNewZone()
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).BackColor = Color.Transparent
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).ForeColor = Color.Gray
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).LowerExtent = 0
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).Shape = C1.Win.C1Chart.AlarmZoneShapeEnum.Rectangle
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).PatternStyle = Drawing.Drawing2D.HatchStyle.BackwardDiagonal
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).PatternVisible = True
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).UpperExtent = MaxAmplitude
                    ' In modes 1 and 2 the damping zone begins after the TBF window; otherwise it
                    ' begins after the search window. In both cases it runs to 512, the end of the
                    ' sample range.
                    If l_Configuration.MeasuringMode = 1 Or l_Configuration.MeasuringMode = 2 Then
                        Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).NearExtent = Convert.ToInt32(l_NumericalData.usTBFPlausWinEndIndex)
                    Else
                        Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).NearExtent = Convert.ToInt32(l_NumericalData.usSearchWindowEndIndex)
                    End If

                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).FarExtent = 512
                    Me.C1Chart1.ChartArea.PlotArea.AlarmZones(4).Visible = True


                    ' Stored as Double so the same DataCoordToCoord call can also take the
                    ' fractional corrected index.
                    m_PeakIndex = Convert.ToInt32(l_NumericalData.usMaxiPeakIndex)
                    m_CorrectedPeakIndex = Convert.ToInt32(l_NumericalData.usCorrectedPeakIndex) / 100

                    Me.C1Chart1.ChartArea.Style.Border.BorderStyle = C1.Win.C1Chart.BorderStyleEnum.Solid

                    ' Labels are cleared first so repeated calls from Paint do not stack duplicate
                    ' markers.
                    Me.C1Chart1.ChartLabels.LabelsCollection.Clear()

                    Me.C1Chart1.ChartArea.Margins.Left = 0
                    Me.C1Chart1.ChartArea.Margins.Top = 0


                    'Peak Index
                    l_IsConverted = Me.C1Chart1.ChartGroups.Group0.DataCoordToCoord(m_PeakIndex, 0, x, y)
                    ' DataCoordToCoord returns False when the index lies outside the visible X
                    ' range, and then no marker is added. Only the X pixel is used; the Y result
                    ' is ignored.
                    If l_IsConverted Then
                        l_Lab = Me.C1Chart1.ChartLabels.LabelsCollection.AddNewLabel
                        l_Lab.Text = " "
                        l_Lab.Style.BackColor = Color.Blue
                        l_Lab.AttachMethod = C1.Win.C1Chart.AttachMethodEnum.Coordinate
                        l_Lab.Visible = True
                        l_Lab.AttachMethodData.X = x
                        ' Markers sit at a fixed pixel height 20 below the header, independent of
                        ' the amplitude, so they stay in place when the Y axis zooms.
                        l_Lab.AttachMethodData.Y = Me.C1Chart1.Header.Location.Y + Me.C1Chart1.Header.Size.Height + 20
                        l_Lab.Connected = False

                        l_Lab.Offset = 10
                        l_Lab.Compass = C1.Win.C1Chart.LabelCompassEnum.North
                        l_Lab.TooltipText = tt_MaximumPeakPosition
                    End If

                    'Corrected Peak Index

                    l_IsConverted = Me.C1Chart1.ChartGroups.Group0.DataCoordToCoord(m_CorrectedPeakIndex, 0, x, y)
                    If l_IsConverted Then
                        l_Lab = Me.C1Chart1.ChartLabels.LabelsCollection.AddNewLabel
                        l_Lab.Text = " "
                        l_Lab.Style.BackColor = Color.Orange
                        l_Lab.AttachMethod = C1.Win.C1Chart.AttachMethodEnum.Coordinate
                        l_Lab.Visible = True
                        l_Lab.AttachMethodData.X = x
                        ' 25 pixels instead of 20 and offset 1 instead of 10 keep the orange
                        ' marker distinguishable from the blue one when both peaks share an index.
                        l_Lab.AttachMethodData.Y = Me.C1Chart1.Header.Location.Y + Me.C1Chart1.Header.Size.Height + 25
                        l_Lab.Connected = False

                        l_Lab.Offset = 1
                        l_Lab.Compass = C1.Win.C1Chart.LabelCompassEnum.North
                        l_Lab.TooltipText = tt_CorrectedPeakPosition
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Draws the upper threshold as a flat line in Group1, separate from the spectrum. The tooltip
    ''' handler recognises it as Group1 series 0.
    ''' </summary>
    Private Sub DrawChartLines()


        If m_TrendContainer.Count > 0 Then


            Dim l_NumericalData As CDeviceTrendStructures.SNumericalData = m_TrendContainer.GetNumericalData(m_TrendContainer.Count - 1)

            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList.Clear()
            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList.AddNewSeries()
            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).LineStyle.Color = Color.Violet
            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).X.Clear()
            Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).Y.Clear()
            ' Adds 511 points, indices 0 to 510, all at the same threshold height.
            For i As Integer = 0 To 510
                Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).X.Add(i)
                Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0).Y.Add(m_RC.UInt16ToInt(l_NumericalData.usThresholdUp))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Converts a value to millimetres by unit code. An unlisted code leaves l_Result at its
    ''' default, so the function returns 0.
    ''' </summary>
    Private Function GetParameterValueInMillimeter(ByVal a_Value As Double, ByVal a_FFPAUnitCode As UInt16) As Double

        'Declaration

        Dim l_Result As Double

        Select Case Convert.ToInt32(a_FFPAUnitCode)
            Case 1010 'meter
                l_Result = a_Value * 1000.0R
            Case 1012 'centimeter
                l_Result = a_Value * 10.0R
            Case 1013 'millimeter
                l_Result = a_Value
            Case 1019 'inch
                l_Result = a_Value / 0.0254
            Case 1018 'feet
                l_Result = a_Value / 0.3048
            Case Else
                '*** This case should be never reached!
        End Select

        Return l_Result

    End Function

    Public Sub UpdateControlSettings() Implements IDeviceTrendControl.UpdateControlSettings
        '#PR#7532 : Nothing to do
    End Sub

    ''' <summary>
    ''' A configuration change needs a full rebuild, because the scroll limits and zones depend on
    ''' the configuration.
    ''' </summary>
    Private Sub ConfigurationChanged()

        UpdateControl()

    End Sub

    ''' <summary>
    ''' Multiplies by the millimetre factor of the unit code, so 2.5 ft (1018) gives 762 mm. An
    ''' unlisted code returns 0, which makes the dependent scroll limits and distances collapse
    ''' toward the offset terms.
    ''' </summary>
    Private Function GetLengthValueInMillimeters(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double

        Dim l_result As Double

        Select Case Convert.ToInt32(a_unitCode)
            Case 1018 'feet
                l_result = a_value * 304.8
            Case 1010 'meter
                l_result = a_value * 1000
            Case 1019 ' inch
                l_result = a_value * 25.4
            Case 1012 'centimeter
                l_result = a_value * 10
            Case 1013 ' millimeter
                l_result = a_value * 1
        End Select

        Return l_result

    End Function

    ''' <summary>
    ''' Multiplies by a per-code factor, so 2 US gallons (1048) give 7.570823568. An unlisted code
    ''' returns 0.
    ''' </summary>
    Private Function GetVolumeValueInLiter(ByVal a_value As Double, ByVal a_unitCode As UInt16) As Double

        Dim l_result As Double

        Select Case Convert.ToInt32(a_unitCode)
            Case 1048 'gallons us
                l_result = a_value * 3.785411784
            Case 1038 'cubic decimeters
                l_result = a_value * 1
            Case 1049 'gallons imp (uk)
                l_result = a_value * 4.54609
            Case 1034 ' cubic meters
                l_result = a_value * 1000
            Case 1051 'barrels us oil
                l_result = a_value * 158.98284
            Case 1043 'cubic feet
                l_result = a_value * 28.3168466
            Case 1018 'feet
                l_result = a_value * 304.8
            Case 1010 'meter
                l_result = a_value * 1000
            Case 1019 ' inch
                l_result = a_value * 25.4
            Case 1012 'centimeter
                l_result = a_value * 10
            Case 1013 ' millimeter
                l_result = a_value * 1
            Case 1349 ' % - unit Level
                l_result = a_value * 1000
            Case 1358 ' litre
                l_result = a_value * 28.3168466
            Case 1088 ' hectolitres
                l_result = a_value * 1
            Case 1092 'cubic meters
                l_result = a_value * 1000
            Case 1096 ' long tons
                l_result = a_value * 1016.0469
            Case 1095 ' short tons
                l_result = a_value * 907.18
        End Select

        Return l_result

    End Function


    ''' <summary>
    ''' Sets the tooltip by identifying the sender. For the spectrum series it shows gain, index,
    ''' amplitude and a distance computed for the hovered sample. For the header it shows a
    ''' configuration summary, and for the threshold series a single label.
    ''' </summary>
    Private Sub C1Chart1_ShowTooltip(ByVal sender As System.Object, ByVal e As C1.Win.C1Chart.ShowTooltipEventArgs) Handles C1Chart1.ShowTooltip

        ' List of formats use by the simulator.

        Dim l_format_1_3 As String = "%5.1lf"
        Dim l_format_1_4 As String
        Dim l_format_INT As String = "%5.0lf"
        l_format_1_4 = "%5.2lf"

        Dim l_MouseIndex As Integer
        Dim l_Amplitude As Integer

        ' Runs only when the container has records, because the newest numerical data and
        ' configuration are read unconditionally.
        If m_TrendContainer.Count > 0 Then

            Dim l_NumericalData As CDeviceTrendStructures.SNumericalData = m_TrendContainer.GetNumericalData(m_TrendContainer.Count - 1)
            Dim l_Configuration As CDeviceTrendStructures.SConfiguration = m_TrendContainer.Configuration(m_TrendContainer.Configuration.Length - 1)

            If sender.Equals(Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0)) Then

                ' Since X values equal their positions, IndexOf(PointIndex) normally returns the
                ' point index itself. It gives -1 if the value is absent.
                l_MouseIndex = Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).X.IndexOf(e.PointIndex)
                l_Amplitude = Convert.ToInt16(Me.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(l_MouseIndex))


                'Localize Mouse position

                With Me.C1Chart1.ChartGroups.Group0


                    Dim l_ZeroRefLevelDistance As Double = 0.0R
                    Dim l_LevelCorrectionFactor As Double
                    Dim l_Distance As Double = 0.0R

                    Dim l_IsInMittelwertBereich As Boolean = False
                    Dim l_WavelengthInAir As Double = 0.031557100842105265
                    Dim l_antRadLa As Double
                    Dim l_dk As Double
                    Dim l_DistancePipeCorrFac As Double

                    'Index Based - SW0000020_V100
                    l_ZeroRefLevelDistance = GetLengthValueInMillimeters(l_Configuration.CorrectionOffset, l_Configuration.LengthUnit)
                    l_dk = GetLengthValueInMillimeters(l_Configuration.PipeDiameter, l_Configuration.LengthUnit)
                    l_LevelCorrectionFactor = l_Configuration.CorrectionFactor
                    If Convert.ToDouble(l_Configuration.AntennaExtension) > 0 Then

                        If l_Configuration.AntennaType = 1 Then
                            ' Antenna type 1 adds (√2.2 − 1) ≈ 0.483 times the extension.
                            l_antRadLa = Math.Sqrt(2.2) - 1
                            l_ZeroRefLevelDistance += l_antRadLa * Convert.ToDouble(l_Configuration.AntennaExtension)
                        Else
                            ' For other antenna types r = l_WavelengthInAir / 0.0374 ≈ 0.844.
                            ' Because r < 1, the factor 1/√(1 − r²) ≈ 1.863 applies, and 0.863
                            ' times the extension is added.
                            l_antRadLa = (l_WavelengthInAir / 0.0374)
                            If (l_antRadLa < 1) Then

                                l_antRadLa = 1 / Math.Sqrt(1 - (l_antRadLa * l_antRadLa))

                                l_ZeroRefLevelDistance += (l_antRadLa - 1) * Convert.ToDouble(l_Configuration.AntennaExtension)

                            End If
                        End If
                    End If
                    If (Convert.ToDouble(l_Configuration.DistancePiece) > 0) Then
                        l_antRadLa = (l_WavelengthInAir / 0.0374)
                        If (l_antRadLa < 1) Then
                            ' The distance piece uses the same factor, about 1.863, but adds the
                            ' full factor times its length rather than the factor minus 1.
                            l_antRadLa = 1 / Math.Sqrt(1 - (l_antRadLa * l_antRadLa))

                            l_ZeroRefLevelDistance += l_antRadLa * Convert.ToDouble(l_Configuration.DistancePiece)
                        End If
                    End If
                    'Index Based - SW0000113_v100
                    If ((l_Configuration.PipeEnable = 1) AndAlso (l_dk > 0)) Then
                        ' The pipe correction uses f = wavelength·1000 / (1.7·diameter mm) and
                        ' applies only when f < 1. For a 50 mm pipe, f ≈ 0.371, and √(1 − f²) ≈
                        ' 0.928 multiplies the correction factor.
                        l_DistancePipeCorrFac = (l_WavelengthInAir * 1000 / (1.7 * l_dk))
                        If (l_DistancePipeCorrFac < 1) Then
                            l_DistancePipeCorrFac = Math.Sqrt(1 - l_DistancePipeCorrFac * l_DistancePipeCorrFac)
                            l_LevelCorrectionFactor = l_LevelCorrectionFactor * l_DistancePipeCorrFac
                        End If
                    End If

                    ' Distance = (index · line scale − zero reference) · correction factor. For
                    ' example, index 200 with scale 50 gives 10000. Minus a 200 mm reference and
                    ' times factor 1, that is 9800 mm.
                    l_Distance = (l_MouseIndex * l_NumericalData.fSpectraLinesScale - l_ZeroRefLevelDistance) * l_LevelCorrectionFactor

                    ' Dead zone tooltip
                    If l_MouseIndex <= Convert.ToInt32(l_NumericalData.usSearchWindowStartIndex) Then
                        e.TooltipText = tt_DeadZone & Chr(10) & tt_Gain & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_NumericalData.usActualGain) & Chr(10) & tt_Index & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_MouseIndex) & Chr(10) & tt_Amplitude & l_Amplitude.ToString
                        l_IsInMittelwertBereich = True
                    End If


                    ' Mode 2 never shows the plausible window text. It also gives the corrected
                    ' index as the raw value divided by 100, along with the device's own corrected
                    ' distance.
                    If l_Configuration.MeasuringMode <> 2 AndAlso l_MouseIndex >= Convert.ToInt32(l_NumericalData.usPlausibleWindowStartIndex) AndAlso l_MouseIndex <= Convert.ToInt32(l_NumericalData.usPlausibleWindowEndIndex) Then
                        e.TooltipText = tt_Plausible_Window & Chr(10) & tt_Gain & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_NumericalData.usActualGain) & Chr(10) & tt_Index & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_MouseIndex) & Chr(10) & tt_Amplitude & l_Amplitude.ToString & Chr(10) & tt_Distance & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Distance) & " mm" & Chr(10) & "-------------------------------------------- " & Chr(10) & tt_CorrectedLevelIndex & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_4 & "}", Convert.ToDouble(l_NumericalData.usCorrectedPeakIndex) / 100) & Chr(10) & tt_CorrectedDistance & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_NumericalData.valDistance) & " mm"
                        l_IsInMittelwertBereich = True

                    End If

                    ' Mode 0 never shows the TBF text, matching the zone visibility set in
                    ' PositionLabels.
                    If l_Configuration.MeasuringMode <> 0 AndAlso l_MouseIndex >= Convert.ToInt32(l_NumericalData.usTBFPlausWinStartIndex) AndAlso l_MouseIndex <= Convert.ToInt32(l_NumericalData.usTBFPlausWinEndIndex) Then
                        e.TooltipText = tt_TbfPlausibleWindow & Chr(10) & tt_Gain & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_NumericalData.usActualGain) & Chr(10) & tt_Index & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_MouseIndex) & Chr(10) & tt_Amplitude & l_Amplitude.ToString
                        l_IsInMittelwertBereich = True
                    End If

                    ' The plain text with amplitude, gain, index and computed distance is shown
                    ' only when none of the three windows matched.
                    If Not l_IsInMittelwertBereich Then
                        e.TooltipText = tt_Amplitude & l_Amplitude.ToString & Chr(10) & tt_Gain & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_NumericalData.usActualGain) & Chr(10) & tt_Index & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_INT & "}", l_MouseIndex) & Chr(10) & tt_Distance & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Distance) & " mm" & Chr(10)
                    End If

                End With


            ElseIf sender.Equals(Me.C1Chart1.Header) Then

                Dim l_mmUnit As String = " mm"

                Dim l_minimumScale As Double = 0.0R
                Dim l_maximumScale As Double = 0.0R

                ' An EmptySpectrumEnable of 0 selects the FALSE line and any other value selects
                ' TRUE. The rest of the header text is identical in both branches.
                If l_Configuration.EmptySpectrumEnable = 0 Then

                    e.TooltipText = ttc_Tag & l_Configuration.Tag & Chr(10) & "--------------------------------------------------------------" & Chr(10) & ttc_TankHeight & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", GetLengthValueInMillimeters(l_Configuration.TankHeight, l_Configuration.LengthUnit)) & " mm" & Chr(10) & _
                                         ttsc_BlockingDistance & " = " & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", GetLengthValueInMillimeters(l_Configuration.BlockingDistance, l_Configuration.LengthUnit)) & " mm" & Chr(10) & _
                                         ttsc_TimeConstant & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Configuration.TimeConstant) & " s" & Chr(10) & _
                                         ttsc_TracingVelocity & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Configuration.TracingVelocity) & " m/mn" & Chr(10) & Chr(10) & _
                                         "--------------------------------------------------------------" & Chr(10) & tt_CorrectedSpectrum & Chr(10) & tt_EmptySpecEnableFALSE
                Else
                    e.TooltipText = ttc_Tag & l_Configuration.Tag & Chr(10) & "--------------------------------------------------------------" & Chr(10) & ttc_TankHeight & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", GetLengthValueInMillimeters(l_Configuration.TankHeight, l_Configuration.LengthUnit)) & " mm" & Chr(10) & _
                                         ttsc_BlockingDistance & " = " & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", GetLengthValueInMillimeters(l_Configuration.BlockingDistance, l_Configuration.LengthUnit)) & " mm" & Chr(10) & _
                                         ttsc_TimeConstant & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Configuration.TimeConstant) & " s" & Chr(10) & _
                                         ttsc_TracingVelocity & String.Format(New CAnsiCFormatProvider, "{0:" & l_format_1_3 & "}", l_Configuration.TracingVelocity) & " m/mn" & Chr(10) & Chr(10) & _
                                         "--------------------------------------------------------------" & Chr(10) & tt_CorrectedSpectrum & Chr(10) & tt_EmptySpecEnableTRUE
                End If


            ElseIf sender.Equals(Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(0)) Then
                e.TooltipText = tt_Threshold
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reports mouse positions only inside the plot area, converting pixels to data coordinates
    ''' through the spectrum group before raising MouseOverChart.
    ''' </summary>
    Private Sub C1Chart1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles C1Chart1.MouseMove

        If Me.C1Chart1.ChartRegionFromCoord(e.X, e.Y) = C1.Win.C1Chart.ChartRegionEnum.PlotArea Then

            Dim l_dX As Double
            Dim l_dY As Double
            With Me.C1Chart1.ChartGroups.Group0
                .CoordToDataCoord(e.X, e.Y, l_dX, l_dY)
            End With

            RaiseEvent MouseOverChart(e.X, e.Y, l_dX, l_dY)

        End If

    End Sub


    ''' <summary>
    ''' Runs before a pan or zoom is applied. When the X and Y shifts at both ends are equal, the
    ''' span is unchanged (a pure pan). The move is then cancelled if it would leave the scrollbar
    ''' limits. Zooms are not checked.
    ''' </summary>
    Private Sub C1Chart1_Transform(ByVal sender As Object, ByVal e As C1.Win.C1Chart.TransformEventArgs) Handles C1Chart1.Transform

        Dim l_OverAxeXMin As Double
        Dim l_OverAxeXMax As Double
        Dim l_OverAxeYMin As Double
        Dim l_OverAxeYMax As Double

        With Me.C1Chart1.ChartArea

            l_OverAxeXMin = .AxisX.Min - e.MinX
            l_OverAxeXMax = .AxisX.Max - e.MaxX
            l_OverAxeYMin = .AxisY.Min - e.MinY
            l_OverAxeYMax = .AxisY.Max - e.MaxY

            ' A tolerance of 0.00001 absorbs floating-point noise when comparing the two shifts.
            If Math.Abs(l_OverAxeXMin - l_OverAxeXMax) < 0.00001 And Math.Abs(l_OverAxeYMin - l_OverAxeYMax) < 0.00001 Then
                e.Cancel = (e.MinX < .AxisX.ScrollBar.Min) Or (e.MaxX > .AxisX.ScrollBar.Max) Or (e.MinY < .AxisY.ScrollBar.Min) Or (e.MaxY > .AxisY.ScrollBar.Max)
            End If
        End With

        ' Set for every transform, cancelled or not, so the next plot-area paint rebuilds the
        ' zones for the new view.
        m_IsUpdateOfAlarmAreaToDo = True


    End Sub

    ''' <summary>
    ''' Keeps the secondary Y scrollbar scale equal to the primary one on every paint. It then
    ''' performs at most one deferred UpdateControl per flagged transform.
    ''' </summary>
    Private Sub C1Chart1_PaintPlotArea(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles C1Chart1.PaintPlotArea
        Me.C1Chart1.ChartArea.AxisY2.ScrollBar.Scale = Me.C1Chart1.ChartArea.AxisY.ScrollBar.Scale
        If m_IsUpdateOfAlarmAreaToDo Then

            Me.UpdateControl()
            ' Cleared only after the rebuild, so a repaint triggered inside UpdateControl does not
            ' start a second rebuild.
            m_IsUpdateOfAlarmAreaToDo = False

        End If

    End Sub

    ''' <summary>
    ''' Calls PositionLabels at most once per paint, for the first change it finds: record count, Y
    ''' maximum, X maximum, width, then height. A new record also refreshes the stored width and
    ''' height so they are not handled again.
    ''' </summary>
    Private Sub C1Chart1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles C1Chart1.Paint

        If m_TrendContainer.Count > 0 Then

            If m_Currentblock <> m_TrendContainer.Count Then
                m_Currentblock = m_TrendContainer.Count
                m_CurrentWidth = Me.C1Chart1.ChartArea.Size.Width
                m_CurrentHeight = Me.C1Chart1.ChartArea.Size.Height
                PositionLabels()
            ElseIf m_CurrentYMax <> Me.C1Chart1.ChartArea.AxisY.Max Then
                m_CurrentYMax = Me.C1Chart1.ChartArea.AxisY.Max
                PositionLabels()
            ElseIf m_CurrentXMax <> Me.C1Chart1.ChartArea.AxisX.Max Then
                m_CurrentXMax = Me.C1Chart1.ChartArea.AxisX.Max
                PositionLabels()
            ElseIf Me.C1Chart1.ChartArea.Size.Width <> m_CurrentWidth Then
                m_CurrentWidth = Me.C1Chart1.ChartArea.Size.Width
                PositionLabels()
            ElseIf Me.C1Chart1.ChartArea.Size.Height <> m_CurrentHeight Then
                m_CurrentHeight = Me.C1Chart1.ChartArea.Size.Height
                PositionLabels()
            End If
        End If

    End Sub


End Class
