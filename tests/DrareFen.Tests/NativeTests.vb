Imports Xunit

' The native rules the AEQ, PSD and Generator jobs rest on, called as the library's own mDSP does.
Public Class NativeTests

    <Fact>
    Public Sub RealFftRoundTripsAndAUnitImpulseReadsZerodB()
        Const N As Integer = 256
        Dim Rnd As New Random(1)
        Dim X(N - 1) As Double, Fd(2 * N - 1) As Double, T(2 * N - 1) As Double, Back(N - 1) As Double
        For i As Integer = 0 To N - 1
            X(i) = Rnd.NextDouble() - 0.5
        Next
        mDSP.rFFT(X, N, Fd, N, True)
        mDSP.rIFFT(Fd, T, Back, N)
        For i As Integer = 0 To N - 1
            Assert.Equal(X(i), Back(i), 9)
        Next

        Dim Impulse(N - 1) As Double, MagndB(N \ 2) As Double
        Impulse(0) = 1
        mDSP.rFFT(Impulse, N, Fd, N, True)
        mDSP.fdMagndB(Fd, MagndB, N \ 2 + 1)
        Assert.All(MagndB, Sub(v) Assert.Equal(0.0, v, 9))
    End Sub

    <Fact>
    Public Sub SmoothingKeepsAFlatCurveFlatCoversEveryBinAndMayRunInPlace()
        Const N As Integer = 4096
        Dim Flat(N \ 2) As Double, Y(N \ 2) As Double
        For k As Integer = 0 To N \ 2
            Flat(k) = 2
        Next
        mDSP.fdFastHannSmoothing(Flat, Y, 1 / 3, True, 0, 0, 48000, N)
        Assert.All(Y, Sub(v) Assert.Equal(2.0, v, 9))
        Array.Clear(Y)
        mDSP.fdFastRectSmoothing(Flat, Y, 0.5, True, 0, 0, 48000, N)
        Assert.All(Y, Sub(v) Assert.Equal(2.0, v, 9))

        ' A step smoothed in place gives what it gives into a fresh array.
        Dim Stepped(N \ 2) As Double, Expected(N \ 2) As Double
        For k As Integer = 0 To N \ 2
            Stepped(k) = If(k < 200, 1.0, 3.0)
        Next
        mDSP.fdFastHannSmoothing(Stepped, Expected, 1, True, 0, 0, 48000, N)
        mDSP.fdFastHannSmoothing(Stepped, Stepped, 1, True, 0, 0, 48000, N)
        Assert.Equal(Expected, Stepped)
        Assert.InRange(Stepped(200), 1.5, 2.5)
    End Sub

    <Fact>
    Public Sub TukeyWindowTapersEachSideAroundThePeak()
        Dim W(20) As Double
        For i As Integer = 0 To 20
            W(i) = 1
        Next
        mDSP.TukeyWin(W, 10, 10, 0.4)
        Assert.Equal(0.0, W(0), 12)
        Assert.Equal(0.5, W(2), 12)
        Assert.Equal(1.0, W(4), 12)
        Assert.Equal(1.0, W(10), 12)
        For i As Integer = 0 To 20
            Assert.Equal(W(i), W(20 - i), 12)
        Next
    End Sub

    <Fact>
    Public Sub FirCutPlacesTheResponseAtItsLatencyAndKeepsItsMagnitude()
        Const N As Integer = 8192, Taps As Integer = 1024
        ' A zero-phase 6 dB shelf spreads on both sides of time zero: a user latency of 2 ms (mode
        ' 0) or the one that keeps the most energy (mode 1) must keep its precursor.
        Dim MagndB(N \ 2) As Double, Phase(N \ 2) As Double
        For Mode As Integer = 0 To 1
            For k As Integer = 0 To N \ 2
                MagndB(k) = 6 / (1 + (k * 48000.0 / N / 1000) ^ 2)
                Phase(k) = 0
            Next
            Dim Coef(Taps - 1) As Double
            Dim Latency As Integer = mDSP.fdAeqFirCut(MagndB, Phase, Coef, MagndB, Phase, Taps, Mode, 2, N)
            If Mode = 0 Then Assert.Equal(96, Latency) Else Assert.InRange(Latency, 1, Taps \ 2)
            Dim Peak As Integer = Array.IndexOf(Coef, Coef.Max())
            Assert.Equal(Latency, Peak)
            ' The returned response, latency removed, is the shelf again: 6 dB low, 0 dB high.
            Assert.Equal(6.0, MagndB(1), 0)
            Assert.Equal(0.0, MagndB(N \ 4), 0)
        Next
    End Sub

End Class
