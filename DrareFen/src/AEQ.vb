' Computes FIR coefficients and IIR bell settings that bring a measured response toward a target
' curve, and keeps every intermediate curve readable. Setters only stage values in t-prefixed
' fields under BgLock, set BgThreadRestartRequest and signal BgEvent. One background thread merges
' the staged values into Params and reruns the stages the change flags reach, in this order:
' impulse response, windowed cut, smoothing, target, post-EQ, correction ranges, then the filter.
' A request that arrives between stages makes the worker merge again and redo the work, because
' flags clear only after DataAvailable. ConvertMeasure and VerifyMeasure compute on the caller's
' thread instead.
Option Explicit On
Option Infer Off

Imports System
Imports System.Linq
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic

''' <summary>
''' The class is exposed to COM with no generated class interface. Clients reach it through _AEQ and
''' receive its events through AeqEvents. Each public function returns 0, and results come back
''' through ByRef arrays or the read-only properties.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ComSourceInterfaces(GetType(AeqEvents))>
Public Class AEQ
    Implements _AEQ

    ''' <summary>
    ''' DataAvailable and EndProcessing are raised on the background thread, while StartProcessing
    ''' is raised on the thread that calls a setter, so handlers may run on either. DataAvailable
    ''' follows a completed cascade. EndProcessing fires each time the worker goes back to waiting,
    ''' including once as soon as the thread starts.
    ''' </summary>
    Public Event DataAvailable()
    Public Event StartProcessing()
    Public Event EndProcessing()

#Region ": CONSTANT PARAMETERS"
    'General Parameters
    Public Const FS As Integer = 48000
    ''' <summary>
    ''' Lower bound for every FFT length used here: 8192 points, which gives a bin spacing of 48000
    ''' / 8192 = 5.859375 Hz.
    ''' </summary>
    Public Const MIN_FFT_LEN As Integer = 1024 * 8
    ''' <summary>
    ''' Zero-padding added to the windowed response before its FFT length is chosen. It is also the
    ''' length of the impulse built for IIR-only and combined filters. Example: a 4801-sample window
    ''' needs 4801 + 3960 = 8761 points before NextNumPowerOfTwo sizes it.
    ''' </summary>
    Public Const IR_CUT_MIN_PAD_LEN As Integer = 3960
    Public Const DEG2RAD As Double = PI / 180, RAD2DEG As Double = 180 / PI
    'Aeq modes
    Public Const AEQ_MODE_ROOM As Integer = 0
    Public Const AEQ_MODE_SPEAKER As Integer = 1

    'Aeq types
    Public Const AEQ_TYPE_FIR As Integer = 0
    Public Const AEQ_TYPE_IIR As Integer = 1
    Public Const AEQ_TYPE_FIRIIR As Integer = 2
    'Target types
    Public Const AEQ_TARGET_TYPE_FLAT As Integer = 0
    Public Const AEQ_TARGET_TYPE_AUTO As Integer = 1
    Public Const AEQ_TARGET_TYPE_CUSTOM As Integer = 2
    'Aeq Fir Cut Types
    Public Const AEQ_FIR_CUT_USER As Integer = 0
    ''' <summary>
    ''' Cut modes passed to fdAeqFirCut. AeqFir_Update picks one of them from the FIR flags and the
    ''' phase-correction state.
    ''' </summary>
    Public Const AEQ_FIR_CUT_AUTO_MIN_ERROR As Integer = 1
    Public Const AEQ_FIR_CUT_AUTO_MIN_LATENCY As Integer = 2
    Public Const AEQ_FIR_CUT_AUTO_BALANCED As Integer = 3
    Public Const AEQ_FIR_CUT_LINEAR_PHASE As Integer = 4
    Public Const AEQ_FIR_CUT_MINIMUM_PHASE As Integer = 5
    'Parametric Eq params
    Public Const PEQ_TYPE_BELL As Integer = 0

    'Extended freq constants
    Private Const EXT_CFREQ1 As Integer = 8 * 25, EXT_CFREQ2 As Integer = 8 * 100, EXT_CFREQ3 As Integer = 8 * 400
    'Sine constants
    Private Const KF48 As Double = Math.PI / 48000, KF96 As Double = Math.PI / 96000
#End Region

#Region " Multithreading "
    'Threading members
    Private BgThread As Thread
    ''' <summary>
    ''' Every setter sets this under BgLock, and the worker clears it when it merges the staged
    ''' values. The worker also polls it between stages, outside the lock, so it can abandon a pass
    ''' that new settings have made stale.
    ''' </summary>
    Private BgThreadRestartRequest As Boolean
    ''' <summary>
    ''' Only Close sets this. The worker checks it only while idle in its wait loop, so a pass in
    ''' progress finishes before the thread exits.
    ''' </summary>
    Private BgThreadAbortRequest As Boolean

    ''' <summary>
    ''' Auto-reset signal that wakes the worker early. The restart flag, not the event, decides
    ''' whether work starts, and the worker also wakes on its own every 300 ms.
    ''' </summary>
    Private BgEvent As AutoResetEvent
    ''' <summary>
    ''' Guards the t-prefixed staging fields and their merge into Params. All computation runs
    ''' outside this lock, so a setter never waits for a long pass.
    ''' </summary>
    Private BgLock As Object
#End Region

    ''' <summary>
    ''' Parameters the worker computes with. Setters never write it directly: values reach it only
    ''' through the merge in BgTask, except in Init, which replaces it whole. AeqCorr_ParallelUpdate
    ''' also writes the automatic correction edges into it.
    ''' </summary>
    Private Params As New AeqParams
    'Pending parameters
    Private ExtIrFreq() As Double = New Double() {0}
    Private ExtIrMagndB() As Double = New Double() {0}
    Private ExtIrPhaseDeg() As Double = New Double() {0}
    Private ExtIrChanged As Boolean = False
    ''' <summary>
    ''' Naming scheme for the fields below. A t-prefixed field is the staged copy a setter writes
    ''' under BgLock, and its t-prefixed Changed flag means it is waiting to be merged. The
    ''' unprefixed Changed flag is set during the merge and tells the cascades which stages the
    ''' worker still owes.
    ''' </summary>
    Private tExtIrFreq() As Double = New Double() {0}
    Private tExtIrMagndB() As Double = New Double() {0}
    Private tExtIrPhaseDeg() As Double = New Double() {0}
    Private tExtIrChanged As Boolean = False

    Private tAeqMode As Integer
    Private AeqModeChanged As Boolean = False
    Private tAeqModeChanged As Boolean = False
    Private tAeqType As Integer
    Private AeqTypeChanged As Boolean = False
    Private tAeqTypeChanged As Boolean = False
    Private tAeqMaxBoostdB As Double
    Private AeqMaxBoostdBChanged As Boolean = False
    Private tAeqMaxBoostdBChanged As Boolean = False
    Private tIrCutWinParamsChanged As Boolean = False
    Private IrCutWinParamsChanged As Boolean = False
    Private tIrCutWinParams As New IrCutWinParams
    Private tMagnSmoothingParamsChanged As Boolean = False
    Private MagnSmoothingParamsChanged As Boolean = False
    Private tMagnSmoothingParams As New SmoothingParams
    Private tPhaseSmoothingParamsChanged As Boolean = False
    Private PhaseSmoothingParamsChanged As Boolean = False
    Private tPhaseSmoothingParams As New SmoothingParams
    Private tTargetParamsChanged As Boolean = False
    Private TargetParamsChanged As Boolean = False
    Private tTargetParams As New AeqTargetParams
    Private tPostEqParamsChanged As Boolean = False
    Private PostEqParamsChanged As Boolean = False
    Private tPostEqParams As New PostEqParams
    Private tAeqMagnCorrParamsChanged As Boolean = False
    Private AeqMagnCorrParamsChanged As Boolean = False
    Private tAeqMagnCorrParams As New AeqCorrParams
    Private tAeqPhaseCorrParamsChanged As Boolean = False
    Private AeqPhaseCorrParamsChanged As Boolean = False
    Private tAeqPhaseCorrParams As New AeqCorrParams
    Private tAeqFirParamsChanged As Boolean = False
    Private AeqFirParamsChanged As Boolean = False
    Private tAeqFirParams As New AeqFirParams
    Private tAeqIirParamsChanged As Boolean = False
    Private AeqIirParamsChanged As Boolean = False
    Private tAeqIirParams As New AeqIirParams

    'Pre-allocated frequency buffers parameters
    Private FreqBuf8k() As Double
    ''' <summary>
    ''' Cached uniform grids named after their FFT length. FreqBuf8k serves 8192 points (4097 bins,
    ''' 5.859375 Hz apart), FreqBuf16k serves 16384, FreqBuf32k serves 32768, and FreqBuf64k serves
    ''' 65536 (0.732421875 Hz apart). Each Log buffer holds FreqLog of the same values.
    ''' </summary>
    Private FreqBuf16k() As Double
    Private FreqBuf32k() As Double
    Private FreqBuf64k() As Double
    Private FreqLogBuf8k() As Double
    Private FreqLogBuf16k() As Double
    Private FreqLogBuf32k() As Double
    Private FreqLogBuf64k() As Double

    'Pre-allocated extended frequency buffers parameters
    Private ExtFreqBuf8k() As Double
    ''' <summary>
    ''' Extended grids for the same first three FFT lengths. Below 200 Hz each one steps 0.732421875
    ''' Hz, the spacing of a 65536-point FFT, and coarser bands follow up to 24000 Hz. ExtFreqBuf8k
    ''' has 5051 points, ExtFreqBuf16k has 8602 and ExtFreqBuf32k has 16521.
    ''' </summary>
    Private ExtFreqBuf16k() As Double
    Private ExtFreqBuf32k() As Double
    Private ExtFreqLogBuf8k() As Double
    Private ExtFreqLogBuf16k() As Double
    Private ExtFreqLogBuf32k() As Double
    ''' <summary>
    ''' Square of sin(pi·f/Fs) at each extended-grid frequency, with one table per grid for Fs of
    ''' 48000 and one for 96000. AeqIir_Update passes these tables to the bell search and to bell
    ''' application.
    ''' </summary>
    Private ExtFreqSineSqrTable8k48() As Double
    Private ExtFreqSineSqrTable16k48() As Double
    Private ExtFreqSineSqrTable32k48() As Double
    Private ExtFreqSineSqrTable8k96() As Double
    Private ExtFreqSineSqrTable16k96() As Double
    Private ExtFreqSineSqrTable32k96() As Double
    ''' <summary>
    ''' Four values per extended-grid point: cos ω, cos 2ω, sin ω and sin 2ω, where ω = 2πf/Fs.
    ''' There is one table for Fs 48000 and one for 96000; they are used when IIR bells are applied.
    ''' </summary>
    Private ExtFreqCpxExpTable8k48() As Double
    Private ExtFreqCpxExpTable16k48() As Double
    Private ExtFreqCpxExpTable32k48() As Double
    Private ExtFreqCpxExpTable8k96() As Double
    Private ExtFreqCpxExpTable16k96() As Double
    Private ExtFreqCpxExpTable32k96() As Double
    'Pre-allocated fast up sample table parameters
    Private FastUpSampleTable8k8() As Double
    ''' <summary>
    ''' Log-frequency interpolation weights for ExtFreqFastUpSample. The number after k is how many
    ''' output points each input bin becomes in that band (8, 4 or 2). Each stored pair holds the
    ''' weight of the upper neighbour bin and then the weight of the lower one.
    ''' </summary>
    Private FastUpSampleTable8k4() As Double
    Private FastUpSampleTable8k2() As Double
    Private FastUpSampleTable16k4() As Double
    Private FastUpSampleTable16k2() As Double
    Private FastUpSampleTable32k2() As Double

    'Ir parameters
    Private _IrChanged As Boolean = False
    ''' <summary>
    ''' Time axis of the shifted response. Index _IrFftLen / 2 is 0 s, so with 8192 points
    ''' _IrTime(0) is -4096 / 48000 ≈ -85.3 ms.
    ''' </summary>
    Private _IrTime() As Double = New Double() {0}
    Private _Ir() As Double = New Double() {0}
    Private _IrdB() As Double = New Double() {0}
    Private _IrS() As Double = New Double() {0}
    ''' <summary>
    ''' Length of the rebuilt response. _IrFreqRes is 48000 divided by this length, and the
    ''' magnitude and phase arrays hold _IrFftLenH + 1 bins.
    ''' </summary>
    Private _IrFftLen As Integer
    Private _IrFftLenH As Integer
    Private _IrFreqRes As Double
    Private _IrFreq() As Double = New Double() {0}
    Private _IrFreqLog() As Double = New Double() {0}
    Private _IrMagn() As Double = New Double() {0}
    Private _IrMagndB() As Double = New Double() {0}
    Private _IrPhase() As Double = New Double() {0}
    Private _IrUnwrappedPhase() As Double = New Double() {0}
    Private _IrGroupDelayMs() As Double = New Double() {0}
    ''' <summary>
    ''' Sample index of the peak in the unshifted _IrS. In _Ir the peak sits at _IrFftLenH +
    ''' _IrLatency, which is _IrLatency / 48000 s on _IrTime. All window edges are clamped and
    ''' counted against it.
    ''' </summary>
    Private _IrLatency As Integer
    Private _IrMixingTimeMs As Integer

    'Ircut and Ircutsmooth parameters
    Private _IrCutChanged As Boolean = False
    ''' <summary>
    ''' Absolute time of each windowed sample, on the same axis as _IrTime. Its first value is also
    ''' where the reconstructed corrected response starts.
    ''' </summary>
    Private _IrCutTime() As Double = New Double() {0}
    Private _IrCutTimeLen As Integer
    Private _IrCut() As Double = New Double() {0}
    Private _IrCutdB() As Double = New Double() {0}
    Private _IrCutS() As Double = New Double() {0}
    Private _IrCutFftLen As Integer
    Private _IrCutFftLenH As Integer
    Private _IrCutFreqRes As Double
    Private _IrCutFd() As Double = New Double() {0}
    Private _IrCutFreq() As Double = New Double() {0}
    Private _IrCutFreqLog() As Double = New Double() {0}
    ''' <summary>
    ''' Extended grid that matches _IrCutFftLen. Target, post-EQ, correction and filter curves are
    ''' all built on it, so _IrCutExtFreqLen is the length every later stage sizes its arrays to.
    ''' </summary>
    Private _IrCutExtFreq() As Double = New Double() {0}
    Private _IrCutExtFreqLog() As Double = New Double() {0}
    Private _IrCutExtFreqLen As Integer
    Private _IrCutMagn() As Double = New Double() {0}
    Private _IrCutMagndB() As Double = New Double() {0}
    Private _IrCutExtMagndB() As Double = New Double() {0}
    Private _IrCutPhase() As Double = New Double() {0}
    Private _IrCutUnwrappedPhase() As Double = New Double() {0}
    Private _IrCutExtUnwrappedPhase() As Double = New Double() {0}
    Private _IrCutGroupDelayMs() As Double = New Double() {0}
    Private _IrCutExtGroupDelayMs() As Double = New Double() {0}
    Private _IrCutSmoothChanged As Boolean = False
    Private _IrCutSmoothMagn() As Double = New Double() {0}
    Private _IrCutSmoothMagndB() As Double = New Double() {0}
    Private _IrCutSmoothExtMagndB() As Double = New Double() {0}
    Private _IrCutSmoothPhase() As Double = New Double() {0}
    Private _IrCutSmoothUnwrappedPhase() As Double = New Double() {0}
    Private _IrCutSmoothExtUnwrappedPhase() As Double = New Double() {0}
    Private _IrCutSmoothGroupDelayMs() As Double = New Double() {0}
    Private _IrCutSmoothExtGroupDelayMs() As Double = New Double() {0}
    Private _IrCutSmoothAutoMagn() As Double = New Double() {0}
    Private _IrCutSmoothAutoMagndB() As Double = New Double() {0}
    Private _IrCutSmoothAutoExtMagndB() As Double = New Double() {0}
    ''' <summary>
    ''' Lowest and highest extended-grid frequencies where the smoothed response reaches 0 dB, kept
    ''' within 20–20000 Hz. The correction stage scales these into automatic range edges.
    ''' </summary>
    Private _IrCutSmoothFreqL As Double
    Private _IrCutSmoothFreqH As Double

    'Target and PostEq parameters
    Private _TargetChanged As Boolean
    ''' <summary>
    ''' Target on the extended grid. _TargetNakedMagndB holds the automatic or flat base with the
    ''' segmented slopes applied, and _TargetMagndB adds Level and the target bells to it.
    ''' </summary>
    Private _TargetMagndB() As Double = New Double() {0}
    Private _TargetNakedMagndB() As Double = New Double() {0}
    Private _PostEqChanged As Boolean
    Private _PostEqMagndB() As Double = New Double() {0}
    Private _TargetPostEqChanged As Boolean
    Private _TargetPostEqMagndB() As Double = New Double() {0}

    'Aeq parameters
    Private _AeqChanged As Boolean = False
    ''' <summary>
    ''' Delay of the designed filter in samples. It is 0 after an IIR-only design and the FIR cut
    ''' latency whenever a FIR is designed. Aeq_Update uses it to place the corrected response in
    ''' time.
    ''' </summary>
    Private _AeqLatency As Integer
    Private _AeqTime() As Double = New Double() {0}
    Private _AeqTimeLen As Integer
    Private _Aeq() As Double = New Double() {0}
    Private _AeqdB() As Double = New Double() {0}
    Private _AeqMagndB() As Double = New Double() {0}
    Private _AeqUnwrappedPhase() As Double = New Double() {0}
    Private _AeqDsUnwrappedPhase() As Double = New Double() {0}
    Private _AeqPhase() As Double = New Double() {0}
    Private _AeqGroupDelayMs() As Double = New Double() {0}
    Private _AeqDsGroupDelayMs() As Double = New Double() {0}
    Private _AeqTargetMagndB() As Double = New Double() {0}
    Private _AeqIirTargetMagndB() As Double = New Double() {0}
    Private _AeqIirMagndB() As Double = New Double() {0}
    Private _AeqIirDsUnwrappedPhase() As Double = New Double() {0}
    Private _AeqIirUnwrappedPhase() As Double = New Double() {0}
    Private _AeqFirMagndB() As Double = New Double() {0}
    Private _AeqFirTargetMagndB() As Double = New Double() {0}
    Private _AeqFirTargetUnwrappedPhase() As Double = New Double() {0}
    Private _AeqFirDsUnwrappedPhase() As Double = New Double() {0}
    Private _AeqFirUnwrappedPhase() As Double = New Double() {0}
    Private _AeqFirCoef() As Double = New Double() {0}
    Private _AeqFirLatency As Integer
    Private _AeqFirLatencyMs As Double
    ''' <summary>
    ''' Bell settings chosen by AeqIir_Update, one entry per filter: the frequency in Hz (rounded
    ''' from a grid point), the value taken from _AeqIirGainTable, and the Q index from the search.
    ''' </summary>
    Private _AeqIirFreq() As Integer = New Integer() {0}
    Private _AeqIirGain() As Integer = New Integer() {0}
    Private _AeqIirQ() As Integer = New Integer() {0}
    Private _AeqMagnCorrChanged As Boolean = False
    Private _AeqMagnCorrPerc() As Double = New Double() {0}
    Private _AeqPhaseCorrChanged As Boolean = False
    Private _AeqPhaseCorrPerc() As Double = New Double() {0}
    ''' <summary>
    ''' Phase correction percentages downsampled to the uniform FFT grid, which is where the FIR
    ''' phase target is built.
    ''' </summary>
    Private _AeqDsPhaseCorrPerc() As Double = New Double() {0}

    'XIrCutAeq parameters
    Private _XIrCutAeqTime() As Double = New Double() {0}
    ''' <summary>
    ''' Length of the corrected-response preview: window length plus filter length minus one, capped
    ''' at _IrCutFftLen.
    ''' </summary>
    Private _XIrCutAeqTimeLen As Integer
    Private _XIrCutAeq() As Double = New Double() {0}
    Private _XIrCutAeqdB() As Double = New Double() {0}
    Private _XIrCutAeqMagndB() As Double = New Double() {0}
    Private _XIrCutAeqDsMagndB() As Double = New Double() {0}
    Private _XIrCutAeqPhase() As Double = New Double() {0}
    Private _XIrCutAeqUnwrappedPhase() As Double = New Double() {0}
    Private _XIrCutAeqDsUnwrappedPhase() As Double = New Double() {0}
    Private _XIrCutAeqGroupDelayMs() As Double = New Double() {0}
    Private _XIrCutSmoothAeqMagndB() As Double = New Double() {0}
    Private _XIrCutSmoothAeqPhase() As Double = New Double() {0}
    Private _XIrCutSmoothAeqUnwrappedPhase() As Double = New Double() {0}
    Private _XIrCutSmoothAeqGroupDelayMs() As Double = New Double() {0}

    'Aeq Iir gain table
    Private _AeqIirGainTable() As Integer = New Integer() _
        {0, 1, 2, 3, 14, 0, 1, 2, 3, 15, 1, 2, 3, 4, 15, 2, 3, 4, 5, 16, 3, 4,
        5, 6, 16, 4, 5, 6, 7, 17, 5, 6, 7, 8, 17, 6, 7, 8, 9, 18, 7, 8, 9, 10,
        18, 8, 9, 10, 11, 19, 9, 10, 11, 12, 19, 10, 11, 12, 13, 20, 11, 12, 13,
        14, 20, 12, 13, 14, 15, 21, 13, 14, 15, 16, 21, 14, 15, 16, 17, 22, 15,
        16, 17, 18, 22, 16, 17, 18, 19, 23, 17, 18, 19, 20, 23, 18, 19, 20, 21,
        24, 19, 20, 21, 22, 24, 20, 21, 22, 23, 25, 21, 22, 23, 24, 25, 22, 23,
        24, 25, 26, 23, 24, 25, 26, 27, 24, 25, 26, 27, 28, 25, 26, 27, 28, 29,
        26, 27, 28, 29, 30, 27, 28, 29, 30, 30, 28, 29, 30, 30, 30, 29, 30, 31,
        30, 30, 30, 31, 32, 30, 31, 30, 31, 32, 33, 30, 31, 32, 33, 34, 30, 32,
        33, 34, 35, 31, 33, 34, 35, 36, 32, 34, 35, 36, 37, 33, 35, 36, 37, 38,
        34, 36, 37, 38, 39, 35, 37, 38, 39, 40, 35, 38, 39, 40, 41, 36, 39, 40,
        41, 42, 36, 40, 41, 42, 43, 37, 41, 42, 43, 44, 37, 42, 43, 44, 45, 38,
        43, 44, 45, 46, 38, 44, 45, 46, 47, 39, 45, 46, 47, 48, 39, 46, 47, 48,
        49, 40, 47, 48, 49, 50, 40, 48, 49, 50, 51, 41, 49, 50, 51, 52, 41, 50,
        51, 52, 53, 42, 51, 52, 53, 54, 42, 52, 53, 54, 55, 43, 53, 54, 55, 56,
        43, 54, 55, 56, 57, 44, 55, 56, 57, 58, 44, 56, 57, 58, 59, 45, 57, 58,
        59, 60, 45, 57, 58, 59, 60, 46}
    ''' <summary>
    ''' _AeqIirGainTable holds five candidate gain values per gain index, and this table says how
    ''' many of the five the search reads. There are 61 indices (0–60). AeqIir_Update computes the
    ''' index as dB × 2 + 30 and clamps it to the user's limits.
    ''' </summary>
    Private _AeqIirGainTableLen() As Integer = New Integer() _
        {5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 4, 4, 4, 4, 4, 4, 4,
        4, 4, 4, 4, 4, 3, 3, 3, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 5, 5, 5, 5,
        5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5}


