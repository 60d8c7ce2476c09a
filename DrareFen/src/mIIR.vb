' Computes second-order low-pass and high-pass coefficients from frequency, Q and sample rate, and
' runs blocks of samples through them in direct form II. FilterGenDFII fills a biQuadDFII's
' coefficients. FilterDFII reads them and carries s1 and s2 forward in the same structure, so
' consecutive calls continue one signal without a break.
Option Explicit On

Module mIIR

    Public Const IIR_TYPE_HIGHPASS_Q As Integer = 0
    Public Const IIR_TYPE_LOWPASS_Q As Integer = 1

    ''' <summary>
    ''' a0 is not stored because the coefficients are normalized so that it equals 1; s1 and s2 hold
    ''' the last two intermediate values of the recursion.
    ''' </summary>
    Public Structure biQuadDFII

        Dim b0 As Double
        Dim b1 As Double
        Dim b2 As Double
        Dim a1 As Double
        Dim a2 As Double
        Dim s1 As Double
        Dim s2 As Double

    End Structure

    Public Function FilterDFII(ByVal x() As Double, ByVal xOffset As Integer, ByVal y() As Double, ByVal yOffset As Integer, ByRef filter As biQuadDFII, ByVal len As Integer) As Integer

        Dim i As Integer
        Dim xd As Double, yd As Double
        Dim b0 As Double, b1 As Double, b2 As Double
        Dim a1 As Double, a2 As Double
        Dim s1 As Double, s2 As Double

        b0 = filter.b0
        b1 = filter.b1
        b2 = filter.b2
        a1 = filter.a1
        a2 = filter.a2
        s1 = filter.s1
        s2 = filter.s2

        For i = 0 To len - 1

            ' xd applies only the feedback terms, and yd is then built from xd and the two earlier
            ' xd values, so two state values per filter suffice.
            xd = x(i + xOffset) - a1 * s1 - a2 * s2
            yd = b0 * xd + b1 * s1 + b2 * s2

            'Shift the state
            s2 = s1
            s1 = xd

            'Store result
            y(i + yOffset) = yd

        Next i

        ' Writing the state back through ByRef is what lets the next block resume where this one
        ' stopped; the function always returns 0.
        filter.s1 = s1
        filter.s2 = s2

        FilterDFII = 0

    End Function

    ''' <summary>
    ''' Only coefficients are set and s1, s2 are left as they were, so regenerating a filter
    ''' mid-stream keeps its history.
    ''' </summary>
    Public Function FilterGenDFII(ByRef filter As mIIR.biQuadDFII, ByVal fType As Integer, ByVal Freq As Double, ByVal Q As Double, ByVal dBGain As Double, ByVal Fs As Double) As Integer

        Select Case fType

            Case IIR_TYPE_LOWPASS_Q

                Dim w0 As Double, cosw0 As Double, sinw0 As Double, alpha As Double
                Dim b0 As Double, b1 As Double, b2 As Double
                Dim a0 As Double, a1 As Double, a2 As Double
                Dim ia0 As Double

                ' Example with Freq = Fs/4 and Q = 0.7071: w0 = pi/2, cos 0, sin 1, alpha 0.7071,
                ' a1 0, a2 0.1716, b0 0.2929, b1 0.5858, b2 0.2929. At DC, (b0+b1+b2)/(1+a1+a2) =
                ' 1.1716/1.1716 = 1.
                w0 = 2 * Math.PI * Freq / Fs
                cosw0 = Math.Cos(w0)
                sinw0 = Math.Sin(w0)
                alpha = sinw0 / (2 * Q)

                'coef A:
                a0 = 1 + alpha
                ia0 = 1 / a0
                a1 = -2 * cosw0 * ia0
                a2 = (1 - alpha) * ia0

                'coef B:
                b0 = 0.5 * (1 - cosw0) * ia0
                b1 = 2 * b0
                b2 = b0

                'Prepare for filtering
                filter.a1 = a1
                filter.a2 = a2
                filter.b0 = b0
                filter.b1 = b1
                filter.b2 = b2

            Case IIR_TYPE_HIGHPASS_Q

                Dim w0 As Double, cosw0 As Double, sinw0 As Double, alpha As Double
                Dim b0 As Double, b1 As Double, b2 As Double
                Dim a0 As Double, a1 As Double, a2 As Double
                Dim ia0 As Double

                w0 = 2 * Math.PI * Freq / Fs
                cosw0 = Math.Cos(w0)
                sinw0 = Math.Sin(w0)
                alpha = sinw0 / (2 * Q)

                'coef A:
                a0 = 1 + alpha
                ia0 = 1 / a0
                a1 = -2 * cosw0 * ia0
                a2 = (1 - alpha) * ia0

                'coef B:
                b0 = 0.5 * (1 + cosw0) * ia0
                ' Negating b1 makes the gain at half the sample rate, (b0-b1+b2)/(1-a1+a2), equal
                ' 1 in place of the gain at DC.
                b1 = -2 * b0
                b2 = b0

                'Prepare for filtering
                filter.a1 = a1
                filter.a2 = a2
                filter.b0 = b0
                filter.b1 = b1
                filter.b2 = b2

            ' Any fType other than the two constants gives b0 = 1 and all other coefficients 0, so
            ' FilterDFII copies x to y unchanged.
            Case Else

                'All-pass
                filter.b0 = 1
                filter.b1 = 0
                filter.b2 = 0
                filter.a1 = 0
                filter.a2 = 0

        End Select

        FilterGenDFII = 0

    End Function

End Module
