Imports Xunit

Public Class AeqTests

    Private Const F0 As Double = 500

    ' 48 kHz: the direct sound at 5 ms and a resonance at F0 decaying with 3 ms, which peaks
    ' at |1 + 0.0207 / 2 / (1 - exp(-1 / 144))| = +7.94 dB and leaves 0 dB far from F0.
    Private Shared Function MakeIr(Optional ByVal Length As Integer = 4800) As Double()
        Dim Ir(Length - 1) As Double
        Ir(240) = 1
        For n As Integer = 0 To Length - 241
            Ir(240 + n) += 0.0207 * Math.Exp(-n / 144.0) * Math.Cos(2 * Math.PI * F0 * n / 48000)
        Next
        Return Ir
    End Function

    ' The host's way: Init, ConvertMeasure, ImportMeasure, then wait for DataAvailable.
    Private Shared Function Import(ByVal Eq As AEQ, ByVal P As AeqParams) As Threading.AutoResetEvent
        Dim Done As New Threading.AutoResetEvent(False)
        AddHandler Eq.DataAvailable, Sub() Done.Set()
        Dim Freq() As Double = Nothing, MagndB() As Double = Nothing, PhaseDeg() As Double = Nothing
        Eq.Init(P)
        Eq.ConvertMeasure(MakeIr(), Freq, MagndB, PhaseDeg, 48000)
        Eq.ImportMeasure(Freq, MagndB, PhaseDeg)
        Assert.True(Done.WaitOne(30000))
        Return Done
    End Function

    Private Shared Function Nearest(ByVal F() As Double, ByVal Hz As Double) As Integer
        Return Enumerable.Range(0, F.Length).OrderBy(Function(k) Math.Abs(F(k) - Hz)).First()
    End Function

    ' Max - min of a curve (dB) over the magnitude correction range the engine chose.
    Private Shared Function Spread(ByVal Eq As AEQ, ByVal F() As Double, ByVal Curve() As Double) As Double
        Dim Lo As Double = Eq.AeqMagnCorr.AutoFreqL, Hi As Double = Eq.AeqMagnCorr.AutoFreqH
        Dim V = Enumerable.Range(0, F.Length).Where(Function(k) F(k) >= Lo AndAlso F(k) <= Hi).Select(Function(k) Curve(k)).ToArray()
        Return V.Max() - V.Min()
    End Function

    ' The corrected response must be less than half as uneven as the measured one.
    Private Shared Sub AssertFlattened(ByVal Eq As AEQ)
        Dim Measured As Double = Spread(Eq, Eq.IrCutFreq, Eq.IrCutMagndB)
        Assert.InRange(Measured, 7.0, 9.0)
        Assert.InRange(Spread(Eq, Eq.IrCutExtFreq, Eq.XIrCutAeqMagndB), 0, Measured / 2)
    End Sub

    <Fact>
    Public Sub ConvertMeasureAlignsThePeakAndShowsTheResonance()
        ' 70000 samples: FFT length 131072, so t * Fs exceeds the Integer range.
        Dim Freq() As Double = Nothing, MagndB() As Double = Nothing, PhaseDeg() As Double = Nothing
        Dim Eq As New AEQ
        Try
            Assert.Equal(0, Eq.ConvertMeasure(MakeIr(70000), Freq, MagndB, PhaseDeg, 48000))
        Finally
            Eq.Close()
        End Try
        Assert.Equal({65537, 65537, 65537}, {Freq.Length, MagndB.Length, PhaseDeg.Length})
        Assert.Equal(24000.0, Freq(65536))
        Dim K As Integer = Array.IndexOf(MagndB, MagndB.Max())
        Assert.InRange(Freq(K), F0 - 2, F0 + 2)
        Assert.InRange(MagndB(K), 7.8, 8.1)
        ' At 10.1 kHz the 5 ms delay alone would turn the phase by 180 degrees: it is removed.
        K = Nearest(Freq, 10100)
        Assert.InRange(MagndB(K), -0.2, 0.2)
        Assert.InRange(PhaseDeg(K), -3.0, 3.0)
    End Sub

    ' VerifyMeasure with the default settings and the given magnitude smoothing bands: its 12 outputs.
    Private Shared Function Verify(ByVal FreqL() As Double, ByVal FreqH() As Double, ByVal Oct() As Double) As Double()()
        Dim P As New AeqParams, R(11)() As Double
        P.MagnSmoothing.SetFreqL(FreqL) : P.MagnSmoothing.SetFreqH(FreqH) : P.MagnSmoothing.SetOctFactor(Oct)
        Dim Eq As New AEQ
        Try
            Assert.Equal(0, Eq.VerifyMeasure(MakeIr(), AEQ.AEQ_MODE_ROOM, P.IrCutWin, P.MagnSmoothing, P.PhaseSmoothing,
                                             R(0), R(1), R(2), R(3), R(4), R(5), R(6), R(7), R(8), R(9), R(10), R(11), 48000))
        Finally
            Eq.Close()
        End Try
        Return R
    End Function

    <Fact>
    Public Sub VerifyMeasureCutsAroundThePeakAndSmoothsBandByBand()
        ' Two bands, the second applied in place on the first's result: a first band too narrow
        ' to change any bin, then 1 octave over 200-2000 Hz.
        Dim R()() As Double = Verify({0, 200}, {24000, 2000}, {0.000001, 1})
        Dim Cut() As Double = R(0), F() As Double = R(2), M() As Double = R(4), SM() As Double = R(8)
        ' Room auto window: 10 ms before the peak, 50 ms after; the peak itself is untapered.
        Assert.Equal(480 + 2400 + 1, Cut.Length)
        Assert.Equal(1.0207, Cut(480), 1.0E-9)
        Assert.Equal(20 * Math.Log10(1.0207), R(1)(480), 1.0E-6)
        Assert.All(R.Skip(2), Sub(C) Assert.Equal(4097, C.Length))
        Dim K As Integer = Nearest(F, F0)
        Assert.InRange(M(K), 7.5, 8.1)
        Assert.InRange(SM(K), 1.0, M(K) - 2)
        Assert.Equal(M(Nearest(F, 10000)), SM(Nearest(F, 10000)), 1.0E-9)
        Dim Alone() As Double = Verify({200}, {2000}, {1})(8)
        Assert.All(Enumerable.Range(0, F.Length), Sub(i) Assert.Equal(Alone(i), SM(i), 1.0E-9))
    End Sub

    <Fact>
    Public Sub DefaultParamsGiveFirTapsThatFlattenTheResponse()
        Dim Eq As New AEQ
        Try
            Import(Eq, New AeqParams)
            Assert.Equal(0, Eq.IrLatency)
            Assert.Equal(512, Eq.AeqFirCoef.Length)
            Assert.Equal(512, Eq.AeqTime.Length)
            Assert.InRange(Eq.AeqFirLatency, 0, 511)
            Assert.Equal(Eq.AeqFirLatency * 1000 / 48000.0, Eq.AeqFirLatencyMs, 1.0E-9)
            Dim Ext As Integer = Eq.IrCutExtFreq.Length
            Assert.Equal(5051, Ext)
            Assert.All({Eq.TargetMagndB, Eq.AeqMagndB, Eq.AeqMagnCorrPerc, Eq.XIrCutAeqMagndB}, Sub(C) Assert.Equal(Ext, C.Length))
            Assert.All(Eq.TargetMagndB, Sub(V) Assert.Equal(0.0, V))
            AssertFlattened(Eq)
            ' The corrected impulse peaks at the filter's latency on the cut's time axis.
            Dim X() As Double = Eq.XIrCutAeq.Select(Function(V) Math.Abs(V)).ToArray()
            Assert.InRange(Eq.XIrCutAeqTime(Array.IndexOf(X, X.Max())) * 48000 - Eq.AeqFirLatency, -2.0, 2.0)
        Finally
            Eq.Close()
        End Try
    End Sub

    <Fact>
    Public Sub IirAndFirIirGiveTheirBellsAndFlattenTheResponse()
        Dim Eq As New AEQ
        Try
            Dim Done As Threading.AutoResetEvent = Import(Eq, New AeqParams)
            Eq.AeqType = AEQ.AEQ_TYPE_IIR
            Assert.True(Done.WaitOne(30000))
            Assert.Equal(3960, Eq.AeqTime.Length)
            Assert.Equal(10, Eq.AeqIirFreq.Length)
            ' A cut (gain index below 30) sits on the resonance.
            Assert.Contains(Enumerable.Range(0, 10), Function(k) Math.Abs(Eq.AeqIirFreq(k) - F0) < 50 AndAlso Eq.AeqIirGain(k) < 30)
            AssertFlattened(Eq)

            Eq.AeqType = AEQ.AEQ_TYPE_FIRIIR
            Assert.True(Done.WaitOne(30000))
            Assert.Equal(3960, Eq.AeqTime.Length)
            Assert.Equal(512, Eq.AeqFirCoef.Length)
            ' With 512 taps the bells stay at or below 512000 / 512 Hz.
            Assert.All(Eq.AeqIirFreq, Sub(Hz) Assert.InRange(Hz, 1, 1000))
            Assert.Contains(Eq.AeqIirGain, Function(G) G < 30)
            AssertFlattened(Eq)
        Finally
            Eq.Close()
        End Try
    End Sub

    ' A +3 dB target at 4 kHz asks for a boost there as well as the cut on the resonance: the
    ' first bell goes to the candidate that scores higher, the larger cut.
    <Fact>
    Public Sub IirPlacesTheBetterScoringCandidateFirst()
        Dim P As New AeqParams With {.AeqType = AEQ.AEQ_TYPE_IIR}
        P.Target.AddPeq(New PeqParams With {.Freq = 4000, .Gain = 3, .Q = 2})
        Dim Eq As New AEQ
        Try
            Import(Eq, P)
            Assert.InRange(Eq.AeqIirFreq(0), F0 - 50, F0 + 50)
            Assert.InRange(Eq.AeqIirGain(0), 0, 29)
            Assert.Contains(Enumerable.Range(1, 9), Function(k) Math.Abs(Eq.AeqIirFreq(k) - 4000) < 500 AndAlso Eq.AeqIirGain(k) > 30)
        Finally
            Eq.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TargetAndPostEqBellsAddTheirGainAtTheirFrequency()
        Dim Eq As New AEQ
        Try
            Dim Done As Threading.AutoResetEvent = Import(Eq, New AeqParams)
            Dim F() As Double = Eq.IrCutExtFreq
            Dim K4 As Integer = Nearest(F, 4000), K8 As Integer = Nearest(F, 8000)
            Dim Before As Double = Eq.AeqMagndB(K4)
            Dim T As New AeqTargetParams
            T.AddPeq(New PeqParams With {.Freq = 4000, .Gain = 6, .Q = 2})
            Eq.SetTarget(T)
            Assert.True(Done.WaitOne(30000))
            Assert.Equal(6.0, Eq.TargetMagndB(K4), 0.01)
            Assert.Equal(0.0, Eq.TargetMagndB(Nearest(F, 100)), 0.01)
            Assert.False(T.Peq(0).IsChanged)
            ' The correction follows the target: about 6 dB more at 4 kHz.
            Assert.InRange(Eq.AeqMagndB(K4) - Before, 5.0, 7.0)

            Dim E As New PostEqParams
            E.AddPeq(New PeqParams With {.Freq = 8000, .Gain = -4, .Q = 2})
            Eq.SetPostEq(E)
            Assert.True(Done.WaitOne(30000))
            Assert.Equal(-4.0, Eq.PostEqMagndB(K8), 0.01)
            Assert.Equal(Eq.TargetMagndB(K8) + Eq.PostEqMagndB(K8), Eq.TargetPostEqMagndB(K8), 1.0E-9)

            ' A new target, new post-EQ bells and a new type staged together (here while the
            ' worker raises DataAvailable) are all applied: IIR drops FIR's 300 Hz floor.
            T.Peq(0).Gain = 3 : T.Peq(0).IsChanged = True
            E.Peq(0).Gain = -2 : E.Peq(0).IsChanged = True
            Dim Pass As Integer = 0
            AddHandler Eq.DataAvailable, Sub()
                                             Pass += 1
                                             If Pass = 1 Then Eq.SetTarget(T) : Eq.SetPostEq(E) : Eq.AeqType = AEQ.AEQ_TYPE_IIR
                                         End Sub
            Assert.Equal(300.0, Eq.AeqMagnCorr.AutoFreqL)
            Eq.AeqMaxBoostdB += 1
            Assert.True(Threading.SpinWait.SpinUntil(Function() Pass = 2, 30000))
            Assert.Equal(3.0, Eq.TargetMagndB(K4), 0.01)
            Assert.Equal(-2.0, Eq.PostEqMagndB(K8), 0.01)
            Assert.InRange(Eq.AeqMagnCorr.AutoFreqL, 1, 299)
        Finally
            Eq.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ComputeBuffersMatchTheEngineCurves()
        Dim Eq As New AEQ
        Try
            Import(Eq, New AeqParams)
            Dim X() As Double = Eq.XIrCutAeq, L As Integer = X.Length
            Dim XdB(L - 1), T(L - 1) As Double
            Eq.ComputedBBuffer(X, XdB)
            Dim K As Integer = Array.IndexOf(X, X.Max())
            Assert.Equal(20 * Math.Log10(X(K)), XdB(K), 1.0E-9)
            Eq.ComputeTimeBuffer(T, Eq.XIrCutAeqTime(0))
            Assert.Equal(Eq.XIrCutAeqTime, T)

            Dim N As Integer = Eq.IrCutExtFreq.Length
            Dim F(N - 1), FLog(N - 1), UPh(N - 1), Gd(N - 1) As Double
            Eq.ComputeFreqBuffer(F, FLog)
            Assert.Equal(Eq.IrCutExtFreq, F)
            Assert.Equal(Math.Log10(24000), FLog(N - 1), 1.0E-9)
            ' Unwrapping leaves steps below pi and moves each value by whole turns.
            Eq.ComputeUnwrappedPhaseBuffer(Eq.XIrCutAeqPhase, UPh)
            Assert.All(Enumerable.Range(1, N - 1), Sub(i) Assert.True(Math.Abs(UPh(i) - UPh(i - 1)) <= Math.PI))
            Assert.All(Enumerable.Range(0, N), Sub(i) Assert.Equal(0.0, Math.IEEERemainder(UPh(i) - Eq.XIrCutAeqPhase(i), 2 * Math.PI), 1.0E-6))
            ' Group delay of the corrected phase is the sum the engine reports.
            Eq.ComputeGroupDelayMsBuffer(F, Eq.XIrCutAeqUnwrappedPhase, Gd)
            Assert.All(Enumerable.Range(0, N), Sub(i) Assert.Equal(Eq.XIrCutAeqGroupDelayMs(i), Gd(i), 1.0E-6))
        Finally
            Eq.Close()
        End Try
    End Sub

End Class
