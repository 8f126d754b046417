' Builds the presenter's singer queue grid, keeps it in step with the current show's queue, and
' works out track durations for the queue heading. RefreshSingerQueue loads the show's queue
' entries and splits them into active and held lists. It may ask for a song-less placeholder at
' the top to be moved and run a further refresh. Otherwise it binds active entries, one separator
' row and the held entries, then updates the heading, buttons, audience display and ticker.
' Refresh requests that arrive while one is running are folded into pending fields and run once
' afterwards through BeginInvoke. Durations flow from TryGetQueueEntryDurationSeconds through a
' cache in TryGetCachedMediaDurationSeconds to the file read in TryReadMediaDurationSeconds.
Imports System.IO
Imports NAudio.Wave
Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the duration, in whole seconds, of the first usable local file for the entry's
    ''' track. It returns False with DurationSeconds at 0 when the entry has no positive TrackID,
    ''' the library folder box is absent, blank or points at a folder that does not exist, the track
    ''' has no locations, or no location yields a duration. Exceptions from the location lookup also
    ''' end as False.
    ''' </summary>
    Private Function TryGetQueueEntryDurationSeconds(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary, ByRef DurationSeconds As Integer) As Boolean
        ' Set before any check, so every False path leaves the out value at 0.
        DurationSeconds = 0

        If QueueEntry Is Nothing OrElse QueueEntry.TrackID <= 0 Then
            Return False
        End If

        If txtLibraryFolder Is Nothing Then
            Return False
        End If

        Dim LibraryFolder As String = txtLibraryFolder.Text.Trim()
        If String.IsNullOrWhiteSpace(LibraryFolder) OrElse Not Directory.Exists(LibraryFolder) Then
            Return False
        End If

        Try
            ' Locations are tried in the order returned, and the first one that produces a
            ' duration wins.
            Dim AvailableLocations As System.Collections.Generic.List(Of DatabaseHelper.AvailableTrackLocation) = DatabaseHelper.GetAvailableTrackLocations(QueueEntry.TrackID)
            If AvailableLocations Is Nothing OrElse AvailableLocations.Count = 0 Then
                Return False
            End If

            For AvailableLocationIndex As Integer = 0 To AvailableLocations.Count - 1
                Dim AvailableLocation As DatabaseHelper.AvailableTrackLocation = AvailableLocations(AvailableLocationIndex)
                ' Null locations and zip media types are skipped, so only files that can be opened
                ' in place are measured.
                If AvailableLocation Is Nothing OrElse IsZipMediaType(AvailableLocation.MediaType) Then
                    Continue For
                End If

                ' The media file is taken from RelativeMp3Path for every non-zip type, MP4
                ' included, and it must exist on disk.
                Dim MediaPath As String = Path.Combine(LibraryFolder, AvailableLocation.RelativeMp3Path)
                If Not File.Exists(MediaPath) Then
                    Continue For
                End If

                ' For types other than MP4 the companion CDG file must also exist. A location with
                ' an audio file but no CDG file is skipped, even though the audio file could be
                ' measured.
                If Not IsMp4MediaType(AvailableLocation.MediaType) _
                    AndAlso Not File.Exists(Path.Combine(LibraryFolder, AvailableLocation.RelativeCdgPath)) Then
                    Continue For
                End If

                ' A failed read moves on to the next location rather than ending the search.
                If TryGetCachedMediaDurationSeconds(MediaPath, AvailableLocation.MediaType, DurationSeconds) Then
                    Return True
                End If
            Next
        Catch
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Wraps TryReadMediaDurationSeconds with the QueueTrackDurationSecondsCache. The key joins the
    ''' full path, the byte length and the UTC last-write ticks with "|". A file edited or replaced
    ''' at the same path therefore gets a new key and is read again, while its old entry stays in
    ''' the cache. Any exception returns False with the out value at 0.
    ''' </summary>
    Private Function TryGetCachedMediaDurationSeconds(ByVal MediaPath As String, ByVal MediaType As String, ByRef DurationSeconds As Integer) As Boolean
        DurationSeconds = 0

        If String.IsNullOrWhiteSpace(MediaPath) OrElse Not File.Exists(MediaPath) Then
            Return False
        End If

        Try
            Dim MediaFileInfo = New FileInfo(MediaPath)
            Dim CacheKey As String = MediaFileInfo.FullName & "|" & MediaFileInfo.Length.ToString() & "|" & MediaFileInfo.LastWriteTimeUtc.Ticks.ToString()

            ' A hit counts as success only when the stored value is positive. This method only
            ' stores values of 1 or more, because a successful read never yields less.
            If QueueTrackDurationSecondsCache.TryGetValue(CacheKey, DurationSeconds) Then
                Return DurationSeconds > 0
            End If

            ' Failed reads are not cached, so a file that cannot be read is opened again on every
            ' call.
            If Not TryReadMediaDurationSeconds(MediaPath, MediaType, DurationSeconds) Then
                Return False
            End If

            QueueTrackDurationSecondsCache(CacheKey) = DurationSeconds
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the file with NAudio only to read its total length. MP4 media types and the .mp4,
    ''' .m4v, .mov and .wmv extensions use MediaFoundationReader, and everything else uses
    ''' AudioFileReader. Both readers are disposed by Using even when reading TotalTime throws, and
    ''' any exception returns False.
    ''' </summary>
    Private Function TryReadMediaDurationSeconds(ByVal MediaPath As String, ByVal MediaType As String, ByRef DurationSeconds As Integer) As Boolean
        DurationSeconds = 0

        If String.IsNullOrWhiteSpace(MediaPath) OrElse Not File.Exists(MediaPath) Then
            Return False
        End If

        Try
            Dim MediaDuration As TimeSpan = TimeSpan.Zero
            ' GetExtension keeps the leading dot, which is why the comparisons below include it.
            ' The comparisons ignore case, so ".MOV" also takes the video path.
            Dim Extension As String = Path.GetExtension(MediaPath).Trim()

            If IsMp4MediaType(MediaType) OrElse
               String.Equals(Extension, ".mp4", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(Extension, ".m4v", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(Extension, ".mov", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(Extension, ".wmv", StringComparison.OrdinalIgnoreCase) Then

                Using MediaReader As New MediaFoundationReader(MediaPath)
                    MediaDuration = MediaReader.TotalTime
                End Using
            Else
                Using AudioReader As New AudioFileReader(MediaPath)
                    MediaDuration = AudioReader.TotalTime
                End Using
            End If

            ' A zero or negative length counts as a failure, so a success never reports 0 seconds.
            If MediaDuration.TotalSeconds <= 0 Then
                Return False
            End If

            ' CInt rounds to the nearest whole number, with halves going to the even neighbour:
            ' 185.5 s gives 186 and 184.5 s gives 184. Math.Max lifts very short files, so 0.4 s
            ' rounds to 0 and is reported as 1.
            DurationSeconds = Math.Max(1, CInt(MediaDuration.TotalSeconds))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Formats a total for the queue heading and returns "" for zero or less. From one hour up it
    ''' shows whole hours and two-digit minutes and drops the seconds: 3725 s gives "1h 02m". Below
    ''' an hour it shows minutes and two-digit seconds: 125 s gives "2m 05s". TotalHours is used, so
    ''' days roll into hours and 90000 s gives "25h 00m".
    ''' </summary>
    Private Function FormatQueueTotalDurationForHeading(ByVal TotalDurationSeconds As Integer) As String
        If TotalDurationSeconds <= 0 Then
            Return ""
        End If

        Dim Duration As TimeSpan = TimeSpan.FromSeconds(TotalDurationSeconds)

        If Duration.TotalHours >= 1 Then
            Return CInt(Math.Floor(Duration.TotalHours)).ToString() & "h " & Duration.Minutes.ToString("00") & "m"
        End If

        Return CInt(Math.Floor(Duration.TotalMinutes)).ToString() & "m " & Duration.Seconds.ToString("00") & "s"
    End Function

    ''' <summary>
    ''' Rebuilds every column from scratch, and clearing them first keeps repeated calls from adding
    ''' duplicates. The grid is read-only, selects one full row at a time, accepts drops and draws
    ''' its headers with the styles set below rather than visual styles.
    ''' </summary>
    Private Sub ConfigureSingerQueueGrid()

        grdSingerQueue.Columns.Clear()
        grdSingerQueue.AutoGenerateColumns = False

        grdSingerQueue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdSingerQueue.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdSingerQueue.MultiSelect = False
        grdSingerQueue.ReadOnly = True
        grdSingerQueue.AllowUserToAddRows = False
        grdSingerQueue.AllowUserToDeleteRows = False
        grdSingerQueue.AllowUserToResizeRows = False
        grdSingerQueue.AllowUserToResizeColumns = True
        grdSingerQueue.RowHeadersVisible = False
        grdSingerQueue.AllowDrop = True
        grdSingerQueue.EnableHeadersVisualStyles = False

        grdSingerQueue.Font = New System.Drawing.Font("Arial Narrow", 11.0!, System.Drawing.FontStyle.Regular)
        grdSingerQueue.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Arial Narrow", 11.5!, System.Drawing.FontStyle.Bold)
        grdSingerQueue.DefaultCellStyle.Font = New System.Drawing.Font("Arial Narrow", 11.0!, System.Drawing.FontStyle.Regular)

        grdSingerQueue.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSingerQueue.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        ' Row height and several widths come from the form's LiveSingerQueue values. The same
        ' baselines are passed again in ApplySimpleLiveSingerQueueGridScaling, so a change must be
        ' made in both places.
        grdSingerQueue.RowTemplate.Height = LiveSingerQueueGridRowHeight
        grdSingerQueue.ColumnHeadersHeight = 30
        grdSingerQueue.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingerQueue.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)
        grdSingerQueue.ColumnHeadersDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)

        grdSingerQueue.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.SystemColors.Control
        grdSingerQueue.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.SystemColors.ControlText
        grdSingerQueue.ColumnHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.SystemColors.Control
        grdSingerQueue.ColumnHeadersDefaultCellStyle.SelectionForeColor = System.Drawing.SystemColors.ControlText

        ' The hidden column keeps each row's QueueEntryID in the grid through data binding. It is
        ' pinned at 2 px and cannot be resized.
        Dim QueueEntryIDColumn As New DataGridViewTextBoxColumn With {
            .Name = "QueueEntryID",
            .DataPropertyName = "QueueEntryID",
            .Visible = False,
            .MinimumWidth = 2,
            .Width = 2,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.False
        }

        ' Shows the SingerForPresenter property of the bound entry under the "Singer" header.
        Dim SingerColumn As New DataGridViewTextBoxColumn With {
            .Name = "Singer",
            .HeaderText = "Singer",
            .DataPropertyName = "SingerForPresenter",
            .Width = LiveSingerQueueSingerColumnWidth,
            .MinimumWidth = LiveSingerQueueSingerColumnMinimumWidth,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        Dim SongColumn As New DataGridViewTextBoxColumn With {
            .Name = "Song",
            .HeaderText = "Song",
            .DataPropertyName = "Song",
            .Width = LiveSingerQueueSongColumnWidth,
            .MinimumWidth = 150,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        Dim ArtistColumn As New DataGridViewTextBoxColumn With {
            .Name = "Artist",
            .HeaderText = "Artist",
            .DataPropertyName = "Artist",
            .Width = LiveSingerQueueArtistColumnWidth,
            .MinimumWidth = 200,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        Dim MediaTypeColumn As New DataGridViewTextBoxColumn With {
            .Name = "MediaTypeForPresenter",
            .HeaderText = "Type",
            .DataPropertyName = "MediaTypeForPresenter",
            .Width = LiveSingerQueueMediaTypeColumnWidth,
            .MinimumWidth = 55,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        Dim DiscCodeColumn As New DataGridViewTextBoxColumn With {
            .Name = "DiscCode",
            .HeaderText = "Disc",
            .DataPropertyName = "DiscCode",
            .Width = 120,
            .MinimumWidth = LiveSingerQueueDiscCodeColumnMinimumWidth,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        Dim AudioColumn As New DataGridViewTextBoxColumn With {
            .Name = "Audio",
            .HeaderText = "Audio",
            .DataPropertyName = "Audio",
            .Width = 200,
            .MinimumWidth = 110,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        ' The order of the Add calls sets the on-screen order, so Disc appears before Type,
        ' although the two columns are declared the other way round.
        grdSingerQueue.Columns.Add(QueueEntryIDColumn)
        grdSingerQueue.Columns.Add(SingerColumn)
        grdSingerQueue.Columns.Add(SongColumn)
        grdSingerQueue.Columns.Add(ArtistColumn)
        grdSingerQueue.Columns.Add(DiscCodeColumn)
        grdSingerQueue.Columns.Add(MediaTypeColumn)
        grdSingerQueue.Columns.Add(AudioColumn)

        ' Styling runs after the columns exist. The grid is then bound to Nothing, and scaling
        ' runs last, so its scaled widths replace the unscaled ones set above.
        Call KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdSingerQueue, KaraPlayerThemeArea.Management)
        Call SetSingerQueueGridDataSourceSafely(Nothing)
        Call ApplySimpleLiveSingerQueueGridScaling()
    End Sub

    ''' <summary>
    ''' Re-applies the grid layout and does nothing once the grid is gone. Fonts and row height are
    ''' scaled first. Each visible column then gets its scaled baseline width, and
    ''' FitSingerQueueColumnsToActualGridWidth adjusts the result to the grid's real width.
    ''' </summary>
    Private Sub ApplySimpleLiveSingerQueueGridScaling()

        If grdSingerQueue Is Nothing OrElse grdSingerQueue.IsDisposed Then
            Exit Sub
        End If

        If grpSingerQueue IsNot Nothing AndAlso Not grpSingerQueue.IsDisposed Then
            ' Leaves a 10 px top margin inside the group box above the docked grid.
            grpSingerQueue.Padding = New Padding(0, 10, 0, 0)
        End If

        grdSingerQueue.Dock = DockStyle.Fill
        grdSingerQueue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        Call ApplySingerQueueGridFontAndRowScaling()

        ' The hidden ID column is reset here and kept out of scaling, so it stays at 2 px and
        ' hidden.
        If grdSingerQueue.Columns.Contains("QueueEntryID") Then
            With grdSingerQueue.Columns("QueueEntryID")
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                .MinimumWidth = 2
                .Width = 2
                .Visible = False
            End With
        End If

        ' These baselines repeat the widths and minimums used in ConfigureSingerQueueGrid.
        Call ApplySingerQueueGridColumnScaling("Singer", LiveSingerQueueSingerColumnWidth, LiveSingerQueueSingerColumnMinimumWidth)
        Call ApplySingerQueueGridColumnScaling("Song", LiveSingerQueueSongColumnWidth, 150)
        Call ApplySingerQueueGridColumnScaling("Artist", LiveSingerQueueArtistColumnWidth, 200)
        Call ApplySingerQueueGridColumnScaling("DiscCode", 120, LiveSingerQueueDiscCodeColumnMinimumWidth)
        Call ApplySingerQueueGridColumnScaling("MediaTypeForPresenter", LiveSingerQueueMediaTypeColumnWidth, 55)
        Call ApplySingerQueueGridColumnScaling("Audio", 200, 110)
        Call FitSingerQueueColumnsToActualGridWidth()

        grdSingerQueue.PerformLayout()

    End Sub

    ''' <summary>
    ''' Scales both baselines with ScaleLiveButtonWidth, with a floor of 2 px each. The minimum is
    ''' then capped at the width, so a scaled minimum of 220 with a scaled width of 180 becomes 180
    ''' for both. After the cap the Width line always sets the scaled baseline width.
    ''' </summary>
    Private Sub ApplySingerQueueGridColumnScaling(ByVal ColumnName As String, ByVal BaselineWidth As Integer, ByVal BaselineMinimumWidth As Integer)
        If grdSingerQueue Is Nothing OrElse grdSingerQueue.IsDisposed Then Exit Sub
        If Not grdSingerQueue.Columns.Contains(ColumnName) Then Exit Sub

        With grdSingerQueue.Columns(ColumnName)
            Dim BaseWidth As Integer = Math.Max(2, ScaleLiveButtonWidth(BaselineWidth))
            Dim MinimumWidth As Integer = Math.Max(2, ScaleLiveButtonWidth(BaselineMinimumWidth))
            MinimumWidth = Math.Min(MinimumWidth, BaseWidth)

            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .MinimumWidth = MinimumWidth
            .Width = Math.Max(MinimumWidth, BaseWidth)

        End With
    End Sub

    ''' <summary>
    ''' Wraps the DataSource assignment in the grid's BeginSafeBindingUpdate and
    ''' EndSafeBindingUpdate pair. Finally makes sure the End call runs even when binding throws.
    ''' Passing Nothing unbinds the grid.
    ''' </summary>
    Private Sub SetSingerQueueGridDataSourceSafely(ByVal Value As Object)
        If grdSingerQueue Is Nothing OrElse grdSingerQueue.IsDisposed Then
            Exit Sub
        End If

        grdSingerQueue.BeginSafeBindingUpdate()
        Try
            grdSingerQueue.DataSource = Value
        Finally
            grdSingerQueue.EndSafeBindingUpdate()
        End Try
    End Sub

    ' ---- Singer Queue ----
    Private Sub RefreshSingerQueue(Optional ByVal QueueEntryIDToSelect As Integer = 0,
                                    Optional ByVal DiagnosticReason As String = "",
                                    Optional ByVal PlaceholderReorderDepth As Integer = 0)
        ' While a refresh is running, a new call only records itself as pending. The latest
        ' positive ID to select and the latest non-blank reason replace earlier ones, and the
        ' highest placeholder depth is kept. The Finally block below runs this combined request
        ' once after the current refresh ends.
        If SingerQueueRefreshInProgress Then
            PendingSingerQueueRefresh = True
            If QueueEntryIDToSelect > 0 Then PendingSingerQueueEntryIDToSelect = QueueEntryIDToSelect
            If Not String.IsNullOrWhiteSpace(DiagnosticReason) Then PendingSingerQueueRefreshReason = DiagnosticReason
            PendingSingerQueuePlaceholderDepth = Math.Max(PendingSingerQueuePlaceholderDepth, PlaceholderReorderDepth)
            Exit Sub
        End If

        ' With no current show, the grid is cleared and the tracking IDs and missing-file set are
        ' reset. The heading shows zeros, and the in-progress flag is never set on this path.
        If CurrentShowID <= 0 Then
            LastFirstActiveQueueEntryID = 0
            LastOnlineRequestUpNextRemoteRequestID = 0
            MissingQueueFileEntryIDs.Clear()
            Call SetSingerQueueGridDataSourceSafely(Nothing)
            CancelDelayedCallNextSinger()
            ClearAudienceMainScreenNextSingerDisplay()
            UpdateSingerQueueHeading(0, 0, 0)
            UpdateQueueToolButtonStates()
            UpdateAudienceTicker()
            Exit Sub
        End If

        Dim RefreshStopwatch As Stopwatch = Stopwatch.StartNew()
        Dim HasRefreshReason As Boolean = Not String.IsNullOrWhiteSpace(DiagnosticReason)
        Dim PreviousScrollingRowIndex As Integer = -1

        ' When no entry was asked for, the entry in the current row is reselected after rebinding.
        ' The separator row is never remembered.
        If QueueEntryIDToSelect <= 0 AndAlso grdSingerQueue.CurrentRow IsNot Nothing Then
            Dim PreviousQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If PreviousQueueEntry IsNot Nothing AndAlso Not PreviousQueueEntry.IsHoldingSeparator Then
                QueueEntryIDToSelect = PreviousQueueEntry.QueueEntryID
            End If
        End If

        ' Reading the scroll index can throw. The exception is ignored, which leaves -1, so the
        ' scroll position is not restored later.
        Try
            PreviousScrollingRowIndex = grdSingerQueue.FirstDisplayedScrollingRowIndex
        Catch
        End Try

        ' The flag and the binding update are both started before the Try, and the Finally block
        ' undoes both.
        SingerQueueRefreshInProgress = True
        grdSingerQueue.BeginSafeBindingUpdate()

        Try
            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh starting. Reason=" & DiagnosticReason & "; ShowID=" &
                    CurrentShowID.ToString() & "; QueueEntryIDToSelect=" & QueueEntryIDToSelect.ToString()
                )
            End If

            Dim QueueEntries As System.Collections.Generic.List(Of DatabaseHelper.QueueEntrySummary) = DatabaseHelper.GetActiveQueueEntries(CurrentShowID)
            ' Timing preparation sees the full list, held entries included, before presenter names
            ' are applied.
            Call RefreshQueueTimingPreparation(QueueEntries)

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh loaded entries. Reason=" & DiagnosticReason &
                    "; TotalEntries=" & QueueEntries.Count.ToString()
                )
            End If

            ApplyPresenterSingerNamesToQueueEntries(QueueEntries)

            Dim ActiveQueueEntries As New System.Collections.Generic.List(Of DatabaseHelper.QueueEntrySummary)()
            Dim HeldQueueEntries As New System.Collections.Generic.List(Of DatabaseHelper.QueueEntrySummary)()

            ' Null entries are dropped, and so are entries that are neither held nor active. Held
            ' is tested first, so an entry flagged as both is shown as held.
            For EntryIndex As Integer = 0 To QueueEntries.Count - 1
                Dim Entry As DatabaseHelper.QueueEntrySummary = QueueEntries(EntryIndex)

                If Entry Is Nothing Then
                    Continue For
                End If

                If Entry.IsHeldQueueEntry Then
                    HeldQueueEntries.Add(Entry)
                ElseIf Entry.IsActiveQueueEntry Then
                    ActiveQueueEntries.Add(Entry)
                End If
            Next

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh split entries. Reason=" & DiagnosticReason &
                    "; ActiveEntries=" & ActiveQueueEntries.Count.ToString() &
                    "; HeldEntries=" & HeldQueueEntries.Count.ToString()
                )
            End If

            ' Detects a placeholder, meaning an active entry with no song, sitting at the top
            ' while an entry with a song exists. For example, [A no song, B song, C no song] moves
            ' A, while [A no song, B no song] and [A song, ...] are left alone.
            Dim HasAssignedActiveQueueEntry As Boolean = False

            For AssignedIndex As Integer = 0 To ActiveQueueEntries.Count - 1
                If QueueEntryHasAssignedSong(ActiveQueueEntries(AssignedIndex)) Then
                    HasAssignedActiveQueueEntry = True
                    Exit For
                End If
            Next

            If ActiveQueueEntries.Count > 1 AndAlso
               Not QueueEntryHasAssignedSong(ActiveQueueEntries(0)) AndAlso
               HasAssignedActiveQueueEntry Then

                ' The depth grows by one on each reorder pass. Once it reaches the number of
                ' active entries, reordering stops and the queue is shown as it is. With 3 active
                ' entries, at most 3 reorder passes run before this check ends them.
                If PlaceholderReorderDepth >= ActiveQueueEntries.Count Then
                    KaraPlayerDiagnosticsHelper.LogEvent(
                        "Singer queue refresh stopped placeholder reorder loop. Reason=" &
                        If(String.IsNullOrWhiteSpace(DiagnosticReason), "none", DiagnosticReason) &
                        "; ActiveEntries=" & ActiveQueueEntries.Count.ToString()
                    )
                Else
                    Dim PlaceholderQueueEntryID As Integer = ActiveQueueEntries(0).QueueEntryID

                    ' Asks for the placeholder to be moved to index Integer.MaxValue. How that
                    ' index is applied is left to MoveQueueEntryToActiveIndexInKernel.
                    Call MoveQueueEntryToActiveIndexInKernel(PlaceholderQueueEntryID, Integer.MaxValue)

                    If HasRefreshReason Then
                        KaraPlayerDiagnosticsHelper.LogEvent(
                            "Singer queue refresh moving singer-only placeholder away from top. Reason=" &
                            DiagnosticReason & "; PlaceholderQueueEntryID=" & PlaceholderQueueEntryID.ToString()
                        )
                    End If

                    ' Reordering changes what the Call Next button should represent.
                    CancelDelayedCallNextSinger()

                    ' The reason is tagged with "placeholder reorder" only once. A reason of
                    ' "drag" becomes "drag placeholder reorder" and then stays the same on later
                    ' passes.
                    Dim PlaceholderReorderReason As String = DiagnosticReason

                    If String.IsNullOrWhiteSpace(PlaceholderReorderReason) Then
                        PlaceholderReorderReason = "placeholder reorder"
                    ElseIf PlaceholderReorderReason.IndexOf("placeholder reorder", StringComparison.OrdinalIgnoreCase) < 0 Then
                        PlaceholderReorderReason &= " placeholder reorder"
                    End If

                    ' Refresh once after moving the placeholder, then stop processing this refresh.
                    Call RefreshSingerQueue(PlaceholderQueueEntryID, PlaceholderReorderReason, PlaceholderReorderDepth + 1)
                    ' SingerQueueRefreshInProgress is still True at this point, so the call above
                    ' only recorded a pending request. Exit Sub passes through Finally, which
                    ' clears the flag and schedules that request with BeginInvoke, so the re-run
                    ' happens after this call returns.
                    Exit Sub
                End If
            End If

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh updating missing-file markers. Reason=" & DiagnosticReason
                )
            End If

            ' Missing-file markers are worked out for active entries only.
            UpdateMissingQueueFileEntries(ActiveQueueEntries)

            Dim DisplayEntries As New System.Collections.Generic.List(Of DatabaseHelper.QueueEntrySummary)()

            ' Display order is the active entries, then a single separator row, then the held
            ' entries. The separator is added only when at least one held entry exists.
            DisplayEntries.AddRange(ActiveQueueEntries)

            If HeldQueueEntries.Count > 0 Then
                DisplayEntries.Add(DatabaseHelper.QueueEntrySummary.CreateHoldingSeparator())
                DisplayEntries.AddRange(HeldQueueEntries)
            End If

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh binding grid. Reason=" & DiagnosticReason &
                    "; DisplayEntries=" & DisplayEntries.Count.ToString()
                )
            End If

            Call SetSingerQueueGridDataSourceSafely(DisplayEntries)

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh applying row formatting. Reason=" & DiagnosticReason
                )
            End If

            ' Row formatting runs after binding because it needs the new rows to exist.
            ApplyMissingQueueFileRowFormatting()

            ' CalculateKnownSingerQueueDurationSeconds returns an estimated total and fills the
            ' known total through its ByRef argument. The heading gets both, with the count of
            ' active entries only.
            Dim knownTotalDurationSeconds As Integer = 0
            Dim estimatedTotalDurationSeconds As Integer = CalculateKnownSingerQueueDurationSeconds(
                ActiveQueueEntries,
                knownTotalDurationSeconds
            )

            UpdateSingerQueueHeading(
                ActiveQueueEntries.Count,
                estimatedTotalDurationSeconds,
                knownTotalDurationSeconds
            )

            If QueueEntryIDToSelect > 0 Then
                If HasRefreshReason Then
                    KaraPlayerDiagnosticsHelper.LogEvent(
                        "Singer queue refresh selecting queue entry. Reason=" & DiagnosticReason &
                        "; QueueEntryID=" & QueueEntryIDToSelect.ToString()
                    )
                End If

                ' Selection runs after binding. Restoring the scroll position afterwards means the
                ' earlier view, not any scroll caused by the selection, is what stays visible.
                SelectQueueEntryByID(QueueEntryIDToSelect)
            End If

            ' The saved index is checked against the new row count because the list may have
            ' shrunk. Any exception from the setter is ignored.
            If PreviousScrollingRowIndex >= 0 AndAlso PreviousScrollingRowIndex < grdSingerQueue.Rows.Count Then
                Try
                    grdSingerQueue.FirstDisplayedScrollingRowIndex = PreviousScrollingRowIndex
                Catch
                End Try
            End If

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh updating buttons, audience display, and ticker. Reason=" & DiagnosticReason
                )
            End If

            UpdateQueueToolButtonStates()

            ' The audience display and on-screen Call Next state must reflect the
            ' current presenter order whenever the singer queue changes.
            ReconcileAudienceMainScreenNextSingerDisplay()

            UpdateAudienceTicker()

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh applying call-next gate. Reason=" & DiagnosticReason
                )
            End If

            ' The up-next check is given the active entries, not the display list with its
            ' separator and held rows.
            NotifyOnlineRequestIfFirstActiveQueueEntryIsUpNext(ActiveQueueEntries)

            If HasRefreshReason Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Singer queue refresh completed successfully. Reason=" & DiagnosticReason
                )
            End If

        Catch Ex As Exception
            ' On any failure the full exception is logged. The same state is cleared as on the
            ' no-show path, and then an error dialog shows the message.
            KaraPlayerDiagnosticsHelper.LogEvent(
                "Singer queue refresh failed. Reason=" &
                If(String.IsNullOrWhiteSpace(DiagnosticReason), "unspecified", DiagnosticReason) &
                "; Exception=" & Ex.ToString()
            )

            LastFirstActiveQueueEntryID = 0
            LastOnlineRequestUpNextRemoteRequestID = 0
            MissingQueueFileEntryIDs.Clear()
            Call SetSingerQueueGridDataSourceSafely(Nothing)

            CancelDelayedCallNextSinger()
            ClearAudienceMainScreenNextSingerDisplay()
            UpdateSingerQueueHeading(0, 0, 0)

            UpdateQueueToolButtonStates()
            UpdateAudienceTicker()
            frmKaraPlayerDialog.ShowError(
                Me,
                "Singer Queue Error",
                "The singer queue could not be loaded." &
                System.Environment.NewLine &
                System.Environment.NewLine &
                Ex.Message,
                "OK")

        Finally
            ' Runs on success, on failure and on the early Exit Sub after a placeholder reorder.
            grdSingerQueue.EndSafeBindingUpdate()
            SingerQueueRefreshInProgress = False

            RefreshStopwatch.Stop()

            ' Only refreshes taking 1000 ms or more are logged.
            If RefreshStopwatch.ElapsedMilliseconds >= 1000 Then
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Presenter singer queue refresh took " &
                    RefreshStopwatch.ElapsedMilliseconds.ToString() & " ms."
                )
            End If
            ' Delivery of pending online request status updates is started on every exit path.
            Call DeliverPendingOnlineRequestStatusUpdatesAsync()

            ' Pending values are copied to locals and the fields are reset before scheduling.
            ' Requests that arrive later therefore start a new pending set, and BeginInvoke runs
            ' the refresh later on the UI thread instead of nesting it here.
            If PendingSingerQueueRefresh Then
                Dim PendingEntryID As Integer = PendingSingerQueueEntryIDToSelect
                Dim PendingReason As String = PendingSingerQueueRefreshReason
                Dim PendingPlaceholderDepth As Integer = PendingSingerQueuePlaceholderDepth

                PendingSingerQueueRefresh = False
                PendingSingerQueueEntryIDToSelect = 0
                PendingSingerQueueRefreshReason = ""
                PendingSingerQueuePlaceholderDepth = 0

                ' If the window has no handle or is disposed, the pending refresh is dropped
                ' without a log entry. A failure to schedule is logged instead of thrown.
                If IsHandleCreated AndAlso Not IsDisposed Then
                    Try
                        BeginInvoke(
                            New Action(
                                Sub()
                                    Call RefreshSingerQueue(PendingEntryID, PendingReason, PendingPlaceholderDepth)
                                End Sub
                            )
                        )
                    Catch ex As InvalidOperationException
                        KaraPlayerDiagnosticsHelper.LogEvent(
                            "Deferred singer queue refresh could not be scheduled because the presenter window was closing."
                        )
                    End Try
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' When a performance starts, finds the online request linked to this queue entry and track and
    ''' queues a "Completed" server status update for it. Nothing happens when the queue entry ID is
    ''' not positive, no request is found, or the request has no positive RemoteRequestID.
    ''' </summary>
    Private Sub ClearLinkedOnlineRequestFromSingerPhoneWhenPerformanceStarts(ByVal QueueEntryID As Integer, ByVal TrackID As Integer)

        If QueueEntryID <= 0 Then
            Exit Sub
        End If

        Dim OnlineRequest As DatabaseHelper.OnlineRequestSummary = DatabaseHelper.GetOnlineRequestForQueueEntry(
            QueueEntryID,
            TrackID
        )

        If OnlineRequest Is Nothing OrElse OnlineRequest.RemoteRequestID <= 0 Then
            Exit Sub
        End If

        Call QueueOnlineRequestServerStatusUpdate(
            OnlineRequest.RemoteRequestID,
            "Completed",
            False
        )

    End Sub

End Class
