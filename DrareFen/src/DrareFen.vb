' Holds the settings for an equalization computation as a tree of COM-visible objects. AeqParams
' owns one instance each of the window, smoothing, target, post-EQ, correction, FIR and IIR
' settings classes, and each of those holds scalars, arrays or lists of PeqParams and AeqCorrItem.
' Nothing here computes: every class only stores values, with defaults set by field initializers
' or constructors. Readers get live objects through read-only properties, so edits to a returned
' object change the stored settings directly, while Set methods and public fields replace a whole
' sub-object or array by reference. List-style members grow by one slot per Add call using ReDim
' Preserve, and the few setters with logic keep AeqCorrParams range edges in step with their items
' or clamp IIR gain limits to plus or minus 15.
Imports System.Runtime.InteropServices

''' <summary>
''' Root of the settings tree. Every property returns a usable object without any Set call first,
''' because each sub-settings field starts as a fresh default instance.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqParams
    Implements _AeqParams
    ''' <summary>
    ''' Public fields return the same objects the read-only properties do, so assigning one replaces
    ''' the sub-object just as the matching Set method does. Two fields of the same type, such as
    ''' _MagnSmoothing and _PhaseSmoothing, are separate instances.
    ''' </summary>
    Public _IrCutWin As New IrCutWinParams
    Public _MagnSmoothing As New SmoothingParams
    Public _PhaseSmoothing As New SmoothingParams
    Public _Target As New AeqTargetParams
    Public _PostEq As New PostEqParams
    Public _AeqMagnCorr As New AeqCorrParams
    Public _AeqPhaseCorr As New AeqCorrParams
    Public _AeqFir As New AeqFirParams
    Public _AeqIir As New AeqIirParams
    ''' <summary>
    ''' Mode and type default to named AEQ constants, and no setter checks the value against them,
    ''' so any Integer is stored.
    ''' </summary>
    Private _AeqMode As Integer = AEQ.AEQ_MODE_ROOM
    Private _AeqType As Integer = AEQ.AEQ_TYPE_FIR
    ''' <summary>
    ''' Plain stored value, not clamped on set, unlike the gain limits in AeqIirParams.
    ''' </summary>
    Private _AeqMaxBoostdB As Double = 20

    Public Property AeqMode As Integer Implements _AeqParams.AeqMode
        Get
            Return _AeqMode
        End Get
        Set(ByVal value As Integer)
            _AeqMode = value
        End Set
    End Property

    Public Property AeqType As Integer Implements _AeqParams.AeqType
        Get
            Return _AeqType
        End Get
        Set(ByVal value As Integer)
            _AeqType = value
        End Set
    End Property

    Public Property AeqMaxBoostdB As Double Implements _AeqParams.AeqMaxBoostdB
        Get
            Return _AeqMaxBoostdB
        End Get
        Set(ByVal value As Double)
            _AeqMaxBoostdB = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live instance rather than a copy, so a caller can change window settings in
    ''' place without calling SetIrCutWin.
    ''' </summary>
    ReadOnly Property IrCutWin As IrCutWinParams Implements _AeqParams.IrCutWin
        Get
            Return _IrCutWin
        End Get
    End Property

    ''' <summary>
    ''' Stores the caller's object itself, since class assignment copies the reference. Later edits
    ''' through the caller's variable therefore show up here, and the previous instance is dropped.
    ''' ByRef has no effect in this body because the parameter is never reassigned. Returns 0, as
    ''' every Set and Add method in this file does.
    ''' </summary>
    Function SetIrCutWin(ByRef IrCutWin As IrCutWinParams) As Int32 Implements _AeqParams.SetIrCutWin
        _IrCutWin = IrCutWin
        Return 0
    End Function

    ReadOnly Property MagnSmoothing As SmoothingParams Implements _AeqParams.MagnSmoothing
        Get
            Return _MagnSmoothing
        End Get
    End Property

    Function SetMagnSmoothing(ByRef Smoothing As SmoothingParams) As Int32 Implements _AeqParams.SetMagnSmoothing
        _MagnSmoothing = Smoothing
        Return 0
    End Function

    ReadOnly Property PhaseSmoothing As SmoothingParams Implements _AeqParams.PhaseSmoothing
        Get
            Return _PhaseSmoothing
        End Get
    End Property

    Function SetPhaseSmoothing(ByRef Smoothing As SmoothingParams) As Int32 Implements _AeqParams.SetPhaseSmoothing
        _PhaseSmoothing = Smoothing
        Return 0
    End Function

    ReadOnly Property Target As AeqTargetParams Implements _AeqParams.Target
        Get
            Return _Target
        End Get
    End Property

    Function SetTarget(ByRef Target As AeqTargetParams) As Int32 Implements _AeqParams.SetTarget
        _Target = Target
        Return 0
    End Function

    ReadOnly Property PostEq As PostEqParams Implements _AeqParams.PostEq
        Get
            Return _PostEq
        End Get
    End Property

    Function SetPostEq(ByRef PostEq As PostEqParams) As Int32 Implements _AeqParams.SetPostEq
        _PostEq = PostEq
        Return 0
    End Function

    ReadOnly Property AeqMagnCorr As AeqCorrParams Implements _AeqParams.AeqMagnCorr
        Get
            Return _AeqMagnCorr
        End Get
    End Property

    Function SetAeqMagnCorr(ByRef AeqCorr As AeqCorrParams) As Int32 Implements _AeqParams.SetAeqMagnCorr
        _AeqMagnCorr = AeqCorr
        Return 0
    End Function

    ReadOnly Property AeqPhaseCorr As AeqCorrParams Implements _AeqParams.AeqPhaseCorr
        Get
            Return _AeqPhaseCorr
        End Get
    End Property

    Function SetAeqPhaseCorr(ByRef AeqCorr As AeqCorrParams) As Int32 Implements _AeqParams.SetAeqPhaseCorr
        _AeqPhaseCorr = AeqCorr
        Return 0
    End Function

    ReadOnly Property AeqFir As AeqFirParams Implements _AeqParams.AeqFir
        Get
            Return _AeqFir
        End Get
    End Property

    Function SetAeqFir(ByRef AeqFir As AeqFirParams) As Int32 Implements _AeqParams.SetAeqFir
        _AeqFir = AeqFir
        Return 0
    End Function

    ReadOnly Property AeqIir As AeqIirParams Implements _AeqParams.AeqIir
        Get
            Return _AeqIir
        End Get
    End Property

    Function SetAeqIir(ByRef AeqIir As AeqIirParams) As Int32 Implements _AeqParams.SetAeqIir
        _AeqIir = AeqIir
        Return 0
    End Function
End Class

''' <summary>
''' Two sets of window edges, one for room and one for speaker, each with a manual and an Auto
''' variant, plus a taper for each variant. AutoEnable is the only flag.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class IrCutWinParams
    Implements _IrCutWinParams
    ''' <summary>
    ''' Starts are negative and ends positive in every default, for example room -0.02 to 0.1 and
    ''' speaker -0.005 to 0.005. No setter checks that a start stays below its end.
    ''' </summary>
    Private _RoomStart As Double = -0.02
    Private _RoomEnd As Double = 0.1
    Private _SpeakerStart As Double = -0.005
    Private _SpeakerEnd As Double = 0.005
    ''' <summary>
    ''' Taper and AutoTaper are Integers while every edge is a Double, and both tapers are stored as
    ''' given with no range check.
    ''' </summary>
    Private _Taper As Integer = 25
    Private _RoomAutoStart As Double = -0.01
    Private _RoomAutoEnd As Double = 0.05
    Private _SpeakerAutoStart As Double = -0.005
    Private _SpeakerAutoEnd As Double = 0.005
    Private _AutoTaper As Integer = 15
    Private _AutoEnable As Boolean = True

    Public Property RoomStart As Double Implements _IrCutWinParams.RoomStart
        Get
            Return _RoomStart
        End Get
        Set(ByVal value As Double)
            _RoomStart = value
        End Set
    End Property

    Public Property RoomEnd As Double Implements _IrCutWinParams.RoomEnd
        Get
            Return _RoomEnd
        End Get
        Set(ByVal value As Double)
            _RoomEnd = value
        End Set
    End Property

    Public Property SpeakerStart As Double Implements _IrCutWinParams.SpeakerStart
        Get
            Return _SpeakerStart
        End Get
        Set(ByVal value As Double)
            _SpeakerStart = value
        End Set
    End Property

    Public Property SpeakerEnd As Double Implements _IrCutWinParams.SpeakerEnd
        Get
            Return _SpeakerEnd
        End Get
        Set(ByVal value As Double)
            _SpeakerEnd = value
        End Set
    End Property

    Public Property Taper As Integer Implements _IrCutWinParams.Taper
        Get
            Return _Taper
        End Get
        Set(ByVal value As Integer)
            _Taper = value
        End Set
    End Property

    Public Property RoomAutoStart As Double Implements _IrCutWinParams.RoomAutoStart
        Get
            Return _RoomAutoStart
        End Get
        Set(ByVal value As Double)
            _RoomAutoStart = value
        End Set
    End Property

    Public Property RoomAutoEnd As Double Implements _IrCutWinParams.RoomAutoEnd
        Get
            Return _RoomAutoEnd
        End Get
        Set(ByVal value As Double)
            _RoomAutoEnd = value
        End Set
    End Property

    Public Property SpeakerAutoStart As Double Implements _IrCutWinParams.SpeakerAutoStart
        Get
            Return _SpeakerAutoStart
        End Get
        Set(ByVal value As Double)
            _SpeakerAutoStart = value
        End Set
    End Property

    Public Property SpeakerAutoEnd As Double Implements _IrCutWinParams.SpeakerAutoEnd
        Get
            Return _SpeakerAutoEnd
        End Get
        Set(ByVal value As Double)
            _SpeakerAutoEnd = value
        End Set
    End Property

    Public Property AutoTaper As Integer Implements _IrCutWinParams.AutoTaper
        Get
            Return _AutoTaper
        End Get
        Set(ByVal value As Integer)
            _AutoTaper = value
        End Set
    End Property

    Public Property AutoEnable As Boolean Implements _IrCutWinParams.AutoEnable
        Get
            Return _AutoEnable
        End Get
        Set(ByVal value As Boolean)
            _AutoEnable = value
        End Set
    End Property
