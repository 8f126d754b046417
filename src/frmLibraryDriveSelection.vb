' Modal picker that lists the detected library drives and reports the one the user chooses. The
' constructor rejects a null list, lays out the controls at fixed pixel positions, and then fills
' the list box in the same order as the list, so a list box index maps straight back to an entry
' of AvailableDrives. The confirm button, a double-click or Enter all go through
' ConfirmSelectedDrive, which fills SelectedDrive and returns OK. Cancel or Escape returns Cancel
' and leaves SelectedDrive at its default.
Imports System.Windows.Forms

Public Class frmLibraryDriveSelection
    Inherits Form
#Region "Constructors / Destructors"
    ''' <summary>
    ''' A null list throws. An empty list is accepted and gives an empty box with no selection.
    ''' </summary>
    Public Sub New(DetectedDrives As List(Of LibraryMarkerHelper.DetectedLibraryDriveInfo))
        MyBase.New()

        If DetectedDrives Is Nothing Then
            Throw New ArgumentNullException(NameOf(DetectedDrives))
        End If

        AvailableDrives = DetectedDrives

        BuildForm()
        LoadDriveList()
    End Sub
#End Region

#Region "Declarations"
    Private ReadOnly AvailableDrives As List(Of LibraryMarkerHelper.DetectedLibraryDriveInfo)

    Private ReadOnly lblInstructions As New Label()

    Private ReadOnly lstDrives As New ListBox()

    Private ReadOnly cmdUseSelectedDrive As New Button()

    Private ReadOnly cmdCancel As New Button()

#End Region

#Region "Properties"
    ''' <summary>
    ''' Set only by ConfirmSelectedDrive, so callers should read it only after ShowDialog returns
    ''' OK.
    ''' </summary>
    Public Property SelectedDrive As LibraryMarkerHelper.DetectedLibraryDriveInfo
#End Region

#Region "Helper Methods"
    Private Sub BuildForm()
        Text = "Choose KaraPlayer Library Drive"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ' The minimum and maximum sizes are pinned to the outer size this produces, which keeps
        ' the dialog at a fixed size.
        ClientSize = New Size(720, 360)
        MinimumSize = Size
        MaximumSize = Size

        lblInstructions.Left = 24
        lblInstructions.Top = 24
        lblInstructions.Width = 672
        lblInstructions.Height = 58
        lblInstructions.Text = "More than one valid KaraPlayer library drive is attached." & Environment.NewLine & "Select the drive that you want to use for this session."
        lblInstructions.TextAlign = ContentAlignment.MiddleLeft

        lstDrives.Left = 24
        lstDrives.Top = 96
        lstDrives.Width = 672
        lstDrives.Height = 150

        cmdCancel.Left = 586
        cmdCancel.Top = 276
        cmdCancel.Width = 110
        cmdCancel.Height = 60
        cmdCancel.Text = "Cancel"

        ' 586 - 180 - 14 = 392, so this button ends at 572, leaving a 14-pixel gap before Cancel.
        cmdUseSelectedDrive.Left = cmdCancel.Left - 180 - 14
        cmdUseSelectedDrive.Top = cmdCancel.Top
        cmdUseSelectedDrive.Width = 180
        cmdUseSelectedDrive.Height = 60
        cmdUseSelectedDrive.Text = "Use Selected Drive"

        KaraPlayerStyleHelper.AddThemeTag(cmdUseSelectedDrive, "Primary")
        KaraPlayerStyleHelper.AddThemeTag(cmdCancel, "Secondary")

        Controls.Add(lblInstructions)
        Controls.Add(lstDrives)
        Controls.Add(cmdUseSelectedDrive)
        Controls.Add(cmdCancel)
        KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)

        AddHandler cmdUseSelectedDrive.Click, AddressOf cmdUseSelectedDrive_Click
        AddHandler cmdCancel.Click, AddressOf cmdCancel_Click
        AddHandler lstDrives.DoubleClick, AddressOf lstDrives_DoubleClick

        ' Enter clicks the confirm button and Escape clicks Cancel, so keyboard use follows the
        ' same paths as the mouse.
        AcceptButton = cmdUseSelectedDrive
        CancelButton = cmdCancel
    End Sub

    Private Sub LoadDriveList()
        lstDrives.Items.Clear()

        For DriveIndex As Integer = 0 To AvailableDrives.Count - 1
            lstDrives.Items.Add(BuildDriveDisplayText(AvailableDrives(DriveIndex)))
        Next

        ' Preselecting the first drive lets Enter confirm right away.
        If lstDrives.Items.Count > 0 Then lstDrives.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Builds the root, then the volume label in brackets, then the folders after a dash. For
    ''' example, root "E:\" with label "Songs" and folders "Karaoke" and "Backing" gives "E:\
    ''' [Songs]  —  Karaoke, Backing".
    ''' </summary>
    Private Function BuildDriveDisplayText(DriveDetails As LibraryMarkerHelper.DetectedLibraryDriveInfo) As String
        Dim DisplayText As String = DriveDetails.DriveRoot

        If Not String.IsNullOrWhiteSpace(DriveDetails.VolumeLabel) Then DisplayText &= "  [" & DriveDetails.VolumeLabel & "]"

        If DriveDetails.RelativeFolders.Count > 0 Then
            DisplayText &= "  —  " & String.Join(", ", DriveDetails.RelativeFolders.ToArray())
        End If

        Return DisplayText
    End Function

    Private Sub cmdUseSelectedDrive_Click(sender As Object, e As EventArgs)
        ConfirmSelectedDrive()
    End Sub

    Private Sub lstDrives_DoubleClick(sender As Object, e As EventArgs)
        ConfirmSelectedDrive()
    End Sub

    Private Sub ConfirmSelectedDrive()
        ' Reached when the list is empty or the selection was cleared. The dialog stays open after
        ' the warning.
        If lstDrives.SelectedIndex < 0 Then
            frmKaraPlayerDialog.ShowWarning(Me,
                                            "No Drive Selected",
                                            "Select a library drive before continuing.",
                                            "OK")
            Exit Sub
        End If

        ' The list box was filled in AvailableDrives order, so its index selects the matching
        ' entry.
        SelectedDrive = AvailableDrives(lstDrives.SelectedIndex)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
#End Region
End Class
