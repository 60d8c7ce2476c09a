' Provides numeric helpers: array resizing that skips work when the length already matches, a
' truncated series for the zero-order modified Bessel function, an unnormalized sinc,
' peak-magnitude search, and bell-filter math. ComputeBellCoef passes Q through InterpolateBellQ
' before building coefficients. ComputeBellMagn evaluates the dB response of such coefficients at
' one frequency.
Option Explicit On

Module mUtils

    Public Sub dReDim(ByRef dArray() As Double, ByVal Len As Integer)

        ' ReDim without Preserve yields a zeroed array only when the length changes. An array
        ' already of length Len keeps its old contents, and Len 0 produces an empty array.
        If dArray.Length <> Len Then ReDim dArray(Len - 1)

    End Sub

    Public Sub iReDim(ByRef iArray() As Integer, ByVal Len As Integer)

        If iArray.Length <> Len Then ReDim iArray(Len - 1)

    End Sub

    Public Function Bessel(ByVal x As Double) As Double

        Dim j As Integer, k As Integer, s As Integer
        Dim num As Double
        Dim sum As Double

        sum = 0
        For j = 1 To 9

            ' The loop adds ((x/2)^j / j!)^2 for j = 1 to 9 onto 1. For example, x = 2 gives 1 + 1
            ' + 0.25 + 0.0278 + 0.0017 ≈ 2.28. The largest factorial, 9! = 362880, fits in the
            ' Integer k.
            num = (x / 2) ^ j
            k = 1
            For s = 1 To j

                k *= s

            Next s

            sum += (num / k) ^ 2

        Next j

        Bessel = 1 + sum

    End Function

    Public Function Sinc(ByVal x As Double) As Double

        ' The argument is in radians with no factor of pi, and |x| below 1e-5 returns the limit 1
        ' so that x = 0 avoids 0/0.
        If x > -0.00001 And x < 0.00001 Then Sinc = 1 : Exit Function
        Sinc = Math.Sin(x) / x

    End Function

    Public Function MaxAbs(ByVal x() As Double) As Double

        Dim i As Integer
        Dim MaxVal As Double
        Dim MinVal As Double

        MaxVal = 0
        MinVal = 0
        ' MaxVal holds the largest magnitude so far and MinVal its negation. For [1, -3, 2]: 1
        ' sets 1/-1, -3 sets 3/-3, and 2 changes nothing, giving 3. Empty or all-zero input gives
        ' 0.
        For i = 0 To x.Length - 1

            If x(i) > MaxVal Then
                MaxVal = x(i)
                MinVal = -x(i)
            ElseIf x(i) < MinVal Then
                MaxVal = -x(i)
                MinVal = x(i)
            End If

        Next i

        MaxAbs = MaxVal

    End Function

    Public Function MaxAbsIdx(ByVal x() As Double) As Integer

        Dim i As Integer
        Dim MaxVal As Double
        Dim MinVal As Double
        Dim Idx As Integer

        MaxVal = 0
        MinVal = 0
        Idx = 0
        For i = 0 To x.Length - 1

            ' Strict comparisons keep the first of equal magnitudes, so [3, -3] gives 0; empty or
            ' all-zero input also gives index 0.
            If x(i) > MaxVal Then
                MaxVal = x(i)
                MinVal = -x(i)
                Idx = i
            ElseIf x(i) < MinVal Then
                MaxVal = -x(i)
                MinVal = x(i)
                Idx = i
            End If

        Next i

        MaxAbsIdx = Idx

    End Function

    Public Structure IirFilter

        Dim a1 As Double
        Dim a2 As Double
        Dim b0 As Double
        Dim b1 As Double
        Dim b2 As Double

    End Structure

    Public Function ComputeBellCoef(ByVal Fc As Double, ByVal Gain As Double, ByVal Q As Double) As IirFilter

        Dim coef As IirFilter

        Dim k As Double
        Dim kfc As Double
        Dim tan As Double
        Dim tan2 As Double
        Dim v0 As Double
        Dim v02 As Double
        Dim iQ As Double
        Dim vQ As Double
        Dim InvDenom As Boolean
        Dim aDenom As Double
        Dim Inv_1aDenom As Double

        ' The same constant appears in ComputeBellMagn and must stay identical there for that
        ' function to report the response of these coefficients.
        k = 0.000065449846949787379
        kfc = k * Fc
        tan = Math.Tan(kfc)
        tan2 = tan * tan

        InvDenom = False
        v0 = Gain
        ' A negative gain uses its magnitude and swaps which side carries v02, so a cut mirrors a
        ' boost of equal size. Gain 6 gives v02 = 10^0.3 ≈ 1.995. Gain 0 gives v02 = 1, which
        ' makes b equal to a and the response flat.
        If v0 < 0 Then v0 *= -1 : InvDenom = True

        iQ = 1 / InterpolateBellQ(Q, Gain)
        aDenom = 1 + tan2

        vQ = tan * iQ
        v02 = Math.Pow(10, (v0 * 0.05))
        If InvDenom Then

            Inv_1aDenom = 1 / (aDenom + vQ * v02)

            coef.a1 = 2 * (aDenom - 2) * Inv_1aDenom
            coef.a2 = (aDenom - vQ * v02) * Inv_1aDenom

            coef.b0 = (aDenom + vQ) * Inv_1aDenom
            coef.b1 = (2 * (aDenom - 2)) * Inv_1aDenom
            coef.b2 = (aDenom - vQ) * Inv_1aDenom

        Else

            Inv_1aDenom = 1 / (aDenom + vQ)

            coef.a1 = 2 * (aDenom - 2) * Inv_1aDenom
            coef.a2 = (aDenom - vQ) * Inv_1aDenom

            coef.b0 = (aDenom + vQ * v02) * Inv_1aDenom
            coef.b1 = (2 * (aDenom - 2)) * Inv_1aDenom
            coef.b2 = (aDenom - vQ * v02) * Inv_1aDenom

        End If

        ComputeBellCoef = coef

    End Function

    Public Function ComputeBellMagn(ByVal Freq As Double, ByRef Coef As IirFilter) As Double

        Dim k As Double
        Dim a1 As Double, a2 As Double
        Dim b0 As Double, b1 As Double, b2 As Double
        Dim N2 As Double, D2 As Double
        Dim SinkN2 As Double
        Dim Magn As Double

        k = 0.000065449846949787379

        a1 = Coef.a1
        a2 = Coef.a2
        b0 = Coef.b0
        b1 = Coef.b1
        b2 = Coef.b2

        ' Numerator and denominator both carry a factor of 1/4 from halving before squaring, and
        ' it cancels in the dB difference. At Freq 0 the result is 20·log10((b0+b1+b2)/(1+a1+a2)),
        ' which is 0 dB for ComputeBellCoef output because both sums equal 4·tan²·Inv_1aDenom.
        N2 = (b0 + b1 + b2) * 0.5
        N2 *= N2
        D2 = (1 + a1 + a2) * 0.5
        D2 *= D2

        SinkN2 = Math.Sin(k * Freq)
        SinkN2 *= SinkN2

        Magn = 10 * Math.Log10(N2 - SinkN2 * (4 * b0 * b2 * (1 - SinkN2) + b1 * (b0 + b2)))
        Magn -= 10 * Math.Log10(D2 - SinkN2 * (4 * a2 * (1 - SinkN2) + a1 * (1 + a2)))

        ComputeBellMagn = Magn

    End Function

    Public Function InterpolateBellQ(ByVal Q As Double, ByVal Gain As Double) As Double

        Dim Qf As Double, GaindB As Double
        Dim x As Double, poly As Double

        GaindB = Gain
        If GaindB < 0 Then GaindB *= -1
        ' The polynomial in |Gain| is built in nested form on nodes 3, 6, 9 and 12. At |Gain| 6
        ' every later term is zero, so poly = 1.9799 − 0.19327634·3 ≈ 1.4001.
        x = GaindB - 3

        poly = 1.9799 - 0.19327634 * x
        x *= (GaindB - 6)
        poly += 0.01610636 * x
        x *= (GaindB - 9)
        poly -= 0.00052378412 * x
        x *= (GaindB - 12)
        poly -= 0.000032736507 * x
        ' The multiplier is capped at its value at |Gain| 3. At Gain 0 the polynomial reaches
        ' about 2.87, so Qf becomes 1.9799·Q.
        If poly > 1.9799 Then
            Qf = Q * 1.9799
        Else
            Qf = Q * poly
        End If

        InterpolateBellQ = Qf

    End Function

End Module
