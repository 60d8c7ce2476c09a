' Produces a block-based audio test signal from one of ten nested generators: sine, dual tone,
' square, linear and exponential sweeps, white and pink noise, periodic white and pink noise, and
' a CEA-2010 tone burst, with master level and mute. Callers set parameters on the outer class,
' which clamps them and keeps them in its own fields. While stopped, each change is pushed
' straight into the nested generator; while running, the selected generator is left alone.
' GetSamples renders a block from the active generator, compares its settings with the stored
' fields, and on any mismatch reinitialises it behind a fade-out and fade-in.
Imports System.Runtime.InteropServices


''' <summary>
''' With ClassInterfaceType.None no class interface is generated for COM, so COM access goes through
''' _Generator. State, SampleRate, fftLen and GetSamples carry no Implements clause and are not part
''' of that interface, so only callers holding the class type itself can use them.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class Generator
    Implements _Generator

    ''' <summary>
    ''' Only these two values are tested anywhere. Setters push parameters only when _State equals
    ''' GEN_STATE_STOPPED exactly, and GetSamples renders only when it equals GEN_STATE_RUNNING. Any
    ''' other integer written to State therefore gives silence and also stops parameter changes from
    ''' reaching the nested generators.
    ''' </summary>
    Public Const GEN_STATE_STOPPED = 0
    Public Const GEN_STATE_RUNNING = 1

    ''' <summary>
    ''' Each type code selects one Case in both Select blocks of GetSamples and in the ramp Select.
    ''' Each code also guards the setters of its own parameter group, so adding a type means adding
    ''' a Case to all three Selects as well.
    ''' </summary>
    Public Const GEN_TYPE_SINE = 0
    Public Const GEN_TYPE_DUALTONE = 1
    Public Const GEN_TYPE_SQUARE = 2
    Public Const GEN_TYPE_LINEAR_SWEEP = 3
    Public Const GEN_TYPE_EXP_SWEEP = 4
    Public Const GEN_TYPE_WHITE_NOISE = 5
    Public Const GEN_TYPE_PINK_NOISE = 6
    Public Const GEN_TYPE_WHITE_PN = 7
    Public Const GEN_TYPE_PINK_PN = 8
    Public Const GEN_TYPE_CEA2010 = 9

    ''' <summary>
    ''' The Type setter checks only this upper bound. A negative value is stored as given; once it
    ''' becomes ActualType, the first Select in GetSamples falls to Case Else and writes zeros.
    ''' </summary>
    Public Const GEN_TYPE_MAX = 9

    ''' <summary>
    ''' One instance of each generator lives as long as this object, and a type switch never
    ''' recreates them. An inactive generator keeps its buffers and read position until it is next
    ''' initialised or restarted, which happens on start and when it becomes active.
    ''' </summary>
    Private SineGen As SineGenerator = New SineGenerator
    Private DualToneGen As DualToneGenerator = New DualToneGenerator
    Private SquareGen As SquareGenerator = New SquareGenerator
    Private LinearSweepGen As LinearSweepGenerator = New LinearSweepGenerator
    Private ExpSweepGen As ExpSweepGenerator = New ExpSweepGenerator
    Private WhiteNoiseGen As WhiteNoiseGenerator = New WhiteNoiseGenerator
    Private PinkNoiseGen As PinkNoiseGenerator = New PinkNoiseGenerator
    Private WhitePeriodicNoiseGen As WhitePeriodicNoiseGenerator = New WhitePeriodicNoiseGenerator
    Private PinkPeriodicNoiseGen As PinkPeriodicNoiseGenerator = New PinkPeriodicNoiseGenerator
    Private CEA2010Gen As CEA2010Generator = New CEA2010Generator

    ''' <summary>
    ''' The defaults are stopped, pink noise, 48 kHz and -20 dB, unmuted. The per-generator fields
    ''' further down are copied into the nested generators by the State setter when playback starts.
    ''' </summary>
    Private _State As Integer = GEN_STATE_STOPPED
    Private _Type As Integer = GEN_TYPE_PINK_NOISE
    Private _Fs As Double = 48000.0
    Private _LeveldB As Double = -20
    Private _Mute As Boolean = False
    ''' <summary>
    ''' At 48 kHz, 16384 samples puts the bins of the periodic noise generators 48000 / 16384 ≈ 2.93
    ''' Hz apart. It also makes their output repeat every 16384 samples, about 0.341 s.
    ''' </summary>
    Private _fftLen As Integer = 16384

    ''' <summary>
    ''' ActualType is the generator GetSamples is playing, and _Type is the one requested. They
    ''' differ only between a Type change made while running and the next GetSamples call, which
    ''' renders one last block from ActualType before switching with a fade.
    ''' </summary>
    Private ActualType As Integer = _Type

    ''' <summary>
    ''' Gain is linear: 10 ^ (dB * 0.05) equals 10 ^ (dB / 20), so -20 dB gives 0.1 and -6 dB about
    ''' 0.501. TargetGain is where the level is heading, while ActualGain is what GetSamples applies
    ''' to each sample and moves toward TargetGain.
    ''' </summary>
    Private TargetGain As Double = 10 ^ (_LeveldB * 0.05)
    Private ActualGain As Double = TargetGain

    ''' <summary>
    ''' A stopped-to-running transition reinitialises every generator from the stored fields and the
    ''' current _Fs. Each Init ends in a Restart, so every generator starts from its beginning with
    ''' settings matching the stored values. Stopping only records the state, and GetSamples then
    ''' writes zeros without calling any generator.
    ''' </summary>
    Public Property State As Integer
        Get
            Return _State
        End Get
        Set(value As Integer)
            ' The test uses the previous _State, so writing RUNNING while already running does not
            ' reinitialise or restart anything. The And operator evaluates both sides, which makes
            ' no difference here because both are plain comparisons.
            If value = GEN_STATE_RUNNING And _State = GEN_STATE_STOPPED Then
                SineGen.Init(_SineGenFreq, _Fs)
                DualToneGen.Init(_DualToneGenFreq1, _DualToneGenFreq2, _DualToneGenLeveldB1, _DualToneGenLeveldB2, _Fs)
                SquareGen.Init(_SquareGenFreq, _SquareGenDutyCycle, _Fs)
                LinearSweepGen.Init(_LinearSweepGenSweepTime, _LinearSweepGenCycleTime, _LinearSweepGenNrCycles, _LinearSweepGenAlwaysRepeat, _LinearSweepGenFreqL, _LinearSweepGenFreqH, _LinearSweepGenIsBandLimited, _LinearSweepGenStartLeveldB, _LinearSweepGenEndLeveldB, _LinearSweepGenEnvelope, _Fs)
                ExpSweepGen.Init(_ExpSweepGenSweepTime, _ExpSweepGenCycleTime, _ExpSweepGenNrCycles, _ExpSweepGenAlwaysRepeat, _ExpSweepGenFreqL, _ExpSweepGenFreqH, _ExpSweepGenIsBandLimited, _ExpSweepGenStartLeveldB, _ExpSweepGenEndLeveldB, _ExpSweepGenEnvelope, _Fs)
                WhiteNoiseGen.Init(_WhiteNoiseGenFreqL, _WhiteNoiseGenFreqH, _WhiteNoiseGenIsBandLimited, _Fs)
                PinkNoiseGen.Init(_PinkNoiseGenFreqL, _PinkNoiseGenFreqH, _PinkNoiseGenIsBandLimited, _Fs)
                WhitePeriodicNoiseGen.Init(_WhitePeriodicNoiseGenFreqL, _WhitePeriodicNoiseGenFreqH, _WhitePeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
                PinkPeriodicNoiseGen.Init(_PinkPeriodicNoiseGenFreqL, _PinkPeriodicNoiseGenFreqH, _PinkPeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
                CEA2010Gen.Init(_CEA2010GenFreq, _CEA2010GenCycleTime, _CEA2010GenNrCycles, _CEA2010GenAlwaysRepeat, _Fs)
                ' Only the three continuous tones start from zero gain. GetSamples then raises
                ' ActualGain toward TargetGain, e.g. from 0 toward 0.1 in steps of 0.0001,
                ' reaching it after 1000 samples when the first block is that long. The other
                ' types begin at whatever ActualGain already holds.
                If _Type = GEN_TYPE_SINE Or _Type = GEN_TYPE_DUALTONE Or _Type = GEN_TYPE_SQUARE Then
                    ActualGain = 0.0
                End If
            End If
            _State = value
        End Set
    End Property

    ''' <summary>
    ''' While stopped the switch is immediate, because ActualType follows at once. While running
    ''' only _Type changes, and the next GetSamples call performs the switch with a fade-out and
    ''' fade-in.
    ''' </summary>
    Public Property Type As Integer Implements _Generator.Type
        Get
            Return _Type
        End Get
        Set(value As Integer)
            If value <= GEN_TYPE_MAX Then
                _Type = value
                If _State = GEN_STATE_STOPPED Then          'no fade when stopped
                    ActualType = _Type
                End If
            Else
                ' A value above GEN_TYPE_MAX selects the sine generator instead of being rejected,
                ' so reading Type back shows GEN_TYPE_SINE rather than the requested value.
                _Type = GEN_TYPE_SINE
            End If
        End Set
    End Property

    Public Property SampleRate As Double
        Get
            Return _Fs
        End Get
        Set(value As Double)
            ' _Fs is always stored, but it is pushed into the generators only while stopped. While
            ' running, GetSamples compares the active generator's SampleRate with _Fs and
            ' reinitialises it behind the fade. Inactive generators catch up when they become
            ' active or when playback next starts.
            _Fs = value
            If _State = GEN_STATE_STOPPED Then      'only when stopped, to avoid clicking
                SineGen.SampleRate = _Fs
                DualToneGen.SampleRate = _Fs
                SquareGen.SampleRate = _Fs
                LinearSweepGen.SampleRate = _Fs
                ExpSweepGen.SampleRate = _Fs
                WhiteNoiseGen.SampleRate = _Fs
                PinkNoiseGen.SampleRate = _Fs
                WhitePeriodicNoiseGen.SampleRate = _Fs
                PinkPeriodicNoiseGen.SampleRate = _Fs
                CEA2010Gen.SampleRate = _Fs
            End If
        End Set
    End Property

    Public Property LeveldB As Double Implements _Generator.LeveldB
        Get
            Return _LeveldB
        End Get
        Set(value As Double)
            _LeveldB = value
            ' While muted, TargetGain stays 0 whatever level is set. The new _LeveldB is still
            ' stored and takes effect when Mute is cleared.
            If _Mute Then
                TargetGain = 0.0
            Else
                TargetGain = 10 ^ (_LeveldB * 0.05)
            End If
            ' While running, ActualGain is left to glide toward TargetGain in GetSamples. For
            ' example, going from -20 dB to 0 dB moves the gain from 0.1 to 1.0 in equal steps of
            ' 0.0009 across a 1000-sample block.
            If _State = GEN_STATE_STOPPED Then      'only when stopped, to avoid clicking
                ActualGain = TargetGain
            End If
        End Set
    End Property

    Public Property Mute As Boolean Implements _Generator.Mute
        Get
            Return _Mute
        End Get
        Set(value As Boolean)
            _Mute = value
            ' Unmuting recomputes TargetGain from the stored _LeveldB, so the level set before or
            ' during the mute comes back. While running, it fades in through the same smoothing in
            ' GetSamples.
            If _Mute Then
                TargetGain = 0.0
            Else
                TargetGain = 10 ^ (_LeveldB * 0.05)
            End If
            If _State = GEN_STATE_STOPPED Then      'only when stopped, to avoid clicking
                ActualGain = TargetGain
            End If
        End Set
    End Property

    Public Property fftLen As Integer
        Get
            Return _fftLen
        End Get
        Set(value As Integer)
            ' Only the two periodic noise generators use this value, as both their buffer length
            ' and their transform size. While running, GetSamples finds the mismatch on the active
            ' one and regenerates its buffer, which also redoes its normalisation. No range or
            ' power-of-two check is made here.
            _fftLen = value
            If _State = GEN_STATE_STOPPED Then      'only when stopped, to avoid clicking
                WhitePeriodicNoiseGen.fftLen = _fftLen
                PinkPeriodicNoiseGen.fftLen = _fftLen
            End If
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------------------
    'SINE WAVE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   Freq (Hz), default: 1000 Hz
    'Output levels:
    '   Peak: 0 dBFS
    '   ERMS: -3.01 dBFS
    'Freq response:
    '   Max offset from true sine: 1e-10
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _SineGenFreq As Double = 1000.0

    ''' <summary>
    ''' Clamps to 10 Hz..22 kHz and stores the value. SineGen is reinitialised at once unless the
    ''' object is running with sine as the selected type; in that case GetSamples applies the change
    ''' with a fade. Always returns 0.
    ''' </summary>
    Function SineGenInit(Freq As Double) As Integer Implements _Generator.SineGenInit
        If Freq < 10.0 Then Freq = 10.0
        If Freq > 22000.0 Then Freq = 22000.0
        _SineGenFreq = Freq
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_SINE Then    'only re-configure when stopped; or unless it's the active generator
            SineGen.Init(_SineGenFreq, _Fs)
        End If
        Return 0
    End Function

    Public Property SineGenFreq As Double Implements _Generator.SineGenFreq
        Get
            Return _SineGenFreq
        End Get
        Set(value As Double)
            ' This setter uses the same clamp as SineGenInit. SineGen.Freq calls Init only when
            ' the value actually differs, and Init restarts the sine at sample 0.
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            _SineGenFreq = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_SINE Then    'only re-configure when stopped; or unless it's the active generator
                SineGen.Freq = _SineGenFreq
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'DUAL TONE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   Freq1 (Hz), default: 250 Hz
    '   Freq2 (Hz), default: 8000 Hz
    '   LeveldB1 (dB), default: -6 dB      (L1 + L2 <= 0 dB)
    '   LeveldB2 (dB), default: -18 dB
    'Output levels:
    '   Peak: -6.2681 dBFS
    '   ERMS: -15.6041 dBFS
    'Freq response:
    '   Max offset from true sine: 2e-10
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _DualToneGenFreq1 As Double = 250.0
    Private _DualToneGenFreq2 As Double = 8000.0
    Private _DualToneGenLeveldB1 As Double = -6.0
    Private _DualToneGenLeveldB2 As Double = -18.0

    ''' <summary>
    ''' Both frequencies are clamped to 10 Hz..22 kHz, while the two levels are stored as given. The
    ''' default -6 and -18 dB become amplitudes 0.501 and 0.126 in DualToneGen, so their sum, 0.627,
    ''' bounds the peak before the master gain.
    ''' </summary>
    Function DualToneGenInit(Freq1 As Double, Freq2 As Double, LeveldB1 As Double, LeveldB2 As Double) As Integer Implements _Generator.DualToneGenInit
        If Freq1 < 10.0 Then Freq1 = 10.0
        If Freq1 > 22000.0 Then Freq1 = 22000.0
        If Freq2 < 10.0 Then Freq2 = 10.0
        If Freq2 > 22000.0 Then Freq2 = 22000.0
        _DualToneGenFreq1 = Freq1
        _DualToneGenFreq2 = Freq2
        _DualToneGenLeveldB1 = LeveldB1
        _DualToneGenLeveldB2 = LeveldB2
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_DUALTONE Then    'only re-configure when stopped; or unless it's the active generator
            DualToneGen.Init(_DualToneGenFreq1, _DualToneGenFreq2, _DualToneGenLeveldB1, _DualToneGenLeveldB2, _Fs)
        End If
        Return 0
    End Function

    Public Property DualToneGenFreq1 As Double Implements _Generator.DualToneGenFreq1
        Get
            Return _DualToneGenFreq1
        End Get
        Set(value As Double)
            ' Changing one frequency goes through DualToneGen.Freq1, which calls Init with the
            ' other three values unchanged. This restarts both tones at phase zero.
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            _DualToneGenFreq1 = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_DUALTONE Then    'only re-configure when stopped; or unless it's the active generator
                DualToneGen.Freq1 = _DualToneGenFreq1
            End If
        End Set
    End Property

    Public Property DualToneGenFreq2 As Double Implements _Generator.DualToneGenFreq2
        Get
            Return _DualToneGenFreq2
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            _DualToneGenFreq2 = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_DUALTONE Then    'only re-configure when stopped; or unless it's the active generator
                DualToneGen.Freq2 = _DualToneGenFreq2
            End If
        End Set
    End Property

    Public Property DualToneGenLeveldB1 As Double Implements _Generator.DualToneGenLeveldB1
        Get
            Return _DualToneGenLeveldB1
        End Get
        Set(value As Double)
            ' At a level of 0 dB, DualToneGen gives that tone an amplitude of 1 before the master
            ' gain. No clamp is applied, so positive values push the sum above 1.
            _DualToneGenLeveldB1 = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_DUALTONE Then    'only re-configure when stopped; or unless it's the active generator
                DualToneGen.LeveldB1 = _DualToneGenLeveldB1
            End If
        End Set
    End Property

    Public Property DualToneGenLeveldB2 As Double Implements _Generator.DualToneGenLeveldB2
        Get
            Return _DualToneGenLeveldB2
        End Get
        Set(value As Double)
            _DualToneGenLeveldB2 = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_DUALTONE Then    'only re-configure when stopped; or unless it's the active generator
                DualToneGen.LeveldB2 = _DualToneGenLeveldB2
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'SQUARE WAVE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   Freq (Hz), default: 300 Hz
    '   DutyCycle (%), default: 50%
    'Output levels:
    '   Peak: 0 dBFS
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _SquareGenFreq As Double = 300.0
    Private _SquareGenDutyCycle As Double = 50.0

    ''' <summary>
    ''' Duty cycle is a percentage clamped to 10..90, so each period stays at least a tenth high and
    ''' a tenth low. For example, 300 Hz at 48 kHz with 50% gives 80 samples at +1 and then 80 at
    ''' -1.
    ''' </summary>
    Function SquareGenInit(Freq As Double, DutyCycle As Double) As Integer Implements _Generator.SquareGenInit
        If Freq < 10.0 Then Freq = 10.0
        If Freq > 22000.0 Then Freq = 22000.0
        If DutyCycle < 10.0 Then DutyCycle = 10.0
        If DutyCycle > 90.0 Then DutyCycle = 90.0
        _SquareGenFreq = Freq
        _SquareGenDutyCycle = DutyCycle
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_SQUARE Then    'only re-configure when stopped; or unless it's the active generator
            SquareGen.Init(_SquareGenFreq, _SquareGenDutyCycle, _Fs)
        End If
        Return 0
    End Function

    Public Property SquareGenFreq As Double Implements _Generator.SquareGenFreq
        Get
            Return _SquareGenFreq
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            _SquareGenFreq = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_SQUARE Then    'only re-configure when stopped; or unless it's the active generator
                SquareGen.Freq = _SquareGenFreq
            End If
        End Set
    End Property

    Public Property SquareGenDutyCycle As Double Implements _Generator.SquareGenDutyCycle
        Get
            Return _SquareGenDutyCycle
        End Get
        Set(value As Double)
            ' This setter uses the same 10..90 clamp as SquareGenInit. SquareGen turns the value
            ' into a fraction, DutyCycle * 0.01, and compares it with the phase position within
            ' each period.
            If value < 10.0 Then value = 10.0
            If value > 90.0 Then value = 90.0
            _SquareGenDutyCycle = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_SQUARE Then    'only re-configure when stopped; or unless it's the active generator
                SquareGen.DutyCycle = _SquareGenDutyCycle
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'LINEAR SWEEP GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   SweepTime (ms), default: 3000 ms
    '   CycleTime (ms), default: 4000 ms
    '   NrCycles, default: 3 cycles
    '   AlwaysRepeat?, default: True
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    '   StartLeveldB (dB), default: 0 dB
    '   EndLeveldB (dB), default: 0 dB
    '   Envelope, default: 0 (EQ velocity); or 1 (EQ energy); or 2 (progressively shift from StartLeveldB to EndLeveldB)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _LinearSweepGenSweepTime As Integer = 3000
    Private _LinearSweepGenCycleTime As Integer = 4000
    Private _LinearSweepGenNrCycles As Integer = 3
    Private _LinearSweepGenAlwaysRepeat As Boolean = True
    Private _LinearSweepGenFreqL As Double = 20.0
    Private _LinearSweepGenFreqH As Double = 20000.0
    Private _LinearSweepGenIsBandLimited As Boolean = False
    Private _LinearSweepGenStartLeveldB As Double = 0.0
    Private _LinearSweepGenEndLeveldB As Double = 0.0
    Private _LinearSweepGenEnvelope As Integer = 0

    ''' <summary>
    ''' Enforces SweepTime of at least 500 ms, CycleTime of at least SweepTime, both band edges
    ''' within 10 Hz..22 kHz, and FreqH no lower than FreqL. NrCycles, the repeat flag, the levels
    ''' and the envelope are passed through unchecked. CycleTime minus SweepTime is the silence
    ''' after each sweep, e.g. 4000 - 3000 = 1 s.
    ''' </summary>
    Function LinearSweepGenInit(SweepTime As Integer, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean, FreqL As Double, FreqH As Double, IsBandLimited As Boolean,
                                StartLeveldB As Double, EndLeveldB As Double, Envelope As Integer) As Integer Implements _Generator.LinearSweepGenInit
        If SweepTime < 500 Then SweepTime = 500
        If CycleTime < SweepTime Then CycleTime = SweepTime
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        ' Raising FreqH to FreqL, instead of swapping the two, turns an inverted range into a
        ' single frequency, e.g. 5000 and 1000 become 5000 and 5000.
        If FreqH < FreqL Then FreqH = FreqL
        _LinearSweepGenSweepTime = SweepTime
        _LinearSweepGenCycleTime = CycleTime
        _LinearSweepGenNrCycles = NrCycles
        _LinearSweepGenAlwaysRepeat = AlwaysRepeat
        _LinearSweepGenFreqL = FreqL
        _LinearSweepGenFreqH = FreqH
        _LinearSweepGenIsBandLimited = IsBandLimited
        _LinearSweepGenStartLeveldB = StartLeveldB
        _LinearSweepGenEndLeveldB = EndLeveldB
        _LinearSweepGenEnvelope = Envelope
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
            LinearSweepGen.Init(_LinearSweepGenSweepTime, _LinearSweepGenCycleTime, _LinearSweepGenNrCycles, _LinearSweepGenAlwaysRepeat, _LinearSweepGenFreqL,
                                _LinearSweepGenFreqH, _LinearSweepGenIsBandLimited, _LinearSweepGenStartLeveldB, _LinearSweepGenEndLeveldB, _LinearSweepGenEnvelope, _Fs)
        End If
        Return 0
    End Function

    Public Property LinearSweepGenSweepTime As Integer Implements _Generator.LinearSweepGenSweepTime
        Get
            Return _LinearSweepGenSweepTime
        End Get
        Set(value As Integer)
            ' Unlike LinearSweepGenInit, which lengthens CycleTime to fit, this setter shortens
            ' the new SweepTime to the stored CycleTime. For example, requesting 5000 ms with a
            ' 4000 ms cycle stores 4000. To lengthen both, set LinearSweepGenCycleTime first.
            If value < 500 Then value = 500
            If value > _LinearSweepGenCycleTime Then value = _LinearSweepGenCycleTime
            _LinearSweepGenSweepTime = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.SweepTime = _LinearSweepGenSweepTime
            End If
        End Set
    End Property

    Public Property LinearSweepGenCycleTime As Integer Implements _Generator.LinearSweepGenCycleTime
        Get
            Return _LinearSweepGenCycleTime
        End Get
        Set(value As Integer)
            ' This is the counterpart rule: CycleTime never falls below the stored SweepTime, so
            ' the cycle buffer built by LinearSweepGen always holds the whole sweep.
            If value < _LinearSweepGenSweepTime Then value = _LinearSweepGenSweepTime
            _LinearSweepGenCycleTime = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.CycleTime = _LinearSweepGenCycleTime
            End If
        End Set
    End Property

    Public Property LinearSweepGenNrCycles As Integer Implements _Generator.LinearSweepGenNrCycles
        Get
            Return _LinearSweepGenNrCycles
        End Get
        Set(value As Integer)
            ' The value is unchecked. In LinearSweepGen, a value of 0 or less still plays one
            ' sweep before going silent, and AlwaysRepeat True ignores NrCycles completely.
            _LinearSweepGenNrCycles = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.NrCycles = _LinearSweepGenNrCycles
            End If
        End Set
    End Property

    Public Property LinearSweepGenAlwaysRepeat As Boolean Implements _Generator.LinearSweepGenAlwaysRepeat
        Get
            Return _LinearSweepGenAlwaysRepeat
        End Get
        Set(value As Boolean)
            _LinearSweepGenAlwaysRepeat = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.AlwaysRepeat = _LinearSweepGenAlwaysRepeat
            End If
        End Set
    End Property

    Public Property LinearSweepGenFreqL As Double Implements _Generator.LinearSweepGenFreqL
        Get
            Return _LinearSweepGenFreqL
        End Get
        Set(value As Double)
            ' FreqL is capped at the stored FreqH, and FreqH is floored at the stored FreqL. When
            ' moving the band upward, set FreqH before FreqL; when moving it downward, do the
            ' reverse. For example, going from 100..200 Hz to 300..400 Hz by setting FreqL first
            ' would store FreqL as 200.
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value > _LinearSweepGenFreqH Then value = _LinearSweepGenFreqH
            _LinearSweepGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.FreqL = _LinearSweepGenFreqL
            End If
        End Set
    End Property

    Public Property LinearSweepGenFreqH As Double Implements _Generator.LinearSweepGenFreqH
        Get
            Return _LinearSweepGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _LinearSweepGenFreqL Then value = _LinearSweepGenFreqL
            _LinearSweepGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.FreqH = _LinearSweepGenFreqH
            End If
        End Set
    End Property

    Public Property LinearSweepGenIsBandLimited As Boolean Implements _Generator.LinearSweepGenIsBandLimited
        Get
            Return _LinearSweepGenIsBandLimited
        End Get
        Set(value As Boolean)
            ' FreqL and FreqH shape the sweep only when this is True. Otherwise LinearSweepGen
            ' sweeps a fixed 10 Hz to 22 kHz whatever the stored edges are.
            _LinearSweepGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.IsBandLimited = _LinearSweepGenIsBandLimited
            End If
        End Set
    End Property

    Public Property LinearSweepGenStartLeveldB As Double Implements _Generator.LinearSweepGenStartLeveldB
        Get
            Return _LinearSweepGenStartLeveldB
        End Get
        Set(value As Double)
            ' The start and end levels shape the sweep only for envelope values other than 0 and
            ' 1. For those two, LinearSweepGen ignores them.
            _LinearSweepGenStartLeveldB = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.StartLeveldB = _LinearSweepGenStartLeveldB
            End If
        End Set
    End Property

    Public Property LinearSweepGenEndLeveldB As Double Implements _Generator.LinearSweepGenEndLeveldB
        Get
            Return _LinearSweepGenEndLeveldB
        End Get
        Set(value As Double)
            _LinearSweepGenEndLeveldB = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.EndLeveldB = _LinearSweepGenEndLeveldB
            End If
        End Set
    End Property

    Public Property LinearSweepGenEnvelope As Integer Implements _Generator.LinearSweepGenEnvelope
        Get
            Return _LinearSweepGenEnvelope
        End Get
        Set(value As Integer)
            ' The envelope is not range checked. LinearSweepGen treats 0 and 1 as special shapes
            ' and any other value as a dB ramp from StartLeveldB to EndLeveldB.
            _LinearSweepGenEnvelope = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_LINEAR_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                LinearSweepGen.Envelope = _LinearSweepGenEnvelope
            End If
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------------------
    'EXPONENTIAL SWEEP GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   SweepTime (ms), default: 3000 ms
    '   CycleTime (ms), default: 4000 ms
    '   NrCycles, default: 3 cycles
    '   AlwaysRepeat?, default: True
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    '   StartLeveldB (dB), default: 0 dB
    '   EndLeveldB (dB), default: 0 dB
    '   Envelope, default: 0 (EQ velocity); or 1 (EQ energy); or 2 (progressively shift from StartLeveldB to EndLeveldB)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _ExpSweepGenSweepTime As Integer = 3000
    Private _ExpSweepGenCycleTime As Integer = 4000
    Private _ExpSweepGenNrCycles As Integer = 3
    Private _ExpSweepGenAlwaysRepeat As Boolean = True
    Private _ExpSweepGenFreqL As Double = 20.0
    Private _ExpSweepGenFreqH As Double = 20000.0
    Private _ExpSweepGenIsBandLimited As Boolean = False
    Private _ExpSweepGenStartLeveldB As Double = 0.0
    Private _ExpSweepGenEndLeveldB As Double = 0.0
    Private _ExpSweepGenEnvelope As Integer = 0

    ''' <summary>
    ''' Applies the same clamps as LinearSweepGenInit. FreqH may end up equal to FreqL, and
    ''' ExpSweepGen handles that case separately as a steady tone, since an exponential sweep
    ''' between equal edges has a zero logarithmic rate.
    ''' </summary>
    Function ExpSweepGenInit(SweepTime As Integer, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean, FreqL As Double, FreqH As Double, IsBandLimited As Boolean,
                                StartLeveldB As Double, EndLeveldB As Double, Envelope As Integer) As Integer Implements _Generator.ExpSweepGenInit
        If SweepTime < 500 Then SweepTime = 500
        If CycleTime < SweepTime Then CycleTime = SweepTime
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        If FreqH < FreqL Then FreqH = FreqL
        _ExpSweepGenSweepTime = SweepTime
        _ExpSweepGenCycleTime = CycleTime
        _ExpSweepGenNrCycles = NrCycles
        _ExpSweepGenAlwaysRepeat = AlwaysRepeat
        _ExpSweepGenFreqL = FreqL
        _ExpSweepGenFreqH = FreqH
        _ExpSweepGenIsBandLimited = IsBandLimited
        _ExpSweepGenStartLeveldB = StartLeveldB
        _ExpSweepGenEndLeveldB = EndLeveldB
        _ExpSweepGenEnvelope = Envelope
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
            ExpSweepGen.Init(_ExpSweepGenSweepTime, _ExpSweepGenCycleTime, _ExpSweepGenNrCycles, _ExpSweepGenAlwaysRepeat, _ExpSweepGenFreqL,
                                _ExpSweepGenFreqH, _ExpSweepGenIsBandLimited, _ExpSweepGenStartLeveldB, _ExpSweepGenEndLeveldB, _ExpSweepGenEnvelope, _Fs)
        End If
        Return 0
    End Function

    Public Property ExpSweepGenSweepTime As Integer Implements _Generator.ExpSweepGenSweepTime
        Get
            Return _ExpSweepGenSweepTime
        End Get
        Set(value As Integer)
            ' As with the linear sweep, a value longer than the stored cycle is cut back to it.
            ' Setting ExpSweepGenCycleTime first is the only way to lengthen both.
            If value < 500 Then value = 500
            If value > _ExpSweepGenCycleTime Then value = _ExpSweepGenCycleTime
            _ExpSweepGenSweepTime = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.SweepTime = _ExpSweepGenSweepTime
            End If
        End Set
    End Property

    Public Property ExpSweepGenCycleTime As Integer Implements _Generator.ExpSweepGenCycleTime
        Get
            Return _ExpSweepGenCycleTime
        End Get
        Set(value As Integer)
            If value < _ExpSweepGenSweepTime Then value = _ExpSweepGenSweepTime
            _ExpSweepGenCycleTime = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.CycleTime = _ExpSweepGenCycleTime
            End If
        End Set
    End Property

    Public Property ExpSweepGenNrCycles As Integer Implements _Generator.ExpSweepGenNrCycles
        Get
            Return _ExpSweepGenNrCycles
        End Get
        Set(value As Integer)
            _ExpSweepGenNrCycles = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.NrCycles = _ExpSweepGenNrCycles
            End If
        End Set
    End Property

    Public Property ExpSweepGenAlwaysRepeat As Boolean Implements _Generator.ExpSweepGenAlwaysRepeat
        Get
            Return _ExpSweepGenAlwaysRepeat
        End Get
        Set(value As Boolean)
            _ExpSweepGenAlwaysRepeat = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.AlwaysRepeat = _ExpSweepGenAlwaysRepeat
            End If
        End Set
    End Property

    Public Property ExpSweepGenFreqL As Double Implements _Generator.ExpSweepGenFreqL
        Get
            Return _ExpSweepGenFreqL
        End Get
        Set(value As Double)
            ' FreqL is capped at the stored FreqH, so the order of writes matters when shifting
            ' the band. A band with FreqL equal to FreqH turns the sweep into a fixed tone when
            ' band limiting is on.
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value > _ExpSweepGenFreqH Then value = _ExpSweepGenFreqH
            _ExpSweepGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.FreqL = _ExpSweepGenFreqL
            End If
        End Set
    End Property

    Public Property ExpSweepGenFreqH As Double Implements _Generator.ExpSweepGenFreqH
        Get
            Return _ExpSweepGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _ExpSweepGenFreqL Then value = _ExpSweepGenFreqL
            _ExpSweepGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.FreqH = _ExpSweepGenFreqH
            End If
        End Set
    End Property

    Public Property ExpSweepGenIsBandLimited As Boolean Implements _Generator.ExpSweepGenIsBandLimited
        Get
            Return _ExpSweepGenIsBandLimited
        End Get
        Set(value As Boolean)
            ' When this is False, ExpSweepGen ignores the stored FreqL and FreqH and sweeps 10 Hz
            ' to 22 kHz.
            _ExpSweepGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.IsBandLimited = _ExpSweepGenIsBandLimited
            End If
        End Set
    End Property

    Public Property ExpSweepGenStartLeveldB As Double Implements _Generator.ExpSweepGenStartLeveldB
        Get
            Return _ExpSweepGenStartLeveldB
        End Get
        Set(value As Double)
            _ExpSweepGenStartLeveldB = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.StartLeveldB = _ExpSweepGenStartLeveldB
            End If
        End Set
    End Property

    Public Property ExpSweepGenEndLeveldB As Double Implements _Generator.ExpSweepGenEndLeveldB
        Get
            Return _ExpSweepGenEndLeveldB
        End Get
        Set(value As Double)
            _ExpSweepGenEndLeveldB = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.EndLeveldB = _ExpSweepGenEndLeveldB
            End If
        End Set
    End Property

    Public Property ExpSweepGenEnvelope As Integer Implements _Generator.ExpSweepGenEnvelope
        Get
            Return _ExpSweepGenEnvelope
        End Get
        Set(value As Integer)
            _ExpSweepGenEnvelope = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_EXP_SWEEP Then    'only re-configure when stopped; or unless it's the active generator
                ExpSweepGen.Envelope = _ExpSweepGenEnvelope
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'WHITE NOISE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    'Output levels:
    '   ERMS: -21.4528 dBFS
    '   Total power for a given bandwidth larger than a minimum of 630 Hz (BW >= 630 Hz)
    'Precision frequency band limiting (4th order filtering, typ transition band: < 20 Hz)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _WhiteNoiseGenFreqL As Double = 20.0
    Private _WhiteNoiseGenFreqH As Double = 20000.0
    Private _WhiteNoiseGenIsBandLimited As Boolean = False

    ''' <summary>
    ''' Band edges are clamped as for the sweeps. WhiteNoiseGen designs its filters from these edges
    ''' even while IsBandLimited is False, so turning band limiting on later needs no redesign.
    ''' </summary>
    Function WhiteNoiseGenInit(FreqL As Double, FreqH As Double, IsBandLimited As Boolean) As Integer Implements _Generator.WhiteNoiseGenInit
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        If FreqH < FreqL Then FreqH = FreqL
        _WhiteNoiseGenFreqL = FreqL
        _WhiteNoiseGenFreqH = FreqH
        _WhiteNoiseGenIsBandLimited = IsBandLimited
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_NOISE Then    'only re-configure when stopped; or unless it's the active generator
            WhiteNoiseGen.Init(_WhiteNoiseGenFreqL, _WhiteNoiseGenFreqH, _WhiteNoiseGenIsBandLimited, _Fs)
        End If
        Return 0
    End Function

    Public Property WhiteNoiseGenFreqL As Double Implements _Generator.WhiteNoiseGenFreqL
        Get
            Return _WhiteNoiseGenFreqL
        End Get
        Set(value As Double)
            ' FreqL is capped at the stored FreqH here. When raising the band, write
            ' WhiteNoiseGenFreqH first so the new low edge is not clamped down.
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value > _WhiteNoiseGenFreqH Then value = _WhiteNoiseGenFreqH
            _WhiteNoiseGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                WhiteNoiseGen.FreqL = _WhiteNoiseGenFreqL
            End If
        End Set
    End Property

    Public Property WhiteNoiseGenFreqH As Double Implements _Generator.WhiteNoiseGenFreqH
        Get
            Return _WhiteNoiseGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _WhiteNoiseGenFreqL Then value = _WhiteNoiseGenFreqL
            _WhiteNoiseGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                WhiteNoiseGen.FreqH = _WhiteNoiseGenFreqH
            End If
        End Set
    End Property

    Public Property WhiteNoiseGenIsBandLimited As Boolean Implements _Generator.WhiteNoiseGenIsBandLimited
        Get
            Return _WhiteNoiseGenIsBandLimited
        End Get
        Set(value As Boolean)
            ' Toggling band limiting restarts the noise from its fixed seed. This happens because
            ' WhiteNoiseGen.Init, reached through its IsBandLimited property, always ends in
            ' Restart.
            _WhiteNoiseGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                WhiteNoiseGen.IsBandLimited = _WhiteNoiseGenIsBandLimited
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'PINK NOISE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    'Output levels:
    '   ERMS: Typ -13 dBFS at start of generation (sample #0), typ up to -12.9 dBFS when steady state reached
    '   Total power for a given bandwidth larger than a minimum of 6.3 kHz (BW >= 6300 Hz)
    'Precision frequency band limiting (4th order filtering, typ transition band: < 20 Hz)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _PinkNoiseGenFreqL As Double = 20.0
    Private _PinkNoiseGenFreqH As Double = 20000.0
    Private _PinkNoiseGenIsBandLimited As Boolean = False

    ''' <summary>
    ''' Clamping is the same as for white noise. The pink slope comes from PinkNoiseGen's filter
    ''' bank, and these band edges only set its optional low-pass and high-pass stages.
    ''' </summary>
    Function PinkNoiseGenInit(FreqL As Double, FreqH As Double, IsBandLimited As Boolean) As Integer Implements _Generator.PinkNoiseGenInit
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        If FreqH < FreqL Then FreqH = FreqL
        _PinkNoiseGenFreqL = FreqL
        _PinkNoiseGenFreqH = FreqH
        _PinkNoiseGenIsBandLimited = IsBandLimited
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_NOISE Then    'only re-configure when stopped; or unless it's the active generator
            PinkNoiseGen.Init(_PinkNoiseGenFreqL, _PinkNoiseGenFreqH, _PinkNoiseGenIsBandLimited, _Fs)
        End If
        Return 0
    End Function

    Public Property PinkNoiseGenFreqL As Double Implements _Generator.PinkNoiseGenFreqL
        Get
            Return _PinkNoiseGenFreqL
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value > _PinkNoiseGenFreqH Then value = _PinkNoiseGenFreqH
            _PinkNoiseGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                PinkNoiseGen.FreqL = _PinkNoiseGenFreqL
            End If
        End Set
    End Property

    Public Property PinkNoiseGenFreqH As Double Implements _Generator.PinkNoiseGenFreqH
        Get
            Return _PinkNoiseGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _PinkNoiseGenFreqL Then value = _PinkNoiseGenFreqL
            _PinkNoiseGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                PinkNoiseGen.FreqH = _PinkNoiseGenFreqH
            End If
        End Set
    End Property

    Public Property PinkNoiseGenIsBandLimited As Boolean Implements _Generator.PinkNoiseGenIsBandLimited
        Get
            Return _PinkNoiseGenIsBandLimited
        End Get
        Set(value As Boolean)
            ' As with white noise, a change of this flag alone leaves the filter design as it is
            ' but restarts the noise sequence and clears the filter states.
            _PinkNoiseGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_NOISE Then    'only re-configure when stopped; or unless it's the active generator
                PinkNoiseGen.IsBandLimited = _PinkNoiseGenIsBandLimited
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'WHITE PERIODIC NOISE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    'Requires large FFT processing (fftLen, 16384 samples recommended, which would determine quasi-frequency resolution of fs/fftLen, i.e. typ 3 Hz @ 48 kHz sampling rate)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _WhitePeriodicNoiseGenFreqL As Double = 20.0
    Private _WhitePeriodicNoiseGenFreqH As Double = 20000.0
    Private _WhitePeriodicNoiseGenIsBandLimited As Boolean = False

    ''' <summary>
    ''' _fftLen is passed along with the band. A change of band alone rebuilds the buffer but keeps
    ''' the existing normalisation factor, so narrowing the band lowers the output level instead of
    ''' bringing the peak back to full scale.
    ''' </summary>
    Function WhitePeriodicNoiseGenInit(FreqL As Double, FreqH As Double, IsBandLimited As Boolean) As Integer Implements _Generator.WhitePeriodicNoiseGenInit
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        If FreqH < FreqL Then FreqH = FreqL
        _WhitePeriodicNoiseGenFreqL = FreqL
        _WhitePeriodicNoiseGenFreqH = FreqH
        _WhitePeriodicNoiseGenIsBandLimited = IsBandLimited
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_PN Then    'only re-configure when stopped; or unless it's the active generator
            WhitePeriodicNoiseGen.Init(_WhitePeriodicNoiseGenFreqL, _WhitePeriodicNoiseGenFreqH, _WhitePeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
        End If
        Return 0
    End Function

    Public Property WhitePeriodicNoiseGenFreqL As Double Implements _Generator.WhitePeriodicNoiseGenFreqL
        Get
            Return _WhitePeriodicNoiseGenFreqL
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            ' FreqL is capped at the stored FreqH. Each accepted write regenerates the whole
            ' fftLen-point buffer inside the generator, so changing both edges costs two
            ' regenerations.
            If value > _WhitePeriodicNoiseGenFreqH Then value = _WhitePeriodicNoiseGenFreqH
            _WhitePeriodicNoiseGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_PN Then    'only re-configure when stopped; or unless it's the active generator
                WhitePeriodicNoiseGen.FreqL = _WhitePeriodicNoiseGenFreqL
            End If
        End Set
    End Property

    Public Property WhitePeriodicNoiseGenFreqH As Double Implements _Generator.WhitePeriodicNoiseGenFreqH
        Get
            Return _WhitePeriodicNoiseGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _WhitePeriodicNoiseGenFreqL Then value = _WhitePeriodicNoiseGenFreqL
            _WhitePeriodicNoiseGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_PN Then    'only re-configure when stopped; or unless it's the active generator
                WhitePeriodicNoiseGen.FreqH = _WhitePeriodicNoiseGenFreqH
            End If
        End Set
    End Property

    Public Property WhitePeriodicNoiseGenIsBandLimited As Boolean Implements _Generator.WhitePeriodicNoiseGenIsBandLimited
        Get
            Return _WhitePeriodicNoiseGenIsBandLimited
        End Get
        Set(value As Boolean)
            _WhitePeriodicNoiseGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_WHITE_PN Then    'only re-configure when stopped; or unless it's the active generator
                WhitePeriodicNoiseGen.IsBandLimited = _WhitePeriodicNoiseGenIsBandLimited
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'PINK PERIODIC NOISE GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   FreqL (Hz), default: 20 Hz
    '   FreqH (Hz), defeault: 20000 Hz
    '   IsBandLimited?, default: False
    'Requires large FFT processing (fftLen, 16384 samples recommended, which would determine quasi-frequency resolution of fs/fftLen, i.e. typ 3 Hz @ 48 kHz sampling rate)
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _PinkPeriodicNoiseGenFreqL As Double = 20.0
    Private _PinkPeriodicNoiseGenFreqH As Double = 20000.0
    Private _PinkPeriodicNoiseGenIsBandLimited As Boolean = False

    ''' <summary>
    ''' The pink periodic buffer is rebuilt from a fixed seed each time, so the same settings always
    ''' produce the same noise period.
    ''' </summary>
    Function PinkPeriodicNoiseGenInit(FreqL As Double, FreqH As Double, IsBandLimited As Boolean) As Integer Implements _Generator.PinkPeriodicNoiseGenInit
        If FreqL < 10.0 Then FreqL = 10.0
        If FreqL > 22000.0 Then FreqL = 22000.0
        If FreqH < 10.0 Then FreqH = 10.0
        If FreqH > 22000.0 Then FreqH = 22000.0
        If FreqH < FreqL Then FreqH = FreqL
        _PinkPeriodicNoiseGenFreqL = FreqL
        _PinkPeriodicNoiseGenFreqH = FreqH
        _PinkPeriodicNoiseGenIsBandLimited = IsBandLimited
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_PN Then    'only re-configure when stopped; or unless it's the active generator
            PinkPeriodicNoiseGen.Init(_PinkPeriodicNoiseGenFreqL, _PinkPeriodicNoiseGenFreqH, _PinkPeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
        End If
        Return 0
    End Function

    Public Property PinkPeriodicNoiseGenFreqL As Double Implements _Generator.PinkPeriodicNoiseGenFreqL
        Get
            Return _PinkPeriodicNoiseGenFreqL
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value > _PinkPeriodicNoiseGenFreqH Then value = _PinkPeriodicNoiseGenFreqH
            _PinkPeriodicNoiseGenFreqL = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_PN Then    'only re-configure when stopped; or unless it's the active generator
                PinkPeriodicNoiseGen.FreqL = _PinkPeriodicNoiseGenFreqL
            End If
        End Set
    End Property

    Public Property PinkPeriodicNoiseGenFreqH As Double Implements _Generator.PinkPeriodicNoiseGenFreqH
        Get
            Return _PinkPeriodicNoiseGenFreqH
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            If value < _PinkPeriodicNoiseGenFreqL Then value = _PinkPeriodicNoiseGenFreqL
            _PinkPeriodicNoiseGenFreqH = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_PN Then    'only re-configure when stopped; or unless it's the active generator
                PinkPeriodicNoiseGen.FreqH = _PinkPeriodicNoiseGenFreqH
            End If
        End Set
    End Property

    Public Property PinkPeriodicNoiseGenIsBandLimited As Boolean Implements _Generator.PinkPeriodicNoiseGenIsBandLimited
        Get
            Return _PinkPeriodicNoiseGenIsBandLimited
        End Get
        Set(value As Boolean)
            _PinkPeriodicNoiseGenIsBandLimited = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_PINK_PN Then    'only re-configure when stopped; or unless it's the active generator
                PinkPeriodicNoiseGen.IsBandLimited = _PinkPeriodicNoiseGenIsBandLimited
            End If
        End Set
    End Property


    '-----------------------------------------------------------------------------------------------------------------
    'CEA-2010 STANDARD SIGNAL GENERATOR
    '-----------------------------------------------------------------------------------------------------------------
    '
    'Parameters:
    '   Freq (Hz), default: 63 Hz
    '   CycleTime (ms), default: 1000 ms
    '   NrCycles, default: 3 cycles
    '   AlwaysRepeat?, default: True
    'Duration:
    '   6.5 / Freq [s]
    '   Defines nr of cycles completed (typ 6.5)
    '
    'The CEA-2010 (Rev B) test tone signal is a single, repeating tone burst with the following characteristics:
    '   The tone is a sine wave
    '   The tone has a fade-in and fade-out ramp whose duration is 5% of the duration of the tone; the amplitude during the ramp
    '       varies according to the raised cosine (i.e., Hanning window with look ahead)
    '   The peak SPL is 96 dB (prior to any A-weighting)
    '   The total duration of the ramped tone is equal to 6.5 cycles of the test tone
    '
    '-----------------------------------------------------------------------------------------------------------------
    Private _CEA2010GenFreq As Integer = 63
    Private _CEA2010GenCycleTime As Integer = 1000
    Private _CEA2010GenNrCycles As Integer = 3
    Private _CEA2010GenAlwaysRepeat As Boolean = True

    ''' <summary>
    ''' CycleTime is raised to at least the burst length, 6500 / Freq ms (6.5 periods), e.g. 103.17
    ''' ms at 63 Hz. Storing it in the Integer field rounds this to 103, and CEA2010Gen then
    ''' stretches its cycle buffer to cover the whole burst anyway.
    ''' </summary>
    Function CEA2010GenInit(Freq As Double, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean) As Integer Implements _Generator.CEA2010GenInit
        If Freq < 10.0 Then Freq = 10.0
        If Freq > 22000.0 Then Freq = 22000.0
        If CycleTime < 6500.0 / Freq Then CycleTime = 6500.0 / Freq
        ' _CEA2010GenFreq is an Integer, so a fractional frequency is rounded when stored, with
        ' ties going to the even number; 62.5 Hz, for example, becomes 62.
        _CEA2010GenFreq = Freq
        _CEA2010GenCycleTime = CycleTime
        _CEA2010GenNrCycles = NrCycles
        _CEA2010GenAlwaysRepeat = AlwaysRepeat
        If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_CEA2010 Then    'only re-configure when stopped; or unless it's the active generator
            CEA2010Gen.Init(_CEA2010GenFreq, _CEA2010GenCycleTime, _CEA2010GenNrCycles, _CEA2010GenAlwaysRepeat, _Fs)
        End If
        Return 0
    End Function

    Public Property CEA2010GenFreq As Double Implements _Generator.CEA2010GenFreq
        Get
            Return _CEA2010GenFreq
        End Get
        Set(value As Double)
            If value < 10.0 Then value = 10.0
            If value > 22000.0 Then value = 22000.0
            ' The floor 6500 / CycleTime keeps the burst within the cycle. With the default 1000
            ' ms it is 6.5 Hz, below the 10 Hz clamp and so without effect. With a 100 ms cycle,
            ' any frequency below 65 Hz is raised to 65.
            If value < 6500.0 / _CEA2010GenCycleTime Then value = 6500.0 / _CEA2010GenCycleTime
            _CEA2010GenFreq = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_CEA2010 Then    'only re-configure when stopped; or unless it's the active generator
                CEA2010Gen.Freq = _CEA2010GenFreq
            End If
        End Set
    End Property

    Public Property CEA2010GenCycleTime As Integer Implements _Generator.CEA2010GenCycleTime
        Get
            Return _CEA2010GenCycleTime
        End Get
        Set(value As Integer)
            ' At the 63 Hz default the floor is 103.17 ms, rounded to 103 when stored in the
            ' Integer value.
            If value < 6500.0 / _CEA2010GenFreq Then value = 6500.0 / _CEA2010GenFreq
            _CEA2010GenCycleTime = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_CEA2010 Then    'only re-configure when stopped; or unless it's the active generator
                CEA2010Gen.CycleTime = _CEA2010GenCycleTime
            End If
        End Set
    End Property

    Public Property CEA2010GenNrCycles As Integer Implements _Generator.CEA2010GenNrCycles
        Get
            Return _CEA2010GenNrCycles
        End Get
        Set(value As Integer)
            ' The value is unchecked. In CEA2010Gen, 0 or less still plays a single burst, and
            ' AlwaysRepeat True overrides it.
            _CEA2010GenNrCycles = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_CEA2010 Then    'only re-configure when stopped; or unless it's the active generator
                CEA2010Gen.NrCycles = _CEA2010GenNrCycles
            End If
        End Set
    End Property

    Public Property CEA2010GenAlwaysRepeat As Boolean Implements _Generator.CEA2010GenAlwaysRepeat
        Get
            Return _CEA2010GenAlwaysRepeat
        End Get
        Set(value As Boolean)
            _CEA2010GenAlwaysRepeat = value
            If _State = GEN_STATE_STOPPED Or _Type <> GEN_TYPE_CEA2010 Then    'only re-configure when stopped; or unless it's the active generator
                CEA2010Gen.AlwaysRepeat = _CEA2010GenAlwaysRepeat
            End If
        End Set
    End Property


    ''' <summary>
    ''' Writes NrSamples values into Samples starting at Offset and always returns 0; the array must
    ''' hold at least Offset + NrSamples elements. While running, it renders the block from
    ''' ActualType, then checks for a pending type or parameter change. If there is one it
    ''' crossfades; otherwise it applies the smoothed master gain.
    ''' </summary>
    Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
        Dim i As Integer
        Dim Delta, CurrentGain As Double
        Dim ramp1, ramp2 As Integer
        Dim ParamsChanged As Boolean

        If _State = GEN_STATE_RUNNING Then

            ParamsChanged = False
            Select Case ActualType
                Case GEN_TYPE_SINE
                    SineGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_DUALTONE
                    DualToneGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_SQUARE
                    SquareGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_LINEAR_SWEEP
                    LinearSweepGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_EXP_SWEEP
                    ExpSweepGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_WHITE_NOISE
                    WhiteNoiseGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_PINK_NOISE
                    PinkNoiseGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_WHITE_PN
                    WhitePeriodicNoiseGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_PINK_PN
                    PinkPeriodicNoiseGen.GetSamples(Samples, Offset, NrSamples)
                Case GEN_TYPE_CEA2010
                    CEA2010Gen.GetSamples(Samples, Offset, NrSamples)
                ' This is reached only for a type value outside 0..9, which the Type setter lets
                ' through when the value is negative.
                Case Else                                                               'all silence
                    For i = 0 To NrSamples - 1
                        Samples(i + Offset) = 0.0
                    Next
            End Select

            ' ActualType advances only after the old generator has rendered the whole block. The
            ' first ramp1 of those old samples become the fade-out section below.
            If ActualType <> _Type Then             'fading-out on a type change
                ParamsChanged = True
                ActualType = _Type
            End If

            'fading-out on parameter value change
            Select Case ActualType
                ' A stored field that differs from the now-active generator's own value means a
                ' setter ran while that generator was playing. Init brings it in line, and
                ' ParamsChanged requests the fade. This also covers sample rate and fftLen changes
                ' made while running.
                Case GEN_TYPE_SINE
                    ' Exact comparison works because, after a matching Init, the generator holds
                    ' the very value taken from the stored field.
                    If SineGen.SampleRate <> _Fs Or SineGen.Freq <> _SineGenFreq Then
                        SineGen.Init(_SineGenFreq, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_DUALTONE
                    If DualToneGen.SampleRate <> _Fs Or
                            DualToneGen.Freq1 <> _DualToneGenFreq1 Or DualToneGen.Freq2 <> _DualToneGenFreq2 Or DualToneGen.LeveldB1 <> _DualToneGenLeveldB1 Or DualToneGen.LeveldB2 <> _DualToneGenLeveldB2 Then
                        DualToneGen.Init(_DualToneGenFreq1, _DualToneGenFreq2, _DualToneGenLeveldB1, _DualToneGenLeveldB2, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_SQUARE
                    If SquareGen.SampleRate <> _Fs Or
                            SquareGen.Freq <> _SquareGenFreq Or SquareGen.DutyCycle <> _SquareGenDutyCycle Then
                        SquareGen.Init(_SquareGenFreq, _SquareGenDutyCycle, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_LINEAR_SWEEP
                    If LinearSweepGen.SampleRate <> _Fs Or
                            LinearSweepGen.SweepTime <> _LinearSweepGenSweepTime Or LinearSweepGen.CycleTime <> _LinearSweepGenCycleTime Or LinearSweepGen.NrCycles <> _LinearSweepGenNrCycles Or LinearSweepGen.AlwaysRepeat <> _LinearSweepGenAlwaysRepeat Or
                            LinearSweepGen.FreqL <> _LinearSweepGenFreqL Or LinearSweepGen.FreqH <> _LinearSweepGenFreqH Or LinearSweepGen.IsBandLimited <> _LinearSweepGenIsBandLimited Or
                            LinearSweepGen.StartLeveldB <> _LinearSweepGenStartLeveldB Or LinearSweepGen.EndLeveldB <> _LinearSweepGenEndLeveldB Or LinearSweepGen.Envelope <> _LinearSweepGenEnvelope Then
                        LinearSweepGen.Init(_LinearSweepGenSweepTime, _LinearSweepGenCycleTime, _LinearSweepGenNrCycles, _LinearSweepGenAlwaysRepeat, _LinearSweepGenFreqL,
                                                _LinearSweepGenFreqH, _LinearSweepGenIsBandLimited, _LinearSweepGenStartLeveldB, _LinearSweepGenEndLeveldB, _LinearSweepGenEnvelope, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_EXP_SWEEP
                    If ExpSweepGen.SampleRate <> _Fs Or
                            ExpSweepGen.SweepTime <> _ExpSweepGenSweepTime Or ExpSweepGen.CycleTime <> _ExpSweepGenCycleTime Or ExpSweepGen.NrCycles <> _ExpSweepGenNrCycles Or ExpSweepGen.AlwaysRepeat <> _ExpSweepGenAlwaysRepeat Or
                            ExpSweepGen.FreqL <> _ExpSweepGenFreqL Or ExpSweepGen.FreqH <> _ExpSweepGenFreqH Or ExpSweepGen.IsBandLimited <> _ExpSweepGenIsBandLimited Or
                            ExpSweepGen.StartLeveldB <> _ExpSweepGenStartLeveldB Or ExpSweepGen.EndLeveldB <> _ExpSweepGenEndLeveldB Or ExpSweepGen.Envelope <> _ExpSweepGenEnvelope Then
                        ExpSweepGen.Init(_ExpSweepGenSweepTime, _ExpSweepGenCycleTime, _ExpSweepGenNrCycles, _ExpSweepGenAlwaysRepeat, _ExpSweepGenFreqL,
                                                _ExpSweepGenFreqH, _ExpSweepGenIsBandLimited, _ExpSweepGenStartLeveldB, _ExpSweepGenEndLeveldB, _ExpSweepGenEnvelope, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_WHITE_NOISE
                    If WhiteNoiseGen.SampleRate <> _Fs Or WhiteNoiseGen.FreqL <> _WhiteNoiseGenFreqL Or WhiteNoiseGen.FreqH <> _WhiteNoiseGenFreqH Or WhiteNoiseGen.IsBandLimited <> _WhiteNoiseGenIsBandLimited Then
                        WhiteNoiseGen.Init(_WhiteNoiseGenFreqL, _WhiteNoiseGenFreqH, _WhiteNoiseGenIsBandLimited, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_PINK_NOISE
                    If PinkNoiseGen.SampleRate <> _Fs Or PinkNoiseGen.FreqL <> _PinkNoiseGenFreqL Or PinkNoiseGen.FreqH <> _PinkNoiseGenFreqH Or PinkNoiseGen.IsBandLimited <> _PinkNoiseGenIsBandLimited Then
                        PinkNoiseGen.Init(_PinkNoiseGenFreqL, _PinkNoiseGenFreqH, _PinkNoiseGenIsBandLimited, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_WHITE_PN
                    If WhitePeriodicNoiseGen.SampleRate <> _Fs Or WhitePeriodicNoiseGen.fftLen <> _fftLen Or WhitePeriodicNoiseGen.FreqL <> _WhitePeriodicNoiseGenFreqL Or WhitePeriodicNoiseGen.FreqH <> _WhitePeriodicNoiseGenFreqH Or WhitePeriodicNoiseGen.IsBandLimited <> _WhitePeriodicNoiseGenIsBandLimited Then
                        WhitePeriodicNoiseGen.Init(_WhitePeriodicNoiseGenFreqL, _WhitePeriodicNoiseGenFreqH, _WhitePeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_PINK_PN
                    If PinkPeriodicNoiseGen.SampleRate <> _Fs Or PinkPeriodicNoiseGen.fftLen <> _fftLen Or PinkPeriodicNoiseGen.FreqL <> _PinkPeriodicNoiseGenFreqL Or PinkPeriodicNoiseGen.FreqH <> _PinkPeriodicNoiseGenFreqH Or PinkPeriodicNoiseGen.IsBandLimited <> _PinkPeriodicNoiseGenIsBandLimited Then
                        PinkPeriodicNoiseGen.Init(_PinkPeriodicNoiseGenFreqL, _PinkPeriodicNoiseGenFreqH, _PinkPeriodicNoiseGenIsBandLimited, _fftLen, _Fs)
                        ParamsChanged = True
                    End If
                Case GEN_TYPE_CEA2010
                    ' CEA2010Gen.Freq is a Double that received the Integer field's value. After a
                    ' matching Init the two compare equal, so no fade is triggered by the type
                    ' difference alone.
                    If CEA2010Gen.SampleRate <> _Fs Or CEA2010Gen.Freq <> _CEA2010GenFreq Or CEA2010Gen.CycleTime <> _CEA2010GenCycleTime Or CEA2010Gen.NrCycles <> _CEA2010GenNrCycles Or CEA2010Gen.AlwaysRepeat <> _CEA2010GenAlwaysRepeat Then
                        CEA2010Gen.Init(_CEA2010GenFreq, _CEA2010GenCycleTime, _CEA2010GenNrCycles, _CEA2010GenAlwaysRepeat, _Fs)
                        ParamsChanged = True
                    End If
            End Select

            ' The first ramp1 samples still hold the old output and are faded down. The active
            ' generator is restarted and writes from Offset + ramp1 onward, which is faded back
            ' up. With a gain of 0.1 and Delta 0.001, the fade-out reaches zero after 100 samples
            ' and stays there for the other 900; the fade-in then climbs back to 0.1 in 100
            ' samples.
            If ParamsChanged Then
                CurrentGain = ActualGain      'fade-out; and fade-in if gain increases
                ' With 1000-sample ramps, a block of 2048 or more holds both ramps and leaves at
                ' least 48 samples at full ActualGain.
                ramp1 = 1000
                ramp2 = 1000
                Delta = 0.001
                ' Blocks under 2048 samples use 500-sample ramps at twice the step, and blocks
                ' under 1000 ramps of half the block. Both ramps then fit in the block, and a gain
                ' of 1.0 still reaches zero.
                If NrSamples < 2048 Then
                    ' For example, a 512-sample block gives ramp1 = ramp2 = 256 and Delta = 1/256,
                    ' while a 1500-sample block gives 500 and 0.002.
                    ramp1 = Math.Min(500, NrSamples \ 2)
                    ramp2 = ramp1
                    Delta = 1.0 / ramp1
                End If
                ' Restart also covers a pure type switch in which no parameter differed, so the
                ' incoming signal always begins at its start. For a parameter change, Init has
                ' already restarted the generator, and this call repeats that harmlessly.
                Select Case ActualType
                    Case GEN_TYPE_SINE
                        SineGen.Restart()
                        SineGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_DUALTONE
                        DualToneGen.Restart()
                        DualToneGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_SQUARE
                        SquareGen.Restart()
                        SquareGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_LINEAR_SWEEP
                        LinearSweepGen.Restart()
                        LinearSweepGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_EXP_SWEEP
                        ExpSweepGen.Restart()
                        ExpSweepGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_WHITE_NOISE
                        WhiteNoiseGen.Restart()
                        WhiteNoiseGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_PINK_NOISE
                        PinkNoiseGen.Restart()
                        PinkNoiseGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_WHITE_PN
                        WhitePeriodicNoiseGen.Restart()
                        WhitePeriodicNoiseGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_PINK_PN
                        PinkPeriodicNoiseGen.Restart()
                        PinkPeriodicNoiseGen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                    Case GEN_TYPE_CEA2010
                        CEA2010Gen.Restart()
                        CEA2010Gen.GetSamples(Samples, Offset + ramp1, NrSamples - ramp1)
                End Select

                ' CurrentGain starts at ActualGain and is clamped at 0. A lower gain therefore reaches
                ' silence sooner and stays there for the rest of ramp1.
                For i = 0 To ramp1 - 1
                    CurrentGain -= Delta
                    If CurrentGain < 0.0 Then CurrentGain = 0.0
                    Samples(i + Offset) *= CurrentGain
                Next
                ' The fade-in is capped at ActualGain, not TargetGain. A level change that is
                ' pending during this block therefore waits for a later block's gain smoothing.
                For i = ramp1 To ramp1 + ramp2 - 1
                    CurrentGain += Delta
                    If CurrentGain > ActualGain Then CurrentGain = ActualGain
                    Samples(i + Offset) *= CurrentGain
                Next
                ' Samples after both ramps are scaled by ActualGain, which this branch never
                ' changes.
                For i = ramp1 + ramp2 To NrSamples - 1
                    Samples(i + Offset) *= ActualGain
                Next
            Else
                ' Delta is computed once per block from the remaining gap, so the gap closes in
                ' one step only for blocks of 1000 samples or more. With 256-sample blocks going
                ' from 0.1 to 1.0, the first block ends at 0.3304, and the next block uses the
                ' smaller Delta 0.00067, giving a slowing approach.
                Delta = Math.Abs(ActualGain - TargetGain) * 0.001   'smooth gain change: 1000 samples
                For i = 0 To NrSamples - 1
                    ' The clamps stop exactly on TargetGain, so later blocks compute Delta 0 and
                    ' leave the gain steady.
                    If ActualGain > TargetGain Then
                        ActualGain -= Delta
                        If ActualGain < TargetGain Then ActualGain = TargetGain
                    ElseIf ActualGain < TargetGain Then
                        ActualGain += Delta
                        If ActualGain > TargetGain Then ActualGain = TargetGain
                    End If
                    Samples(i + Offset) *= ActualGain
                Next
            End If

        Else
            ' When not running, no generator is called, so their read positions and cycle counts
            ' do not advance. Starting again reinitialises all of them through the State setter.
            For i = 0 To NrSamples - 1
                Samples(i + Offset) = 0.0
            Next
        End If

        Return 0

    End Function


    ''' <summary>
    ''' Produces a unit-amplitude sine computed directly from the sample index: sample n is sin(W0 *
    ''' n), with no running phase accumulator, so rounding does not build up from block to block.
    ''' Any change of rate or frequency goes through Init, which restarts at n = 0.
    ''' </summary>
    Friend Class SineGenerator

        Private _Fs As Double = 48000.0
        Private _Freq As Double = 1000.0

        Private SamplesCounter As Long = 0
        ''' <summary>
        ''' Field initialisers run in declaration order, so this uses the defaults 1000 Hz and 48
        ''' kHz: W0 = 2π·1000/48000 ≈ 0.1309 rad per sample, a 48-sample period.
        ''' </summary>
        Private W0 As Double = 2 * Math.PI * _Freq / _Fs


        Sub Init(Freq As Double, SampleRate As Double)
            _Freq = Freq
            _Fs = SampleRate
            W0 = 2 * Math.PI * _Freq / _Fs
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                ' The inequality test skips Init when the same value is written again, so such a
                ' write causes no restart and no phase jump.
                If value <> _Fs Then
                    Init(_Freq, value)
                End If
            End Set
        End Property


        Property Freq As Double
            Get
                Return _Freq
            End Get
            Set(value As Double)
                If value <> _Freq Then
                    Init(value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer

            For i = 0 To NrSamples - 1
                ' SamplesCounter is a Long, so the index does not overflow on long runs.
                ' SamplesCounter + i is a Long that is converted to Double for the product with
                ' W0.
                Samples(i + Offset) = Math.Sin(W0 * (SamplesCounter + i))
            Next
            SamplesCounter += NrSamples

            Return 0
        End Function

    End Class


    ''' <summary>
    ''' Sums two sines, each with its own angular step and a linear amplitude from dB. Both are
    ''' computed from the absolute sample index, so after Restart both tones start again at phase
    ''' zero.
    ''' </summary>
    Friend Class DualToneGenerator

        Private _Fs As Double = 48000.0
        Private _Freq1 As Double = 250.0
        Private _Freq2 As Double = 8000.0
        Private _LeveldB1 As Double = -6
        Private _LeveldB2 As Double = -18

        Private SamplesCounter As Long = 0
        Private W1, W2 As Double
        Private Level1, Level2 As Double

        ''' <summary>
        ''' W1, W2 and the two levels have no initialisers, so the constructor derives them from the
        ''' default fields (250 Hz, 8 kHz, -6 dB, -18 dB). GetSamples would otherwise produce
        ''' silence until the first Init.
        ''' </summary>
        Sub New()
            W1 = 2 * Math.PI * _Freq1 / _Fs
            W2 = 2 * Math.PI * _Freq2 / _Fs
            Level1 = 10 ^ (_LeveldB1 * 0.05)
            Level2 = 10 ^ (_LeveldB2 * 0.05)
        End Sub


        Sub Init(Freq1 As Double, Freq2 As Double, LeveldB1 As Double, LeveldB2 As Double, SampleRate As Double)
            _Fs = SampleRate
            _Freq1 = Freq1
            _Freq2 = Freq2
            _LeveldB1 = LeveldB1
            _LeveldB2 = LeveldB2
            W1 = 2 * Math.PI * _Freq1 / _Fs
            W2 = 2 * Math.PI * _Freq2 / _Fs
            Level1 = 10 ^ (_LeveldB1 * 0.05)
            Level2 = 10 ^ (_LeveldB2 * 0.05)
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_Freq1, _Freq2, _LeveldB1, _LeveldB2, value)
                End If
            End Set
        End Property


        Property Freq1 As Double
            Get
                Return _Freq1
            End Get
            Set(value As Double)
                If value <> _Freq1 Then
                    Init(value, _Freq2, _LeveldB1, _LeveldB2, _Fs)
                End If
            End Set
        End Property


        Property Freq2 As Double
            Get
                Return _Freq2
            End Get
            Set(value As Double)
                If value <> _Freq2 Then
                    Init(_Freq1, value, _LeveldB1, _LeveldB2, _Fs)
                End If
            End Set
        End Property


        Property LeveldB1 As Double
            Get
                Return _LeveldB1
            End Get
            Set(value As Double)
                If value <> _LeveldB1 Then
                    Init(_Freq1, _Freq2, value, _LeveldB2, _Fs)
                End If
            End Set
        End Property


        Property LeveldB2 As Double
            Get
                Return _LeveldB2
            End Get
            Set(value As Double)
                If value <> _LeveldB2 Then
                    Init(_Freq1, _Freq2, _LeveldB1, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer

            For i = 0 To NrSamples - 1
                ' At 250 Hz and 48 kHz, W1 ≈ 0.0327 rad per sample, giving one period every 192
                ' samples; at 8 kHz, W2 gives one period every 6 samples.
                Samples(i + Offset) = Level1 * Math.Sin(W1 * (SamplesCounter + i)) + Level2 * Math.Sin(W2 * (SamplesCounter + i))
            Next
            SamplesCounter += NrSamples

            Return 0
        End Function

    End Class


    ''' <summary>
    ''' Produces a two-level ±1 wave. The fractional part of n * Freq / Fs gives the position within
    ''' the current period, and the output is +1 for the first DutyFraction of each period and -1
    ''' for the rest. Edges fall on whole samples, with no band limiting.
    ''' </summary>
    Friend Class SquareGenerator

        Private _Fs As Double = 48000.0
        Private _Freq As Double = 1000.0
        Private _DutyCycle As Double = 50

        Private SamplesCounter As Long = 0
        ''' <summary>
        ''' Defaults of 1000 Hz and 50% give Ratio = 1/48 and DutyFraction 0.5 until Init supplies
        ''' the outer values.
        ''' </summary>
        Private DutyFraction As Double = _DutyCycle * 0.01
        Private Ratio As Double = _Freq / _Fs

        Sub Init(Freq As Double, DutyCycle As Double, SampleRate As Double)
            _Freq = Freq
            _DutyCycle = DutyCycle
            _Fs = SampleRate
            DutyFraction = _DutyCycle * 0.01
            Ratio = _Freq / _Fs
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_Freq, _DutyCycle, value)
                End If
            End Set
        End Property


        Property Freq As Double
            Get
                Return _Freq
            End Get
            Set(value As Double)
                If value <> _Freq Then
                    Init(value, _DutyCycle, _Fs)
                End If
            End Set
        End Property


        Property DutyCycle As Double
            Get
                Return _DutyCycle
            End Get
            Set(value As Double)
                If value <> _DutyCycle Then
                    Init(_Freq, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim Phase As Double
            Dim j As Integer

            For j = 0 To NrSamples - 1
                ' Subtracting Floor leaves a value in [0, 1). For example, at Ratio 0.00625 (300
                ' Hz at 48 kHz), sample 90 has phase 0.5625, which is not below 0.5, so it outputs
                ' -1.
                Phase = (SamplesCounter + j) * Ratio - Math.Floor((SamplesCounter + j) * Ratio)
                If Phase < DutyFraction Then
                    Samples(j + Offset) = 1.0
                Else
                    Samples(j + Offset) = -1.0
                End If
            Next
            SamplesCounter += NrSamples

            Return 0
        End Function

    End Class


    ''' <summary>
    ''' Precomputes one cycle, a faded sweep followed by silence, into SweepBuffer and plays it a
    ''' set number of times or forever. Init regenerates the buffer only when something that shapes
    ''' it changed. The constructor builds the buffer from the field defaults, so GetSamples works
    ''' before the first Init.
    ''' </summary>
    Friend Class LinearSweepGenerator

        Private _Fs As Double = 48000.0
        Private _AlwaysRepeat As Boolean = True
        Private _StartLeveldB As Double = 0.0
        Private _EndLeveldB As Double = 0.0
        Private _Envelope As Integer = 0
        Private _IsBandLimited As Boolean = False
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _SweepTime As Integer = 3000
        Private _CycleTime As Integer = 4000
        Private _NrCycles As Integer = 3

        ''' <summary>
        ''' CycleLength is the SweepBuffer length in samples. SamplesCounter is the read position
        ''' into it, parked at CycleLength once playback has finished.
        ''' </summary>
        Private CycleLength As Integer
        Private SamplesCounter As Integer = 0
        Private CyclesCounter As Integer = 0
        Private SweepBuffer() As Double

        Sub New()
            Generate()
        End Sub


        ''' <summary>
        ''' Each changed setting is copied and marks the buffer as stale. Restart at the end always
        ''' rewinds the read position and cycle count, even when nothing changed.
        ''' </summary>
        Sub Init(SweepTime As Integer, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean, FreqL As Double, FreqH As Double, IsBandLimited As Boolean, StartLeveldB As Double, EndLeveldB As Double, Envelope As Integer, SampleRate As Double)
            Dim re_generate As Boolean = False
            If SweepTime <> _SweepTime Then
                _SweepTime = SweepTime
                re_generate = True
            End If
            If _CycleTime <> CycleTime Then
                _CycleTime = CycleTime
                re_generate = True
            End If
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If IsBandLimited <> _IsBandLimited Then
                _IsBandLimited = IsBandLimited
                re_generate = True
            End If
            If StartLeveldB <> _StartLeveldB Then
                _StartLeveldB = StartLeveldB
                re_generate = True
            End If
            If EndLeveldB <> _EndLeveldB Then
                _EndLeveldB = EndLeveldB
                re_generate = True
            End If
            If Envelope <> _Envelope Then
                _Envelope = Envelope
                re_generate = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
            End If
            ' The playback settings are copied without regenerating, since GetSamples reads them
            ' at each cycle end.
            _NrCycles = NrCycles
            _AlwaysRepeat = AlwaysRepeat
            If re_generate Then
                Generate()
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, value)
                End If
            End Set
        End Property


        Property SweepTime As Integer
            Get
                Return _SweepTime
            End Get
            Set(value As Integer)
                ' Each setter passes all current values back through Init with one of them
                ' replaced. Writing the same value does nothing and so keeps the read position.
                If value <> _SweepTime Then
                    Init(value, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property CycleTime As Integer
            Get
                Return _CycleTime
            End Get
            Set(value As Integer)
                If value <> _CycleTime Then
                    Init(_SweepTime, value, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property NrCycles As Integer
            Get
                Return _NrCycles
            End Get
            Set(value As Integer)
                If value <> _NrCycles Then
                    Init(_SweepTime, _CycleTime, value, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property AlwaysRepeat As Boolean
            Get
                Return _AlwaysRepeat
            End Get
            Set(value As Boolean)
                If value <> _AlwaysRepeat Then
                    Init(_SweepTime, _CycleTime, _NrCycles, value, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, value, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, value, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, value, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property StartLeveldB As Double
            Get
                Return _StartLeveldB
            End Get
            Set(value As Double)
                If value <> _StartLeveldB Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, value, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property EndLeveldB As Double
            Get
                Return _EndLeveldB
            End Get
            Set(value As Double)
                If value <> _EndLeveldB Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, value, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property Envelope As Integer
            Get
                Return _Envelope
            End Get
            Set(value As Integer)
                If value <> _Envelope Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            CyclesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            ' Reads SweepBuffer from the saved position. On reaching CycleLength it counts a cycle
            ' and either wraps to 0 or parks at CycleLength, after which every sample is 0 until
            ' Restart. For example, with NrCycles 3 and AlwaysRepeat False, the first two cycle
            ' ends wrap; the third makes CyclesCounter 3, which is not below 3, so output stops.
            Dim i As Integer = SamplesCounter
            Dim j As Integer

            For j = 0 To NrSamples - 1
                If i < CycleLength Then
                    Samples(j + Offset) = SweepBuffer(i)
                    i += 1
                    If i = CycleLength Then
                        CyclesCounter += 1
                        If _AlwaysRepeat Or CyclesCounter < _NrCycles Then
                            i = 0
                        Else
                            ' With NrCycles at 0 or below, the first cycle end already fails the
                            ' test above, so exactly one sweep plays.
                            i = CycleLength
                        End If
                    End If
                Else
                    Samples(j + Offset) = 0.0
                End If
            Next
            SamplesCounter = i

            Return 0
        End Function


        ''' <summary>
        ''' Builds SweepData lasting SweepTime ms (3000 ms at 48 kHz gives 144000 samples), then
        ''' copies it into a SweepBuffer lasting CycleTime ms and fills the rest with zeros.
        ''' </summary>
        Private Sub Generate()

            Dim SweepSlope, FadeInValue, FadeOutValue, LevelSlope, FreqSlope, CurrentFreq As Double
            Dim i As Integer
            Dim SweepLength As Integer = CInt(_SweepTime * 0.001 * _Fs)
            Dim SweepData(0 To SweepLength - 1) As Double
            Dim freq1, freq2, w1, w2 As Double
            Dim Phase, LevelLin As Double

            ' Without band limiting the sweep spans a fixed 10 Hz to 22 kHz, whatever FreqL and
            ' FreqH hold.
            freq1 = 10.0
            freq2 = 22000.0
            If _IsBandLimited Then
                freq1 = _FreqL
                freq2 = _FreqH
            End If

            w1 = 2.0 * Math.PI * freq1 / _Fs
            w2 = 2.0 * Math.PI * freq2 / _Fs

            ' Phase = (w1 + SweepSlope * i) * i = w1*i + (w2 - w1) * i² / (2 * SweepLength). Its
            ' change per sample is w1 + (w2 - w1) * i / SweepLength, so the instantaneous
            ' frequency rises linearly from freq1 to freq2.
            SweepSlope = 0.5 * (w2 - w1) / SweepLength

            Select Case Envelope
                Case 0
                    For i = 0 To SweepLength - 1
                        Phase = (w1 + SweepSlope * i) * i
                        SweepData(i) = Math.Sin(Phase)
                    Next
                ' Amplitude sqrt(20 / f), capped at 1, falls 3 dB per octave: 1 at 20 Hz and
                ' below, 0.5 at 80 Hz, and about 0.0316 (-30 dB) at 20 kHz. CurrentFreq advances
                ' by equal steps to match the linear sweep.
                Case 1
                    CurrentFreq = freq1
                    FreqSlope = (freq2 - freq1) / SweepLength
                    For i = 0 To SweepLength - 1
                        Phase = (w1 + SweepSlope * i) * i
                        LevelLin = Math.Sqrt(20.0 / CurrentFreq)
                        If LevelLin > 1.0 Then LevelLin = 1.0
                        SweepData(i) = LevelLin * Math.Sin(Phase)
                        CurrentFreq += FreqSlope
                    Next
                ' Any other envelope value ramps the level linearly in dB. For example, going from
                ' 0 to -20 dB passes -10 dB (amplitude 0.316) at the midpoint of the sweep.
                Case Else
                    LevelSlope = (_EndLeveldB - _StartLeveldB) / SweepLength
                    For i = 0 To SweepLength - 1
                        Phase = (w1 + SweepSlope * i) * i
                        LevelLin = 10 ^ ((_StartLeveldB + LevelSlope * i) * 0.05)
                        SweepData(i) = LevelLin * Math.Sin(Phase)
                    Next
            End Select

            ' Fixed 250-sample linear fades are applied: the fade-in multiplies sample 0 by 0.004
            ' and reaches 1.0 at sample 249, and the fade-out starts at 0.996 and reaches 0 on the
            ' last sample. The sweep must hold at least 250 samples; the 500 ms minimum in the
            ' outer class gives 24000 at 48 kHz.
            FadeInValue = 0.0
            For i = 0 To 250 - 1
                FadeInValue += 0.004
                SweepData(i) *= FadeInValue
            Next
            FadeOutValue = 1.0
            For i = (SweepLength - 250) To SweepLength - 1
                FadeOutValue -= 0.004
                SweepData(i) *= FadeOutValue
            Next

            ' CycleTime 4000 ms at 48 kHz gives 192000 samples, leaving 48000 samples (1 s) of
            ' silence after a 3000 ms sweep. A cycle shorter than the sweep is stretched to the
            ' sweep length.
            CycleLength = CInt(_CycleTime * 0.001 * _Fs)
            If CycleLength < SweepLength Then CycleLength = SweepLength
            ReDim SweepBuffer(0 To CycleLength - 1)

            For i = 0 To SweepLength - 1
                SweepBuffer(i) = SweepData(i)
            Next
            For i = SweepLength To CycleLength - 1
                SweepBuffer(i) = 0.0
            Next

        End Sub

    End Class


    ''' <summary>
    ''' Uses the same buffer, playback and Init scheme as LinearSweepGenerator, but the frequency
    ''' rises exponentially, so each octave takes the same time.
    ''' </summary>
    Friend Class ExpSweepGenerator

        Private _Fs As Double = 48000.0
        Private _IsBandLimited As Boolean = False
        Private _AlwaysRepeat As Boolean = True
        Private _StartLeveldB As Double = 0.0
        Private _EndLeveldB As Double = 0.0
        Private _Envelope As Integer = 0
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _SweepTime As Integer = 3000
        Private _CycleTime As Integer = 4000
        Private _NrCycles As Integer = 3

        Private CycleLength As Integer
        Private SamplesCounter As Integer = 0
        Private CyclesCounter As Integer = 0
        Private SweepBuffer() As Double

        Sub New()
            Generate()
        End Sub


        Sub Init(SweepTime As Integer, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean, FreqL As Double, FreqH As Double, IsBandLimited As Boolean, StartLeveldB As Double, EndLeveldB As Double, Envelope As Integer, SampleRate As Double)
            Dim re_generate As Boolean = False
            If SweepTime <> _SweepTime Then
                _SweepTime = SweepTime
                re_generate = True
            End If
            If _CycleTime <> CycleTime Then
                _CycleTime = CycleTime
                re_generate = True
            End If
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If IsBandLimited <> _IsBandLimited Then
                _IsBandLimited = IsBandLimited
                re_generate = True
            End If
            If StartLeveldB <> _StartLeveldB Then
                _StartLeveldB = StartLeveldB
                re_generate = True
            End If
            If EndLeveldB <> _EndLeveldB Then
                _EndLeveldB = EndLeveldB
                re_generate = True
            End If
            If Envelope <> _Envelope Then
                _Envelope = Envelope
                re_generate = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
            End If
            _NrCycles = NrCycles
            _AlwaysRepeat = AlwaysRepeat
            If re_generate Then
                Generate()
            End If
            Restart()
        End Sub

        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, value)
                End If
            End Set
        End Property


        Property SweepTime As Integer
            Get
                Return _SweepTime
            End Get
            Set(value As Integer)
                If value <> _SweepTime Then
                    Init(value, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property CycleTime As Integer
            Get
                Return _CycleTime
            End Get
            Set(value As Integer)
                If value <> _CycleTime Then
                    Init(_SweepTime, value, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property NrCycles As Integer
            Get
                Return _NrCycles
            End Get
            Set(value As Integer)
                If value <> _NrCycles Then
                    Init(_SweepTime, _CycleTime, value, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property AlwaysRepeat As Boolean
            Get
                Return _AlwaysRepeat
            End Get
            Set(value As Boolean)
                If value <> _AlwaysRepeat Then
                    Init(_SweepTime, _CycleTime, _NrCycles, value, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, value, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, value, _IsBandLimited, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, value, _StartLeveldB, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property StartLeveldB As Double
            Get
                Return _StartLeveldB
            End Get
            Set(value As Double)
                If value <> _StartLeveldB Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, value, _EndLeveldB, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property EndLeveldB As Double
            Get
                Return _EndLeveldB
            End Get
            Set(value As Double)
                If value <> _EndLeveldB Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, value, _Envelope, _Fs)
                End If
            End Set
        End Property


        Property Envelope As Integer
            Get
                Return _Envelope
            End Get
            Set(value As Integer)
                If value <> _Envelope Then
                    Init(_SweepTime, _CycleTime, _NrCycles, _AlwaysRepeat, _FreqL, _FreqH, _IsBandLimited, _StartLeveldB, _EndLeveldB, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            CyclesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer = SamplesCounter
            Dim j As Integer

            For j = 0 To NrSamples - 1
                If i < CycleLength Then
                    Samples(j + Offset) = SweepBuffer(i)
                    i += 1
                    If i = CycleLength Then
                        CyclesCounter += 1
                        If _AlwaysRepeat Or CyclesCounter < _NrCycles Then
                            i = 0
                        Else
                            i = CycleLength
                        End If
                    End If
                Else
                    Samples(j + Offset) = 0.0
                End If
            Next
            SamplesCounter = i

            Return 0
        End Function


        Private Sub Generate()

            Dim SweepSlope, FadeInValue, FadeOutValue, InvSweepSlope, LevelSlope, ExpFactor, CurrentFreq As Double
            Dim i As Integer
            Dim SweepLength As Integer = CInt(_SweepTime * 0.001 * _Fs)
            Dim SweepData(0 To SweepLength - 1) As Double
            Dim freq1, freq2, w1, w2 As Double
            Dim Phase, LevelLin As Double

            freq1 = 10.0
            freq2 = 22000.0
            If _IsBandLimited Then
                freq1 = _FreqL
                freq2 = _FreqH
            End If

            ' Equal edges would make Log(freq2 / freq1) zero and SweepSlope infinite, so this
            ' branch writes a steady tone at freq1 with the matching envelope instead. It is
            ' reached only with band limiting on and FreqL equal to FreqH.
            If freq2 = freq1 Then
                w1 = 2.0 * Math.PI * freq1 / _Fs

                Select Case Envelope
                    Case 0
                        For i = 0 To SweepLength - 1
                            Phase = w1 * i
                            SweepData(i) = Math.Sin(Phase)
                        Next
                    Case 1
                        LevelLin = Math.Sqrt(20.0 / freq1)
                        If LevelLin > 1.0 Then LevelLin = 1.0
                        For i = 0 To SweepLength - 1
                            Phase = w1 * i
                            SweepData(i) = LevelLin * Math.Sin(Phase)
                        Next
                    Case Else
                        ' With a single frequency, this envelope holds StartLeveldB for the whole
                        ' tone, and EndLeveldB is not used.
                        LevelLin = 10 ^ (_StartLeveldB * 0.05)
                        For i = 0 To SweepLength - 1
                            Phase = w1 * i
                            SweepData(i) = LevelLin * Math.Sin(Phase)
                        Next
                End Select

            Else
                w1 = 2.0 * Math.PI * freq1 / _Fs
                w2 = 2.0 * Math.PI * freq2 / _Fs
                ' InvSweepSlope is the rise in log-frequency per sample. Going from 10 Hz to 22
                ' kHz over 144000 samples gives Log(2200)/144000 ≈ 5.35e-5, so each octave takes
                ' Log(2)/5.35e-5 ≈ 12970 samples, about 0.27 s at 48 kHz.
                InvSweepSlope = Math.Log(freq2 / freq1) / SweepLength
                SweepSlope = 1 / InvSweepSlope

                Select Case Envelope
                    Case 0
                        For i = 0 To SweepLength - 1
                            ' Phase = w1 * (exp(i*k) - 1) / k is the running sum of w1 * exp(i*k),
                            ' so the instantaneous frequency is freq1 * exp(i*k). It starts at
                            ' freq1 with phase 0 and would reach freq2 at i = SweepLength.
                            Phase = w1 * (Math.Exp(i * InvSweepSlope) - 1) * SweepSlope
                            SweepData(i) = Math.Sin(Phase)
                        Next
                    Case 1
                        For i = 0 To SweepLength - 1
                            ExpFactor = Math.Exp(i * InvSweepSlope)
                            Phase = w1 * (ExpFactor - 1) * SweepSlope
                            ' CurrentFreq follows the exponential frequency directly, so the
                            ' sqrt(20 / f) level tracks the actual instantaneous frequency at
                            ' every sample.
                            CurrentFreq = freq1 * ExpFactor
                            LevelLin = Math.Sqrt(20.0 / CurrentFreq)
                            If LevelLin > 1.0 Then LevelLin = 1.0
                            SweepData(i) = LevelLin * Math.Sin(Phase)
                        Next
                    Case Else
                        LevelSlope = (_EndLeveldB - _StartLeveldB) / SweepLength
                        For i = 0 To SweepLength - 1
                            Phase = w1 * (Math.Exp(i * InvSweepSlope) - 1) * SweepSlope
                            LevelLin = 10 ^ ((_StartLeveldB + LevelSlope * i) * 0.05)
                            SweepData(i) = LevelLin * Math.Sin(Phase)
                        Next
                End Select

            End If

            FadeInValue = 0.0
            For i = 0 To 250 - 1
                FadeInValue += 0.004
                SweepData(i) *= FadeInValue
            Next
            FadeOutValue = 1.0
            For i = (SweepLength - 250) To SweepLength - 1
                FadeOutValue -= 0.004
                SweepData(i) *= FadeOutValue
            Next

            CycleLength = CInt(_CycleTime * 0.001 * _Fs)
            If CycleLength < SweepLength Then CycleLength = SweepLength
            ReDim SweepBuffer(0 To CycleLength - 1)

            For i = 0 To SweepLength - 1
                SweepBuffer(i) = SweepData(i)
            Next
            For i = SweepLength To CycleLength - 1
                SweepBuffer(i) = 0.0
            Next

        End Sub

    End Class


    ''' <summary>
    ''' Produces uniform random samples in [-1, 1), optionally passed in place through a low-pass
    ''' and then a high-pass biquad. The random generator and the filter states are reset together
    ''' in Restart, so every restart produces the same output sequence.
    ''' </summary>
    Friend Class WhiteNoiseGenerator

        Private _Fs As Double = 48000.0
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _IsBandLimited As Boolean = False

        Private Rnd As Random
        ''' <summary>
        ''' Both filter objects are configured by mIIR.FilterGenDFII in Generate, and their s1 and
        ''' s2 values are cleared in Restart.
        ''' </summary>
        Private LowPassFilter As New mIIR.biQuadDFII
        Private HighPassFilter As New mIIR.biQuadDFII

        Sub New()
            Generate()
        End Sub


        Sub Init(FreqL As Double, FreqH As Double, IsBandLimited As Boolean, SampleRate As Double)
            Dim re_generate As Boolean = False
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
            End If
            ' IsBandLimited is copied without marking regeneration, because Generate uses only
            ' FreqL, FreqH and the sample rate.
            _IsBandLimited = IsBandLimited
            If re_generate Then
                Generate()
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_FreqL, _FreqH, _IsBandLimited, value)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(value, _FreqH, _IsBandLimited, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_FreqL, value, _IsBandLimited, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_FreqL, _FreqH, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            ' The fixed seed 1234 makes the noise reproducible, since every Restart replays the
            ' same sequence. Clearing s1 and s2 keeps the earlier signal's filter memory out of
            ' the restarted output.
            Rnd = New Random(1234)
            LowPassFilter.s1 = 0
            LowPassFilter.s2 = 0
            HighPassFilter.s1 = 0
            HighPassFilter.s2 = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer

            For i = 0 To NrSamples - 1
                ' 2 * NextDouble - 1 maps the [0, 1) range of NextDouble onto [-1, 1).
                Samples(i + Offset) = 2.0 * Rnd.NextDouble - 1.0
            Next
            If _IsBandLimited Then
                ' Filtering runs in place, with the same array and Offset as both input and
                ' output, and the low-pass stage runs before the high-pass stage.
                mIIR.FilterDFII(Samples, Offset, Samples, Offset, LowPassFilter, NrSamples)
                mIIR.FilterDFII(Samples, Offset, Samples, Offset, HighPassFilter, NrSamples)
            End If
            Return 0
        End Function


        Private Sub Generate()
            ' Both filters are designed whether or not band limiting is on: a low-pass with cutoff
            ' FreqH and a high-pass with cutoff FreqL, each with Q 0.707.
            mIIR.FilterGenDFII(LowPassFilter, mIIR.IIR_TYPE_LOWPASS_Q, _FreqH, 0.707, 0.0, _Fs)
            mIIR.FilterGenDFII(HighPassFilter, mIIR.IIR_TYPE_HIGHPASS_Q, _FreqL, 0.707, 0.0, _Fs)
        End Sub

    End Class


    ''' <summary>
    ''' Produces pink noise from a bank of one-pole filters fed by one shared uniform white source.
    ''' Each s(k) decays at its own rate, and their sum plus a direct term tilts the spectrum
    ''' downward with frequency. Band limiting reuses the biquad pair of the white noise design.
    ''' </summary>
    Friend Class PinkNoiseGenerator

        Private _Fs As Double = 48000.0
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _IsBandLimited As Boolean = False

        Private Rnd As Random
        ''' <summary>
        ''' s(0) to s(5) hold the one-pole filter states. s(6) holds the previous sample's white
        ''' value times 0.115926, because it is updated after the output sum.
        ''' </summary>
        Private s(0 To 6) As Double
        Private LowPassFilter As New mIIR.biQuadDFII
        Private HighPassFilter As New mIIR.biQuadDFII

        Sub New()
            Generate()
        End Sub


        Sub Init(FreqL As Double, FreqH As Double, IsBandLimited As Boolean, SampleRate As Double)
            Dim re_generate As Boolean = False
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
            End If
            _IsBandLimited = IsBandLimited
            If re_generate Then
                Generate()
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_FreqL, _FreqH, _IsBandLimited, value)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(value, _FreqH, _IsBandLimited, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_FreqL, value, _IsBandLimited, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_FreqL, _FreqH, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            Dim i As Integer

            Rnd = New Random(1234)
            For i = 0 To 6
                s(i) = 0.0
            Next
            LowPassFilter.s1 = 0
            LowPassFilter.s2 = 0
            HighPassFilter.s1 = 0
            HighPassFilter.s2 = 0

            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim White As Double
            Dim j As Integer

            For j = 0 To NrSamples - 1
                ' 0.2416 * NextDouble - 0.1208 gives white values spread uniformly over [-0.1208,
                ' 0.1208).
                White = 0.2416 * Rnd.NextDouble - 0.1208
                ' The poles run from 0.99886 down to 0.55, each with a shorter time constant than
                ' the last. At 48 kHz the slowest sits near (1 - 0.99886) * 48000 / 2π ≈ 8.7 Hz,
                ' and s(5) uses a negative pole, -0.7616.
                s(0) = 0.99886 * s(0) + White * 0.0555179
                s(1) = 0.99332 * s(1) + White * 0.0750759
                s(2) = 0.969 * s(2) + White * 0.153852
                s(3) = 0.8665 * s(3) + White * 0.3104856
                s(4) = 0.55 * s(4) + White * 0.5329522
                s(5) = -0.7616 * s(5) - White * 0.016898
                ' The sum is taken before s(6) is overwritten, so the s(6) term adds the white
                ' input delayed by one sample.
                Samples(j + Offset) = s(0) + s(1) + s(2) + s(3) + s(4) + s(5) + s(6) + White * 0.5362
                s(6) = White * 0.115926
            Next
            If _IsBandLimited Then
                mIIR.FilterDFII(Samples, Offset, Samples, Offset, LowPassFilter, NrSamples)
                mIIR.FilterDFII(Samples, Offset, Samples, Offset, HighPassFilter, NrSamples)
            End If

            Return 0
        End Function


        Private Sub Generate()
            mIIR.FilterGenDFII(LowPassFilter, mIIR.IIR_TYPE_LOWPASS_Q, _FreqH, 0.707, 0.0, _Fs)
            mIIR.FilterGenDFII(HighPassFilter, mIIR.IIR_TYPE_HIGHPASS_Q, _FreqL, 0.707, 0.0, _Fs)
        End Sub

    End Class


    ''' <summary>
    ''' Builds one fftLen-sample period of noise with a flat magnitude spectrum and random phases,
    ''' then loops it. The output therefore repeats exactly every fftLen samples, about 0.341 s for
    ''' 16384 at 48 kHz. All the work happens in Generate; GetSamples only reads the buffer.
    ''' </summary>
    Friend Class WhitePeriodicNoiseGenerator

        Private _Fs As Double = 48000.0
        Private _fftLen As Integer = 16384
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _IsBandLimited As Boolean = False

        ''' <summary>
        ''' InvNormFact scales the buffer so that the full-band version peaks at exactly 1. Only
        ''' fftLen and sample rate changes recompute it.
        ''' </summary>
        Private InvNormFact As Double = 1.0
        Private SamplesCounter As Integer = 0
        Private NoiseBuffer() As Double

        Sub New()
            Generate(True)
        End Sub


        ''' <summary>
        ''' Changes of band or IsBandLimited rebuild the buffer with the existing InvNormFact. Only
        ''' fftLen and sample rate changes, which move the bin frequencies, redo the normalisation
        ''' pass.
        ''' </summary>
        Sub Init(FreqL As Double, FreqH As Double, IsBandLimited As Boolean, fftLen As Integer, SampleRate As Double)
            Dim re_generate As Boolean = False
            Dim re_normalize As Boolean = False
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If IsBandLimited <> _IsBandLimited Then
                _IsBandLimited = IsBandLimited
                re_generate = True
            End If
            If fftLen <> _fftLen Then
                _fftLen = fftLen
                re_generate = True
                re_normalize = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
                re_normalize = True
            End If
            If re_generate Then
                Generate(re_normalize)
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_FreqL, _FreqH, _IsBandLimited, _fftLen, value)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(value, _FreqH, _IsBandLimited, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_FreqL, value, _IsBandLimited, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_FreqL, _FreqH, value, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property fftLen As Integer
            Get
                Return _fftLen
            End Get
            Set(value As Integer)
                If value <> _fftLen Then
                    Init(_FreqL, _FreqH, _IsBandLimited, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            Return 0
        End Function


        ''' <summary>
        ''' Reads circularly: SamplesCounter wraps at _fftLen, which matches the NoiseBuffer length
        ''' set in Generate, and the position carries over from block to block.
        ''' </summary>
        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer

            For i = 0 To NrSamples - 1
                Samples(i + Offset) = NoiseBuffer(SamplesCounter)
                SamplesCounter += 1
                If SamplesCounter = _fftLen Then SamplesCounter = 0
            Next

            Return 0
        End Function


        ''' <summary>
        ''' The spectrum arrays are interleaved, with bin k's real part at 2k and its imaginary part
        ''' at 2k+1. Bins 1 to fftLen/2 - 1 get unit magnitude and a random phase, and bin fftLen -
        ''' k is set to the conjugate of bin k, so the transform gives a real signal. Index 0 and
        ''' the middle bin at fftLen are zeroed.
        ''' </summary>
        Private Sub Generate(IsNormGenNeeded As Boolean)

            Dim ifftFromFreqL, ifftToFreqH, ifftBinCnt As Integer
            Dim sFFT(0 To 2 * _fftLen - 1) As Double
            Dim Theta, Max, Value As Double
            Dim i As Integer
            Dim Rnd As Random
            Dim FFTout(0 To 2 * _fftLen - 1) As Double
            Dim sIFFT(0 To 2 * _fftLen - 1) As Double

            ReDim NoiseBuffer(0 To _fftLen - 1)
            ifftBinCnt = _fftLen \ 2
            If IsNormGenNeeded Then     'normalization generation
                ' The normalisation pass always covers the full 10 Hz to 22 kHz. At 16384 points
                ' and 48 kHz that is bins ceil(3.41) = 4 through floor(7509.3) = 7509, spaced 2.93
                ' Hz apart.
                ifftFromFreqL = CInt(Math.Ceiling(10 * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(22000 * _fftLen / _Fs))
                ' Both passes reseed with 1234 and draw one phase per bin in the same order. Every
                ' bin kept in the signal pass therefore has the same phase as in the normalisation
                ' pass, and the band-limited buffer is the full-band one with bins removed, scaled
                ' by the same factor.
                Rnd = New Random(1234)
                sFFT(0) = 0.0
                sFFT(1) = 0.0
                sFFT(_fftLen) = 0.0
                sFFT(_fftLen + 1) = 0.0
                For i = 1 To ifftBinCnt - 1
                    ' Theta = -4π * u covers two full turns of the circle, which still gives a
                    ' uniformly distributed phase.
                    Theta = -4 * Math.PI * Rnd.NextDouble
                    If i < ifftFromFreqL Or i > ifftToFreqH Then
                        sFFT(2 * i) = 0.0
                        sFFT(2 * i + 1) = 0.0
                        sFFT(2 * (_fftLen - i)) = 0.0
                        sFFT(2 * (_fftLen - i) + 1) = 0.0
                    Else
                        sFFT(2 * i) = Math.Cos(Theta)
                        sFFT(2 * i + 1) = Math.Sin(Theta)
                        sFFT(2 * (_fftLen - i)) = sFFT(2 * i)
                        sFFT(2 * (_fftLen - i) + 1) = -sFFT(2 * i + 1)
                    End If
                Next

                mDSP.cFFT(sFFT, _fftLen, FFTout, sIFFT, _fftLen, True)
                ' The peak of the real parts, read at even indices, sets InvNormFact = 1 / Max.
                Max = Math.Abs(sIFFT(0))
                For i = 1 To _fftLen - 1
                    Value = Math.Abs(sIFFT(2 * i))
                    If Max < Value Then
                        Max = Value
                    End If
                Next

                InvNormFact = 1 / Max
            End If

            If _IsBandLimited Then  'signal generator
                ' With band limiting, 20 Hz to 20 kHz at 16384 points and 48 kHz keeps bins
                ' ceil(6.83) = 7 through floor(6826.7) = 6826.
                ifftFromFreqL = CInt(Math.Ceiling(_FreqL * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(_FreqH * _fftLen / _Fs))
            Else
                ifftFromFreqL = CInt(Math.Ceiling(10 * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(22000 * _fftLen / _Fs))
            End If
            ' When both edges fall between two bins, the top is raised so one bin remains. For
            ' example, FreqL = FreqH = 1000 Hz gives 342 and 341, leaving only bin 342 at about
            ' 1002 Hz.
            If ifftToFreqH < ifftFromFreqL Then ifftToFreqH = ifftFromFreqL
            Rnd = New Random(1234)
            sFFT(0) = 0.0
            sFFT(1) = 0.0
            sFFT(_fftLen) = 0.0
            sFFT(_fftLen + 1) = 0.0
            For i = 1 To ifftBinCnt - 1
                Theta = -4 * Math.PI * Rnd.NextDouble
                If i < ifftFromFreqL Or i > ifftToFreqH Then
                    sFFT(2 * i) = 0.0
                    sFFT(2 * i + 1) = 0.0
                    sFFT(2 * (_fftLen - i)) = 0.0
                    sFFT(2 * (_fftLen - i) + 1) = 0.0
                Else
                    sFFT(2 * i) = Math.Cos(Theta)
                    sFFT(2 * i + 1) = Math.Sin(Theta)
                    sFFT(2 * (_fftLen - i)) = sFFT(2 * i)
                    sFFT(2 * (_fftLen - i) + 1) = -sFFT(2 * i + 1)
                End If
            Next

            mDSP.cFFT(sFFT, _fftLen, FFTout, sIFFT, _fftLen, True)
            For i = 0 To _fftLen - 1
                ' Only the real parts at even indices are kept, scaled by the factor from the
                ' full-band pass.
                NoiseBuffer(i) = sIFFT(2 * i) * InvNormFact
            Next

        End Sub

    End Class


    ''' <summary>
    ''' Built the same way as WhitePeriodicNoiseGenerator, except that each bin's magnitude falls as
    ''' 1/sqrt(f), giving a pink spectrum in a repeating fftLen-sample buffer.
    ''' </summary>
    Friend Class PinkPeriodicNoiseGenerator

        Private _Fs As Double = 48000.0
        Private _fftLen As Integer = 16384
        Private _FreqL As Double = 20.0
        Private _FreqH As Double = 20000.0
        Private _IsBandLimited As Boolean = False

        Private InvNormFact As Double = 1.0
        Private SamplesCounter As Integer = 0
        Private NoiseBuffer() As Double

        Sub New()
            Generate(True)
        End Sub


        Sub Init(FreqL As Double, FreqH As Double, IsBandLimited As Boolean, fftLen As Integer, SampleRate As Double)
            Dim re_generate As Boolean = False
            Dim re_normalize As Boolean = False
            If FreqL <> _FreqL Then
                _FreqL = FreqL
                re_generate = True
            End If
            If FreqH <> _FreqH Then
                _FreqH = FreqH
                re_generate = True
            End If
            If IsBandLimited <> _IsBandLimited Then
                _IsBandLimited = IsBandLimited
                re_generate = True
            End If
            If fftLen <> _fftLen Then
                _fftLen = fftLen
                re_generate = True
                re_normalize = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
                re_normalize = True
            End If
            If re_generate Then
                Generate(re_normalize)
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_FreqL, _FreqH, _IsBandLimited, _fftLen, value)
                End If
            End Set
        End Property


        Property FreqL As Double
            Get
                Return _FreqL
            End Get
            Set(value As Double)
                If value <> _FreqL Then
                    Init(value, _FreqH, _IsBandLimited, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property FreqH As Double
            Get
                Return _FreqH
            End Get
            Set(value As Double)
                If value <> _FreqH Then
                    Init(_FreqL, value, _IsBandLimited, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property IsBandLimited As Boolean
            Get
                Return _IsBandLimited
            End Get
            Set(value As Boolean)
                If value <> _IsBandLimited Then
                    Init(_FreqL, _FreqH, value, _fftLen, _Fs)
                End If
            End Set
        End Property


        Property fftLen As Integer
            Get
                Return _fftLen
            End Get
            Set(value As Integer)
                If value <> _fftLen Then
                    Init(_FreqL, _FreqH, _IsBandLimited, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            Return 0
        End Function


        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer

            For i = 0 To NrSamples - 1
                Samples(i + Offset) = NoiseBuffer(SamplesCounter)
                SamplesCounter += 1
                If SamplesCounter = _fftLen Then SamplesCounter = 0
            Next

            Return 0
        End Function


        Private Sub Generate(IsNormGenNeeded As Boolean)

            Dim ifftFromFreqL, ifftToFreqH, ifftBinCnt As Integer
            Dim spectrum(0 To 2 * _fftLen - 1) As Double
            Dim Theta, Magnitude, Max, Value As Double
            Dim i As Integer
            Dim Rnd As Random
            Dim sFFT() As Double
            Dim sIFFT(0 To 2 * _fftLen - 1) As Double

            ReDim NoiseBuffer(0 To _fftLen - 1)
            ReDim sFFT(0 To 2 * _fftLen - 1)
            ifftBinCnt = _fftLen \ 2
            If IsNormGenNeeded Then     'normalization generation
                ifftFromFreqL = CInt(Math.Ceiling(10 * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(22000 * _fftLen / _Fs))
                Rnd = New Random(1234)
                spectrum(0) = 0.0
                spectrum(1) = 0.0
                spectrum(_fftLen) = 0.0
                spectrum(_fftLen + 1) = 0.0
                For i = 1 To ifftBinCnt - 1
                    Theta = -4 * Math.PI * Rnd.NextDouble
                    ' Bin i lies at f = i * Fs / fftLen, so this magnitude is sqrt(20 / f), capped
                    ' at 1 up to 20 Hz. At 16384 points and 48 kHz, bin 4 (11.7 Hz) is capped, bin
                    ' 7 (20.5 Hz) gets 0.988, and bin 6826 (20 kHz) about 0.0316.
                    Magnitude = Math.Sqrt(20 * _fftLen / (i * _Fs))
                    If Magnitude > 1.0 Then Magnitude = 1.0
                    If i < ifftFromFreqL Or i > ifftToFreqH Then
                        spectrum(2 * i) = 0.0
                        spectrum(2 * i + 1) = 0.0
                        spectrum(2 * (_fftLen - i)) = 0.0
                        spectrum(2 * (_fftLen - i) + 1) = 0.0
                    Else
                        spectrum(2 * i) = Magnitude * Math.Cos(Theta)
                        spectrum(2 * i + 1) = Magnitude * Math.Sin(Theta)
                        spectrum(2 * (_fftLen - i)) = spectrum(2 * i)
                        spectrum(2 * (_fftLen - i) + 1) = -spectrum(2 * i + 1)
                    End If
                Next
                mDSP.cFFT(spectrum, _fftLen, sFFT, sIFFT, _fftLen, True)
                Max = Math.Abs(sIFFT(0))
                For i = 1 To _fftLen - 1
                    Value = Math.Abs(sIFFT(2 * i))
                    If Max < Value Then
                        Max = Value
                    End If
                Next

                ' The factor comes from the full-band pink buffer, so a narrower band loses the
                ' energy of the removed bins. Removing low bins lowers the level most per bin,
                ' because they carry the largest magnitudes.
                InvNormFact = 1 / Max
            End If

            If _IsBandLimited Then  'signal generator
                ifftFromFreqL = CInt(Math.Ceiling(_FreqL * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(_FreqH * _fftLen / _Fs))
            Else
                ifftFromFreqL = CInt(Math.Ceiling(10 * _fftLen / _Fs))
                ifftToFreqH = CInt(Math.Floor(22000 * _fftLen / _Fs))
            End If
            If ifftToFreqH < ifftFromFreqL Then ifftToFreqH = ifftFromFreqL
            Rnd = New Random(1234)
            spectrum(0) = 0.0
            spectrum(1) = 0.0
            spectrum(_fftLen) = 0.0
            spectrum(_fftLen + 1) = 0.0
            For i = 1 To ifftBinCnt - 1
                Theta = -4 * Math.PI * Rnd.NextDouble
                Magnitude = Math.Sqrt(20 * _fftLen / (i * _Fs))
                If Magnitude > 1.0 Then Magnitude = 1.0
                If i < ifftFromFreqL Or i > ifftToFreqH Then
                    spectrum(2 * i) = 0.0
                    spectrum(2 * i + 1) = 0.0
                    spectrum(2 * (_fftLen - i)) = 0.0
                    spectrum(2 * (_fftLen - i) + 1) = 0.0
                Else
                    spectrum(2 * i) = Magnitude * Math.Cos(Theta)
                    spectrum(2 * i + 1) = Magnitude * Math.Sin(Theta)
                    spectrum(2 * (_fftLen - i)) = spectrum(2 * i)
                    spectrum(2 * (_fftLen - i) + 1) = -spectrum(2 * i + 1)
                End If
            Next
            mDSP.cFFT(spectrum, _fftLen, sFFT, sIFFT, _fftLen, True)
            For i = 0 To _fftLen - 1
                NoiseBuffer(i) = sIFFT(2 * i) * InvNormFact
            Next

        End Sub

    End Class


    ''' <summary>
    ''' Precomputes one cycle, a 6.5-period sine burst under a raised-cosine envelope followed by
    ''' silence, and plays it with the same cycle counting as the sweep generators.
    ''' </summary>
    Friend Class CEA2010Generator

        Private _Fs As Double = 48000.0
        Private _AlwaysRepeat As Boolean = True
        Private _Freq As Double = 63
        Private _CycleTime As Integer = 1000
        Private _NrCycles As Integer = 3

        Private CycleLength As Integer
        Private SamplesCounter As Integer = 0
        Private CyclesCounter As Integer = 0
        Private CeaBuffer() As Double

        Sub New()
            Generate()
        End Sub


        ''' <summary>
        ''' Freq arrives as an Integer, so the Double field holds a whole number of hertz. The burst
        ''' is regenerated only when the frequency, cycle time or rate change.
        ''' </summary>
        Sub Init(Freq As Integer, CycleTime As Integer, NrCycles As Integer, AlwaysRepeat As Boolean, SampleRate As Double)
            Dim re_generate As Boolean = False
            If Freq <> _Freq Then
                _Freq = Freq
                re_generate = True
            End If
            If _CycleTime <> CycleTime Then
                _CycleTime = CycleTime
                re_generate = True
            End If
            If SampleRate <> _Fs Then
                _Fs = SampleRate
                re_generate = True
            End If
            _NrCycles = NrCycles
            _AlwaysRepeat = AlwaysRepeat
            If re_generate Then
                Generate()
            End If
            Restart()
        End Sub


        Property SampleRate As Double
            Get
                Return _Fs
            End Get
            Set(value As Double)
                If value <> _Fs Then
                    Init(_Freq, _CycleTime, _NrCycles, _AlwaysRepeat, value)
                End If
            End Set
        End Property


        Property Freq As Double
            Get
                Return _Freq
            End Get
            Set(value As Double)
                If value <> _Freq Then
                    Init(value, _CycleTime, _NrCycles, _AlwaysRepeat, _Fs)
                End If
            End Set
        End Property


        Property CycleTime As Integer
            Get
                Return _CycleTime
            End Get
            Set(value As Integer)
                If value <> _CycleTime Then
                    Init(_Freq, value, _NrCycles, _AlwaysRepeat, _Fs)
                End If
            End Set
        End Property


        Property NrCycles As Integer
            Get
                Return _NrCycles
            End Get
            Set(value As Integer)
                If value <> _NrCycles Then
                    Init(_Freq, _CycleTime, value, _AlwaysRepeat, _Fs)
                End If
            End Set
        End Property


        Property AlwaysRepeat As Boolean
            Get
                Return _AlwaysRepeat
            End Get
            Set(value As Boolean)
                If value <> _AlwaysRepeat Then
                    Init(_Freq, _CycleTime, _NrCycles, value, _Fs)
                End If
            End Set
        End Property


        Function Restart() As Integer
            SamplesCounter = 0
            CyclesCounter = 0
            Return 0
        End Function


        ''' <summary>
        ''' Uses the same stop rule as the sweeps: after NrCycles bursts, unless AlwaysRepeat is
        ''' True, the position parks at CycleLength and zeros follow until Restart.
        ''' </summary>
        Function GetSamples(ByRef Samples() As Double, Offset As Integer, NrSamples As Integer) As Integer
            Dim i As Integer = SamplesCounter
            Dim j As Integer

            For j = 0 To NrSamples - 1
                If i < CycleLength Then
                    Samples(j + Offset) = CeaBuffer(i)
                    i += 1
                    If i = CycleLength Then
                        CyclesCounter += 1
                        If _AlwaysRepeat Or CyclesCounter < _NrCycles Then
                            i = 0
                        Else
                            i = CycleLength
                        End If
                    End If
                Else
                    Samples(j + Offset) = 0.0
                End If
            Next
            SamplesCounter = i

            Return 0
        End Function


        ''' <summary>
        ''' CeaLen = 6.5 * Fs / Freq, e.g. 6.5 * 48000 / 63 = 4952.4, rounded to 4952 samples (about
        ''' 103 ms).
        ''' </summary>
        Private Sub Generate()

            Dim BurstPeriods As Double = 6.5
            Dim EnvelopeRatio As Double = 1.0 / BurstPeriods
            Dim i As Integer
            Dim CeaLen As Integer = CInt(BurstPeriods * _Fs / _Freq)
            Dim BurstData(0 To CeaLen - 1) As Double
            Dim W0 As Double = 2 * Math.PI * _Freq / _Fs

            For i = 0 To CeaLen - 1
                ' The envelope 0.5 * (1 - cos(i * W0 / 6.5)) completes one cosine period over the
                ' 6.5 tone periods. It starts at 0, peaks at 1 mid-burst and returns to 0 at the
                ' end, so the burst begins and ends without a step.
                BurstData(i) = 0.5 * (1.0 - Math.Cos(i * W0 * EnvelopeRatio)) * Math.Sin(i * W0)
            Next

            ' The default 1000 ms gives 48000 samples, so a 4952-sample burst at 63 Hz is followed
            ' by 43048 zeros. A cycle shorter than the burst, such as one the outer rounding can
            ' produce, is extended to CeaLen.
            CycleLength = CInt(_CycleTime * 0.001 * _Fs)
            If CycleLength < CeaLen Then CycleLength = CeaLen
            ReDim CeaBuffer(0 To CycleLength - 1)

            For i = 0 To CeaLen - 1
                CeaBuffer(i) = BurstData(i)
            Next
            For i = CeaLen To CycleLength - 1
                CeaBuffer(i) = 0.0
            Next

        End Sub

    End Class


End Class
