' Runs a wizard that builds a level-to-conversion table of up to 30 points, either from tank or
' flume geometry or by hand, and stores it in the method's function arguments. StateChanged moves
' m_ActualState between pages on Next, Back and Cancel. UpdateGUI then shows that page's parameter
' controls, registered by InitStatesInfo, or the grid and chart on the table page. User edits
' reach FunctionArguments through ValueChangedByUser, and unit changes reconvert m_ActualTable and
' m_InitialTable in UpdateUnits. The Calculate methods fill m_ActualTable and the grid together,
' and the volume integrals need setValues to set the shared geometry fields first.
Option Explicit On

Imports System.IO

Imports JALDETO.GUI
Imports JALDETO.GUI.Controls
Imports JALDETO.Conversion

Imports MIDETRA.DTM.PrivateFunctions
Imports PrFunc_ff45d001.Functions

''' <summary>
''' Wizard form for the conversion setup. The grid, chart, info page, combos and buttons it works
''' with are created by InitializeComponent, so every constructor calls that before touching a
''' control.
''' </summary>
Friend Class CMethodConversionSetup : Inherits CJaldetoAuxGUIMethod

#Region "Private Attributes"

    ' Diese Struktur wird zum Speichern der Anpassungstabelle benötigt
    Private Structure T_TABLE
        ''' <summary>
        ''' Number of valid points. CreateTable sets it to 0 when the stored count is outside 2..30,
        ''' the Calculate methods leave it at 30, and fgTable_AfterEdit can grow it by one.
        ''' </summary>
        Dim TableSize As Integer
        ''' <summary>
        ''' True when the first Y value is smaller than the second. fgTable_ValidateEdit uses it to
        ''' decide whether the row above bounds a new conversion value from below (rising table) or
        ''' from above (falling table).
        ''' </summary>
        Dim IncreasingType As Boolean
        ''' <summary>
        ''' Level values, one per row. CreateTable dimensions both arrays with upper bound
        ''' MAX_TABLE_SIZE, giving 31 slots, so DeleteRowFromTable can read one slot past the last
        ''' used row. Double.NaN marks an empty cell and shows as a blank in the grid.
        ''' </summary>
        Dim X() As Double                                               ' Füllstand
        ''' <summary>
        ''' Conversion values (volume, mass, flow or level, depending on the chosen unit), paired by
        ''' index with X.
        ''' </summary>
        Dim Y() As Double                                               ' Volumen
    End Structure

    ''' <summary>
    ''' Tracks a newly inserted grid row. While ActiveState is True, fgTable_AfterRowColChange
    ''' forces the selection back to Row until its level and conversion cells are both filled, and
    ''' fgTable_ValidateEdit also checks rows 1 and 2 against their neighbours.
    ''' </summary>
    Private Structure T_INSERTED_ROW
        Dim ActiveState As Boolean                  ' Gibt an, ob eine Zeile im Dialog eingefügt wurde
        Dim Row As Integer
        Dim ActiveColumn As Integer
    End Structure

    ''' <summary>
    ''' Holds the parameter controls shown on one wizard page. m_ActualStateInfo is indexed by the
    ''' STATE_ constants, and a page that got no controls keeps Prm as Nothing.
    ''' </summary>
    Private Structure T_StateInfo
        Dim Prm() As CParameter
    End Structure

    ' Indizes zur Information des MeldungsText
    Private m_Caption As String
    ''' <summary>
    ''' Buffer for the translated message about to be shown. The Finish check in StateChanged relies
    ''' on it being String.Empty when no level value failed its range test.
    ''' </summary>
    Private m_Message As String

    ''' <summary>
    ''' Copy of the table as the arguments held it when the dialog opened. UpdateUnits converts it
    ''' together with m_ActualTable, and IsTableModified takes its point count as the number of
    ''' points to compare.
    ''' </summary>
    Private m_InitialTable As T_TABLE                                   ' Datentabelle auf HMI, durch die definiert ist, ob eine Änderung im Dialog vorliegen
    ''' <summary>
    ''' Working table shown in the grid and chart, edited by the user or filled by the Calculate
    ''' methods, and written back to the arguments on Finish.
    ''' </summary>
    Private m_ActualTable As T_TABLE                                    ' Datentabelle, die im Dialog angezeigt wird
    Private m_InsertedRow As T_INSERTED_ROW                             ' Information über eingefügte neue Zeile im Dialog

    ' Zuordnung der Prms zu den Zuständen an Hand der Konstanten
    Private m_ActualStateInfo(5) As T_StateInfo

    ''' <summary>
    ''' Index of the page on show, one of the STATE_ constants. It starts at STATE_INITIAL (0) and
    ''' changes only at the end of StateChanged or on Cancel.
    ''' </summary>
    Private m_ActualState As Integer

    ' Anzuheben Update-Event bei Verlassen des Controls
    Private m_SrcRaiseUpdate As CParameter

    ''' <summary>
    ''' Set when Finish on the table page passes its checks; afterwards the start page disables
    ''' Cancel, Back and Next. It is cleared again when the device write ends with an error.
    ''' </summary>
    Private m_DoNotExecuteSetupAnyMore As Boolean                       ' Flag zur Spezialbehandlung beim Reopen

    ''' <summary>
    ''' Set by AddToSummaryInfo when a listed parameter reports PrmModified, and cleared again by
    ''' InitSummaryInfo.
    ''' </summary>
    Private m_ParameterFromSummaryChanged As Boolean                    ' Zusatzinfo, welche Parameter zur Speicherung auf das Device erforderlich ist
    ''' <summary>
    ''' Format strings read from the DisplayLevelFormat and DisplayVolumeFormat arguments whenever
    ''' the volume, flow or table page is drawn; values are rounded through them before they enter
    ''' the grid.
    ''' </summary>
    Private m_DisplayLevelFormat As String
    Private m_DisplayVolumeFormat As String
    ''' <summary>
    ''' Axis and column captions. SetLanguage loads the level and volume texts, and StateChanged
    ''' replaces m_VolumeText with the flow, level, mass or volume text according to the chosen
    ''' unit.
    ''' </summary>
    Private m_LevelText As String
    Private m_VolumeText As String

    ''' <summary>
    ''' Which kind of table was built; Back on the table page returns to the flow page, the unit
    ''' page or the volume page accordingly.
    ''' </summary>
    Private m_ConversionType As eConversionType

    ''' <summary>
    ''' Argument indexes of the table header that precedes the point data. UpdateUnits takes the
    ''' triple (table unit, unit, previous unit) for length or volume as the first three entries it
    ''' passes to CUnitConversion.
    ''' </summary>
    Private Enum eConversionTableHeader
        LengthUnit = 0
        LengthUnitTable = 1
        PreviousLengthUnit = 2
        DisplayLengthFormat = 3
        VolumeUnit = 4
        VolumeUnitTable = 5
        PreviousVolumeUnit = 6
        DisplayVolumeFormat = 7
        TableSize = 8
        ConvUnitOnHMI = 9
        ConvUnitHmiCode = 10
        TankHeight = 11
    End Enum

    Private Enum eConstructConvTable
        FlowPar_h_ = 1
        FlowPar_b_ = 3
        FlowPar_A = 5
        FlowPar_P = 7
        FlowPar_B = 9
        FlowPar_L = 11
        FlowPar_m_ = 13
        FlowPar_M = 15
        VolumePar_A = 17
        VolumePar_B = 19
        VolumePar_C = 21
        VolumePar_D = 23
        VolumePar_E = 25
        VolumePar_F = 27
        VolumePar_R1 = 29
        VolumePar_R2 = 31
    End Enum

    ''' <summary>
    ''' Set in StateChanged when Next leaves the unit page; VolumeType is the default from the
    ''' constructor onward.
    ''' </summary>
    Private Enum eConversionType
        VolumeType = 0
        FlowType = 1
        LinearType = 2
    End Enum

    ''' <summary>
    ''' Page numbers. They double as indexes into m_ActualStateInfo, whose upper bound 5 equals
    ''' STATE_CONVERSION_TABLE.
    ''' </summary>
    Private Const STATE_INITIAL As Integer = 0

    Private Const STATE_UNIT_SELECTION As Integer = 1
    Private Const STATE_VOLUME_FUNCTION As Integer = 2
    Private Const STATE_FLOW_FUNCTION As Integer = 3
    Private Const STATE_LINEAR_FUNCTION As Integer = 4
    Private Const STATE_CONVERSION_TABLE As Integer = 5

    Private Const NUMBER_OF_STEP As Integer = 5

    ''' <summary>
    ''' Grid columns. Column 0 holds the row numbers 1 to 30, and grid row r shows table index r -
    ''' 1.
    ''' </summary>
    Private Const LEVEL_COLUMN_IDX As Integer = 1
    Private Const VOLUME_COLUMN_IDX As Integer = 2

    ''' <summary>
    ''' Positions in a page's Prm list. PRM_FREE_UNIT_IDX and PRM_TABLE_SIZE_IDX share the value 2.
    ''' On the shape and flume pages UpdateGUI uses these names as plain positions 0, 1 and 2 of
    ''' that page's list.
    ''' </summary>
    Private Const PRM_LEN_UNIT_IDX As Integer = 0
    Private Const PRM_VOL_UNIT_IDX As Integer = 1
    Private Const PRM_FREE_UNIT_IDX As Integer = 2
    Private Const PRM_TABLE_SIZE_IDX As Integer = 2

    ''' <summary>
    ''' Top pixel shared by the tank-shape combo, the flume combo and the two shape selector
    ''' buttons.
    ''' </summary>
    Private Const TOP_FOR_CHOICE_PARAMETER As Integer = 50
    Private Const TOP_FOR_FLEX_GRID As Integer = 152
    Private Const BOTTOM_OFFSET_FOR_FLEX_GRID As Integer = 20

    ''' <summary>
    ''' Argument index of the first level value. The level values fill indexes 12 to 41, and the
    ''' conversion values start at 12 + 30 = 42 and run to 71.
    ''' </summary>
    Private Const TABLE_HEADER_SIZE As Integer = 12
    ''' <summary>
    ''' Number of points a calculated table has, and the grid's row count besides its fixed rows.
    ''' </summary>
    Private Const MAX_TABLE_SIZE As Integer = 30                        ' Maximale Punkteanzahl in PreFunction
    Private Const CONSTRUCT_PARS_SIZE As Integer = 32                   ' Anzahl Construction pars

#End Region

