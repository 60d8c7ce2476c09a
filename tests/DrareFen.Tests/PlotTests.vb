Imports Xunit

Public Class PlotTests

    <Fact>
    Public Sub ResampleKeepsTheFrequencyOfASine()
        Dim Inp(4409) As Single
        For n As Integer = 0 To Inp.Length - 1
            Inp(n) = CSng(0.5 * Math.Sin(2 * Math.PI * 1000 * n / 44100))
        Next
        Dim Out() As Single = sRES.Resample(Inp, 44100, 48000)
        Assert.Equal(CInt(Math.Floor(4409 * 48000.0 / 44100)), Out.Length)
        ' Sign changes over 3800 samples at 48000 Hz: 2 * 1000 Hz * 79.2 ms = 158.
        Dim Crossings As Integer = 0
        For n As Integer = 501 To 4300
            If Math.Sign(Out(n)) <> Math.Sign(Out(n - 1)) Then Crossings += 1
        Next
        Assert.InRange(Crossings, 156, 160)
        Assert.InRange(Out.Skip(500).Take(3800).Max(), 0.45F, 0.55F)
        Assert.Same(Inp, sRES.Resample(Inp, 48000, 48000))
    End Sub

    <Fact>
    Public Sub TrackPointsStayInsideTheColumnsAndFollowTheSamples()
        Dim Plotter As New Plot
        ' One sample a millisecond and one pixel a millisecond: one point a column.
        Dim Y(49) As Single
        For i As Integer = 0 To 49
            Y(i) = CSng(i Mod 5) / 4
        Next
        Dim Points() As _Plot.POINT_TYPE = Plotter.ComputeTrackPlotXY(1, 1, 0, 0, 40, Y, 40, 100, 0)
        Assert.InRange(Points.Length, 40, 2 * (40 + 4))
        For i As Integer = 0 To Points.Length - 1
            Assert.InRange(Points(i).X, -2, 41)
            If i > 0 Then Assert.True(Points(i).X >= Points(i - 1).X)
        Next
        Dim At10 As _Plot.POINT_TYPE = Points.First(Function(P) P.X = 10)
        Assert.Equal(100, At10.Y)
        Assert.Equal(100 - 30, Points.First(Function(P) P.X = 13).Y)

        ' Many samples a column: at most two points (their minimum and maximum) each.
        Dim Dense(47999) As Single
        For i As Integer = 0 To Dense.Length - 1
            Dense(i) = CSng(Math.Sin(2 * Math.PI * 50 * i / 48000))
        Next
        Points = Plotter.ComputeTrackPlotXY(1000.0F / 48000, 0.1F, 0, 0, 100, Dense, 100, 150, 0)
        Assert.InRange(Points.Length, 100, 2 * (100 + 4))
        Assert.Equal(50, Points.Min(Function(P) P.Y))
        Assert.Equal(250, Points.Max(Function(P) P.Y))

        ' No data gives the single (-1, -1) marker.
        Dim Empty(-1) As Single
        Points = Plotter.ComputeTrackPlotXY(1, 1, 0, 0, 40, Empty, 1, 0, 0)
        Assert.Equal({-1, -1}, {Points.Single().X, Points.Single().Y})
    End Sub

    <Fact>
    Public Sub CurvePointsOnLinearAndLogAxes()
        Dim Plotter As New Plot
        Dim F(900) As Double, L(900) As Double
        For i As Integer = 0 To 900
            F(i) = 10 + i
            L(i) = 1
        Next
        ' Log axis, 100 pixels a decade from 10 Hz: 910 Hz, the last, falls on column 196.
        Dim Points() As _Plot.POINT_TYPE = Plotter.ComputePlotXY(0, 1, F, 100, 10, 0, 200, L, 10, 50, 0)
        Assert.InRange(Points.Length, 2, 2 * (200 + 4))
        Assert.Equal(0, Points.First().X)
        Assert.Equal(196, Points.Last().X)
        Assert.True(Points.All(Function(P) P.Y = 40))
        ' Linear axis, 1 pixel a Hz from 10 Hz: 10..210 Hz are drawn, the rest is cut.
        Points = Plotter.ComputePlotXY(0, 0, F, 1, 10, 0, 200, L, 10, 50, 0)
        Assert.Equal(0, Points.First().X)
        Assert.InRange(Points.Last().X, 200, 201)
    End Sub

End Class
