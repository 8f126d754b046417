Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPresenter
    Inherits System.Windows.Forms.Form

    Private cmdHoldFill As System.Windows.Forms.Button

    Private currentAcapella As AcapellaEnding
    Private acapellaTrackID As Integer

    Private AudienceMainScreenNextSingerQueueEntryID As Integer
    Private AudienceMainScreenNextSingerRequiresCalledStatus As Boolean
    Private AudienceTickerClearedByPresenter As Boolean

    Private Const AudienceMainScreenAlternateIntervalMilliseconds As Integer = 5000
    Private AudienceMainScreenAlternatingActive As Boolean
    Private AudienceMainScreenAlternateNextSingerVisible As Boolean

    Private cboAudienceTickerSpeed As System.Windows.Forms.ComboBox
    Private cboAudienceTickerSize As System.Windows.Forms.ComboBox
    Private lblAudienceScreenSettingsStatus As System.Windows.Forms.Label
    Private lblAudienceTickerSettingsStatus As System.Windows.Forms.Label
    Private cmdApplyAudienceScreenSettings As System.Windows.Forms.Button
    Private cmdResetAudienceScreenSettings As System.Windows.Forms.Button
    Private cmdApplyAudienceTickerSettings As System.Windows.Forms.Button
    Private cmdResetAudienceTickerSettings As System.Windows.Forms.Button

    Private Const AudienceTickerSpeedSettingName As String = "AudienceTickerSpeed"
    Private Const AudienceTickerHeightPercentSettingName As String = "AudienceTickerHeightPercent"

    Private Const DefaultAudienceTickerSpeed As Integer = 7
    Private Const DefaultAudienceTickerHeightPercent As Integer = 13

    Private Const AudienceTickerSpeedSlowDisplayText As String = "Slow"
    Private Const AudienceTickerSpeedMediumDisplayText As String = "Medium"
    Private Const AudienceTickerSpeedFastDisplayText As String = "Fast"

    Private Const AudienceTickerSpeedSlowValue As Integer = 4
    Private Const AudienceTickerSpeedMediumValue As Integer = 7
    Private Const AudienceTickerSpeedFastValue As Integer = 10

    Private Const AudienceTickerSizeSmallDisplayText As String = "Small"
    Private Const AudienceTickerSizeMediumDisplayText As String = "Medium"
    Private Const AudienceTickerSizeLargeDisplayText As String = "Large"

    Private Const AudienceTickerSizeSmallValue As Integer = 10
    Private Const AudienceTickerSizeMediumValue As Integer = 13
    Private Const AudienceTickerSizeLargeValue As Integer = 16

    Private TickerSpeedLevel As Integer

    Private pnlAudienceIdleBackgroundColourPreview As System.Windows.Forms.Panel
    Private cmdChooseAudienceIdleBackgroundColour As System.Windows.Forms.Button
    Private Const AudienceIdleBackgroundColourSettingName As String = "AudienceIdleBackgroundColour"
    Private CurrentAudienceIdleBackgroundColour As Color

    Private chkAudienceTickerVisible As System.Windows.Forms.CheckBox
    Private Const AudienceTickerVisibleSettingName As String = "AudienceTickerVisible"
    Private Const DefaultAudienceTickerVisible As Boolean = True
    Private CurrentAudienceTickerVisible As Boolean
    Private cboAudienceTickerPosition As System.Windows.Forms.ComboBox
    Private pnlAudienceTickerTextColourPreview As System.Windows.Forms.Panel
    Private cmdChooseAudienceTickerTextColour As System.Windows.Forms.Button
    Private pnlAudienceTickerBackgroundColourPreview As System.Windows.Forms.Panel
    Private cmdChooseAudienceTickerBackgroundColour As System.Windows.Forms.Button

    Private Const AudienceTickerPositionSettingName As String = "AudienceTickerPosition"
    Private Const AudienceTickerTextColourSettingName As String = "AudienceTickerTextColour"
    Private Const AudienceTickerBackgroundColourSettingName As String = "AudienceTickerBackgroundColour"

    Private Const AudienceTickerPositionTop As String = "Top"
    Private Const AudienceTickerPositionBottom As String = "Bottom"

    Private Const AudienceTickerPositionTopDisplayText As String = "Top"
    Private Const AudienceTickerPositionBottomDisplayText As String = "Bottom"

    Private CurrentAudienceTickerPosition As String
    Private CurrentAudienceTickerTextColour As Color
    Private CurrentAudienceTickerBackgroundColour As Color

    Private cboAudienceMediaFitMode As System.Windows.Forms.ComboBox
    Private Const AudienceMediaFitModeSettingName As String = "AudienceMediaFitMode"
    Private Const AudienceMediaFitModeNormal As String = "Normal"
    Private Const AudienceMediaFitModeStretch As String = "Stretch"
    Private Const AudienceMediaFitModeNormalDisplayText As String = "Normal shape"
    Private Const AudienceMediaFitModeStretchDisplayText As String = "Stretch to fill screen"

    Private CurrentAudienceMediaStretchToFill As Boolean

    Private chkAudienceShowQrCodeWhenIdle As System.Windows.Forms.CheckBox
    Private cboAudienceQrCodePosition As System.Windows.Forms.ComboBox
    Private cboAudienceQrCodeSize As System.Windows.Forms.ComboBox
    Private lblAudienceQrCodeSettingsStatus As System.Windows.Forms.Label

    Private Const AudienceShowQrCodeWhenIdleSettingName As String = "AudienceShowQrCodeWhenIdle"
    Private Const AudienceQrCodePositionSettingName As String = "AudienceQrCodePosition"
    Private Const AudienceQrCodeSizeSettingName As String = "AudienceQrCodeSize"

    Private Const DefaultAudienceShowQrCodeWhenIdle As Boolean = False

    Private Const AudienceQrCodePositionTopLeft As String = "TopLeft"
    Private Const AudienceQrCodePositionTopRight As String = "TopRight"
    Private Const AudienceQrCodePositionBottomLeft As String = "BottomLeft"
    Private Const AudienceQrCodePositionBottomRight As String = "BottomRight"

    Private Const AudienceQrCodePositionTopLeftDisplayText As String = "Top left"
    Private Const AudienceQrCodePositionTopRightDisplayText As String = "Top right"
    Private Const AudienceQrCodePositionBottomLeftDisplayText As String = "Bottom left"
    Private Const AudienceQrCodePositionBottomRightDisplayText As String = "Bottom right"

    Private Const DefaultAudienceQrCodePosition As String = AudienceQrCodePositionBottomRight
    Private Const AudienceQrCodeSizeSmall As String = "Small"
    Private Const AudienceQrCodeSizeMedium As String = "Medium"
    Private Const AudienceQrCodeSizeLarge As String = "Large"
    Private Const DefaultAudienceQrCodeSize As String = AudienceQrCodeSizeMedium

    Private CurrentAudienceShowQrCodeWhenIdle As Boolean
    Private CurrentAudienceQrCodePosition As String
    Private CurrentAudienceQrCodeSize As String

    Private chkAudienceIdleBackgroundImageEnabled As System.Windows.Forms.CheckBox
    Private cmdChooseAudienceIdleBackgroundImage As System.Windows.Forms.Button
    Private cmdClearAudienceIdleBackgroundImage As System.Windows.Forms.Button
    Private lblAudienceIdleBackgroundImagePath As System.Windows.Forms.Label

    Private Const AudienceIdleBackgroundImageEnabledSettingName As String = "AudienceIdleBackgroundImageEnabled"
    Private Const AudienceIdleBackgroundImagePathSettingName As String = "AudienceIdleBackgroundImagePath"
    Private Const DefaultAudienceIdleBackgroundImageEnabled As Boolean = False

    Private CurrentAudienceIdleBackgroundImageEnabled As Boolean
    Private CurrentAudienceIdleBackgroundImagePath As String

    Private chkAudienceHideIdleGraphicWhenTextVisible As System.Windows.Forms.CheckBox

    Private Const AudienceHideIdleGraphicWhenTextVisibleSettingName As String =
                  "AudienceHideIdleGraphicWhenTextVisible"

    Private Const DefaultAudienceHideIdleGraphicWhenTextVisible As Boolean = False

    Private CurrentAudienceHideIdleGraphicWhenTextVisible As Boolean
    Private SettingsTabResizeHandlerAttached As Boolean
    Private SettingsTabRelayoutPending As Boolean
    Private SettingsTabLastRelayoutSize As Size

    Private Const KaraokePlaybackVolumeSettingName As String = "KaraokePlaybackVolumePercent"
    Private Const FillMusicPlaybackVolumeSettingName As String = "FillMusicPlaybackVolumePercent"

    Private KaraokePlaybackVolumePercent As Integer
    Private FillMusicPlaybackVolumePercent As Integer

    Private trkKaraokePlaybackVolume As System.Windows.Forms.TrackBar
    Private trkFillMusicPlaybackVolume As System.Windows.Forms.TrackBar

    Private lblKaraokePlaybackVolumeValue As System.Windows.Forms.Label
    Private lblFillMusicPlaybackVolumeValue As System.Windows.Forms.Label

    Private cmdLiveVolumes As System.Windows.Forms.Button

    Private _commercialOnlineV4Coordinator As CommercialOnlineV4ServiceCoordinator
    Private _commercialOnlineV4SubscriptionTimer As Timer
    Private _commercialOnlineV4SubscriptionCheckInProgress As Boolean
    Private _commercialOnlineV4OnlineRequestsOfferShown As Boolean
    Private _commercialOnlineV4SongbookOfferShown As Boolean


    Private _commercialOnlineV4EntitlementState As CommercialOnlineV4EntitlementState
    Private Const OnlineRequestMatchDialogScaleBaselineAvailableWidth As Integer = 1912
    Private Const OnlineRequestMatchDialogScaleBaselineAvailableHeight As Integer = 942
    Private Const OnlineRequestMatchDialogClientWidth As Integer = 1250
    Private Const OnlineRequestMatchDialogClientHeight As Integer = 780
    Private Const OnlineRequestMatchDialogMinimumWidth As Integer = 900
    Private Const OnlineRequestMatchDialogMinimumHeight As Integer = 600
    Private Const OnlineRequestMatchDialogPadding As Integer = 14
    Private Const OnlineRequestMatchDialogSummaryRowHeight As Integer = 110
    Private Const OnlineRequestMatchDialogStatusRowHeight As Integer = 44
    Private Const OnlineRequestMatchDialogButtonRowHeight As Integer = 58
    Private Const OnlineRequestMatchDialogPanelPadding As Integer = 10
    Private Const OnlineRequestMatchDialogSearchRowHeight As Integer = 42
    Private Const OnlineRequestMatchDialogSingerStatusRowHeight As Integer = 58
    Private Const OnlineRequestMatchDialogTrackStatusRowHeight As Integer = 52
    Private Const OnlineRequestMatchDialogResetButtonWidth As Integer = 82
    Private Const OnlineRequestMatchDialogActionButtonHeight As Integer = 42
    Private Const OnlineRequestMatchDialogAddButtonWidth As Integer = 150
    Private Const OnlineRequestMatchDialogCancelButtonWidth As Integer = 110
    Private Const OnlineRequestMatchDialogGridHeaderHeight As Integer = 36
    Private Const OnlineRequestMatchDialogGridRowHeight As Integer = 30
    Private Const SettingsTabScaleBaselineAvailableWidth As Integer = 1912
    Private Const SettingsTabScaleBaselineAvailableHeight As Integer = 942
    Private Const SettingsTabMinimumFontSize As Single = 8.0!
    Private SettingsTabScalingInProgress As Boolean
    Private SettingsTabScalingPending As Boolean
    Private SettingsTabLastScaledClientSize As Size
    Private ReadOnly SettingsTabControlScalingBaselines As New Dictionary(Of Control, SettingsTabControlScalingBaseline)
    Private ReadOnly SettingsTabTableLayoutScalingBaselines As New Dictionary(Of TableLayoutPanel, SettingsTabTableLayoutScalingBaseline)

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tmrPosition As Timer
    Friend WithEvents tmrCdg As Timer
    Friend WithEvents mnuMain As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LibraryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tabPresenter As TabControl
    Friend WithEvents tabQueue As TabPage
    Friend WithEvents tabLibrary As TabPage
    Friend WithEvents cmdTestCdg As Button
    Friend WithEvents cmdStop As Button
    Friend WithEvents cmdPause As Button
    Friend WithEvents cmdPlay As Button
    Friend WithEvents cmdSelectTrack As Button
    Friend WithEvents lblPosition As Label
    Friend WithEvents lblTrack As Label
    Friend WithEvents picLyrics As PictureBox
    Friend WithEvents tabAudience As TabPage
    Friend WithEvents tabSettings As TabPage
    Friend WithEvents cmdShowAudience As Button
    Friend WithEvents cmdTestDatabase As Button
    Friend WithEvents cmdScanLibrary As Button
    Friend WithEvents cmdBrowseLibraryFolder As Button
    Friend WithEvents txtLibraryFolder As TextBox
    Friend WithEvents lblTrackCount As Label
    Friend WithEvents lblScanStatus As Label
    Friend WithEvents prgLibraryScan As ProgressBar
    Friend WithEvents grdTracks As DataGridView
    Friend WithEvents cmdImportLibrary As Button
    Friend WithEvents cmdTestLibraryDetection As Button
    Friend WithEvents cmdValidateLibrary As Button
    Friend WithEvents cmdAuditMergedTracks As Button
    Friend WithEvents lblLiveSearch As Label
    Friend WithEvents txtLiveSearch As TextBox
    Friend WithEvents grdLiveSearchResults As KaraPlayerSafeDataGridView
    Friend WithEvents cmdTestVenueSelection As System.Windows.Forms.Button
    Friend WithEvents grdSingerQueue As KaraPlayerSafeDataGridView
    Private Const FillIntakeSetting As String = "FillMusicIntakeFolder"
    Private fillIntakePath As TextBox
    Private ReadOnly FillToKaraokeEnvelope As New FillTransitionEnvelope
    Private intensiveScanOpen As Boolean
    Private activeTrackTiming As TrackTimingMarkers
    Private activeTrackTimingPath As String
    Private Const KaraokeLyricsDisplayDelayMilliseconds As Integer = 0
    Private Const KaraokeToFillVolumeThresholdSettingName As String = "KaraokeToFillVolumeThresholdPercent"
    Private Const DefaultKaraokeToFillVolumeThresholdPercent As Integer = 6
    Private Const MinimumKaraokeToFillVolumeThresholdPercent As Integer = 1
    Private Const MaximumKaraokeToFillVolumeThresholdPercent As Integer = 15
    Private trkKaraokeToFillVolumeThreshold As TrackBar
    Private lblKaraokeToFillVolumeThresholdValue As Label
    Private pnlKaraokeToFillVolumeThreshold As TableLayoutPanel
    Private chkLibraryIncludeZipMp3GFiles As CheckBox

    Private Const LibraryIncludeZipMp3GFilesSettingName As String =
        "LibraryIncludeZipMp3GFiles"

    Private Const ZipMediaType As String = "Zip"
    Private Const LegacyZipMediaType As String = "ZIPMP3G"
    Private Const ZipPlaybackCacheFolderName As String = "KaraPlayerZipPlaybackCache"
    Private Const ZipPlaybackCacheMaxAgeHours As Integer = 12
    Private prgDownloadedSongsImport As ProgressBar
    Private cmdImportDownloadedSongs As Button
    Private lblDownloadedSongsStatus As Label
    Private LibraryTabLayoutBuilt As Boolean
    Private cboLibraryFilenameFormat As ComboBox
    Private lblLibraryFilenameFormatPreview As Label
    Private Const LibraryFilenameFormatSettingName As String = "LibraryFilenameFormat"
    Private txtDownloadedSongsFolder As TextBox
    Private cmdBrowseDownloadedSongsFolder As Button
    Private cmdOpenDownloadedSongsFolder As Button
    Private Const DownloadedSongsFolderSettingName As String = "DownloadedSongsFolder"
    Private Const LiveButtonScaleBaselineAvailableWidth As Integer = 1912
    Private Const LiveButtonScaleBaselineAvailableHeight As Integer = 942

    Private Const CurrentPerformanceGroupPadding As Integer = 10

    Private Const CurrentPerformanceTrackRowHeight As Integer = 110

    Private Const CurrentPerformancePositionRowHeight As Integer = 35

    Private Const CurrentPerformanceSliderRowHeight As Integer = 32

    Private Const CurrentPerformanceKeyRowHeight As Integer = 38

    Private Const CurrentPerformanceTempoRowHeight As Integer = 38

    Private Const CurrentPerformancePlaybackRowHeight As Integer = 56

    Private Const CurrentPerformanceTrackFontSize As Single = 11.5

    Private Const CurrentPerformancePositionFontSize As Single = 11.0!

    Private Const CurrentPerformanceAudioLabelFontSize As Single = 12.0

    Private Const CurrentPerformanceAudioButtonFontSize As Single = 11.0!

    Private Const CurrentPerformancePlaybackButtonFontSize As Single = 12.0!

    Private Const CurrentPerformanceAudioDescriptionColumnWidth As Integer = 72
    Private Const CurrentPerformanceAudioValueColumnWidth As Integer = 58
    Private Const CurrentPerformanceAudioButtonColumnWidth As Integer = 99
    Private Const CurrentPerformanceAudioButtonMargin As Integer = 2

    Private Const CurrentPerformancePlaybackButtonWidth As Integer = 100
    Private Const CurrentPerformancePlaybackButtonHeight As Integer = 46
    Private Const CurrentPerformancePlaybackButtonTopMargin As Integer = 4
    Private Const CurrentPerformancePlaybackButtonRightMargin As Integer = 8
    Private Const CurrentPerformancePlaybackButtonBottomMargin As Integer = 4
    Private Const CurrentPerformancePlaybackPanelTopPadding As Integer = 4

    Private Const FillMusicTabScaleBaselineAvailableWidth As Integer = 1912
    Private Const FillMusicTabScaleBaselineAvailableHeight As Integer = 942

    Private Const FillMusicTabOuterPadding As Integer = 3
    Private Const FillMusicTabSettingsPanelRowHeight As Integer = 135

    Private Const FillMusicSettingsGroupPaddingLeft As Integer = 4
    Private Const FillMusicSettingsGroupPaddingTop As Integer = 7
    Private Const FillMusicSettingsGroupPaddingRight As Integer = 4
    Private Const FillMusicSettingsGroupPaddingBottom As Integer = 4
    Private Const FillMusicSettingsControlsRowHeight As Integer = 32
    Private Const FillMusicSettingsBrowseButtonWidth As Integer = 85
    Private Const FillMusicSettingsOpenButtonWidth As Integer = 64
    Private Const FillMusicSettingsScanButtonWidth As Integer = 130
    Private Const FillMusicSettingsOptionsAreaWidth As Integer = 650
    Private Const FillMusicSettingsTextboxRightGap As Integer = 4
    Private Const FillMusicSettingsButtonRightGap As Integer = 4
    Private Const FillMusicSettingsScanButtonRightGap As Integer = 8
    Private Const FillMusicSettingsOptionsTopPadding As Integer = 2
    Private Const FillMusicSettingsTextBoxFontSize As Single = 11.0!
    Private Const FillMusicSettingsButtonFontSize As Single = 10.5!
    Private Const FillMusicSettingsCheckBoxFontSize As Single = 11.0!

    Private Const FillMusicPlaylistGroupPadding As Integer = 3
    Private Const FillMusicCurrentQueueGroupPadding As Integer = 10
    Private Const FillMusicCurrentQueueRightMargin As Integer = 6
    Private Const FillMusicCurrentQueueFilterRowHeight As Integer = 42
    Private Const FillMusicCurrentQueueButtonRowHeight As Integer = 58
    Private Const FillMusicCurrentQueueButtonTopPadding As Integer = 8
    Private Const FillMusicCurrentQueueGridHeaderHeight As Integer = 38
    Private Const FillMusicCurrentQueueGridRowHeight As Integer = 30
    Private Const FillMusicRightPanelLeftMargin As Integer = 4
    Private Const FillMusicSavedPlaylistsPanelRowHeight As Integer = 116
    Private Const FillMusicFolderSongsGroupPaddingLeft As Integer = 4
    Private Const FillMusicFolderSongsGroupPaddingTop As Integer = 6
    Private Const FillMusicFolderSongsGroupPaddingRight As Integer = 4
    Private Const FillMusicFolderSongsGroupPaddingBottom As Integer = 4
    Private Const FillMusicFolderSongsBottomMargin As Integer = 3
    Private Const FillMusicFolderSongsSearchRowHeight As Integer = 32
    Private Const FillMusicFolderSongsButtonRowHeight As Integer = 38
    Private Const FillMusicFolderSongsGridHeaderHeight As Integer = 38
    Private Const FillMusicFolderSongsGridRowHeight As Integer = 30
    Private Const FillMusicFolderSongsAddButtonWidth As Integer = 195
    Private Const FillMusicFolderSongsAddButtonHeight As Integer = 34
    Private Const FillMusicSavedPlaylistsGroupPadding As Integer = 6
    Private Const FillMusicSavedPlaylistsTopMargin As Integer = 4
    Private Const FillMusicSavedPlaylistsSelectorRowHeight As Integer = 38
    Private Const FillMusicSavedPlaylistsButtonRowHeight As Integer = 42
    Private Const FillMusicSavedPlaylistsLabelWidth As Integer = 78
    Private Const FillMusicSavedPlaylistButtonHeight As Integer = 32

    Private Const LiveSongSearchShowAllButtonWidth As Integer = 110
    Private Const LiveSongSearchShowAllButtonHeight As Integer = 32
    Private Const LiveSongSearchGroupPadding As Integer = 10
    Private Const LiveSongSearchLabelColumnWidth As Integer = 85
    Private Const LiveSongSearchSearchRowHeight As Integer = 42
    Private Const LiveSongSearchGridTopMargin As Integer = 5
    Private Const LiveSongSearchHiddenColumnWidth As Integer = 2
    Private Const LiveSongSearchDiscCodeColumnWidth As Integer = 140
    Private Const LiveSongSearchDiscCodeColumnMinimumWidth As Integer = 55
    Private Const LiveSongSearchMediaTypeColumnWidth As Integer = 80
    Private Const LiveSongSearchMediaTypeColumnMinimumWidth As Integer = 45
    Private Const LiveSongSearchArtistColumnWidth As Integer = 400
    Private Const LiveSongSearchArtistColumnMinimumWidth As Integer = 125
    Private Const LiveSongSearchTitleColumnWidth As Integer = 420
    Private Const LiveSongSearchTitleColumnMinimumWidth As Integer = 145
    Private Const LiveSongSearchLengthColumnWidth As Integer = 80
    Private Const LiveSongSearchLengthColumnMinimumWidth As Integer = 65

    Private Const LiveSingerQueueHiddenColumnWidth As Integer = 2
    Private Const LiveSingerQueueSingerColumnWidth As Integer = 231
    Private Const LiveSingerQueueSingerColumnMinimumWidth As Integer = 90
    Private Const LiveSingerQueueSongColumnWidth As Integer = 230
    Private Const LiveSingerQueueSongColumnMinimumWidth As Integer = 150
    Private Const LiveSingerQueueArtistColumnWidth As Integer = 220
    Private Const LiveSingerQueueArtistColumnMinimumWidth As Integer = 200
    Private Const LiveSingerQueueDiscCodeColumnWidth As Integer = 120
    Private Const LiveSingerQueueDiscCodeColumnMinimumWidth As Integer = 70
    Private Const LiveSingerQueueMediaTypeColumnWidth As Integer = 75
    Private Const LiveSingerQueueMediaTypeColumnMinimumWidth As Integer = 55
    Private Const LiveSingerQueueAudioColumnWidth As Integer = 200
    Private Const LiveSingerQueueAudioColumnMinimumWidth As Integer = 110
    Private Const LiveSingerQueueGridFontSize As Single = 12.0!
    Private Const LiveSingerQueueGridHeaderFontSize As Single = 12.0!
    Private Const LiveSingerQueueGridRowHeight As Integer = 27
    Private Const LiveSingerQueueGridHeaderHeight As Integer = 30
    Private Const LiveSingerQueueGridFitScrollbarAllowance As Integer = 25
    Private Const LiveSingerQueueGridFitMinimumClientWidth As Integer = 400

    Private Const LiveQueueToolsGroupPadding As Integer = 8
    Private Const LiveQueueToolsButtonWidth As Integer = 138
    Private Const LiveQueueToolsButtonFontSize As Single = 12.0!
    Private Const LiveQueueToolsButtonBottomMargin As Integer = 4
    Private Const LiveQueueToolsHelpLabelWidth As Integer = 138
    Private Const LiveQueueToolsHelpLabelHeight As Integer = 96
    Private Const LiveQueueToolsHelpLabelFontSize As Single = 10.5!
    Private Const LiveQueueToolsHelpLabelTopBottomMargin As Integer = 4
    Private Const LiveAudienceControlsGroupPadding As Integer = 4
    Private Const LiveAudienceMessagePreviewRowHeight As Integer = 42
    Private Const LiveAudienceMessagePreviewMargin As Integer = 2
    Private Const LiveAudienceMessagePreviewFontSize As Single = 12.5!
    Private Const LiveAudienceButtonMargin As Integer = 2
    Private Const LiveAudienceButtonFontSize As Single = 13.0!
    Private Const LiveAudienceButtonRowHeight As Integer = 46

    Private Const LiveFillMusicContentLeftInset As Integer = 0
    Private Const LiveFillMusicContentRightInset As Integer = 0

    Private Const LiveFillMusicGroupPadding As Integer = 8
    Private Const LiveFillMusicMinimumWidth As Integer = 0
    Private Const LiveFillMusicMinimumHeightExtra As Integer = 32
    Private Const LiveFillMusicNowRowHeight As Integer = 50
    Private Const LiveFillMusicNextRowHeight As Integer = 50
    Private Const LiveFillMusicTimeRowHeight As Integer = 35
    Private Const LiveFillMusicModeRowHeight As Integer = 28
    Private Const LiveFillMusicButtonRowHeight As Integer = 50
    Private Const LiveFillMusicRequestStatusRowHeight As Integer = 45
    Private Const LiveFillMusicRequestButtonRowHeight As Integer = 35
    Private Const LiveFillMusicNowFontSize As Single = 12.0!
    Private Const LiveFillMusicNextFontSize As Single = 12.0!
    Private Const LiveFillMusicTimeFontSize As Single = 11.0!
    Private Const LiveFillMusicModeFontSize As Single = 11.0!
    Private Const LiveFillMusicRequestStatusFontSize As Single = 14.5!
    Private Const LiveFillMusicRequestButtonFontSize As Single = 11.5!
    Private Const LiveFillMusicButtonWidth As Integer = 64
    Private Const LiveFillMusicButtonHeight As Integer = 46
    Private Const LiveFillMusicButtonGap As Integer = 10
    Private Const LiveFillMusicSymbolButtonFontSize As Single = 16.0!
    Private Const LiveFillMusicJumpNearEndFontSize As Single = 13.0!
    Private CurrentLiveSearchResults As New List(Of TrackSearchResult)
    Private CurrentLiveSearchSortColumnName As String
    Private CurrentLiveSearchSortAscending As Boolean
    Private CurrentLiveSearchShowAllMode As Boolean
    Private cmdLiveSearchShowAll As Button
    Private Const LiveSongSearchDebounceMilliseconds As Integer = 350
    Private Const LiveSongSearchPageSize As Integer = 250
    Private CurrentLiveSearchText As String
    Private CurrentLiveSearchCatalogueOffset As Integer
    Private CurrentLiveSearchHasMoreResults As Boolean
    Private CurrentLiveSearchLoadInProgress As Boolean
    Private LiveSearchMenu As ContextMenuStrip
    Private LiveSearchMenuSource As Object
    Private LiveSearchMenuTrack As TrackSearchResult
    Private ReadOnly AudienceScreenControlScalingBaselines As New Dictionary(Of Control, AudienceScreenControlScalingBaseline)
    Private ReadOnly AudienceScreenTableLayoutScalingBaselines As New Dictionary(Of TableLayoutPanel, AudienceScreenTableLayoutScalingBaseline)
    Private MainTabHeaderBaselineFontFamily As String
    Private MainTabHeaderBaselineFontSize As Single
    Private MainTabHeaderBaselineFontStyle As FontStyle
    Private MainTabHeaderFittedFont As Font
    Private MainTabHeaderFitInProgress As Boolean
    Private MainTabOnlineRequestCount As Integer
    Private ReadOnly OnlineConnectionAlert As New OnlineConnectionAlertState
    Private OnlineConnectionWarning As Form
    Private OnlineRequestsContextMenu As ContextMenuStrip
    Private OnlineRequestsContextIgnoreItem As ToolStripMenuItem
    Private OnlineRequestsContextMessageItem As ToolStripMenuItem
    Private Const AudienceScreenTabScaleBaselineAvailableWidth As Integer = 1912
    Private Const AudienceScreenTabScaleBaselineAvailableHeight As Integer = 942
    Private Const AudienceScreenTabMinimumFontSize As Single = 8.0!
    Private AudienceScreenTabScalingInProgress As Boolean
    Private ReleasingDelayedKaraokeStartForFill As Boolean

    Private LastLyricsTickTimestamp As Long
    Private LastLyricsDelayLogTimestamp As Long

    Private ReadOnly PreparedFill As New AsyncPreparedResource(Of PreparedFillTrack)
    Private FillHandoverGeneration As Integer
    Private FillHandoverPending As Boolean

    Private SingerQueueContextMenu As ContextMenuStrip
    Private OnlineRequestStatusOutboxDeliveryInProgress As Boolean
    Private OnlineRequestStatusOutboxDeliveryRequested As Boolean
    Private SingerQueueRefreshInProgress As Boolean
    Private PendingSingerQueueRefresh As Boolean
    Private PendingSingerQueueEntryIDToSelect As Integer
    Private PendingSingerQueueRefreshReason As String
    Private PendingSingerQueuePlaceholderDepth As Integer
    Private ReadOnly queueTimingWorker As New QueueTimingPreparation
    Private queueTimingTimer As Timer
    Private queueTimingCancellation As System.Threading.CancellationTokenSource
    Private queueTimingBusy As Boolean
    Private queueTimingClosed As Boolean
    Private queueTimingPending As New List(Of Integer)

    Private Const QueueTimingBudgetMilliseconds As Integer = 2500

    Private RepertoireManagementTabBuilt As Boolean
    Private tabRepertoireManagement As System.Windows.Forms.TabPage
    Private txtRepertoireManagementSingerSearch As System.Windows.Forms.TextBox
    Private grdRepertoireManagementSingers As System.Windows.Forms.DataGridView
    Private lblRepertoireManagementSingerCount As System.Windows.Forms.Label
    Private lblRepertoireManagementSelectedSinger As System.Windows.Forms.Label
    Private grdRepertoireManagementSongs As System.Windows.Forms.DataGridView
    Private lblRepertoireManagementSongCount As System.Windows.Forms.Label
    Private lblRepertoireManagementStatus As System.Windows.Forms.Label
    Private IgnoreRepertoireManagementSingerSelectionChanged As Boolean
    Private RepertoireManagementSingerSortColumnName As String
    Private RepertoireManagementSingerSortDirection As System.ComponentModel.ListSortDirection
    Private RepertoireManagementSongSortColumnName As String
    Private RepertoireManagementSongSortDirection As System.ComponentModel.ListSortDirection
    Private cmdRepertoireManagementAddToQueue As System.Windows.Forms.Button
    Private cmdRepertoireManagementViewHistory As System.Windows.Forms.Button
    Private cmdRepertoireManagementRefresh As System.Windows.Forms.Button
    Private cmdRepertoireManagementEditPreference As System.Windows.Forms.Button
    Private cmdRepertoireManagementRemove As System.Windows.Forms.Button
    Private txtRepertoireManagementSongFilter As System.Windows.Forms.TextBox
    Private CurrentRepertoireManagementSongs As New List(Of DatabaseHelper.SingerRepertoireTrackSummary)

    Private cmdVenueShowHistory As Button
    Private grdVenueShowHistory As DataGridView
    Private lblVenueShowHistory As Label
    Private HistoryVenueID As Integer
    Private VenueHistoryEvents As DataTable
    Private cmdSingerManagementImportSingerCsv As Button
    Private SingerManagementTabBuilt As Boolean
    Private tabSingerManagement As TabPage
    Private txtSingerManagementSearch As TextBox
    Private grdSingerManagementSingers As DataGridView
    Private lblSingerManagementCount As Label
    Private lblSingerManagementSelectedSinger As Label
    Private txtSingerManagementSummary As TextBox
    Private txtSingerManagementDisplayName As TextBox
    Private txtSingerManagementNotes As TextBox
    Private cmdSingerManagementSavePreferences As Button
    Private cmdSingerManagementDeleteSinger As Button
    Private SingerManagementMergeModeActive As Boolean
    Private SingerManagementMergeSourceSingerID As Integer
    Private SingerManagementMergeSourceSingerName As String
    Private SingerManagementMergeTargetSingerID As Integer
    Private SingerManagementMergeTargetSingerName As String
    Private lblSingerManagementMergeSource As Label
    Private lblSingerManagementMergeTarget As Label
    Private cmdSingerManagementStartMerge As Button
    Private cmdSingerManagementUseSelectedAsTarget As Button
    Private cmdSingerManagementPreviewMerge As Button
    Private cmdSingerManagementMerge As Button
    Private cmdSingerManagementCancelMerge As Button
    Private lblSingerManagementStatus As Label
    Private IgnoreSingerManagementSelectionChanged As Boolean
    Private SingerManagementSortColumnName As String
    Private SingerManagementSortDirection As ComponentModel.ListSortDirection
    Private SingerMessageSending As Boolean
    Private LastKaraokeToFillPromotionUtc As Date

    Private Const KaraokeToFillPromotionAutoFillGuardMilliseconds As Integer = 45_000
    Private LastFirstActiveQueueEntryID As Integer
    Private LastOnlineRequestUpNextRemoteRequestID As Integer
    Private CurrentPerformanceStartedFromFirstActiveQueueEntry As Boolean
    Private chkSettingsShowFillMusic30SecondButton As CheckBox

    Private Const ShowFillMusic30SecondButtonSettingName As String =
                  "ShowFillMusic30SecondButton"

    Private ShowFillMusic30SecondButton As Boolean
    Private cmdSoftResetOnlineSetup As Button
    Private cmdFactoryResetKaraPlayer As Button
    Private PresenterStartupLayoutInProgress As Boolean
    Private pnlPresenterStartupOverlay As Panel
    Private lblPresenterStartupOverlay As Label
    Private AudioOutput As QuiescentWaveOutEvent
    Private AudioReader As AudioFileReader
    Private AudioProcessingStream As SoundTouchWaveStream
    Private FillMusicOutput As QuiescentWaveOutEvent
    Private FillMusicReader As AudioFileReader
    Private CurrentFillMusicPath As String
    Private FillMusicInterruptedResumePending As Boolean
    Private InterruptedFillMusicPath As String
    Private InterruptedFillMusicPosition As TimeSpan
    Private IgnoreNextFillMusicStoppedEvent As Boolean

    Private ReadOnly FillMusicRandom As New Random
    Private chkFillMusicIntroFill As CheckBox
    Private chkPauseInterruptedFillMusic As CheckBox

    Private Const FillMusicIntroFillSettingName As String =
        "FillMusicIntroFill"

    Private Const PauseInterruptedFillMusicSettingName As String =
        "PauseInterruptedFillMusic"

    Private lblKeyChangeValue As Label
    Private lblTempoChangeValue As Label
    Private MainTabHighlightingConfigured As Boolean
    Private cmdKeyLower As Button
    Private cmdKeyReset As Button
    Private cmdKeyHigher As Button
    Private cmdTempoSlower As Button
    Private cmdTempoReset As Button
    Private cmdTempoFaster As Button
    Private cmdQueueMoveUp As Button
    Private cmdQueueMoveDown As Button
    Private cmdQueueEditSinger As Button
    Private cmdQueueRemoveSinger As Button
    Private cmdSingerRepertoire As Button
    Private cmdQueueFairRotation As Button
    Private cmdResetLiveLayout As Button
    Private grpSingerQueue As GroupBox
    Private PresenterVideoPlayer As AxWMPLib.AxWindowsMediaPlayer
    Private VideoAudioReader As AudioFileReader
    Private VideoAudioProcessingStream As SoundTouchWaveStream
    Private VideoAudioOutput As QuiescentWaveOutEvent
    Private IgnoreNextVideoAudioStoppedEvent As Boolean
    Private LastMp4VideoSyncCheckUtc As Date
    Private LastMp4VideoSyncDiagnosticUtc As Date
    Private Mp4RenderedAudioClockMediaSeconds As Double
    Private Mp4RenderedAudioClockOutputBytes As Long
    Private Mp4RenderedAudioClockReady As Boolean
    Private Const Mp4VideoSyncCheckIntervalMilliseconds As Integer = 150
    Private Const Mp4VideoSyncCorrectionThresholdMilliseconds As Double = 90.0
    Private CurrentLoadedMediaType As String
    Private SelectedVideoPath As String
    Private VideoPlaybackCompletionHandled As Boolean
    Private Const MinimumKeyChange As Integer = -12
    Private Const MaximumKeyChange As Integer = 12
    Private Const MinimumTempoChange As Integer = -30
    Private Const MaximumTempoChange As Integer = 30
    Private Const TempoChangeStep As Integer = 5
    Private SelectedMp3Path As String
    Private SelectedCdgPath As String
    Private tblMiniPlayerLayout As TableLayoutPanel
    Private pnlMiniPlayerDisplay As Panel
    Private lblMiniPlayerOverlay As Label
    Private pnlMiniPlayerTicker As Panel
    Private lblMiniPlayerTicker As Label
    Private MiniPlayerTickerLeftPosition As Single
    Private ApplyingMiniPlayerTickerLayout As Boolean
    Private picMiniPlayerQrCode As PictureBox
    Private MiniPlayerQrCodeText As String
    Private MiniPlayerIdleBackgroundImage As Image
    Private MiniPlayerIdleBackgroundImagePath As String
    Private MiniPlayerIdleBackgroundImageEnabled As Boolean
    Private IgnoreAudienceMessageSelectionChanged As Boolean
    Private lblCurrentAudienceMessageStatus As Label
    Private ReadOnly MissingQueueFileEntryIDs As New HashSet(Of Integer)
    Private ReadOnly QueueTrackDurationSecondsCache As New Dictionary(Of String, Integer)
    Private cboFillMusicSavedPlaylists As ComboBox
    Private KaraokeToFillMp3TransitionAudioMonitor As KaraokeAudioMonitorWaveProvider
    Private KaraokeToFillMp3TransitionQuietMilliseconds As Integer
    Private KaraokeToFillMp3TransitionLastMonitorTime As TimeSpan
    Private Const KaraokeToFillMp3TransitionQuietRequiredMilliseconds As Integer = 600
    Private Const KaraokeToFillMp3TransitionFallbackLeadMilliseconds As Integer = 1500
    Private KaraokeToFillMp3TransitionOutput As QuiescentWaveOutEvent
    Private KaraokeToFillMp3TransitionReader As AudioFileReader
    Private KaraokeToFillMp3TransitionPath As String
    Private KaraokeToFillMp3TransitionActive As Boolean
    Private cmdFillMusicScanFolderSongs As Button
    Private FillMusicFolderScanInProgress As Boolean
    Private cmdFillMusicMovePlaylistTrackToTop As Button
    Private Const FillMusicFolderTrackSearchDebounceMilliseconds As Integer = 350
    Private txtFillMusicFolder As TextBox
    Private cmdBrowseFillMusicFolder As Button
    Private cmdOpenFillMusicFolder As Button
    Private chkFillMusicAutoStart As CheckBox
    Private lblFillMusicStatus As Label
    Private cmdPlayFillMusic As Button
    Private lblLiveFillMusicNow As Label
    Private lblLiveFillMusicMode As Label
    Private lblLiveFillMusicNext As Label
    Private cmdSkipFillMusic As Button
    Private cmdStopFillMusic As Button
    Private NextFillMusicPath As String
    Private FillMusicAudioMonitor As KaraokeAudioMonitorWaveProvider
    Private IncomingFillMusicOutput As QuiescentWaveOutEvent
    Private IncomingFillMusicReader As AudioFileReader
    Private IncomingFillMusicAudioMonitor As KaraokeAudioMonitorWaveProvider
    Private IncomingFillMusicPath As String
    Private FillMusicEndQuietMilliseconds As Integer
    Private FillMusicCrossfadeStepNumber As Integer
    Private FillMusicCrossfadeStartingVolume As Single
    Private FillMusicCrossfadeActive As Boolean
    Private Const FillMusicEndDetectionTimerIntervalMilliseconds As Integer = 100
    Private Const FillMusicEndDetectionWindowMilliseconds As Integer = 20000
    Private Const FillMusicEndDetectionQuietRequiredMilliseconds As Integer = 600
    Private Const FillMusicEndDetectionThreshold As Single = 0.25F
    Private Const FillMusicCrossfadeTimerIntervalMilliseconds As Integer = 100
    Private Const FillMusicCrossfadeTotalSteps As Integer = 30
    Private Const FillMusicCrossfadeIncomingStartVolumeThreshold As Single = 0.5F
    Private Const FillMusicFolderSettingName As String =
        "FillMusicFolder"
    Private Const FillMusicFolderLibraryKeySettingName As String =
    "FillMusicFolderLibraryKey"
    Private Const FillMusicFolderRelativePathSettingName As String =
        "FillMusicFolderRelativePath"
    Private Const FillMusicAutoStartSettingName As String =
        "FillMusicAutoStart"
    Private FillMusicTabBuilt As Boolean
    Private tabFillMusic As TabPage
    Private txtFillMusicCurrentPlaylistFilter As TextBox
    Private grdFillMusicCurrentPlaylist As DataGridView
    Private lblFillMusicCurrentPlaylistStatus As Label
    Private txtFillMusicFolderTrackFilter As TextBox
    Private grdFillMusicFolderTracks As DataGridView
    Private lblFillMusicFolderTrackStatus As Label
    Private grdFillMusicSavedPlaylists As DataGridView
    Private lblFillMusicSavedPlaylistStatus As Label
    Private cmdFillMusicAddToPlaylist As Button
    Private cmdFillMusicRemoveFromPlaylist As Button
    Private cmdFillMusicMovePlaylistTrackUp As Button
    Private cmdFillMusicEditPlaylistTrack As Button
    Private cmdFillMusicMovePlaylistTrackDown As Button
    Private cmdFillMusicSavePlaylistOrder As Button
    Private cmdFillMusicNewPlaylist As Button
    Private cmdFillMusicRenamePlaylist As Button
    Private cmdFillMusicDeletePlaylist As Button
    Private cmdFillMusicLoadPlaylist As Button
    Private FillMusicFadeStartingVolume As Single
    Private FillMusicFadeStepNumber As Integer
    Private Const FillMusicFadeTotalSteps As Integer = 60
    Private FillMusicFadeTotalStepsForCurrentFade As Integer
    Private Const FillMusicKaraokeDuckingVolume As Single = 0.3F
    Private KaraokeAudioMonitor As KaraokeAudioMonitorWaveProvider
    Private KaraokeAudioDetectionActive As Boolean
    Private KaraokeAudioDetectionElapsedMilliseconds As Integer
    Private KaraokeAudioDetectionSustainedMilliseconds As Integer
    Private Const KaraokeAudioDetectionTimerIntervalMilliseconds As Integer = 50
    Private lblLiveFillMusicTime As Label
    Private Const FillMusicLeadingSilenceScanMilliseconds As Integer = 8000
    Private Const FillMusicLeadingSilenceThreshold As Single = 0.004F
    Private Const FillMusicLeadingSilenceRequiredMilliseconds As Integer = 120
    Private Const FillMusicLeadingSilencePreRollMilliseconds As Integer = 250
    Private CurrentFillMusicEffectiveEndTime As TimeSpan
    Private Const FillMusicEffectiveEndScanMilliseconds As Integer = 60000
    Private Const FillMusicEffectiveEndThreshold As Single = 0.5F
    Private Const FillMusicEffectiveEndSafetyMilliseconds As Integer = 350
    Private FillMusicAutoStartArmed As Boolean
    Private FillMusicManualStopRequestedDuringKaraokeTail As Boolean
    Private CurrentKaraokeAudioStartTime As TimeSpan
    Private CurrentKaraokeAudioEndTime As TimeSpan
    Private KaraokeBoundaryFillFadeStarted As Boolean
    Private KaraokeBoundaryEndFillStarted As Boolean
    Private KaraokeBoundaryCompletionRequested As Boolean
    Private KaraokeVisualTailActive As Boolean
    Private Const KaraokeAudioBoundaryScanMilliseconds As Integer = 30000
    Private KaraokeAudioBoundaryThreshold As Single
    Private Const KaraokeStartFillFadeDurationMilliseconds As Integer = 3000
    Private Const KaraokeStartFillFadeFinishBeforeAudioMilliseconds As Integer = 1000
    Private DelayedKaraokeStartForFillPending As Boolean
    Private DelayedKaraokeStartForFillMediaPath As String
    Private Const KaraokeEndFillStartDelayMilliseconds As Integer = 0
    Private grpFillMusicCurrentPlaylist As GroupBox
    Private grpFillMusicFolderTracks As GroupBox
    Private grpFillMusicSavedPlaylists As GroupBox
    Private grpFillMusicSettings As GroupBox
    Private CurrentFillMusicPlaylistID As Integer
    Private CurrentFillMusicPlaylistName As String
    Private IgnoreFillMusicSavedPlaylistSelectionChanged As Boolean
    Private CurrentFillMusicQueue As New List(Of DatabaseHelper.FillMusicPlaylistTrackSummary)
    Private cmdFillMusicJumpNearEnd As Button
    Private txtFillMusicSavedPlaylistFilter As System.Windows.Forms.TextBox
    Private cmdFillMusicShufflePlaylist As System.Windows.Forms.Button
    Private cmdFillMusicClearPlaylist As System.Windows.Forms.Button
    Private FillMusicQueueDragStartPoint As System.Drawing.Point
    Private FillMusicQueueDragInsertIndex As Integer
    Private FillMusicFolderTracksDragStartPoint As System.Drawing.Point
    Private FillMusicFadeInStepNumber As Integer
    Private FillMusicFadeInTargetVolume As Single
    Private Const FillMusicFadeInTotalSteps As Integer = 30
    Private FillMusicFolderTracksDragItems As List(Of DatabaseHelper.FillMusicTrackSummary)
    Private LastStableFillMusicFolderTrackSelectionForDrag As List(Of DatabaseHelper.FillMusicTrackSummary)
    Private Const DelayedCallNextSingerTimerIntervalMilliseconds As Integer = 500
    Private CurrentCallNextSingerTriggerPercentage As Integer
    Private PendingDelayedCallNextQueueEntryID As Integer
    Private PendingDelayedCallNextPerformanceQueueEntryID As Integer
    Private CallNextSingerSettingsPanelBuilt As Boolean
    Private cboCallNextSingerMode As System.Windows.Forms.ComboBox
    Private cmdApplyCallNextSingerMode As System.Windows.Forms.Button
    Private lblCallNextSingerModeStatus As System.Windows.Forms.Label
    Private nudCallNextSingerTriggerPercentage As System.Windows.Forms.NumericUpDown
    Private cmdApplyCallNextSingerTriggerPercentage As System.Windows.Forms.Button
    Private lblCallNextSingerTriggerPercentageStatus As System.Windows.Forms.Label
    Private OnlineRequestsTabBuilt As Boolean
    Private tabOnlineRequests As TabPage
    Private grdOnlineRequests As DataGridView
    Private grdBlockedOnlineRequesters As DataGridView
    Private lblOnlineRequestsHeading As Label
    Private lblOnlineRequestsStatus As Label
    Private cmdOnlineRequestsRefresh As Button
    Private cmdOnlineRequestsAddToQueue As Button
    Private cmdOnlineRequestsIgnore As Button
    Private cmdOnlineRequestsBlockRequester As Button
    Private chkOnlineRequestsLimitUnlimited As CheckBox
    Private lblOnlineRequestsLimit As Label
    Private cboOnlineRequestsLimit As ComboBox
    Private cmdOnlineRequestsUnblockRequester As Button
    Private CurrentOnlineRequests As New List(Of DatabaseHelper.OnlineRequestSummary)
    Private CurrentBlockedOnlineRequesters As New List(Of DatabaseHelper.OnlineBlockedRequesterSummary)
    Private IgnoreOnlineRequestsSelectionChanged As Boolean
    Private cmdOnlineRequestsCheck As Button
    Private cmdOnlineRequestsSettings As Button
    Private OnlineRequestsAutoCheckInProgress As Boolean
    Private Const OnlineRequestsAutoCheckIntervalMilliseconds As Integer = 15000
    Private Const KaraPlayerOnlineRegistrationBootstrapKey As String = "YOUR_REGISTRATION_BOOTSTRAP_KEY"
    Private OnlineRequestsSettingsPanelBuilt As Boolean
    Private cmdSettingsOnlineRequestsSettings As Button
    Private lblSettingsOnlineRequestsVenueCode As Label
    Private txtSettingsOnlineRequestsVenueCode As TextBox
    Private OnlineRequestsTabFlashActive As Boolean
    Private OnlineRequestsTabFlashPhase As Boolean
    Private OnlineRequestsTabFlashAcknowledgedCount As Integer
    Private Const OnlineRequestsTabFlashIntervalMilliseconds As Integer = 500
    Private FillMusicFolderTracksCellMouseDownHandledDragSnapshot As Boolean
    Private cmdOnlineRequestsOpenClose As Button
    Private Const OnlineRequestsPublicOpenSettingPrefix As String = "OnlineRequestsPublicOpen_Venue_"
    Private Const OnlineRequestsLimitEnabledSettingPrefix As String = "OnlineRequestsLimitEnabled_Venue_"
    Private Const OnlineRequestsLimitPerPhoneSettingPrefix As String = "OnlineRequestsLimitPerPhone_Venue_"
    Private OnlineRequestLimitControlsLoading As Boolean
    Private lblLiveOnlineRequestsState As Label
    Private cmdLiveOnlineRequestsOpenClose As Button
    Private grpOnlineRequestsSchedule As GroupBox
    Private radOnlineRequestsScheduleNone As RadioButton
    Private radOnlineRequestsScheduleOneOff As RadioButton
    Private radOnlineRequestsScheduleWeekly As RadioButton
    Private dtpOnlineRequestsOneOffDate As DateTimePicker
    Private dtpOnlineRequestsOneOffTime As DateTimePicker
    Private cboOnlineRequestsWeeklyDay As ComboBox
    Private dtpOnlineRequestsWeeklyTime As DateTimePicker
    Private cboOnlineRequestsScheduleTimezone As ComboBox
    Private cmdOnlineRequestsSaveSchedule As Button
    Private cmdOnlineRequestsRefreshSchedule As Button
    Private txtOnlineRequestsScheduledOpeningSummary As TextBox
    Private cmdOnlineRequestsCancelSchedule As Button
    Private lblOnlineRequestsScheduleStatus As Label
    Private OnlineRequestsScheduleControlsLoading As Boolean
    Private CurrentOnlineRequestsScheduleMode As String
    Private cboSongbookDeleteOnlineSongbooks As ComboBox
    Private cmdSongbookDeleteSelectedSongbook As Button
    Private SongbookTabBuilt As Boolean
    Private tabSongbook As TabPage
    Private lblSongbookVenueStatus As Label
    Private txtSongbookPublicLink As TextBox
    Private cmdSongbookCopyPublicLink As Button
    Private cmdSongbookSaveQrCode As Button
    Private cmdSongbookPrintQrCode As Button
    Private cmdSongbookUploadFromLibrary As Button
    Private cmdSongbookExportCsv As Button
    Private cmdSongbookUploadCsv As Button
    Private lblSongbookStatus As Label
    Private cboSongbookOnlineSongbooks As ComboBox
    Private cmdSongbookRefreshOnlineSongbooks As Button
    Private lblSongbookSelectedOnlineSongbook As Label
    Private CurrentOnlineSongbooks As New List(Of OnlineSongbookSummary)
    Private CurrentOnlineSongbooksLoadedSuccessfully As Boolean
    Private cmdSongbookAssignSelectedToVenue As Button
    Private cboSongbookVenues As ComboBox
    Private txtSongbookAssignmentStatus As TextBox
    Private CurrentSongbookVenues As New List(Of DatabaseHelper.VenueSearchResult)
    Private CurrentSongbookAssignedSongbookID As Integer
    Private CurrentSongbookAssignedSongbookName As String
    Private CurrentSongbookAssignedSongbookCount As Integer
    Private BackupRestoreSettingsPanelBuilt As Boolean
    Private LiveLayoutSettingsPanelBuilt As Boolean
    Private cmdBackupKaraPlayer As Button
    Private cmdOpenKaraPlayerBackupFolder As Button
    Private lblKaraPlayerBackupStatus As Label
    Private cmdRestoreKaraPlayer As Button
    Private cmdChooseKaraPlayerBackupFolder As Button
    Private txtSettingsOnlineRequestsApiBaseUrl As TextBox
    Private AudioOutputSettingsPanelBuilt As Boolean
    Private cboKaraokeAudioOutputDevice As ComboBox
    Private cboFillMusicAudioOutputDevice As ComboBox
    Private cmdApplyAudioOutputSettings As Button
    Private cmdTestKaraokeAudioOutput As Button
    Private cmdTestFillMusicAudioOutput As Button
    Private lblAudioOutputSettingsStatus As Label
    Private Const KaraokeAudioOutputDeviceSettingName As String =
    "KaraokeAudioOutputDevice"

    Private Const FillMusicAudioOutputDeviceSettingName As String =
        "FillMusicAudioOutputDevice"

    Private Const AudioOutputDeviceDefaultKey As String = "DEFAULT"

    Private Const AudioOutputDeviceSameAsKaraokeKey As String =
        "SAME_AS_KARAOKE"

    Private CurrentKaraokeAudioOutputDeviceKey As String
    Private CurrentFillMusicAudioOutputDeviceKey As String
    Private AudioOutputTestInProgress As Boolean
    Private ThemeSettingsPanelBuilt As Boolean
    Private cboKaraPlayerThemeMode As ComboBox
    Private lblKaraPlayerThemeModeStatus As Label
    Private cmdApplyKaraPlayerThemeMode As Button
    Private Const KaraPlayerThemeModeSettingName As String = "KaraPlayerThemeMode"
    Private VenueManagementTabBuilt As Boolean
    Private tabVenueManagement As TabPage
    Private txtVenueManagementSearch As TextBox
    Private chkVenueManagementShowArchived As CheckBox
    Private grdVenueManagementVenues As DataGridView
    Private lblVenueManagementCount As Label
    Private txtVenueManagementDetails As TextBox
    Private cmdVenueManagementEditName As Button
    Private cmdVenueManagementArchive As Button
    Private cmdVenueManagementRestore As Button
    Private cmdVenueManagementRefresh As Button
    Private CurrentVenueManagementVenues As New List(Of DatabaseHelper.VenueManagementSummary)
    Private IgnoreVenueManagementSelectionChanged As Boolean
    Private cmdVenueManagementEditNotes As Button
    Private Const VenueManagementShowArchivedSettingName As String = "VenueManagementShowArchived"
    Private chkAudienceIdleTextAutoContrast As CheckBox
    Private pnlAudienceIdleTextColourPreview As Panel
    Private cmdChooseAudienceIdleTextColour As Button
    Private Const AudienceIdleTextAutoContrastSettingName As String = "AudienceIdleTextAutoContrast"
    Private Const AudienceIdleTextColourSettingName As String = "AudienceIdleTextColour"
    Private Const DefaultAudienceIdleTextAutoContrast As Boolean = True
    Private CurrentAudienceIdleTextAutoContrast As Boolean
    Private CurrentAudienceIdleTextColour As Color
    Private cmdApplyAudienceQrCodeSettings As Button
    Private cmdResetAudienceQrCodeSettings As Button
    Private ShowInitialisationStarted As Boolean
    Private CurrentAudienceMainDisplayMode As AudienceMainDisplayMode
    Private CurrentAudienceMessage As String
    Private CurrentAudienceMessageID As Integer
    Private AudienceMessageEditorBuilt As Boolean
    Private lstAudienceMessages As ListBox
    Private txtAudienceMessageEditor As TextBox
    Private cmdSaveNewAudienceMessage As Button
    Private cmdUpdateAudienceMessage As Button
    Private cmdDeleteAudienceMessage As Button
    Private cmdClearAudienceMessageEditor As Button
    Private cmdShowNextSinger As Button
    Private cmdShowAudienceMessage As Button
    Private cmdClearAudienceMainScreen As Button
    Private PositionLabelTickCount As Integer
    Private trkPlaybackPosition As TrackBar
    Private IsDraggingPlaybackPosition As Boolean
    Private IgnorePlaybackPositionScroll As Boolean
    Private Const PlaybackPositionMaximum As Integer = 1000
    Private DraggedQueueEntryID As Integer
    Private QueueDragStartPoint As Point
    Private QueueDragInsertIndex As Integer
    Private DraggedQueueEntryWasHeld As Boolean
    Private PendingFadeAction As FadeCompletionAction
    Private PendingFadeSuppressCallNextOnStopCompletion As Boolean
    Private FadeStartingVolume As Single
    Private FadeStepNumber As Integer
    Private Const FadeTotalSteps As Integer = 30

    Private KaraokeSwitchFadeActive As Boolean
    Private PendingKaraokeSwitchQueueEntryID As Integer
    Private PendingKaraokeSwitchCurrentQueueEntryID As Integer
    Private KaraokeSwitchFadeStartingMp3gVolume As Single
    Private KaraokeSwitchFadeStartingVideoVolume As Single
    Private KaraokeSwitchFadeStepNumber As Integer
    Private Const KaraokeSwitchFadeTimerIntervalMilliseconds As Integer = 50
    Private Const KaraokeSwitchFadeTotalSteps As Integer = 20
    Private IgnoreNextPlaybackStoppedEvent As Boolean
    Private ReadOnly LyricsRenderer As New CdgRenderer
    Private KaraokeLyricsPlaybackTime As TimeSpan
    Private KaraokeLyricsLastOutputPositionBytes As Long
    Private KaraokeLyricsClockInitialised As Boolean
    Private AudienceDisplay As AudienceDisplayHost
    Private CurrentShowID As Integer
    Private CurrentVenueID As Integer
    Private CurrentVenueName As String
    Private CurrentQueueEntryID As Integer
    Private CurrentPerformanceTrackID As Integer
    Private CurrentPerformanceSingerID As Integer
    Private CurrentPerformanceSinger As String
    Private CurrentPerformanceSong As String
    Private CurrentPerformanceArtist As String
    Private CurrentPerformanceDiscCode As String
    Private CurrentPerformanceKeyChange As Integer
    Private CurrentPerformanceTempoChange As Integer
    Private AllowApplicationCloseWithoutShowPrompt As Boolean
    Private LiveLayoutBuilt As Boolean
    Private LiveSplitterPositionsApplied As Boolean
    Private LiveSplitterEventsAttached As Boolean
    Private pnlAudienceMessagePreview As Panel
    Private lblAudienceMessagePreview As Label
    Private tmrAudienceMessagePreview As Timer
    Private AudienceMessagePreviewLeft As Integer
    Private Const AudienceMessagePreviewSpeed As Integer = 2
    Private splLiveMain As SplitContainer
    Private splLiveTop As SplitContainer
    Private splLiveBottom As SplitContainer
    Private splLiveRight As SplitContainer

    Private Const DefaultLiveMainProportion As Double = 0.39
    Private Const DefaultLiveTopProportion As Double = 0.38
    Private Const DefaultLiveBottomProportion As Double = 0.68
    Private Const DefaultLiveRightProportion As Double = 0.32
    Private Const LiveLayoutMainAudioControlsSetting As String = "LiveLayout_Main_AudioControls"
    Private Const LiveLayoutTopAudioControlsSetting As String = "LiveLayout_Top_AudioControls"
    Private Const Mp4CompatibilityCacheMaxBytes As Long = 2147483648
    Private Const Mp4CompatibilityCacheTargetBytes As Long = 1073741824
    Private Const Mp4CompatibilityCacheMaxAgeDays As Integer = 30
    Private Const Mp4CompatibilityCacheTempMaxAgeDays As Integer = 1
    Private Const Mp4CompatibilityCacheVersion As String = "v2"
    Private CurrentMp4CompatibilityStatus As String
End Class
