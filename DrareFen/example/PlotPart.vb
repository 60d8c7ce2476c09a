' sRES and Plot: resample the imported track to 48000 Hz, then screen points of the track and of
' a curve on a log frequency axis.
Module PlotPart

    Sub Run(ByVal Samples() As Single, ByVal SampleRate As Integer)
        Dim Resampled() As Single = sRES.Resample(Samples, SampleRate, 48000)
        Console.WriteLine("Resample {0} Hz -> 48000 Hz: {1} -> {2} samples", SampleRate, Samples.Length, Resampled.Length)

        Dim Plotter As New Plot
        ' 100 ms of the track across 800 pixels, +-1 spanning 200 pixels around row 150.
        Dim Points() As _Plot.POINT_TYPE = Plotter.ComputeTrackPlotXY(1000.0F / 48000, 8.0F, 0, 0, 800, Resampled, 100, 150, 0)
        Console.WriteLine("track plot: {0} points, first {1}, last {2}", Points.Length, Text(Points(0)), Text(Points(Points.Length - 1)))

        ' A 12 dB/decade slope from 20 Hz to 20 kHz, 200 pixels a decade.
        Dim Freq(299) As Double, Level(299) As Double
        For i As Integer = 0 To 299
            Freq(i) = 20 * 10 ^ (i / 100)
            Level(i) = 12 * Math.Log10(Freq(i) / 20)
        Next
        Points = Plotter.ComputePlotXY(0, 1, Freq, 200, 20, 0, 600, Level, 5, 300, 0)
        Console.WriteLine("curve plot: {0} points, first {1}, last {2}", Points.Length, Text(Points(0)), Text(Points(Points.Length - 1)))
    End Sub

    Private Function Text(ByVal P As _Plot.POINT_TYPE) As String
        Return String.Format("({0},{1})", P.X, P.Y)
    End Function

End Module
