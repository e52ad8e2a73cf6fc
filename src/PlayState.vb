''' <summary>
''' Playback status of an item, which PlayStateToButtonImageConverter maps to a button image.
''' </summary>
Public Enum PlayState
    Playing
    Paused
    NotAccessible
End Enum
