<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSingerRepertoire
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0F, 20.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Name = "frmSingerRepertoire"
        Me.Text = "frmSingerRepertoire"
        Me.ResumeLayout(False)
    End Sub

    Private txtSingerSearch As TextBox
    Private txtSongbookSearch As TextBox
    Private txtRepertoireFilter As TextBox
    Private lblSingerNameTitle As Label
    Private lblCurrentQueueDetails As Label
    Private grdSingers As DataGridView
    Private singerNotes As SingerNotesEditor
    Private ReadOnly layoutPreview As Boolean
    Private grdSongbook As DataGridView
    Private grdRepertoire As DataGridView
    Private grdSingerQueueSongs As DataGridView
    Private tabSongSource As TabControl
    Private tabSingerQueuePage As TabPage
    Private chkKeepSingerInQueue As CheckBox
    Private lblSelectedSinger As Label
    Private lblSingerCount As Label
    Private lblSongbookCount As Label
    Private lblRepertoireCount As Label
    Private lblSingerQueueSongCount As Label
    Private lblQueueActionStatus As Label
    Private lblStartingAudioKeyValue As Label
    Private lblStartingAudioTempoValue As Label
    Private cmdClose As Button
    Private cmdAddToQueue As Button
    Private cmdAddNewSinger As Button
    Private cmdClearSongSelection As Button
    Private cmdRandomSongSelection As Button
    Private cmdRandomRepertoireSongSelection As Button
    Private cmdStartingAudioKeyDown As Button
    Private cmdStartingAudioKeyReset As Button
    Private cmdStartingAudioKeyUp As Button
    Private cmdStartingAudioTempoDown As Button
    Private cmdStartingAudioTempoReset As Button
    Private cmdStartingAudioTempoUp As Button
    Private cmdSingerQueueSongUp As Button
    Private cmdSingerQueueSongDown As Button
    Private cmdSingerQueueSongRemove As Button
End Class
