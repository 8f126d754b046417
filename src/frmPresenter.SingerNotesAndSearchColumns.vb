' Backs the presenter's online-request and singer-notes dialogs. Repertoire and track searches go
' through a search helper whose run IDs let a newer search make an older one's results be dropped.
' Activation from settings and requester blocking call the online service, and singer suggestions
' merge a session list, loaded once, with best-guess matches. Two helpers pin grid column widths.
' The singer-notes state class links a singer grid to a notes box and invokes the context's
' SaveNotes delegate before a different singer's notes replace the text.
Imports System.Threading

Partial Public Class frmPresenter
    Inherits Form

    ' Another version's online request dialog state (nothing creates it and its fields are absent); kept out of the build.
#If KARAPLAYER_OTHER_VERSION Then
    Partial Friend NotInheritable Class OnlineRequestDialogState

        Friend Async Sub LoadSingerRepertoire()
            ' Taking a new run ID first makes any repertoire search still in flight stale, so its
            ' results are dropped by the IsCurrent checks after the await.
            Dim searchRunId = RepertoireSearch.Invalidate()
            ' The text is captured here, with null treated as empty, so the query uses the box as
            ' it stood when the search began.
            Dim repertoireSearchText = If(txtSingerRepertoireSearch.Text, "")

            dgvSingerRepertoire.DataSource = Nothing

            Try
                Dim selectedMatch = Presenter.GetSelectedOnlineRequestSingerMatch(txtSingerRepertoireSinger)

                ' When no existing singer matches the entry, nothing is queried and the grid stays
                ' empty with a prompt.
                If selectedMatch Is Nothing Then
                    dgvSingerRepertoire.DataSource = Nothing
                    UpdateSingerRepertoireHeader.Invoke()
                    lblSingerRepertoireCount.Text = "Select an existing singer to search their repertoire."
                    Return
                End If

                Dim selectedSingerID = selectedMatch.SingerID
                ' With preset track results in place, the repertoire query is skipped and an empty
                ' list comes back; otherwise the selected singer's songs are read, filtered by the
                ' captured text.
                Dim songs = Await RepertoireSearch.RunAsync(searchRunId,
                    Function() If(PresetTrackResults IsNot Nothing,
                            New List(Of DatabaseHelper.SingerRepertoireSongSummary)(),
                            DatabaseHelper.GetSingerRepertoireSongs(selectedSingerID, repertoireSearchText)), 0)

                ' A newer search or a disposed dialog means these results are discarded without
                ' touching any control.
                If Not RepertoireSearch.IsCurrent(searchRunId) OrElse RequestDialog.IsDisposed Then Return

                ' Each repertoire song's key and tempo change become the LastKeyChange and
                ' LastTempoChange of its track result.
                Dim results As New List(Of TrackSearchResult)()
                For Each song In songs
                    results.Add(New TrackSearchResult With {
                        .TrackID = song.TrackID,
                        .DiscCode = song.DiscCode,
                        .MediaType = song.MediaType,
                        .Artist = song.Artist,
                        .Title = song.Title,
                        .LastKeyChange = song.KeyChange,
                        .LastTempoChange = song.TempoChange
                    })
                Next

                dgvSingerRepertoire.DataSource = Nothing
                dgvSingerRepertoire.DataSource = results
                UpdateSingerRepertoireHeader.Invoke()
                ' For 1 result this reads "1 repertoire song. Click the track to use it."; for 0
                ' or 3 it uses the plural wording, e.g. "3 repertoire songs. Click the correct
                ' track to use it."
                lblSingerRepertoireCount.Text = $"{results.Count}{If(results.Count = 1, " repertoire song. Click the track to use it.", " repertoire songs. Click the correct track to use it.")}"
            Catch ex As Exception
                ' The same staleness guard applies to failures, so an old search's error cannot
                ' overwrite a newer search's results.
                If Not RepertoireSearch.IsCurrent(searchRunId) OrElse RequestDialog.IsDisposed Then Return
                dgvSingerRepertoire.DataSource = Nothing
                UpdateSingerRepertoireHeader.Invoke()
                lblSingerRepertoireCount.Text = $"Repertoire search error: {ex.Message}"
            End Try
        End Sub

        Friend Async Sub SearchTracks()
            Dim searchRunId = TrackSearch.Invalidate()
            ' The request's artist and title are trimmed and captured before the await, with null
            ' read as empty.
            Dim requestArtist = If(OnlineRequest.Artist, "").Trim()
            Dim requestTitle = If(OnlineRequest.Title, "").Trim()

            Try
                Dim searchText = If(txtTrackSearch.Text, "").Trim()
                Dim tracks = Await TrackSearch.RunAsync(searchRunId,
                    Function()
                        Dim results As List(Of TrackSearchResult) = Nothing
                        ' Preset results take precedence; otherwise the default search text
                        ' searches by the request's artist and title, and any other text searches
                        ' freely. Each query is capped at 200 rows.
                        If PresetTrackResults IsNot Nothing Then
                            results = PresetTrackResults
                        ElseIf String.Equals(searchText, DefaultTrackSearchText, StringComparison.OrdinalIgnoreCase) Then
                            results = DatabaseHelper.SearchAvailableTracksForOnlineRequest(requestArtist, requestTitle, 200)
                        Else
                            results = DatabaseHelper.SearchAvailableTracks(searchText, 200)
                        End If
                        ' A null result from either query is replaced by an empty list, so the
                        ' code below can always read Count.
                        If results Is Nothing Then
                            results = New List(Of TrackSearchResult)()
                        End If
                        ' Fallback: when a non-blank search finds nothing, the text is retried as
                        ' a title with a blank artist, e.g. "Hello" returning 0 rows leads to
                        ' SearchAvailableTracksForOnlineRequest("", "Hello", 200). Preset results
                        ' never take this path.
                        If PresetTrackResults Is Nothing AndAlso results.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(searchText) Then
                            results = DatabaseHelper.SearchAvailableTracksForOnlineRequest("", searchText, 200)
                            If results Is Nothing Then
                                results = New List(Of TrackSearchResult)()
                            End If
                        End If
                        Return results
                    End Function, 0)

                ' Results from a superseded search or for a closed dialog are ignored.
                If Not TrackSearch.IsCurrent(searchRunId) OrElse RequestDialog.IsDisposed Then Return

                TrackResultCount = tracks.Count
                ' BindingTrackResults stays True across the rebind and layout, and a new list
                ' always starts with no confirmed track selection.
                BindingTrackResults = True
                TrackSelectionConfirmed = False
                dgvTrackResults.TabStop = False
                dgvTrackResults.DataSource = Nothing
                dgvTrackResults.DataSource = tracks
                ' No row is left preselected; any exception from clearing the current cell is
                ' swallowed so binding still finishes.
                dgvTrackResults.ClearSelection()
                Try
                    dgvTrackResults.CurrentCell = Nothing
                Catch
                End Try
                ApplyTrackResultsLayout.Invoke()
                BindingTrackResults = False
                ' The status is refreshed only after the binding flag is cleared.
                UpdateTrackSelectionStatus.Invoke()
            Catch ex As Exception
                ' On failure the count is zeroed and the grid emptied, unless a newer search or a
                ' closed dialog makes the error irrelevant.
                If Not TrackSearch.IsCurrent(searchRunId) OrElse RequestDialog.IsDisposed Then Return
                TrackResultCount = 0
                dgvTrackResults.DataSource = Nothing
                UpdateTrackResultsHeader.Invoke()
                lblTrackSearchStatus.Text = "Track search error: " & ex.Message
            End Try
        End Sub

    End Class
