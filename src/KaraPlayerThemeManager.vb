''' <summary>
''' Holds one theme's full set of interface colours, from window and panel backgrounds through text,
''' buttons, disabled states and grid styling to warning, error and success indicators. The module
''' keeps a single theme mode shared by all callers. GetPalette uses that mode, and for Hybrid also
''' the requested screen area, to choose between two fixed palettes. Each call builds a fresh
''' palette object, so a palette fetched earlier does not change when the mode is switched; callers
''' must fetch again to pick up a new mode.
''' </summary>
Public NotInheritable Class KaraPlayerThemePalette
    ''' <summary>
    ''' Set only by the factory functions below, to "Modern Light" or "Dark Presenter", which names
    ''' the palette actually returned.
    ''' </summary>
    Public Property Name As String
    Public Property WindowBackColour As Color
    Public Property PanelBackColour As Color
    Public Property PanelBorderColour As Color

    Public Property HeadingTextColour As Color
    Public Property BodyTextColour As Color
    Public Property MutedTextColour As Color

    Public Property AccentColour As Color
    Public Property AccentTextColour As Color

    Public Property ButtonBackColour As Color
    Public Property ButtonTextColour As Color
    Public Property ButtonBorderColour As Color
    Public Property SecondaryButtonBackColour As Color
    Public Property SecondaryButtonTextColour As Color

    Public Property DisabledBackColour As Color
    Public Property DisabledTextColour As Color

    Public Property GridBackColour As Color
    Public Property GridAlternateBackColour As Color
    Public Property GridHeaderBackColour As Color
    Public Property GridHeaderTextColour As Color
    Public Property GridLineColour As Color
    Public Property GridSelectionBackColour As Color
    Public Property GridSelectionTextColour As Color

    Public Property WarningColour As Color
    Public Property ErrorColour As Color
    Public Property SuccessColour As Color
End Class 'KaraPlayerThemePalette

