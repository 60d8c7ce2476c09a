' Does the host program's part: starts each part of DrareFen and prints what its jobs return.
' Usage: DrareFen.Example SEED TRACK PLAYLIST_FOLDER [IR_FILE]
Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 3 Then
            Console.WriteLine("usage: DrareFen.Example SEED TRACK PLAYLIST_FOLDER [IR_FILE]")
            Return 2
        End If
        Dim Seed As Integer = CInt(Args(0))
        Dim Player As Listen = ListenPart.Run(Seed, Args(1), Args(2))
        If Player Is Nothing Then Return 1
        PlotPart.Run(Player.TrackSamples, Player.TrackSampleRate)
        AudioPart.Run(Seed)
        If Args.Length > 3 Then AeqPart.Run(Args(3))
        Return 0
    End Function

End Module
