Imports IKS.DTM.Runtime
Imports PrFunc_ff45d001

''' <summary>
''' The device trend and the measured-values screen on the device's analysis records.
''' </summary>
Public Class DeviceTrendTests

    ''' <summary>The transfer's waits 20 ms, display units m and m3.</summary>
    Private Shared ReadOnly Fast As String() = {"ANALYSIS_UPDATE_TIMEOUT=20", "ANALYSIS_REPEAT_TIMEOUT=20", "DISPLAY_LENGTH_UNIT=0", "DISPLAY_VOLUME_UNIT=0"}

    ''' <summary>The device trend on the data model's arguments (parameter=value pairs set first), offline: records come only through AddRecord.</summary>
    Private Shared Function Offline(ByVal ParamArray a_values() As String) As CTrendContainer
        Dim Dtm = Runtime.Start()
        FdtFrame.Program.SetValues(Dtm, a_values)
        Dim Args = Dtm.RTContext.BuildArguments("DeviceTrend")
        ' Argument 0 is replaced by a new FunctionArgument with the same name and value before the
        ' container is built directly, without the runtime showing it.
        Args(0) = New FunctionArgument(Args(0).Name, Args(0).Value)
        Return New CTrendContainer(Args, Dtm.RTContext.Environment)
    End Function

    ''' <summary>An analysis record as the device sends it (hex text, little-endian): size, spectrum offset, level,
    ''' distance, reflection, volume, ullage, maximum and corrected peak index (×100), and the spectrum amplitudes 0..511.</summary>
    Private Shared Function Record(ByVal a_Level As Single, ByVal a_Distance As Single, ByVal a_Volume As Single, ByVal a_Ullage As Single,
                                   ByVal a_Reflection As Single, Optional ByVal a_Size As UShort = 1168, Optional ByVal a_SpectrumOffset As UShort = 144) As String
        ' The 1168 bytes end exactly where 512 two-byte amplitudes starting at 144 end (144 +
        ' 2·512). Bytes 2–3 stay zero.
        Dim R(1167) As Byte
        BitConverter.GetBytes(a_Size).CopyTo(R, 0)
        BitConverter.GetBytes(a_SpectrumOffset).CopyTo(R, 4)
        BitConverter.GetBytes(a_Level).CopyTo(R, 6)
        BitConverter.GetBytes(a_Distance).CopyTo(R, 10)
        ' Reflection sits at 14, before volume at 18, unlike the parameter order of this function.
        BitConverter.GetBytes(a_Reflection).CopyTo(R, 14)
        BitConverter.GetBytes(a_Volume).CopyTo(R, 18)
        BitConverter.GetBytes(a_Ullage).CopyTo(R, 22)
        ' The two peak indexes sit at 68 and 72; the offline test reads them back as 123 and
        ' 12345.
        BitConverter.GetBytes(CUShort(123)).CopyTo(R, 6 + 62)
        BitConverter.GetBytes(CUShort(12345)).CopyTo(R, 6 + 66)
        For i As Integer = 0 To 511
            ' Amplitude i equals i, so the spectrum is a rising ramp whose last value, 511, lies
            ' at bytes 1166–1167.
            BitConverter.GetBytes(CShort(i)).CopyTo(R, 144 + 2 * i)
        Next
        ' Each byte becomes two uppercase hex digits, 2336 characters in all; removing two
        ' characters removes one byte.
        Return String.Concat(R.Select(Function(b) b.ToString("X2")))
    End Function

    Private Shared Function Labels(ByVal a_View As CMeasurementValues) As String()
        Return Enumerable.Range(0, 5).Select(Function(i) a_View.C1Chart1.ChartLabels.LabelsCollection(i).Text).ToArray()
    End Function

    Private Shared Function Bars(ByVal a_View As CMeasurementValues) As Double()
        Return Enumerable.Range(0, 5).Select(Function(i) CDbl(a_View.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y(i))).ToArray()
    End Function

    Private Shared Function View(Of T As Control)(ByVal a_Screen As CTrendContainer) As T
        ' SingleOrDefault returns Nothing when no group box holds a T, which is how the
        ' measured-values screen is shown to have no spectrum view.
        Return a_Screen.Controls.OfType(Of GroupBox).SelectMany(Function(g) g.Controls.OfType(Of T)).SingleOrDefault()
    End Function

    <Fact>
    Public Sub DeviceTrendShowsTheDevicesRecordsUpdatesWhenTheyChangeShowsATooltipAndCloses()
        Dim Dtm = Runtime.Start()
        Dim Device = CType(Dtm.RTContext.Environment.Communication, CDevice)
        Using Host As New Form
            Dim Trend = CType(Show(Dtm, "DeviceTrend", Host, Fast), CTrendContainer)
            Dim Spectrum = View(Of CTimeSignal)(Trend), Values = View(Of CMeasurementValues)(Trend)
            ' Two records prove the trend keeps reading rather than loading once.
            Assert.True(WaitFor(Function() Trend.Count >= 2))

            ' The device's record changes: tank 10 m, linear 50 m3 (as the data model's table), 25 mm per spectrum line.
            Device.Items("ANALYSIS_FILL_RATE") = "0"
            Device.Items("ANALYSIS_LEVEL") = "2500"
            Assert.True(WaitFor(Function() Trend.GetNumericalData(Trend.Count - 1).valLevel = 2500))
            Assert.Equal({"Level [2.5 m]", "Distance [7.5 m]", "Level volume [12.5 m3]", "Ullage volume [37.5 m3]", "Reflection [42 %]"}, Labels(Values))
            ' Level 2.5 of 10 m and volumes 12.5 and 37.5 of the 50 m3 table give 25, 25 and 75
            ' percent. The distance bar is a share of a 9500 mm range: 7000 of it, not 7500 of the
            ' 10000 mm tank.
            Assert.Equal({25.0, 100 * 7000 / 9500.0, 25.0, 75.0, 42.0}, Bars(Values))

            With Spectrum.C1Chart1
                Assert.Equal(Convert.ToString(Trend.GetTimeStamp(Trend.Count - 1)), .Header.Text)
                Dim Amplitudes = .ChartGroups.Group0.ChartData.SeriesList(0).Y
                Assert.Equal(512, Amplitudes.Length)
                ' The strongest amplitude is searched in indexes 100..499. At 25 mm per line,
                ' index 300 matches the 7500 mm distance.
                Dim Peak = Enumerable.Range(100, 400).OrderByDescending(Function(i) CDbl(Amplitudes(i))).First()
                Assert.Equal(300, Peak)
                Dim Zones = .ChartArea.PlotArea.AlarmZones
                Assert.Equal(5, Zones.Count)
                ' Zone 1 spans 15 lines on each side of the peak, 285 to 315.
                Assert.Equal({285.0, 315.0}, {Zones(1).NearExtent, Zones(1).FarExtent})
                Assert.Equal(1, .ChartGroups.Group1.ChartData.SeriesList.Count)
                Assert.Equal(2, .ChartLabels.LabelsCollection.Count)

                ' Hovering the peak's bar: its tooltip, in the plausible window.
                Dim Text As String = Nothing
                AddHandler .ShowTooltip, Sub(s, e) Text = e.TooltipText
                Dim X As Single, Y As Single
                ' Half the peak's amplitude lies inside its bar, so the converted pixel point
                ' hovers the bar.
                .ChartGroups.Group0.DataCoordToCoord(Peak, CDbl(Amplitudes(Peak)) / 2, X, Y)
                ' OnMouseMove is protected, so it is called through reflection to raise the
                ' chart's tooltip.
                GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                    .Invoke(Spectrum.C1Chart1, {New MouseEventArgs(MouseButtons.None, 0, CInt(X), CInt(Y), 0)})
                Assert.StartsWith("------------Plausible Window------------" & vbLf & "Gain =    12" & vbLf & "Index =   300" & vbLf & "Amplitude = ", Text)
                Assert.Contains("Distance = 7500.0 mm", Text)
            End With

            Assert.True(Trend.Close())
            Assert.True(Spectrum.IsDisposed AndAlso Values.IsDisposed)
            ' Reading has stopped: no further request reaches the device.
            Dim Requests As Integer = 0
            AddHandler Device.ReadAsyncEvent, Sub(a) Requests += 1
            AddHandler Device.WriteAsyncEvent, Sub(a) Requests += 1
            ' Any read or write within 0.5 s after closing would show that reading still runs.
            Assert.False(WaitFor(Function() Requests > 0, 0.5))
            Assert.Empty(Runtime.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedReadEndsTheReadingWithAMessage()
        Dim Dtm = Runtime.Start()
        Dim Device = CType(Dtm.RTContext.Environment.Communication, CDevice)
        Using Host As New Form
            Dim Trend = CType(Show(Dtm, "DeviceTrend", Host, Fast), CTrendContainer)
            Assert.True(WaitFor(Function() Trend.Count >= 1))
            ' Taking the device offline makes the next read fail.
            Device.Online = False
            Assert.True(WaitFor(Function() Runtime.Messages.Count > 0))
            Assert.Equal({"Device Trend: Reading the analysis data from the device failed."}, Runtime.Messages)
            Dim Requests As Integer = 0
            ' Reading stays stopped after the failure: even with the device back online, no
            ' request arrives.
            Device.Online = True
            AddHandler Device.ReadAsyncEvent, Sub(a) Requests += 1
            AddHandler Device.WriteAsyncEvent, Sub(a) Requests += 1
            Assert.False(WaitFor(Function() Requests > 0, 0.5))
            Assert.True(Trend.Close())
        End Using
    End Sub

    <Fact>
    Public Sub ViewMeasurementShowsTheBarsAloneWithTheDevicesValuesAndCloses()
        Dim Dtm = Runtime.Start()
        Using Host As New Form
            Dim Screen = CType(Show(Dtm, "ViewMeasurement", Host, Fast), CTrendContainer)
            Assert.IsType(Of CFFMeasurement)(Screen)
            Assert.Null(View(Of CTimeSignal)(Screen))
            Dim Values = View(Of CMeasurementValues)(Screen)
            Assert.Equal("Measured Values", Values.Parent.Text)
            Assert.True(WaitFor(Function() Screen.Count >= 1))
            Dim Level As Single = Screen.GetNumericalData(Screen.Count - 1).valLevel
            Assert.Equal("Level [" & (Level / 1000).ToString("0.###") & " m]", Labels(Values)(0))
            ' The level bar is the level as a percent of the 10000 mm tank, that is Level / 100.
            Assert.Equal(Level / 100, Bars(Values)(0), 3)
            Assert.True(Screen.Close())
            Assert.True(Values.IsDisposed)
            Assert.Empty(Runtime.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ARecordIsKeptOnlyWhenItParsesAndOneWithoutSpectrumEmptiesTheSpectrum()
        Dim Trend = Offline("DISPLAY_LENGTH_UNIT=0")
        Assert.Equal({"Device Trend: The device is not connected."}, Runtime.Messages)
        Dim Spectrum = View(Of CTimeSignal)(Trend), Values = View(Of CMeasurementValues)(Trend)
        Dim Stamp As New Date(2024, 5, 6, 7, 8, 9)
        Trend.AddRecord(Stamp, Record(1000, 9000, 5000, 45000, 42))
        Assert.Equal(1, Trend.Count)
        With Trend.GetNumericalData(0)
            Assert.Equal({1000.0F, 9000.0F, 42.0F, 5000.0F, 45000.0F}, {.valLevel, .valDistance, .valReflection, .valVolume, .valUllage})
            Assert.Equal({123US, 12345US}, {.usMaxiPeakIndex, .usCorrectedPeakIndex})
        End With
        Assert.Equal(Stamp, Trend.GetTimeStamp(0))
        ' Bytes 1022–1023 of the stored spectrum hold 511, so the signal keeps the 1024 bytes from
        ' offset 144 on.
        Assert.Equal(511S, BitConverter.ToInt16(Trend.GetAnalogSignal(0).sigField, 1022))
        Assert.Equal(512, Spectrum.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y.Length)
        Assert.Equal(Convert.ToString(Stamp), Spectrum.C1Chart1.Header.Text)

        ' A size field below the record's length, or a text too short: dropped.
        Trend.AddRecord(Stamp, Record(2000, 8000, 10000, 40000, 42, a_Size:=1167))
        ' Dropping two hex characters leaves 1167 bytes, too short, so this record is dropped too.
        Trend.AddRecord(Stamp, Record(2000, 8000, 10000, 40000, 42).Substring(2))
        Assert.Equal(1, Trend.Count)

        ' Spectrum offset 65535: kept without a spectrum; the spectrum view empties, the bars show the record.
        Trend.AddRecord(Stamp.AddSeconds(1), Record(2000, 8000, 10000, 40000, 42, a_SpectrumOffset:=65535))
        Assert.Equal(2, Trend.Count)
        Assert.Null(Trend.GetAnalogSignal(1).sigField)
        Assert.Equal(0, Spectrum.C1Chart1.ChartGroups.Group0.ChartData.SeriesList(0).Y.Length)
        ' The second record's 2000 mm still reaches the bars, shown as 2 m.
        Assert.Equal("Level [2 m]", Labels(Values)(0))
    End Sub

    <Fact>
    Public Sub TheBarsShowTheValuesInTheDisplayUnits()
        Dim Lengths = {"1 m", "100 cm", "1000 mm", "39.4 inch", "3.28 ft", "3' 3'' 5/16''", "3' 3'' 11/32''"}
        For Format As Integer = 0 To Lengths.Length - 1
            Dim Trend = Offline("DISPLAY_LENGTH_UNIT=" & Format)
            ' Both 1000 mm values are labelled in each of the seven display formats.
            Trend.AddRecord(Date.Now, Record(1000, 1000, 0, 0, 0))
            Assert.Equal({"Level [" & Lengths(Format) & "]", "Distance [" & Lengths(Format) & "]"}, Labels(View(Of CMeasurementValues)(Trend)).Take(2))
        Next
        Dim Volumes = {Tuple.Create(0, "12.5 m3"), Tuple.Create(1, "12500 l"), Tuple.Create(2, "3302.151 US Gal"),
                       Tuple.Create(4, "441.43 ft3"), Tuple.Create(8, "13.779 S Ton"), Tuple.Create(15, "12.5 m3/h")}
        For Each c In Volumes
            Dim Trend = Offline("DISPLAY_VOLUME_UNIT=" & c.Item1)
            ' The record's 12500 is shown as 12.5 m3 and as 12500 l, so the record carries volumes
            ' in litres.
            Trend.AddRecord(Date.Now, Record(0, 0, 12500, 12500, 0))
            Assert.Equal({"Level volume [" & c.Item2 & "]", "Ullage volume [" & c.Item2 & "]"}, Labels(View(Of CMeasurementValues)(Trend)).Skip(2).Take(2))
        Next
    End Sub

    <Fact>
    Public Sub TheBarsArePercentOfTankHeightOfTheMeasuringRangeAndOfTheTablesLastVolumeAtLeastTwoTenths()
        ' Tank 20 ft (6096 mm), blocking distance 2 ft; the table's last volume 50 US gal (189.27 l).
        Dim Trend = Offline("LENGTH_UNIT=1018", "TB.TANK_HEIGHT=20", "TB.BLOCKING_DISTANCE=2", "CONVERSION_UNIT=1048")
        Dim Values = View(Of CMeasurementValues)(Trend)
        ' 1524 of 6096 mm gives 25%. The distance (3352.8 − 609.6) over (6096 − 609.6) gives 50%.
        ' The volumes 94.635 and 141.9525 l of 189.27 l give 50% and 75%.
        Trend.AddRecord(Date.Now, Record(1524, 3352.8, 94.635, 141.9525, 42))
        Dim Expected = {25.0, 50.0, 50.0, 75.0, 42.0}
        For i As Integer = 0 To 4
            Assert.Equal(Expected(i), Bars(Values)(i), 3)
        Next
        ' The negative level and volume and the zero distance fall to the 0.2 floor, and the zero
        ' reflection is raised to it too.
        Trend.AddRecord(Date.Now, Record(-10, 0, -1, 0, 0))
        Assert.Equal({0.2, 0.2, 0.2, 0.2, 0.2}, Bars(Values))
    End Sub

End Class
