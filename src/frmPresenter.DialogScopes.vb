' Nested helper classes of the presenter form that hold the controls, values and event handlers
' for several dialogs. They cover a connection-warning window, the settings tab, and an
' online-request match dialog where a singer and a local or repertoire track are chosen, key and
' tempo are adjusted, and the request is queued. Each scope's public fields and delegates are
' assigned by the code that builds the dialog, and must be set before its handlers are attached,
' because the handlers read them without null checks. RequestMatchScope reaches the presenter
' through DialogScope.RequestScope.Presenter, so that chain must be complete. Text changes restart
' 350 ms timers so that searches run only after typing pauses, and a suppression flag keeps
' code-driven grid clears from looking like user picks.
Option Strict On
Option Explicit On
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Stateless helpers reached through the shared Instance, so callers can bind them as delegates
    ''' without creating objects.
    ''' </summary>
    Friend NotInheritable Class SharedLambdas

        Public Shared ReadOnly Instance As SharedLambdas = New SharedLambdas()

        Friend Function GetRemoteRequestId(ByVal item As DatabaseHelper.OnlineRequestSummary) As Integer
            Return item.RemoteRequestID
        End Function

        ''' <summary>
        ''' Zero counts as not positive, so an id of 0 is rejected as well as negatives.
        ''' </summary>
        Friend Function IsPositive(ByVal value As Integer) As Boolean
            Return value > 0
        End Function

        ''' <summary>
        ''' Both flags must be set; a candidate that should retire but has no private API key gives
        ''' False.
        ''' </summary>
        Friend Function ShouldRetireWithPrivateKey(ByVal Item As DatabaseHelper.FactoryResetOnlineVenueCandidate) As Boolean
            Return Item.ShouldRetireOnline AndAlso Item.HasPrivateApiKey
        End Function

        ''' <summary>
        ''' Adds a plus sign only for positive values, so 3 gives "+3", 0 gives "0", and -2 gives
        ''' "-2" because ToString already supplies the minus sign.
        ''' </summary>
        Friend Function FormatSignedNumber(ByVal Value As Integer) As String
            Dim formatted As String
            If Value > 0 Then
                formatted = "+" & Value.ToString()
            Else
                formatted = Value.ToString()
            End If
            Return formatted
        End Function

        ''' <summary>
        ''' Builds a button that fills its layout cell and carries the "Secondary" tag for
        ''' KaraPlayerStyleHelper theming; the caller adds it to a container and wires its Click.
        ''' </summary>
        Friend Function CreateSecondaryButton(ByVal ButtonText As String) As Button
            Dim newButton As New Button()
            newButton.Text = ButtonText
            newButton.Dock = DockStyle.Fill
            newButton.Margin = New Padding(4, 2, 4, 2)
            newButton.Font = New Font("Arial Narrow", 10.5F, FontStyle.Bold)
            KaraPlayerStyleHelper.AddThemeTag(newButton, "Secondary")
            Return newButton
        End Function
    End Class

    ''' <summary>
    ''' Links one warning form to the presenter so the presenter's OnlineConnectionWarning reference
    ''' can be cleared when that form closes.
    ''' </summary>
    Friend NotInheritable Class ConnectionWarningScope

        Public WarningForm As Form
        Public Presenter As frmPresenter

        Friend Sub CloseWarningRequested(ByVal sender As Object, ByVal e As EventArgs)
            CloseWarning()
        End Sub

        ''' <summary>
        ''' Close raises FormClosed, so if WarningForm_FormClosed is subscribed, ForgetWarning runs
        ''' as part of this call.
        ''' </summary>
        Friend Sub CloseWarning()
            WarningForm.Close()
        End Sub

        Friend Sub WarningForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            ForgetWarning()
        End Sub

        Friend Sub ForgetWarning()
            ' Reference check: the field is cleared only if it still points at this form, so
            ' closing an older warning cannot wipe out a newer one stored in its place.
            If Presenter.OnlineConnectionWarning Is WarningForm Then
                Presenter.OnlineConnectionWarning = Nothing
            End If
        End Sub
    End Class

    Friend NotInheritable Class SettingsTabScope

        Public MainTabs As TabControl
        Public Presenter As frmPresenter

        Friend Sub MainTabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            RefreshVenueCodeLabel()
        End Sub

        Friend Sub RefreshVenueCodeLabel()
            ' Compares tab references, so the label is refreshed only when the settings tab itself
            ' becomes selected, not on every tab change.
            If MainTabs.SelectedTab Is Presenter.tabSettings Then
                Presenter.UpdateSettingsOnlineRequestsVenueCodeLabel()
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class RequestMatchScope

        ''' <summary>
        ''' Fields are filled by the dialog builder; the delegates (FormatChange,
        ''' UpdateStatusLabels, ApplyTrackSettings, RefreshQueueButtons) must be non-null, because
        ''' they are invoked without checks.
        ''' </summary>
        Public KeyStatusLabel As Label
        Public FormatChange As Func(Of Integer, String)
        ''' <summary>
        ''' Current key offset, changed in single steps and kept within MinimumKeyChange and
        ''' MaximumKeyChange.
        ''' </summary>
        Public KeyChange As Integer
        Public TempoStatusLabel As Label
        ''' <summary>
        ''' Current tempo change, shown with a "%" suffix, changed in steps of 5 and kept within -50
        ''' to 50.
        ''' </summary>
        Public TempoChange As Integer
        Public UpdateStatusLabels As Action
        Public MatchSplitContainer As SplitContainer
        Public SingerGrid As DataGridView
        Public TrackTabs As TabControl
        Public ApplyTrackSettings As Action(Of TrackSearchResult)
        Public SongbookGrid As DataGridView
        Public RepertoireGrid As DataGridView
        Public AddToQueueButton As Button
        Public CreateSingerButton As Button
        Public NewSingerNameTextBox As TextBox
        Public RefreshQueueButtons As Action
        Public StatusLabel As Label
        Public DialogScope As MatchDialogScope
        Public SingerSelection As OnlineSingerSelectionState

        ''' <summary>
        ''' Writes both values through FormatChange; with FormatSignedNumber as the formatter, a key
        ''' of 2 and a tempo of -10 show as "+2" and "-10%".
        ''' </summary>
        Friend Sub ShowKeyAndTempo()
            KeyStatusLabel.Text = FormatChange.Invoke(KeyChange)
            TempoStatusLabel.Text = FormatChange.Invoke(TempoChange) & "%"
        End Sub

        Friend Sub KeyDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            LowerKey()
        End Sub

        Friend Sub LowerKey()
            ' Lowers by one but never below MinimumKeyChange, then refreshes the labels through
            ' the shared delegate.
            KeyChange = Math.Max(MinimumKeyChange, KeyChange - 1)
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub KeyResetButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            ResetKey()
        End Sub

        Friend Sub ResetKey()
            KeyChange = 0
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub KeyUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            RaiseKey()
        End Sub

        Friend Sub RaiseKey()
            ' Raises by one but never above MaximumKeyChange.
            KeyChange = Math.Min(MaximumKeyChange, KeyChange + 1)
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub TempoDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            SlowTempo()
        End Sub

        Friend Sub SlowTempo()
            ' Steps down by 5 with a floor of -50; a value loaded from a track, such as -47,
            ' becomes -52 and is then clamped to -50.
            TempoChange = Math.Max(-50, TempoChange - 5)
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub TempoResetButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            ResetTempo()
        End Sub

        Friend Sub ResetTempo()
            TempoChange = 0
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub TempoUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            SpeedUpTempo()
        End Sub

        Friend Sub SpeedUpTempo()
            ' Steps up by 5 with a ceiling of 50; 48 becomes 53 and is clamped to 50.
            TempoChange = Math.Min(50, TempoChange + 5)
            UpdateStatusLabels.Invoke()
        End Sub

        Friend Sub ApplyDialogScaling(ByVal matchFormSender As Object, ByVal matchFormArgs As EventArgs)
            ' Scales using the current form and split container each time, so it can be rerun
            ' after either has changed size.
            DialogScope.RequestScope.Presenter.ApplySimpleOnlineRequestMatchDialogScaling(DialogScope.MatchForm, MatchSplitContainer)
        End Sub

        Friend Sub ReapplyDialogScaling(ByVal matchFormSender As Object, ByVal matchFormArgs As EventArgs)
            ' Makes the same call as ApplyDialogScaling, so the layout can be recalculated from a
            ' second event.
            DialogScope.RequestScope.Presenter.ApplySimpleOnlineRequestMatchDialogScaling(DialogScope.MatchForm, MatchSplitContainer)
        End Sub

        ''' <summary>
        ''' A Nothing track leaves the values and labels unchanged. Otherwise the track's last key
        ''' and tempo are used first, and the singer's stored history is consulted only when both
        ''' are zero. For example, a track with 0/0 and a stored +2/-10 for the selected singer
        ''' loads +2/-10, while a track with +1/0 keeps +1/0.
        ''' </summary>
        Friend Sub LoadTrackSettings(ByVal TrackToUse As TrackSearchResult)
            If TrackToUse IsNot Nothing Then
                KeyChange = TrackToUse.LastKeyChange
                TempoChange = TrackToUse.LastTempoChange
                If KeyChange = 0 AndAlso TempoChange = 0 Then
                    Dim selectedSinger As DatabaseHelper.SingerSearchResult = DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestSingerMatch(SingerGrid)
                    If selectedSinger IsNot Nothing Then
                        Dim storedSettings As DatabaseHelper.StoredAudioSettings = DatabaseHelper.GetMostRecentSingerSongAudioSettings(selectedSinger.SingerID, TrackToUse.TrackID)
                        ' A returned settings object may hold no data, so SettingsFound must also
                        ' be true before its values replace the zeros.
                        If storedSettings IsNot Nothing AndAlso storedSettings.SettingsFound Then
                            KeyChange = storedSettings.KeyChange
                            TempoChange = storedSettings.TempoChange
                        End If
                    End If
                End If
                ' Refreshes even when the fallback found nothing, so the labels always match the
                ' track just chosen.
                UpdateStatusLabels.Invoke()
            End If
        End Sub

        Friend Sub SongbookGrid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            ApplySongbookSelection()
        End Sub

        Friend Sub ApplySongbookSelection()
            ' Acts only while the songbook tab, matched by name without regard to case, is
            ' selected, so selection changes in a hidden grid do not overwrite the key and tempo.
            If TrackTabs IsNot Nothing AndAlso TrackTabs.SelectedTab IsNot Nothing AndAlso String.Equals(TrackTabs.SelectedTab.Name, "tabOnlineRequestSongbookPage", StringComparison.OrdinalIgnoreCase) Then
                ApplyTrackSettings.Invoke(DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(SongbookGrid))
            End If
        End Sub

        Friend Sub RepertoireGrid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            ApplyRepertoireSelection()
        End Sub

        Friend Sub ApplyRepertoireSelection()
            ' Same guard as the songbook handler, for the repertoire tab.
            If TrackTabs IsNot Nothing AndAlso TrackTabs.SelectedTab IsNot Nothing AndAlso String.Equals(TrackTabs.SelectedTab.Name, "tabOnlineRequestRepertoirePage", StringComparison.OrdinalIgnoreCase) Then
                ApplyTrackSettings.Invoke(DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(RepertoireGrid))
            End If
        End Sub

        Friend Sub TrackTabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            ApplySelectedTrack()
        End Sub

        Friend Sub ApplySelectedTrack()
            ' The overload that takes the tabs and both grids picks the selection from the grid
            ' belonging to the newly active tab.
            ApplyTrackSettings.Invoke(DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(TrackTabs, SongbookGrid, RepertoireGrid))
        End Sub

        ''' <summary>
        ''' Add to Queue needs both a selected singer and a track. Create New Singer needs a track
        ''' and a non-blank name but no selected singer. The If(hasSinger, hasTrack, False) form is
        ''' equal to hasSinger AndAlso hasTrack.
        ''' </summary>
        Friend Sub UpdateQueueButtons()
            Dim hasSinger As Boolean = DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestSingerMatch(SingerGrid) IsNot Nothing
            Dim hasTrack As Boolean = DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(TrackTabs, SongbookGrid, RepertoireGrid) IsNot Nothing
            AddToQueueButton.Enabled = If(hasSinger, hasTrack, False)
            CreateSingerButton.Enabled = hasTrack AndAlso Not String.IsNullOrWhiteSpace(NewSingerNameTextBox.Text)
        End Sub

        Friend Sub MatchForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
            SaveSingerNotes()
        End Sub

        Friend Sub SaveSingerNotes()
            ' Either SingerSelection or its SaveNotes may be Nothing, in which case nothing is
            ' saved. This runs on every close, including a cancelled dialog.
            SingerSelection?.SaveNotes?.Invoke()
        End Sub

        Friend Sub SingerSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnSingerSelectionChanged()
        End Sub

        Friend Sub OnSingerSelectionChanged()
            ' Each selection, click, tab and name-change handler below only reruns this delegate,
            ' so button enabling is decided in one place.
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub SongbookSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnSongbookSelectionChanged()
        End Sub

        Friend Sub OnSongbookSelectionChanged()
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub SongbookCellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            OnSongbookCellClick()
        End Sub

        Friend Sub OnSongbookCellClick()
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub RepertoireSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnRepertoireSelectionChanged()
        End Sub

        Friend Sub OnRepertoireSelectionChanged()
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub RepertoireCellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            OnRepertoireCellClick()
        End Sub

        Friend Sub OnRepertoireCellClick()
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub TrackTabChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnTrackTabChanged()
        End Sub

        Friend Sub OnTrackTabChanged()
            RefreshQueueButtons.Invoke()
        End Sub

        Friend Sub NewSingerNameChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnNewSingerNameChanged()
        End Sub

        Friend Sub OnNewSingerNameChanged()
            RefreshQueueButtons.Invoke()
        End Sub

        ''' <summary>
        ''' Shared by the Add to Queue and Create New Singer buttons; the sender decides which path
        ''' runs.
        ''' </summary>
        Friend Sub QueueButton_Click(ByVal actionSender As Object, ByVal actionArgs As EventArgs)
            Dim selectedTrack As TrackSearchResult = DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(TrackTabs, SongbookGrid, RepertoireGrid)
            If selectedTrack Is Nothing Then
                StatusLabel.Text = "Select a local karaoke track before adding the request to the queue."
                Return
            End If
            ' The chosen key and tempo are written onto the track object before confirmation, so
            ' LoadTrackSettings picks them up as last used even if the user then goes back.
            selectedTrack.LastKeyChange = KeyChange
            selectedTrack.LastTempoChange = TempoChange
            Dim newSingerName As String = ""
            If NewSingerNameTextBox IsNot Nothing Then
                newSingerName = NewSingerNameTextBox.Text.Trim()
            End If
            Dim selectedSinger As DatabaseHelper.SingerSearchResult = DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestSingerMatch(SingerGrid)
            ' A typed name counts only when the Create button was clicked; clicking Add with a
            ' name typed still uses the selected existing singer.
            Dim createNewSinger As Boolean = actionSender Is CreateSingerButton AndAlso Not String.IsNullOrWhiteSpace(newSingerName)
            Dim singerNotes As String = ""
            If createNewSinger Then
                Dim notes As String
                ' With a singer selected, the notes come from the selection state (empty if none).
                ' Otherwise they are read from the descendant control with that name, which must
                ' exist and be a TextBox, or First and CType throw before the Try below.
                If selectedSinger IsNot Nothing Then
                    notes = If(SingerSelection?.NewSingerNotes, "")
                Else
                    notes = CType(DialogScope.MatchForm.Controls.Find("lblOnlineRequestSingerStatus", True).First(), TextBox).Text
                End If
                singerNotes = notes
                ' The selected singer is dropped so the queue call creates a new singer instead of
                ' reusing the existing one.
                selectedSinger = Nothing
            End If
            ' A Create click with a blank name skips everything, with no status message.
            If actionSender IsNot CreateSingerButton OrElse createNewSinger Then
                If selectedSinger Is Nothing AndAlso Not createNewSinger Then
                    StatusLabel.Text = "Select an existing singer for Add to Queue, or enter a name and use Create New Singer."
                    Return
                End If
                Try
                    ' The new name is used when creating, and otherwise the existing singer's
                    ' display name; selectedSinger is known to be non-null on the second branch.
                    Dim singerName As String = If(createNewSinger, newSingerName, selectedSinger.DisplayName)
                    Dim confirmationText As String = If(createNewSinger, "Create a new singer and add this song to the queue?", "Add this singer and song to the queue?") & Environment.NewLine & Environment.NewLine & "Singer: " & singerName & Environment.NewLine & "Song: " & selectedTrack.Title & Environment.NewLine & "Artist: " & selectedTrack.Artist
                    ' Choosing Go Back returns False, which leaves the dialog open with nothing
                    ' queued.
                    If Not frmKaraPlayerDialog.ShowConfirmation(DialogScope.MatchForm, If(createNewSinger, "Create New Singer", "Add to Queue"), confirmationText, "Confirm", "Go Back", KaraPlayerDialogIcon.Question) Then
                        Return
                    End If
                    ' Zero or a negative result is treated as failure and leaves the dialog open;
                    ' only a positive result goes on to close it with OK.
                    If DialogScope.RequestScope.Presenter.QueueMatchedOnlineRequestInKernel(DialogScope.MatchForm, DialogScope.RequestScope.Request, selectedTrack, newSingerName, selectedSinger, KeyChange, TempoChange, True, createNewSinger, singerNotes) <= 0 Then
                        Return
                    End If
                    ' DialogResult is set before Close so the code that opened the dialog sees OK.
                    DialogScope.MatchForm.DialogResult = System.Windows.Forms.DialogResult.OK
                    DialogScope.MatchForm.Close()
                Catch ex As Exception
                    frmKaraPlayerDialog.ShowError(DialogScope.MatchForm, "Add Online Request Error", "KaraPlayer could not add this online request to the singer queue." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
                End Try
            End If
        End Sub

        Friend Sub SongbookGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            ' A RowIndex of -1 is a header double-click and is ignored.
            If e.RowIndex >= 0 Then
                If SingerGrid Is Nothing Then
                    StatusLabel.Text = "Select an existing singer before double-clicking a local karaoke track."
                    Return
                End If
                ' Selects only the clicked row. Setting CurrentCell fails if the grid has no
                ' "Title" column, and that error is swallowed because the row is already selected.
                SongbookGrid.ClearSelection()
                SongbookGrid.Rows(e.RowIndex).Selected = True
                Try
                    SongbookGrid.CurrentCell = SongbookGrid.Rows(e.RowIndex).Cells("Title")
                Catch ex As Exception
                End Try
                If DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(SongbookGrid) Is Nothing Then
                    StatusLabel.Text = "Select a valid local karaoke track before adding the request to the queue."
                    Return
                End If
                If DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestSingerMatch(SingerGrid) Is Nothing Then
                    StatusLabel.Text = "Select an existing singer before double-clicking a song, or use Create New Singer."
                    Return
                End If
                ' Routes through QueueButton_Click with AddToQueueButton as sender, so the
                ' existing-singer path and its confirmation are used.
                AddToQueueButton.PerformClick()
            End If
        End Sub

        Friend Sub RepertoireGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            ' As with the songbook double-click, a missing singer is reported here before the
            ' queue click path is used.
            If e.RowIndex >= 0 Then
                ' Same selection steps as the songbook double-click; unlike that handler there is
                ' no SingerGrid null check here.
                RepertoireGrid.ClearSelection()
                RepertoireGrid.Rows(e.RowIndex).Selected = True
                Try
                    RepertoireGrid.CurrentCell = RepertoireGrid.Rows(e.RowIndex).Cells("Title")
                Catch ex As Exception
                End Try
                If DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestTrackMatch(RepertoireGrid) Is Nothing Then
                    StatusLabel.Text = "Select a valid repertoire track before adding the request to the queue."
                    Return
                End If
                If DialogScope.RequestScope.Presenter.GetSelectedOnlineRequestSingerMatch(SingerGrid) Is Nothing Then
                    StatusLabel.Text = "Select an existing singer before double-clicking a song, or use Create New Singer."
                    Return
                End If
                AddToQueueButton.PerformClick()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pairs the match form with the request scope; RequestMatchScope uses both to reach the form,
    ''' the request and the presenter.
    ''' </summary>
    Friend NotInheritable Class MatchDialogScope

        Public MatchForm As Form
        Public RequestScope As OnlineRequestScope
    End Class

    Friend NotInheritable Class OnlineRequestScope

        Public Request As DatabaseHelper.OnlineRequestSummary
        Public Presenter As frmPresenter
    End Class

    Partial Friend NotInheritable Class TrackMatchSearchScope

        ''' <summary>
        ''' Number of local matches, used only to word the no-selection status text.
        ''' </summary>
        Public LocalMatchCount As Integer
        Public LocalTrackStatusLabel As Label
        ''' <summary>
        ''' Set while code clears the local grid, so HandleLocalSelectionChanged ignores the
        ''' SelectionChanged events that clearing raises.
        ''' </summary>
        Public SuppressLocalSelectionEvents As Boolean
        Public LocalTrackGrid As DataGridView
        ''' <summary>
        ''' True only after the mouse hit a data row; a selection change without it is treated as
        ''' automatic and reset.
        ''' </summary>
        Public LocalTrackRowClicked As Boolean
        Public ShowLocalMatchStatus As Action
        Public ClearLocalSelection As Action
        Public LocalSearch As LatestUiSearch
        Public OnlineRequest As DatabaseHelper.OnlineRequestSummary
        Public LocalSearchTextBox As TextBox
        Public LocalSearchResults As List(Of TrackSearchResult)
        Public LastLocalSearchText As String
        Public MatchGroupBox As GroupBox
        Public ResetLocalSelection As Action
        Public LocalSearchTimer As Timer
        Public RunLocalSearch As Action
        Public RepertoireGrid As DataGridView
        Public RepertoireSearch As LatestUiSearch
        Public RepertoireSearchTextBox As TextBox
        Public SingerGrid As DataGridView
        Public RunSingerSearch As Action
        Public RepertoireStatusLabel As Label
        Public RepertoireSearchTimer As Timer
        Public RunRepertoireSearch As Action
        Public MatchTabs As TabControl
        Public Theme As KaraPlayerThemePalette
        Public RepertoireTabPage As TabPage
        Public Presenter As frmPresenter

        ''' <summary>
        ''' Copies each field by value, so the copy shares the same controls, delegates, search
        ''' objects and result list, while the count, flags and text become independent snapshots.
        ''' Presenter is not copied and must be assigned separately; a Nothing source leaves every
        ''' field at its default.
        ''' </summary>
        Public Sub New(ByVal source As TrackMatchSearchScope)
            If source IsNot Nothing Then
                Me.LocalMatchCount = source.LocalMatchCount
                Me.LocalTrackStatusLabel = source.LocalTrackStatusLabel
                Me.SuppressLocalSelectionEvents = source.SuppressLocalSelectionEvents
                Me.LocalTrackGrid = source.LocalTrackGrid
                Me.LocalTrackRowClicked = source.LocalTrackRowClicked
                Me.ShowLocalMatchStatus = source.ShowLocalMatchStatus
                Me.ClearLocalSelection = source.ClearLocalSelection
                Me.LocalSearch = source.LocalSearch
                Me.OnlineRequest = source.OnlineRequest
                Me.LocalSearchTextBox = source.LocalSearchTextBox
                Me.LocalSearchResults = source.LocalSearchResults
                Me.LastLocalSearchText = source.LastLocalSearchText
                Me.MatchGroupBox = source.MatchGroupBox
                Me.ResetLocalSelection = source.ResetLocalSelection
                Me.LocalSearchTimer = source.LocalSearchTimer
                Me.RunLocalSearch = source.RunLocalSearch
                Me.RepertoireGrid = source.RepertoireGrid
                Me.RepertoireSearch = source.RepertoireSearch
                Me.RepertoireSearchTextBox = source.RepertoireSearchTextBox
                Me.SingerGrid = source.SingerGrid
                Me.RunSingerSearch = source.RunSingerSearch
                Me.RepertoireStatusLabel = source.RepertoireStatusLabel
                Me.RepertoireSearchTimer = source.RepertoireSearchTimer
                Me.RunRepertoireSearch = source.RunRepertoireSearch
                Me.MatchTabs = source.MatchTabs
                Me.Theme = source.Theme
                Me.RepertoireTabPage = source.RepertoireTabPage
            End If
        End Sub

        ''' <summary>
        ''' Picks the wording by count: 0 and 1 have their own sentences, and 3 gives "No local
        ''' track selected. 3 local track matches. Click the correct track to use it."
        ''' </summary>
        Friend Sub ShowNoTrackSelectedStatus()
            If LocalMatchCount = 0 Then
                LocalTrackStatusLabel.Text = "No local track selected. 0 local track matches."
                Return
            End If
            If LocalMatchCount = 1 Then
                LocalTrackStatusLabel.Text = "No local track selected. 1 local track match. Click the track to use it."
                Return
            End If
            LocalTrackStatusLabel.Text = "No local track selected. " & LocalMatchCount.ToString() & " local track matches. Click the correct track to use it."
        End Sub

        ''' <summary>
        ''' Clearing raises SelectionChanged, so the flag is raised first. Finally lowers it even if
        ''' clearing throws, and such errors are ignored.
        ''' </summary>
        Friend Sub ClearLocalTrackSelection()
            Try
                SuppressLocalSelectionEvents = True
                LocalTrackGrid.ClearSelection()
                LocalTrackGrid.CurrentCell = Nothing
            Catch ex As Exception
            Finally
                SuppressLocalSelectionEvents = False
            End Try
        End Sub

        ''' <summary>
        ''' BeginInvoke posts the reset to the grid's UI message queue, so it runs after the current
        ''' event has finished instead of inside it.
        ''' </summary>
        Friend Sub ScheduleLocalSelectionReset()
            Try
                LocalTrackGrid.BeginInvoke(New MethodInvoker(Sub()
                                                                 Try
                                                                     ' By the time the posted call runs, the grid may
                                                                     ' have been disposed along with the dialog.
                                                                     If LocalTrackGrid Is Nothing OrElse LocalTrackGrid.IsDisposed Then
                                                                         Return
                                                                     End If
                                                                     SuppressLocalSelectionEvents = True
                                                                     LocalTrackRowClicked = False
                                                                     LocalTrackGrid.ClearSelection()
                                                                     LocalTrackGrid.CurrentCell = Nothing
                                                                     ' Takes the grid out of the tab order until a row is
                                                                     ' clicked; LocalTrackGrid_CellClick sets TabStop
                                                                     ' back to True.
                                                                     LocalTrackGrid.TabStop = False
                                                                     ShowLocalMatchStatus.Invoke()
                                                                 Catch ex As Exception
                                                                 Finally
                                                                     SuppressLocalSelectionEvents = False
                                                                 End Try
                                                             End Sub))
            Catch ex As Exception
                ' If posting fails, for example because the grid has no window handle yet, the
                ' reset is done at once through the delegates instead.
                ClearLocalSelection.Invoke()
                ShowLocalMatchStatus.Invoke()
            End Try
        End Sub

        Friend Sub LocalSearchTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            StopTimerAndRunLocalSearch()
        End Sub

        ''' <summary>
        ''' The timer is stopped first, so each pause in typing produces exactly one search rather
        ''' than one per interval.
        ''' </summary>
        Friend Sub StopTimerAndRunLocalSearch()
            LocalSearchTimer.Stop()
            RunLocalSearch.Invoke()
        End Sub

        Friend Sub LocalSearchDisposed(ByVal sender As Object, ByVal e As EventArgs)
            DisposeLocalSearch()
        End Sub

        Friend Sub DisposeLocalSearch()
            ' Stops before disposing so no further Tick reaches a search that is being closed.
            LocalSearchTimer.Stop()
            LocalSearchTimer.Dispose()
            LocalSearch.Close()
        End Sub

        Friend Sub LocalSearchTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            RestartLocalSearchTimer()
        End Sub

        ''' <summary>
        ''' Debounces typing. Each change invalidates the pending search, clears the selection and
        ''' the grid, and restarts a 350 ms timer. Keystrokes less than 350 ms apart keep pushing
        ''' the search back, so typing "abc" quickly runs one search about 350 ms after the "c".
        ''' Blank text searches at once with no delay.
        ''' </summary>
        Friend Sub RestartLocalSearchTimer()
            LocalSearch.Invalidate()
            ClearLocalSelection.Invoke()
            LocalTrackGrid.DataSource = Nothing
            LocalSearchTimer.Stop()
            If String.IsNullOrWhiteSpace(LocalSearchTextBox.Text) Then
                RunLocalSearch.Invoke()
                Return
            End If
            LocalSearchTimer.Interval = 350
            LocalSearchTimer.Start()
        End Sub

        Friend Sub LocalTrackGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            ' HitTest gives a RowIndex of -1 for headers and empty space, so only presses on data
            ' rows count as row clicks.
            Dim hit As DataGridView.HitTestInfo = LocalTrackGrid.HitTest(e.X, e.Y)
            LocalTrackRowClicked = hit.RowIndex >= 0
        End Sub

        Friend Sub LocalTrackGrid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            HandleLocalSelectionChanged()
        End Sub

        ''' <summary>
        ''' Ignores code-driven changes. A change not caused by a row click is undone, and a click
        ''' on a row without a valid track falls back to the match-count status.
        ''' </summary>
        Friend Sub HandleLocalSelectionChanged()
            If Not SuppressLocalSelectionEvents Then
                If Not LocalTrackRowClicked Then
                    ResetLocalSelection.Invoke()
                    Return
                End If
                Dim selectedTrack As TrackSearchResult = Presenter.GetSelectedOnlineRequestTrackMatch(LocalTrackGrid)
                If selectedTrack Is Nothing Then
                    ShowLocalMatchStatus.Invoke()
                    Return
                End If
                LocalTrackStatusLabel.Text = "Using local track: " & selectedTrack.Artist & " - " & selectedTrack.Title
            End If
        End Sub

        Friend Sub LocalTrackGrid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            ' A header click clears the row-click flag, so the next selection change is reset.
            If e.RowIndex < 0 Then
                LocalTrackRowClicked = False
                Return
            End If
            LocalTrackRowClicked = True
            ' Puts the grid back in the tab order, undoing ScheduleLocalSelectionReset, then
            ' selects just the clicked row with its Title cell as current, ignoring a missing
            ' column.
            LocalTrackGrid.TabStop = True
            LocalTrackGrid.ClearSelection()
            LocalTrackGrid.Rows(e.RowIndex).Selected = True
            Try
                LocalTrackGrid.CurrentCell = LocalTrackGrid.Rows(e.RowIndex).Cells("Title")
            Catch ex As Exception
            End Try
            Dim selectedTrack As TrackSearchResult = Presenter.GetSelectedOnlineRequestTrackMatch(LocalTrackGrid)
            If selectedTrack IsNot Nothing Then
                LocalTrackStatusLabel.Text = "Using local track: " & selectedTrack.Artist & " - " & selectedTrack.Title
            End If
        End Sub

        ''' <summary>
        ''' Errors while clearing are ignored; the repertoire grid has no suppression flag because
        ''' its selection changes are not handled in this class.
        ''' </summary>
        Friend Sub ClearRepertoireSelection()
            Try
                RepertoireGrid.ClearSelection()
                RepertoireGrid.CurrentCell = Nothing
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub RepertoireSearchTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            StopTimerAndRunRepertoireSearch()
        End Sub

        Friend Sub StopTimerAndRunRepertoireSearch()
            ' Stopped before the search so the timer acts as a one-shot delay.
            RepertoireSearchTimer.Stop()
            RunRepertoireSearch.Invoke()
        End Sub

        Friend Sub RepertoireSearchDisposed(ByVal sender As Object, ByVal e As EventArgs)
            DisposeRepertoireSearch()
        End Sub

        Friend Sub DisposeRepertoireSearch()
            ' Stops, disposes, then closes the search object, in the same order as the local
            ' search.
            RepertoireSearchTimer.Stop()
            RepertoireSearchTimer.Dispose()
            RepertoireSearch.Close()
        End Sub

        Friend Sub RepertoireSearchTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            RestartRepertoireSearchTimer()
        End Sub

        ''' <summary>
        ''' Same debounce as the local search, with a 350 ms delay and an immediate search on blank
        ''' text, but without clearing any selection delegate.
        ''' </summary>
        Friend Sub RestartRepertoireSearchTimer()
            RepertoireSearch.Invalidate()
            RepertoireGrid.DataSource = Nothing
            RepertoireSearchTimer.Stop()
            If String.IsNullOrWhiteSpace(RepertoireSearchTextBox.Text) Then
                RunRepertoireSearch.Invoke()
                Return
            End If
            RepertoireSearchTimer.Interval = 350
            RepertoireSearchTimer.Start()
        End Sub

        Friend Sub RepertoireSearchRequested(ByVal sender As Object, ByVal e As EventArgs)
            RequestRepertoireSearch()
        End Sub

        Friend Sub RequestRepertoireSearch()
            ' Runs the search at once with no timer delay.
            RunRepertoireSearch.Invoke()
        End Sub

        Friend Sub RepertoireSearchRefreshRequested(ByVal sender As Object, ByVal e As EventArgs)
            RefreshRepertoireSearch()
        End Sub

        Friend Sub RefreshRepertoireSearch()
            ' Identical to RequestRepertoireSearch, for a separate refresh event.
            RunRepertoireSearch.Invoke()
        End Sub

        Friend Sub RepertoireGrid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            ' Header clicks (RowIndex -1) are ignored; a click selects only that row and updates
            ' the repertoire status when the row maps to a valid track.
            If e.RowIndex >= 0 Then
                RepertoireGrid.ClearSelection()
                RepertoireGrid.Rows(e.RowIndex).Selected = True
                Try
                    RepertoireGrid.CurrentCell = RepertoireGrid.Rows(e.RowIndex).Cells("Title")
                Catch ex As Exception
                End Try
                Dim selectedTrack As TrackSearchResult = Presenter.GetSelectedOnlineRequestTrackMatch(RepertoireGrid)
                If selectedTrack IsNot Nothing Then
                    RepertoireStatusLabel.Text = "Using repertoire track: " & selectedTrack.Artist & " - " & selectedTrack.Title
                End If
            End If
        End Sub

        ''' <summary>
        ''' Owner-draws each tab header. The selected tab uses the main button colours and the
        ''' others use the secondary colours. The border is inset by one pixel each side so it stays
        ''' inside the tab bounds, and indexes outside the page range are skipped.
        ''' </summary>
        Friend Sub MatchTabs_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
            If e.Index >= 0 AndAlso e.Index < MatchTabs.TabPages.Count Then
                Dim isSelected As Boolean = e.Index = MatchTabs.SelectedIndex
                Dim backColour As Color = If(isSelected, Theme.ButtonBackColour, Theme.SecondaryButtonBackColour)
                Dim textColour As Color = If(isSelected, Theme.ButtonTextColour, Theme.SecondaryButtonTextColour)
                Using backBrush As New SolidBrush(backColour)
                    e.Graphics.FillRectangle(backBrush, e.Bounds)
                End Using
                Using borderPen As New Pen(Theme.PanelBorderColour)
                    e.Graphics.DrawRectangle(borderPen, Rectangle.Inflate(e.Bounds, -1, -1))
                End Using
                TextRenderer.DrawText(e.Graphics, MatchTabs.TabPages(e.Index).Text, MatchTabs.Font, e.Bounds, textColour, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
        End Sub

        Friend Sub MatchTabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            RunRepertoireSearchIfSelected()
        End Sub

        Friend Sub RunRepertoireSearchIfSelected()
            ' Compares page references, so the repertoire search reruns each time its tab becomes
            ' selected and not on other tab changes.
            If MatchTabs.SelectedTab Is RepertoireTabPage Then
                RunRepertoireSearch.Invoke()
            End If
        End Sub

        Friend Sub MatchForm_Shown(ByVal sender As Object, ByVal e As EventArgs)
            RunInitialSearches()
        End Sub

        ''' <summary>
        ''' Posted with BeginInvoke so both searches start after the Shown event returns and the
        ''' form is on screen. The disposed check skips them if the dialog has already closed.
        ''' </summary>
        Friend Sub RunInitialSearches()
            MatchGroupBox.BeginInvoke(New MethodInvoker(Sub()
                                                            If Not MatchGroupBox.IsDisposed Then
                                                                RunLocalSearch.Invoke()
                                                                RunRepertoireSearch.Invoke()
                                                            End If
                                                        End Sub))
        End Sub
    End Class

End Class
