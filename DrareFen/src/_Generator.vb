''' <summary>
''' Declares the signal generator interface. Type and the common LeveldB and Mute apply to the
''' generator as a whole, and every other property belongs to one signal kind. Each kind also has an
''' Init function whose parameters repeat that kind's properties in the same order, so a whole
''' configuration is set in one call. LeveldB, Mute and Type have no Init counterpart and are set
''' only through their properties.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _Generator


    ''' <summary>
    ''' Type is an Int32; the interface does not tie its values to the signal kinds below.
    ''' </summary>
    Property Type() As Int32
    'Common
    Property LeveldB() As Double
    Property Mute() As Boolean
    'Sine
    Property SineGenFreq() As Double

    'Dual Tone
    Property DualToneGenFreq1() As Double
    ''' <summary>
    ''' The dual-tone Init takes both frequencies first and both levels after, in this property
    ''' order.
    ''' </summary>
    Property DualToneGenFreq2() As Double
    Property DualToneGenLeveldB1() As Double
    Property DualToneGenLeveldB2() As Double

    'Square
    Property SquareGenFreq() As Double
    Property SquareGenDutyCycle() As Double

    'Linear Sweep
    Property LinearSweepGenSweepTime() As Int32
    ''' <summary>
    ''' The linear and exponential sweeps have identical property sets, and their Init functions
    ''' share the same ten-parameter signature.
    ''' </summary>
    Property LinearSweepGenCycleTime() As Int32
    Property LinearSweepGenNrCycles() As Int32
    Property LinearSweepGenAlwaysRepeat() As Boolean
    Property LinearSweepGenFreqL() As Double
    Property LinearSweepGenFreqH() As Double
    Property LinearSweepGenIsBandLimited() As Boolean
    Property LinearSweepGenStartLeveldB() As Double
    Property LinearSweepGenEndLeveldB() As Double
    Property LinearSweepGenEnvelope() As Int32

    'Log Sweep
    Property ExpSweepGenSweepTime() As Int32
    Property ExpSweepGenCycleTime() As Int32
    Property ExpSweepGenNrCycles() As Int32
    Property ExpSweepGenAlwaysRepeat() As Boolean
    Property ExpSweepGenFreqL() As Double
    Property ExpSweepGenFreqH() As Double
    Property ExpSweepGenIsBandLimited() As Boolean
    Property ExpSweepGenStartLeveldB() As Double
    Property ExpSweepGenEndLeveldB() As Double
    Property ExpSweepGenEnvelope() As Int32

    'White Periodic Noise

    Property WhitePeriodicNoiseGenFreqL() As Double
    ''' <summary>
    ''' The four noise kinds each use only a frequency pair and a band-limit switch.
    ''' </summary>
    Property WhitePeriodicNoiseGenFreqH() As Double
    Property WhitePeriodicNoiseGenIsBandLimited() As Boolean

    'Pink Periodic Noise
    Property PinkPeriodicNoiseGenFreqL() As Double
    Property PinkPeriodicNoiseGenFreqH() As Double
    Property PinkPeriodicNoiseGenIsBandLimited() As Boolean

    'White Noise
    Property WhiteNoiseGenFreqL() As Double
    Property WhiteNoiseGenFreqH() As Double
    Property WhiteNoiseGenIsBandLimited() As Boolean

    'Pink Noise
    Property PinkNoiseGenFreqL() As Double
    Property PinkNoiseGenFreqH() As Double
    Property PinkNoiseGenIsBandLimited() As Boolean

    'CEA2010 Periodic Noise
    Property CEA2010GenFreq() As Double
    ''' <summary>
    ''' CycleTime and NrCycles are Int32, like the sweep time settings.
    ''' </summary>
    Property CEA2010GenCycleTime() As Int32
    Property CEA2010GenNrCycles() As Int32
    Property CEA2010GenAlwaysRepeat() As Boolean

    'Generator Init Functions
    Function SineGenInit(ByVal Freq As Double) As Int32
    Function DualToneGenInit(ByVal Freq1 As Double, ByVal Freq2 As Double, ByVal LeveldB1 As Double, ByVal LeveldB2 As Double) As Int32
    Function SquareGenInit(ByVal Freq As Double, ByVal DutyCycle As Double) As Int32
    ''' <summary>
    ''' Argument order runs SweepTime, CycleTime, NrCycles, AlwaysRepeat, FreqL, FreqH,
    ''' IsBandLimited, StartLeveldB, EndLeveldB, Envelope, as in the property list.
    ''' </summary>
    Function LinearSweepGenInit(ByVal SweepTime As Int32, ByVal CycleTime As Int32, ByVal NrCycles As Int32, ByVal AlwaysRepeat As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean, ByVal StartLeveldB As Double, ByVal EndLeveldB As Double, ByVal Envelope As Int32) As Int32
    Function ExpSweepGenInit(ByVal SweepTime As Int32, ByVal CycleTime As Int32, ByVal NrCycles As Int32, ByVal AlwaysRepeat As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean, ByVal StartLeveldB As Double, ByVal EndLeveldB As Double, ByVal Envelope As Int32) As Int32
    Function WhiteNoiseGenInit(ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean) As Int32
    Function PinkNoiseGenInit(ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean) As Int32
    Function WhitePeriodicNoiseGenInit(ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean) As Int32
    Function PinkPeriodicNoiseGenInit(ByVal FreqL As Double, ByVal FreqH As Double, ByVal IsBandLimited As Boolean) As Int32
    ''' <summary>
    ''' The Init functions are declared in the order white, pink, white periodic, pink periodic
    ''' noise, which differs from the property order.
    ''' </summary>
    Function CEA2010GenInit(ByVal Freq As Double, ByVal CycleTime As Int32, ByVal NrCycles As Int32, ByVal AlwaysRepeat As Boolean) As Int32
End Interface
