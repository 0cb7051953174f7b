Imports JALDETO.GUI

''' <summary>
''' Edits one function argument: its translated name (dictionary key = the argument's name), then a value box
''' (eParameterType.Value) or a combo of the argument's value list (eParameterType.ComboBox: the data model table
''' named by the next argument, e.g. the unit table after a unit). ValueChanged reports a new value, whether the
''' user entered it or UpdateParameter found it in the arguments.
''' </summary>
Friend Class CParameter
    Inherits UserControl

    Private Const EDIT_WIDTH As Integer = 200
    Private Const ROW_HEIGHT As Integer = 24

    Public Event ValueChanged(ByVal Sender As CParameter, ByVal Val As String)

    Private m_PrmType As LibTypesPublic.eParameterType
    Private m_ArgIdx As Integer
    Private m_Translator As CJaldetoPrivateGUITranslator
    Private m_DisplayFormat As String
    Private m_NameKey As String
    Private m_Value As String
    Private m_InitialValue As String
    Private m_Invalid As Boolean
    Private m_ValueList As String = String.Empty
    Private m_Codes() As String = New String() {}
    Private m_Label As New Label
    Private WithEvents m_TextBox As TextBox
    Private WithEvents m_ComboBox As ComboBox

    Public Sub New(ByVal a_PrmType As LibTypesPublic.eParameterType, ByVal a_argIdx As Integer, ByVal a_args() As IFunctionArgument, _
                   ByVal a_env As IAppEnvironment, ByVal a_Translator As CJaldetoPrivateGUITranslator, ByVal a_DisplayFormat As String)
        m_PrmType = a_PrmType
        m_ArgIdx = a_argIdx
        m_Translator = a_Translator
        m_DisplayFormat = a_DisplayFormat
        m_NameKey = a_args(a_argIdx).Name
        m_Value = a_args(a_argIdx).Value
        m_InitialValue = m_Value

        Dim l_Edit As Control
        If a_PrmType = LibTypesPublic.eParameterType.ComboBox Then
            m_ComboBox = New ComboBox
            m_ComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            m_ValueList = GeneralUse.CUtils.GetValueList(a_args(a_argIdx + 1).Value, "Code", "Text", a_env)
            Dim l_List(,) As String = GeneralUse.CUtils.ValueListToArray(m_ValueList)
            If l_List IsNot Nothing Then
                ReDim m_Codes(l_List.GetLength(0) - 1)
                For i As Integer = 0 To l_List.GetLength(0) - 1
                    m_Codes(i) = l_List(i, 0).Trim()
                    m_ComboBox.Items.Add(l_List(i, 1))
                Next
            End If
            l_Edit = m_ComboBox
        Else
            m_TextBox = New TextBox
            l_Edit = m_TextBox
        End If
        Controls.Add(m_Label)
        Controls.Add(l_Edit)
        Height = ROW_HEIGHT
        NameWidth = 250
        ShowValue()
        SetLanguage(a_args, a_env.Language)
    End Sub