End Class

''' <summary>
''' Three arrays of one element each give a single default band from 0 to 24000 with factor 1/6.
''' Each array is reachable both as a public field and through a read-only property returning that
''' same array, so writing an element through either changes the stored setting.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class SmoothingParams
    Implements _SmoothingParams
    ReadOnly Property FreqL As Double() Implements _SmoothingParams.FreqL
        Get
            Return _FreqL
        End Get
    End Property
    ReadOnly Property FreqH As Double() Implements _SmoothingParams.FreqH
        Get
            Return _FreqH
        End Get
    End Property
    ReadOnly Property OctFactor As Double() Implements _SmoothingParams.OctFactor
        Get
            Return _OctFactor
        End Get
    End Property
    Public _FreqL(0) As Double
    Public _FreqH(0) As Double
    Public _OctFactor(0) As Double
    ''' <summary>
    ''' ReDim rebuilds arrays the field declarations already sized to one element, so after New each
    ''' array holds exactly index 0, which is filled below.
    ''' </summary>
    Public Sub New()
        ReDim _FreqL(0)
        ReDim _FreqH(0)
        ReDim _OctFactor(0)
        _FreqL(0) = 0
        _FreqH(0) = 24000
        ' VB's / operator divides as Double, so this stores about 0.1667 rather than the 0 that
        ' integer division with \ would give.
        _OctFactor(0) = 1 / 6
    End Sub
    ''' <summary>
    ''' Each setter swaps in one array on its own and keeps the caller's array by reference. Nothing
    ''' compares the three lengths, so keeping them equal is up to the caller.
    ''' </summary>
    Function SetFreqL(ByRef FreqL() As Double) As Int32 Implements _SmoothingParams.SetFreqL
        _FreqL = FreqL
        Return 0
    End Function
    Function SetFreqH(ByRef FreqH() As Double) As Int32 Implements _SmoothingParams.SetFreqH
        _FreqH = FreqH
        Return 0
    End Function
    Function SetOctFactor(ByRef OctFactor() As Double) As Int32 Implements _SmoothingParams.SetOctFactor
        _OctFactor = OctFactor
        Return 0
    End Function
