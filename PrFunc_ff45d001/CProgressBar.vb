''' <summary>
''' Progress control: the bar (Panel1) is filled in PB_ForeColor on PB_BackColor for the part of
''' StartValue..EndValue that Value has reached, and the percentage is shown beside it
''' (lblPercent). Example: SetValue(0, 0, 10), then SetValue(Value + 1) three times shows 30%.
''' </summary>
Friend Class CProgressBar
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Panel1 is the bar area that Panel1_Paint draws; lblPercent shows the percent text.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblPercent As System.Windows.Forms.Label

    ''' <summary>
    ''' The range defaults to 0 to 100 with the value at 0, so a new control shows an empty bar and
    ''' 0%.
    ''' </summary>
    Private m_StartValue As Double = 0.0#
    Private m_EndValue As Double = 100.0#
    Private m_Value As Double = 0.0#
    ''' <summary>
    ''' While this is True, every UpdateBar call rewrites lblPercent from Fraction, so a text set
    ''' through PercentText lasts only until the next value or range change.
    ''' </summary>
    Private m_PercentAutoCalc As Boolean = True
    Private m_PB_BackColor As Color = SystemColors.Control
    Private m_PB_ForeColor As Color = Color.Blue

    Public Sub New()
        MyBase.New()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblPercent = New System.Windows.Forms.Label
        Me.Panel1.Dock = DockStyle.Fill
        Me.lblPercent.Dock = DockStyle.Right
        Me.lblPercent.Width = 44
        Me.lblPercent.TextAlign = ContentAlignment.MiddleCenter
        ' The later control docks first: the label takes the right edge, the bar the rest.
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblPercent)
        ' This sets the first percent text before any property is set: 0 of 0..100 gives "0%".
        UpdateBar()
    End Sub

    Public Property PB_BackColor() As Color
        Get
            Return m_PB_BackColor
        End Get
        Set(ByVal value As Color)
            m_PB_BackColor = value
            ' A colour change only repaints the bar; the percent text does not depend on the
            ' colours.
            Me.Panel1.Invalidate()
        End Set
    End Property

    Public Property PB_ForeColor() As Color
        Get
            Return m_PB_ForeColor
        End Get
        Set(ByVal value As Color)
            m_PB_ForeColor = value
            Me.Panel1.Invalidate()
        End Set
    End Property

    Public Property StartValue() As Double
        Get
            Return m_StartValue
        End Get
        Set(ByVal value As Double)
            m_StartValue = value
            UpdateBar()
        End Set
    End Property

    Public Property EndValue() As Double
        Get
            Return m_EndValue
        End Get
        Set(ByVal value As Double)
            m_EndValue = value
            UpdateBar()
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return m_Value
        End Get
        Set(ByVal value As Double)
            m_Value = value
            UpdateBar()
        End Set
    End Property

    ''' <summary>True: the percent text follows the value; False: it stays as PercentText sets it.</summary>
    Public Property PercentAutoCalc() As Boolean
        Get
            Return m_PercentAutoCalc
        End Get
        Set(ByVal value As Boolean)
            m_PercentAutoCalc = value
            UpdateBar()
        End Set
    End Property

    Public Property PercentText() As String
        Get
            Return Me.lblPercent.Text
        End Get
        Set(ByVal value As String)
            ' This writes the label directly. Keep PercentAutoCalc False, or the next UpdateBar
            ' overwrites the text.
            Me.lblPercent.Text = value
        End Set
    End Property

    Public Property ShowPercents() As Boolean
        Get
            Return Me.lblPercent.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.lblPercent.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The range is stored in the fields directly, so UpdateBar runs only once, through the Value
    ''' setter, after all three values are in place. For example, SetValue(5, 0, 20) gives 5/20 =
    ''' 0.25, which shows "25%".
    ''' </summary>
    Public Sub SetValue(ByVal a_Value As Double, ByVal a_StartValue As Double, ByVal a_EndValue As Double)
        m_StartValue = a_StartValue
        m_EndValue = a_EndValue
        Me.Value = a_Value
    End Sub

    Public Sub SetValue(ByVal a_Value As Double)
        Me.Value = a_Value
    End Sub

    ''' <summary>The reached part of the range, 0 to 1 (0 for an empty range).</summary>
    Private Function Fraction() As Double
        ' An empty range returns 0 so nothing is divided by zero. Otherwise the result is clamped:
        ' 150 on 0..100 gives 1.5, which is cut to 1 (100%). A reversed range also works: 7.5 on
        ' 10..0 gives -2.5 / -10 = 0.25.
        If m_EndValue = m_StartValue Then Return 0.0#
        Return Math.Max(0.0#, Math.Min(1.0#, (m_Value - m_StartValue) / (m_EndValue - m_StartValue)))
    End Function

    Private Sub UpdateBar()
        ' Floor shows only whole percents that are fully reached: 2 of 0..3 gives 0.666, which
        ' shows "66%", and 100% appears only at the end of the range.
        If m_PercentAutoCalc Then Me.lblPercent.Text = CInt(Math.Floor(Fraction() * 100.0#)).ToString() & "%"
        Me.Panel1.Invalidate()
    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Panel1.Paint
        Dim Area As Rectangle = Me.Panel1.ClientRectangle
        Dim Back As New SolidBrush(m_PB_BackColor)
        Dim Fore As New SolidBrush(m_PB_ForeColor)
        e.Graphics.FillRectangle(Back, Area)
        ' The filled width is the panel width scaled by Fraction and converted with CInt: a
        ' 200-pixel bar at 0.3 fills 60 pixels from the left edge.
        e.Graphics.FillRectangle(Fore, New Rectangle(Area.X, Area.Y, CInt(Area.Width * Fraction()), Area.Height))
        ' Both brushes are made on each paint and released here, so each call leaves no brush
        ' behind.
        Back.Dispose()
        Fore.Dispose()
    End Sub

End Class
