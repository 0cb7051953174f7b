Partial Class CUpDownEmptySpectrum
    Inherits JALDETO.GUI.CJaldetoAuxPrivateGUIComm

    Friend WithEvents ctlSpectrumDisplay As CSpectrumDisplay
    Friend WithEvents btnCancel As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnDownload As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents btnUpload As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents HBT_1 As CFFBlockTransfer
    Friend WithEvents lblHeader As System.Windows.Forms.Label

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnDownload = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.btnUpload = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.HBT_1 = New CFFBlockTransfer()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnCancel = New JALDETO.GUI.Controls.CJaldetoButton()
        Me.ctlSpectrumDisplay = New CSpectrumDisplay()
        Me.SuspendLayout()
        '
        'btnDownload
        '
        Me.btnDownload.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnDownload.BackColor = System.Drawing.Color.FromArgb(CType(230, Byte), CType(241, Byte), CType(250, Byte))
        Me.btnDownload.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnDownload.Location = New System.Drawing.Point(184, 296)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.ParentBackColorWhite = False
        Me.btnDownload.Size = New System.Drawing.Size(160, 21)
        Me.btnDownload.StyleGuide = JALDETO.GUI.eStyleGuide.PushButtonSmall
        Me.btnDownload.TabIndex = 1
        Me.btnDownload.Text = "Download Spectrum"
        Me.btnDownload.TranslatorKey = ""
        '
        'btnUpload
        '
        Me.btnUpload.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnUpload.BackColor = System.Drawing.Color.FromArgb(CType(230, Byte), CType(241, Byte), CType(250, Byte))
        Me.btnUpload.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnUpload.Location = New System.Drawing.Point(8, 296)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.ParentBackColorWhite = False
        Me.btnUpload.Size = New System.Drawing.Size(160, 21)
        Me.btnUpload.StyleGuide = JALDETO.GUI.eStyleGuide.PushButtonSmall
        Me.btnUpload.TabIndex = 2
        Me.btnUpload.Text = "Upload Spectrum"
        Me.btnUpload.TranslatorKey = ""
        '
        'HBT_1
        '
        Me.HBT_1.BackColor = System.Drawing.Color.White
        Me.HBT_1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HBT_1.ForeColor = System.Drawing.Color.Black
        Me.HBT_1.Location = New System.Drawing.Point(24, 42)
        Me.HBT_1.Name = "HBT_1"
        Me.HBT_1.Size = New System.Drawing.Size(440, 46)
        Me.HBT_1.TabIndex = 4
        Me.HBT_1.TransferText = "Something in progress"
        Me.HBT_1.Visible = False
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right
        Me.lblHeader.BackColor = System.Drawing.Color.FromArgb(CType(203, Byte), CType(225, Byte), CType(241, Byte))
        Me.lblHeader.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(728, 32)
        Me.lblHeader.TabIndex = 13
        Me.lblHeader.Text = "lblHeader"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(203, Byte), CType(225, Byte), CType(241, Byte))
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 272)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(728, 72)
        Me.Label2.TabIndex = 15
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(230, Byte), CType(241, Byte), CType(250, Byte))
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCancel.Location = New System.Drawing.Point(360, 296)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.ParentBackColorWhite = False
        Me.btnCancel.Size = New System.Drawing.Size(112, 21)
        Me.btnCancel.StyleGuide = JALDETO.GUI.eStyleGuide.PushButtonSmall
        Me.btnCancel.TabIndex = 18
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TranslatorKey = ""
        '
        'ctlSpectrumDisplay
        '
        Me.ctlSpectrumDisplay.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right
        Me.ctlSpectrumDisplay.Location = New System.Drawing.Point(24, 96)
        Me.ctlSpectrumDisplay.Name = "ctlSpectrumDisplay"
        Me.ctlSpectrumDisplay.Size = New System.Drawing.Size(544, 168)
        Me.ctlSpectrumDisplay.TabIndex = 19
        '
        'CUpDownEmptySpectrum
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.ctlSpectrumDisplay)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.btnUpload)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.HBT_1)
        Me.Name = "CUpDownEmptySpectrum"
        Me.Size = New System.Drawing.Size(728, 344)
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
