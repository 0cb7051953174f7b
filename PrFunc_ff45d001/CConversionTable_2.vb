' Edits a conversion table of up to 30 point pairs held in the function arguments: a level value,
' and a second value whose caption depends on the chosen unit. A grid is used for entry and a
' chart for display. Arguments 0 to 11 form a header indexed by eConversionTableHeader; X values
' sit at 12 to 41 and Y values at 42 to 71. Two copies are kept: m_InitialTable as opened or last
' accepted, and m_ActualTable, which grid edits, row insert/delete and CSV import change.
' UpdateGUI redraws grid then chart from m_ActualTable, Accept writes it back and pushes it out
' through UpdateDB, and a unit change converts both copies in place.
Option Strict On

Imports System.Math
Imports JALDETO.GUI

Friend Class CConversionTable_2
    Inherits CJaldetoAuxPrivateGUI

#Region " Constant Declaration "
    ''' <summary>
    ''' Grid column indices. Column 0 holds the 1-based row number. PreventWrongSelection reuses
    ''' these same values as its error codes.
    ''' </summary>
    Private Const LEVEL_COLUMN_IDX As Integer = 1
    Private Const VOLUME_COLUMN_IDX As Integer = 2
    ''' <summary>
    ''' Slots in m_Prms: slot 0 holds the length-unit combo and slot 1 the volume-unit combo.
    ''' </summary>
    Private Const PRM_LEN_UNIT_IDX As Integer = 0
    Private Const PRM_VOL_UNIT_IDX As Integer = 1
    Private Const PRM_FREE_UNIT_IDX As Integer = 2
    Private Const PRM_TABLE_SIZE_IDX As Integer = 2
    ''' <summary>
    ''' Top position of the first unit parameter control; AddParameter places each later one a full
    ''' control height below the previous one.
    ''' </summary>
    Private Const TOP_FOR_FIRST_PARAMETER As Integer = 53
    Private Const TOP_FOR_FLEX_GRID As Integer = 152
    Private Const BOTTOM_OFFSET_FOR_FLEX_GRID As Integer = 20
    ''' <summary>
    ''' Index of the first X argument, and also the number of header arguments (enum values 0 to
    ''' 11).
    ''' </summary>
    Private Const TABLE_HEADER_SIZE As Integer = 12
    ''' <summary>
    ''' Table capacity. X values occupy argument slots 12 to 41 and Y values slots 42 to 71, and the
    ''' grid has exactly this many data rows.
    ''' </summary>
    Private Const MAX_TABLE_SIZE As Integer = 30
#End Region
#Region " Enumerations and Structures "
    ''' <summary>
    ''' Header argument indices within FunctionArguments. The twelve entries end just before
    ''' TABLE_HEADER_SIZE, where the point values begin.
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
        ConvUnitOnHmiTable = 10
        TankHeight = 11
    End Enum

    ''' <summary>
    ''' One copy of the table. CreateTable sizes X and Y to 31 elements, but only the first
    ''' TableSize are in use. NaN marks a cell left blank by InsertRowToTable. IncreasingType
    ''' records whether Y rises from the first point to the second; ValidateEdit uses it to pick the
    ''' bounds for volume edits.
    ''' </summary>
    Private Structure T_TABLE
        Dim TableSize As Integer
        Dim IncreasingType As Boolean
        Dim X() As Double
        Dim Y() As Double
    End Structure

    ''' <summary>
    ''' Tracks a row made by btnInsert_Click. Row is a grid row number, 1-based like the table index
    ''' plus one. While ActiveState is set, AfterRowColChange keeps the user on that row until both
    ''' of its cells are filled.
    ''' </summary>
    Private Structure T_INSERTED_ROW
        Dim ActiveState As Boolean
        Dim Row As Integer
        Dim ActiveColumn As Integer
    End Structure
#End Region

    ''' <summary>
    ''' Built during field initialisation: the type's full name followed by the name of the running
    ''' method, which at that point is the constructor. Used as the caption of message boxes.
    ''' </summary>
    Private m_Caption As String = System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.ToString & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name
    Private m_Message As String
    Private m_InitialTable As T_TABLE
    Private m_ActualTable As T_TABLE
    Private m_InsertedRow As T_INSERTED_ROW
    Private m_DisplayLevelFormat As String
    Private m_DisplayVolumeFormat As String
    Private m_LevelText As String
    Private m_VolumeText As String
    ''' <summary>
    ''' Two elements, indexed by PRM_LEN_UNIT_IDX and PRM_VOL_UNIT_IDX.
    ''' </summary>
    Private m_Prms(1) As CParameter
    Private m_SrcRaiseUpdate As CParameter
    ''' <summary>
    ''' Handshake flag between UpdateDB and UpdateDataFromExternalControl. UpdateDB clears it, and
    ''' the first incoming data update sets it.
    ''' </summary>
    Private m_DataFromExternalControlUpdated As Boolean

