' Shared callback functions that take a positional argument array plus an environment, and return
' a Boolean verdict, a display string or a GUI control. Each callback reads its inputs by index
' from a_args, so the order in which the caller lists arguments is part of its contract. Bit &H80
' of a status argument recurs as a write-protection or write-lock flag in the protection and
' block-mode callbacks. GlobalValidate and PostEdit_BlockMode both route into PostRead_BlockMode,
' which shows or hides a block's dependent items. The converters turn values to and from a display
' form and fall back to a supplied default when conversion fails.
Imports IKS.DTM.PrivateFunctions
Imports C1.Common
Imports System.math


Namespace GeneralUse

    ''' <summary>
    ''' Holds only Shared functions with the same (a_args, a_env) signature and no instance state;
    ''' the only state that outlives a call is the pair of Static flags in PostEdit_BlockMode.
    ''' </summary>
    Public Class CFunctionCalls

        ''' <summary>
        ''' Splits a_args into groups ended by an "ENDSTRUCT" argument and runs PostRead_BlockMode
        ''' on each group, so hidden and read-only flags match the loaded block mode; it returns
        ''' True in every case, so it never rejects the data.
        ''' </summary>
        Public Shared Function GlobalValidate(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            Dim l_args() As IFunctionArgument

            ' Validating only during load from file. 
            If (a_env.CurrentAction = TCurrentAction.ae_OPENDEVICEFILE Or _
                a_env.CurrentAction = TCurrentAction.ae_NOTHING) Then

                ' searching for ENDSTRUCT strings that showes the end of a structure
                ' this functions are only supportet if they are at the beginning of a array.
                ' that has to be done, because otherwise it would confuse the system.
                Dim l_run As Integer = 1
                ' Starts as an empty array; it is rebuilt from scratch whenever a new group begins
                ' (l_index = 0).
                ReDim l_args(-1)
                Dim l_index As Integer = 0
                While l_run < a_args.Length
                    If (a_args(l_run).Value = "ENDSTRUCT") Then
                        PostRead_BlockMode(l_args, a_env)
                        ' Resetting l_index makes the next non-marker argument start a fresh
                        ' group. Arguments after the last "ENDSTRUCT" are collected but never
                        ' passed on.
                        l_index = 0
                    Else
                        If (l_index = 0) Then
                            ' A new group always starts with a_args(0) at index 0 and the current
                            ' argument at index 1; for example, a_args = {base, p1, p2, ENDSTRUCT}
                            ' yields the group {base, p1, p2}.
                            ReDim l_args(1)
                            'first parameter is the base parameter, has to be at the beginning of the array
                            l_args(0) = a_args(0)
                            l_index = 1
                        Else
                            ' Later members each grow the array by one slot while keeping the
                            ' earlier entries.
                            ReDim Preserve l_args(l_index)
                        End If
                        l_args(l_index) = a_args(l_run)
                        l_index = l_index + 1
                    End If
                    l_run = l_run + 1
                End While
            End If

            Return True
        End Function

        ''' <summary>
        ''' Blocks the write when bit &amp;H80 of a_args(0) is set; for example, 0x85 returns False
        ''' and 0x05 returns True.
        ''' </summary>
        Public Shared Function PreWrite_CheckProtection(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            'if protection on, you cant write
            If ((a_args(0).IntValue And &H80) <> 0) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Compares four arguments, in order, with the integer in their DefaultValue text and
        ''' reports only the first mismatch, using translated texts; an unparsable DefaultValue
        ''' makes Integer.Parse throw, and nothing here catches it.
        ''' </summary>
        Public Shared Function DeviceValidation(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                  ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            Dim l_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator
            Dim l_ErrorMsg As String = ""

            ' The translator is built and loaded on every call, and the dictionary has to be added
            ' before RunTranslation so that GetEntry can find these keys.
            l_Translator = New JALDETO.GUI.CJaldetoPrivateGUITranslator(a_env)
            l_Translator.AddDictionaryFile("PrFunc_ff45d001")
            l_Translator.RunTranslation(a_env.Language)

            If Integer.Parse(a_args(0).DefaultValue) <> a_args(0).IntValue Then
                l_ErrorMsg = l_Translator.GetEntry("msg_DifferentManufacturer")
            ElseIf Integer.Parse(a_args(1).DefaultValue) <> a_args(1).IntValue Then
                l_ErrorMsg = l_Translator.GetEntry("msg_DifferentInstrument")
            ElseIf Integer.Parse(a_args(2).DefaultValue) <> a_args(2).IntValue Then
                l_ErrorMsg = l_Translator.GetEntry("msg_DifferentDeviceRevision")
            ElseIf Integer.Parse(a_args(3).DefaultValue) <> a_args(3).IntValue Then
                l_ErrorMsg = l_Translator.GetEntry("msg_DifferentDDRevision")
            End If

            ' An empty message means all four values matched their defaults.
            If l_ErrorMsg <> "" Then
                a_env.ShowMessage(l_ErrorMsg, l_Translator.GetEntry("cap_Validation"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Only warns, and only while uploading, when bit &amp;H80 of a_args(0) is set; it always
        ''' returns True, so reading goes on either way.
        ''' </summary>
        Public Shared Function PostRead_AccessProtection(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            If a_env.CurrentAction = TCurrentAction.ae_UPLOADING Then
                If ((a_args(0).IntValue And &H80) <> 0) Then
                    CUtils.FrameMessage(a_env, "$msg_WritingIsImpossible", "$cap_ParameterProtection", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' a_args(0) selects the action on bit &amp;H80 of a_args(1): 1 clears it (0x85 becomes
        ''' 0x05), 2 sets it (0x05 becomes 0x85), and any other value leaves it as it is.
        ''' </summary>
        Public Shared Function PostWrite_WriteLock(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            'if 0x80 is set on second parameter, write-lock is on, if not off
            If a_args(0).IntValue = 1 Then
                a_args(1).IntValue = a_args(1).IntValue And (Not &H80)
            ElseIf a_args(0).IntValue = 2 Then
                a_args(1).IntValue = a_args(1).IntValue Or &H80
            End If
            Return True
        End Function

        ''' <summary>
        ''' When a_args(0) is non-zero, this builds a_args(3) as a prefix followed by a_args(1)
        ''' parsed as a Long and formatted by GetHexFromLong with a_args(4) and True as its further
        ''' arguments.
        ''' </summary>
        Public Shared Function ConvertUnsigned_ToHex( _
                        ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                ' into hex
                Try
                    Return a_args(3).Value & CUtils.GetHexFromLong(Long.Parse(a_args(1).Value), a_args(4).IntValue, True)
                Catch ex As Exception
                    ' A value that cannot be parsed as a Long falls back to the plain text of
                    ' a_args(2).
                    Return a_args(2).Value
                End Try
            Else
                ' we show always a hex value!
                Return a_args(2).Value
            End If
        End Function

        ''' <summary>
        ''' Checks the block mode in a_args(0) against a constant bit field. Modes 0 and 1 need
        ''' every target-mode bit, and modes 1 and 2 need every normal-mode bit; for example, target
        ''' bits 0x06 and a constant field of 0x04 give 0x04 &lt;&gt; 0x06, which is inconsistent.
        ''' </summary>
        Public Shared Function PostEdit_BlockMode(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                    ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean
            Dim l_CurrentMode As Integer = a_args(0).IntValue

            Dim l_TargetMode_Bit As Integer = a_args(1).IntValue
            Dim l_Constant_BitField As Integer = a_args(2).IntValue
            Dim l_NormalMode_Bit As Integer = a_args(3).IntValue

            Dim l_ErrorMsg As String = ""
            Dim l_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator
            ' Static locals in a Shared function are kept across all calls, so each warning is
            ' shown once and comes back only after its condition has cleared and then failed
            ' again.
            Static l_TargetMode_Bit_isInconsistent As Boolean = False
            Static l_NormalMode_Bit_isInconsistent As Boolean = False

            l_Translator = New JALDETO.GUI.CJaldetoPrivateGUITranslator(a_env)
            l_Translator.AddDictionaryFile("PrFunc_ff45d001")
            l_Translator.RunTranslation(a_env.Language)

            ' Mode 1 takes part in both checks, so one message can hold both texts separated by
            ' new lines.
            If (l_CurrentMode = 0 Or l_CurrentMode = 1) Then
                If (l_Constant_BitField And l_TargetMode_Bit) <> l_TargetMode_Bit Then
                    If Not l_TargetMode_Bit_isInconsistent Then
                        l_ErrorMsg = l_Translator.GetEntry("msg_TargetMode_IsInconsistent") & vbNewLine
                        l_TargetMode_Bit_isInconsistent = True
                    End If
                Else
                    l_TargetMode_Bit_isInconsistent = False
                End If
            End If

            If (l_CurrentMode = 2 Or l_CurrentMode = 1) Then
                If (l_Constant_BitField And l_NormalMode_Bit) <> l_NormalMode_Bit Then
                    If Not l_NormalMode_Bit_isInconsistent Then
                        l_ErrorMsg = l_ErrorMsg & l_Translator.GetEntry("msg_NormalMode_IsInconsistent") & vbNewLine
                        l_NormalMode_Bit_isInconsistent = True
                    End If
                Else
                    l_NormalMode_Bit_isInconsistent = False
                End If
            End If

            ' The closing "please correct" text is added only when at least one new inconsistency
            ' was found; the function still returns True, so the edit is kept.
            If (l_ErrorMsg <> "") Then
                l_ErrorMsg = l_ErrorMsg & l_Translator.GetEntry("msg_PleaseCorrect")
                a_env.ShowMessage(l_ErrorMsg, l_Translator.GetEntry("cap_ParametersInconsistent"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If

            ' In mode 0 the visible and read-only state of the dependent items is refreshed with
            ' the same argument layout.
            If l_CurrentMode = 0 Then
                PostRead_BlockMode(a_args, a_env)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Works only in mode 0 (a_args(0) = 0): the items from index 5 to l_LastIndex - 1 become
        ''' visible and read-only, and the items from l_LastIndex on become hidden and editable.
        ''' </summary>
        Public Shared Function PostRead_BlockMode( _
            ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean

            If a_args(0).IntValue = 0 Then
                Dim l_LastIndex As Integer
                ' Bit &H80 of a_args(1) reveals every item from index 5 on; otherwise bit &H10
                ' reveals a_args(4) items. For example, a_args(4) = 3 gives l_LastIndex = 8, so
                ' items 5 to 7 are shown and items 8 and above are hidden.
                If (a_args(1).IntValue And &H80) <> 0 Then
                    l_LastIndex = a_args.Length
                ElseIf (a_args(1).IntValue And &H10) <> 0 Then
                    l_LastIndex = 5 + a_args(4).IntValue
                Else
                    ' With neither bit set, l_LastIndex = 5, so the first loop does nothing and
                    ' every item is hidden.
                    l_LastIndex = 5
                End If

                Dim l_index As Integer
                For l_index = 5 To l_LastIndex - 1
                    a_args(l_index).TreeItemFlags = a_args(l_index).TreeItemFlags And (Not TTreeItemFlags.ftf_HIDDEN_ITEM)
                    a_args(l_index).TreeItemFlags = a_args(l_index).TreeItemFlags Or TTreeItemFlags.ftf_READ_ONLY_ITEM
                Next

                For l_index = l_LastIndex To a_args.Length - 1
                    a_args(l_index).TreeItemFlags = a_args(l_index).TreeItemFlags And (Not TTreeItemFlags.ftf_READ_ONLY_ITEM)
                    a_args(l_index).TreeItemFlags = a_args(l_index).TreeItemFlags Or TTreeItemFlags.ftf_HIDDEN_ITEM
                Next
            End If

            Return True
        End Function


        ''' <summary>
        ''' Allows the write when bit &amp;H80 of a_args(1) is set. With only &amp;H40 set, it
        ''' allows the write only when a_args(0) is zero or negative, and with neither bit set it
        ''' refuses.
        ''' </summary>
        Public Shared Function PreWrite_BlockModeDependentParameter( _
            ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean

            If (a_args(1).IntValue And &H80) <> 0 Then
                ' writing is allowed anyway
                Return True
            ElseIf (a_args(1).IntValue And &H40) <> 0 Then
                If a_args(0).IntValue > 0 Then
                    Return False
                Else
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' a_args(0) non-zero turns on the warning dialogs, and any exception, such as too few
        ''' arguments, is caught and turned into False.
        ''' </summary>
        Public Shared Function VerifyConversionTable( _
            ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean

            Try
                Dim l_showError As Boolean = (a_args(0).IntValue <> 0)

                ' A non-zero size in a_args(1) has to equal a_args(2); zero means no size check,
                ' and the warning text is formatted with a_args(2).
                If (a_args(1).IntValue <> 0) And (a_args(1).IntValue <> a_args(2).IntValue) Then
                    If l_showError Then
                        a_env.ShowMessage(String.Format(CExtraction.GetTranslatedString(a_env, "PrFunc_ff45d001", "msg_ConvTable_TableSizeInvalid"), a_args(2).IntValue) _
                                                , "Conversion table", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    End If
                    Return False
                End If

                Dim l_index As Integer
                ' Each value from index 5 on has to be no greater than a_args(4); the first one
                ' above it ends the check with False, so at most one warning is shown.
                For l_index = 5 To a_args.Length - 1
                    'the x value output range has to be >= the x value input range
                    If a_args(l_index).DoubleValue > a_args(4).DoubleValue Then
                        If l_showError Then
                            a_env.ShowMessage(CExtraction.GetTranslatedString(a_env, "PrFunc_ff45d001", "msg_ConvTable_XValueRangeInvalid") _
                                                    , "Conversion table", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                        End If
                        Return False
                    End If
                Next
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns the date format from CUtils as the unit text, so the unit shown matches the
        ''' format ConvertFFDate produces.
        ''' </summary>
        Public Shared Function GetFFDateUnit(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            Return CUtils.GetFFDateFormat()
        End Function

        Public Shared Function GetFFTimeOfDayUnit(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                    ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            Return CUtils.GetFFTimeOfDayFormat()
        End Function

        ''' <summary>
        ''' These two units are fixed strings; the "days#ms" shape matches the "0000#00000000"
        ''' fallback in ConvertFFTimeDifference.
        ''' </summary>
        Public Shared Function GetFFTimeDifferenceUnit(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            Return "days#ms"
        End Function

        Public Shared Function GetFFTimeValueUnit(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                    ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            Return "1/32 ms"
        End Function

        ''' <summary>
        ''' a_args(0) gives the direction: non-zero converts the value in a_args(1) into display
        ''' text, and zero converts it back, with a_args(2) as the fallback.
        ''' </summary>
        Public Shared Function ConvertFFDate(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                Try
                    Return CUtils.GetGUI_DateTime(a_args(1).Value)
                Catch ex As Exception
                    ' AddYears(0) leaves the default DateTime unchanged, so a failed conversion
                    ' shows that value in the date format.
                    Dim l_time As New DateTime
                    l_time = l_time.AddYears(0)
                    Return l_time.ToString(CUtils.GetFFDateFormat())
                End Try
            Else
                Try
                    Dim l_ffStr As String = CUtils.GetFF_Date(a_args(1).Value)

                    ' An empty result is handled like a failed conversion: the fallback in
                    ' a_args(2) is returned.
                    If l_ffStr = "" Then
                        Return a_args(2).Value
                    End If

                    Return l_ffStr
                Catch ex As Exception
                    Return a_args(2).Value

                End Try
            End If
        End Function

        ''' <summary>
        ''' Same two-way pattern as ConvertFFDate, using the time-of-day helpers and format.
        ''' </summary>
        Public Shared Function ConvertFFTimeOfDay(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                Try
                    Return CUtils.GetGUI_TimeOfDay(a_args(1).Value)
                Catch ex As Exception
                    ' On failure this shows a fixed DateTime at midnight, formatted with the
                    ' time-of-day format.
                    Dim l_time As New DateTime
                    l_time = l_time.AddYears(1983)
                    Return l_time.ToString(CUtils.GetFFTimeOfDayFormat())
                End Try
            Else
                Try
                    Dim l_ffStr As String = CUtils.GetFF_TimeOfDay(a_args(1).Value)

                    If l_ffStr = "" Then
                        Return a_args(2).Value
                    End If

                    Return l_ffStr
                Catch ex As Exception
                    Return a_args(2).Value
                End Try
            End If
        End Function

        ''' <summary>
        ''' Same two-way pattern, but a failed conversion to display text returns the fixed text
        ''' "0000#00000000".
        ''' </summary>
        Public Shared Function ConvertFFTimeDifference( _
                ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                ' into user friendly time
                Try
                    Return CUtils.GetGUI_TimeDifference(a_args(1).Value)
                Catch ex As Exception
                    Return "0000#00000000"
                End Try
            Else
                ' into ff time
                Try
                    Dim l_ffStr As String = CUtils.GetFF_TimeDifference(a_args(1).Value)
                    If l_ffStr = "" Then
                        Return a_args(2).Value
                    End If
                    Return l_ffStr
                Catch ex As Exception
                    Return a_args(2).Value
                End Try
            End If
        End Function

        ''' <summary>
        ''' Same two-way pattern; a failed conversion to display text returns "0".
        ''' </summary>
        Public Shared Function ConvertFFTimeValue( _
                ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                ' into user friendly time
                Try
                    Return CUtils.GetGUI_TimeValue(a_args(1).Value)
                Catch ex As Exception
                    Return "0"
                End Try
            Else
                ' into ff time
                Try
                    Dim l_ffStr As String = CUtils.GetFF_TimeValue(a_args(1).Value)
                    If l_ffStr = "" Then
                        Return a_args(2).Value
                    End If
                    Return l_ffStr
                Catch ex As Exception
                    Return a_args(2).Value
                End Try
            End If
        End Function

        ''' <summary>
        ''' Works one way only: when a_args(0) is zero, a_args(2) is returned unchanged, and a
        ''' failed conversion shows a fixed midnight DateTime in the time-of-day format.
        ''' </summary>
        Public Shared Function ConvertTimeValueToTimeStamp( _
            ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            If a_args(0).IntValue <> 0 Then
                Try
                    Return CUtils.GetGUI_TimeStamp(a_args(1).Value)
                Catch ex As Exception
                    Dim l_time As New DateTime
                    l_time = l_time.AddYears(1971)
                    Return l_time.ToString(CUtils.GetFFTimeOfDayFormat())
                End Try
            Else
                Return a_args(2).Value
            End If
        End Function


        ''' <summary>
        ''' This function converts the first value into other units, they are defined 
        ''' through the first parameter from the position 3 on, every second should be 
        ''' a text parameter which should take the converted value.
        ''' </summary>
        ''' <param name="a_args"></param>
        ''' <param name="a_env"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertToOtherUnits( _
                ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean

            ' One four-slot array is reused for each pair (unit argument at l_index, target at
            ' l_index + 1); each pass sends {a_args(0), unit, a_args(1), target} to
            ' DoUnitConversion.
            Try
                Dim l_ConvArgs(3) As IKS.DTM.PrivateFunctions.IFunctionArgument
                For l_index As Integer = 3 To a_args.Length - 1 Step 2
                    ' Every target is first seeded with the source value from a_args(2), and the
                    ' conversion then works on that copy.
                    a_args(l_index + 1).DoubleValue = a_args(2).DoubleValue
                    l_ConvArgs(0) = a_args(0)
                    l_ConvArgs(1) = a_args(l_index)
                    l_ConvArgs(2) = a_args(1)
                    ' The text of a_args(1) is saved before the conversion and written back
                    ' afterwards, so each pass starts from the same text.
                    Dim l_origString As String = a_args(1).Value
                    l_ConvArgs(3) = a_args(l_index + 1)
                    JALDETO.Conversion.CUnitConversion.DoUnitConversion(l_ConvArgs, a_env)
                    a_args(1).Value = l_origString
                Next
                Return True

            Catch ex As Exception
                a_env.ShowMessage(ex.Message, ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' a_args(0) to a_args(3) select which flag groups are managed. After them, "CTRLPAR" marks
        ''' the control parameter, the arguments that follow are compared with it, and "DEPPARS"
        ''' marks the start of the dependent parameters.
        ''' </summary>
        Public Shared Function DeactivateParameters( _
                    ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                            ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Boolean

            Dim l_DisableGUI As Boolean = (a_args(0).IntValue <> 0)
            Dim l_DisablePerster As Boolean = (a_args(1).IntValue <> 0)
            Dim l_DisableInversion As Boolean = (a_args(2).IntValue <> 0)
            Dim l_DisableTargetMode As Boolean = (a_args(3).IntValue <> 0)
            Dim l_IsActive As Boolean = False

            Dim l_ControlPar As IFunctionArgument = Nothing
            Dim l_index As Integer
            ' skip until control parameter is found
            For l_index = 4 To a_args.Length - 1
                ' The next argument after the marker becomes the control parameter; the loop's own
                ' increment then skips past it, so it is not compared with itself.
                If a_args(l_index).Value = "CTRLPAR" Then
                    ' found it, so save it 
                    l_index += 1
                    l_ControlPar = a_args(l_index)
                ElseIf a_args(l_index).Value = "DEPPARS" Then
                    l_index += 1
                    Exit For
                Else
                    ' check if parameter is based on ctrlpar
                    If Not IsNothing(l_ControlPar) Then
                        ' Any one match with the control parameter's IntValue is enough to make
                        ' the dependents active.
                        If l_ControlPar.IntValue = a_args(l_index).IntValue Then
                            l_IsActive = True
                        End If
                    End If
                End If
            Next

            ' Loop through all depending parameters and set the necessary masks
            For l_index = l_index To a_args.Length - 1
                Dim l_ParFlags As TParameterFlags = a_args(l_index).ParameterFlags
                If l_DisableGUI Then
                    ' When active, each managed group is switched one way: visible, normal-mode
                    ' read-only, not target-inverted, target-mode editable. When inactive, each is
                    ' switched the other way.
                    l_ParFlags = (IIf(l_IsActive, l_ParFlags And (Not TParameterFlags.pf_GUI_INVISIBLE), l_ParFlags Or TParameterFlags.pf_GUI_INVISIBLE))
                End If
                If l_DisablePerster Then
                    l_ParFlags = (IIf(l_IsActive, l_ParFlags Or TParameterFlags.pf_NORMALMODE_READONLY, l_ParFlags And (Not TParameterFlags.pf_NORMALMODE_READONLY)))
                End If
                If l_DisableInversion Then
                    l_ParFlags = (IIf(l_IsActive, l_ParFlags And (Not TParameterFlags.pf_TARGETMODE_INVERTED), l_ParFlags Or TParameterFlags.pf_TARGETMODE_INVERTED))
                End If
                If l_DisableTargetMode Then
                    l_ParFlags = (IIf(l_IsActive, l_ParFlags And (Not TParameterFlags.pf_TARGETMODE_READONLY), l_ParFlags Or TParameterFlags.pf_TARGETMODE_READONLY))
                End If

                a_args(l_index).ParameterFlags = l_ParFlags

            Next

            Return True
        End Function
        '-----------------------------------------------------------------------------------------------
        Public Shared Function GetRangeForDeviation(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            'Deviation Range = [0..|x|] or [-|x|..0], x = a_args(0) - a_args(1)
            'convert from a_args(0) and a_args(1) to single to avoid exception (throw exception)
            Dim l_setpoint As Single
            Dim l_actvalue As Single
            'string and function output
            Dim l_returntxt As String

            ' The two values are ordered first, but the Abs below makes the order irrelevant to
            ' the size of the range.
            If a_args(0).DoubleValue > a_args(1).DoubleValue Then
                l_setpoint = CUtils.AdjustDoubleToSingle(a_args(0).DoubleValue)
                l_actvalue = CUtils.AdjustDoubleToSingle(a_args(1).DoubleValue)
            Else
                l_setpoint = CUtils.AdjustDoubleToSingle(a_args(1).DoubleValue)
                l_actvalue = CUtils.AdjustDoubleToSingle(a_args(0).DoubleValue)
            End If

            'function call return value
            Try
                Dim l_difference As Single
                ' For example, 5 and 2 give a difference of 3, which yields "-3..0" when a_args(2)
                ' is 0 and "0..3" otherwise.
                l_difference = Math.Abs(l_setpoint - l_actvalue)

                ' A point is the decimal sign in any culture, as in GetRangePlusMinusPercent.
                If (a_args(2).IntValue = 0) Then
                    l_returntxt = (-l_difference).ToString.Replace(",", ".") & "..0"
                Else
                    l_returntxt = "0.." & l_difference.ToString.Replace(",", ".")
                End If
            Catch ex As System.Exception
                ' If the subtraction throws, the range becomes open-ended, using the Single limits
                ' on the side that a_args(2) selects.
                If (a_args(2).IntValue = 0) Then
                    l_returntxt = Single.MinValue.ToString & "..0"
                Else
                    l_returntxt = "0.." & Single.MaxValue.ToString
                End If
            End Try

            Return l_returntxt

        End Function
        '-----------------------------------------------------------------------------------------------
        '-----------------------------------------------------------------------------------------------
        Public Shared Function GetRangePlusMinusPercent(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As String
            'Range = [lower - a_args(2)%..upper + a_args(2)%]
            'convert from a_args(0) and a_args(1) to single to avoid exception (throw exception)
            Dim l_upper As Single
            Dim l_lower As Single

            ' The larger of the two values becomes the upper bound, so argument order does not
            ' matter.
            If a_args(0).DoubleValue > a_args(1).DoubleValue Then
                l_upper = CUtils.AdjustDoubleToSingle(a_args(0).DoubleValue)
                l_lower = CUtils.AdjustDoubleToSingle(a_args(1).DoubleValue)
            Else
                l_upper = CUtils.AdjustDoubleToSingle(a_args(1).DoubleValue)
                l_lower = CUtils.AdjustDoubleToSingle(a_args(0).DoubleValue)
            End If

            Try
                'Lower bound of range is reduced by a_args(2) percent
                l_lower = l_lower - System.Math.Abs(l_lower * CSng(a_args(2).DoubleValue / 100))
            Catch ex As System.Exception
                ' If a step throws, its bound falls back to the matching Single limit, while the
                ' other bound keeps its own result.
                l_lower = Single.MinValue
            End Try

            Try
                'Upper bound of range is raised by a_args(2) percent
                l_upper = l_upper + System.Math.Abs(l_upper * CSng(a_args(2).DoubleValue / 100))
            Catch ex As System.Exception
                l_upper = Single.MaxValue
            End Try

            ' Commas are replaced with '.', so the range text uses a point as the decimal sign in any
            ' culture.
            Return l_lower.ToString.Replace(",", ".") & ".." & l_upper.ToString.Replace(",", ".")
        End Function
        '-----------------------------------------------------------------------------------------------
        Public Shared Function ParameterProtection( _
                ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As IKS.DTM.PrivateFunctions.IExternGUIControl

            ' Builds a new protection control from the same arguments and environment on every
            ' call.
            Return New CFFParameterProtection(a_args, a_env)
        End Function

        Public Shared Function ViewMeasurement( _
                ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                        ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As IKS.DTM.PrivateFunctions.IExternGUIControl

            ' Builds a new measurement view from the arguments and environment on every call.
            Return New CFFMeasurement(a_args, a_env)
        End Function
    End Class
End Namespace
