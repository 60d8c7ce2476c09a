' AEQ: turn a measured impulse response into a correction (FIR taps, IIR bells) and its curves.
Module AeqPart

    Sub Run(ByVal IrFile As String)
        ' Reads one number per line and skips blank lines. Parsing uses the invariant culture, so
        ' '.' is the decimal mark on any locale, and a non-numeric line throws FormatException.
        Dim Ir() As Double = IO.File.ReadAllLines(IrFile).Where(Function(L) L.Trim() <> "").
            Select(Function(L) Double.Parse(L, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Dim Eq As New AEQ
        Dim Done As New Threading.AutoResetEvent(False)
        ' The handler only sets Done. An AutoResetEvent clears itself after it releases one wait,
        ' so each later WaitOne blocks until DataAvailable is raised again.
        AddHandler Eq.DataAvailable, Sub() Done.Set()

        ' Impulse response -> magnitude and phase.
        Dim Freq() As Double = Nothing, MagndB() As Double = Nothing, PhaseDeg() As Double = Nothing
        ' The three output arrays start as Nothing and are passed ByRef, so the call supplies them
        ' at its own sizes.
        Eq.ConvertMeasure(Ir, Freq, MagndB, PhaseDeg, 48000)
        ' Array.IndexOf on the maximum gives the first index that holds the largest value.
        Dim Peak As Integer = Array.IndexOf(MagndB, MagndB.Max())
        ' Freq(1) is printed as the point spacing, so Freq needs at least two points or this line
        ' throws.
        Console.WriteLine("ConvertMeasure: {0} samples -> {1} points {2:F3} Hz apart, peak {3:F2} dB at {4:F1} Hz",
                          Ir.Length, Freq.Length, Freq(1), MagndB(Peak), Freq(Peak))

        ' Preview of the cut window and the smoothing.
        Dim P As New AeqParams
        Dim IrCut() As Double = Nothing, IrCutdB() As Double = Nothing, VFreq() As Double = Nothing
        Dim VFreqLog() As Double = Nothing, VMagndB() As Double = Nothing, VPhase() As Double = Nothing
        Dim VUPhase() As Double = Nothing, VGd() As Double = Nothing, VSMagndB() As Double = Nothing
        Dim VSPhase() As Double = Nothing, VSUPhase() As Double = Nothing, VSGd() As Double = Nothing
        Eq.VerifyMeasure(Ir, AEQ.AEQ_MODE_ROOM, P.IrCutWin, P.MagnSmoothing, P.PhaseSmoothing, IrCut, IrCutdB, VFreq, VFreqLog,
                         VMagndB, VPhase, VUPhase, VGd, VSMagndB, VSPhase, VSUPhase, VSGd, 48000)
        ' The ConvertMeasure peak frequency is looked up again on VerifyMeasure's own grid. K is
        ' then also used for VMagndB and VSMagndB, so those arrays are read as sharing VFreq's
        ' points.
        Dim K As Integer = Nearest(VFreq, Freq(Peak))
        Console.WriteLine("VerifyMeasure: cut {0} samples, {1} points; at {2:F0} Hz {3:F2} dB, smoothed {4:F2} dB",
                          IrCut.Length, VFreq.Length, VFreq(K), VMagndB(K), VSMagndB(K))

        ' Import the measure with the default settings and wait for the worker.
        Eq.Init(P)
        Eq.ImportMeasure(Freq, MagndB, PhaseDeg)
        ' On a single-line If, the colon-joined statements all run only on timeout: print, Close,
        ' then leave Run.
        If Not Done.WaitOne(60000) Then Console.WriteLine("no DataAvailable") : Eq.Close() : Return
        Console.WriteLine("FIR: {0} taps, latency {1} samples ({2:F2} ms); IR latency {3}, mixing time {4} ms",
                          Eq.AeqFirCoef.Length, Eq.AeqFirLatency, Eq.AeqFirLatencyMs, Eq.IrLatency, Eq.IrMixingTimeMs)
        PrintCurves(Eq)
        ' Setting the property is followed by a wait whose result is ignored. After a timeout the
        ' loop reads whatever arrays are present.
        Eq.AeqType = AEQ.AEQ_TYPE_IIR
        Done.WaitOne(60000)
        ' VB's / divides as Double, so an odd gain index gives a half-dB step. For example, gain
        ' index 31 gives +0.5 dB, and Q index 12 gives 0.5 * 2 = 1.0.
        For B As Integer = 0 To Eq.AeqIirFreq.Length - 1
            ' Gain index: (i - 30) / 2 dB; Q index: Q = 0.5 * 2^(i / 12).
            Console.WriteLine("IIR bell {0}: {1} Hz, {2:+0.0;-0.0;0.0} dB, Q {3:F2}", B, Eq.AeqIirFreq(B),
                              (Eq.AeqIirGain(B) - 30) / 2, 0.5 * 2 ^ (Eq.AeqIirQ(B) / 12))
        Next
        PrintCurves(Eq)

        ' A +3 dB target bell at 4 kHz, then the recomputed correction.
        Dim Target As New AeqTargetParams
        Target.AddPeq(New PeqParams With {.Freq = 4000, .Gain = 3, .Q = 2})
        Eq.SetTarget(Target)
        Done.WaitOne(60000)
        Console.WriteLine("SetTarget (+3 dB bell at 4 kHz):")
        PrintCurves(Eq)

        ' Display buffers from those results.
        Dim XdB(Eq.XIrCutAeq.Length - 1), XTime(Eq.XIrCutAeq.Length - 1) As Double
        ' XdB was sized to XIrCutAeq's length before the call.
        Eq.ComputedBBuffer(Eq.XIrCutAeq, XdB)
        Eq.ComputeTimeBuffer(XTime, Eq.XIrCutAeqTime(0))
        Dim Top As Integer = Array.IndexOf(XdB, XdB.Max())
        ' XTime is read as seconds, hence the * 1000 for milliseconds.
        Console.WriteLine("corrected IR: {0} samples, peak {1:F2} dB at {2:F2} ms", XdB.Length, XdB(Top), XTime(Top) * 1000)
        Dim N As Integer = Eq.IrCutExtFreq.Length
        Dim F(N - 1), FLog(N - 1), UPh(N - 1), Gd(N - 1) As Double
        Eq.ComputeFreqBuffer(F, FLog)
        Eq.ComputeUnwrappedPhaseBuffer(Eq.XIrCutAeqPhase, UPh)
        ' F and UPh must be filled by the two calls above before this one reads them.
        Eq.ComputeGroupDelayMsBuffer(F, UPh, Gd)
        For Each Hz As Double In {100.0, 1000.0, 10000.0}
            K = Nearest(F, Hz)
            Console.WriteLine("  {0,8:F1} Hz (log {1:F3}): unwrapped phase {2,8:F2} rad, group delay {3,6:F3} ms", F(K), FLog(K), UPh(K), Gd(K))
        Next
        Eq.Close()
    End Sub

    ' Measured, target, correction and corrected magnitude at a few frequencies.
    Private Sub PrintCurves(ByVal Eq As AEQ)
        Console.WriteLine("  {0,8} {1,9} {2,9} {3,11} {4,10}", "Hz", "measured", "target", "correction", "corrected")
        For Each Hz As Double In {100.0, 500.0, 1000.0, 4000.0, 10000.0}
            ' Target, correction and corrected share index K on IrCutExtFreq. The measured column
            ' is looked up separately on IrCutFreq, because IrCutMagndB is indexed by that grid.
            Dim K As Integer = Nearest(Eq.IrCutExtFreq, Hz)
            Console.WriteLine("  {0,8:F1} {1,9:F2} {2,9:F2} {3,11:F2} {4,10:F2}", Eq.IrCutExtFreq(K),
                              Eq.IrCutMagndB(Nearest(Eq.IrCutFreq, Hz)), Eq.TargetMagndB(K), Eq.AeqMagndB(K), Eq.XIrCutAeqMagndB(K))
        Next
    End Sub

    ''' <summary>
    ''' This is a linear scan, so F need not be sorted. The strict &lt; keeps the first of two
    ''' equally near points: for {0, 10, 20} and 15 Hz it returns 1. An empty F returns 0.
    ''' </summary>
    Private Function Nearest(ByVal F() As Double, ByVal Hz As Double) As Integer
        Dim K As Integer = 0
        For I As Integer = 1 To F.Length - 1
            If Math.Abs(F(I) - Hz) < Math.Abs(F(K) - Hz) Then K = I
        Next
        Return K
    End Function

End Module
