''' <summary>
''' Declares the plotting and equalizer engine interfaces plus a set of enums, explicit-layout
''' structures and a callback delegate. _Plot turns value arrays into arrays of integer points. _AEQ
''' takes a measurement through ConvertMeasure, VerifyMeasure or ImportMeasure, takes settings
''' through Init or per-stage Set functions, and exposes each processing stage as read-only arrays,
''' with most groups paired with a Changed flag. The libsDEC types pin their numeric values and byte
''' offsets explicitly, so reordering or resizing members changes any integer or byte layout that
''' other code relies on.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _Plot
    ''' <summary>
    ''' The track variant takes Single values and only a Y array, so the X position of each point
    ''' can come only from the scale, start, offset and width arguments; ComputePlotXY takes
    ''' explicit Double X and Y arrays plus PlotType and ScaleMode.
    ''' </summary>
    Function ComputeTrackPlotXY(FsInvMs As Single, xScale As Single, xStartMs As Single, xOffsetMs As Single, xWidth As Int32, ByRef Y() As Single, yScale As Single, yCenter As Single, yOffset As Single) As POINT_TYPE()
    Function ComputePlotXY(PlotType As Int32, ScaleMode As Int32, ByRef X() As Double, xScale As Double, xStartMs As Double, xOffsetMs As Double, xWidth As Int32, ByRef Y() As Double, yScale As Double, yCenter As Double, yOffset As Double) As POINT_TYPE()

    ''' <summary>
    ''' Size equals the two Int32 fields exactly, so X sits at offset 0 and Y at offset 4 with no
    ''' padding.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size:=8)>
    Structure POINT_TYPE
        Dim X As Int32
        Dim Y As Int32
    End Structure
End Interface

