''' <summary>
''' Info page of the setup methods: a text filling the page and, unless TextOnly is set, a list of
''' parameters (name, value, unit) shown over the middle of the text.
''' </summary>
Friend Class CSetupInfo
    Inherits UserControl

    Private m_Text As New Label
    Private m_List As New ListView
    Private m_TextOnly As Boolean

    Public Sub New()
        m_Text.Dock = DockStyle.Fill
        m_List.View = View.Details
        m_List.FullRowSelect = True
        m_List.SetBounds(20, 60, 480, 180)
        m_List.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(m_List)
        Controls.Add(m_Text)
    End Sub

    Public Property TextOnly() As Boolean
        Get
            Return m_TextOnly
        End Get
        Set(ByVal Value As Boolean)
            m_TextOnly = Value
            m_List.Visible = Not Value
        End Set
    End Property

    Public Sub SetText(ByVal a_Text As String)
        m_Text.Text = a_Text
    End Sub

    ' Leert die Liste und setzt die Spaltenköpfe
    Public Sub InitListView(ByVal a_Headers() As String)
        m_List.Clear()
        Dim l_Header As String
        For Each l_Header In a_Headers
            m_List.Columns.Add(l_Header, 150)
        Next
    End Sub

    Public Sub AddParameter(ByVal a_Name As String, ByVal a_Value As String, ByVal a_Unit As String)
        m_List.Items.Add(New ListViewItem(New String() {a_Name, a_Value, a_Unit}))
    End Sub

End Class
