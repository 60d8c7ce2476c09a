''' <summary>
''' Dispatch-only, so COM clients bind late through IDispatch by member name.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _Plot
    ''' <summary>
    ''' Results are screen points held as Int32 pairs. Y is ByRef, which lets the method replace
    ''' the caller's array reference.
    ''' </summary>
    Function ComputeTrackPlotXY(FsInvMs As Single, xScale As Single, xStartMs As Single, xOffsetMs As Single, xWidth As Int32, ByRef Y() As Single, yScale As Single, yCenter As Single, yOffset As Single) As POINT_TYPE()
    Function ComputePlotXY(PlotType As Int32, ScaleMode As Int32, ByRef X() As Double, xScale As Double, xStartMs As Double, xOffsetMs As Double, xWidth As Int32, ByRef Y() As Double, yScale As Double, yCenter As Double, yOffset As Double) As POINT_TYPE()

    ''' <summary>
    ''' Size 8 fixes the layout at two 32-bit integers, the same shape as a Win32 POINT.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size:=8)>
    Structure POINT_TYPE
        Dim X As Int32
        Dim Y As Int32
    End Structure
End Interface

Namespace libsDEC

    Friend Enum TBPMDetectionMethod
        dmPeaks
        dmAutoCorrelation
    End Enum

    Friend Enum TFFTGraphHorizontalScale
        gsLogarithmic
        gsLinear
    End Enum

    ''' <summary>
    ''' Both members are fixed minimum dimensions kept as constants, not a set of choices.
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
    ''' Numbering starts at 1, so a zero value matches no window.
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


    ''' <summary>
    ''' The string fields step by 4 bytes in declared order. A new field must start at offset 28 or
    ''' later, or it will overlap Genre.
    ''' </summary>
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
    ''' There is no layout attribute, so the default sequential layout applies, unlike TID3Info.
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
    ''' Bitmap and BitStream are references, so copying the structure shares them. Disposing them
    ''' through one copy affects every copy.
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
    ''' The values are distinct bits (1, 2, 4 and 8).
    ''' </summary>
    Friend Enum TSeekMethod
        smFromBeginning = 1
        smFromEnd = 2
        smFromCurrentForward = 4
        smFromCurrentBackward = 8
    End Enum

    ''' <summary>
    ''' sfUnknown is 0, the default for a new value. sfAutodetect sits at 1000, well outside the run
    ''' of format codes.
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
        sfAutodetect = 1000
    End Enum

    ''' <summary>
    ''' Four unsigned 32-bit fields at 4-byte steps make 16 bytes in all.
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
    ''' Length starts at 16 and Description at 44, which leaves 28 bytes for Length. Changing
    ''' TStreamTime means moving Description.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Friend Structure TStreamInfo
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public SamplingRate As Int32
        <System.Runtime.InteropServices.FieldOffset(4)> _
        Public ChannelNumber As Int32
        ''' <summary>
        ''' VBR at offset 8 is given 4 bytes before Bitrate begins at 12.
        ''' </summary>
        <System.Runtime.InteropServices.FieldOffset(8)> _
        Public VBR As Boolean
        <System.Runtime.InteropServices.FieldOffset(12)> _
        Public Bitrate As Int32
        <System.Runtime.InteropServices.FieldOffset(16)> _
        Public Length As TStreamTime
        <System.Runtime.InteropServices.FieldOffset(44)> _
        Public Description As String

    End Structure

    Friend Enum TSettingID
        sidWaveBufferSize = 1
        sidAccurateLength = 2
        sidAccurateSeek = 3
        sidSamplerate = 4
        sidChannelNumber = 5
        sidBitPerSample = 6
        sidBigEndian = 7
    End Enum

    Friend Delegate Function TCallbackFunc(ByVal objptr As UInt32, ByVal user_data As Int32, ByVal msg As TCallbackMessage, ByVal param1 As UInt32, ByVal param2 As UInt32) As Int32

End Namespace
