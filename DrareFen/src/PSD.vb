Option Strict On
Imports System.Math

Structure PsdData
    Dim Fs As Double
    Dim fftLen As Integer
    Dim frameLen As Integer
    Dim WinType As Integer
    Dim WinParam As Double
    Dim AvgEnable As Boolean
    Dim AvgTimeMs As Integer
    Dim Banding() As eBanding
    Dim PeakHoldEnable As Boolean
    Dim PeakHoldTimeMs As Integer

    ''' <summary>
    ''' Visual Basic does not allow a parameterless Sub New in a Structure, so Dummy exists only
    ''' to reach these defaults. A plain Dim leaves every field zero and Banding Nothing.
    ''' </summary>
    Sub New(ByVal Dummy As Integer)
        Fs = 48000
        fftLen = 8
        frameLen = 8
        WinType = eWindowType.WT_HANN
        WinParam = 80.0#
        AvgEnable = False
        AvgTimeMs = 1000
        ReDim Banding(2)
        Banding(0) = eBanding.BANDING_NONE
        Banding(1) = eBanding.BANDING_NONE
        Banding(2) = eBanding.BANDING_NONE
        PeakHoldEnable = True
        PeakHoldTimeMs = 3000
    End Sub

End Structure

''' <summary>
''' Keeps the last fftLen samples in a ring buffer between calls. Each Compute adds one frame
''' and refreshes the spectrum, peak and average arrays, so one instance serves one stream.
''' </summary>
Friend Class PSD
    Public Spectrum() As Double
    Public SpectrumdB() As Double
    Public SpectrumPeakdB() As Double
    Public SpectrumFreq() As Double
    Public RtadB()() As Double
    Public RtaPeakdB()() As Double

    Private _Fs As Double = 48000
    Private _fftLen As Integer = 8
    Private _frameLen As Integer = 8
    Private _WinType As Integer = eWindowType.WT_HANN
    Private _WinParam As Double = 80.0#
    Private _AvgEnable As Boolean = False
    Private _AvgTimeMs As Integer = 1000
    Private _Banding() As eBanding = {eBanding.BANDING_NONE, eBanding.BANDING_NONE, eBanding.BANDING_NONE}
    Private _PeakHoldEnable As Boolean = True
    Private _PeakHoldTimeMs As Integer = 3000

    ''' <summary>
    ''' Field initializers run in declaration order, so these must stay below _AvgTimeMs,
    ''' _PeakHoldTimeMs, _Fs and _frameLen. The defaults give 1000 * 0.001 * 48000 / 8 = 6000
    ''' frames of averaging and 18000 of peak hold.
    ''' </summary>
    Private NrAvg As Integer = CInt(_AvgTimeMs * 0.001 * _Fs / _frameLen)
    Private AvgCount As Integer = 0
    Private RtaAvgCount() As Integer = {0, 0, 0}
    Private PeakHoldFrames As Integer = CInt(_PeakHoldTimeMs * 0.001 * _Fs / _frameLen)
    Private PeakHoldCount As Integer = 0
    Private RtaPeakHoldCount() As Integer = {0, 0, 0}
    Private wPtr As Integer = 0
    Private Win() As Double = mWindow.WindowGen(_WinType, _fftLen, _WinParam)
    Private NoiseBw As Double = 1.0#
    Private tBuf(2 * _fftLen - 1) As Double
    Private Samples(_fftLen - 1) As Double
    Private TdSamples(_fftLen - 1) As Double

    Sub New()
        ' The spectra hold fftLen \ 2 + 1 bins, DC through Nyquist, which is 5 for the default
        ' fftLen of 8.
        ReDim Spectrum(_fftLen \ 2)
        ReDim SpectrumdB(_fftLen \ 2)
        ReDim SpectrumPeakdB(_fftLen \ 2)
        ReDim SpectrumFreq(_fftLen \ 2)
        ReDim RtadB(2)
        ReDim RtaPeakdB(2)

        ReDim RtadB(0)(0)
        ReDim RtadB(1)(0)
        ReDim RtadB(2)(0)
        ReDim RtaPeakdB(0)(0)
        ReDim RtaPeakdB(1)(0)
        ReDim RtaPeakdB(2)(0)
        ' Compute rebuilds the window only when a setting changes, so the default one is
        ' normalized here.
        ComputeWindow()
    End Sub

    Function Compute( _
        ByVal x() As Single, _
        ByVal Params As PsdData) As Integer

        Dim Available As Integer
        Dim fBuf() As Double
        Dim N As Integer
        Dim BinWidth As Double

        ' Check the FFT length
        If (Params.fftLen <> _fftLen) Then
            ' A new length invalidates every buffer, so all settings are taken over and the
            ' ring, peaks, frequency axis and window are rebuilt. The enable flags are handled
            ' further down.
            _fftLen = Params.fftLen
            _Fs = Params.Fs
            _frameLen = Params.frameLen
            _WinType = Params.WinType
            _WinParam = Params.WinParam
            _AvgTimeMs = Params.AvgTimeMs
            _PeakHoldTimeMs = Params.PeakHoldTimeMs

            ReDim Samples(_fftLen - 1)
            ReDim TdSamples(_fftLen - 1)
            ReDim tBuf(2 * _fftLen - 1)
            ReDim Spectrum(_fftLen \ 2)
            ReDim SpectrumdB(_fftLen \ 2)
            ReDim SpectrumPeakdB(_fftLen \ 2)
            ReDim SpectrumFreq(_fftLen \ 2)
            ' The ring restarts from the start of the freshly zeroed Samples.
            wPtr = 0
            ' Frame counts come from times: 1000 ms at 48000 Hz with frameLen 1024 gives
            ' CInt(46.875) = 47. frameLen must be positive, because 0 makes the quotient
            ' infinite and CInt then throws OverflowException.
            NrAvg = CInt(_AvgTimeMs * 0.001 * _Fs / _frameLen)
            PeakHoldFrames = CInt(_PeakHoldTimeMs * 0.001 * _Fs / _frameLen)
            For i As Integer = 0 To _fftLen \ 2
                ' -1000 sits below any level, so the next frame takes over every peak bin.
                SpectrumPeakdB(i) = -1000.0#
            Next
            ' Bin spacing is Fs / fftLen, for example 48000 / 1024 = 46.875 Hz.
            BinWidth = _Fs / _fftLen
            For i As Integer = 0 To _fftLen \ 2
                SpectrumFreq(i) = i * BinWidth
            Next
            ComputeWindow()

        ElseIf ((Params.Fs <> _Fs) Or (Params.frameLen <> _frameLen)) Then
            ' When only the sample rate or frame size changed, the buffers and window stay
            ' valid; only the frame counts and frequency axis depend on them.
            _Fs = Params.Fs
            _frameLen = Params.frameLen
            _AvgTimeMs = Params.AvgTimeMs
            _PeakHoldTimeMs = Params.PeakHoldTimeMs

            NrAvg = CInt(_AvgTimeMs * 0.001 * _Fs / _frameLen)
            PeakHoldFrames = CInt(_PeakHoldTimeMs * 0.001 * _Fs / _frameLen)
            BinWidth = _Fs / _fftLen
            For i As Integer = 0 To _fftLen \ 2
                SpectrumFreq(i) = i * BinWidth
            Next
        Else
            ' Here only the window or the hold and averaging times changed, and the counters
            ' keep running against the new frame counts.
            If (Params.WinType <> _WinType) Or (Params.WinParam <> _WinParam) Then
                _WinType = Params.WinType
                _WinParam = Params.WinParam
                ComputeWindow()
            End If
            If (Params.AvgTimeMs <> _AvgTimeMs) Or (Params.PeakHoldTimeMs <> _PeakHoldTimeMs) Then
                _AvgTimeMs = Params.AvgTimeMs
                _PeakHoldTimeMs = Params.PeakHoldTimeMs
                NrAvg = CInt(_AvgTimeMs * 0.001 * _Fs / _frameLen)
                PeakHoldFrames = CInt(_PeakHoldTimeMs * 0.001 * _Fs / _frameLen)
            End If
        End If

        ' Check for averaging change
        If (Params.AvgEnable <> _AvgEnable) Then
            _AvgEnable = Params.AvgEnable
            ' Zero makes the next frame's weight 1, so it replaces whatever SpectrumdB held.
            AvgCount = 0
            Array.Clear(RtaAvgCount, 0, 3)
        End If

        ' Check for peak hold change
        If (Params.PeakHoldEnable <> _PeakHoldEnable) Then
            _PeakHoldEnable = Params.PeakHoldEnable
            PeakHoldCount = 0
            For i As Integer = 0 To _fftLen \ 2
                SpectrumPeakdB(i) = -1000.0#
            Next
        End If

        ' Check the size of the input vector
        N = Params.frameLen
        ' At most fftLen samples are taken per call. x.Length is never checked, so x must hold
        ' at least N values, and any beyond N are ignored.
        If N > _fftLen Then
            N = _fftLen
        End If

        ' Append the samples in x() to the internal buffer Samples()
        Available = _fftLen - wPtr
        ' wPtr ranges from 0 to fftLen and marks both the next write position and the oldest
        ' sample.
        If N <= Available Then
            ' Append the samples at the end
            For i As Integer = 0 To N - 1
                Samples(wPtr + i) = x(i)
            Next
            wPtr = wPtr + N
        Else
            ' Split adding until the end and then from the start again
            For i As Integer = 0 To Available - 1
                Samples(wPtr + i) = x(i)
            Next
            For i As Integer = Available To N - 1
                Samples(i - Available) = x(i)
            Next
            ' As a wrap example, fftLen 8, wPtr 6 and N 4 writes Samples(6), Samples(7),
            ' Samples(0) and Samples(1), leaving wPtr = 6 + 4 - 8 = 2.
            wPtr = wPtr + (N - _fftLen)
        End If

        ' Copy with windowing and centering
        Available = _fftLen - wPtr
        ' Unrolls the ring so TdSamples(0) is the oldest sample, keeping the window aligned
        ' with time order. When wPtr equals fftLen this first loop is empty.
        For i As Integer = 0 To Available - 1
            TdSamples(i) = Samples(wPtr + i) * Win(i)
        Next i
        For i As Integer = Available To _fftLen - 1
            TdSamples(i) = Samples(i - Available) * Win(i)
        Next i

        ' Allocate memory for the current spectrum
        ReDim fBuf(_fftLen \ 2)

        ' Compute the spectrum
        DrareFen.mDSP.rPSD(TdSamples, tBuf, Spectrum, fBuf, _fftLen)

        ' Peak hold and averaging
        HoldAndAverage(fBuf, SpectrumPeakdB, SpectrumdB, PeakHoldCount, AvgCount)

        ' RTA: a plot banded at 1/N octave gets 10N+1 bands centred on 1000 * 2^(k/N - 17/3), with
        ' edges 2^(1/2N) below and above the centre. A band sums the power of the bins from its
        ' lower edge up to its upper one (the nearest bin when none falls inside), divided by the
        ' window's noise bandwidth so a full-scale sine reads 0 dB in its band. Averaging and peak
        ' hold work per plot as for the spectrum; a new banding starts the plot afresh.
        BinWidth = _Fs / _fftLen
        For p As Integer = 0 To 2
            Dim Bnd As eBanding = Params.Banding(p)
            Dim Nb As Integer = 0
            If (Bnd <> eBanding.BANDING_NONE) Then Nb = 3 << (CInt(Bnd) - 1)
            If (Bnd <> _Banding(p)) Then
                _Banding(p) = Bnd
                ReDim RtadB(p)(10 * Nb)
                ReDim RtaPeakdB(p)(10 * Nb)
                For k As Integer = 0 To 10 * Nb
                    RtaPeakdB(p)(k) = -1000.0#
                Next
                RtaAvgCount(p) = 0
                RtaPeakHoldCount(p) = 0
            End If
            If (Nb = 0) Then Continue For

            Dim Band(10 * Nb) As Double
            For k As Integer = 0 To 10 * Nb
                Dim fc As Double = 1000.0# * 2.0# ^ (k / Nb - 17.0# / 3.0#)
                Dim j1 As Integer = CInt(Min(Ceiling(fc * 2.0# ^ (-0.5# / Nb) / BinWidth), _fftLen \ 2 + 1))
                Dim j2 As Integer = CInt(Min(Ceiling(fc * 2.0# ^ (0.5# / Nb) / BinWidth), _fftLen \ 2 + 1)) - 1
                If (j2 < j1) Then
                    j1 = CInt(Min(Round(fc / BinWidth), _fftLen \ 2))
                    j2 = j1
                End If
                For j As Integer = j1 To j2
                    Band(k) += Spectrum(j)
                Next
                Band(k) = 10.0# * Log10(Max(Band(k) / NoiseBw, 1.0E-20))
            Next

            HoldAndAverage(Band, RtaPeakdB(p), RtadB(p), RtaPeakHoldCount(p), RtaAvgCount(p))
        Next

        ' Return success
        Return 0
    End Function

    ''' <summary>
    ''' Peak hold and averaging of one frame in dB, shared by the spectrum and the RTA plots: each
    ''' has its own peak and average traces and its own hold and average counters.
    ''' </summary>
    Private Sub HoldAndAverage(ByVal Frame() As Double, ByVal PeakdB() As Double, ByVal AvgdB() As Double, ByRef HoldCount As Integer, ByRef Count As Integer)
        Dim Weight As Double

        ' Copy to the peak hold if enabled
        If (_PeakHoldEnable) Then
            Dim NewPeak As Boolean = False
            ' Check if the frame exceeds the current peaks
            For i As Integer = 0 To Frame.Length - 1
                ' Any rising bin resets the one shared counter, so the whole trace is held
                ' until no bin has risen for more than PeakHoldFrames calls.
                If (PeakdB(i) < Frame(i)) Then
                    PeakdB(i) = Frame(i)
                    NewPeak = True
                    HoldCount = 0
                End If
            Next i
            ' If no new peaks are set, check
            ' how long the previous one has been held
            If (Not NewPeak And PeakHoldFrames > 0) Then
                ' Counting only runs when PeakHoldFrames > 0. With 0, peaks are held until
                ' peak hold is toggled or fftLen changes.
                HoldCount = HoldCount + 1
                If (HoldCount > PeakHoldFrames) Then
                    ' On release the peak trace is replaced by the current frame, not decayed.
                    ' BlockCopy counts bytes: 8 per Double times the frame's length, which is
                    ' 40 bytes for the fftLen \ 2 + 1 bins of fftLen 8.
                    System.Buffer.BlockCopy( _
                    Frame, 0, _
                    PeakdB, 0, _
                    8 * Frame.Length)
                    HoldCount = 0
                End If
            End If
        Else
            ' Just copy
            System.Buffer.BlockCopy( _
                Frame, 0, _
                PeakdB, 0, _
                8 * Frame.Length)
        End If

        ' Copy to the internal averaging memory
        If _AvgEnable Then
            ' While Count climbs to NrAvg, each frame gets equal weight 1 / Count. After
            ' that every new frame keeps weight 1 / NrAvg, giving an exponential average.
            If Count < NrAvg Then
                Count = Count + 1
            End If
            Weight = 1.0# / Count
            For i As Integer = 0 To Frame.Length - 1
                AvgdB(i) = AvgdB(i) + _
                    (Frame(i) - AvgdB(i)) * Weight
            Next
        Else
            System.Buffer.BlockCopy( _
                Frame, 0, _
                AvgdB, 0, _
                8 * Frame.Length)
        End If
    End Sub

    Private Sub ComputeWindow()
        Dim wSum As Double
        Dim wsc As Double

        ' Compute the window
        Win = mWindow.WindowGen(_WinType, _fftLen, _WinParam)

        ' normalize the window for a 0dB sine
        wSum = 0
        ' An unknown WinType makes WindowGen return Nothing, and this loop then throws
        ' NullReferenceException.
        For i As Integer = 0 To _fftLen - 1
            wSum = wSum + Win(i)
        Next i
        ' Scales the coefficients to sum to 1, so a rectangular window of 8 becomes 0.125
        ' each.
        wsc = 1.0# / wSum
        ' The noise bandwidth in bins is then fftLen * sum(w^2), 1.5 for Hann.
        NoiseBw = 0
        For i As Integer = 0 To _fftLen - 1
            Win(i) *= wsc
            NoiseBw += Win(i) * Win(i)
        Next i
        NoiseBw *= _fftLen
    End Sub

End Class
