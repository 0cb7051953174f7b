' Runs a three-step wizard that either exports the device configuration held in the shared
' function-argument array to a records file, or imports such a file back into that array.
' StateChanged drives the steps. In Step0, Next picks a file through SelectFileName. An import is
' then read and checked by UploadDataFromFile into the m_Configuration, m_Conversion,
' m_EmptySpectrum and m_HeaderDeviceID fields. An export may instead start an asynchronous
' empty-spectrum read, and JobFinished moves the wizard on when it ends. In Step1 the import
' checkboxes choose which groups to copy. In Step2, Finish runs DoExport or DoImport, and a
' successful import is followed by UpdateUnitDependentValues and a data-update event.
' m_ActualState and UpdateGUI together decide which panel and controls are shown, and the
' constants below give the argument indexes the methods share.
Imports JALDETO.GUI

Imports JALDETO.Conversion

Imports MIDETRA.DTM.PrivateFunctions
Imports JALDETO.Devices.PrivateFunctions

''' <summary>
''' Is used to export/import configuration
''' </summary>
Public Class CExportImport_3
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Builds the wizard for a live device session. a_args must reach at least index SERVICE_ACCESS
    ''' (139), because that entry is read below.
    ''' </summary>
    Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)
        Me.InitializeComponent()

        ' The dictionary has to be registered before SetLanguage, so that every GetEntry lookup
        ' made there can resolve against it.
        Me.Translator.AddDictionaryFile("PrFunc_ff45d001")
        ' SetLanguage ends by calling UpdateGUI, so the Step0 panel is laid out here while
        ' m_ActualState still holds its default, Step0.
        Me.SetLanguage(a_env.Language())

        ' DoExport writes the constant itself rather than this box's text, and an import rejects
        ' any file whose FileId differs from it.
        Me.txtFileIdentification.Text = C_FILE_IDENTIFICATION ' OW5200 DATA 1.00
        Me.txtDeviceDescr.Text = "OPTIWAVE 5200"

        ' In Step1 of an import, UpdateGUI sets these Enabled values again, from the password flag
        ' and the loaded spectrum, so this user-level setting holds only until then.
        If a_env.UserLevel < 2 Then
            Me.cbEmptySpectrum.Enabled = False
            Me.cbServiceData.Enabled = False
            Me.cbCalibData.Enabled = False
        End If

        Me.rbActionImport.Checked = True

        ' A value of 1 counts as a service password already entered, so Step1 hides the password
        ' box and enables the service and calibration boxes.
        If a_args(SERVICE_ACCESS).IntValue() = 1 Then
            Me.m_ServicePasswordEntered = True
        End If

    End Sub 'New 

    ''' <summary>
    ''' Only the controls are built here. Unlike the other constructor, it loads no dictionary, sets
    ''' no language and reads no arguments.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Arguments 0 to 3 (DEVID_PRMS_NUM of them) hold the converter, sensor and HMI firmware
    ''' versions and the serial number, and DoImport writes all four on every import.
    ''' </summary>
    Private Const FIRMWARE_VERSION As Integer = 0
    Private Const DEVID_PRMS_NUM As Integer = 4
    ''' <summary>
    ''' The configuration block covers arguments 4 to 45, which is 42 entries, exactly the range
    ''' DoImport fills when cbConfigData is ticked.
    ''' </summary>
    Private Const CFG_PRMS_OFFSET As Integer = 4
    Private Const CFG_PRMS_NUM As Integer = 42

    ''' <summary>
    ''' The conversion block is laid out as 46 point count, 47 length unit, 48 volume unit, then
    ''' levels at 49 to 78 and volumes at 79 to 108. That gives 3 + 2 × 30 = 63 entries, matching
    ''' CONVERSION_PRMS_NUM.
    ''' </summary>
    Private Const CONVERSION_PRMS_OFFSET As Integer = 46
    Private Const MAX_TABLE_SIZE As Integer = 30
    Private Const CONVERSION_PRMS_NUM As Integer = 63

    ''' <summary>
    ''' 46 + 63 = 109, so the upload parameters are arguments 0 through 108.
    ''' </summary>
    Private Const UPLOAD_PRMS_NUM As Integer = 109

    Private Const ANALYSEDATA_OFFSET As Integer = 109
    ''' <summary>
    ''' Passed to HBT_1.ReadEmptySpectrum as the argument index the spectrum read starts from.
    ''' </summary>
    Private Const ES_OFFSET As Integer = 123

    ''' <summary>
    ''' The constructor reads this entry as the service flag, and DoImport ORs IsEnabled into its
    ''' TreeItemFlags when service or calibration data is imported.
    ''' </summary>
    Private Const SERVICE_ACCESS As Integer = 139
    Private Const ACCESS_DIRS_NUM As Integer = 1

    ''' <summary>
    ''' After every import, 141 and 142 receive copies of the length and conversion unit codes from
    ''' arguments 5 and 6.
    ''' </summary>
    Private Const PREVIOUS_UNITS As Integer = 140
    Private Const PREVIOUS_LENGTH_UNIT_CODE As Integer = 141
    Private Const PREVIOUS_CONVERSION_UNIT_CODE As Integer = 142

    ''' <summary>
    ''' UpdateUnitDependentValues passes this entry first, then argument 5, then the values stored
    ''' at 144 to 153.
    ''' </summary>
    Private Const UNIT_DEPENDENT_CONSTANTS As Integer = 143


    ''' <summary>
    ''' This is header element 0 of every export and is compared with FileId on import. A mismatch
    ''' makes UploadDataFromFile fail before any field is changed.
    ''' </summary>
    Private Const C_FILE_IDENTIFICATION As String = "OW5200 DATA 1.00"

    ''' <summary>
    ''' The iteration count for the key derivation in IsServiceCode. It has to equal the count used
    ''' when the stored hashes were made, or no code will match.
    ''' </summary>
    Private Const SERVICE_CODE_ROUNDS As Integer = 10000


    ''' <summary>
    ''' UpdateGUI reads this to choose the visible panel, and Close refuses to close unless it is
    ''' Step0.
    ''' </summary>
    Private m_ActualState As eState
    ''' <summary>
    ''' These four fields are filled by UploadDataFromFile in Step0 and passed to DoImport in Step2.
    ''' They keep the last file read until another file replaces them.
    ''' </summary>
    Private m_HeaderDeviceID As CDeviceTrendStructures.SDeviceID
    Private m_Configuration As CDeviceTrendStructures.SConfiguration
    Private m_Conversion As CDeviceTrendStructures.SConversion
    Private m_EmptySpectrum As CDeviceTrendStructures.SEmptySpectrum
    ''' <summary>
    ''' Cleared on Step0 Next and at the start of JobFinished. Only a spectrum read that JobFinished
    ''' accepts leaves it non-empty for DoExport.
    ''' </summary>
    Private m_EmptySpectrumHex As String = ""

    Private m_LengthUnitFromImportFile As Integer
    ''' <summary>
    ''' Chosen in Step0. An import reads it at once, and an export writes to it only in Step2.
    ''' </summary>
    Private m_FileName As String
    ''' <summary>
    ''' No member of this class sets it back to False, so one accepted code unlocks the service
    ''' groups for the rest of the form's life.
    ''' </summary>
    Private m_ServicePasswordEntered As Boolean


    ''' <summary>
    ''' Closes only in Step0. During any other step it shows a warning and returns False, and the
    ''' form stays open.
    ''' </summary>
    Public Overrides Function Close() As Boolean

        If Me.m_ActualState = eState.Step0 Then
            ' Dispose(True) runs before the base Close, so the controls are released before the
            ' base class closes.
            Me.Dispose(True)
            Return MyBase.Close()
        Else
            With Translator()
                Me.AppEnvironment.ShowMessage(.GetEntry("msg_MethodInProgress"), .GetEntry("Ctrl_ExportImport"), MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End With

            Return False
        End If

    End Function

    ''' <summary>
    ''' Relabels the controls in the base class first and then here. Any exception stops the
    ''' relabelling at that point, is swallowed, and also skips the UpdateGUI call.
    ''' </summary>
    Public Overrides Sub SetLanguage(ByVal a_lng As String)
        Try
            MyBase.SetLanguage(a_lng)

            ' Returns early when the controls do not exist yet, for a call made before
            ' InitializeComponent has run.
            If IsNothing(Me.rbActionImport()) = True Then
                Exit Sub
            End If

            With Me.Translator
                Me.rbActionImport.Text = .GetEntry("ExpImp_Import")
                Me.rbActionExport.Text = .GetEntry("ExpImp_Export")
                Me.cbxExportES.Text = .GetEntry("ExpImp_WithEmptySpectrum")
                Me.lbl_ExportInfo.Text = .GetEntry("ExpImp_ExportInfo")


                Me.lblFileIdentification.Text = .GetEntry("ExpImp_FileID")
                Me.lblDeviceDescr.Text = .GetEntry("ExpImp_DeviceDescr")
                Me.lblFileComment.Text = .GetEntry("ExpImp_FileComment")

                Me.cbSelectAll.Text = .GetEntry("ExpImp_SelectAll")
                Me.cbConfigData.Text = .GetEntry("ExpImp_ConfigData")
                Me.cbConversionData.Text = .GetEntry("ExpImp_ConversionData")
                Me.cbEmptySpectrum.Text = .GetEntry("ExpImp_EmptySpectrum")
                Me.cbServiceData.Text = .GetEntry("ExpImp_ServiceData")
                Me.cbCalibData.Text = .GetEntry("ExpImp_CalibData")

                Me.lblSelectCalibData.Text = .GetEntry("ExpImp_SelectCalibData")

                ' This text is shown by the block-transfer control while the empty spectrum is
                ' being read.
                Me.HBT_1.TransferText = .GetEntry("txt_ES_ReadSpectrumCmpx")

            End With
            ' The step-specific headers are also taken from Translator, so UpdateGUI re-applies
            ' them in the new language.
            Me.UpdateGUI()
        Catch ex As Exception

        End Try
    End Sub

#Region "GUI"
    ''' <summary>
    ''' Hides all three panels, then shows only the one for m_ActualState, setting up its controls
    ''' for import or export. It runs after each state change, language change, action-radio change
    ''' and accepted password.
    ''' </summary>
    Private Sub UpdateGUI()
        Me.pnl_Step0.Visible = False
        Me.pnl_Step1.Visible = False
        Me.pnl_Step2.Visible = False
        Select Case Me.m_ActualState
            Case eState.Step0
                Me.lbl_Step0_Header.Text = Me.Translator.GetEntry("ExpImp_StartText")

                If Me.rbActionImport.Checked = True Then

                    Me.cbxExportES.Visible = False
                    Me.lbl_ExportInfo.Visible = False

                Else
                    ' Spectrum export is offered only when argument 0 has a non-empty
                    ' communication item. Otherwise the box is also unchecked, so Step0 Next can
                    ' never start a read without it.
                    Me.cbxExportES.Enabled = (Me.FunctionArguments(0).CommunicationItem <> "")
                    If Me.cbxExportES.Enabled = False Then
                        Me.cbxExportES.Checked = False
                    End If

                    Me.cbxExportES.Visible = True
                    Me.lbl_ExportInfo.Visible = True
                End If

                Me.pnl_Step0.Visible = True

            Case eState.Step1

                ' For an export, Step1 shows only HBT_1 while the spectrum read runs; the data
                ' selector is used only for imports.
                If Me.rbActionExport.Checked = True Then
                    Me.lbl_Step1_Header.Visible = False
                    Me.lbl_Step1_Bottom.Visible = False
                    Me.pnl_DataSelector.Visible = False
                    Me.HBT_1.Visible = True
                Else

                    Me.lbl_Step1_Header.Text = Me.Translator.GetEntry("ExpImp_SelectData")
                    Me.lbl_Step1_Bottom.Text = Me.Translator.GetEntry("ExpImp_PressNextToContinue")

                    If Not IsNothing(Me.m_EmptySpectrum) Then
                        ' The spectrum box can be ticked only when the loaded file's spectrum has
                        ' a non-zero SizeOfSpectrum. For example, a SizeOfSpectrum of 0 leaves it
                        ' disabled.
                        Me.cbEmptySpectrum.Enabled = Not Me.m_EmptySpectrum.SizeOfSpectrum.Equals(UShort.Parse("0"))
                    Else
                        Me.cbEmptySpectrum.Enabled = False
                    End If


                    ' Without the password, the service and calibration boxes are disabled, and an
                    ' emptied password box is shown. Entries typed there are checked by
                    ' txtEnterPassword_TextChanged.
                    If Me.m_ServicePasswordEntered = True Then
                        Me.cbServiceData.Enabled = True
                        Me.cbCalibData.Enabled = True
                        Me.txtEnterPassword.Visible = False
                        Me.lblSelectCalibData.Visible = False

                    Else
                        Me.cbServiceData.Enabled = False
                        Me.cbCalibData.Enabled = False
                        Me.txtEnterPassword.Text = ""
                        Me.txtEnterPassword.Visible = True
                        Me.lblSelectCalibData.Visible = True
                    End If

                    Me.lbl_Step1_Header.Visible = True
                    Me.lbl_Step1_Bottom.Visible = True
                    Me.pnl_DataSelector.Visible = True
                    Me.HBT_1.Visible = False
                End If

                Me.pnl_Step1.Visible = True

            Case eState.Step2

                ' For an export, the comments are editable and the file ID row is shown. For an
                ' import, they display what the file held and are read-only.
                If Me.rbActionExport.Checked = True Then
                    Me.lbl_Step2_Header.Text = Me.Translator.GetEntry("ExpImp_ExportFileInfo")
                    Me.lbl_Step2_Bottom.Text = Me.Translator.GetEntry("ExpImp_PressFinishForExport")
                    Me.lblCommentBlock.Text = Me.Translator.GetEntry("ExpImp_ExportCommentBlock")

                    Me.txtFileComment.Enabled = True
                    Me.txtCommentBlock.Enabled = True

                    Me.lblFileIdentification.Visible = True
                    Me.txtFileIdentification.Visible = True

                    ' An offset of 40 moves the remaining rows down to leave room for the file ID
                    ' row shown in export mode.
                    Me.AdjustControls(40)

                Else
                    Me.lbl_Step2_Header.Text = Me.Translator.GetEntry("ExpImp_ImportFileInfo")
                    Me.lbl_Step2_Bottom.Text = Me.Translator.GetEntry("ExpImp_PressFinishForImport")
                    Me.lblCommentBlock.Text = Me.Translator.GetEntry("ExpImp_ImportCommentBlock")

                    Me.txtFileComment.Enabled = False
                    Me.txtCommentBlock.Enabled = False

                    Me.lblFileIdentification.Visible = False
                    Me.txtFileIdentification.Visible = False

                    ' With the file ID row hidden, the rows start at the top of the panel.
                    Me.AdjustControls(0)

                End If

                Me.pnl_Step2.Visible = True
        End Select

    End Sub

    ''' <summary>
    ''' Stacks three label/text-box pairs 40 pixels apart, with each box directly under its label.
    ''' For example, a_Top 40 puts the labels at 40, 80 and 120.
    ''' </summary>
    Private Sub AdjustControls(ByVal a_Top As Integer)
        Me.lblDeviceDescr.Top = a_Top
        Me.txtDeviceDescr.Top = Me.lblDeviceDescr.Top + Me.lblDeviceDescr.Height

        Me.lblFileComment.Top = Me.lblDeviceDescr.Top + 40
        Me.txtFileComment.Top = Me.lblFileComment.Top + Me.lblFileComment.Height

        Me.lblCommentBlock.Top = Me.lblFileComment.Top + 40
        Me.txtCommentBlock.Top = Me.lblCommentBlock.Top + Me.lblCommentBlock.Height
    End Sub

#End Region

    '********************************************************************************************************
    '* Export functions
    '********************************************************************************************************
    Private Function SelectFileName() As String

        ' An empty result means the dialog was cancelled, the private dialog is disabled, or the
        ' chosen import file is missing. StateChanged treats "" as staying in Step0.
        SelectFileName = ""

        If Me.AppEnvironment.PrivateDialogEnabled = True Then
            If Me.rbActionExport.Checked = True Then
                ' Export uses the save dialog and import uses the open dialog, and both start in
                ' the user's documents folder.
                Me.dlgSaveFile.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

                If Me.dlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                    SelectFileName = Me.dlgSaveFile.FileName
                End If
            Else
                Me.dlgOpenFile.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

                If Me.dlgOpenFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                    SelectFileName = Me.dlgOpenFile.FileName

                    ' The chosen path is checked again for existence, and a missing file gives a
                    ' warning and an empty result.
                    If System.IO.File.Exists(SelectFileName) = False Then
                        Me.AppEnvironment.ShowMessage("File not found.", Translator.GetEntry("Ctrl_ExportImport"), MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                        SelectFileName = ""
                    End If
                End If
            End If
        Else
            ' With private dialogs disabled, only a message is shown and the result stays "".
            Me.AppEnvironment.ShowMessage(Translator.GetEntry("msg_PrivateDialogDisabled"), Translator.GetEntry("Ctrl_ExportImport"), MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End If

    End Function

    ''' <summary>
    ''' Writes the header strings, the comment block and the whole argument array through
    ''' CRecordsFile.ExportData.
    ''' </summary>
    Private Function DoExport(ByVal a_FileName As String) As Boolean

        Dim l_CRecordsFile As CRecordsFile = New CRecordsFile()
        ' New String(2) creates three elements, indexes 0 to 2. Element 0 must stay
        ' C_FILE_IDENTIFICATION, because UploadDataFromFile compares FileId against it.
        Dim l_strArray() As String = New String(2) {}

        l_strArray(0) = C_FILE_IDENTIFICATION
        l_strArray(1) = Me.txtFileComment.Text
        l_strArray(2) = Me.txtDeviceDescr.Text

        'EmptySpectrumHex
        Dim l_StoredSpectrumHex As String = Me.FunctionArguments(136).Value
        Me.FunctionArguments(136).Value = Me.m_EmptySpectrumHex

        ' Argument 136 holds m_EmptySpectrumHex, which is empty unless a spectrum read finished
        ' successfully in this run, only while the file is written; the stored spectrum is put
        ' back after. A file that cannot be written returns False.
        Try
            Call l_CRecordsFile.ExportData(a_FileName, l_strArray, Me.txtCommentBlock.Text, Me.FunctionArguments)
        Catch ex As Exception
            Return False
        Finally
            Me.FunctionArguments(136).Value = l_StoredSpectrumHex
        End Try
        Return True

    End Function


    '********************************************************************************************************
    '* Import functions
    '********************************************************************************************************
    Private Function UploadDataFromFile(ByVal a_FileName As String) As Boolean
        ' Returns False when the file cannot be opened, carries another identification, or lacks
        ' any of the three data structures. On success, the fields and the Step2 text boxes hold
        ' the file's contents.
        Dim l_CRecordsFile As CRecordsFile = New CRecordsFile()

        If l_CRecordsFile.OpenRecords(a_FileName, Me.AppEnvironment) = True Then

            ' A file with a different identification is rejected before any field or text box is
            ' changed.
            If l_CRecordsFile.FileId <> C_FILE_IDENTIFICATION Then
                Return False
            End If

            Me.txtFileComment.Text = l_CRecordsFile.FileComment
            Me.txtDeviceDescr.Text = l_CRecordsFile.DeviceDescription
            ' These three boxes are what Step2 displays, read-only, for an import.
            Me.txtCommentBlock.Text = l_CRecordsFile.CommentData()

            Me.m_Configuration = l_CRecordsFile.Configuration()
            Me.m_Conversion = l_CRecordsFile.Conversion()
            Me.m_EmptySpectrum = l_CRecordsFile.EmptySpectrum()

            '5200
            Me.m_HeaderDeviceID.FirmwareVersionConverter = l_CRecordsFile.ReadFirmwareVersionConverter
            Me.m_HeaderDeviceID.FirmwareVersionSensor = l_CRecordsFile.ReadFirmwareVersionSensor
            Me.m_HeaderDeviceID.FirmwareVersionHMI = l_CRecordsFile.ReadFirmwareVersionHMI
            Me.m_HeaderDeviceID.ConvertSerNum = l_CRecordsFile.ReadDeviceSerialNumber

            ' Close is called only on this path, after all values have been taken from the
            ' records.
            Call l_CRecordsFile.Close()
        Else
            Return False
        End If

        ' The fields have already been overwritten when this check runs. Any False result is
        ' reported by StateChanged as a corrupted file.
        If IsNothing(Me.m_Configuration) Or IsNothing(Me.m_Conversion) Or IsNothing(Me.m_EmptySpectrum) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies the groups ticked in Step1 from the file structures into the arguments, in this
    ''' order: configuration, conversion table, spectrum, service data, calibration data. After
    ''' those, the unit codes and device ID are written on every call. Any exception returns False,
    ''' and values written before it stay written.
    ''' </summary>
    Private Function DoImport(ByVal a_Cfg As CDeviceTrendStructures.SConfiguration, ByVal a_Conv As CDeviceTrendStructures.SConversion, ByVal a_Spec As CDeviceTrendStructures.SEmptySpectrum, ByVal a_DevId As CDeviceTrendStructures.SDeviceID) As Boolean
        Dim l_EmptySpectrumHex As String = ""

        Dim l_ConversionPoint As Double = 0.0
        Dim l_ConversionVolume As Double = 0.0

        Dim l_CntrConv1 As Integer
        Dim l_CntrConv2 As Integer
        Dim l_CntrConv3 As Integer

        Dim l_CRawConv As DTM.CRawConv
        Dim l_SizeOfSpectrum As Integer
        Dim l_cnt As Integer

        Try

            ' This check runs before any write, so a table with more than 30 points (for example
            ' 31) changes no argument at all.
            If Me.cbConversionData.Checked = True AndAlso a_Conv.PointsNum > MAX_TABLE_SIZE Then
                Return False
            End If

            If Me.cbConfigData.Checked = True Then
                ' Indexes 4 to 45 map one-to-one onto the configuration block that starts at
                ' CFG_PRMS_OFFSET.
                Me.FunctionArguments(4).Value = a_Cfg.Tag
                Me.FunctionArguments(5).IntValue = Convert.ToInt32(a_Cfg.LengthUnit)
                Me.FunctionArguments(6).IntValue = Convert.ToInt32(a_Cfg.ConversionUnit)

                Me.FunctionArguments(7).IntValue = CType(a_Cfg.DisplayLanguage, Integer)
                Me.FunctionArguments(8).IntValue = CType(a_Cfg.DisplayLengthUnit, Integer)
                Me.FunctionArguments(9).IntValue = CType(a_Cfg.DisplayVolumeUnit, Integer)

                Me.FunctionArguments(10).IntValue = CType(a_Cfg.OutputFct, Integer) 'Level or bottom
                Me.FunctionArguments(11).IntValue = CType(a_Cfg.OutputRange, Integer) 'output 4...20 mA
                Me.FunctionArguments(12).IntValue = CType(a_Cfg.OutputErrorDelay, Integer) 'Current alarm delay
                Me.FunctionArguments(13).IntValue = CType(a_Cfg.MeasuringMode, Integer) 'Liquid or solid

                Me.FunctionArguments(14).IntValue = CType(a_Cfg.TankType, Integer) 'Free space
                Me.FunctionArguments(15).IntValue = CType(a_Cfg.AntennaType, Integer)
                Me.FunctionArguments(16).IntValue = CType(a_Cfg.PipeEnable, Integer)

                Me.FunctionArguments(17).IntValue = CType(a_Cfg.OverfillDetectionEnable, Integer)
                Me.FunctionArguments(18).IntValue = CType(a_Cfg.MultipleReflectionEnable, Integer)
                Me.FunctionArguments(19).IntValue = CType(a_Cfg.EmptySpectrumEnable, Integer)

                Me.FunctionArguments(20).IntValue = CType(a_Cfg.PeakLostAlarm, Integer)
                Me.FunctionArguments(21).IntValue = CType(a_Cfg.TemperatureAlarm, Integer)
                Me.FunctionArguments(22).IntValue = CType(a_Cfg.OverfillAlarm, Integer)

                Me.FunctionArguments(23).IntValue = CType(a_Cfg.MiniAmplitudeRequired, Integer)
                Me.FunctionArguments(24).IntValue = CType(a_Cfg.MaxiAmplitudeRequired, Integer)
                Me.FunctionArguments(25).IntValue = Convert.ToInt32(a_Cfg.MiniPeakRequired)

                Me.FunctionArguments(26).DoubleValue = CType(a_Cfg.TankHeight, Double)
                Me.FunctionArguments(27).DoubleValue = CType(a_Cfg.TimeConstant, Double)
                Me.FunctionArguments(28).DoubleValue = CType(a_Cfg.CurrentScale_Min, Double)
                Me.FunctionArguments(29).DoubleValue = CType(a_Cfg.CurrentScale_Max, Double)

                Me.FunctionArguments(30).IntValue = Convert.ToInt32(a_Cfg.AntennaExtension)
                Me.FunctionArguments(31).IntValue = Convert.ToInt32(a_Cfg.DistancePiece)
                Me.FunctionArguments(32).DoubleValue = CType(a_Cfg.BlockingDistance, Double)

                Me.FunctionArguments(33).DoubleValue = CType(a_Cfg.PipeDiameter, Double)
                Me.FunctionArguments(34).DoubleValue = CType(a_Cfg.PipeHeight, Double)
                Me.FunctionArguments(35).DoubleValue = CType(a_Cfg.TracingVelocity, Double)

                Me.FunctionArguments(36).DoubleValue = CType(a_Cfg.EpsilonRProduct, Double)

                Me.FunctionArguments(37).DoubleValue = CType(a_Cfg.CorrectionOffset, Double)
                Me.FunctionArguments(38).DoubleValue = CType(a_Cfg.CorrectionFactor, Double)

                Me.FunctionArguments(39).DoubleValue = CType(a_Cfg.OverfillDetectionThreshold, Double)
                Me.FunctionArguments(40).DoubleValue = CType(a_Cfg.MiniPlausibleWindow, Double)
                Me.FunctionArguments(41).DoubleValue = CType(a_Cfg.MiniSweepFrequency, Double)

                Me.FunctionArguments(42).DoubleValue = CType(a_Cfg.MaxiSweepFrequency, Double)
                Me.FunctionArguments(43).DoubleValue = CType(a_Cfg.MaxiTankHeight, Double)

                Me.FunctionArguments(44).DoubleValue = CType(a_Cfg.MiniStillwell, Double)
                Me.FunctionArguments(45).DoubleValue = CType(a_Cfg.MaxiStillwell, Double)
            End If

            '2. Copy ConversionTable data
            If Me.cbConversionData.Checked = True Then

                ' CONVERSION_PRMS_OFFSET is 46, which holds the point count, with the units at 47
                ' and 48.
                Me.FunctionArguments(CONVERSION_PRMS_OFFSET).IntValue = CType(a_Conv.PointsNum, Integer)

                Me.FunctionArguments(47).IntValue = Convert.ToInt32(a_Conv.LengthUnit)
                Me.FunctionArguments(48).IntValue = Convert.ToInt32(a_Conv.VolumeUnit)

                ' The points are copied and the slots after the last filled on from it; a table
                ' without points zeroes the 60 slots.
                If a_Conv.PointsNum >= 1 Then
                    'copy of exist values
                    For l_CntrConv1 = 0 To a_Conv.PointsNum - 1
                        ' Point i, counted from 0, is stored at 49+i for the level and 79+i for
                        ' the volume, so the 30 slots of each column end at 78 and 108.
                        Me.FunctionArguments(49 + l_CntrConv1).DoubleValue = CType(a_Conv.Level(l_CntrConv1), Double)
                        Me.FunctionArguments(79 + l_CntrConv1).DoubleValue = CType(a_Conv.Volume(l_CntrConv1), Double)
                    Next

                    'estimation of level and volume
                    l_ConversionPoint = a_Conv.Level(a_Conv.PointsNum - 1)
                    l_ConversionVolume = a_Conv.Volume(a_Conv.PointsNum - 1)

                    'add others
                    For l_CntrConv2 = a_Conv.PointsNum To 29
                        ' Each filler slot is 1 above the one before. For example, with 3 points
                        ' ending at level 5.0 and volume 100.0, slots 52 to 78 get 6.0 to 32.0,
                        ' and slots 82 to 108 get 101.0 to 127.0, so both columns keep rising.
                        l_ConversionPoint += 1
                        Me.FunctionArguments(49 + l_CntrConv2).DoubleValue = l_ConversionPoint

                        l_ConversionVolume += 1
                        Me.FunctionArguments(79 + l_CntrConv2).DoubleValue = l_ConversionVolume
                    Next

                ElseIf a_Conv.PointsNum = 0 Then

                    'write zero values
                    For l_CntrConv3 = 0 To MAX_TABLE_SIZE - 1
                        Me.FunctionArguments(49 + l_CntrConv3).DoubleValue = 0.0
                        Me.FunctionArguments(79 + l_CntrConv3).DoubleValue = 0.0
                    Next
                End If
            End If

            'Save Empty Spectrum
            If Me.cbEmptySpectrum.Checked() Then
                'create CRawconv
                l_CRawConv = New DTM.CRawConv
                ' TotalSize is converted to Int32 through its text form. A value of zero means no
                ' spectrum, and argument 136 is then set to "".
                l_SizeOfSpectrum = Int32.Parse(a_Spec.TotalSize.ToString())

                If l_SizeOfSpectrum <> 0 Then

                    ' The header fields are appended in this fixed order before the points, and
                    ' that order defines the layout of the text stored at argument 136.
                    l_EmptySpectrumHex = l_CRawConv.ToHex(a_Spec.TotalSize, 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.Source)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.TypeOfEmptySpectrum)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.Recording)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.Gain)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(CType(a_Spec.SpectraOptions, Short), 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.Range, 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.DistanceZero, 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.DistanceMax, 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.NoOfPoints, 0)
                    l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.SizeOfSpectrum, 0)


                    ' The loop is bounded by NoOfPoints, not SizeOfSpectrum, and each point takes
                    ' two entries of EmptySpectrumData. For example, NoOfPoints 100 reads entries
                    ' 0 to 199.
                    l_SizeOfSpectrum = Int32.Parse(a_Spec.NoOfPoints.ToString())
                    For l_cnt = 0 To l_SizeOfSpectrum - 1
                        l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.EmptySpectrumData(2 * l_cnt))
                        l_EmptySpectrumHex = l_EmptySpectrumHex + l_CRawConv.ToHex(a_Spec.EmptySpectrumData(2 * l_cnt + 1))
                    Next
                End If

                'EmptySpectrumHex
                Me.FunctionArguments(136).Value = l_EmptySpectrumHex
            End If

            ' These are a subset of the configuration fields (23 to 25 and 37 to 40). When
            ' cbConfigData is also ticked, the same values were already written above.
            If Me.cbServiceData.Checked = True Then
                Me.FunctionArguments(25).IntValue = Convert.ToInt32(a_Cfg.MiniPeakRequired)
                Me.FunctionArguments(23).IntValue = CType(a_Cfg.MiniAmplitudeRequired, Integer)
                Me.FunctionArguments(24).IntValue = CType(a_Cfg.MaxiAmplitudeRequired, Integer)

                Me.FunctionArguments(39).DoubleValue = CType(a_Cfg.OverfillDetectionThreshold, Double)
                Me.FunctionArguments(40).DoubleValue = CType(a_Cfg.MiniPlausibleWindow, Double)

                Me.FunctionArguments(37).DoubleValue = CType(a_Cfg.CorrectionOffset, Double)
                Me.FunctionArguments(38).DoubleValue = CType(a_Cfg.CorrectionFactor, Double)

                ' The OR sets IsEnabled and keeps every other flag already set on the entry.
                Me.FunctionArguments(SERVICE_ACCESS).TreeItemFlags = Me.FunctionArguments(SERVICE_ACCESS).TreeItemFlags Or TTreeItemFlags.IsEnabled
            End If

            If Me.cbCalibData.Checked = True Then
                ' Calibration data sets the same flag and copies only the peak-lost and overfill
                ' alarms (20 and 22).
                Me.FunctionArguments(SERVICE_ACCESS).TreeItemFlags = Me.FunctionArguments(SERVICE_ACCESS).TreeItemFlags Or TTreeItemFlags.IsEnabled
                Me.FunctionArguments(20).IntValue = CType(a_Cfg.PeakLostAlarm, Integer)
                Me.FunctionArguments(22).IntValue = CType(a_Cfg.OverfillAlarm, Integer)
            End If

            ' This runs on every import. If the configuration group was not ticked, it copies the
            ' units already in arguments 5 and 6, not the file's.
            Me.FunctionArguments(PREVIOUS_LENGTH_UNIT_CODE).IntValue = Me.FunctionArguments(5).IntValue
            Me.FunctionArguments(PREVIOUS_CONVERSION_UNIT_CODE).IntValue = Me.FunctionArguments(6).IntValue

            ' The device ID is always overwritten with the file's header values, whatever boxes
            ' are ticked.
            Me.FunctionArguments(0).Value = a_DevId.FirmwareVersionConverter
            Me.FunctionArguments(1).Value = a_DevId.FirmwareVersionSensor
            Me.FunctionArguments(2).Value = a_DevId.FirmwareVersionHMI
            Me.FunctionArguments(3).Value = a_DevId.ConvertSerNum
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Builds the list for CUnitConversion.DoUnitConversion: the unit constants first, then the
    ''' length unit, then the length-dependent values.
    ''' </summary>
    Private Sub UpdateUnitDependentValues()
        Dim args() As IFunctionArgument

        If Me.cbConfigData.Checked Then
            ' ReDim args(11) creates 12 elements, indexes 0 to 11.
            ReDim args(11)

            args(0) = Me.FunctionArguments(UNIT_DEPENDENT_CONSTANTS)
            args(1) = Me.FunctionArguments(5) 'laenge

            args(2) = Me.FunctionArguments(144) 'MiniStillwell
            args(3) = Me.FunctionArguments(145) 'MaxiStillwell

            args(4) = Me.FunctionArguments(146) 'TankHeight
            args(5) = Me.FunctionArguments(147) 'BlockingDistance
            args(6) = Me.FunctionArguments(148) 'MaxiTankHeight
            args(7) = Me.FunctionArguments(149) 'PipeDiameter
            args(8) = Me.FunctionArguments(150) 'PipeHeight
            args(9) = Me.FunctionArguments(151) 'MiniPlausibleWindow

            args(10) = Me.FunctionArguments(152) 'CorrectionOffset
            args(11) = Me.FunctionArguments(153) 'OverfillDetectionThreshold

        ElseIf Me.cbServiceData.Checked Or Me.cbCalibData.Checked Then
            ' For service or calibration data alone, only three entries are passed: constants,
            ' length unit and the entry at 144.
            ReDim args(2)

            args(0) = Me.FunctionArguments(UNIT_DEPENDENT_CONSTANTS)
            args(1) = Me.FunctionArguments(5) 'laenge

            args(2) = Me.FunctionArguments(144) 'MiniStillwell
            ' args(2) is the entry at 144, and its IntValue is set to the length unit read from
            ' the file before the conversion call.
            args(2).IntValue = Convert.ToInt32(Me.m_Configuration.LengthUnit)

        End If

        ' args stays Nothing when no relevant box is ticked, and then no conversion runs.
        If IsNothing(args) = False Then
            CUnitConversion.DoUnitConversion(args, Me.AppEnvironment)
        End If

    End Sub


    ''' <summary>
    ''' Acts on the button's Tag: "Cancel" and "Back" set the state directly. Any other tag does the
    ''' current step's work and may overwrite a_NewState to hold the wizard in place, and the result
    ''' is then committed. Any exception is swallowed, leaving m_ActualState unchanged.
    ''' </summary>
    Protected Overrides Sub StateChanged(ByVal Sender As JALDETO.GUI.Controls.CJaldetoButton, ByVal a_NewState As Integer)
        Try
            Dim l_strCmd As String = CStr(Sender.Tag)
            If l_strCmd = "Cancel" Then
                ' A running spectrum read is stopped before the wizard returns to Step0.
                If Me.HBT_1.IsInProgress() Then
                    Me.HBT_1.TerminateJob()
                End If

                Me.m_ActualState = eState.Step0
                Me.UpdateGUI()
                Exit Sub
            ElseIf l_strCmd = "Back" Then 'obsolete states
                ' The state passed in is lowered by one more, with 0 as the floor. For example, 2
                ' becomes Step1, and 0 stays Step0.
                If a_NewState > 0 Then
                    a_NewState = a_NewState - 1
                End If

                Me.m_ActualState = CType(a_NewState, eState)
                Me.UpdateGUI()
                Exit Sub
            Else
                Select Case Me.m_ActualState

                    Case eState.Step0

                        ' Every Step0 pass clears the selections and comments, whatever the tag.
                        Me.cbSelectAll.Checked = False
                        Me.cbConfigData.Checked = False
                        Me.cbConversionData.Checked = False
                        Me.cbEmptySpectrum.Visible = False
                        Me.cbEmptySpectrum.Checked = False
                        Me.cbServiceData.Checked = False
                        Me.cbCalibData.Checked = False

                        Me.txtFileComment.Text = ""
                        Me.txtCommentBlock.Text = ""

                        ' Clearing this ensures a spectrum read in an earlier run is never
                        ' exported.
                        Me.m_EmptySpectrumHex = ""

                        ' if button next and the security mode is disabled
                        If l_strCmd = "Next" Then

                            If Me.AppEnvironment.PrivateDialogEnabled = True Then
                                Me.m_FileName = Me.SelectFileName()

                                ' Me.State = a_NewState pushes the held state back to the base
                                ' control, so the wizard does not advance without a file.
                                If Me.m_FileName = "" Then
                                    a_NewState = eState.Step0
                                    Me.State = a_NewState
                                ElseIf Me.rbActionImport.Checked = True Then
                                    ' Cleared first, so a failed load does not leave the previous
                                    ' file's description showing.
                                    Me.txtDeviceDescr.Text = ""
                                    If Me.UploadDataFromFile(Me.m_FileName) = False Then
                                        Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_FileIsCorrupted"), Me.Translator.GetEntry("ExpImp_Header"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                        a_NewState = eState.Step0
                                        Me.State = a_NewState
                                    End If
                                Else
                                    ' The spectrum read is asynchronous. Back and Next stay
                                    ' disabled, and JobFinished decides whether the wizard moves
                                    ' to Step2 or returns to Step0. A read that does not start
                                    ' stays in Step0.
                                    If Me.cbxExportES.Checked = True Then
                                        Me.CJaldetoProgressBar1.BackButtonEnabled = False
                                        Me.CJaldetoProgressBar1.NextButtonEnabled = False

                                        'rozsir
                                        Me.HBT_1.Init(Me.FunctionArguments, Me.AppEnvironment)

                                        If Me.HBT_1.ReadEmptySpectrum(ES_OFFSET) = False Then
                                            a_NewState = eState.Step0
                                            Me.State = a_NewState
                                        End If

                                    Else
                                        ' Without a spectrum read, an export goes straight from
                                        ' Step0 to Step2, skipping Step1.
                                        a_NewState = eState.Step2
                                        Me.State = a_NewState
                                    End If
                                End If
                            Else
                                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("msg_PrivateDialogDisabled"), Me.Translator.GetEntry("ExpImp_Header"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                                a_NewState = eState.Step0
                                Me.State = a_NewState
                            End If
                        End If

                    Case eState.Step1
                        If Me.rbActionImport.Checked() = True Then
                            ' An import must have at least one group ticked. Otherwise a warning
                            ' is shown and the wizard stays in Step1.
                            If Me.cbConfigData.Checked = False _
                            And Me.cbConversionData.Checked = False _
                            And Me.cbEmptySpectrum.Checked = False _
                            And Me.cbServiceData.Checked = False _
                            And Me.cbCalibData.Checked = False Then

                                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_PleaseSelectData"), _
                                                Me.Translator.GetEntry("ExpImp_Header"), _
                                                MessageBoxButtons.OK, _
                                                Windows.Forms.MessageBoxIcon.Warning, _
                                                MessageBoxDefaultButton.Button1)
                                a_NewState = eState.Step1
                                Me.State = eState.Step1

                            End If
                        End If

                    Case eState.Step2
                        If Me.rbActionExport.Checked() = True Then
                            ' A failed export shows a warning, but the state still becomes
                            ' a_NewState below.
                            If Me.DoExport(Me.m_FileName) = False Then
                                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_ExportError"), _
                                                Me.Translator.GetEntry("ExpImp_Header"), _
                                                MessageBoxButtons.OK, _
                                                Windows.Forms.MessageBoxIcon.Warning, _
                                                MessageBoxDefaultButton.Button1)
                            End If
                        Else
                            If Me.DoImport(Me.m_Configuration, Me.m_Conversion, Me.m_EmptySpectrum, Me.m_HeaderDeviceID) = False Then
                                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_ImportError"), _
                                                Me.Translator.GetEntry("ExpImp_Header"), _
                                                MessageBoxButtons.OK, _
                                                Windows.Forms.MessageBoxIcon.Error, _
                                                MessageBoxDefaultButton.Button1)
                            Else

                                ' The unit conversion runs on the imported values before the
                                ' update event is raised.
                                Me.UpdateUnitDependentValues()
                                Me.RaiseUpdateDataEvent()
                            End If
                        End If

                End Select

                ' In the asynchronous export case, a_NewState keeps the value passed in. The
                ' export layout of Step1 then shows only HBT_1 until JobFinished sets the next
                ' state.
                Me.m_ActualState = CType(a_NewState, eState)
                Me.UpdateGUI()
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Mirrors the select-all box. The spectrum box follows it even when disabled, while the
    ''' service and calibration boxes change only when enabled.
    ''' </summary>
    Private Sub cbSelectAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSelectAll.CheckedChanged
        With Me.cbSelectAll
            Me.cbConfigData.Checked = .Checked
            Me.cbConversionData.Checked = .Checked

            Me.cbEmptySpectrum.Checked = .Checked

            If Me.cbServiceData.Enabled = True Then
                Me.cbServiceData.Checked = .Checked
            End If

            If Me.cbCalibData.Enabled = True Then
                Me.cbCalibData.Checked = .Checked
            End If
        End With

    End Sub

    ''' <summary>
    ''' Ticks configuration and conversion every time, and each other box only if it is enabled. It
    ''' never unticks anything.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        Me.cbConfigData.Checked = True
        Me.cbConversionData.Checked = True
        Me.cbEmptySpectrum.Checked = Me.cbEmptySpectrum.Enabled
        Me.cbServiceData.Checked = Me.cbServiceData.Enabled
        Me.cbCalibData.Checked = Me.cbCalibData.Enabled

    End Sub

    Private Sub txtEnterPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEnterPassword.TextChanged
        ' Checked only at exactly 6 characters, which is also MaxLength. Two entries are accepted: the
        ' data model's two service codes.
        ' A wrong entry is left in the box, so it must be deleted before another try.
        If Me.txtEnterPassword.Text.Length = 6 Then
            ' Rows 0 and 1 of the code table are tried in turn, and either one unlocks the service
            ' groups.
            If Me.IsServiceCode(Me.txtEnterPassword.Text, 0) Then
                Me.m_ServicePasswordEntered = True
                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_PasswordAccepted"), Me.Translator.GetEntry("ExpImp_Header"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                ' Clearing the box raises this handler again with length 0, which fails the length
                ' check and does nothing.
                Me.txtEnterPassword.Text = ""
                ' UpdateGUI now hides the password box and enables the service and calibration
                ' boxes.
                Me.UpdateGUI()
            ElseIf Me.IsServiceCode(Me.txtEnterPassword.Text, 1) Then
                Me.m_ServicePasswordEntered = True
                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_PasswordAccepted"), Me.Translator.GetEntry("ExpImp_Header"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Me.txtEnterPassword.Text = ""
                Me.UpdateGUI()
            Else
                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("ExpImp_PasswordIncorrect"), Me.Translator.GetEntry("ExpImp_Header"), MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when a_Text is the service code of row a_Row of the data model's ServiceCode table, which holds a
    ''' salted hash of each code, not the code.
    ''' </summary>
    Private Function IsServiceCode(ByVal a_Text As String, ByVal a_Row As Integer) As Boolean
        Dim l_Codes As TurboDataSet.CTurboDataTable = CUtils.GetTable("DTMDataModel.xml", "ServiceCode", Me.AppEnvironment)
        ' A missing table, or a row at or beyond the row count, gives False. For example, a table
        ' with one row can only match row 0.
        If l_Codes Is Nothing OrElse a_Row >= l_Codes.getRowCount Then Return False
        ' Derives a key from the text with Rfc2898DeriveBytes, using the row's Base64-decoded
        ' salt, SERVICE_CODE_ROUNDS iterations and SHA-256. A salt that is not valid Base64 makes
        ' FromBase64String throw.
        Dim l_Hash As New Security.Cryptography.Rfc2898DeriveBytes(a_Text, Convert.FromBase64String(l_Codes.getItem("Salt", a_Row)), _
                                                                    SERVICE_CODE_ROUNDS, Security.Cryptography.HashAlgorithmName.SHA256)
        ' The 32 derived bytes are Base64-encoded and compared as a string with the row's Hash
        ' column.
        Return Convert.ToBase64String(l_Hash.GetBytes(32)) = l_Codes.getItem("Hash", a_Row)
    End Function

    Private Sub rbActionImport_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbActionImport.CheckedChanged
        ' CheckedChanged fires both when import is selected and when it is deselected, so choosing
        ' export also re-lays Step0.
        Me.UpdateGUI()
    End Sub

    Private Sub DataFromExternalControlUpdated() Handles MyBase.UpdateDataFromExternalControlFinished
    End Sub

    Private Sub DataToExternalControlUpdated() Handles MyBase.UpdateDataToExternalControlFinished
        ' The Step0 export options depend on argument 0's communication item, so the layout is
        ' refreshed once the data has been written.
        Me.UpdateGUI()
    End Sub

    Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)

        Me.Enabled = True

    End Sub

    ''' <summary>
    ''' Puts the wizard back in Step0 and clears the spectrum text first. Only a successful job
    ''' whose data GetES reports as ES_NotExist or ES_Correct stores the text and moves the wizard
    ''' to Step2.
    ''' </summary>
    Private Sub JobFinished(ByVal a_Reason As CFFBlockTransfer.eJobFinishedReason) Handles HBT_1.JobFinished
        Dim l_EmptySpectrum As CFFBlockTransfer.T_EmptySpectrum

        Me.HBT_1.Visible = False 'hide gui
        Me.m_ActualState = eState.Step0
        Me.State = eState.Step0

        Me.m_EmptySpectrumHex = ""

        Select Case a_Reason
            Case CFFBlockTransfer.eJobFinishedReason.Success

                ' The text stored below is l_bytedata as it stands after the GetES call.
                Dim l_bytedata As String = Me.HBT_1.ExtractedData

                ' Any other GetES result leaves the wizard in Step0 with an empty spectrum text
                ' and no message.
                Select Case Me.HBT_1.GetES(l_EmptySpectrum, l_bytedata)

                    Case CFFBlockTransfer.eESDataTest.ES_NotExist, CFFBlockTransfer.eESDataTest.ES_Correct
                        Me.m_EmptySpectrumHex = l_bytedata

                        Me.m_ActualState = eState.Step2
                        Me.State = eState.Step2

                End Select

            Case Else
                ' For every reason other than Success, all asynchronous communication is aborted
                ' and the wizard stays in Step0.
                Me.AppEnvironment.Communication.abortAllAsync()
        End Select
        Me.UpdateGUI()
    End Sub

#Region "States"
    ''' <summary>
    ''' The values 0 to 2 match the integers exchanged through a_NewState and Me.State, which
    ''' StateChanged converts with CType.
    ''' </summary>
    Private Enum eState As Integer
        Step0 = 0
        Step1 = 1
        Step2 = 2
    End Enum
#End Region

End Class
