<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSelectVenue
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
        lblVenueSearch = New Label()
        txtVenueSearch = New TextBox()
        grdVenues = New DataGridView()
        cmdUseSelectedVenue = New Button()
        cmdAddNewVenue = New Button()
        cmdCancel = New Button()
        lblTitle = New Label()
        CType(grdVenues, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblVenueSearch
        ' 
        lblVenueSearch.AutoSize = True
        lblVenueSearch.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblVenueSearch.Location = New Point(14, 76)
        lblVenueSearch.Name = "lblVenueSearch"
        lblVenueSearch.Size = New Size(129, 27)
        lblVenueSearch.TabIndex = 0
        lblVenueSearch.Text = "Search venue:"
        ' 
        ' txtVenueSearch
        ' 
        txtVenueSearch.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        txtVenueSearch.Location = New Point(149, 73)
        txtVenueSearch.Name = "txtVenueSearch"
        txtVenueSearch.Size = New Size(553, 34)
        txtVenueSearch.TabIndex = 1
        ' 
        ' grdVenues
        ' 
        grdVenues.AllowUserToAddRows = False
        grdVenues.AllowUserToDeleteRows = False
        grdVenues.AllowUserToResizeRows = False
        grdVenues.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdVenues.BackgroundColor = Color.White
        grdVenues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdVenues.Location = New Point(149, 122)
        grdVenues.MultiSelect = False
        grdVenues.Name = "grdVenues"
        grdVenues.ReadOnly = True
        grdVenues.RowHeadersVisible = False
        grdVenues.RowHeadersWidth = 51
        grdVenues.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdVenues.Size = New Size(553, 188)
        grdVenues.TabIndex = 2
        ' 
        ' cmdUseSelectedVenue
        ' 
        cmdUseSelectedVenue.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmdUseSelectedVenue.Location = New Point(149, 341)
        cmdUseSelectedVenue.Name = "cmdUseSelectedVenue"
        cmdUseSelectedVenue.Size = New Size(146, 96)
        cmdUseSelectedVenue.TabIndex = 3
        cmdUseSelectedVenue.Text = "Use Selected Venue"
        cmdUseSelectedVenue.UseVisualStyleBackColor = True
        ' 
        ' cmdAddNewVenue
        ' 
        cmdAddNewVenue.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmdAddNewVenue.Location = New Point(358, 341)
        cmdAddNewVenue.Name = "cmdAddNewVenue"
        cmdAddNewVenue.Size = New Size(146, 96)
        cmdAddNewVenue.TabIndex = 4
        cmdAddNewVenue.Text = "Add New Venue"
        cmdAddNewVenue.UseVisualStyleBackColor = True
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmdCancel.Location = New Point(556, 341)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(146, 96)
        cmdCancel.TabIndex = 5
        cmdCancel.Text = "Cancel"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' lblTitle
        ' 
        lblTitle.Font = New Font("Arial Narrow", 28.2F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblTitle.ImageAlign = ContentAlignment.TopCenter
        lblTitle.Location = New Point(0, 9)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(799, 58)
        lblTitle.TabIndex = 6
        lblTitle.Text = "Venue Selection"
        lblTitle.TextAlign = ContentAlignment.TopCenter
        ' 
        ' frmSelectVenue
        ' 
        AcceptButton = cmdUseSelectedVenue
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = cmdCancel
        ClientSize = New Size(800, 450)
        Controls.Add(lblTitle)
        Controls.Add(cmdCancel)
        Controls.Add(cmdAddNewVenue)
        Controls.Add(cmdUseSelectedVenue)
        Controls.Add(grdVenues)
        Controls.Add(txtVenueSearch)
        Controls.Add(lblVenueSearch)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmSelectVenue"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Venue Selection"
        CType(grdVenues, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblVenueSearch As Label
    Friend WithEvents txtVenueSearch As TextBox
    Friend WithEvents grdVenues As DataGridView
    Friend WithEvents cmdUseSelectedVenue As Button
    Friend WithEvents cmdAddNewVenue As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents lblTitle As Label

End Class
