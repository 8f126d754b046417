' Builds the audience QR code settings group and keeps three values in sync: show-when-idle,
' position and size. They move between the panel's controls, the CurrentAudienceQr fields, the
' settings store and the audience display. Control events only copy control state into the fields
' through UpdateCurrentAudienceQrSettingsFromControls and post a status line; nothing is persisted
' until SaveAudienceQrCodeSettings runs. ApplyAudienceQrCodeSettingsToAudienceDisplay pushes the
' fields to the audience display and, when enabled and a venue link exists, generates and hands
' over a fresh QR bitmap. Reset restores defaults, saves them and clears the display image, while
' positions are held as stored values but shown as display texts, converted by two mapping
' functions.
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lays the panel out as a single-column table with five fixed rows (48+54+54+46+50 = 252 px)
    ''' for the checkbox, position row, size row, help text and buttons. The final 100% row gives
    ''' the status label whatever height remains. The created controls are kept in form fields so
    ''' the other methods here can read and update them.
    ''' </summary>
    Private Function BuildAudienceQrCodeSettingsPanel() As GroupBox
        Dim pnl As New GroupBox With {
            .Text = "QR Code Settings"
        }
        pnl.Dock = DockStyle.Fill
        pnl.Padding = New Padding(12)
        pnl.Margin = New Padding(8, 0, 8, 0)

        Dim TableSettings As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        TableSettings.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        chkAudienceShowQrCodeWhenIdle = New CheckBox With {
            .Text = "Show QR code when idle",
            .Checked = False,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' The handler is attached only after Checked is set in the initializer, so building the
        ' panel does not raise CheckedChanged or overwrite the status text.
        AddHandler chkAudienceShowQrCodeWhenIdle.CheckedChanged, AddressOf chkAudienceShowQrCodeWhenIdle_CheckedChanged

        Dim TablePosition As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        TablePosition.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        TablePosition.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblPosition As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Position:",
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        cboAudienceQrCodePosition = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 8, 0, 8)
        }
        ' Item order matters: index 0 is the bottom-right text, which is selected by default below
        ' and is also the index reset falls back to when its lookup finds no match.
        cboAudienceQrCodePosition.Items.Add(AudienceQrCodePositionBottomRightDisplayText)
        cboAudienceQrCodePosition.Items.Add(AudienceQrCodePositionBottomLeftDisplayText)
        cboAudienceQrCodePosition.Items.Add(AudienceQrCodePositionTopRightDisplayText)
        cboAudienceQrCodePosition.Items.Add(AudienceQrCodePositionTopLeftDisplayText)
        cboAudienceQrCodePosition.SelectedIndex = 0
        ' Attached after SelectedIndex is set so the initial selection does not run the handler
        ' during construction.
        AddHandler cboAudienceQrCodePosition.SelectedIndexChanged, AddressOf cboAudienceQrCodePosition_SelectedIndexChanged

        TablePosition.Controls.Add(lblPosition, 0, 0)
        TablePosition.Controls.Add(cboAudienceQrCodePosition, 1, 0)

        Dim TableSize As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        TableSize.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
        TableSize.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblSize As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Size:",
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        cboAudienceQrCodeSize = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 8, 0, 8)
        }
        cboAudienceQrCodeSize.Items.Add("Small")
        cboAudienceQrCodeSize.Items.Add("Medium")
        cboAudienceQrCodeSize.Items.Add("Large")
        ' Medium is preselected before the handler is attached, matching the fallback used by
        ' UpdateCurrentAudienceQrSettingsFromControls and GetSavedAudienceQrCodeSize.
        cboAudienceQrCodeSize.SelectedItem = "Medium"
        AddHandler cboAudienceQrCodeSize.SelectedIndexChanged, AddressOf cboAudienceQrCodeSize_SelectedIndexChanged

        TableSize.Controls.Add(lblSize, 0, 0)
        TableSize.Controls.Add(cboAudienceQrCodeSize, 1, 0)

        Dim lblHelp As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Uses the current venue request/songbook link.",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular),
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        Dim ButtonStrip As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 5, 0, 0),
            .Margin = New Padding(0)
        }
        cmdApplyAudienceQrCodeSettings = New Button With {
            .Text = "Apply QR Settings",
            .Width = 145,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Margin = New Padding(0, 0, 8, 0)
        }
        cmdResetAudienceQrCodeSettings = New Button With {
            .Text = "Reset QR",
            .Width = 90,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Margin = New Padding(0, 0, 0, 0)
        }
        AddHandler cmdApplyAudienceQrCodeSettings.Click, AddressOf cmdApplyAudienceQrCodeSettings_Click
        AddHandler cmdResetAudienceQrCodeSettings.Click, AddressOf cmdResetAudienceQrCodeSettings_Click
        ButtonStrip.Controls.Add(cmdApplyAudienceQrCodeSettings)
        ButtonStrip.Controls.Add(cmdResetAudienceQrCodeSettings)

        lblAudienceQrCodeSettingsStatus = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Bold),
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        TableSettings.Controls.Add(chkAudienceShowQrCodeWhenIdle, 0, 0)
        TableSettings.Controls.Add(TablePosition, 0, 1)
        TableSettings.Controls.Add(TableSize, 0, 2)
        TableSettings.Controls.Add(lblHelp, 0, 3)
        TableSettings.Controls.Add(ButtonStrip, 0, 4)
        TableSettings.Controls.Add(lblAudienceQrCodeSettingsStatus, 0, 5)
        pnl.Controls.Add(TableSettings)

        Return pnl
    End Function
    ''' <summary>
    ''' Refreshes the fields from the controls first, so what is saved is what the user currently
    ''' sees; the show flag is stored as "1" or "0".
    ''' </summary>
    Private Sub SaveAudienceQrCodeSettings()
        UpdateCurrentAudienceQrSettingsFromControls()
        DatabaseHelper.SaveSettingValue(AudienceShowQrCodeWhenIdleSettingName, If(CurrentAudienceShowQrCodeWhenIdle, "1", "0"))
        DatabaseHelper.SaveSettingValue(AudienceQrCodePositionSettingName, CurrentAudienceQrCodePosition)
        DatabaseHelper.SaveSettingValue(AudienceQrCodeSizeSettingName, CurrentAudienceQrCodeSize)
    End Sub
    ''' <summary>
    ''' Each field is set and its control updated when that control exists. Changing a combo's
    ''' selection raises its SelectedIndexChanged handler, which re-reads every control. The later
    ''' field assignments and the explicit refresh before saving therefore leave the fields matching
    ''' the controls.
    ''' </summary>
    Private Sub cmdResetAudienceQrCodeSettings_Click(sender As Object, e As EventArgs)
        CurrentAudienceShowQrCodeWhenIdle = False
        If chkAudienceShowQrCodeWhenIdle IsNot Nothing Then chkAudienceShowQrCodeWhenIdle.Checked = False
        CurrentAudienceQrCodePosition = "BottomRight"
        If cboAudienceQrCodePosition IsNot Nothing Then
            cboAudienceQrCodePosition.SelectedItem = GetAudienceQrCodePositionDisplayText("BottomRight")
            ' If the display-text lookup matches no item, index 0 (bottom-right) is used so the
            ' combo is never left without a selection.
            If cboAudienceQrCodePosition.SelectedIndex < 0 Then cboAudienceQrCodePosition.SelectedIndex = 0
        End If
        CurrentAudienceQrCodeSize = "Medium"
        If cboAudienceQrCodeSize IsNot Nothing Then
            cboAudienceQrCodeSize.SelectedItem = "Medium"
            If cboAudienceQrCodeSize.SelectedIndex < 0 Then cboAudienceQrCodeSize.SelectedItem = "Medium"
        End If
        UpdateCurrentAudienceQrSettingsFromControls()
        SaveAudienceQrCodeSettings()
        ' Disables the combos to follow the now-unchecked box.
        UpdateAudienceQrCodeControlStates()
        ' Clear any active QR code from the audience display, then apply the default settings.
        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            ' The image is cleared and the overlay deactivated before the default settings are
            ' sent, so no earlier QR bitmap stays on screen.
            AudienceDisplay.SetIdleQrCodeImage(Nothing)
            AudienceDisplay.SetIdleQrCodeActive(False)
            AudienceDisplay.SetIdleQrCodeSettings(CurrentAudienceShowQrCodeWhenIdle, CurrentAudienceQrCodePosition, CurrentAudienceQrCodeSize)
        End If
        ' Written last so it replaces any status text set by handlers raised during the reset.
        UpdateAudienceQrCodeSettingsStatus("QR settings reset.")
    End Sub
    ''' <summary>
    ''' Copies control state into the fields, skipping any control not yet built so that field keeps
    ''' its previous value. An unselected position combo is read as the bottom-right text. A size
    ''' outside Small, Medium and Large (compared ignoring case) becomes Medium; for example, a
    ''' SelectedItem of Nothing yields "Medium".
    ''' </summary>
    Private Sub UpdateCurrentAudienceQrSettingsFromControls()
        If chkAudienceShowQrCodeWhenIdle IsNot Nothing Then CurrentAudienceShowQrCodeWhenIdle = chkAudienceShowQrCodeWhenIdle.Checked
        If cboAudienceQrCodePosition IsNot Nothing Then CurrentAudienceQrCodePosition = GetAudienceQrCodePositionValueFromDisplayText(If(cboAudienceQrCodePosition.SelectedItem, AudienceQrCodePositionBottomRightDisplayText).ToString())
        If cboAudienceQrCodeSize IsNot Nothing Then
            CurrentAudienceQrCodeSize = If(cboAudienceQrCodeSize.SelectedItem, "Medium").ToString()
            If Not String.Equals(CurrentAudienceQrCodeSize, "Small", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not String.Equals(CurrentAudienceQrCodeSize, "Medium", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not String.Equals(CurrentAudienceQrCodeSize, "Large", StringComparison.OrdinalIgnoreCase) Then
                CurrentAudienceQrCodeSize = "Medium"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps a stored position value to combo text after trimming; Nothing and any unrecognised
    ''' value, such as "Centre", give the bottom-right text.
    ''' </summary>
    Private Function GetAudienceQrCodePositionDisplayText(PositionValue As String) As String
        Select Case (If(PositionValue, "")).Trim()
            Case AudienceQrCodePositionTopLeft
                Return AudienceQrCodePositionTopLeftDisplayText
            Case AudienceQrCodePositionTopRight
                Return AudienceQrCodePositionTopRightDisplayText
            Case AudienceQrCodePositionBottomLeft
                Return AudienceQrCodePositionBottomLeftDisplayText
            Case Else
                Return AudienceQrCodePositionBottomRightDisplayText
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetAudienceQrCodePositionDisplayText; any unmatched or Nothing text returns the
    ''' literal "BottomRight".
    ''' </summary>
    Private Function GetAudienceQrCodePositionValueFromDisplayText(DisplayText As String) As String
        Select Case (If(DisplayText, "")).Trim()
            Case AudienceQrCodePositionTopLeftDisplayText
                Return AudienceQrCodePositionTopLeft
            Case AudienceQrCodePositionTopRightDisplayText
                Return AudienceQrCodePositionTopRight
            Case AudienceQrCodePositionBottomLeftDisplayText
                Return AudienceQrCodePositionBottomLeft
            Case Else
                Return "BottomRight"
        End Select
    End Function
    ''' <summary>
    ''' Trims the saved position and accepts only the four known values; anything else falls back to
    ''' "BottomRight".
    ''' </summary>
    Private Function GetSavedAudienceQrCodePosition() As String
        Dim SavedPosition As String = DatabaseHelper.GetSettingValue(AudienceQrCodePositionSettingName).Trim()
        Select Case SavedPosition
            Case AudienceQrCodePositionTopLeft, AudienceQrCodePositionTopRight, AudienceQrCodePositionBottomLeft, "BottomRight"
                Return SavedPosition
            Case Else
                Return "BottomRight"
        End Select
    End Function
    ''' <summary>
    ''' Same validation for size: a saved " Large " trims to "Large" and is kept, while "Huge"
    ''' returns "Medium".
    ''' </summary>
    Private Function GetSavedAudienceQrCodeSize() As String
        Dim SavedSize As String = DatabaseHelper.GetSettingValue(AudienceQrCodeSizeSettingName).Trim()
        Select Case SavedSize
            Case "Small", "Medium", "Large"
                Return SavedSize
            Case Else
                Return "Medium"
        End Select
    End Function
    ''' <summary>
    ''' When the checkbox exists its live state wins over the field, so the combos follow the box
    ''' immediately; the field is used only before the panel is built.
    ''' </summary>
    Private Sub UpdateAudienceQrCodeControlStates()
        Dim EnableQrCodeControls As Boolean = CurrentAudienceShowQrCodeWhenIdle
        If chkAudienceShowQrCodeWhenIdle IsNot Nothing Then EnableQrCodeControls = chkAudienceShowQrCodeWhenIdle.Checked
        If cboAudienceQrCodePosition IsNot Nothing Then cboAudienceQrCodePosition.Enabled = EnableQrCodeControls
        If cboAudienceQrCodeSize IsNot Nothing Then cboAudienceQrCodeSize.Enabled = EnableQrCodeControls
    End Sub
    Private Sub UpdateAudienceQrCodeSettingsStatus(StatusText As String)
        If lblAudienceQrCodeSettingsStatus IsNot Nothing Then lblAudienceQrCodeSettingsStatus.Text = StatusText
    End Sub
    ''' <summary>
    ''' Updates only the fields, the combo enablement and the status text; saving and the audience
    ''' display are left to the save and apply methods.
    ''' </summary>
    Private Sub chkAudienceShowQrCodeWhenIdle_CheckedChanged(sender As Object, e As EventArgs)
        UpdateCurrentAudienceQrSettingsFromControls()
        UpdateAudienceQrCodeControlStates()
        UpdateAudienceQrCodeSettingsStatus(If(CurrentAudienceShowQrCodeWhenIdle,
                                              "QR code enabled. Click Apply Screen Settings to save it.",
                                              "QR code disabled. Click Apply Screen Settings to save it."))
    End Sub
    ''' <summary>
    ''' Selection changes update only the fields and the status text; nothing is saved or sent to
    ''' the audience display here.
    ''' </summary>
    Private Sub cboAudienceQrCodePosition_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateCurrentAudienceQrSettingsFromControls()
        UpdateAudienceQrCodeSettingsStatus("QR code position changed. Click Apply Screen Settings to save it.")
    End Sub
    Private Sub cboAudienceQrCodeSize_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateCurrentAudienceQrSettingsFromControls()
        UpdateAudienceQrCodeSettingsStatus("QR code size changed. Click Apply Screen Settings to save it.")
    End Sub
    ''' <summary>
    ''' All three checks must pass: the idle option is on, the caller reports the idle background as
    ''' visible, and the active venue link is not blank. The first failing check returns False.
    ''' </summary>
    Private Function AudienceQrCodeShouldBeVisibleOnAudienceDisplay(ByVal ShowIdleBackground As Boolean) As Boolean
        If Not CurrentAudienceShowQrCodeWhenIdle Then Return False
        If Not ShowIdleBackground Then Return False
        If String.IsNullOrWhiteSpace(GetActiveVenueSongbookPublicLandingPageUrl()) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Sends the current settings to the audience display first, even when the QR is disabled, then
    ''' takes one of three paths. Disabled clears the image; a missing venue link clears it and says
    ''' so; otherwise a new QR bitmap is generated. Every path ends by refreshing the mini player QR
    ''' state from the idle background visibility.
    ''' </summary>
    Private Sub ApplyAudienceQrCodeSettingsToAudienceDisplay()
        UpdateCurrentAudienceQrSettingsFromControls()
        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.SetIdleQrCodeSettings(CurrentAudienceShowQrCodeWhenIdle, CurrentAudienceQrCodePosition, CurrentAudienceQrCodeSize)
        End If
        If Not CurrentAudienceShowQrCodeWhenIdle Then
            If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                AudienceDisplay.SetIdleQrCodeImage(Nothing)
                AudienceDisplay.SetIdleQrCodeActive(False)
            End If
            ApplyMiniPlayerQrCodeState(GetAudienceIdleBackgroundShouldBeVisible())
            Return
        End If

        Dim LandingPageUrl As String = GetActiveVenueSongbookPublicLandingPageUrl()
        If String.IsNullOrWhiteSpace(LandingPageUrl) Then
            If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                AudienceDisplay.SetIdleQrCodeImage(Nothing)
                AudienceDisplay.SetIdleQrCodeActive(False)
            End If
            ApplyMiniPlayerQrCodeState(GetAudienceIdleBackgroundShouldBeVisible())
            UpdateAudienceQrCodeSettingsStatus("No active venue request/songbook link is available.")
            Return
        End If

        Try
            ' Any exception from generation is caught below, which clears the display image so no
            ' earlier code is left showing.
            Dim QrBitmap As Bitmap = GenerateSongbookQrCodeBitmap(LandingPageUrl, 10)

            If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                ' Once handed to the display, the bitmap is not disposed here. When there is no
                ' live display, it is disposed at once because nothing else in this method holds
                ' it.
                AudienceDisplay.SetIdleQrCodeImage(QrBitmap)
                ' Having an image does not make it visible: the overlay is activated only if
                ' AudienceQrCodeShouldBeVisibleOnAudienceDisplay passes, so the QR stays hidden
                ' while the idle background is not showing.
                AudienceDisplay.SetIdleQrCodeActive(
                    AudienceQrCodeShouldBeVisibleOnAudienceDisplay(GetAudienceIdleBackgroundShouldBeVisible()))
            Else
                QrBitmap.Dispose()
            End If

            ApplyMiniPlayerQrCodeState(GetAudienceIdleBackgroundShouldBeVisible())
            UpdateAudienceQrCodeSettingsStatus("QR code ready for the current venue.")
        Catch ex As Exception
            ' On failure the display is reset to no image and inactive, matching the disabled
            ' path, before the error status is shown.
            If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                AudienceDisplay.SetIdleQrCodeImage(Nothing)
                AudienceDisplay.SetIdleQrCodeActive(False)
            End If
            ApplyMiniPlayerQrCodeState(GetAudienceIdleBackgroundShouldBeVisible())
            UpdateAudienceQrCodeSettingsStatus("QR code could not be generated.")
        End Try
    End Sub
End Class
