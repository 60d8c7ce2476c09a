''' <summary>
''' Declares the parameter interfaces that together describe one equalization setup, all exposed to
''' COM as dispatch interfaces, so clients bind to members by name at run time. _AeqParams is the
''' root: it exposes one sub-object per stage as a read-only property and replaces each one only
''' through its matching Set function. Most array-valued settings follow the same rule, read through
''' read-only properties and written through a Set function or grown one item at a time through an
''' Add function.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _SmoothingParams


    ''' <summary>
    ''' These three arrays have no property setter; SetFreqL, SetFreqH and SetOctFactor are the only
    ''' members here that replace them.
    ''' </summary>
    ReadOnly Property FreqL() As Double()
    ReadOnly Property FreqH() As Double()
    ReadOnly Property OctFactor() As Double()

    ''' <summary>
    ''' The array is passed ByRef, so an implementation may replace the caller's array reference as
    ''' well as read its contents.
    ''' </summary>
    Function SetFreqL(ByRef FreqL() As Double) As Int32
    Function SetFreqH(ByRef FreqH() As Double) As Int32
    Function SetOctFactor(ByRef OctFactor() As Double) As Int32
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _PeqParams
    ''' <summary>
    ''' IsChanged is writable, so callers as well as the implementation can set or clear it; nothing
    ''' in this interface ties it to changes of Type, Freq, Gain or Q.
    ''' </summary>
    Property IsChanged() As Boolean

    Property Type() As Int32
    Property Freq() As Double
    Property Gain() As Double
    Property Q() As Double

End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _PostEqParams
    ''' <summary>
    ''' Filters are added one per AddPeq call, and this interface has no member to remove or clear
    ''' them.
    ''' </summary>
    ReadOnly Property Peq As PeqParams()

    Function AddPeq(ByRef Peq As PeqParams) As Int32
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _IrCutWinParams
    ''' <summary>
    ''' Each manual window setting has an Auto-prefixed twin of the same type, with AutoEnable
    ''' beside both sets; which set is used is not decided by this interface.
    ''' </summary>
    Property RoomStart() As Double
    Property RoomEnd() As Double
    Property SpeakerStart() As Double
    Property SpeakerEnd() As Double
    Property Taper() As Int32

    Property RoomAutoStart() As Double
    Property RoomAutoEnd() As Double
    Property SpeakerAutoStart() As Double
    Property SpeakerAutoEnd() As Double
    Property AutoTaper() As Int32

    Property AutoEnable() As Boolean

End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqTargetParams
    Property IsTableChanged() As Boolean

    Property Level() As Double
    Property Type() As Int32
    ReadOnly Property StartFreq() As Double()
    ReadOnly Property StopFreq() As Double()
    ReadOnly Property Slope() As Double()
    ''' <summary>
    ''' The target carries its own filter list of the same PeqParams type used by the post EQ, grown
    ''' the same way through AddPeq.
    ''' </summary>
    ReadOnly Property Peq() As PeqParams()
    Function SetStartFreq(ByRef Freq() As Double) As Int32
    Function SetStopFreq(ByRef Freq() As Double) As Int32
    ''' <summary>
    ''' SetSlope's parameter is also named Freq, so a COM client passing arguments by name must use
    ''' Freq here.
    ''' </summary>
    Function SetSlope(ByRef Freq() As Double) As Int32
    Function AddPeq(ByRef Peq As PeqParams) As Int32


End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqCorrParams
    Property Enable() As Boolean
    Property FreqL() As Double
    Property FreqH() As Double
    Property AutoFreqL() As Double
    Property AutoFreqH() As Double
    Property AutoRangeEnable() As Boolean
    Property AutoCorrEnable() As Boolean
    ''' <summary>
    ''' Corr is read only as a whole array and grown through AddCorr, while AutoCorr can also be
    ''' read one element at a time through AutoCorrItem and has no Add member.
    ''' </summary>
    ReadOnly Property Corr As AeqCorrItem()
    ReadOnly Property UBoundCorr As Int32
    ReadOnly Property AutoCorr As AeqCorrItem()
    ReadOnly Property AutoCorrItem(ByVal Index As Int32) As AeqCorrItem
    ReadOnly Property UBoundAutoCorr As Int32
    Function AddCorr(ByRef Corr As AeqCorrItem) As Int32


End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqCorrItem
    Property Freq() As Double
    Property Perc() As Double
    Property Bw() As Double


End Interface


<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqFirParams
    ''' <summary>
    ''' MinimizeLatency and MinimizeError, and MinimumPhase and LinearPhase, are independent
    ''' Booleans; nothing in the interface stops both of a pair being True at once.
    ''' </summary>
    Property NrTaps() As Int32
    Property LatencyMs() As Double
    Property AutoLatencyEnable() As Boolean
    Property MinimizeLatency() As Boolean
    Property MinimizeError() As Boolean
    Property MinimumPhase() As Boolean
    Property LinearPhase() As Boolean
    Property MaxFreq() As Double

End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqIirParams
    ''' <summary>
    ''' Fs is an Int32 here, the same type as the Fs argument of the engine's ConvertMeasure and
    ''' VerifyMeasure.
    ''' </summary>
    Property Fs() As Int32

    Property NrFilters() As Int32
    Property MaxFilterGaindB() As Double
    Property MinFilterGaindB() As Double

End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _AeqParams
    Property AeqMode() As Int32
    Property AeqType() As Int32
    Property AeqMaxBoostdB() As Double

    ReadOnly Property IrCutWin() As IrCutWinParams
    ''' <summary>
    ''' Magnitude and phase smoothing share the SmoothingParams type, so an instance's meaning comes
    ''' only from which slot it is stored in.
    ''' </summary>
    ReadOnly Property MagnSmoothing() As SmoothingParams
    ReadOnly Property PhaseSmoothing() As SmoothingParams

    ReadOnly Property Target() As AeqTargetParams

    ReadOnly Property PostEq() As PostEqParams

    ''' <summary>
    ''' Magnitude and phase correction likewise share AeqCorrParams, including the same Auto range
    ''' and Auto correction members.
    ''' </summary>
    ReadOnly Property AeqMagnCorr() As AeqCorrParams
    ReadOnly Property AeqPhaseCorr() As AeqCorrParams

    ReadOnly Property AeqFir() As AeqFirParams
    ReadOnly Property AeqIir() As AeqIirParams
    ''' <summary>
    ''' These Set functions match the engine interface's Set functions one for one, so a settings
    ''' object can be filled here and passed whole to Init or applied stage by stage on the engine.
    ''' </summary>
    Function SetIrCutWin(ByRef WParams As IrCutWinParams) As Int32
    Function SetMagnSmoothing(ByRef SParams As SmoothingParams) As Int32
    Function SetPhaseSmoothing(ByRef SParams As SmoothingParams) As Int32

    Function SetTarget(ByRef Target As AeqTargetParams) As Int32
    Function SetPostEq(ByRef PostEq As PostEqParams) As Int32

    Function SetAeqMagnCorr(ByRef AeqCorr As AeqCorrParams) As Int32
    Function SetAeqPhaseCorr(ByRef AeqCorr As AeqCorrParams) As Int32

    Function SetAeqFir(ByRef AeqFir As AeqFirParams) As Int32
    Function SetAeqIir(ByRef AeqIir As AeqIirParams) As Int32


End Interface
