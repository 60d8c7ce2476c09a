''' <summary>
''' Declares the audio device interface and its data notification. Devices are addressed through a
''' DeviceId that DeviceId derives from a driver id and a device index; names, channel counts and
''' channel names are then queried by that id. SetAudioSettings binds one input and one output
''' channel at a sample rate and buffer size, and StartStream and StopStream run the stream.
''' Spectrum and real-time analyzer results are read per channel, shaped by the PSD window,
''' averaging, banding and peak-hold settings.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface AudioEvents
    Sub DataAvailable()
End Interface

<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _Audio




    ''' <summary>
    ''' Init and Close both return Int32.
    ''' </summary>
    Function Init(ByVal Seed As Int32) As Int32
    Function Close() As Int32
    ReadOnly Property AudioDrivers() As [String]()
    ReadOnly Property DefaultAudioDriverId() As Int32
    ReadOnly Property DefaultInputDeviceId(ByVal AudioDriverId As Int32) As Int32
    ReadOnly Property DefaultOutputDeviceId(ByVal AudioDriverId As Int32) As Int32
    ''' <summary>
    ''' The driver id and device index together give the DeviceId that the queries below take.
    ''' </summary>
    ReadOnly Property DeviceId(ByVal AudioDriverId As Int32, ByVal DeviceIdx As Int32) As Int32
    ReadOnly Property DeviceName(ByVal DeviceId As Int32) As String
    ReadOnly Property NrInputChannels(ByVal DeviceId As Int32) As Int32
    ReadOnly Property NrOutputChannels(ByVal DeviceId As Int32) As Int32
    ''' <summary>
    ''' InOut selects between the input and output channel lists of the device.
    ''' </summary>
    ReadOnly Property ChannelName(ByVal DeviceId As Int32, ByVal InOut As Int32, ByVal ChannelIdx As Int32) As String
    Function IsDeviceAvailable(ByVal DriverName As String, ByVal DeviceName As String, ByVal NrInpChannels As Int32, ByVal NrOutChannels As Int32) As Int32
    Function IsFormatSupported(ByVal InpDeviceId As Int32, ByVal OutDeviceId As Int32, ByVal SampleRate As Int32) As Int32
    Function ShowAsioControlPanel(ByVal DeviceId) As Int32
    ''' <summary>
    ''' Input and output each take a device id and one channel index, so a single call configures
    ''' exactly one channel in each direction.
    ''' </summary>
    Function SetAudioSettings(ByVal InpDeviceId As Int32, ByVal InpChannelIdx As Int32, ByVal OutDeviceId As Int32, ByVal OutChannelIdx As Int32, ByVal SampleRate As Int32, ByVal BufferSize As Int32) As Int32
    Function StartStream() As Int32
    Function StopStream() As Int32
    Function GetInpSamples(ByVal ChIdx As Int32) As Single()
    Function GetSpectrum(ByVal ChIdx As Int32) As Double()
    Function GetSpectrumdB(ByVal ChIdx As Int32) As Double()
    Function GetSpectrumPeakdB(ByVal ChIdx As Int32) As Double()
    Function GetSpectrumFreq(ByVal ChIdx As Int32) As Double()
    ''' <summary>
    ''' The analyzer results take a PlotIdx as well as a channel, matching the PlotIdx that
    ''' SetPsdBanding and GetPsdBanding use.
    ''' </summary>
    Function GetRtadB(ByVal ChIdx As Int32, ByVal PlotIdx As Int32) As Double()
    Function GetRtaPeakdB(ByVal ChIdx As Int32, ByVal PlotIdx As Int32) As Double()

    ReadOnly Property Generator() As Generator
    Property fftLen() As Int32
    ''' <summary>
    ''' Each PSD setting has a Set function and matching Get functions that read its parts back
    ''' separately.
    ''' </summary>
    Function SetPsdWindow(ByVal WinType As Int32, ByVal WinParam As Double) As Int32
    Function GetPsdWindowType() As Int32
    Function GetPsdWindowParam() As Double
    Function SetPsdAveraging(ByVal Enable As Boolean, ByVal TimeMs As Int32) As Int32
    Function GetPsdAveragingEnable() As Boolean
    Function GetPsdAveragingTimeMs() As Int32
    Function SetPsdBanding(ByVal PlotIdx As Int32, ByVal Value As Int32) As Int32
    Function GetPsdBanding(ByVal PlotIdx As Int32) As Int32
    Function SetPsdPeakHold(ByVal Enable As Boolean, ByVal TimeMs As Int32) As Int32
    Function GetPsdPeakHoldEnable() As Boolean
    Function GetPsdPeakHoldTimeMs() As Int32


    ReadOnly Property Underrun() As Int32
    ''' <summary>
    ''' The generator, equalizer engine and listen player are reached through these read-only
    ''' properties.
    ''' </summary>
    ReadOnly Property Aeq() As AEQ
    ReadOnly Property Listen() As Listen

End Interface
