Imports IKS.DTM.PrivateFunctions
Imports KROHNE.GUI
Imports System.Reflection
Imports CAnsiCFormatter
Imports SAMSON.TurboDataSet

Namespace GeneralUse
Friend Class CUtils

    ''' <summary>
    ''' Shows the text untranslated, with OK and the error icon; the caption names the type and
    ''' method from a_MethodBase.
    ''' </summary>
    Friend Shared Sub ShowException(ByVal a_MethodBase As MethodBase, ByVal ex As Exception, ByVal a_env As IAppEnvironment)
        Dim caption As String = ("Exception occured in " & a_MethodBase.ReflectedType.ToString & "." & a_MethodBase.Name)

        'On Error - makes labels on screen disappear and causes app to crash
        Dim Message As String = "Exception occured in " & vbCrLf & _
        "Assembly: " & System.Reflection.Assembly.GetExecutingAssembly.ToString & vbCrLf & _
        "Function: " & a_MethodBase.ReflectedType.ToString & "." & a_MethodBase.Name & vbCrLf & _
        "Exception Source: " & ex.Source & vbCrLf & _
        "Exception Message: " & ex.Message
        a_env.ShowMessage(Message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>
    ''' Builds a translator and loads the private dictionary on every call. A leading "$" marks a
    ''' key: "$cpt_X" looks up "cpt_X"; other text is shown as given. Message and caption must not
    ''' be Nothing, as StartsWith is called on both.
    ''' </summary>
    Friend Shared Function FrameMessage(ByVal a_env As IAppEnvironment, _
                                          ByVal a_Message As String, ByVal a_Caption As String, _
                                          ByVal a_Btns As MessageBoxButtons, _
                                          ByVal a_Icon As MessageBoxIcon, _
                                          ByVal a_defaultBtn As MessageBoxDefaultButton) As DialogResult

        'the CKrohnePrivateGUITranslator is used to translates the strings that has "$" at the first character.
        Dim translate As CKrohnePrivateGUITranslator = New CKrohnePrivateGUITranslator(a_env)
        'The translation file is added
        translate.AddDictionaryFile(CLibTypes.PRIVATE_DICTIONARY_FILE_NAME)
        'The language to translate. a_env.Language returns the language set for the system.
        translate.RunTranslation(a_env.Language)
        If a_Message.StartsWith("$") Then
            'the cpt_ string is passed to the translator and the translated equivalent is returned
            a_Message = translate.GetEntry(a_Message.Remove(0, 1))
        End If

        If a_Caption.StartsWith("$") Then
            'the cpt_ string is passed to the translator and the translated equivalent is returned
            a_Caption = translate.GetEntry(a_Caption.Remove(0, 1))
        End If

        Return a_env.ShowMessage(a_Message, a_Caption, a_Btns, a_Icon, a_defaultBtn)
    End Function

    ''' <summary>
    ''' Clamps so out-of-range values become ±Single.MaxValue instead of infinity, e.g. 1E+40 gives
    ''' 3.4028235E+38.
    ''' </summary>
    Friend Shared Function AdjustDoubleToSingle(ByVal a_Dbl As Double) As Single
        If a_Dbl > Single.MaxValue Then
            a_Dbl = Single.MaxValue
        ElseIf a_Dbl < Single.MinValue Then
            a_Dbl = Single.MinValue
        End If
        Return CType(a_Dbl, Single)
    End Function

    Public Shared Function ReturnTrue(ByVal a_args() As IFunctionArgument, _
                                      ByVal a_env As IAppEnvironment) As Boolean
        Return True
    End Function

    'Tranlates PROFILUX Event and Date data to the US kind of date string
    Friend Shared Function GetFFDateFormat() As String
        ' Day first with a two-digit year, e.g. "dd/MM/yy HH:mm:ss.fff" with "/" and ":"
        ' separators.
        Dim dt As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim tm As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Return "dd" & dt & "MM" & dt & "yy HH" & tm & "mm" & tm & "ss.fff"
    End Function

    'Formats the time of day format according to the culture settings filling the time separator
    Friend Shared Function GetFFTimeOfDayFormat() As String
        ' Four-digit year. GetGUI_TimeOfDay, GetFF_TimeOfDay and GetGUI_TimeStamp share this
        ' pattern, so text formatted by one is parsed back by another.
        Dim dt As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim tm As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Return "dd" & dt & "MM" & dt & "yyyy HH" & tm & "mm" & tm & "ss.fff"
    End Function

    '####################################################################################
    '########## PROFILUX data to GUI TimeStamp presentation transaltion ###################
    '####################################################################################

    Friend Shared Function GetGUI_DateTime(ByVal a_FFDate As String) As String
        ' Characters of a_FFDate: 0-3 seconds*1000+milliseconds, 4-5 minute, 6-7 hour, 8-9 day,
        ' 10-11 month, 12-13 year, each MSB first; the masks keep 6, 5, 5, 6 and 7 low bits. Parse
        ' errors return "".
        Dim tm As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Dim dt As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim s1 As String, s2 As String, s3 As String, s4 As String, s5 As String, s6 As String
        Try
            'For the PROFILUX day, month, hour, minute, second, 1/1000 of second - leading zero disappears - add it
            s6 = (Integer.Parse(HexTo_U16(a_FFDate, 0)) Mod 1000).ToString
            If s6.Length < 3 Then s6 = "0" & s6
            If s6.Length < 3 Then s6 = "0" & s6
            s5 = (Integer.Parse(HexTo_U16(a_FFDate, 0)) \ 1000).ToString
            If s5.Length < 2 Then s5 = "0" & s5
            s4 = (HexToByte(a_FFDate, 4) And CType(63, Byte)).ToString
            If s4.Length < 2 Then s4 = "0" & s4
            s3 = (HexToByte(a_FFDate, 6) And CType(31, Byte)).ToString
            If s3.Length < 2 Then s3 = "0" & s3
            s2 = (HexToByte(a_FFDate, 8) And CType(31, Byte)).ToString
            If s2.Length < 2 Then s2 = "0" & s2
            s1 = (HexToByte(a_FFDate, 10) And CType(63, Byte)).ToString
            If s1.Length < 2 Then s1 = "0" & s1
            'added 01.08.2007 when reading date without writing it to MU the date was treated as year 19min(bits 12..) see that top bit is
            Dim s0 As String = (HexToByte(a_FFDate, 12) And CType(127, Byte)).ToString
            If s0.Length < 2 Then s0 = "0" & s0
            'now add the recovered date
            Return s2 & dt & s1 & dt & s0 & " " & s3 & tm & s4 & tm & s5 & "." & s6
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inverse of GetGUI_DateTime. After spaces are removed the first eight characters must be the
    ''' two-digit day, month and year; the time needs "." and milliseconds. Any range or parse
    ''' failure returns "".
    ''' </summary>
    Friend Shared Function GetFF_Date(ByVal a_GUIDate As String) As String
        Dim FF_Result As String
        'the date may be either in the US date format m/d/y or in European format d.m.y depending on a Windows setting
        'Profilux stores time in the m/d/y hh:mm:ss.xxx mode and does not take decimals into account for decimal read in GUI
        Dim tm As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Dim dt As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Try
            Dim DatePart As String
            a_GUIDate = a_GUIDate.Replace(" ", "")
            DatePart = a_GUIDate.Substring(0, 8)
            Dim DayPart As String = a_GUIDate.Replace(DatePart, "")

            Dim s1 As String, s2 As String, s3 As String, s4 As String, s5 As String, s6 As String
            Dim TmpVal As Integer
            Dim TmpArr() As String
            TmpArr = DatePart.Split(CChar(dt))
            TmpVal = Integer.Parse(TmpArr(0))
            If TmpVal < 1 Or TmpVal > 31 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the day number
                s3 = GetHexFromLong(TmpVal, 2, True)
            End If
            TmpVal = Integer.Parse(TmpArr(1))
            If TmpVal < 1 Or TmpVal > 12 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the month
                s2 = GetHexFromLong(TmpVal, 2, True)
            End If
            TmpVal = Integer.Parse(TmpArr(2))
            If TmpVal > 99 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the year
                s1 = GetHexFromLong(TmpVal, 2, True)
            End If
            TmpArr = DayPart.Split(CChar(tm))
            TmpVal = Integer.Parse(TmpArr(0))
            If TmpVal > 23 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the hour
                s4 = GetHexFromLong(TmpVal, 2, True)
            End If
            TmpVal = Integer.Parse(TmpArr(1))
            If TmpVal > 59 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the minutes
                s5 = GetHexFromLong(TmpVal, 2, True)
            End If
            TmpArr = TmpArr(2).Split(CChar("."))
            ' Seconds and milliseconds share one field; 59.999 gives 59999, the largest value
            ' accepted.
            TmpVal = Integer.Parse(TmpArr(0)) * 1000 + Integer.Parse(TmpArr(1))
            If TmpVal > 59999 Then
                FF_Result = ""
                GoTo Out
            Else
                'we enter the value from GUI but we give the bits only the part that is defined for the 1000 of second
                s6 = GetHexFromLong(TmpVal, 4, True)
            End If
            ' E.g. "31.12.07 23:59:59.999" with "." as date separator gives
            ' "EA5F"+"3B"+"17"+"1F"+"0C"+"07".
            FF_Result = s6 & s5 & s4 & s3 & s2 & s1
            GoTo Out
        Catch
            FF_Result = ""
        End Try
Out:
        Return FF_Result
    End Function

    ''' <summary>
    ''' Characters 0-7 are milliseconds and 8-11 a day count, counted from 01.01.1984 (year 1 plus
    ''' 1983 years). E.g. "0036EE800001" gives 02.01.1984 01:00:00.000.
    ''' </summary>
    Friend Shared Function GetGUI_TimeOfDay(ByVal a_TiOfDay As String) As String
        Dim TmpVal As Long
        Dim TmpDayCt As Integer
        Dim StartDate As New Date
        Dim ResDate As Date
        Try
            StartDate = StartDate.AddYears(1983)
            TmpVal = Int64.Parse(HexTo_U32(a_TiOfDay, 0))
            TmpDayCt = Integer.Parse(HexTo_U16(a_TiOfDay, 8))
            ResDate = StartDate.AddDays(TmpDayCt)
            ResDate = ResDate.AddMilliseconds(TmpVal)
            GetGUI_TimeOfDay = ResDate.ToString(GetFFTimeOfDayFormat)
        Catch
            GetGUI_TimeOfDay = ""
        End Try
    End Function

    ''' <summary>
    ''' Inverse of GetGUI_TimeOfDay; the input must match GetFFTimeOfDayFormat in the current
    ''' culture. Only the low 16 bits of the day count are kept. Failures return "".
    ''' </summary>
    Friend Shared Function GetFF_TimeOfDay(ByVal a_GUITiOfDay As String) As String
        Dim TmpDayCt As Integer
        Dim EnteredDate As New Date
        Dim StartDate As New Date
        Try
            StartDate = StartDate.AddYears(1983)
            EnteredDate = Date.ParseExact(a_GUITiOfDay, GetFFTimeOfDayFormat, Nothing)
            Dim TmpTimeSpan As TimeSpan = EnteredDate.Subtract(StartDate)
            TmpDayCt = TmpTimeSpan.Days
            Dim TmpTime As Long = ((TmpTimeSpan.Hours * 3600) + (TmpTimeSpan.Minutes * 60) + TmpTimeSpan.Seconds()) * 1000 + TmpTimeSpan.Milliseconds()
            GetFF_TimeOfDay = GetHexFromLong(TmpTime, 8, True) & GetHexFromLong(TmpDayCt, 4, True)
        Catch
            GetFF_TimeOfDay = ""
        End Try
    End Function

    ''' <summary>
    ''' Same 8+4 digit layout, returned as "days#value", e.g. "0000003C0002" gives "2#60".
    ''' </summary>
    Friend Shared Function GetGUI_TimeDifference(ByVal a_TiDiff As String) As String
        Dim TmpVal As Long
        Dim TmpDayCt As Integer
        Try
            'The PROFILUX date record contains X seconds
            TmpVal = Int64.Parse(HexTo_U32(a_TiDiff, 0))
            TmpDayCt = Int32.Parse(HexTo_U16(a_TiDiff, 8))
            GetGUI_TimeDifference = TmpDayCt.ToString & "#" & TmpVal.ToString
        Catch
            GetGUI_TimeDifference = ""
        End Try
    End Function

    ''' <summary>
    ''' Accepts days 0 to 65535 and seconds 0 to 268435455 (2^28 - 1); anything else, or a missing
    ''' "#", returns "".
    ''' </summary>
    Friend Shared Function GetFF_TimeDifference(ByVal a_GUITimeDiff As String) As String
        Dim TmpArr() As String
        Dim TmpDayCt As Integer
        Dim TmpSec As Long
        Try
            TmpArr = a_GUITimeDiff.Split(CChar("#"))
            TmpDayCt = Integer.Parse(TmpArr(0))
            TmpSec = Int64.Parse(TmpArr(1))
            If (TmpDayCt >= 65536) Or TmpDayCt < 0 Then
                Return ""
            End If
            If (TmpSec >= 268435456L) Or TmpSec < 0 Then  'check for range exceeding 2 ^ 28
                Return ""
            End If
            GetFF_TimeDifference = GetHexFromLong(TmpSec, 8, True) & GetHexFromLong(TmpDayCt, 4, True)
        Catch
            GetFF_TimeDifference = ""
        End Try
    End Function

    ''' <summary>
    ''' The whole string is read MSB first; 16 digits with the top bit set give a negative value,
    ''' e.g. "FFFFFFFFFFFFFFFF" gives "-1".
    ''' </summary>
    Friend Shared Function GetGUI_TimeValue(ByVal a_TimeValue As String) As String
        Try
            'The PROFILUX time value record is expressed in 1/2^15
            GetGUI_TimeValue = GetLongFromHex(a_TimeValue, True).ToString
        Catch
            GetGUI_TimeValue = ""
        End Try
    End Function

    ''' <summary>
    ''' Always 16 digits, so negative values round-trip: -1 gives "FFFFFFFFFFFFFFFF".
    ''' </summary>
    Friend Shared Function GetFF_TimeValue(ByVal a_GUITimeValue As String) As String
        Try
            'Enter the bits only corresponding to the relevant time value
            GetFF_TimeValue = GetHexFromLong(Int64.Parse(a_GUITimeValue), 16, True)
        Catch
            GetFF_TimeValue = ""
        End Try
    End Function

    ''' <summary>
    ''' The raw count divided by 32 is taken as milliseconds from 01.01.1972 (year 1 plus 1971
    ''' years); e.g. hex 20 gives 01.01.1972 00:00:00.001.
    ''' </summary>
    Friend Shared Function GetGUI_TimeStamp(ByVal a_TimeValue As String) As String
        Dim StartDate As New Date
        Dim ResDate As Date
        Dim AdvanceTS As TimeSpan
        Try
            Dim Millisecs As Double
            Millisecs = GetLongFromHex(a_TimeValue, True)
            Millisecs /= 2 ^ 5  'PROFILUX internal setting
            AdvanceTS = TimeSpan.FromMilliseconds(Millisecs)
            StartDate = StartDate.AddYears(1971)
            ResDate = StartDate.Add(AdvanceTS)
            GetGUI_TimeStamp = ResDate.ToString(GetFFTimeOfDayFormat)
        Catch
            GetGUI_TimeStamp = ""
        End Try
    End Function

    ''' <summary>
    ''' A missing file shows a warning and returns Nothing, so callers must test the result; readXml
    ''' errors are not caught here.
    ''' </summary>
    Friend Shared Function GetTable(ByVal a_FileName As String, ByVal a_TableName As String, _
                                    ByVal a_env As IAppEnvironment) As CTurboDataTable
        Dim l_Path As String = a_env.AppPath & "\XMLData\" & a_FileName
        Dim l_Dataset As New CTurboDataSet

        If IO.File.Exists(l_Path) Then
            l_Dataset.readXml(l_Path)
        Else
            FrameMessage(a_env, "File not found! - " & l_Path, "$cpt_IFC300FlowDTM", _
             MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return Nothing
        End If

        Return l_Dataset.getTable(a_TableName)

    End Function

    ''' <summary>
    ''' String.Empty for a missing key cannot be told apart from an empty stored value.
    ''' </summary>
    Public Shared Function GetItem( _
        ByVal a_Table As CTurboDataTable, _
        ByVal a_ItemCol As String, _
        ByVal a_KeyCol As String, _
        ByVal a_key As String) As String


        Dim l_RowIndex As Integer = a_Table.findRowIndex(a_Table.indexOfColumn(a_KeyCol), a_key)

        If l_RowIndex <> -1 Then
            Return a_Table.getItem(a_ItemCol, l_RowIndex)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Always reads DTMDataModel.xml. Builds "a1:b1;a2:b2" from the two columns of every row,
    ''' dropping the final ";". Errors are shown and give String.Empty.
    ''' </summary>
    Friend Shared Function GetValueList(ByVal a_TableName As String, ByVal a_Name1 As String, _
                            ByVal a_Name2 As String, ByVal a_env As IAppEnvironment) As String
        Dim l_ValueList As String = String.Empty
        Try
            Dim l_dt As CTurboDataTable = GetTable("DTMDataModel.xml", a_TableName, a_env)
            If Not IsNothing(l_dt) Then
                For i As Integer = 0 To l_dt.getRowCount - 1
                    l_ValueList = l_ValueList & l_dt.getItem(a_Name1, i) & ":" & l_dt.getItem(a_Name2, i) & ";"
                Next
                If l_ValueList <> String.Empty Then l_ValueList = l_ValueList.Remove(l_ValueList.Length - 1, 1)
            End If
            Return l_ValueList
        Catch ex As Exception
            FrameMessage(a_env, ex.Message, ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Splits rows at ";" and columns at the first ":", so "1:mm;2:a:b" gives
    ''' {"1","mm"},{"2","a:b"}. An item without ":" makes the call return Nothing.
    ''' </summary>
    Friend Shared Function ValueListToArray(ByVal a_VList As String) As String(,)
        Try
            Dim parts() As String = Split(a_VList, ";")
            Dim values() As String = New String(1) {}
            Dim result(parts.Length - 1, 1) As String
            For i As Integer = 0 To parts.Length - 1
                values = Split(parts(i), ":")
                result(i, 0) = values(0)
                result(i, 1) = parts(i).Remove(0, values(0).Length + ":".Length)
            Next
            Return result
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#Region "Conversions"
    ''' <summary>
    ''' Case-insensitive; odd lengths fail, and an empty string passes.
    ''' </summary>
    Friend Shared Function IsValidHexString(ByVal a_str As String) As Boolean
        If (a_str.Length Mod 2) <> 0 Then Return False
        a_str = a_str.ToLower
        For i As Integer = 0 To (a_str.Length - 1)
            Dim DgtStr As String = a_str.Substring(i, 1)
            If DgtStr >= "0" AndAlso DgtStr <= "9" Then Continue For
            If DgtStr >= "a" AndAlso DgtStr <= "f" Then Continue For
            Return False
        Next
        Return True
    End Function

    ' Decodes a character from the range 0-9, a-f, A-F into a byte.
    ' The decoding will stop at 0 for invalid input characters.
    Private Shared Function DecodeNibble(ByVal a_c As Char) As Byte
        Dim Result As Byte = 0
        Try
            Select Case a_c
                Case "0"c To "9"c
                    Result = CByte(AscW(a_c) - AscW("0"c))
                Case "A"c To "F"c
                    Result = CType(AscW(a_c) - AscW("A"c) + 10, Byte)
                Case "a"c To "f"c
                    Result = CType(AscW(a_c) - AscW("a"c) + 10, Byte)
                Case Else
                    Return 0
            End Select
            Return Result
        Catch ex As Exception
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' a_StartPos counts characters, not bytes. A start leaving fewer than two characters gives
    ''' Nothing, which is 0 for Byte. E.g. ("001F", 2) gives 31.
    ''' </summary>
    Friend Shared Function HexToByte(ByVal a_HexStr As String, ByVal a_StartPos As Integer) As Byte
        ' Could have done Convert.FromBase64String(hex). but it doesn't respect the spec and doesn't stop on error.
        ' Running time o(n)
        ' No buffer allocation

        If a_StartPos < 0 Or a_StartPos > (a_HexStr.Length - 2) Then Return Nothing
        Try
            Return CType((DecodeNibble(a_HexStr.Chars(a_StartPos)) * 16) + DecodeNibble(a_HexStr.Chars(a_StartPos + 1)), Byte)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'used for unsigned Short stored as two bytes (16 bits) [0..0xFFFF]
    '2's complement stores sing on 16th bit
    Friend Shared Function HexTo_U16(ByVal a_HexStr As String, ByVal a_StartPos As Integer) As String
        ' Big-endian: "0102" gives "258". Never negative; fewer than four characters from
        ' a_StartPos give "0".
        If a_StartPos < 0 Or a_StartPos > (a_HexStr.Length - 4) Then Return "0"
        Try
            Return ((HexToByte(a_HexStr, a_StartPos) * 256) + HexToByte(a_HexStr, a_StartPos + 2)).ToString
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    'used for unsigned Long stored as four bytes [0..0xFFFFFFFF
    '2's complement stores sign on 32nd bit
    Friend Shared Function HexTo_U32(ByVal a_HexStr As String, ByVal a_StartPos As Integer) As String
        ' Big-endian over eight characters: "00010000" gives "65536"; fewer than eight give "0".
        If a_StartPos < 0 Or a_StartPos > (a_HexStr.Length - 8) Then Return "0"
        Try
            Return ((CLng(HexToByte(a_HexStr, a_StartPos)) * 16777216) + _
                      (HexToByte(a_HexStr, a_StartPos + 2) * 65536) + _
                      (HexToByte(a_HexStr, a_StartPos + 4) * 256) + _
                      HexToByte(a_HexStr, a_StartPos + 6)).ToString
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Reverses the order of two-character pairs: "A1B2C3" gives "C3B2A1". Expects an even length.
    ''' </summary>
    Friend Shared Function RotateHexString(ByVal a_str As String) As String
        ' reverses the order of bytes in a hex. string
        Dim Result As String = ""
        For i As Integer = a_str.Length - 2 To 0 Step -2
            Result = Result & a_str.Substring(i, 2)
        Next i
        Return Result
    End Function

    ''' <summary>
    ''' With a_MSB_First False the bytes are reversed first, so "0100" reads as 1. Long.Parse throws
    ''' on empty or non-hex input.
    ''' </summary>
    Friend Shared Function GetLongFromHex(ByVal a_Hex As String, ByVal a_MSB_First As Boolean) As Long
        If Not a_MSB_First Then a_Hex = RotateHexString(a_Hex)
        Const NumStyle As Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingWhite Or _
                                    Globalization.NumberStyles.AllowHexSpecifier Or Globalization.NumberStyles.AllowTrailingWhite
        Return Long.Parse(a_Hex, NumStyle)
    End Function

    ''' <summary>
    ''' Formats as 16 two's-complement hex digits and keeps the last a_StrLen, so (300, 2) gives
    ''' "2C" and (-1, 4) gives "FFFF"; longer lengths are zero-padded, up to 48. With a_MSB_First
    ''' False, (258, 4) gives "0201".
    ''' </summary>
    Friend Shared Function GetHexFromLong(ByVal a_Long As Long, ByVal a_StrLen As Integer, ByVal a_MSB_First As Boolean) As String
        Dim Result As String = String.Format("{0:X16}", a_Long)
        If Result.Length >= a_StrLen Then
            Result = Result.Remove(0, Result.Length - a_StrLen)
        Else
            Dim LeadZeros As String = ("00000000000000000000000000000000").Substring(0, a_StrLen - Result.Length)
            Result = LeadZeros & Result
        End If
        If Not a_MSB_First Then Result = RotateHexString(Result)
        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Formats the number in a_Value (text with "." or "," as decimal mark) with the C printf format
    ''' a_cFormat, e.g. ("2.5", "%3.2lf") gives "2.50" (always with "."). An empty format, or text that is no
    ''' number, gives a_Value unchanged.
    ''' </summary>
    Friend Shared Function GetFormattedValue(ByVal a_Value As String, ByVal a_cFormat As String) As String
        Dim l_Value As String = a_Value
        If String.IsNullOrEmpty(a_cFormat) OrElse Not SetDecimalSeparator(l_Value) Then Return a_Value
        Return String.Format(New CAnsiCFormatter.CAnsiCFormatter.CAnsiCFormatProvider, "{0:" & a_cFormat & "}", CDbl(l_Value))
    End Function

    ''' <summary>
    ''' Replaces "." and "," in a_Value by the current culture's decimal separator, so that CDbl reads it.
    ''' False when the text is then no number (NaN included).
    ''' </summary>
    Friend Shared Function SetDecimalSeparator(ByRef a_Value As String) As Boolean
        If a_Value Is Nothing Then Return False
        Dim l_Separator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        a_Value = a_Value.Replace(".", l_Separator).Replace(",", l_Separator)
        Dim l_Number As Double
        Return Double.TryParse(a_Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, l_Number) _
            AndAlso Not Double.IsNaN(l_Number)
    End Function
End Class
End Namespace
