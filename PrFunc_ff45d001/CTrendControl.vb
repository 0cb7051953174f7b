''' <summary>
''' Trend chart control. CTimeSignal's designer declares one (CTrendControl1) but never creates it.
''' </summary>
Friend Class CTrendControl
    Inherits System.Windows.Forms.UserControl
End Class