Public Module KaraPlayerThemeManager
    ''' <summary>
    ''' Starts as Hybrid, so before the setter is ever called the Live area is dark and every other
    ''' area is light.
    ''' </summary>
    Private CurrentThemeModeValue As KaraPlayerThemeMode = KaraPlayerThemeMode.Hybrid

    Public Property CurrentThemeMode As KaraPlayerThemeMode
        Get
            Return CurrentThemeModeValue
        End Get
        Set(value As KaraPlayerThemeMode)
            ' Stores the value without checking it. A value that matches none of the three named
            ' modes falls to the Case Else branch of GetPalette and gets the light palette.
            CurrentThemeModeValue = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a newly built object on every call, so a caller may change the palette it receives
    ''' without affecting any other caller. Example: with the mode Hybrid, an area of Live gives
    ''' Dark Presenter and any other area gives Modern Light; with the mode DarkPresenter, every
    ''' area gives Dark Presenter.
    ''' </summary>
    Public Function GetPalette(ThemeArea As KaraPlayerThemeArea) As KaraPlayerThemePalette
        Select Case CurrentThemeModeValue
            Case KaraPlayerThemeMode.ModernLight
                Return CreateModernLightPalette()

            Case KaraPlayerThemeMode.DarkPresenter
                Return CreateDarkPresenterPalette()

            Case KaraPlayerThemeMode.Hybrid
                ' ThemeArea is read only in this branch, so in the other modes the area passed in
                ' has no effect.
                If ThemeArea = KaraPlayerThemeArea.Live Then
                    Return CreateDarkPresenterPalette()
                Else
                    Return CreateModernLightPalette()
                End If

            ' Reached only when the mode is not one of the three named members, such as an integer
            ' cast to the enum.
            Case Else
                Return CreateModernLightPalette()
        End Select
    End Function

    Private Function CreateModernLightPalette() As KaraPlayerThemePalette
        ' The accent, button background and grid selection all use the same blue (35, 111, 181),
        ' so selected rows match the buttons, and the button border is the darker (24, 88, 150).
        Return New KaraPlayerThemePalette With {
            .Name = "Modern Light",
            .WindowBackColour = Color.FromArgb(245, 247, 250),
            .PanelBackColour = Color.White,
            .PanelBorderColour = Color.FromArgb(210, 216, 224),
            .HeadingTextColour = Color.FromArgb(30, 38, 50),
            .BodyTextColour = Color.FromArgb(35, 42, 52),
            .MutedTextColour = Color.FromArgb(100, 110, 122),
            .AccentColour = Color.FromArgb(35, 111, 181),
            .AccentTextColour = Color.White,
            .ButtonBackColour = Color.FromArgb(35, 111, 181),
            .ButtonTextColour = Color.White,
            .ButtonBorderColour = Color.FromArgb(24, 88, 150),
            .SecondaryButtonBackColour = Color.FromArgb(232, 236, 242),
            .SecondaryButtonTextColour = Color.FromArgb(35, 42, 52),
            .DisabledBackColour = Color.FromArgb(225, 228, 232),
            .DisabledTextColour = Color.FromArgb(130, 138, 148),
            .GridBackColour = Color.White,
            .GridAlternateBackColour = Color.FromArgb(248, 250, 252),
            .GridHeaderBackColour = Color.FromArgb(226, 232, 240),
            .GridHeaderTextColour = Color.FromArgb(30, 38, 50),
            .GridLineColour = Color.FromArgb(215, 222, 230),
            .GridSelectionBackColour = Color.FromArgb(35, 111, 181),
            .GridSelectionTextColour = Color.White,
            .WarningColour = Color.FromArgb(190, 120, 0),
            .ErrorColour = Color.FromArgb(170, 35, 35),
            .SuccessColour = Color.FromArgb(40, 130, 70)
        }
    End Function

    Private Function CreateDarkPresenterPalette() As KaraPlayerThemePalette
        ' This palette uses a lighter blue (66, 153, 225) for the accent, buttons and selection.
        ' It also uses brighter warning, error and success colours than the light palette so they
        ' stand out against the near-black window background (18, 22, 28).
        Return New KaraPlayerThemePalette With {
            .Name = "Dark Presenter",
            .WindowBackColour = Color.FromArgb(18, 22, 28),
            .PanelBackColour = Color.FromArgb(28, 34, 42),
            .PanelBorderColour = Color.FromArgb(60, 70, 82),
            .HeadingTextColour = Color.White,
            .BodyTextColour = Color.FromArgb(235, 240, 245),
            .MutedTextColour = Color.FromArgb(165, 175, 185),
            .AccentColour = Color.FromArgb(66, 153, 225),
            .AccentTextColour = Color.White,
            .ButtonBackColour = Color.FromArgb(66, 153, 225),
            .ButtonTextColour = Color.White,
            .ButtonBorderColour = Color.FromArgb(38, 116, 180),
            .SecondaryButtonBackColour = Color.FromArgb(48, 56, 68),
            .SecondaryButtonTextColour = Color.FromArgb(235, 240, 245),
            .DisabledBackColour = Color.FromArgb(55, 60, 68),
            .DisabledTextColour = Color.FromArgb(120, 128, 138),
            .GridBackColour = Color.FromArgb(24, 29, 36),
            .GridAlternateBackColour = Color.FromArgb(30, 36, 44),
            .GridHeaderBackColour = Color.FromArgb(42, 50, 62),
            .GridHeaderTextColour = Color.White,
            .GridLineColour = Color.FromArgb(58, 68, 80),
            .GridSelectionBackColour = Color.FromArgb(66, 153, 225),
            .GridSelectionTextColour = Color.White,
            .WarningColour = Color.FromArgb(245, 170, 55),
            .ErrorColour = Color.FromArgb(235, 80, 80),
            .SuccessColour = Color.FromArgb(70, 190, 110)
        }
    End Function

End Module 'KaraPlayerThemeManager
