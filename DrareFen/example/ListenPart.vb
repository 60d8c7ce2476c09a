' Listen: import a track into a raw track file, open it again and play a part of it.
Module ListenPart

    Function Run(ByVal Seed As Integer, ByVal Track As String, ByVal Playlist As String) As Listen
        Dim Player As New Listen
        If Player.Init(Seed) <> 0 Then
            Console.WriteLine("Listen.Init refused the seed")
            Return Nothing
        End If
        ' A ManualResetEventSlim stays set once set, so the later Wait returns even if completion
        ' came first.
        Dim Completed As New Threading.ManualResetEventSlim(False)
        ' The handler is attached before ImportTrack, so a completion raised during that call is
        ' not missed.
        AddHandler Player.ImportTrackCompleted, Sub() Completed.Set()
        ' CreateDirectory does nothing when the folder already exists.
        IO.Directory.CreateDirectory(Playlist)
        Dim Result As Integer = Player.ImportTrack(Track, Playlist)
        Console.WriteLine("ImportTrack({0}) = {1}", Track, Result)
        If Result <> 0 Then
            Console.WriteLine("Listen refused the track {0}", Track)
            Return Nothing
        End If
        ' A timeout returns Nothing, which Main treats as failure and exits with 1.
        If Not Completed.Wait(60000) Then Return Nothing
        Console.WriteLine("track {0}: format {1}, {2} Hz, {3} samples, {4}:{5:00}:{6:00}.{7:000}",
                          Player.TrackName, Player.TrackFormat, Player.TrackSampleRate, Player.TrackLengthSamples,
                          Player.TrackLengthHours, Player.TrackLengthMinutes, Player.TrackLengthSeconds, Player.TrackLengthMilliSeconds)
        ' The raw track is opened from the playlist folder under the imported TrackName.
        Dim Raw As String = IO.Path.Combine(Playlist, Player.TrackName)
        Console.WriteLine("OpenTrack = {0}, GetTrackFormat = {1}", Player.OpenTrack(Raw), Player.GetTrackFormat(Raw))
        Dim Samples() As Single = Player.TrackSamples
        ' Skip and Take give fewer than four values, or none, on a short track, without throwing.
        Console.WriteLine("samples 1000..1003: {0}", String.Join(" ", Samples.Skip(1000).Take(4)))
        Player.PlaybackVolumedB = -6
        Player.StartPlayback(0, Samples.Length)
        Threading.Thread.Sleep(200)
        Console.WriteLine("playing: position {0}, meter {1:F1} dB", Player.PlaybackPosition, Player.PlaybackMeterdB)
        Player.StopPlayback()
        ' The player is returned still open, since Main then reads TrackSamples and
        ' TrackSampleRate from it.
        Return Player
    End Function

End Module
