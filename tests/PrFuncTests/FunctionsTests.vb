Imports System.Globalization
Imports IKS.DTM.Runtime

''' <summary>
''' The private functions, called by name through the runtime as the frame calls them.
''' </summary>
Public Class FunctionsTests
    Private ReadOnly m_Dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF = Runtime.Start()
    Private ReadOnly m_Rt As CRTContext = m_Dtm.RTContext

    ''' <summary>Sets dataset values ("NAME=value") and calls the function with its data-model arguments.</summary>
    Private Function CallFn(ByVal a_function As String, ByVal ParamArray a_values() As String) As Object
        FdtFrame.Program.SetValues(m_Dtm, a_values)
        Return m_Rt.CallFunction(a_function)
    End Function

    ''' <summary>An argument array of constants.</summary>
    Private Shared Function Args(ByVal ParamArray a_values() As String) As FunctionArgument()
        Return a_values.Select(Function(v) New FunctionArgument("", v)).ToArray()
    End Function

    Private Function P(ByVal a_name As String) As FunctionArgument
        Return m_Rt.Parameters(a_name)
    End Function

    ''' <summary>The text with "/" and ":" as the current culture's date and time separators.</summary>
    Private Shared Function Dt(ByVal a_text As String) As String
        Dim f As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        Return a_text.Replace("/", f.DateSeparator).Replace(":", f.TimeSeparator)
    End Function

    <Fact>
    Public Sub WriteLockSetsAndClearsBit80AndGuardsWriting()
        Assert.True(CallFn("PostWrite_WriteLock", "WRITE_LOCK=2", "PROTECTION_STATUS=69"))
        Assert.Equal(&HC5, P("PROTECTION_STATUS").IntValue)
        Assert.False(CallFn("PreWrite_CheckProtection"))
        CallFn("PostRead_AccessProtection")
        Assert.Empty(Messages)
        CallFn("PostRead_AccessProtection", "CurrentAction=ae_UPLOADING")
        Assert.Equal({"Parameter protection: The device parameters are write-protected: writing is impossible."}, Messages)
        CallFn("PostWrite_WriteLock", "WRITE_LOCK=1")
        Assert.Equal(&H45, P("PROTECTION_STATUS").IntValue)
        Assert.True(CallFn("PreWrite_CheckProtection"))
        CallFn("PostWrite_WriteLock", "WRITE_LOCK=3", "PROTECTION_STATUS=200")
        Assert.Equal("200", P("PROTECTION_STATUS").Value)
    End Sub

    <Theory>
    <InlineData("", "")>
    <InlineData("MANUFAC_ID=999", "The connected device is from another manufacturer.")>
    <InlineData("DEV_TYPE=70", "The connected device is another device type.")>
    <InlineData("DEV_REV=2", "The connected device has another device revision.")>
    <InlineData("DD_REV=2", "The connected device has another DD revision.")>
    Public Sub DeviceValidationReportsOnlyTheFirstMismatch(ByVal a_value As String, ByVal a_message As String)
        ' A wrong DD revision as well: only the first mismatch in the order of the arguments is shown.
        Dim ok As Boolean = CallFn("DeviceValidation", If(a_value = "", {}, {"DD_REV=3", a_value}))
        Assert.Equal(a_message = "", ok)
        Assert.Equal(If(a_message = "", {}, {"Device validation: " & a_message}), Messages)
    End Sub

    <Fact>
    Public Sub GlobalValidateShowsTheItemsOfEachGroupByItsModeOnlyWhenNothingRuns()
        CallFn("GlobalValidate", "CurrentAction=ae_DOWNLOADING", "TB.MODE_BLK.ACTUAL=16")
        Assert.Equal(TTreeItemFlags.ftf_NONE, P("TB.TANK_HEIGHT").TreeItemFlags)
        CallFn("GlobalValidate", "CurrentAction=ae_OPENDEVICEFILE")
        ' Man (&H10) with 3 items in the transducer group, Auto (&H08) in the AI group.
        Assert.Equal({"R", "R", "R", "H", "H", "H"}, {"TB.TANK_HEIGHT", "TB.BLOCKING_DISTANCE", "TB.SENSOR_OFFSET", "TB.TANK_TYPE", "AI.CHANNEL", "AI.L_TYPE"}.Select(
                     Function(n) If(P(n).TreeItemFlags = TTreeItemFlags.ftf_READ_ONLY_ITEM, "R", If(P(n).TreeItemFlags = TTreeItemFlags.ftf_HIDDEN_ITEM, "H", "?"))))
    End Sub

    <Fact>
    Public Sub EndStructClosesGroupsAndLeavesArgumentsAfterTheLastMarker()
        Dim a As FunctionArgument() = Args("0", "16", "0", "0", "1", "a", "b", "ENDSTRUCT", "128", "0", "0", "0", "c", "ENDSTRUCT", "ENDSTRUCT", "d")
        Assert.True(m_Rt.CallFunction("GlobalValidate", a))
        Assert.Equal({TTreeItemFlags.ftf_READ_ONLY_ITEM, TTreeItemFlags.ftf_HIDDEN_ITEM, TTreeItemFlags.ftf_READ_ONLY_ITEM, TTreeItemFlags.ftf_NONE},
                     {a(5).TreeItemFlags, a(6).TreeItemFlags, a(12).TreeItemFlags, a(15).TreeItemFlags})
    End Sub

    <Theory>
    <InlineData(0, &H80, 0, "RRRR")>
    <InlineData(0, &H90, 0, "RRRR")>
    <InlineData(0, &H10, 3, "RRRH")>
    <InlineData(0, &H10, 0, "HHHH")>
    <InlineData(0, &H48, 3, "HHHH")>
    <InlineData(1, &H80, 0, "BBBB")>
    Public Sub PostReadBlockModeShowsItemsByModeBits(ByVal a_base As Integer, ByVal a_mode As Integer, ByVal a_count As Integer, ByVal a_flags As String)
        Dim a As FunctionArgument() = Args(a_base.ToString, a_mode.ToString, "0", "0", a_count.ToString, "", "", "", "")
        For i As Integer = 5 To 8
            a(i).TreeItemFlags = TTreeItemFlags.ftf_HIDDEN_ITEM Or TTreeItemFlags.ftf_READ_ONLY_ITEM Or TTreeItemFlags.IsEnabled
        Next
        m_Rt.CallFunction("PostRead_BlockMode", a)
        Dim names As New Dictionary(Of TTreeItemFlags, String) From {
            {TTreeItemFlags.ftf_READ_ONLY_ITEM Or TTreeItemFlags.IsEnabled, "R"}, {TTreeItemFlags.ftf_HIDDEN_ITEM Or TTreeItemFlags.IsEnabled, "H"},
            {TTreeItemFlags.ftf_HIDDEN_ITEM Or TTreeItemFlags.ftf_READ_ONLY_ITEM Or TTreeItemFlags.IsEnabled, "B"}}
        Assert.Equal(a_flags, String.Concat(a.Skip(5).Select(Function(x) names(x.TreeItemFlags))))
    End Sub

    <Fact>
    Public Sub PostEditBlockModeReportsAnInconsistencyOnceUntilItIsMended()
        m_Rt.CallFunction("PostEdit_BlockMode", Args("1", "8", "152", "8", "0"))
        CallFn("PostEdit_BlockMode", "TB.MODE_BLK.TARGET=64")
        Assert.Equal({"Parameters inconsistent: The target mode is not a permitted mode." & vbNewLine & "Please correct the block mode."}, Messages)
        ' Selector 0 refreshes the items with the target mode: neither O/S nor Man hides them all.
        Assert.Equal(TTreeItemFlags.ftf_HIDDEN_ITEM, P("TB.TANK_HEIGHT").TreeItemFlags)
        Messages.Clear()
        CallFn("PostEdit_BlockMode")
        m_Rt.CallFunction("PostEdit_BlockMode", Args("2", "64", "152", "8", "0"))
        Assert.Empty(Messages)
        m_Rt.CallFunction("PostEdit_BlockMode", Args("1", "64", "152", "32", "0"))
        Assert.Equal({"Parameters inconsistent: The normal mode is not a permitted mode." & vbNewLine & "Please correct the block mode."}, Messages)
        Messages.Clear()
        m_Rt.CallFunction("PostEdit_BlockMode", Args("1", "8", "152", "8", "0"))
        m_Rt.CallFunction("PostEdit_BlockMode", Args("1", "64", "152", "32", "0"))
        Assert.Equal({"Parameters inconsistent: The target mode is not a permitted mode." & vbNewLine & "The normal mode is not a permitted mode." & vbNewLine & "Please correct the block mode."}, Messages)
        m_Rt.CallFunction("PostEdit_BlockMode", Args("1", "8", "152", "8", "0"))
    End Sub

    <Theory>
    <InlineData("5", "128", True)>
    <InlineData("5", "64", False)>
    <InlineData("0", "64", True)>
    <InlineData("0", "8", False)>
    Public Sub BlockModeDependentParameterIsWrittenOnlyInOSOrIManWithoutValue(ByVal a_value As String, ByVal a_mode As String, ByVal a_ok As Boolean)
        Assert.Equal(a_ok, CallFn("PreWrite_BlockModeDependentParameter", "TB.SENSOR_OFFSET=" & a_value, "TB.MODE_BLK.ACTUAL=" & a_mode))
    End Sub

    <Fact>
    Public Sub VerifyConversionTableChecksSizeAndLevelRange()
        Assert.True(CallFn("VerifyConversionTable", "CT_LEVEL_1=-5", "CT_LEVEL_30=10000"))
        Assert.False(CallFn("VerifyConversionTable", "CT_LEVEL_3=10000.5"))
        Assert.False(CallFn("VerifyConversionTable", "CT_LEVEL_3=200", "TB.LIN_TABLE_SIZE=5", "CT_TABLE_SIZE=4"))
        Assert.Equal({"Conversion table: A level of the conversion table is greater than the tank height.",
                      "Conversion table: The conversion table has an invalid number of points (4)."}, Messages)
        Messages.Clear()
        Assert.False(m_Rt.CallFunction("VerifyConversionTable", Args("0", "0", "2", "0", "100", "50", "101")))
        Assert.False(m_Rt.CallFunction("VerifyConversionTable", Args("1", "0")))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ConvertFFDateShowsTheRawDateAndTakesItBack()
        Assert.Equal(Dt("31/12/07 23:59:59.999"), CallFn("ConvertFFDate"))
        Assert.Equal("162E0403010208", CallFn("ConvertFFDate_ToFF", "ENTERED_TEXT=" & Dt("01/02/08 03:04:05.678")))
        Assert.Equal(Dt("01/02/08 03:04:05.678"), CallFn("ConvertFFDate", "TB.CALIBRATION_DATE=162E0403010208"))
    End Sub

    <Theory>
    <InlineData("ConvertFFTimeOfDay", "TB.SYSTEM_TIME", "0036EE800001", "02/01/1984 01:00:00.000")>
    <InlineData("ConvertFFTimeDifference", "TB.OPERATING_TIME", "0000003C0002", "2#60")>
    <InlineData("ConvertFFTimeValue", "BLOCK_ALM.TIME_STAMP", "FFFFFFFFFFFFFFFF", "-1")>
    Public Sub TimeFormatsRoundTrip(ByVal a_function As String, ByVal a_param As String, ByVal a_raw As String, ByVal a_text As String)
        Assert.Equal(Dt(a_text), CallFn(a_function, a_param & "=" & a_raw))
        Assert.Equal(a_raw, CallFn(a_function & "_ToFF", a_param & "=old", "ENTERED_TEXT=" & Dt(a_text)))
    End Sub

    <Theory>
    <InlineData("ConvertFFDate_ToFF", "32/12/07 23:59:59.999")>
    <InlineData("ConvertFFDate_ToFF", "31/13/07 23:59:59.999")>
    <InlineData("ConvertFFDate_ToFF", "31/12/07 24:00:00.000")>
    <InlineData("ConvertFFDate_ToFF", "31/12/07 23:60:00.000")>
    <InlineData("ConvertFFDate_ToFF", "31/12/07 23:59:60.000")>
    <InlineData("ConvertFFDate_ToFF", "")>
    <InlineData("ConvertFFTimeOfDay_ToFF", "02/01/1984 01:00")>
    <InlineData("ConvertFFTimeDifference_ToFF", "65536#0")>
    <InlineData("ConvertFFTimeDifference_ToFF", "0#268435456")>
    <InlineData("ConvertFFTimeDifference_ToFF", "-1#0")>
    <InlineData("ConvertFFTimeDifference_ToFF", "60")>
    <InlineData("ConvertFFTimeValue_ToFF", "1.5")>
    Public Sub TextsOutOfRangeKeepTheOldRawValue(ByVal a_function As String, ByVal a_text As String)
        Dim param As String = m_Rt.DataModel.Tables("Function").Select("Name = '" & a_function & "'")(0)("Args").ToString.Split(";"c)(2)
        Assert.Equal("old", CallFn(a_function, param & "=old", "ENTERED_TEXT=" & Dt(a_text)))
    End Sub

    <Fact>
    Public Sub TimeStampAndUnitTexts()
        Assert.Equal(Dt("01/01/1972 00:00:00.001"), CallFn("ConvertTimeValueToTimeStamp"))
        ' Milliseconds from &H80000000 up (they overflowed to 0 before).
        Assert.Equal("0#4294967295", CallFn("ConvertFFTimeDifference", "TB.OPERATING_TIME=FFFFFFFF0000"))
        Assert.Equal({Dt("dd/MM/yy HH:mm:ss.fff"), Dt("dd/MM/yyyy HH:mm:ss.fff"), "days#ms", "1/32 ms"},
                     {"GetFFDateUnit", "GetFFTimeOfDayUnit", "GetFFTimeDifferenceUnit", "GetFFTimeValueUnit"}.Select(Function(f) CStr(CallFn(f))))
    End Sub

    <Theory>
    <InlineData("1", "-1", "4", "0xFFFF")>
    <InlineData("1", "3e2", "4", "old")>
    <InlineData("1", "300", "49", "old")>
    <InlineData("0", "300", "4", "old")>
    Public Sub UnsignedShownAsHex(ByVal a_direction As String, ByVal a_raw As String, ByVal a_digits As String, ByVal a_text As String)
        Assert.Equal(a_text, m_Rt.CallFunction("ConvertUnsigned_ToHex", Args(a_direction, a_raw, "old", "0x", a_digits)))
    End Sub

    <Fact>
    Public Sub DiagnosisStatusShownAsHex()
        Assert.Equal("0x012C", CallFn("ConvertUnsigned_ToHex"))
    End Sub

    <Fact>
    Public Sub ConvertToOtherUnitsFillsEachTargetAndKeepsTheSourceUnit()
        Assert.True(CallFn("ConvertToOtherUnits", "TB.TANK_HEIGHT=1000"))
        Assert.Equal(39.37, P("TB.TANK_HEIGHT_INCH").DoubleValue, 2)
        Assert.Equal(3.28, P("TB.TANK_HEIGHT_FEET").DoubleValue, 2)
        Assert.Equal({"1013", "1000"}, {P("LENGTH_UNIT").Value, P("TB.TANK_HEIGHT").Value})
    End Sub

    <Fact>
    Public Sub UnconvertibleUnitsAndAnUnpairedTargetAreReported()
        Assert.False(CallFn("ConvertToOtherUnits", "LENGTH_UNIT=1034"))
        Assert.Single(Messages)
        Messages.Clear()
        Dim a As FunctionArgument() = Args("LengthUnit", "1010", "2", "1013", "", "1019")
        Assert.False(m_Rt.CallFunction("ConvertToOtherUnits", a))
        Assert.Equal({"2000", "1010"}, {a(4).Value, a(1).Value})
        Assert.Single(Messages)
    End Sub

    <Fact>
    Public Sub DeactivateParametersFollowsTheControlParameter()
        CallFn("DeactivateParameters", "TB.TANK_TYPE=3")
        Assert.Equal(TParameterFlags.pf_NORMALMODE_READONLY, P("PIPE_DIAMETER").ParameterFlags)
        CallFn("DeactivateParameters", "TB.TANK_TYPE=7")
        Assert.Equal(TParameterFlags.pf_GUI_INVISIBLE Or TParameterFlags.pf_TARGETMODE_INVERTED Or TParameterFlags.pf_TARGETMODE_READONLY, P("PIPE_HEIGHT").ParameterFlags)
        ' Switches that are off leave their bit; the control parameter is not a candidate of itself.
        Dim a As FunctionArgument() = Args("0", "1", "0", "1", "CTRLPAR", "4", "5", "DEPPARS", "")
        a(8).ParameterFlags = TParameterFlags.pf_GUI_INVISIBLE Or TParameterFlags.pf_NORMALMODE_READONLY
        m_Rt.CallFunction("DeactivateParameters", a)
        Assert.Equal(TParameterFlags.pf_GUI_INVISIBLE Or TParameterFlags.pf_TARGETMODE_READONLY, a(8).ParameterFlags)
    End Sub

    <Theory>
    <InlineData("GetRangePlusMinusPercent", "50.5", "-10", "20", "-12..60.6")>
    <InlineData("GetRangeForDeviation", "5", "2", "0", "-3..0")>
    Public Sub RangeTexts(ByVal a_function As String, ByVal a_0 As String, ByVal a_1 As String, ByVal a_2 As String, ByVal a_text As String)
        Assert.Equal(a_text, m_Rt.CallFunction(a_function, Args(a_0, a_1, a_2)))
    End Sub

    <Fact>
    Public Sub RangeOfTheOutputScale()
        Assert.Equal("8..60", CallFn("GetRangePlusMinusPercent", "AI.OUT_SCALE.EU_0=10", "AI.OUT_SCALE.EU_100=50", "RANGE_MARGIN_PERCENT=20"))
        Assert.Equal("0..40", CallFn("GetRangeForDeviation"))
        ' With a decimal comma in the culture both range texts keep the point.
        Dim Culture As CultureInfo = CultureInfo.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("0..3.5", CallFn("GetRangeForDeviation", "AI.OUT_SCALE.EU_100=5.5", "AI.OUT_SCALE.EU_0=2"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub FrameMessageSwitchAndReturnTrue()
        Assert.True(CallFn("SetResetSupressFrameMessages"))
        Assert.Equal("1", P("SUPPRESS_FRAME_MESSAGES").Value)
        Assert.True(CallFn("ReturnTrue"))
    End Sub
End Class