End Class

''' <summary>
''' Target settings made of three frequency and slope arrays that default to one zero element each,
''' a growable PeqParams list, a level, a type constant and an IsTableChanged flag that starts True.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqTargetParams
    Implements _AeqTargetParams
    ReadOnly Property StartFreq As Double() Implements _AeqTargetParams.StartFreq
        Get
            Return _StartFreq
        End Get
    End Property
    ReadOnly Property StopFreq As Double() Implements _AeqTargetParams.StopFreq
        Get
            Return _StopFreq
        End Get
    End Property
    ReadOnly Property Slope As Double() Implements _AeqTargetParams.Slope
        Get
            Return _Slope
        End Get
    End Property
    ReadOnly Property Peq As PeqParams() Implements _AeqTargetParams.Peq
        Get
            Return _Peq
        End Get
    End Property
    Public _StartFreq(0) As Double
    Public _StopFreq(0) As Double
    Public _Slope(0) As Double
    ''' <summary>
    ''' An upper bound of -1 makes an empty, non-Nothing array of length 0, so Peq returns an empty
    ''' array rather than Nothing before the first AddPeq.
    ''' </summary>
    Public _Peq(-1) As PeqParams
    ''' <summary>
    ''' Only its own setter changes this flag; the array setters and AddPeq leave it as it is.
    ''' </summary>
    Private _IsTableChanged As Boolean = True
    Private _Level As Double = 0.0
    Private _Type As Integer = AEQ.AEQ_TARGET_TYPE_FLAT

    Public Property IsTableChanged As Boolean Implements _AeqTargetParams.IsTableChanged
        Get
            Return _IsTableChanged
        End Get
        Set(ByVal value As Boolean)
            _IsTableChanged = value
        End Set
    End Property

    Public Property Level As Double Implements _AeqTargetParams.Level
        Get
            Return _Level
        End Get
        Set(ByVal value As Double)
            _Level = value
        End Set
    End Property

    Public Property Type As Integer Implements _AeqTargetParams.Type
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    Function SetStartFreq(ByRef Freq() As Double) As Int32 Implements _AeqTargetParams.SetStartFreq
        _StartFreq = Freq
        Return 0
    End Function

    Function SetStopFreq(ByRef Freq() As Double) As Int32 Implements _AeqTargetParams.SetStopFreq
        _StopFreq = Freq
        Return 0
    End Function

    Function SetSlope(ByRef Slope() As Double) As Int32 Implements _AeqTargetParams.SetSlope
        _Slope = Slope
        Return 0
    End Function

    ''' <summary>
    ''' Appends the caller's object as the new last entry. Because _Peq starts empty rather than
    ''' Nothing, the first call takes the Else branch: Length 0 gives ReDim Preserve _Peq(0), a
    ''' one-slot array, and the item lands at index 0. A second call grows the array to upper bound
    ''' 1 and writes index 1. The IsNothing branch runs only if the public field has been set to
    ''' Nothing. Each call copies the whole array, so n calls cost O(n²) element copies.
    ''' </summary>
    Function AddPeq(ByRef Peq As PeqParams) As Int32 Implements _AeqTargetParams.AddPeq
        If IsNothing(_Peq) Then
            ReDim _Peq(0)
        Else
            ReDim Preserve _Peq(_Peq.Length)
        End If
        _Peq(_Peq.Length - 1) = Peq
        Return 0
    End Function
End Class

''' <summary>
''' Holds only a list of PeqParams, empty at start and grown by AddPeq exactly as in
''' AeqTargetParams. The empty constructor leaves the field initializer's zero-length array in
''' place.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class PostEqParams
    Implements _PostEqParams
    ReadOnly Property Peq As PeqParams() Implements _PostEqParams.Peq
        Get
            Return _Peq
        End Get
    End Property
    Public _Peq(-1) As PeqParams
    Public Sub New()
    End Sub

    Function AddPeq(ByRef Peq As PeqParams) As Int32 Implements _PostEqParams.AddPeq
        If IsNothing(_Peq) Then
            ReDim _Peq(0)
        Else
            ReDim Preserve _Peq(_Peq.Length)
        End If
        _Peq(_Peq.Length - 1) = Peq
        Return 0
    End Function

End Class

''' <summary>
''' Each range edge, FreqL/FreqH and their Auto counterparts, has a matching AeqCorrItem with
''' Perc 0. _Corr starts empty, while _AutoCorr starts with one default item.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqCorrParams
    Implements _AeqCorrParams
    ''' <summary>
    ''' Manual range edges default to 300 and 8000, auto edges to 250 and 10000. Each edge is
    ''' mirrored in the Freq of its matching edge item, which New sets from these values.
    ''' </summary>
    Public _FreqL As Double = 300
    Public _FreqH As Double = 8000
    Public _AutoFreqL As Double = 250
    Public _AutoFreqH As Double = 10000
    Public _Corr(-1) As AeqCorrItem
    Public _AutoCorr(0) As AeqCorrItem
    ''' <summary>
    ''' These four items are public and replaceable. If one is set to Nothing, the matching range
    ''' setter throws NullReferenceException when it reads .Freq.
    ''' </summary>
    Public CorrFreqL As AeqCorrItem
    Public CorrFreqH As AeqCorrItem
    Public AutoCorrFreqL As AeqCorrItem
    Public AutoCorrFreqH As AeqCorrItem
    Private _Enable As Boolean = True
    Private _AutoRangeEnable As Boolean = True
    Private _AutoCorrEnable As Boolean = False

    Public Property Enable As Boolean Implements _AeqCorrParams.Enable
        Get
            Return _Enable
        End Get
        Set(ByVal value As Boolean)
            _Enable = value
        End Set
    End Property

    Public Property FreqL As Double Implements _AeqCorrParams.FreqL
        Get
            Return _FreqL
        End Get
        Set(ByVal value As Double)
            _FreqL = value
            ' Writes the new edge into CorrFreqL only when it differs, so the item's Freq always
            ' ends equal to _FreqL; setting FreqL = 500 leaves both at 500. The item's Perc and Bw
            ' are left untouched.
            If _FreqL <> CorrFreqL.Freq Then
                CorrFreqL.Freq = _FreqL
            End If
        End Set
    End Property

    Public Property FreqH As Double Implements _AeqCorrParams.FreqH
        Get
            Return _FreqH
        End Get
        Set(ByVal value As Double)
            _FreqH = value
            If _FreqH <> CorrFreqH.Freq Then
                CorrFreqH.Freq = _FreqH
            End If
        End Set
    End Property

    Public Property AutoFreqL As Double Implements _AeqCorrParams.AutoFreqL
        Get
            Return _AutoFreqL
        End Get
        Set(ByVal value As Double)
            _AutoFreqL = value
            If _AutoFreqL <> AutoCorrFreqL.Freq Then
                AutoCorrFreqL.Freq = _AutoFreqL
            End If
        End Set
    End Property

    Public Property AutoFreqH As Double Implements _AeqCorrParams.AutoFreqH
        Get
            Return _AutoFreqH
        End Get
        Set(ByVal value As Double)
            _AutoFreqH = value
            If _AutoFreqH <> AutoCorrFreqH.Freq Then
                AutoCorrFreqH.Freq = _AutoFreqH
            End If
        End Set
    End Property

    Public Property AutoRangeEnable As Boolean Implements _AeqCorrParams.AutoRangeEnable
        Get
            Return _AutoRangeEnable
        End Get
        Set(ByVal value As Boolean)
            _AutoRangeEnable = value
        End Set
    End Property

    Public Property AutoCorrEnable As Boolean Implements _AeqCorrParams.AutoCorrEnable
        Get
            Return _AutoCorrEnable
        End Get
        Set(ByVal value As Boolean)
            _AutoCorrEnable = value
        End Set
    End Property


    ReadOnly Property Corr As AeqCorrItem() Implements _AeqCorrParams.Corr
        Get
            Return _Corr
        End Get
    End Property
    ''' <summary>
    ''' This is also not on the COM interface. Index must lie in 0..UBoundCorr, and while _Corr
    ''' is empty every index throws.
    ''' </summary>
    ReadOnly Property CorrItem(Index As Int32) As AeqCorrItem
        Get
            Return _Corr(Index)
        End Get
    End Property

    ''' <summary>
    ''' Covers both empty states: Nothing returns -1 from the check, and the initial zero-length
    ''' array gives Length 0 - 1 = -1. Either way, a loop For i = 0 To UBoundCorr runs zero times.
    ''' </summary>
    ReadOnly Property UBoundCorr As Int32 Implements _AeqCorrParams.UBoundCorr
        Get
            If IsNothing(_Corr) Then Return -1
            Return _Corr.Length - 1
        End Get
    End Property

    ''' <summary>
    ''' Fills the single _AutoCorr slot and builds the four edge items. Each item is created with
    ''' New AeqCorrItem, whose constructor already sets Freq 1000, Perc 1 and Bw 0.333, and the
    ''' values are then written again here. Edge items get Perc 0, low edges use Bw 0.333 and high
    ''' edges use 0.166. Edge Freq values come from the range fields, which already hold their
    ''' defaults because field initializers run before the constructor body.
    ''' </summary>
    Public Sub New()
        _AutoCorr(0) = New AeqCorrItem
        _AutoCorr(0).Freq = 1000
        _AutoCorr(0).Perc = 1
        _AutoCorr(0).Bw = 0.333

        CorrFreqL = New AeqCorrItem
        CorrFreqL.Freq = _FreqL
        CorrFreqL.Perc = 0
        CorrFreqL.Bw = 0.333
        CorrFreqH = New AeqCorrItem
        CorrFreqH.Freq = _FreqH
        CorrFreqH.Perc = 0
        CorrFreqH.Bw = 0.166

        AutoCorrFreqL = New AeqCorrItem
        AutoCorrFreqL.Freq = _AutoFreqL
        AutoCorrFreqL.Perc = 0
        AutoCorrFreqL.Bw = 0.333
        AutoCorrFreqH = New AeqCorrItem
        AutoCorrFreqH.Freq = _AutoFreqH
        AutoCorrFreqH.Perc = 0
        AutoCorrFreqH.Bw = 0.166

    End Sub
    ''' <summary>
    ''' Appends the caller's instance itself, not a copy, so edits the caller makes afterwards
    ''' change the stored entry. Unlike _AutoCorr, _Corr holds no default item, so the first added
    ''' item sits at index 0.
    ''' </summary>
    Function AddCorr(ByRef Corr As AeqCorrItem) As Int32 Implements _AeqCorrParams.AddCorr
        If IsNothing(_Corr) Then
            ReDim _Corr(0)
        Else
            ' Same growth pattern, one slot per call. Before the first call _Corr is empty
            ' and UBoundCorr reports -1.
            ReDim Preserve _Corr(_Corr.Length)
        End If
        _Corr(_Corr.Length - 1) = Corr
        Return 0
    End Function

    ReadOnly Property AutoCorr As AeqCorrItem() Implements _AeqCorrParams.AutoCorr
        Get
            Return _AutoCorr
        End Get
    End Property
    ''' <summary>
    ''' Index must lie in 0..UBoundAutoCorr. Index 0 is the default item from New unless the array
    ''' has been replaced.
    ''' </summary>
    ReadOnly Property AutoCorrItem(Index As Int32) As AeqCorrItem Implements _AeqCorrParams.AutoCorrItem
        Get
            Return _AutoCorr(Index)
        End Get
    End Property

    ''' <summary>
    ''' There is no Nothing check here. _AutoCorr starts with one item, so this returns 0 until
    ''' AddAutoCorr grows it, and it throws if the public field has been set to Nothing.
    ''' </summary>
    ReadOnly Property UBoundAutoCorr As Int32 Implements _AeqCorrParams.UBoundAutoCorr
        Get
            Return _AutoCorr.Length - 1
        End Get
    End Property

    ''' <summary>
    ''' Not on the COM interface. New entries go after the default item, so the first call leaves
    ''' length 2 with the new item at index 1. The default at index 0 is kept unless the caller
    ''' replaces the public _AutoCorr array.
    ''' </summary>
    Function AddAutoCorr(ByRef AutoCorr As AeqCorrItem) As Int32
        If IsNothing(_AutoCorr) Then
            ReDim _AutoCorr(0)
        Else
            ReDim Preserve _AutoCorr(_AutoCorr.Length)
        End If
        _AutoCorr(_AutoCorr.Length - 1) = AutoCorr
        Return 0
    End Function
End Class

''' <summary>
''' One correction point with Freq, Perc and Bw, all Doubles stored without range checks.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqCorrItem
    Implements _AeqCorrItem
    Private _Freq As Double
    Private _Perc As Double
    Private _Bw As Double
    ''' <summary>
    ''' Sets defaults through the properties rather than the fields; the result is the same because
    ''' the setters only store.
    ''' </summary>
    Public Sub New()
        Freq = 1000
        Perc = 1.0
        Bw = 0.333
    End Sub

    Public Property Freq As Double Implements _AeqCorrItem.Freq
        Get
            Return _Freq
        End Get
        Set(ByVal value As Double)
            _Freq = value
        End Set
    End Property

    Public Property Perc As Double Implements _AeqCorrItem.Perc
        Get
            Return _Perc
        End Get
        Set(ByVal value As Double)
            _Perc = value
        End Set
    End Property

    Public Property Bw As Double Implements _AeqCorrItem.Bw
        Get
            Return _Bw
        End Get
        Set(ByVal value As Double)
            _Bw = value
        End Set
    End Property
End Class

''' <summary>
''' FIR design settings, all plain stored values: 512 taps, 5 for LatencyMs, a MaxFreq of 20000 and
''' five flags.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqFirParams
    Implements _AeqFirParams
    Private _NrTaps As Int32 = 512
    Private _LatencyMs As Double = 5
    Private _AutoLatencyEnable As Boolean = True
    Private _MinimizeLatency As Boolean = True
    Private _MinimizeError As Boolean = True
    ''' <summary>
    ''' MinimumPhase and LinearPhase both default to False, and nothing here stops both from being
    ''' set True at once.
    ''' </summary>
    Private _MinimumPhase As Boolean = False
    Private _LinearPhase As Boolean = False
    Private _MaxFreq As Double = 20000

    Public Property NrTaps As Int32 Implements _AeqFirParams.NrTaps
        Get
            Return _NrTaps
        End Get
        Set(ByVal value As Int32)
            _NrTaps = value
        End Set
    End Property

    Public Property LatencyMs As Double Implements _AeqFirParams.LatencyMs
        Get
            Return _LatencyMs
        End Get
        Set(ByVal value As Double)
            _LatencyMs = value
        End Set
    End Property

    Public Property AutoLatencyEnable As Boolean Implements _AeqFirParams.AutoLatencyEnable
        Get
            Return _AutoLatencyEnable
        End Get
        Set(ByVal value As Boolean)
            _AutoLatencyEnable = value
        End Set
    End Property

    Public Property MinimizeLatency As Boolean Implements _AeqFirParams.MinimizeLatency
        Get
            Return _MinimizeLatency
        End Get
        Set(ByVal value As Boolean)
            _MinimizeLatency = value
        End Set
    End Property

    Public Property MinimizeError As Boolean Implements _AeqFirParams.MinimizeError
        Get
            Return _MinimizeError
        End Get
        Set(ByVal value As Boolean)
            _MinimizeError = value
        End Set
    End Property

    Public Property MinimumPhase As Boolean Implements _AeqFirParams.MinimumPhase
        Get
            Return _MinimumPhase
        End Get
        Set(ByVal value As Boolean)
            _MinimumPhase = value
        End Set
    End Property

    Public Property LinearPhase As Boolean Implements _AeqFirParams.LinearPhase
        Get
            Return _LinearPhase
        End Get
        Set(ByVal value As Boolean)
            _LinearPhase = value
        End Set
    End Property

    Public Property MaxFreq As Double Implements _AeqFirParams.MaxFreq
        Get
            Return _MaxFreq
        End Get
        Set(ByVal value As Double)
            _MaxFreq = value
        End Set
    End Property