#Region " Constructors "
    ''' <summary>
    ''' Builds every shared grid and table before the worker starts. The worker and the public
    ''' helpers read these without locking, and nothing rewrites them afterward. The thread starts
    ''' at once and raises EndProcessing before it first waits.
    ''' </summary>
    Public Sub New()
        'Initialize frequency buffers
        InitFreqBuffers()
        'Initialize extended freq buffers
        InitExtFreqBuffers()
        'Initialize Fast up sample tables
        InitFastUpSampleTables()

        'Initialize bg Thread
        BgEvent = New AutoResetEvent(False)
        BgLock = New Object
        BgThread = New Thread(AddressOf BgTask)
        BgThread.Priority = ThreadPriority.Normal
        BgThreadRestartRequest = False
        BgThreadAbortRequest = False
        BgThread.Start()
    End Sub


    ''' <summary>
    ''' Stops the worker and blocks until it exits. The abort flag is read only in the wait loop, so
    ''' Close returns only after any pass in progress has finished. Setters called afterward still
    ''' stage values, but nothing processes them.
    ''' </summary>
    Public Sub Close()
        BgThreadAbortRequest = True
        BgEvent.Set()     'Wake up the thread if it is waiting
        BgThread.Join()   'Wait for the thread to close
    End Sub
#End Region

#Region ": Init, ConvertMeasure and VerifyMeasure functions "

    ''' <summary>
    ''' Replaces the whole parameter set with the caller's object. Nothing is staged and the worker
    ''' is not woken, so the new values are used only in the next pass that a setter triggers.
    ''' </summary>
    Public Function Init(ByRef Params As AeqParams) As Integer Implements _AEQ.Init
        Me.Params = Params

        Return 0
    End Function


    ''' <summary>
    ''' Turns a time-domain impulse response into magnitude in dB and phase in degrees on a uniform
    ''' grid, on the caller's thread. The peak is rotated to index 0 first, so the phase does not
    ''' carry the delay before the peak. Freq, MagndB and PhaseDeg are reallocated to tFftLenH + 1
    ''' points.
    ''' </summary>
    Public Function ConvertMeasure(ByRef Ir() As Double, ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double, ByVal Fs As Integer) As Integer Implements _AEQ.ConvertMeasure
        'Compute fft length, half fft length and allocate freq buffer
        Dim tFftLen As Integer = NextNumPowerOfTwo(Ir.Length)
        ' Floors the FFT length at 8192, so even a short response gets at least 4097 bins.
        If tFftLen < MIN_FFT_LEN Then tFftLen = MIN_FFT_LEN
        Dim tFftLenH As Integer = tFftLen \ 2

        'Align Impulse response
        Dim t1, t2, t3 As Integer
        Dim tAlignedIr() As Double, tPeakIdx As Integer
        tPeakIdx = FindPeakIdx(Ir, Ir.Length)
        ReDim tAlignedIr(tFftLen - 1)
        ' Samples from the peak onward move to the front, and the samples before the peak wrap to
        ' the end. Example: with 10000 samples, the peak at 300 and an FFT of 16384, Ir(300..9999)
        ' go to 0..9699 and Ir(0..299) go to 16084..16383, while the gap stays zero.
        For t1 = 0 To Ir.Length - 1 - tPeakIdx
            tAlignedIr(t1) = Ir(t1 + tPeakIdx)
        Next t1
        For t1 = 0 To tPeakIdx - 1
            tAlignedIr(t1 + tFftLen - tPeakIdx) = Ir(t1)
        Next t1

        'Compute fft
        Dim tIrFd() As Double
        ' The spectrum buffer holds two doubles per FFT point, so 2 × tFftLen in all.
        ReDim tIrFd(2 * tFftLen - 1)
        rFFT(tAlignedIr, tFftLen, tIrFd, tFftLen, True)

        'Compute Freq
        ReDim Freq(tFftLenH)
        For t2 = 0 To tFftLenH
            ' Uses the Fs argument rather than FS, so a 44100 Hz measure in a 16384-point FFT gets
            ' 44100 / 16384 ≈ 2.69 Hz spacing.
            Freq(t2) = CDbl(t2) * Fs / tFftLen
        Next t2


        'Compute Magndb
        ReDim MagndB(tFftLenH)
        fdMagndB(tIrFd, MagndB, tFftLenH + 1)

        'Comput phase
        ReDim PhaseDeg(tFftLenH)
        fdPhase(tIrFd, PhaseDeg, tFftLenH + 1)
        ' fdPhase gives radians. This loop converts them to degrees, the unit ImportMeasure takes
        ' back in.
        For t3 = 0 To tFftLenH
            PhaseDeg(t3) = PhaseDeg(t3) * RAD2DEG
        Next t3


        Return 0
    End Function


    ''' <summary>
    ''' Caller-thread version of the windowing and smoothing, using the caller's window, smoothing
    ''' settings and sample rate instead of Params. Window starts are negated and counted from the
    ''' peak of Ir. Example: a start of -0.005 s at 48000 Hz keeps 240 samples before the peak.
    ''' </summary>
    Public Function VerifyMeasure(ByRef Ir() As Double, ByVal AeqMode As Integer, ByRef WParams As IrCutWinParams, ByRef MagnSmoothParams As SmoothingParams, ByRef PhaseSmoothParams As SmoothingParams,
                                  ByRef IrCut() As Double, ByRef IrCutdB() As Double, ByRef Freq() As Double, ByRef FreqLog() As Double,
                                  ByRef IrCutMagndB() As Double, ByRef IrCutPhase() As Double, ByRef IrCutUnwrappedPhase() As Double, ByRef IrCutGroupDelayMs() As Double,
                                  ByRef IrCutSmoothMagndB() As Double, ByRef IrCutSmoothPhase() As Double, ByRef IrCutSmoothUnwrappedPhase() As Double,
                                  ByRef IrCutSmoothGroupDelayMs() As Double, ByVal Fs As Integer) _
                                  As Integer Implements _AEQ.VerifyMeasure

        'Compute fft length, half fft length and allocate freq buffer
        Dim tIrCutFftLen, tIrCutFftLenH As Integer
        Dim tIrCutFreq(), tIrCutFreqLog(), tIrCutFd() As Double

        'Unwindow measure
        Dim tIrCutNL, tIrCutNR, tIrCutLen, t1, t2, tPeakIdx, t3 As Integer
        ' Window edges become sample counts around the peak. Auto values are used when AutoEnable
        ' is set, and AeqMode picks the room or the speaker values.
        tPeakIdx = FindPeakIdx(Ir, Ir.Length)
        If AeqMode = AEQ_MODE_ROOM Then
            If WParams.AutoEnable = True Then
                tIrCutNL = CInt(-WParams.RoomAutoStart * Fs)
                tIrCutNR = CInt(WParams.RoomAutoEnd * Fs)
            Else
                tIrCutNL = CInt(-WParams.RoomStart * Fs)
                tIrCutNR = CInt(WParams.RoomEnd * Fs)
            End If
        Else
            If WParams.AutoEnable = True Then
                tIrCutNL = CInt(-WParams.SpeakerAutoStart * Fs)
                tIrCutNR = CInt(WParams.SpeakerAutoEnd * Fs)
            Else
                tIrCutNL = CInt(-WParams.SpeakerStart * Fs)
                tIrCutNR = CInt(WParams.SpeakerEnd * Fs)
            End If
        End If
        ' The window covers tIrCutNL samples before the peak, the peak itself and tIrCutNR samples
        ' after it. Example: 240 + 1 + 4800 = 5041.
        tIrCutLen = tIrCutNL + tIrCutNR + 1
        ReDim IrCut(tIrCutLen - 1)

        Dim tLen As Integer = Ir.Length
        For t1 = 0 To tIrCutLen - 1
            ' Positions that fall outside Ir are left at zero instead of being read, so a window
            ' wider than the measure is zero-filled.
            t2 = t1 + tPeakIdx - tIrCutNL
            If t2 >= 0 And t2 < tLen Then IrCut(t1) = Ir(t2)
        Next
        If WParams.AutoEnable = True Then
            ' Taper is stored in percent, and 0.01 turns a value such as 25 into the fraction 0.25
            ' for TukeyWin.
            TukeyWin(IrCut, tIrCutNL, tIrCutNR, WParams.AutoTaper * 0.01)
        Else
            TukeyWin(IrCut, tIrCutNL, tIrCutNR, WParams.Taper * 0.01)
        End If
        ReDim IrCutdB(tIrCutLen - 1)
        LinTodB(IrCut, IrCutdB, tIrCutLen)

        ' Only the 8192 floor applies here. IrCut_Update also adds IR_CUT_MIN_PAD_LEN before
        ' choosing its length.
        tIrCutFftLen = NextNumPowerOfTwo(tIrCutLen)
        If tIrCutFftLen < MIN_FFT_LEN Then tIrCutFftLen = MIN_FFT_LEN
        tIrCutFftLenH = tIrCutFftLen \ 2
        Dim tAlignedIrCut() As Double
        ReDim tAlignedIrCut(tIrCutFftLen - 1)
        ' Same peak-to-zero rotation as ConvertMeasure: the part of the window before the peak
        ' wraps to the end of the FFT buffer, and the rest starts at index 0.
        For t1 = 0 To tIrCutNL - 1
            tAlignedIrCut(t1 + tIrCutFftLen - tIrCutNL) = IrCut(t1)
        Next
        For t1 = tIrCutNL To tIrCutLen - 1
            tAlignedIrCut(t1 - tIrCutNL) = IrCut(t1)
        Next
        tIrCutFreq = GetFreqBuffer(tIrCutFftLen)
        tIrCutFreqLog = GetFreqLogBuffer(tIrCutFftLen)
        ' Freq and FreqLog are fresh copies, so the caller cannot alter the shared cached grids
        ' that GetFreqBuffer returns for standard lengths.
        ReDim Freq(tIrCutFreq.Length - 1)
        ReDim FreqLog(tIrCutFreqLog.Length - 1)
        Buffer.BlockCopy(tIrCutFreq, 0, Freq, 0, 8 * tIrCutFreq.Length)
        Buffer.BlockCopy(tIrCutFreqLog, 0, FreqLog, 0, 8 * tIrCutFreqLog.Length)

        'Compute fft
        ReDim tIrCutFd(2 * tIrCutFftLen - 1)
        rFFT(tAlignedIrCut, tIrCutFftLen, tIrCutFd, tIrCutFftLen, True)

        'Compute Magn, Phase and GroupDelay
        Dim tIrCutMagn() As Double
        ReDim tIrCutMagn(tIrCutFftLenH)
        ReDim IrCutMagndB(tIrCutFftLenH)
        ' Linear magnitude is kept alongside dB because the smoothing below works on linear
        ' values.
        fdMagn(tIrCutFd, tIrCutMagn, tIrCutFftLenH + 1)
        fdMagnToMagndB(tIrCutMagn, IrCutMagndB, tIrCutFftLenH + 1)
        ReDim IrCutPhase(tIrCutFftLenH)
        fdPhase(tIrCutFd, IrCutPhase, tIrCutFftLenH + 1)
        ReDim IrCutUnwrappedPhase(tIrCutFftLenH)
        fdUnwrapPhase(IrCutPhase, IrCutUnwrappedPhase, tIrCutFftLenH + 1)
        ReDim IrCutGroupDelayMs(tIrCutFftLenH)
        fdGroupDelayMs(Freq, IrCutUnwrappedPhase, IrCutGroupDelayMs, tIrCutFftLenH + 1)

        'Compute smoothed magndB
        Dim tIrCutSmoothMagn() As Double
        ReDim tIrCutSmoothMagn(tIrCutFftLenH)
        ReDim IrCutSmoothMagndB(tIrCutFftLenH)
        ' Smoothing runs once per entry in MagnSmoothParams. The first pass reads the raw
        ' magnitude, and each later pass refines the previous result in place with its own octave
        ' factor and FreqL–FreqH band. At least one entry is required.
        fdFastHannSmoothing(tIrCutMagn, tIrCutSmoothMagn, MagnSmoothParams.OctFactor(0), False, _
                            MagnSmoothParams.FreqL(0), MagnSmoothParams.FreqH(0), Fs, tIrCutFftLen)
        For t3 = 1 To MagnSmoothParams.OctFactor.Length - 1
            fdFastHannSmoothing(tIrCutSmoothMagn, tIrCutSmoothMagn, MagnSmoothParams.OctFactor(t3), False, _
                                MagnSmoothParams.FreqL(t3), MagnSmoothParams.FreqH(t3), Fs, tIrCutFftLen)
        Next
        fdMagnToMagndB(tIrCutSmoothMagn, IrCutSmoothMagndB, tIrCutFftLenH + 1)

        'Compute smoothed phase, wrapped phase and group delay
        ReDim IrCutSmoothPhase(tIrCutFftLenH)
        ReDim IrCutSmoothUnwrappedPhase(tIrCutFftLenH)
        ' Phase is smoothed while unwrapped and then wrapped again. Group delay is taken from the
        ' smoothed unwrapped curve.
        fdFastHannSmoothing(IrCutUnwrappedPhase, IrCutSmoothUnwrappedPhase, PhaseSmoothParams.OctFactor(0), False, _
                            PhaseSmoothParams.FreqL(0), PhaseSmoothParams.FreqH(0), Fs, tIrCutFftLen)
        For t3 = 1 To PhaseSmoothParams.OctFactor.Length - 1
            fdFastHannSmoothing(IrCutSmoothUnwrappedPhase, IrCutSmoothUnwrappedPhase, PhaseSmoothParams.OctFactor(t3), False, _
                                PhaseSmoothParams.FreqL(t3), PhaseSmoothParams.FreqH(t3), Fs, tIrCutFftLen)
        Next
        fdWrapPhase(IrCutSmoothUnwrappedPhase, IrCutSmoothPhase, tIrCutFftLenH + 1)
        ReDim IrCutSmoothGroupDelayMs(tIrCutFftLenH)
        fdGroupDelayMs(Freq, IrCutSmoothUnwrappedPhase, IrCutSmoothGroupDelayMs, tIrCutFftLenH + 1)

        Return 0
    End Function

#End Region

#Region " Set Functions (Aeq connect variables) "
    ''' <summary>
    ''' Stages a new measure (frequency, magnitude in dB, phase in degrees) and wakes the worker,
    ''' which rebuilds everything from the impulse response down. The length comes from Freq, so
    ''' MagndB and PhaseDeg must have at least as many points.
    ''' </summary>
    Public Function ImportMeasure(ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double) As Integer Implements _AEQ.ImportMeasure
        'Raise start processing event
        RaiseEvent StartProcessing()
        'Create new impulse response
        Dim tSize As Integer
        SyncLock BgLock
            BgThreadRestartRequest = True
            tSize = Freq.Length
            dReDim(tExtIrFreq, tSize)
            dReDim(tExtIrMagndB, tSize)
            dReDim(tExtIrPhaseDeg, tSize)
            ' The staging arrays are sized to the new length first. BlockCopy counts bytes, hence
            ' 8 per Double.
            Buffer.BlockCopy(Freq, 0, tExtIrFreq, 0, 8 * tSize)
            Buffer.BlockCopy(MagndB, 0, tExtIrMagndB, 0, 8 * tSize)
            Buffer.BlockCopy(PhaseDeg, 0, tExtIrPhaseDeg, 0, 8 * tSize)
            tExtIrChanged = True
        End SyncLock

        ' Signalled after the lock is released. The worker acts on the restart flag that was
        ' already set above.
        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the window settings, clamped against the last rebuilt response. Starts are kept at
    ''' least 2 ms before the peak and not before _IrTime(0), and ends at least 2 ms after it and
    ''' not past the last _IrTime. Example: with the peak at 480 samples (10 ms), a RoomStart of
    ''' 0.009 becomes 0.008 and a RoomEnd of 0.011 becomes 0.012.
    ''' </summary>
    Public Function SetIrCutWin(ByRef WParams As IrCutWinParams) As Integer Implements _AEQ.SetIrCutWin
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            ' The auto window values are not staged here. IrCut_Update reads RoomAutoStart and the
            ' other auto fields straight from Params.IrCutWin when AutoEnable is set.
            tIrCutWinParams.AutoEnable = WParams.AutoEnable
            tIrCutWinParams.RoomStart = WParams.RoomStart
            tIrCutWinParams.RoomEnd = WParams.RoomEnd
            tIrCutWinParams.SpeakerStart = WParams.SpeakerStart
            tIrCutWinParams.SpeakerEnd = WParams.SpeakerEnd
            tIrCutWinParams.Taper = WParams.Taper
            If tIrCutWinParams.RoomStart > _IrLatency / FS - 0.002 Then tIrCutWinParams.RoomStart = _IrLatency / FS - 0.002
            If tIrCutWinParams.RoomStart < _IrTime(0) Then tIrCutWinParams.RoomStart = _IrTime(0)
            If tIrCutWinParams.RoomEnd < _IrLatency / FS + 0.002 Then tIrCutWinParams.RoomEnd = _IrLatency / FS + 0.002
            If tIrCutWinParams.RoomEnd > _IrTime(_IrFftLen - 1) Then tIrCutWinParams.RoomEnd = _IrTime(_IrFftLen - 1)
            If tIrCutWinParams.SpeakerStart > _IrLatency / FS - 0.002 Then tIrCutWinParams.SpeakerStart = _IrLatency / FS - 0.002
            If tIrCutWinParams.SpeakerStart < _IrTime(0) Then tIrCutWinParams.SpeakerStart = _IrTime(0)
            If tIrCutWinParams.SpeakerEnd < _IrLatency / FS + 0.002 Then tIrCutWinParams.SpeakerEnd = _IrLatency / FS + 0.002
            If tIrCutWinParams.SpeakerEnd > _IrTime(_IrFftLen - 1) Then tIrCutWinParams.SpeakerEnd = _IrTime(_IrFftLen - 1)
            ' Taper is a percentage and is held to 0–100 before the merge.
            If tIrCutWinParams.Taper < 0 Then
                tIrCutWinParams.Taper = 0
            ElseIf tIrCutWinParams.Taper > 100 Then
                tIrCutWinParams.Taper = 100
            End If
            tIrCutWinParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the list of magnitude smoothing passes, each with band edges and an octave factor.
    ''' After this only the magnitude smoothing, correction ranges and filter are recomputed, unless
    ''' other changes are pending.
    ''' </summary>
    Public Function SetMagnSmoothing(ByRef SParams As SmoothingParams) As Integer Implements _AEQ.SetMagnSmoothing
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            ' The pass count is taken from FreqL, so FreqH and OctFactor must be at least as long.
            Dim tSize As Integer = SParams.FreqL.Length
            dReDim(tMagnSmoothingParams._FreqL, tSize)
            dReDim(tMagnSmoothingParams._FreqH, tSize)
            dReDim(tMagnSmoothingParams._OctFactor, tSize)
            Dim t1 As Integer
            For t1 = 0 To tSize - 1
                tMagnSmoothingParams.FreqL(t1) = SParams.FreqL(t1)
                tMagnSmoothingParams.FreqH(t1) = SParams.FreqH(t1)
                tMagnSmoothingParams.OctFactor(t1) = SParams.OctFactor(t1)
            Next
            tMagnSmoothingParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Same staging as SetMagnSmoothing, for the passes applied to the unwrapped phase.
    ''' </summary>
    Public Function SetPhaseSmoothing(ByRef SParams As SmoothingParams) As Integer Implements _AEQ.SetPhaseSmoothing
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            Dim tSize As Integer = SParams.FreqL.Length
            dReDim(tPhaseSmoothingParams._FreqL, tSize)
            dReDim(tPhaseSmoothingParams._FreqH, tSize)
            dReDim(tPhaseSmoothingParams._OctFactor, tSize)
            Dim t1 As Integer
            For t1 = 0 To tSize - 1
                tPhaseSmoothingParams.FreqL(t1) = SParams.FreqL(t1)
                tPhaseSmoothingParams.FreqH(t1) = SParams.FreqH(t1)
                tPhaseSmoothingParams.OctFactor(t1) = SParams.OctFactor(t1)
            Next
            tPhaseSmoothingParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the target: level, type, the optional slope table and the target bells. The change
    ''' flags on TParams are cleared after copying, so the caller's object records what has already
    ''' been sent.
    ''' </summary>
    Public Function SetTarget(ByRef TParams As AeqTargetParams) As Integer Implements _AEQ.SetTarget
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            Dim t1, LOldPeq, LPeq As Integer


            tTargetParams.Level = TParams.Level
            tTargetParams.Type = TParams.Type
            ' The slope table is copied only when the caller marks it changed. Otherwise the
            ' previously staged table stays.
            If TParams.IsTableChanged = True Then
                tTargetParams.IsTableChanged = True
                LPeq = TParams.StartFreq.Length
                dReDim(tTargetParams._StartFreq, LPeq)
                dReDim(tTargetParams._StopFreq, LPeq)
                dReDim(tTargetParams._Slope, LPeq)
                Buffer.BlockCopy(TParams.StartFreq, 0, tTargetParams.StartFreq, 0, 8 * LPeq)
                Buffer.BlockCopy(TParams.StopFreq, 0, tTargetParams.StopFreq, 0, 8 * LPeq)
                Buffer.BlockCopy(TParams.Slope, 0, tTargetParams.Slope, 0, 8 * LPeq)
                TParams.IsTableChanged = False
            End If

            ' Using -1 when no staged array exists yet forces the reallocation branch on first
            ' use, even for an empty bell list.
            If IsNothing(tTargetParams.Peq) Then
                LOldPeq = -1
            Else
                LOldPeq = tTargetParams.Peq.Length
            End If
            LPeq = TParams.Peq.Length
            ' With the same bell count, fields are copied in place and each bell keeps its own
            ' IsChanged, so unchanged bells keep their cached curves. With a different count,
            ' every bell is rebuilt and marked changed.
            If LPeq = LOldPeq Then
                For t1 = 0 To LPeq - 1
                    tTargetParams.Peq(t1).IsChanged = TParams.Peq(t1).IsChanged
                    tTargetParams.Peq(t1).Type = TParams.Peq(t1).Type
                    tTargetParams.Peq(t1).Freq = TParams.Peq(t1).Freq
                    tTargetParams.Peq(t1).Gain = TParams.Peq(t1).Gain
                    tTargetParams.Peq(t1).Q = TParams.Peq(t1).Q
                    TParams.Peq(t1).IsChanged = False
                Next t1
            Else
                ReDim tTargetParams._Peq(LPeq - 1)
                For t1 = 0 To LPeq - 1
                    tTargetParams.Peq(t1) = New PeqParams
                    tTargetParams.Peq(t1).IsChanged = True
                    tTargetParams.Peq(t1).Type = TParams.Peq(t1).Type
                    tTargetParams.Peq(t1).Freq = TParams.Peq(t1).Freq
                    tTargetParams.Peq(t1).Gain = TParams.Peq(t1).Gain
                    tTargetParams.Peq(t1).Q = TParams.Peq(t1).Q
                    TParams.Peq(t1).IsChanged = False
                Next t1
            End If

            tTargetParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages post-EQ bells the same way SetTarget stages target bells. Post-EQ has no level, type
    ''' or slope table.
    ''' </summary>
    Public Function SetPostEq(ByRef EParams As PostEqParams) As Integer Implements _AEQ.SetPostEq
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            Dim t1, LOldPeq, LPeq As Integer

            If IsNothing(tPostEqParams.Peq) Then
                LOldPeq = -1
            Else
                LOldPeq = tPostEqParams.Peq.Length
            End If
            LPeq = EParams.Peq.Length
            If LPeq = LOldPeq Then
                For t1 = 0 To LPeq - 1
                    tPostEqParams.Peq(t1).IsChanged = EParams.Peq(t1).IsChanged
                    tPostEqParams.Peq(t1).Type = EParams.Peq(t1).Type
                    tPostEqParams.Peq(t1).Freq = EParams.Peq(t1).Freq
                    tPostEqParams.Peq(t1).Gain = EParams.Peq(t1).Gain
                    tPostEqParams.Peq(t1).Q = EParams.Peq(t1).Q
                    EParams.Peq(t1).IsChanged = False
                Next t1
            Else
                ReDim tPostEqParams._Peq(LPeq - 1)
                For t1 = 0 To LPeq - 1
                    tPostEqParams.Peq(t1) = New PeqParams
                    tPostEqParams.Peq(t1).IsChanged = True
                    tPostEqParams.Peq(t1).Type = EParams.Peq(t1).Type
                    tPostEqParams.Peq(t1).Freq = EParams.Peq(t1).Freq
                    tPostEqParams.Peq(t1).Gain = EParams.Peq(t1).Gain
                    tPostEqParams.Peq(t1).Q = EParams.Peq(t1).Q
                    EParams.Peq(t1).IsChanged = False
                Next t1
            End If
            tPostEqParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the magnitude correction range, its switches and its per-frequency items (frequency,
    ''' percentage, bandwidth). Items are copied field by field, so later edits to the caller's
    ''' items do not reach the worker.
    ''' </summary>
    Public Function SetAeqMagnCorr(ByRef AParams As AeqCorrParams) As Integer Implements _AEQ.SetAeqMagnCorr
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            'Data available variables
            BgThreadRestartRequest = True
            Dim t1, LOldCorr, LCorr As Integer

            tAeqMagnCorrParams.Enable = AParams.Enable
            tAeqMagnCorrParams.FreqL = AParams.FreqL
            tAeqMagnCorrParams.FreqH = AParams.FreqH
            tAeqMagnCorrParams.AutoRangeEnable = AParams.AutoRangeEnable
            tAeqMagnCorrParams.AutoCorrEnable = AParams.AutoCorrEnable

            If IsNothing(tAeqMagnCorrParams.Corr) Then
                LOldCorr = -1
            Else
                LOldCorr = tAeqMagnCorrParams.Corr.Length
            End If
            LCorr = AParams.Corr.Length
            ' With an equal count the existing items are updated in place; otherwise a new item
            ' array is built. Either way the caller's Corr array is never kept.
            If LCorr = LOldCorr Then
                For t1 = 0 To LCorr - 1
                    tAeqMagnCorrParams.Corr(t1).Freq = AParams.Corr(t1).Freq
                    tAeqMagnCorrParams.Corr(t1).Perc = AParams.Corr(t1).Perc
                    tAeqMagnCorrParams.Corr(t1).Bw = AParams.Corr(t1).Bw
                Next t1
            Else
                ReDim tAeqMagnCorrParams._Corr(LCorr - 1)
                For t1 = 0 To LCorr - 1
                    tAeqMagnCorrParams.Corr(t1) = New AeqCorrItem
                    tAeqMagnCorrParams.Corr(t1).Freq = AParams.Corr(t1).Freq
                    tAeqMagnCorrParams.Corr(t1).Perc = AParams.Corr(t1).Perc
                    tAeqMagnCorrParams.Corr(t1).Bw = AParams.Corr(t1).Bw
                Next t1
            End If
            tAeqMagnCorrParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Same staging as SetAeqMagnCorr, for the phase correction range and items.
    ''' </summary>
    Public Function SetAeqPhaseCorr(ByRef AParams As AeqCorrParams) As Integer Implements _AEQ.SetAeqPhaseCorr
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            'Data available variables
            BgThreadRestartRequest = True
            Dim t1, LOldCorr, LCorr As Integer

            tAeqPhaseCorrParams.Enable = AParams.Enable
            tAeqPhaseCorrParams.FreqL = AParams.FreqL
            tAeqPhaseCorrParams.FreqH = AParams.FreqH
            tAeqPhaseCorrParams.AutoRangeEnable = AParams.AutoRangeEnable
            tAeqPhaseCorrParams.AutoCorrEnable = AParams.AutoCorrEnable
            If IsNothing(tAeqPhaseCorrParams.Corr) Then
                LOldCorr = -1
            Else
                LOldCorr = tAeqPhaseCorrParams.Corr.Length
            End If
            LCorr = AParams.Corr.Length
            If LCorr = LOldCorr Then
                For t1 = 0 To LCorr - 1
                    tAeqPhaseCorrParams.Corr(t1).Freq = AParams.Corr(t1).Freq
                    tAeqPhaseCorrParams.Corr(t1).Perc = AParams.Corr(t1).Perc
                    tAeqPhaseCorrParams.Corr(t1).Bw = AParams.Corr(t1).Bw
                Next t1
            Else
                ReDim tAeqPhaseCorrParams._Corr(LCorr - 1)
                For t1 = 0 To LCorr - 1
                    tAeqPhaseCorrParams.Corr(t1) = New AeqCorrItem
                    tAeqPhaseCorrParams.Corr(t1).Freq = AParams.Corr(t1).Freq
                    tAeqPhaseCorrParams.Corr(t1).Perc = AParams.Corr(t1).Perc
                    tAeqPhaseCorrParams.Corr(t1).Bw = AParams.Corr(t1).Bw
                Next t1
            End If
            tAeqPhaseCorrParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the FIR length, latency mode, phase flags and MaxFreq, which is passed to fdPhaseInv.
    ''' The correction curves are recomputed as well, because their automatic lower edge is 153600 /
    ''' NrTaps.
    ''' </summary>
    Public Function SetAeqFir(ByRef FParams As AeqFirParams) As Integer Implements _AEQ.SetAeqFir
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            tAeqFirParams.NrTaps = FParams.NrTaps
            tAeqFirParams.LatencyMs = FParams.LatencyMs
            tAeqFirParams.AutoLatencyEnable = FParams.AutoLatencyEnable
            tAeqFirParams.MinimizeLatency = FParams.MinimizeLatency
            tAeqFirParams.MinimizeError = FParams.MinimizeError
            tAeqFirParams.MinimumPhase = FParams.MinimumPhase
            tAeqFirParams.LinearPhase = FParams.LinearPhase
            tAeqFirParams.MaxFreq = FParams.MaxFreq
            tAeqFirParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function


    ''' <summary>
    ''' Stages the IIR sample rate, filter count and gain limits. Unless other changes are pending,
    ''' the worker then reruns only Aeq_Update.
    ''' </summary>
    Public Function SetAeqIir(ByRef IParams As AeqIirParams) As Integer Implements _AEQ.SetAeqIir
        'Raise start processing event
        RaiseEvent StartProcessing()

        SyncLock BgLock
            BgThreadRestartRequest = True
            tAeqIirParams.Fs = IParams.Fs
            tAeqIirParams.NrFilters = IParams.NrFilters
            tAeqIirParams.MaxFilterGaindB = IParams.MaxFilterGaindB
            tAeqIirParams.MinFilterGaindB = IParams.MinFilterGaindB
            tAeqIirParamsChanged = True
        End SyncLock

        BgEvent.Set()
        Return 0
    End Function