#End If

    Private Async Sub ActivateVenueOnlineRequestsFromSettings(sender As Object, e As EventArgs, dlg As Form,
                                                              btnActivateOnlineRequests As Button,
                                                              txtApiBaseUrl As TextBox,
                                                              txtVenueCode As TextBox)
        Try
            ' The button stays disabled while registration runs, so repeated clicks cannot start a
            ' second registration.
            btnActivateOnlineRequests.Enabled = False
            Await RegisterVenueCodeOnlineFromSettingsDialogAsync(dlg, txtApiBaseUrl, txtVenueCode)
            ' The outcome is read back from the database rather than assumed. A stored code fills
            ' the box and leaves the button disabled as active; no code re-enables it for another
            ' try.
            If DatabaseHelper.VenueHasOnlineRequestCode(CurrentVenueID) Then
                txtVenueCode.Text = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID)
                btnActivateOnlineRequests.Text = "Online Requests Active"
                btnActivateOnlineRequests.Enabled = False
            Else
                btnActivateOnlineRequests.Enabled = True
            End If
        Catch ex As Exception
            ' Any failure re-enables the button and reports the message over the settings dialog.
            btnActivateOnlineRequests.Enabled = True
            frmKaraPlayerDialog.ShowError(dlg, "Online Requests Activation Error", ex.Message, "OK")
        End Try
    End Sub

    Private Async Function SetOnlineRequesterBlockedAsync(requesterToken As String,
                                                          blocked As Boolean,
                                                          displayName As String,
                                                          singerName As String,
                                                          artist As String,
                                                          title As String,
                                                          remoteRequestID As Integer) As Task(Of Boolean)
        ' The venue context is ensured before the coordinator call. Because of
        ' ConfigureAwait(False), code after these awaits may resume off the UI context, and
        ' nothing here touches controls.
        Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(Nothing, Nothing).ConfigureAwait(False)
        Using response As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().SetRequesterBlockedAsync(requesterToken, blocked, displayName, singerName, artist, title, remoteRequestID, CancellationToken.None).ConfigureAwait(False)
            ' A non-success status throws with the response's message or the default text, so the
            ' True return only ever means success.
            If Not response.IsSuccessStatusCode Then
                Throw New InvalidOperationException(response.GetMessage("KaraPlayer Online could not update the requester block."))
            End If
        End Using
        Return True
    End Function

    Private Function GetEffectiveOnlineRequestSingerSearchResults(query As String,
                                                                  ByRef sessionSingers As List(Of DatabaseHelper.SingerSearchResult),
                                                                  sessionVenueID As Integer,
                                                                  sessionVenueCode As String) As List(Of DatabaseHelper.SingerSearchResult)
        ' sessionSingers is a ByRef cache filled on first use. It is set to an empty list before
        ' the read, so a failed read leaves an empty list behind and the load is not retried on
        ' later calls.
        If sessionSingers Is Nothing Then
            sessionSingers = New List(Of DatabaseHelper.SingerSearchResult)()

            Try
                Using conn = DatabaseHelper.GetConnection()
                    sessionSingers = OnlineSingerAssociationReader.Read(conn, sessionVenueID, sessionVenueCode)
                End Using
            Catch ex As Exception
                KaraPlayerDiagnosticsHelper.LogEvent("Singer phone suggestions unavailable: " & ex.Message)
            End Try
        End If

        ' The cached session singers are combined with up to 100 best-guess matches for the query
        ' on every call.
        Return OnlineSingerAssociationReader.Combine(sessionSingers, GetOnlineRequestSingerBestGuessMatches(query, sessionVenueID, 100))
    End Function

