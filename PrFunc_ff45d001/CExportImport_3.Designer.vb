<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CExportImport_3
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    'Control overrides dispose to clean up the component list.
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dlgOpenFile = New System.Windows.Forms.OpenFileDialog
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog
        Me.pnl_Step0 = New System.Windows.Forms.Panel
        Me.lbl_Step0_Header = New System.Windows.Forms.Label
        Me.lbl_ExportInfo = New System.Windows.Forms.Label
        Me.cbxExportES = New System.Windows.Forms.CheckBox
        Me.rbActionExport = New System.Windows.Forms.RadioButton
        Me.rbActionImport = New System.Windows.Forms.RadioButton
        Me.pnl_Step1 = New System.Windows.Forms.Panel
        Me.lbl_Step1_Bottom = New System.Windows.Forms.Label
        Me.lbl_Step1_Header = New System.Windows.Forms.Label
        Me.pnl_DataSelector = New System.Windows.Forms.Panel
        Me.lblSelectCalibData = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.txtEnterPassword = New System.Windows.Forms.TextBox
        Me.cbSelectAll = New System.Windows.Forms.CheckBox
        Me.cbCalibData = New System.Windows.Forms.CheckBox
        Me.cbServiceData = New System.Windows.Forms.CheckBox
        Me.cbEmptySpectrum = New System.Windows.Forms.CheckBox
        Me.cbConversionData = New System.Windows.Forms.CheckBox
        Me.cbConfigData = New System.Windows.Forms.CheckBox
        Me.HBT_1 = New CFFBlockTransfer
        Me.pnl_Step2 = New System.Windows.Forms.Panel
        Me.lbl_Step2_Bottom = New System.Windows.Forms.Label
        Me.pnlFileInfo = New System.Windows.Forms.Panel
        Me.lblFileIdentification = New System.Windows.Forms.Label
        Me.txtFileIdentification = New System.Windows.Forms.TextBox
        Me.lblCommentBlock = New System.Windows.Forms.Label
        Me.txtCommentBlock = New System.Windows.Forms.TextBox
        Me.lblDeviceDescr = New System.Windows.Forms.Label
        Me.lblFileComment = New System.Windows.Forms.Label
        Me.txtDeviceDescr = New System.Windows.Forms.TextBox
        Me.txtFileComment = New System.Windows.Forms.TextBox
        Me.lbl_Step2_Header = New System.Windows.Forms.Label
        Me.pnl_Step0.SuspendLayout()
        Me.pnl_Step1.SuspendLayout()
        Me.pnl_DataSelector.SuspendLayout()
        Me.pnl_Step2.SuspendLayout()
        Me.pnlFileInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'CJaldetoProgressBar1
        '
        Me.CJaldetoProgressBar1.Location = New System.Drawing.Point(0, 368)
        Me.CJaldetoProgressBar1.Name = "CJaldetoProgressBar1"
        Me.CJaldetoProgressBar1.Size = New System.Drawing.Size(632, 72)
        Me.CJaldetoProgressBar1.Steps = 2
        '
        'dlgOpenFile
        '
        Me.dlgOpenFile.Filter = "Config Files (*.cfg)|*.cfg|Record Files (*.dat)|*.dat|All Files|*.*"
        '
        'dlgSaveFile
        '
        Me.dlgSaveFile.Filter = "Config Files (*.cfg)|*.cfg|Record Files (*.dat)|*.dat|All Files|*.*"
        '
        'pnl_Step0
        '
        Me.pnl_Step0.Controls.Add(Me.lbl_Step0_Header)
        Me.pnl_Step0.Controls.Add(Me.lbl_ExportInfo)
        Me.pnl_Step0.Controls.Add(Me.cbxExportES)
        Me.pnl_Step0.Controls.Add(Me.rbActionExport)
        Me.pnl_Step0.Controls.Add(Me.rbActionImport)
        Me.pnl_Step0.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnl_Step0.Location = New System.Drawing.Point(0, 32)
        Me.pnl_Step0.Name = "pnl_Step0"
        Me.pnl_Step0.Size = New System.Drawing.Size(632, 288)
        Me.pnl_Step0.TabIndex = 9
        '
        'lbl_Step0_Header
        '
        Me.lbl_Step0_Header.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Step0_Header.Location = New System.Drawing.Point(21, 21)
        Me.lbl_Step0_Header.Name = "lbl_Step0_Header"
        Me.lbl_Step0_Header.Size = New System.Drawing.Size(507, 43)
        Me.lbl_Step0_Header.TabIndex = 7
        Me.lbl_Step0_Header.Text = "In this method all configuration parameters can be loaded/uploaded to/from extern" & _
            "al file."
        '
        'lbl_ExportInfo
        '
        Me.lbl_ExportInfo.Location = New System.Drawing.Point(40, 154)
        Me.lbl_ExportInfo.Name = "lbl_ExportInfo"
        Me.lbl_ExportInfo.Size = New System.Drawing.Size(480, 96)
        Me.lbl_ExportInfo.TabIndex = 3
        Me.lbl_ExportInfo.Text = "The current displayed setting in the DTM will be exported"
        '
        'cbxExportES
        '
        Me.cbxExportES.Location = New System.Drawing.Point(77, 133)
        Me.cbxExportES.Name = "cbxExportES"
        Me.cbxExportES.Size = New System.Drawing.Size(288, 16)
        Me.cbxExportES.TabIndex = 2
        Me.cbxExportES.Text = "With Empty Spectrum"
        '
        'rbActionExport
        '
        Me.rbActionExport.Location = New System.Drawing.Point(21, 100)
        Me.rbActionExport.Name = "rbActionExport"
        Me.rbActionExport.Size = New System.Drawing.Size(208, 24)
        Me.rbActionExport.TabIndex = 1
        Me.rbActionExport.Text = "Export Data"
        '
        'rbActionImport
        '
        Me.rbActionImport.Location = New System.Drawing.Point(21, 71)
        Me.rbActionImport.Name = "rbActionImport"
        Me.rbActionImport.Size = New System.Drawing.Size(208, 24)
        Me.rbActionImport.TabIndex = 0
        Me.rbActionImport.Text = "Import Data"
        '
        'pnl_Step1
        '
        Me.pnl_Step1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl_Step1.Controls.Add(Me.lbl_Step1_Bottom)
        Me.pnl_Step1.Controls.Add(Me.lbl_Step1_Header)
        Me.pnl_Step1.Controls.Add(Me.pnl_DataSelector)
        Me.pnl_Step1.Controls.Add(Me.HBT_1)
        Me.pnl_Step1.Location = New System.Drawing.Point(0, 32)
        Me.pnl_Step1.Name = "pnl_Step1"
        Me.pnl_Step1.Size = New System.Drawing.Size(632, 304)
        Me.pnl_Step1.TabIndex = 10
        '
        'lbl_Step1_Bottom
        '
        Me.lbl_Step1_Bottom.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Step1_Bottom.Location = New System.Drawing.Point(21, 264)
        Me.lbl_Step1_Bottom.Name = "lbl_Step1_Bottom"
        Me.lbl_Step1_Bottom.Size = New System.Drawing.Size(523, 24)
        Me.lbl_Step1_Bottom.TabIndex = 27
        Me.lbl_Step1_Bottom.Text = "Press ""Next"" to continue"
        '
        'lbl_Step1_Header
        '
        Me.lbl_Step1_Header.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Step1_Header.Location = New System.Drawing.Point(21, 21)
        Me.lbl_Step1_Header.Name = "lbl_Step1_Header"
        Me.lbl_Step1_Header.Size = New System.Drawing.Size(507, 27)
        Me.lbl_Step1_Header.TabIndex = 8
        Me.lbl_Step1_Header.Text = "Please select the data group, which should be selected"
        '
        'pnl_DataSelector
        '
        Me.pnl_DataSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl_DataSelector.Controls.Add(Me.lblSelectCalibData)
        Me.pnl_DataSelector.Controls.Add(Me.Button1)
        Me.pnl_DataSelector.Controls.Add(Me.txtEnterPassword)
        Me.pnl_DataSelector.Controls.Add(Me.cbSelectAll)
        Me.pnl_DataSelector.Controls.Add(Me.cbCalibData)
        Me.pnl_DataSelector.Controls.Add(Me.cbServiceData)
        Me.pnl_DataSelector.Controls.Add(Me.cbEmptySpectrum)
        Me.pnl_DataSelector.Controls.Add(Me.cbConversionData)
        Me.pnl_DataSelector.Controls.Add(Me.cbConfigData)
        Me.pnl_DataSelector.Location = New System.Drawing.Point(21, 52)
        Me.pnl_DataSelector.Name = "pnl_DataSelector"
        Me.pnl_DataSelector.Size = New System.Drawing.Size(523, 196)
        Me.pnl_DataSelector.TabIndex = 5
        Me.pnl_DataSelector.Visible = False
        '
        'lblSelectCalibData
        '
        Me.lblSelectCalibData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSelectCalibData.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSelectCalibData.Location = New System.Drawing.Point(184, 112)
        Me.lblSelectCalibData.Name = "lblSelectCalibData"
        Me.lblSelectCalibData.Size = New System.Drawing.Size(328, 72)
        Me.lblSelectCalibData.TabIndex = 26
        Me.lblSelectCalibData.Text = "To select the Service and Calibration Data please enter the Service Password by " & _
            "using keys 1,2,3 and 4 at the keyboard."
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.Button1.ForeColor = System.Drawing.Color.Black
        Me.Button1.Location = New System.Drawing.Point(0, 5)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(12, 12)
        Me.Button1.TabIndex = 25
        '
        'txtEnterPassword
        '
        Me.txtEnterPassword.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEnterPassword.Location = New System.Drawing.Point(21, 112)
        Me.txtEnterPassword.MaxLength = 6
        Me.txtEnterPassword.Name = "txtEnterPassword"
        Me.txtEnterPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtEnterPassword.Size = New System.Drawing.Size(56, 21)
        Me.txtEnterPassword.TabIndex = 24
        Me.txtEnterPassword.Text = ""
        '
        'cbSelectAll
        '
        Me.cbSelectAll.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSelectAll.Location = New System.Drawing.Point(0, 0)
        Me.cbSelectAll.Name = "cbSelectAll"
        Me.cbSelectAll.Size = New System.Drawing.Size(180, 24)
        Me.cbSelectAll.TabIndex = 5
        Me.cbSelectAll.Text = "Select all"
        '
        'cbCalibData
        '
        Me.cbCalibData.Enabled = False
        Me.cbCalibData.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbCalibData.Location = New System.Drawing.Point(0, 164)
        Me.cbCalibData.Name = "cbCalibData"
        Me.cbCalibData.Size = New System.Drawing.Size(180, 24)
        Me.cbCalibData.TabIndex = 4
        Me.cbCalibData.Text = "Calibration Data"
        '
        'cbServiceData
        '
        Me.cbServiceData.Enabled = False
        Me.cbServiceData.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbServiceData.Location = New System.Drawing.Point(0, 140)
        Me.cbServiceData.Name = "cbServiceData"
        Me.cbServiceData.Size = New System.Drawing.Size(180, 24)
        Me.cbServiceData.TabIndex = 3
        Me.cbServiceData.Text = "Service Data"
        '
        'cbEmptySpectrum
        '
        Me.cbEmptySpectrum.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbEmptySpectrum.Location = New System.Drawing.Point(0, 82)
        Me.cbEmptySpectrum.Name = "cbEmptySpectrum"
        Me.cbEmptySpectrum.Size = New System.Drawing.Size(180, 24)
        Me.cbEmptySpectrum.TabIndex = 2
        Me.cbEmptySpectrum.Text = "Empty Spectrum"
        '
        'cbConversionData
        '
        Me.cbConversionData.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbConversionData.Location = New System.Drawing.Point(0, 58)
        Me.cbConversionData.Name = "cbConversionData"
        Me.cbConversionData.Size = New System.Drawing.Size(180, 24)
        Me.cbConversionData.TabIndex = 1
        Me.cbConversionData.Text = "Conversion Table"
        '
        'cbConfigData
        '
        Me.cbConfigData.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbConfigData.Location = New System.Drawing.Point(0, 34)
        Me.cbConfigData.Name = "cbConfigData"
        Me.cbConfigData.Size = New System.Drawing.Size(180, 24)
        Me.cbConfigData.TabIndex = 0
        Me.cbConfigData.Text = "Configuration Data"
        '
        'HBT_1
        '
        Me.HBT_1.BackColor = System.Drawing.Color.White
        Me.HBT_1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HBT_1.ForeColor = System.Drawing.Color.Black
        Me.HBT_1.Location = New System.Drawing.Point(25, 24)
        Me.HBT_1.Name = "HBT_1"
        Me.HBT_1.Size = New System.Drawing.Size(408, 64)
        Me.HBT_1.TabIndex = 28
        Me.HBT_1.TransferText = "Something in progress"
        '
        'pnl_Step2
        '
        Me.pnl_Step2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl_Step2.Controls.Add(Me.lbl_Step2_Bottom)
        Me.pnl_Step2.Controls.Add(Me.pnlFileInfo)
        Me.pnl_Step2.Controls.Add(Me.lbl_Step2_Header)
        Me.pnl_Step2.Location = New System.Drawing.Point(0, 32)
        Me.pnl_Step2.Name = "pnl_Step2"
        Me.pnl_Step2.Size = New System.Drawing.Size(632, 336)
        Me.pnl_Step2.TabIndex = 12
        '
        'lbl_Step2_Bottom
        '
        Me.lbl_Step2_Bottom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Step2_Bottom.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Step2_Bottom.Location = New System.Drawing.Point(21, 311)
        Me.lbl_Step2_Bottom.Name = "lbl_Step2_Bottom"
        Me.lbl_Step2_Bottom.Size = New System.Drawing.Size(595, 16)
        Me.lbl_Step2_Bottom.TabIndex = 11
        Me.lbl_Step2_Bottom.Text = "Press ""Finish"" button"
        '
        'pnlFileInfo
        '
        Me.pnlFileInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlFileInfo.Controls.Add(Me.lblFileIdentification)
        Me.pnlFileInfo.Controls.Add(Me.txtFileIdentification)
        Me.pnlFileInfo.Controls.Add(Me.lblCommentBlock)
        Me.pnlFileInfo.Controls.Add(Me.txtCommentBlock)
        Me.pnlFileInfo.Controls.Add(Me.lblDeviceDescr)
        Me.pnlFileInfo.Controls.Add(Me.lblFileComment)
        Me.pnlFileInfo.Controls.Add(Me.txtDeviceDescr)
        Me.pnlFileInfo.Controls.Add(Me.txtFileComment)
        Me.pnlFileInfo.Location = New System.Drawing.Point(0, 55)
        Me.pnlFileInfo.Name = "pnlFileInfo"
        Me.pnlFileInfo.Size = New System.Drawing.Size(624, 241)
        Me.pnlFileInfo.TabIndex = 8
        '
        'lblFileIdentification
        '
        Me.lblFileIdentification.BackColor = System.Drawing.SystemColors.Window
        Me.lblFileIdentification.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileIdentification.Location = New System.Drawing.Point(21, 0)
        Me.lblFileIdentification.Name = "lblFileIdentification"
        Me.lblFileIdentification.Size = New System.Drawing.Size(376, 16)
        Me.lblFileIdentification.TabIndex = 12
        Me.lblFileIdentification.Text = "File Identification"
        '
        'txtFileIdentification
        '
        Me.txtFileIdentification.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFileIdentification.Enabled = False
        Me.txtFileIdentification.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileIdentification.Location = New System.Drawing.Point(21, 16)
        Me.txtFileIdentification.MaxLength = 16
        Me.txtFileIdentification.Name = "txtFileIdentification"
        Me.txtFileIdentification.Size = New System.Drawing.Size(596, 21)
        Me.txtFileIdentification.TabIndex = 11
        Me.txtFileIdentification.Text = ""
        '
        'lblCommentBlock
        '
        Me.lblCommentBlock.BackColor = System.Drawing.SystemColors.Window
        Me.lblCommentBlock.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCommentBlock.Location = New System.Drawing.Point(21, 120)
        Me.lblCommentBlock.Name = "lblCommentBlock"
        Me.lblCommentBlock.Size = New System.Drawing.Size(368, 16)
        Me.lblCommentBlock.TabIndex = 10
        Me.lblCommentBlock.Text = "Comment  Block"
        '
        'txtCommentBlock
        '
        Me.txtCommentBlock.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCommentBlock.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCommentBlock.Location = New System.Drawing.Point(21, 136)
        Me.txtCommentBlock.Multiline = True
        Me.txtCommentBlock.Name = "txtCommentBlock"
        Me.txtCommentBlock.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtCommentBlock.Size = New System.Drawing.Size(596, 96)
        Me.txtCommentBlock.TabIndex = 9
        Me.txtCommentBlock.Text = ""
        '
        'lblDeviceDescr
        '
        Me.lblDeviceDescr.BackColor = System.Drawing.SystemColors.Window
        Me.lblDeviceDescr.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDeviceDescr.Location = New System.Drawing.Point(21, 40)
        Me.lblDeviceDescr.Name = "lblDeviceDescr"
        Me.lblDeviceDescr.Size = New System.Drawing.Size(376, 16)
        Me.lblDeviceDescr.TabIndex = 5
        Me.lblDeviceDescr.Text = "Device Description"
        '
        'lblFileComment
        '
        Me.lblFileComment.BackColor = System.Drawing.SystemColors.Window
        Me.lblFileComment.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileComment.Location = New System.Drawing.Point(21, 80)
        Me.lblFileComment.Name = "lblFileComment"
        Me.lblFileComment.Size = New System.Drawing.Size(376, 16)
        Me.lblFileComment.TabIndex = 4
        Me.lblFileComment.Text = "File Comment"
        '
        'txtDeviceDescr
        '
        Me.txtDeviceDescr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDeviceDescr.Enabled = False
        Me.txtDeviceDescr.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDeviceDescr.Location = New System.Drawing.Point(21, 56)
        Me.txtDeviceDescr.MaxLength = 16
        Me.txtDeviceDescr.Name = "txtDeviceDescr"
        Me.txtDeviceDescr.Size = New System.Drawing.Size(596, 21)
        Me.txtDeviceDescr.TabIndex = 2
        Me.txtDeviceDescr.Text = ""
        '
        'txtFileComment
        '
        Me.txtFileComment.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFileComment.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileComment.Location = New System.Drawing.Point(21, 96)
        Me.txtFileComment.MaxLength = 32
        Me.txtFileComment.Name = "txtFileComment"
        Me.txtFileComment.Size = New System.Drawing.Size(596, 21)
        Me.txtFileComment.TabIndex = 1
        Me.txtFileComment.Text = ""
        '
        'lbl_Step2_Header
        '
        Me.lbl_Step2_Header.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Step2_Header.Location = New System.Drawing.Point(21, 21)
        Me.lbl_Step2_Header.Name = "lbl_Step2_Header"
        Me.lbl_Step2_Header.Size = New System.Drawing.Size(595, 27)
        Me.lbl_Step2_Header.TabIndex = 10
        Me.lbl_Step2_Header.Text = "Please enter header into for export file"
        '
        'CExportImport_3
        '
        Me.Controls.Add(Me.pnl_Step1)
        Me.Controls.Add(Me.pnl_Step0)
        Me.Controls.Add(Me.pnl_Step2)
        Me.Name = "CExportImport_3"
        Me.Size = New System.Drawing.Size(632, 440)
        Me.Steps = 2
        Me.TranslatorKey = "Ctrl_ExportImport"
        Me.Controls.SetChildIndex(Me.pnl_Step2, 0)
        Me.Controls.SetChildIndex(Me.pnl_Step0, 0)
        Me.Controls.SetChildIndex(Me.pnl_Step1, 0)
        Me.Controls.SetChildIndex(Me.CJaldetoProgressBar1, 0)
        Me.pnl_Step0.ResumeLayout(False)
        Me.pnl_Step1.ResumeLayout(False)
        Me.pnl_DataSelector.ResumeLayout(False)
        Me.pnl_Step2.ResumeLayout(False)
        Me.pnlFileInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dlgOpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents rbActionExport As System.Windows.Forms.RadioButton
    Friend WithEvents cbxExportES As System.Windows.Forms.CheckBox
    Friend WithEvents pnl_Step0 As System.Windows.Forms.Panel
    Friend WithEvents lbl_ExportInfo As System.Windows.Forms.Label
    Friend WithEvents lbl_Step0_Header As System.Windows.Forms.Label
    Friend WithEvents pnl_DataSelector As System.Windows.Forms.Panel
    Friend WithEvents lblSelectCalibData As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtEnterPassword As System.Windows.Forms.TextBox
    Friend WithEvents cbSelectAll As System.Windows.Forms.CheckBox
    Friend WithEvents cbCalibData As System.Windows.Forms.CheckBox
    Friend WithEvents cbServiceData As System.Windows.Forms.CheckBox
    Friend WithEvents cbEmptySpectrum As System.Windows.Forms.CheckBox
    Friend WithEvents cbConversionData As System.Windows.Forms.CheckBox
    Friend WithEvents cbConfigData As System.Windows.Forms.CheckBox
    Friend WithEvents pnl_Step2 As System.Windows.Forms.Panel
    Friend WithEvents pnlFileInfo As System.Windows.Forms.Panel
    Friend WithEvents lblCommentBlock As System.Windows.Forms.Label
    Friend WithEvents txtCommentBlock As System.Windows.Forms.TextBox
    Friend WithEvents lblDeviceDescr As System.Windows.Forms.Label
    Friend WithEvents lblFileComment As System.Windows.Forms.Label
    Friend WithEvents txtDeviceDescr As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Step1_Bottom As System.Windows.Forms.Label
    Friend WithEvents lbl_Step2_Header As System.Windows.Forms.Label
    Friend WithEvents pnl_Step1 As System.Windows.Forms.Panel
    Friend WithEvents lbl_Step1_Header As System.Windows.Forms.Label
    Friend WithEvents txtFileComment As System.Windows.Forms.TextBox
    Friend WithEvents rbActionImport As System.Windows.Forms.RadioButton
    Friend WithEvents HBT_1 As CFFBlockTransfer
    Friend WithEvents lbl_Step2_Bottom As System.Windows.Forms.Label
    Friend WithEvents lblFileIdentification As System.Windows.Forms.Label
    Friend WithEvents txtFileIdentification As System.Windows.Forms.TextBox

End Class
