' Audio: lists drivers, devices and channels, then plays the generator through the default devices
' at 48000 Hz, 1024 frames, and reads each input block, its spectrum and its 1/3-octave bands.
Module AudioPart

    ' Centre of band k at 1/N octave.
    Private Function BandHz(ByVal k As Integer, ByVal N As Integer) As Double
        ' k = 17 gives 1000 Hz at N = 3. k = 7 gives 1000 * 2^(-10/3) ≈ 99 Hz and k = 27 gives ≈
        ' 10079 Hz, which are the bands read as Rta(7), Rta(17) and Rta(27) below.
        Return 1000 * 2 ^ (k / N - 17 / 3)
    End Function

    Sub Run(ByVal Seed As Integer)
        Dim Snd As New Audio
        ' The Get* calls in the DataAvailable handler go through this _Audio view of the same
        ' object.
        Dim Host As _Audio = Snd
        ' Any nonzero return from Init is treated as refusal.
        If Snd.Init(Seed) <> 0 Then
            Console.WriteLine("Audio.Init refused the seed")
            Return
        End If
        Dim Drivers() As String = Snd.AudioDrivers
        Dim Drv As Integer = Snd.DefaultAudioDriverId
        Console.WriteLine("drivers: {0}; default: {1}", String.Join(", ", Drivers), Drivers(Drv))
        Dim Idx As Integer = 0
        ' Device indexes are walked until DeviceId returns a negative id. DeviceId is called twice
        ' per index.
        Do While Snd.DeviceId(Drv, Idx) >= 0
            Dim Dev As Integer = Snd.DeviceId(Drv, Idx)
            ' Each name is looked up with c running over the device's input channel count.
            Dim Names = Enumerable.Range(0, Snd.NrInputChannels(Dev)).Select(Function(c) Snd.ChannelName(Dev, 0, c))
            Console.WriteLine("device {0} '{1}': {2} in ({3}), {4} out", Dev, Snd.DeviceName(Dev),
                              Snd.NrInputChannels(Dev), String.Join("/", Names), Snd.NrOutputChannels(Dev))
            Idx += 1
        Loop
        Dim Inp As Integer = Snd.DefaultInputDeviceId(Drv)
        Dim Out As Integer = Snd.DefaultOutputDeviceId(Drv)
        Console.WriteLine("default in {0}, out {1}; IsDeviceAvailable {2}; IsFormatSupported {3}; ShowAsioControlPanel {4}",
                          Inp, Out, Snd.IsDeviceAvailable(Drivers(Drv), Snd.DeviceName(Inp), Snd.NrInputChannels(Inp), 0),
                          Snd.IsFormatSupported(Inp, Out, 48000), Snd.ShowAsioControlPanel(Inp))

        Snd.SetAudioSettings(Inp, 0, Out, 0, 48000, 1024)
        Snd.Generator.Type = Generator.GEN_TYPE_SINE
        Snd.Generator.SineGenInit(1000)
        Snd.Generator.LeveldB = -6
        Snd.SetPsdBanding(0, 1)                     ' plot 0: 1/3 octave
        Dim Blocks As Integer = 0
        AddHandler Snd.DataAvailable,
            Sub()
                Blocks += 1
                ' Blocks is captured by the lambda and counted on whatever thread raises the
                ' event. Only every 20th call prints.
                If Blocks Mod 20 <> 0 Then Return
                Dim Inp0() As Single = Host.GetInpSamples(0)
                Dim dB() As Double = Host.GetSpectrumdB(0)
                Dim Rta() As Double = Host.GetRtadB(0, 0), RtaPk() As Double = Host.GetRtaPeakdB(0, 0)
                ' Both indexes are the first position of the maximum value.
                Dim Pk As Integer = Array.IndexOf(dB, dB.Max()), Bd As Integer = Array.IndexOf(Rta, Rta.Max())
                Console.WriteLine("block {0}: input peak {1:F3}; spectrum peak {2:F1} Hz {3:F1} dB; loudest band {4:F0} Hz {5:F1} dB; " &
                                  "bands 99/1000/10079 Hz {6:F1}/{7:F1}/{8:F1} dB, held {9:F1}/{10:F1}/{11:F1} dB",
                                  Blocks, Inp0.Max(Function(x) Math.Abs(x)), Host.GetSpectrumFreq(0)(Pk), dB(Pk), BandHz(Bd, 3), Rta(Bd),
                                  Rta(7), Rta(17), Rta(27), RtaPk(7), RtaPk(17), RtaPk(27))
            End Sub
        Console.WriteLine("StartStream = {0}", Snd.StartStream())
        ' The sine plays for 1 s, pink noise for 0.5 s, and then 1.5 s more with averaging and
        ' peak hold on.
        Threading.Thread.Sleep(1000)
        Console.WriteLine("pink noise, then averaging 1000 ms, peak hold 3000 ms")
        Snd.Generator.Type = Generator.GEN_TYPE_PINK_NOISE
        Threading.Thread.Sleep(500)
        Snd.SetPsdAveraging(True, 1000)
        Snd.SetPsdPeakHold(True, 3000)
        Threading.Thread.Sleep(1500)
        ' The arguments are evaluated left to right, so Underrun is read before StopStream and
        ' Close run.
        Console.WriteLine("Underrun = {0}, StopStream = {1}, Close = {2}", Snd.Underrun, Snd.StopStream(), Snd.Close())
    End Sub

End Module
