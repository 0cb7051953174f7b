Imports System.Reflection
Imports PrFunc_ff45d001
Imports PrFunc_ff45d001.FunctionsDefinition

''' <summary>
''' The conversion setup wizard, opened by the runtime as the frame opens it, in a shown window, and driven
''' through its step bar, its combos, its value boxes and its grid. The stored table starts empty unless a test says.
''' </summary>
Public Class ConversionSetupTests
    Implements IDisposable

    Private m_Dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF
    Private m_Form As Form
    Private m_Wizard As CMethodConversionSetup

    ''' <summary>Opens the wizard after setting the dataset parameters "name=value", as `open` on the command line.</summary>
    Private Sub Open(ByVal ParamArray a_values() As String)
        m_Dtm = Runtime.Start()
        FdtFrame.Program.SetValues(m_Dtm, {"CT_TABLE_SIZE=0"}.Concat(a_values))
        If m_Form IsNot Nothing Then m_Form.Dispose()
        m_Form = New Form
        m_Wizard = CType(Show(m_Dtm, "CMethodConversionSetup", m_Form), CMethodConversionSetup)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Form IsNot Nothing Then m_Form.Dispose()
    End Sub

    Private Sub Press(ByVal a_tag As String)
        With m_Wizard.CJaldetoProgressBar1
            If a_tag = "Next" Then .NextButton.PerformClick() Else .CancelButton.PerformClick()
        End With
    End Sub

    ''' <summary>Types into the shown value box of the argument and presses Enter.</summary>
    Private Sub TypeInto(ByVal a_arg As eFunctionArgument, ByVal a_text As String)
        Dim l_Prm As CParameter = m_Wizard.Controls.OfType(Of CParameter)().Single(Function(p) p.Visible AndAlso p.ArgIndex = a_arg)
        Dim l_Box As TextBox = l_Prm.Controls.OfType(Of TextBox)().Single()
        l_Box.Text = a_text
        GetType(TextBox).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(l_Box, {New KeyEventArgs(Keys.Enter)})
    End Sub

    Private Function Cell(ByVal a_row As Integer, ByVal a_col As Integer) As Double
        Return CDbl(m_Wizard.fgTable(a_row, a_col))
    End Function

    Private Function Stored(ByVal a_name As String) As Double
        Return m_Dtm.RTContext.Parameters(a_name).DoubleValue
    End Function

    <Fact>
    Public Sub VerticalCylinderTableIsComputedEditedAndStoredOnFinish()
        Open()
        Press("Next")
        Assert.Equal(1, m_Wizard.State)
        m_Dtm.RTContext.SetParameter("LENGTH_UNIT", "1013")
        m_Dtm.RTContext.SetParameter("CONVERSION_UNIT", "1034")
        Press("Next")
        Assert.Equal(2, m_Wizard.State)
        m_Wizard.TankShape.SelectedIndex = 3
        Assert.NotNull(m_Wizard.PictureBox1.Image)
        TypeInto(eFunctionArgument.a_h_, "2900")
        TypeInto(eFunctionArgument.m_b, "2000")
        Press("Next")

        Assert.Equal(5, m_Wizard.State)
        Assert.True(m_Wizard.fgTable.Visible)
        For i As Integer = 0 To 29
            Assert.Equal(100.0 * i, Cell(i + 1, 1), 6)
            Assert.Equal(Math.PI * 0.1 * i, Cell(i + 1, 2), 3)
        Next
        ' A valid value between its neighbours (0.942 and 1.571) is taken.
        m_Wizard.fgTable.StartEditing(5, 2, "1.3")
        m_Wizard.fgTable.FinishEditing()
        Assert.Empty(Runtime.Messages)
        Assert.Equal(1.3, Cell(5, 2))

        Press("Next")
        Assert.Empty(Runtime.Messages)
        Assert.Equal(30.0, Stored("CT_TABLE_SIZE"))
        Assert.Equal(1.3, Stored("CT_VOLUME_5"))
        Assert.Equal(2900.0, Stored("CT_LEVEL_30"), 6)
        Assert.Equal(Math.PI * 2.9, Stored("CT_VOLUME_30"), 6)
        Assert.Equal(0, m_Wizard.State)
        Assert.False(m_Wizard.CJaldetoProgressBar1.NextButtonEnabled)
    End Sub

    ''' <summary>The last point of each shape's table: the tank height and the full volume (m, m³).</summary>
    <Theory>
    <InlineData(0, "CS_TANK_H=3", "CS_TANK_D=2", 2.0, 9.42478, 0.005)>
    <InlineData(4, "CS_TANK_H=3", "CS_TANK_D=2", 4.0, 11.51917, 0.005)>
    <InlineData(5, "CS_TANK_H=3", "CS_TANK_D=2", 4.0, 11.12648, 0.005)>
    <InlineData(6, "CS_TANK_D=2", "CS_TANK_W=1", 2.0, 4.18879, 0.001)>
    <InlineData(7, "CS_TANK_W=2", "CS_TANK_L=3", 2.9, 17.4, 0.001)>
    <InlineData(8, "CS_TANK_H=2", "CS_TANK_W=1", 3.0, 2.58333, 0.001)>
    <InlineData(9, "CS_TANK_H=4", "CS_TANK_W=2", 4.0, 3.0, 0.001)>
    Public Sub ShapeTableEndsOnTheFullTank(ByVal a_shape As Integer, ByVal a_dim1 As String, ByVal a_dim2 As String,
                                           ByVal a_height As Double, ByVal a_volume As Double, ByVal a_tolerance As Double)
        ' Defaults: H 2.9, W 1, L 1, D 1, bottom 0.5 × 0.5, ends 0.5 deep; the two given dimensions replace them.
        Open("LENGTH_UNIT=1010", "CONVERSION_UNIT=1034", "CS_TANK_H=2.9", "CS_TANK_W=1", "CS_TANK_L=1", "CS_TANK_D=1",
             "CS_TANK_A=0.5", "CS_TANK_B=0.5", "CS_TANK_END1=0.5", "CS_TANK_END2=0.5", a_dim1, a_dim2)
        Press("Next")
        Press("Next")
        m_Wizard.TankShape.SelectedIndex = a_shape
        Press("Next")
        Assert.Equal(a_height, Cell(30, 1), 3)
        Assert.Equal(a_volume, Cell(30, 2), a_tolerance)
        Assert.True(Cell(2, 2) > Cell(1, 2))
    End Sub

    ''' <summary>
    ''' A flow unit chosen on the unit page leads to the flume page (Parshall first); the table holds the flow at 0.1 m
    ''' in m³/h, computed once in the chosen unit.
    ''' </summary>
    <Theory>
    <InlineData(5, 73.65)>
    <InlineData(3, 15.87)>
    Public Sub FlowUnitLeadsToTheFlumeTable(ByVal a_flume As Integer, ByVal a_flow As Double)
        Open("LENGTH_UNIT=1010", "CS_FLOW_MAX_LEVEL=2.9", "CS_FLOW_WIDTH=0.3", "CS_FLOW_ANGLE=90")
        Press("Next")
        m_Dtm.RTContext.SetParameter("CONVERSION_UNIT", "1349")
        Press("Next")
        Assert.Equal(3, m_Wizard.State)
        Assert.Equal(5, m_Wizard.FlumeType.SelectedIndex)
        m_Wizard.FlumeType.SelectedIndex = a_flume
        Press("Next")
        Assert.Equal(5, m_Wizard.State)
        Assert.Equal(0.1, Cell(2, 1), 3)
        Assert.Equal(a_flow, Cell(2, 2), 0.01)
        Assert.Equal(2.9, Cell(30, 1), 3)
        Assert.Empty(Runtime.Messages)
    End Sub

    <Fact>
    Public Sub LengthUnitGoesStraightToTheStoredTableAndAnInvalidDimensionStopsNext()
        Open("CT_TABLE_SIZE=30", "CONVERSION_UNIT=1013")
        Press("Next")
        Press("Next")
        Assert.Equal(5, m_Wizard.State)
        Assert.False(m_Wizard.TankShape.Visible)
        Assert.Equal(Stored("CT_VOLUME_30"), Cell(30, 2), 3)

        Open("CONVERSION_UNIT=1034")
        Press("Next")
        Press("Next")
        TypeInto(eFunctionArgument.a_h_, "abc")
        Press("Next")
        Assert.Equal(2, m_Wizard.State)
        Assert.Equal({"Conversion Setup: A parameter has an invalid value. Please correct it."}, Runtime.Messages)
    End Sub

    ''' <summary>Finish refused by a check stores nothing; after Cancel the setup can be run again.</summary>
    <Fact>
    Public Sub RefusedFinishThenCancelLeavesTheSetupRunnable()
        Open("LENGTH_UNIT=1013", "CONVERSION_UNIT=1034", "TB.TANK_HEIGHT=2000")
        Press("Next")
        Press("Next")
        m_Wizard.TankShape.SelectedIndex = 3
        Press("Next")
        Press("Next")
        Assert.Equal(5, m_Wizard.State)
        Assert.Single(Runtime.Messages)
        Assert.Equal(0.0, Stored("CT_TABLE_SIZE"))

        Press("Cancel")
        Assert.Equal(0, m_Wizard.State)
        Assert.True(m_Wizard.CJaldetoProgressBar1.NextButtonEnabled)
        Press("Next")
        Assert.Equal(1, m_Wizard.State)
    End Sub

    <Fact>
    Public Sub CancelAfterAUnitChangeLeavesTheStoredTableInTheResetUnit()
        Open("CT_TABLE_SIZE=30")
        Press("Next")
        ' A length unit change converts the dimensions first, then the table from the same previous unit.
        m_Dtm.RTContext.SetParameter("LENGTH_UNIT", "1010")
        Assert.Equal(2.9, Stored("CT_LEVEL_30"), 6)
        m_Dtm.RTContext.SetParameter("CONVERSION_UNIT", "1038")
        Assert.Equal(50000.0, Stored("CT_VOLUME_30"), 6)
        Press("Cancel")
        Assert.Equal(1034.0, Stored("CONVERSION_UNIT"))
        Assert.Equal(1034.0, Stored("CT_PREVIOUS_VOLUME_UNIT"))
        Assert.Equal(50.0, Stored("CT_VOLUME_30"), 6)
        Assert.Equal(2900.0, Stored("CT_LEVEL_30"), 6)
    End Sub

End Class