Namespace libsDEC

    ''' <summary>
    ''' No values are given, so dmPeaks is 0 and dmAutoCorrelation is 1; the same implicit numbering
    ''' applies to the graph scale and graph type enums below.
    ''' </summary>
    Friend Enum TBPMDetectionMethod
        dmPeaks
        dmAutoCorrelation
    End Enum

    Friend Enum TFFTGraphHorizontalScale
        gsLogarithmic
        gsLinear
    End Enum

    ''' <summary>
    ''' This enum holds two size constants, 100 and 60, rather than alternatives; a value must be
    ''' cast to an integer to be used as a size.
    ''' </summary>
    Friend Enum TFFTGraphSize
        FFTGraphMinWidth = 100
        FFTGraphMinHeight = 60
    End Enum

    Friend Enum TFFTGraphType
        gtLinesLeftOnTop
        gtLinesRightOnTop
        gtAreaLeftOnTop
        gtAreaRightOnTop
        gtBarsLeftOnTop
        gtBarsRightOnTop
        gtSpectrum
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0, the default value of an unset field of this type, matches no
    ''' named window.
    ''' </summary>
    Friend Enum TFFTWindow
        fwRectangular = 1
        fwHamming = 2
        fwHann = 3
        fwCosine = 4
        fwLanczos = 5
        fwBartlett = 6
        fwTriangular = 7
        fwGauss = 8
        fwBartlettHann = 9
        fwBlackman = 10
        fwNuttall = 11
        fwBlackmanHarris = 12
        fwBlackmanNuttall = 13
        fwFlatTop = 14
    End Enum


    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Friend Structure TID3Info
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public Title As String
        <System.Runtime.InteropServices.FieldOffset(4)> _
        Public Artist As String
        <System.Runtime.InteropServices.FieldOffset(8)> _
        Public Album As String
        <System.Runtime.InteropServices.FieldOffset(12)> _
        Public Year As String
        <System.Runtime.InteropServices.FieldOffset(16)> _
        Public Comment As String
        <System.Runtime.InteropServices.FieldOffset(20)> _
        Public Track As String
        <System.Runtime.InteropServices.FieldOffset(24)> _
        Public Genre As String
    End Structure

    ''' <summary>
    ''' Having no StructLayout attribute, this structure gets the default sequential layout; it
    ''' repeats the seven text fields of TID3Info and adds more text fields, a BPM number and a
    ''' picture.
    ''' </summary>
    Friend Structure TID3InfoEx
        Public Title As String
        Public Artist As String
        Public Album As String
        Public Year As String
        Public Comment As String
        Public Track As String
        Public Genre As String
        Public AlbumArtist As String
        Public Composer As String
        Public OriginalArtist As String
        Public Copyright As String
        Public URL As String
        Public Encoder As String
        Public Publisher As String
        Public BPM As Integer
        Public Picture As TID3Picture
    End Structure

    ''' <summary>
    ''' Bitmap and BitStream are references, so copying this structure shares the same objects, and
    ''' disposing them through one copy affects every copy.
    ''' </summary>
    Friend Structure TID3Picture
        Public PicturePresent As Boolean
        Public PictureType As Integer
        Public Description As String
        Public Bitmap As System.Drawing.Bitmap
        Public BitStream As System.IO.MemoryStream
    End Structure

    Friend Enum TID3Version
        id3Version1 = 1
        id3Version2 = 2
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so the four methods occupy separate bits.
    ''' </summary>
    Friend Enum TSeekMethod
        smFromBeginning = 1
        smFromEnd = 2
        smFromCurrentForward = 4
        smFromCurrentBackward = 8
    End Enum

    ''' <summary>
    ''' sfUnknown is 0, the default of an unset field, and sfAutodetect sits at 1000, apart from the
    ''' numbered formats 1 to 10.
    ''' </summary>
    Friend Enum TStreamFormat
        sfUnknown = 0
        sfMp3 = 1
        sfOgg = 2
        sfWav = 3
        sfPCM = 4
        sfFLAC = 5
        sfFLACOgg = 6
        sfAC3 = 7
        sfAacADTS = 8
        sfWaveIn = 9
        sfRAW = 10
        sfAutodetect = 1000
    End Enum

    ''' <summary>
    ''' Four 4-byte fields at offsets 0, 4, 8 and 12 make 16 bytes, which is what TStreamTime
    ''' reserves from its offset 12 onward.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)>
    Friend Structure TStreamHMSTime
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public hour As UInt32
        <System.Runtime.InteropServices.FieldOffset(4)> _
        Public minute As UInt32
        <System.Runtime.InteropServices.FieldOffset(8)> _
        Public second As UInt32
        <System.Runtime.InteropServices.FieldOffset(12)> _
        Public millisecond As UInt32
    End Structure

    ''' <summary>
    ''' Three unsigned 32-bit fields and a TStreamHMSTime make 28 bytes in all.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)>
    Friend Structure TStreamTime
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public sec As UInt32
        <System.Runtime.InteropServices.FieldOffset(4)> _
        Public ms As UInt32
        <System.Runtime.InteropServices.FieldOffset(8)> _
        Public samples As UInt32
        <System.Runtime.InteropServices.FieldOffset(12)> _
        Public hms As TStreamHMSTime
    End Structure

    Friend Structure TStreamStatus
        Public fPlay As Boolean
    End Structure

    Friend Enum TCallbackMessage
        MsgWaveBuffer = 33554432
    End Enum

    ''' <summary>
    ''' Length starts at 16 and takes 28 bytes. Description sits at 48, the first offset after it
    ''' that is aligned for a reference on 64-bit. Changing TStreamTime means moving Description.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Friend Structure TStreamInfo
        ''' <summary>
        ''' SamplingRate, ChannelNumber, VBR and Bitrate each take a 4-byte slot at offsets 0 to 12,
        ''' which places Length exactly at 16.
        ''' </summary>
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public SamplingRate As Int32
        <System.Runtime.InteropServices.FieldOffset(4)> _
        Public ChannelNumber As Int32
        <System.Runtime.InteropServices.FieldOffset(8)> _
        Public VBR As Boolean
        <System.Runtime.InteropServices.FieldOffset(12)> _
        Public Bitrate As Int32
        <System.Runtime.InteropServices.FieldOffset(16)> _
        Public Length As TStreamTime
        <System.Runtime.InteropServices.FieldOffset(48)> _
        Public Description As String

    End Structure

    ''' <summary>
    ''' Setting identifiers start at 1 and run without gaps to 7.
    ''' </summary>
    Friend Enum TSettingID
        sidWaveBufferSize = 1
        sidAccurateLength = 2
        sidAccurateSeek = 3
        sidSamplerate = 4
        sidChannelNumber = 5
        sidBitPerSample = 6
        sidBigEndian = 7
    End Enum

    ''' <summary>
    ''' If an instance of this delegate is handed to native code, a managed reference to it must be
    ''' kept for as long as that code may call it, or the garbage collector can reclaim it.
    ''' </summary>
    Friend Delegate Function TCallbackFunc(ByVal objptr As UInt32, ByVal user_data As Int32, ByVal msg As TCallbackMessage, ByVal param1 As IntPtr, ByVal param2 As UInt32) As Int32

End Namespace

''' <summary>
''' No values are given, so BANDING_NONE is 0 and the others follow as 1 to 5 in declaration order;
''' reordering them changes every integer stored or passed for a banding.
''' </summary>
Friend Enum eBanding
    BANDING_NONE
    BANDING_1D3
    BANDING_1D6
    BANDING_1D12
    BANDING_1D24
    BANDING_1D48
End Enum

''' <summary>
''' Every notification takes no arguments, so a receiver learns nothing from the call itself and
''' must read state from the engine's properties.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface AeqEvents
    Sub DataAvailable()
    Sub StartProcessing()
    Sub EndProcessing()
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AEQ
    ''' <summary>
    ''' Init takes the whole settings object, while the Set functions below apply one stage each,
    ''' using the same sub-object types that AeqParams exposes.
    ''' </summary>
    Function Init(ByRef Params As AeqParams) As Int32
    ''' <summary>
    ''' Only Fs is ByVal; every array is ByRef, so the signature does not mark which arrays are read
    ''' and which are filled.
    ''' </summary>
    Function ConvertMeasure(ByRef Ir() As Double, ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double, ByVal Fs As Int32) As Int32
    ''' <summary>
    ''' The window and smoothing arguments have the same types SetIrCutWin, SetMagnSmoothing and
    ''' SetPhaseSmoothing take, and the ByRef arrays carry the same names as the IrCut and
    ''' IrCutSmooth properties below.
    ''' </summary>
    Function VerifyMeasure(ByRef Ir() As Double, ByVal AeqMode As Int32, ByRef WParams As IrCutWinParams, ByRef MagnSmoothParams As SmoothingParams, ByRef PhaseSmoothParams As SmoothingParams, ByRef IrCut() As Double, ByRef IrCutdB() As Double, ByRef Freq() As Double, ByRef FreqLog() As Double, ByRef IrCutMagndB() As Double, ByRef IrCutPhase() As Double, ByRef IrCutUnwrappedPhase() As Double, ByRef IrCutGroupDelayMs() As Double, ByRef IrCutSmoothMagndB() As Double, ByRef IrCutSmoothPhase() As Double, ByRef IrCutSmoothUnwrappedPhase() As Double, ByRef IrCutSmoothGroupDelayMs() As Double, ByVal Fs As Int32) As Int32
    ''' <summary>
    ''' Unlike the other two measurement entry points, this one takes no impulse response and no
    ''' sample rate, only frequency, magnitude and phase arrays.
    ''' </summary>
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
    ''' The Compute helpers take caller arrays ByRef and return Int32, so results come back through
    ''' the arguments.
    ''' </summary>
    Function ComputedBBuffer(ByRef LinBuf() As Double, ByRef dBBuf() As Double) As Int32
    Function ComputeTimeBuffer(ByRef TimeBuf() As Double, ByRef StartTime As Double) As Int32
    Function ComputeFreqBuffer(ByRef FreqBuf() As Double, ByRef FreqLogBuf() As Double) As Int32
    Function ComputeUnwrappedPhaseBuffer(ByRef PhaseBuf() As Double, ByRef UnwrappedPhaseBuf() As Double)
    ''' <summary>
    ''' Its inputs are the frequency axis and an unwrapped phase array, so the UnwrappedPhaseBuf
    ''' filled by ComputeUnwrappedPhaseBuffer can be passed straight in along with FreqBuf from
    ''' ComputeFreqBuffer.
    ''' </summary>
    Function ComputeGroupDelayMsBuffer(ByRef FreqBuf() As Double, ByRef UnwrappedPhaseBuf() As Double, ByRef GroupDelayMsBuf() As Double) As Int32


    ''' <summary>
    ''' These three values are also exposed on AeqParams; of the stage objects, only the window and
    ''' the two correction objects can be read back here, the others only set.
    ''' </summary>
    Property AeqMode() As Int32
    Property AeqType() As Int32
    Property AeqMaxBoostdB() As Double

    ReadOnly Property IrCutWin() As IrCutWinParams

    ReadOnly Property AeqMagnCorr() As AeqCorrParams
    ReadOnly Property AeqPhaseCorr() As AeqCorrParams

    ''' <summary>
    ''' Each stage group pairs a Changed flag with its arrays; the interface has no member that
    ''' resets the flags, so when they clear depends on the implementation.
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
    ''' IrLatency and IrMixingTimeMs are both Int32, while the FIR result has an Int32 AeqFirLatency
    ''' and a separate Double AeqFirLatencyMs.
    ''' </summary>
    ReadOnly Property IrLatency() As Int32
    ReadOnly Property IrMixingTimeMs() As Int32

    ReadOnly Property IrCutChanged() As Boolean
    ReadOnly Property IrCutTime() As Double()
    ReadOnly Property IrCut() As Double()
    ReadOnly Property IrCutdB() As Double()
    ReadOnly Property IrCutFreq() As Double()
    ReadOnly Property IrCutFreqLog() As Double()
    ''' <summary>
    ''' Only the cut response has the extra Ext frequency axes beside its regular linear and log
    ''' axes.
    ''' </summary>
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

    ''' <summary>
    ''' Target, post EQ and their combination each have their own flag and magnitude array, so one
    ''' can change without the others.
    ''' </summary>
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
    ''' The IIR result is exposed as three Int32 arrays for frequency, gain and Q, while the FIR
    ''' result is a single Double coefficient array.
    ''' </summary>
    ReadOnly Property AeqIirFreq() As Int32()
    ReadOnly Property AeqIirGain() As Int32()
    ReadOnly Property AeqIirQ() As Int32()

    ReadOnly Property AeqMagnCorrChanged() As Boolean
    ReadOnly Property AeqMagnCorrPerc() As Double()
    ReadOnly Property AeqPhaseCorrChanged() As Boolean
    ReadOnly Property AeqPhaseCorrPerc() As Double()

    ''' <summary>
    ''' The X-prefixed groups have no Changed flag, unlike the stage groups above.
    ''' </summary>
    ReadOnly Property XIrCutAeqTime() As Double()
    ReadOnly Property XIrCutAeq() As Double()
    ReadOnly Property XIrCutAeqdB() As Double()
    ReadOnly Property XIrCutAeqMagndB() As Double()
    ReadOnly Property XIrCutAeqPhase() As Double()
    ReadOnly Property XIrCutAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutAeqGroupDelayMs() As Double()

    ReadOnly Property XIrCutSmoothAeqMagndB() As Double()
    ReadOnly Property XIrCutSmoothAeqPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqGroupDelayMs() As Double()
End Interface
