' Builds the right-hand side of the fill music tab: a library browser (filter box, track grid,
' add-to-queue button) stacked above a fixed-height strip for choosing and managing saved fill
' playlists. BuildFillMusicPlaylistRightPanel calls the two panel builders and stacks what they
' return. Each builder stores its controls in form fields, so other members of the form can reach
' them after layout. The Configure methods clear and rebuild the column sets of three grids whose
' columns bind to item properties by name, and each ends by passing its grid to the shared style
' helper. Every button sized through PrepareFillMusicPlaylistButton starts out disabled.
Partial Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns a one-column, two-row table holding the library panel on top and the saved playlists
    ''' panel below; the 4-pixel left margin separates it from whatever sits to its left.
    ''' </summary>
    Private Function BuildFillMusicPlaylistRightPanel() As Control

        Dim RightPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(4, 0, 0, 0)
        }

        ' The saved playlists row is pinned at 116 pixels, and the library row takes all remaining
        ' height, so resizing the form only grows or shrinks the track grid.
        RightPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        RightPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))

        ' Both builders assign form fields as a side effect, so they must run before any code that
        ' touches those fields.
        Dim FolderTracksPanel As Control = BuildFillMusicFolderTracksPanel()
        Dim SavedPlaylistsPanel As Control = BuildFillMusicSavedPlaylistsPanel()

        RightPanel.Controls.Add(FolderTracksPanel, 0, 0)
        RightPanel.Controls.Add(SavedPlaylistsPanel, 0, 1)

        Return RightPanel

    End Function

    ''' <summary>
    ''' Lays out a three-row table inside a group box: a 32-pixel filter row, a track grid taking
    ''' the leftover height, and a 38-pixel button row.
    ''' </summary>
    Private Function BuildFillMusicFolderTracksPanel() As Control

        grpFillMusicFolderTracks = New GroupBox With {
            .Text = "Fill Music Library",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 6, 4, 4),
            .Margin = New Padding(0, 0, 0, 3)
        }

        Dim TracksLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        TracksLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        TracksLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        TracksLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))

        ' Creates the filter text box in the top row; the placeholder line stays commented out, so
        ' the box is empty with no hint text.
        txtFillMusicFolderTrackFilter = New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Regular),
            .Margin = New Padding(0, 1, 0, 3)
        }
        ' Mono's TextBox has no PlaceholderText (a .NET Core 3 addition), so the box shows no hint.
        ' txtFillMusicFolderTrackFilter.PlaceholderText = "Search/filter fill music library"

        grdFillMusicFolderTracks = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .BackgroundColor = Color.White,
            .RowTemplate = New DataGridViewRow With {
                .Height = 30
            }
        }

        ' Must run after the grid above is created, because it clears and adds columns on
        ' grdFillMusicFolderTracks; with AutoGenerateColumns off, only the columns added there
        ' appear.
        ConfigureFillMusicFolderTracksGrid()

        Dim FolderButtonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 2, 0, 0),
            .Margin = New Padding(0)
        }

        cmdFillMusicAddToPlaylist = New Button With {
            .Text = "← Add to Queue"
        }
        ' PrepareFillMusicPlaylistButton sets the height to 38 and disables the button, so the
        ' height assigned on the next line overrides that 38, while the button stays disabled.
        PrepareFillMusicPlaylistButton(cmdFillMusicAddToPlaylist, FillMusicFolderSongsAddButtonWidth)
        cmdFillMusicAddToPlaylist.Height = FillMusicFolderSongsAddButtonHeight

        FolderButtonsPanel.Controls.Add(cmdFillMusicAddToPlaylist)

        ' The label is created hidden, and no code here adds it to TracksLayout.
        lblFillMusicFolderTrackStatus = New Label With {
            .Visible = False,
            .Text = "Songs will be loaded from the Fill Music Library."
        }

        ' Cell positions match the row styles above: row 0 is the 32-pixel filter, row 1 the
        ' stretching grid, row 2 the 38-pixel buttons.
        TracksLayout.Controls.Add(txtFillMusicFolderTrackFilter, 0, 0)
        TracksLayout.Controls.Add(grdFillMusicFolderTracks, 0, 1)
        TracksLayout.Controls.Add(FolderButtonsPanel, 0, 2)
        grpFillMusicFolderTracks.Controls.Add(TracksLayout)

        Return grpFillMusicFolderTracks

    End Function

    ''' <summary>
    ''' Builds the lower group box: a label and combo box for choosing a playlist, a row of
    ''' Load/New/Rename/Delete buttons, and a hidden status label in the stretching third row.
    ''' </summary>
    Private Function BuildFillMusicSavedPlaylistsPanel() As Control

        ' The title text starts in its no-selection form.
        grpFillMusicSavedPlaylists = New GroupBox With {
            .Text = "Saved Fill Playlists — None selected",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6),
            .Margin = New Padding(0, 4, 0, 0)
        }

        Dim SavedPanelLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The first two rows have fixed heights taken from form constants; the third row absorbs
        ' any extra height.
        SavedPanelLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, FillMusicSavedPlaylistsSelectorRowHeight))
        SavedPanelLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, FillMusicSavedPlaylistsButtonRowHeight))
        SavedPanelLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim FillPlaylistPickerPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The label column width comes from a constant, and the combo box fills the rest of the
        ' row.
        FillPlaylistPickerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, FillMusicSavedPlaylistsLabelWidth))
        FillPlaylistPickerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        FillPlaylistPickerPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim SelectPlaylistLabel As New Label With {
            .Text = "Playlist:",
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' DropDownList lets the user pick only existing items; autocomplete suggests from those
        ' same list items as the user types.
        cboFillMusicSavedPlaylists = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoCompleteSource = AutoCompleteSource.ListItems,
            .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
            .Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 4)
        }

        FillPlaylistPickerPanel.Controls.Add(SelectPlaylistLabel, 0, 0)
        FillPlaylistPickerPanel.Controls.Add(cboFillMusicSavedPlaylists, 1, 0)

        Dim FillPlaylistButtonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        cmdFillMusicLoadPlaylist = New Button With {
            .Text = "Load"
        }
        cmdFillMusicNewPlaylist = New Button With {
            .Text = "New"
        }
        cmdFillMusicRenamePlaylist = New Button With {
            .Text = "Rename"
        }
        cmdFillMusicDeletePlaylist = New Button With {
            .Text = "Delete"
        }

        ' These widths are only starting values; the FontChanged handlers added below can widen
        ' the buttons but never make them narrower.
        PrepareFillMusicPlaylistButton(cmdFillMusicLoadPlaylist, 72)
        PrepareFillMusicPlaylistButton(cmdFillMusicNewPlaylist, 72)
        PrepareFillMusicPlaylistButton(cmdFillMusicRenamePlaylist, 112)
        PrepareFillMusicPlaylistButton(cmdFillMusicDeletePlaylist, 78)

        ' Each button is set to 32 pixels high after PrepareFillMusicPlaylistButton has set it to
        ' 38, so 32 is the height that holds.
        cmdFillMusicLoadPlaylist.Height = 32
        cmdFillMusicNewPlaylist.Height = 32
        cmdFillMusicRenamePlaylist.Height = 32
        cmdFillMusicDeletePlaylist.Height = 32

        ' Attaches the same widening handler to all four playlist buttons.
        For Each ButtonControl As Button In New Button() {cmdFillMusicLoadPlaylist, cmdFillMusicNewPlaylist, cmdFillMusicRenamePlaylist, cmdFillMusicDeletePlaylist}

            ' Reacts to later font changes on the button, for example from theming, after the
            ' initial font has been set by PrepareFillMusicPlaylistButton.
            AddHandler ButtonControl.FontChanged,
                Sub(sender, args)

                    Dim FillPlaylistButton As Button = DirectCast(sender, Button)

                    ' Width becomes the larger of the current width and the text width plus 24
                    ' pixels of room. Example: if "Delete" measures 62 in the new font, 62+24=86
                    ' exceeds 78, so the width becomes 86. For "Rename" at 112, a text width of 70
                    ' gives 94, so it stays 112.
                    FillPlaylistButton.Width = Math.Max(
                        FillPlaylistButton.Width,
                        System.Windows.Forms.TextRenderer.MeasureText(FillPlaylistButton.Text, FillPlaylistButton.Font).Width + 24)

                End Sub

        Next

        ' Added left to right without wrapping, so the buttons appear in this order, each with the
        ' 8-pixel right margin from PrepareFillMusicPlaylistButton.
        FillPlaylistButtonsPanel.Controls.Add(cmdFillMusicLoadPlaylist)
        FillPlaylistButtonsPanel.Controls.Add(cmdFillMusicNewPlaylist)
        FillPlaylistButtonsPanel.Controls.Add(cmdFillMusicRenamePlaylist)
        FillPlaylistButtonsPanel.Controls.Add(cmdFillMusicDeletePlaylist)

        ' Created hidden; it sits in the stretching third row, so the row keeps its space even
        ' while the label is not shown.
        lblFillMusicSavedPlaylistStatus = New Label With {
            .Visible = False,
            .Text = "No saved fill playlist selected."
        }

        SavedPanelLayout.Controls.Add(FillPlaylistPickerPanel, 0, 0)
        SavedPanelLayout.Controls.Add(FillPlaylistButtonsPanel, 0, 1)
        SavedPanelLayout.Controls.Add(lblFillMusicSavedPlaylistStatus, 0, 2)
        grpFillMusicSavedPlaylists.Controls.Add(SavedPanelLayout)

        Return grpFillMusicSavedPlaylists

    End Function

    ''' <summary>
    ''' Sets up a button to fill its table cell with 4-pixel side gaps, centred text and a fixed
    ''' size, since AutoSize is turned off.
    ''' </summary>
    Private Sub PrepareFillMusicPlaylistTableButton(ByVal ButtonControl As Button)
        ButtonControl.Dock = DockStyle.Fill
        ButtonControl.Height = 40
        ButtonControl.Margin = New Padding(4, 0, 4, 0)
        ButtonControl.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
    End Sub

    ''' <summary>
    ''' Rebuilds the columns of grdFillMusicCurrentPlaylist, which must already exist. Because the
    ''' method clears its columns first, calling it again leaves no duplicates.
    ''' </summary>
    Private Sub ConfigureFillMusicCurrentPlaylistGrid()

        ' Clearing first discards any earlier or designer columns, so the five added below are the
        ' complete set.
        grdFillMusicCurrentPlaylist.Columns.Clear()
        grdFillMusicCurrentPlaylist.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdFillMusicCurrentPlaylist.ColumnHeadersHeight = 38
        grdFillMusicCurrentPlaylist.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdFillMusicCurrentPlaylist.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdFillMusicCurrentPlaylist.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        ' The grid font and the bold header font are set separately, so the header style does not
        ' just take on the grid font.
        grdFillMusicCurrentPlaylist.Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Regular)
        grdFillMusicCurrentPlaylist.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Bold)

        ' Each DataPropertyName must match a property name on the bound items. A name that matches
        ' nothing leaves that column blank and raises no error.
        Dim SortOrderColumn As New DataGridViewTextBoxColumn With {
            .Name = "SortOrder",
            .HeaderText = "#",
            .DataPropertyName = "SortOrder",
            .Width = 45
        }

        Dim DurationColumn As New DataGridViewTextBoxColumn With {
            .Name = "DurationDisplay",
            .HeaderText = "Time",
            .DataPropertyName = "DurationDisplay",
            .Width = 70,
            .DefaultCellStyle = New DataGridViewCellStyle With {
                .Alignment = DataGridViewContentAlignment.MiddleRight
            }
        }

        Dim ArtistColumn As New DataGridViewTextBoxColumn With {
            .Name = "Artist",
            .HeaderText = "Artist",
            .DataPropertyName = "Artist",
            .Width = 170
        }

        ' Title takes whatever width is left after the fixed columns (45+70+170+190=475 pixels)
        ' and never shrinks below 220, so the columns need at least 695 pixels before the grid
        ' scrolls sideways.
        Dim TitleColumn As New DataGridViewTextBoxColumn With {
            .Name = "Title",
            .HeaderText = "Title",
            .DataPropertyName = "Title",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 220
        }

        Dim FileNameColumn As New DataGridViewTextBoxColumn With {
            .Name = "FileName",
            .HeaderText = "File",
            .DataPropertyName = "FileName",
            .Width = 190
        }

        ' Columns are added in display order: position, time, artist, title, file.
        grdFillMusicCurrentPlaylist.Columns.Add(SortOrderColumn)
        grdFillMusicCurrentPlaylist.Columns.Add(DurationColumn)
        grdFillMusicCurrentPlaylist.Columns.Add(ArtistColumn)
        grdFillMusicCurrentPlaylist.Columns.Add(TitleColumn)
        grdFillMusicCurrentPlaylist.Columns.Add(FileNameColumn)
        ' Styling is applied after the columns exist, so it covers the newly added columns.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicCurrentPlaylist, KaraPlayerThemeArea.Management)

    End Sub

    ''' <summary>
    ''' Same layout as the current playlist grid but without the "#" position column: fixed columns
    ''' total 70+170+190=430 pixels, plus at least 220 for Title.
    ''' </summary>
    Private Sub ConfigureFillMusicFolderTracksGrid()

        grdFillMusicFolderTracks.Columns.Clear()
        grdFillMusicFolderTracks.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdFillMusicFolderTracks.ColumnHeadersHeight = 38
        grdFillMusicFolderTracks.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdFillMusicFolderTracks.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdFillMusicFolderTracks.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdFillMusicFolderTracks.Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Regular)
        grdFillMusicFolderTracks.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Arial Narrow", 11.5F, FontStyle.Bold)

        Dim DurationColumn As New DataGridViewTextBoxColumn With {
            .Name = "DurationDisplay",
            .HeaderText = "Time",
            .DataPropertyName = "DurationDisplay",
            .Width = 70,
            .DefaultCellStyle = New DataGridViewCellStyle With {
                .Alignment = DataGridViewContentAlignment.MiddleRight
            }
        }

        Dim ArtistColumn As New DataGridViewTextBoxColumn With {
            .Name = "Artist",
            .HeaderText = "Artist",
            .DataPropertyName = "Artist",
            .Width = 170
        }

        Dim TitleColumn As New DataGridViewTextBoxColumn With {
            .Name = "Title",
            .HeaderText = "Title",
            .DataPropertyName = "Title",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 220
        }

        Dim FileNameColumn As New DataGridViewTextBoxColumn With {
            .Name = "FileName",
            .HeaderText = "File",
            .DataPropertyName = "FileName",
            .Width = 190
        }

        ' The Time column comes first here, because this grid has no position column.
        grdFillMusicFolderTracks.Columns.Add(DurationColumn)
        grdFillMusicFolderTracks.Columns.Add(ArtistColumn)
        grdFillMusicFolderTracks.Columns.Add(TitleColumn)
        grdFillMusicFolderTracks.Columns.Add(FileNameColumn)
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicFolderTracks, KaraPlayerThemeArea.Management)

    End Sub

    ''' <summary>
    ''' Rebuilds grdFillMusicSavedPlaylists, which must already exist, using a smaller 10.5-point
    ''' font, 28-pixel headers and 24-pixel rows.
    ''' </summary>
    Private Sub ConfigureFillMusicSavedPlaylistsGrid()

        grdFillMusicSavedPlaylists.Columns.Clear()
        grdFillMusicSavedPlaylists.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdFillMusicSavedPlaylists.ColumnHeadersHeight = 28
        grdFillMusicSavedPlaylists.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdFillMusicSavedPlaylists.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdFillMusicSavedPlaylists.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        ' RowTemplate height applies only to rows created after this line.
        grdFillMusicSavedPlaylists.RowTemplate.Height = 24
        grdFillMusicSavedPlaylists.Font = New System.Drawing.Font("Arial Narrow", 10.5F, FontStyle.Regular)
        grdFillMusicSavedPlaylists.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Arial Narrow", 10.5F, FontStyle.Bold)

        ' The ID column is hidden yet still bound, so a selected row can yield its playlist ID
        ' without showing it to the user.
        Dim PlaylistIDColumn As New DataGridViewTextBoxColumn With {
            .Name = "FillMusicPlaylistID",
            .DataPropertyName = "FillMusicPlaylistID",
            .Visible = False
        }

        Dim PlaylistNameColumn As New DataGridViewTextBoxColumn With {
            .Name = "PlaylistName",
            .HeaderText = "Playlist",
            .DataPropertyName = "PlaylistName",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 120
        }

        Dim TrackCountColumn As New DataGridViewTextBoxColumn With {
            .Name = "TrackCount",
            .HeaderText = "Tracks",
            .DataPropertyName = "TrackCount",
            .Width = 60
        }

        ' Adding the hidden ID column first keeps it at index 0; the visible Playlist and Tracks
        ' columns follow it.
        grdFillMusicSavedPlaylists.Columns.Add(PlaylistIDColumn)
        grdFillMusicSavedPlaylists.Columns.Add(PlaylistNameColumn)
        grdFillMusicSavedPlaylists.Columns.Add(TrackCountColumn)
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicSavedPlaylists, KaraPlayerThemeArea.Management)

    End Sub

    ''' <summary>
    ''' Applies the shared width, 38-pixel height, 8-pixel right gap and font to a button. It turns
    ''' AutoSize off so that text length cannot change the size.
    ''' </summary>
    Private Sub PrepareFillMusicPlaylistButton(ByVal ButtonControl As Button, ByVal ButtonWidth As Integer)
        ButtonControl.Width = ButtonWidth
        ButtonControl.Height = 38
        ButtonControl.Margin = New Padding(0, 0, 8, 0)
        ButtonControl.Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
        ' Every button that passes through here starts disabled, including the add-to-queue button
        ' and all four playlist buttons.
        ButtonControl.Enabled = False
    End Sub

End Class
