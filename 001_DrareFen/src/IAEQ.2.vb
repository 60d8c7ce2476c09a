''' <summary>
''' Members take the values 0 through 5 in declared order. Reordering them changes what any
''' stored or passed Int32 banding value means.
''' </summary>
Friend Enum eBanding
    BANDING_NONE
    BANDING_1D3
    BANDING_1D6
    BANDING_1D12
    BANDING_1D24
    BANDING_1D48
End Enum

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface AeqEvents
    Sub DataAvailable()
    Sub StartProcessing()
    Sub EndProcessing()
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AEQ
    ''' <summary>
    ''' Params is ByRef, so the call may replace the caller's object reference.
    ''' </summary>
    Function Init(ByRef Params As AeqParams) As Int32
    Function ConvertMeasure(ByRef Ir() As Double, ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double, ByVal Fs As Int32) As Int32
    ''' <summary>
    ''' Ir, AeqMode, WParams, the two smoothing parameters and Fs are inputs. Every other ByRef
    ''' array is a slot the call can fill with a new array.
    ''' </summary>
    Function VerifyMeasure(ByRef Ir() As Double, ByVal AeqMode As Int32, ByRef WParams As IrCutWinParams, ByRef MagnSmoothParams As SmoothingParams, ByRef PhaseSmoothParams As SmoothingParams, ByRef IrCut() As Double, ByRef IrCutdB() As Double, ByRef Freq() As Double, ByRef FreqLog() As Double, ByRef IrCutMagndB() As Double, ByRef IrCutPhase() As Double, ByRef IrCutUnwrappedPhase() As Double, ByRef IrCutGroupDelayMs() As Double, ByRef IrCutSmoothMagndB() As Double, ByRef IrCutSmoothPhase() As Double, ByRef IrCutSmoothUnwrappedPhase() As Double, ByRef IrCutSmoothGroupDelayMs() As Double, ByVal Fs As Int32) As Int32
    Function ImportMeasure(ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double) As Int32

    Function SetIrCutWin(ByRef WParams As IrCutWinParams) As Int32
    Function SetMagnSmoothing(ByRef SParams As SmoothingParams) As Int32
    Function SetPhaseSmoothing(ByRef SParams As SmoothingParams) As Int32
    Function SetTarget(ByRef TParams As AeqTargetParams) As Int32
    Function SetPostEq(ByRef EParams As PostEqParams) As Int32

    Function SetAeqMagnCorr(ByRef AParams As AeqCorrParams) As Int32
    Function SetAeqPhaseCorr(ByRef AParams As AeqCorrParams) As Int32
    Function SetAeqFir(ByRef FParams As AeqFirParams) As Int32
    Function SetAeqIir(ByRef IParams As AeqIirParams) As Int32

    ''' <summary>
    ''' The ByRef output arrays let each Compute call return arrays sized by the call itself
    ''' instead of by the caller.
    ''' </summary>
    Function ComputedBBuffer(ByRef LinBuf() As Double, ByRef dBBuf() As Double) As Int32
    Function ComputeTimeBuffer(ByRef TimeBuf() As Double, ByRef StartTime As Double) As Int32
    Function ComputeFreqBuffer(ByRef FreqBuf() As Double, ByRef FreqLogBuf() As Double) As Int32
    Function ComputeUnwrappedPhaseBuffer(ByRef PhaseBuf() As Double, ByRef UnwrappedPhaseBuf() As Double)
    ''' <summary>
    ''' Group delay is the negative slope of phase against angular frequency. It needs unwrapped
    ''' phase, because wrapped phase jumps at every 180 degree fold.
    ''' </summary>
    Function ComputeGroupDelayMsBuffer(ByRef FreqBuf() As Double, ByRef UnwrappedPhaseBuf() As Double, ByRef GroupDelayMsBuf() As Double) As Int32


    Property AeqMode() As Int32
    Property AeqType() As Int32
    Property AeqMaxBoostdB() As Double

    ReadOnly Property IrCutWin() As IrCutWinParams

    ReadOnly Property AeqMagnCorr() As AeqCorrParams
    ReadOnly Property AeqPhaseCorr() As AeqCorrParams

    ''' <summary>
    ''' Each result stage has its own Changed flag beside its arrays, from IrChanged through
    ''' AeqPhaseCorrChanged.
    ''' </summary>
    ReadOnly Property IrChanged() As Boolean
    ReadOnly Property IrTime() As Double()
    ReadOnly Property Ir() As Double()
    ReadOnly Property IrdB() As Double()
    ReadOnly Property IrFreq() As Double()
    ReadOnly Property IrFreqLog() As Double()

    ReadOnly Property IrMagndB() As Double()
    ReadOnly Property IrPhase() As Double()
    ReadOnly Property IrUnwrappedPhase() As Double()
    ReadOnly Property IrGroupDelayMs() As Double()
    ''' <summary>
    ''' IrMixingTimeMs is Int32, so it carries no fraction of a millisecond.
    ''' </summary>
    ReadOnly Property IrLatency() As Int32
    ReadOnly Property IrMixingTimeMs() As Int32

    ReadOnly Property IrCutChanged() As Boolean
    ReadOnly Property IrCutTime() As Double()
    ReadOnly Property IrCut() As Double()
    ReadOnly Property IrCutdB() As Double()
    ReadOnly Property IrCutFreq() As Double()
    ReadOnly Property IrCutFreqLog() As Double()
    ReadOnly Property IrCutExtFreq() As Double()
    ReadOnly Property IrCutExtFreqLog() As Double()

    ReadOnly Property IrCutMagndB() As Double()
    ReadOnly Property IrCutPhase() As Double()
    ReadOnly Property IrCutUnwrappedPhase() As Double()
    ReadOnly Property IrCutGroupDelayMs() As Double()

    ReadOnly Property IrCutSmoothChanged() As Boolean
    ReadOnly Property IrCutSmoothMagndB() As Double()
    ReadOnly Property IrCutSmoothPhase() As Double()
    ReadOnly Property IrCutSmoothUnwrappedPhase() As Double()
    ReadOnly Property IrCutSmoothGroupDelayMs() As Double()

    ReadOnly Property TargetChanged() As Boolean
    ReadOnly Property TargetMagndB() As Double()

    ReadOnly Property PostEqChanged() As Boolean
    ReadOnly Property PostEqMagndB() As Double()

    ReadOnly Property TargetPostEqChanged() As Boolean
    ReadOnly Property TargetPostEqMagndB() As Double()

    ReadOnly Property AeqChanged() As Boolean
    ReadOnly Property AeqTime() As Double()
    ReadOnly Property AeqdB() As Double()
    ReadOnly Property AeqMagndB() As Double()
    ReadOnly Property AeqPhase() As Double()
    ReadOnly Property AeqUnwrappedPhase() As Double()
    ReadOnly Property AeqGroupDelayMs() As Double()
    ReadOnly Property AeqFirCoef() As Double()
    ReadOnly Property AeqFirLatency() As Int32
    ReadOnly Property AeqFirLatencyMs() As Double
    ''' <summary>
    ''' Frequency, gain and Q are typed Int32, so fractional values cannot be returned as such.
    ''' </summary>
    ReadOnly Property AeqIirFreq() As Int32()
    ReadOnly Property AeqIirGain() As Int32()
    ReadOnly Property AeqIirQ() As Int32()

    ReadOnly Property AeqMagnCorrChanged() As Boolean
    ReadOnly Property AeqMagnCorrPerc() As Double()
    ReadOnly Property AeqPhaseCorrChanged() As Boolean
    ReadOnly Property AeqPhaseCorrPerc() As Double()

    ''' <summary>
    ''' This group repeats the IrCut time, sample, dB, magnitude, phase, unwrapped phase and
    ''' group delay outputs under the XIrCutAeq prefix.
    ''' </summary>
    ReadOnly Property XIrCutAeqTime() As Double()
    ReadOnly Property XIrCutAeq() As Double()
    ReadOnly Property XIrCutAeqdB() As Double()
    ReadOnly Property XIrCutAeqMagndB() As Double()
    ReadOnly Property XIrCutAeqPhase() As Double()
    ReadOnly Property XIrCutAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutAeqGroupDelayMs() As Double()

    ''' <summary>
    ''' The smoothed set mirrors IrCutSmooth: magnitude, phase, unwrapped phase and group delay.
    ''' </summary>
    ReadOnly Property XIrCutSmoothAeqMagndB() As Double()
    ReadOnly Property XIrCutSmoothAeqPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqGroupDelayMs() As Double()
End Interface
