Imports System.Linq
Imports PrFunc_ff45d001

''' <summary>
''' The conversion table editor CConversionTable_2, opened by the runtime on the stored table (30 points,
''' levels 0..2900 mm, tank height 10000 mm).
''' </summary>
Public Class ConversionTableTests

    ''' <summary>The editor opened by the runtime in a shown window; file dialogs are answered with the preset name.</summary>
    Private Class Editor
        Implements IDisposable
        ''' <summary>
        ''' Field initialisers run before the constructor body, so each Editor starts its own
        ''' runtime before its values are set and the screen is shown.
        ''' </summary>
        Friend ReadOnly Dtm As JALDETO.DtmMainPrototypes.CDtmMainPrototypeFF = Start()
        Friend ReadOnly Screen As CConversionTable_2
        Private ReadOnly m_Form As New Form
        ''' <summary>
        ''' The Tick event fires on the UI thread while the modal file dialog pumps messages, so
        ''' AcceptFileDialog can press that dialog's button every 100 ms until Import stops the
        ''' timer.
        ''' </summary>
        Private WithEvents m_Timer As New Timer With {.Interval = 100}

        Friend Sub New(ByVal ParamArray a_values() As String)
            ' The values are set before Show, so the editor opens on them; with no values it opens
            ' on the stored 30-point table.
            FdtFrame.Program.SetValues(Dtm, a_values)
            Screen = CType(Show(Dtm, "CConversionTable_2", m_Form), CConversionTable_2)
        End Sub

        ''' <summary>Types the text into a cell and leaves it, as the user does.</summary>
        Friend Sub Edit(ByVal a_row As Integer, ByVal a_col As Integer, ByVal a_text As String)
            Screen.fgTable.StartEditing(a_row, a_col, a_text)
            Screen.fgTable.FinishEditing()
            ' Selecting column 0 of the same row moves the selection off the edited cell.
            Screen.fgTable.Select(a_row, 0)
        End Sub

        Friend Function Cell(ByVal a_row As Integer, ByVal a_col As Integer) As Object
            Return Screen.fgTable(a_row, a_col)
        End Function

        Friend Function ChartPoints() As Integer
            ' The number of X values in the first series of the first chart group is the number of
            ' plotted points.
            Return Screen.C1Chart1.ChartGroups(0).ChartData.SeriesList(0).X.Length
        End Function

        Friend Function Value(ByVal a_name As String) As String
            ' The raw stored text is returned unparsed, so tests compare exactly what was written,
            ' e.g. "450" rather than 450.0.
            Return Dtm.RTContext.Parameters(a_name).Value
        End Function

        Friend Sub Import(ByVal ParamArray a_lines() As String)
            ' The "N" format gives 32 hex digits without hyphens, so each import gets its own temp
            ' file and leaves no collision behind.
            Dim l_file As String = IO.Path.Combine(IO.Path.GetTempPath(), "ct_" & Guid.NewGuid().ToString("N") & ".csv")
            IO.File.WriteAllLines(l_file, a_lines)
            Screen.OpenFileDialog1.FileName = l_file
            ' The timer must run before the click, because PerformClick does not return while the
            ' modal dialog is open; only the timer's ticks can accept the dialog.
            m_Timer.Start()
            Screen.ButtonImport.PerformClick()
            m_Timer.Stop()
            IO.File.Delete(l_file)
        End Sub

        Private Sub AcceptFileDialog() Handles m_Timer.Tick
            ' OpenForms is copied with ToArray first, because pressing a button can close a form
            ' and change the collection during the loop.
            For Each l_form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                ' The host form is skipped, and so is any hidden form or one without an
                ' AcceptButton.
                If l_form IsNot m_Form AndAlso l_form.Visible AndAlso l_form.AcceptButton IsNot Nothing Then
                    CType(l_form.AcceptButton, Button).PerformClick()
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Form.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub AnEditedPointIsStoredOnAccept()
        Using e As New Editor()
            Assert.Equal(2900.0, e.Cell(30, 1))
            Assert.Equal(50.0, e.Cell(30, 2))
            Assert.Equal(30, e.ChartPoints())
            Assert.False(e.Screen.btnAccept.Enabled)
            ' Row 5 holds the level 400 (rows 1..30 hold 0..2900 in steps of 100), so the change
            ' log entry below starts with the old value 400.
            e.Edit(5, 1, "450")
            Assert.True(e.Screen.btnAccept.Enabled)
            e.Screen.btnAccept.PerformClick()
            Assert.Equal("450", e.Value("CT_LEVEL_5"))
            Assert.Contains(e.Dtm.RTContext.ChangedParameters(), Function(c) c.StartsWith("CT_LEVEL_5: 400 "))
            Assert.False(e.Screen.btnAccept.Enabled)
            Assert.Empty(Messages)
        End Using
    End Sub

    <Fact>
    Public Sub EditsOutOfOrderOrRangeAreRefusedAndTheCellKeepsItsValue()
        Using e As New Editor()
            ' Row 4 holds 300 and a level must exceed its predecessor, so 300 is refused; 10000.5
            ' exceeds the 10000 tank height; the volume 2.8 is not below row 4's 2.75.
            e.Edit(5, 1, "300")
            e.Edit(30, 1, "10000.5")
            e.Edit(3, 2, "-1")
            e.Edit(3, 2, "2.8")
            Assert.Equal({"Conversion Table: The value must be greater than 300",
                          "Conversion Table: The value must not be greater than 10000",
                          "Conversion Table: The value must not be negative.",
                          "Conversion Table: The value must be less than 2.75"}, Messages)
            Assert.Equal({400.0, 2900.0, 1.5}, {CDbl(e.Cell(5, 1)), CDbl(e.Cell(30, 1)), CDbl(e.Cell(3, 2))})
            Assert.False(e.Screen.btnAccept.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AcceptNeedsThirtyPointsAndSeesEditsAfterTheStoredSizeChanged()
        Using e As New Editor("CT_TABLE_SIZE=2")
            e.Edit(2, 1, "150")
            e.Screen.btnAccept.PerformClick()
            Assert.Equal({"Conversion Table: The conversion table must have 30 points."}, Messages)
            ' A header line plus 30 lines of "level;volume", levels 0..2900 mm and volumes 0..29.
            e.Import({"Level;Volume"}.Concat(Enumerable.Range(0, 30).Select(Function(i) (i * 100) & ";" & i)).ToArray())
            e.Screen.btnAccept.PerformClick()
            Assert.Equal("30", e.Value("CT_TABLE_SIZE"))
            ' The stored size went from 2 to 30: an edit of point 10 must still count as a change.
            e.Edit(10, 2, "9.5")
            Assert.True(e.Screen.btnAccept.Enabled)
            e.Screen.btnAccept.PerformClick()
            Assert.Equal("9.5", e.Value("CT_VOLUME_10"))
        End Using
    End Sub

    <Fact>
    Public Sub CsvImportFillsGridAndChartAndStopsAtADecreasingOrNegativeLine()
        Using e As New Editor("CT_TABLE_SIZE=0")
            ' "1,5" is read as 1.5. The third line's level 150 is below 200.5, so the import stops
            ' there and keeps two points.
            e.Import("Level;Volume", "100;1,5", "200.5;4000", "150;5000", "300;6000")
            Assert.Equal({100.0, 1.5, 200.5, 4000.0}, {CDbl(e.Cell(1, 1)), CDbl(e.Cell(1, 2)), CDbl(e.Cell(2, 1)), CDbl(e.Cell(2, 2))})
            Assert.Null(e.Cell(3, 1))
            Assert.Equal(2, e.ChartPoints())
            Assert.True(e.Screen.btnAccept.Enabled)
        End Using
        Using e As New Editor("CT_TABLE_SIZE=0")
            ' The first line already has a negative volume, so nothing is kept: the grid stays
            ' empty, the chart is hidden and deleting is disabled.
            e.Import("Level;Volume", "100;-5", "200;6")
            Assert.Null(e.Cell(1, 2))
            Assert.Null(e.Cell(2, 1))
            Assert.False(e.Screen.C1Chart1.Visible)
            Assert.False(e.Screen.btn_DeleteTable.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UnitChangesConvertBothColumnsOfTheTable()
        Using e As New Editor()
            e.Dtm.RTContext.SetParameter("LENGTH_UNIT", "1010")
            ' The length change rescales every level by 1/1000: 100 becomes 0.1 and 2900 becomes
            ' 2.9.
            Assert.Equal({0.1, 2.9}, {CDbl(e.Cell(2, 1)), CDbl(e.Cell(30, 1))})
            Assert.Equal("Level    [m]", e.Screen.fgTable.Cols(1).Caption)
            Assert.Equal({"1010", "2.9"}, {e.Value("CT_PREVIOUS_LENGTH_UNIT"), e.Value("CT_LEVEL_30")})
            e.Dtm.RTContext.SetParameter("CONVERSION_UNIT", "1038")
            ' The volume change multiplies by 1000: the last volume 50 becomes 50000. Converting
            ' does not count as an edit, so Accept stays disabled.
            Assert.Equal(50000.0, CDbl(e.Cell(30, 2)), 6)
            Assert.Equal(50000.0, Double.Parse(e.Value("CT_VOLUME_30"), Globalization.CultureInfo.InvariantCulture), 6)
            Assert.False(e.Screen.btnAccept.Enabled)
            Assert.Empty(Messages)
        End Using
    End Sub

    <Fact>
    Public Sub CloseAsksBeforeDroppingUnstoredEdits()
        Using e As New Editor()
            Assert.True(e.Screen.Close())
            Assert.Empty(Messages)
        End Using
        Using e As New Editor()
            e.Edit(5, 2, "3.5")
            ' The answer preset for the close question; No keeps the screen and the unstored edit.
            Answer = DialogResult.No
            Assert.False(e.Screen.Close())
            Assert.Equal(3.5, e.Cell(5, 2))
            Answer = DialogResult.Yes
            Assert.True(e.Screen.Close())
            ' Both close attempts asked, hence two messages; the discarded edit leaves the stored
            ' 4.125.
            Assert.Equal(2, Messages.Count)
            Assert.EndsWith("Close and discard the changes?", Messages(0))
            Assert.Equal("4.125", e.Value("CT_VOLUME_5"))
        End Using
    End Sub

    <Fact>
    Public Sub AUnitChangeAfterAcceptConvertsTheAcceptedTable()
        Using e As New Editor()
            e.Edit(6, 1, "540")
            e.Screen.btnAccept.PerformClick()
            ' The accepted level 540 is rescaled by 1/10 to 54. Nothing unstored remains, so Close
            ' asks nothing.
            e.Dtm.RTContext.SetParameter("LENGTH_UNIT", "1012")
            Assert.Equal(54.0, Double.Parse(e.Value("CT_LEVEL_6"), Globalization.CultureInfo.InvariantCulture), 6)
            Assert.True(e.Screen.Close())
            Assert.Empty(Messages)
        End Using
    End Sub

End Class
