Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports Microsoft.VisualBasic.FileIO

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stores the result returned by activating a venue code in the online system.
    ''' If the local copy fell behind the active venue key version, the server now
    ''' returns the current active raw key so the local copy can update immediately.
    ''' </summary>
    Partial Private Class OnlineVenueActivationResult
        Public Property Success As Boolean
        Public Property Message As String
        Public Property VenueCode As String
        Public Property OnlineVenueID As Integer
        Public Property AlreadyRegistered As Boolean
        Public Property PrivateApiKey As String
        Public Property PrivateApiKeyVersion As Integer
    End Class

    ''' <summary>
    ''' Holds the temporary selected/new singer state shared by the online
    ''' request request and review dialogs while they are open.
    '''
    ''' This keeps the two dialogs behaviourally in sync and avoids
    ''' relying on dialog Tag in order to recover the current singer
    ''' selection. Friend, so the match dialog's scope objects can hold it.
    ''' </summary>
    Friend NotInheritable Class OnlineSingerSelectionState
        Public Property SelectedSinger As DatabaseHelper.SingerSearchResult
        Public Property NewSingerNotes As String = ""
        Public Property SaveNotes As Action
        ''' <summary>
        ''' Defaults to DatabaseHelper.SaveSingerNotes. Assigning another delegate redirects where
        ''' the notes are written.
        ''' </summary>
        Public Property PersistNotes As Action(Of Integer, String) = AddressOf DatabaseHelper.SaveSingerNotes

        Public Event Changed As EventHandler

        ''' <summary>
        ''' Setting the properties raises nothing by itself. Callers must call Notify after changing
        ''' the state so that both dialogs refresh.
        ''' </summary>
        Public Sub Notify()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Only Reader is disposed. Provider is just cleared, because it is a reference and is not
    ''' owned here. Calling Dispose twice does no harm since both fields end up as Nothing.
    ''' </summary>
    Private NotInheritable Class PreparedFillTrack
        Implements IDisposable

        Public Reader As NAudio.Wave.AudioFileReader
        Public Provider As NAudio.Wave.IWaveProvider
        Public EffectiveEnd As TimeSpan

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader?.Dispose()
            Reader = Nothing
            Provider = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' One CSV row prepared for the Legacy Singer Import preview stage.
    ''' The UI binds strongly to these properties and receives unresolved
    ''' references automatically highlighted as Action Needed.
    ''' </summary>
    Private Class LegacySingerCsvPreviewRow
        Public Property CsvRowNumber As Integer
        Public Property CsvSinger As String = ""
        Public Property CsvArtist As String = ""
        Public Property CsvTrack As String = ""
        Public Property CsvDisc As String = ""
        Public Property CsvKey As String = ""
        Public Property KeyChange As Integer
        Public Property MatchStatus As String = ""
        Public Property SelectedTrackID As Integer
        Public Property SelectedDisc As String = ""
        Public Property SelectedArtist As String = ""
        Public Property SelectedTitle As String = ""
        Public Property SelectedMediaType As String = ""
        Public Property DuplicateStatus As String = ""
        Public Property ActionText As String = ""
        Public Property MatchCount As Integer
        Public Property SuggestionCount As Integer
    End Class

    ''' <summary>
    ''' One actual LV2 Disc Manager CSV row plus the database decision
    ''' KaraPlayer would make for it without importing anything.
    '''
    ''' At this dry-run stage only files already present in FileInfo are
    ''' checked. This avoids scanning the disc library when the main
    ''' question is whether the singer history can resolve to a known
    ''' KaraPlayer track.
    ''' </summary>
    Private Class LegacySingerCsvDryRunRow
        Public Property CsvRowNumber As Integer
        Public Property FilePath As String = ""
        Public Property SingerName As String = ""
        Public Property ArtistName As String = ""
        Public Property TrackName As String = ""
        Public Property DiscCode As String = ""
        Public Property KeyText As String = ""
        Public Property KeyChange As Integer
        Public Property DiscMatchCount As Integer
        Public Property SuggestionCount As Integer
        Public Property StatusText As String = ""
    End Class

    ''' <summary>
    ''' Result from the radio-button singer choice dialog. During normal CSV
    ''' reading no row is created yet; after a plain CSV read the selected or
    ''' newly-created singer is assigned to every prepared row before the
    ''' dry-run preview is shown.
    ''' </summary>
    Private Class LegacySingerCsvSingerChoiceResult
        ''' <summary>
        ''' Defaults to True, so a result that is never explicitly accepted is treated as cancelled.
        ''' </summary>
        Public Property Cancelled As Boolean = True
        Public Property SingerID As Integer
        Public Property SingerName As String = ""
        Public Property CreatedNewSinger As Boolean
    End Class

    ''' <summary>
    ''' Lightweight DTO for one Online Songbook summary row returned from the PHP API.
    ''' These values are used to populate the upload selector on the general Online tab.
    ''' </summary>
    Private Class OnlineSongbookSummary
        Public Property SongbookID As Integer
        Public Property SongbookName As String = ""
        Public Property SongCount As Integer
        Public Property IsMaster As Boolean

        Public ReadOnly Property DisplayText As String
            Get
                ' Example: "Main" with IsMaster set and 120 songs shows "Main (Master) — 120
                ' songs". A null or blank name shows as "Unnamed Songbook".
                Dim TextToShow As String = (If(SongbookName, "")).Trim()

                If TextToShow = "" Then TextToShow = "Unnamed Songbook"

                If IsMaster Then TextToShow &= " (Master)"

                TextToShow &= " — " & SongCount.ToString() & " songs"

                Return TextToShow
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lightweight DTO for the PHP Master Songbook upload response.
    ''' Kept separate from the Disc Manager upload result so future track-metadata
    ''' uploads can evolve without inheriting unrelated counters.
    ''' </summary>
    Private Class MasterSongbookUploadApiResult
        ''' <summary>
        ''' With System.Text.Json, fields missing from the response keep these initial values, so an
        ''' incomplete reply reads as a failure with zero counts.
        ''' </summary>
        Public Property Success As Boolean = False
        Public Property Message As String = ""
        Public Property ReceivedCount As Integer = 0
        Public Property InsertedCount As Integer = 0
        Public Property DuplicateCount As Integer = 0
        Public Property SkippedCount As Integer = 0
        Public Property TotalInsertedCount As Integer = 0
    End Class

    ''' <summary>
    ''' Displays the packaged splash image during slow startup operations.
    ''' Using a panel-level image gives proper empty/full-screen splash painting
    ''' without needing to resize the form icon-bar controls or tab surface.
    ''' </summary>
    Private Class PresenterStartupSplashPanel
        Inherits Panel

        Private CurrentSplashImage As Image
        Private CurrentStatusText As String = "Starting KaraPlayer."

        ''' <summary>
        ''' User painting with double buffering avoids flicker when the status text changes.
        ''' ResizeRedraw is needed because every position depends on the client size.
        ''' </summary>
        Public Sub New()
            DoubleBuffered = True
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.UserPaint, True)
            UpdateStyles()
            BackColor = Color.Black
        End Sub

        Public Property SplashImage As Image
            Get
                Return CurrentSplashImage
            End Get
            Set(Value As Image)
                ' The panel owns whatever image it holds. Assigning a different image disposes the
                ' previous one, so callers must not use the old image afterwards. Reassigning the
                ' same instance keeps it alive.
                If CurrentSplashImage IsNot Nothing AndAlso Not ReferenceEquals(CurrentSplashImage, Value) Then CurrentSplashImage.Dispose()

                CurrentSplashImage = Value
                Invalidate()
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return CurrentStatusText
            End Get
            Set(value As String)
                ' Null, empty or whitespace input falls back to the default status text.
                Dim StatusLine As String = (If(value, "Starting KaraPlayer.")).Trim()

                If String.IsNullOrWhiteSpace(StatusLine) Then StatusLine = "Starting KaraPlayer."

                ' The ordinal comparison skips the repaint when the text has not changed.
                If Not String.Equals(CurrentStatusText, StatusLine, StringComparison.Ordinal) Then
                    CurrentStatusText = StatusLine
                    Invalidate()
                End If
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            ' Paint everything in OnPaint so an empty image can't briefly reveal
            ' the form buttons/tab surface underneath during a slow database build.
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Background painting is suppressed, so this clear is the only thing that covers the
            ' previous frame.
            e.Graphics.Clear(Color.Black)

            If CurrentSplashImage IsNot Nothing Then
                Dim ImageBounds As Rectangle = GetZoomedImageBounds(CurrentSplashImage.Size, ClientRectangle)

                e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                e.Graphics.DrawImage(CurrentSplashImage, ImageBounds)
            End If

            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' Leaves a 40-pixel margin on each side. When the panel is 80 pixels wide or less, no
            ' text is drawn at all.
            Dim TextBounds As Rectangle = Rectangle.Inflate(ClientRectangle, -40, 0)

            If TextBounds.Width > 0 AndAlso TextBounds.Height > 0 Then
                ' Fonts are created and disposed on every paint, so no font handles outlive the
                ' panel.
                Using TitleFont As New Font("Arial Narrow", 48.0F, FontStyle.Bold),
                      VersionFont As New Font("Arial Narrow", 21.0F, FontStyle.Bold),
                      StatusFont As New Font("Arial Narrow", 22.0F, FontStyle.Bold),
                      CopyrightFont As New Font("Arial Narrow", 13.0F, FontStyle.Bold)

                    Dim TitleBounds As New Rectangle(TextBounds.X, 24, TextBounds.Width, 86)

                    DrawCentredTextWithShadow(e.Graphics, "KaraPlayer", TitleFont, TitleBounds)

                    Dim VersionBounds As New Rectangle(TextBounds.X, 120, TextBounds.Width, 40)

                    DrawCentredTextWithShadow(e.Graphics, "Version " & KaraPlayerDiagnosticsHelper.DisplayVersion, VersionFont, VersionBounds)

                    ' Puts the status line about 62% down, but never above 160, so it stays clear
                    ' of the title and version rows. Example: height 800 gives 457, while height
                    ' 300 gives 147, which is raised to 160.
                    Dim StatusY As Integer = CInt(Math.Max(160.0, ClientRectangle.Height * 0.62 - 39.0))
                    Dim StatusBounds As New Rectangle(TextBounds.X, StatusY, TextBounds.Width, 78)

                    DrawCentredTextWithShadow(e.Graphics, CurrentStatusText, StatusFont, StatusBounds)

                    ' Clamped at 0 so a very short panel cannot give a negative Y.
                    Dim CopyrightBounds As New Rectangle(TextBounds.X, Math.Max(0, ClientRectangle.Height - 58), TextBounds.Width, 34)

                    DrawCentredTextWithShadow(e.Graphics, "© Sam Taylor 2026", CopyrightFont, CopyrightBounds)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Fits the image inside the target, keeping its aspect ratio and centring it. Example: a
        ''' 1600x900 image in a 1000x1000 target gives 1000x562 at Y offset 219. A zero-sized image
        ''' or target returns the target unchanged, which also avoids dividing by zero.
        ''' </summary>
        Private Shared Function GetZoomedImageBounds(ImageSize As Size, TargetBounds As Rectangle) As Rectangle
            If ImageSize.Width <= 0 OrElse ImageSize.Height <= 0 OrElse TargetBounds.Width <= 0 OrElse TargetBounds.Height <= 0 Then Return TargetBounds

            Dim ImageAspect As Double = CDbl(ImageSize.Width) / CDbl(ImageSize.Height)

            Dim DrawWidth As Integer
            Dim DrawHeight As Integer

            ' A target wider than the image fills the height and leaves side bars. Otherwise it
            ' fills the width and leaves top and bottom bars.
            If (CDbl(TargetBounds.Width) / CDbl(TargetBounds.Height)) > ImageAspect Then
                DrawHeight = TargetBounds.Height
                DrawWidth = CInt(CDbl(DrawHeight) * ImageAspect)
            Else
                DrawWidth = TargetBounds.Width
                DrawHeight = CInt(CDbl(DrawWidth) / ImageAspect)
            End If

            ' Integer division means an odd leftover pixel goes to the right or bottom edge.
            Dim DrawX As Integer = TargetBounds.X + ((TargetBounds.Width - DrawWidth) \ 2)
            Dim DrawY As Integer = TargetBounds.Y + ((TargetBounds.Height - DrawHeight) \ 2)

            Return New Rectangle(DrawX, DrawY, DrawWidth, DrawHeight)
        End Function

        ''' <summary>
        ''' The shadow is drawn first, 2 pixels down and right in semi-transparent black, so the
        ''' white text lands on top. NoWrap with ellipsis trimming keeps every entry on a single
        ''' line.
        ''' </summary>
        Private Shared Sub DrawCentredTextWithShadow(TargetGraphics As Graphics, TextToDraw As String, TextFont As Font, TargetBounds As Rectangle)
            Using TextLayout As New StringFormat()
                TextLayout.Alignment = StringAlignment.Center
                TextLayout.LineAlignment = StringAlignment.Center
                TextLayout.Trimming = StringTrimming.EllipsisCharacter
                TextLayout.FormatFlags = StringFormatFlags.NoWrap

                Dim ShadowBounds As Rectangle = TargetBounds
                ShadowBounds.Offset(2, 2)

                Using ShadowBrush As New SolidBrush(Color.FromArgb(180, Color.Black))
                    TargetGraphics.DrawString(TextToDraw, TextFont, ShadowBrush, ShadowBounds, TextLayout)
                End Using

                Using TextBrush As New SolidBrush(Color.White)
                    TargetGraphics.DrawString(TextToDraw, TextFont, TextBrush, TargetBounds, TextLayout)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Releases the owned splash image together with the panel.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso CurrentSplashImage IsNot Nothing Then
                CurrentSplashImage.Dispose()
                CurrentSplashImage = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper object shown in the theme selection ComboBox while still
    ''' retaining the real shared theme mode value.
    ''' </summary>
    Private Class ThemeModeListItem
        Public Property DisplayText As String
        Public Property ThemeMode As KaraPlayerThemeMode

        ''' <summary>
        ''' The ComboBox shows ToString when no DisplayMember is set, so the list shows DisplayText
        ''' while ThemeMode stays available on the selected item.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class


End Class