#Region " Properties "
    Public ReadOnly Property ArgIndex() As Integer
        Get
            Return m_ArgIdx
        End Get
    End Property

    Public ReadOnly Property ParameterType() As LibTypesPublic.eParameterType
        Get
            Return m_PrmType
        End Get
    End Property

    ''' <summary>The value as the argument holds it: a code of the value list, or a number ("." as decimal mark).</summary>
    Public ReadOnly Property Value() As String
        Get
            Return m_Value
        End Get
    End Property

    ''' <summary>The value as shown: the list text of the code, or the number in the display format.</summary>
    Public ReadOnly Property ValueAsText() As String
        Get
            If m_PrmType = LibTypesPublic.eParameterType.ComboBox Then
                Return CExtraction.GetNameTextFromValueList(m_ValueList, m_Value)
            End If
            Return GeneralUse.CUtils.GetFormattedValue(m_Value, m_DisplayFormat)
        End Get
    End Property

    ''' <summary>The argument's value when the control was made.</summary>
    Public ReadOnly Property InitialValue() As String
        Get
            Return m_InitialValue
        End Get
    End Property

    Public ReadOnly Property PrmModified() As Boolean
        Get
            Return m_Value <> m_InitialValue
        End Get
    End Property

    ''' <summary>True while the box holds text that is no number, or the code is not in the value list.</summary>
    Public ReadOnly Property PrmInvalid() As Boolean
        Get
            If m_PrmType = LibTypesPublic.eParameterType.ComboBox Then Return Array.IndexOf(m_Codes, m_Value) < 0
            Return m_Invalid
        End Get
    End Property

    ''' <summary>"code:text;code:text…" of a combo; empty for a value box.</summary>
    Public ReadOnly Property ValueList() As String
        Get
            Return m_ValueList
        End Get
    End Property

    Public ReadOnly Property PrmName() As String
        Get
            Return m_Label.Text
        End Get
    End Property

    ''' <summary>The value box carries no unit of its own: the owner shows the unit.</summary>
    Public ReadOnly Property UnitName() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property DisplayFormat() As String
        Get
            Return m_DisplayFormat
        End Get
    End Property

    ''' <summary>Width of the name; the edit control follows it.</summary>
    Public Property NameWidth() As Integer
        Get
            Return m_Label.Width
        End Get
        Set(ByVal value As Integer)
            m_Label.SetBounds(0, 3, value, ROW_HEIGHT - 3)
            Dim l_Edit As Control = IIf(m_ComboBox Is Nothing, m_TextBox, m_ComboBox)
            l_Edit.SetBounds(value, 0, EDIT_WIDTH, ROW_HEIGHT)
            Width = value + EDIT_WIDTH + 8
        End Set
    End Property

    ''' <summary>The text of the value box (a combo shows its selection only).</summary>
    Public Overrides Property Text() As String
        Get
            If m_TextBox Is Nothing Then Return MyBase.Text
            Return m_TextBox.Text
        End Get
        Set(ByVal value As String)
            If m_TextBox Is Nothing Then
                MyBase.Text = value
            Else
                m_TextBox.Text = value
            End If
        End Set
    End Property
#End Region

    Public Sub SetLanguage(ByVal a_args() As IFunctionArgument, ByVal a_lng As String)
        If String.IsNullOrEmpty(m_NameKey) Then
            m_Label.Text = String.Empty
        Else
            m_Label.Text = m_Translator.GetEntry(m_NameKey)
        End If
    End Sub

    ''' <summary>
    ''' With a_UseValueDB the value is taken from the arguments, and a changed one is reported by ValueChanged;
    ''' otherwise the control shows its own value again.
    ''' </summary>
    Public Sub UpdateParameter(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment, ByVal a_UseValueDB As Boolean)
        If a_UseValueDB AndAlso a_args(m_ArgIdx).Value <> m_Value Then
            m_Value = a_args(m_ArgIdx).Value
            m_Invalid = False
            ShowValue()
            RaiseEvent ValueChanged(Me, m_Value)
        Else
            ShowValue()
        End If
    End Sub

    Private Sub ShowValue()
        If m_ComboBox IsNot Nothing Then
            m_ComboBox.SelectedIndex = Array.IndexOf(m_Codes, m_Value)
        ElseIf Not m_Invalid Then
            m_TextBox.Text = ValueAsText
        End If
    End Sub

    Private Sub m_ComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles m_ComboBox.SelectionChangeCommitted
        If m_ComboBox.SelectedIndex < 0 OrElse m_Codes(m_ComboBox.SelectedIndex) = m_Value Then Exit Sub
        m_Value = m_Codes(m_ComboBox.SelectedIndex)
        RaiseEvent ValueChanged(Me, m_Value)
    End Sub

    Private Sub m_TextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_TextBox.KeyDown
        If e.KeyCode = Keys.Enter Then TakeText()
    End Sub

    Private Sub m_TextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles m_TextBox.Validated
        TakeText()
    End Sub

    ''' <summary>A number typed in the box becomes the value (reported when it differs); other text marks the box invalid.</summary>
    Private Sub TakeText()
        Dim l_Text As String = m_TextBox.Text
        m_Invalid = Not GeneralUse.CUtils.SetDecimalSeparator(l_Text)
        If m_Invalid Then Exit Sub
        Dim l_Number As Double = CDbl(l_Text)
        Dim l_Old As String = m_Value
        If GeneralUse.CUtils.SetDecimalSeparator(l_Old) AndAlso CDbl(l_Old) = l_Number Then Exit Sub
        m_Value = l_Number.ToString("R", Globalization.CultureInfo.InvariantCulture)
        RaiseEvent ValueChanged(Me, m_Value)
    End Sub

End Class
