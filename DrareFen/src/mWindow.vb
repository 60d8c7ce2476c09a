' Builds symmetric window functions for spectral analysis, picked by an integer code that matches
' eWindowType. WindowGen computes only indices 0 to N \ 2 with a shape-specific formula, then
' mirrors that half onto the rest. The cosine-based shapes take the position as (m + 1) / (N + 1),
' so neither end point is zero. The Kaiser, sinc and sine shapes turn WParam into a beta or an
' exponent, and Tukey uses it as the taper fraction.
Option Strict Off
Option Explicit On

Module mWindow

    ''' <summary>
    ''' Callers pass the numbers shown beside each member, so reordering or inserting members
    ''' changes which shape each value selects.
    ''' </summary>
    Enum eWindowType
        WT_RECT             ' 0
        WT_KAISER           ' 1
        WT_SINC             ' 2
        WT_HANN             ' 3
        WT_HAMMING          ' 4
        WT_BLACKMAN         ' 5
        WT_BLACKMAN_HARRIS  ' 6
        WT_BLACKMAN_NUTTALL ' 7
        WT_NUTTALL          ' 8
        WT_KAISER_BESSEL    ' 9
        WT_SINE             ' 10
        WT_TUKEY            ' 11
    End Enum


    ''' <summary>
    ''' N must be at least 1, because every case writes Win(0).
    ''' </summary>
    Public Function WindowGen(ByVal WType As Integer, ByVal N As Integer, ByVal WParam As Double) As Double()
        Dim a As Double
        Dim i As Double, j As Double
        Dim m As Integer
        Dim Win(N - 1) As Double

        ' i holds the Kaiser beta or the sinc and sine exponent, and it stays 0 for the other
        ' shapes.
        i = 0
        ' j = N + 1 is the common divisor, so for N = 8 the first Hann point is 0.5 - 0.5
        ' cos(2π/9), about 0.117.
        j = N + 1

        Select Case WType
            ' *****************************************************************
            ' * Rectangular (WP1=dummy param)
            ' *****************************************************************
            Case eWindowType.WT_RECT
                ' Only the first half is set here, and the fold at the end fills the rest.
                For m = 0 To N \ 2
                    Win(m) = 1.0#
                Next

                ' *****************************************************************
                ' * Kaiser (WP1=Sidelob Attenuation dB)
                ' * I0[pi a SQRT(1 - ( (2m+1-N)/(N-1) )^2 )] / I0[pi a]
                ' *****************************************************************
            Case eWindowType.WT_KAISER
                ' a first holds WParam and is then reused as the Bessel argument inside the loop.
                a = WParam

                ' Beta comes from the attenuation in dB. For WParam = 80, i = 0.1102 * 71.3, about
                ' 7.857. Below 21 dB beta is 0, a rectangular window.
                If a > 50.0# Then
                    i = 0.1102 * (a - 8.7)
                ElseIf a > 21.0# Then
                    i = 0.5842 * (a - 21) ^ 0.4 + 0.07886 * (a - 21)
                Else
                    i = 0
                End If

                ' (2m + 2 - j) / j is -7/9 for N = 8, m = 0, so the root is sqrt(32/81), about
                ' 0.63; where the root is 1, a equals i and the ratio is 1.
                For m = 0 To N \ 2
                    ' a*SQRT(1-(((2m+2)-N)/N)^2)
                    a = i * Math.Sqrt(1.0# - ((2 * m + 2 - j) / j) ^ 2)
                    Win(m) = Bessel(a) / Bessel(i)
                Next

                ' *****************************************************************
                ' * Sinc Window (WP1=Alpha)
                ' * (SINC(PI*(2n-(N-1))/N))^a
                ' *****************************************************************
            Case eWindowType.WT_SINC
                a = WParam
                If a > 21 Then
                    ' This is the Kaiser beta formula applied to half the parameter; at 21 or
                    ' below the exponent is 0 and every point becomes 1.
                    i = 0.1102 * (a / 2 - 8.7)
                Else
                    i = 0
                End If

                For m = 0 To N \ 2
                    ' The argument is symmetric about the centre: for N = 8, m = 0 gives -7π/9 and
                    ' m = 7 would give +7π/9.
                    Win(m) = Sinc((2 * m + 1 - N) / j * Math.PI)
                    Win(m) = Win(m) ^ i
                Next

                ' *****************************************************************
                ' * Sine Window (WP1 = Sine alpha coefficient)
                ' *****************************************************************
            Case eWindowType.WT_SINE
                a = WParam
                ' For a = 80 the exponent is 0.1102 * 56.3, about 6.20; at 21 or below it is 0 and
                ' the window is flat.
                If a > 25.0# Then
                    i = 0.1102 * (a - 23.7)
                ElseIf a > 21.0# Then
                    i = 0.1102 * (a - 21.7)
                Else
                    i = 0
                End If

                For m = 0 To N \ 2
                    ' (SIN(PI*(n+1)/N))^a
                    Win(m) = Math.Sin((m + 1) * Math.PI / j)
                    Win(m) = Win(m) ^ i
                Next

                ' *****************************************************************
                ' * Hann Window (WP1=dummy param)
                ' * 0.5 - 0.5 * COS(2*PI*(n+1)/N
                ' *****************************************************************
            Case eWindowType.WT_HANN
                For m = 0 To N \ 2
                    Win(m) = 0.5 - 0.5 * Math.Cos((m + 1) * 2.0# * Math.PI / j)
                Next

                ' *****************************************************************
                ' * Hamming Window (WP1=dummy param)
                ' * (25/46) - (1 - (25/46)) * COS(2*PI*N/M)
                ' *****************************************************************
            Case eWindowType.WT_HAMMING
                For m = 0 To N \ 2
                    Win(m) = 0.54 - 0.46 * Math.Cos((m + 1) * 2.0# * Math.PI / j)
                Next

                ' ******************************************************************
                ' * Blackman Window (WP1=dummy param)
                ' * 0.42 - 0.5 * COS(2*PI*(n+1)/M) + 0.08 * COS(4*PI*(n+1)/M)
                ' ******************************************************************
            Case eWindowType.WT_BLACKMAN
                ' For N = 8 the first point is 0.42 - 0.5 * 0.766 + 0.08 * 0.174, about 0.051.
                For m = 0 To N \ 2
                    Win(m) = 0.42 - 0.5 * Math.Cos((m + 1) * 2.0# * Math.PI / j) + _
                                    0.08 * Math.Cos((m + 1) * 4.0# * Math.PI / j)
                Next

                ' **************************************************************************
                ' * Blackman Harris Window (WP1=dummy param)
                ' * 0.35875 - 0.48829 * COS(2*PI*(n+1)/M) + 0.14128 * COS(4*PI*(n+1)/M)
                ' *         - 0.01168 * COS(6*PI*(n+1)/M)
                ' **************************************************************************
            Case eWindowType.WT_BLACKMAN_HARRIS
                ' This shape and the three after it differ only in their coefficients and share
                ' the same (m + 1) / (N + 1) position.
                For m = 0 To N \ 2
                    Win(m) = 0.35875 - 0.48829 * Math.Cos((m + 1) * 2.0# * Math.PI / j) + 0.14128 * Math.Cos((m + 1) * 4.0# * Math.PI / j) - _
                                    0.01168 * Math.Cos((m + 1) * 6.0# * Math.PI / j)
                Next

                ' *******************************************************************************
                ' * Blackman Nuttall Window (WP1=dummy param)
                ' * 0.3635819 - 0.4891775 * COS(2*PI*(n+1)/M) + 0.1365995 COS(4*PI*(n+1)/M)
                ' *           - 0.0106411 COS(6*PI*(n+1)/M)
                ' * http://edoc.mpg.de/programs/twofact/original/node5.html
                ' *******************************************************************************
            Case eWindowType.WT_BLACKMAN_NUTTALL
                For m = 0 To N \ 2
                    Win(m) = 0.3635819 - 0.4891775 * Math.Cos((m + 1) * 2.0# * Math.PI / j) + 0.1365995 * Math.Cos((m + 1) * 4.0# * Math.PI / j) - _
                                0.0106411 * Math.Cos((m + 1) * 6.0# * Math.PI / j)
                Next

                ' *******************************************************************************
                ' * Nuttall Window (WP1=dummy param)
                ' * 0.3557680 - 0.4873960 * COS(2*PI*(n+1)/M) + 0.1442320 COS(4*PI*(n+1)/M)
                ' *           - 0.0126040 COS(6*PI*(n+1)/M)
                ' * http://edoc.mpg.de/programs/twofact/original/node5.html
                ' *******************************************************************************
            Case eWindowType.WT_NUTTALL
                For m = 0 To N \ 2
                    Win(m) = 0.3557680 - 0.4873960 * Math.Cos((m + 1) * 2.0# * Math.PI / j) + 0.1442320 * Math.Cos((m + 1) * 4.0# * Math.PI / j) - _
                                0.0126040 * Math.Cos((m + 1) * 6.0# * Math.PI / j)
                Next

                ' ******************************************************************
                ' * Kaiser-Bessel Window (WP1=dummy param)
                ' * 0.402 - 0.498 * COS(2*PI*(n+1)/M) + 0.098 * COS(4*PI*(n+1)/M) +
                ' * 0.001 * COS(6*PI*(n+1)/M)
                ' * http://edoc.mpg.de/programs/twofact/original/node5.html
                ' ******************************************************************
            Case eWindowType.WT_KAISER_BESSEL
                ' Unlike the three before it, this shape adds the 6π term.
                For m = 0 To N \ 2
                    Win(m) = 0.402 - 0.498 * Math.Cos((m + 1) * 2.0# * Math.PI / j) + 0.098 * Math.Cos((m + 1) * 4.0# * Math.PI / j) + _
                                0.001 * Math.Cos((m + 1) * 6.0# * Math.PI / j)
                Next

                ' *****************************************************************
                ' * Tukey Window (WP1=Fraction)
                ' * 0.5 * (1 + COS(2*PI()*(n/(atr_fraction*(N-1)) - 0.5)))
                ' *****************************************************************
            Case eWindowType.WT_TUKEY
                a = WParam

                For m = 0 To N \ 2
                    ' For a = 0.5, N = 8 the threshold is 1.75, so m = 0 gives 0, m = 1 about 0.61
                    ' and later points 1. With a = 0 the test never holds, so the division is
                    ' never reached.
                    If m < a * (N - 1) / 2.0# Then
                        Win(m) = 0.5 * (1.0# + Math.Cos(Math.PI * ((2 * m / (a * (N - 1))) - 1)))
                    Else
                        Win(m) = 1.0#
                    End If
                Next

            Case Else
                ' A code outside the enumeration returns Nothing instead of an array.
                Return Nothing
        End Select

        ' Folding
        For m = 0 To N \ 2 - 1
            ' For N = 8, indices 0 to 3 fill 7 to 4, which overwrites the value computed at index
            ' 4; for N = 7, indices 0 to 2 fill 6 to 4 and index 3 stays as the centre.
            Win(N - m - 1) = Win(m)
        Next m

        Return Win
    End Function

End Module
