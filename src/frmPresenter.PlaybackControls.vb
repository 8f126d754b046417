' Builds the online-request singer match panel and drives the presenter's transport controls: the
' position slider, play, pause, stop, restart, the volume fade, and a timed delay that lets fill
' music lead into a karaoke track. The panel pairs a search box with a match grid and a notes box.
' Searches run asynchronously, and a ticket from LatestUiSearch drops superseded results. The
' transport methods share form state. IsDraggingPlaybackPosition and IgnorePlaybackPositionScroll
' keep user seeks apart from timer-driven slider updates. PendingFadeAction carries the stop or
' restart request through tmrFade_Tick into CompleteFadeAction. The DelayedKaraokeStartForFill
' fields link TryDelayKaraokeStartForFillTransition to its timer tick and to cancellation.
Imports System.ComponentModel
Imports NAudio.Wave

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Opens the match panel for one online request. The search box is seeded with the requester's
    ''' singer name, and no phone matches are given, so the grid lists only the venue's singers
    ''' found by SearchSingersForVenue for the typed text.
    ''' </summary>
    Private Function BuildOnlineRequestSingerMatchPanel(ByVal request As DatabaseHelper.OnlineRequestSummary) As Control
        Dim VenueID As Integer = request.VenueID
        Dim RequesterToken As String = request.RequesterToken
        Dim OriginalSingerName As String = request.SingerName
        Return BuildOnlineSingerSelectionPanel(OriginalSingerName, New List(Of DatabaseHelper.SingerSearchResult)(), Function(SearchTerm As String) DatabaseHelper.SearchSingersForVenue(SearchTerm, VenueID, 0, 12), False)
    End Function

Private Function BuildOnlineSingerSelectionPanel(ByVal OriginalName As String, ByVal PhoneMatches As List(Of DatabaseHelper.SingerSearchResult), ByVal Search As Func(Of String, List(Of DatabaseHelper.SingerSearchResult)), ByVal AssociationUnavailable As Boolean) As Control
    ' A missing name becomes an empty search, so the first search runs on "" rather than failing.
    Dim OriginalText As String = If(OriginalName, "").Trim()
    Dim State As New OnlineSingerSelectionState
    ' The group box is the returned control, and its lifetime bounds the search. HandleCreated
    ' starts the first search, Disposed closes the search, and a search that finishes after
    ' disposal is ignored.
    Dim Outer As New GroupBox With {
        .Text = "Singer Match",
        .Dock = DockStyle.Fill,
        .Padding = New Padding(10),
        .Margin = New Padding(0, 0, 6, 0)
    }

    ' Use a three-row TableLayoutPanel to control relative heights of controls.
    Dim LayoutPanel As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 3,
        .Margin = New Padding(0)
    }
    ' The search row stays 42 pixels high and the notes area 66 pixels, while the match grid takes
    ' all remaining height as the panel is resized.
    LayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
    LayoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    LayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))

    ' Search and reset controls are added to a TableLayoutPanel so that
    ' resetting the text box to the original name is easy with one click.
    Dim SearchRow As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 2,
        .RowCount = 1,
        .Margin = New Padding(0)
    }
    SearchRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
    ' The text box takes whatever width is left after the 82-pixel Reset column.
    SearchRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))

    Dim SearchBox As New TextBox With {
        .Name = "txtOnlineRequestSingerSearch",
        .Text = OriginalText,
        .Dock = DockStyle.Fill,
        .Font = New Font("Arial Narrow", 12.5F),
        .Margin = New Padding(0, 4, 8, 6)
    }
    Dim ResetButton As New Button With {
        .Text = "Reset",
        .Name = "cmdOnlineRequestSingerReset",
        .Dock = DockStyle.Fill
    }
    SearchRow.Controls.Add(SearchBox, 0, 0)
    SearchRow.Controls.Add(ResetButton, 1, 0)

    ' Tag carries the selection state, so code holding only the grid can reach the chosen singer.
    Dim MatchesGrid As New DataGridView With {
        .Name = "grdOnlineRequestSingerMatches",
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False,
        .AllowUserToResizeRows = False,
        .MultiSelect = False,
        .RowHeadersVisible = False,
        .AutoGenerateColumns = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .Tag = State,
        .ShowCellToolTips = True
    }
    ' This relies on ConfigureOnlineRequestSingerMatchGrid having created a column named
    ' DisplayName. That column is then rebound to the online display-name property before the
    ' column scaling is applied.
    ConfigureOnlineRequestSingerMatchGrid(MatchesGrid)
    MatchesGrid.Columns("DisplayName").DataPropertyName = "OnlineMatchDisplayName"
    ApplyOnlineRequestSingerMatchGridColumnScaling(MatchesGrid)

    Dim NewSingerPanel As New Panel With {
            .Dock = DockStyle.Fill
        }
    ' Use a label as a header for the singer notes.
    Dim NotesLabel As New Label With {
            .Text = "Notes for new singer",
            .Dock = DockStyle.Top,
            .Height = 22
        }
    Dim StatusBox As New TextBox With {
        .Name = "lblOnlineRequestSingerStatus",
        .Dock = DockStyle.Fill,
        .Multiline = True,
        .ScrollBars = ScrollBars.Vertical,
        .Font = New Font("Arial Narrow", 12)
    }
    ' Add the box after the label so that Windows Forms docking fills the
    ' remaining notes area below the header.
    NewSingerPanel.Controls.Add(StatusBox)
    NewSingerPanel.Controls.Add(NotesLabel)

    ' Put the lists into the panel and return.
    LayoutPanel.Controls.Add(SearchRow, 0, 0)
    LayoutPanel.Controls.Add(MatchesGrid, 0, 1)
    LayoutPanel.Controls.Add(NewSingerPanel, 0, 2)
    Outer.Controls.Add(LayoutPanel)

    ' The panel's handlers share one notes scope. The chosen singer itself lives in State, which
    ' the grid's Tag carries to the match dialog.
    Dim NotesScope As New SingerNotesDialogState With {
        .NotesContext = State,
        .dgvSingerList = MatchesGrid,
        .txtSingerSearch = SearchBox,
        .txtSingerNotes = StatusBox,
        .lblSingerNotesHeader = NotesLabel,
        .grpSingerNotes = Outer,
        .SingerSearch = New LatestUiSearch(),
        .FindMatchingSingers = Search,
        .InitialSingerSearchText = OriginalText,
        .SingerSearchResults = New List(Of DatabaseHelper.SingerSearchResult)()
    }
    ' The callbacks point back into NotesScope itself or into this grid's scaling, so the shared
    ' notes logic works on this panel's own controls.
    NotesScope.UpdateSingerListColumns = Sub() ApplyOnlineRequestSingerMatchGridColumnScaling(MatchesGrid)
    NotesScope.UpdateSelectedSingerNotes = AddressOf NotesScope.ShowSelectedSingerNotes
    NotesScope.SelectSingerAtRow = AddressOf NotesScope.SelectSingerRow
    NotesScope.ClearSingerSelection = AddressOf NotesScope.ClearSelectedSinger
    ' Whoever holds State can save notes typed here through SaveNotesIfChanged without reaching
    ' into the panel.
    State.SaveNotes = AddressOf NotesScope.SaveNotesIfChanged

    ' Phone matches are listed first, then the local singers found for the text. A new search
    ' clears the chosen singer, so typed text always starts as a new singer's name until a row is
    ' clicked.
    NotesScope.RunSingerSearch = Async Sub()
                                     ' Invalidate hands out a new ticket, which marks every
                                     ' earlier search as stale. Only the search holding the latest
                                     ' ticket may touch the grid.
                                     Dim SearchTicket As Integer = NotesScope.SingerSearch.Invalidate()
                                     ' The text is read before the await, so later typing cannot
                                     ' change what this search looks for.
                                     Dim SearchText As String = If(SearchBox.Text, "").Trim()
                                     Try
                                         Dim FoundSingers As List(Of DatabaseHelper.SingerSearchResult) = Await NotesScope.SingerSearch.RunAsync(SearchTicket, Function() NotesScope.FindMatchingSingers.Invoke(SearchText))
                                         ' Results of a superseded search or a closed dialog are dropped.
                                         If Not NotesScope.SingerSearch.IsCurrent(SearchTicket) OrElse Outer.IsDisposed Then Return
                                         ' A missing phone list or a missing search result is
                                         ' treated as an empty list, so Combine always receives
                                         ' two lists.
                                         NotesScope.SingerSearchResults = OnlineSingerAssociationReader.Combine(If(PhoneMatches, New List(Of DatabaseHelper.SingerSearchResult)()), If(FoundSingers, New List(Of DatabaseHelper.SingerSearchResult)()))
                                         ' Selection handling is suppressed while the grid is
                                         ' rebound, so the row the grid selects on binding is not
                                         ' taken as a singer choice. Finally lowers the flag even
                                         ' if binding throws.
                                         NotesScope.SuppressSingerSelection = True
                                         Try
                                             ' Clearing DataSource first drops the old binding
                                             ' before the new result list is attached.
                                             MatchesGrid.DataSource = Nothing
                                             MatchesGrid.DataSource = NotesScope.SingerSearchResults
                                         Finally
                                             NotesScope.SuppressSingerSelection = False
                                         End Try
                                         ' The selection is cleared explicitly after binding, then
                                         ' the notes box and column widths are updated to match.
                                         NotesScope.ClearSingerSelection.Invoke()
                                         NotesScope.UpdateSelectedSingerNotes.Invoke()
                                         NotesScope.RefreshSingerListColumns()
                                         ' Listeners such as the queue buttons and the repertoire
                                         ' tab follow the cleared selection.
                                         State.Notify()
                                     Catch ex As Exception
                                         ' A failed search that is stale, or that finishes after
                                         ' the panel is gone, is dropped silently. A current
                                         ' failure empties the grid and is logged.
                                         If Not NotesScope.SingerSearch.IsCurrent(SearchTicket) OrElse Outer.IsDisposed Then Return
                                         MatchesGrid.DataSource = Nothing
                                         KaraPlayerDiagnosticsHelper.LogEvent("Online request singer search failed: " & ex.Message)
                                     End Try
                                 End Sub
    ' Every keystroke starts a search. Earlier searches still running are discarded by the ticket
    ' check instead of being cancelled.
    AddHandler SearchBox.TextChanged, Sub(sender As Object, e As EventArgs) NotesScope.RunSingerSearch.Invoke()
    ' Reset only changes the text. The search then runs through TextChanged, which does not fire
    ' if the box already holds the original name.
    AddHandler ResetButton.Click, Sub(sender As Object, e As EventArgs) SearchBox.Text = NotesScope.InitialSingerSearchText
    AddHandler MatchesGrid.CellClick, AddressOf NotesScope.OnSingerListCellClick
    ' The first search runs once the panel is on screen, with the requester's name.
    AddHandler Outer.HandleCreated, Sub(sender As Object, e As EventArgs) NotesScope.RunSingerSearch.Invoke()
    AddHandler Outer.Disposed, Sub(sender As Object, e As EventArgs) NotesScope.CloseSingerSearch()
        ' The caller places the returned group box. Its Disposed handler closes the search.
        Return Outer

End Function

    ''' <summary>
    ''' A drag starts only when media is loaded: any loaded audio reader, or a video whose duration
    ''' is known and above zero. While the karaoke visual tail is active, the slider never enters
    ''' drag mode.
    ''' </summary>
    Private Sub trkPlaybackPosition_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If KaraokeVisualTailActive Then
            IsDraggingPlaybackPosition = False
            Return
        End If

        ' For a loaded video with zero duration nothing happens, so the later MouseUp finds no
        ' drag and does not seek.
        If IsCurrentLoadedVideo() OrElse AudioReader IsNot Nothing Then
            If Not IsCurrentLoadedVideo() OrElse GetCurrentVideoDuration() > TimeSpan.Zero Then
                IsDraggingPlaybackPosition = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a press that armed a drag seeks on release. The flag is cleared before the seek so the
    ''' slider update can move the thumb again.
    ''' </summary>
    Private Sub trkPlaybackPosition_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If KaraokeVisualTailActive Then
            IsDraggingPlaybackPosition = False
            Return
        End If

        If Not IsDraggingPlaybackPosition Then Return

        IsDraggingPlaybackPosition = False
        SeekLoadedTrackToSliderPosition()
    End Sub

    ''' <summary>
    ''' UpdatePlaybackPositionSlider sets IgnorePlaybackPositionScroll while it moves the thumb, so
    ''' those moves return here instead of being taken as user seeks.
    ''' </summary>
    Private Sub trkPlaybackPosition_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        If IgnorePlaybackPositionScroll Then Return

        If KaraokeVisualTailActive Then
            IsDraggingPlaybackPosition = False
            Return
        End If

        If IsCurrentLoadedVideo() OrElse AudioReader IsNot Nothing Then
            ' During a mouse drag only the time label follows the thumb, and the actual seek waits
            ' for MouseUp. Scrolls outside a drag, such as keyboard moves, seek at once.
            If IsDraggingPlaybackPosition Then
                UpdatePositionLabelFromSlider()
            Else
                SeekLoadedTrackToSliderPosition()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the slider value into a media time by taking its fraction of PlaybackPositionMaximum.
    ''' A thumb at one quarter of the maximum on a 200-second track seeks to 50 seconds.
    ''' </summary>
    Private Sub SeekLoadedTrackToSliderPosition()
        If KaraokeVisualTailActive OrElse trkPlaybackPosition Is Nothing Then Return

        If IsCurrentLoadedVideo() Then
            If PresenterVideoPlayer Is Nothing Then Return
            Dim VideoDuration As TimeSpan = GetCurrentVideoDuration()
            If VideoDuration <= TimeSpan.Zero Then Return

            Dim VideoSeekFraction As Double = trkPlaybackPosition.Value / PlaybackPositionMaximum
            Dim VideoSeekPosition As Double = VideoDuration.TotalSeconds * VideoSeekFraction

            ' A seek at or past the end is pulled back 0.1 seconds, so the target stays inside the
            ' media. This happens only when the video is longer than 0.1 seconds.
            If VideoSeekPosition >= VideoDuration.TotalSeconds AndAlso VideoDuration.TotalSeconds > 0.1 Then
                VideoSeekPosition = VideoDuration.TotalSeconds - 0.1
            End If

            ' The separate video audio is moved first, and the picture is then placed at the time
            ' the audio reader actually reached. This keeps both screens on the audio clock even
            ' if the reader lands a little away from the target.
            SeekVideoAudioToSeconds(VideoSeekPosition)
            Dim VideoSeekClockSeconds As Double = VideoSeekPosition
            If VideoAudioReader IsNot Nothing Then
                VideoSeekClockSeconds = VideoAudioReader.CurrentTime.TotalSeconds
            End If
            SeekPresenterAndAudienceVideoToAudioClock(VideoSeekClockSeconds)
            ' The sync clock is restarted after the jump. A forced resync follows only while the
            ' video audio is playing, because a paused track re-syncs when it resumes.
            ResetMp4VideoSyncClock()

            If VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState = PlaybackState.Playing Then
                SynchroniseMp4VideoToAudioClock(True)
            End If

            UpdatePositionLabel()
            Return
        End If

        If AudioReader Is Nothing OrElse AudioReader.TotalTime <= TimeSpan.Zero Then Return

        Dim SeekFraction As Double = trkPlaybackPosition.Value / PlaybackPositionMaximum
        Dim SeekPosition As TimeSpan = TimeSpan.FromTicks(CLng(AudioReader.TotalTime.Ticks * SeekFraction))

        ' As with video, a seek to the very end is moved 100 ms back, provided the track is longer
        ' than 100 ms. A 180-second track seeked to 100% plays from 179.9 seconds.
        If SeekPosition >= AudioReader.TotalTime Then
            Dim SeekSafetyMs As Double = 100
            If AudioReader.TotalTime.TotalMilliseconds > SeekSafetyMs Then
                SeekPosition = AudioReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(SeekSafetyMs))
            End If
        End If

        ' After the reader moves, the processing stream is flushed and the lyrics clock and
        ' renderer restart from the new time. The renderer then redraws straight to that point, so
        ' the lyrics match the new position.
        AudioReader.CurrentTime = SeekPosition

        If AudioProcessingStream IsNot Nothing Then
            AudioProcessingStream.Flush()
        End If

        ResetKaraokeLyricsPlaybackClock(SeekPosition)
        LyricsRenderer.Reset()

        If LyricsRenderer.HasTrack Then
            LyricsRenderer.RenderToTime(GetKaraokeLyricsRenderTime(AudioReader.CurrentTime))
        End If

        RefreshLyricsImage()
        UpdatePositionLabel()

    End Sub

    ''' <summary>
    ''' Shows the time the thumb points at without seeking, using the same fraction-of-maximum sum
    ''' as the seek code. This is called during a drag.
    ''' </summary>
    Private Sub UpdatePositionLabelFromSlider()
        If trkPlaybackPosition Is Nothing Then Return

        If IsCurrentLoadedVideo() Then
            Dim Duration As TimeSpan = GetCurrentVideoDuration()
            ' A video with no known duration shows a zeroed label, since there is no length to
            ' take a fraction of.
            If Duration <= TimeSpan.Zero Then
                lblPosition.Text = "00:00 / 00:00"
                Return
            End If

            Dim SeekFractionForLabel As Double = trkPlaybackPosition.Value / PlaybackPositionMaximum
            Dim SeekPositionForLabel As TimeSpan = TimeSpan.FromTicks(CLng(Duration.Ticks * SeekFractionForLabel))
            lblPosition.Text = CallFormatTime(SeekPositionForLabel) & " / " & CallFormatTime(Duration)
            Return
        End If

        If AudioReader IsNot Nothing Then
            Dim SeekFractionForLabel As Double = trkPlaybackPosition.Value / PlaybackPositionMaximum
            Dim SeekPositionForLabel As TimeSpan = TimeSpan.FromTicks(CLng(AudioReader.TotalTime.Ticks * SeekFractionForLabel))
            lblPosition.Text = CallFormatTime(SeekPositionForLabel) & " / " & CallFormatTime(AudioReader.TotalTime)
        End If

    End Sub

    ''' <summary>
    ''' Moves the thumb to match playback, as the reverse of the seek sum. At 90 seconds into a
    ''' 180-second track the thumb sits at half of PlaybackPositionMaximum.
    ''' </summary>
    Private Sub UpdatePlaybackPositionSlider()
        If trkPlaybackPosition Is Nothing Then Return

        ' While the karaoke visual tail is active, any drag is dropped and the slider is disabled,
        ' with scroll handling held off while Enabled changes.
        If KaraokeVisualTailActive Then
            IsDraggingPlaybackPosition = False
            IgnorePlaybackPositionScroll = True
            Try
                trkPlaybackPosition.Enabled = False
            Finally
                IgnorePlaybackPositionScroll = False
            End Try
            Return
        End If

        ' The thumb is left alone during a drag, so the user's position is not overwritten before
        ' MouseUp seeks to it.
        If IsDraggingPlaybackPosition Then Return

        ' Each Return inside the Try still runs Finally, so IgnorePlaybackPositionScroll is always
        ' lowered again.
        IgnorePlaybackPositionScroll = True
        Try
            If IsCurrentLoadedVideo() Then
                Dim Duration As TimeSpan = GetCurrentVideoDuration()
                If Duration <= TimeSpan.Zero Then
                    trkPlaybackPosition.Value = 0
                    trkPlaybackPosition.Enabled = False
                    Return
                End If

                trkPlaybackPosition.Enabled = True
                Dim CurrentPositionSeconds As Double = GetCurrentVideoPosition().TotalSeconds
                Dim Fraction As Double = CurrentPositionSeconds / Duration.TotalSeconds

                ' The fraction is clamped to 0 to 1, so a position reported past the duration
                ' cannot push Value beyond the slider's range.
                If Fraction < 0 Then Fraction = 0
                If Fraction > 1 Then Fraction = 1

                trkPlaybackPosition.Value = CInt(PlaybackPositionMaximum * Fraction)
                Return
            End If

            If AudioReader Is Nothing OrElse AudioReader.TotalTime <= TimeSpan.Zero Then
                trkPlaybackPosition.Value = 0
                trkPlaybackPosition.Enabled = False
                Return
            End If

            trkPlaybackPosition.Enabled = True

            Dim FractionThrough As Double = AudioReader.CurrentTime.TotalMilliseconds / AudioReader.TotalTime.TotalMilliseconds

            If FractionThrough < 0 Then FractionThrough = 0
            If FractionThrough > 1 Then FractionThrough = 1

            trkPlaybackPosition.Value = CInt(PlaybackPositionMaximum * FractionThrough)
        Finally
            IgnorePlaybackPositionScroll = False
        End Try
    End Sub

    Private Sub cmdPlay_Click(sender As Object, e As EventArgs) Handles cmdPlay.Click
        ' A karaoke track paused for manual fill music simply resumes, whatever row is selected in
        ' the queue.
        If IsKaraokePausedForManualFillMusic() Then
            StartLoadedTrackPlayback()
            Return
        End If

        Dim SelectedEntry As DatabaseHelper.QueueEntrySummary = Nothing

        If grdSingerQueue IsNot Nothing AndAlso grdSingerQueue.CurrentRow IsNot Nothing Then
            SelectedEntry = TryCast(grdSingerQueue.CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        End If

        ' If the selected row is the entry already loaded and karaoke is not yet active, play
        ' resumes or starts that loaded track. A different entry starts as a new queued
        ' performance. With no usable row, including a holding separator, the loaded track plays.
        If SelectedEntry IsNot Nothing AndAlso Not SelectedEntry.IsHoldingSeparator Then
            If CurrentQueueEntryID > 0 AndAlso SelectedEntry.QueueEntryID = CurrentQueueEntryID AndAlso Not IsKaraokePlaybackActive() Then
                StartLoadedTrackPlayback()
            Else
                StartSelectedQueuedPerformance()
            End If
        Else
            StartLoadedTrackPlayback()
        End If

    End Sub

    ''' <summary>
    ''' Starts or resumes the loaded track. Video has its own path. For audio, nothing happens while
    ''' a fade is running, so pressing Play mid-fade cannot undo a pending stop or restart.
    ''' </summary>
    Private Sub StartLoadedTrackPlayback()
        CancelQueuedTimingAnalysis()

        ' The a cappella ending is prepared only when its track ID differs from the current
        ' performance track.
        If acapellaTrackID <> CurrentPerformanceTrackID Then
            PrepareAcapellaEnding()
        End If

        If IsCurrentLoadedVideo() Then
            StartLoadedVideoPlayback()
            Return
        End If

        If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then Exit Sub

        Dim WasPaused As Boolean = AudioOutput.PlaybackState = PlaybackState.Paused

        ClearAudienceMainScreenMessage(False)

        If Not tmrFade.Enabled Then
            KaraokeBoundaryFillFadeStarted = False
            KaraokeBoundaryCompletionRequested = False

            ' A leftover karaoke-to-fill transition is stopped at once.
            ' KaraokeBoundaryFillFadeStarted then records that the fill has already been handled,
            ' which skips the detection step further down.
            If KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse
                   KaraokeToFillMp3TransitionReader IsNot Nothing Then
                StopFillMusicImmediately()
                KaraokeBoundaryFillFadeStarted = True
            End If

            ' On resume from pause, any fill music that is playing, loaded, or crossfading is cut
            ' off rather than faded.
            If WasPaused Then
                If IsFillMusicPlaying() OrElse IsFillMusicLoaded() OrElse FillMusicCrossfadeActive Then
                    StopFillMusicImmediately()
                    KaraokeBoundaryFillFadeStarted = True
                End If
            End If

            ' A track that has played to its end is rewound to zero, and the peak monitor and
            ' lyrics are reset before playing again.
            If AudioReader.CurrentTime >= AudioReader.TotalTime Then
                AudioReader.CurrentTime = TimeSpan.Zero
                If AudioProcessingStream IsNot Nothing Then
                    AudioProcessingStream.Flush()
                End If
                If KaraokeAudioMonitor IsNot Nothing Then
                    KaraokeAudioMonitor.ResetPeak()
                End If
                ResetKaraokeLyricsPlaybackClock(TimeSpan.Zero)
                LyricsRenderer.Reset()
                RefreshLyricsImage()
            End If

            If KaraokeAudioMonitor IsNot Nothing Then
                KaraokeAudioMonitor.ResetPeak()
            End If

            ' The volume is restored here because a finished fade may have left it at zero.
            AudioReader.Volume = GetKaraokePlaybackVolumeScalar()

            If IsFillMusicPlaying() Then
                ' With intro fill disabled, fill music fades out at once. With it enabled, the
                ' fill keeps playing until karaoke audio is within 4 seconds. Karaoke starting at
                ' 10 seconds from a position of 0 leaves the fill running, while a position of 7
                ' seconds leaves 3 seconds and fades now.
                If Not IsFillMusicIntroFillEnabled() Then
                    BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
                    KaraokeBoundaryFillFadeStarted = True
                Else
                    Dim KaraokeStartFillMatchThreshold As TimeSpan = TimeSpan.FromMilliseconds(4000)
                    Dim TimeUntilKaraokeStarts As TimeSpan = CurrentKaraokeAudioStartTime - AudioReader.CurrentTime

                    ' An unknown karaoke start time, zero or less, counts as imminent and fades
                    ' the fill straight away.
                    If CurrentKaraokeAudioStartTime <= TimeSpan.Zero OrElse TimeUntilKaraokeStarts <= KaraokeStartFillMatchThreshold Then
                        BeginFillMusicFadeOutForKaraokeStart(GetKaraokeStartFillFadeDuration(AudioReader.CurrentTime, CurrentKaraokeAudioStartTime))
                        KaraokeBoundaryFillFadeStarted = True
                    End If

                End If

            End If

            ' The lyrics clock is started here only if nothing has started it yet, such as the
            ' rewind or a seek.
            If Not KaraokeLyricsClockInitialised Then
                ResetKaraokeLyricsPlaybackClock(AudioReader.CurrentTime)
            End If

            ' CompleteFadeAction raises this flag before its own Stop, so it is lowered before
            ' playing and a later genuine stop is handled normally.
            IgnoreNextPlaybackStoppedEvent = False

            AudioOutput.Play()

            tmrPosition.Enabled = True
            tmrCdg.Enabled = False

            cmdPlay.Enabled = False
            cmdPause.Enabled = True
            cmdRestart.Enabled = True
            cmdStop.Enabled = True

            ' If the fill was not faded at start, karaoke audio detection is started, presumably
            ' to find where karaoke audio begins. Otherwise only the fill status display is
            ' refreshed.
            If Not KaraokeBoundaryFillFadeStarted Then
                BeginKaraokeAudioDetectionForFillMusic()
            Else
                UpdateLiveFillMusicStatus()
            End If

            UpdateQueueToolButtonStates()
            UpdateAudienceMainScreenButtonStates()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when it has armed a delayed start. That requires a fresh start, not a
    ''' resume or a prior karaoke-to-fill transition, no delay already pending or releasing, and
    ''' fill music playing. Every other case returns False with no side effects.
    ''' </summary>
    Private Function TryDelayKaraokeStartForFillTransition(ByVal IsResumeFromPause As Boolean, ByVal HadKaraokeToFillTransition As Boolean) As Boolean
        If IsResumeFromPause OrElse HadKaraokeToFillTransition OrElse DelayedKaraokeStartForFillPending OrElse ReleasingDelayedKaraokeStartForFill Then Return False
        If Not IsFillMusicPlaying() Then Return False

        Const MinimumFillLeadMilliseconds As Double = 4000.0
        ' The karaoke audio start is converted to real time by dividing by the tempo rate. A start
        ' at 3000 ms played at a rate of 1.5 is 2000 ms away, so the delay is 2000 ms to make up
        ' the 4000 ms lead.
        Dim CurrentKaraokeAudioStartMilliseconds As Double = Math.Max(0.0, CurrentKaraokeAudioStartTime.TotalMilliseconds)
        CurrentKaraokeAudioStartMilliseconds /= GetCurrentTempoPlaybackRate()
        If CurrentKaraokeAudioStartMilliseconds >= MinimumFillLeadMilliseconds Then Return False

        Dim DelayMilliseconds As Integer = CInt(Math.Ceiling(MinimumFillLeadMilliseconds - CurrentKaraokeAudioStartMilliseconds))
        If DelayMilliseconds <= 0 Then Return False

        KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke delayed start armed. DelayMilliseconds=" & DelayMilliseconds.ToString() &
                                             "; KaraokeAudioStartMilliseconds=" & CurrentKaraokeAudioStartMilliseconds.ToString("0") &
                                             "; RequiredLeadMilliseconds=" & MinimumFillLeadMilliseconds.ToString("0") &
                                             "; MediaPath=" & GetCurrentLoadedMediaPathForDelayedFillStart())

        ' The fill fade begins now, and the timer releases karaoke when the lead time runs out.
        ' The media path is recorded so the tick can tell whether the track was swapped meanwhile.
        BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
        KaraokeBoundaryFillFadeStarted = True
        DelayedKaraokeStartForFillPending = True
        DelayedKaraokeStartForFillMediaPath = GetCurrentLoadedMediaPathForDelayedFillStart()

        tmrDelayedKaraokeStartForFill.Stop()
        tmrDelayedKaraokeStartForFill.Interval = Math.Max(1, DelayMilliseconds)
        tmrDelayedKaraokeStartForFill.Start()

        ' During the wait only Stop stays enabled, and Stop cancels the pending start.
        cmdPlay.Enabled = False
        cmdPause.Enabled = False
        cmdRestart.Enabled = False
        cmdStop.Enabled = True

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
        UpdateAudienceMainScreenButtonStates()

        Return True
    End Function

    ''' <summary>
    ''' A missing path is returned as "", so the comparison in the timer tick never meets Nothing.
    ''' </summary>
    Private Function GetCurrentLoadedMediaPathForDelayedFillStart() As String

        If IsCurrentLoadedVideo() Then
            Return If(SelectedVideoPath, "")
        End If

        Return If(SelectedMp3Path, "")
    End Function

    ''' <summary>
    ''' Does nothing unless a delayed start is pending. Otherwise it clears the pending state and
    ''' returns the buttons to the ready-to-play layout.
    ''' </summary>
    Private Sub CancelDelayedKaraokeStartForFillTransition()

        If Not DelayedKaraokeStartForFillPending Then Return

        tmrDelayedKaraokeStartForFill.Stop()
        DelayedKaraokeStartForFillPending = False
        DelayedKaraokeStartForFillMediaPath = ""
        KaraokeBoundaryFillFadeStarted = False

        cmdPlay.Enabled = True
        cmdPause.Enabled = False
        cmdRestart.Enabled = True
        cmdStop.Enabled = True

        KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke delayed start cancelled by presenter.")

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
        UpdateAudienceMainScreenButtonStates()

    End Sub

    ''' <summary>
    ''' The timer is stopped first, so it fires at most once per armed delay.
    ''' </summary>
    Private Sub tmrDelayedKaraokeStartForFill_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrDelayedKaraokeStartForFill.Tick
        tmrDelayedKaraokeStartForFill.Stop()

        If Not DelayedKaraokeStartForFillPending Then Return

        Dim ExpectedMediaPath As String = DelayedKaraokeStartForFillMediaPath
        ' The pending state is cleared before any check, so an abandoned or released start can
        ' never fire again.
        DelayedKaraokeStartForFillPending = False
        DelayedKaraokeStartForFillMediaPath = ""

        ' Paths are compared ignoring case. If different media has been loaded since arming,
        ' karaoke is not started.
        If Not String.Equals(ExpectedMediaPath, GetCurrentLoadedMediaPathForDelayedFillStart(), StringComparison.OrdinalIgnoreCase) Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke delayed start abandoned because the loaded media changed.")
            Return
        End If

        KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke delayed start releasing karaoke playback.")
        ' TryDelayKaraokeStartForFillTransition refuses to arm while this flag is set, so
        ' releasing the start cannot arm another delay.
        ReleasingDelayedKaraokeStartForFill = True
        Try
            StartLoadedTrackPlayback()
        Finally
            ReleasingDelayedKaraokeStartForFill = False
        End Try

        ' The queue refreshes only when a queued entry is loaded and karaoke actually became
        ' active.
        If CurrentQueueEntryID > 0 AndAlso IsKaraokePlaybackActive() Then
            RefreshSingerQueue(0, "delayed karaoke playback became active", 0)
        End If
    End Sub

    ''' <summary>
    ''' Video pauses the presenter player, its separate audio output and the audience copy together.
    ''' The audio path is ignored while a fade is running, so a pending fade action still completes.
    ''' </summary>
    Private Sub cmdPause_Click(sender As Object, e As EventArgs) Handles cmdPause.Click
        If IsCurrentLoadedVideo() Then
            If PresenterVideoPlayer IsNot Nothing Then
                PresenterVideoPlayer.Ctlcontrols.pause()
                If VideoAudioOutput IsNot Nothing Then
                    VideoAudioOutput.Pause()
                End If
                If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                    AudienceDisplay.PauseAudienceVideo()
                End If

                tmrPosition.Enabled = False
                tmrCdg.Enabled = False

                cmdPlay.Enabled = True
                cmdPause.Enabled = False
                cmdRestart.Enabled = True
                cmdStop.Enabled = True
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                UpdateAudienceMainScreenButtonStates()
            End If
        Else
            If AudioOutput Is Nothing Then Exit Sub
            If tmrFade.Enabled Then Exit Sub

            AudioOutput.Pause()
            tmrPosition.Enabled = False
            tmrCdg.Enabled = False
            cmdPlay.Enabled = True
            cmdPause.Enabled = False
            cmdRestart.Enabled = True
            cmdStop.Enabled = True
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            UpdateAudienceMainScreenButtonStates()
        End If

    End Sub

    Private Sub cmdStop_Click(sender As Object, e As EventArgs) Handles cmdStop.Click
        ' While a delayed start is pending, Stop only cancels it and leaves the fill music
        ' running.
        If DelayedKaraokeStartForFillPending Then
            CancelDelayedKaraokeStartForFillTransition()
            Return
        End If

        ' For a normal stop, the fill-music tail starts first. Video then stops at once, while
        ' audio fades out and stops, with call-next suppressed on completion.
        StartInterruptedFillMusicKaraokeTail(True)
        If IsCurrentLoadedVideo() Then
            StopLoadedVideoImmediately(FadeCompletionAction.StopTrack, True)
            Return
        End If

        BeginFadeOrCompleteImmediately(FadeCompletionAction.StopTrack, True)
    End Sub

    Private Sub cmdRestart_Click(sender As Object, e As EventArgs) Handles cmdRestart.Click
        ' The video restart seeks the presenter player, the video audio and the audience video to
        ' zero, then resumes. Errors from the player when seeking are ignored, so the restart
        ' still continues.
        If IsCurrentLoadedVideo() Then
            If PresenterVideoPlayer IsNot Nothing Then
                VideoPlaybackCompletionHandled = False

                Try
                    PresenterVideoPlayer.Ctlcontrols.currentPosition = 0
                Catch
                End Try

                SeekVideoAudioToSeconds(0)
                ApplyCurrentAudioAdjustments()

                If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                    AudienceDisplay.PlayAudienceVideo(SelectedVideoPath, 0)
                    AudienceDisplay.SetAudienceVideoPlaybackRate(GetCurrentTempoPlaybackRate())
                End If

                StartLoadedVideoPlayback()
            End If

            Return
        End If

        If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then Exit Sub
        If tmrFade.Enabled Then Exit Sub

        ' An audio restart skips the fade. It sets the restart action and completes it at once,
        ' which stops, rewinds and starts the track again.
        PendingFadeAction = FadeCompletionAction.RestartTrack
        PendingFadeSuppressCallNextOnStopCompletion = False
        CompleteFadeAction()

    End Sub

    ''' <summary>
    ''' If the reader has gone, the fade is abandoned and its pending action dropped, so no stop or
    ''' restart follows.
    ''' </summary>
    Private Sub tmrFade_Tick(sender As Object, e As EventArgs) Handles tmrFade.Tick
        If AudioReader Is Nothing Then
            tmrFade.Enabled = False
            PendingFadeAction = FadeCompletionAction.None
            PendingFadeSuppressCallNextOnStopCompletion = False
            Exit Sub
        End If

        ' The volume falls in 30 equal steps from the starting volume. At step 15 it is half, and
        ' at step 30 it reaches zero and the pending action runs.
        FadeStepNumber += 1
        Dim FadeFraction As Single = (30 - FadeStepNumber) / 30.0F
        If FadeFraction < 0 Then FadeFraction = 0
        AudioReader.Volume = FadeStartingVolume * FadeFraction

        If FadeStepNumber >= 30 Then
            tmrFade.Enabled = False
            CompleteFadeAction()
        End If

    End Sub

    Private Sub CompleteFadeAction()
        If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then
            PendingFadeAction = FadeCompletionAction.None
            PendingFadeSuppressCallNextOnStopCompletion = False
            UpdateAudienceMainScreenButtonStates()
            Exit Sub
        End If

        ' The pending request is copied and cleared before acting. The restart or performance
        ' completion below then runs on the copy, and any new request they make is not wiped.
        Dim PendingAction As FadeCompletionAction = PendingFadeAction
        Dim SuppressCallNextOnStopCompletion As Boolean = PendingFadeSuppressCallNextOnStopCompletion

        PendingFadeAction = FadeCompletionAction.None
        PendingFadeSuppressCallNextOnStopCompletion = False

        StopKaraokeAudioDetection()

        ' Marks the following Stop as one this method made itself.
        IgnoreNextPlaybackStoppedEvent = True
        AudioOutput.Stop()

        ' Full volume is restored and the track rewound, so the next Play starts cleanly at normal
        ' level after a fade to zero.
        AudioReader.Volume = GetKaraokePlaybackVolumeScalar()
        AudioReader.CurrentTime = TimeSpan.Zero
        If AudioProcessingStream IsNot Nothing Then
            AudioProcessingStream.Flush()
        End If
        If KaraokeAudioMonitor IsNot Nothing Then
            KaraokeAudioMonitor.ResetPeak()
        End If
        ResetKaraokeLyricsPlaybackClock(TimeSpan.Zero)
        LyricsRenderer.Reset()
        tmrPosition.Enabled = False
        tmrCdg.Enabled = False
        UpdatePositionLabel()
        RefreshLyricsImage()

        cmdPlay.Enabled = True
        cmdPause.Enabled = False
        cmdRestart.Enabled = True
        cmdStop.Enabled = True

        ' A restart replays at once. A stop completes the performance only when a queue entry is
        ' loaded.
        If PendingAction = FadeCompletionAction.RestartTrack Then
            UpdateAudienceMainScreenButtonStates()
            StartLoadedTrackPlayback()
            Exit Sub
        End If

        If PendingAction = FadeCompletionAction.StopTrack AndAlso CurrentQueueEntryID > 0 Then
            CompleteCurrentPerformance(SuppressCallNextOnStopCompletion)
        End If

        UpdateAudienceMainScreenButtonStates()
    End Sub

    ''' <summary>
    ''' Starts a 30-step fade towards the given action. It ignores the request while another fade
    ''' runs, and when nothing is playing (paused or stopped) the action completes at once.
    ''' </summary>
    Private Sub BeginFadeOrCompleteImmediately(ByVal CompletionAction As FadeCompletionAction, Optional ByVal SuppressCallNextOnStopCompletion As Boolean = False)
        If AudioOutput Is Nothing Then Exit Sub
        If AudioReader Is Nothing Then Exit Sub
        If tmrFade.Enabled Then Exit Sub

        PendingFadeAction = CompletionAction
        PendingFadeSuppressCallNextOnStopCompletion = SuppressCallNextOnStopCompletion

        If AudioOutput.PlaybackState <> PlaybackState.Playing Then
            CompleteFadeAction()
            Exit Sub
        End If

        FadeStartingVolume = AudioReader.Volume
        ' A zero or negative volume is replaced by 1, so the steps start from full volume.
        If FadeStartingVolume <= 0 Then FadeStartingVolume = 1
        FadeStepNumber = 0

        ' All transport buttons stay disabled until CompleteFadeAction re-enables them.
        cmdPlay.Enabled = False
        cmdPause.Enabled = False
        cmdRestart.Enabled = False
        cmdStop.Enabled = False

        tmrFade.Enabled = True
    End Sub

End Class
