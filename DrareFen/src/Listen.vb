Imports DrareFen.libsDEC


''' <summary>
''' With ClassInterfaceType.None, COM clients see only _Listen and the ListenEvents source
''' interface.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
<Runtime.InteropServices.ComSourceInterfaces(GetType(ListenEvents))> _
Public Class Listen
    Implements _Listen


#Region " Public Events "

    Public Event ImportTrackCompleted()
    Public Event StartProcessing()
    Public Event EndProcessing()
    Public Event AeqLoadRequest()

#End Region


#Region " Private Members "

    ' Seed library
    Private _Seed As Integer = 0

    ' Playback status
    Const PLAYBACK_STOPPED As Integer = 0
    Const PLAYBACK_RUNNING As Integer = 1
    Const PLAYBACK_PAUSED As Integer = 2

    ' Decoder instance
    Dim _Decoder As sDEC
    Dim _DecCallback As TCallbackFunc
    Dim _DecSamplesCounter As Integer

    ' Raw track attributes
    Dim _RawTrackPathName As String                         ' absolute path of the imported raw track 
    Dim _PlaylistPathName As String                         ' absolute path of the selected playlist
    Dim _TrackName As String                                ' track name, without extension
    ''' <summary>
    ''' This value is the first Int32 of every raw track file. OpenTrack and GetTrackFormat reject
    ''' files that do not start with it.
    ''' </summary>
    Dim _TrackMagic As Integer = 12345678
    Dim _TrackFormat As Integer                             ' track format
    Dim _TrackSampleRate As Integer                         ' track sampling rate [Hz]
    Dim _TrackLengthSamples As Integer                      ' track length expressed in number of samples
    Dim _TrackLengthHours As Integer                        ' track length H 
    Dim _TrackLengthMinutes As Integer                      ' track length M
    Dim _TrackLengthSeconds As Integer                      ' track length S
    Dim _TrackLengthMilliSeconds As Integer                 ' track length mS

    ' Track samples
    Dim _TrackSamples() As Single

    ' Playback attributes
    Dim _PlaybackMeterdB As Double = -100.0                 ' peak meter value [dB]
    Dim _PlaybackPosition As Integer = 0                    ' current playback position in the internal buffer
    Dim _PlaybackStartPosition As Integer = 0               ' current playback start position in the internal buffer
    Dim _PlaybackLength As Integer = 0                      ' current playback length
    Dim _PlaybackStatus As Integer = PLAYBACK_STOPPED       ' PLAYBACK_STOPPED, PLAYBACK_RUNNING, PLAYBACK_PAUSED
    Dim _PlaybackPauseEnable As Boolean = False             ' enable pause playback [default = DISABLED]
    Dim _PlaybackLoopEnable As Boolean = False              ' enable playback looping [default = DISABLED]
    Dim _PlaybackVolumedB As Double = 0.0                   ' playback gain [dB]
    Dim _PlaybackMute As Boolean = False                    ' enable mute playback [default = DISABLED]

    ' AEQ attributes
    Dim _AeqAutoLoadEnable As Boolean = False               ' enable auto-loading of AEQ file [default = DISABLED]

    ' Background task
    Dim _ImportTrackThread As New Threading.Thread(AddressOf ImportTrackBackgroundTask)
    ''' <summary>
    ''' Both threads are created unstarted, so the IsAlive and Join checks work before the first
    ''' import or playback.
    ''' </summary>
    Dim _PlaybackThread As New Threading.Thread(AddressOf PlaybackBackgroundTask)

#End Region


#Region " Public Methods "

    Public Function Init(ByVal Seed As Integer) As Integer Implements _Listen.Init
        ' Only this exact seed initializes the object. Any other value leaves _Seed at 0, so every
        ' other method returns its error code.
        If Seed = 2126237820 Then

            ' Update Seed
            _Seed = Seed

            ' Initialize audio decoder
            _Decoder = New sDEC
            ' The delegate is kept in a field so the garbage collector does not reclaim it while
            ' the native decoder still holds it as a callback.
            _DecCallback = New TCallbackFunc(AddressOf DecoderCallback)
            _Decoder.SetCallbackFunc(_DecCallback, TCallbackMessage.MsgWaveBuffer, 0)

            Return 0    ' Ok

        Else

            Return 1    ' Error

        End If
    End Function


    Public Function ImportTrack(ByVal TrackPathName As String, ByVal PlaylistPathName As String) As Integer Implements _Listen.ImportTrack

        ' Return if not initialized
        If _Seed = 0 Then Return 1

        ' Wait until complete import track is finished
        If _ImportTrackThread.IsAlive Then _ImportTrackThread.Join()

        ' Stop playback
        StopPlayback()

        ' Open selected track file
        If _Decoder.OpenFile(TrackPathName, TStreamFormat.sfAutodetect) = False Then
            Return 1
        End If

        ' Obtain track attributes
        Dim StreamInfo As New TStreamInfo
        _Decoder.GetStreamInfo(StreamInfo)

        ' Check the track length
        If StreamInfo.Length.hms.minute > 30 Then
            ' Tracks whose minute field exceeds 30 are refused before any file is created.
            Return 1
        End If

        ' Update track attributes
        _TrackName = IO.Path.GetFileNameWithoutExtension(TrackPathName)
        _PlaylistPathName = PlaylistPathName
        ' The raw file is named after the track without its extension and placed in the playlist
        ' folder. So "song.mp3" and "song.wav" map to the same file, and FileMode.Create
        ' overwrites it.
        _RawTrackPathName = _PlaylistPathName & IO.Path.DirectorySeparatorChar & _
                            _TrackName
        _TrackFormat = DecodeTrackFormat(_Decoder, TrackPathName)
        _TrackSampleRate = StreamInfo.SamplingRate
        _TrackLengthSamples = StreamInfo.Length.samples
        _TrackLengthHours = StreamInfo.Length.hms.hour
        _TrackLengthMinutes = StreamInfo.Length.hms.minute
        _TrackLengthSeconds = StreamInfo.Length.hms.second
        _TrackLengthMilliSeconds = StreamInfo.Length.hms.millisecond

        ' Create a new track file
        Dim BinaryWriter As IO.BinaryWriter
        Try
            BinaryWriter = New IO.BinaryWriter(IO.File.Open(_RawTrackPathName, _
                                               IO.FileMode.Create))
        Catch ex As Exception
            ' Returning 2 separates a failure to create the raw file from a decode or length
            ' failure, which return 1.
            Return 2
        End Try

        ' Write main attributes
        BinaryWriter.Write(_TrackMagic)
        ' This is the header layout: eight Int32 values, 32 bytes in all. The order must match the
        ' reads in OpenTrack, and GetTrackFormat expects the format right after the magic. The
        ' samples are appended later by ImportTrackBackgroundTask.
        BinaryWriter.Write(_TrackFormat)
        BinaryWriter.Write(_TrackSampleRate)
        BinaryWriter.Write(_TrackLengthSamples)
        BinaryWriter.Write(_TrackLengthHours)
        BinaryWriter.Write(_TrackLengthMinutes)
        BinaryWriter.Write(_TrackLengthSeconds)
        BinaryWriter.Write(_TrackLengthMilliSeconds)

        ' Close the track file
        BinaryWriter.Close()

        ' Resize the buffer containing samples
        ReDim _TrackSamples(_TrackLengthSamples - 1)

        ' Set decoding parameters
        _Decoder.SetWaveOutFile(vbNullString, TStreamFormat.sfRAW, False)

        ' Start background task
        _ImportTrackThread = New Threading.Thread(AddressOf ImportTrackBackgroundTask)
        ' ImportTrack returns before decoding ends. Callers learn of completion through
        ' ImportTrackCompleted, and the other public methods Join this thread before touching
        ' samples.
        _ImportTrackThread.Start()

        Return 0    ' Ok

    End Function


    Public Function OpenTrack(ByVal TrackPathName As String) As Integer Implements _Listen.OpenTrack

        ' Return if not initialized
        If _Seed = 0 Then Return 1

        ' Wait until complete import track is finished
        If _ImportTrackThread.IsAlive Then _ImportTrackThread.Join()

        ' Stop playback
        StopPlayback()

        ' Open selected track file
        Dim BinaryReader As IO.BinaryReader
        Try
            BinaryReader = New IO.BinaryReader(IO.File.Open(TrackPathName, _
                                               IO.FileMode.Open))
        Catch ex As Exception
            Return 1
        End Try

        ' Update track attributes
        _TrackName = IO.Path.GetFileNameWithoutExtension(TrackPathName)

        ' Check if the track file is a raw track file with a whole header
        If BinaryReader.BaseStream.Length < 32 OrElse BinaryReader.ReadInt32() <> _TrackMagic Then
            BinaryReader.Close()
            Return 1
        End If

        ' Read the track main attributes 
        _TrackFormat = BinaryReader.ReadInt32()
        _TrackSampleRate = BinaryReader.ReadInt32()
        _TrackLengthSamples = BinaryReader.ReadInt32()
        _TrackLengthHours = BinaryReader.ReadInt32()
        _TrackLengthMinutes = BinaryReader.ReadInt32()
        _TrackLengthSeconds = BinaryReader.ReadInt32()
        _TrackLengthMilliSeconds = BinaryReader.ReadInt32()

        ' Check if the track length fits in the track file
        Dim RemainingBytes As Long = BinaryReader.BaseStream.Length - BinaryReader.BaseStream.Position
        ' CLng keeps the byte count from overflowing Integer. For example, 600,000,000 samples is
        ' 2,400,000,000 bytes. A negative length or a header that claims more samples than the
        ' file holds returns 1.
        If _TrackLengthSamples < 0 OrElse CLng(_TrackLengthSamples) * 4 > RemainingBytes Then
            BinaryReader.Close()
            Return 1
        End If

        ' Read the track data
        Dim DataBuffer() As Byte = BinaryReader.ReadBytes(_TrackLengthSamples * 4)

        ' Close the track file
        BinaryReader.Close()

        ' Check if the track file is complete
        If DataBuffer.Length <> _TrackLengthSamples * 4 Then
            Return 1
        End If

        ' Read track samples into memory
        ReDim _TrackSamples(_TrackLengthSamples - 1)
        For i As Integer = 0 To _TrackLengthSamples - 1
            ' The bytes are read with BitConverter, matching how the import task wrote them, so
            ' the byte order is the platform's.
            _TrackSamples(i) = BitConverter.ToSingle(DataBuffer, 4 * i)
        Next

        Return 0    ' Ok

    End Function


    Public Function StartPlayback(ByVal StartPosition As Integer, _
                                  ByVal Length As Integer) As Integer Implements _Listen.StartPlayback

        ' Return if not initialized
        If _Seed = 0 Then Return 1

        ' Wait until complete import track is finished
        If _ImportTrackThread.IsAlive Then _ImportTrackThread.Join()

        ' Stop playback previously started
        StopPlayback()

        ' Time-limit playback 
        If StartPosition >= 0 And StartPosition + Length <= _TrackLengthSamples Then
            ' An out-of-range request keeps the previous start and length instead of failing.
            _PlaybackStartPosition = StartPosition
            _PlaybackLength = Length
        End If

        ' Start a new playback, running before its thread starts so a StopPlayback right after
        ' this stops it
        _PlaybackStatus = PLAYBACK_RUNNING
        _PlaybackThread = New Threading.Thread(AddressOf PlaybackBackgroundTask)
        _PlaybackThread.Start()

        Return 0    ' Ok

    End Function


    Public Function StopPlayback() As Integer Implements _Listen.StopPlayback

        ' Return if not initialized
        If _Seed = 0 Then Return 1

        ' If a playback was previously started then stop it
        If _PlaybackStatus <> PLAYBACK_STOPPED Then
            _PlaybackStatus = PLAYBACK_STOPPED
            _PlaybackThread.Join()
        End If

        Return 0    ' Ok

    End Function


    ''' <summary>
    ''' This reads only the stored format code from the header. It returns -1 before Init, or if
    ''' the file cannot be opened, is too short or lacks the magic.
    ''' </summary>
    Public Function GetTrackFormat(ByVal TrackPathName As String) As Integer Implements _Listen.GetTrackFormat

        ' Return if not initialized
        If _Seed = 0 Then Return -1

        ' Wait until complete import track is finished
        If _ImportTrackThread.IsAlive Then _ImportTrackThread.Join()

        ' Open selected track file
        Dim BinaryReader As IO.BinaryReader
        Try
            BinaryReader = New IO.BinaryReader(IO.File.Open(TrackPathName, _
                                               IO.FileMode.Open))
        Catch ex As Exception
            Return -1
        End Try

        ' Check if the track file is a raw track file
        If BinaryReader.BaseStream.Length < 8 OrElse BinaryReader.ReadInt32() <> _TrackMagic Then
            BinaryReader.Close()
            Return -1
        End If

        ' Read the track main attributes 
        Dim Format As Integer = BinaryReader.ReadInt32()

        ' Close the track file
        BinaryReader.Close()

        ' Return track format
        Return Format

    End Function


#End Region


#Region " Public Properties "

    Public ReadOnly Property TrackName() As String _
           Implements _Listen.TrackName
        Get
            Return _TrackName
        End Get
    End Property

    Public ReadOnly Property TrackFormat() As Integer _
           Implements _Listen.TrackFormat
        Get
            Return _TrackFormat
        End Get
    End Property

    Public ReadOnly Property TrackSampleRate() As Integer _
           Implements _Listen.TrackSampleRate
        Get
            Return _TrackSampleRate
        End Get
    End Property

    Public ReadOnly Property TrackLengthSamples() As Integer _
           Implements _Listen.TrackLengthSamples
        Get
            Return _TrackLengthSamples
        End Get
    End Property

    Public ReadOnly Property TrackLengthHours() As Integer _
           Implements _Listen.TrackLengthHours
        Get
            Return _TrackLengthHours
        End Get
    End Property

    Public ReadOnly Property TrackLengthMinutes() As Integer _
           Implements _Listen.TrackLengthMinutes
        Get
            Return _TrackLengthMinutes
        End Get
    End Property

    Public ReadOnly Property TrackLengthSeconds() As Integer _
           Implements _Listen.TrackLengthSeconds
        Get
            Return _TrackLengthSeconds
        End Get
    End Property

    Public ReadOnly Property TrackLengthMilliSeconds() As Integer _
           Implements _Listen.TrackLengthMilliSeconds
        Get
            Return _TrackLengthMilliSeconds
        End Get
    End Property

    Public ReadOnly Property TrackSamples() As Single() _
           Implements _Listen.TrackSamples
        Get
            Return _TrackSamples
        End Get
    End Property

    Public ReadOnly Property PlaybackMeterdB() As Double _
           Implements _Listen.PlaybackMeterdB
        Get
            Return _PlaybackMeterdB
        End Get
    End Property

    Public ReadOnly Property PlaybackPosition() As Integer _
           Implements _Listen.PlaybackPosition
        Get
            Return _PlaybackPosition
        End Get
    End Property

    Public Property PlaybackPauseEnable() As Boolean _
           Implements _Listen.PlaybackPauseEnable
        Get
            Return _PlaybackPauseEnable
        End Get
        Set(ByVal Value As Boolean)
            _PlaybackPauseEnable = Value
            ' Pause only switches between RUNNING and PAUSED. A flag set while stopped is stored,
            ' but the next playback still starts running.
            If _PlaybackPauseEnable = True And _PlaybackStatus = PLAYBACK_RUNNING Then
                _PlaybackStatus = PLAYBACK_PAUSED
            Else
                If _PlaybackPauseEnable = False And _PlaybackStatus = PLAYBACK_PAUSED Then
                    _PlaybackStatus = PLAYBACK_RUNNING
                End If
            End If
        End Set
    End Property

    Public Property PlaybackLoopEnable() As Boolean _
           Implements _Listen.PlaybackLoopEnable
        Get
            Return _PlaybackLoopEnable
        End Get
        Set(ByVal Value As Boolean)
            _PlaybackLoopEnable = Value
        End Set
    End Property

    Public Property PlaybackVolumedB() As Double _
           Implements _Listen.PlaybackVolumedB
        Get
            Return _PlaybackVolumedB
        End Get
        Set(ByVal Value As Double)
            _PlaybackVolumedB = Value
        End Set
    End Property

    Public Property PlaybackMute() As Boolean _
           Implements _Listen.PlaybackMute
        Get
            Return _PlaybackMute
        End Get
        Set(ByVal Value As Boolean)
            _PlaybackMute = Value
        End Set
    End Property

    Public Property AeqAutoLoadEnable() As Boolean _
           Implements _Listen.AeqAutoLoadEnable
        Get
            Return _AeqAutoLoadEnable
        End Get
        Set(ByVal Value As Boolean)
            _AeqAutoLoadEnable = Value
        End Set
    End Property

#End Region


#Region " Private Methods "

    Private Sub ImportTrackBackgroundTask()

        ' Notify that processing is started
        RaiseEvent StartProcessing()

        ' Decode the selected track
        _DecSamplesCounter = 0
        ' Both events are still raised when decoding cannot start, so listeners always see
        ' EndProcessing. The raw file then holds only the header.
        If _Decoder.StartPlayback() = False Then
            RaiseEvent EndProcessing()
            RaiseEvent ImportTrackCompleted()

            Exit Sub
        End If

        ' Wait until end of processing
        Dim Status As New TStreamStatus
        ' The loop polls every 10 ms until the decoder stops. During that time DecoderCallback
        ' fills _TrackSamples.
        Do
            _Decoder.GetStatus(Status)
            If Status.fPlay = False Then Exit Do
            Threading.Thread.Sleep(10)
        Loop

        ' Build buffer containing track data
        Dim DataBuffer(4 * _TrackLengthSamples - 1) As Byte
        Dim Temp() As Byte
        ' Each sample is written as a 4-byte Single. Samples the decoder never reached stay 0.0
        ' from the ReDim.
        For n As Integer = 0 To _TrackLengthSamples - 1
            Temp = BitConverter.GetBytes(_TrackSamples(n))
            DataBuffer(4 * n) = Temp(0)
            DataBuffer(4 * n + 1) = Temp(1)
            DataBuffer(4 * n + 2) = Temp(2)
            DataBuffer(4 * n + 3) = Temp(3)
        Next

        ' Open the track file for appending
        Dim fs As New IO.FileStream(_RawTrackPathName, _
                                    IO.FileMode.Append, _
                                    IO.FileAccess.Write, _
                                    IO.FileShare.None)

        ' Write the track samples
        fs.Write(DataBuffer, 0, DataBuffer.Length)

        ' Close the track file
        fs.Close()

        ' Notify that track has been imported
        RaiseEvent EndProcessing()
        ' These events are raised on the import thread, not the caller's thread.
        RaiseEvent ImportTrackCompleted()

    End Sub


    Private Sub PlaybackBackgroundTask()

        ' Each pass reads this many samples after a 20 ms sleep.
        Const PlaybackBufferLength As Integer = 1024

        ' Initialize playback buffer
        Dim PlaybackBuffer(PlaybackBufferLength - 1) As Single

        ' Every new playback begins at the range start.
        _PlaybackPosition = _PlaybackStartPosition

        Do

            ' Go to sleep
            Threading.Thread.Sleep(20)

            ' Check if stop playback is requested
            If _PlaybackStatus = PLAYBACK_STOPPED Then
                ' On stop, the position returns to the range start.
                _PlaybackPosition = _PlaybackStartPosition
                _PlaybackMeterdB = -100.0
                Exit Do
            End If

            ' Check if pause playback is requested
            If _PlaybackStatus = PLAYBACK_PAUSED Then
                _PlaybackMeterdB = -100.0
                ' While paused the position is held and the meter reads -100 dB.
                GoTo InnerLoopEnd
            End If

            ' Read playback buffer
            Dim PlaybackGain As Single = 10 ^ (_PlaybackVolumedB * 0.05)
            For n As Integer = 0 To PlaybackBufferLength - 1
                PlaybackBuffer(n) = _TrackSamples(_PlaybackPosition) * PlaybackGain
                ' The range is inclusive, ending at StartPosition + Length - 1, and then wraps to
                ' the start. With a length of 0, the first sample already wraps.
                If _PlaybackPosition < _PlaybackStartPosition + _PlaybackLength - 1 Then
                    _PlaybackPosition = _PlaybackPosition + 1
                Else
                    _PlaybackPosition = _PlaybackStartPosition
                    ' Without looping, the thread sets STOPPED itself before exiting, so a later
                    ' StopPlayback does not Join it.
                    If _PlaybackLoopEnable = False Then
                        _PlaybackStatus = PLAYBACK_STOPPED
                        _PlaybackMeterdB = -100.0
                        Exit Do
                    Else
                        If _AeqAutoLoadEnable = True Then
                            _PlaybackMeterdB = -100.0
                            ' This event is raised on the playback thread each time a looped range
                            ' wraps.
                            RaiseEvent AeqLoadRequest()
                        End If
                    End If
                End If
            Next

            ' Compute the peak meter
            If _PlaybackMute = True Then
                ' While muted, the meter falls 3 dB per pass down to -100 dB instead of reading
                ' the buffer.
                If _PlaybackMeterdB > -100.0 + 3.0 Then
                    _PlaybackMeterdB -= 3.0
                Else
                    _PlaybackMeterdB = -100.0
                End If
            Else
                Dim PeakValue As Single = 0.0
                For n As Integer = 0 To PlaybackBufferLength - 1
                    ' Squaring the samples lets 10 * Log10 give amplitude dB and makes negative
                    ' peaks count.
                    Dim Value As Single = PlaybackBuffer(n) * PlaybackBuffer(n)
                    If Value > PeakValue Then PeakValue = Value
                Next
                ' Adding 10^-10 keeps Log10 finite on silence, so a zero peak reads -100 dB. For
                ' example, a peak amplitude of 0.5 squares to 0.25, which gives about -6.02 dB.
                Dim ValuedB As Double = 10 * Math.Log10(PeakValue + 10 ^ (-100.0 * 0.1))
                ' The meter rises to a new peak at once. Otherwise it falls by at most 3 dB per
                ' pass, so it decays smoothly instead of dropping.
                If ValuedB > _PlaybackMeterdB Then
                    _PlaybackMeterdB = ValuedB
                Else
                    If _PlaybackMeterdB - ValuedB > 3.0 Then
                        _PlaybackMeterdB -= 3.0
                    Else
                        _PlaybackMeterdB = ValuedB
                    End If
                End If
            End If

InnerLoopEnd:
        Loop

    End Sub


    Private Function DecoderCallback(ByVal objptr As UInteger, _
                                     ByVal user_data As Integer, _
                                     ByVal msg As TCallbackMessage, _
                                     ByVal param1 As IntPtr, _
                                     ByVal param2 As UInteger) As Integer

        ' Imports samples from the decoder into internal buffer
        If msg = TCallbackMessage.MsgWaveBuffer Then

            ' Read decoding parameters
            Dim ptr As IntPtr = param1                              ' pointer to desired buffer
            ' The decoder delivers interleaved 16-bit stereo, so each frame takes 4 bytes and
            ' param2 counts bytes. For example, 4096 bytes gives 1024 frames and 2048 Short
            ' values.
            Dim NrSamples As Integer = param2 \ 4                     ' # of decoded samples

            ' Support de-interleaved format
            Dim DataBufferLR(2 * NrSamples - 1) As Short
            ' The copy happens before the overflow check. A block that would run past the end of
            ' _TrackSamples is dropped whole, and the counter does not advance.
            Runtime.InteropServices.Marshal.Copy(ptr, DataBufferLR, 0, 2 * NrSamples)

            ' Check if the track buffer is too small
            If _DecSamplesCounter + NrSamples > _TrackLengthSamples Then

                ' Exit imediately and don't process the current block of data
                GoTo FunctionEnd

            End If

            For n As Integer = 0 To NrSamples - 1
                ' Left and right are averaged and scaled to about -1.0 to +1.0. For example, L = R
                ' = 16384 gives (32768) * 0.5 / 32768 = 0.5. CDbl keeps the sum from overflowing
                ' Short.
                _TrackSamples(_DecSamplesCounter + n) = CSng((CDbl(DataBufferLR(2 * n)) + _
                DataBufferLR(2 * n + 1)) * (0.5 / 32768.0))
            Next n

            ' Update the decoded samples counter
            _DecSamplesCounter += NrSamples

        End If

FunctionEnd:

        Return 0

    End Function

    ''' <summary>
    ''' This maps the decoder's format to the stored codes 0 to 5, with -1 for an unlisted format.
    ''' </summary>
    Private Function DecodeTrackFormat(ByVal Decoder As sDEC, ByVal TrackFile As String)
        Select Case Decoder.GetFileFormat(TrackFile)
            Case TStreamFormat.sfWav, TStreamFormat.sfPCM
                Return 0
            Case TStreamFormat.sfMp3
                Return 1
            Case TStreamFormat.sfFLAC, TStreamFormat.sfFLACOgg
                Return 2
            Case TStreamFormat.sfAacADTS
                Return 3
            Case TStreamFormat.sfAC3
                Return 4
            Case TStreamFormat.sfOgg
                Return 5
            Case Else
                Return -1
        End Select
    End Function

#End Region

End Class