#End Region

#Region " Compute Freq, Phase and Magn buffers for output (interface) "

    ''' <summary>
    ''' Converts any buffer to dB. The output must be at least as long as the input.
    ''' </summary>
    Public Function ComputedBBuffer(ByRef LinBuf() As Double, ByRef dBBuf() As Double) As Integer Implements _AEQ.ComputedBBuffer
        LinTodB(LinBuf, dBBuf, LinBuf.Length)
        Return 0
    End Function


    ''' <summary>
    ''' Fills TimeBuf with StartTime + n / 48000. Example: a StartTime of -0.01 makes entry 480
    ''' exactly 0 s.
    ''' </summary>
    Public Function ComputeTimeBuffer(ByRef TimeBuf() As Double, ByRef StartTime As Double) As Integer Implements _AEQ.ComputeTimeBuffer
        Dim TimeRes As Double = 1 / FS
        Dim t1 As Integer

        For t1 = 0 To TimeBuf.Length - 1
            TimeBuf(t1) = StartTime + t1 * TimeRes
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Returns the grid that matches a curve of FreqBuf.Length points. When (L - 1) × 2 is a power
    ''' of two the grid is uniform; otherwise it is treated as an extended grid. Example: 5051
    ''' points give 10100, NextNumPowerOfTwo gives 16384, and halving that to 8192 selects
    ''' ExtFreqBuf8k, which has 5051 points.
    ''' </summary>
    Public Function ComputeFreqBuffer(ByRef FreqBuf() As Double, ByRef FreqLogBuf() As Double) As Integer Implements _AEQ.ComputeFreqBuffer
        Dim LBuf, Lx2Buf, LFftLen As Integer
        Dim tFreqBuf(), tFreqLogBuf() As Double

        LBuf = FreqBuf.Length
        Lx2Buf = (LBuf - 1) * 2
        LFftLen = NextNumPowerOfTwo(Lx2Buf)
        ' Example: 4097 points give 8192, already a power of two, so the uniform 8192-point grid
        ' is returned.
        If LFftLen = Lx2Buf Then 'No extension is required
            tFreqBuf = GetFreqBuffer(LFftLen)
            tFreqLogBuf = GetFreqLogBuffer(LFftLen)
        Else 'Extension required to avoid circular effect
            tFreqBuf = GetExtFreqBuffer(LFftLen \ 2)
            tFreqLogBuf = GetExtFreqLogBuffer(LFftLen \ 2)
        End If

        Buffer.BlockCopy(tFreqBuf, 0, FreqBuf, 0, 8 * tFreqBuf.Length)
        ' Both arrays must already be allocated by the caller with the grid's length, because
        ' nothing is resized here.
        Buffer.BlockCopy(tFreqLogBuf, 0, FreqLogBuf, 0, 8 * tFreqBuf.Length)
        Return 0
    End Function


    ''' <summary>
    ''' Unwraps a caller-supplied wrapped phase. UnwrappedPhaseBuf must already have the same
    ''' length.
    ''' </summary>
    Public Function ComputeUnwrappedPhaseBuffer(ByRef PhaseBuf() As Double, ByRef UnwrappedPhaseBuf() As Double) As Object Implements _AEQ.ComputeUnwrappedPhaseBuffer
        fdUnwrapPhase(PhaseBuf, UnwrappedPhaseBuf, PhaseBuf.Length)
        Return 0
    End Function


    ''' <summary>
    ''' Group delay is always computed on a uniform grid. An extended-grid input is first
    ''' downsampled to the uniform bins, differentiated there, and then upsampled back to the
    ''' caller's length.
    ''' </summary>
    Public Function ComputeGroupDelayMsBuffer(ByRef FreqBuf() As Double, ByRef UnwrappedPhaseBuf() As Double, ByRef GroupDelayMsBuf() As Double) As Integer Implements _AEQ.ComputeGroupDelayMsBuffer
        Dim tFftLen As Integer = (FreqBuf.Length - 1) * 2
        Dim tNewFftLen As Integer = NextNumPowerOfTwo(tFftLen)

        If tNewFftLen = tFftLen Then
            fdGroupDelayMs(FreqBuf, UnwrappedPhaseBuf, GroupDelayMsBuf, FreqBuf.Length)
        Else
            Dim tNewFreqBuf() As Double
            Dim tNewGroupDelayMsBuf(), tNewUnwrappedPhaseBuf() As Double
            Dim tNewIrCutFftLen As Integer = MIN_FFT_LEN
            Dim tBufLen As Integer = FreqBuf.Length
            ' Finds the FFT length whose extended grid has the caller's length. Example: 8602
            ' points stop at 16384, and 16521 points stop at 32768.
            While GetExtFreqBuffer(tNewIrCutFftLen).Length <> tBufLen
                tNewIrCutFftLen *= 2
            End While
            tNewFreqBuf = GetFreqBuffer(tNewIrCutFftLen)
            Dim tNewIrCutFftLenH As Integer = tNewIrCutFftLen \ 2
            ReDim tNewUnwrappedPhaseBuf(tNewIrCutFftLenH), tNewGroupDelayMsBuf(tNewIrCutFftLenH)
            ExtFreqFastDownSample(UnwrappedPhaseBuf, tNewUnwrappedPhaseBuf, tNewIrCutFftLen)
            fdGroupDelayMs(tNewFreqBuf, tNewUnwrappedPhaseBuf, tNewGroupDelayMsBuf, tNewIrCutFftLenH + 1)
            ExtFreqFastUpSample(tNewGroupDelayMsBuf, GroupDelayMsBuf, tNewIrCutFftLen)
        End If

        Return 0
    End Function

#End Region

