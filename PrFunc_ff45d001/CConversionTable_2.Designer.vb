Partial Class CConversionTable_2
    Inherits JALDETO.GUI.CJaldetoAuxPrivateGUI

    'Form esetén az Összetevőlista-ellenőrzés által meghívandó Tiltás eldobásához.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows Form Tervező által igényelt
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ButtonImport As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents btn_DeleteTable As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents C1Chart1 As C1.Win.C1Chart.C1Chart
    Friend WithEvents fgTable As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents btnAccept As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents btnInsert As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents btnDelete As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.C1Chart1 = New C1.Win.C1Chart.C1Chart()
        Me.fgTable = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.btnAccept = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.btnInsert = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.btnDelete = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btn_DeleteTable = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.ButtonImport = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.C1Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'C1Chart1
        '
        Me.C1Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.C1Chart1.BackColor = System.Drawing.Color.White
        Me.C1Chart1.Location = New System.Drawing.Point(340, 48)
        Me.C1Chart1.Name = "C1Chart1"
        Me.C1Chart1.PropBag = "<?xml version=""1.0""?><Chart2DPropBag Version=""1.0.20063.16228""><StyleCollection" & _
            "><NamedStyle Name=""PlotArea"" ParentName=""Area"" StyleData=""GradientStyle=None;Border" & _
            "=None,ControlText,1;BackColor2=;BackColor=White;Opaque=True;HatchStyle=None;"" /><NamedSt" & _
            "yle Name=""Legend"" ParentName=""Legend.default"" /><NamedStyle Name=""Footer"" ParentName=""Co" & _
            "ntrol"" StyleData=""Border=None,Transparent,1;"" /><NamedStyle Name=""Area"" ParentName=""Area.d" & _
            "efault"" StyleData=""Border=None,ControlDark,1;BackColor=White;Rounding=10 10 10 10;"" /><Name" & _
            "dStyle Name=""Control"" ParentName=""Control.default"" StyleData=""Border=Solid,ControlDark,1;Ba" & _
            "ckColor=White;"" /><NamedStyle Name=""LabelStyleDefault.default"" ParentName=""Control"" StyleData" & _
            "=""Border=None,Transparent,1;BackColor=Transparent;"" /><NamedStyle Name=""AxisY"" ParentName=""A" & _
            "rea"" StyleData=""Font=Arial, 9pt;AlignVert=Center;AlignHorz=Near;ForeColor=ControlDarkDark;Rota" & _
            "tion=Rotate270;"" /><NamedStyle Name=""AxisX"" ParentName=""Area"" StyleData=""Font=Arial, 9pt;Ali" & _
            "gnVert=Bottom;AlignHorz=Center;ForeColor=ControlDarkDark;Rotation=Rotate0;"" /><NamedStyle Name" & _
            "=""LabelStyleDefault"" ParentName=""LabelStyleDefault.default"" /><NamedStyle Name=""Legend.defa" & _
            "ult"" ParentName=""Control"" StyleData=""Border=None,Transparent,1;Wrap=False;AlignVert=Top;"" /><" & _
            "NamedStyle Name=""Header"" ParentName=""Control"" StyleData=""Border=None,Transparent,1;"" /><Named" & _
            "Style Name=""Control.default"" ParentName="""" StyleData=""ForeColor=ControlText;Border=None,Trans" & _
            "parent,1;BackColor=Control;"" /><NamedStyle Name=""AxisY2"" ParentName=""Area"" StyleData=""Rotati" & _
            "on=Rotate90;AlignHorz=Far;AlignVert=Center;"" /><NamedStyle Name=""Area.default"" ParentName=""Co" & _
            "ntrol"" StyleData=""Border=None,Transparent,1;AlignVert=Top;"" /></StyleCollection><ChartGroupsCo" & _
            "llection><ChartGroup Name=""Group1"" Use3D=""False""><DataSerializer DefaultSet=""True""><DataSeri" & _
            "esCollection><DataSeriesSerializer><LineStyle Thickness=""2"" Color=""WindowText"" /><SymbolStyle " & _
            "Color=""LightPink"" OutlineColor=""DeepPink"" Shape=""Dot"" /><DataTypes>Single;Single;Double;Doubl" & _
            "e;Double</DataTypes></DataSeriesSerializer></DataSeriesCollection></DataSerializer></ChartGroup>" & _
            "<ChartGroup Name=""Group2""><DataSerializer /></ChartGroup></ChartGroupsCollection><Header Compas" & _
            "s=""North"" Visible=""False"" /><Footer Compass=""South"" Visible=""False"" /><Legend Compass=""Eas" & _
            "t"" Visible=""False"" /><ChartArea /><Axes><Axis Max=""1"" Min=""0"" UnitMajor=""0.1"" UnitMinor=""0" & _
            ".05"" AutoMajor=""True"" AutoMinor=""True"" AutoMax=""True"" AutoMin=""True"" _onTop=""-1"" Compass" & _
            "=""South""><GridMajor Visible=""True"" Spacing=""0.1"" /></Axis><Axis Max=""1"" Min=""0"" UnitMajor" & _
            "=""0.1"" UnitMinor=""0.05"" AutoMajor=""True"" AutoMinor=""True"" AutoMax=""True"" AutoMin=""True"" " & _
            "_onTop=""-1"" Compass=""West""><GridMajor Visible=""True"" Spacing=""0.1"" /></Axis><Axis Max=""0"" " & _
            "Min=""0"" UnitMajor=""0"" UnitMinor=""0"" AutoMajor=""True"" AutoMinor=""True"" AutoMax=""True"" Aut" & _
            "oMin=""True"" Compass=""East"" /></Axes></Chart2DPropBag>"
        Me.C1Chart1.Size = New System.Drawing.Size(320, 360)
        Me.C1Chart1.TabIndex = 12
        '
        'fgTable
        '
        Me.fgTable.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.fgTable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.fgTable.ColumnInfo = "3,0,0,0,0,85,Columns:0{Width:60;AllowSorting:False;AllowResizing:False;AllowEdit" & _
            "ing:False;Style:""DataType:System.String;TextAlign:CenterCenter;"";StyleFixed:""Te" & _
            "xtAlign:CenterCenter;"";}" & Global.Microsoft.VisualBasic.ChrW(9) & "1{Width:110;AllowSorting:False;AllowResizing:False;Style:""DataTyp" & _
            "e:System.Double;TextAlign:LeftCenter;"";StyleFixed:""TextAlign:CenterCenter;"";}" & Global.Microsoft.VisualBasic.ChrW(9) & "2{Width:110;AllowSo" & _
            "rting:False;AllowResizing:False;Style:""DataType:System.Double;TextAlign:LeftCent" & _
            "er;"";StyleFixed:""TextAlign:CenterCenter;"";}" & Global.Microsoft.VisualBasic.ChrW(9) & ""
        Me.fgTable.ExtendLastCol = True
        Me.fgTable.Location = New System.Drawing.Point(21, 48)
        Me.fgTable.Name = "fgTable"
        Me.fgTable.Rows.Count = 51
        Me.fgTable.Rows.DefaultSize = 17
        Me.fgTable.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgTable.Size = New System.Drawing.Size(300, 360)
        Me.fgTable.StyleInfo = "Normal{Font:Arial, 9pt;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Alternate{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Fixed{BackColor:Control;ForeCo" & _
            "lor:ControlText;Border:Flat,1,ControlDark,Both;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Highlight{BackColor:Highlight;ForeColor:High" & _
            "lightText;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Focus{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Editor{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Search{BackColor:Highlight;ForeColor" & _
            ":HighlightText;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Frozen{BackColor:Beige;}" & Global.Microsoft.VisualBasic.ChrW(9) & "NewRow{}" & Global.Microsoft.VisualBasic.ChrW(9) & "EmptyArea{BackColor:AppWorksp" & _
            "ace;Border:Flat,1,ControlDarkDark,Both;}" & Global.Microsoft.VisualBasic.ChrW(9) & "SelectedColumnHeader{}" & Global.Microsoft.VisualBasic.ChrW(9) & "SelectedRowHeader{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Gr" & _
            "andTotal{BackColor:Black;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal0{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtota" & _
            "l1{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal2{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal3{Ba" & _
            "ckColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal4{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal5{BackCol" & _
            "or:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & ""
        Me.fgTable.TabIndex = 13
        '
        'btnAccept
        '
        Me.btnAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAccept.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.btnAccept.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAccept.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnAccept.Location = New System.Drawing.Point(416, 440)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.ParentBackColorWhite = False
        Me.btnAccept.Size = New System.Drawing.Size(120, 21)
        Me.btnAccept.StyleGuide = JALDETO.GUI.eStyleGuide.Button
        Me.btnAccept.TabIndex = 14
        Me.btnAccept.Text = "Accept table"
        Me.btnAccept.TranslatorKey = ""
        '
        'btnInsert
        '
        Me.btnInsert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnInsert.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.btnInsert.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInsert.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnInsert.Location = New System.Drawing.Point(8, 440)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.ParentBackColorWhite = False
        Me.btnInsert.Size = New System.Drawing.Size(120, 21)
        Me.btnInsert.StyleGuide = JALDETO.GUI.eStyleGuide.Button
        Me.btnInsert.TabIndex = 15
        Me.btnInsert.Text = "Insert point"
        Me.btnInsert.TranslatorKey = ""
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.btnDelete.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDelete.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnDelete.Location = New System.Drawing.Point(136, 440)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.ParentBackColorWhite = False
        Me.btnDelete.Size = New System.Drawing.Size(120, 21)
        Me.btnDelete.StyleGuide = JALDETO.GUI.eStyleGuide.Button
        Me.btnDelete.TabIndex = 16
        Me.btnDelete.Text = "Delete point"
        Me.btnDelete.TranslatorKey = ""
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.lblHeader.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(672, 32)
        Me.lblHeader.TabIndex = 17
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 416)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(672, 72)
        Me.Label2.TabIndex = 18
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btn_DeleteTable
        '
        Me.btn_DeleteTable.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_DeleteTable.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.btn_DeleteTable.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_DeleteTable.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btn_DeleteTable.Location = New System.Drawing.Point(544, 440)
        Me.btn_DeleteTable.Name = "btn_DeleteTable"
        Me.btn_DeleteTable.ParentBackColorWhite = False
        Me.btn_DeleteTable.Size = New System.Drawing.Size(120, 21)
        Me.btn_DeleteTable.StyleGuide = JALDETO.GUI.eStyleGuide.Button
        Me.btn_DeleteTable.TabIndex = 19
        Me.btn_DeleteTable.Text = "Delete table"
        Me.btn_DeleteTable.TranslatorKey = ""
        '
        'ButtonImport
        '
        Me.ButtonImport.AccessibleDescription = ""
        Me.ButtonImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonImport.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ButtonImport.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonImport.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ButtonImport.Location = New System.Drawing.Point(272, 440)
        Me.ButtonImport.Name = "ButtonImport"
        Me.ButtonImport.ParentBackColorWhite = False
        Me.ButtonImport.Size = New System.Drawing.Size(128, 21)
        Me.ButtonImport.StyleGuide = JALDETO.GUI.eStyleGuide.Button
        Me.ButtonImport.TabIndex = 21
        Me.ButtonImport.Text = "Import CSV File"
        Me.ToolTip1.SetToolTip(Me.ButtonImport, "_")
        Me.ButtonImport.TranslatorKey = ""
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "CSV Files (*.csv)|*.csv|All Files(*.*)|*.*"
        '
        'CConversionTable_2
        '
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New System.Drawing.Size(672, 488)
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.ButtonImport)
        Me.Controls.Add(Me.btn_DeleteTable)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnInsert)
        Me.Controls.Add(Me.btnAccept)
        Me.Controls.Add(Me.fgTable)
        Me.Controls.Add(Me.C1Chart1)
        Me.Controls.Add(Me.Label2)
        Me.Name = "CConversionTable_2"
        Me.Size = New System.Drawing.Size(672, 488)
        CType(Me.C1Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
