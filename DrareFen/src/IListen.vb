''' <summary>
''' Declares the track player interface and its notifications. A track is imported or opened by
''' path, then StartPlayback and StopPlayback control it, while its format, sample rate, samples and
''' length are read back. The length is given both in samples and split into hours, minutes, seconds
''' and milliseconds.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface ListenEvents
    Sub ImportTrackCompleted()
    Sub StartProcessing()
    Sub EndProcessing()
    Sub AeqLoadRequest()
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _Listen
    ''' <summary>
    ''' Init takes an Int32 Seed, the same signature as the audio interface's Init.
    ''' </summary>
    Function Init(ByVal Seed As Int32) As Int32
    Function ImportTrack(ByVal TrackPathName As String, ByVal PlaylistPathName As String) As Int32
    Function OpenTrack(ByVal TrackPathName As String) As Int32
    ''' <summary>
    ''' StartPosition and Length are Int32, the same type as TrackLengthSamples and
    ''' PlaybackPosition.
    ''' </summary>
    Function StartPlayback(ByVal StartPosition As Int32, ByVal Length As Int32) As Int32
    Function StopPlayback() As Int32
    ''' <summary>
    ''' Unlike TrackFormat, this takes a path, so a file's format can be queried without opening it.
    ''' </summary>
    Function GetTrackFormat(ByVal TrackPathName As String) As Int32
    ReadOnly Property TrackName() As String
    ReadOnly Property TrackFormat() As Int32
    ReadOnly Property TrackSampleRate() As Int32
    ReadOnly Property TrackLengthSamples() As Int32
    ReadOnly Property TrackLengthHours() As Int32
    ReadOnly Property TrackLengthMinutes() As Int32
    ReadOnly Property TrackLengthSeconds() As Int32
    ReadOnly Property TrackLengthMilliSeconds() As Int32
    ReadOnly Property TrackSamples As Single()
    ReadOnly Property PlaybackPosition As Int32
    ReadOnly Property PlaybackMeterdB() As Double
    Property PlaybackPauseEnable() As Boolean
    Property PlaybackLoopEnable() As Boolean
    Property PlaybackVolumedB() As Double
    Property PlaybackMute() As Boolean
    Property AeqAutoLoadEnable() As Boolean

End Interface