#Region " Public Properties (Aeq connect variables) "
    'AeqMode property get and Let function
    Public Property AeqMode() As Integer Implements _AEQ.AeqMode
        Get
            ' Getters report the value the worker has applied, so right after a set they still
            ' return the old value until the merge runs.
            Return Params.AeqMode
        End Get
        Set(Value As Integer)
            ' The comparison is with the applied value, not with a staged one. Setting the applied
            ' value again while a different value is staged leaves the staged value in place.
            If Value <> Params.AeqMode Then
                'Raise start processing event
                RaiseEvent StartProcessing()

                'Update parameters
                SyncLock BgLock
                    BgThreadRestartRequest = True
                    tAeqMode = Value
                    tAeqModeChanged = True
                End SyncLock
                'Wake up the thread if it is waiting for an alarm
                BgEvent.Set()
            End If
        End Set
    End Property

    'AeqType property get and Let function
    Public Property AeqType() As Integer Implements _AEQ.AeqType
        Get
            Return Params.AeqType
        End Get
        Set(Value As Integer)
            If Value <> Params.AeqType Then
                'Raise start processing event
                RaiseEvent StartProcessing()

                'Update parameters
                SyncLock BgLock
                    BgThreadRestartRequest = True
                    tAeqType = Value
                    tAeqTypeChanged = True
                End SyncLock
                'Wake up the thread if it is waiting for an alarm
                BgEvent.Set()
            End If
        End Set
    End Property

    'AeqBoost property get and Let function
    Public Property AeqMaxBoostdB() As Double Implements _AEQ.AeqMaxBoostdB
        Get
            Return Params.AeqMaxBoostdB
        End Get
        Set(Value As Double)
            If Value <> Params.AeqMaxBoostdB Then
                'Raise start processing event
                RaiseEvent StartProcessing()

                'Update parameters
                SyncLock BgLock
                    BgThreadRestartRequest = True
                    tAeqMaxBoostdB = Value
                    tAeqMaxBoostdBChanged = True
                End SyncLock
                'Wake up the thread if it is waiting for an alarm
                BgEvent.Set()
            End If
        End Set
    End Property

    'IrCutWin property get function
    Public ReadOnly Property IrCutWin() As IrCutWinParams Implements _AEQ.IrCutWin
        Get
            Return Params._IrCutWin
        End Get
    End Property

    'AeqMagnCorr properties get function
    Public ReadOnly Property AeqMagnCorr() As AeqCorrParams Implements _AEQ.AeqMagnCorr
        Get
            ' The worker writes AutoFreqL and AutoFreqH into this object when auto range is on, so
            ' reading them shows the range it used last.
            Return Params._AeqMagnCorr
        End Get
    End Property

    'AeqPhaseCorr properties get function
    Public ReadOnly Property AeqPhaseCorr() As AeqCorrParams Implements _AEQ.AeqPhaseCorr
        Get
            Return Params._AeqPhaseCorr
        End Get
    End Property

    'IrChanged property function
    Public ReadOnly Property IrChanged() As Boolean Implements _AEQ.IrChanged
        Get
            ' One-shot flag: the getter returns True once after each rebuild and then resets it,
            ' so two readers would split the notifications between them. Every Changed property
            ' below follows the same pattern.
            IrChanged = _IrChanged
            _IrChanged = False
        End Get
    End Property

    Public ReadOnly Property IrTime() As Double() Implements _AEQ.IrTime
        Get
            ' Array properties return the field's current array itself, not a copy. The worker may
            ' reallocate or overwrite it on its next pass, so a caller that keeps it should copy
            ' it.
            Return _IrTime
        End Get
    End Property

    Public ReadOnly Property Ir() As Double() Implements _AEQ.Ir
        Get
            Return _Ir
        End Get
    End Property

    Public ReadOnly Property IrdB() As Double() Implements _AEQ.IrdB
        Get
            Return _IrdB
        End Get
    End Property

    Public ReadOnly Property IrFreq() As Double() Implements _AEQ.IrFreq
        Get
            Return _IrFreq
        End Get
    End Property

    Public ReadOnly Property IrFreqLog() As Double() Implements _AEQ.IrFreqLog
        Get
            Return _IrFreqLog
        End Get
    End Property

    Public ReadOnly Property IrMagndB() As Double() Implements _AEQ.IrMagndB
        Get
            Return _IrMagndB
        End Get
    End Property

    Public ReadOnly Property IrPhase() As Double() Implements _AEQ.IrPhase
        Get
            Return _IrPhase
        End Get
    End Property

    Public ReadOnly Property IrUnwrappedPhase() As Double() Implements _AEQ.IrUnwrappedPhase
        Get
            Return _IrUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property IrGroupDelayMs() As Double() Implements _AEQ.IrGroupDelayMs
        Get
            Return _IrGroupDelayMs
        End Get
    End Property

    Public ReadOnly Property IrLatency() As Integer Implements _AEQ.IrLatency
        Get
            ' Peak position in samples. At 48000 Hz a value of 480 means 10 ms after time zero.
            Return _IrLatency
        End Get
    End Property

    Public ReadOnly Property IrMixingTimeMs() As Integer Implements _AEQ.IrMixingTimeMs
        Get
            Return _IrMixingTimeMs
        End Get
    End Property

    Public ReadOnly Property IrCutChanged() As Boolean Implements _AEQ.IrCutChanged
        Get
            IrCutChanged = _IrCutChanged
            _IrCutChanged = False
        End Get
    End Property

    Public ReadOnly Property IrCutTime() As Double() Implements _AEQ.IrCutTime
        Get
            Return _IrCutTime
        End Get
    End Property

    Public ReadOnly Property IrCut() As Double() Implements _AEQ.IrCut
        Get
            Return _IrCut
        End Get
    End Property

    Public ReadOnly Property IrCutdB() As Double() Implements _AEQ.IrCutdB
        Get
            Return _IrCutdB
        End Get
    End Property

    Public ReadOnly Property IrCutFreq() As Double() Implements _AEQ.IrCutFreq
        Get
            Return _IrCutFreq
        End Get
    End Property

    Public ReadOnly Property IrCutFreqLog() As Double() Implements _AEQ.IrCutFreqLog
        Get
            Return _IrCutFreqLog
        End Get
    End Property

    Public ReadOnly Property IrCutExtFreq() As Double() Implements _AEQ.IrCutExtFreq
        Get
            Return _IrCutExtFreq
        End Get
    End Property

    Public ReadOnly Property IrCutExtFreqLog() As Double() Implements _AEQ.IrCutExtFreqLog
        Get
            Return _IrCutExtFreqLog
        End Get
    End Property

    Public ReadOnly Property IrCutMagndB() As Double() Implements _AEQ.IrCutMagndB
        Get
            Return _IrCutMagndB
        End Get
    End Property

    Public ReadOnly Property IrCutPhase() As Double() Implements _AEQ.IrCutPhase
        Get
            Return _IrCutPhase
        End Get
    End Property

    Public ReadOnly Property IrCutUnwrappedPhase() As Double() Implements _AEQ.IrCutUnwrappedPhase
        Get
            Return _IrCutUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property IrCutGroupDelayMs() As Double() Implements _AEQ.IrCutGroupDelayMs
        Get
            Return _IrCutGroupDelayMs
        End Get
    End Property

    Public ReadOnly Property IrCutSmoothChanged() As Boolean Implements _AEQ.IrCutSmoothChanged
        Get
            IrCutSmoothChanged = _IrCutSmoothChanged
            _IrCutSmoothChanged = False
        End Get
    End Property

    Public ReadOnly Property IrCutSmoothMagndB() As Double() Implements _AEQ.IrCutSmoothMagndB
        Get
            Return _IrCutSmoothMagndB
        End Get
    End Property

    Public ReadOnly Property IrCutSmoothPhase() As Double() Implements _AEQ.IrCutSmoothPhase
        Get
            Return _IrCutSmoothPhase
        End Get
    End Property

    Public ReadOnly Property IrCutSmoothUnwrappedPhase() As Double() Implements _AEQ.IrCutSmoothUnwrappedPhase
        Get
            Return _IrCutSmoothUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property IrCutSmoothGroupDelayMs() As Double() Implements _AEQ.IrCutSmoothGroupDelayMs
        Get
            Return _IrCutSmoothGroupDelayMs
        End Get
    End Property

    Public ReadOnly Property TargetChanged() As Boolean Implements _AEQ.TargetChanged
        Get
            TargetChanged = _TargetChanged
            _TargetChanged = False
        End Get
    End Property

    Public ReadOnly Property TargetMagndB() As Double() Implements _AEQ.TargetMagndB
        Get
            Return _TargetMagndB
        End Get
    End Property

    Public ReadOnly Property PostEqChanged() As Boolean Implements _AEQ.PostEqChanged
        Get
            PostEqChanged = _PostEqChanged
            _PostEqChanged = False
        End Get
    End Property

    Public ReadOnly Property PostEqMagndB() As Double() Implements _AEQ.PostEqMagndB
        Get
            Return _PostEqMagndB
        End Get
    End Property

    Public ReadOnly Property TargetPostEqChanged() As Boolean Implements _AEQ.TargetPostEqChanged
        Get
            TargetPostEqChanged = _TargetPostEqChanged
            _TargetPostEqChanged = False
        End Get
    End Property

    Public ReadOnly Property TargetPostEqMagndB() As Double() Implements _AEQ.TargetPostEqMagndB
        Get
            Return _TargetPostEqMagndB
        End Get
    End Property

    Public ReadOnly Property AeqChanged() As Boolean Implements _AEQ.AeqChanged
        Get
            AeqChanged = _AeqChanged
            _AeqChanged = False
        End Get
    End Property

    Public ReadOnly Property AeqTime() As Double() Implements _AEQ.AeqTime
        Get
            Return _AeqTime
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other properties, this one is declared without Implements.
    ''' </summary>
    Public ReadOnly Property Aeq() As Double()
        Get
            Return _Aeq
        End Get
    End Property

    Public ReadOnly Property AeqdB() As Double() Implements _AEQ.AeqdB
        Get
            Return _AeqdB
        End Get
    End Property

    Public ReadOnly Property AeqMagndB() As Double() Implements _AEQ.AeqMagndB
        Get
            Return _AeqMagndB
        End Get
    End Property

    Public ReadOnly Property AeqPhase() As Double() Implements _AEQ.AeqPhase
        Get
            Return _AeqPhase
        End Get
    End Property

    Public ReadOnly Property AeqUnwrappedPhase() As Double() Implements _AEQ.AeqUnwrappedPhase
        Get
            Return _AeqUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property AeqGroupDelayMs() As Double() Implements _AEQ.AeqGroupDelayMs
        Get
            Return _AeqGroupDelayMs
        End Get
    End Property

    Public ReadOnly Property AeqFirCoef() As Double() Implements _AEQ.AeqFirCoef
        Get
            Return _AeqFirCoef
        End Get
    End Property

    Public ReadOnly Property AeqFirLatency() As Integer Implements _AEQ.AeqFirLatency
        Get
            Return _AeqFirLatency
        End Get
    End Property

    Public ReadOnly Property AeqFirLatencyMs() As Double Implements _AEQ.AeqFirLatencyMs
        Get
            Return _AeqFirLatencyMs
        End Get
    End Property

    Public ReadOnly Property AeqIirFreq() As Integer() Implements _AEQ.AeqIirFreq
        Get
            Return _AeqIirFreq
        End Get
    End Property

    Public ReadOnly Property AeqIirGain() As Integer() Implements _AEQ.AeqIirGain
        Get
            Return _AeqIirGain
        End Get
    End Property

    Public ReadOnly Property AeqIirQ() As Integer() Implements _AEQ.AeqIirQ
        Get
            Return _AeqIirQ
        End Get
    End Property

    Public ReadOnly Property AeqMagnCorrChanged() As Boolean Implements _AEQ.AeqMagnCorrChanged
        Get
            AeqMagnCorrChanged = _AeqMagnCorrChanged
            _AeqMagnCorrChanged = False
        End Get
    End Property

    Public ReadOnly Property AeqMagnCorrPerc() As Double() Implements _AEQ.AeqMagnCorrPerc
        Get
            Return _AeqMagnCorrPerc
        End Get
    End Property

    Public ReadOnly Property AeqPhaseCorrChanged() As Boolean Implements _AEQ.AeqPhaseCorrChanged
        Get
            AeqPhaseCorrChanged = _AeqPhaseCorrChanged
            _AeqPhaseCorrChanged = False
        End Get
    End Property

    Public ReadOnly Property AeqPhaseCorrPerc() As Double() Implements _AEQ.AeqPhaseCorrPerc
        Get
            Return _AeqPhaseCorrPerc
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqTime() As Double() Implements _AEQ.XIrCutAeqTime
        Get
            Return _XIrCutAeqTime
        End Get
    End Property

    Public ReadOnly Property XIrCutAeq() As Double() Implements _AEQ.XIrCutAeq
        Get
            Return _XIrCutAeq
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqdB() As Double() Implements _AEQ.XIrCutAeqdB
        Get
            Return _XIrCutAeqdB
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqMagndB() As Double() Implements _AEQ.XIrCutAeqMagndB
        Get
            Return _XIrCutAeqMagndB
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqPhase() As Double() Implements _AEQ.XIrCutAeqPhase
        Get
            Return _XIrCutAeqPhase
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqUnwrappedPhase() As Double() Implements _AEQ.XIrCutAeqUnwrappedPhase
        Get
            Return _XIrCutAeqUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property XIrCutAeqGroupDelayMs() As Double() Implements _AEQ.XIrCutAeqGroupDelayMs
        Get
            Return _XIrCutAeqGroupDelayMs
        End Get
    End Property

    Public ReadOnly Property XIrCutSmoothAeqMagndB() As Double() Implements _AEQ.XIrCutSmoothAeqMagndB
        Get
            Return _XIrCutSmoothAeqMagndB
        End Get
    End Property

    Public ReadOnly Property XIrCutSmoothAeqPhase() As Double() Implements _AEQ.XIrCutSmoothAeqPhase
        Get
            Return _XIrCutSmoothAeqPhase
        End Get
    End Property

    Public ReadOnly Property XIrCutSmoothAeqUnwrappedPhase() As Double() Implements _AEQ.XIrCutSmoothAeqUnwrappedPhase
        Get
            Return _XIrCutSmoothAeqUnwrappedPhase
        End Get
    End Property

    Public ReadOnly Property XIrCutSmoothAeqGroupDelayMs() As Double() Implements _AEQ.XIrCutSmoothAeqGroupDelayMs
        Get
            Return _XIrCutSmoothAeqGroupDelayMs
        End Get
    End Property

#End Region


#Region " Background Thread Procedures "
    ''' <summary>
    ''' Worker loop. It raises EndProcessing, sleeps until a setter requests work or Close aborts,
    ''' and then repeats merge-and-compute passes until no request is left. Each cascade checks the
    ''' restart flag after every stage and, if it is set, jumps back to merge. Unprefixed flags
    ''' clear only after DataAvailable, so the next pass redoes whatever was interrupted.
    ''' </summary>
    Private Sub BgTask()
        While True
            'Raise end processing event
            RaiseEvent EndProcessing()
            'Wait for a signal
            Do Until BgThreadRestartRequest = True
                ' Wakes on BgEvent or after 300 ms. The abort test runs only here, while the
                ' worker is idle.
                BgEvent.WaitOne(300)
                If BgThreadAbortRequest Then Exit Sub 'Close the thread
            Loop

            'Read new measure and parameters (no new parameters should arrive here)
            While True 'Loop only if new parameters are available
                SyncLock BgLock
                    ' Exit While leaves only this inner loop and returns to the outer one, which
                    ' raises EndProcessing and waits again.
                    If BgThreadRestartRequest = False Then Exit While
                    'Get last settings    
                    BgThreadRestartRequest = False

                    'Update pending parameters
                    Dim tSize As Integer

                    ' Each block copies a staged value into Params and turns its staged flag into
                    ' the unprefixed one the cascades read. An unprefixed flag left over from an
                    ' interrupted pass stays set.
                    If tExtIrChanged Then
                        ExtIrChanged = True
                        tExtIrChanged = False
                        tSize = tExtIrFreq.Length
                        dReDim(ExtIrFreq, tSize)
                        dReDim(ExtIrMagndB, tSize)
                        dReDim(ExtIrPhaseDeg, tSize)
                        Buffer.BlockCopy(tExtIrFreq, 0, ExtIrFreq, 0, 8 * tSize)
                        Buffer.BlockCopy(tExtIrMagndB, 0, ExtIrMagndB, 0, 8 * tSize)
                        Buffer.BlockCopy(tExtIrPhaseDeg, 0, ExtIrPhaseDeg, 0, 8 * tSize)

                    End If
                    If tAeqModeChanged Then
                        AeqModeChanged = True
                        tAeqModeChanged = False
                        Params.AeqMode = tAeqMode
                    End If
                    If tAeqTypeChanged Then
                        AeqTypeChanged = True
                        tAeqTypeChanged = False
                        Params.AeqType = tAeqType
                    End If
                    If tAeqMaxBoostdBChanged Then
                        AeqMaxBoostdBChanged = True
                        tAeqMaxBoostdBChanged = False
                        Params.AeqMaxBoostdB = tAeqMaxBoostdB
                    End If
                    ' Merged arrays are resized and filled element by element rather than by
                    ' assigning the staging arrays.
                    If tMagnSmoothingParamsChanged Then
                        MagnSmoothingParamsChanged = True
                        tMagnSmoothingParamsChanged = False
                        tSize = tMagnSmoothingParams.FreqL.Length
                        dReDim(Params.MagnSmoothing._FreqL, tSize)
                        dReDim(Params.MagnSmoothing._FreqH, tSize)
                        dReDim(Params.MagnSmoothing._OctFactor, tSize)
                        For t1 As Integer = 0 To tSize - 1
                            Params.MagnSmoothing.FreqL(t1) = tMagnSmoothingParams.FreqL(t1)
                            Params.MagnSmoothing.FreqH(t1) = tMagnSmoothingParams.FreqH(t1)
                            Params.MagnSmoothing.OctFactor(t1) = tMagnSmoothingParams.OctFactor(t1)
                        Next
                    End If
                    If tPhaseSmoothingParamsChanged Then
                        PhaseSmoothingParamsChanged = True
                        tPhaseSmoothingParamsChanged = False
                        tSize = tPhaseSmoothingParams.FreqL.Length
                        dReDim(Params.PhaseSmoothing._FreqL, tSize)
                        dReDim(Params.PhaseSmoothing._FreqH, tSize)
                        dReDim(Params.PhaseSmoothing._OctFactor, tSize)
                        For t1 As Integer = 0 To tSize - 1
                            Params.PhaseSmoothing.FreqL(t1) = tPhaseSmoothingParams.FreqL(t1)
                            Params.PhaseSmoothing.FreqH(t1) = tPhaseSmoothingParams.FreqH(t1)
                            Params.PhaseSmoothing.OctFactor(t1) = tPhaseSmoothingParams.OctFactor(t1)
                        Next
                    End If
                    If tIrCutWinParamsChanged Then
                        IrCutWinParamsChanged = True
                        tIrCutWinParamsChanged = False
                        Params.IrCutWin.AutoEnable = tIrCutWinParams.AutoEnable
                        Params.IrCutWin.RoomStart = tIrCutWinParams.RoomStart
                        Params.IrCutWin.RoomEnd = tIrCutWinParams.RoomEnd
                        Params.IrCutWin.SpeakerStart = tIrCutWinParams.SpeakerStart
                        Params.IrCutWin.SpeakerEnd = tIrCutWinParams.SpeakerEnd
                        Params.IrCutWin.Taper = tIrCutWinParams.Taper
                    End If
                    If tTargetParamsChanged Then
                        TargetParamsChanged = True
                        tTargetParamsChanged = False
                        Dim t1, LPeq As Integer
                        Params.Target.Level = tTargetParams.Level
                        Params.Target.Type = tTargetParams.Type
                        ' The slope table travels only when it is marked changed, and
                        ' IsTableChanged moves from the staged copy to Params so that
                        ' Target_Update rebuilds the base curve.
                        If tTargetParams.IsTableChanged Then
                            Params.Target.IsTableChanged = True
                            tTargetParams.IsTableChanged = False
                            LPeq = tTargetParams.StartFreq.Length
                            dReDim(Params.Target._StartFreq, LPeq)
                            dReDim(Params.Target._StopFreq, LPeq)
                            dReDim(Params.Target._Slope, LPeq)
                            Buffer.BlockCopy(tTargetParams.StartFreq, 0, Params.Target.StartFreq, 0, 8 * LPeq)
                            Buffer.BlockCopy(tTargetParams.StopFreq, 0, Params.Target.StopFreq, 0, 8 * LPeq)
                            Buffer.BlockCopy(tTargetParams.Slope, 0, Params.Target.Slope, 0, 8 * LPeq)
                        End If

                        LPeq = tTargetParams.Peq.Length
                        ' With the same count, the existing bell objects and their cached curves
                        ' are kept. With a new count they are all discarded and every bell is
                        ' marked changed, so Target_Update recomputes each one.
                        If LPeq = Params.Target.Peq.Length Then
                            For t1 = 0 To LPeq - 1
                                Params.Target.Peq(t1).IsChanged = tTargetParams.Peq(t1).IsChanged
                                Params.Target.Peq(t1).Type = tTargetParams.Peq(t1).Type
                                Params.Target.Peq(t1).Freq = tTargetParams.Peq(t1).Freq
                                Params.Target.Peq(t1).Gain = tTargetParams.Peq(t1).Gain
                                Params.Target.Peq(t1).Q = tTargetParams.Peq(t1).Q
                                tTargetParams.Peq(t1).IsChanged = False
                            Next t1
                        Else
                            ReDim Params.Target._Peq(LPeq - 1)
                            For t1 = 0 To LPeq - 1
                                Params.Target.Peq(t1) = New PeqParams
                                Params.Target.Peq(t1).IsChanged = True
                                Params.Target.Peq(t1).Type = tTargetParams.Peq(t1).Type
                                Params.Target.Peq(t1).Freq = tTargetParams.Peq(t1).Freq
                                Params.Target.Peq(t1).Gain = tTargetParams.Peq(t1).Gain
                                Params.Target.Peq(t1).Q = tTargetParams.Peq(t1).Q
                                tTargetParams.Peq(t1).IsChanged = False
                            Next t1
                        End If
                    End If
                    ' The post-EQ merge follows the same bell logic as the target merge.
                    If tPostEqParamsChanged Then
                        PostEqParamsChanged = True
                        tPostEqParamsChanged = False
                        Dim t1, LPeq As Integer
                        LPeq = tPostEqParams.Peq.Length
                        If LPeq = Params.PostEq.Peq.Length Then
                            For t1 = 0 To LPeq - 1
                                Params.PostEq.Peq(t1).IsChanged = tPostEqParams.Peq(t1).IsChanged
                                Params.PostEq.Peq(t1).Type = tPostEqParams.Peq(t1).Type
                                Params.PostEq.Peq(t1).Freq = tPostEqParams.Peq(t1).Freq
                                Params.PostEq.Peq(t1).Gain = tPostEqParams.Peq(t1).Gain
                                Params.PostEq.Peq(t1).Q = tPostEqParams.Peq(t1).Q
                                tPostEqParams.Peq(t1).IsChanged = False
                            Next t1
                        Else
                            ReDim Params.PostEq._Peq(LPeq - 1)
                            For t1 = 0 To LPeq - 1
                                Params.PostEq.Peq(t1) = New PeqParams
                                Params.PostEq.Peq(t1).IsChanged = True
                                Params.PostEq.Peq(t1).Type = tPostEqParams.Peq(t1).Type
                                Params.PostEq.Peq(t1).Freq = tPostEqParams.Peq(t1).Freq
                                Params.PostEq.Peq(t1).Gain = tPostEqParams.Peq(t1).Gain
                                Params.PostEq.Peq(t1).Q = tPostEqParams.Peq(t1).Q
                                tPostEqParams.Peq(t1).IsChanged = False
                            Next t1
                        End If
                    End If
                    If tAeqMagnCorrParamsChanged Then
                        AeqMagnCorrParamsChanged = True
                        tAeqMagnCorrParamsChanged = False
                        Dim t1, LCorr As Integer
                        Params.AeqMagnCorr.Enable = tAeqMagnCorrParams.Enable
                        Params.AeqMagnCorr.FreqL = tAeqMagnCorrParams.FreqL
                        Params.AeqMagnCorr.FreqH = tAeqMagnCorrParams.FreqH
                        Params.AeqMagnCorr.AutoRangeEnable = tAeqMagnCorrParams.AutoRangeEnable
                        Params.AeqMagnCorr.AutoCorrEnable = tAeqMagnCorrParams.AutoCorrEnable
                        LCorr = tAeqMagnCorrParams.Corr.Length
                        If LCorr = Params.AeqMagnCorr.Corr.Length Then
                            For t1 = 0 To LCorr - 1
                                Params.AeqMagnCorr.Corr(t1).Freq = tAeqMagnCorrParams.Corr(t1).Freq
                                Params.AeqMagnCorr.Corr(t1).Perc = tAeqMagnCorrParams.Corr(t1).Perc
                                Params.AeqMagnCorr.Corr(t1).Bw = tAeqMagnCorrParams.Corr(t1).Bw
                            Next t1
                        Else
                            ReDim Params.AeqMagnCorr._Corr(LCorr - 1)
                            For t1 = 0 To LCorr - 1
                                Params.AeqMagnCorr.Corr(t1) = New AeqCorrItem
                                Params.AeqMagnCorr.Corr(t1).Freq = tAeqMagnCorrParams.Corr(t1).Freq
                                Params.AeqMagnCorr.Corr(t1).Perc = tAeqMagnCorrParams.Corr(t1).Perc
                                Params.AeqMagnCorr.Corr(t1).Bw = tAeqMagnCorrParams.Corr(t1).Bw
                            Next t1
                        End If
                    End If
                    If tAeqPhaseCorrParamsChanged Then
                        AeqPhaseCorrParamsChanged = True
                        tAeqPhaseCorrParamsChanged = False
                        Dim t1, LCorr As Integer
                        Params.AeqPhaseCorr.Enable = tAeqPhaseCorrParams.Enable
                        Params.AeqPhaseCorr.FreqL = tAeqPhaseCorrParams.FreqL
                        Params.AeqPhaseCorr.FreqH = tAeqPhaseCorrParams.FreqH
                        Params.AeqPhaseCorr.AutoRangeEnable = tAeqPhaseCorrParams.AutoRangeEnable
                        Params.AeqPhaseCorr.AutoCorrEnable = tAeqPhaseCorrParams.AutoCorrEnable
                        LCorr = tAeqPhaseCorrParams.Corr.Length
                        If LCorr = Params.AeqPhaseCorr.Corr.Length Then
                            For t1 = 0 To LCorr - 1
                                Params.AeqPhaseCorr.Corr(t1).Freq = tAeqPhaseCorrParams.Corr(t1).Freq
                                Params.AeqPhaseCorr.Corr(t1).Perc = tAeqPhaseCorrParams.Corr(t1).Perc
                                Params.AeqPhaseCorr.Corr(t1).Bw = tAeqPhaseCorrParams.Corr(t1).Bw
                            Next t1
                        Else
                            ReDim Params.AeqPhaseCorr._Corr(LCorr - 1)
                            For t1 = 0 To LCorr - 1
                                Params.AeqPhaseCorr.Corr(t1) = New AeqCorrItem
                                Params.AeqPhaseCorr.Corr(t1).Freq = tAeqPhaseCorrParams.Corr(t1).Freq
                                Params.AeqPhaseCorr.Corr(t1).Perc = tAeqPhaseCorrParams.Corr(t1).Perc
                                Params.AeqPhaseCorr.Corr(t1).Bw = tAeqPhaseCorrParams.Corr(t1).Bw
                            Next t1
                        End If
                    End If
                    ' NrTaps reaches Params here, and both the correction ranges and the FIR read
                    ' it.
                    If tAeqFirParamsChanged Then
                        AeqFirParamsChanged = True
                        tAeqFirParamsChanged = False
                        Params.AeqFir.NrTaps = tAeqFirParams.NrTaps
                        Params.AeqFir.AutoLatencyEnable = tAeqFirParams.AutoLatencyEnable
                        Params.AeqFir.MinimizeLatency = tAeqFirParams.MinimizeLatency
                        Params.AeqFir.MinimizeError = tAeqFirParams.MinimizeError
                        Params.AeqFir.LatencyMs = tAeqFirParams.LatencyMs
                        Params.AeqFir.MinimumPhase = tAeqFirParams.MinimumPhase
                        Params.AeqFir.LinearPhase = tAeqFirParams.LinearPhase
                        Params.AeqFir.MaxFreq = tAeqFirParams.MaxFreq
                    End If
                    If tAeqIirParamsChanged Then
                        AeqIirParamsChanged = True
                        tAeqIirParamsChanged = False
                        Params.AeqIir.Fs = tAeqIirParams.Fs
                        Params.AeqIir.NrFilters = tAeqIirParams.NrFilters
                        Params.AeqIir.MaxFilterGaindB = tAeqIirParams.MaxFilterGaindB
                        Params.AeqIir.MinFilterGaindB = tAeqIirParams.MinFilterGaindB
                    End If
                End SyncLock

                ' Widest cascade: a new measure reruns every stage from Ir_Update down, with all
                ' three smoothing jobs and a forced target. It then clears all flags, so the
                ' narrower blocks below do nothing.
                If ExtIrChanged Then
                    Ir_Update()
                    ' A request staged during Ir_Update restarts at the merge. ExtIrChanged is
                    ' still True, so the whole cascade repeats with the newest values.
                    If BgThreadRestartRequest Then Continue While
                    IrCut_Update()
                    If BgThreadRestartRequest Then Continue While
                    IrCutSmooth_Update(True, True, True)
                    If BgThreadRestartRequest Then Continue While
                    Target_Update(True)
                    If BgThreadRestartRequest Then Continue While
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    ExtIrChanged = False
                    IrCutWinParamsChanged = False
                    AeqModeChanged = False
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                ' A window or mode change starts at IrCut_Update and reuses the response from the
                ' last measure.
                If IrCutWinParamsChanged = True Or AeqModeChanged = True Then
                    IrCut_Update()
                    If BgThreadRestartRequest Then Continue While
                    IrCutSmooth_Update(True, True, True)
                    If BgThreadRestartRequest Then Continue While
                    Target_Update(True)
                    If BgThreadRestartRequest Then Continue While
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    IrCutWinParamsChanged = False
                    AeqModeChanged = False
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                ' Smoothing changes redo only the affected smoothing jobs, without the auto
                ' target, and then the correction and filter. Target and post-EQ flags survive
                ' this block for the blocks below.
                If MagnSmoothingParamsChanged = True Or PhaseSmoothingParamsChanged = True Then
                    IrCutSmooth_Update(MagnSmoothingParamsChanged, PhaseSmoothingParamsChanged, False)
                    If BgThreadRestartRequest Then Continue While
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                ' With ForceUpdate False, Target_Update rebuilds the base curve only when the
                ' slope table or the grid length has changed.
                If TargetParamsChanged = True Then
                    Target_Update(False)
                    If BgThreadRestartRequest Then Continue While
                    ' Post-EQ, type and FIR changes staged with the target are applied here, as
                    ' this block clears their flags.
                    If PostEqParamsChanged Then PostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    If AeqTypeChanged Or AeqFirParamsChanged Then AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    AeqTypeChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                If PostEqParamsChanged = True Then
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue While
                    ' Type and FIR changes staged with the post-EQ are applied here, as this block
                    ' clears their flags.
                    If AeqTypeChanged Or AeqFirParamsChanged Then AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    AeqTypeChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                ' Filter type, correction or FIR changes need new correction curves, because their
                ' automatic edges depend on AeqType and NrTaps, before the filter is redesigned.
                If AeqTypeChanged = True Or AeqMagnCorrParamsChanged = True Or
                    AeqPhaseCorrParamsChanged = True Or AeqFirParamsChanged = True Then
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue While
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    AeqTypeChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If
                ' The boost limit and the IIR settings affect only the filter design, so only
                ' Aeq_Update runs.
                If AeqMaxBoostdBChanged = True Or AeqIirParamsChanged = True Then
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue While
                    RaiseEvent DataAvailable()
                    AeqMaxBoostdBChanged = False
                    AeqIirParamsChanged = False
                End If
            End While
        End While
    End Sub


    ''' <summary>
    ''' Rebuilds the impulse response and its uniform-grid curves from the staged measure. An input
    ''' already on a power-of-two FFT grid is used as it is; anything else is resampled through
    ''' fdInterpolateMeasure. The peak in the first half of _IrS becomes _IrLatency, the reference
    ''' for every window.
    ''' </summary>
    Private Sub Ir_Update()
        'Compute fft length
        Dim tExtIrLen, t1 As Integer
        Dim tRes1, tRes2, tRes3, tTimeRes As Double
        Dim tUpdateImpulse As Boolean = False
        tExtIrLen = ExtIrFreq.Length
        ' Spacing is sampled at the start, middle and end of the input. All three must agree
        ' within 0.1 Hz, and the implied FFT length must be a power of two. Example: 4097 points
        ' 5.859375 Hz apart imply 8192 and are taken directly. At least two points are needed.
        t1 = (tExtIrLen - 1) * 2
        tRes1 = ExtIrFreq(1) - ExtIrFreq(0)
        tRes2 = ExtIrFreq(tExtIrLen \ 2) - ExtIrFreq(tExtIrLen \ 2 - 1)
        tRes3 = ExtIrFreq(tExtIrLen - 1) - ExtIrFreq(tExtIrLen - 2)
        If Abs(tRes1 - tRes2) > 0.1 Or Abs(tRes2 - tRes3) > 0.1 Or Not (t1 = NextNumPowerOfTwo(t1)) Then
            tUpdateImpulse = True
        End If

        If tUpdateImpulse = True Then
            'Update impulse response
            _IrFftLen = NextNumPowerOfTwo(CInt(FS / tRes1))
            If _IrFftLen < MIN_FFT_LEN Then _IrFftLen = MIN_FFT_LEN
            _IrFftLenH = _IrFftLen \ 2
            _IrFreqRes = FS / _IrFftLen
            dReDim(_IrS, _IrFftLen)
            fdInterpolateMeasure(ExtIrFreq, ExtIrMagndB, ExtIrPhaseDeg, ExtIrFreq.Length, _IrS, _IrFftLen, FS)

            'Compute Impulse response fft
            Dim tIrFd() As Double
            ReDim tIrFd(2 * _IrFftLen - 1)
            rFFT(_IrS, _IrFftLen, tIrFd, _IrFftLen, True)

            'Compute Magn and Phase parameters
            dReDim(_IrMagn, _IrFftLenH + 1)
            dReDim(_IrMagndB, _IrFftLenH + 1)
            dReDim(_IrPhase, _IrFftLenH + 1)
            fdMagn(tIrFd, _IrMagn, _IrFftLenH + 1)
            fdMagnToMagndB(_IrMagn, _IrMagndB, _IrFftLenH + 1)
            fdPhase(tIrFd, _IrPhase, _IrFftLenH + 1)
        Else
            'Use input magndb
            _IrFftLen = t1
            _IrFftLenH = _IrFftLen \ 2
            _IrFreqRes = FS / _IrFftLen
            dReDim(_IrMagndB, _IrFftLenH + 1)
            Buffer.BlockCopy(ExtIrMagndB, 0, _IrMagndB, 0, 8 * (_IrFftLenH + 1))
            dReDim(_IrMagn, _IrFftLenH + 1)
            fdMagndBToMagn(_IrMagndB, _IrMagn, _IrFftLenH + 1)
            dReDim(_IrPhase, _IrFftLenH + 1)
            For t1 = 0 To _IrFftLenH
                ' Input phase is in degrees, and the spectrum is built in radians.
                _IrPhase(t1) = ExtIrPhaseDeg(t1) * DEG2RAD
            Next
            Dim tIrComplex(), tIrFd() As Double
            ReDim tIrComplex(2 * (_IrFftLenH + 1) - 1)
            ReDim tIrFd(2 * _IrFftLen - 1)
            ' Rebuilds the complex spectrum as magnitude × (cos φ + j sin φ), two doubles per bin,
            ' for the inverse FFT.
            For t1 = 0 To _IrFftLenH
                tIrComplex(2 * t1) = _IrMagn(t1) * Math.Cos(_IrPhase(t1))
                tIrComplex(2 * t1 + 1) = _IrMagn(t1) * Math.Sin(_IrPhase(t1))
            Next
            dReDim(_IrS, _IrFftLen)
            rIFFT(tIrComplex, tIrFd, _IrS, _IrFftLen)
        End If

        dReDim(_Ir, _IrFftLen)
        ' Shifting puts time zero in the middle of _Ir, so content that wrapped to the end of _IrS
        ' appears at negative times.
        FFTShift(_IrS, _Ir, _IrFftLen)
        dReDim(_IrdB, _IrFftLen)
        LinTodB(_Ir, _IrdB, _IrFftLen)
        _IrMixingTimeMs = MixingTimeMs(_Ir, 20, FS, _IrFftLen)

        'Find impulse response latency
        _IrLatency = FindPeakIdx(_IrS, _IrFftLenH)

        'Compute impulse response time and frequency arrays
        dReDim(_IrTime, _IrFftLen)
        ' _IrLatency, found just above in the first _IrFftLenH samples of the unshifted _IrS,
        ' therefore always lies at or after 0 s on this axis.
        tTimeRes = 1 / FS
        For t1 = 0 To _IrFftLen - 1
            ' Index _IrFftLenH maps to 0 s. Example: 8192 points run from -85.33 ms to +85.3125
            ' ms.
            _IrTime(t1) = (t1 - _IrFftLenH) * tTimeRes
        Next
        ' For standard lengths this is the shared cached grid, and the IrFreq property hands out
        ' that same array.
        _IrFreq = GetFreqBuffer(_IrFftLen)
        _IrFreqLog = GetFreqLogBuffer(_IrFftLen)

        'Compute Imp and Phase parameters
        dReDim(_IrUnwrappedPhase, _IrFftLenH + 1)
        fdUnwrapPhase(_IrPhase, _IrUnwrappedPhase, _IrFftLenH + 1)
        dReDim(_IrGroupDelayMs, _IrFftLenH + 1)
        fdGroupDelayMs(_IrFreq, _IrUnwrappedPhase, _IrGroupDelayMs, _IrFftLenH + 1)
        _IrChanged = True
    End Sub


    ''' <summary>
    ''' Cuts the window out of _Ir around the peak, tapers it, zero-pads it and builds its uniform
    ''' and extended-grid curves. Window starts and ends are absolute times on _IrTime, turned into
    ''' sample counts before and after the peak. The resulting FFT length and extended grid set the
    ''' array sizes for every later stage.
    ''' </summary>
    Private Sub IrCut_Update()
        'Compute half impulse response length 
        Dim tIrCutNL, tIrCutNR, t1 As Integer
        If Params.AeqMode = AEQ_MODE_ROOM Then
            If Params.IrCutWin.AutoEnable Then
                ' Example: a peak at 480 samples and a RoomStart of 0.005 s give 480 - 240 = 240
                ' samples before the peak, and a RoomEnd of 0.105 s gives 5040 - 480 = 4560
                ' samples after it.
                tIrCutNL = CInt(_IrLatency - Params.IrCutWin.RoomAutoStart * FS)
                tIrCutNR = CInt(Params.IrCutWin.RoomAutoEnd * FS - _IrLatency)
            Else
                tIrCutNL = CInt(_IrLatency - Params.IrCutWin.RoomStart * FS)
                tIrCutNR = CInt(Params.IrCutWin.RoomEnd * FS - _IrLatency)
            End If
        Else
            If Params.IrCutWin.AutoEnable Then
                tIrCutNL = CInt(_IrLatency - Params.IrCutWin.SpeakerAutoStart * FS)
                tIrCutNR = CInt(Params.IrCutWin.SpeakerAutoEnd * FS - _IrLatency)
            Else
                tIrCutNL = CInt(_IrLatency - Params.IrCutWin.SpeakerStart * FS)
                tIrCutNR = CInt(Params.IrCutWin.SpeakerEnd * FS - _IrLatency)
            End If
        End If

        ' Keeps the first read index, _IrFftLenH + _IrLatency - tIrCutNL, from going below 0.
        If tIrCutNL > _IrFftLenH + _IrLatency Then tIrCutNL = _IrFftLenH + _IrLatency
        ' Keeps the last read index, _IrFftLenH + _IrLatency + tIrCutNR, at or below _IrFftLen -
        ' 1.
        If tIrCutNR >= _IrFftLenH - _IrLatency Then tIrCutNR = _IrFftLenH - _IrLatency - 1
        _IrCutTimeLen = tIrCutNL + tIrCutNR + 1

        'Compute fft length, half fft length and allocate freq buffer
        _IrCutFftLen = NextNumPowerOfTwo(_IrCutTimeLen + IR_CUT_MIN_PAD_LEN)
        If _IrCutFftLen < MIN_FFT_LEN Then _IrCutFftLen = MIN_FFT_LEN
        _IrCutFftLenH = _IrCutFftLen \ 2
        _IrCutFreqRes = FS / _IrCutFftLen
        dReDim(_IrCutTime, _IrCutTimeLen)
        dReDim(_IrCut, _IrCutTimeLen)

        'Unwindow measure
        Dim TimeRes As Double = 1 / FS
        For t1 = 0 To _IrCutTimeLen - 1
            _IrCutTime(t1) = (t1 + _IrLatency - tIrCutNL) * TimeRes
            ' The _IrFftLenH offset undoes the shift, so that t1 = tIrCutNL lands on the peak.
            _IrCut(t1) = _Ir(t1 + _IrFftLenH + _IrLatency - tIrCutNL)
        Next
        If Params.IrCutWin.AutoEnable Then
            TukeyWin(_IrCut, tIrCutNL, tIrCutNR, Params.IrCutWin.AutoTaper * 0.01)
        Else
            TukeyWin(_IrCut, tIrCutNL, tIrCutNR, Params.IrCutWin.Taper * 0.01)
        End If
        dReDim(_IrCutdB, _IrCutTimeLen)
        LinTodB(_IrCut, _IrCutdB, _IrCutTimeLen)

        ReDim _IrCutS(_IrCutFftLen - 1)
        ' Same rotation as ConvertMeasure: the peak and later samples start at index 0, and the
        ' tIrCutNL earlier samples wrap to the end. The phase is therefore referenced to the peak,
        ' with the padding in between.
        For t1 = 0 To tIrCutNR
            _IrCutS(t1) = _IrCut(t1 + tIrCutNL)
        Next
        For t1 = 0 To tIrCutNL - 1
            _IrCutS(t1 + _IrCutFftLen - tIrCutNL) = _IrCut(t1)
        Next

        'Compute fft
        dReDim(_IrCutFd, 2 * _IrCutFftLen)
        rFFT(_IrCutS, _IrCutFftLen, _IrCutFd, _IrCutFftLen, True)
        _IrCutFreq = GetFreqBuffer(_IrCutFftLen)
        _IrCutFreqLog = GetFreqLogBuffer(_IrCutFftLen)
        ' Extended grid for this FFT length. _IrCutExtFreqLen, for example 8602 for 16384 points,
        ' becomes the length of every target, correction and filter curve.
        _IrCutExtFreq = GetExtFreqBuffer(_IrCutFftLen)
        _IrCutExtFreqLog = GetExtFreqLogBuffer(_IrCutFftLen)
        _IrCutExtFreqLen = _IrCutExtFreq.Length

        'Compute Magn, Phase, and GroupDelay
        dReDim(_IrCutMagn, _IrCutFftLenH + 1)
        dReDim(_IrCutMagndB, _IrCutFftLenH + 1)
        dReDim(_IrCutExtMagndB, _IrCutExtFreqLen)
        dReDim(_IrCutPhase, _IrCutFftLenH + 1)
        dReDim(_IrCutUnwrappedPhase, _IrCutFftLenH + 1)
        dReDim(_IrCutExtUnwrappedPhase, _IrCutExtFreqLen)
        dReDim(_IrCutGroupDelayMs, _IrCutFftLenH + 1)
        dReDim(_IrCutExtGroupDelayMs, _IrCutExtFreqLen)
        fdMagn(_IrCutFd, _IrCutMagn, _IrCutFftLenH + 1)
        fdMagnToMagndB(_IrCutMagn, _IrCutMagndB, _IrCutFftLenH + 1)
        fdPhase(_IrCutFd, _IrCutPhase, _IrCutFftLenH + 1)
        fdUnwrapPhase(_IrCutPhase, _IrCutUnwrappedPhase, _IrCutFftLenH + 1)
        fdGroupDelayMs(_IrCutFreq, _IrCutUnwrappedPhase, _IrCutGroupDelayMs, _IrCutFftLenH + 1)

        'Compute ext magndb, unwrapped phase and group delay
        ExtFreqFastUpSample(_IrCutMagndB, _IrCutExtMagndB, _IrCutFftLen)
        ' The measured curves are also spread onto the extended grid, where the smoothed and
        ' filter curves are later added to them point by point.
        ExtFreqFastUpSample(_IrCutUnwrappedPhase, _IrCutExtUnwrappedPhase, _IrCutFftLen)
        ExtFreqFastUpSample(_IrCutGroupDelayMs, _IrCutExtGroupDelayMs, _IrCutFftLen)
        _IrCutChanged = True
    End Sub


    ''' <summary>
    ''' Runs up to three independent smoothing jobs in parallel: magnitude (0), phase (1) and the
    ''' automatic target curve (2). They read shared inputs and write disjoint fields, and the call
    ''' returns only after all of them finish.
    ''' </summary>
    Private Sub IrCutSmooth_Update(ByVal IsMagnUpdateNeeded As Boolean, ByVal IsPhaseUpdateNeeded As Boolean, ByVal IsAutoUpdateNeeded As Boolean)
        'make parallel task
        Dim tIsUpdateNeeded() As Boolean = New Boolean() {IsMagnUpdateNeeded, IsPhaseUpdateNeeded, IsAutoUpdateNeeded}
        Parallel.For(0, 3, Sub(Idx As Integer)
                               If tIsUpdateNeeded(Idx) Then IrCutSmooth_ParallelUpdate(Idx)
                           End Sub)
        _IrCutSmoothChanged = True
    End Sub


    ''' <summary>
    ''' Performs one job of IrCutSmooth_Update; the caller decides which of the three indices run.
    ''' </summary>
    Private Sub IrCutSmooth_ParallelUpdate(ByVal Idx As Integer)
        Dim t1 As Integer

        If Idx = 0 Then
            dReDim(_IrCutSmoothMagn, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothMagndB, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtMagndB, _IrCutExtFreqLen)
            ' Applies the magnitude passes from Params.MagnSmoothing: the first reads _IrCutMagn
            ' and the rest work in place. At least one pass is required.
            fdFastHannSmoothing(_IrCutMagn, _IrCutSmoothMagn, Params.MagnSmoothing.OctFactor(0), False, _
                                Params.MagnSmoothing.FreqL(0), Params.MagnSmoothing.FreqH(0), FS, _IrCutFftLen)
            For t1 = 1 To Params.MagnSmoothing.OctFactor.Length - 1
                fdFastHannSmoothing(_IrCutSmoothMagn, _IrCutSmoothMagn, Params.MagnSmoothing.OctFactor(t1), False, _
                                    Params.MagnSmoothing.FreqL(t1), Params.MagnSmoothing.FreqH(t1), FS, _IrCutFftLen)
            Next

            fdMagnToMagndB(_IrCutSmoothMagn, _IrCutSmoothMagndB, _IrCutFftLenH + 1)
            ExtFreqFastUpSample(_IrCutSmoothMagndB, _IrCutSmoothExtMagndB, _IrCutFftLen)

            'Set smoothing limits
            Dim t2 As Integer
            'Set Low freq. limit
            For t1 = 0 To _IrCutExtFreqLen - 1
                ' Finds the lowest extended-grid point whose smoothed level is at least 0 dB. If
                ' no point qualifies, the previous _IrCutSmoothFreqL is kept and then floored at
                ' 20 Hz.
                If _IrCutSmoothExtMagndB(t1) >= 0.0 Then
                    _IrCutSmoothFreqL = _IrCutExtFreq(t1)
                    Exit For
                End If
            Next
            If _IrCutSmoothFreqL < 20 Then _IrCutSmoothFreqL = 20
            ' The same search from the top gives _IrCutSmoothFreqH, which is then capped at 20000
            ' Hz.
            For t2 = _IrCutExtFreqLen - 1 To 0 Step -1
                If _IrCutSmoothExtMagndB(t2) >= 0.0 Then
                    _IrCutSmoothFreqH = _IrCutExtFreq(t2)
                    Exit For
                End If
            Next
            If _IrCutSmoothFreqH > 20000 Then _IrCutSmoothFreqH = 20000

        ElseIf Idx = 1 Then
            dReDim(_IrCutSmoothUnwrappedPhase, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtUnwrappedPhase, _IrCutExtFreqLen)
            dReDim(_IrCutSmoothPhase, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothGroupDelayMs, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtGroupDelayMs, _IrCutExtFreqLen)
            ' Applies the phase passes from Params.PhaseSmoothing to the unwrapped phase, so the
            ' ±π jumps of the wrapped phase are not averaged.
            fdFastHannSmoothing(_IrCutUnwrappedPhase, _IrCutSmoothUnwrappedPhase, Params.PhaseSmoothing.OctFactor(0), False, _
                                Params.PhaseSmoothing.FreqL(0), Params.PhaseSmoothing.FreqH(0), FS, _IrCutFftLen)
            For t1 = 1 To Params.PhaseSmoothing.OctFactor.Length - 1
                fdFastHannSmoothing(_IrCutSmoothUnwrappedPhase, _IrCutSmoothUnwrappedPhase, Params.PhaseSmoothing.OctFactor(t1), False, _
                                    Params.PhaseSmoothing.FreqL(t1), Params.PhaseSmoothing.FreqH(t1), FS, _IrCutFftLen)
            Next

            ' The wrapped phase and the group delay both come from the same smoothed curve.
            fdWrapPhase(_IrCutSmoothUnwrappedPhase, _IrCutSmoothPhase, _IrCutFftLenH + 1)
            fdGroupDelayMs(_IrCutFreq, _IrCutSmoothUnwrappedPhase, _IrCutSmoothGroupDelayMs, _IrCutFftLenH + 1)
            ExtFreqFastUpSample(_IrCutSmoothUnwrappedPhase, _IrCutSmoothExtUnwrappedPhase, _IrCutFftLen)
            ExtFreqFastUpSample(_IrCutSmoothGroupDelayMs, _IrCutSmoothExtGroupDelayMs, _IrCutFftLen)

        Else
            dReDim(_IrCutSmoothAutoMagn, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothAutoMagndB, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothAutoExtMagndB, _IrCutExtFreqLen)
            ' A fixed smoothing (factor 1, fourth argument True, no band) that ignores the user's
            ' settings. It produces the base curve for AEQ_TARGET_TYPE_AUTO.
            fdFastHannSmoothing(_IrCutMagn, _IrCutSmoothAutoMagn, 1, True, 0, 0, FS, _IrCutFftLen)
            fdMagnToMagndB(_IrCutSmoothAutoMagn, _IrCutSmoothAutoMagndB, _IrCutFftLenH + 1)
            ExtFreqFastUpSample(_IrCutSmoothAutoMagndB, _IrCutSmoothAutoExtMagndB, _IrCutFftLen)
        End If
    End Sub


    ''' <summary>
    ''' Builds _TargetMagndB on the extended grid as base curve + Level + active target bells. The
    ''' base is rebuilt only when forced, when the slope table changed or when the grid length
    ''' changed. Each bell curve is recomputed only when the bell is marked changed.
    ''' </summary>
    Private Sub Target_Update(ByVal ForceUpdate As Boolean)
        Dim tPeq() As PeqParams, t1, t2, t3, t4 As Integer
        tPeq = Params.Target.Peq


        ' A new grid length invalidates every cached curve: arrays are resized, all bells are
        ' marked changed, and the table is flagged so the base is rebuilt too.
        If _TargetMagndB.Length <> _IrCutExtFreqLen Then
            dReDim(_TargetMagndB, _IrCutExtFreqLen)
            dReDim(_TargetNakedMagndB, _IrCutExtFreqLen)
            For t1 = 0 To tPeq.Length - 1
                dReDim(tPeq(t1).MagndB, _IrCutExtFreqLen)
                tPeq(t1).IsChanged = True
            Next
            Params.Target.IsTableChanged = True
        End If
        If Params.Target.IsTableChanged Or ForceUpdate Then
            ' The automatic base copies the smoothed automatic curve, and the other types start
            ' flat at 0 dB.
            If Params.Target.Type = AEQ_TARGET_TYPE_AUTO Then
                Buffer.BlockCopy(_IrCutSmoothAutoExtMagndB, 0, _TargetNakedMagndB, 0, 8 * _IrCutExtFreqLen)
            Else
                For t1 = 0 To _IrCutExtFreqLen - 1
                    _TargetNakedMagndB(t1) = 0
                Next
            End If
            ' A negative first start frequency turns the segmented slopes off. Otherwise
            ' fdSegmentedTarget is applied to the base.
            If Params.Target.StartFreq(0) >= 0 Then fdSegmentedTarget(Params.Target.StartFreq, Params.Target.StopFreq,
                                                                      Params.Target.Slope, Params.Target.Slope.Length,
                                                                      _IrCutExtFreq, _TargetNakedMagndB, _IrCutExtFreqLen)
            Params.Target.IsTableChanged = False
        End If
        For t1 = 0 To tPeq.Length - 1
            dReDim(tPeq(t1).MagndB, _IrCutExtFreqLen)
            If tPeq(t1).IsChanged Then
                ' A bell with zero gain is neither computed nor summed, so whatever its curve
                ' holds has no effect.
                If tPeq(t1).Gain <> 0 Then
                    fdBellMagndB(tPeq(t1).Freq, tPeq(t1).Gain, tPeq(t1).Q, _IrCutExtFreq, tPeq(t1).MagndB, _IrCutExtFreqLen)
                End If
                tPeq(t1).IsChanged = False
            End If
        Next

        ' Example: a base of 0 dB, a Level of -3 dB and one bell adding +2 dB at a point give -1
        ' dB there.
        For t2 = 0 To _IrCutExtFreqLen - 1
            _TargetMagndB(t2) = _TargetNakedMagndB(t2) + Params.Target.Level
        Next

        For t3 = 0 To tPeq.Length - 1
            If tPeq(t3).Gain <> 0 Then
                For t4 = 0 To _IrCutExtFreqLen - 1
                    _TargetMagndB(t4) += tPeq(t3).MagndB(t4)
                Next
            End If
        Next

        _TargetChanged = True
    End Sub


    ''' <summary>
    ''' Sums the post-EQ bells on the extended grid into _PostEqMagndB, recomputing only the bells
    ''' marked changed. With no active bells the curve is flat at 0 dB.
    ''' </summary>
    Private Sub PostEq_Update()
        Dim tPeq() As PeqParams, t1, t2, t3, t4 As Integer
        tPeq = Params.PostEq.Peq

        'Check if filters should be updated
        If _PostEqMagndB.Length <> _IrCutExtFreqLen Then
            ' A new grid length marks every bell for recomputation.
            dReDim(_PostEqMagndB, _IrCutExtFreqLen)
            For t1 = 0 To tPeq.Length - 1
                dReDim(tPeq(t1).MagndB, _IrCutExtFreqLen)
                tPeq(t1).IsChanged = True
            Next
        End If

        'Update parametric eq curves
        For t1 = 0 To tPeq.Length - 1
            dReDim(tPeq(t1).MagndB, _IrCutExtFreqLen)
            If tPeq(t1).IsChanged Then
                If tPeq(t1).Gain <> 0 Then
                    fdBellMagndB(tPeq(t1).Freq, tPeq(t1).Gain, tPeq(t1).Q, _IrCutExtFreq, tPeq(t1).MagndB, _IrCutExtFreqLen)
                End If
                tPeq(t1).IsChanged = False
            End If
        Next

        For t2 = 0 To _IrCutExtFreqLen - 1
            _PostEqMagndB(t2) = 0
        Next

        For t3 = 0 To tPeq.Length - 1
            If tPeq(t3).Gain <> 0 Then
                For t4 = 0 To _IrCutExtFreqLen - 1
                    _PostEqMagndB(t4) += tPeq(t3).MagndB(t4)
                Next
            End If
        Next

        _PostEqChanged = True
    End Sub


    ''' <summary>
    ''' Adds target and post-EQ point by point. Both arrays must already be sized to
    ''' _IrCutExtFreqLen.
    ''' </summary>
    Private Sub TargetPostEq_Update()
        dReDim(_TargetPostEqMagndB, _IrCutExtFreqLen)
        Dim t1 As Integer

        For t1 = 0 To _IrCutExtFreqLen - 1
            _TargetPostEqMagndB(t1) = _TargetMagndB(t1) + _PostEqMagndB(t1)
        Next

        _TargetPostEqChanged = True
    End Sub


    ''' <summary>
    ''' Computes the magnitude (step 0) and phase (step 1) correction curves in parallel. Both are
    ''' marked changed, even when phase correction is off and its curves were left as they were.
    ''' </summary>
    Private Sub AeqCorr_Update()
        Parallel.For(0, 2, AddressOf AeqCorr_ParallelUpdate)
        _AeqMagnCorrChanged = True
        _AeqPhaseCorrChanged = True
    End Sub


    ''' <summary>
    ''' Builds a correction percentage curve on the extended grid: first a range curve between the
    ''' two edge items, then each item with Perc below 1 applied on top. With auto range, the edges
    ''' come from the smoothed response and the lower one is raised for short filters.
    ''' </summary>
    Private Sub AeqCorr_ParallelUpdate(ByVal pStep As Integer)
        Dim tFreq() As Double
        Dim tCorrFreqL, tCorrFreqH As AeqCorrItem
        Dim tCorrTable() As AeqCorrItem
        Dim t1 As Integer

        If pStep = 0 Then
            dReDim(_AeqMagnCorrPerc, _IrCutExtFreqLen)
            If Params.AeqMagnCorr.Enable Then
                tCorrFreqL = Params.AeqMagnCorr.CorrFreqL
                tCorrFreqH = Params.AeqMagnCorr.CorrFreqH
                tCorrTable = Params.AeqMagnCorr.Corr
                If Params.AeqMagnCorr.AutoRangeEnable Then
                    ' Example: an _IrCutSmoothFreqL of 20 Hz gives 20 × 1.1225 = 22.45 Hz.
                    Params.AeqMagnCorr.AutoFreqL = _IrCutSmoothFreqL * 1.1225
                    ' For FIR-only designs the lower edge is raised to 153600 / NrTaps. Example:
                    ' 4096 taps give 37.5 Hz, so 22.45 Hz becomes 37.5 Hz. Other filter types keep
                    ' the scaled value.
                    If Params.AeqType = AEQ_TYPE_FIR And Params.AeqMagnCorr.AutoFreqL < 153600 / Params.AeqFir.NrTaps Then
                        Params.AeqMagnCorr.AutoFreqL = 153600 / Params.AeqFir.NrTaps
                    End If
                    ' Example: an upper limit of 20000 Hz becomes 20000 × 0.9438 = 18876 Hz.
                    Params.AeqMagnCorr.AutoFreqH = _IrCutSmoothFreqH * 0.9438
                    ' Once the auto edges are written into Params, the edge items are read back
                    ' through AutoCorrFreqL and AutoCorrFreqH.
                    tCorrFreqL = Params.AeqMagnCorr.AutoCorrFreqL
                    tCorrFreqH = Params.AeqMagnCorr.AutoCorrFreqH
                End If
                ' AutoCorrEnable replaces the user's item list with the AutoCorr list.
                If Params.AeqMagnCorr.AutoCorrEnable Then tCorrTable = Params.AeqMagnCorr.AutoCorr

                'Compute correction curve
                tFreq = GetExtFreqLogBuffer(_IrCutFftLen)
                ' Works on the log-frequency extended grid. The range call passes 0 and each item
                ' call passes 1, and the items are always applied after the range curve.
                fdAeqCorrUpdateCurve(tFreq, tCorrFreqL.Freq, tCorrFreqH.Freq, tCorrFreqL.Perc, tCorrFreqH.Perc, tCorrFreqL.Bw, tCorrFreqH.Bw, _
                                     0, _AeqMagnCorrPerc, _IrCutExtFreqLen)
                For t1 = 0 To tCorrTable.Length - 1
                    ' Items with Perc of 1 or more are skipped.
                    If tCorrTable(t1).Perc < 1 Then
                        fdAeqCorrUpdateCurve(tFreq, tCorrTable(t1).Freq, tCorrTable(t1).Freq, tCorrTable(t1).Perc, tCorrTable(t1).Perc, _
                                             tCorrTable(t1).Bw, tCorrTable(t1).Bw, 1, _AeqMagnCorrPerc, _IrCutExtFreqLen)
                    End If
                Next
            Else
                'Flat correction curve
                For t1 = 0 To _IrCutExtFreqLen - 1
                    _AeqMagnCorrPerc(t1) = 0.0
                Next
            End If
        Else
            ' With phase correction off, _AeqPhaseCorrPerc and _AeqDsPhaseCorrPerc keep their
            ' contents. Aeq_Update reads them only when phase correction is enabled.
            If Params.AeqPhaseCorr.Enable Then
                tCorrFreqL = Params.AeqPhaseCorr.CorrFreqL
                tCorrFreqH = Params.AeqPhaseCorr.CorrFreqH
                tCorrTable = Params.AeqPhaseCorr.Corr
                If Params.AeqPhaseCorr.AutoRangeEnable Then
                    Params.AeqPhaseCorr.AutoFreqL = _IrCutSmoothFreqL * 1.1225
                    ' Unlike the magnitude branch, the phase lower edge is raised to 153600 /
                    ' NrTaps for every filter type.
                    If Params.AeqPhaseCorr.AutoFreqL < 153600 / Params.AeqFir.NrTaps Then
                        Params.AeqPhaseCorr.AutoFreqL = 153600 / Params.AeqFir.NrTaps
                    End If
                    Params.AeqPhaseCorr.AutoFreqH = _IrCutSmoothFreqH * 0.9438
                    tCorrFreqL = Params.AeqPhaseCorr.AutoCorrFreqL
                    tCorrFreqH = Params.AeqPhaseCorr.AutoCorrFreqH
                End If
                If Params.AeqPhaseCorr.AutoCorrEnable Then tCorrTable = Params.AeqPhaseCorr.AutoCorr

                'Compute correction curve
                dReDim(_AeqPhaseCorrPerc, _IrCutExtFreqLen)
                ' The downsampled copy on the uniform grid is what fdPhaseInv reads in Aeq_Update.
                dReDim(_AeqDsPhaseCorrPerc, _IrCutFftLenH + 1)
                tFreq = GetExtFreqLogBuffer(_IrCutFftLen)
                fdAeqCorrUpdateCurve(tFreq, tCorrFreqL.Freq, tCorrFreqH.Freq, tCorrFreqL.Perc, tCorrFreqH.Perc, tCorrFreqL.Bw, tCorrFreqH.Bw, _
                                     0, _AeqPhaseCorrPerc, _IrCutExtFreqLen)
                For t1 = 0 To tCorrTable.Length - 1
                    If tCorrTable(t1).Perc < 1 Then
                        fdAeqCorrUpdateCurve(tFreq, tCorrTable(t1).Freq, tCorrTable(t1).Freq, tCorrTable(t1).Perc, tCorrTable(t1).Perc, _
                                             tCorrTable(t1).Bw, tCorrTable(t1).Bw, 1, _AeqPhaseCorrPerc, _IrCutExtFreqLen)
                    End If
                Next

                'Downsample correction curve
                ExtFreqFastDownSample(_AeqPhaseCorrPerc, _AeqDsPhaseCorrPerc, _IrCutFftLen)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Designs the filter for the current type and derives all corrected curves. The correction
    ''' target is computed first. The IIR, FIR or combined branch then fills _AeqMagndB, both phase
    ''' arrays and the impulse _Aeq. Four parallel jobs add the filter curves to the measured ones,
    ''' and finally the corrected time response is synthesized.
    ''' </summary>
    Private Sub Aeq_Update()
        Dim TimeRes As Double = 1 / FS
        Dim t1, t2 As Integer

        'Compute aeq magn response with target
        ReDim _AeqMagndB(_IrCutExtFreqLen - 1), _AeqTargetMagndB(_IrCutExtFreqLen - 1)
        ' Ds arrays hold the uniform FFT grid (_IrCutFftLenH + 1 points); the others hold the
        ' extended grid.
        ReDim _AeqUnwrappedPhase(_IrCutExtFreqLen - 1), _AeqDsUnwrappedPhase(_IrCutFftLenH)
        ' Computes the correction target into _AeqTargetMagndB from the smoothed response, the
        ' target, the post-EQ, a constant of 0.002, the boost limit and the magnitude correction
        ' percentages.
        fdMagnInvWithTarget(_IrCutSmoothExtMagndB, _TargetMagndB, _PostEqMagndB, 0.002, Params.AeqMaxBoostdB, _
                            _AeqMagnCorrPerc, _
                            _AeqTargetMagndB, _IrCutExtFreqLen)


        '--- IIR ---
        'Compute Iir
        If Params.AeqType = AEQ_TYPE_IIR Then
            ' IIR only: all three band limits are 24000 Hz and every band may use Q indices up to
            ' 59, so bells may go anywhere. AeqIir_Update overwrites _AeqTargetMagndB with what
            ' the bells left.
            AeqIir_Update(_IrCutExtFreq, _AeqTargetMagndB, Params.AeqIir, FS * 0.5, FS * 0.5, FS * 0.5,
                           New Integer() {59, 59, 59}, _IrCutFftLen, _
                           _AeqMagndB, _AeqDsUnwrappedPhase, _AeqUnwrappedPhase)

            'Compute Iir impulse response
            _AeqTimeLen = IR_CUT_MIN_PAD_LEN
            ' The IIR impulse is a 3960-sample unit impulse run through the chosen bells.
            ReDim _Aeq(_AeqTimeLen - 1)
            'Create pseudo impulse response beginning from a dirac function
            _Aeq(0) = 1
            For t1 = 1 To _AeqTimeLen - 1
                _Aeq(t1) = 0
            Next
            'Compute  eq iir Impulse response
            tdIirBellFiltering(_AeqIirFreq, _AeqIirGain, _AeqIirQ, Params.AeqIir.NrFilters, _Aeq, _AeqTimeLen, Params.AeqIir.Fs)

            '--- FIR ---
            'Compute Fir
        ElseIf Params.AeqType = AEQ_TYPE_FIR Then

            'Resample target phase and magndB curve
            ReDim _AeqFirTargetMagndB(_IrCutFftLenH)
            ' The FIR is designed on the uniform grid, so the target is downsampled first.
            ExtFreqFastDownSample(_AeqTargetMagndB, _AeqFirTargetMagndB, _IrCutFftLen)
            ReDim _AeqFirTargetUnwrappedPhase(_IrCutFftLenH)
            If Params.AeqPhaseCorr.Enable Then
                ' tCorrFreqH takes the upper edge of the phase correction range, or the auto upper
                ' edge when auto range is on.
                Dim tCorrFreqH As Double = Params.AeqPhaseCorr.CorrFreqH.Freq
                Dim tInvPhase(), tSmoothInvPhase() As Double
                ' tInvPhase is the same array as _IrCutSmoothUnwrappedPhase, not a copy.
                tInvPhase = _IrCutSmoothUnwrappedPhase
                ReDim tSmoothInvPhase(_IrCutFftLenH)

                ' Both the smoothed measured phase and a further-smoothed copy of it (factor 0.5,
                ' fourth argument True) are passed to fdPhaseInv.
                fdFastRectSmoothing(tInvPhase, tSmoothInvPhase, 0.5, True, 0, 0, FS, _IrCutFftLen)
                If Params.AeqPhaseCorr.AutoRangeEnable Then tCorrFreqH = Params.AeqPhaseCorr.AutoCorrFreqH.Freq

                'Update phase correction curve
                fdPhaseInv(_IrCutFreq, tInvPhase, tSmoothInvPhase, _AeqDsPhaseCorrPerc, tCorrFreqH,
                           Params.AeqFir.MaxFreq, _AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)
            Else

                ' Without phase correction the FIR phase target is zero at every bin.
                For t1 = 0 To _IrCutFftLenH
                    _AeqFirTargetUnwrappedPhase(t1) = 0
                Next
            End If
            AeqFir_Update(_AeqFirTargetMagndB, _AeqFirTargetUnwrappedPhase, Params.AeqFir, _IrCutFftLen, _
                          _AeqFirCoef, _AeqMagndB, _AeqDsUnwrappedPhase, _AeqUnwrappedPhase)
            ' The impulse is exactly the NrTaps FIR coefficients.
            _AeqTimeLen = Params.AeqFir.NrTaps
            ReDim _Aeq(_AeqTimeLen - 1)
            Buffer.BlockCopy(_AeqFirCoef, 0, _Aeq, 0, 8 * _AeqTimeLen)


            '--- FIR IIR ---
            'Compute Fir and Iir
        Else
            'Init Iir Aeq response and filter
            ReDim _AeqIirMagndB(_IrCutExtFreqLen - 1), _
                  _AeqIirDsUnwrappedPhase(_IrCutFftLenH), _
                  _AeqIirUnwrappedPhase(_IrCutExtFreqLen - 1)

            'Compute max freq
            Dim tIirMaxFreq As Double = 512000 / Params.AeqFir.NrTaps
            ' Combined design: the IIR bells cover the low end, limited by 512000 / NrTaps.
            ' Example: 4096 taps give 125 Hz, so the band limits are 31.25, 62.5 and 125 Hz. The
            ' top band allows Q indices up to 52, or 47 with phase correction.
            Dim tMaxQIdx() As Integer = New Integer() {59, 59, 52}
            If Params.AeqPhaseCorr.Enable Then
                tMaxQIdx(2) = 47
            End If

            'Compute Iir
            AeqIir_Update(_IrCutExtFreq, _AeqTargetMagndB, Params.AeqIir, tIirMaxFreq * 0.25, tIirMaxFreq * 0.5, tIirMaxFreq, _
                          tMaxQIdx, _IrCutFftLen, _AeqIirMagndB, _AeqIirDsUnwrappedPhase, _AeqIirUnwrappedPhase)
            'Prepare delayed downsampled phase and target for the Fir calculation
            ReDim _AeqFirTargetMagndB(_IrCutFftLenH)
            ' _AeqTargetMagndB now holds the residual the bells left, so the FIR is designed only
            ' for that residual.
            ExtFreqFastDownSample(_AeqTargetMagndB, _AeqFirTargetMagndB, _IrCutFftLen)
            ReDim _AeqFirTargetUnwrappedPhase(_IrCutFftLenH)
            Dim tCorrFreqH As Double
            If Params.AeqPhaseCorr.Enable Then
                tCorrFreqH = Params.AeqPhaseCorr.CorrFreqH.Freq
                Dim tInvPhase(), tSmoothInvPhase() As Double
                ReDim tInvPhase(_IrCutFftLenH), tSmoothInvPhase(_IrCutFftLenH)
                For t1 = 0 To _IrCutFftLenH
                    ' The FIR phase target starts from the measured phase plus the IIR phase, so
                    ' the FIR corrects both together.
                    tInvPhase(t1) = _AeqIirDsUnwrappedPhase(t1) + _IrCutSmoothUnwrappedPhase(t1)
                Next
                fdFastRectSmoothing(tInvPhase, tSmoothInvPhase, 0.5, True, 0, 0, FS, _IrCutFftLen)
                If Params.AeqPhaseCorr.AutoRangeEnable Then tCorrFreqH = Params.AeqPhaseCorr.AutoCorrFreqH.Freq

                fdPhaseInv(_IrCutFreq, tInvPhase, tSmoothInvPhase, _AeqDsPhaseCorrPerc, tCorrFreqH,
                           Params.AeqFir.MaxFreq, _AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)
            Else

                For t1 = 0 To _IrCutFftLenH
                    _AeqFirTargetUnwrappedPhase(t1) = 0
                Next
            End If
            'Compute Fir
            ReDim _AeqFirMagndB(_IrCutExtFreqLen - 1), _AeqFirDsUnwrappedPhase(_IrCutFftLenH), _AeqFirUnwrappedPhase(_IrCutExtFreqLen - 1)
            ' FIR results go to separate arrays so they can be added to the IIR results below.
            AeqFir_Update(_AeqFirTargetMagndB, _AeqFirTargetUnwrappedPhase, Params.AeqFir, _IrCutFftLen, _
                          _AeqFirCoef, _AeqFirMagndB, _AeqFirDsUnwrappedPhase, _AeqFirUnwrappedPhase)

            'Update Aeq magndB and unwrapped phase
            For t2 = 0 To _IrCutExtFreqLen - 1
                ' For cascaded filters, the dB magnitudes and the unwrapped phases add.
                _AeqMagndB(t2) = _AeqIirMagndB(t2) + _AeqFirMagndB(t2)
                _AeqUnwrappedPhase(t2) = _AeqIirUnwrappedPhase(t2) + _AeqFirUnwrappedPhase(t2)
            Next
            For t2 = 0 To _IrCutFftLenH
                _AeqDsUnwrappedPhase(t2) = _AeqIirDsUnwrappedPhase(t2) + _AeqFirDsUnwrappedPhase(t2)
            Next

            'Compute Iir Aeq impulse response
            _AeqTimeLen = IR_CUT_MIN_PAD_LEN
            ' The impulse length is the larger of 3960 and NrTaps. Example: 8192 taps give 8192.
            If _AeqTimeLen < Params.AeqFir.NrTaps Then _AeqTimeLen = Params.AeqFir.NrTaps
            ReDim _Aeq(_AeqTimeLen - 1)
            ' The FIR coefficients, extended with zeros, are then run through the IIR bells, which
            ' yields the impulse of the whole cascade.
            Buffer.BlockCopy(_AeqFirCoef, 0, _Aeq, 0, 8 * Params.AeqFir.NrTaps)
            'Create pseudo impulse response beginning from Fir impulse response
            For t2 = Params.AeqFir.NrTaps To _AeqTimeLen - 1
                _Aeq(t2) = 0
            Next

            'Compute Iir Impulse response
            tdIirBellFiltering(_AeqIirFreq, _AeqIirGain, _AeqIirQ, Params.AeqIir.NrFilters, _Aeq, _AeqTimeLen, Params.AeqIir.Fs)

        End If

        'Compute all (magnitude and phase of _AeqXI, _XIrCutAeqSmooth and _XIrCutAeq) parallel.
        Parallel.For(0, 4, Sub(pStep As Integer)
                               ' Four independent jobs: 0 builds the magnitude sums, 1 the group
                               ' delay, 2 the impulse dB and phase sums, and 3 the time axes. Each
                               ' job writes its own fields and reads only results finished above.
                               Dim t4 As Integer
                               If pStep = 0 Then
                                   dReDim(_AeqPhase, _IrCutExtFreqLen)
                                   fdWrapPhase(_AeqUnwrappedPhase, _AeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqMagndB, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqDsMagndB, _IrCutFftLenH + 1)
                                   dReDim(_XIrCutSmoothAeqMagndB, _IrCutExtFreqLen)
                                   For t4 = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqMagndB(t4) = _IrCutExtMagndB(t4) + _AeqMagndB(t4)
                                       _XIrCutSmoothAeqMagndB(t4) = _IrCutSmoothExtMagndB(t4) + _AeqMagndB(t4)
                                   Next
                                   ' The downsampled corrected magnitude, together with job 2's
                                   ' downsampled phase, feeds fdMagnPhaseToTd after the loop.
                                   ExtFreqFastDownSample(_XIrCutAeqMagndB, _XIrCutAeqDsMagndB, _IrCutFftLen)
                               ElseIf pStep = 1 Then
                                   dReDim(_AeqGroupDelayMs, _IrCutExtFreqLen)
                                   dReDim(_AeqDsGroupDelayMs, _IrCutFftLenH + 1)
                                   ' Group delay comes from the filter phase on the uniform grid
                                   ' and is then spread to the extended grid, as in
                                   ' ComputeGroupDelayMsBuffer.
                                   fdGroupDelayMs(_IrCutFreq, _AeqDsUnwrappedPhase, _AeqDsGroupDelayMs, _IrCutFftLenH + 1)
                                   ExtFreqFastUpSample(_AeqDsGroupDelayMs, _AeqGroupDelayMs, _IrCutFftLen)
                                   dReDim(_XIrCutAeqGroupDelayMs, _IrCutExtFreqLen)
                                   dReDim(_XIrCutSmoothAeqGroupDelayMs, _IrCutExtFreqLen)
                                   For t4 = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqGroupDelayMs(t4) = _IrCutExtGroupDelayMs(t4) + _AeqGroupDelayMs(t4)
                                       _XIrCutSmoothAeqGroupDelayMs(t4) = _IrCutSmoothExtGroupDelayMs(t4) + _AeqGroupDelayMs(t4)
                                   Next
                               ElseIf pStep = 2 Then
                                   dReDim(_AeqdB, _Aeq.Length)
                                   LinTodB(_Aeq, _AeqdB, _Aeq.Length)
                                   dReDim(_XIrCutAeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqUnwrappedPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqDsUnwrappedPhase, _IrCutFftLenH + 1)
                                   dReDim(_XIrCutSmoothAeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutSmoothAeqUnwrappedPhase, _IrCutExtFreqLen)
                                   For t4 = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqUnwrappedPhase(t4) = _IrCutExtUnwrappedPhase(t4) + _AeqUnwrappedPhase(t4)
                                       _XIrCutSmoothAeqUnwrappedPhase(t4) = _IrCutSmoothExtUnwrappedPhase(t4) + _AeqUnwrappedPhase(t4)
                                   Next
                                   ExtFreqFastDownSample(_XIrCutAeqUnwrappedPhase, _XIrCutAeqDsUnwrappedPhase, _IrCutFftLen)
                                   fdWrapPhase(_XIrCutAeqUnwrappedPhase, _XIrCutAeqPhase, _IrCutExtFreqLen)
                                   fdWrapPhase(_XIrCutSmoothAeqUnwrappedPhase, _XIrCutSmoothAeqPhase, _IrCutExtFreqLen)
                               Else
                                   ' The filter time axis starts at 0 s and is rebuilt only when
                                   ' its length changes.
                                   If _AeqTime.Length <> _AeqTimeLen Then
                                       dReDim(_AeqTime, _AeqTimeLen)
                                       For t4 = 0 To _AeqTimeLen - 1
                                           _AeqTime(t4) = t4 * TimeRes
                                       Next
                                   End If
                                   ' Full convolution length of window and filter. Example: 4801 +
                                   ' 4096 - 1 = 8896, kept within _IrCutFftLen.
                                   _XIrCutAeqTimeLen = _IrCutTimeLen + _AeqTimeLen - 1
                                   If _XIrCutAeqTimeLen > _IrCutFftLen Then _XIrCutAeqTimeLen = _IrCutFftLen
                                   dReDim(_XIrCutAeqTime, _XIrCutAeqTimeLen)
                                   For t4 = 0 To _XIrCutAeqTimeLen - 1
                                       _XIrCutAeqTime(t4) = _IrCutTime(0) + t4 * TimeRes
                                   Next
                               End If
                           End Sub)

        'Compute complex ir
        ReDim _XIrCutAeq(_XIrCutAeqTimeLen - 1)
        ' Job 3 sets _XIrCutAeqTimeLen, so these arrays can be sized only after Parallel.For has
        ' returned.
        ReDim _XIrCutAeqdB(_XIrCutAeqTimeLen - 1)
        ' The delay passed is the filter latency minus the window start in samples. Example: a
        ' latency of 2048 and a start at 0.005 s give 2048 - 240 = 1808.
        fdMagnPhaseToTd(_XIrCutAeqDsMagndB, _XIrCutAeqDsUnwrappedPhase, _XIrCutAeq, _XIrCutAeqTimeLen, _
                        CInt(_AeqLatency - _IrCutTime(0) * FS), _IrCutFftLen)
        LinTodB(_XIrCutAeq, _XIrCutAeqdB, _XIrCutAeqTimeLen)

        _AeqChanged = True
    End Sub


    ''' <summary>
    ''' Chooses the FIR cut mode, designs NrTaps coefficients with fdAeqFirCut on the uniform grid,
    ''' records the latency, and returns the filter's magnitude and phase on both grids.
    ''' </summary>
    Private Sub AeqFir_Update(ByVal AeqFirTargetMagndB() As Double, _
                          ByVal AeqFirTargetUnwrappedPhase() As Double, _
                          ByVal AeqFirParams As AeqFirParams, _
                          ByVal FftLen As Integer, _
                          ByRef AeqFirCoef() As Double, _
                          ByRef AeqMagndB() As Double, _
                          ByRef AeqDsUnwrappedPhase() As Double, _
                          ByRef AeqUnwrappedPhase() As Double)

        Dim tFirCutMode As Integer
        Dim tTargetMagndB(), tTargetUnwrappedPhase() As Double, tFftLenH As Integer

        tFftLenH = FftLen \ 2
        ' These are the same arrays as the inputs, not copies. Whatever fdAeqFirCut leaves in them
        ' is taken below as the filter's magnitude and phase.
        tTargetMagndB = AeqFirTargetMagndB
        tTargetUnwrappedPhase = AeqFirTargetUnwrappedPhase

        ' In manual latency mode, linear or minimum phase is used only without phase correction,
        ' and linear phase wins if both are set. Otherwise the mode stays AEQ_FIR_CUT_USER and
        ' LatencyMs applies.
        tFirCutMode = AEQ_FIR_CUT_USER
        If AeqFirParams.AutoLatencyEnable Then
            'Set cut mode for auto latency
            If AeqFirParams.MinimizeError And Not AeqFirParams.MinimizeLatency Then
                tFirCutMode = AEQ_FIR_CUT_AUTO_MIN_ERROR
            ElseIf Not AeqFirParams.MinimizeError And AeqFirParams.MinimizeLatency Then
                tFirCutMode = AEQ_FIR_CUT_AUTO_MIN_LATENCY
            Else
                ' Setting both or neither of MinimizeError and MinimizeLatency gives the balanced
                ' mode.
                tFirCutMode = AEQ_FIR_CUT_AUTO_BALANCED
            End If
        Else
            'Set cut mode for user latency and linear or minimum phase
            If AeqFirParams.LinearPhase And Not Params.AeqPhaseCorr.Enable Then
                tFirCutMode = AEQ_FIR_CUT_LINEAR_PHASE
            ElseIf AeqFirParams.MinimumPhase And Not Params.AeqPhaseCorr.Enable Then
                tFirCutMode = AEQ_FIR_CUT_MINIMUM_PHASE
            End If
        End If

        dReDim(AeqFirCoef, AeqFirParams.NrTaps)
        _AeqFirLatency = fdAeqFirCut(AeqFirTargetMagndB, AeqFirTargetUnwrappedPhase, AeqFirCoef, tTargetMagndB, tTargetUnwrappedPhase, _
                                     AeqFirParams.NrTaps, tFirCutMode, AeqFirParams.LatencyMs, FftLen)
        ' Example: 2048 samples are 2048 × 1000 / 48000 ≈ 42.67 ms.
        _AeqFirLatencyMs = _AeqFirLatency * 1000 / FS
        ' In a combined design this overwrites the 0 that AeqIir_Update set, so the FIR latency is
        ' used for the whole cascade.
        _AeqLatency = _AeqFirLatency
        fdUnwrapPhase(tTargetUnwrappedPhase, AeqDsUnwrappedPhase, tFftLenH + 1)

        ' The magnitude is spread to the extended grid. The phase is unwrapped again on the
        ' uniform grid just above and then spread as well.
        ExtFreqFastUpSample(tTargetMagndB, AeqMagndB, FftLen)
        ExtFreqFastUpSample(AeqDsUnwrappedPhase, AeqUnwrappedPhase, FftLen)
    End Sub


    ''' <summary>
    ''' Places up to NrFilters bells greedily to flatten the target, in three frequency bands that
    ''' each get about a third of the filters. For each slot, two candidate frequencies are scored
    ''' over a few gains with their best Q, and the better bell is applied to the residual target
    ''' and its phase. On return AeqMagndB holds the bells' response, AeqTargetMagndB (the caller's
    ''' array) holds the residual, and _AeqLatency is 0.
    ''' </summary>
    Private Sub AeqIir_Update(ByVal AeqFreq() As Double, _
                              ByVal AeqTargetMagndB() As Double, _
                              ByVal AeqIirParams As AeqIirParams, _
                              ByVal AeqIirMaxFreq1 As Double, _
                              ByVal AeqIirMaxFreq2 As Double, _
                              ByVal AeqIirMaxFreq3 As Double, _
                              ByVal MaxQIdx() As Integer, _
                              ByVal FftLen As Integer, _
                              ByRef AeqMagndB() As Double, _
                              ByRef AeqDsUnwrappedPhase() As Double, _
                              ByRef AeqUnwrappedPhase() As Double)

        Dim tIirMaxFreqIdx(2) As Integer
        Dim tBBound1(2), tBBound2(2) As Integer
        Dim tSineSqrTable(), tCpxExpTable() As Double
        Dim tFreqs As Integer

        Dim tTargetBellFreqIdx1, tTargetBellFreqIdx2 As Integer
        Dim tBellFreq1, tBellFreq2, tBellFreq As Integer
        Dim tBellGain, tBellQIdx As Integer
        Dim tTargetBellGainIdx1, tTargetBellGainIdx2 As Integer
        Dim tMaxGainIdx, tMinGainIdx As Integer
        Dim tTargetBellGainTable1(4), tTargetBellGainTable2(4) As Integer
        Dim tTargetBellGainQIdx1, tTargetBellGainQIdx2 As Integer
        Dim tTargetBellGainMagndB1, tTargetBellGainMagndB2 As Double
        Dim tTargetBellQIdx1(4), tTargetBellQIdx2(4) As Integer
        Dim tTargetBellQMagndB1(4), tTargetBellQMagndB2(4) As Double
        Dim t1, t2, t3 As Integer

        ' Gain index = dB × 2 + 30. Example: a maximum of +6 dB gives 42, and a minimum of -12 dB
        ' gives 6.
        tMaxGainIdx = CInt(AeqIirParams.MaxFilterGaindB * 2.0 + 30.0)
        tMinGainIdx = CInt(AeqIirParams.MinFilterGaindB * 2.0 + 30.0)
        ' Tables are chosen by FFT length and Fs, and any Fs other than 48000 selects the 96000
        ' tables.
        tSineSqrTable = GetExtFreqSineSqrTable(FftLen, AeqIirParams.Fs)
        tCpxExpTable = GetExtFreqCpxExpTable(FftLen, AeqIirParams.Fs)

        tFreqs = AeqFreq.Length
        iReDim(_AeqIirFreq, AeqIirParams.NrFilters)
        iReDim(_AeqIirGain, AeqIirParams.NrFilters)
        iReDim(_AeqIirQ, AeqIirParams.NrFilters)
        dReDim(_AeqIirTargetMagndB, tFreqs)
        ' Working copy of the target that the bells are applied to, while the caller's array keeps
        ' the original until the end.
        Buffer.BlockCopy(AeqTargetMagndB, 0, _AeqIirTargetMagndB, 0, 8 * tFreqs)

        ' Phase accumulates as bells are applied, so it starts from zero.
        For t1 = 0 To tFreqs - 1
            AeqUnwrappedPhase(t1) = 0
        Next

        'Find lower and upper bound of  Iir gain
        For t1 = tFreqs - 1 To 0 Step -1
            ' Turns the band limits into grid indices: the last point at or below each limit,
            ' searched downward and nested so that index 0 ≤ index 1 ≤ index 2.
            If AeqFreq(t1) <= AeqIirMaxFreq3 Then
                tIirMaxFreqIdx(2) = t1
                Exit For
            End If
        Next
        For t2 = tIirMaxFreqIdx(2) To 0 Step -1
            If AeqFreq(t2) <= AeqIirMaxFreq2 Then
                tIirMaxFreqIdx(1) = t2
                Exit For
            End If
        Next
        For t3 = tIirMaxFreqIdx(1) To 0 Step -1
            If AeqFreq(t3) <= AeqIirMaxFreq1 Then
                tIirMaxFreqIdx(0) = t3
                Exit For
            End If
        Next
        ' Splits the filters into thirds per band. Example: 10 filters give slots 0–3, 4–6 and
        ' 7–9.
        tBBound1(0) = 0 : tBBound2(0) = (AeqIirParams.NrFilters - 1) \ 3
        tBBound1(1) = tBBound2(0) + 1 : tBBound2(1) = (2 * AeqIirParams.NrFilters - 1) \ 3
        tBBound1(2) = tBBound2(1) + 1 : tBBound2(2) = AeqIirParams.NrFilters - 1

        'Find and apply bell one by one
        For t3 = 0 To 2
            For t1 = tBBound1(t3) To tBBound2(t3)
                ' A result of 0 means there is nothing more to cover in this band.
                If fdAeqIirFindBellFreq(AeqFreq, _AeqIirTargetMagndB, tTargetBellFreqIdx1, tTargetBellFreqIdx2, tIirMaxFreqIdx(t3)) = 0 Then
                    'No more Freq to be covered
                    If t3 = 2 Then
                        ' In the last band, unused slots get the fixed values 1000, 30 and 16.
                        For t2 = t1 To AeqIirParams.NrFilters - 1
                            _AeqIirFreq(t2) = 1000
                            _AeqIirGain(t2) = 30
                            _AeqIirQ(t2) = 16
                        Next
                    Else
                        ' In an earlier band, the next band starts at this slot, so unused slots
                        ' move up to it.
                        tBBound1(t3 + 1) = t1
                    End If

                    Exit For
                End If

                ' Both candidate frequencies are evaluated in parallel, and each writes its own
                ' set of variables.
                Parallel.For(0, 2, Sub(tIdx As Integer)
                                       Dim t5 As Integer
                                       'Find bell gain search range
                                       If tIdx = 0 Then
                                           tBellFreq1 = CInt(AeqFreq(tTargetBellFreqIdx1))
                                           ' Fix truncates toward zero before the offset is added.
                                           ' Example: -3.7 dB gives Fix(-7.4) + 30 = 23, and +4.3
                                           ' dB gives 38. The result is then held within the gain
                                           ' limits.
                                           tTargetBellGainIdx1 = CInt(Fix(_AeqIirTargetMagndB(tTargetBellFreqIdx1) * 2.0) + 30.0)
                                           If tTargetBellGainIdx1 < tMinGainIdx Then
                                               tTargetBellGainIdx1 = tMinGainIdx
                                           ElseIf tTargetBellGainIdx1 > tMaxGainIdx Then
                                               tTargetBellGainIdx1 = tMaxGainIdx
                                           End If
                                           ' Loads the candidate gains for this index: up to five
                                           ' values from _AeqIirGainTable, starting at 5 × index.
                                           For t5 = 0 To _AeqIirGainTableLen(tTargetBellGainIdx1) - 1
                                               tTargetBellGainTable1(t5) = _AeqIirGainTable(5 * tTargetBellGainIdx1 + t5)
                                           Next
                                           'Finding bell gain
                                           Parallel.For(0, _AeqIirGainTableLen(tTargetBellGainIdx1), Sub(tTargetIdx As Integer)
                                                                                                        ' Each candidate gain is scored in parallel;
                                                                                                        ' fdAeqIirFindBellQ returns a score and writes the Q
                                                                                                        ' index it chose.
                                                                                                        tTargetBellQMagndB1(tTargetIdx) = fdAeqIirFindBellQ(tTargetBellFreqIdx1, _AeqIirTargetMagndB, _
                                                                                                            tSineSqrTable, tBellFreq1, tTargetBellGainTable1(tTargetIdx), _
                                                                                                            tTargetBellQIdx1(tTargetIdx), MaxQIdx(t3), _
                                                                                                            AeqIirParams.Fs, tFreqs)
                                                                                                    End Sub)

                                           ' Keeps the highest score; on a tie the earliest gain
                                           ' in the list wins.
                                           tTargetBellGainQIdx1 = 0
                                           tTargetBellGainMagndB1 = tTargetBellQMagndB1(0)
                                           For t5 = 1 To _AeqIirGainTableLen(tTargetBellGainIdx1) - 1
                                               If tTargetBellQMagndB1(t5) > tTargetBellGainMagndB1 Then
                                                   tTargetBellGainMagndB1 = tTargetBellQMagndB1(t5)
                                                   tTargetBellGainQIdx1 = t5
                                               End If
                                           Next
                                       Else
                                           ' Same search for the second candidate frequency.
                                           tBellFreq2 = CInt(AeqFreq(tTargetBellFreqIdx2))
                                           tTargetBellGainIdx2 = CInt(Fix(_AeqIirTargetMagndB(tTargetBellFreqIdx2) * 2.0) + 30.0)
                                           If tTargetBellGainIdx2 < tMinGainIdx Then
                                               tTargetBellGainIdx2 = tMinGainIdx
                                           ElseIf tTargetBellGainIdx2 > tMaxGainIdx Then
                                               tTargetBellGainIdx2 = tMaxGainIdx
                                           End If
                                           For t5 = 0 To _AeqIirGainTableLen(tTargetBellGainIdx2) - 1
                                               tTargetBellGainTable2(t5) = _AeqIirGainTable(5 * tTargetBellGainIdx2 + t5)
                                           Next

                                           'Finding bell gain
                                           Parallel.For(0, _AeqIirGainTableLen(tTargetBellGainIdx2), Sub(tTargetIdx As Integer)
                                                                                                        tTargetBellQMagndB2(tTargetIdx) = fdAeqIirFindBellQ(tTargetBellFreqIdx2, _AeqIirTargetMagndB, _
                                                                                                            tSineSqrTable, tBellFreq2, tTargetBellGainTable2(tTargetIdx), _
                                                                                                            tTargetBellQIdx2(tTargetIdx), MaxQIdx(t3), _
                                                                                                            AeqIirParams.Fs, tFreqs)
                                                                                                    End Sub)

                                           tTargetBellGainQIdx2 = 0
                                           tTargetBellGainMagndB2 = tTargetBellQMagndB2(0)
                                           For t5 = 1 To _AeqIirGainTableLen(tTargetBellGainIdx2) - 1
                                               If tTargetBellQMagndB2(t5) > tTargetBellGainMagndB2 Then
                                                   tTargetBellGainMagndB2 = tTargetBellQMagndB2(t5)
                                                   tTargetBellGainQIdx2 = t5
                                               End If
                                           Next
                                       End If
                                   End Sub)

                ' Candidate 1 is taken only when its best score is strictly above candidate 2's,
                ' so equal scores choose candidate 2.
                If tTargetBellGainMagndB1 > tTargetBellGainMagndB2 Then
                    tBellFreq = tBellFreq1
                    tBellGain = tTargetBellGainTable1(tTargetBellGainQIdx1)
                    tBellQIdx = tTargetBellQIdx1(tTargetBellGainQIdx1)
                Else
                    tBellFreq = tBellFreq2
                    tBellGain = tTargetBellGainTable2(tTargetBellGainQIdx2)
                    tBellQIdx = tTargetBellQIdx2(tTargetBellGainQIdx2)
                End If

                'Apply bell
                fdAeqIirApplyBell(_AeqIirTargetMagndB, tSineSqrTable, tCpxExpTable, tBellFreq, tBellGain, tBellQIdx, _
                                  AeqUnwrappedPhase, AeqIirParams.Fs, tFreqs)

                'Save filter
                _AeqIirFreq(t1) = tBellFreq
                _AeqIirGain(t1) = tBellGain
                _AeqIirQ(t1) = tBellQIdx
            Next t1
        Next t3

        'Update aeq and target magn curves
        _AeqLatency = 0
        For t2 = 0 To tFreqs - 1
            ' Bell response = original target minus residual. Example: a target of +4 dB with a
            ' residual of +1 dB means the bells supply +3 dB.
            AeqMagndB(t2) = AeqTargetMagndB(t2) - _AeqIirTargetMagndB(t2)
            AeqTargetMagndB(t2) = _AeqIirTargetMagndB(t2)
        Next

        'Downsample aeq unwrapped phase
        ExtFreqFastDownSample(AeqUnwrappedPhase, AeqDsUnwrappedPhase, FftLen)

    End Sub