End Class

''' <summary>
''' IIR settings made of a sample rate, a filter count and a gain window whose limits are each
''' clamped on one side in their setters.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class AeqIirParams
    Implements _AeqIirParams
    ''' <summary>
    ''' These two fields have no initializers. New sets them to 15 and -15 by writing the fields
    ''' directly, which bypasses the clamping setters but changes nothing, because both values sit
    ''' exactly on the limits.
    ''' </summary>
    Private _MaxFilterGaindB As Double
    Private _MinFilterGaindB As Double
    Private _Fs As Int32 = 48000
    Private _NrFilters As Int32 = 10

    Public Property Fs As Integer Implements _AeqIirParams.Fs
        Get
            Return _Fs
        End Get
        Set(ByVal value As Integer)
            _Fs = value
        End Set
    End Property

    Public Property NrFilters As Integer Implements _AeqIirParams.NrFilters
        Get
            Return _NrFilters
        End Get
        Set(ByVal value As Integer)
            _NrFilters = value
        End Set
    End Property

    Public Sub New()
        Me._MaxFilterGaindB = 15
        Me._MinFilterGaindB = -15
    End Sub

    Public Property MaxFilterGaindB As Double Implements _AeqIirParams.MaxFilterGaindB
        Get
            Return _MaxFilterGaindB
        End Get
        Set(ByVal value As Double)
            _MaxFilterGaindB = value
            ' Only the upper side is clamped: setting 20 stores 15, setting 10 stores 10, and
            ' setting -30 stores -30. Nothing checks that the maximum stays above MinFilterGaindB.
            If _MaxFilterGaindB > 15 Then _MaxFilterGaindB = 15
        End Set
    End Property

    Public Property MinFilterGaindB As Double Implements _AeqIirParams.MinFilterGaindB
        Get
            Return _MinFilterGaindB
        End Get
        Set(ByVal value As Double)
            _MinFilterGaindB = value
            ' Mirror of MaxFilterGaindB: only values below -15 are raised, so -20 becomes -15
            ' while 5 is kept as is.
            If _MinFilterGaindB < -15 Then _MinFilterGaindB = -15
        End Set
    End Property
