' Passes plot data through to two pixel-mapping routines in mDSP and returns their results to
' callers of the _Plot interface. Each method makes scratch x and y pixel buffers sized from the
' plot width and passes them, the samples and the scaling to mDSP. It then copies the first N
' returned pairs into POINT_TYPE records. A count of zero or less comes back as a single point at
' (-1, -1) instead of an empty array.
Option Strict On
''' <summary>
''' With ClassInterfaceType.None, COM clients get no generated class interface and reach these
''' methods only through _Plot.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Plot
    Implements _Plot

    ''' <summary>
    ''' Y must not be Nothing, because Y.Length is read and passed along as the sample count.
    ''' </summary>
    Public Function ComputeTrackPlotXY( _
    ByVal FsInvMs As Single, _
    ByVal xScale As Single, _
    ByVal xStartMs As Single, _
    ByVal xOffsetMs As Single, _
    ByVal xWidth As Integer, _
    ByRef Y() As Single, _
    ByVal yScale As Single, _
    ByVal yCenter As Single, _
    ByVal yOffset As Single) As _Plot.POINT_TYPE() Implements _Plot.ComputeTrackPlotXY
        Dim N As Integer
        Dim Points() As _Plot.POINT_TYPE

        ' Define memory for the plot pixels
        Dim xPx(2 * (xWidth + 4) - 1) As Integer
        ' Both buffers hold 2 * (xWidth + 4) entries, 1288 for a 640-pixel plot, and only the
        ' first N are read back.
        Dim yPx(2 * (xWidth + 4) - 1) As Integer

        ' Get the pixels
        N = DrareFen.mDSP.ComputeTrackPlotXY(FsInvMs, xScale, xStartMs, xOffsetMs, xWidth, Y, Y.Length, yScale, yCenter, yOffset, xPx, yPx)

        ' Convert to the output
        If N > 0 Then
            ReDim Points(N - 1)
            For i As Integer = 0 To N - 1
                Points(i).X = xPx(i)
                Points(i).Y = yPx(i)
            Next
        Else
            ' Callers can test for X = -1 to detect an empty result, since the array always has at
            ' least one element.
            ReDim Points(0)
            Points(0).X = -1
            Points(0).Y = -1
        End If

        Return Points
    End Function

    Public Function ComputePlotXY( _
        ByVal PlotType As Integer, _
        ByVal ScaleMode As Integer, _
        ByRef X() As Double, _
        ByVal xScale As Double, _
        ByVal xStartMs As Double, _
        ByVal xOffsetMs As Double, _
        ByVal xWidth As Integer, _
        ByRef Y() As Double, _
        ByVal yScale As Double, _
        ByVal yCenter As Double, _
        ByVal yOffset As Double) As _Plot.POINT_TYPE() Implements _Plot.ComputePlotXY

        Dim N As Integer
        Dim Points() As _Plot.POINT_TYPE

        ' Define memory for the plot pixels
        Dim xPx(2 * (xWidth + 4) - 1) As Integer
        ' Sized the same way as in ComputeTrackPlotXY.
        Dim yPx(2 * (xWidth + 4) - 1) As Integer

        ' Get the pixels
        N = DrareFen.mDSP.ComputePlotXY(PlotType, ScaleMode, X, xScale, xStartMs, xOffsetMs, xWidth, Y, Y.Length, yScale, yCenter, yOffset, xPx, yPx)

        ' Convert to the output
        If N > 0 Then
            ReDim Points(N - 1)
            For i As Integer = 0 To N - 1
                Points(i).X = xPx(i)
                Points(i).Y = yPx(i)
            Next
        Else
            ReDim Points(0)
            Points(0).X = -1
            Points(0).Y = -1
        End If

        Return Points
    End Function
End Class