#End Region

#Region " Inizialization Procedures "
    ''' <summary>
    ''' Fills the four cached uniform grids for FFT lengths 8192 to 65536, each running from 0 to
    ''' 24000 Hz.
    ''' </summary>
    Private Sub InitFreqBuffers()
        Dim tFreqRes As Double

        'Initialize 8k freq buffers
        tFreqRes = 24000 / 4096 'FS/FFTSIZE
        ' 4097 bins at 5.859375 Hz spacing, for the 8192-point FFT.
        ReDim FreqBuf8k(4096)
        For t1 As Integer = 0 To 4096
            FreqBuf8k(t1) = t1 * tFreqRes
        Next
        ReDim FreqLogBuf8k(4096)
        FreqLog(FreqBuf8k, FreqLogBuf8k, 4096 + 1)

        'Initialize 16k freq buffers
        tFreqRes = 24000 / 8192 'FS/FFTSIZE
        ' MIN_FFT_LEN is used here only as the count 8192 that sizes the 16384-point grid.
        ReDim FreqBuf16k(MIN_FFT_LEN)
        For t1 As Integer = 0 To MIN_FFT_LEN
            FreqBuf16k(t1) = t1 * tFreqRes
        Next
        ReDim FreqLogBuf16k(MIN_FFT_LEN)
        FreqLog(FreqBuf16k, FreqLogBuf16k, MIN_FFT_LEN + 1)

        'Initialize 32k freq buffers
        tFreqRes = 24000 / 16384 'FS/FFTSIZE
        ReDim FreqBuf32k(16384)
        For t1 As Integer = 0 To 16384
            FreqBuf32k(t1) = t1 * tFreqRes
        Next
        ReDim FreqLogBuf32k(16384)
        FreqLog(FreqBuf32k, FreqLogBuf32k, 16384 + 1)

        'Initialize 64k freq buffers
        tFreqRes = 24000 / 32768 'FS/FFTSIZE
        ReDim FreqBuf64k(32768)
        For t1 As Integer = 0 To 32768
            FreqBuf64k(t1) = t1 * tFreqRes
        Next
        ReDim FreqLogBuf64k(32768)
        FreqLog(FreqBuf64k, FreqLogBuf64k, 32768 + 1)
    End Sub


    ''' <summary>
    ''' Builds the extended grids and their trig tables for FFT lengths 8192, 16384 and 32768. Each
    ''' grid keeps the uniform bins and inserts extra points in the low bands, so the spacing is
    ''' 0.732421875 Hz below about 200 Hz. The band layouts must match ExtFreqFastUpSample exactly,
    ''' because that routine maps uniform data onto these grids.
    ''' </summary>
    Private Sub InitExtFreqBuffers()
        Dim tStep1, tStep2, tStep3, tStep4, tFreqRes, tValue As Double
        Dim tPos, t1 As Integer

        'Initialize 8k external freq buffer
        ReDim ExtFreqBuf8k(32768)
        ' Native spacing of the 8192-point grid. The band spacings are one eighth (0.732421875),
        ' one quarter and one half of it.
        tStep1 = 5.859375
        tStep2 = tStep1 / 8
        'Initialize 8k external freq buffer in continuos freq space
        Dim tConst1_8k As Integer = CInt(8.0 * Fix(EXT_CFREQ1 / tStep1))
        ' 8 × Fix(200 / 5.859375) = 8 × 34 = 272 steps, reaching 199.21875 Hz.
        For t1 = 0 To tConst1_8k
            ExtFreqBuf8k(t1) = t1 * tStep2
        Next

        tPos = tConst1_8k
        tStep3 = tStep1 / 4
        ' 4 × Fix(600.78125 / 5.859375) = 408 steps of 1.46484375 Hz, reaching 796.875 Hz.
        Dim tConst2_8k As Integer = CInt(4.0 * Fix((EXT_CFREQ2 - tConst1_8k * tStep2) / tStep1))
        For t1 = 1 To tConst2_8k
            ExtFreqBuf8k(t1 + tPos) = t1 * tStep3 + ExtFreqBuf8k(tPos)
        Next

        tPos += tConst2_8k
        tStep4 = tStep1 / 2
        ' 2 × Fix(2403.125 / 5.859375) = 820 steps of 2.9296875 Hz, reaching 3199.21875 Hz.
        Dim tConst3_8k As Integer = CInt(2.0 * Fix((EXT_CFREQ3 - tConst1_8k * tStep2 - tConst2_8k * tStep3) / tStep1))
        For t1 = 1 To tConst3_8k
            ExtFreqBuf8k(t1 + tPos) = t1 * tStep4 + ExtFreqBuf8k(tPos)
        Next

        tPos += tConst3_8k
        tFreqRes = tStep1
        ' 3550 native steps end exactly at 24000 Hz, giving 272 + 408 + 820 + 3550 = 5050, so 5051
        ' points.
        Dim EndConst8k As Integer = CInt(Fix((24000.0 - tConst1_8k * tStep2 - tConst2_8k * tStep3 - tConst3_8k * tStep4) / tStep1))
        For t1 = 1 To EndConst8k
            ExtFreqBuf8k(t1 + tPos) = t1 * tFreqRes + ExtFreqBuf8k(tPos)
        Next

        tPos += EndConst8k
        ' Trims the 32769-element scratch array to the points actually filled.
        ReDim Preserve ExtFreqBuf8k(tPos)

        'Compute Ext Freq log buffer
        ReDim ExtFreqLogBuf8k(tPos)
        FreqLog(ExtFreqBuf8k, ExtFreqLogBuf8k, tPos + 1)

        'Initialize sine table
        ReDim ExtFreqSineSqrTable8k48(tPos)
        ' Square of sin(πf/Fs) for both sample rates at the same frequencies.
        For t1 = 0 To tPos
            tValue = Math.Sin(KF48 * ExtFreqBuf8k(t1))
            ExtFreqSineSqrTable8k48(t1) = tValue * tValue
        Next
        ReDim ExtFreqSineSqrTable8k96(tPos)
        For t1 = 0 To tPos
            tValue = Math.Sin(KF96 * ExtFreqBuf8k(t1))
            ExtFreqSineSqrTable8k96(t1) = tValue * tValue
        Next

        'Initialize cpx exp table for 48000 FS
        ReDim ExtFreqCpxExpTable8k48(4 * tPos + 3)
        ' Four values per point, in the layout described at ExtFreqCpxExpTable8k48. The 96000
        ' table uses ω = 2πf/96000.
        For t1 = 0 To tPos
            ExtFreqCpxExpTable8k48(4 * t1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k48(4 * t1 + 1) = Math.Cos(2 * Math.PI / 24000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k48(4 * t1 + 2) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k48(4 * t1 + 3) = Math.Sin(2 * Math.PI / 24000 * ExtFreqBuf8k(t1))
        Next

        'Initialize cpx exp table for 96000 FS
        ReDim ExtFreqCpxExpTable8k96(4 * tPos + 3)
        For t1 = 0 To tPos
            ExtFreqCpxExpTable8k96(4 * t1) = Math.Cos(2 * Math.PI / 96000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k96(4 * t1 + 1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k96(4 * t1 + 2) = Math.Sin(2 * Math.PI / 96000 * ExtFreqBuf8k(t1))
            ExtFreqCpxExpTable8k96(4 * t1 + 3) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf8k(t1))
        Next

        'Initialize 16k external freq buffer
        'Initialize 16k external freq buffer in continuos freq space
        ReDim ExtFreqBuf16k(32768)
        ' 16384-point grid: 2.9296875 Hz native spacing, with quarter steps below 200 Hz and half
        ' steps below 800 Hz.
        tStep1 = 2.9296875
        tStep2 = tStep1 / 4

        ' 4 × 68 = 272 quarter steps reach 199.21875 Hz, then 2 × 205 = 410 half steps reach
        ' 799.8046875 Hz.
        Dim tConst1_16k As Integer = CInt(4.0 * Fix(EXT_CFREQ1 / tStep1))
        For t1 = 0 To tConst1_16k
            ExtFreqBuf16k(t1) = t1 * tStep2
        Next

        tPos = tConst1_16k
        tStep3 = tStep1 / 2
        Dim tConst2_16k As Integer = CInt(2.0 * Fix((EXT_CFREQ2 - tConst1_16k * tStep2) / tStep1))
        For t1 = 1 To tConst2_16k
            ExtFreqBuf16k(t1 + tPos) = t1 * tStep3 + ExtFreqBuf16k(tPos)
        Next

        tPos += tConst2_16k
        tFreqRes = tStep1
        ' 7919 native steps reach 24000 Hz: 272 + 410 + 7919 = 8601, so 8602 points.
        Dim tConst3_16k As Integer = CInt(Fix((24000.0 - tConst1_16k * tStep2 - tConst2_16k * tStep3) / tStep1))
        For t1 = 1 To tConst3_16k
            ExtFreqBuf16k(t1 + tPos) = t1 * tFreqRes + ExtFreqBuf16k(tPos)
        Next

        tPos += tConst3_16k
        ReDim Preserve ExtFreqBuf16k(tPos)

        'Compute Ext Freq log buffer
        ReDim ExtFreqLogBuf16k(tPos)
        FreqLog(ExtFreqBuf16k, ExtFreqLogBuf16k, tPos + 1)

        'Initialize sine table
        ReDim ExtFreqSineSqrTable16k48(tPos)
        For t1 = 0 To tPos
            tValue = Math.Sin(KF48 * ExtFreqBuf16k(t1))
            ExtFreqSineSqrTable16k48(t1) = tValue * tValue
        Next
        ReDim ExtFreqSineSqrTable16k96(tPos)
        For t1 = 0 To tPos
            tValue = Math.Sin(KF96 * ExtFreqBuf16k(t1))
            ExtFreqSineSqrTable16k96(t1) = tValue * tValue
        Next

        'Initialize cpx exp table for 48000 FS
        ReDim ExtFreqCpxExpTable16k48(4 * tPos + 3)
        For t1 = 0 To tPos
            ExtFreqCpxExpTable16k48(4 * t1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k48(4 * t1 + 1) = Math.Cos(2 * Math.PI / 24000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k48(4 * t1 + 2) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k48(4 * t1 + 3) = Math.Sin(2 * Math.PI / 24000 * ExtFreqBuf16k(t1))
        Next

        'Initialize cpx exp table for 96000 FS
        ReDim ExtFreqCpxExpTable16k96(4 * tPos + 3)
        For t1 = 0 To tPos
            ExtFreqCpxExpTable16k96(4 * t1) = Math.Cos(2 * Math.PI / 96000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k96(4 * t1 + 1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k96(4 * t1 + 2) = Math.Sin(2 * Math.PI / 96000 * ExtFreqBuf16k(t1))
            ExtFreqCpxExpTable16k96(4 * t1 + 3) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf16k(t1))
        Next


        'Initialize 32k external freq buffer
        'Initialize 32k external freq buffer in continuos freq space
        ReDim ExtFreqBuf32k(32768)
        ' 32768-point grid: 1.46484375 Hz native spacing, with half steps below 200 Hz only.
        tStep1 = 1.46484375
        tStep2 = tStep1 / 2

        Dim tConst1_32k As Integer = CInt(2.0 * Fix(EXT_CFREQ1 / tStep1))
        For t1 = 0 To tConst1_32k
            ExtFreqBuf32k(t1) = t1 * tStep2
        Next

        tPos = tConst1_32k
        tFreqRes = tStep1
        ' 2 × 136 = 272 half steps reach 199.21875 Hz, then 16248 native steps reach 24000 Hz, for
        ' 16521 points.
        Dim tConst2_32k As Integer = CInt(Fix((24000.0 - tConst1_32k * tStep2) / tStep1))
        For t1 = 1 To tConst2_32k
            ExtFreqBuf32k(t1 + tPos) = t1 * tFreqRes + ExtFreqBuf32k(tPos)
        Next

        tPos += tConst2_32k
        ReDim Preserve ExtFreqBuf32k(tPos)

        'Compute Ext Freq log buffer
        ReDim ExtFreqLogBuf32k(tPos)
        FreqLog(ExtFreqBuf32k, ExtFreqLogBuf32k, tPos + 1)

        'Initialize sine table
        ReDim ExtFreqSineSqrTable32k48(tPos)
        For t1 = 0 To tPos
            tValue = Math.Sin(KF48 * ExtFreqBuf32k(t1))
            ExtFreqSineSqrTable32k48(t1) = tValue * tValue
        Next
        ReDim ExtFreqSineSqrTable32k96(tPos)
        For t1 = 0 To tPos
            tValue = Math.Sin(KF96 * ExtFreqBuf32k(t1))
            ExtFreqSineSqrTable32k96(t1) = tValue * tValue
        Next

        'Initialize cpx exp table for 48000 FS
        ReDim ExtFreqCpxExpTable32k48(4 * tPos + 3)
        For t1 = 0 To tPos
            ExtFreqCpxExpTable32k48(4 * t1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k48(4 * t1 + 1) = Math.Cos(2 * Math.PI / 24000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k48(4 * t1 + 2) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k48(4 * t1 + 3) = Math.Sin(2 * Math.PI / 24000 * ExtFreqBuf32k(t1))
        Next

        'Initialize cpx exp table for 96000 FS
        ReDim ExtFreqCpxExpTable32k96(4 * tPos + 3)
        For t1 = 0 To tPos
            ExtFreqCpxExpTable32k96(4 * t1) = Math.Cos(2 * Math.PI / 96000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k96(4 * t1 + 1) = Math.Cos(2 * Math.PI / 48000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k96(4 * t1 + 2) = Math.Sin(2 * Math.PI / 96000 * ExtFreqBuf32k(t1))
            ExtFreqCpxExpTable32k96(4 * t1 + 3) = Math.Sin(2 * Math.PI / 48000 * ExtFreqBuf32k(t1))
        Next
    End Sub


    ''' <summary>
    ''' Precomputes the log-frequency weights ExtFreqFastUpSample uses to insert points between
    ''' uniform bins. For bins t and t + 1 and a point at t + k/n, the upper weight is log((t + k/n)
    ''' / t) / log((t + 1) / t) and the lower weight is its complement, so each pair sums to 1.
    ''' </summary>
    Private Sub InitFastUpSampleTables()
        Dim tx, tw, ts, tFreqRes As Double
        Dim tConst1, tConst2, tConst3, t1, t2 As Integer


        'Initialize 8k buffer fast up sample tables
        tFreqRes = 24000 / 4096 'FS/FFTSIZE
        ' Band edges in bins for the 8192-point grid: 34, 136 and 546.
        tConst1 = CInt(Fix(EXT_CFREQ1 / tFreqRes))
        tConst2 = CInt(Fix(EXT_CFREQ2 / tFreqRes))
        tConst3 = CInt(Fix(EXT_CFREQ3 / tFreqRes))
        ReDim FastUpSampleTable8k8(14 * tConst1 - 1)
        ReDim FastUpSampleTable8k4(6 * tConst2 - 1)
        ReDim FastUpSampleTable8k2(2 * tConst3 - 1)
        ' Bin 0 is at 0 Hz, where the log ratio is undefined, so the points after it just repeat
        ' bin 0 (upper weight 0, lower weight 1).
        For t1 = 0 To 6
            FastUpSampleTable8k8(2 * t1) = 0
            FastUpSampleTable8k8(2 * t1 + 1) = 1
        Next
        For t1 = 1 To tConst1 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            For t2 = 0 To 6
                ' Example: for bin 1 and its midpoint (k = 4 of 8), the upper weight is log 1.5 /
                ' log 2 ≈ 0.585 and the lower weight ≈ 0.415.
                ts = Math.Log10((t1 + (t2 + 1) / 8.0) / t1) * tx
                tw = Math.Log10((t1 + 1) / (t1 + (t2 + 1) / 8.0)) * tx
                FastUpSampleTable8k8(14 * t1 + 2 * t2) = ts
                FastUpSampleTable8k8(14 * t1 + 2 * t2 + 1) = tw
            Next
        Next
        ' Rows for bins 34–135 are stored starting at row 0, which matches the t1 index
        ' ExtFreqFastUpSample uses in that band.
        For t1 = tConst1 To tConst2 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            For t2 = 0 To 2
                ts = Math.Log10((t1 + (t2 + 1) / 4.0) / t1) * tx
                tw = Math.Log10((t1 + 1) / (t1 + (t2 + 1) / 4.0)) * tx
                FastUpSampleTable8k4(6 * (t1 - tConst1) + 2 * t2) = ts
                FastUpSampleTable8k4(6 * (t1 - tConst1) + 2 * t2 + 1) = tw
            Next
        Next
        ' Bins 136–545 get one midpoint each.
        For t1 = tConst2 To tConst3 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            ts = Math.Log10((t1 + 1 / 2.0) / t1) * tx
            tw = Math.Log10((t1 + 1) / (t1 + 1 / 2.0)) * tx
            FastUpSampleTable8k2(2 * (t1 - tConst2)) = ts
            FastUpSampleTable8k2(2 * (t1 - tConst2) + 1) = tw
        Next

        'Initialize 16k buffer up sample tables
        tFreqRes = 24000 / 8192 'FS/FFTSIZE
        ' 16384-point grid: band edges at bins 68 and 273.
        tConst1 = CInt(Fix(EXT_CFREQ1 / tFreqRes))
        tConst2 = CInt(Fix(EXT_CFREQ2 / tFreqRes))
        ReDim FastUpSampleTable16k4(6 * tConst1 - 1)
        ReDim FastUpSampleTable16k2(2 * tConst2 - 1)
        For t1 = 0 To 2
            FastUpSampleTable16k4(2 * t1) = 0
            FastUpSampleTable16k4(2 * t1 + 1) = 1
        Next
        For t1 = 1 To tConst1 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            For t2 = 0 To 2
                ts = Math.Log10((t1 + (t2 + 1) / 4.0) / t1) * tx
                tw = Math.Log10((t1 + 1) / (t1 + (t2 + 1) / 4.0)) * tx
                FastUpSampleTable16k4(6 * t1 + 2 * t2) = ts
                FastUpSampleTable16k4(6 * t1 + 2 * t2 + 1) = tw
            Next
        Next
        For t1 = tConst1 To tConst2 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            ts = Math.Log10((t1 + 1 / 2.0) / t1) * tx
            tw = Math.Log10((t1 + 1) / (t1 + 1 / 2.0)) * tx
            FastUpSampleTable16k2(2 * (t1 - tConst1)) = ts
            FastUpSampleTable16k2(2 * (t1 - tConst1) + 1) = tw
        Next

        'Initialize 32k buffer up sample tables
        tFreqRes = 24000 / 16384 'FS/FFTSIZE
        ' 32768-point grid: one band edge at bin 136, and bin 0 again repeats itself.
        tConst1 = CInt(Fix(EXT_CFREQ1 / tFreqRes))
        ReDim FastUpSampleTable32k2(2 * tConst1 - 1)
        FastUpSampleTable32k2(0) = 0
        FastUpSampleTable32k2(1) = 1
        For t1 = 1 To tConst1 - 1
            tx = 1 / Math.Log10((t1 + 1) / t1)
            ts = Math.Log10((t1 + 1 / 2.0) / t1) * tx
            tw = Math.Log10((t1 + 1) / (t1 + 1 / 2.0)) * tx
            FastUpSampleTable32k2(2 * t1) = ts
            FastUpSampleTable32k2(2 * t1 + 1) = tw
        Next

    End Sub

#End Region

#Region " Private Properties and Fast Up-Down Sample Procedures"
    ''' <summary>
    ''' Uniform grid for an FFT length. The four cached lengths from 8192 to 65536 return the shared
    ''' array, so writing into it would change the cache; other lengths get a new array at 48000 /
    ''' FftLen spacing.
    ''' </summary>
    Private Function GetFreqBuffer(ByVal FftLen As Integer) As Double()
        Dim tFreq() As Double, tFreqRes As Double
        Dim t1 As Integer

        Select Case FftLen
            Case MIN_FFT_LEN : Return FreqBuf8k
            Case 1024 * 16 : Return FreqBuf16k
            Case 1024 * 32 : Return FreqBuf32k
            Case 1024 * 64 : Return FreqBuf64k
            Case Else
                ReDim tFreq(FftLen \ 2)
                tFreqRes = FS / FftLen
                For t1 = 0 To FftLen \ 2
                    tFreq(t1) = t1 * tFreqRes
                Next
        End Select
        Return tFreq
    End Function


    Private Function GetFreqLogBuffer(ByVal FftLen As Integer) As Double()
        Dim tFreq() As Double, tFreqRes As Double
        Dim t1 As Integer


        Select Case FftLen
            Case MIN_FFT_LEN : Return FreqLogBuf8k
            Case 1024 * 16 : Return FreqLogBuf16k
            Case 1024 * 32 : Return FreqLogBuf32k
            Case 1024 * 64 : Return FreqLogBuf64k
            Case Else
                ReDim tFreq(FftLen \ 2)
                tFreqRes = FS / FftLen
                For t1 = 0 To FftLen \ 2
                    tFreq(t1) = t1 * tFreqRes
                Next
                ' FreqLog runs in place on the new array.
                FreqLog(tFreq, tFreq, FftLen \ 2 + 1)
                Return tFreq
        End Select
    End Function


    ''' <summary>
    ''' Extended grid for an FFT length. For 65536 the uniform 64k grid is returned: its 0.732421875
    ''' Hz spacing already equals the finest spacing of the extended grids, and ExtFreqFastUpSample
    ''' copies such curves unchanged. Other uncached lengths fall back to a new uniform grid.
    ''' </summary>
    Private Function GetExtFreqBuffer(ByVal FftLen As Integer) As Double()
        Dim tFreq() As Double, tFreqRes As Double
        Dim t1 As Integer

        Select Case FftLen
            Case MIN_FFT_LEN : Return ExtFreqBuf8k
            Case 1024 * 16 : Return ExtFreqBuf16k
            Case 1024 * 32 : Return ExtFreqBuf32k
            Case 1024 * 64 : Return FreqBuf64k
            Case Else
                ReDim tFreq(FftLen \ 2)
                tFreqRes = FS / FftLen
                For t1 = 0 To FftLen \ 2
                    tFreq(t1) = t1 * tFreqRes
                Next
                Return tFreq
        End Select
    End Function


    Private Function GetExtFreqLogBuffer(ByVal FftLen As Integer) As Double()
        Dim tFreq(), tLogFreq() As Double
        Dim tFreqRes As Double
        Dim t1 As Integer

        Select Case FftLen
            Case MIN_FFT_LEN : Return ExtFreqLogBuf8k
            Case 1024 * 16 : Return ExtFreqLogBuf16k
            Case 1024 * 32 : Return ExtFreqLogBuf32k
            ' For 65536 the log grid is built from FreqBuf64k on every call rather than cached.
            Case 1024 * 64
                'Compute Ext Freq log buffer
                ReDim tLogFreq(1024 * 32)
                FreqLog(FreqBuf64k, tLogFreq, 1024 * 32 + 1)
                Return tLogFreq

        End Select

        'Compute freq buffer
        ReDim tFreq(FftLen \ 2)
        tFreqRes = FS / FftLen
        For t1 = 0 To FftLen \ 2
            tFreq(t1) = t1 * tFreqRes
        Next
        'Compute Ext Freq log buffer
        FreqLog(tFreq, tFreq, FftLen \ 2 + 1)
        Return tFreq
    End Function


    ''' <summary>
    ''' Squared-sine table for a grid: cached for the three extended grids, otherwise built on a
    ''' uniform grid with 48000 / FftLen spacing. An Fs of 48000 picks the 48k table, and any other
    ''' value picks the 96k one.
    ''' </summary>
    Private Function GetExtFreqSineSqrTable(ByVal FftLen As Integer, ByVal Fs As Integer) As Double()
        Dim tTable() As Double, tFreqRes, tSine As Double
        Dim t1, t2 As Integer

        Select Case FftLen
            Case MIN_FFT_LEN
                If Fs = 48000 Then Return ExtFreqSineSqrTable8k48 Else Return ExtFreqSineSqrTable8k96
            Case 1024 * 16
                If Fs = 48000 Then Return ExtFreqSineSqrTable16k48 Else Return ExtFreqSineSqrTable16k96
            Case 1024 * 32
                If Fs = 48000 Then Return ExtFreqSineSqrTable32k48 Else Return ExtFreqSineSqrTable32k96
        End Select

        'Compute the table
        ReDim tTable(FftLen \ 2)
        tFreqRes = 48000 / FftLen
        If Fs = 48000 Then
            'Compute sine curve for 48000 Fs
            For t1 = 0 To FftLen \ 2
                tSine = Math.Sin(KF48 * t1 * tFreqRes)
                tTable(t1) = tSine * tSine
            Next
        Else
            'Compute sine curve for 96000 Fs
            For t2 = 0 To FftLen \ 2
                tSine = Math.Sin(KF96 * t2 * tFreqRes)
                tTable(t2) = tSine * tSine
            Next
        End If
        Return tTable
    End Function


    Private Function GetExtFreqCpxExpTable(ByVal FftLen As Integer, ByVal Fs As Integer) As Double()
        Dim tTable() As Double, tFreqRes As Double
        Dim t1, t2 As Integer

        Select Case FftLen
            Case MIN_FFT_LEN
                If Fs = 48000 Then Return ExtFreqCpxExpTable8k48 Else Return ExtFreqCpxExpTable8k96
            Case 1024 * 16
                If Fs = 48000 Then Return ExtFreqCpxExpTable16k48 Else Return ExtFreqCpxExpTable16k96
            Case 1024 * 32
                If Fs = 48000 Then Return ExtFreqCpxExpTable32k48 Else Return ExtFreqCpxExpTable32k96
        End Select

        'Compute the table
        ReDim tTable(2 * FftLen + 3)
        ' Fallback layout: four values per uniform bin, 2 × FftLen + 4 entries in all.
        tFreqRes = 48000 / FftLen
        If Fs = 48000 Then
            'Compute cpx exp table for 48000 Fs
            For t1 = 0 To FftLen \ 2
                tTable(4 * t1) = Math.Cos(2 * Math.PI / 48000 * t1 * tFreqRes)
                tTable(4 * t1 + 1) = Math.Cos(2 * Math.PI / 24000 * t1 * tFreqRes)
                tTable(4 * t1 + 2) = Math.Sin(2 * Math.PI / 48000 * t1 * tFreqRes)
                tTable(4 * t1 + 3) = Math.Sin(2 * Math.PI / 24000 * t1 * tFreqRes)
            Next
        Else
            'Compute cpx exp table for 96000 Fs
            For t2 = 0 To FftLen \ 2
                tTable(4 * t2) = Math.Cos(2 * Math.PI / 96000 * t2 * tFreqRes)
                tTable(4 * t2 + 1) = Math.Cos(2 * Math.PI / 48000 * t2 * tFreqRes)
                tTable(4 * t2 + 2) = Math.Sin(2 * Math.PI / 96000 * t2 * tFreqRes)
                tTable(4 * t2 + 3) = Math.Sin(2 * Math.PI / 48000 * t2 * tFreqRes)
            Next
        End If
        Return tTable
    End Function


    ''' <summary>
    ''' Spreads a uniform-grid curve X onto the matching extended grid Y, band by band. Each input
    ''' bin is written unchanged, followed by interpolated points toward the next bin. Above 3200 Hz
    ''' (8192), 800 Hz (16384) or 200 Hz (32768) the rest is copied as is. Y must already have the
    ''' extended length, and any other FFT length copies X straight across.
    ''' </summary>
    Private Sub ExtFreqFastUpSample(ByVal X As Double(), ByVal Y As Double(), ByVal FftLen As Integer)
        Dim t1, tIndex1, tIndex2, tIndex3 As Integer
        Dim tFreqRes, tx, ty, tw, ts As Double

        ' Band edges in input bins, recomputed from 48000 / FftLen to match InitExtFreqBuffers:
        ' 34, 102 and 410 bins for 8192.
        tFreqRes = FS / FftLen
        tIndex1 = CInt(Fix(EXT_CFREQ1 / tFreqRes))
        tIndex2 = CInt(Fix(EXT_CFREQ2 / tFreqRes) - tIndex1)
        tIndex3 = CInt(Fix(EXT_CFREQ3 / tFreqRes) - tIndex2 - tIndex1)

        Select Case FftLen
            Case MIN_FFT_LEN
                ' tw holds the lower bin's value and ts the upper bin's, while tx and ty are the
                ' table's upper and lower weights.
                tw = X(0)
                For t1 = 0 To tIndex1 - 1
                    ts = X(t1 + 1)
                    Y(8 * t1) = tw
                    tx = FastUpSampleTable8k8(14 * t1)
                    ty = FastUpSampleTable8k8(14 * t1 + 1)
                    Y(8 * t1 + 1) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 2)
                    ty = FastUpSampleTable8k8(14 * t1 + 3)
                    Y(8 * t1 + 2) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 4)
                    ty = FastUpSampleTable8k8(14 * t1 + 5)
                    Y(8 * t1 + 3) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 6)
                    ty = FastUpSampleTable8k8(14 * t1 + 7)
                    Y(8 * t1 + 4) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 8)
                    ty = FastUpSampleTable8k8(14 * t1 + 9)
                    Y(8 * t1 + 5) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 10)
                    ty = FastUpSampleTable8k8(14 * t1 + 11)
                    Y(8 * t1 + 6) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k8(14 * t1 + 12)
                    ty = FastUpSampleTable8k8(14 * t1 + 13)
                    Y(8 * t1 + 7) = tw * ty + ts * tx
                    ' The upper value becomes the lower value for the next bin.
                    tw = ts
                Next
                ' Next band: 102 bins with four output points each, starting at Y(272).
                For t1 = 0 To tIndex2 - 1
                    ts = X(t1 + 1 + tIndex1)
                    Y(4 * t1 + 8 * tIndex1) = tw
                    tx = FastUpSampleTable8k4(6 * t1)
                    ty = FastUpSampleTable8k4(6 * t1 + 1)
                    Y(4 * t1 + 8 * tIndex1 + 1) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k4(6 * t1 + 2)
                    ty = FastUpSampleTable8k4(6 * t1 + 3)
                    Y(4 * t1 + 8 * tIndex1 + 2) = tw * ty + ts * tx
                    tx = FastUpSampleTable8k4(6 * t1 + 4)
                    ty = FastUpSampleTable8k4(6 * t1 + 5)
                    Y(4 * t1 + 8 * tIndex1 + 3) = tw * ty + ts * tx
                    tw = ts
                Next
                ' Last interpolated band: 410 bins with two points each, starting at Y(680).
                For t1 = 0 To tIndex3 - 1
                    ts = X(t1 + 1 + tIndex1 + tIndex2)
                    Y(2 * t1 + 8 * tIndex1 + 4 * tIndex2) = tw
                    tx = FastUpSampleTable8k2(2 * t1)
                    ty = FastUpSampleTable8k2(2 * t1 + 1)
                    Y(2 * t1 + 8 * tIndex1 + 4 * tIndex2 + 1) = tw * ty + ts * tx
                    tw = ts
                Next
                ' The remaining bins from 546 onward are copied to Y(1500) onward: 4097 - 546 =
                ' 3551 values, ending at Y(5050).
                Buffer.BlockCopy(X, 8 * (tIndex1 + tIndex2 + tIndex3), Y, 8 * (8 * tIndex1 + 4 * tIndex2 + 2 * tIndex3), _
                                 8 * (X.Length - tIndex1 - tIndex2 - tIndex3))

            ' For 16384: 68 bins × 4 and 205 bins × 2, then bins 273 onward are copied to Y(682).
            Case 1024 * 16
                tw = X(0)
                For t1 = 0 To tIndex1 - 1
                    ts = X(t1 + 1)
                    Y(4 * t1) = tw
                    tx = FastUpSampleTable16k4(6 * t1)
                    ty = FastUpSampleTable16k4(6 * t1 + 1)
                    Y(4 * t1 + 1) = tw * ty + ts * tx
                    tx = FastUpSampleTable16k4(6 * t1 + 2)
                    ty = FastUpSampleTable16k4(6 * t1 + 3)
                    Y(4 * t1 + 2) = tw * ty + ts * tx
                    tx = FastUpSampleTable16k4(6 * t1 + 4)
                    ty = FastUpSampleTable16k4(6 * t1 + 5)
                    Y(4 * t1 + 3) = tw * ty + ts * tx
                    tw = ts
                Next
                For t1 = 0 To tIndex2 - 1
                    ts = X(t1 + 1 + tIndex1)
                    Y(2 * t1 + 4 * tIndex1) = tw
                    tx = FastUpSampleTable16k2(2 * t1)
                    ty = FastUpSampleTable16k2(2 * t1 + 1)
                    Y(2 * t1 + 4 * tIndex1 + 1) = tw * ty + ts * tx
                    tw = ts
                Next
                Buffer.BlockCopy(X, 8 * (tIndex1 + tIndex2), Y, 8 * (4 * tIndex1 + 2 * tIndex2), _
                                 8 * (X.Length - tIndex1 - tIndex2))
            ' For 32768: 136 bins × 2, then bins 136 onward are copied to Y(272).
            Case 1024 * 32
                tw = X(0)
                For t1 = 0 To tIndex1 - 1
                    ts = X(t1 + 1)
                    Y(2 * t1) = tw
                    tx = FastUpSampleTable32k2(2 * t1)
                    ty = FastUpSampleTable32k2(2 * t1 + 1)
                    Y(2 * t1 + 1) = tw * ty + ts * tx
                    tw = ts
                Next
                Buffer.BlockCopy(X, 8 * tIndex1, Y, 16 * tIndex1, 8 * (X.Length - tIndex1))
            ' Other lengths, including 65536, treat the two grids as identical.
            Case Else
                Buffer.BlockCopy(X, 0, Y, 0, 8 * X.Length)
        End Select
    End Sub


    ''' <summary>
    ''' Inverse of ExtFreqFastUpSample: keeps only the extended-grid points that sit on uniform
    ''' bins. Y's length sets how much of the top band is copied. Example: for 8192, 4097 points
    ''' come back from 5051.
    ''' </summary>
    Private Sub ExtFreqFastDownSample(ByVal X As Double(), ByVal Y As Double(), ByVal FftLen As Integer)
        Dim t1, tIndex1, tIndex2, tIndex3 As Integer
        Dim tFreqRes As Double

        tFreqRes = FS / FftLen
        tIndex1 = CInt(Fix(EXT_CFREQ1 / tFreqRes))
        tIndex2 = CInt(Fix(EXT_CFREQ2 / tFreqRes) - tIndex1)
        tIndex3 = CInt(Fix(EXT_CFREQ3 / tFreqRes) - tIndex2 - tIndex1)


        Select Case FftLen
            ' Takes every 8th point below bin 34, every 4th up to bin 136, and every 2nd up to bin
            ' 546.
            Case MIN_FFT_LEN
                For t1 = 0 To tIndex1 - 1
                    Y(t1) = X(8 * t1)
                Next
                For t1 = 0 To tIndex2 - 1
                    Y(t1 + tIndex1) = X(4 * t1 + 8 * tIndex1)
                Next
                For t1 = 0 To tIndex3 - 1
                    Y(t1 + tIndex1 + tIndex2) = X(2 * t1 + 8 * tIndex1 + 4 * tIndex2)
                Next
                Buffer.BlockCopy(X, 8 * (8 * tIndex1 + 4 * tIndex2 + 2 * tIndex3), Y, 8 * (tIndex1 + tIndex2 + tIndex3), _
                                 8 * (Y.Length - tIndex1 - tIndex2 - tIndex3))
            Case 1024 * 16
                For t1 = 0 To tIndex1 - 1
                    Y(t1) = X(4 * t1)
                Next
                For t1 = 0 To tIndex2 - 1
                    Y(t1 + tIndex1) = X(2 * t1 + 4 * tIndex1)
                Next
                Buffer.BlockCopy(X, 8 * (4 * tIndex1 + 2 * tIndex2), Y, 8 * (tIndex1 + tIndex2), _
                                 8 * (Y.Length - tIndex1 - tIndex2))
            Case 1024 * 32
                For t1 = 0 To tIndex1 - 1
                    Y(t1) = X(2 * t1)
                Next
                Buffer.BlockCopy(X, 16 * tIndex1, Y, 8 * tIndex1, 8 * (Y.Length - tIndex1))
            ' Other lengths copy X as is, so Y must be at least as long as X.
            Case Else
                Buffer.BlockCopy(X, 0, Y, 0, 8 * X.Length)
        End Select
    End Sub

#End Region

End Class
