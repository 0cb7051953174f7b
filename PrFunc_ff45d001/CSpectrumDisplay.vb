''' <summary>
''' Shows a spectrum as a line chart (C1Chart1, also reached as Chart). The spectra are drawn in
''' chart group 1 (Y2 axis), one series per spectrum type: series 1 holds the empty spectrum, and
''' series 0 is left for the measured spectrum. Each point is one spectrum line: its amplitude is
''' the value of espCmplx, or the magnitude of a (real, imaginary) pair when espCmplx holds two
''' values per line.
''' </summary>
Public Class CSpectrumDisplay
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents C1Chart1 As C1.Win.C1Chart.C1Chart

    Public Enum EnXAxis
        ''' <summary>X is the index of the spectrum line.</summary>
        Indices
    End Enum

    ''' <summary>The value is the series of group 1 the spectrum is drawn in.</summary>
    Public Enum EnSpectrumType
        EmptySpectrum = 1
    End Enum

    ''' <summary>
    ''' nSpcVal is the number of spectrum lines (points). emptyGain/actualGain, nDftVal, WinFunc,
    ''' nSigVal and PowerShiftOffset describe how the device computed the spectrum.
    ''' </summary>
    Public Structure SSpectData
        Public emptyGain As Integer
        Public actualGain As Integer
        Public nSpcVal As Integer
        Public nDftVal As Integer
        Public WinFunc As Integer
        Public nSigVal As Integer
        Public PowerShiftOffset As Integer
    End Structure

    Public Structure SSpectSignals
        Public espCmplx() As Short
    End Structure

    Private m_XAxis As EnXAxis = EnXAxis.Indices

    Public Sub New()
        MyBase.New()
        Me.C1Chart1 = New C1.Win.C1Chart.C1Chart
        Me.C1Chart1.Dock = DockStyle.Fill
        Me.C1Chart1.BackColor = Color.White
        Me.Controls.Add(Me.C1Chart1)
        With Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList
            .AddNewSeries()
            .AddNewSeries()
            .Item(1).LineStyle.Color = Color.Blue
            .Item(1).SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
        End With
    End Sub

    Public ReadOnly Property Chart() As C1.Win.C1Chart.C1Chart
        Get
            Return Me.C1Chart1
        End Get
    End Property

    Public Sub SetXAxis(ByVal a_XAxis As EnXAxis)
        m_XAxis = a_XAxis
    End Sub

    ''' <summary>
    ''' Replaces the points of the type's series with the spectrum lines. Example: nSpcVal 256 with
    ''' 256 values draws them as they are; with 512 values, line i is the magnitude of values
    ''' 2i and 2i+1.
    ''' </summary>
    Public Sub DrawSpectrum(ByVal a_Type As EnSpectrumType, ByVal a_Parms As SSpectData, ByVal a_Sig As SSpectSignals)
        Dim Values() As Short = a_Sig.espCmplx
        If Values Is Nothing Then ReDim Values(-1)
        Dim Complex As Boolean = Values.Length >= 2 * a_Parms.nSpcVal
        Dim Lines As Integer = Math.Min(a_Parms.nSpcVal, CInt(IIf(Complex, Values.Length \ 2, Values.Length)))
        With Me.C1Chart1.ChartGroups.Group1.ChartData.SeriesList(CInt(a_Type))
            .X.Clear()
            .Y.Clear()
            For i As Integer = 0 To Lines - 1
                Select Case m_XAxis
                    Case EnXAxis.Indices
                        .X.Add(i)
                End Select
                If Complex Then
                    .Y.Add(CInt(Math.Sqrt(CDbl(Values(2 * i)) ^ 2 + CDbl(Values(2 * i + 1)) ^ 2)))
                Else
                    .Y.Add(CInt(Values(i)))
                End If
            Next
        End With
        Me.C1Chart1.ChartArea.AxisX.Min = 0
        Me.C1Chart1.ChartArea.AxisX.Max = Math.Max(Lines - 1, 1)
    End Sub

End Class
