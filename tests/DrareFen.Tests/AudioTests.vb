Imports Xunit

' Every test that opens the sound device is in this class, so no two stream at once. The device
' stand-in wires each output back to its input, so what is analysed is what the generator plays.
Public Class AudioTests

    ' The input thread hands each block's PSD to Parallel.For, which waits for a pool thread; the
    ' test host alone can hold the few a small machine starts with, and blocks would then stall.
    Shared Sub New()
        Threading.ThreadPool.SetMinThreads(16, 16)
    End Sub

    ' The default devices at 48000 Hz, with the generator set to a full-scale sine.
    Private Shared Function Open(ByVal FrameSize As Integer, ByVal Freq As Double) As Audio
        Dim Snd As New Audio
        Assert.Equal(0, Snd.Init(Seed.Value))
        Dim Drv As Integer = Snd.DefaultAudioDriverId
        Assert.Equal(0, Snd.SetAudioSettings(Snd.DefaultInputDeviceId(Drv), 0, Snd.DefaultOutputDeviceId(Drv), 0, 48000, FrameSize))
        Snd.Generator.Type = Generator.GEN_TYPE_SINE
        Snd.Generator.SineGenInit(Freq)
        Snd.Generator.LeveldB = 0
        Return Snd
    End Function

    ' Starts the stream and returns after Count blocks. OnBlock sees each block (numbered from 1)
    ' inside DataAvailable, as a host does.
    Private Shared Sub Stream(ByVal Snd As Audio, ByVal Count As Integer, ByVal OnBlock As Action(Of Integer, _Audio))
        Dim n As Integer = 0
        Dim Failure As Exception = Nothing
        Dim Done As New Threading.ManualResetEventSlim(False)
        AddHandler Snd.DataAvailable,
            Sub()
                n += 1
                Try
                    OnBlock(n, Snd)
                Catch ex As Exception
                    Failure = If(Failure, ex)
                End Try
                If n = Count Then Done.Set()
            End Sub
        Assert.Equal(0, Snd.StartStream())
        Assert.True(Done.Wait(Count * 40 + 5000), "too few blocks")
        If Failure IsNot Nothing Then Throw Failure
    End Sub

    Private Shared Function Loudest(ByVal X() As Double) As Integer
        Return Array.IndexOf(X, X.Max())
    End Function

    <Fact>
    Public Sub InitRefusesAWrongSeedAndCloseEndsTheSession()
        Dim Snd As New Audio
        Assert.Equal(1, Snd.Init(Seed.Value + 1))
        Assert.Equal(0, Snd.Close())
        Assert.Equal(0, Snd.Init(Seed.Value))
        Assert.NotEmpty(Snd.AudioDrivers)
        Assert.Equal(0, Snd.Init(Seed.Value))
        Assert.Equal(0, Snd.Close())
        Assert.Equal(0, Snd.Close())
    End Sub

    <Fact>
    Public Sub DriversDevicesAndChannelsOfTheDevice()
        Dim Snd As New Audio
        Snd.Init(Seed.Value)
        Try
            Dim Drivers() As String = Snd.AudioDrivers
            Dim Drv As Integer = Snd.DefaultAudioDriverId
            Assert.Equal("JACK Audio Connection Kit", Drivers(Drv))
            Dim Inp As Integer = Snd.DefaultInputDeviceId(Drv), Out As Integer = Snd.DefaultOutputDeviceId(Drv)
            Assert.Equal(Snd.DeviceId(Drv, 0), Inp)
            Assert.Equal(-1, Snd.DeviceId(Drv, Snd.NrAudioDevices(Drv)))
            Assert.Equal({2, 2}, {Snd.NrInputChannels(Inp), Snd.NrOutputChannels(Out)})
            Assert.Equal({"Left", "Right", ""}, {Snd.ChannelName(Inp, 0, 0), Snd.ChannelName(Out, 1, 1), Snd.ChannelName(Inp, 0, 2)})
            Assert.Equal(1, Snd.IsDeviceAvailable(Drivers(Drv), Snd.DeviceName(Inp), 2, 0))
            Assert.Equal(0, Snd.IsDeviceAvailable(Drivers(Drv), Snd.DeviceName(Inp), 3, 0))
            Assert.Equal(0, Snd.IsDeviceAvailable("no such driver", Snd.DeviceName(Inp), 2, 0))
            Assert.Equal(1, Snd.IsFormatSupported(Inp, Out, 48000))
            Assert.Equal(0, Snd.IsFormatSupported(Inp, Out, 44100))
            Assert.NotEqual(0, Snd.ShowAsioControlPanel(Inp))
        Finally
            Snd.Close()
        End Try
    End Sub

    ' Blocks of 256 frames: the generator ring (4096) is longer than the input ring (10 blocks),
    ' and the played sine must run on across every block and every turn of both rings. The first
    ' 12 blocks hold the device's latency and the generator's fade-in.
    <Fact>
    Public Sub StreamPlaysTheGeneratorWithoutAGapAndStopsTwice()
        Dim Snd As Audio = Open(256, 1000)
        Dim Played As New List(Of Single)
        Try
            Stream(Snd, 60, Sub(n, H) If n > 12 Then Played.AddRange(H.GetInpSamples(0)))
            Assert.Equal(0, Snd.Underrun)
            Assert.Equal(0, Snd.StopStream())
            Dim Heard As Integer = Played.Count
            Assert.Equal(0, Snd.StopStream())
            Threading.Thread.Sleep(100)
            Assert.Equal(Heard, Played.Count)
        Finally
            Assert.Equal(0, Snd.Close())
        End Try
        ' A sine obeys x(n+1) + x(n-1) = 2 cos(w) x(n); a skipped or repeated block breaks it.
        Dim C As Double = 2 * Math.Cos(2 * Math.PI * 1000 / 48000)
        For i As Integer = 1 To Played.Count - 2
            Assert.InRange(Played(i + 1) + Played(i - 1) - C * Played(i), -0.0001, 0.0001)
        Next
        Assert.True(Played.Count >= 47 * 256)
    End Sub

    ' Each input channel reads what its cable carries: with channel 2's pulled it hears silence.
    <Fact>
    Public Sub EachInputChannelIsWhatItsCableCarries()
        Dim Snd As Audio = Open(1024, 1000)
        Dim Peak() As Single = Nothing
        Try
            Stream(Snd, 16, Sub(n, H)
                                If n = 2 Then Process.Start("jack_disconnect", "loopback:capture_2 PortAudio:in_1").WaitForExit()
                                If n > 8 Then Peak = {H.GetInpSamples(0).Max(), H.GetInpSamples(1).Max(Function(x) Math.Abs(x))}
                            End Sub)
        Finally
            Snd.Close()
        End Try
        Assert.InRange(Peak(0), 0.99F, 1.0F)
        Assert.Equal(0.0F, Peak(1))
    End Sub

    <Fact>
    Public Sub SpectrumOfASinePeaksAtItsFrequency()
        Dim Snd As Audio = Open(1024, 1000)
        Snd.fftLen = 4096
        Dim dB() As Double = Nothing, Freq() As Double = Nothing
        Try
            Stream(Snd, 12, Sub(n, H)
                                dB = H.GetSpectrumdB(0).ToArray()
                                Freq = H.GetSpectrumFreq(0).ToArray()
                            End Sub)
        Finally
            Snd.Close()
        End Try
        Assert.Equal(2049, dB.Length)
        Assert.InRange(Freq(Loudest(dB)), 1000 - 48000 / 4096, 1000 + 48000 / 4096)
        Assert.InRange(dB(Loudest(dB)), -1.5, 0.01)
    End Sub

    ' 1150 Hz lies in the 1/3-octave band centred on 1260 Hz (18) and the 1/12-octave one on
    ' 1122 Hz (70); a plot with no banding keeps one value.
    <Fact>
    Public Sub TheBandHoldingASineIsTheLoudest()
        Dim Snd As Audio = Open(1024, 1150)
        Snd.SetPsdBanding(0, 1)
        Snd.SetPsdBanding(2, 3)
        Dim Third() As Double = Nothing, Twelfth() As Double = Nothing, None() As Double = Nothing
        Try
            Stream(Snd, 24, Sub(n, H)
                                Third = H.GetRtadB(0, 0) : Twelfth = H.GetRtadB(0, 2) : None = H.GetRtadB(0, 1)
                            End Sub)
        Finally
            Snd.Close()
        End Try
        Assert.Equal({31, 121, 1}, {Third.Length, Twelfth.Length, None.Length})
        Assert.Equal(18, Loudest(Third))
        Assert.Equal(70, Loudest(Twelfth))
        Assert.InRange(Third(18), -0.2, 0.2)
    End Sub

    <Fact>
    Public Sub GeneratorPlaysTheChosenTypeAtItsLevelAndMutes()
        Dim Gen As Generator = New Audio().Generator
        Gen.Type = Generator.GEN_TYPE_DUALTONE
        Gen.DualToneGenInit(500, 4000, -6, -12)
        Gen.LeveldB = -6
        Gen.State = Generator.GEN_STATE_RUNNING
        Dim X(47999) As Double
        Gen.GetSamples(X, 0, 2400)
        Gen.GetSamples(X, 0, 48000)
        Assert.InRange(Amplitude(X, 500), 0.245, 0.257)
        Assert.InRange(Amplitude(X, 4000), 0.123, 0.129)
        ' A change while running fades out and in within a block shorter than the ramps.
        Dim B(255) As Double
        Gen.DualToneGenInit(1000, 4000, -6, -12)
        Gen.GetSamples(B, 0, 256)
        Assert.Equal(0.0, B(127))
        Gen.GetSamples(X, 0, 48000)
        Assert.InRange(Amplitude(X, 1000), 0.245, 0.257)
        Gen.Mute = True
        Gen.GetSamples(X, 0, 48000)
        Assert.Equal(0.0, X.Skip(1000).Max(Function(v) Math.Abs(v)))
    End Sub

    ' Amplitude of the component at F in one second of samples.
    Private Shared Function Amplitude(ByVal X() As Double, ByVal F As Double) As Double
        Dim Re As Double = 0, Im As Double = 0
        For n As Integer = 0 To X.Length - 1
            Re += X(n) * Math.Cos(2 * Math.PI * F * n / 48000)
            Im += X(n) * Math.Sin(2 * Math.PI * F * n / 48000)
        Next
        Return 2 * Math.Sqrt(Re * Re + Im * Im) / X.Length
    End Function

    ' Frequency around sample At from the zero crossings within W samples either side, and the
    ' time (s) in the middle of those crossings.
    Private Shared Function FreqAt(ByVal X() As Double, ByVal At As Integer, ByVal W As Integer) As Double()
        Dim First As Double = -1, Last As Double, Count As Integer
        For n As Integer = At - W To At + W - 1
            If (X(n) < 0) <> (X(n + 1) < 0) Then
                Last = n + X(n) / (X(n) - X(n + 1))
                If First < 0 Then First = Last
                Count += 1
            End If
        Next
        Return {(Count - 1) / 2 / (Last - First) * 48000, (First + Last) / 2 / 48000}
    End Function

    <Fact>
    Public Sub SweepsRunFromFreqLToFreqH()
        Dim Gen As New Generator
        Gen.LinearSweepGenInit(1000, 1000, 1, True, 200, 4000, True, 0, 0, 0)
        Gen.ExpSweepGenInit(1000, 1000, 1, True, 200, 4000, True, 0, 0, 0)
        Dim X(47999) As Double
        For Each T As Integer In {Generator.GEN_TYPE_LINEAR_SWEEP, Generator.GEN_TYPE_EXP_SWEEP}
            Gen.State = Generator.GEN_STATE_STOPPED
            Gen.Type = T
            Gen.State = Generator.GEN_STATE_RUNNING
            Gen.GetSamples(X, 0, 48000)
            For Each At As Integer In {960, 24000, 47040}
                Dim F() As Double = FreqAt(X, At, 480)
                Dim Expected As Double = If(T = Generator.GEN_TYPE_LINEAR_SWEEP, 200 + 3800 * F(1), 200 * 20 ^ F(1))
                Assert.InRange(F(0), Expected * 0.99, Expected * 1.01)
            Next
        Next
    End Sub

    <Fact>
    Public Sub SquareIsHighForItsDutyCycle()
        Dim Gen As New Generator
        Gen.Type = Generator.GEN_TYPE_SQUARE
        Gen.SquareGenInit(300, 25)
        Gen.State = Generator.GEN_STATE_RUNNING
        Dim X(48999) As Double
        Gen.GetSamples(X, 0, 49000)
        Dim High() As Boolean = X.Skip(1000).Select(Function(v) v > 0).ToArray()
        Assert.InRange(High.Count(Function(h) h) / 48000.0, 0.24, 0.26)
        Assert.Equal(300, Enumerable.Range(1, 47999).Count(Function(i) High(i) And Not High(i - 1)))
    End Sub

    ' Envelope 2 moves the level from StartLeveldB to EndLeveldB: a new level must be heard at
    ' the sweep's start or end, for the linear and for the exponential sweep.
    <Fact>
    Public Sub ChangedSweepLevelsChangeTheSweep()
        Dim Gen As New Generator
        Gen.LeveldB = 0
        For Each T As Integer In {Generator.GEN_TYPE_LINEAR_SWEEP, Generator.GEN_TYPE_EXP_SWEEP}
            Near({1.0, 1.0}, SweepEnds(Gen, T, 0, 0))
            Near({0.115, 1.0}, SweepEnds(Gen, T, -20, 0))
            Near({0.115, 0.1}, SweepEnds(Gen, T, -20, -20))
        Next
    End Sub

    ' Peak magnitude near the start and near the end of a 500 ms sweep with these levels.
    Private Shared Function SweepEnds(ByVal Gen As Generator, ByVal T As Integer, ByVal StartdB As Double, ByVal EnddB As Double) As Double()
        Gen.State = Generator.GEN_STATE_STOPPED
        Gen.Type = T
        If T = Generator.GEN_TYPE_LINEAR_SWEEP Then
            Gen.LinearSweepGenInit(500, 500, 1, True, 100, 1000, True, StartdB, EnddB, 2)
        Else
            Gen.ExpSweepGenInit(500, 500, 1, True, 100, 1000, True, StartdB, EnddB, 2)
        End If
        Gen.State = Generator.GEN_STATE_RUNNING
        Dim X(23999) As Double
        Gen.GetSamples(X, 0, 24000)
        Return {X.Skip(300).Take(1200).Max(Function(v) Math.Abs(v)), X.Skip(22500).Take(1200).Max(Function(v) Math.Abs(v))}
    End Function

    Private Shared Sub Near(ByVal Expected() As Double, ByVal Actual() As Double)
        For i As Integer = 0 To Expected.Length - 1
            Assert.InRange(Actual(i), Expected(i) - 0.05, Expected(i) + 0.05)
        Next
    End Sub

    ' An on-bin full-scale sine reads 0 dB in its bin and its 1/3-octave band (1587 Hz, 19)
    ' whatever the window; a Kaiser window below 21 dB is rectangular.
    <Fact>
    Public Sub FullScaleSineReadsZeroDecibelsWhateverTheWindow()
        Dim Snd As Audio = Open(1024, 1500)
        Snd.fftLen = 1024
        Snd.SetPsdBanding(0, 1)
        Dim Windows() As Integer = {0, 3, 6, 1, 11, 1}, Params() As Double = {80, 80, 80, 80, 0.5, 10}
        Dim Bin(5) As Double, Band(5) As Double
        Try
            Stream(Snd, 6 * Windows.Length, Sub(n, H)
                                                Dim w As Integer = (n - 1) \ 6
                                                If (n - 1) Mod 6 = 0 Then H.SetPsdWindow(Windows(w), Params(w))
                                                If (n - 1) Mod 6 = 5 Then Bin(w) = H.GetSpectrumdB(0)(32) : Band(w) = H.GetRtadB(0, 0)(19)
                                            End Sub)
        Finally
            Snd.Close()
        End Try
        For w As Integer = 0 To Windows.Length - 1
            Assert.InRange(Bin(w), -0.02, 0.02)
            Assert.InRange(Band(w), -0.2, 0.02)
        Next
    End Sub

    ' Blackman-Nuttall's sidelobes lie below -98 dB: 9.5 bins from a sine halfway between two
    ' bins (1523.4 Hz, bin 32.5) the spectrum reads below -100 dB.
    <Fact>
    Public Sub BlackmanNuttallLeaksNoMoreThanItsSidelobes()
        Dim Snd As Audio = Open(1024, 1523.4375)
        Snd.fftLen = 1024
        Snd.SetPsdWindow(7, 80)
        Dim dB() As Double = Nothing
        Try
            Stream(Snd, 8, Sub(n, H) dB = H.GetSpectrumdB(0).ToArray())
        Finally
            Snd.Close()
        End Try
        Assert.InRange(dB(Loudest(dB)), -1.0, 0.0)
        Assert.InRange(dB(42), -200.0, -100.0)
    End Sub

    ' Averaging over 1000 ms (47 blocks) and peak hold of 200 ms (9 blocks), for the spectrum
    ' and the bands alike: once the sine is muted the average falls gradually while the peak
    ' holds, and the peak lets go after the hold time. Averaging starts once the sine is heard.
    <Fact>
    Public Sub AveragingAndPeakHoldFollowTheirTimes()
        Dim Snd As Audio = Open(1024, 1500)
        Snd.fftLen = 1024
        Snd.SetPsdBanding(0, 1)
        Snd.SetPsdPeakHold(True, 200)
        Dim Raw As New List(Of Double), Avg As New List(Of Double()), Peak As New List(Of Double())
        Try
            Stream(Snd, 50, Sub(n, H)
                                If n = 5 Then H.SetPsdAveraging(True, 1000)
                                If n = 20 Then H.Generator.Mute = True
                                Raw.Add(H.GetSpectrum(0)(32))
                                Avg.Add({H.GetSpectrumdB(0)(32), H.GetRtadB(0, 0)(19)})
                                Peak.Add({H.GetSpectrumPeakdB(0)(32), H.GetRtaPeakdB(0, 0)(19)})
                            End Sub)
        Finally
            Snd.Close()
        End Try
        Dim m As Integer = Raw.FindIndex(19, Function(v) v < 0.000000000001)
        Assert.InRange(m, 20, 35)
        For k As Integer = 0 To 1
            Assert.InRange(Avg(m - 2)(k), -1.0, 0.05)
            Assert.InRange(Avg(m)(k), -40.0, -2.0)
            Assert.InRange(Avg(m + 5)(k), -150.0, Avg(m)(k) - 5)
            Assert.InRange(Peak(m + 5)(k), -0.2, 0.05)
            Assert.InRange(Peak(m + 12)(k), -250.0, -100.0)
        Next
    End Sub

End Class
