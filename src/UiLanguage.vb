''' <summary>
''' The two interface languages that UiText serves.
''' </summary>
Public Enum UiLanguage
    Chinese
    English
End Enum