#Region " New "
    ''' <summary>
    ''' Construction order matters. The grid and translator are set up first, then both unit
    ''' parameters, then both table copies (from the same arguments, so they start equal and
    ''' IsTableModified is False), and only then captions and the first redraw.
    ''' </summary>
    Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        With fgTable
            ' One grid row per table slot plus the fixed header rows. Grid row r shows table index
            ' r-1.
            .Rows.Count = MAX_TABLE_SIZE + .Rows.Fixed
            .Cols(0).StyleDisplay.BackColor = Color.LightGray
            Dim i As Integer
            ' Pre-numbers every data row 1 to 30 so that empty rows also show their number.
            For i = 1 To MAX_TABLE_SIZE
                fgTable.Item(i, 0) = i
            Next i
        End With

        Translator.AddDictionaryFile("PrFunc_ff45d001")
        SetLanguage(a_env.Language)

        Call AddParameter(PRM_LEN_UNIT_IDX, eConversionTableHeader.LengthUnit, LibTypesPublic.eParameterType.ComboBox)
        Call AddParameter(PRM_VOL_UNIT_IDX, eConversionTableHeader.VolumeUnit, LibTypesPublic.eParameterType.ComboBox)
        ' Both copies are read from the same arguments; m_InitialTable is later used only as the
        ' second pass of UpdateUnits and is refreshed after Accept.
        Call CreateTable(m_InitialTable, a_args, a_env)
        Call CreateTable(m_ActualTable, a_args, a_env)
        ' The earlier SetLanguage runs before AddParameter, so it stops with a swallowed exception
        ' at m_Prms(PRM_VOL_UNIT_IDX).Value and leaves the column captions and buttons unset. This
        ' call, made after the parameters exist, sets them.
        Call SetLanguage(a_env.Language)
        ' Fills the grid and chart and sets the button states from the freshly loaded table.
        Call UpdateGUI()

    End Sub
#End Region
    ''' <summary>
    ''' Designer-only constructor. It creates the controls but leaves m_Prms entries as Nothing and
    ''' the table arrays unallocated, so the other members rely on the argument-taking constructor.
    ''' </summary>
    Sub New()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

    End Sub

#Region " Translation "
    ''' <summary>
    ''' Asks before discarding unaccepted edits. Answering No returns False (Nothing as Boolean) and
    ''' leaves the control open. Answering Yes drops m_ActualTable without writing anything to the
    ''' arguments. The handlers added in AddParameter are detached before disposal.
    ''' </summary>
    Public Overrides Overloads Function Close() As Boolean

        If IsTableModified() Then
            m_Message = Translator.GetEntry("ConversionTable_TableIsNotStored")
            ' Button2 is the default, so pressing Enter keeps the control open.
            Dim answer As DialogResult = AppEnvironment.ShowMessage(m_Message, m_Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
            If answer = DialogResult.No Then
                Close = Nothing
                Exit Function
            End If
        End If
        Dim prm As CParameter
        For Each prm In m_Prms
            RemoveHandler prm.ValueChanged, AddressOf ValueChangedByUser
        Next
        Me.Dispose(True)
        Return MyBase.Close()

    End Function
    ''' <summary>
    ''' Sets every visible text from the translator and the current unit choices. Any exception is
    ''' swallowed, which is how the first constructor call survives m_Prms still holding Nothing.
    ''' </summary>
    Public Overrides Sub SetLanguage(ByVal a_lng As String)
        Try

            Dim prm As CParameter
            MyBase.SetLanguage(a_lng)
            For Each prm In m_Prms
                ' The null check lets the parameter loop pass on the first call, before
                ' AddParameter has run.
                If prm IsNot Nothing Then prm.SetLanguage(FunctionArguments, a_lng)
            Next
            With Translator
                lblHeader.Text = "  " & .GetEntry("Ctrl_ConversionTable")
                m_LevelText = .GetEntry("ConversionTable_Level")
                m_VolumeText = .GetEntry("ConversionTable_Volume")
                '
                Dim s As String = m_Prms(PRM_VOL_UNIT_IDX).Value
                Select Case s
                    Case _
                    "1018", _
                    "1010", _
                    "1019", _
                    "1012", _
                    "1013"
                        m_VolumeText = .GetEntry("ConversionTable_Level")
                    Case _
                    "1088", _
                    "1092", _
                    "1095", _
                    "1096"
                        m_VolumeText = .GetEntry("ConversionTable_Mass")
                    Case _
                    "1349", _
                    "1358"
                        m_VolumeText = .GetEntry("ConversionTable_Flow")
                End Select

                fgTable.Cols(0).Caption = .GetEntry("ConversionTable_Num")
                ' Caption layout is the quantity word, four spaces, then the unit's display text
                ' in brackets. UpdateFlexGrid and UpdateChart rebuild the same layout.
                fgTable.Cols(LEVEL_COLUMN_IDX).Caption = m_LevelText & "    [" & m_Prms(PRM_LEN_UNIT_IDX).ValueAsText & "]"
                fgTable.Cols(VOLUME_COLUMN_IDX).Caption = m_VolumeText & "    [" & m_Prms(PRM_VOL_UNIT_IDX).ValueAsText & "]"
                '
                btnInsert.Text = .GetEntry("btn_Insert")
                btnDelete.Text = .GetEntry("btn_Delete")
                btn_DeleteTable.Text = .GetEntry("btn_DeleteTable")
                btnAccept.Text = .GetEntry("btn_Accept")
                ButtonImport.Text = .GetEntry("btn_ImportCSV_File")
                ' The tooltip shows the CSV layout that ButtonImport_Click expects: a header line
                ' that is skipped, then one "level;value" pair per line.
                ToolTip1.SetToolTip(ButtonImport, m_LevelText & " ; " & m_VolumeText & vbCrLf & " 100    ;    1000" & vbCrLf & " 200    ;    4000")
                ToolTip1.Active = True
                ToolTip1.ShowAlways = True
            End With

        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region " Support functions "

    ''' <summary>
    ''' Loads a table copy from the given arguments. A stored size outside 2 to 30 yields an empty
    ''' table (size 0) and no values are read. On any exception the error message is shown and the
    ''' table keeps whatever was already filled in.
    ''' </summary>
    Private Sub CreateTable(ByRef a_Table As T_TABLE, ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        Dim tableSize, i As Integer
        Try

            ' 31 elements (0 to 30). The spare slot past the last usable index lets
            ' DeleteRowFromTable read X(i + 1) when a full table loses its last row.
            ReDim a_Table.X(MAX_TABLE_SIZE)
            ReDim a_Table.Y(MAX_TABLE_SIZE)
            tableSize = a_args(eConversionTableHeader.TableSize).IntValue
            If tableSize >= 2 And tableSize <= MAX_TABLE_SIZE Then
                a_Table.TableSize = tableSize
                For i = 0 To a_Table.TableSize - 1
                    ' Point i comes from argument 12 + i for X and 42 + i for Y; for example,
                    ' point 0 is read from arguments 12 and 42.
                    a_Table.X(i) = a_args(i + TABLE_HEADER_SIZE).DoubleValue
                    a_Table.Y(i) = a_args(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue
                Next
                ' Direction is judged from the first two points only. This line only ever sets
                ' True; a False value comes from the structure's default.
                If a_Table.Y(0) < a_Table.Y(1) Then a_Table.IncreasingType = True
            Else
                a_Table.TableSize = 0
            End If
        Catch ex As Exception
            m_Message = Translator.GetEntry("ConversionTable_InitException")
            a_env.ShowMessage(m_Message, m_Caption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a blank (NaN) row at a_index by shifting that entry and all later ones down by one.
    ''' For example, with size 3 and index 1: size becomes 4, then X(3)=X(2), X(2)=X(1), X(1)=NaN.
    ''' On a full table the size stays 30, so the last point is pushed out. Out-of-range indices
    ''' change nothing, but the GUI is still redrawn.
    ''' </summary>
    Private Sub InsertRowToTable(ByRef a_Table As T_TABLE, ByVal a_index As Integer)
        If a_index >= 0 And a_index < a_Table.TableSize Then
            a_Table.TableSize += 1
            If a_Table.TableSize > MAX_TABLE_SIZE Then
                a_Table.TableSize = MAX_TABLE_SIZE
            End If
            Dim i As Integer
            For i = a_Table.TableSize - 1 To a_index + 1 Step -1
                a_Table.X(i) = a_Table.X(i - 1)
                a_Table.Y(i) = a_Table.Y(i - 1)
            Next
            a_Table.X(a_index) = Double.NaN
            a_Table.Y(a_index) = Double.NaN
        End If
        Call UpdateGUI()
    End Sub

    ''' <summary>
    ''' Closes the gap at a_index by shifting later entries up by one, then shrinks the size. For
    ''' example, with size 4 and index 1, the loop copies X(2), X(3) and X(4) down into X(1) to
    ''' X(3); X(4) is the slot past the used range.
    ''' </summary>
    Private Sub DeleteRowFromTable(ByRef a_Table As T_TABLE, ByVal a_index As Integer)
        If a_index >= 0 And a_index < a_Table.TableSize Then
            Dim i As Integer
            For i = a_index To a_Table.TableSize - 1
                a_Table.X(i) = a_Table.X(i + 1)
                a_Table.Y(i) = a_Table.Y(i + 1)
            Next
            a_Table.TableSize -= 1
        End If
        Call UpdateGUI()
    End Sub

    ''' <summary>
    ''' Compares m_ActualTable with the values stored in the arguments, not with m_InitialTable.
    ''' Sizes are compared first, then each point by exact Double equality. A NaN left by an insert
    ''' never compares equal, so a blank row always counts as a change.
    ''' </summary>
    Private Function IsTableModified() As Boolean
        If FunctionArguments(eConversionTableHeader.TableSize).IntValue <> m_ActualTable.TableSize Then
            Return True
        ElseIf m_ActualTable.TableSize = 0 And FunctionArguments(eConversionTableHeader.TableSize).IntValue = 0 Then
            Return False
        Else
            Dim i As Integer
            For i = 0 To m_ActualTable.TableSize - 1
                If FunctionArguments(i + TABLE_HEADER_SIZE).DoubleValue <> m_ActualTable.X(i) Then
                    Return True
                End If
                If FunctionArguments(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue <> m_ActualTable.Y(i) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Creates a unit parameter control bound to argument a_argIdx, adds it to this control, and
    ''' wires its ValueChanged to ValueChangedByUser. For example, slot 1 gets Top = 53 + Height.
    ''' The control is kept hidden and disabled. On an exception the slot stays Nothing, and the
    ''' later loops over m_Prms would then stop.
    ''' </summary>
    Private Sub AddParameter(ByVal a_LocIdx As Integer, ByVal a_argIdx As Integer, ByVal a_PrmType As LibTypesPublic.eParameterType)
        Try
            m_Prms(a_LocIdx) = New CParameter(a_PrmType, a_argIdx, FunctionArguments, AppEnvironment, Translator, "")
            Me.Controls.Add(m_Prms(a_LocIdx))
            With m_Prms(a_LocIdx)
                .Left = 0
                .Top = TOP_FOR_FIRST_PARAMETER + .Height * a_LocIdx
                .Width = Me.Width
                .Enabled = False
                .Visible = False
                AddHandler .ValueChanged, AddressOf ValueChangedByUser
            End With
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " User GUI "
    ''' <summary>
    ''' Full redraw. The unit parameters are refreshed from the arguments and the display formats
    ''' are read before the grid is filled, because UpdateFlexGrid formats with them. The grid is
    ''' filled before the chart, because UploadTableToChart reads its points from the grid cells.
    ''' </summary>
    Private Sub UpdateGUI()
        Dim prm As CParameter

        For Each prm In m_Prms
            prm.UpdateParameter(FunctionArguments, AppEnvironment, True)
        Next

        m_DisplayLevelFormat = FunctionArguments(eConversionTableHeader.DisplayLengthFormat).Value
        m_DisplayVolumeFormat = FunctionArguments(eConversionTableHeader.DisplayVolumeFormat).Value
        Call UpdateFlexGrid()
        Call UpdateChart()

    End Sub

    ''' <summary>
    ''' Returns the display text of the selected volume unit.
    ''' </summary>
    Private Function GetVolumeUnitText() As String
        Dim unit As String = m_Prms(PRM_VOL_UNIT_IDX).ValueAsText
        Try
        Catch ex As Exception
        End Try
        Return unit
    End Function

    ''' <summary>
    ''' Writes m_ActualTable into the grid. Each value is formatted with its column's display
    ''' format, the decimal separator is adjusted, and the result is stored back as a Double, so a
    ''' cell can hold a rounded copy of the table value. NaN becomes an empty cell, and all rows
    ''' past the table are cleared.
    ''' </summary>
    Private Sub UpdateFlexGrid()

        fgTable.Cols(LEVEL_COLUMN_IDX).Caption = m_LevelText & "    [" & m_Prms(PRM_LEN_UNIT_IDX).ValueAsText & "]"
        fgTable.Cols(VOLUME_COLUMN_IDX).Caption = m_VolumeText & "    [" & GetVolumeUnitText() & "]"

        Dim row As Integer
        Dim s As String

        For row = 0 To m_ActualTable.TableSize - 1

            fgTable.Item(row + 1, 0) = row + 1
            If Double.IsNaN(m_ActualTable.X(row)) Then
                fgTable.Item(row + 1, LEVEL_COLUMN_IDX) = Nothing
            Else
                s = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.X(row)), m_DisplayLevelFormat)
                Functions.CUtils.SetDecimalSeparator(s)
                fgTable.Item(row + 1, LEVEL_COLUMN_IDX) = CDbl(s)
            End If

            If Double.IsNaN(m_ActualTable.Y(row)) Then
                fgTable.Item(row + 1, VOLUME_COLUMN_IDX) = Nothing
            Else
                s = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.Y(row)), m_DisplayVolumeFormat)
                Functions.CUtils.SetDecimalSeparator(s)
                fgTable.Item(row + 1, VOLUME_COLUMN_IDX) = CDbl(s)
            End If
        Next

        ' Clears every row past the last point, so a shrunken table leaves no stale values behind.
        For row = m_ActualTable.TableSize + 1 To fgTable.Rows.Count - 1
            fgTable.Item(row, 0) = row
            fgTable.Item(row, LEVEL_COLUMN_IDX) = Nothing
            fgTable.Item(row, VOLUME_COLUMN_IDX) = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Sets the button states, then shows the chart only when there are at least two points. Accept
    ''' needs unaccepted changes and at least two points; Delete Table needs at least one point. For
    ''' example, a one-point table hides the chart and disables Accept.
    ''' </summary>
    Private Sub UpdateChart()

        btnAccept.Enabled = IsTableModified() And m_ActualTable.TableSize >= 2
        btn_DeleteTable.Enabled = m_ActualTable.TableSize > 0

        With C1Chart1
            Try
                If m_ActualTable.TableSize < 2 Then
                    .Visible = False
                    Exit Sub
                End If
                .ChartArea.AxisX.Text = m_LevelText & "    [" & m_Prms(PRM_LEN_UNIT_IDX).ValueAsText & "]"
                .ChartArea.AxisY.Text = m_VolumeText & "    [" & GetVolumeUnitText() & "]"
                UploadTableToChart()
                .Visible = True
            Catch ex As Exception
                m_Message = Translator.GetEntry("ConversionTable_UpdateChartException")
                AppEnvironment.ShowMessage(m_Message, m_Caption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Copies the first TableSize grid rows into the chart's first series. Because the values come
    ''' from the grid, the chart shows the display-rounded numbers, and empty cells become NaN. A
    ''' single array is filled with X values, handed over, then refilled with Y values.
    ''' </summary>
    Private Sub UploadTableToChart()

        Dim datasize As Integer = m_ActualTable.TableSize

        Dim dataArray(datasize - 1) As Double
        Dim series As C1.Win.C1Chart.ChartDataSeries = C1Chart1.ChartGroups(0).ChartData.SeriesList(0)

        Dim i As Integer
        For i = 0 To datasize - 1
            If Not IsNothing(fgTable.Item(i + 1, LEVEL_COLUMN_IDX)) Then
                dataArray(i) = CDbl(fgTable.Item(i + 1, LEVEL_COLUMN_IDX))
            Else
                dataArray(i) = Double.NaN
            End If
        Next
        series.X.CopyDataIn(dataArray)

        For i = 0 To datasize - 1
            If Not IsNothing(fgTable.Item(i + 1, VOLUME_COLUMN_IDX)) Then
                dataArray(i) = CDbl(fgTable.Item(i + 1, VOLUME_COLUMN_IDX))
            Else
                dataArray(i) = Double.NaN
            End If
        Next
        series.Y.CopyDataIn(dataArray)

    End Sub

    ''' <summary>
    ''' Converts one column of both table copies after its unit combo changed. By then,
    ''' ValueChangedByUser has already stored the new unit in the unit argument, while the
    ''' previous-unit argument still holds the old one. The argument slots of the chosen column
    ''' serve as the transfer area for DoUnitConversion.
    ''' </summary>
    Private Sub UpdateUnits(ByVal a_unit As eConversionTableHeader)

        Dim argIdx, puArgIdx, previousUnit As Integer
        Dim NewTable() As Double
        Dim OldTable() As Double
        Dim headerArgIdx As Integer
        Dim tableArgIdx As Integer
        Dim args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        Dim i As Integer
        Dim FuncArg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument

        Try
            If a_unit = eConversionTableHeader.LengthUnit Then
                headerArgIdx = eConversionTableHeader.LengthUnitTable
                argIdx = eConversionTableHeader.LengthUnit
                puArgIdx = eConversionTableHeader.PreviousLengthUnit
                tableArgIdx = TABLE_HEADER_SIZE
                ' The arrays are reference types, so writing NewTable(i) or OldTable(i) below
                ' changes m_ActualTable and m_InitialTable directly.
                NewTable = m_ActualTable.X
                OldTable = m_InitialTable.X
            Else
                headerArgIdx = eConversionTableHeader.VolumeUnitTable
                argIdx = eConversionTableHeader.VolumeUnit
                puArgIdx = eConversionTableHeader.PreviousVolumeUnit
                ' 42 is TABLE_HEADER_SIZE + MAX_TABLE_SIZE, the first Y slot.
                tableArgIdx = 42
                NewTable = m_ActualTable.Y
                OldTable = m_InitialTable.Y
            End If
            ' The previous unit is read before the first conversion and written back before the
            ' second, so both passes are given the same source unit.
            previousUnit = FunctionArguments(puArgIdx).IntValue

            'Convert the actual table
            If m_ActualTable.TableSize > 0 Then
                ' Argument list layout: 0 is the unit table header, 1 is the new unit, 2 is the
                ' previous unit, and 3 onward are the values. For example, a 3-point table gives 6
                ' entries.
                ReDim args(3 + m_ActualTable.TableSize - 1)
                args(0) = FunctionArguments(headerArgIdx)
                args(1) = FunctionArguments(argIdx)
                args(2) = FunctionArguments(puArgIdx)
                For i = 0 To m_ActualTable.TableSize - 1
                    ' The table slots of FunctionArguments act as input and output of
                    ' DoUnitConversion: values are written in, converted in place and read back.
                    ' When the initial table has at least 2 points its pass runs last, so those
                    ' slots end up holding the converted initial table (as opened or last accepted).
                    FuncArg = FunctionArguments(tableArgIdx + i)
                    FuncArg.DoubleValue = NewTable(i)
                    args(i + 3) = FuncArg
                Next
                JALDETO.Conversion.CUnitConversion.DoUnitConversion(args, AppEnvironment)
                For i = 0 To m_ActualTable.TableSize - 1
                    FuncArg = FunctionArguments(tableArgIdx + i)
                    NewTable(i) = FuncArg.DoubleValue
                Next
            End If

            'Convert the original table (this is needed for ESC)
            If m_InitialTable.TableSize >= 2 Then
                ReDim args(3 + m_InitialTable.TableSize - 1)
                args(0) = FunctionArguments(headerArgIdx)
                args(1) = FunctionArguments(argIdx)
                args(2) = FunctionArguments(puArgIdx)
                args(2).IntValue = previousUnit
                For i = 0 To m_InitialTable.TableSize - 1
                    FuncArg = FunctionArguments(tableArgIdx + i)
                    FuncArg.DoubleValue = OldTable(i)
                    args(i + 3) = FuncArg
                Next
                JALDETO.Conversion.CUnitConversion.DoUnitConversion(args, AppEnvironment)
                For i = 0 To m_InitialTable.TableSize - 1
                    FuncArg = FunctionArguments(tableArgIdx + i)
                    OldTable(i) = FuncArg.DoubleValue
                Next
            End If
        Catch ex As Exception
            AppEnvironment.ShowMessage("Unit coversion error:" & ex.Message, Translator.GetEntry("Ctrl_ConversionTable"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes the current arguments out. With a_WithUploadFromDB, the empty loop returns only after
    ''' UpdateDataFromExternalControl has set the flag; the second raise then reaches the flag-set
    ''' branch there, which redraws. Without it, the GUI is redrawn here directly.
    ''' </summary>
    Private Sub UpdateDB(ByVal a_WithUploadFromDB As Boolean)
        m_DataFromExternalControlUpdated = False
        RaiseUpdateDataEvent()
        If a_WithUploadFromDB Then
            Do
            Loop Until m_DataFromExternalControlUpdated
            RaiseUpdateDataEvent()
        Else
            Call UpdateGUI()
        End If
    End Sub

    Public Overrides Sub UpdateDataToExternalControl(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_args, a_env)
        Call UpdateGUI()
    End Sub
    ''' <summary>
    ''' The first call after UpdateDB clears the flag takes incoming data through the base class and
    ''' sets the flag. Later calls go through the base class's outgoing update and redraw the GUI
    ''' instead.
    ''' </summary>
    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        If Not m_DataFromExternalControlUpdated Then
            MyBase.UpdateDataFromExternalControl(a_args, a_env)
            m_DataFromExternalControlUpdated = True
        Else
            MyBase.UpdateDataToExternalControl(a_args, a_env)
            Call UpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' Handles a unit combo change. The new value is stored in its argument first, so UpdateUnits
    ''' sees the new unit, and the tables are converted before the data is pushed out through
    ''' UpdateDB.
    ''' </summary>
    Sub ValueChangedByUser(ByVal Sender As CParameter, ByVal Val As String)

        Try
            m_SrcRaiseUpdate = Sender

            FunctionArguments(Sender.ArgIndex).Value = Val
            If Sender.ArgIndex = eConversionTableHeader.LengthUnit Then
                UpdateUnits(eConversionTableHeader.LengthUnit)
            End If
            If Sender.ArgIndex = eConversionTableHeader.VolumeUnit Then
                UpdateUnits(eConversionTableHeader.VolumeUnit)
            End If
            UpdateDB(True)
        Catch ex As Exception
        End Try

    End Sub

#Region " Key handler "

    Private Sub Chart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles C1Chart1.MouseDown

        ' Maps a clicked chart point to its grid row. Point indices are 0-based, so point 0
        ' selects the first row below the fixed rows.
        If e.Button = MouseButtons.Left Then
            Dim distance, seriesIdx, pointIdx As Integer
            Dim found As Boolean
            Dim cg As C1.Win.C1Chart.ChartGroup

            seriesIdx = -1
            pointIdx = -1
            distance = -1

            cg = C1Chart1.ChartGroups(0)
            ' Only a left click within 10 pixels of a point selects that point's grid row.
            found = cg.CoordToDataIndex(e.X, e.Y, C1.Win.C1Chart.CoordinateFocusEnum.PlotArea, seriesIdx, pointIdx, distance)

            If found AndAlso distance < 10 Then
                With fgTable
                    .Select(pointIdx + .Rows.Fixed, 0)
                    .Focus()
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts a blank point before the selected row. The selected row must be one of the filled
    ''' rows 1 to TableSize. The level cell of the new row is then selected, and insertion tracking
    ''' is switched on so the user must fill the row before moving away.
    ''' </summary>
    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click

        Dim rowIdx As Integer

        rowIdx = fgTable.Row
        ' Row 0 is the header row and rows past the table hold no point, so neither can take an
        ' insert.
        If rowIdx < 1 Or rowIdx > m_ActualTable.TableSize Then Exit Sub
        InsertRowToTable(m_ActualTable, rowIdx - 1)
        Call UpdateGUI()
        fgTable.Select(rowIdx, LEVEL_COLUMN_IDX)
        m_InsertedRow.ActiveState = True
        m_InsertedRow.Row = rowIdx
        m_InsertedRow.ActiveColumn = LEVEL_COLUMN_IDX

    End Sub

    ''' <summary>
    ''' Removes the point shown in the selected row. As with insert, only rows 1 to TableSize
    ''' qualify.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

        Dim rowIdx As Integer

        rowIdx = fgTable.Row
        If rowIdx < 1 Or rowIdx > m_ActualTable.TableSize Then Exit Sub
        DeleteRowFromTable(m_ActualTable, rowIdx - 1)
        Call UpdateGUI()

    End Sub

    ''' <summary>
    ''' Validates and stores the edited table. The table must hold exactly MAX_TABLE_SIZE points
    ''' (30). Each level, after display formatting, must lie between 0 and the tank height. After
    ''' storing, the new values are pushed out and m_InitialTable is reloaded, so IsTableModified
    ''' becomes False.
    ''' </summary>
    Private Sub btnAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAccept.Click

        If Not IsTableModified() Then Exit Sub

        If m_ActualTable.TableSize <> MAX_TABLE_SIZE Then
            m_Message = Translator.GetEntry("ConversionTable_TableSizeUnequal")
            ' The translated text carries a {0} placeholder, which receives 30.
            AppEnvironment.ShowMessage(System.String.Format(m_Message, MAX_TABLE_SIZE), "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        Dim i As Integer

        m_Message = String.Empty
        For i = 0 To m_ActualTable.TableSize - 1
            Dim RowVal_Level As String
            RowVal_Level = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.X(i)), m_DisplayLevelFormat)
            ' A level whose separator cannot be adjusted counts as out of range, just like a value
            ' below 0 or above the tank height.
            If Functions.CUtils.SetDecimalSeparator(RowVal_Level) Then
                Dim levelValue As Double = CDbl(RowVal_Level)
                If levelValue < 0 Or levelValue > FunctionArguments(eConversionTableHeader.TankHeight).DoubleValue Then
                    m_Message = Translator.GetEntry("ConversionTable_XValueRangeInvalid")
                End If
            Else
                m_Message = Translator.GetEntry("ConversionTable_XValueRangeInvalid")
            End If
            If Not m_Message = String.Empty Then
                AppEnvironment.ShowMessage(System.String.Format(m_Message, FunctionArguments(eConversionTableHeader.TankHeight).DoubleValue), "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
        Next

        ' Writes the size and every point into the argument slots that CreateTable and
        ' IsTableModified read.
        FunctionArguments(eConversionTableHeader.TableSize).IntValue = m_ActualTable.TableSize
        For i = 0 To m_ActualTable.TableSize - 1
            FunctionArguments(i + TABLE_HEADER_SIZE).DoubleValue = m_ActualTable.X(i)
            FunctionArguments(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue = m_ActualTable.Y(i)
        Next

        Dim x As Double
        Dim y As Double

        x = m_ActualTable.X(m_ActualTable.TableSize - 1)
        y = m_ActualTable.Y(m_ActualTable.TableSize - 1)

        ' Fills slots from TableSize up to 29 with values rising by 1 from the last point; for
        ' example, a last X of 500 gives 501, 502 and so on. For a 30-point table the range is
        ' empty.
        For i = m_ActualTable.TableSize To 29
            x = x + 1
            FunctionArguments(i + TABLE_HEADER_SIZE).DoubleValue = x
            y = y + 1
            FunctionArguments(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue = y
        Next

        UpdateDB(True)
        Call CreateTable(m_InitialTable, FunctionArguments, AppEnvironment)

    End Sub

    ''' <summary>
    ''' Clears the table at once: the stored size and all 60 value slots become 0, and the data is
    ''' pushed out without needing Accept. m_InitialTable is left as it was.
    ''' </summary>
    Private Sub btnDeleteTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_DeleteTable.Click
        Try

            Dim i As Integer

            FunctionArguments(eConversionTableHeader.TableSize).IntValue = 0
            m_ActualTable.TableSize = 0
            For i = 0 To 29
                FunctionArguments(i + TABLE_HEADER_SIZE).DoubleValue = 0
                FunctionArguments(i + TABLE_HEADER_SIZE + MAX_TABLE_SIZE).DoubleValue = 0
            Next
            m_InsertedRow.ActiveState = False
            UpdateDB(True)

        Catch ex As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Imports up to 30 rows from a semicolon-separated file into m_ActualTable and the grid, after
    ''' skipping the first line as a header. Rows fill table indices 0 onward and overwrite existing
    ''' points. Reading stops at the first row whose X or Y is negative or lower than the row before
    ''' it; that row's cells are cleared. A line without a semicolon raises an exception, which
    ''' shows the import error.
    ''' </summary>
    Private Sub ButtonImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonImport.Click
        Dim ImportFile As String = ""
        Dim MaxLen As Integer
        Dim Fr As System.IO.FileStream = Nothing
        Dim sr As System.IO.StreamReader = Nothing
        Dim Rows As Integer = 0
        Try

            Dim strFormattedValue As String

            OpenFileDialog1.InitialDirectory = AppEnvironment.AppPath
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                ImportFile = OpenFileDialog1.FileName
                If System.IO.File.Exists(ImportFile) = False Then
                    AppEnvironment.ShowMessage("File not found.", Translator.GetEntry("Ctrl_ExportImport"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    ImportFile = ""
                Else
                    Fr = System.IO.File.OpenRead(ImportFile)
                    ' An empty file is skipped without any message.
                    MaxLen = CInt(Fr.Length)
                    If MaxLen > 0 Then
                        sr = New System.IO.StreamReader(ImportFile)
                        Dim line As String
                        Dim fields() As String
                        line = sr.ReadLine
                        sr.Peek()
                        While sr.Peek <> -1 And Rows < MAX_TABLE_SIZE
                            line = sr.ReadLine

                            Rows = Rows + 1

                            fields = line.Split(";"c)
                            ' Both '.' and ',' are turned into the current culture's decimal
                            ' separator, so "1.5" and "1,5" both parse with CDbl.
                            fields(0) = fields(0).Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                            fields(0) = fields(0).Replace(",", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                            fields(1) = fields(1).Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                            fields(1) = fields(1).Replace(",", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)

                            With Me.fgTable
                                Dim RowIndex As Integer
                                RowIndex = Rows
                                If Not IsNothing(fields(0)) Then
                                    m_ActualTable.X(RowIndex - 1) = CDbl(fields(0))
                                    strFormattedValue = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.X(RowIndex - 1)), m_DisplayLevelFormat)
                                    Functions.CUtils.SetDecimalSeparator(strFormattedValue)
                                    .Item(RowIndex, LEVEL_COLUMN_IDX) = CDbl(strFormattedValue)
                                End If
                                If Not IsNothing(fields(1)) Then
                                    m_ActualTable.Y(RowIndex - 1) = CDbl(fields(1))
                                    strFormattedValue = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.Y(RowIndex - 1)), m_DisplayVolumeFormat)
                                    Functions.CUtils.SetDecimalSeparator(strFormattedValue)
                                    .Item(RowIndex, VOLUME_COLUMN_IDX) = CDbl(strFormattedValue)
                                End If

                                ' Y is checked before X. For example, Y values 1000 then 900 stop
                                ' the import at the second row, and both of that row's cells are
                                ' cleared.
                                If (Rows > 1 AndAlso m_ActualTable.Y(RowIndex - 1) < m_ActualTable.Y(RowIndex - 2)) Or (m_ActualTable.Y(RowIndex - 1) < 0) Then
                                    .Item(Rows, VOLUME_COLUMN_IDX) = Nothing
                                    .Item(Rows, LEVEL_COLUMN_IDX) = Nothing
                                    Exit Sub
                                ElseIf (Rows > 1 AndAlso m_ActualTable.X(RowIndex - 1) < m_ActualTable.X(RowIndex - 2)) Or (m_ActualTable.X(RowIndex - 1) < 0) Then
                                    .Item(Rows, LEVEL_COLUMN_IDX) = Nothing
                                    .Item(Rows, VOLUME_COLUMN_IDX) = Nothing
                                    Exit Sub
                                End If

                                ' The size grows only when the row is exactly one past the current
                                ' size and both cells are filled. For example, with an existing
                                ' 5-point table, rows 1 to 5 overwrite points and row 6 makes the
                                ' size 6.
                                If Rows = m_ActualTable.TableSize + 1 AndAlso (Not IsNothing(.Item(Rows, LEVEL_COLUMN_IDX)) And Not IsNothing(.Item(Rows, VOLUME_COLUMN_IDX))) Then
                                    m_ActualTable.TableSize = Rows
                                End If

                                ' The direction is set once there are two points, read from the
                                ' formatted grid values as in fgTable_AfterEdit.
                                If m_ActualTable.TableSize = 2 Then
                                    If CDbl(fgTable.Item(1, VOLUME_COLUMN_IDX)) < CDbl(fgTable.Item(2, VOLUME_COLUMN_IDX)) Then
                                        m_ActualTable.IncreasingType = True
                                    Else
                                        m_ActualTable.IncreasingType = False
                                    End If
                                End If

                                UploadTableToChart()
                                UpdateGUI()

                            End With

                        End While
                    End If
                End If
            End If
        Catch ex As Exception
            AppEnvironment.ShowMessage(Translator.GetEntry("ExpImp_ImportError"), Translator.GetEntry("Ctrl_ExportImport"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Finally
            ' Also after a line that ends the import early.
            If sr IsNot Nothing Then sr.Close()
            If Fr IsNot Nothing Then Fr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks a typed value before the grid accepts it. An empty entry clears the cell. A rejected
    ''' value is not cancelled; instead the editor text is reset to the cell's old value after the
    ''' message. Neighbour bounds are strict, while the absolute limits (0 and tank height for
    ''' levels) are inclusive.
    ''' </summary>
    Private Sub fgTable_ValidateEdit(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.ValidateEditEventArgs) Handles fgTable.ValidateEdit
        Try
            If fgTable.Editor.Text = "" Then
                fgTable.Item(e.Row, e.Col) = Nothing
                Exit Sub
            End If

            ' Parsed with the current culture. Text that is not a number throws, and its message
            ' is shown by the Catch.
            Dim vl As Single = Single.Parse(fgTable.Editor.Text)
            If vl < 0 And e.Col = VOLUME_COLUMN_IDX Then
                m_Message = Translator.GetEntry("ConversionTable_ValueLessZero")
                AppEnvironment.ShowMessage(m_Message, "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Editor.Text = CType(fgTable.Item(e.Row, e.Col), String)
                Exit Sub
            End If

            Dim RowValMax, RowValMin, MaxValue, MinValue As Single
            RowValMin = Single.MinValue
            RowValMax = Single.MaxValue
            MinValue = Single.MinValue
            MaxValue = Single.MaxValue

            Select Case e.Col
                Case LEVEL_COLUMN_IDX
                    MinValue = 0
                    ' Levels must rise from row to row: strictly above the row before and strictly
                    ' below the row after, where the row after counts only if it lies within the
                    ' table. An empty neighbour converts to 0 as a bound.
                    MaxValue = CType(FunctionArguments(eConversionTableHeader.TankHeight).DoubleValue, Single)
                    If e.Row > 1 Then
                        RowValMin = CType(fgTable.Item(e.Row - 1, e.Col), Single)
                    End If
                    If e.Row < m_ActualTable.TableSize Then
                        RowValMax = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                    End If
                Case VOLUME_COLUMN_IDX
                    ' From row 3 onward, volumes must follow the table's direction. For example,
                    ' when increasing with neighbours 10 and 30, a value of 25 passes and 30 is
                    ' rejected. When decreasing, the roles of the previous and next rows swap.
                    If e.Row > 2 Then
                        If m_ActualTable.IncreasingType = True Then
                            RowValMin = CType(fgTable.Item(e.Row - 1, e.Col), Single)
                            If e.Row < m_ActualTable.TableSize Then
                                RowValMax = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                            End If
                        Else
                            RowValMax = CType(fgTable.Item(e.Row - 1, e.Col), Single)
                            If e.Row < m_ActualTable.TableSize Then
                                RowValMin = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                            End If
                        End If
                    ElseIf m_InsertedRow.ActiveState Or (m_ActualTable.TableSize > 2) Then
                        If m_ActualTable.IncreasingType = True Then
                            If e.Row = 1 Then
                                RowValMax = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                            ElseIf e.Row = 2 Then
                                RowValMin = CType(fgTable.Item(e.Row - 1, e.Col), Single)
                                If e.Row < m_ActualTable.TableSize Then
                                    RowValMax = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                                End If
                            End If
                        Else
                            If e.Row = 1 Then
                                RowValMin = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                            ElseIf e.Row = 2 Then
                                RowValMax = CType(fgTable.Item(e.Row - 1, e.Col), Single)
                                If e.Row < m_ActualTable.TableSize Then
                                    RowValMin = CType(fgTable.Item(e.Row + 1, e.Col), Single)
                                End If
                            End If
                        End If
                    End If
            End Select
            ' The lower and upper checks are separate If blocks, so one value can produce two
            ' messages in a row.
            If vl <= RowValMin Then
                m_Message = Translator.GetEntry("ConversionTable_ValueIsSmall")
                AppEnvironment.ShowMessage(m_Message & RowValMin, "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Editor.Text = CType(fgTable.Item(e.Row, e.Col), String)
            ElseIf vl < MinValue Then
                m_Message = Translator.GetEntry("ConversionTable_ValueIsSmaller")
                AppEnvironment.ShowMessage(m_Message & MinValue, "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Editor.Text = CType(fgTable.Item(e.Row, e.Col), String)
            End If
            If vl >= RowValMax Then
                m_Message = Translator.GetEntry("ConversionTable_ValueIsLarge")
                AppEnvironment.ShowMessage(m_Message & RowValMax, "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Editor.Text = CType(fgTable.Item(e.Row, e.Col), String)
            ElseIf vl > MaxValue Then
                m_Message = Translator.GetEntry("ConversionTable_ValueIsLarger")
                AppEnvironment.ShowMessage(m_Message & MaxValue, "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Editor.Text = CType(fgTable.Item(e.Row, e.Col), String)
            End If
        Catch ex As Exception
            AppEnvironment.ShowMessage(ex.Message, "Function: fgTable_ValidateEdit", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub
    ''' <summary>
    ''' Copies an accepted cell into m_ActualTable and rewrites the cell with its display-formatted
    ''' value. A cleared cell leaves the table value unchanged. The chart and buttons are refreshed
    ''' later, by AfterRowColChange.
    ''' </summary>
    Private Sub fgTable_AfterEdit(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles fgTable.AfterEdit
        Dim Row As Integer = e.Row
        Dim Col As Integer = e.Col
        Dim RowVal As String = Nothing
        If Not IsNothing(fgTable.Item(Row, Col)) Then
            If Col = LEVEL_COLUMN_IDX Then
                m_ActualTable.X(Row - 1) = CType(fgTable.Item(Row, Col), Double)
                RowVal = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.X(Row - 1)), m_DisplayLevelFormat)
            ElseIf Col = VOLUME_COLUMN_IDX Then
                m_ActualTable.Y(Row - 1) = CType(fgTable.Item(Row, Col), Double)
                RowVal = Functions.CUtils.GetFormattedValue(CStr(m_ActualTable.Y(Row - 1)), m_DisplayVolumeFormat)
            End If
            Functions.CUtils.SetDecimalSeparator(RowVal)
            fgTable.Item(Row, Col) = CDbl(RowVal)
        End If
        ' The table grows by one row at a time: only the first row after the table, once both of
        ' its cells are filled. PreventWrongSelection keeps the selection from skipping ahead.
        If e.Row = m_ActualTable.TableSize + 1 AndAlso (Not IsNothing(fgTable.Item(e.Row, LEVEL_COLUMN_IDX)) And Not IsNothing(fgTable.Item(e.Row, VOLUME_COLUMN_IDX))) Then
            m_ActualTable.TableSize = e.Row
        End If
        ' Once there are exactly two points, their volumes fix IncreasingType, which ValidateEdit
        ' then uses for later rows. Equal volumes count as decreasing.
        If m_ActualTable.TableSize = 2 Then
            If CDbl(fgTable.Item(1, VOLUME_COLUMN_IDX)) < CDbl(fgTable.Item(2, VOLUME_COLUMN_IDX)) Then
                m_ActualTable.IncreasingType = True
            Else
                m_ActualTable.IncreasingType = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the selection on the first incomplete row. A filled row with an empty cell wins, level
    ''' column before volume column. Otherwise, a selection past the first free row (TableSize + 1)
    ''' is moved back to that free row. Column 0 maps to the level column.
    ''' </summary>
    Private Sub PreventWrongSelection()
        ' 0 = nothing
        ' 1 = x
        ' 2 = y
        Dim ErrorType As Integer = 0
        Dim ErrorRow As Integer

        ' If the loop finds no gap, ErrorType stays 0 and the value left in ErrorRow is not used.
        For ErrorRow = 1 To m_ActualTable.TableSize
            If IsNothing(fgTable.Item(ErrorRow, LEVEL_COLUMN_IDX)) Then
                ErrorType = LEVEL_COLUMN_IDX
                Exit For
            ElseIf IsNothing(fgTable.Item(ErrorRow, VOLUME_COLUMN_IDX)) Then
                ErrorType = VOLUME_COLUMN_IDX
                Exit For
            End If
        Next

        If Not ErrorType = 0 Then
            If (fgTable.Row <> ErrorRow) Or (fgTable.Col <> ErrorType) Then
                AppEnvironment.ShowMessage(Translator.GetEntry("ConversionTable_PleaseFillCells"), "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                fgTable.Select(ErrorRow, ErrorType)
            End If
        ElseIf fgTable.Row > m_ActualTable.TableSize + 1 Then
            If fgTable.Col = 0 Then
                fgTable.Select(m_ActualTable.TableSize + 1, LEVEL_COLUMN_IDX)
            Else
                fgTable.Select(m_ActualTable.TableSize + 1, fgTable.Col)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Click, double-click and mouse-down all run the same selection check.
    ''' </summary>
    Private Sub fgTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgTable.DoubleClick, fgTable.Click
        ':: Wrong selection
        PreventWrongSelection()
    End Sub


    Private Sub fgTable_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles fgTable.MouseDown
        ':: Wrong selection
        PreventWrongSelection()
    End Sub

    ''' <summary>
    ''' Keeps the user on a row made by Insert until both of its cells are filled, and ends the
    ''' tracking once they leave a filled row. Every selection change also refreshes the chart and
    ''' button states, so Accept follows the edits.
    ''' </summary>
    Private Sub fgTable_AfterRowColChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles fgTable.AfterRowColChange
        If m_InsertedRow.ActiveState = True Then
            If Not m_InsertedRow.Row = fgTable.Row Then
                ':: ig.insertédett sora nem töltötte még ki a felhasználó és máshová kattint.
                If IsNothing(fgTable.Item(m_InsertedRow.Row, LEVEL_COLUMN_IDX)) Or IsNothing(fgTable.Item(m_InsertedRow.Row, VOLUME_COLUMN_IDX)) Then
                    AppEnvironment.ShowMessage(Translator.GetEntry("ConversionTable_PleaseFillCells"), "Conversion Table", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    fgTable.Select(m_InsertedRow.Row, LEVEL_COLUMN_IDX)
                Else
                    ':: Ha más sorra kattintott, akkor kikapcsoljuk az aktív kijelölés sort.
                    m_InsertedRow.ActiveState = False
                End If
            End If
        End If
        Call UpdateChart()
    End Sub

#End Region

End Class