#Region "Columns"

    Private Sub SearchGridColumnAutoFit(dgv As DataGridView,
                               ColumnName As String,
                               ColumnWidth As Integer)
        ' A column not present in the grid is ignored.
        If Not dgv.Columns.Contains(ColumnName) Then Return

        Dim column = dgv.Columns(ColumnName)
        ' DataGridView requires MinimumWidth of at least 2, so requested widths are clamped, e.g.
        ' 0 becomes 2.
        Dim fixedWidth = Math.Max(2, ColumnWidth)
        column.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        ' The minimum is lowered first so a width below the previous minimum is not held up by it,
        ' then raised to that width so the column cannot be shrunk below it.
        column.MinimumWidth = 2
        column.Width = fixedWidth
        column.MinimumWidth = fixedWidth

    End Sub

    Private Sub SearchGridColumnFilled(dgv As DataGridView,
                                 ColumnName As String,
                                 ColumnWidth As Integer)
        If Not dgv.Columns.Contains(ColumnName) Then Return

        Dim column = dgv.Columns(ColumnName)
        Dim fixedWidth = Math.Max(2, ColumnWidth)
        ' Same clamping and minimum ordering as the fixed version, but the column fills remaining
        ' space, with the given width as its starting width and floor.
        column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        column.MinimumWidth = 2
        column.Width = fixedWidth
        column.MinimumWidth = fixedWidth

    End Sub

#End Region

