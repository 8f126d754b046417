' Drives the singer management tab of the presenter form, plus a few small helpers for online
' requests, the queue grid tooltip and songbook naming. The singer list comes from a database
' search, gets duplicate-name labels for the current venue and is sorted before binding. Each
' selection reloads the singer's details from the database into the edit boxes and summary. Delete
' and merge both run database previews and two confirmation dialogs before changing anything. A
' merge is a staged flow held in form-level fields: pick a source, pick a different target,
' preview, then merge. UpdateSingerManagementMergeButtonState recomputes every merge button from
' those fields after each step.
Option Strict On
Option Explicit On

Imports System.Text

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Rebinds the singer grid from a fresh search and reselects a row: the row whose SingerID
    ''' equals SingerIDToSelect if it is in the results, otherwise the first row. The default of 0
    ''' always takes the first row. After the rows are bound, the details panel is reloaded for
    ''' whatever ended up selected.
    ''' </summary>
    Private Sub RefreshSingerManagementSingerList(Optional SingerIDToSelect As Integer = 0)
        If grdSingerManagementSingers Is Nothing Then Exit Sub

        ' Binding a new data source and selecting rows both raise grid selection events. The flag
        ' stays set for the whole refresh so code that checks it can tell these changes come from
        ' here. Finally clears it even when the search throws.
        IgnoreSingerManagementSelectionChanged = True

        Try
            Dim SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary)

            ' The search text is passed untrimmed. Presenter display names and sorting are applied
            ' to the list before it is bound, so the grid shows the final labels and order.
            SingerResults = DatabaseHelper.SearchSingersForRepertoire(txtSingerManagementSearch.Text, 500)
            ApplyPresenterSingerNamesToSingerManagementResults(SingerResults)
            ApplySingerManagementSort(SingerResults)

            ' Detaching the old list first makes the grid drop its existing binding and rows
            ' before the new list is attached.
            grdSingerManagementSingers.DataSource = Nothing
            grdSingerManagementSingers.DataSource = SingerResults
            UpdateSingerManagementSortGlyph()
            ApplySingerManagementSingersGridScaling()
            ' BeginInvoke queues a second scaling pass that runs after the current message
            ' finishes, once the new rows have been laid out. BeginInvoke needs a window handle,
            ' so the pass is only queued when one exists.
            If grdSingerManagementSingers.IsHandleCreated Then
                grdSingerManagementSingers.BeginInvoke(New MethodInvoker(Sub() ApplySingerManagementSingersGridScaling()))
            End If
            ' Picks singular or plural wording, e.g. 1 gives "1 singer" while 0 or 3 give "0
            ' singers" and "3 singers".
            lblSingerManagementCount.Text = SingerResults.Count.ToString() & If(SingerResults.Count = 1, " singer", " singers")

            Dim SelectedRowIndex As Integer = -1

            ' A linear scan is enough here because the requested ID appears at most once in the
            ' results. It simply stops at the first match.
            If SingerIDToSelect > 0 Then
                For RowIndex As Integer = 0 To SingerResults.Count - 1
                    If SingerResults(RowIndex).SingerID = SingerIDToSelect Then
                        SelectedRowIndex = RowIndex
                        Exit For
                    End If
                Next
            End If

            If SelectedRowIndex >= 0 Then
                grdSingerManagementSingers.Rows(SelectedRowIndex).Selected = True
                ' Setting CurrentCell also moves the grid's current row, so this relies on the
                ' grid having a column named DisplayName.
                grdSingerManagementSingers.CurrentCell = grdSingerManagementSingers.Rows(SelectedRowIndex).Cells("DisplayName")
            ElseIf SingerResults.Count > 0 Then
                grdSingerManagementSingers.Rows(0).Selected = True
                grdSingerManagementSingers.CurrentCell = grdSingerManagementSingers.Rows(0).Cells("DisplayName")
            End If
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Singer Management Error",
                                   "The singer list could not be loaded." & Environment.NewLine & Environment.NewLine &
                                   Ex.Message, "OK")
        Finally
            IgnoreSingerManagementSelectionChanged = False
        End Try

        ' Runs outside the Try, so the details panel is refreshed even after a failed load. With
        ' no rows selected, it clears the details instead.
        LoadSelectedSingerManagementDetails()
    End Sub

    ''' <summary>
    ''' Fills PresenterDisplayName for each result. Normally it is just DisplayName, but when more
    ''' than one singer at the current venue has exactly that name, the ID is appended. For example,
    ''' two rows named "Sam" with IDs 12 and 40 become "Sam (#12)" and "Sam (#40)". The list objects
    ''' are changed in place.
    ''' </summary>
    Private Sub ApplyPresenterSingerNamesToSingerManagementResults(ByVal SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))
        Dim VenueMatches As Dictionary(Of String, List(Of DatabaseHelper.VenueSingerNameMatchSummary))

        If SingerResults Is Nothing Then Exit Sub

        ' Without an active venue there is nothing to compare names against, so every row keeps
        ' its plain name and no database lookups are made.
        If ActiveVenueIDIsMissingForSingerManagement() Then
            For Each SingerManagementResult As DatabaseHelper.SingerRepertoireSingerSummary In SingerResults
                SingerManagementResult.PresenterDisplayName = SingerManagementResult.DisplayName
            Next

            Exit Sub
        End If

        ' The cache is keyed by the trimmed, upper-cased name and compares case-insensitively.
        ' Each distinct name therefore costs one database query, however many rows share it.
        VenueMatches = New Dictionary(Of String, List(Of DatabaseHelper.VenueSingerNameMatchSummary))(StringComparer.OrdinalIgnoreCase)

        For Each SingerManagementResult As DatabaseHelper.SingerRepertoireSingerSummary In SingerResults
            SingerManagementResult.PresenterDisplayName = SingerManagementResult.DisplayName

            ' Rows without a positive ID keep their plain name and trigger no lookup.
            If SingerManagementResult.SingerID <= 0 Then Continue For

            Dim SingerNameKey As String = If(SingerManagementResult.DisplayName, "").Trim().ToUpperInvariant()

            If String.IsNullOrWhiteSpace(SingerNameKey) Then Continue For

            If Not VenueMatches.ContainsKey(SingerNameKey) Then
                VenueMatches.Add(SingerNameKey,
                                 DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, SingerManagementResult.DisplayName, 0))
            End If

            ' One match is the singer itself, so only a count above 1 adds the "(#ID)" suffix.
            If VenueMatches(SingerNameKey).Count > 1 Then
                SingerManagementResult.PresenterDisplayName =
                    SingerManagementResult.DisplayName & " (#" & SingerManagementResult.SingerID.ToString() & ")"
            End If
        Next
    End Sub

    Private Function ActiveVenueIDIsMissingForSingerManagement() As Boolean
        Return CurrentVenueID <= 0
    End Function

    ''' <summary>
    ''' Loads the selected grid row's record from the database and fills the edit panel with it. The
    ''' name and notes come from the database, while the counts shown in the summary come from the
    ''' grid row. Save, delete and merge buttons are re-enabled to match.
    ''' </summary>
    Private Sub LoadSelectedSingerManagementDetails()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary
        Dim SingerDetails As DatabaseHelper.SingerPreferenceSummary

        SelectedSinger = GetSelectedSingerManagementSinger()

        If SelectedSinger Is Nothing Then
            ClearSingerManagementDetails()
            Exit Sub
        End If

        Try
            SingerDetails = DatabaseHelper.GetSingerPreferenceSummary(SelectedSinger.SingerID)

            ' The singer may have been removed since the list was loaded. The details are cleared
            ' before the status message is written, because ClearSingerManagementDetails blanks
            ' the status label.
            If Not SingerDetails.SingerFound Then
                ClearSingerManagementDetails()
                lblSingerManagementStatus.Text = "Selected singer could not be found."
                Exit Sub
            End If

            lblSingerManagementSelectedSinger.Text = SelectedSinger.SingerNameForPresenter
            txtSingerManagementDisplayName.Text = SingerDetails.DisplayName
            txtSingerManagementNotes.Text = SingerDetails.Notes
            RefreshSingerManagementSummaryDisplay(SelectedSinger, SingerDetails)
            cmdSingerManagementSavePreferences.Enabled = True
            ' The delete button is checked for Nothing here, while the save button just above is
            ' used directly.
            If cmdSingerManagementDeleteSinger IsNot Nothing Then cmdSingerManagementDeleteSinger.Enabled = True
            UpdateSingerManagementMergeButtonState()
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Singer Management Error",
                                   "The selected singer details could not be loaded." & Environment.NewLine & Environment.NewLine &
                                   Ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the multi-line summary text. It returns an empty string when either argument is
    ''' Nothing. Any duplicate-name warning follows a blank line, and TrimEnd removes the trailing
    ''' line break left by the last AppendLine.
    ''' </summary>
    Private Function BuildSingerManagementSummaryText(ByVal SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary, ByVal SingerDetails As DatabaseHelper.SingerPreferenceSummary) As String
        Dim SummaryBuilder As StringBuilder
        Dim DuplicateWarningText As String

        If SelectedSinger Is Nothing Then Return ""
        If SingerDetails Is Nothing Then Return ""

        SummaryBuilder = New StringBuilder()

        SummaryBuilder.AppendLine("Singer ID: " & SelectedSinger.SingerID.ToString())
        SummaryBuilder.AppendLine("Display name: " & SingerDetails.DisplayName)
        SummaryBuilder.AppendLine("Songs in repertoire: " & SelectedSinger.RepertoireVersionCount.ToString())
        SummaryBuilder.AppendLine("Total performances: " & SelectedSinger.TotalPerformances.ToString())
        ' A missing last-used value shows as "Never".
        SummaryBuilder.AppendLine("Last used: " & FormatSingerManagementDateText(SelectedSinger.LastUsed))

        DuplicateWarningText = GetSingerManagementDuplicateWarningText(SelectedSinger)

        If Not String.IsNullOrWhiteSpace(DuplicateWarningText) Then
            SummaryBuilder.AppendLine()
            SummaryBuilder.AppendLine(DuplicateWarningText)
        End If

        Return SummaryBuilder.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Blank or whitespace input gives "Never". Text that DateTime.TryParse accepts under the
    ''' current culture is reformatted as day/month/year with 24-hour time. Anything else is shown
    ''' exactly as stored, so an unparseable value is never lost.
    ''' </summary>
    Private Function FormatSingerManagementDateText(ByVal StoredDateText As String) As String
        Dim StoredDate As DateTime

        If String.IsNullOrWhiteSpace(StoredDateText) Then Return "Never"

        If DateTime.TryParse(StoredDateText, StoredDate) Then
            Return StoredDate.ToString("dd/MM/yyyy HH:mm")
        End If

        Return StoredDateText
    End Function

    ''' <summary>
    ''' Queries the venue for exact name matches again, separately from the cached lookup used when
    ''' the list was built. It returns an empty string when there is no selection, no active venue,
    ''' or at most one match.
    ''' </summary>
    Private Function GetSingerManagementDuplicateWarningText(ByVal SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary) As String
        Dim SameVenueMatches As List(Of DatabaseHelper.VenueSingerNameMatchSummary)
        Dim WarningBuilder As StringBuilder

        If SelectedSinger Is Nothing Then Return ""
        If CurrentVenueID <= 0 Then Return ""

        SameVenueMatches = DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, SelectedSinger.DisplayName, 0)

        If SameVenueMatches.Count <= 1 Then Return ""

        WarningBuilder = New StringBuilder()
        WarningBuilder.AppendLine("Duplicate-name warning:")
        ' With three matching singers, for example, this reads: There are 3 singers called "Sam"
        ' at this venue.
        WarningBuilder.AppendLine("There are " & SameVenueMatches.Count.ToString() & " singers called """ & SelectedSinger.DisplayName & """ at this venue.")
        ' Append rather than AppendLine, so the warning text has no trailing line break.
        WarningBuilder.Append("Check the ID number before editing or merging.")

        Return WarningBuilder.ToString()
    End Function

    Private Sub RefreshSingerManagementSummaryDisplay(ByVal SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary, ByVal SingerDetails As DatabaseHelper.SingerPreferenceSummary)
        If txtSingerManagementSummary Is Nothing Then Exit Sub

        txtSingerManagementSummary.Text = BuildSingerManagementSummaryText(SelectedSinger, SingerDetails)
    End Sub

    ''' <summary>
    ''' Resets the details panel to its no-selection state and disables save and delete. Every
    ''' control is checked for Nothing first. Merge fields are not reset, only the merge buttons are
    ''' recomputed, so a pending source or target survives losing the selection.
    ''' </summary>
    Private Sub ClearSingerManagementDetails()
        If lblSingerManagementSelectedSinger IsNot Nothing Then lblSingerManagementSelectedSinger.Text = "Select a singer to manage."
        If txtSingerManagementSummary IsNot Nothing Then txtSingerManagementSummary.Clear()
        If txtSingerManagementDisplayName IsNot Nothing Then txtSingerManagementDisplayName.Clear()
        If txtSingerManagementNotes IsNot Nothing Then txtSingerManagementNotes.Clear()
        If cmdSingerManagementSavePreferences IsNot Nothing Then cmdSingerManagementSavePreferences.Enabled = False
        If cmdSingerManagementDeleteSinger IsNot Nothing Then cmdSingerManagementDeleteSinger.Enabled = False
        If lblSingerManagementStatus IsNot Nothing Then lblSingerManagementStatus.Text = ""
        UpdateSingerManagementMergeButtonState()
    End Sub

    ''' <summary>
    ''' Deletes the selected singer after a database preview and two confirmations. The preview can
    ''' block the delete outright, in which case its warning text is shown and nothing changes.
    ''' Cancelling either dialog also changes nothing.
    ''' </summary>
    Private Sub cmdSingerManagementDeleteSinger_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary
        Dim DeletePreview As DatabaseHelper.SingerDeletePreview
        Dim DeleteResult As DatabaseHelper.SingerDeleteResult

        SelectedSinger = GetSelectedSingerManagementSinger()

        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected",
                                        "Select a singer before deleting.", "OK")
            Exit Sub
        End If

        Try
            ' The current show ID goes to both the preview and the delete, so show-specific rows
            ' are judged against the same show.
            DeletePreview = DatabaseHelper.GetSingerDeletePreview(SelectedSinger.SingerID, CurrentShowID)

            If Not DeletePreview.CanDelete Then
                frmKaraPlayerDialog.ShowWarning(Me,
                                            "Delete Singer Blocked",
                                            DeletePreview.WarningText, "OK")
                Exit Sub
            End If

            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Delete Singer",
                                                    DeletePreview.WarningText & Environment.NewLine & Environment.NewLine &
                                                    "Continue to the final confirmation?",
                                                    "Continue", "Cancel",
                                                    KaraPlayerDialogIcon.Warning) Then
                Exit Sub
            End If

            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Final Delete Confirmation",
                                                    "Final warning." & Environment.NewLine & Environment.NewLine &
                                                    "Delete singer permanently?" & Environment.NewLine &
                                                    Environment.NewLine &
                                                    DeletePreview.DisplayName & "  [SingerID " &
                                                    DeletePreview.SingerID.ToString() & "]" &
                                                    Environment.NewLine & Environment.NewLine &
                                                    "This cannot be undone.",
                                                    "Delete Singer", "Cancel", KaraPlayerDialogIcon.Warning) Then
                Exit Sub
            End If

            ' Uses the ID from the grid row captured before the dialogs, not a fresh selection.
            DeleteResult = DatabaseHelper.DeleteSingerCompletely(SelectedSinger.SingerID, CurrentShowID)

            ' On failure the list and merge state are left untouched, so the screen still shows
            ' the singer that could not be deleted.
            If Not DeleteResult.Success Then
                frmKaraPlayerDialog.ShowError(Me,
                                          "Delete Singer Failed",
                                          DeleteResult.Message, "OK")
                Exit Sub
            End If

            ' The deleted singer may have been the pending merge source or target, so all merge
            ' state is dropped before the list reloads. The reload passes no ID, so the first row
            ' is selected.
            ResetSingerManagementMergeState()
            RefreshSingerManagementSingerList()

            ' The repertoire tab's singer list may still show the deleted singer. It is only
            ' refreshed if that tab has been built.
            If RepertoireManagementTabBuilt Then
                RefreshRepertoireManagementSingerList(0)
                ClearRepertoireManagementSongs()
            End If

            ' Written after the list refresh, because that refresh can clear the status label. The
            ' name comes from the preview, since the singer's row no longer exists.
            If lblSingerManagementStatus IsNot Nothing Then
                lblSingerManagementStatus.Text = "Deleted singer: " & DeletePreview.DisplayName &
                                             " - updated/deleted local database rows: " &
                                             DeleteResult.DeletedRowCount.ToString()
            End If
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Delete Singer Error",
                                   "The selected singer could not be deleted." & Environment.NewLine & Environment.NewLine &
                                   Ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the source, the target and merge mode together, then updates the buttons so the
    ''' cleared state shows at once.
    ''' </summary>
    Private Sub ResetSingerManagementMergeState()
        SingerManagementMergeModeActive = False
        SingerManagementMergeSourceSingerID = 0
        SingerManagementMergeSourceSingerName = ""
        SingerManagementMergeTargetSingerID = 0
        SingerManagementMergeTargetSingerName = ""
        UpdateSingerManagementMergeButtonState()
    End Sub

    ''' <summary>
    ''' Derives every merge label and button from the merge fields and the current grid selection.
    ''' Select Source is enabled whenever a singer is selected, even mid-merge, and pressing it
    ''' restarts the flow. Select Target needs merge mode, a source and a selected singer other than
    ''' that source. Preview and Merge need both IDs set and different. Cancel is enabled while any
    ''' part of a merge is pending. Button captions are reset on every call.
    ''' </summary>
    Private Sub UpdateSingerManagementMergeButtonState()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary
        Dim HasSelectedSinger As Boolean
        Dim HasMergeSource As Boolean
        Dim HasMergeTarget As Boolean
        Dim CanSelectTarget As Boolean

        SelectedSinger = GetSelectedSingerManagementSinger()
        HasSelectedSinger = (SelectedSinger IsNot Nothing)
        HasMergeSource = (SingerManagementMergeSourceSingerID > 0)
        HasMergeTarget = (SingerManagementMergeTargetSingerID > 0)

        ' AndAlso short-circuits, so SelectedSinger.SingerID is only read once HasSelectedSinger
        ' has confirmed the row is not Nothing.
        CanSelectTarget = SingerManagementMergeModeActive AndAlso
                      HasSelectedSinger AndAlso
                      HasMergeSource AndAlso
                      (SelectedSinger.SingerID <> SingerManagementMergeSourceSingerID)

        If lblSingerManagementMergeSource IsNot Nothing Then
            If HasMergeSource Then
                lblSingerManagementMergeSource.Text = SingerManagementMergeSourceSingerName &
                                                  " [SingerID " &
                                                  SingerManagementMergeSourceSingerID.ToString() & "]"
            Else
                lblSingerManagementMergeSource.Text = "No source selected"
            End If
        End If

        If lblSingerManagementMergeTarget IsNot Nothing Then
            If HasMergeTarget Then
                lblSingerManagementMergeTarget.Text = SingerManagementMergeTargetSingerName &
                                                  " [SingerID " &
                                                  SingerManagementMergeTargetSingerID.ToString() & "]"
            Else
                lblSingerManagementMergeTarget.Text = "No target selected"
            End If
        End If

        If cmdSingerManagementStartMerge IsNot Nothing Then
            cmdSingerManagementStartMerge.Enabled = HasSelectedSinger
            cmdSingerManagementStartMerge.Text = "Select Source"
        End If

        If cmdSingerManagementUseSelectedAsTarget IsNot Nothing Then
            cmdSingerManagementUseSelectedAsTarget.Enabled = CanSelectTarget
            cmdSingerManagementUseSelectedAsTarget.Text = "Select Target"
        End If

        If cmdSingerManagementPreviewMerge IsNot Nothing Then
            cmdSingerManagementPreviewMerge.Enabled = HasMergeSource AndAlso
                                                  HasMergeTarget AndAlso
                                                  (SingerManagementMergeSourceSingerID <>
                                                   SingerManagementMergeTargetSingerID)
        End If

        If cmdSingerManagementMerge IsNot Nothing Then
            cmdSingerManagementMerge.Enabled = HasMergeSource AndAlso
                                           HasMergeTarget AndAlso
                                           (SingerManagementMergeSourceSingerID <>
                                            SingerManagementMergeTargetSingerID)
        End If

        If cmdSingerManagementCancelMerge IsNot Nothing Then
            cmdSingerManagementCancelMerge.Enabled = (SingerManagementMergeModeActive OrElse
                                                  HasMergeSource OrElse
                                                  HasMergeTarget)
            cmdSingerManagementCancelMerge.Text = "Cancel"
        End If
    End Sub

    ''' <summary>
    ''' Formats a merge preview for the dialogs: warning text, a heading, then one line per table.
    ''' For example, a table with 4 source rows and 2 target rows gives "&lt;TableName&gt;: source
    ''' rows 4, target rows 2". A Nothing preview returns a fixed failure sentence instead of
    ''' throwing.
    ''' </summary>
    Private Function BuildSingerManagementMergePreviewText(ByVal Preview As DatabaseHelper.SingerMergePreview) As String
        Dim PreviewBuilder As StringBuilder
        Dim TableRowsPreview As DatabaseHelper.SingerMergeTablePreview

        If Preview Is Nothing Then Return "The merge preview could not be created."

        PreviewBuilder = New StringBuilder()


        PreviewBuilder.AppendLine(Preview.WarningText)
        PreviewBuilder.AppendLine()
        PreviewBuilder.AppendLine("Rows currently linked to these singers:")
        PreviewBuilder.AppendLine()

        ' A Nothing or empty table list is shown as a message rather than as an empty section.
        If Preview.TableRows Is Nothing OrElse Preview.TableRows.Count = 0 Then
            PreviewBuilder.AppendLine("No linked rows were found outside the Singers table.")
        Else
            For Each TableRowsPreview In Preview.TableRows
                PreviewBuilder.AppendLine(TableRowsPreview.TableName & ": source rows " &
                                      TableRowsPreview.SourceRows.ToString() & ", target rows " &
                                      TableRowsPreview.TargetRows.ToString())
            Next
        End If

        Return PreviewBuilder.ToString().TrimEnd()
    End Function

    Private Sub cmdSingerManagementStartMerge_Click(ByVal sender As Object, ByVal e As EventArgs)
        'This is the first mandatory stage, so the button is always labelled Select Source.'
        Dim SelectedSinger = GetSelectedSingerManagementSinger()
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select the singer that you want to merge from.", "OK") : Exit Sub
        End If
        ' Choosing a source always clears any earlier target, so a target picked for a previous
        ' source cannot carry over.
        SingerManagementMergeModeActive = True
        SingerManagementMergeSourceSingerID = SelectedSinger.SingerID
        ' Stores the presenter label, which may include the "(#ID)" suffix, so later dialogs can
        ' tell same-named singers apart.
        SingerManagementMergeSourceSingerName = SelectedSinger.SingerNameForPresenter
        SingerManagementMergeTargetSingerID = 0
        SingerManagementMergeTargetSingerName = ""
        lblSingerManagementStatus.Text = "Merge source selected. Use the singer search/list to select the target singer, then press Use Selected As Target."
        UpdateSingerManagementMergeButtonState()
    End Sub

    Private Sub cmdSingerManagementUseSelectedAsTarget_Click(ByVal sender As Object, ByVal e As EventArgs)
        'The second stage selects the singer that remains after the merge. It cannot be the same singer as the source.'
        Dim SelectedSinger = GetSelectedSingerManagementSinger()
        ' These checks repeat the button enablement rules, so the handler refuses bad input even
        ' if it is reached while the button is in a stale state.
        If Not SingerManagementMergeModeActive OrElse SingerManagementMergeSourceSingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Merge Source", "Start the merge by selecting the source singer first.", "OK") : Exit Sub
        End If
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Target Singer", "Select the singer that the source singer should be merged into.", "OK") : Exit Sub
        End If
        If SelectedSinger.SingerID = SingerManagementMergeSourceSingerID Then
            frmKaraPlayerDialog.ShowWarning(Me, "Invalid Merge Target", "The target singer must be different from the source singer.", "OK") : Exit Sub
        End If
        ' Only the target fields change here. The source and merge mode stay as they were set by
        ' Select Source.
        SingerManagementMergeTargetSingerID = SelectedSinger.SingerID
        SingerManagementMergeTargetSingerName = SelectedSinger.SingerNameForPresenter
        lblSingerManagementStatus.Text = "Merge target selected. Preview the merge before completing it."
        UpdateSingerManagementMergeButtonState()
    End Sub

    Private Sub cmdSingerManagementPreviewMerge_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Preview deliberately uses the same pending source and target state as the final Merge button.'
        Dim MergePreview As DatabaseHelper.SingerMergePreview
        ' Validates the pending pair in the same order as the Merge handler: source, then target,
        ' then distinctness.
        If SingerManagementMergeSourceSingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Source Singer", "Start the merge by selecting the source singer first.", "OK") : Exit Sub
        End If
        If SingerManagementMergeTargetSingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Target Singer", "Use the singer search/list to select the target singer, then press Use Selected As Target.", "OK") : Exit Sub
        End If
        If SingerManagementMergeSourceSingerID = SingerManagementMergeTargetSingerID Then
            frmKaraPlayerDialog.ShowWarning(Me, "Invalid Merge", "The source singer and target singer must be different singers.", "OK") : Exit Sub
        End If
        Try
            ' The preview is only displayed. Nothing is stored, so the Merge handler fetches its
            ' own preview again.
            MergePreview = DatabaseHelper.GetSingerMergePreview(SingerManagementMergeSourceSingerID,
                                                            SingerManagementMergeTargetSingerID,
                                                            CurrentShowID)
            frmKaraPlayerDialog.ShowInformation(Me, "Singer Merge Preview",
                                            BuildSingerManagementMergePreviewText(MergePreview), "OK")
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Singer Merge Error", "The singer merge preview could not be created." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        End Try
    End Sub

    Private Sub cmdSingerManagementMerge_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Merge is only reachable after source and target have both been selected from the singer management area.'
        Dim MergePreview As DatabaseHelper.SingerMergePreview
        If SingerManagementMergeSourceSingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Source Singer", "Start the merge by selecting the source singer first.", "OK") : Exit Sub
        End If
        If SingerManagementMergeTargetSingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Target Singer", "Use the singer search/list to select the target singer, then press Use Selected As Target.", "OK") : Exit Sub
        End If
        If SingerManagementMergeSourceSingerID = SingerManagementMergeTargetSingerID Then
            frmKaraPlayerDialog.ShowWarning(Me, "Invalid Merge", "The source singer and target singer must be different singers.", "OK") : Exit Sub
        End If
        Try
            ' A fresh preview is fetched immediately before merging, so CanMerge reflects the
            ' database now, not when Preview was pressed.
            MergePreview = DatabaseHelper.GetSingerMergePreview(SingerManagementMergeSourceSingerID, SingerManagementMergeTargetSingerID, CurrentShowID)
            If MergePreview Is Nothing OrElse Not MergePreview.CanMerge Then
                frmKaraPlayerDialog.ShowWarning(Me, "Merge Not Available", If(MergePreview Is Nothing, "The merge could not be prepared.", MergePreview.WarningText), "OK") : Exit Sub
            End If
            ' The first confirmation shows the full preview text, so the user sees the affected
            ' row counts before agreeing.
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Confirm Singer Merge", BuildSingerManagementMergePreviewText(MergePreview) & Environment.NewLine & Environment.NewLine & "Only continue if you are certain these are the same singer.", "Merge Singer", "Cancel", KaraPlayerDialogIcon.Warning) Then Exit Sub
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Final Merge Warning", "This is the final warning." & Environment.NewLine & Environment.NewLine & "Merge:" & Environment.NewLine & SingerManagementMergeSourceSingerName & " [SingerID " & SingerManagementMergeSourceSingerID.ToString() & "]" & Environment.NewLine & Environment.NewLine & "Into:" & Environment.NewLine & SingerManagementMergeTargetSingerName & " [SingerID " & SingerManagementMergeTargetSingerID.ToString() & "]" & Environment.NewLine & Environment.NewLine & "This cannot be undone.", "Yes, Merge Now", "Cancel", KaraPlayerDialogIcon.Warning) Then Exit Sub
            ' The pending IDs and target name are copied into locals because
            ' ResetSingerManagementMergeState blanks the fields. The refresh below still needs the
            ' target's ID and name.
            Dim SourceSingerID As Integer = SingerManagementMergeSourceSingerID, TargetSingerID As Integer = SingerManagementMergeTargetSingerID, TargetDisplayName As String = SingerManagementMergeTargetSingerName
            Dim MergeResult As DatabaseHelper.SingerMergeResult = DatabaseHelper.MergeSingerIntoTarget(SourceSingerID, TargetSingerID, CurrentShowID)
            ' On failure the merge fields are kept, so the same source and target can be retried
            ' or cancelled.
            If Not MergeResult.Success Then frmKaraPlayerDialog.ShowError(Me, "Singer Merge Failed", MergeResult.Message, "OK") : Exit Sub
            ResetSingerManagementMergeState()
            ' Written before the list refresh, which then tries to select the surviving target
            ' singer.
            lblSingerManagementStatus.Text = MergeResult.Message
            RefreshSingerManagementSingerListAfterSave(TargetSingerID, TargetDisplayName)
            RefreshSingerQueue(0, "", 0)
            frmKaraPlayerDialog.ShowInformation(Me, "Singer Merge Complete", MergeResult.Message, "OK")
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Singer Merge Error", "The singer merge could not be completed." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Only the status label changes beyond the reset. The grid selection and details panel stay as
    ''' they are.
    ''' </summary>
    Private Sub cmdSingerManagementCancelMerge_Click(ByVal sender As Object, ByVal e As EventArgs)
        ResetSingerManagementMergeState()
        lblSingerManagementStatus.Text = "Singer merge cancelled."
    End Sub

    ''' <summary>
    ''' Saves the edited display name, if it changed, and always saves the notes. A name change is
    ''' refused when another singer at the current venue already has that exact name, and it needs
    ''' confirmation. The list is then refreshed so the saved singer stays selected.
    ''' </summary>
    Private Sub cmdSingerManagementSavePreferences_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary
        Dim NewDisplayName As String
        Dim OldDisplayName As String
        Dim DisplayNameNeedsUpdate As Boolean

        SelectedSinger = GetSelectedSingerManagementSinger()

        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected",
                                        "Select a singer before saving details.", "OK")
            Exit Sub
        End If

        ' Both the new and old names are trimmed, so surrounding spaces alone never count as a
        ' change.
        NewDisplayName = If(txtSingerManagementDisplayName.Text, "").Trim()

        If String.IsNullOrWhiteSpace(NewDisplayName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Required",
                                        "Enter the singer's display name before saving.", "OK")
            txtSingerManagementDisplayName.Focus()
            Exit Sub
        End If

        OldDisplayName = If(SelectedSinger.DisplayName, "").Trim()
        ' The comparison is ordinal, so a case-only edit such as "sam" to "Sam" counts as a change
        ' and goes through the duplicate check and confirmation.
        DisplayNameNeedsUpdate = Not String.Equals(OldDisplayName, NewDisplayName, StringComparison.Ordinal)

        ' The duplicate check only runs for a real name change with an active venue. The selected
        ' singer's own ID is passed along with the new name.
        If DisplayNameNeedsUpdate AndAlso CurrentVenueID > 0 Then
            If DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, NewDisplayName, SelectedSinger.SingerID).Count > 0 Then
                frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Already Exists",
                                            "A singer called """ & NewDisplayName & """ already exists at this venue." &
                                            Environment.NewLine & Environment.NewLine &
                                            "KaraPlayer will not rename this singer to an existing same-venue name." &
                                            Environment.NewLine & Environment.NewLine &
                                            "Use the merge function later if these are definitely the same person.",
                                            "OK")
                txtSingerManagementDisplayName.Focus()
                txtSingerManagementDisplayName.SelectAll()
                Exit Sub
            End If
        End If

        If DisplayNameNeedsUpdate Then
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Confirm Singer Name Change",
                                                    "You are changing this singer's display name." & Environment.NewLine & Environment.NewLine &
                                                    "From: " & OldDisplayName & Environment.NewLine &
                                                    "To: " & NewDisplayName & Environment.NewLine & Environment.NewLine &
                                                    "This will update the singer record and current-show queue entries for this singer." & Environment.NewLine & Environment.NewLine &
                                                    "Continue?",
                                                    "Save Name Change", "Cancel", KaraPlayerDialogIcon.Warning) Then
                ' Cancelling puts the old trimmed name back in the box, and the notes are not
                ' saved either.
                txtSingerManagementDisplayName.Text = OldDisplayName
                Exit Sub
            End If
        End If

        Try
            If DisplayNameNeedsUpdate Then
                ' If the name update reports failure, the method exits before the notes are saved.
                If Not DatabaseHelper.UpdateSingerDisplayName(SelectedSinger.SingerID, CurrentShowID, NewDisplayName) Then
                    frmKaraPlayerDialog.ShowWarning(Me, "Save Failed",
                                                "The singer name could not be saved.", "OK")
                    Exit Sub
                End If
            End If

            ' Notes are saved from the box as typed, untrimmed, whether or not they were edited.
            DatabaseHelper.SaveSingerNotes(SelectedSinger.SingerID, txtSingerManagementNotes.Text)

            lblSingerManagementStatus.Text = "Saved details for " & NewDisplayName

            RefreshSingerManagementSingerListAfterSave(SelectedSinger.SingerID, NewDisplayName)
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Singer Management Error",
                                   "The singer details could not be saved." & Environment.NewLine & Environment.NewLine &
                                   Ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a just-saved or merged singer visible. If the current search text no longer appears,
    ''' case-insensitively, in the new name, the search box is cleared and the method returns
    ''' without reloading the list or selecting the ID. For example, search "jo" with new name
    ''' "Mary" clears the box, while new name "Johnny" reloads under the same search and selects the
    ''' row by ID.
    ''' </summary>
    Private Sub RefreshSingerManagementSingerListAfterSave(ByVal SingerIDToSelect As Integer,
                                                       ByVal DisplayNameToSelect As String)
        Dim CurrentSearchText As String

        CurrentSearchText = ""
        If txtSingerManagementSearch IsNot Nothing Then CurrentSearchText = txtSingerManagementSearch.Text.Trim()

        If Not String.IsNullOrWhiteSpace(CurrentSearchText) AndAlso
           DisplayNameToSelect.IndexOf(CurrentSearchText, StringComparison.OrdinalIgnoreCase) < 0 Then

            txtSingerManagementSearch.Clear()
            Exit Sub
        End If

        RefreshSingerManagementSingerList(SingerIDToSelect)
    End Sub

    ''' <summary>
    ''' True only for a remote request (RemoteRequestID above 0) that is not yet linked to a queue
    ''' entry or a queued song, has local status "New" in any letter case, and has both a venue code
    ''' and a requester token. Nothing gives False.
    ''' </summary>
    Private Shared Function CanMessageOnlineSinger(ByVal request As DatabaseHelper.OnlineRequestSummary) As Boolean
        If request Is Nothing Then
            Return False
        End If

        Return request.RemoteRequestID > 0 _
            AndAlso request.QueueEntryID = 0 _
            AndAlso request.SingerQueueSongID = 0 _
            AndAlso String.Equals(request.LocalStatus, "New", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.IsNullOrWhiteSpace(request.VenueCode) _
            AndAlso Not String.IsNullOrWhiteSpace(request.RequesterToken)
    End Function

    ''' <summary>
    ''' The queued counterpart: it needs a linked queue entry and status "Queued", and it does not
    ''' check SingerQueueSongID. Since one requires QueueEntryID = 0 and the other QueueEntryID &gt;
    ''' 0, the two checks never both return True for the same request.
    ''' </summary>
    Private Shared Function CanMessageQueuedSinger(ByVal request As DatabaseHelper.OnlineRequestSummary) As Boolean
        If request Is Nothing Then
            Return False
        End If

        Return request.RemoteRequestID > 0 _
            AndAlso request.QueueEntryID > 0 _
            AndAlso String.Equals(request.LocalStatus, "Queued", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.IsNullOrWhiteSpace(request.VenueCode) _
            AndAlso Not String.IsNullOrWhiteSpace(request.RequesterToken)
    End Function

    Private Sub SingerQueueNoteToolTip(ByVal sender As Object, ByVal e As DataGridViewCellToolTipTextNeededEventArgs) Handles grdSingerQueue.CellToolTipTextNeeded
        ' Ignores header cells, out-of-range indexes and calls made while the grid's binding is
        ' being updated, so the row lookup below never indexes past the rows.
        If e.RowIndex < 0 OrElse e.RowIndex >= Me.grdSingerQueue.Rows.Count OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= Me.grdSingerQueue.Columns.Count OrElse Me.grdSingerQueue.BindingUpdateInProgress Then Exit Sub
        If Me.grdSingerQueue.Columns(e.ColumnIndex).Name <> "Singer" Then Exit Sub

        ' Cleared first so a Singer cell without notes shows no tooltip.
        e.ToolTipText = ""
        Dim queueEntry = TryCast(Me.grdSingerQueue.Rows(e.RowIndex).DataBoundItem, DatabaseHelper.QueueEntrySummary)
        ' Holding separator rows and rows not bound to a queue entry show no notes tooltip.
        If queueEntry Is Nothing OrElse queueEntry.IsHoldingSeparator Then Exit Sub
        If Not String.IsNullOrWhiteSpace(queueEntry.SingerNotes) Then e.ToolTipText = queueEntry.SingerNotes.Trim()
    End Sub

    ''' <summary>
    ''' Asks for a songbook name, pre-filled with the trimmed suggestion. The answer comes back
    ''' trimmed. A Nothing result from the dialog becomes an empty string, so the caller sees the
    ''' same value for that and for a blank entry.
    ''' </summary>
    Private Function ShowSongbookNameInputDialog(ByVal SuggestedName As String) As String
        Dim EnteredText As String

        EnteredText = frmKaraPlayerDialog.ShowInput(Me, "Named Songbook",
                                                "Enter a name for this online songbook.",
                                                If(SuggestedName, "").Trim(), "OK", "Cancel")

        If EnteredText Is Nothing Then Return ""
        Return EnteredText.Trim()
    End Function

End Class
