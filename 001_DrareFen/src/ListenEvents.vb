''' <summary>
''' COM clients receive Listen events through this interface, matched by name.
''' </summary>
Public Interface ListenEvents

    Event ImportTrackCompleted()
    Event StartProcessing()
    Event EndProcessing()
    Event Alert()
    Event AeqLoadRequest()

End Interface