#Region "Singer Notes"

    Partial Private NotInheritable Class SingerNotesDialogState
        ''' <summary>
        ''' The singer whose notes are in the box, compared by reference with the context's
        ''' selection to detect a switch.
        ''' </summary>
        Public SelectedNotesSinger As DatabaseHelper.SingerSearchResult
        Public txtSingerNotes As TextBox
        ''' <summary>
        ''' Notes text as last loaded or saved, used as the baseline for change detection.
        ''' </summary>
        Public CurrentNotes As String
        Public lblSingerNotesHeader As Label
        Public dgvSingerList As DataGridView
        Public SingerSearch As LatestUiSearch
        Public txtSingerSearch As TextBox
        ''' <summary>
        ''' While True, row selection requests are ignored.
        ''' </summary>
        Public SuppressSingerSelection As Boolean
        Public UpdateSingerListColumns As Action
        Public UpdateSelectedSingerNotes As Action
        Public SingerSearchResults As List(Of DatabaseHelper.SingerSearchResult)
        Public FindMatchingSingers As Func(Of String, List(Of DatabaseHelper.SingerSearchResult))
        Public grpSingerNotes As GroupBox
        Public SelectSingerAtRow As Action(Of Integer)
        Public ClearSingerSelection As Action
        Public InitialSingerSearchText As String
        Public RunSingerSearch As MethodInvoker
        Public NotesContext As OnlineSingerSelectionState

        ''' <summary>
        ''' Persists any notes edits for the currently-selected or newly-entered singer.
        ''' </summary>
        Friend Sub SaveNotesIfChanged()
            ' With no existing singer selected, typed notes are held on the context for a singer
            ' still to be created, and nothing is written.
            If SelectedNotesSinger Is Nothing Then
                ' New singer entry
                NotesContext.NewSingerNotes = txtSingerNotes.Text
                Return
            End If

            ' Unchanged text skips the write entirely.
            If txtSingerNotes.Text = CurrentNotes Then
                Return
            End If

            Try
                ' Local copies change only after PersistNotes returns, so a failed save keeps the
                ' old baseline and the next call tries again.
                NotesContext.PersistNotes.Invoke(SelectedNotesSinger.SingerID, txtSingerNotes.Text)
                SelectedNotesSinger.Notes = txtSingerNotes.Text
                CurrentNotes = txtSingerNotes.Text
            Catch ex As Exception
                ' On failure the header shows that the notes were not saved, and the typed text
                ' stays in the box.
                lblSingerNotesHeader.Text = "Notes not saved — " & SelectedNotesSinger.DisplayName
                KaraPlayerDiagnosticsHelper.LogEvent($"Singer notes save failed: {ex.Message}")
            End Try
        End Sub

        Friend Sub SaveCurrentNotes()
            NotesContext.SaveNotes.Invoke()
        End Sub

        Friend Sub ShowSelectedSingerNotes()
            ' Only an actual change of singer, by reference, saves the old notes and reloads the
            ' box; the same singer keeps whatever is being typed.
            If Not Object.ReferenceEquals(SelectedNotesSinger, NotesContext.SelectedSinger) Then
                NotesContext.SaveNotes.Invoke()
                SelectedNotesSinger = NotesContext.SelectedSinger
                If NotesContext.SelectedSinger IsNot Nothing Then
                    lblSingerNotesHeader.Text = "Notes for " & NotesContext.SelectedSinger.DisplayName
                    txtSingerNotes.Text = If(NotesContext.SelectedSinger.Notes, "")
                Else
                    ' Clearing the selection shows the notes kept for a new singer.
                    lblSingerNotesHeader.Text = "Notes for new singer"
                    txtSingerNotes.Text = NotesContext.NewSingerNotes
                End If
                ' The newly loaded text becomes the baseline, so loading alone never counts as an
                ' edit.
                CurrentNotes = txtSingerNotes.Text
            End If
        End Sub

        Friend Sub ClearSelectedSinger()
            ' With the selection set to Nothing, the next notes refresh shows the new-singer
            ' notes.
            NotesContext.SelectedSinger = Nothing
            dgvSingerList.ClearSelection()
            dgvSingerList.CurrentCell = Nothing
        End Sub

        Friend Sub CloseSingerSearch()
            SingerSearch.Close()
        End Sub

        Friend Sub RefreshSingerListColumns()
            UpdateSingerListColumns.Invoke()
        End Sub

        Friend Sub SelectSingerRow(index As Integer)
            ' Out-of-range indexes, such as the -1 that a header click gives, are ignored, as are
            ' rows without a bound singer.
            If Not SuppressSingerSelection AndAlso index >= 0 AndAlso index < dgvSingerList.Rows.Count Then
                Dim singer = TryCast(dgvSingerList.Rows(index).DataBoundItem, DatabaseHelper.SingerSearchResult)
                If singer IsNot Nothing Then
                    ' The context's selection is set before the notes refresh and the
                    ' notification, so both see the new singer.
                    NotesContext.SelectedSinger = singer
                    dgvSingerList.Rows(index).Selected = True
                    UpdateSelectedSingerNotes.Invoke()
                    NotesContext.Notify()
                End If
            End If
        End Sub

        Friend Sub OnSingerListCellClick(sender As Object, e As DataGridViewCellEventArgs)
            ' Cell clicks go through the SelectSingerAtRow delegate rather than directly to
            ' SelectSingerRow.
            SelectSingerAtRow.Invoke(e.RowIndex)
        End Sub
    End Class

#End Region

End Class
