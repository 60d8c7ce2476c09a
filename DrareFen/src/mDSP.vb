' Declares the native entry points of sDSPv1.dll as module members, all using the Cdecl calling
' convention, and adds two managed wrappers that split a smoothing pass across nine parallel
' native calls. Each Double, Integer and Single array crosses the boundary as a pointer to its
' first element. These blittable arrays are pinned for the call, so values the native side writes
' land directly in the caller's array. Only a pointer and the explicit length arguments reach
' native code. Callers must therefore allocate every output array beforehand at a size matching
' those lengths, because nothing on this side checks or grows it.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

''' <summary>
''' Being a Module, every member here is callable from anywhere in the project without
''' qualification. The DLL is loaded on the first call to any entry point, so a missing library or
''' export surfaces only then, as DllNotFoundException or EntryPointNotFoundException.
''' </summary>
Module mDSP

    '--- API interface ---
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub sDspInit(X() As UInt32)
    End Sub

    ''' <summary>
    ''' Boolean parameters such as doInverse are marshalled by default as a 4-byte Win32 BOOL, so
    ''' this declaration matches a native int-sized flag rather than a 1-byte bool.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cFFT(X() As Double, ByVal xLen As Integer, T() As Double, Y() As Double, ByVal N As Integer, ByVal doInverse As Boolean)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cdFFT(X() As Double, ByVal xLen As Integer, Y1() As Double, Y2() As Double, ByVal N As Integer, ByVal doHalf As Boolean)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rFFT(X() As Double, ByVal xLen As Integer, Y() As Double, ByVal N As Integer, ByVal doHalf As Boolean)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rIFFT(X() As Double, T() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rPSD(X() As Double, T() As Double, Y() As Double, Ydb() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxMul(X1() As Double, X2() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' PhaseCorrEndFreq and PhaseCorrMaxFreq lack the ByVal keyword but are still passed by value,
    ''' since that is the Visual Basic default. Only parameters marked ByRef, as in
    ''' fdAeqIirFindBellFreq, come back changed.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhaseInv(xFreq() As Double, xUnwrappedPhase() As Double, xUnwrappedPhaseSmoothed() As Double, PhaseCorrPerc() As Double, PhaseCorrEndFreq As Double, PhaseCorrMaxFreq As Double, yUnwrappedPhase() As Double, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' RegFact likewise defaults to ByVal and arrives as a plain double, just like MaxBoostdB.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnInvWithTarget(xMagndB() As Double, MagnTargetdB() As Double, MagnPostEqdB() As Double, RegFact As Double, ByVal MaxBoostdB As Double, MagnCorrPerc() As Double, yMagndB() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdConv(X1() As Double, ByVal xLen1 As Integer, X2() As Double, ByVal xLen2 As Integer, Y() As Double)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdDeconv(X1() As Double, X2() As Double, Y() As Double, RegFact As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxHannSmoothing(MagnX() As Double, UnwrappedPhaseX() As Double, MagnY() As Double, UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' The fdp variants add pStep to the plain smoothing signatures. fdpHannSmoothing and
    ''' fdpRectSmoothing are driven by the wrappers below with pStep 0 through 8 on one shared X and
    ''' Y, while the complex variants have no such wrapper here.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxHannSmoothing(MagnX() As Double, UnwrappedPhaseX() As Double, MagnY() As Double, UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxRectSmoothing(MagnX() As Double, UnwrappedPhaseX() As Double, MagnY() As Double, UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxRectSmoothing(MagnX() As Double, UnwrappedPhaseX() As Double, MagnY() As Double, UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdHannSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpHannSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdRectSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpRectSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMinimumPhase(Magn() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagn(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndB(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnToMagndB(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndBToMagn(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhase(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdUnwrapPhase(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdWrapPhase(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdGroupDelayMs(Freq() As Double, UnwrappedPhase() As Double, GroupDelayMs() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToCpx(MagndB() As Double, Phase() As Double, Fd() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToTd(MagndB() As Double, Phase() As Double, Y() As Double, ByVal yLen As Integer, ByVal yShift As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function MixingTimeMs(X() As Double, ByVal wLenMs As Integer, ByVal Fs As Integer, ByVal N As Integer) As Integer
    End Function

    ''' <summary>
    ''' yLen has no ByRef, so fdInterpolateMeasure cannot report a different length back, and Y must
    ''' already be sized for the yLen passed; the same holds for fdSegmentedTarget.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdInterpolateMeasure(xFreq() As Double, xMagndB() As Double, xPhaseDeg() As Double, ByVal xLen As Integer, Y() As Double, yLen As Integer, ByVal Fs As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdSegmentedTarget(xStartFreq() As Double, xStopFreq() As Double, xSlope() As Double, ByVal xLen As Integer, yFreq() As Double, yMagndB() As Double, yLen As Integer)
    End Sub

    ''' <summary>
    ''' X is passed by value, so the result comes back only through the Integer return value.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextPowerOfTwo(ByVal X As Integer) As Integer
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextNumPowerOfTwo(ByVal X As Integer) As Integer
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function FindPeakIdx(X() As Double, ByVal N As Integer) As Integer
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function cMaxAbsIdx(X() As Double, ByVal N As Integer) As Integer
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub LinTodB(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FreqLog(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FFTShift(X() As Double, Y() As Double, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' X is the only array passed, so whatever the native side produces can return only by being
    ''' written in place into X.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub TukeyWin(X() As Double, ByVal NL As Integer, ByVal NR As Integer, ByVal Taper As Double)
    End Sub

    ''' <summary>
    ''' X is the only Double array, so filtered samples can come back only in place in X. iFreq,
    ''' iGainIdx and iQIdx share the single count nFilt.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub tdIirBellFiltering(iFreq() As Integer, iGainIdx() As Integer, iQIdx() As Integer, ByVal nFilt As Integer, X() As Double, ByVal xLen As Integer, ByVal Fs As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdBellMagndB(ByVal Fc As Double, ByVal GaindB As Double, ByVal Q As Double, Freq() As Double, MagndB() As Double, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqCorrUpdateCurve(xFreqLog() As Double, ByVal Freq1 As Double, ByVal Freq2 As Double, ByVal Perc1 As Double, ByVal Perc2 As Double, ByVal BW1 As Double, ByVal BW2 As Double, ByVal Mode As Integer, Y() As Double, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' FreqIdx1 and FreqIdx2 are ByRef, so they go out as pointers to ints and the native side can
    ''' write both indices into the caller's variables, in addition to the Integer return value.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellFreq(Freq() As Double, TargetMagndB() As Double, ByRef FreqIdx1 As Integer, ByRef FreqIdx2 As Integer, ByVal N As Integer) As Integer
    End Function

    ''' <summary>
    ''' iQIdx is ByRef, so it carries a value in and whatever the native side stores there comes
    ''' back, while the Double result comes from the return value.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellQ(ByVal TargetFreqIdx As Integer, TargetMagndB() As Double, SineSqrTable() As Double, ByVal iFreq As Integer, ByVal iGainIdx As Integer, ByRef iQIdx As Integer, ByVal iMaxQIdx As Integer, ByVal Fs As Integer, ByVal N As Integer) As Double
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqIirApplyBell(TargetMagndB() As Double, SineSqrTable() As Double, CpxExpTable() As Double, ByVal iFreq As Integer, ByVal iGainIdx As Integer, ByVal iQIdx As Integer, UnwrappedPhase() As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqFirCut(xMagndB() As Double, xPhase() As Double, Y() As Double, yMagndB() As Double, yPhase() As Double, ByVal yLen As Integer, ByVal FirCutMode As Integer, ByVal LatencyMs As Double, ByVal N As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike ComputePlotXY, this takes Single scales and a Single Y array (float natively), so
    ''' track data must be kept as Single(). xPoints and yPoints are pinned Integer arrays, so any
    ''' coordinates written natively are visible to the caller.
    ''' </summary>
    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeTrackPlotXY(ByVal FsInvMs As Single, ByVal xScale As Single, ByVal xStartMs As Single, ByVal xOffsetMs As Single, ByVal xWidth As Integer, Y() As Single, ByVal yLen As Integer, ByVal yScale As Single, ByVal yCenter As Single, ByVal yOffset As Single, xPoints() As Integer, yPoints() As Integer) As Integer
    End Function

    <DllImport("sDSPv1.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputePlotXY(ByVal PlotType As Integer, ByVal ScaleMode As Integer, X() As Double, ByVal xScale As Double, ByVal xStartMs As Double, ByVal xOffsetMs As Double, ByVal xWidth As Integer, Y() As Double, ByVal yLen As Integer, ByVal yScale As Double, ByVal yCenter As Double, ByVal yOffset As Double, xPoints() As Integer, yPoints() As Integer) As Integer
    End Function


    ''' <summary>
    ''' Parallel.For's upper bound of 9 is exclusive, so pStep runs from 0 through 8, matching the
    ''' pStep range the native partitioning is called with.
    ''' </summary>
    Public Sub fdFastHannSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
        ' All nine calls share X and Y, so each pStep has to write its own part of Y for the
        ' result to be complete. In place (X is Y) they read a copy of X, as the others write Y.
        If X Is Y Then X = X.Clone()
        ' Parallel.For returns only after every iteration has finished, so Y is complete when this
        ' Sub returns. An exception thrown in any iteration is rethrown here wrapped in an
        ' AggregateException.
        Parallel.For(0, 9, Sub(pStep As Integer) fdpHannSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N))
    End Sub

    ''' <summary>
    ''' Rectangular counterpart of fdFastHannSmoothing, with the same pStep range and the same
    ''' requirement that all of those calls together fill Y.
    ''' </summary>
    Public Sub fdFastRectSmoothing(X() As Double, Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
        ' X is a ByVal parameter, so the clone only rebinds this local variable. The caller's
        ' array is left untouched, and Y still refers to the caller's array, which receives the
        ' result.
        If X Is Y Then X = X.Clone()
        ' As in the Hann version, this blocks until every pStep call has finished.
        Parallel.For(0, 9, Sub(pStep As Integer) fdpRectSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N))
    End Sub

End Module