End Class

''' <summary>
''' One parametric filter with a type constant defaulting to PEQ_TYPE_BELL, frequency 1000, gain 0
''' and Q 0.5.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class PeqParams
    Implements _PeqParams
    ''' <summary>
    ''' Public one-element array with index 0 initialised to 0; nothing in this class reads or
    ''' resizes it.
    ''' </summary>
    Public MagndB(0) As Double
    ''' <summary>
    ''' Starts True and changes only through its own setter; setting Type, Freq, Gain or Q leaves it
    ''' as it is.
    ''' </summary>
    Private _IsChanged As Boolean = True
    Private _Type As Integer = AEQ.PEQ_TYPE_BELL
    Private _Freq As Double = 1000.0
    Private _Gain As Double = 0.0
    Private _Q As Double = 0.5

    Public Property IsChanged As Boolean Implements _PeqParams.IsChanged
        Get
            Return _IsChanged
        End Get
        Set(ByVal value As Boolean)
            _IsChanged = value
        End Set
    End Property

    Public Property Type As Integer Implements _PeqParams.Type
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    Public Property Freq As Double Implements _PeqParams.Freq
        Get
            Return _Freq
        End Get
        Set(ByVal value As Double)
            _Freq = value
        End Set
    End Property

    Public Property Gain As Double Implements _PeqParams.Gain
        Get
            Return _Gain
        End Get
        Set(ByVal value As Double)
            _Gain = value
        End Set
    End Property

    Public Property Q As Double Implements _PeqParams.Q
        Get
            Return _Q
        End Get
        Set(ByVal value As Double)
            _Q = value
        End Set
    End Property
End Class
