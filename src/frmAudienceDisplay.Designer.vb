<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAudienceDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        pnlTicker = New Panel()
        lblTicker = New Label()
        picAudienceLyrics = New PictureBox()
        tmrTicker = New Timer(components)
        pnlTicker.SuspendLayout()
        CType(picAudienceLyrics, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlTicker
        ' 
        pnlTicker.Controls.Add(lblTicker)
        pnlTicker.Dock = DockStyle.Top
        pnlTicker.Location = New Point(0, 0)
        pnlTicker.Name = "pnlTicker"
        pnlTicker.Size = New Size(951, 55)
        pnlTicker.TabIndex = 0
        ' 
        ' lblTicker
        ' 
        lblTicker.AutoSize = True
        lblTicker.BackColor = Color.Black
        lblTicker.Font = New Font("Arial Narrow", 24F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblTicker.ForeColor = Color.White
        lblTicker.Location = New Point(0, 8)
        lblTicker.Name = "lblTicker"
        lblTicker.Size = New Size(365, 46)
        lblTicker.TabIndex = 0
        lblTicker.Text = "NEXT: Alex — Sample Song"
        ' 
        ' picAudienceLyrics
        ' 
        picAudienceLyrics.BackColor = Color.Black
        picAudienceLyrics.Dock = DockStyle.Fill
        picAudienceLyrics.Location = New Point(0, 55)
        picAudienceLyrics.Name = "picAudienceLyrics"
        picAudienceLyrics.Size = New Size(951, 512)
        picAudienceLyrics.SizeMode = PictureBoxSizeMode.Zoom
        picAudienceLyrics.TabIndex = 1
        picAudienceLyrics.TabStop = False
        ' 
        ' tmrTicker
        ' 
        tmrTicker.Interval = 20
        ' 
        ' frmAudienceDisplay
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1280, 720)
        Controls.Add(picAudienceLyrics)
        Controls.Add(pnlTicker)
        Name = "frmAudienceDisplay"
        Text = "frmAudienceDisplay"
        pnlTicker.ResumeLayout(False)
        pnlTicker.PerformLayout()
        CType(picAudienceLyrics, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents pnlTicker As Panel
    Friend WithEvents lblTicker As Label
    Friend WithEvents picAudienceLyrics As PictureBox
    Friend WithEvents tmrTicker As Timer
    Private Const TickerTimerInterval As Integer = 20

End Class