#Region "Constructor / Destructor"

    ''' <summary>
    ''' Builds the dialog in a fixed order: controls, translations, combo items, the two tables, the
    ''' page controls and finally the start page. UpdateGUI at the end needs InitStatesInfo to have
    ''' filled m_ActualStateInfo, and the combo lookups need the dictionary file added before
    ''' GetEntry is called.
    ''' </summary>
    Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)

        MyBase.New(a_args, a_env)

        ' Caption for error boxes built by reflection: the full type name, a dot and the method
        ' name. Inside a constructor the method name is '.ctor', so the caption ends in '..ctor'.
        m_Caption = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.ToString() + "." + System.Reflection.MethodBase.GetCurrentMethod().Name

        ' Konstruktion des Grafischen Dialogs
        Call InitializeComponent()

        SepPanel.BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_NAVIGATION

        ctlInfoPage.TextOnly = True

        ' Hinzufügen von 30 Zeilen an das FLEX-Table-Objekt
        With fgTable
            ' One grid row per possible point besides the fixed header rows. Column 0 is grey and
            ' numbered 1 to 30 so the rows read as point numbers.
            .Rows.Count = MAX_TABLE_SIZE + .Rows.Fixed
            .Cols(0).StyleDisplay.BackColor = Color.LightGray
            Dim i As Integer
            For i = 1 To MAX_TABLE_SIZE
                fgTable(i, 0) = i
            Next
        End With

        ' Export, grid and chart start hidden; UpdateGUI shows them only on the table page.
        Export.Visible = False
        fgTable.Visible = False
        C1Chart1.Visible = False
        Translator.AddDictionaryFile("PrFunc_ff45d001")

        ' Both combos sit at the left edge at the same height and start empty. UpdateGUI shows at
        ' most one of them, depending on the page.
        FlumeType.Visible = False
        FlumeType.Items.Clear()
        FlumeType.Left = 0
        FlumeType.Top = TOP_FOR_CHOICE_PARAMETER

        TankShape.Visible = False
        TankShape.Items.Clear()
        TankShape.Left = 0
        TankShape.Top = TOP_FOR_CHOICE_PARAMETER

        ' The shape selector buttons are placed against SepPanel's current left edge, with the
        ' Back button 10 px further left. AddParameterToStateInfo moves SepPanel later, but these
        ' buttons keep the position computed here.
        TankShapeSelectorNext.Left = SepPanel.Left
        TankShapeSelectorNext.Top = TOP_FOR_CHOICE_PARAMETER
        TankShapeSelectorBack.Left = SepPanel.Left - (TankShapeSelectorBack.Width + 10)
        TankShapeSelectorBack.Top = TOP_FOR_CHOICE_PARAMETER

        ' Anpassung der Sprache für weitere GUI-Items, die nicht über die Funktionsargumente angesteuert werden
        SetLanguage(a_env.Language)

        With Translator
            ' The item order fixes the FlumeType indexes tested in UpdateGUI and
            ' CalculateFlowConversionTable: 0 rectangular Venturi, 1 trapeze Venturi, 2 U Venturi,
            ' 3 V-notch, 4 rectangular notch, 5 Parshall.
            FlumeType.Items.Add(.GetEntry("Flume_VenturiRectangular"))
            FlumeType.Items.Add(.GetEntry("Flume_VenturiTrapeze"))
            FlumeType.Items.Add(.GetEntry("Flume_VenturiU"))
            FlumeType.Items.Add(.GetEntry("Flume_Vnotch"))
            FlumeType.Items.Add(.GetEntry("Flume_RectangularNotch"))
            FlumeType.Items.Add(.GetEntry("Flume_Parshall"))

            ' The item order fixes the TankShape indexes 0 to 9 used by UpdateGUI,
            ' CalculateVolumeConversionTable and TankShape_SelectedIndexChanged; each index also
            ' matches the bitmap loaded for it.
            TankShape.Items.Add(.GetEntry("V1_Cylindrical_Horizontal"))
            TankShape.Items.Add(.GetEntry("V2_Cylindrical_Horizontal_Ellipsoidal_Ellipsoidal"))
            TankShape.Items.Add(.GetEntry("V3_Cylindrical_Horizontal_Hemispherical_Hemispherical"))
            TankShape.Items.Add(.GetEntry("V4_Cylindrical_Vertical"))
            TankShape.Items.Add(.GetEntry("V5_Cylindrical_Vertical_Ellipsoidal_Ellipsoidal"))
            TankShape.Items.Add(.GetEntry("V6_Cylindrical_Vertical_Spherical_Spherical"))
            TankShape.Items.Add(.GetEntry("V7_Spherical"))
            TankShape.Items.Add(.GetEntry("V8_Rectangular_Vertical_Flat_Flat"))
            TankShape.Items.Add(.GetEntry("V9_Rectangular_Vertical_Flat_Conical"))
            TankShape.Items.Add(.GetEntry("V10_Rectangular_Vertical_Flat_Slant"))
        End With

        ' Initalisieren der Anpassungtabellen
        CreateTable(m_InitialTable, a_args, a_env)
        ' Each call dimensions its own arrays, so the two tables start equal but share no storage.
        ' Edits to m_ActualTable leave m_InitialTable as read from the arguments.
        CreateTable(m_ActualTable, a_args, a_env)

        ' Initialisieren der Informationen, die für jeden UserPage dargestellt werden muss
        InitStatesInfo(a_args, a_env)
        ' The dialog opens on the start page, with the volume type assumed until the unit page's
        ' Next decides otherwise.
        m_DoNotExecuteSetupAnyMore = False
        m_ConversionType = eConversionType.VolumeType
        UpdateGUI(True)

    End Sub

    ''' <summary>
    ''' Builds only the controls. No tables, pages or translations are set up, so the page-based
    ''' methods have nothing to work on after this constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_Caption = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name
        ' Konstruktion des Grafischen Dialogs
        InitializeComponent()
    End Sub

    ' Neben den Refresh der GUI wird auch nochmal das Update-Event gefeuert und damit die Option gegeben
    ' durch andere Module Variablen zu setzen, die für alle Method und Blöcke benötigt wird
    Public Overrides Function Close() As Boolean

        ' Closing is allowed only from the start page. The ValueChanged handlers that
        ' AddParameterToStateInfo attached are detached first, and errors while detaching are
        ' ignored. On any other page a warning is shown and False is returned, so the caller keeps
        ' the dialog open.
        If m_ActualState = STATE_INITIAL Then
            Try
                Dim l_StateInfo As T_StateInfo
                For Each l_StateInfo In m_ActualStateInfo
                    If Not l_StateInfo.Prm Is Nothing Then
                        Dim l_Prm As CParameter
                        For Each l_Prm In l_StateInfo.Prm
                            RemoveHandler l_Prm.ValueChanged, AddressOf ValueChangedByUser
                        Next
                    End If
                Next
            Catch ex As Exception
            End Try
            ' The form is disposed before the base class finishes closing.
            Dispose(True)
            Return MyBase.Close()
        Else
            With Translator
                AppEnvironment.ShowMessage(.GetEntry("msg_MethodInProgress"), .GetEntry("Ctrl_ConversionSetup"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End With

            Return False
        End If

    End Function

#End Region

#Region "Language"

    Public Overrides Sub SetLanguage(ByVal a_lng As String)

        ' The whole body runs inside one Try with an empty Catch, so a failure part way leaves the
        ' remaining captions and the redraw undone without notice. The base class handles its own
        ' texts first, then each page's parameter controls get the new language.
        Try
            ' Eigene Sprachanpassung
            MyBase.SetLanguage(a_lng)

            ' Alle Languagesetting ausführen
            If Not m_ActualStateInfo Is Nothing Then

                Dim s As T_StateInfo
                For Each s In m_ActualStateInfo
                    If Not s.Prm Is Nothing Then
                        Dim p As CParameter
                        For Each p In s.Prm
                            p.SetLanguage(FunctionArguments, a_lng)
                        Next
                    End If
                Next
            End If

            If Not m_ActualStateInfo Is Nothing Then
                With Translator
                    ' The translated texts are cached in fields because UpdateFlexGrid and
                    ' UpdateChart rebuild the captions from them on each redraw.
                    m_LevelText = .GetEntry("ConversionTable_Level")
                    m_VolumeText = .GetEntry("ConversionTable_Volume")
                    fgTable.Cols(0).Caption = .GetEntry("ConversionTable_Num")
                End With
            End If
            ' The captions append the unit text of the table page's unit controls in brackets,
            ' four spaces after the word.
            fgTable.Cols(LEVEL_COLUMN_IDX).Caption = m_LevelText + "    [" + m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(PRM_LEN_UNIT_IDX).ValueAsText + "]"
            fgTable.Cols(VOLUME_COLUMN_IDX).Caption = m_VolumeText + "    [" + m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(PRM_VOL_UNIT_IDX).ValueAsText + "]"

            ' Redraws with values taken from the argument block, so the controls show their values
            ' in the new language.
            UpdateGUI(True)

        Catch ex As Exception
        End Try

    End Sub
#End Region

#Region "Update"
    ' Updated ist der für die Tabellenausgabe verwendete FlexGrid
    ' Wenn im Numerischen Anteil ein Fehler autritt, wird in der Tabelle nichts geändert
    Private Sub UpdateFlexGrid()

        ' Rebuilds the grid from m_ActualTable: the captions first, then one row per point, with
        ' NaN shown as a blank cell, then blank rows below the table. The grid is written cell by
        ' cell and nothing is cleared beforehand.
        fgTable.Cols(LEVEL_COLUMN_IDX).Caption = m_LevelText + "    [" + m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(PRM_LEN_UNIT_IDX).ValueAsText + "]"
        fgTable.Cols(VOLUME_COLUMN_IDX).Caption = m_VolumeText + "    [" + GetVolumeUnitText() + "]"

        Dim i As Integer
        For i = 0 To m_ActualTable.TableSize - 1

            ' Row numbers are rewritten with the values, so renumbering follows inserts and
            ' deletes in the arrays.
            fgTable(i + 1, 0) = i + 1

            ' Anzahl der FlexGrid erhöht sich in Abhängigkeit TableSize
            ' Damit werden auch Leerstellen aufgefüllt
            Dim l_temp As String

            ' X-Achse
            If Double.IsNaN(m_ActualTable.X(i)) Then
                fgTable(i + 1, LEVEL_COLUMN_IDX) = Nothing
            Else
                ' Each non-empty value is formatted with the display format, its decimal separator
                ' adjusted by CUtils.SetDecimalSeparator and parsed back. The cell therefore holds
                ' the rounded number while the array keeps full precision; for instance 1.23456
                ' under a two-decimal format becomes 1.23 in the grid.
                l_temp = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(l_temp)
                fgTable(i + 1, LEVEL_COLUMN_IDX) = CDbl(l_temp)
            End If
            ' Y-Achse
            If Double.IsNaN(m_ActualTable.Y(i)) Then
                fgTable(i + 1, VOLUME_COLUMN_IDX) = Nothing
            Else
                l_temp = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                CUtils.SetDecimalSeparator(l_temp)
                fgTable(i + 1, VOLUME_COLUMN_IDX) = CDbl(l_temp)
            End If
        Next
        ' Rows past the table are blanked and renumbered, so values from a longer table drawn
        ' earlier do not stay visible.
        For i = m_ActualTable.TableSize + 1 To fgTable.Rows.Count - 1
            fgTable(i, 0) = i
            fgTable(i, LEVEL_COLUMN_IDX) = Nothing
            fgTable(i, VOLUME_COLUMN_IDX) = Nothing
        Next
    End Sub

    ' Lediglich Plausibilisierung, ob die Daten in der Tabelle so sind, dass sie angezeigt werden können
    Private Sub UpdateChart()

        ' Draws the chart only when the table has at least two points; with fewer it hides the
        ' chart and returns. The axis titles follow the grid column captions. A failure while
        ' loading the data shows the translated chart error under m_Caption instead of
        ' propagating.
        With C1Chart1

            Try
                If m_ActualTable.TableSize < 2 Then
                    .Visible = False
                    Exit Sub
                End If

                .ChartArea.AxisX.Text = m_LevelText + "    [" + m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(PRM_LEN_UNIT_IDX).ValueAsText + "]"
                .ChartArea.AxisY.Text = m_VolumeText + "    [" + GetVolumeUnitText() + "]"
                UploadTableToChart()
                .Visible = True
            Catch ex As Exception
                m_Message = Translator.GetEntry("ConversionTable_UpdateChartException")
                AppEnvironment.ShowMessage(m_Message, m_Caption, MessageBoxButtons.OK,
                                  MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try

        End With

    End Sub

    ' Übertragen der Tabellenwerte in das Diagramm
    Private Sub UploadTableToChart()
        ' Loads the chart series from the grid cells rather than from m_ActualTable, so the chart
        ' shows the rounded values, and a blank cell becomes NaN. One buffer of TableSize entries
        ' is filled with the level column and handed to the X series, then refilled with the
        ' conversion column for the Y series.
        Dim l_Common As Integer
        Dim D() As Double

        l_Common = m_ActualTable.TableSize
        ' With TableSize 0, ReDim D(-1) makes an empty array and both series receive no points.
        ReDim D(l_Common - 1)

        With C1Chart1.ChartGroups(0).ChartData.SeriesList(0)
            For l_Common = 0 To m_ActualTable.TableSize - 1
                If Not IsNothing(fgTable(l_Common + 1, LEVEL_COLUMN_IDX)) Then  ' 1.Col 
                    D(l_Common) = CType(fgTable(l_Common + 1, LEVEL_COLUMN_IDX), Double)
                Else
                    D(l_Common) = Double.NaN
                End If
            Next
            .X.CopyDataIn(D)
            For l_Common = 0 To m_ActualTable.TableSize - 1
                If Not IsNothing(fgTable(l_Common + 1, VOLUME_COLUMN_IDX)) Then  ' 2.Col 
                    D(l_Common) = CType(fgTable(l_Common + 1, VOLUME_COLUMN_IDX), Double)    ' Y-Achse
                Else
                    D(l_Common) = Double.NaN
                End If
            Next
            .Y.CopyDataIn(D)
        End With

    End Sub

    ' Update-Einheit in Eigene parmeter
    Private Sub UpdateUnits(ByVal a_unit As eConversionTableHeader)

        ' Reconverts stored values after the user picked a new length or volume unit. For a length
        ' change it first converts the construction parameters of the flow and volume pages. Then,
        ' for either kind, it converts the level or conversion column of m_ActualTable and
        ' m_InitialTable from the previous unit to the new one. The argument slots of the table
        ' serve as input and output of each conversion. Errors show a warning box and leave the
        ' later steps undone.
        Dim l_TableActual As Double()
        Dim idx_TabFirstIdx As Integer                                  ' FFPA-Index der eigentlichen Tabelle
        Dim l_argArray() As IFunctionArgument
        Dim ci As Integer
        Dim l_TableInitial As Double()
        Dim idx_NewUnit As Integer
        Dim l_OldUnit As Integer
        Dim idx_OldUnit As Integer
        Dim l_arg As IFunctionArgument
        Dim idx_TableUnit As Integer

        Try
            ' LengthUnit-Conversion: Konstruktionsparameter mit umrechnen
            If a_unit = eConversionTableHeader.LengthUnit Then

                idx_TableUnit = eConversionTableHeader.LengthUnitTable
                idx_NewUnit = eConversionTableHeader.LengthUnit
                idx_OldUnit = eConversionTableHeader.PreviousLengthUnit

                ' Kept because the conversion below moves the previous-unit argument to the new
                ' unit; the table conversions further down must still start from this unit.
                l_OldUnit = FunctionArguments(idx_OldUnit).IntValue

                ' Entries 0 to 2 are the unit triple CUnitConversion expects, entries 3 to 15 are
                ' construction values and entries 16 to 30 further arguments, 31 in all.
                ReDim l_argArray(30)
                l_argArray(0) = FunctionArguments(idx_TableUnit)
                l_argArray(1) = FunctionArguments(idx_NewUnit)
                l_argArray(2) = FunctionArguments(idx_OldUnit)

                ' Each construction argument is first loaded with the value its page control
                ' currently holds, so the conversion starts from what the user sees. Flow
                ' positions 0, 1, 3, 4 and 5 and volume positions 0 to 7 follow the order in which
                ' InitStatesInfo added the controls.
                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.H_Zu)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value)
                l_argArray(3) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.H_Ab)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value)
                l_argArray(4) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.B_Tank)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Value)
                l_argArray(5) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.H_TankFill)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Value)
                l_argArray(6) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.H_LowerTankRound)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Value)
                l_argArray(7) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.a_h_)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(0).Value)
                l_argArray(8) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.a_b_)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(1).Value)
                l_argArray(9) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.m_a)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(2).Value)
                l_argArray(10) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.m_b)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(3).Value)
                l_argArray(11) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.a_a)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(4).Value)
                l_argArray(12) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.b_a)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(5).Value)
                l_argArray(13) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.m_h_)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(6).Value)
                l_argArray(14) = l_arg

                l_arg = FunctionArguments(FunctionsDefinition.eFunctionArgument.m_m)
                l_arg.DoubleValue = Convert.ToDouble(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(7).Value)
                l_argArray(15) = l_arg

                ' Fifteen further arguments at the fixed indexes 105 to 119 are converted as they
                ' stand, without being refreshed from any control.
                l_argArray(16) = FunctionArguments(105)
                l_argArray(17) = FunctionArguments(106)
                l_argArray(18) = FunctionArguments(107)
                l_argArray(19) = FunctionArguments(108)
                l_argArray(20) = FunctionArguments(109)
                l_argArray(21) = FunctionArguments(110)
                l_argArray(22) = FunctionArguments(111)
                l_argArray(23) = FunctionArguments(112)
                l_argArray(24) = FunctionArguments(113)
                l_argArray(25) = FunctionArguments(114)
                l_argArray(26) = FunctionArguments(115)
                l_argArray(27) = FunctionArguments(116)
                l_argArray(28) = FunctionArguments(117)
                l_argArray(29) = FunctionArguments(118)
                l_argArray(30) = FunctionArguments(119)

                ' Einheitenwechsel durchführen
                CUnitConversion.DoUnitConversion(l_argArray, AppEnvironment)
                ' The conversion has set the Previous argument to the new unit; the tables below
                ' are converted from the old one too.
                FunctionArguments(idx_OldUnit).IntValue = l_OldUnit
            End If

            ' Chooses the table column that follows the unit: level values from argument 12 for a
            ' length change, conversion values from argument 42 for a volume change.
            If (a_unit = eConversionTableHeader.LengthUnit) Then
                ' Die drei Standard-Index von Function-Param
                idx_TableUnit = eConversionTableHeader.LengthUnitTable
                idx_NewUnit = eConversionTableHeader.LengthUnit
                idx_OldUnit = eConversionTableHeader.PreviousLengthUnit
                idx_TabFirstIdx = TABLE_HEADER_SIZE
                l_TableActual = m_ActualTable.X
                l_TableInitial = m_InitialTable.X
            Else
                idx_TableUnit = eConversionTableHeader.VolumeUnitTable
                idx_NewUnit = eConversionTableHeader.VolumeUnit
                idx_OldUnit = eConversionTableHeader.PreviousVolumeUnit
                idx_TabFirstIdx = MAX_TABLE_SIZE + TABLE_HEADER_SIZE
                l_TableActual = m_ActualTable.Y
                l_TableInitial = m_InitialTable.Y
                ' A volume change also stores the HMI code of the new unit; for example '1038'
                ' becomes '1'.
                FunctionArguments(eConversionTableHeader.ConvUnitOnHMI).Value = ConvertInHmiUnit(FunctionArguments(eConversionTableHeader.VolumeUnit).Value)
            End If

            ' Lesen der bisherigen Einheit
            l_OldUnit = FunctionArguments(idx_OldUnit).IntValue

            ' In Abhängigkeit der Tabellengröße Daten-Arrays zusammensetzen und 
            ' Sicherstellen das überhaupt Daten verfügbar sind
            If m_ActualTable.TableSize > 0 Then
                ReDim l_argArray(2 + m_ActualTable.TableSize)
                l_argArray(0) = FunctionArguments(idx_TableUnit)
                l_argArray(1) = FunctionArguments(idx_NewUnit)
                l_argArray(2) = FunctionArguments(idx_OldUnit)

                For ci = 0 To m_ActualTable.TableSize - 1
                    l_arg = FunctionArguments(idx_TabFirstIdx + ci)
                    l_arg.DoubleValue = l_TableActual(ci)
                    l_argArray(ci + 3) = l_arg
                Next

                ' Konversion durchführen
                CUnitConversion.DoUnitConversion(l_argArray, AppEnvironment)

                ' Daten zurück in die Tabelle konvertieren
                For ci = 0 To m_ActualTable.TableSize - 1
                    l_arg = FunctionArguments(idx_TabFirstIdx + ci)
                    l_TableActual(ci) = l_arg.DoubleValue
                Next

            End If

            ' CreateTable gives m_InitialTable either 0 or 2 to 30 points. Setting the previous
            ' unit again makes this conversion start from the same unit the working table started
            ' from. Afterwards the argument slots written last hold the converted initial values
            ' rather than the working ones.
            If m_InitialTable.TableSize >= 2 Then

                ReDim l_argArray(2 + m_InitialTable.TableSize)
                l_argArray(0) = FunctionArguments(idx_TableUnit)
                l_argArray(1) = FunctionArguments(idx_NewUnit)
                l_argArray(2) = FunctionArguments(idx_OldUnit)
                l_argArray(2).IntValue = l_OldUnit

                For ci = 0 To m_InitialTable.TableSize - 1
                    l_arg = FunctionArguments(idx_TabFirstIdx + ci)
                    l_arg.DoubleValue = l_TableInitial(ci)
                    l_argArray(ci + 3) = l_arg
                Next

                CUnitConversion.DoUnitConversion(l_argArray, AppEnvironment)

                For ci = 0 To m_InitialTable.TableSize - 1
                    l_arg = FunctionArguments(idx_TabFirstIdx + ci)
                    l_TableInitial(ci) = l_arg.DoubleValue
                Next

            End If
            ' Cancel in StateChanged compares the previous and current unit to decide whether to
            ' convert back, so keeping them equal here marks the tables as matching the current
            ' unit.
            FunctionArguments(idx_OldUnit).IntValue = FunctionArguments(idx_NewUnit).IntValue   ' also when no point was converted

        Catch ex As Exception
            AppEnvironment.ShowMessage("Unit coversion error:" & ex.Message, Translator.GetEntry("Ctrl_ConversionTable"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Try

    End Sub

    ' Text der Volumeneinheit für Tabellen- und Achsenbeschriftung
    Private Function GetVolumeUnitText() As String
        Return m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(PRM_VOL_UNIT_IDX).ValueAsText
    End Function

#End Region

#Region "Private Form-Functions"

    ' Methode zum Erzeugen einer Tabelle
    Private Sub CreateTable(ByRef a_Table As T_TABLE, ByVal a_args() As IFunctionArgument, _
                            ByVal a_env As IAppEnvironment)
        ' Fills a table from the argument block. Both arrays are redimensioned first, so a table
        ' read as empty still has 31 zeroed slots for later edits and calculations.
        Try
            ' Übernehmen der Tabellendaten aus FuncArgumenten
            ReDim a_Table.X(MAX_TABLE_SIZE)
            ReDim a_Table.Y(MAX_TABLE_SIZE)

            Dim i As Integer
            ' The stored point count is accepted only within 2..30; any other count yields an
            ' empty table. Example: a count of 5 reads X from arguments 12 to 16 and Y from 42 to
            ' 46.
            i = a_args(FunctionsDefinition.eFunctionArgument.TableSize).IntValue
            If i >= 2 And i <= MAX_TABLE_SIZE Then
                a_Table.TableSize = i
                Dim idx As Integer
                For idx = 0 To a_Table.TableSize - 1
                    a_Table.X(idx) = a_args(idx + TABLE_HEADER_SIZE).DoubleValue
                    a_Table.Y(idx) = a_args(idx + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue
                Next
                'Figure out the increasing type under all circumstances when initializing the table
                If a_Table.Y(0) < a_Table.Y(1) Then
                    ' Y(1) exists here because the count is at least 2. This method only sets
                    ' IncreasingType to True; otherwise it keeps its prior value, which is False
                    ' for a new structure.
                    a_Table.IncreasingType = True
                End If
            Else
                a_Table.TableSize = 0
            End If
        Catch ex As Exception
            ' A failure while reading the arguments shows the init error through a_env rather than
            ' AppEnvironment, and the table keeps whatever was read so far.
            m_Message = Translator.GetEntry("ConversionTable_InitException")
            a_env.ShowMessage(m_Message, m_Caption, MessageBoxButtons.OK, _
                              MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ' Einfügen einer neuen Zeile im Dialog und danach folgender Update der GUI an Hand XY-Tabelle
    Private Sub InsertRowToTable(ByRef a_Table As T_TABLE, ByVal a_index As Integer)

        ' Opens an empty row at a_index by shifting later points down one slot and marking the new
        ' slot with NaN. At 30 points the count stays 30 and the last point drops off. An index
        ' outside 0..TableSize-1 changes nothing, but the grid is redrawn either way.
        If a_index >= 0 And a_index < a_Table.TableSize Then
            a_Table.TableSize += 1
            If a_Table.TableSize > MAX_TABLE_SIZE Then a_Table.TableSize = MAX_TABLE_SIZE

            Dim i As Integer
            ' Example: 3 points and a_index 1 give TableSize 4. Slot 3 takes slot 2, slot 2 takes
            ' slot 1, and slot 1 becomes NaN.
            For i = a_Table.TableSize - 1 To a_index + 1 Step -1
                a_Table.X(i) = a_Table.X(i - 1)
                a_Table.Y(i) = a_Table.Y(i - 1)
            Next
            a_Table.X(a_index) = Double.NaN
            a_Table.Y(a_index) = Double.NaN
        End If

        UpdateGUI(False)
    End Sub

    ' Löschen einer Zeile im Dialog und danach folgender Update der GUI an Hand XY-Tabelle
    Private Sub DeleteRowFromTable(ByRef a_Table As T_TABLE, ByVal a_index As Integer)
        ' Removes the point at a_index by moving the later points up one slot. The loop reads slot
        ' TableSize, one past the last point, which exists because the arrays hold 31 slots; with
        ' 30 points it reads slot 30. An out-of-range index only redraws.
        If a_index >= 0 And a_index < a_Table.TableSize Then
            Dim i As Integer
            For i = a_index To a_Table.TableSize - 1
                a_Table.X(i) = a_Table.X(i + 1)
                a_Table.Y(i) = a_Table.Y(i + 1)
            Next
            a_Table.TableSize -= 1
        End If
        UpdateGUI(False)
    End Sub

    ' Testen, ob irgendein Punkt in m_ActualTable geändert worden ist.
    Private Function IsTableModified() As Boolean

        ' Tabellengrößen stimmen nicht überein
        If FunctionArguments(FunctionsDefinition.eFunctionArgument.TableSize).IntValue <> m_ActualTable.TableSize Then
            ' Compares the working table with the point data in the argument block. A differing
            ' point count counts as a change, and two empty tables do not. Otherwise the first
            ' m_InitialTable.TableSize points are compared exactly, so a NaN cell, which is
            ' unequal to everything, or any difference however small counts as a modification.
            Return True
        End If

        ' Tabellengröße ist 0, d.h. beide haben  keine Funktionswerte 
        If m_ActualTable.TableSize = 0 And FunctionArguments(FunctionsDefinition.eFunctionArgument.TableSize).IntValue = 0 Then
            Return False
        End If

        Dim i As Integer
        For i = 0 To m_InitialTable.TableSize - 1
            If (FunctionArguments(i + TABLE_HEADER_SIZE).DoubleValue <> m_ActualTable.X(i)) Then
                Return True
            End If

            If (FunctionArguments(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue <> m_ActualTable.Y(i)) Then
                Return True
            End If

        Next

        Return False
    End Function

#End Region

#Region "States"


    ' Parameter eines bestimmten Zustandes hinzufügen + Initial-Value lesen
    ' Ebenfalls ist die Anzahl der m_ActualStateInfo(a_StateIndex).Prm Indices für den Zustand anpassen
    Private Sub AddParameterToStateInfo(ByVal a_StateIndex As Integer, ByVal a_PrmType As LibTypesPublic.eParameterType, _
                            ByVal a_argIdx As Integer, ByVal a_args() As IFunctionArgument, _
                            ByVal a_env As IAppEnvironment, ByVal a_DisplayFormat As String)
        ' Appends one parameter control to a page. The page's Prm array grows by one with ReDim
        ' Preserve, and the control is bound to argument a_argIdx, added to the form and wired to
        ' ValueChangedByUser, which Close detaches again. Any exception is swallowed, leaving the
        ' page one control short.
        Try
            Dim i As Integer
            If (m_ActualStateInfo(a_StateIndex).Prm Is Nothing) Then
                i = 0
            Else
                i = m_ActualStateInfo(a_StateIndex).Prm.Length
            End If

            ReDim Preserve m_ActualStateInfo(a_StateIndex).Prm(i)
            Dim idx As Integer
            With m_ActualStateInfo(a_StateIndex)
                idx = a_StateIndex
                .Prm(i) = New CParameter(a_PrmType, a_argIdx, a_args, a_env, Translator, a_DisplayFormat)
            End With
            Me.Controls.Add(m_ActualStateInfo(idx).Prm(i))
            m_ActualStateInfo(idx).Prm(i).Left = 0
            ' Controls stack downward from 103 px. For example, the third control on a page (i =
            ' 2) that is 25 px high sits at 103 + 50 = 153.
            m_ActualStateInfo(idx).Prm(i).Top = 103 + (m_ActualStateInfo(idx).Prm(i).Height * i)
            m_ActualStateInfo(idx).Prm(i).NameWidth = m_ActualStateInfo(idx).Prm(i).NameWidth
            ' The separator and the picture follow the width of the most recently added control,
            ' the picture 30 px right of the separator.
            SepPanel.Left = m_ActualStateInfo(idx).Prm(i).Width
            PictureBox1.Left = SepPanel.Left + 30
            AddHandler m_ActualStateInfo(idx).Prm(i).ValueChanged, AddressOf ValueChangedByUser
        Catch ex As Exception

        End Try

    End Sub

    ' Parameter in die einzelnen m_ActualStateInfo eintragen
    Private Sub InitStatesInfo(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)

        ' Level
        AddParameterToStateInfo(STATE_UNIT_SELECTION, LibTypesPublic.eParameterType.ComboBox, _
                                FunctionsDefinition.eFunctionArgument.LengthUnit, a_args, a_env, "")


        ' Volume
        AddParameterToStateInfo(STATE_UNIT_SELECTION, LibTypesPublic.eParameterType.ComboBox, _
                     FunctionsDefinition.eFunctionArgument.VolumeUnit, a_args, a_env, "")

        ' ConversionType
        AddParameterToStateInfo(STATE_UNIT_SELECTION, LibTypesPublic.eParameterType.ComboBox, _
                     FunctionsDefinition.eFunctionArgument.TankType, a_args, a_env, "")

        ' The table page gets its own three controls bound to the same length, volume and
        ' tank-type arguments as the unit page, so positions 0 and 1 there match PRM_LEN_UNIT_IDX
        ' and PRM_VOL_UNIT_IDX used for the captions.
        AddParameterToStateInfo(STATE_CONVERSION_TABLE, LibTypesPublic.eParameterType.ComboBox, _
                     FunctionsDefinition.eFunctionArgument.LengthUnit, a_args, a_env, "")

        AddParameterToStateInfo(STATE_CONVERSION_TABLE, LibTypesPublic.eParameterType.ComboBox, _
                     FunctionsDefinition.eFunctionArgument.VolumeUnit, a_args, a_env, "")

        AddParameterToStateInfo(STATE_CONVERSION_TABLE, LibTypesPublic.eParameterType.ComboBox, _
             FunctionsDefinition.eFunctionArgument.TankType, a_args, a_env, "")

        ' Parameter für Durchflussberechnung
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.H_Zu, a_args, a_env, "")
        ' The order of these calls fixes the flow-page positions read by index elsewhere: 0 H_Zu,
        ' 1 H_Ab, 2 L_Durchfluss, 3 B_Tank, 4 H_TankFill, 5 H_LowerTankRound, 6 D_TankFill, 7
        ' D_ZeroReference.
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.H_Ab, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                         FunctionsDefinition.eFunctionArgument.L_Durchfluss, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
         FunctionsDefinition.eFunctionArgument.B_Tank, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.H_TankFill, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.H_LowerTankRound, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.D_TankFill, a_args, a_env, "")
        AddParameterToStateInfo(STATE_FLOW_FUNCTION, LibTypesPublic.eParameterType.Value, _
                        FunctionsDefinition.eFunctionArgument.D_ZeroReference, a_args, a_env, "")


        ' Parameter für Volumenberechnung
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.a_h_, a_args, a_env, "")
        ' Likewise for the volume page: 0 a_h_, 1 a_b_, 2 m_a, 3 m_b, 4 a_a, 5 b_a, 6 m_h_, 7 m_m.
        ' CalculateVolumeConversionTable and UpdateUnits read them by these positions.
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.a_b_, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.m_a, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.m_b, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                         FunctionsDefinition.eFunctionArgument.a_a, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
         FunctionsDefinition.eFunctionArgument.b_a, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.m_h_, a_args, a_env, "")
        AddParameterToStateInfo(STATE_VOLUME_FUNCTION, LibTypesPublic.eParameterType.Value, _
                                FunctionsDefinition.eFunctionArgument.m_m, a_args, a_env, "")

    End Sub

#End Region

#Region "Setup Info Page"

    ''' <summary>
    ''' Shows a picture from the application's Resources\PrivateImages folder. Backslashes in the
    ''' whole path, including those in AppPath, are replaced with the platform's directory
    ''' separator. Any failure, such as a missing file, just hides the picture box.
    ''' </summary>
    Private Sub LoadImage(ByVal a_FileName As String)
        Try
            Dim l_path As String
            l_path = AppEnvironment.AppPath + "\Resources\PrivateImages\"
            PictureBox1.Image = Image.FromFile((l_path + a_FileName).Replace("\"c, Path.DirectorySeparatorChar))
            PictureBox1.Visible = True
        Catch ex As Exception
            PictureBox1.Visible = False
        End Try
    End Sub

    ' Parameter in SummaryInfo eintragen
    Private Sub AddToSummaryInfo(ByVal a_Prm As CParameter, ByVal a_SetupSummary As IFunctionArgument)
        ' Adds one parameter to the info page list and appends it to the summary argument as
        ' 'name:value:unit;'. A combo value is shown by its text from the value list and written
        ' with a blank unit, giving 'name:text: ;'. Other values are formatted with the control's
        ' display format, for example 'Height:1.50:m;'.
        Dim l_Value As String

        If a_Prm.PrmModified Then
            m_ParameterFromSummaryChanged = True
        End If
        If a_Prm.ParameterType = LibTypesPublic.eParameterType.ComboBox Then
            l_Value = CExtraction.GetNameTextFromValueList(a_Prm.ValueList, a_Prm.Value)
            ctlInfoPage.AddParameter(a_Prm.PrmName, l_Value, "")
            a_SetupSummary.Value = a_SetupSummary.Value + a_Prm.PrmName + ":" + l_Value + ": ;"
        Else
            l_Value = CUtils.GetFormattedValue(a_Prm.Value, a_Prm.DisplayFormat)
            ctlInfoPage.AddParameter(a_Prm.PrmName, l_Value, a_Prm.UnitName)
            a_SetupSummary.Value = a_SetupSummary.Value + a_Prm.PrmName + ":" + l_Value + ":" + a_Prm.UnitName + ";"
        End If

    End Sub

    ''' <summary>
    ''' Prepares the info page as a three-column list (parameter, value, unit) under an intro text
    ''' and the finish prompt, separated by blank lines. It clears m_ParameterFromSummaryChanged so
    ''' AddToSummaryInfo can record changes afresh. Errors are swallowed.
    ''' </summary>
    Private Sub InitSummaryInfo()
        Dim l_Header() As String

        Try
            With Translator
                ctlInfoPage.SetText(vbCrLf + vbCrLf + "    " + .GetEntry("MethodConversionSetup_SummaryInfo") + vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                vbCrLf + _
                                    "    " + .GetEntry("MethodsSetup_PressFinish"))

                ReDim l_Header(2)
                l_Header(0) = .GetEntry("txt_Parameter")
                l_Header(1) = .GetEntry("txt_Value")
                l_Header(2) = .GetEntry("txt_Unit")

                ctlInfoPage.InitListView(l_Header)
            End With
            m_ParameterFromSummaryChanged = False
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "GUI Management"

    ' Methode zum Updaten der Controls
    Private Sub UpdateGUI(ByVal a_UseValueDB As Boolean)
        ' Redraws the current page. It hides the parameter controls of the unit, table, flow and
        ' volume pages plus the picture, info page, separator and export button, refreshes the
        ' current page's controls from the argument block, then shows what that page needs.
        ' a_UseValueDB is passed to each UpdateParameter call, except for the control that raised
        ' the last user edit, which gets False.
        Dim i As Integer
        Dim l_StateData As T_StateInfo

        ' Zunächst alle Prms ausmachen
        Try
            ' If a page has no controls, the resulting exception ends the hiding early, without an
            ' error.
            For i = 0 To m_ActualStateInfo(STATE_UNIT_SELECTION).Prm.Length - 1
                m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(i).Visible = False
            Next

            ' Alle Parameter ausblenden
            For i = 0 To m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm.Length - 1
                m_ActualStateInfo(STATE_CONVERSION_TABLE).Prm(i).Visible = False
            Next

            For i = 0 To m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm.Length - 1
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(i).Visible = False
            Next

            For i = 0 To m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm.Length - 1
                m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(i).Visible = False
            Next
        Catch ex As Exception

        End Try

        PictureBox1.Visible = False
        ctlInfoPage.Visible = False
        SepPanel.Visible = False
        Export.Visible = False


        ' Anpassen der betroffenen Parameter
        l_StateData = m_ActualStateInfo(m_ActualState)

        ' l_StateData is a structure copy, but Prm is an array reference, so the controls changed
        ' through it are the page's own.
        If Not l_StateData.Prm Is Nothing Then
            ' Einstelllen der Zustände
            For i = 0 To l_StateData.Prm.Length - 1
                ' m_SrcRaiseUpdate is set by ValueChangedByUser and cleared by StateChanged, so
                ' this special case applies only to redraws after a user edit on the same page.
                If Not m_SrcRaiseUpdate Is Nothing Then
                    ' hier wird der selbe Wert nochmals geräte upgedatet
                    ' dies kann bei einem positiven Überlauf zu negativen Volumen führen!
                    If m_SrcRaiseUpdate.ArgIndex = l_StateData.Prm(i).ArgIndex Then
                        l_StateData.Prm(i).UpdateParameter(FunctionArguments, AppEnvironment, False)
                    Else
                        l_StateData.Prm(i).UpdateParameter(FunctionArguments, AppEnvironment, a_UseValueDB)
                    End If

                Else
                    l_StateData.Prm(i).UpdateParameter(FunctionArguments, AppEnvironment, a_UseValueDB)

                End If


            Next
        End If

        ' Setzen der Controls
        Select Case m_ActualState
            Case STATE_INITIAL
                ' Start page: text only, with Next enabled unless Finish has already run.
                ctlInfoPage.SetText(vbCrLf + Translator.GetEntry("MethodConversionSetup_StartText"))
                ctlInfoPage.Visible = True
                ctlInfoPage.TextOnly = True

                CJaldetoProgressBar1.NextButtonEnabled = True

                ' Spezialbehandlung wieder Aufruf des Dialogs
                If m_DoNotExecuteSetupAnyMore = True Then
                    ' After a passed Finish, Cancel, Back and Next are all disabled, so the wizard
                    ' cannot run again until a write error clears m_DoNotExecuteSetupAnyMore.
                    CJaldetoProgressBar1.CancelButtonEnabled = False
                    CJaldetoProgressBar1.BackButtonEnabled = False
                    CJaldetoProgressBar1.NextButtonEnabled = False
                End If

                'Flume
                TankShape.Visible = False
                FlumeType.Visible = False

                TankShapeSelectorNext.Visible = False
                TankShapeSelectorBack.Visible = False

                fgTable.Visible = False
                C1Chart1.Visible = False

            Case STATE_UNIT_SELECTION


                ' The unit page shows the length and volume unit choices; the tank-type control at
                ' position 2 stays hidden.
                l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                l_StateData.Prm(PRM_FREE_UNIT_IDX).Visible = False


                'Flume
                TankShape.Visible = False

                TankShapeSelectorNext.Visible = False
                TankShapeSelectorBack.Visible = False
                FlumeType.Visible = False

                fgTable.Visible = False
                C1Chart1.Visible = False

            Case STATE_VOLUME_FUNCTION

                ' The formats are re-read on every draw of this page, so the Calculate methods
                ' round with the current values.
                m_DisplayLevelFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayLevelFormat).Value
                m_DisplayVolumeFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayVolumeFormat).Value

                'Flume
                TankShape.Visible = True
                TankShapeSelectorNext.Visible = True
                TankShapeSelectorBack.Visible = True
                FlumeType.Visible = False

                fgTable.Visible = False
                C1Chart1.Visible = False

                ' Each tank shape shows its own positions: 0 and 3 show 0 and 3; 1, 2, 4 and 5
                ' show 0, 3, 6 and 7; 6 shows 3; 7 shows 0 to 2; 8 shows 0 to 5; 9 shows 0 to 3.
                ' These are the positions CalculateVolumeConversionTable reads for that shape.
                If TankShape.SelectedIndex = 0 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    LoadImage("Conversion\V1_Cylindrical_Horizontal.bmp")
                End If

                If TankShape.SelectedIndex = 1 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(6).Visible = True
                    l_StateData.Prm(7).Visible = True
                    LoadImage("Conversion\V2_Cylindrical_Horizontal_Ellipsoidal_Ellipsoidal.bmp")
                End If

                If TankShape.SelectedIndex = 2 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(6).Visible = True
                    l_StateData.Prm(7).Visible = True
                    LoadImage("Conversion\V3_Cylindrical_Horizontal_Hemispherical_Hemispherical.bmp")
                End If

                If TankShape.SelectedIndex = 3 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    LoadImage("Conversion\V4_Cylindrical_Vertical.bmp")
                End If

                If TankShape.SelectedIndex = 4 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(6).Visible = True
                    l_StateData.Prm(7).Visible = True
                    LoadImage("Conversion\V5_Cylindrical_Vertical_Ellipsoidal_Ellipsoidal.bmp")
                End If

                If TankShape.SelectedIndex = 5 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(6).Visible = True
                    l_StateData.Prm(7).Visible = True
                    LoadImage("Conversion\V6_Cylindrical_Vertical_Spherical_Spherical.bmp")
                End If

                If TankShape.SelectedIndex = 6 Then
                    l_StateData.Prm(3).Visible = True
                    LoadImage("Conversion\V7_Spherical.bmp")
                End If

                If TankShape.SelectedIndex = 7 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_FREE_UNIT_IDX).Visible = True
                    LoadImage("Conversion\V8_Rectangular_Vertical_Flat_Flat.bmp")
                End If

                If TankShape.SelectedIndex = 8 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_FREE_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(4).Visible = True
                    l_StateData.Prm(5).Visible = True
                    LoadImage("Conversion\V9_Rectangular_Vertical_Flat_Conical.bmp")

                End If

                If TankShape.SelectedIndex = 9 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_FREE_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    LoadImage("Conversion\V10_Rectangular_Vertical_Flat_Slant.bmp")
                End If

            Case STATE_FLOW_FUNCTION

                m_DisplayLevelFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayLevelFormat).Value
                m_DisplayVolumeFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayVolumeFormat).Value

                ' The flow page is the only page that shows the separator.
                SepPanel.Visible = True
                'FlumeType of Venturi
                FlumeType.Visible = True

                TankShape.Visible = False
                TankShapeSelectorNext.Visible = False
                TankShapeSelectorBack.Visible = False
                fgTable.Visible = False
                C1Chart1.Visible = False

                ' Visible positions by flume: 5 (Parshall) shows 0 and 1; 3 shows 0 and 2; 0 and 2
                ' show 0, 1, 3, 4 and 5; 1 adds 6 and 7 to those; 4 shows 0, 1, 3 and 4. They
                ' match the positions CalculateFlowConversionTable reads for each flume.
                If FlumeType.SelectedIndex = 5 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    LoadImage("Conversion\Parshall.bmp")
                End If

                If FlumeType.SelectedIndex = 3 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_FREE_UNIT_IDX).Visible = True
                    LoadImage("Conversion\V_Notch.bmp")
                End If


                If FlumeType.SelectedIndex = 0 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(4).Visible = True
                    l_StateData.Prm(5).Visible = True
                    LoadImage("Conversion\Venturi-Rectangular.bmp")
                End If

                If FlumeType.SelectedIndex = 1 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(4).Visible = True
                    l_StateData.Prm(5).Visible = True
                    l_StateData.Prm(6).Visible = True
                    l_StateData.Prm(7).Visible = True
                    LoadImage("Conversion\Venturi-Trapezoidal.bmp")
                End If

                If FlumeType.SelectedIndex = 2 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(4).Visible = True
                    l_StateData.Prm(5).Visible = True
                    LoadImage("Conversion\Venturi-U.bmp")
                End If

                If FlumeType.SelectedIndex = 4 Then
                    l_StateData.Prm(PRM_LEN_UNIT_IDX).Visible = True
                    l_StateData.Prm(PRM_VOL_UNIT_IDX).Visible = True
                    l_StateData.Prm(3).Visible = True
                    l_StateData.Prm(4).Visible = True
                    LoadImage("Conversion\Rectangular_Notch.bmp")
                End If

            Case STATE_LINEAR_FUNCTION

                'Flume
                TankShape.Visible = False
                TankShapeSelectorNext.Visible = False
                TankShapeSelectorBack.Visible = False
                FlumeType.Visible = False

                fgTable.Visible = False
                C1Chart1.Visible = False

            ' Table page: the formats are read before UpdateFlexGrid and UpdateChart, which round
            ' and caption with them.
            Case STATE_CONVERSION_TABLE
                TankShape.Visible = False
                FlumeType.Visible = False
                TankShapeSelectorNext.Visible = False
                TankShapeSelectorBack.Visible = False

                fgTable.Visible = True
                C1Chart1.Visible = True
                Export.Visible = True
                m_DisplayLevelFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayLevelFormat).Value
                m_DisplayVolumeFormat = FunctionArguments(FunctionsDefinition.eFunctionArgument.DisplayVolumeFormat).Value
                UpdateFlexGrid()
                UpdateChart()

        End Select


        ' Returns focus to the control the user last edited, so typing can continue after the
        ' redraw.
        If Not m_SrcRaiseUpdate Is Nothing Then
            m_SrcRaiseUpdate.Focus()
        End If
    End Sub

    ' Methode zum Setzen der Parameter im FunctionArgument
    Private Sub UpdateDB(ByVal a_WithUploadFromDB As Boolean, ByVal a_UpdateInfo As CLibTypes.eMethodUpdateInfo)

        ' Raising the update event gives other modules the chance to act on the changed arguments.
        RaiseUpdateDataEvent()

    End Sub
#End Region

#Region "Communication"

    ' Wird event gefeuert, dass die Kommunikation ohne Fehler beendet ist
    Private Sub WriteOperationFinished() Handles MyBase.CommTransactionsFinished
        ' Runs when the base class reports the device transactions as finished; the form is
        ' enabled again and the update event raised.
        Me.Enabled = True

        UpdateDB(False, CLibTypes.eMethodUpdateInfo.TerminateFinish)
    End Sub

    ' Wird event gefeuert, dass die Kommunikation mit Fehler beendet ist
    Private Sub WriteOperationFinishedWithError(ByVal a_args As ICommunicationItemEventArgs) Handles MyBase.CommTransactionsFinishedWithError
        ' On a failed write the Finish lock is lifted so the start page's buttons work again, and
        ' the page is redrawn from the arguments.
        Me.Enabled = True
        m_DoNotExecuteSetupAnyMore = False
        UpdateGUI(True)
    End Sub

#End Region

#Region "ValueChanged"

    ' Übernahme eines vom Benutzer geänderten Wertes
    Public Sub ValueChangedByUser(ByVal Sender As CParameter, ByVal Val As String)

        ' Takes a value the user changed in any parameter control. The text goes straight into the
        ' argument the control is bound to, before any unit conversion runs. Changing the length
        ' or volume unit, on the unit page or the table page alike, reconverts the stored values
        ' through UpdateUnits, and then the update event is raised. Errors are swallowed.
        Try
            ' Remembered so UpdateGUI refreshes this control differently and gives it focus back.
            m_SrcRaiseUpdate = Sender

            With FunctionArguments(Sender.ArgIndex)
                .Value = Val
            End With

            If Sender.ArgIndex = FunctionsDefinition.eFunctionArgument.LengthUnit Then
                UpdateUnits(eConversionTableHeader.LengthUnit)
            End If

            If Sender.ArgIndex = FunctionsDefinition.eFunctionArgument.VolumeUnit Then
                UpdateUnits(eConversionTableHeader.VolumeUnit)
            End If

            UpdateDB(True, CLibTypes.eMethodUpdateInfo.StandardUpdate)

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Write To Device"

    ' Datensatz vom Device abholen, der alle Parameter enthält welche später verändert werden
    ' eine Optimierung wäre nur jene Parameter abholen, die später verändert werden
    Private Sub WriteToDeviceBasicPrms()
        Dim l_args(1) As IFunctionArgument

        l_args(0) = FunctionArguments(FunctionsDefinition.eFunctionArgument.ErrorCode)

        WriteToDevice(l_args)

    End Sub

    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        MyBase.UpdateDataFromExternalControl(a_args, a_env)

    End Sub

    ' Im Update der Daten zum Exteneren Control muss auch gleichzeitig die Tabelle mit aktualisiert werden
    Public Overrides Sub UpdateDataToExternalControl(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)

        ' After the base class has passed the data on, the controls are redrawn from the argument
        ' block.
        MyBase.UpdateDataToExternalControl(a_args, a_env)

        UpdateGUI(True)
    End Sub

#End Region

#Region "State Changed"

    ' Funktion zum Prüfen der Zustandsveränderung
    Protected Overrides Sub StateChanged(ByVal Sender As CJaldetoButton, ByVal a_NewState As Integer)
        ' Sender ist der Button, den der Benutzer gedrückt hat
        ' a_NewState ist der Status, in den durch den Aufruf der Funktion gewechselt werden soll
        ' Vor dem Setzen des neuen Status muss der Sender und a_NewState überprüft werden, ob Sie 
        ' i.O. sind
        Dim SenderTag As String
        Dim l_StateInfo As T_StateInfo

        ' Decides the next page for a button press. Leaving with Exit Sub keeps the current page,
        ' and where the code first sets the base class State back to m_ActualState, the progress
        ' state stays on that page too. Successful paths end by storing a_NewState and redrawing
        ' with values from the argument block. Any exception is swallowed and leaves the page as
        ' it was.
        Try


            If Sender Is Nothing Then
                Exit Sub
            End If

            ' Cleared so that the next redraw refreshes every control alike and moves the focus
            ' nowhere.
            m_SrcRaiseUpdate = Nothing

            ' The button's Tag text, 'Cancel', 'Next' or 'Back', selects the branch. The table
            ' page's 'Next' branch is the Finish step that writes the table.
            SenderTag = CType(Sender.Tag, String)

            ' Wenn der Tag des Senders Cancel gewählt wurde, muss der Status auf Initialzustand
            ' zurückgesetzt werden
            If SenderTag = "Cancel" Then
                ' Parameter auf die altenWerte zurücksetzen
                Dim l_idx As Integer
                Dim l_Parameter As Integer

                ' Restores the arguments of the controls to their InitialValue. The upper bound is
                ' 6 - 5 = 1, so the loop covers only STATE_UNIT_SELECTION: the length unit, volume
                ' unit and tank type.
                For l_idx = STATE_UNIT_SELECTION To m_ActualStateInfo.Length - STATE_CONVERSION_TABLE
                    For l_Parameter = 0 To m_ActualStateInfo(l_idx).Prm.Length - 1
                        FunctionArguments(m_ActualStateInfo(l_idx).Prm(l_Parameter).ArgIndex).Value = m_ActualStateInfo(l_idx).Prm(l_Parameter).InitialValue
                    Next
                Next
                ' The tables follow the reset units, converted from the Previous units as on a user's change.
                If FunctionArguments(eConversionTableHeader.PreviousLengthUnit).IntValue <> FunctionArguments(eConversionTableHeader.LengthUnit).IntValue Then UpdateUnits(eConversionTableHeader.LengthUnit)
                If FunctionArguments(eConversionTableHeader.PreviousVolumeUnit).IntValue <> FunctionArguments(eConversionTableHeader.VolumeUnit).IntValue Then UpdateUnits(eConversionTableHeader.VolumeUnit)

                ' Cancel ends on the start page, and the update event is raised before the redraw.
                m_ActualState = STATE_INITIAL


                UpdateDB(False, CLibTypes.eMethodUpdateInfo.TerminateCancel)
                UpdateGUI(False)
                Exit Sub
            End If

            ' Status der Anzeige wird nur verlasen, wenn die Daten in den Parameter korrekt sind
            l_StateInfo = m_ActualStateInfo(m_ActualState)

            ' Next is refused while any control on the current page reports PrmInvalid: the
            ' warning is shown and the page stays. Back skips this check.
            If SenderTag = "Next" Then
                If Not l_StateInfo.Prm Is Nothing Then
                    Dim l_Prm As CParameter

                    For Each l_Prm In l_StateInfo.Prm
                        If l_Prm.PrmInvalid Then
                            AppEnvironment.ShowMessage(Translator.GetEntry("msg_InvalidParameter"), _
                                Translator.GetEntry("Ctrl_ConversionSetup"), MessageBoxButtons.OK, MessageBoxIcon.Warning, _
                                MessageBoxDefaultButton.Button1)
                            State = m_ActualState
                            Exit Sub
                        End If
                    Next
                End If
            End If

            Select Case m_ActualState
                ' Unit page: Next goes to the volume page unless the chosen volume unit code says
                ' otherwise. Codes 1349 and 1358 lead to the flow page with the Parshall flume
                ' preselected. The length codes go straight to the table page with nothing
                ' calculated. Mass and volume codes stay with the volume page and preselect shape
                ' 1. A code in none of the lists keeps the volume page and the previous
                ' m_VolumeText.
                Case STATE_UNIT_SELECTION
                    Select Case SenderTag
                        Case "Next"
                            a_NewState = STATE_VOLUME_FUNCTION
                            State = a_NewState
                            m_ConversionType = eConversionType.VolumeType
                            Select Case m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value
                                Case "1349", "1358"
                                    ' Durchflusseinheiten
                                    a_NewState = STATE_FLOW_FUNCTION
                                    State = a_NewState
                                    m_ConversionType = eConversionType.FlowType
                                    ' Setting SelectedIndex can raise
                                    ' FlumeType_SelectedIndexChanged, which redraws while
                                    ' m_ActualState still names the unit page; the redraw at the
                                    ' end then shows the flow page.
                                    FlumeType.SelectedIndex = 5
                                    With Translator
                                        m_VolumeText = .GetEntry("ConversionTable_Flow")
                                    End With
                                Case "1018", "1010", "1019", "1012", "1013"
                                    ' Längeneinheiten
                                    a_NewState = STATE_CONVERSION_TABLE
                                    State = a_NewState
                                    m_ConversionType = eConversionType.LinearType
                                    With Translator
                                        m_VolumeText = .GetEntry("ConversionTable_Level")
                                    End With
                                Case "1088", "1092", "1095", "1096"
                                    ' Masseeinheiten
                                    TankShape.SelectedIndex = 1
                                    With Translator
                                        m_VolumeText = .GetEntry("ConversionTable_Mass")
                                    End With
                                Case "1048", "1038", "1049", "1034", "1051", "1043"
                                    ' Volumeneinheiten
                                    TankShape.SelectedIndex = 1
                                    With Translator
                                        m_VolumeText = .GetEntry("ConversionTable_Volume")
                                    End With
                            End Select
                    End Select
                Case STATE_VOLUME_FUNCTION
                    Select Case SenderTag
                        Case "Next"
                            a_NewState = STATE_CONVERSION_TABLE
                            State = a_NewState
                            ' The table is calculated as the table page is entered, so each Next
                            ' from the shape page replaces any hand edits with a fresh 30-point
                            ' table.
                            CalculateVolumeConversionTable()
                        Case "Back"
                            a_NewState = STATE_UNIT_SELECTION
                            State = a_NewState
                    End Select
                Case STATE_FLOW_FUNCTION
                    Select Case SenderTag
                        Case "Next"
                            a_NewState = STATE_CONVERSION_TABLE
                            State = a_NewState
                            CalculateFlowConversionTable()
                        Case "Back"
                            a_NewState = STATE_UNIT_SELECTION
                            State = a_NewState
                    End Select
                Case STATE_LINEAR_FUNCTION
                    Select Case SenderTag
                        Case "Next"
                            a_NewState = STATE_CONVERSION_TABLE
                            State = a_NewState
                        Case "Back"
                            a_NewState = STATE_UNIT_SELECTION
                            State = a_NewState
                    End Select
                ' No branch for the start page: a_NewState passes through as the caller gave it.
                Case STATE_INITIAL
                Case STATE_CONVERSION_TABLE
                    Select Case SenderTag
                        Case "Back"
                            ' Back from the table page returns to the page the table came from,
                            ' chosen by m_ConversionType.
                            If m_ConversionType = eConversionType.FlowType Then
                                a_NewState = STATE_FLOW_FUNCTION
                                State = a_NewState
                            End If
                            If m_ConversionType = eConversionType.LinearType Then
                                a_NewState = STATE_UNIT_SELECTION
                                State = a_NewState
                            End If
                            If m_ConversionType = eConversionType.VolumeType Then
                                a_NewState = STATE_VOLUME_FUNCTION
                                State = a_NewState
                            End If
                        Case "Next"
                            Dim j As Integer, l_valueA As String, l_value As Double
                            ' Finish checks and writes only a table that differs from the
                            ' arguments. It must have exactly 30 points, and each level, rounded
                            ' by the display format, must lie between 0 and the TankHeightShape
                            ' argument. The first failing row shows a message and keeps the page.
                            ' Whether written or not, a passed Finish sets
                            ' m_DoNotExecuteSetupAnyMore.
                            If IsTableModified() = True Then
                                If m_ActualTable.TableSize <> MAX_TABLE_SIZE Then
                                    m_Message = Translator.GetEntry("ConversionTable_TableSizeUnequal")
                                    ' String.Format puts the required count, 30, into the
                                    ' translated text.
                                    AppEnvironment.ShowMessage(String.Format(m_Message, MAX_TABLE_SIZE), _
                                                       "Conversion Table", MessageBoxButtons.OK, _
                                                       MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                    State = m_ActualState
                                    Exit Sub
                                End If
                                m_Message = String.Empty
                                For j = 0 To m_ActualTable.TableSize - 1
                                    ' The level is rounded as the grid shows it before the range
                                    ' test, so, for instance, 3.004 shown with two decimals is
                                    ' tested as 3.00. A False result from SetDecimalSeparator
                                    ' counts as out of range.
                                    l_valueA = CUtils.GetFormattedValue(CStr(m_ActualTable.X(j)), m_DisplayLevelFormat)
                                    If CUtils.SetDecimalSeparator(l_valueA) Then
                                        l_value = CDbl(l_valueA)
                                        If l_value < 0.0 Or l_value > FunctionArguments(FunctionsDefinition.eFunctionArgument.TankHeightShape).DoubleValue Then
                                            m_Message = Translator.GetEntry("ConversionTable_XValueRangeInvalid")
                                        End If
                                    Else
                                        m_Message = Translator.GetEntry("ConversionTable_XValueRangeInvalid")
                                    End If
                                    If m_Message = String.Empty Then
                                    Else
                                        ' The message is formatted with the tank height as its
                                        ' argument.
                                        AppEnvironment.ShowMessage(String.Format(m_Message, FunctionArguments(FunctionsDefinition.eFunctionArgument.TankHeightShape).DoubleValue), _
                                                               "Conversion Table", MessageBoxButtons.OK, _
                                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                        State = m_ActualState
                                        Exit Sub
                                    End If
                                Next
                                ' Writes the working table into the argument block: the count, the
                                ' level values from argument 12 and the conversion values from
                                ' argument 42 onward.
                                FunctionArguments(FunctionsDefinition.eFunctionArgument.TableSize).IntValue = m_ActualTable.TableSize
                                For j = 0 To m_ActualTable.TableSize - 1
                                    FunctionArguments(j + TABLE_HEADER_SIZE).DoubleValue = m_ActualTable.X(j)
                                    FunctionArguments(j + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue = m_ActualTable.Y(j)
                                Next
                                Dim xValue As Double
                                Dim yValue As Double
                                'Fill unused array space with ascending x values and y values according to the last existing one
                                xValue = m_ActualTable.X(m_ActualTable.TableSize - 1)
                                yValue = m_ActualTable.Y(m_ActualTable.TableSize - 1)
                                For j = m_ActualTable.TableSize To 29
                                    xValue = xValue + 1
                                    FunctionArguments(j + TABLE_HEADER_SIZE).DoubleValue = xValue
                                    yValue = yValue + 1
                                    FunctionArguments(j + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue = yValue
                                Next
                                ' On Finish the update event is raised only for a table that was
                                ' written.
                                UpdateDB(False, CLibTypes.eMethodUpdateInfo.TerminateFinish)
                            End If
                            m_DoNotExecuteSetupAnyMore = True
                    End Select
            End Select
            ' On Finish a_NewState is whatever the caller passed, since that branch sets none.
            m_ActualState = a_NewState
            UpdateGUI(True)

        Catch ex As Exception
        End Try


    End Sub

#End Region

#Region "Calculation of Conversion Table"


    Private Sub CalculateFlowConversionTable()
        ' Builds a 30-point flow table for the selected flume. Each branch reads its page values
        ' rounded by the display format, writes the rounded text back into the controls and
        ' converts lengths to metres with GetNewUnitValue. Levels run from 0 to the top level in
        ' 29 equal steps, and each is stored back in the user's length unit. The flow is
        ' multiplied by 3600 and, for unit code 1358, by 35.31466672. A flume index outside 0..5
        ' leaves the table as it was.
        Dim coef As Double
        Dim power As Double
        Dim X As Double
        Dim Xstring As String
        Dim Y As Double
        Dim Ystring As String
        Dim i As Integer
        Dim step_ As Double
        Dim ParamString As String

        Select Case FlumeType.SelectedIndex
            Case 5
                'Calculation for Parshall Flume
                Dim Hu As Double
                Dim Ho As Double
                ' Parshall: position 1 gives Hu, which picks the coefficient band, and position 0
                ' gives Ho, the top of the level range.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Text = ParamString
                Hu = Convert.ToDouble(ParamString)
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                Ho = Convert.ToDouble(ParamString)

                Hu = GetNewUnitValue(Hu, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                Ho = GetNewUnitValue(Ho, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                ' Hu selects coef and power from consecutive bands. For Hu = 0.3 m the band
                ' 0.275..0.4 gives coef 0.679 and power 1.521, so at a level of 0.5 m the row
                ' holds 0.679 * 0.5^1.521 * 3600, about 852.
                If Hu < 0.2 Then
                    coef = 0.381
                    power = 1.58
                End If
                If Hu >= 0.2 And Hu < 0.275 Then
                    coef = 0.561
                    power = 1.513
                End If
                If Hu >= 0.275 And Hu < 0.4 Then
                    coef = 0.679
                    power = 1.521
                End If
                If Hu >= 0.4 And Hu < 0.525 Then
                    coef = 1.038
                    power = 1.537
                End If
                If Hu >= 0.525 And Hu < 0.675 Then
                    coef = 1.403
                    power = 1.548
                End If
                If Hu >= 0.675 And Hu < 0.825 Then
                    coef = 1.772
                    power = 1.557
                End If
                If Hu >= 0.825 And Hu < 0.95 Then
                    coef = 2.147
                    power = 1.565
                End If
                If Hu >= 0.95 And Hu < 1.1 Then
                    coef = 2.397
                    power = 1.569
                End If
                If Hu >= 1.1 And Hu < 1.35 Then
                    coef = 2.904
                    power = 1.577
                End If
                If Hu >= 1.35 And Hu < 1.65 Then
                    coef = 3.668
                    power = 1.586
                End If
                If Hu >= 1.65 And Hu < 1.95 Then
                    coef = 4.44
                    power = 1.593
                End If
                If Hu >= 1.95 And Hu < 2.25 Then
                    coef = 5.222
                    power = 1.599
                End If
                If Hu >= 2.25 And Hu < 2.7 Then
                    coef = 6.004
                    power = 1.605
                End If
                If Hu >= 2.7 And Hu < 3.3 Then
                    coef = 7.463
                    power = 1.6
                End If
                If Hu >= 3.3 And Hu < 4.0 Then
                    coef = 8.859
                    power = 1.6
                End If
                If Hu >= 4.0 And Hu < 5.25 Then
                    coef = 10.96
                    power = 1.6
                End If
                If Hu >= 5.25 And Hu < 6.85 Then
                    coef = 14.45
                    power = 1.6
                End If
                If Hu >= 6.85 And Hu < 8.35 Then
                    coef = 17.94
                    power = 1.6
                End If
                If Hu >= 8.35 And Hu < 10.7 Then
                    coef = 21.44
                    power = 1.6
                End If
                If Hu >= 10.7 And Hu < 13.7 Then
                    coef = 28.43
                    power = 1.6
                End If
                If Hu >= 13.7 Then
                    coef = 35.41
                    power = 1.6
                End If
                ' Example: Ho = 2.9 m gives a step of 0.1 m, so the rows hold the levels 0, 0.1,
                ' ..., 2.9.
                step_ = Ho / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE
                    ' Levels are kept in the user's unit: with centimetres chosen, 0.1 m is stored
                    ' as 10.
                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    ' The grid cell gets the value rounded by the display format, while the array
                    ' keeps the unrounded one.
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)

                    Y = coef * X ^ power
                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If
                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

                    i += 1
                    X = X + step_
                    ' TableSize grows with each row and ends at 30.
                    m_ActualTable.TableSize = i
                End While
                UploadTableToChart()

            Case 3
                ' Calculation for V-Notch
                Dim alpha As Double
                Dim hc As Double
                Dim cd As Double
                Dim cr As Double

                ' V-notch: alpha from position 2 is rounded with a fixed two-decimal format
                ' instead of the level format, and hc from position 0 is the top level. The
                ' tangent below takes alpha * pi / 360, that is, half of alpha read as degrees.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(2).Value, "%3.2lf")
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(2).Text = ParamString
                alpha = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                hc = Convert.ToDouble(ParamString)

                hc = GetNewUnitValue(hc, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value)) 'hc here in m

                ' cd and cr are cubic polynomials in alpha. For alpha = 90 they give cd of about
                ' 0.82046 / 1000, roughly 0.00082, and cr of about 0.578. cd is added to every
                ' level before the power 2.5, so the row at level 0 holds a small non-zero flow.
                cd = -3.22916667E-06 * Math.Pow(alpha, 3) + 0.0010151784 * Math.Pow(alpha, 2) - 0.1074047 * alpha + 4.618
                cd = cd / 1000
                cr = -2.44E-08 * Math.Pow(alpha, 3) + 1.0800000000000002E-05 * Math.Pow(alpha, 2) - 0.00115 * alpha + 0.6120000000000001

                step_ = hc / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE
                    'Array values in U_hq
                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)

                    'Array values in U_Q
                    Y = cr * (8.0 / 15.0) * Math.Tan(alpha * Math.PI / 360) * (2 * 9.81) ^ 0.5 * (X + cd) ^ 2.5
                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If


                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)


                    i += 1
                    X = X + step_
                    m_ActualTable.TableSize = i
                End While

                UploadTableToChart()

            Case 4
                'Calculation for Rectangular Weir
                Dim Ae As Double
                Dim ac As Double
                Dim L As Double
                Dim hc As Double
                Dim ratio As Double
                Dim Ke As Double

                ' Rectangular notch: Ae from position 1, ac from 4, L from 3 and hc, the top
                ' level, from 0, all converted to metres.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Text = ParamString
                Ae = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Text = ParamString
                ac = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Text = ParamString
                L = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                hc = Convert.ToDouble(ParamString)

                hc = GetNewUnitValue(hc, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                Ae = GetNewUnitValue(Ae, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                ac = GetNewUnitValue(ac, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                L = GetNewUnitValue(L, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))

                'Standard Modus
                ratio = Ae / ac
                ' ratio = Ae / ac sets Ke, a quintic polynomial divided by 1000, and picks the bc
                ' band below. For ratio 0.5, Ke is about 3.0647 / 1000, roughly 0.00306, and bc =
                ' 0.592 + 0.01 * X / L.
                Ke = -85.938 * Math.Pow(ratio, 5) + 140.63 * Math.Pow(ratio, 4) - 76.563 * Math.Pow(ratio, 3) + 20.625 * Math.Pow(ratio, 2) - 2.05 * ratio + 2.4
                Ke = Ke / 1000
                step_ = hc / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE

                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)
                    Dim bc As Double

                    ' A zero L is replaced by 1E-8, so the X / L terms below stay finite.
                    If L = 0.0 Then
                        L = 0.00000001
                    End If
                    If ratio >= 0.95 Then
                        bc = 0.602 + 0.075 * X / L
                    End If
                    If ratio >= 0.85 And ratio < 0.95 Then
                        bc = 0.598 + 0.064 * X / L
                    End If
                    If ratio >= 0.75 And ratio < 0.85 Then
                        bc = 0.596 + 0.045 * X / L
                    End If
                    If ratio >= 0.65 And ratio < 0.75 Then
                        bc = 0.594 + 0.03 * X / L
                    End If
                    If ratio >= 0.55 And ratio < 0.65 Then
                        bc = 0.593 + 0.018 * X / L
                    End If
                    If ratio >= 0.45 And ratio < 0.55 Then
                        bc = 0.592 + 0.01 * X / L
                    End If
                    If ratio >= 0.3 And ratio < 0.45 Then
                        bc = 0.591 + 0.0058 * X / L
                    End If
                    If ratio >= 0.1 And ratio < 0.3 Then
                        bc = 0.589 + 0.0018 * X / L
                    End If
                    If ratio < 0.1 Then
                        bc = 0.587 + 0.0023 * X / L
                    End If
                    ' The level is raised by 0.001 before the power 1.5, so the first row is not
                    ' exactly zero.
                    Y = bc * (2.0 / 3.0) * (2 * 9.81) ^ (1.0 / 2.0) * (Ae + Ke) * (X + 0.001) ^ (3.0 / 2.0)
                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If
                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

                    i += 1
                    X = X + step_
                    m_ActualTable.TableSize = i
                End While

                UploadTableToChart()

            Case 0
                ' Calculation for Venturi-Rectangular
                Dim b As Double
                Dim ac As Double
                Dim hc As Double
                Dim Ho As Double
                Dim Vo As Double

                ' Rectangular Venturi: b from position 1, ac from 4, hc from 3, Ho, the top level,
                ' from 0, and Vo from 5.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Text = ParamString
                b = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Text = ParamString
                ac = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Text = ParamString
                hc = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                Ho = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Text = ParamString
                Vo = Convert.ToDouble(ParamString)

                Ho = GetNewUnitValue(Ho, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                b = GetNewUnitValue(b, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                ac = GetNewUnitValue(ac, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                hc = GetNewUnitValue(hc, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                Vo = GetNewUnitValue(Vo, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                step_ = Ho / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE
                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)
                    ' Levels up to 0.001 m give zero flow; above that, Ar and bu feed the search
                    ' for pl.
                    If X > 0.001 Then
                        Dim Ar As Double
                        Dim bu As Double
                        Ar = (1 - 0.006 * Vo / b) * (1 - 0.003 * Vo / X) ^ (3.0 / 2.0)
                        bu = ac * (hc + X)
                        Dim pl As Double
                        Try
                            'Newton-Algorithmus
                            pl = 1.0
                            ' The search raises pl from 1 in steps of 0.000001 until z1 and z2
                            ' differ by less than 0.0001, or until more than 100000 steps have
                            ' run, which caps pl near 1.1. When X * b * Ar / bu is 0.93 or more,
                            ' pl stays 1.
                            If X * b * Ar / bu < 0.93 Then
                                Dim iter As Boolean = True
                                Dim it As Double = 0.0
                                While iter = True
                                    Dim z1 As Double
                                    Dim z2 As Double
                                    Dim z3 As Double
                                    z1 = (pl ^ (2.0 / 3.0) - 1.0) ^ 0.5
                                    z2 = 2 * b * X * pl * Ar / (3 ^ 1.5 * bu)
                                    If z1 > z2 Then
                                        z3 = z1 - z2
                                    Else
                                        z3 = z2 - z1
                                    End If
                                    If z3 < 0.0001 Then
                                        iter = False
                                    Else
                                        iter = True
                                        pl = pl + 0.000001
                                    End If
                                    it += 1
                                    If it > 100000.0 Then iter = False
                                End While
                            End If
                        Catch ex As Exception
                        End Try

                        Y = b * Ar * pl * 9.81 ^ 0.5 * (2 * X / 3) ^ (3.0 / 2.0)
                    Else
                        Y = 0.0
                    End If

                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If
                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

                    i += 1
                    X = X + step_
                    m_ActualTable.TableSize = i
                End While
                UploadTableToChart()

            Case 1
                ' Calculation for Venturi-Trapeze
                Dim b As Double
                Dim bo As Double
                Dim hc As Double
                Dim Ho As Double
                Dim Vo As Double
                Dim m_ As Double
                Dim mo As Double
                Dim phi As Double
                Dim Ke As Double

                ' Trapezoidal Venturi: b from 1, bo from 4, hc from 3, Ho from 0 and Vo from 5,
                ' plus m_ and mo from positions 6 and 7, rounded to three decimals with a fixed
                ' format.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Text = ParamString
                b = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Text = ParamString
                bo = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Text = ParamString
                hc = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                Ho = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Text = ParamString
                Vo = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(6).Value, "%3.3lf")
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(6).Text = ParamString
                m_ = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(7).Value, "%3.3lf")
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(7).Text = ParamString
                mo = Convert.ToDouble(ParamString)

                Ho = GetNewUnitValue(Ho, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                b = GetNewUnitValue(b, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                bo = GetNewUnitValue(bo, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                hc = GetNewUnitValue(hc, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                Vo = GetNewUnitValue(Vo, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))

                'Standard Modus
                phi = (1 + m_) ^ 0.5 - m_
                ' phi = sqrt(1 + m_) - m_ scales the Vo term of az; m_ = 0 gives phi = 1. The top
                ' level Ho is split into 29 steps, as for the other flumes.
                step_ = Ho / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE
                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)

                    If X > 0.001 Then
                        Dim az As Double
                        Dim bz As Double
                        az = (1 - 0.006 * phi * Vo / b) * (1 - 0.003 * Vo / X) ^ (3.0 / 2.0)
                        bz = (hc + X) * (bo + mo * (hc + X))
                        Dim alpha_c As Double
                        alpha_c = 1.0
                        Dim l As Integer
                        l = 0
                        ' Four passes refine Ke and alpha_c together. Each pass recomputes Ke from
                        ' preI with the alpha_c found so far, then continues the alpha_c search
                        ' from its current value rather than from 1.
                        While l < 4
                            l += 1
                            'Berechnung von Ke
                            Dim preI As Double
                            preI = m_ * X / b * alpha_c ^ (2.0 / 3.0)
                            If preI < 2.0 Then
                                Ke = -0.0477 * preI ^ 3.0 + 0.1546 * preI ^ 2.0 + 0.5959 * preI + 1.0095
                            Else
                                Ke = 0.0192 * preI ^ 3.0 - 0.0666 * preI ^ 2.0 + 0.5749 * preI + 1.3937
                            End If
                            'Newton-Algorithmus
                            Try
                                If X * b * Ke / bz < 0.93 Then
                                    Dim iter As Boolean = True
                                    Dim it As Double = 0.0
                                    While iter = True
                                        Dim z1 As Double
                                        Dim z2 As Double
                                        Dim z3 As Double
                                        z1 = (alpha_c ^ (2.0 / 3.0) - 1) ^ 0.5
                                        z2 = 2 * b * X * alpha_c * Ke / (3 ^ 1.5 * bz)
                                        If z1 > z2 Then
                                            z3 = z1 - z2
                                        Else
                                            z3 = z2 - z1
                                        End If
                                        If z3 < 0.0001 Then
                                            iter = False
                                        Else
                                            iter = True
                                            alpha_c += 0.000001
                                        End If
                                        it = it + 1
                                        If it > 100000.0 Then iter = False
                                    End While
                                End If
                            Catch ex As Exception
                            End Try
                        End While

                        Y = b * az * Ke * alpha_c * 9.81 ^ 0.5 * (2 * X / 3) ^ (3.0 / 2.0)
                    Else
                        Y = 0.0
                    End If
                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If
                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

                    i += 1
                    X = X + step_
                    m_ActualTable.TableSize = i
                End While
                UploadTableToChart()

            Case 2
                ' Calculation for Venturi-U
                Dim b As Double
                Dim D As Double
                Dim hc As Double
                Dim Ho As Double
                Dim Vo As Double
                Dim Kc As Double

                ' U-shaped Venturi: b from position 1, D from 4, hc from 3, Ho from 0 and Vo from
                ' 5.
                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(1).Text = ParamString
                b = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(4).Text = ParamString
                D = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(3).Text = ParamString
                hc = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(0).Text = ParamString
                Ho = Convert.ToDouble(ParamString)

                ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Value, m_DisplayLevelFormat)
                CUtils.SetDecimalSeparator(ParamString)
                m_ActualStateInfo(STATE_FLOW_FUNCTION).Prm(5).Text = ParamString
                Vo = Convert.ToDouble(ParamString)

                Ho = GetNewUnitValue(Ho, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                b = GetNewUnitValue(b, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                D = GetNewUnitValue(D, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                hc = GetNewUnitValue(hc, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                Vo = GetNewUnitValue(Vo, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))

                step_ = Ho / (MAX_TABLE_SIZE - 1)
                i = 0
                X = 0.0
                While i < MAX_TABLE_SIZE

                    m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
                    Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
                    CUtils.SetDecimalSeparator(Xstring)
                    fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)

                    If X > 0.001 Then
                        'Kontraksionsbeiwert
                        Dim bx As Double
                        Dim Ages As Double
                        Dim phi As Double
                        bx = (1 - 0.006 * Vo / b) * (1 - 0.003 * Vo / X) ^ (3.0 / 2.0)
                        ' Ages is the cross-section area below depth hc + X in a U profile of
                        ' diameter D: a circular segment below D / 2, and a half disc plus a
                        ' rectangle above it. For D = 1, a depth of 0.25 gives phi = pi / 3 and
                        ' Ages of about 0.1536; a depth of 0.75 gives 0.3927 + 0.25, about 0.6427.
                        If hc + X < D / 2.0 Then
                            phi = Math.Acos((D - 2.0 * (hc + X)) / D)
                            Ages = (D ^ 2.0 / 4.0) * (phi - (Math.Sin(phi) * Math.Cos(phi)))
                        Else
                            Ages = (Math.PI * D ^ 2) / 8.0 + D * (hc + X - D / 2.0)
                        End If
                        Dim alpha_c As Double
                        alpha_c = 1.0

                        Dim l As Integer
                        l = 0

                        ' As for the trapeze, four passes recompute Kc from preI and continue the
                        ' alpha_c search; Kc switches polynomial at preI = 0.8.
                        While l < 4
                            l += 1
                            Dim preI As Double
                            preI = X / b * alpha_c ^ (2.0 / 3.0)
                            If preI < 0.8 Then
                                Kc = 1.4318 * preI ^ 3 - 2.6324 * preI ^ 2 + 1.9944 * preI + 0.1767
                            Else
                                Kc = 0.0101 * preI ^ 3 - 0.0857 * preI ^ 2 + 0.2604 * preI + 0.6605
                            End If

                            'Newton-Algorithmus
                            Try
                                If X * b * Kc / Ages < 0.93 Then
                                    Dim iter As Boolean = True
                                    Dim it As Double = 0.0
                                    While iter = True
                                        Dim z1 As Double
                                        Dim z2 As Double
                                        Dim z3 As Double
                                        z1 = (alpha_c ^ (2.0 / 3.0) - 1) ^ 0.5
                                        z2 = 2 * b * X * alpha_c * Kc / (3 ^ 1.5 * Ages)
                                        If z1 > z2 Then
                                            z3 = z1 - z2
                                        Else
                                            z3 = z2 - z1
                                        End If
                                        If z3 < 0.0001 Then
                                            iter = False
                                        Else
                                            iter = True
                                            alpha_c += 0.000001
                                        End If

                                        it = it + 1
                                        If it > 100000.0 Then iter = False
                                    End While
                                End If
                            Catch ex As Exception
                            End Try

                        End While
                        Y = b * bx * Kc * alpha_c * 9.81 ^ 0.5 * (2 * X / 3) ^ (3.0 / 2.0)
                    Else
                        Y = 0.0
                    End If
                    Y = Y * 3600
                    If m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value = "1358" Then
                        Y = Y * 35.31466672
                    End If

                    m_ActualTable.Y(i) = Y
                    Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
                    CUtils.SetDecimalSeparator(Ystring)
                    fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

                    i += 1
                    X = X + step_
                    m_ActualTable.TableSize = i
                End While

                UploadTableToChart()
        End Select
        ' For the Venturi flumes the first row is 0, so the table counts as rising when the second
        ' row is positive.
        m_ActualTable.IncreasingType = m_ActualTable.Y(0) < m_ActualTable.Y(1)
    End Sub

    Private Sub CalculateVolumeConversionTable()
        ' Builds a 30-point table of content against level for the selected tank shape. The eight
        ' page values are rounded, written back to their controls and converted to metres.
        ' Cylinder shapes then set the shared geometry with setValues and integrate through
        ' performFullIntegral, while the sphere and the rectangular shapes use closed formulas.
        ' Levels run from 0 to Tank_Height in 29 steps, and each result is scaled by the factor of
        ' the chosen unit code.
        Dim step_ As Double
        Dim i As Integer
        Dim X As Double
        Dim Xstring As String
        Dim Ystring As String
        Dim H As Double
        Dim W As Double
        Dim L As Double
        Dim ht As Double
        Dim m_a As Double
        Dim m_m As Double
        Dim m_h As Double
        Dim m_b As Double
        'Converting inputdata, all other inputs will be validated after the next step

        'Abholen der Parameter
        Dim ParamString As String

        ' Positions read: 0 H, 1 W, 2 L, 3 ht, 4 m_a, 5 m_h, 6 m_b, 7 m_m. Each is formatted with
        ' the level format, so the control text shows the rounded value that is used.
        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(0).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(0).Text = ParamString
        H = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(1).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(1).Text = ParamString
        W = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(2).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(2).Text = ParamString
        L = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(3).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(3).Text = ParamString
        ht = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(4).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(4).Text = ParamString
        m_a = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(5).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(5).Text = ParamString
        m_h = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(6).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(6).Text = ParamString
        m_b = Convert.ToDouble(ParamString)

        ParamString = CUtils.GetFormattedValue(m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(7).Value, m_DisplayLevelFormat)
        CUtils.SetDecimalSeparator(ParamString)
        m_ActualStateInfo(STATE_VOLUME_FUNCTION).Prm(7).Text = ParamString
        m_m = Convert.ToDouble(ParamString)


        H = GetNewUnitValue(H, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        W = GetNewUnitValue(W, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        L = GetNewUnitValue(L, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        ht = GetNewUnitValue(ht, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        m_a = GetNewUnitValue(m_a, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        m_h = GetNewUnitValue(m_h, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        m_b = GetNewUnitValue(m_b, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
        m_m = GetNewUnitValue(m_m, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))

        Dim Tank_Height As Double

        ' Cylinder shapes pass radius ht / 2 and cylinder length H, lying (angle 0) or standing
        ' (angle 90), with end depths m_b and m_m where the shape has ends. Tank_Height is the
        ' level range: ht for lying tanks and the sphere, H plus both end depths for standing
        ' tanks with ends, and H + W for shape 8.
        Select Case TankShape.SelectedIndex
            Case 0 ' Zylinder liegend
                Tank_Height = ht
                setValues(ELLIPSEMODE, ELLIPSEMODE, 0, 0, ht / 2, H, 0)
            Case 1 ' Zylinder liegend, elliptische Böden
                Tank_Height = ht
                setValues(ELLIPSEMODE, ELLIPSEMODE, m_b, m_m, ht / 2, H, 0)
            Case 2 ' Zylinder liegend, Kugelböden
                Tank_Height = ht
                setValues(SPHEREMODE, SPHEREMODE, m_b, m_m, ht / 2, H, 0)
            Case 3 ' Zylinder stehend
                Tank_Height = H
                setValues(ELLIPSEMODE, ELLIPSEMODE, 0, 0, ht / 2, H, 90)
            Case 4 ' Zylinder stehend, elliptische Böden
                Tank_Height = H + m_b + m_m
                setValues(ELLIPSEMODE, ELLIPSEMODE, m_b, m_m, ht / 2, H, 90)
            Case 5 ' Zylinder stehend, Kugelböden
                Tank_Height = H + m_b + m_m
                setValues(SPHEREMODE, SPHEREMODE, m_b, m_m, ht / 2, H, 90)
            Case 6 ' Kugel
                Tank_Height = ht
            Case 7 ' Quader
                Tank_Height = H
            Case 8 ' Quader mit konischem Boden
                Tank_Height = H + W
            Case 9 ' Quader mit schrägem Boden
                Tank_Height = H
        End Select

        ' Example: shape 4 with H = 2, m_b = 0.5 and m_m = 0.5 gives Tank_Height 3 and a step of 3
        ' / 29, about 0.103.
        step_ = Tank_Height / (MAX_TABLE_SIZE - 1)
        i = 0
        X = 0.0
        Dim preValue As Double
        While i < MAX_TABLE_SIZE
            m_ActualTable.X(i) = ConvertInUserUnitValue(X, Convert.ToInt16(m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_LEN_UNIT_IDX).Value))
            Xstring = CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
            CUtils.SetDecimalSeparator(Xstring)
            fgTable(i + 1, LEVEL_COLUMN_IDX) = CType(Xstring, Double)
            Select Case TankShape.SelectedIndex
                Case 0
                    ' Shape 0, lying, with ht = 2 and H = 3: at level 1 the integral covers half
                    ' the circle over the length 3, giving pi / 2 * 3, about 4.712.
                    preValue = performFullIntegral(X, ELLIPSEMODE, ELLIPSEMODE)
                Case 1
                    preValue = performFullIntegral(X, ELLIPSEMODE, ELLIPSEMODE)
                Case 2
                    preValue = performFullIntegral(X, SPHEREMODE, SPHEREMODE)
                Case 3
                    preValue = performFullIntegral(X, ELLIPSEMODE, ELLIPSEMODE)
                Case 4
                    preValue = performFullIntegral(X, ELLIPSEMODE, ELLIPSEMODE)
                Case 5
                    preValue = performFullIntegral(X, SPHEREMODE, SPHEREMODE)
                Case 6
                    ' Sphere of diameter ht: the volume of the cap up to level X. ht = 2 and X = 1
                    ' give pi / 3 * 1 * 2, about 2.094, half the sphere.
                    preValue = Math.PI / 3 * X ^ 2 * (1.5 * ht - X)
                Case 7
                    preValue = W * L * X
                Case 8
                    ' Shape 8: below height W the section grows linearly from m_a by m_h to ht by
                    ' L, and the prismoid formula is used. With m_a = m_h = 0, ht = L = 1 and W =
                    ' 1, level 1 gives 1/3. Above W the full lower part is added to a rectangular
                    ' block of height X - W, and both branches agree at X = W.
                    If X < W Then
                        Dim a0 As Double
                        Dim ax As Double
                        Dim b0 As Double
                        Dim bx As Double
                        a0 = m_a
                        b0 = m_h
                        ax = m_a + (ht - m_a) * X / W
                        bx = m_h + (L - m_h) * X / W
                        preValue = (X / 6) * ((2 * a0 + ax) * b0 + (2 * ax + a0) * bx)
                    Else
                        ' Konischer Teil vollständig, darüber Rechteckquerschnitt
                        preValue = (W / 6) * ((2 * L + m_h) * ht + (2 * m_h + L) * m_a) + (X - W) * L * ht
                    End If
                Case 9
                    ' Shape 9: W is capped at H. Below H - W the content grows with X squared,
                    ' above it linearly; with H = 2, W = 1, L = 1 and ht = 1, level 0.5 gives
                    ' 0.125 and level 1.5 gives 1.0. With W = H the first branch is skipped and
                    ' the content is X * L * ht.
                    If W > H Then
                        W = H
                    End If

                    ' Integration als Rechteck und Dreieck
                    If X < H - W Then
                        preValue = X ^ 2 * L / (2 * (H - W)) * ht
                    Else
                        preValue = (H - W) * L / 2 * ht + (X - (H - W)) * L * ht
                    End If
            End Select

            ' Umwandeln des Volumens in die gewählte Einheit
            Select Case m_ActualStateInfo(STATE_UNIT_SELECTION).Prm(PRM_VOL_UNIT_IDX).Value
                ' Scales by the factor of the chosen volume or mass code; a code not listed keeps
                ' the value as computed.
                Case "1034"
                    preValue = preValue * 1.0
                Case "1043"
                    preValue = preValue * 35.31466672
                Case "1051"
                    preValue = preValue * 6.29214162
                Case "1049"
                    preValue = preValue * 219.9692483299
                Case "1038"
                    preValue = preValue * 1000.0
                Case "1048"
                    preValue = preValue * 264.172051242
                Case "1096"
                    preValue = preValue * 0.984206536
                Case "1095"
                    preValue = preValue * 1.10231707
                Case "1092"
                    preValue = preValue * 1.0
                Case "1088"
                    preValue = preValue * 1000.0
            End Select

            m_ActualTable.Y(i) = preValue
            Ystring = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(i)), m_DisplayVolumeFormat)
            CUtils.SetDecimalSeparator(Ystring)
            fgTable(i + 1, VOLUME_COLUMN_IDX) = CType(Ystring, Double)

            i += 1
            X = X + step_
            m_ActualTable.TableSize = i
        End While
        ' Set from the first two results, before the chart is loaded.
        m_ActualTable.IncreasingType = m_ActualTable.Y(0) < m_ActualTable.Y(1)
        UploadTableToChart()
    End Sub

#End Region

#Region "Unit Coversions"
    Private Function GetNewUnitValue(ByVal a_Value As Double, ByVal a_FFPAUnitCode As Integer) As Double

        ' Converts a length from the given unit code to metres; for example, 150 with code 1012
        ' (cm) gives 1.5. A code not listed returns 0, the default of the function result, which
        ' turns every dimension into 0.
        Select Case a_FFPAUnitCode
            Case 1010   ' m
                GetNewUnitValue = a_Value
            Case 1012   ' cm
                GetNewUnitValue = a_Value * 0.01
            Case 1013   ' mm
                GetNewUnitValue = a_Value * 0.001
            Case 1019   ' inch
                GetNewUnitValue = a_Value * 0.0254
            Case 1018   ' ft
                GetNewUnitValue = a_Value * 0.3048
        End Select
    End Function

    'Convert parameter to be shown according to the actual unit of length
    Private Function ConvertInUserUnitValue(ByVal a_Value As Double, ByVal a_FFPAUnitCode As Integer) As Double

        ' Inverse of GetNewUnitValue, from metres to the given unit; for example, 1.5 m with code
        ' 1012 gives 150. A code not listed returns 0.
        Select Case a_FFPAUnitCode
            Case 1010   ' m
                ConvertInUserUnitValue = a_Value
            Case 1012   ' cm
                ConvertInUserUnitValue = a_Value * 100
            Case 1013   ' mm
                ConvertInUserUnitValue = a_Value * 1000
            Case 1019   ' inch
                ConvertInUserUnitValue = a_Value * 39.37007874
            Case 1018   ' ft
                ConvertInUserUnitValue = a_Value * 3.2808399
        End Select
    End Function

    ' Umsetzen des Einheitencodes in den Code der HMI
    Private Function ConvertInHmiUnit(ByVal a_IdCode As String) As String

        ' Maps a unit code to the HMI code string '0' to '16'; an unlisted code returns Nothing.
        Select Case a_IdCode
            Case "1034"
                ConvertInHmiUnit = "0"
            Case "1038"
                ConvertInHmiUnit = "1"
            Case "1048"
                ConvertInHmiUnit = "2"
            Case "1049"
                ConvertInHmiUnit = "3"
            Case "1043"
                ConvertInHmiUnit = "4"
            Case "1051"
                ConvertInHmiUnit = "5"
            Case "1088"
                ConvertInHmiUnit = "6"
            Case "1092"
                ConvertInHmiUnit = "7"
            Case "1095"
                ConvertInHmiUnit = "8"
            Case "1096"
                ConvertInHmiUnit = "9"
            Case "1010"
                ConvertInHmiUnit = "10"
            Case "1012"
                ConvertInHmiUnit = "11"
            Case "1013"
                ConvertInHmiUnit = "12"
            Case "1019"
                ConvertInHmiUnit = "13"
            Case "1018"
                ConvertInHmiUnit = "14"
            Case "1349"
                ConvertInHmiUnit = "15"
            Case "1358"
                ConvertInHmiUnit = "16"
        End Select
    End Function

#End Region

    Private Sub fgTable_ValidateEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.ValidateEditEventArgs) Handles fgTable.ValidateEdit
        ' Funktion prüft die Eingaben, die im Flextable vorgenommen werden (Zahlen und Grössen-/ Mengen- 
        '                                                                   duplizierungen)
        Try
            ' Checks a grid edit before it is committed. An empty editor clears the cell.
            ' Otherwise the text is parsed as Single with the current culture, and a negative
            ' conversion value is refused. Levels must lie between 0 and the TankHeightShape
            ' argument and strictly between the levels of the neighbouring rows. Conversion values
            ' must keep the table's rising or falling order. A refused value is replaced in the
            ' editor by the cell's current content after a message, and a parse failure shows the
            ' exception text.
            If fgTable.Editor.Text = "" Then
                fgTable(e.Row, e.Col) = Nothing
            Else
                Dim value As Single
                value = Single.Parse(fgTable.Editor.Text)
                If value < 0.0 And e.Col = VOLUME_COLUMN_IDX Then
                    m_Message = Translator.GetEntry("ConversionTable_ValueLessZero")
                    AppEnvironment.ShowMessage(m_Message, "Conversion Table", MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Editor.Text = CStr(fgTable(e.Row, e.Col))
                    Exit Sub
                End If
                Dim lim1Col As Single
                Dim lim2Col As Single
                Dim lim1Row As Single = Single.MinValue 'Links maximum des anderen Col
                Dim lim2Row As Single = Single.MaxValue 'Rechts minimum des anderen Col
                'lim1 and lim2 differentiated between LEVEL and VOLUME column
                lim1Col = Single.MinValue
                lim2Col = Single.MaxValue
                Select Case e.Col
                    ' Level column: the neighbours bound the value on both sides, but the first
                    ' row has no lower neighbour and the last table row no upper one. Example:
                    ' rows holding 2.0 and 4.0 around the edited row refuse 5, showing the 'large'
                    ' message with 4.
                    Case LEVEL_COLUMN_IDX
                        lim1Col = 0.0
                        lim2Col = CType(FunctionArguments(FunctionsDefinition.eFunctionArgument.TankHeightShape).DoubleValue, Single)
                        If e.Row > 1 Then
                            lim1Row = CSng(fgTable(e.Row - 1, e.Col))
                        End If
                        If e.Row < m_ActualTable.TableSize Then
                            lim2Row = CSng(fgTable(e.Row + 1, e.Col))
                        End If
                    Case VOLUME_COLUMN_IDX
                        'Pointwise value validation if only two points are given or one point at start of table is given
                        If e.Row > 2 Then
                            ' Conversion column from row 3 on: for a rising table the row above is
                            ' the lower bound and the row below the upper bound; for a falling
                            ' table the roles swap.
                            If m_ActualTable.IncreasingType Then
                                lim1Row = CSng(fgTable(e.Row - 1, e.Col))
                                If e.Row < m_ActualTable.TableSize Then
                                    lim2Row = CSng(fgTable(e.Row + 1, e.Col))
                                End If
                            Else
                                lim2Row = CSng(fgTable(e.Row - 1, e.Col))
                                If e.Row < m_ActualTable.TableSize Then
                                    lim1Row = CSng(fgTable(e.Row + 1, e.Col))
                                End If
                            End If
                        ElseIf m_InsertedRow.ActiveState Or m_ActualTable.TableSize > 2 Then
                            ' Rows 1 and 2 are checked only for an inserted row or a table of more
                            ' than two points, since with two points their order sets
                            ' IncreasingType in fgTable_AfterEdit.
                            If m_ActualTable.IncreasingType Then
                                If e.Row = 1 Then
                                    lim2Row = CSng(fgTable(e.Row + 1, e.Col))
                                ElseIf e.Row = 2 Then
                                    lim1Row = CSng(fgTable(e.Row - 1, e.Col))
                                    If e.Row < m_ActualTable.TableSize Then
                                        lim2Row = CSng(fgTable(e.Row + 1, e.Col))
                                    End If
                                End If
                            Else
                                If e.Row = 1 Then
                                    lim1Row = CSng(fgTable(e.Row + 1, e.Col))
                                ElseIf e.Row = 2 Then
                                    lim2Row = CSng(fgTable(e.Row - 1, e.Col))
                                    If e.Row < m_ActualTable.TableSize Then
                                        lim1Row = CSng(fgTable(e.Row + 1, e.Col))
                                    End If
                                End If
                            End If

                        End If
                End Select

                ' The row bounds are exclusive and the column bounds inclusive; each side reports
                ' its own message with the bound appended.
                If value <= lim1Row Then
                    m_Message = Translator.GetEntry("ConversionTable_ValueIsSmall")
                    AppEnvironment.ShowMessage(m_Message & lim1Row, "Conversion Table", MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Editor.Text = CStr(fgTable(e.Row, e.Col))

                ElseIf value < lim1Col Then
                    m_Message = Translator.GetEntry("ConversionTable_ValueIsSmaller")
                    AppEnvironment.ShowMessage(m_Message & lim1Col, "Conversion Table", MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Editor.Text = CStr(fgTable(e.Row, e.Col))
                End If
                If value >= lim2Row Then
                    m_Message = Translator.GetEntry("ConversionTable_ValueIsLarge")
                    AppEnvironment.ShowMessage(m_Message & lim2Row, "Conversion Table", MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Editor.Text = CStr(fgTable(e.Row, e.Col))

                ElseIf value > lim2Col Then
                    m_Message = Translator.GetEntry("ConversionTable_ValueIsLarger")
                    AppEnvironment.ShowMessage(m_Message & lim2Col, "Conversion Table", MessageBoxButtons.OK, _
                                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Editor.Text = CStr(fgTable(e.Row, e.Col))

                End If
            End If
        Catch ex As Exception
            AppEnvironment.ShowMessage(ex.Message, "Function: fgTable_ValidateEdit", MessageBoxButtons.OK, _
                                       MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ' Übernahme der Eingaben in die Tabelle
    Private Sub fgTable_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles fgTable.AfterEdit
        ' Funktion trägt die Eingaben, die im Flextable vorgenommen werden, in die Arrays m_ActualTable.X,Y
        Dim Row As Integer = e.Row
        ' Copies an accepted cell into the working table at index Row - 1 and replaces the cell
        ' with its value rounded by the display format. An edit in the row right after the last
        ' point extends the table by one once both of its cells hold values; for example, 5 points
        ' and row 6 filled give 6. With exactly two points, IncreasingType is set from their
        ' conversion values.
        Dim Col As Integer = e.Col
        Dim formatString As String = Nothing
        ' Eingabe der Tabellenwerte in die Tabelle
        If Not IsNothing(fgTable(Row, Col)) Then
            If Col = LEVEL_COLUMN_IDX Then ' 1.Col 
                m_ActualTable.X(Row - 1) = CType(fgTable(Row, Col), Double)    ' X-Achse
                formatString = CUtils.GetFormattedValue(CStr(m_ActualTable.X(Row - 1)), m_DisplayLevelFormat)
            ElseIf Col = VOLUME_COLUMN_IDX Then
                m_ActualTable.Y(Row - 1) = CType(fgTable(Row, Col), Double)    ' Y-Achse
                formatString = CUtils.GetFormattedValue(CStr(m_ActualTable.Y(Row - 1)), m_DisplayVolumeFormat)
            End If
            CUtils.SetDecimalSeparator(formatString)
            fgTable(Row, Col) = CType(formatString, Double)
        End If
        If e.Row = m_ActualTable.TableSize + 1 Then
            If Not IsNothing(fgTable(e.Row, LEVEL_COLUMN_IDX)) And Not IsNothing(fgTable(e.Row, VOLUME_COLUMN_IDX)) Then
                m_ActualTable.TableSize = e.Row
            End If
        End If
        ' Recomputed on each edit while the table has two points, so changing either value can
        ' flip the direction used by the validation.
        If m_ActualTable.TableSize = 2 Then
            If CDbl(fgTable(1, VOLUME_COLUMN_IDX)) < CDbl(fgTable(2, VOLUME_COLUMN_IDX)) Then 'Increasing Points
                m_ActualTable.IncreasingType = True
            Else
                m_ActualTable.IncreasingType = False
            End If
        End If
    End Sub

    ' Diese Funktion verhindert das Durchblättern der Tabelle und sorgt dafür, dass der
    ' Bediener die Tabelle lückenlos füllt
    ' 1. Checken der Zellen bis m_ActualTable.TableSize auf Lücken
    ' 2. falls eine Zelle leer ist, wird sie selektiert
    ' 3. unterhalb der letzten Tabellenzeile bleibt höchstens die nächste freie Zeile selektierbar
    Private Sub PreventWrongSelection()
        ' flag ends as the column of the first blank cell within the table, and i as its row
        ' because Exit For keeps it. Example: 4 points with a blank level in row 3 select cell (3,
        ' 1) unless it is already current. Without gaps, a click below row TableSize + 1 is moved
        ' back to that row, and column 0 is moved to the level column.
        Dim flag As Integer
        flag = 0
        Dim i As Integer

        For i = 1 To m_ActualTable.TableSize
            If IsNothing(fgTable(i, LEVEL_COLUMN_IDX)) Then
                flag = LEVEL_COLUMN_IDX
                Exit For
            End If
            If IsNothing(fgTable(i, VOLUME_COLUMN_IDX)) Then
                flag = VOLUME_COLUMN_IDX
                Exit For
            End If
        Next
        Dim MaxEmptyCell As Integer
        MaxEmptyCell = m_ActualTable.TableSize + 1
        If flag <> 0 Then
            If Not fgTable.Row = i Or Not fgTable.Col = flag Then
                AppEnvironment.ShowMessage(Translator.GetEntry("ConversionTable_PleaseFillCells"), "Conversion Table", MessageBoxButtons.OK, _
                                           MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Select(i, flag)
            End If
        Else
            If fgTable.Row > MaxEmptyCell Then
                If fgTable.Col = 0 Then
                    fgTable.Select(MaxEmptyCell, LEVEL_COLUMN_IDX)
                Else
                    fgTable.Select(MaxEmptyCell, fgTable.Col)
                End If

            End If

        End If
    End Sub

    Private Sub fgTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgTable.Click, fgTable.DoubleClick
        ' Clicks and double clicks both go through the gap check.
        PreventWrongSelection()
    End Sub

    Private Sub fgTable_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles fgTable.MouseDown
        ' Also checked on mouse down, before the click completes.
        PreventWrongSelection()

    End Sub

    Private Sub fgTable_AfterRowColChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles fgTable.AfterRowColChange
        ' Zeile dabei merken
        If m_InsertedRow.ActiveState = True Then
            ' strenger Rowjump check
            If m_InsertedRow.Row <> fgTable.Row Then
                ' While an inserted row is pending, leaving it with a blank cell shows a message
                ' and selects its level cell again; once both cells are filled the pending state
                ' ends.
                If IsNothing(fgTable(m_InsertedRow.Row, LEVEL_COLUMN_IDX)) Or IsNothing(fgTable(m_InsertedRow.Row, VOLUME_COLUMN_IDX)) Then
                    AppEnvironment.ShowMessage(Translator.GetEntry("ConversionTable_PleaseFillCells"), "Conversion Table", MessageBoxButtons.OK, _
                       MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Select(m_InsertedRow.Row, LEVEL_COLUMN_IDX)
                Else
                    m_InsertedRow.ActiveState = False
                End If
            End If
        End If
        ' The chart is reloaded from the grid after each move, so finished edits show up in it.
        UpdateChart()
    End Sub

#Region "Navigation Functions"

    'ButtonSelectors to navigate through the Images of diffrent shapes
    Private Sub TankShape_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TankShape.SelectedIndexChanged

        ' Loads the bitmap for the chosen shape and redraws; UpdateGUI then shows that shape's
        ' parameters when the volume page is current.
        If TankShape.SelectedIndex = 0 Then
            LoadImage("Conversion\V1_Cylindrical_Horizontal.bmp")
        End If

        If TankShape.SelectedIndex = 1 Then
            LoadImage("Conversion\V2_Cylindrical_Horizontal_Ellipsoidal_Ellipsoidal.bmp")
        End If

        If TankShape.SelectedIndex = 2 Then
            LoadImage("Conversion\V3_Cylindrical_Horizontal_Hemispherical_Hemispherical.bmp")
        End If

        If TankShape.SelectedIndex = 3 Then
            LoadImage("Conversion\V4_Cylindrical_Vertical.bmp")
        End If

        If TankShape.SelectedIndex = 4 Then
            LoadImage("Conversion\V5_Cylindrical_Vertical_Ellipsoidal_Ellipsoidal.bmp")
        End If

        If TankShape.SelectedIndex = 5 Then
            LoadImage("Conversion\V6_Cylindrical_Vertical_Spherical_Spherical.bmp")
        End If

        If TankShape.SelectedIndex = 6 Then
            LoadImage("Conversion\V7_Spherical.bmp")
        End If

        If TankShape.SelectedIndex = 7 Then
            LoadImage("Conversion\V8_Rectangular_Vertical_Flat_Flat.bmp")
        End If

        If TankShape.SelectedIndex = 8 Then
            LoadImage("Conversion\V9_Rectangular_Vertical_Flat_Conical.bmp")
        End If

        If TankShape.SelectedIndex = 9 Then
            LoadImage("Conversion\V10_Rectangular_Vertical_Flat_Slant.bmp")
        End If

        UpdateGUI(False)
    End Sub

    Private Sub FlumeType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FlumeType.SelectedIndexChanged
        ' Redraws so the flume's parameters and picture match the new choice.
        UpdateGUI(False)
    End Sub

    Private Sub TankShapeSelector_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TankShapeSelectorNext.Click
        ' Steps to the next shape and wraps; with 10 shapes, index 9 goes to 0. The index change
        ' raises SelectedIndexChanged, which already redraws before the redraw here.
        If TankShape.SelectedIndex < (TankShape.Items.Count - 1) Then
            TankShape.SelectedIndex += 1
        Else
            TankShape.SelectedIndex = 0
        End If
        UpdateGUI(False)
    End Sub

    Private Sub TankShapeSelectorBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TankShapeSelectorBack.Click
        ' Steps back and wraps from 0 to the last shape, index 9 with 10 items.
        If TankShape.SelectedIndex > 0 Then
            TankShape.SelectedIndex -= 1
        Else
            TankShape.SelectedIndex = TankShape.Items.Count - 1
        End If
        UpdateGUI(False)
    End Sub


#End Region

#Region "Volume Calculation Functions"

    ''' <summary>
    ''' Degrees-to-radians factor used by setValues.
    ''' </summary>
    Private Const radian As Double = (Math.PI / 180.0)
    Private Const degree As Double = (180.0 / Math.PI)

    ''' <summary>
    ''' Bit flags that performIntegral tests to include the left end, the cylinder and the right
    ''' end; performFullIntegral passes 1 Or 2 Or 4 = 7. The modes below name the end shapes.
    ''' </summary>
    Private Const LEFTELLIPSE As Integer = 1
    Private Const CYLINDER As Integer = 2
    Private Const RIGHTELLIPSE As Integer = 4
    Private Const ELLIPSEMODE As Integer = 0
    Private Const CONICMODE As Integer = 1
    Private Const SPHEREMODE As Integer = 2
    'Data collected in memory for subsequent calculations

    Private g_rL As Double
    ''' <summary>
    ''' Geometry shared by the integrals after setValues: g_R is the radius, g_L the cylinder
    ''' length, g_rL and g_rR the depths of the left and right ends, and halfCylinder is g_L / 2.
    ''' The tank is centred on the origin along its axis, so the cylinder spans
    ''' -halfCylinder..halfCylinder.
    ''' </summary>
    Private g_rR As Double
    Private g_R As Double
    Private g_L As Double
    Private halfCylinder As Double
    Private angleDegrees As Double
    'Initialization Values
    Private g_sa As Double
    ''' <summary>
    ''' Sine, cosine and tangent of the tilt; the integrals turn the level into a height at each
    ''' slice with them.
    ''' </summary>
    Private g_ca As Double
    Private g_ta As Double
    ''' <summary>
    ''' Distance from the tank centre down to its lowest point on the left side; performFullIntegral
    ''' subtracts it so levels are measured from the bottom.
    ''' </summary>
    Private leftTankHeight As Double
    Private rightTankHeight As Double

    ''' <summary>
    ''' Sphere radii of the ends, either taken from the end parameters or derived from them in
    ''' setValues.
    ''' </summary>
    Private leftMajorSphereRadius As Double
    Private rightMajorSphereRadius As Double

    Private maxHeight As Double
    Private maxExtent As Double
    Private angleRadians As Double
    Private leftEndCapMode As Integer
    Private rightEndCapMode As Integer
    'Integration step
    Private endCapIntegrationSteps As Integer = 400
    ''' <summary>
    ''' Slice counts for the midpoint sums: 400 per end, and 100 along a tilted cylinder.
    ''' </summary>
    Private cylinderIntegrationSteps As Integer = 100

    Private Sub setValues(ByVal leftCapMode As Integer, ByVal rightCapMode As Integer, ByVal rL As Double, ByVal rR As Double, ByVal R As Double, ByVal L As Double, ByVal angleDeg As Double)
        ' Stores the geometry the integrals read: tilt, radius, length and end sizes, then the
        ' tilt's trigonometry and the half heights. It must run before performFullIntegral, which
        ' otherwise works with the values of the tank set up last.
        angleDegrees = angleDeg
        angleRadians = angleDeg * radian
        g_R = R
        g_L = L
        halfCylinder = g_L * 0.5

        ' A spherical end whose parameter is at least the radius is read as the sphere radius, and
        ' its depth is derived; otherwise the parameter is the depth and the sphere radius is
        ' derived. Example with R = 1: depth 0.5 gives sphere radius 1.25, and sphere radius 1.25
        ' gives depth 0.5 back.
        If leftCapMode = SPHEREMODE And rL >= g_R Then
            leftMajorSphereRadius = rL
            g_rL = minorRadiusFromMajor(g_R, rL)
        Else
            g_rL = rL
            leftMajorSphereRadius = majorRadiusFromMinor(g_R, g_rL)
        End If

        If rightCapMode = SPHEREMODE And rR >= g_R Then
            rightMajorSphereRadius = rR
            g_rR = minorRadiusFromMajor(g_R, rR)
        Else
            g_rR = rR
            rightMajorSphereRadius = majorRadiusFromMinor(g_R, g_rR)
        End If
        g_sa = Math.Sin(angleRadians)
        g_ca = Math.Cos(angleRadians)
        g_ta = Math.Tan(angleRadians)
        ' The angles passed by CalculateVolumeConversionTable are 0 and 90, and for those
        ' computeHalfHeight returns at once: the radius when lying, half the length plus the end
        ' depth when standing.
        leftTankHeight = computeHalfHeight(True, leftEndCapMode, g_rL, leftMajorSphereRadius)
        rightTankHeight = computeHalfHeight(False, rightEndCapMode, g_rR, rightMajorSphereRadius)
        maxHeight = leftTankHeight + rightTankHeight
        maxExtent = g_L + g_rL + g_rR
    End Sub

    ' End Cap Calculation
    ' For shape types Cylindrical_Horizontal, Cylindrical_Vertical
    Private Function endCapVolume(ByVal endCapMode As Integer, ByVal r As Double) As Double

        ' Volume of one full end of depth r on a circle of radius g_R. An elliptic end is two
        ' thirds of pi * R^2 * r and a conic one a third; R = 1 and r = 0.5 give about 1.047 for
        ' the ellipse. Other modes return NaN.
        Select Case endCapMode
            Case ELLIPSEMODE
                Return Math.PI * g_R * g_R * r * 2.0 / 3.0
            Case CONICMODE
                Return Math.PI * g_R * g_R * r * 1.0 / 3.0
            Case SPHEREMODE
                Return 0.5235987755982988 * (3 * g_R * g_R + r * r) * r
            Case Else
                Return Double.NaN
        End Select

    End Function
    ''' <summary>
    ''' Surface area of one end for the given mode; an unknown mode gives NaN.
    ''' </summary>
    Private Function endCapArea2(ByVal endCapMode As Integer, ByVal R As Double, ByVal val_r As Double, ByVal mr As Double) As Double

        Select Case endCapMode
            Case ELLIPSEMODE
                Return (1.0 + val_r / R) * Math.PI * R * R
            Case CONICMODE
                Return Math.Sqrt(R * R + val_r * val_r) * R * Math.PI
            Case SPHEREMODE
                Return 6.283185307179586 * val_r * mr
            Case Else
                Return Double.NaN
        End Select

    End Function
    Private Function endCapArea(ByVal leftCap As Boolean) As Double
        If leftCap Then
            Return endCapArea2(leftEndCapMode, g_R, g_rL, leftMajorSphereRadius)
        Else
            Return endCapArea2(rightEndCapMode, g_R, g_rR, rightMajorSphereRadius)
        End If
    End Function

    ' Volume for cylindrical Horizontal = Vertical Tank
    ' with Ellipse, Cylindrical Cone or Spherical End_Cap
    Private Function fullCylinderVolume() As Double
        Return (Math.PI * g_R * g_R * g_L)
    End Function

    Private Function fullCylinderSurfaceArea() As Double
        Return 2 * Math.PI * g_R * g_L
    End Function

    ' Volume of completley filled cylindrical tank
    ' is Cylindrical + Left and Right end cap
    Private Function fullTankVolume() As Double
        ' Full tank: the cylinder plus both ends, using the end-mode fields.
        Return fullCylinderVolume() + endCapVolume(leftEndCapMode, g_rL) + endCapVolume(rightEndCapMode, g_rR)
    End Function

    ''' <summary>
    ''' Area of a circle of radius r lying below a horizontal line at height y above its centre. It
    ''' is 0 for y below -r or a non-positive r, the full circle above r, and otherwise r^2 *
    ''' acos(-y / r) + y * sqrt(r^2 - y^2). With r = 1, y = 0 gives pi / 2 and y = 1 gives pi.
    ''' </summary>
    Private Function circleAreaMinusSegment(ByVal r As Double, ByVal y As Double) As Double

        Dim integAreaRight As Double

        If y < -r Or r <= 0 Then
            integAreaRight = 0
        ElseIf y > r Then
            integAreaRight = Math.PI * r * r
        Else
            integAreaRight = r * r * Math.Acos((-y) / r) + y * (Math.Sqrt((r * r) - (y * y)))
        End If
        Return integAreaRight
    End Function

    'End Cap Integral Modeling for cylindrical Horizontal Tank
    Private Function endCapIntegral(ByVal ax As Double, ByVal bx As Double, ByVal rev As Boolean, ByVal y As Double, ByVal endCapMode As Integer, ByVal vg_r As Double, ByVal sphereRadius As Double) As Double

        ' Volume of one end filled up to height y, summed with the midpoint rule over 400 slices
        ' across the end from ax to bx. Each slice is a circle whose radius follows the end shape,
        ' and circleAreaMinusSegment gives its filled part at the slice's height divided by the
        ' cosine of the tilt. A zero depth or width returns 0, and a negative depth flips the sign
        ' of the result.
        If vg_r = 0 Or bx - ax = 0 Then
            Return 0.0
        End If

        Dim integral As Double = 0.0
        Dim integ As Double = 1.0
        If vg_r < 0 Then
            integ = -integ
            vg_r = -vg_r
        End If

        Dim maxHeight_a As Double = y - g_sa * ax
        Dim maxHeight_b As Double = y - g_sa * bx

        ' Shortcuts: a level above the end at both edges returns the full end volume, and one
        ' below it at both edges returns 0.
        If maxHeight_a >= g_R And maxHeight_b >= g_R Then
            Return endCapVolume(endCapMode, vg_r) * integ
        End If
        If maxHeight_a <= -g_R And maxHeight_b <= -g_R Then
            Return 0
        End If

        Dim dr As Double
        Dim disp As Double
        Dim depth As Double
        Dim R_ As Double
        Dim A_ As Double
        Dim rnew As Double
        Dim H As Double
        Dim de_ As Double
        Dim ds_ As Double
        Dim integRadius As Double
        Dim sliceHeight As Double
        Dim ofix As Double

        Dim isteps As Integer = endCapIntegrationSteps
        If ax > bx Then
            rnew = ax
            ax = bx
            bx = rnew
        End If

        R_ = g_R / vg_r
        A_ = vg_r * 2
        dr = bx - ax

        ds_ = dr / isteps
        de_ = ds_ * 0.5
        Dim sd As Integer
        Select Case endCapMode
            Case ELLIPSEMODE
                ' rev picks the direction. False is for the left end, whose radius grows from its
                ' tip at ax to R. True is for the right end, where depth runs from vg_r to 2 *
                ' vg_r, so the radius shrinks back to 0.
                If rev = False Then
                    ofix = 0
                Else
                    ofix = vg_r
                End If

                For sd = 0 To isteps - 1
                    'Querschnittsfläche in Abhängigkeit von Füllhöhe
                    disp = de_ + (sd * ds_)
                    depth = disp + ofix
                    H = A_ - depth

                    ' sqrt(H * depth) traces a circle of radius vg_r; R_ = g_R / vg_r stretches it
                    ' to an ellipse that reaches g_R at the cylinder.
                    integRadius = Math.Sqrt(H * depth) * R_
                    rnew = disp + ax
                    sliceHeight = y - g_sa * rnew

                    ' For a standing tank, Math.Cos returns about 6.1E-17 rather than 0, so this
                    ' quotient is huge, and each slice counts either as a full disc or as empty,
                    ' depending on whether it lies below the level.
                    integral += circleAreaMinusSegment(integRadius, sliceHeight / g_ca)
                Next

            Case CONICMODE
                If rev = False Then
                    ofix = 0
                Else
                    ofix = vg_r
                End If

                For sd = 0 To isteps - 1
                    disp = de_ + (sd * ds_)
                    depth = disp + ofix
                    H = A_ - depth

                    ' Conic end: the radius rises linearly with the distance from the tip,
                    ' whichever side is nearer.
                    If H < depth Then
                        integRadius = H * R_
                    Else
                        integRadius = depth * R_
                    End If
                    rnew = disp + ax
                    sliceHeight = y - g_sa * rnew

                    integral += circleAreaMinusSegment(integRadius, sliceHeight / g_ca)
                Next

            Case SPHEREMODE
                ' Spherical end: depth runs along the sphere's axis, from -sphereRadius outward
                ' for the left end or ending at sphereRadius for the right, so sqrt(r2 - depth^2)
                ' gives the sphere's section radius at each slice.
                If rev Then
                    ofix = sphereRadius - dr
                Else
                    ofix = -sphereRadius
                End If

                Dim r2 As Double = sphereRadius * sphereRadius

                For sd = 0 To isteps - 1
                    disp = de_ + (sd * ds_)
                    depth = disp + ofix
                    integRadius = Math.Sqrt(r2 - depth * depth)
                    rnew = disp + ax
                    sliceHeight = y - g_sa * rnew
                    integral += circleAreaMinusSegment(integRadius, sliceHeight / g_ca)
                Next
        End Select

        ' The sum of slice areas times the slice width gives the volume.
        integral *= ds_ * integ
        Return integral
    End Function

    ' Cylinder Integration from ax to bx.
    Private Function cylinderIntegral(ByVal ax As Double, ByVal bx As Double, ByVal y As Double) As Double

        ' Filled volume of the cylinder between ax and bx at level y. A standing cylinder uses the
        ' closed form pi * R^2 times the part of the range below y. A lying one needs a single
        ' slice because its cross-section is the same along the axis, and other tilts sum 100
        ' slices. Example, lying with R = 1, length 3 and y = 0: pi / 2 * 3, about 4.712.
        Dim sliceHeight As Double
        Dim result As Double = 0
        Dim integ As Double = 1.0


        If g_L = 0.0 Or bx - ax = 0 Then
            Return 0
        End If

        If g_L < 0 Then
            integ = -integ
        End If

        If ax > bx Then
            Dim rnew As Double = ax
            ax = bx
            bx = rnew
        End If

        Dim maxHeight_a As Double = y - g_sa * ax
        Dim maxHeight_b As Double = y - g_sa * bx

        If maxHeight_a >= g_R And maxHeight_b >= g_R Then
            Return fullCylinderVolume()
        End If
        If maxHeight_a <= -g_R And maxHeight_b <= -g_R Then
            Return 0
        End If
        ' Example, standing with R = 0.5, span -1..1 and y = -0.5: pi * 0.25 * 0.5, about 0.393.
        If angleDegrees = 90.0 Then
            y = Math.Min(y, bx)
            y = Math.Max(y, ax)
            result = Math.PI * g_R * g_R * (y - ax)
        Else
            Dim isteps As Integer

            If (angleDegrees = 0.0) Then
                isteps = 1
            Else
                isteps = cylinderIntegrationSteps
            End If
            Dim ds_ As Double
            Dim de_ As Double
            Dim rnew As Double


            ds_ = (bx - ax) / isteps
            de_ = ds_ * 0.5
            Dim i As Integer
            For i = 0 To isteps - 1
                rnew = de_ + (i * ds_)
                sliceHeight = y - g_sa * (rnew + ax)
                result += circleAreaMinusSegment(g_R, sliceHeight / g_ca)
            Next
            result *= ds_ * integ

        End If
        Return result
    End Function

    ' Hier erfolgt die Generierung von Integralen: linker Boden, Zylinder, rechter Boden
    Private Function performIntegral(ByVal anyMode As Integer, ByVal y As Double, ByVal leftEndCapMode As Integer, ByVal rightEndCapMode As Integer) As Double

        ' Sums the parts chosen by anyMode: the left end over -halfCylinder - g_rL ..
        ' -halfCylinder, the cylinder over -halfCylinder .. halfCylinder, and the right end over
        ' halfCylinder .. halfCylinder + g_rR. A NaN level is returned unchanged. The end-mode
        ' parameters hide the fields of the same name.
        Dim vleft As Double
        Dim vcyl As Double
        Dim v_right As Double
        If Double.IsNaN(y) Then
            Return y
        End If
        vleft = 0.0
        vcyl = 0.0
        v_right = 0.0

        If (anyMode And LEFTELLIPSE) <> 0 Then
            vleft = endCapIntegral(-halfCylinder - g_rL, -halfCylinder, False, y, leftEndCapMode, g_rL, leftMajorSphereRadius)
        End If
        If (anyMode And CYLINDER) <> 0 Then
            vcyl = cylinderIntegral(-halfCylinder, halfCylinder, y)
        End If
        If (anyMode And RIGHTELLIPSE) <> 0 Then
            v_right = endCapIntegral(halfCylinder, halfCylinder + g_rR, True, y, rightEndCapMode, g_rR, rightMajorSphereRadius)
        End If

        Return (vleft + vcyl + v_right)
    End Function

    ' Volumen des gesamten Tanks bis zur Füllhöhe y
    Private Function performFullIntegral(ByVal y As Double, ByVal leftEndCapMode As Integer, ByVal rightEndCapMode As Integer) As Double
        ' The parameters leftEndCapMode and rightEndCapMode hide the fields of the same name, so
        ' the ends are integrated with the modes the caller passes.
        ' Subtracting leftTankHeight moves the level from the tank bottom to the tank centre,
        ' which is where the integrals place their origin. Example: a standing cylinder with H = 2
        ' and no ends has leftTankHeight = 1, so a level of 0.5 becomes y = -0.5 and
        ' cylinderIntegral returns pi·R²·0.5.
        Return performIntegral(LEFTELLIPSE Or CYLINDER Or RIGHTELLIPSE, y - leftTankHeight, leftEndCapMode, rightEndCapMode)
    End Function

    ' Halbe Tankhöhe in Abhängigkeit von Lage und Bodenform
    Private Function computeHalfHeight(ByVal leftEnd As Boolean, ByVal endCapMode As Integer, ByVal vg_r As Double, ByVal majorSphereRadius As Double) As Double

        ' Vertical distance from the tank centre to its lowest point on one side. Standing, it is
        ' half the cylinder plus the end depth; for example, H = 2 with an end of 0.5 gives 1.5,
        ' so levels start at the bottom of the lower end. Lying, it is the radius. For other tilts
        ' the axis offset and the end shape are combined, and an unknown mode gives NaN.
        If angleDegrees = 90.0 Then
            Return (halfCylinder + vg_r)
        End If

        If angleDegrees = 0.0 Then
            Return g_R
        End If

        Dim vertDist As Double
        Dim radiusCos As Double
        Dim vt1 As Double
        Dim vg_L As Double
        Dim slant_rad As Double
        Dim vertDist_slant_rad As Double
        Dim vg_r_R As Double

        vertDist = halfCylinder * g_sa

        radiusCos = g_R * g_ca
        If (vg_r = 0) Then
            Return (vertDist + radiusCos)
        End If

        vertDist_slant_rad = vg_r * g_sa

        Select Case endCapMode
            Case ELLIPSEMODE
                Return vertDist + radiusCos + Math.Sqrt(radiusCos * radiusCos + vertDist_slant_rad * vertDist_slant_rad) - g_R * g_ca
            Case CONICMODE
                vertDist_slant_rad = vertDist_slant_rad - radiusCos
                If (vertDist_slant_rad > 0) Then
                    Return vertDist + radiusCos + vertDist_slant_rad
                End If
                Return vertDist + radiusCos
            Case SPHEREMODE
                Dim minSphere As Boolean

                minSphere = majorSphereRadius < halfCylinder
                vt1 = Math.Atan(halfCylinder / g_R)

                If (Not minSphere) Then
                    If angleRadians < vt1 Then
                        Return vertDist + radiusCos
                    End If
                    vg_r_R = vg_r * g_sa
                    vg_L = g_R * g_ca
                    slant_rad = Math.Sqrt(vg_r_R * vg_r_R + vg_L * vg_L)
                    Return vertDist + slant_rad
                End If

                Dim distR As Double

                If radiusCos > vg_r Then
                    distR = radiusCos
                Else
                    distR = vg_r
                End If
                Return vertDist + distR
        End Select
        Return Double.NaN
    End Function

    '  Calculation of the volume for a given level.
    Private Function tankVolumeForHeight(ByVal y As Double) As Double
        Return performFullIntegral(y, leftEndCapMode, rightEndCapMode)
    End Function

    Private Function volumeForHeightCore(ByVal y As Double) As Double
        Return tankVolumeForHeight(y)
    End Function

    ' Radius from major/minor deduced out of Pythagoras Theorem
    Private Function majorRadiusFromMinor(ByVal R As Double, ByVal vr As Double) As Double
        ' Sphere radius through a circle of radius R at cap depth vr: (R^2 + vr^2) / (2 * vr). R =
        ' 1 and vr = 1 give 1, and a depth of 0 or less gives NaN.
        If vr > 0.0 Then
            Return (R * R + vr * vr) / (2.0 * vr)
        End If
        Return Double.NaN
    End Function

    Private Function minorRadiusFromMajor(ByVal R As Double, ByVal sr As Double) As Double
        ' Cap depth of a sphere of radius sr over a circle of radius R, the inverse of
        ' majorRadiusFromMinor; sr = 1.25 and R = 1 give 0.5. setValues calls it only with sr at
        ' least R, so the root stays real.
        Return sr - Math.Sqrt(((sr * sr) - (R * R)))
    End Function

#End Region

#Region "Export Conversion Table"

    Private Sub Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Export.Click
        'Funktion zum Exportieren der Werte aus der Conversion Table in eine Datei
        Dim strFile As String = ""
        ' Writes the table to a CSV file chosen in a save dialog: the header 'Level;Conversion',
        ' then one 'level;value' line per point taken from the grid cells, so the rounded values
        ' are exported. Numbers are converted with the current culture, so with a comma decimal
        ' separator a line may read 1,5;123,45. An existing file is deleted first, and a failed
        ' delete is ignored. Any other failure shows the export error.
        Try
            SaveFileDialog1.InitialDirectory = AppEnvironment.AppPath
            SaveFileDialog1.DefaultExt = "csv"
            SaveFileDialog1.Title = "Export Conversion Table"
            SaveFileDialog1.AddExtension = True
            SaveFileDialog1.Filter = "CSV files (*.csv)|*.csv"

            If SaveFileDialog1.ShowDialog = DialogResult.OK Then
                strFile = SaveFileDialog1.FileName
                If IO.File.Exists(strFile) Then
                    Try
                        IO.File.Delete(strFile)
                    Catch ex As Exception
                    End Try
                End If

                Dim Writer As StreamWriter
                ' File.CreateText opens the file for new UTF-8 text, replacing any content the
                ' file still has.
                Writer = File.CreateText(strFile)
                Writer.WriteLine("Level;Conversion")
                Dim i As Integer

                For i = 0 To m_ActualTable.TableSize - 1
                    Writer.WriteLine(Convert.ToString(fgTable(i + 1, LEVEL_COLUMN_IDX)) + ";" + _
                                     Convert.ToString(fgTable(i + 1, VOLUME_COLUMN_IDX)))
                Next
                Writer.Close()
            End If

        Catch ex As Exception
            AppEnvironment.ShowMessage(Translator.GetEntry("ExpImp_ExportError"), Translator.GetEntry("Ctrl_ConversionTable"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

#End Region

End Class
