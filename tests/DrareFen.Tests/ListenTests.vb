Imports Xunit

''' <summary>
''' Tests Listen end to end: a generated WAV tone is imported into a raw track file, read back,
''' played with metering, and bad seeds and non-audio files are refused. MakeWav writes the input
''' file and returns the float samples a reader should get back. Import blocks on
''' ImportTrackCompleted because the track is only ready once that event fires. Each test works in
''' its own folder from TempDir, which also receives the raw files.
''' </summary>
Public Class ListenTests

    ' A 16-bit stereo PCM WAV of a sine, left and right at the same level.
    Private Shared Function MakeWav(ByVal Path As String, ByVal Rate As Integer, ByVal Frames As Integer) As Single()
        Dim Expected(Frames - 1) As Single
        Using W As New IO.BinaryWriter(IO.File.Create(Path))
            ' The RIFF size is 36 plus the data bytes: "WAVE" (4), the fmt chunk (8 + 16) and the
            ' data header (8). Each frame is 4 bytes, so 10000 frames give 40036.
            W.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : W.Write(36 + Frames * 4) : W.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk holds PCM format 1, 2 channels, byte rate Rate * 4, block align 4 and
            ' 16 bits per sample.
            W.Write(16) : W.Write(CShort(1)) : W.Write(CShort(2)) : W.Write(Rate) : W.Write(Rate * 4) : W.Write(CShort(4)) : W.Write(CShort(16))
            W.Write(Text.Encoding.ASCII.GetBytes("data")) : W.Write(Frames * 4)
            For n As Integer = 0 To Frames - 1
                ' 16384 is half of 16-bit full scale, so the tone peaks near -6 dBFS.
                Dim S As Short = CShort(Math.Round(16384 * Math.Sin(2 * Math.PI * 440 * n / Rate)))
                W.Write(S) : W.Write(S)
                ' Both channels are equal, so one Single per frame (the sample over 32768) is what
                ' the raw track is expected to hold.
                Expected(n) = S / 32768.0F
            Next
        End Using
        Return Expected
    End Function

    Private Shared Function Import(ByVal Player As Listen, ByVal Track As String, ByVal Playlist As String) As Integer
        Dim Completed As New Threading.ManualResetEventSlim(False)
        AddHandler Player.ImportTrackCompleted, Sub() Completed.Set()
        Dim Result As Integer = Player.ImportTrack(Track, Playlist)
        ' The completion event is awaited only when the import was accepted; a refused import
        ' returns at once.
        If Result = 0 Then Assert.True(Completed.Wait(30000))
        Return Result
    End Function

    Private Shared Function TempDir() As String
        Dim Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "drarefen-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    <Fact>
    Public Sub ImportTrackWritesEverySampleAndOpenTrackReadsThemBack()
        Dim Dir As String = TempDir()
        Dim Expected() As Single = MakeWav(IO.Path.Combine(Dir, "tone.wav"), 44100, 10000)
        Dim Player As New Listen
        Assert.Equal(0, Player.Init(Seed.Value))
        Assert.Equal(0, Import(Player, IO.Path.Combine(Dir, "tone.wav"), Dir))
        Assert.Equal(44100, Player.TrackSampleRate)
        Assert.Equal(10000, Player.TrackLengthSamples)
        ' 10000 / 44100 s is 226.76 ms, which reports as 226.
        Assert.Equal(226, Player.TrackLengthMilliSeconds)

        Dim Raw As String = IO.Path.Combine(Dir, "tone")
        Assert.Equal(0, Player.GetTrackFormat(Raw))
        ' GetTrackFormat waits for an import that is still running (here held in its
        ' StartProcessing handler): the raw file is then whole.
        Dim Started As New Threading.ManualResetEventSlim(False)
        AddHandler Player.StartProcessing, Sub()
                                               Started.Set()
                                               ' The handler holds the import open, so the later
                                               ' GetTrackFormat call overlaps a running import.
                                               Threading.Thread.Sleep(200)
                                           End Sub
        Assert.Equal(0, Player.ImportTrack(IO.Path.Combine(Dir, "tone.wav"), Dir))
        Assert.True(Started.Wait(30000))
        Threading.Thread.Sleep(20)
        Assert.Equal(0, Player.GetTrackFormat(Raw))
        ' A 32-byte header plus 4 bytes per sample gives 40032 bytes.
        Assert.Equal(32 + 4 * 10000, New IO.FileInfo(Raw).Length)
        Dim Reader As New Listen
        Reader.Init(Seed.Value)
        Assert.Equal(0, Reader.OpenTrack(Raw))
        Assert.Equal("tone", Reader.TrackName)
        Assert.Equal(10000, Reader.TrackLengthSamples)
        Assert.Equal(Expected, Reader.TrackSamples)
    End Sub

    <Fact>
    Public Sub PlaybackAdvancesMetersAndStops()
        Dim Dir As String = TempDir()
        MakeWav(IO.Path.Combine(Dir, "tone.wav"), 48000, 48000)
        Dim Player As New Listen
        Player.Init(Seed.Value)
        Import(Player, IO.Path.Combine(Dir, "tone.wav"), Dir)
        Player.PlaybackVolumedB = -6
        Assert.Equal(0, Player.StartPlayback(1000, 40000))
        Threading.Thread.Sleep(300)
        ' After 300 ms the position has moved past the start but has not reached the end.
        Assert.InRange(Player.PlaybackPosition, 1001, 40999)
        ' A half-scale sine 6 dB down peaks near -12 dB.
        Assert.InRange(Player.PlaybackMeterdB, -13.0, -11.0)
        Player.PlaybackPauseEnable = True
        Assert.Equal(0, Player.StopPlayback())
        ' With pause enabled, stopping returns the position to the start of the range and sets the
        ' meter to its -100 dB floor.
        Assert.Equal(1000, Player.PlaybackPosition)
        Assert.Equal(-100.0, Player.PlaybackMeterdB)
    End Sub

    <Fact>
    Public Sub WrongSeedAndFilesThatAreNotRawTracksAreRefused()
        Dim Dir As String = TempDir()
        Dim Refused As New Listen
        Assert.Equal(1, Refused.Init(Seed.Value + 1))
        Assert.Equal(1, Refused.ImportTrack(IO.Path.Combine(Dir, "none.wav"), Dir))

        Dim Player As New Listen
        Player.Init(Seed.Value)
        Dim Text As String = IO.Path.Combine(Dir, "notes.txt")
        IO.File.WriteAllText(Text, "not audio at all")
        Assert.Equal(1, Player.ImportTrack(Text, Dir))
        Assert.Equal(1, Player.OpenTrack(Text))
        ' GetTrackFormat reports refusal as -1, while ImportTrack and OpenTrack return 1.
        Assert.Equal(-1, Player.GetTrackFormat(Text))
        Assert.Equal(1, Player.OpenTrack(IO.Path.Combine(Dir, "missing")))
    End Sub

End Class
