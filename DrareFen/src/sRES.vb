''' <summary>
''' Converts a block of Single samples from one sample rate to another through a native resampling
''' library. Resample opens a native handle fixed to the rate ratio, processes the whole input in
''' one call, closes the handle and returns the output buffer. The class keeps no state, so each
''' call is independent.
''' </summary>
Public Class sRES

    <System.Runtime.InteropServices.DllImport("sRESv1.dll", EntryPoint:="resample_open", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)>
    Private Shared Function resample_open(ByVal HighQuality As Integer, ByVal MinFactor As Double, ByVal MaxFactor As Double) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("sRESv1.dll", EntryPoint:="resample_close", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)>
    Private Shared Sub resample_close(ByVal Handle As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("sRESv1.dll", EntryPoint:="resample_process", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)>
    Private Shared Function resample_process(ByVal Handle As IntPtr, ByVal Factor As Double, ByVal InpBuf() As Single, ByVal InpBufLen As Integer, ByVal LastFlag As Integer, ByRef InpBufUsed As Integer, ByVal OutBuf() As Single, ByVal OutBufLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a new array sized from the rate ratio, or the input array itself when the rates
    ''' match.
    ''' </summary>
    Public Shared Function Resample(InpBuf() As Single, fromSampleRate As Integer, toSampleRate As Integer) As Single()
        If (fromSampleRate = toSampleRate) Then
            ' This is the same array object, not a copy, and when the rates match even Nothing is
            ' returned as is; otherwise InpBuf.Length requires a non-null array.
            Return (InpBuf)
        End If
        ' The / operator divides as floating point even for Integer operands, so the ratio keeps
        ' its fraction.
        Dim Factor As Double = toSampleRate / fromSampleRate
        Dim Handle As IntPtr
        Dim InpBufLen As Integer = InpBuf.Length
        Dim InpBufUsed As Integer
        Dim OutBuf() As Single
        ' Output length is Floor((n - 1) * Factor); for 1000 samples going from 44100 to 48000
        ' this gives Floor(999 * 1.0884), which is 1087.
        Dim OutBufLen As Integer = CInt(Math.Floor((InpBufLen - 1) * Factor))
        ReDim OutBuf(OutBufLen - 1)
        ' Minimum and maximum factor are both set to the fixed ratio, and the same Factor is
        ' passed to the process call.
        Handle = resample_open(1, Factor, Factor)
        ' The whole input goes in a single call with LastFlag set to 1, and OutBuf is returned at
        ' its preallocated length of OutBufLen.
        resample_process(Handle, Factor, InpBuf, InpBufLen, 1, InpBufUsed, OutBuf, OutBufLen)
        resample_close(Handle)
        Return (OutBuf)
    End Function

End Class
