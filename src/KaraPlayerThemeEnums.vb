''' <summary>
''' Declares four value sets with no behaviour: three theme modes, three theme areas, five dialog
''' icon choices and four dialog results.
''' </summary>
Public Enum KaraPlayerThemeMode
    Hybrid
    ModernLight
    DarkPresenter
End Enum

Public Enum KaraPlayerThemeArea
    Management
    Live
    Dialog
End Enum

Public Enum KaraPlayerDialogIcon
    None
    Information
    Question
    Warning
    [Error]
End Enum

Public Enum KaraPlayerDialogResult
    None
    PrimaryAction
    SecondaryAction
    CancelAction
End Enum
